' Backs the web admin pages. It edits the prefix routing table, stored either in the in-memory
' RoutesTable or in a SQL Server table chosen by UseSQLServer. It rewrites the INI settings file
' and changes the Windows service start mode through WMI. It also renders HTML fragments for the
' settings form, the application event log and the performance counters. Route edits and deletions
' catch their own errors and return a one-line status string for the page to show. The settings
' page fills %Name% placeholders in an embedded template from the shared configuration fields that
' SaveSettingsSub writes back out.
Imports System.IO
Imports System.Security
Imports System.Threading


Partial Public Class TSRServer
    Inherits System.ServiceProcess.ServiceBase

    Partial Public Class HTTPSession
        ''' <summary>
        ''' Upserts one route keyed by Parameters("prefix"), with "regex" and "uri" as the other
        ''' values. A matching prefix updates that route, and a missing one inserts a new route. The
        ''' result is a status line for the page; any exception comes back as its message with line
        ''' breaks turned into spaces, so this method does not throw.
        ''' </summary>
        Private Shared Function SaveRoutes(ByVal Parameters As Collections.Hashtable) As String
            If Not UseSQLServer Then
                Try
                    ' Single quotes are doubled so the prefix stays one DataTable filter literal;
                    ' a prefix O'Neil becomes the filter Prefix = 'O''Neil'.
                    Dim row() As DataRow = _
                    RoutesTable.Select("Prefix = '" & Replace(CStr(Parameters.Item("prefix")), "'", "''") & "'")

                    If row.Length > 0 Then
                        ' Only the first matching row is updated; any further rows with the same
                        ' prefix are left as they are.
                        row(0).Item("RegEx") = Parameters.Item("regex")
                        row(0).Item("URI") = Parameters.Item("uri")
                    Else
                        Dim AddedRow As DataRow = RoutesTable.NewRow
                        ' Columns are filled by position, so the table must keep the order Prefix,
                        ' RegEx, URI, then length.
                        AddedRow.Item(0) = Parameters.Item("prefix")
                        AddedRow.Item(1) = Parameters.Item("regex")
                        AddedRow.Item(2) = Parameters.Item("uri")
                        ' The fourth column stores the prefix length, so a prefix "4420" stores 4.
                        AddedRow.Item(3) = CStr(Parameters.Item("prefix")).Length
                        RoutesTable.Rows.Add(AddedRow)
                    End If

                    ' AcceptChanges marks the edit as committed in the table before CommitDB is
                    ' called.
                    RoutesTable.AcceptChanges()
                    CommitDB()

                    Return "Routing table has been updated."
                Catch ex As Exception
                    Return ex.Message.Replace(vbCrLf, " ")
                End Try
            Else
                Try
                    Using Conn As New SqlClient.SqlConnection(Conn_Str.ToString())
                        Conn.Open()

                        Using Comm As SqlClient.SqlCommand = Conn.CreateCommand

                            ' The existence check and the later write share one command object, so
                            ' @Prefix is added once here and reused by the Update or Insert.
                            Comm.CommandText = "Select Count(*) From [%tablename%] where [Prefix] = @Prefix"
                            ' A missing prefix is sent as an empty string rather than a null
                            ' parameter value; the same applies to @RegEx and @URI below.
                            Comm.Parameters.AddWithValue("@Prefix", If(CStr(Parameters.Item("prefix")), ""))
                            ' A table name cannot be a SQL parameter, so it is spliced into the
                            ' brackets through the %tablename% placeholder.
                            Comm.CommandText = Comm.CommandText.Replace("%tablename%", TableName)
                            ' CBool turns the row count into a flag: 0 gives False, and any
                            ' positive count gives True.
                            Dim HasBeenFound As Boolean = CBool(Comm.ExecuteScalar)

                            If HasBeenFound Then
                                Comm.CommandText = "Update [%tablename%] Set RegEx=@RegEx, URI=@URI where Prefix=@Prefix"
                            Else
                                ' The positional Insert supplies three values, so it matches only
                                ' a table whose columns are Prefix, RegEx and URI in that order.
                                ' Unlike the in-memory path, no length value is written.
                                Comm.CommandText = "Insert into [%tablename%] Values (@Prefix, @RegEx, @URI)"
                            End If
                            Comm.Parameters.AddWithValue("@RegEx", If(CStr(Parameters.Item("regex")), ""))
                            Comm.Parameters.AddWithValue("@URI", If(CStr(Parameters.Item("uri")), ""))

                            ' The placeholder has to be replaced again because CommandText was
                            ' just reassigned from a fresh literal.
                            Comm.CommandText = Comm.CommandText.Replace("%tablename%", TableName)
                            Comm.ExecuteNonQuery()

                            ' Returning inside the Using blocks still disposes the command and
                            ' closes the connection.
                            Return "Routing table has been updated."
                        End Using 'SqlComm

                    End Using 'SqlConn
                Catch ex As Exception
                    Return ex.Message.Replace(vbCrLf, " ")
                End Try
            End If
        End Function

        ''' <summary>
        ''' Because VB names are case-insensitive and class members are found first, calls to
        ''' isNumeric inside this class resolve here. The parse uses the current culture, so whether
        ''' "1,5" counts as a number depends on the machine's locale; the parsed value is discarded.
        ''' </summary>
        Private Shared Function isNumeric(ByVal val As String, ByVal NumberStyle As Globalization.NumberStyles) As Boolean
            Dim result As Double
            Return Double.TryParse(val, NumberStyle, System.Globalization.CultureInfo.CurrentCulture, result)
        End Function

        ''' <summary>
        ''' Removes the route for Prefix and returns a status line. The prefix is HTML-encoded in
        ''' that line because the caller shows it in a page. Exceptions come back as single-line
        ''' message text.
        ''' </summary>
        Private Shared Function DeleteRoute(ByVal Prefix As String) As String
            If Not UseSQLServer Then
                Try
                    ' The quote doubling is the same as in SaveRoutes; only the first matching row
                    ' is deleted.
                    Dim Row() As DataRow = RoutesTable.Select("Prefix = '" & Replace(Prefix, "'", "''") & "'")
                    If Row.Length > 0 Then
                        Row(0).Delete()
                        ' After Delete, AcceptChanges physically removes the row from the table
                        ' rather than leaving it marked as deleted.
                        RoutesTable.AcceptChanges()
                        ' The success text is set before CommitDB. If CommitDB throws, the Catch
                        ' returns the exception message in its place.
                        DeleteRoute = "Route entry for prefix '" & System.Net.WebUtility.HtmlEncode(Prefix) & "' deleted."
                        CommitDB()
                    Else
                        DeleteRoute = "Route entry for prefix '" & System.Net.WebUtility.HtmlEncode(Prefix) & "' could not be deleted."
                    End If
                Catch ex As Exception
                    Return ex.Message.Replace(vbCrLf, " ")
                End Try
            Else
                Try
                    Using Conn As New SqlClient.SqlConnection(Conn_Str.ToString())
                        Conn.Open()
                        Using Comm As SqlClient.SqlCommand = Conn.CreateCommand
                            Comm.CommandText = "Delete From [%tablename%] where Prefix=@Prefix"
                            Comm.Parameters.AddWithValue("@Prefix", If(Prefix, ""))
                            Comm.CommandText = Comm.CommandText.Replace("%tablename%", TableName)
                            ' ExecuteNonQuery returns the number of affected rows. Any non-zero
                            ' count, including several rows sharing the prefix, reports a
                            ' deletion.
                            If Comm.ExecuteNonQuery <> 0 Then
                                Return "Route entry for prefix '" & System.Net.WebUtility.HtmlEncode(Prefix) & "' deleted."
                            Else
                                Return "Route entry for prefix '" & System.Net.WebUtility.HtmlEncode(Prefix) & "' could not be deleted."
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    Return ex.Message.Replace(vbCrLf, " ")
                End Try
            End If
        End Function

        ''' <summary>
        ''' Writes every setting to the INI file, keeping the previous file as a backup, and then
        ''' applies StartupMode to the service. It returns False only when an exception escapes the
        ''' writing or the WMI call; such errors are logged through LogWriter.
        ''' </summary>
        Private Shared Function SaveSettingsSub() As Boolean
            Dim INIPath As String = sINIFile
            ' Replace affects every ".ini" in the path, so C:\TSR\TSRServer.ini gives the backup
            ' C:\TSR\TSRServer.old.ini.
            Dim INIBackup As String = sINIFile.Replace(".ini", ".old.ini")

            Try
                If File.Exists(INIPath) Then
                    If Not File.Exists(INIBackup) Then
                        Rename(INIPath, INIBackup)
                    Else
                        ' An existing backup is deleted first because Rename fails when the
                        ' destination file already exists.
                        My.Computer.FileSystem.DeleteFile(INIBackup)
                        Rename(INIPath, INIBackup)
                    End If
                End If

                ' The old file has just been renamed away, so this writer creates a fresh file at
                ' the original path.
                Dim myWriter As New System.IO.StreamWriter(INIPath)
                myWriter.NewLine = vbCrLf

                ' Only HTTPServerPassword is passed through EncryptData before it is written.
                Dim encrypt As New Simple3Des("Zxfe32s")

                myWriter.WriteLine("[Server]")
                myWriter.WriteLine("ListenPort=" & ListenPort)
                myWriter.WriteLine("Logging=" & Logging)
                ' For a Boolean flag, Int yields -1 for True and 0 for False, so an enabled option
                ' is written as ENUMLookupEnabled=-1.
                myWriter.WriteLine("ENUMLookupEnabled=" & Int(ENUMLookupEnabled))
                myWriter.WriteLine("UseMemoryCache=" & Int(UseMemoryCache))
                ' The SippyLNR key is written only when the flag is set; when it is off, the key
                ' is left out of the file entirely.
                If SippyLNR Then
                    myWriter.WriteLine("SippyLNR=" & Int(SippyLNR))
                End If
                myWriter.WriteLine("TechPrefixLength=" & TechPrefixLength)
                myWriter.WriteLine("MinNumberLength=" & MinNumberLength)
                myWriter.WriteLine("CacheRefreshPeriod=" & CacheRefreshPeriod)
                myWriter.WriteLine("GUIPort=" & GUIPort)
                myWriter.WriteLine("StartupMode=" & StartupMode)
                myWriter.WriteLine("HTTPServerEnabled=" & Int(HTTPServerEnabled))
                myWriter.WriteLine("HTTPServerPort=" & HTTPServerPort)
                myWriter.WriteLine("HTTPServerPassword=" & encrypt.EncryptData(HTTPServerPassword))
                ' Developer mode persists only while Logging is above 0. Otherwise the in-memory
                ' flag is also cleared, so saving with logging off switches developer mode off
                ' immediately.
                If Developer AndAlso Logging > 0 Then
                    myWriter.WriteLine("Developer=1")
                Else
                    Developer = False
                End If

                ' The leading vbCrLf puts a blank line between the [Server] and [Database]
                ' sections.
                myWriter.WriteLine(vbCrLf & "[Database]")
                myWriter.WriteLine("UseSQLServer=" & Int(UseSQLServer))
                myWriter.WriteLine("EnableDefaultRoute=" & Int(EnableDefaultRoute))
                myWriter.WriteLine("SQL_Server=" & SQL_Server)
                myWriter.WriteLine("Catalog=" & Catalog)
                myWriter.WriteLine("TableName=" & TableName)
                myWriter.WriteLine("UserName=" & Set_User)
                myWriter.WriteLine("Password=" & Set_Pass)
                myWriter.WriteLine("Timeout=" & SQLTimeout)
                myWriter.WriteLine("SelectClause=" & SelectClause)
                myWriter.WriteLine("RegExMatch=" & Int(RegExMatch))

                ' The file is flushed and closed before the WMI call, so the settings are on disk
                ' even if changing the start mode fails.
                myWriter.Flush()
                myWriter.Close()

                Dim managementPath As New System.Management.ManagementPath()
                managementPath.Server = System.Environment.MachineName
                managementPath.NamespacePath = "root\CIMV2"
                ' The WMI path selects the Win32_Service instance named TSRServer on the local
                ' machine.
                managementPath.RelativePath = "Win32_service.Name='TSRServer'"

                Dim mObject As New System.Management.ManagementObject(managementPath)

                Dim methodParams(0) As String
                ' ChangeStartMode takes the mode as a string such as "Manual". The settings form
                ' submits exactly the option texts produced by GetStartupMode.
                methodParams(0) = StartupMode

                Dim returnCode As Object = mObject.InvokeMethod("ChangeStartMode", methodParams)
                ' A non-zero WMI return code is only logged; the method still returns True because
                ' the file itself was saved.
                If returnCode <> 0 Then
                    LogWriter(writer, "Settings saved but service start mode could not be changed...")
                End If
            Catch ex As Exception
                LogWriter(writer, "Error in saving settings; " & ex.Message.Replace(vbCrLf, " "))
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Builds the settings page from the embedded TSRServer.Settings.txt template by replacing
        ''' each %Name% placeholder. Values become value="..." attributes, and check boxes get
        ''' either a checked attribute or nothing. Message is inserted unencoded, so callers must
        ''' pass text that is already valid HTML.
        ''' </summary>
        Private Shared Function DisplaySettings(ByVal Message As String) As String
            Dim FileReader As New EmbeddedResourceReader
            Dim ConfigHTML As String = FileReader.GetFromResources("TSRServer.Settings.txt")

            ' Each option marks itself selected when it matches Logging. With Logging = 2, only
            ' "Sessions" is selected; a value outside 0 to 3 selects none, and the browser then
            ' shows the first option.
            Dim LogLevel As String = _
                "<option value=" & Chr(34) & "0" & Chr(34) & If(Logging = 0, " selected=" & Chr(34) & "selected" & Chr(34), "") & ">None</option>" & vbCrLf & _
                "<option value=" & Chr(34) & "1" & Chr(34) & If(Logging = 1, " selected=" & Chr(34) & "selected" & Chr(34), "") & ">Errors</option>" & vbCrLf & _
                "<option value=" & Chr(34) & "2" & Chr(34) & If(Logging = 2, " selected=" & Chr(34) & "selected" & Chr(34), "") & ">Sessions</option>" & vbCrLf & _
                "<option value=" & Chr(34) & "3" & Chr(34) & If(Logging = 3, " selected=" & Chr(34) & "selected" & Chr(34), "") & ">Debug</option>"

            ConfigHTML = ConfigHTML.Replace("%ListenPort%", "value=" & Chr(34) & ListenPort & Chr(34))
            ConfigHTML = ConfigHTML.Replace("%Logging%", LogLevel)

            If ENUMLookupEnabled Then
                ConfigHTML = ConfigHTML.Replace("%ENUMLookupEnabled%", "checked=" & Chr(34) & "CHECKED" & Chr(34) & " ")
            Else
                ConfigHTML = ConfigHTML.Replace("%ENUMLookupEnabled%", "")
            End If

            If UseMemoryCache Then
                ConfigHTML = ConfigHTML.Replace("%UseMemoryCache%", "checked=" & Chr(34) & "CHECKED" & Chr(34) & " ")
            Else
                ConfigHTML = ConfigHTML.Replace("%UseMemoryCache%", "")
            End If

            ' GetStartupMode queries WMI and has no Try block of its own, so a WMI failure
            ' propagates out of DisplaySettings.
            ConfigHTML = ConfigHTML.Replace("%StartupMode%", GetStartupMode)
            
            ConfigHTML = ConfigHTML.Replace("%TechPrefixLength%", "value=" & Chr(34) & TechPrefixLength & Chr(34))
            ConfigHTML = ConfigHTML.Replace("%MinNumberLength%", "value=" & Chr(34) & MinNumberLength & Chr(34))
            ConfigHTML = ConfigHTML.Replace("%CacheRefreshPeriod%", "value=" & Chr(34) & CacheRefreshPeriod & Chr(34))

            ConfigHTML = ConfigHTML.Replace("%HTTPServerPort%", "value=" & Chr(34) & HTTPServerPort & Chr(34))
            ' The password is HTML-encoded so that quotes or angle brackets in it cannot break out
            ' of the value attribute.
            ConfigHTML = ConfigHTML.Replace("%HTTPServerPassword%", "value=" & Chr(34) & System.Net.WebUtility.HtmlEncode(HTTPServerPassword) & Chr(34))
            
            If UseSQLServer Then
                ConfigHTML = ConfigHTML.Replace("%UseSQLServer%", "checked=" & Chr(34) & "CHECKED" & Chr(34) & " ")
            Else
                ConfigHTML = ConfigHTML.Replace("%UseSQLServer%", "")
            End If

            ' When UseSQLServer is True, the search text includes a following disabled="disabled",
            ' so the field is filled and that attribute removed in one step. When it is False,
            ' only the bare placeholder is replaced, and any attribute the template places after
            ' it stays.
            ConfigHTML = ConfigHTML.Replace("%SQL_Server%" & If(UseSQLServer, " disabled=" & Chr(34) & "disabled" & Chr(34), ""), "value=" & Chr(34) & System.Net.WebUtility.HtmlEncode(SQL_Server) & Chr(34))
            ConfigHTML = ConfigHTML.Replace("%Set_User%" & If(UseSQLServer, " disabled=" & Chr(34) & "disabled" & Chr(34), ""), "value=" & Chr(34) & System.Net.WebUtility.HtmlEncode(Set_User) & Chr(34))
            ConfigHTML = ConfigHTML.Replace("%Set_Pass%" & If(UseSQLServer, " disabled=" & Chr(34) & "disabled" & Chr(34), ""), "value=" & Chr(34) & System.Net.WebUtility.HtmlEncode(Set_Pass) & Chr(34))
            ConfigHTML = ConfigHTML.Replace("%SQLTimeout%" & If(UseSQLServer, " disabled=" & Chr(34) & "disabled" & Chr(34), ""), "value=" & Chr(34) & SQLTimeout & Chr(34))
            ' Message is replaced last and without encoding, after all the other fields.
            ConfigHTML = ConfigHTML.Replace("%Message%", Message)

            Return ConfigHTML
        End Function

        ''' <summary>
        ''' Produces the three start-mode options, with the service's current WMI StartMode
        ''' selected. Any value other than "Manual" or "Disabled", such as "Auto", selects
        ''' Automatic. The options carry no value attribute, so the browser submits the visible
        ''' text.
        ''' </summary>
        Private Shared Function GetStartupMode() As String
            Dim managementPath As New System.Management.ManagementPath()
            managementPath.Server = System.Environment.MachineName
            managementPath.NamespacePath = "root\CIMV2"
            managementPath.RelativePath = "Win32_service.Name='TSRServer'"

            Dim mObject As New System.Management.ManagementObject(managementPath)
            ' StartMode is read fresh on every call rather than taken from the StartupMode field,
            ' so the page shows the service's actual mode.
            Dim Result As Object = mObject.GetPropertyValue("StartMode")
            Dim Str_Result As String = "<option" & If(Result.ToString.Trim <> "Manual" AndAlso Result.ToString.Trim <> "Disabled", " selected=" & Chr(34) & "selected" & Chr(34), "") & ">Automatic</option>" & vbCrLf & _
                                   "<option" & If(Result.ToString.Trim = "Manual", " selected=" & Chr(34) & "selected" & Chr(34), "") & ">Manual</option>" & vbCrLf & _
                                   "<option" & If(Result.ToString.Trim = "Disabled", " selected=" & Chr(34) & "selected" & Chr(34), "") & ">Disabled</option>"

            Return Str_Result
        End Function

        ''' <summary>
        ''' Renders the TSRServer entries from the Windows Application event log as a sortable HTML
        ''' table, newest first, followed by a Clear form that posts to /Log. When there are no
        ''' entries, or none from this source, it returns a plain sentence instead. The EventLog is
        ''' disposed in Finally on every path.
        ''' </summary>
        Private Shared Function DisplayEventLog() As String
            Dim EventList As EventLog = Nothing
            Try
                EventList = New EventLog("Application")
                Dim AppEventDesc As String = ""
                ' This pattern pulls out the text between a '<' and the last '>' that have a
                ' character on each side. Tracing "Error: <abc> end": group 1 takes " <", the
                ' greedy group 2 backs off to "abc", and group 3 takes "> ".
                Dim MessageMatching As New System.Text.RegularExpressions.Regex("(.<)(.+)(>.)")

                If EventList.Entries.Count > 0 Then
                    Dim iCounter As Int32 = 0
                    Dim AppEventList As String = "<table class=" & Chr(34) & "sortable" & Chr(34) & " style=" & Chr(34) & "display: block; height: 301px; overflow: auto; width: 100%; border-width: 1px; border-spacing: 2px; border-color: #FFFFFF; border-collapse: collapse; background-color: #FFFFFF" & Chr(34) & ">" & vbCrLf & _
                                                 "<tr><td class=" & Chr(34) & "bgb" & Chr(34) & " width=" & Chr(34) & "85" & Chr(34) & " align=" & Chr(34) & "center" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>Date</b></font></td><td class=" & Chr(34) & "bgb" & Chr(34) & " align=" & Chr(34) & "center" & Chr(34) & " width=" & Chr(34) & "85" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>Time</b></font></td><td class=" & Chr(34) & "bgb" & Chr(34) & " align=" & Chr(34) & "center" & Chr(34) & " width=" & Chr(34) & "55" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>Type</b></font></td><td class=" & Chr(34) & "bgb" & Chr(34) & " width=" & Chr(34) & "455" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>Message</b></font></td></tr>"

                    ' The loop walks from the last index down to 0, so rows appear newest first.
                    For i As Int32 = EventList.Entries.Count - 1 To 0 Step -1
                        ' Entries from other sources are skipped; only this service's own events
                        ' are listed.
                        If EventList.Entries(i).Source = "TSRServer" Then
                            AppEventDesc = EventList.Entries(i).Message
                            If AppEventDesc.Contains("ArgumentException") Then
                                ' For ArgumentException messages only the bracketed part is kept.
                                ' If the pattern does not match, Groups(2).Value is an empty
                                ' string, so the message cell is empty.
                                AppEventDesc = MessageMatching.Match(AppEventDesc).Groups(2).Value
                            End If
                            ' Encoding happens after the extraction, so the table cannot be broken
                            ' by angle brackets in log text.
                            AppEventDesc = System.Net.WebUtility.HtmlEncode(AppEventDesc)

                            ' The date is formatted dd.MM.yyyy and the time HH:mm.ss, so 14:05:09
                            ' on 3 March 2021 shows as 03.03.2021 and 14:05.09.
                            AppEventList = AppEventList & "<tr><td class=" & Chr(34) & "bga" & Chr(34) & " width=" & Chr(34) & "85" & Chr(34) & " align=" & Chr(34) & "center" & Chr(34) & "><font face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Format(EventList.Entries(i).TimeGenerated, "dd.MM.yyyy") & "</font></td><td class=" & Chr(34) & "bga" & Chr(34) & " width=" & Chr(34) & "85" & Chr(34) & " align=" & Chr(34) & "center" & Chr(34) & "><font face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Format(EventList.Entries(i).TimeGenerated, "HH:mm.ss") & "</font></td><td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "center" & Chr(34) & " width=" & Chr(34) & "55" & Chr(34) & "><font face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & EventType(EventList.Entries(i).EntryType.ToString) & "</font></td><td class=" & Chr(34) & "bga" & Chr(34) & " width=" & Chr(34) & "455" & Chr(34) & "><font face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & AppEventDesc & "</font></td></tr>"
                            ' iCounter counts only TSRServer rows, so a log that holds only other
                            ' sources' entries still ends in the empty-log sentence.
                            iCounter += 1
                        End If
                    Next

                    If iCounter > 0 Then
                        DisplayEventLog = AppEventList & "</table>" & _
                                 "<br>" & _
                                 "<div style=" & Chr(34) & "text-align:right" & Chr(34) & ">" & _
                                 "<form name=" & Chr(34) & "ClearLog" & Chr(34) & " method=" & Chr(34) & "post" & Chr(34) & " action=" & Chr(34) & "/Log" & Chr(34) & " id=" & Chr(34) & "ClearLog" & Chr(34) & ">" & _
                                 "<input type=" & Chr(34) & "submit" & Chr(34) & " name=" & Chr(34) & "Clear" & Chr(34) & " value=" & Chr(34) & "Clear" & Chr(34) & " id=" & Chr(34) & "Clear" & Chr(34) & " style=" & Chr(34) & "font-size: 10pt; font-family: Arial, Serif;" & Chr(34) & " />" & _
                                 "</form>" & _
                                 "</div>"
                    Else
                        DisplayEventLog = "There is not any apllication log entry."
                    End If
                Else
                    DisplayEventLog = "There is not any apllication log entry."
                End If
            Catch ex As Exception
                ' A failure while reading the log returns the exception text in place of the table.
                DisplayEventLog = ex.Message
            Finally
                If EventList IsNot Nothing Then EventList.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Shows the process start time and the name and RawValue of seven performance counters,
        ''' followed by a Reset form that posts to /Counters. It runs only after
        ''' PerformanceCounterInitialized has been set; otherwise it returns a fixed notice. Any
        ''' exception while reading the counters returns the exception message instead of the table.
        ''' </summary>
        Private Shared Function DisplayCounters() As String
            If PerformanceCounterInitialized Then
                Try
                    DisplayCounters = "<br />" & _
                                      "<b>Service started on : </b>" & System.Diagnostics.Process.GetCurrentProcess.StartTime & "<br /><br />" & _
                                      "<div style=" & Chr(34) & "overflow: auto;height: 196px;width: 550px;" & Chr(34) & ">" & _
                                      "<table class=" & Chr(34) & "mytable" & Chr(34) & " width=" & Chr(34) & "534" & Chr(34) & ">" & _
                                      "<tr>" & _
                                      "<td class=" & Chr(34) & "bgb" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>" & totalUsedMemoryCnt.CounterName & "</b></font></td>" & _
                                      "<td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "><font size=" & Chr(34) & "2" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & ">" & totalUsedMemoryCnt.RawValue & "</font></td>" & _
                                      "<tr>" & _
                                      "<td class=" & Chr(34) & "bgb" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>" & ItemsinMemoryCacheCnt.CounterName & "</b></font></td>" & _
                                      "<td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "><font size=" & Chr(34) & "2" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & ">" & ItemsinMemoryCacheCnt.RawValue & "</font></td>" & _
                                      "<tr>" & _
                                      "<td class=" & Chr(34) & "bgb" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>" & SIPReqRecvdCnt.CounterName & "</b></font></td>" & _
                                      "<td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "><font size=" & Chr(34) & "2" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & ">" & SIPReqRecvdCnt.RawValue & "</font></td>" & _
                                      "<tr>" & _
                                      "<td class=" & Chr(34) & "bgb" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>" & SIPReqRecvdRateCnt.CounterName & "</b></font></td>" & _
                                      "<td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "><font size=" & Chr(34) & "2" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & ">" & SIPReqRecvdRateCnt.RawValue & "</font></td>" & _
                                      "<tr>" & _
                                      "<td class=" & Chr(34) & "bgb" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>" & MemCacheRepliesCnt.CounterName & "</b></font></td>" & _
                                      "<td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "><font size=" & Chr(34) & "2" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & ">" & MemCacheRepliesCnt.RawValue & "</font></td>" & _
                                      "<tr>" & _
                                      "<td class=" & Chr(34) & "bgb" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>" & SIPSuccCnt.CounterName & "</b></font></td>" & _
                                      "<td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "><font size=" & Chr(34) & "2" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & ">" & SIPSuccCnt.RawValue & "</font></td>" & _
                                      "<tr>" & _
                                      "<td class=" & Chr(34) & "bgb" & Chr(34) & "><font color=" & Chr(34) & "#FFFFFF" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & "><b>" & SIPFailCnt.CounterName & "</b></font></td>" & _
                                      "<td class=" & Chr(34) & "bga" & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "><font size=" & Chr(34) & "2" & Chr(34) & " face=" & Chr(34) & "Arial" & Chr(34) & ">" & SIPFailCnt.RawValue & "</font></td>" & _
                                      "</tr></table></div>" & _
                                      "<br>" & _
                                      "<div style=" & Chr(34) & "text-align:right" & Chr(34) & ">" & _
                                      "<form name=" & Chr(34) & "ResetCounters" & Chr(34) & " method=" & Chr(34) & "post" & Chr(34) & " action=" & Chr(34) & "/Counters" & Chr(34) & " id=" & Chr(34) & "ResetCounters" & Chr(34) & ">" & _
                                      "<input type=" & Chr(34) & "submit" & Chr(34) & " name=" & Chr(34) & "Reset" & Chr(34) & " value=" & Chr(34) & "Reset" & Chr(34) & " id=" & Chr(34) & "Reset" & Chr(34) & " style=" & Chr(34) & "font-size: 10pt; font-family: Arial, Serif;" & Chr(34) & " />" & _
                                      "</form>" & _
                                      "</div>"
                Catch ex As Exception
                    DisplayCounters = ex.Message
                End Try
            Else
                ' When the counters were never initialized, the counter objects are not touched at
                ' all.
                Return "Service counters could not be initialized."
            End If
        End Function


    End Class

End Class
