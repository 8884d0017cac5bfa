Imports System.Net
Imports System.Net.Mime.MediaTypeNames
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Text
Imports System.Configuration.Install
Partial Public Class TSRServer
    Inherits System.ServiceProcess.ServiceBase

    Partial Public Class HTTPSession

        Partial Private Class ProcessRequestClass
            Private Sub sendHTMLResponse(ByVal httpRequest As String)

                Dim htmlResponse As Byte() = {}
                Dim FormData As String = ""

                If Regex.Split(httpRequest, ";;").Length = 2 Then
                    FormData = Regex.Split(httpRequest, ";;").GetValue(1)
                    httpRequest = Regex.Split(httpRequest, ";;").GetValue(0)

                End If

                Try
                    If httpRequest.ToLowerInvariant.EndsWith(".js") OrElse httpRequest.ToLowerInvariant.EndsWith(".gif") OrElse httpRequest.ToLowerInvariant.EndsWith(".png") Or httpRequest.ToLowerInvariant.EndsWith(".ico") OrElse httpRequest.ToLowerInvariant.EndsWith(".css") OrElse httpRequest = "SendLogin" Then
                        htmlResponse = httpMenuOptions(httpRequest.ToLowerInvariant)

                    ElseIf httpRequest.ToLowerInvariant = "routes" Then

                        Dim Scripts As String = (New EmbeddedResourceReader).GetFromResources("TSRServer.RouteEntry.Scripts.txt")

                        If FormData <> "" _
                            AndAlso (FormData.Contains("Save=Save") _
                            OrElse FormData.Contains("Filter=Filter") OrElse FormData.Contains("pdx=") OrElse FormData.Contains("pfx=")) Then
                            Dim options() As String = FormData.Replace(vbCrLf, "").Split("&")
                            Dim form As Collections.Hashtable = New Collections.Hashtable
                            Dim key As String
                            Dim value As String


                            For i As Integer = 0 To options.Length - 1
                                key = options(i).Split("=").GetValue(0).ToString.Trim.ToLowerInvariant.Replace("'", "")
                                value = options(i).Split("=").GetValue(1).ToString.Trim.Replace("'", "")
                                If key <> "" AndAlso value <> "" Then
                                    If form.ContainsKey(key) Then
                                        form.Item(key) = value
                                    Else
                                        form.Add(key, value)
                                    End If
                                End If
                            Next

                            If form.ContainsKey("prefix") Then
                                Dim Result As String = SaveRoutes(form)
                                htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Routes"">Routes", "<li id=""selected""><a href=""Routes"">Routes").Replace("</head>", Scripts & "</head>").Replace("<body>", "<body onBeforeUnload=""return ConfirmTransition()"">") & DisplayRoutes("", form.Item("prefix"), Result) & TabFooter)

                            ElseIf form.ContainsKey("pdx") Then
                                Dim Result As String = DeleteRoute(form.Item("pdx"))
                                htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Routes"">Routes", "<li id=""selected""><a href=""Routes"">Routes").Replace("</head>", Scripts & "</head>").Replace("<body>", "<body onBeforeUnload=""return ConfirmTransition()"">") & DisplayRoutes("", "", Result) & TabFooter)

                            ElseIf form.ContainsKey("pfx") Then
                                htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Routes"">Routes", "<li id=""selected""><a href=""Routes"">Routes").Replace("</head>", Scripts & "</head>").Replace("<body>", "<body onBeforeUnload=""return ConfirmTransition()"">") & DisplayRoutes("", form.Item("pfx"), "Route for prefix '" & form.Item("pfx") & "' selected.") & TabFooter)

                            Else
                                htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Routes"">Routes", "<li id=""selected""><a href=""Routes"">Routes").Replace("</head>", Scripts & "</head>").Replace("<body>", "<body onBeforeUnload=""return ConfirmTransition()"">") & DisplayRoutes(form.Item("selection"), "", "") & TabFooter)

                            End If

                        Else

                            htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Routes"">Routes", "<li id=""selected""><a href=""Routes"">Routes").Replace("</head>", Scripts & "</head>").Replace("<body>", "<body onBeforeUnload=""return ConfirmTransition()"">") & DisplayRoutes("", "", "") & TabFooter)
                        End If

                    ElseIf httpRequest.ToLowerInvariant = "counters" Then
                        If FormData <> "" AndAlso PerformanceCounterInitialized Then
                            Try
                                SIPReqRecvdCnt.RawValue = 0
                                SIPReqRecvdRateCnt.RawValue = 0
                                ItemsinMemoryCacheCnt.RawValue = 0
                                MemCacheRepliesCnt.RawValue = 0
                                SIPSuccCnt.RawValue = 0
                                SIPFailCnt.RawValue = 0
                            Catch
                            End Try


                        End If

                        htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader _
                        .Replace("<li id=""selected"">", "<li>") _
                        .Replace("<li><a href=""Counters"">Counters", "<li id=""selected""><a href=""Counters"">Counters") _
                        & DisplayCounters() & TabFooter)

                    ElseIf httpRequest.ToLowerInvariant() = "settings" Then
                        Dim ErrMessage As String = ""

                        If FormData <> "" AndAlso FormData.Contains("Save=Save") Then

                            Dim options() As String = FormData.Replace(vbCrLf, "").Split("&")
                            Dim form As Collections.Hashtable = New Collections.Hashtable
                            Dim key As String
                            Dim value As String
                            For i As Integer = 0 To options.Length - 1
                                key = options(i).Split("=").GetValue(0).ToString.Trim.ToLowerInvariant
                                value = options(i).Split("=").GetValue(1).ToString.Trim

                                If key <> "" AndAlso value <> "" Then
                                    If value = "udptcp" Then
                                        value = "udp&tcp"
                                    End If
                                    If form.ContainsKey(key) Then
                                        form.Item(key) = value
                                    Else
                                        form.Add(key, value)
                                    End If
                                End If

                            Next

                            StartupMode = form.Item("startupmode")

                            Dim oldListenPort As Integer = ListenPort
                            Dim oldHTTPPort As Integer = HTTPServerPort

                            Dim saveHTTPPort As Boolean = False
                            Dim PortUser As String = ""


                            'Commit settings

                            If isNumeric(form.Item("listenport"), NumberStyles.Integer) Then
                                ListenPort = form.Item("listenport")
                            Else
                                ListenPort = 5060
                            End If

                            If ListenPort <= 0 Then
                                ListenPort = 5060
                            ElseIf ListenPort >= UInt16.MaxValue Then
                                ListenPort = 5060
                            End If

                            If form.ContainsKey("httpserverport") Then

                                Try
                                    HTTPServerPort = form.Item("httpserverport")
                                Catch
                                    HTTPServerPort = oldHTTPPort
                                End Try

                                If HTTPServerPort <= 0 Then
                                    HTTPServerPort = 8080
                                ElseIf HTTPServerPort >= UInt16.MaxValue Then
                                    HTTPServerPort = 8080
                                End If

                                If HTTPServerPort <> oldHTTPPort Or Not HTTPServerEnabled Then

                                    PortUser = SocketUsed("TCP", "0.0.0.0", HTTPServerPort)

                                    If PortUser <> "" Then

                                        ErrMessage = "Selected HTTP TCP port " & HTTPServerPort & " is being used by " & PortUser & ". Choose another port."
                                        HTTPServerPort = oldHTTPPort

                                    Else
                                        saveHTTPPort = True
                                    End If

                                End If

                            End If

                            If form.Item("logging") = "0" OrElse form.Item("logging") = "1" OrElse form.Item("logging") = "2" OrElse form.Item("logging") = "3" Then
                                Logging = form.Item("logging")
                            End If

                            'Specify new client SIP listener

                            If ListenPort <> oldListenPort Then

                                PortUser = SocketUsed("UDP", "0.0.0.0", ListenPort)

                                If PortUser <> "" Then
                                    ErrMessage = "Selected SIP UDP port " & ListenPort & " is being used by " & PortUser & ". Choose another port."
                                    ListenPort = oldListenPort
                                Else
                                    If Logging Then
                                        LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Listened port is being changed from " & oldListenPort & " to " & ListenPort & vbCrLf)
                                    End If


                                    StopSIPThreads = True
                                    Try
                                        udplistener.Client.Close()

                                    Catch
                                    End Try
                                    Do While UDPSIPThread.ThreadState <> Threading.ThreadState.Stopped
                                    Loop
                                    StopSIPThreads = False


                                    Try
                                        If XPMode Then
                                            Shell("netsh firewall delete portopening protocol=UDP port=" & ListenPort, AppWinStyle.Hide, True)
                                            Shell("netsh firewall add portopening name=""TSRServer (UDP)"" protocol=UDP port=" & ListenPort & " mode=enable", AppWinStyle.Hide, True)
                                        Else
                                            Shell("netsh advfirewall firewall delete rule name=""TSRServer (UDP)""", AppWinStyle.Hide, True)
                                            Shell("netsh advfirewall firewall add rule name=""TSRServer (UDP)"" dir=in action=allow protocol=UDP localport=" & ListenPort, AppWinStyle.Hide, True)
                                        End If
                                    Catch
                                    End Try

                                    StartSIPListener()

                                End If
                            End If

                            If form.ContainsKey("enumlookupenabled") Then
                                If ENUMLookupEnabled = False Then
                                    ENUMLookupEnabled = True
                                End If
                            Else
                                If ENUMLookupEnabled Then
                                    ENUMLookupEnabled = False
                                End If
                            End If

                            If form.ContainsKey("usememorycache") Then
                                If UseMemoryCache = False Then
                                    UseMemoryCache = True
                                End If
                            Else
                                If UseMemoryCache Then
                                    UseMemoryCache = False
                                End If
                            End If

                            If isNumeric(form.Item("cacherefreshperiod"), NumberStyles.Integer) Then
                                CacheRefreshPeriod = form.Item("cacherefreshperiod")
                            Else
                                CacheRefreshPeriod = 24
                            End If

                            If isNumeric(form.Item("techprefixlength"), NumberStyles.Integer) Then
                                TechPrefixLength = form.Item("techprefixlength")
                            Else
                                TechPrefixLength = 0
                            End If

                            If isNumeric(form.Item("minnumberlength"), NumberStyles.Integer) Then
                                MinNumberLength = form.Item("minnumberlength")
                            Else
                                MinNumberLength = 1
                            End If

                            If form.Item("httpserverpassword") <> "" Then
                                HTTPServerPassword = form.Item("httpserverpassword")
                            End If


                            If saveHTTPPort AndAlso HTTPServerEnabled Then

                                HTTPServerRunning = False
                                Try
                                    HTTPServer.Server.Close()
                                Catch
                                End Try

                                Try
                                    HTTPServer.Stop()
                                Catch

                                End Try

                                Do While HTTPServerThread.ThreadState <> Threading.ThreadState.Stopped
                                Loop

                                Try

                                    If XPMode Then
                                        Shell("netsh firewall delete portopening protocol=TCP port=" & HTTPServerPort, AppWinStyle.Hide, True)
                                        Shell("netsh firewall add portopening name=""TSRServer (HTTP)"" protocol=TCP port=" & HTTPServerPort & " mode=enable", AppWinStyle.Hide, True)
                                    Else
                                        Shell("netsh advfirewall firewall delete rule name=""TSRServer (HTTP)""", AppWinStyle.Hide, True)
                                        Shell("netsh advfirewall firewall add rule name=""TSRServer (HTTP)"" dir=in action=allow protocol=TCP localport=" & HTTPServerPort, AppWinStyle.Hide, True)
                                    End If
                                Catch
                                End Try

                                StartHTTPServer()

                            End If

                            WritetoEventLog("Saving settings.", EventLogEntryType.Information)
                            If Logging Then LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Saving settings." & vbCrLf)
                            SaveSettingsSub()

                            If ErrMessage = "" Then
                                ErrMessage = "Setting changes saved"
                            End If

                        End If

                        If ErrMessage = "" Then
                            ErrMessage = "Configure TekSIP Route Server"
                        End If

                        Dim Scripts As String = (New EmbeddedResourceReader).GetFromResources("TSRServer.Settings.Scripts.txt")
                        htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader _
                            .Replace("<li id=""selected"">", "<li>") _
                            .Replace("<li><a href=""Settings"">Settings", "<li id=""selected""><a href=""Settings"">Settings") _
                            .Replace("</head>", Scripts & "</head>") _
                            .Replace("<body>", "<body onBeforeUnload=""return ConfirmTransition()"">") _
                            & DisplaySettings(ErrMessage) & TabFooter)

                    ElseIf httpRequest.ToLowerInvariant() = "log" Then

                        If FormData <> "" Then
                            Try

                                Dim elog As New EventLog
                                elog.Log = "Application"
                                elog.Clear()
                                elog.Dispose()

                            Catch
                            End Try
                        End If
                        htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Log"">App. Log", "<li id=""selected""><a href=""Log"">App. Log") & DisplayEventLog() & TabFooter)

                    ElseIf httpRequest.ToLowerInvariant() = "counters" OrElse httpRequest.ToLowerInvariant() = "default" Then

                        If FormData <> "" Then

                            If FormData.Contains("=") Then
                                Dim options() As String = FormData.Replace(vbCrLf, "").Split("&")
                                Dim form As Collections.Hashtable = New Collections.Hashtable
                                Dim key As String
                                Dim value As String
                                For i As Integer = 0 To options.Length - 1
                                    key = options(i).Split("=").GetValue(0).ToString.Trim.ToLowerInvariant.Replace("'", "")
                                    value = options(i).Split("=").GetValue(1).ToString.Trim.Replace("'", "")

                                    If key <> "" AndAlso value <> "" Then
                                        If form.ContainsKey(key) Then
                                            form.Item(key) = value
                                        Else
                                            form.Add(key, value)
                                        End If
                                    End If

                                Next
                                If form.ContainsKey("ep") Then

                                ElseIf form.ContainsKey("ed") Then

                                ElseIf form.ContainsKey("ec") Then

                                End If
                            End If

                        Else
                            htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Counters"">Counters", "<li id=""selected""><a href=""Counters"">Counters") & DisplayCounters() & TabFooter)

                        End If

                    Else

                        htmlResponse = System.Text.Encoding.ASCII.GetBytes(TabHeader.Replace("<li id=""selected"">", "<li>").Replace("<li><a href=""Counters"">Counters", "<li id=""selected""><a href=""Counters"">Counters") & DisplayCounters() & TabFooter)


                    End If

                    Dim contentType As String = getContentType(httpRequest)

                    Dim httpResponse As String = "HTTP/1.0 200 OK" & vbCrLf & _
                                                    "Server: TekWeb HTTP Server " & My.Application.Info.Version.ToString() & vbCrLf & _
                                                    "Last-Modified: " & Date.Now.ToUniversalTime.ToString("R", MyCultureInfo) & vbCrLf & _
                                                    "Date: " & Date.Now.ToUniversalTime.ToString("R", MyCultureInfo) & vbCrLf & _
                                                    "Content-Length: " & htmlResponse.Length & vbCrLf & _
                                                    "Content-Type: " & contentType & vbCrLf & _
                                        If(httpRequest <> "SendLogin", "", "Set-Cookie: LogID=" & Generatehash(System.Text.Encoding.ASCII.GetBytes(Date.Now.ToLongDateString & MyHTTPclient.Client.RemoteEndPoint.ToString.Split(":").GetValue(0).ToString)) & vbCrLf) & _
                        "Expires: " & If(contentType.Contains("html") = False, Date.Now.AddMinutes(3).ToString("r", MyCultureInfo), "-1") & vbCrLf & vbCrLf

                    'transmit HTTP response
                    If MyHTTPclient.Client.Connected Then
                        Dim stringData As Byte() = System.Text.Encoding.ASCII.GetBytes(httpResponse)
                        serverSockStream.Write(stringData, 0, stringData.Length)


                        serverSockStream.Write(htmlResponse, 0, htmlResponse.Length)
                        serverSockStream.Flush()
                    End If

                Catch ex1 As ObjectDisposedException

                Catch ex As Exception

                    Try
                        Dim ErrorPage As String = (New EmbeddedResourceReader).GetFromResources("TSRServer.error.html")
                        htmlResponse = (System.Text.Encoding.ASCII.GetBytes(ErrorPage.Replace("%error%", ex.Message)))

                        Dim res As String = "HTTP/1.0 500 Internal Server Error" & vbCrLf & _
                                 "Server: TekWeb HTTP Server " & My.Application.Info.Version.ToString() & vbCrLf & _
                                 "Date: " & Date.Now.ToUniversalTime.ToString("R", MyCultureInfo) & vbCrLf & _
                                 "Content-Length: " & htmlResponse.Length & vbCrLf & _
                                 "Content-Type: text/html" & vbCrLf & vbCrLf

                        Dim stringData As Byte() = System.Text.Encoding.ASCII.GetBytes(res)
                        If MyHTTPclient.Client.Connected Then
                            serverSockStream.Write(stringData, 0, stringData.Length)
                            serverSockStream.Write(htmlResponse, 0, htmlResponse.Length)
                        End If
                        serverSockStream.Flush()
                    Catch ex3 As Exception
                        LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - (SendHTMLResponse [" & httpRequest & "]) " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
                    End Try

                End Try


            End Sub

        End Class

    End Class 'HTTPSession

End Class 'TSRServer
