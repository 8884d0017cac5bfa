#Region "Imports"
Imports System.Configuration.Install
Imports System.Data.SqlTypes

Imports System.IO
Imports System.Net
Imports System.Net.Dns
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Security
Imports System.ServiceProcess
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Text.Encoding
Imports System.Timers
Imports Microsoft.Win32
Imports System.Threading
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math
Imports System.Security.Principal

#End Region

Partial Public Class TSRServer
    Inherits System.ServiceProcess.ServiceBase

    Partial Public Class HTTPSession

#Region "Routes"

        ''' <summary>
        ''' Builds the Routes page as one HTML string: a prefix filter form, a list of up to 20
        ''' matching prefixes, the RouteEntry panel filled with the selected route's prefix, regex
        ''' and URI, a message box, and Reset and Save buttons. Rows come from the in-memory
        ''' RoutesTable or from SQL Server. An empty prefix selects the first listed row; otherwise
        ''' the row whose prefix equals it is selected.
        ''' </summary>
        Private Shared Function DisplayRoutes(Selection As String, prefix As String, Message As String) As String

            ' Stays True until the first row is selected, so when no prefix was requested only the
            ' first listed row is auto-selected.
            Dim showfrmdetails As Boolean = True
            ' The %Message% placeholder is replaced at the very end, after either data branch has
            ' set Message.
            Dim MsgBoxOut As String = "<br />" & ControlChars.CrLf &
                                      "<table class=""mytable"" width=""678""><tr><td class=""bga""><div id=""Message"" style=""font-size: 10pt; font-family: Arial, Serif;"">&nbsp;%Message%&nbsp;</div></td></tr></table>"
            Dim RowPrefix As String
            Dim RouteList As String = ""
            Dim Routes As String
            ' These defaults are what the entry panel shows when no listed row matches the
            ' requested prefix. A null regex also falls back to "^.*$", which matches any string.
            Dim regx As String = "^.*$"
            Dim uri As String = ""

            ' The %selection% and %routelist% placeholders are filled after the list is built. The
            ' right-hand cell is left open here for the entry panel and is closed in the Return
            ' statement.
            Routes = "<form name=""FilterForm"" method=""post"" action=""/Routes"">&nbsp;" &
                     "Prefix: <input name=""Selection"" type=""text"" autofocus required placeholder=""Enter filter criteria"" style=""width: 92px; text-align: right; font-size: 10pt; font-family: Arial, Serif;"" value=""%selection%"" />&nbsp;" &
                     "<input name=""Filter"" type=""submit"" value=""Filter"" style=""font-size: 10pt; font-family: Arial, Serif"" size="""" /></form>" &
                     "<table style=""width: 680px; height: 270px;"">" &
                     "<tr><td style=""width: 190px; vertical-align: top; text-align: center;"">%routelist%</td>" &
                     "<td style=""width: 481px; vertical-align: top;"">"

            'Constant RouteEntry Panel 
            Dim RouteEntryPanel As String = ""
            ' The panel text is appended to Routes before the %prefix%, %regex% and %uri%
            ' replacements, so any of those placeholders it contains are filled in as well.
            Dim ResourceReader As New EmbeddedResourceReader
            RouteEntryPanel = ResourceReader.GetFromResources("TSRServer.RouteEntry.txt")

            ' A value of 0 selects the in-memory DataTable; any other value queries the SQL Server
            ' table named by TableName.
            If UseSQLServer = 0 Then

                Dim row() As DataRow
                Dim RowsFound As Integer = 0
                If Not Selection = "" Then
                    ' Quotes, semicolons and percent signs are removed, and a trailing * wildcard
                    ' turns the filter into a starts-with match. For example, "49" becomes Prefix
                    ' like '49*'.
                    row = RoutesTable.Select("Prefix like '" & Selection.Replace("'", "").Replace(";", "").Replace("%", "") & "*'")
                Else
                    ' With no selection, the bare wildcard returns the rows without any prefix
                    ' restriction.
                    row = RoutesTable.Select("Prefix like '%'")
                End If

                ' Only the first 20 rows are listed. For example, 35 matches show 20 rows plus a
                ' warning asking for a more specific filter.
                If row.Length > 20 Then
                    RowsFound = 20
                    Message = "There are more than 20 records matching your criteria, be more specific."
                Else
                    RowsFound = row.Length
                End If

                If RowsFound > 0 Then
                    For i As Integer = 0 To RowsFound - 1
                        Dim hit As Boolean = False
                        ' Columns are read by position: 0 is the prefix, 1 the regex and 2 the
                        ' URI. A null prefix becomes an empty string.
                        RowPrefix = Trim(If(IsDBNull(row(i)(0)), "", row(i)(0)))
                        ' After the first auto-selection, prefix holds that row's value. Every
                        ' later row with the same prefix is therefore also bolded, and the last
                        ' such row's regex and URI are the ones shown.
                        If RowPrefix = prefix OrElse (showfrmdetails AndAlso prefix = "") Then
                            showfrmdetails = False
                            prefix = RowPrefix
                            regx = Trim(If(IsDBNull(row(i)(1)), "^.*$", row(i)(1)))
                            uri = Trim(If(IsDBNull(row(i)(2)), "", row(i)(2)))
                            hit = True
                        End If
                        ' Each row links back to the Routes page twice: pfx selects the prefix,
                        ' and pdx (on the delete icon) targets it for deletion. The prefix is
                        ' HTML-encoded in both the link and the text.
                        RouteList = RouteList &
                                 "<tr>" &
                                 "<td class=""bga"" style=""text-align: left;""><font face=""Arial"" size=""2"">" &
                                 "<a href=""Routes?pfx=" & WebUtility.HtmlEncode(RowPrefix) & """>" &
                                 If(hit, "<b>", "") & WebUtility.HtmlEncode(RowPrefix) & If(hit, "</b>", "") & "</a></font></td>" &
                                 "<td class=""bga"" align=""center"" width=""20""><a href=""/Routes?pdx=" & WebUtility.HtmlEncode(RowPrefix) & """>" &
                                 "<img src=""delete.png"" alt=""Delete"" align=""absmiddle"" border=""0"" height=""16"" width=""16"" onmouseover=""Delete_On_MouseOver();""></a></td>" &
                                 "</tr>"
                    Next
                End If
                ' A non-empty list is wrapped in a scrollable table with a Prefix header. An empty
                ' list gets the header alone plus a notice, and its message replaces any earlier
                ' one.
                If Not RouteList = "" Then
                    RouteList = "<table class=""sortable"" style=""display: block; height: 271px; overflow: auto; width: 188px; border-width: 1px; border-spacing: 2px; border-color: #FFFFFF; border-collapse: collapse; background-color: #FFFFFF"">" &
                             "<tr><td class=""bgb"" align=""center"" colspan=""3"" width=""184""><font color=""#FFFFFF"" face=""Arial"" size=""2""><b>Prefix</b></font></td></tr>" & RouteList & "</table>"
                Else
                    RouteList = "<table class=""mytable"" width=""100%""><tr><td class=""bgb"" align=""center""><font color=""#FFFFFF"" face=""Arial"" size=""2""><b>Prefix</b></font></td></tr></table>&nbsp;No matching record found"
                    Message = "There is not any route profile matching filter criteria."
                End If
                If Message = "" AndAlso RowsFound = 0 Then Message = "Routes table could not be found in TSRServer.db"

            Else 'if UseSQLServer

                ' Any failure opening the connection or reading rows is caught below. Its text
                ' becomes the page message, and the page is still rendered with whatever rows were
                ' gathered.
                Try
                    Using connection As New SqlConnection(Conn_Str.ToString)
                        connection.Open()

                        Using command As SqlCommand = connection.CreateCommand

                            If Not Selection = "" Then
                                ' TOP 21 fetches one row more than is displayed so that the
                                ' overflow check below can tell whether more than 20 prefixes
                                ' match. The parameter gets a trailing % so LIKE does a
                                ' starts-with match, and ORDER BY keeps the list sorted.
                                command.CommandText = "Select TOP 21 * From [%tablename%] where Prefix like @Selection order by Prefix"
                                command.Parameters.AddWithValue("@Selection", Selection.Replace("'", "").Replace("%", "") & "%")
                            Else
                                command.CommandText = "Select TOP 21 * from [%tablename%] order by Prefix"
                            End If

                            ' SQL parameters cannot stand in for table names, so the configured
                            ' table name is spliced into the bracketed placeholder as text.
                            command.CommandText = command.CommandText.Replace("%tablename%", TableName)

                            If Not command.CommandText = "" Then
                                Using reader As SqlDataReader = command.ExecuteReader
                                    If reader.HasRows Then
                                        Dim RowNumber As Integer = 1
                                        ' RowNumber is tested before Read, so the loop stops after
                                        ' 20 rows without consuming the 21st.
                                        While RowNumber <= 20 AndAlso reader.Read()
                                            Dim hit As Boolean = False
                                            ' Values are read by column position as in the
                                            ' DataTable branch. The If yields an Object that Trim
                                            ' turns into a string.
                                            RowPrefix = Trim(If(reader(0) Is DBNull.Value OrElse reader(0) Is Nothing, "", reader(0)))
                                            If RowPrefix = prefix OrElse (showfrmdetails AndAlso prefix = "") Then
                                                showfrmdetails = False
                                                prefix = RowPrefix
                                                regx = Trim(If(reader(1) Is DBNull.Value OrElse reader(1) Is Nothing, "^.*$", reader(1)))
                                                uri = Trim(If(reader(2) Is DBNull.Value OrElse reader(2) Is Nothing, "", reader(2)))
                                                hit = True
                                            End If
                                            RouteList = RouteList &
                                                     "<tr>" &
                                                     "<td class=""bga"" style=""text-align: left;""><font face=""Arial"" size=""2"">" &
                                                     "<a href=""Routes?pfx=" & WebUtility.HtmlEncode(RowPrefix) & """>" &
                                                     If(hit, "<b>", "") & WebUtility.HtmlEncode(RowPrefix) & If(hit, "</b>", "") & "</a></font></td>" &
                                                     "<td class=""bga"" align=""center"" width=""20""><a href=""/Routes?pdx=" & WebUtility.HtmlEncode(RowPrefix) & """>" &
                                                     "<img src=""delete.png"" alt=""Delete"" align=""absmiddle"" border=""0"" height=""16"" width=""16"" onmouseover=""Delete_On_MouseOver();""></a></td>" &
                                                     "</tr>"
                                            RowNumber += 1
                                        End While
                                        ' After a full 20 rows, RowNumber is 21 and one more Read
                                        ' probes for a 21st row. If the query returned 21 rows,
                                        ' the warning is set; with exactly 20, Read returns False
                                        ' and no warning is set.
                                        If RowNumber > 20 AndAlso reader.Read() Then
                                            Message = "There are more than 20 records matching your criteria, be more specific."
                                        End If
                                    End If
                                End Using
                                ' Uses the same wrapping and empty-list handling as the DataTable
                                ' branch.
                                If Not RouteList = "" Then
                                    RouteList = "<table class=""sortable"" style=""display: block; height: 271px; overflow: auto; width: 188px; border-width: 1px; border-spacing: 2px; border-color: #FFFFFF; border-collapse: collapse; background-color: #FFFFFF"">" &
                                             "<tr><td class=""bgb"" align=""center"" colspan=""3"" width=""184""><font color=""#FFFFFF"" face=""Arial"" size=""2""><b>Prefix</b></font></td></tr>" & RouteList & "</table>"
                                Else
                                    RouteList = "<table class=""mytable"" width=""100%""><tr><td class=""bgb"" align=""center""><font color=""#FFFFFF"" face=""Arial"" size=""2""><b>Prefix</b></font></td></tr></table>&nbsp;No matching record found"
                                    Message = "There is not any route profile matching filter criteria."
                                End If
                            Else
                                If Message = "" Then Message = "Select a route entry or create a route profile."
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    ' Line breaks are flattened so that the exception text fits on one line of the
                    ' message box.
                    Message = ex.Message.Replace(ControlChars.CrLf, " ")

                End Try
            End If

            Routes += RouteEntryPanel
            ' The list can still be empty here if the SQL branch threw before building it, so a
            ' non-breaking space keeps the cell from collapsing.
            If Not RouteList = "" Then
                Routes = Routes.Replace("%routelist%", RouteList)
            Else
                Routes = Routes.Replace("%routelist%", "&nbsp;")
            End If
            ' All values are HTML-encoded. Each field placeholder is replaced by a whole
            ' value="..." attribute, so the placeholders must sit inside the input tags where an
            ' attribute belongs.
            Routes = Routes.Replace("%selection%", WebUtility.HtmlEncode(Selection))
            Routes = Routes.Replace("%prefix%", "value=""" & WebUtility.HtmlEncode(prefix) & """")
            Routes = Routes.Replace("%regex%", "value=""" & WebUtility.HtmlEncode(regx) & """")
            Routes = Routes.Replace("%uri%", "value=""" & WebUtility.HtmlEncode(uri) & """")

            ' Closes the table and the cell opened in Routes, then appends the message box. The
            ' Reset and Save buttons start disabled.
            Return Routes & "</td></tr></table>" &
                   MsgBoxOut.Replace("%Message%", Message) &
                   "<p align=""right"">" &
                   "<input name=""Reset"" type=""reset"" value=""Reset"" style=""font-size: 10pt; font-family: Arial, Serif;"" disabled=""disabled"" onclick=""FormReset();"" />&nbsp;" &
                   "<input name=""Save"" type=""submit"" value=""Save"" disabled=""disabled"" style=""font-size: 10pt; font-family: Arial, Serif;"" /></td></p>" &
                   "</form>"

        End Function
#End Region

        'Handles client connection request
        Partial Private Class ProcessRequestClass 'one instance of this class for each new connected client

#Region "Declarations"

            ''' <summary>
            ''' Set by the constructor. Its socket is wrapped by serverSockStream in ProcessRequest.
            ''' </summary>
            Private MyHTTPclient As TcpClient
            ''' <summary>
            ''' Created with ownsSocket set to True, so closing this stream also closes the client's
            ''' socket.
            ''' </summary>
            Private serverSockStream As NetworkStream
            Private MyCultureInfo As CultureInfo = New CultureInfo("en-US")

