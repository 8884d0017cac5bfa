Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.IO

Partial Public Class TSRServer
    Inherits ServiceBase

    ''' <summary>
    ''' Tries three sources in order and stops at the first that yields a route: the longest
    ''' matching prefix, then ENUM if enabled, then the 'default' row. The data comes from the
    ''' in-memory RoutesTable or from SQL Server, chosen by UseSQLServer. The result is Nothing when
    ''' nothing matched, or when an exception came before any entry was stored. Otherwise each
    ''' element pairs a lowercased RegEx with a URI, and a missing RegEx becomes "^.*$" (match all).
    ''' </summary>
    Private Shared Function RouteLookup(ByVal Number As String) As RouteEntry()
        Dim Output As RouteEntry()
        Output = Nothing
        If UseSQLServer = False Then
            ' Beginn Suche im IMPORTIERTEM Datenbestand in DataTable
            Try

                Dim foundRows As DataRow()
                Dim RegExValue As String
                Dim Route As String
                Dim Prefix As String

                ' Len is a column, so each row's Prefix is compared with that many leading
                ' characters of the number, and sorting by Len DESC puts the longest match first.
                ' Example: for "4930123", rows "49" (Len 2) and "4930" (Len 4) both match, and
                ' only "4930" is used. Doubling single quotes keeps the number a literal inside
                ' the filter expression.
                foundRows = RoutesTable.Select("Prefix = substring('" & Number.Replace("'", "''") & "', 1, Len)", "Len DESC")
                If foundRows.Length > 0 Then
                    ' Columns are read by position: 0 is the prefix, 1 the RegEx and 2 the URI.
                    Prefix = Trim(If(IsDBNull(foundRows(0)(0)), "", foundRows(0)(0)))
                    RegExValue = Trim(If(IsDBNull(foundRows(0)(1)), "^.*$", foundRows(0)(1)))
                    Route = Trim(If(IsDBNull(foundRows(0)(2)), "", foundRows(0)(2)))
                    ' A row with an empty prefix or URI gives no route, so the lookup falls
                    ' through to ENUM and the default.
                    If Prefix <> "" AndAlso Route <> "" Then
                        If Output Is Nothing Then
                            ReDim Output(0)
                        Else
                            ReDim Preserve Output(Output.Length)
                        End If
                        Output(Output.Length - 1).RegEx = RegExValue.ToLowerInvariant
                        Output(Output.Length - 1).URI = Route
                    End If
                End If

                ' ENUMResolver returns "" or the "Non numeric Id" sentinel when it has no route,
                ' and both leave Output empty so the default row is tried.
                If ENUMLookupEnabled = True AndAlso (Output Is Nothing) Then
                    Dim ENUMRoute As String = ENUMResolver(Number)
                    If ENUMRoute <> "" AndAlso ENUMRoute <> "Non numeric Id" Then
                        ReDim Output(0)
                        Output(0).URI = ENUMRoute
                        Output(0).RegEx = "^.*$"
                    End If
                End If

                If Output Is Nothing Then
                    ' The table path tries the default row without checking EnableDefaultRoute,
                    ' unlike the SQL path below.
                    foundRows = RoutesTable.Select("Prefix = 'default'")
                    If foundRows.Length > 0 Then
                        Prefix = Trim(If(IsDBNull(foundRows(0)(0)), "", foundRows(0)(0)))
                        RegExValue = Trim(If(IsDBNull(foundRows(0)(1)), "^.*$", foundRows(0)(1)))
                        Route = Trim(If(IsDBNull(foundRows(0)(2)), "", foundRows(0)(2)))
                        ' A literal "NULL" string in the RegEx column is treated like a database
                        ' null, meaning match everything.
                        If RegExValue = "NULL" Then RegExValue = "^.*$"

                        If Prefix <> "" AndAlso Route <> "" Then
                            If Output Is Nothing Then
                                ReDim Output(0)
                            Else
                                ReDim Preserve Output(Output.Length)
                            End If
                            Output(Output.Length - 1).RegEx = RegExValue.ToLowerInvariant
                            Output(Output.Length - 1).URI = Route

                        End If

                    End If
                End If


            Catch ex As Exception
                ' Newlines in the message are flattened so each error stays on one log line,
                ' logged only at level 3 or above.
                If Logging > 2 Then LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (Route Lookup [1]) : " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
            End Try

            ' Ende Suche im IMPORTIERTEM Datenbestand in System.Data.DataTable
        Else
            ' Beginn Suche im SQL Server Datenbestand
            Try
                ' Each lookup opens its own connection, and Using closes it even when a query
                ' throws.
                Using connection As New SqlClient.SqlConnection(Conn_Str.ToString)
                    connection.Open()
                    Using SQL_command As System.Data.SqlClient.SqlCommand = connection.CreateCommand
                        ' This is a session setting, so it stays in force for the lookup and
                        ' default queries that follow on the same connection.
                        SQL_command.CommandText = "SET ARITHABORT ON"
                        SQL_command.ExecuteNonQuery()


                        ' SelectClause is a template whose %number% marker is replaced by the
                        ' number with single quotes and percent signs removed.
                        SQL_command.CommandText = SelectClause.Replace("%number%", Number.Replace("'", "").Replace("%", ""))

                        Using SQL_Reader As SqlClient.SqlDataReader = SQL_command.ExecuteReader
                            Dim RegExValue As String
                            Dim Route As String

                            ' Every returned row with a non-empty URI is appended in reader order,
                            ' so several candidate routes can come back. Columns here are 0 RegEx
                            ' and 1 URI.
                            While SQL_Reader.Read
                                RegExValue = Trim(If(IsDBNull(SQL_Reader(0)), "^.*$", SQL_Reader(0)))
                                Route = Trim(If(IsDBNull(SQL_Reader(1)), "", SQL_Reader(1)))
                                If RegExValue = "NULL" Then RegExValue = "^.*$"
                                If Route <> "" Then
                                    If Output Is Nothing Then
                                        ReDim Output(0)
                                    Else
                                        ' Grows the array by one. A length of 1 gives upper bound
                                        ' 1 and so length 2, keeping the earlier entries.
                                        ReDim Preserve Output(Output.Length)
                                    End If
                                    Output(Output.Length - 1).RegEx = RegExValue.ToLowerInvariant
                                    Output(Output.Length - 1).URI = Route
                                End If
                            End While

                        End Using

                        ' ENUM is run only after the first reader is disposed and only when no SQL
                        ' row gave a route.
                        If ENUMLookupEnabled = True AndAlso (Output Is Nothing) Then
                            Dim ENUMRoute As String = ENUMResolver(Number)
                            If ENUMRoute <> "" AndAlso ENUMRoute <> "Non numeric Id" Then
                                ReDim Output(0)
                                Output(0).URI = ENUMRoute
                                Output(0).RegEx = "^.*$"
                            End If
                        End If

                        ' Unlike the table path, the SQL default route is used only when
                        ' EnableDefaultRoute is set.
                        If (Output Is Nothing) AndAlso (EnableDefaultRoute = True) Then

                            ' The command object is reused. This works because the previous reader
                            ' was closed by its Using block, and a connection cannot run a new
                            ' command while a reader is still open on it.
                            SQL_command.CommandText = "select [RegEx], [URI] From [%tablename%] with (NOLOCK) where [Prefix]='default'"
                            SQL_command.CommandText = SQL_command.CommandText.Replace("%tablename%", TableName)

                            Using SQL_DefaultRoute_Reader As SqlClient.SqlDataReader = SQL_command.ExecuteReader
                                Dim RegExValue As String
                                Dim Route As String
                                While SQL_DefaultRoute_Reader.Read
                                    RegExValue = Trim(If(IsDBNull(SQL_DefaultRoute_Reader(0)), "^.*$", SQL_DefaultRoute_Reader(0)))
                                    Route = Trim(If(IsDBNull(SQL_DefaultRoute_Reader(1)), "", SQL_DefaultRoute_Reader(1)))
                                    If RegExValue = "NULL" Then RegExValue = "^.*$"
                                    If Route <> "" Then
                                        If Output Is Nothing Then
                                            ReDim Output(0)
                                        Else
                                            ReDim Preserve Output(Output.Length)
                                        End If
                                        Output(Output.Length - 1).RegEx = RegExValue.ToLowerInvariant
                                        Output(Output.Length - 1).URI = Route
                                    End If
                                End While

                            End Using
                        End If

                    End Using
                End Using

            Catch ex As Exception
                If Logging > 2 Then LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (Route Lookup [2]) : " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
            End Try
        End If
        ' Ende Suche im SQL Server Datenbestand
        Return Output
    End Function

    ''' <summary>
    ''' Sends an ENUM NAPTR query over UDP and rewrites the number using the first
    ''' "!pattern!sip:...!" rule found in a reply. It returns "" when no reply matches or every
    ''' attempt fails, and "Non numeric Id" when the number contains letters.
    ''' </summary>
    Private Shared Function ENUMResolver(ByVal E164Address As String) As String
        Dim DNSSOCK As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        ' Only letters a–z in either case produce the sentinel. Digits and any other symbols stay
        ' in the query name.
        Dim NonNumericId As Regex = New Regex("[a-z]", RegexOptions.IgnoreCase)
        DNSSOCK.Bind(New IPEndPoint(IPAddress.Any, 0))
        ' A ReceiveFrom that waits longer than 3000 ms throws a SocketException. The Catch below
        ' then moves on to the next DNS server, or ends the lookup in the loopback branch.
        DNSSOCK.ReceiveTimeout = 3000
        Dim Output As String
        Output = ""

        ' Unless PreferredIP is loopback, every IPv4 DNS server of every adapter in the
        ' AllNetworkInterfaces snapshot is queried in turn, and the first matching answer wins.
        If PreferredIP <> "127.0.0.1" Then
            For Each Adapter In TSRServer.AllNetworkInterfaces
                Dim Properties As System.Net.NetworkInformation.IPInterfaceProperties = Adapter.GetIPProperties()
                Dim DNSServers As System.Net.NetworkInformation.IPAddressCollection = Properties.DnsAddresses
                If DNSServers.Count > 0 Then
                    For Each DNSServer In DNSServers
                        Try
                            If (DNSServer.AddressFamily = Net.Sockets.AddressFamily.InterNetwork) Then ' Needs to be IPv4

                                ' DNS header: transaction ID, flags, one question, no answer/authority/additional RRs
                                Dim Query() As Byte = {0, 51, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0}
                                ' Query type NAPTR, class IN
                                Dim DNSRecord() As Byte = {0, 35, 0, 1}

                                ' The name is built in DNS wire format, where each label is
                                ' preceded by its length. Every digit is a one-character label
                                ' (Chr(1)), and "e164" and "arpa" each get Chr(4).
                                Dim ResolveUrl As String = Chr(1)
                                E164Address = E164Address.Replace("+", "").Replace(" ", "").Replace("-", "")
                                If NonNumericId.Match(E164Address).Success = True Then
                                    Output = "Non numeric Id"
                                    DNSSOCK.Close()
                                    Return Output
                                End If

                                ' Digits are taken in reverse order. Example: "123" gives the
                                ' labels 3, 2, 1, e164, arpa, which is 16 bytes of name.
                                For i As Integer = 0 To E164Address.Length - 1

                                    If i <> E164Address.Length - 1 Then
                                        ResolveUrl = ResolveUrl & E164Address.Chars(E164Address.Length - 1 - i) & Chr(1)
                                    Else
                                        ResolveUrl = ResolveUrl & E164Address.Chars(E164Address.Length - 1 - i) & Chr(4) & "e164" & Chr(4) & "arpa"
                                    End If
                                Next

                                ' ReDim takes an upper bound, so the array grows to 17 + name
                                ' length bytes. For "123" that is 33: header 0–11, name 12–27, and
                                ' byte 28 left at zero, which ends the name. Bytes 29–32 hold the
                                ' type and class.
                                ReDim Preserve Query(Query.Length + ResolveUrl.Length + 4)
                                Array.Copy(System.Text.Encoding.ASCII.GetBytes(ResolveUrl), 0, Query, 12, ResolveUrl.Length)
                                Array.Copy(DNSRecord, 0, Query, 13 + ResolveUrl.Length, 4)

                                Dim DNSServerEP As New System.Net.IPEndPoint(DNSServer, 53)
                                Dim DNSSendTime As DateTime = Now
                                ' The query goes to port 53 on each server, and the send time is
                                ' recorded so the 5-second limit below can be measured.
                                DNSSOCK.SendTo(Query, 0, Query.Length, SocketFlags.None, DNSServerEP)

                                Do
                                    Dim myData(1023) As Byte
                                    DNSSOCK.ReceiveFrom(myData, 0, myData.Length, SocketFlags.None, DNSServerEP)
                                    ' The whole 1024-byte buffer is decoded as text and trailing
                                    ' zero bytes are trimmed. The NAPTR rule is then found by text
                                    ' matching, not by parsing the DNS reply.
                                    Dim myResponse As String = System.Text.Encoding.UTF8.GetString(myData)
                                    Dim textchunk As String = myResponse.Trim(vbNullChar)

                                    ' Group 2 is the rule's match pattern and group 4 its "sip:"
                                    ' replacement. Example: a rule "!^.*$!sip:...!" replaces the
                                    ' whole "+123" with the SIP URI.
                                    Dim NAPTRMatching As New Regex("(!)([^!]+)(!)(sip:.+)(!)", RegexOptions.IgnoreCase)
                                    If NAPTRMatching.Match(textchunk).Success = True Then
                                        DNSSOCK.Close()
                                        ' The number is prefixed with "+" again, since the NAPTR
                                        ' patterns are applied to the full E.164 form.
                                        Output = Regex.Replace("+" & E164Address, NAPTRMatching.Match(textchunk).Groups(2).ToString, NAPTRMatching.Match(textchunk).Groups(4).ToString)
                                        Return Output
                                    Else
                                        Thread.Sleep(100)
                                        ' Replies that contain no rule are skipped until more than
                                        ' 5 seconds have passed since the send. A receive timeout
                                        ' instead ends the loop through the exception.
                                        If Now.Subtract(DNSSendTime).TotalSeconds > 5 Then
                                            Exit Do
                                        End If
                                    End If
                                Loop

                            End If
                        Catch

                        End Try
                    Next
                End If
            Next
        Else
            Try
                ' DNS header: transaction ID, flags, one question, no answer/authority/additional RRs
                Dim Query() As Byte = {0, 51, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0}
                ' Query type NAPTR, class IN
                Dim DNSRecord() As Byte = {0, 35, 0, 1}

                Dim ResolveUrl As String = Chr(1)
                E164Address = E164Address.Replace("+", "").Replace(" ", "").Replace("-", "")
                If NonNumericId.Match(E164Address).Success = True Then
                    Output = "Non numeric Id"
                    DNSSOCK.Close()
                    Return Output
                End If

                For i As Integer = 0 To E164Address.Length - 1

                    If i <> E164Address.Length - 1 Then
                        ResolveUrl = ResolveUrl & E164Address.Chars(E164Address.Length - 1 - i) & Chr(1)
                    Else
                        ResolveUrl = ResolveUrl & E164Address.Chars(E164Address.Length - 1 - i) & Chr(4) & "e164" & Chr(4) & "arpa"
                    End If
                Next

                ReDim Preserve Query(Query.Length + ResolveUrl.Length + 4)
                Array.Copy(System.Text.Encoding.ASCII.GetBytes(ResolveUrl), 0, Query, 12, ResolveUrl.Length)
                Array.Copy(DNSRecord, 0, Query, 13 + ResolveUrl.Length, 4)

                Dim DNSServerEP As New System.Net.IPEndPoint(IPAddress.Parse("127.0.0.1"), 53)
                Dim DNSSendTime As DateTime = Now
                DNSSOCK.SendTo(Query, 0, Query.Length, SocketFlags.None, DNSServerEP)

                Do
                    Dim myData(1023) As Byte
                    DNSSOCK.ReceiveFrom(myData, 0, myData.Length, SocketFlags.None, DNSServerEP)
                    Dim myResponse As String = System.Text.Encoding.UTF8.GetString(myData)
                    Dim textchunk As String = myResponse.Trim(vbNullChar)

                    Dim NAPTRMatching As New Regex("(!)([^!]+)(!)(sip:.+)(!)", RegexOptions.IgnoreCase)
                    If NAPTRMatching.Match(textchunk).Success = True Then
                        DNSSOCK.Close()
                        Output = Regex.Replace("+" & E164Address, NAPTRMatching.Match(textchunk).Groups(2).ToString, NAPTRMatching.Match(textchunk).Groups(4).ToString)
                        Return Output
                    Else
                        Thread.Sleep(100)
                        If Now.Subtract(DNSSendTime).TotalSeconds > 5 Then
                            Exit Do
                        End If
                    End If
                Loop

            Catch

            End Try
        End If
        ' Reached on every path that did not return a match, so the socket is closed before "" is
        ' returned.
        DNSSOCK.Close()
        Return Output
    End Function
    ''' <summary>
    ''' Returns True only when some Via-style token that follows whitespace exactly equals IPString,
    ''' and a regex failure also gives False. Group 2 is the host token, which must be followed by
    ''' whitespace, ';' or ':'.
    ''' </summary>
    Function ContainsIPforVia(ByVal InputString As String, ByVal IPString As String) As Boolean
        Dim ViaHostMatching As Regex = New Regex("([UDP|TCP]\s+)([a-z|A-Z|0-9|\.|\-]+)(\s|;|:)")
        Try
            For Each Found As Match In ViaHostMatching.Matches(InputString)
                If Found.Groups(2).Value = IPString Then Return True
            Next
        Catch
            Return False
        End Try

        Return False

    End Function
    Shared Function ContainsIP(ByVal InputString As String, ByVal IPString As String) As Boolean
        Dim IPMatching As Regex = New Regex("(^|.)(\b\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}\b)(.?)")
        Try
            For Each Found As Match In IPMatching.Matches(InputString)
                If Found.Groups(2).Value = IPString Then Return True
            Next
        Catch
            Return False
        End Try

        Return False

    End Function
    Private Shared Function IsIpValid(ByVal ipAddress As String) As Boolean
        Try

            If ipAddress = "0.0.0.0" Then
                Return True
            End If

            Dim pattern As String = "^\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}$"
            Dim ipRegex As Regex = New Regex(pattern)

            If ipRegex.IsMatch(ipAddress) Then
                Dim subs As String()
                subs = ipAddress.Split(".")

                If Convert.ToInt32(subs(0)) = 0 OrElse Convert.ToInt32(subs(0)) > 255 Then
                    Return False
                End If

                If Convert.ToInt32(subs(1)) > 255 Then
                    Return False
                End If

                If Convert.ToInt32(subs(2)) > 255 Then
                    Return False
                End If

                If Convert.ToInt32(subs(3)) > 255 Then
                    Return False
                End If

                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Decodes %XX escapes, turns control characters into spaces and collapses whitespace runs.
    ''' Example: "a%20%20b%0D%0Ac" becomes "a b c".
    ''' </summary>
    Public Shared Function CleanString(ByVal input As String) As String
        Dim Current As Integer
        Dim Output As String
        Current = 0
        Output = ""
        While Current < input.Length
            ' The length check makes sure two characters follow the '%'. A trailing "%4" is
            ' therefore copied as is.
            If input.Chars(Current) = "%" AndAlso (input.Length - Current >= 3) Then
                If System.Text.RegularExpressions.Regex.Match(input.Chars(Current + 1), "[A-F|\d]").Success = True AndAlso System.Text.RegularExpressions.Regex.Match(input.Chars(Current + 2), "[A-F|\d]").Success = True Then
                    ' Only uppercase hex letters and digits are decoded. The decoded character is
                    ' appended without the control check, so a decoded CR or LF is left for the
                    ' final whitespace collapse.
                    Output = Output & Chr(CInt(("&H" & input.Chars(Current + 1) & input.Chars(Current + 2))))
                    Current = Current + 3
                Else
                    Output = Output & input.Chars(Current)
                    Current = Current + 1
                End If
            Else

                If Char.IsControl(input.Chars(Current)) Then
                    Output = Output & " "
                    Current = Current + 1
                Else
                    Output = Output & input.Chars(Current)
                    Current = Current + 1
                End If

            End If
        End While

        ' Runs of whitespace, including decoded tabs and line breaks, become one space. Leading
        ' and trailing spaces are kept.
        Output = System.Text.RegularExpressions.Regex.Replace(Output, "\s+", " ")
        Return Output

    End Function

    ''' <summary>
    ''' True when Dns.GetHostEntry succeeds for the name or address. This is a blocking lookup, and
    ''' any exception gives False.
    ''' </summary>
    Function Resolves(ByVal input As String) As Boolean
        Try
            Dim output As String = System.Net.Dns.GetHostEntry(input).ToString

        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The text is encoded as ASCII before hashing, so non-ASCII characters hash as '?'. For ASCII
    ''' text the result equals the byte overload's: 32 lowercase hex characters.
    ''' </summary>
    Private Shared Function Generatehash(ByVal SourceText As String) As String
        Return BitConverter.ToString(getMd5Hash(System.Text.Encoding.ASCII.GetBytes(SourceText))).Replace("-", "").ToLower
    End Function
    ''' <summary>
    ''' Splits a comma-separated list of key=value pairs into a Hashtable. Keys are trimmed and
    ''' lowercased, and values have all double quotes removed. Example: realm="sip", nonce="abc"
    ''' gives realm→sip and nonce→abc.
    ''' </summary>
    Function ParseAH(ByVal Input As String) As Hashtable
        ParseAH = New Hashtable
        Dim Slice As String

        For i As Integer = 0 To Input.Split(",").Length - 1
            Slice = Input.Split(",").GetValue(i).ToString
            ' Only the first '=' separates key and value, so values containing '=' are kept whole.
            ' A slice with no '=' throws on GetValue(1), and a repeated key makes Hashtable.Add
            ' throw.
            ParseAH.Add(Slice.Split("=").GetValue(0).ToString.Trim.ToLowerInvariant, Split(Slice, "=", 2).GetValue(1).ToString.Replace("""", "").Trim())
        Next

        Return ParseAH

    End Function

    ''' <summary>
    ''' Refreshes the AllNetworkInterfaces snapshot that ENUMResolver walks for DNS servers, then
    ''' calls GetIPList.
    ''' </summary>
    Private Sub AddressChangedCallback(ByVal sender As Object, ByVal e As EventArgs)
        AllNetworkInterfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces

        GetIPList()

    End Sub
    ''' <summary>
    ''' Returns the value of Key in Section, or sDefault. Section and key names are compared without
    ''' case, and a missing file throws from the StreamReader.
    ''' </summary>
    Private Shared Function sGetINI(ByVal INIFile As String, ByVal Section As String, ByVal Key As String, ByVal sDefault As String, ByVal Numeric As Boolean) As String

        Dim reader As New StreamReader(INIFile)
        ' Lines are split on CRLF only, so a file with bare LF endings is read as a single line.
        Dim ini As String() = System.Text.RegularExpressions.Regex.Split(reader.ReadToEnd(), "\r\n")
        Dim rgEq As Regex = New Regex("=")
        Dim CurrentSection As String = ""
        sGetINI = sDefault
        reader.Close()

        For Each line As String In ini

            ' On reaching a new header while the target section is current, the search stops. Keys
            ' are therefore looked up only inside the target section.
            If System.Text.RegularExpressions.Regex.Match(line, "^\s*\[.*\]\s*$").Success Then
                If CurrentSection.ToLowerInvariant.Replace(" ", "") = "[" & Section.ToLowerInvariant & "]" Then
                    Exit For
                Else
                    CurrentSection = line.Trim
                End If

            End If
            ' The key is the trimmed text before the first '=', and the value is everything after
            ' it.
            If rgEq.Split(line, 2).GetValue(0).ToString.Trim.ToLowerInvariant = Key.ToLowerInvariant Then
                If CurrentSection.ToLowerInvariant = "[" & Section.ToLowerInvariant & "]" Then
                    sGetINI = rgEq.Split(line, 2).GetValue(1).ToString.Trim

                    ' Values are cut to 512 characters before any numeric check.
                    If sGetINI.Length > 512 Then sGetINI = sGetINI.Substring(0, 512)
                    ' Numeric values are normalised through Integer.Parse, so " +07" becomes "7",
                    ' and text that does not parse falls back to sDefault.
                    If Numeric = True Then
                        Try
                            sGetINI = CStr(Integer.Parse(sGetINI))
                        Catch
                            sGetINI = sDefault
                        End Try
                    End If
                    ' An empty value also returns sDefault. In every case the first matching key
                    ' ends the search.
                    If sGetINI <> "" Then
                        Exit For
                    Else
                        sGetINI = sDefault
                        Exit For
                    End If
                End If
            End If
        Next


    End Function
    ''' <summary>
    ''' Uses at most the first 17 characters, putting those at even positions first and those at odd
    ''' positions after, then removing dashes. Example: with empty input, "z9hG4bK" becomes
    ''' "zh4K9Gb". The same input always gives the same result.
    ''' </summary>
    Public Shared Function GenerateBranch(ByVal Input As String) As String
        Dim Output1, Output2 As String
        Output1 = ""
        Output2 = ""
        If Input = "" Then Input = "z9hG4bK"
        For i As Integer = 0 To Input.Length - 1
            If i > 16 Then Exit For
            If i Mod 2 = 0 Then
                Output1 = Output1 & Input.Chars(i)
            Else
                Output2 = Output2 & Input.Chars(i)
            End If
        Next
        Return (Output1 & Output2).Replace("-", "")
    End Function

    ''' <summary>
    ''' Return codes: 0 means a 'Routes' object exists, 1 means it does not, 2 means the connection
    ''' did not report Open, and 3 means a SqlException occurred. Other exception types reach the
    ''' caller.
    ''' </summary>
    Private Function TestSQLConnection() As Integer
        Try
            Using connection As New SqlClient.SqlConnection(Conn_Str.ToString)
                connection.Open()
                If connection.State = ConnectionState.Open Then
                    Using Test_command As System.Data.SqlClient.SqlCommand = connection.CreateCommand
                        Test_command.CommandTimeout = Conn_Str.ConnectTimeout
                        ' The query counts entries named Routes in sysobjects, with the command
                        ' timeout set to the connection string's connect timeout.
                        Test_command.CommandText = "SELECT Count(*) from sysobjects where name='Routes'"

                        Dim rowCount As Integer = Test_command.ExecuteScalar
                        If rowCount <> 0 Then
                            connection.Close()
                            Return 0
                        Else
                            connection.Close()
                            Return 1
                        End If

                    End Using
                Else
                    Return 2
                End If

            End Using
        Catch ex As System.Data.SqlClient.SqlException
            Return 3
        End Try

    End Function

End Class
