Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Collections
Imports System.IO
Imports System.IO.Ports
Imports System.IO.Compression
Imports System.Security.AccessControl
Imports System.text
Imports System.Net
Imports System.Net.Sockets
Imports System.Management
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.text.RegularExpressions
Imports System.Threading.Thread
Imports System.Net.NetworkInformation

Partial Public Class TSRServer
    Inherits System.ServiceProcess.ServiceBase

    'Public Declarations
    ' ---------------------
    ' ---------------------
    'Private Declarations
    ' ---------------------

    Public Function Read_Settings() As Integer
        'Declare Variables
        Dim ListenPortSetting As String = ""
        ' Any exception while reading settings returns 1 and skips the listen port handling below.
        ' Settings already read by then keep their new values. When the INI file is absent,
        ' nothing is read and every global keeps the value it already held.
        Try
            If System.IO.File.Exists(sINIFile) = True Then
                ' The Simple3Des instance is used only to decrypt the stored HTTP server password
                ' further down.
                Dim Crypto As New Simple3Des("Zxfe32s")
                ' The fourth argument to sGetINI is the default. The fifth is True for every
                ' numeric setting and False for every text setting. ListenPort is read into a
                ' string first so it can be parsed and range-checked after the Try block instead
                ' of being assigned directly.
                ListenPortSetting = sGetINI(sINIFile, "Server", "ListenPort", 5060, True)
                Logging = sGetINI(sINIFile, "Server", "Logging", 0, True)
                GUIPort = sGetINI(sINIFile, "Server", "GUIPort", 3095, True)
                TechPrefixLength = sGetINI(sINIFile, "Server", "TechPrefixLength", 0, True)
                MinNumberLength = sGetINI(sINIFile, "Server", "MinNumberLength", 1, True)
                ENUMLookupEnabled = sGetINI(sINIFile, "Server", "ENUMLookupEnabled", 0, True)
                UseMemoryCache = sGetINI(sINIFile, "Server", "UseMemoryCache", 0, True)
                SippyLNR = sGetINI(sINIFile, "Server", "SippyLNR", 0, True)
                CacheRefreshPeriod = sGetINI(sINIFile, "Server", "CacheRefreshPeriod", 24, True)
                ' Developer is only read when Logging is non-zero. With logging off, it keeps
                ' whatever value it held before.
                If Logging > 0 Then
                    Developer = sGetINI(sINIFile, "Server", "Developer", 0, True)
                End If
                HTTPServerEnabled = sGetINI(sINIFile, "Server", "HTTPServerEnabled", 0, True)
                HTTPServerPort = sGetINI(sINIFile, "Server", "HTTPServerPort", 8080, True)
                ' The password is stored encrypted in the INI file and decrypted here. If it is
                ' missing or decrypts to an empty string, the fixed value "TSRServer" becomes the
                ' web interface password.
                HTTPServerPassword = Crypto.DecryptData(sGetINI(sINIFile, "Server", "HTTPServerPassword", "", False))
                If HTTPServerPassword = "" Then HTTPServerPassword = "TSRServer"
                UseSQLServer = sGetINI(sINIFile, "Database", "UseSQLServer", 0, True)
                EnableDefaultRoute = sGetINI(sINIFile, "Database", "EnableDefaultRoute", 0, True)
                ' These database values are read even when UseSQLServer is off; they are only put
                ' into Conn_Str when SQL mode is on.
                SQL_Server = sGetINI(sINIFile, "Database", "SQL_Server", "?", False)
                Catalog = sGetINI(sINIFile, "Database", "Catalog", "TSRDB", False)
                TableName = sGetINI(sINIFile, "Database", "TableName", "", False)
                Set_User = sGetINI(sINIFile, "Database", "Username", "sa", False)
                Set_Pass = sGetINI(sINIFile, "Database", "Password", "", False)
                SQLTimeout = sGetINI(sINIFile, "Database", "Timeout", 30, True)
                MinPoolSize = sGetINI(sINIFile, "Database", "MinPoolSize", 100, True)
                MaxPoolSize = sGetINI(sINIFile, "Database", "MaxPoolSize", 3000, True)
                ' ---------------------
                SelectClause = sGetINI(sINIFile, "Database", "SelectClause", SQLSelectClause, False)
                RegExMatch = sGetINI(sINIFile, "Database", "RegExMatch", 0, True)
                ' ---------------------
                If TableName = "" Then
                    ' Example: TableName blank in the INI gives "Routes", so a clause containing
                    ' "%tablename%" ends up naming the Routes table.
                    TableName = "Routes"
                End If
                ' ---------------------
                SelectClause = SelectClause.Replace("%tablename%", TableName)
                ' ---------------------
                If UseSQLServer = True Then
                    ' SQL Server connect string values
                    Conn_Str("Data Source") = SQL_Server
                    ' The keys are SQL Server connection string keywords. They are filled only in
                    ' SQL mode, so without it Conn_Str is left as it was.
                    Conn_Str("Persist Security Info") = True
                    Conn_Str("Initial Catalog") = Catalog
                    Conn_Str("Connect Timeout") = SQLTimeout
                    Conn_Str("User ID") = Set_User
                    Conn_Str("Password") = Set_Pass
                    Conn_Str("Min Pool Size") = MinPoolSize
                    Conn_Str("Max Pool Size") = MaxPoolSize
                    ' ---------------------
                    UpdateGUI("Status_Label", "SQL Mode activated...")
                    WritetoEventLog("SQL Mode activated...", EventLogEntryType.Information)
                End If
            End If
        Catch
            ' Callers can tell a failed load (1) from a successful one (0) by the return value.
            Return 1
        End Try
        ' The port is only re-parsed when the setting differs from the default. Example: "70000"
        ' parses but is above 65535, so ListenPort falls back to 5060; "-1" does the same.
        If ListenPortSetting <> 5060 Then
            Integer.TryParse(ListenPortSetting, System.Globalization.NumberStyles.Integer, Nothing, ListenPort)
            If ListenPort < 0 OrElse ListenPort > 65535 Then ListenPort = 5060
        End If
        'Successful load
        Return 0
    End Function

    ''' <summary>
    ''' Fills SelectListenIP with the IPv4 addresses of interfaces that are up, keyed 0, 1, 2…, and
    ''' chooses PreferredIP from an interface that has a non-zero default gateway. PreferredIP is
    ''' not reset here, so a value set earlier stays unless a gateway-backed address overwrites it.
    ''' </summary>
    Private Sub GetIPList()
        ' -------------------------------------------------------------------------
        ' The idea is to make the IP address of the NIC that has the default
        ' gateway set the preferred one
        ' -------------------------------------------------------------------------
        Dim i As Integer
        ' Holds only the first gateway of the current interface, or Nothing when it has none.
        Dim defaultgw As GatewayIPAddressInformation
        Dim UnicastIPInfo As UnicastIPAddressInformation

        ' i is the key for the next added address. It only advances when an address is actually
        ' added, so the keys stay contiguous from 0.
        i = 0
        ' -----------------------
        ' Clear IP address list
        SelectListenIP.Clear()
        ' -----------------------
        For Each aNetworkInterface As NetworkInterface In AllNetworkInterfaces
            ' ----------------------
            defaultgw = Nothing
            ' ------------------------
            If aNetworkInterface.GetIPProperties.GatewayAddresses.Count() <> 0 Then _
            defaultgw = aNetworkInterface.GetIPProperties.GatewayAddresses(0)
            ' ------------------------
            For Each UnicastIPInfo In aNetworkInterface.GetIPProperties.UnicastAddresses
                ' Only IPv4 addresses are collected; IPv6 entries on the same interface are
                ' skipped.
                If UnicastIPInfo.Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then

                    ' An exception while checking one address drops only that address; the loop
                    ' carries on with the rest.
                    Try
                        If aNetworkInterface.OperationalStatus = OperationalStatus.Up Then
                            ' Addresses are added as values under integer keys, which is why the
                            ' loopback check below uses ContainsValue.
                            SelectListenIP.Add(i, UnicastIPInfo.Address.ToString)
                            ' --------------------------------------------------------------
                            If Not defaultgw Is Nothing Then
                                ' Attempt to use Gateway address as the preferred
                                ' -------------------------------
                                If defaultgw.Address.ToString <> "0.0.0.0" Then
                                    ' Every qualifying address overwrites PreferredIP, so the last
                                    ' one wins. Example: with two IPv4 addresses on the gateway
                                    ' interface, the second becomes preferred.
                                    PreferredIP = UnicastIPInfo.Address.ToString
                                End If
                            End If
                            ' --------------------------------------------------------------
                            i = i + 1
                        End If
                    Catch
                    End Try
                End If
            Next
        Next
        ' ------------------------
        ' Make sure the loopback is in the list; if no gateway route is
        ' detected make the first address the preferred
        If Not SelectListenIP.ContainsValue("127.0.0.1") Then
            SelectListenIP.Add(SelectListenIP.Count, "127.0.0.1")
        End If
        If PreferredIP = "" Then PreferredIP = SelectListenIP(0)
        ' ------------------------
    End Sub

    ''' <summary>
    ''' Holds one received packet. SendUDPPacket treats it either as a control command from the web
    ''' GUI or as a SIP message to route and answer over UDP.
    ''' </summary>
    Public Class UDPSender
        Dim ReceivedSIPPacket As SendPacket
        Public Sub New(ByVal ReceivedSIPPacket As SendPacket)
            Me.ReceivedSIPPacket = ReceivedSIPPacket
        End Sub

        Public Sub SendUDPPacket()
            ' Check if the packet has been sent to an IP address on the server
            ' ---------------------------------------------------------------
            Dim sendtoserver As Boolean = SelectListenIP.ContainsValue(ReceivedSIPPacket.sendto)

            ' Check if Web GUI target port has been changed from the default value
            If sendtoserver = True AndAlso System.IO.File.Exists(TSRServer.sINIFile) Then
                ' GUIPort is re-read from the INI on each packet addressed to one of the server's
                ' own IPs, so a changed port takes effect without a restart. A failed read keeps
                ' the previous value.
                Try
                    GUIPort = sGetINI(sINIFile, "Server", "GUIPort", 3095, True)
                Catch
                End Try
            End If
            ' Is the packet targeted to the web configuration server ?
            ' -------------------------------------------------------
            Try
                ' A GUI command is only recognised when the packet targets a local address on the
                ' GUI port. Anything else is handled as SIP traffic.
                If sendtoserver = True AndAlso ReceivedSIPPacket.sendtoport = GUIPort Then
                    ' Yes, then handle the command (delete a route from the memory cache or clear the log)
                    Dim GUICommand As String = Regex.Split(ReceivedSIPPacket.message, "\r\n").GetValue(0).ToString
                    ' The message is the command on its first line and the argument on its second,
                    ' separated by CRLF. Example: "DeleteRoute\r\n4930" removes the cache key
                    ' "4930". A message with no CRLF throws here and lands in the outer Catch.
                    Dim GUIArgument As String = Regex.Split(ReceivedSIPPacket.message, "\r\n").GetValue(1).ToString
                    ' Unknown commands do nothing but still leave through Exit Sub, so they never
                    ' reach SIP processing.
                    If GUICommand = "DeleteRoute" Then
                        If MemoryCache.ContainsKey(GUIArgument) Then
                            MemoryCache.Remove(GUIArgument)
                            UpdateGUI("Status_Label", "Memory cache entry for " & GUIArgument & " has been removed.")
                            WritetoEventLog("Memory cache entry for " & GUIArgument & " has been removed.", EventLogEntryType.Information)
                        End If
                    ElseIf GUICommand = "ClearLog" Then
                        ' --------------------------------------
                        ' Clear the log file
                        Try
                            ' Setting Logging to 0 stops new log writes. The loop then waits,
                            ' polling every 10 ms, until any write in progress clears Logwriting
                            ' before the writer is closed.
                            Dim SavedLogging As Integer = Logging
                            Logging = 0
                            While Logwriting
                                System.Threading.Thread.Sleep(10)
                            End While
                            ' --------------------------------------
                            SyncLock LogLock
                                ' The writer is closed under LogLock so it cannot be closed in the
                                ' middle of a locked write.
                                writer.Close()
                            End SyncLock
                            ' --------------------------------------
                            Try
                                ' Opening with append set to False truncates the file. AutoFlush
                                ' makes each log line reach disk immediately.
                                writer = New System.IO.StreamWriter(LogFile, False)
                                writer.AutoFlush = True
                                ' Logging is restored only if the file reopened. On failure it
                                ' stays 0, which is why the status message says logging is
                                ' disabled.
                                Logging = SavedLogging
                                UpdateGUI("Status_Label", "Log file cleared.")
                            Catch e As Exception
                                UpdateGUI("Status_Label", "Logging is disabled. " & e.Message)
                            End Try
                            ' --------------------------------------
                        Catch e As Exception
                            UpdateGUI("Status_Label", "Cannot clear log file. " & e.Message)
                        End Try

                    End If
                    ' Ends handling here so GUI control packets are never passed to SIPProcessor.
                    Exit Sub
                Else
                    ' ---------------------------------------------------------------
                    If Logging > 1 Then
                        ' Write Log
                        LogWriter(writer, "SIP req. from : " & ReceivedSIPPacket.sendto & ":" & ReceivedSIPPacket.sendtoport & " (" & ReceivedSIPPacket.transport & ") - " & Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & vbCrLf & vbCrLf & ReceivedSIPPacket.message)
                        ' -------------------------------------------------------------------------------------------
                    End If
                    ' ---------------------------------------------------------------
                    Dim Reply As SendPacket = SIPProcessor(ReceivedSIPPacket.message, ReceivedSIPPacket.sendto, ReceivedSIPPacket.sendtoport, ReceivedSIPPacket.receivedport, ReceivedSIPPacket.transport)
                    ' Check if it contains a SIP packet and a valid
                    ' IP address to send it to.
                    ' ---------------------------------------------------------------
                    ' ------------------------------------------------------
                    If Reply.message.Length > 0 AndAlso Reply.sendto <> "" AndAlso Reply.sendto <> "0.0.0.0" AndAlso Reply.transport = "UDP" Then
                        Dim byData As Byte() = System.Text.Encoding.UTF8.GetBytes(Reply.message)
                        If Logging > 1 Then
                            ' Write Log
                            LogWriter(writer, "SIP req. to   : " & Reply.sendto & ":" & Reply.sendtoport & " (UDP) - " & Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & vbCrLf & vbCrLf & Reply.message)
                            ' -------------------------------------------------------------------------------------------
                        End If
                        ' Send response datagram back
                        udplistener.Send(byData, byData.Length, Reply.sendto, Reply.sendtoport)
                    End If

                End If
            Catch ex As Exception
                ' Write Debug Info
                If Logging > 2 AndAlso ex.Message.Replace(vbCrLf, " ") <> "Thread was being aborted." Then
                    ' Logging level 3 or higher writes debug output, but thread-abort exceptions
                    ' are left out. Developer picks a full stack trace over a one-line message.
                    If Developer Then
                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (SendUDPPacket) :" & vbCrLf & ex.ToString & vbCrLf)
                    Else
                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (SendUDPPacket): " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
                    End If
                End If
                ' ---------------------------------
                ' Send error packet only if one has been prepared
                ' ---------------------------------
                If ReceivedSIPPacket.errorpacket <> "" Then
                    ' errorpacket holds the rest of a prepared response; only the 503 status line
                    ' is prefixed here. Unlike normal replies, it goes to the packet's sender and
                    ' senderport rather than to the routing target.
                    Dim errorpacket = "SIP/2.0 503 Internal Server Error" & vbCrLf & ReceivedSIPPacket.errorpacket
                    Dim PacketData As Byte() = System.Text.Encoding.UTF8.GetBytes(errorpacket)
                    If Logging > 1 Then
                        ' Write Log
                        LogWriter(writer, "SIP req. to   : " & ReceivedSIPPacket.sender & ":" & ReceivedSIPPacket.senderport & " (UDP) - " & Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & vbCrLf & vbCrLf & errorpacket)
                        ' -------------------------------------------------------------------------------------------
                    End If
                    ' Send response datagram back
                    Try
                        ' A failure to send the error response is ignored, so SendUDPPacket never
                        ' throws to its caller from this point.
                        udplistener.Send(PacketData, PacketData.Length, ReceivedSIPPacket.sender, ReceivedSIPPacket.senderport)
                    Catch
                    End Try
                End If
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Keeps only the string handed to its constructor in ItemtoResolve.
    ''' </summary>
    Public Class DNSResolver
        Dim ItemtoResolve As String
        Public Sub New(ByVal ItemtoResolve As String)
            Me.ItemtoResolve = ItemtoResolve
        End Sub

    End Class

    Partial Public Class HTTPSession
        ''' <summary>
        ''' The same listener serves every loop pass; each accepted client gets its own handler.
        ''' </summary>
        Dim myHTTPListener As TcpListener
        Public Sub New(ByVal myHTTPListener As TcpListener)
            Me.myHTTPListener = myHTTPListener
        End Sub

        ''' <summary>
        ''' Accepts connections for as long as HTTPServerRunning is set. Each client goes to a new
        ''' ProcessRequestClass running on its own thread, so a slow request does not hold up the
        ''' next accept.
        ''' </summary>
        Public Sub ProcessThread()
            Dim myClient As TcpClient = Nothing
            Dim myHTTPClientThread As System.Threading.Thread
            Dim myHTTPClientConnection As HTTPSession.ProcessRequestClass
            ' ------------------------------------
            Do While HTTPServerRunning
                ' ------------------------------------
                myClient = Nothing
                Try
                    myClient = myHTTPListener.AcceptTcpClient()
                    ' Disabling Nagle's algorithm sends small HTTP responses without waiting to
                    ' batch them.
                    myClient.Client.NoDelay = True
                    ' ----------------------------------------------
                    If HTTPServerRunning Then
                        ' Process the request
                        myHTTPClientConnection = New ProcessRequestClass(myClient)
                        myHTTPClientThread = New System.Threading.Thread(AddressOf myHTTPClientConnection.ProcessRequest)
                        ' A background thread does not keep the service process alive after the
                        ' foreground threads end.
                        myHTTPClientThread.IsBackground = True
                        myHTTPClientThread.Start()
                    End If
                    ' ----------------------------------------------
                Catch e As Exception
                    ' Errors are only reported while the server is meant to be running. If the
                    ' flag is already cleared, the exception is dropped silently and the loop ends
                    ' on its next check.
                    If HTTPServerRunning Then
                        WritetoEventLog("Web server terminated prematurely on port " & HTTPServerPort & ", " & e.Message, EventLogEntryType.Warning)
                        ' Logging is used as a Boolean here, so any non-zero level writes this
                        ' line.
                        If Logging Then LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Web server terminated prematurely on port " & HTTPServerPort & ", " & e.Message & vbCrLf)
                        ' A client that was accepted before the failure is closed if its socket is
                        ' still connected; the loop then goes on to the next accept.
                        If myClient IsNot Nothing AndAlso Not myClient.Client Is Nothing AndAlso myClient.Client.Connected Then
                            myClient.Client.Close()
                        End If
                    End If
                End Try
            Loop

        End Sub

    End Class

    ''' <summary>
    ''' Finds the name of the process holding a listening TCP or receiving UDP socket by running
    ''' netstat -ano and matching its PID column. It returns an empty string when no owner is found.
    ''' </summary>
    Private Shared Function SocketUsed(ByVal Protocol As String, ByVal IPAddr As String, ByVal Prt As String) As String
        ' Get the Port - Process Name List
        SocketUsed = ""
        Dim SocketOwners As New Hashtable
        Dim myprocess As Process
        Dim ProcessNames As New Hashtable
        ' The process snapshot is taken before netstat runs. It maps each PID, as a string, to the
        ' window title, or to the process name when there is no title.
        Dim myProcesses() As Process = System.Diagnostics.Process.GetProcesses()
        Dim psi As New ProcessStartInfo()
        Dim outStream As StreamReader
        Dim Fields(), line, state, Local_Addr, Local_Port, Local_EndPoint, Owner_PID, Proto As String
        Dim NoState As Boolean
        Dim HeaderLine As Integer
        ' -----------------------------------------------------------------------
        psi.CreateNoWindow = True ' We don't need a new window
        psi.WindowStyle = ProcessWindowStyle.Hidden
        psi.UseShellExecute = False ' Makes it possible to redirect the output
        psi.RedirectStandardOutput = True
        ' netstat -ano prints the protocol, local endpoint, remote endpoint, state and owning PID
        ' without resolving names.
        psi.FileName = "netstat"
        psi.Arguments = "-ano"

        For Each pr As Process In myProcesses
            ProcessNames.Add(pr.Id.ToString, If(pr.MainWindowTitle = "", pr.ProcessName, pr.MainWindowTitle))
        Next
        ' -----------------------------------------------------------------------
        ' Execute the shell command netstat
        myprocess = Process.Start(psi)
        ' -----------------------------------------------------------------------
        Try
            ' All of standard output is read line by line until the stream ends; the Using block
            ' disposes the reader afterwards.
            outStream = myprocess.StandardOutput
            Using outStream
                ' ------------------------------------------------------------------
                For HeaderLine = 0 To 2
                    ' Skip the heading line and the two empty lines that
                    ' netstat lists first
                    outStream.ReadLine()
                Next HeaderLine
                ' ------------------------------------------------------------------
                Do While Not outStream.EndOfStream
                    Try
                        line = outStream.ReadLine().Trim()
                        While line.Contains("  ")
                            line = line.Replace("  ", " ")
                        End While
                        ' Parse the line
                        Fields = line.Split(" ")
                        ' Blank lines yield one field and are skipped. A line with fewer than four
                        ' fields throws at Fields(3), and the inner Catch skips just that line.
                        If Fields.Length > 1 Then
                            Local_EndPoint = Fields(1).Trim
                            state = Fields(3).Trim
                            NoState = Fields(2).Trim = "*:*"
                            ' Bracketed IPv6 endpoints are skipped because splitting them on ":"
                            ' would not give an address and a port.
                            If Local_EndPoint.Contains("[") = False Then
                                If state = "LISTENING" OrElse NoState Then
                                    Proto = Fields(0).ToUpper.Trim
                                    Local_Addr = Local_EndPoint.Split(":").GetValue(0)
                                    Local_Port = Local_EndPoint.Split(":").GetValue(1)
                                    Owner_PID = If(NoState, Fields(3).Trim, Fields(4).Trim)
                                    ' If the same endpoint appears twice, the first owner recorded
                                    ' is kept.
                                    If Not SocketOwners.ContainsKey(Local_EndPoint & ":" & Proto) Then
                                        SocketOwners.Add(Local_EndPoint & ":" & Proto, If(ProcessNames.ContainsKey(Owner_PID), ProcessNames(Owner_PID), "Unknown"))
                                    End If
                                    If Local_Addr <> "0.0.0.0" AndAlso Not SocketOwners.ContainsKey(Local_Port & ":" & Proto) Then
                                        SocketOwners.Add(Local_Port & ":" & Proto, If(ProcessNames.ContainsKey(Owner_PID), ProcessNames(Owner_PID), "Unknown"))
                                    End If
                                End If
                            End If
                        End If
                        ' ---------------------------------------
                    Catch
                    End Try
                    ' ------------------------
                Loop
            End Using
            ' ------------------------------------------------------------------
        Catch
        End Try
        ' -----------------------------------------------------------------------------------------------
        If SocketOwners.ContainsKey(IPAddr & ":" & Prt & ":" & Protocol) Then
            SocketUsed = SocketOwners(IPAddr & ":" & Prt & ":" & Protocol)
        ElseIf SocketOwners.ContainsKey("0.0.0.0:" & Prt & ":" & Protocol) Then
            SocketUsed = SocketOwners("0.0.0.0:" & Prt & ":" & Protocol)
        End If
        If IPAddr = "0.0.0.0" AndAlso SocketUsed = "" Then SocketUsed = SocketOwners(Prt & ":" & Protocol)

    End Function

End Class