#End Region

#Region "Functions"
            ''' <summary>
            ''' The right-to-left match captures the text after the last dot; for example,
            ''' "css/site.min.css" gives "css". A path without a dot yields an empty extension,
            ''' which falls through to text/html unless ContentTypes has an empty key.
            ''' </summary>
            Private Function getContentType(ByVal httpRequest As String) As String
                ' Get the http extension (e.g. .html/.js/.css)
                Dim extension As String = Regex.Match(httpRequest, "([^\.]+\.)([^\.]+)($)", RegexOptions.RightToLeft).Groups(2).Value
                ' see if it exists into the hashtable
                If ContentTypes.ContainsKey(extension) Then
                    Return ContentTypes(extension)
                Else
                    Return "text/html"
                End If

            End Function

#End Region

            ''' <summary>
            ''' Only stores the client; no socket I/O happens until ProcessRequest is called.
            ''' </summary>
            Sub New(MyHTTPclient As TcpClient)
                'Preapare for client connection
                Me.MyHTTPclient = MyHTTPclient
            End Sub

            ''' <summary>
            ''' Reads one request from the client, then checks its LogID cookie against the shared
            ''' LogID. Authenticated GET and POST requests become a page name, optionally followed
            ''' by ";;" and form data, which is passed to sendHTMLResponse. Other requests receive
            ''' the login page or, after a correct password, the default page.
            ''' </summary>
            Public Sub ProcessRequest() ' Handles client HTTP session

                Dim HTTPmethod As String
                Dim HTTPcommand As String = "" 'keeps complete HTTP request incl. HTTP header
                Dim RequestLogID As String = ""
                ' The request is read in 1024-byte chunks and accumulated in SourceStream. For
                ' example, a 2500-byte request takes reads of 1024, 1024 and 452 bytes.
                Dim SocketBuffer(1023) As Byte
                Dim NumOfBytes As Integer
                Dim SourceStream As New StringBuilder

                Try
                    serverSockStream = New NetworkStream(MyHTTPclient.Client, FileAccess.ReadWrite, True)
                    ' A read that waits longer than 10 seconds throws an IOException, which is
                    ' handled by the first Catch below.
                    serverSockStream.ReadTimeout = 10000
                    serverSockStream.WriteTimeout = 10000

                    If serverSockStream.CanRead Then
                        Do
                            ' Read the socket stream as a stream of bytes into the buffer
                            NumOfBytes = serverSockStream.Read(SocketBuffer, 0, SocketBuffer.Length)
                            ' Appends the decoded bytes to the request text
                            SourceStream.AppendFormat("{0}", System.Text.Encoding.UTF8.GetString(SocketBuffer, 0, NumOfBytes))
                            ' Tells the thread to sleep for a bit to allow reads to occur
                            Thread.Sleep(150)
                        Loop While serverSockStream.DataAvailable 'Does NIC have additional bytes to place on the wire
                    End If

                Catch ex As System.IO.IOException
                    ' The socket is closed only when nothing was received. Partial data from a
                    ' timed-out read is still processed below.
                    If SourceStream.ToString.Trim = "" Then
                        'Nothing to do at moment
                        If MyHTTPclient.Client IsNot Nothing Then
                            If MyHTTPclient.Client.Connected Then
                                MyHTTPclient.Client.Close()
                            End If
                        End If
                    End If
                Catch
                    'Internet browser connection error
                End Try

                ' Trailing null characters are stripped so that a request made only of padding
                ' counts as empty.
                If SourceStream.Length > 0 Then HTTPcommand = SourceStream.ToString.Trim(ControlChars.NullChar)
                If HTTPcommand.Length > 0 Then
                    Try
                        ' Group 2 takes everything after the last "LogID=" on the Cookie line, up
                        ' to its carriage return. Any cookies listed after LogID become part of
                        ' the captured value.
                        If Regex.IsMatch(HTTPcommand, "Cookie\s*:(.*)LogID=(.*)[\r|$]", RegexOptions.Multiline) Then 'Is LogID included in HTTP request ?

                            RequestLogID = Regex.Match(HTTPcommand, "Cookie\s*:(.*)LogID=(.*)[\r|$]", RegexOptions.Multiline).Groups(2).ToString 'Get LogID contents

                            ' A match with the shared LogID means a login has already succeeded
                            ' with this cookie value. Any other value is treated as a login
                            ' attempt.
                            If RequestLogID = LogID Then 'yes it's ok !

                                Dim RequestedURI As String = ""
                                Dim QueryString As String = ""
                                ' For "POST /Routes?pfx=49 HTTP/1.1", the method is POST,
                                ' QueryString is "pfx=49" and RequestedURI is "routes".
                                ' RequestedURI is lower-cased only when a query is present, so
                                ' later checks lower-case it again.
                                Dim RequestWords() As String = HTTPcommand.Trim.Split(" ")
                                HTTPmethod = RequestWords(0).Trim.ToUpper
                                If HTTPmethod.Equals("GET") OrElse HTTPmethod.Equals("POST") Then

                                    RequestedURI = RequestWords(1).Trim
                                    If RequestedURI.StartsWith("/") Then
                                        RequestedURI = RequestedURI.Substring(1)
                                    End If
                                    If RequestedURI.Contains("?") Then ' Get the parameters if any
                                        QueryString = RequestedURI.Split("?").GetValue(1).ToString
                                        RequestedURI = RequestedURI.Split("?").GetValue(0).ToString.ToLowerInvariant
                                    End If

                                    ' Decide what page will be served to user, according to its HTTP request
                                    If RequestedURI.EndsWith("/") OrElse RequestedURI.Equals("") Then
                                        sendHTMLResponse("Default")
                                        Exit Sub
                                    End If

                                    ' Unknown .js paths fall back to the default page. Any other
                                    ' unknown path is still passed on to sendHTMLResponse.
                                    If Not httpMenuOptions.ContainsKey(RequestedURI.ToLowerInvariant) Then
                                        If RequestedURI.EndsWith(".js") Then
                                            sendHTMLResponse("Default")
                                            Exit Sub
                                        End If
                                    End If


                                    Dim FormData As String = ""
                                    ' Each page extracts its own form data. Pages not listed here,
                                    ' and GET requests for settings, pass no data.
                                    Select Case RequestedURI.ToLowerInvariant
                                        Case "counters"
                                            ' The pattern is searched across the whole request,
                                            ' headers included, so it matches wherever
                                            ' "Reset=Reset" appears.
                                            If Regex.IsMatch(HTTPcommand, "Reset=Reset") Then
                                                FormData = "Clear"
                                            End If
                                        Case "routes"
                                            If HTTPmethod.Equals("POST") Then
                                                ' The body is the text after the first blank line.
                                                ' If it is missing, GetValue(1) throws and the outer
                                                ' handler logs it. "+" becomes a space before %2B is
                                                ' decoded, so an encoded plus survives; escapes not
                                                ' listed stay encoded. For example,
                                                ' "Regex=%5E49.*%24" becomes "Regex=^49.*$".
                                                FormData = Regex.Split(HTTPcommand, ControlChars.CrLf & ControlChars.CrLf).GetValue(1).ToString.
                                                                    Replace("+", " ").
                                                                    Replace("%3a", ":").
                                                                    Replace("%3b", ";").
                                                                    Replace("%3A", ":").
                                                                    Replace("%3B", ";").
                                                                    Replace("%24", "$").
                                                                    Replace("%5E", "^").
                                                                    Replace("%5e", "^").
                                                                    Replace("%2B", "+").
                                                                    Replace("%2b", "+").
                                                                    Replace("%5b", "[").
                                                                    Replace("%5B", "[").
                                                                    Replace("%5d", "]").
                                                                    Replace("%5D", "]").
                                                                    Replace("%28", "(").
                                                                    Replace("%29", ")").
                                                                    Replace("%5C", "\").
                                                                    Replace("%5c", "\").
                                                                    Replace("%7B", "{").
                                                                    Replace("%7b", "{").
                                                                    Replace("%7D", "}").
                                                                    Replace("%7d", "}").
                                                                    Replace("%7C", "|").
                                                                    Replace("%7c", "|").
                                                                    Replace("%3F", "?").
                                                                    Replace("%3f", "?").
                                                                    Replace("%21", "!").
                                                                    Replace("%40", "@")
                                            Else
                                                ' A GET request passes its query string unchanged,
                                                ' for example "pfx=49" from a list link.
                                                FormData = QueryString
                                            End If
                                        Case "log"
                                            If Regex.IsMatch(HTTPcommand, "Clear=Clear") Then
                                                FormData = "Clear"
                                            End If
                                        Case "settings"
                                            If HTTPmethod.Equals("POST") Then
                                                If Regex.IsMatch(HTTPcommand, "Reset=Reset") Then
                                                    FormData = "Reset"
                                                Else
                                                    ' Only colons and semicolons are decoded for
                                                    ' settings; all other escapes reach sendHTMLResponse
                                                    ' still encoded.
                                                    FormData = Regex.Split(HTTPcommand, ControlChars.CrLf & ControlChars.CrLf).GetValue(1).ToString.
                                                        Replace("%3a", ":").
                                                        Replace("%3b", ";").
                                                        Replace("%3A", ":").
                                                        Replace("%3B", ";")
                                                End If
                                            End If

                                    End Select

                                    If FormData = "" Then
                                        sendHTMLResponse(RequestedURI)
                                    Else
                                        ' The ";;" separator joins the page name and its data, for
                                        ' example "routes;;Prefix=49&Regex=^49.*$".
                                        sendHTMLResponse(RequestedURI & ";;" & FormData)
                                    End If
                                Else
                                    ' Methods other than GET and POST get the error page.
                                    sendHTMLResponse("Error")
                                End If
                            Else 'Login attempt on HTTP server
                                ' Takes the text after "Password=" on its line and removes
                                ' "&Login=Login". For example, "Password=abc&Login=Login" yields
                                ' "abc". No URL decoding is done before the comparison.
                                Dim EnteredPassword As String = Regex.Match(HTTPcommand, "Password=(.*)").Groups(1).ToString.Replace("&Login=Login", "")
                                If Not EnteredPassword = HTTPServerPassword Then
                                    ' The event log records the address without the port; the file
                                    ' log records the full endpoint and is written only when
                                    ' Logging is on.
                                    WritetoEventLog("HTTP Server login failed from " & MyHTTPclient.Client.RemoteEndPoint.ToString.Split(":").GetValue(0) & ", requesting login", EventLogEntryType.Warning)
                                    If Logging Then LogWriter(writer, DateAndTime.Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - HTTP Server login failed from " & MyHTTPclient.Client.RemoteEndPoint.ToString & ", requesting login" & vbCrLf)
                                    sendHTMLResponse("SendLogin")
                                Else
                                    ' On success, the cookie value sent with this request becomes
                                    ' the shared LogID that later requests must present.
                                    LogID = RequestLogID
                                    sendHTMLResponse("Default")
                                End If
                            End If
                        Else
                            'Empty LOGID -> is a connection to internet page and has no LogID cookie included
                            WritetoEventLog("New HTTP connection from " & MyHTTPclient.Client.RemoteEndPoint.ToString.Split(":").GetValue(0) & ", requesting login", EventLogEntryType.Warning)
                            If Logging Then LogWriter(writer, DateAndTime.Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - New HTTP connection from " & MyHTTPclient.Client.RemoteEndPoint.ToString & ", requesting login" & vbCrLf)
                            ' Requests without any LogID cookie always receive the login page.
                            sendHTMLResponse("SendLogin")
                        End If

                    Catch ex As Exception
                        ' Processing errors are written to the log file whether or not Logging is
                        ' on, and no response is sent for that request.
                        LogWriter(writer, DateAndTime.Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - (ProcessRequest) " & ex.Message.Replace(ControlChars.CrLf, " ") & vbCrLf)
                    End Try
                End If
            End Sub
        End Class
    End Class
End Class
