Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Path
Imports System.Management
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net
Imports System.Diagnostics
Imports System.Net.NetworkInformation
Imports Microsoft.Win32

Imports System.ServiceProcess
Imports System.Timers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class TSRServer
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' All three paths are built from the executable's own folder, so the ini file, the route file
    ''' and the Logs folder sit next to the service binary, whatever the working directory is when
    ''' the service control manager starts it.
    ''' </summary>
    Public Shared sINIFile As String = My.Application.Info.DirectoryPath() & Path.DirectorySeparatorChar & "TSRServer.ini"
    Public Shared DBFile As String = My.Application.Info.DirectoryPath() & Path.DirectorySeparatorChar & "TSRServer.db"
    ''' <summary>
    ''' This value is computed once, when the class is first loaded, so a service run keeps writing
    ''' to the file named for its start day. A month or day below 10 gets a 0 placed in front of it,
    ''' so month 3 becomes "03". OnStart creates the Logs folder before it opens this file.
    ''' </summary>
    Public Shared LogFile As String = My.Application.Info.DirectoryPath() & Path.DirectorySeparatorChar & "Logs" & Path.DirectorySeparatorChar & "TSRServer-" & DateTime.Now.Year & If(DateTime.Now.Month < 10, 0, "") & DateTime.Now.Month & If(DateTime.Now.Day < 10, 0, "") & DateTime.Now.Day & ".log"
    Public Shared Logwriting As Boolean = False
    Private Shared ReadOnly LogLock As New Object
    Public Shared udplistener As Sockets.UdpClient
    Public Shared writer As StreamWriter
    ''' <summary>
    ''' This is a snapshot taken when the class loads. Nothing in this class part refreshes it.
    ''' </summary>
    Public Shared AllNetworkInterfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
    Public Shared PreferredIP As String = ""
    ''' <summary>
    ''' The SIP listener binds this port on all addresses. OnStop also sends its wake-up datagram to
    ''' this port on loopback.
    ''' </summary>
    Public Shared ListenPort As Integer = 5060


    Public Shared LoggingLevels As New Hashtable
    Public Shared ReverseLoggingLevels As New Hashtable
    Public Shared SelectListenIP As New Hashtable

    Public Shared Logging As Integer = 0
    Public Shared Developer As Boolean = False

    Private Shared BannedSIPUATable As Hashtable = New Hashtable
    Public Shared RegExMatch As Boolean = False
    Public Shared Freeware As Boolean = True
    Public Shared Evalulation As Boolean = False
    Public Shared EvalEnds As DateTime

    Private Shared StartupMode As String = "Automatic"

    ''' <summary>
    ''' The three values make up the Winsock SIO_UDP_CONNRESET code: the input flag, the vendor flag
    ''' and function 12. StartSIPListener passes it a false byte. With that setting, an ICMP
    ''' port-unreachable reply to an earlier send no longer makes the next receive on the socket
    ''' fail with a connection reset.
    ''' </summary>
    Private Shared IOC_IN As UInt32 = &H80000000UI
    Private Shared IOC_VENDOR As UInt32 = &H18000000UI
    Private Shared SIO_UDP_CONNRESET As UInt32 = IOC_IN Or IOC_VENDOR Or 12UI

    Public Shared TechPrefixLength As Integer = 0

    Public Shared MinNumberLength As Integer = 1

    Public Shared ENUMLookupEnabled As Boolean = False

    Public Shared UseMemoryCache As Boolean = False
    Public Shared MemoryCache As New Hashtable
    Public Shared CacheRefreshPeriod As Integer = 24
    Public Shared EnableDefaultRoute As Boolean = False
    Public Shared SippyLNR As Boolean = False
    Public Shared StopSIPThreads As Boolean = False
    Public Shared UDPSIPThread As Threading.Thread = Nothing

    Public Shared LogSender As Sockets.UdpClient = Nothing
    Public Shared GUIPort As Integer = 3185

    Public Shared Conn_Str As New SqlConnectionStringBuilder
    ''' <summary>
    ''' The query returns the route with the longest prefix that the number starts with. It compares
    ''' each Prefix with the same-length head of the number, then sorts by prefix length, longest
    ''' first. Example: with prefixes "44" and "4420" and number "442071", both match and TOP 1
    ''' returns the "4420" row.
    ''' </summary>
    Public Shared SQLSelectClause As String = "SELECT TOP 1 [RegEx], [URI] from [%tablename%] with (NOLOCK) where [Prefix]=substring('%number%', 1, len([Prefix])) order by len([Prefix]) desc"
    Public Shared SelectClause As String = ""

    Private Shared IconResource As String = "TSRServer.applications.ico"

    Private Shared HTTPServerEnabled As Boolean = False
    Private Shared HTTPServerPort As Integer = 8080
    Private Shared HTTPServerPassword As String = "TSRServer"
    Private Shared HTTPServerRunning As Boolean = False
    Private Shared HTTPServer As Sockets.TcpListener
    Private Shared HTTPServerThread As Threading.Thread

    Private Shared XPMode As Boolean = True

    Private Shared UseSQLServer As Boolean = False

    Private Shared SQL_Server As String = "?"
    Private Shared Catalog As String = "?"
    Private Shared TableName As String = ""
    Private Shared Set_User As String = ""
    Private Shared Set_Pass As String = ""
    Private Shared MinPoolSize As Integer = 100
    Private Shared MaxPoolSize As Integer = 3000
    Private Shared SQLTimeout As Integer = 30
    Public Shared TabHeader As String = ""
    Public Shared TabFooter As String = ""
    Public Shared StartTime As DateTime
    Public Shared CacheStartTime As DateTime = Now

    ''' <summary>
    ''' An instance timer. OnStart gives it a one-second interval and the Timer_Tick handler, then
    ''' starts it.
    ''' </summary>
    Private Timer As System.Timers.Timer = New System.Timers.Timer()

    ''' <summary>
    ''' Becomes True only after every counter in OnStart has been bound and reset. OnStop checks it
    ''' before writing a counter, so a failed setup never leads to counter writes.
    ''' </summary>
    Private Shared PerformanceCounterInitialized As Boolean = False

    Private Shared totalUsedMemoryCnt As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter()
    Private Shared ItemsinMemoryCacheCnt As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter()
    Private Shared SIPReqRecvdCnt As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter()
    Private Shared SIPReqRecvdRateCnt As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter()
    Private Shared SIPSuccCnt As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter()
    Private Shared MemCacheRepliesCnt As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter()
    Private Shared SIPFailCnt As System.Diagnostics.PerformanceCounter = New System.Diagnostics.PerformanceCounter()

    ''' <summary>
    ''' ContentTypes maps a file extension to its MIME type. httpMenuOptions maps a request name to
    ''' the bytes to send back. OnStart fills both.
    ''' </summary>
    Private Shared ContentTypes As Hashtable = New Hashtable
    Private Shared httpMenuOptions As Hashtable = New Hashtable

    Private Shared LogID As String = "127.0.0.1"

    ''' <summary>
    ''' Maps EventLogEntryType names to short labels. OnStart fills it.
    ''' </summary>
    Private Shared EventType As Hashtable = New Hashtable

    Private Shared dataSet As New System.Data.DataSet
    ''' <summary>
    ''' The table has no columns until OnStart adds Prefix, RegEx, URI and Len. ReadRoutes and
    ''' CommitDB address these columns by position 0 to 3, so their order must stay as it is.
    ''' </summary>
    Private Shared RoutesTable As DataTable = dataSet.Tables.Add("Routes")

    Private Shared LoopbackNetwork As IPAddress = IPAddress.Parse("127.0.0.0")
    Private Shared LoopbackMask As IPAddress = IPAddress.Parse("255.0.0.0")

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ' UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Sub Main()
        Dim ServicesToRun As System.ServiceProcess.ServiceBase()

        ' ServiceBase.Run blocks and hands this single instance to the service control manager,
        ' which then calls OnStart and OnStop.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TSRServer}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "TSRServer"
    End Sub

    ''' <summary>
    ''' Finds the local IPv4 address the operating system would send from to reach DestinationStr.
    ''' Any failure, or an empty result, falls back to PreferredIP.
    ''' </summary>
    Private Shared Function GetListenIP(ByVal DestinationStr As String) As String
        Dim HasLetters As Regex
        Dim ListenIP As String = ""
        HasLetters = New Regex("[a-z]", RegexOptions.IgnoreCase)
        Try
            Dim DestinationAddress As IPAddress = IPAddress.Parse(If(HasLetters.IsMatch(DestinationStr), Resolve(DestinationStr), DestinationStr))
            If IsIpInNetwork(DestinationAddress, LoopbackNetwork, LoopbackMask) Then
                ListenIP = "127.0.0.1"
                Exit Try
            End If
            Dim LocalEndPoint As IPEndPoint
            Dim RemoteEndPoint As New IPEndPoint(DestinationAddress, 0)
            ' Declared As Object so that Size and the default indexer bind late to the
            ' SocketAddress members at run time. That late binding compiles only with Option
            ' Strict off.
            Dim Address As Object = RemoteEndPoint.Serialize()
            Dim InBytes(Address.Size - 1) As Byte
            Using QuerySocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                For i As Integer = 0 To Address.Size - 1
                    InBytes(i) = Address(i)
                Next
                Dim OutBytes(InBytes.Length - 1) As Byte
                ' RoutingInterfaceQuery takes the serialized destination address and fills
                ' OutBytes with the serialized address of the local interface the routing table
                ' picks. Those bytes are copied back into Address, and Create decodes them into an
                ' endpoint.
                QuerySocket.IOControl(IOControlCode.RoutingInterfaceQuery, InBytes, OutBytes)
                For j As Integer = 0 To Address.Size - 1
                    Address(j) = OutBytes(j)
                Next
            End Using
            LocalEndPoint = RemoteEndPoint.Create(Address)
            ListenIP = LocalEndPoint.Address.ToString()
        Catch ex As Exception
            ListenIP = PreferredIP
        End Try
        If ListenIP = "" Then
            ListenIP = PreferredIP
        End If
        Return ListenIP
    End Function

    ''' <summary>
    ''' Tests network membership by masking both addresses and comparing the results. All three
    ''' addresses are converted to UInt32 with the same byte order, so the masking works byte by
    ''' byte on any platform.
    ''' </summary>
    Private Shared Function IsIpInNetwork(ByVal ip As IPAddress, ByVal network As IPAddress, ByVal mask As IPAddress) As Boolean
        Dim MaskAddress As Long
        Dim NetworkAddress As Long = BitConverter.ToUInt32(network.GetAddressBytes(), 0)
        MaskAddress = BitConverter.ToUInt32(mask.GetAddressBytes(), 0)
        Return (MaskAddress And NetworkAddress) = (MaskAddress And BitConverter.ToUInt32(ip.GetAddressBytes(), 0))
    End Function

    Private Shared Function Resolve(ByVal input As String) As String
        Dim HasLetters As New Regex("[a-z]", RegexOptions.IgnoreCase)
        Try
            If HasLetters.Match(input).Success Then
                Return Dns.GetHostEntry(input).AddressList.GetValue(0).ToString()
            End If
            Return input
        Catch ex As Exception
            Return "0.0.0.0"
        End Try
    End Function

    ''' <summary>
    ''' Builds a 12-character machine identifier. It concatenates the OS serial, the registered
    ''' user, MachineGuid, the BIOS serial and the baseboard serial, then hashes the result with
    ''' Generatehash. Each source is read in its own Try, so a source that fails adds an empty
    ''' string instead of stopping the rest.
    ''' </summary>
    Private Shared Function getmac() As String
        Dim OSSerial As String = ""
        Dim RegisteredUser As String = ""
        Dim MachineGuid As String = ""
        Dim BIOSSerial As String = ""
        Dim BoardSerial As String = ""
        Dim MachineGuid64 As String = ""
        Dim MachineGuid32 As String = ""
        Dim HardwareID As String = ""

        Try
            Using OSSearcher As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_OperatingSystem")
                For Each OSObject As ManagementObject In OSSearcher.Get()
                    ' When WMI returns several objects, the last one's values win. An exception
                    ' leaves whatever was read before it.
                    OSSerial = OSObject("SerialNumber").ToString()
                    RegisteredUser = OSObject("RegisteredUser").ToString()
                Next
            End Using
        Catch ex As Exception
        End Try

        Try
            Using BaseKey64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using CryptoKey64 As RegistryKey = BaseKey64.OpenSubKey("SOFTWARE\Microsoft\Cryptography", RegistryKeyPermissionCheck.ReadSubTree)
                    ' "default" is what GetValue returns when MachineGuid is absent, so the check
                    ' further down treats it as no value. A missing subkey makes OpenSubKey return
                    ' Nothing, and the resulting exception leaves the GUID empty.
                    Using GuidValue64 As Object = CryptoKey64.GetValue("MachineGuid", "default")
                        MachineGuid64 = CStr(GuidValue64)
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try

        Try
            Using BaseKey32 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                Using CryptoKey32 As RegistryKey = BaseKey32.OpenSubKey("SOFTWARE\Microsoft\Cryptography", RegistryKeyPermissionCheck.ReadSubTree)
                    Using GuidValue32 As Object = CryptoKey32.GetValue("MachineGuid", "default")
                        MachineGuid32 = CStr(GuidValue32)
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try

        ' The 64-bit registry view is preferred. The 32-bit view is used only when the 64-bit
        ' value is empty or absent.
        If MachineGuid64 <> "" AndAlso MachineGuid64 <> "default" Then
            MachineGuid = MachineGuid64
        ElseIf MachineGuid32 <> "" AndAlso MachineGuid32 <> "default" Then
            MachineGuid = MachineGuid32
        End If

        Try
            Using BIOSSearcher As New ManagementObjectSearcher("SELECT * FROM Win32_BIOS")
                For Each BIOSObject As ManagementObject In BIOSSearcher.Get()
                    BIOSSerial = CStr(BIOSObject("SerialNumber"))
                Next
            End Using
        Catch ex As Exception
        End Try

        Try
            Using BoardSearcher As New ManagementObjectSearcher("SELECT * FROM Win32_baseboard")
                For Each BoardObject As ManagementObject In BoardSearcher.Get()
                    BoardSerial = CStr(BoardObject("SerialNumber"))
                Next
            End Using
        Catch ex As Exception
        End Try

        Try
            ' The hash is upper-cased and cut to its first 12 characters. If this step throws,
            ' including when the hash is shorter than 12 characters, the function returns an empty
            ' string.
            HardwareID = Generatehash(OSSerial & RegisteredUser & MachineGuid & BIOSSerial & BoardSerial).ToUpperInvariant().Substring(0, 12)
        Catch ex As Exception
        End Try

        Return HardwareID
    End Function

    ''' <summary>
    ''' Writes RoutesTable to DBFile in the format ReadRoutes parses, after first keeping the
    ''' previous file as TSRServer.old.db. Errors are logged and then rethrown to the caller.
    ''' </summary>
    Private Shared Sub CommitDB()
        Dim OldDBFile As String = My.Application.Info.DirectoryPath & "\TSRServer.old.db"
        Dim DBWriter As StreamWriter = Nothing
        Dim SortedRows As DataRow()
        Dim Row As DataRow
        Try
            ' Only one backup is kept. With no old copy yet, the current file is copied and then
            ' deleted. Otherwise the old copy is deleted and the current file is renamed to take
            ' its place.
            If File.Exists(DBFile) Then
                If Not File.Exists(OldDBFile) Then
                    My.Computer.FileSystem.CopyFile(DBFile, OldDBFile)
                    My.Computer.FileSystem.DeleteFile(DBFile)
                Else
                    My.Computer.FileSystem.DeleteFile(OldDBFile)
                    Rename(DBFile, OldDBFile)
                End If
            End If
            DBWriter = New StreamWriter(DBFile)
            DBWriter.NewLine = vbCrLf
            If RoutesTable.Rows.Count > 0 Then
                ' The sort is on the string Prefix, descending, so "4420" comes before "44", which
                ' comes before "1". An empty table produces an empty file with no section header.
                SortedRows = RoutesTable.Select("", "Prefix DESC")
                DBWriter.WriteLine("[Routes]")
                For Each Row In SortedRows
                    ' Each line holds the three quoted fields joined by "," (quote, comma, quote),
                    ' which is exactly the separator ReadRoutes splits on. Len is not written,
                    ' because ReadRoutes works it out again from the prefix.
                    DBWriter.WriteLine("""" & Row(0) & """,""" & Row(1) & """,""" & Row(2) & """")
                Next
                DBWriter.WriteLine("")
            End If
            DBWriter.Flush()
            DBWriter.Close()
        Catch ex As Exception
            ' The writer is disposed so the new file is not left open. The exception is rethrown,
            ' so the caller learns that the backup may already have been rotated while the new
            ' file is incomplete.
            If Logging > 2 Then
                LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (CommitDB): " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
            End If
            If DBWriter IsNot Nothing Then DBWriter.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads the [Routes] section of DBFile into RoutesTable, replacing its rows. Read errors and
    ''' bad lines are logged rather than thrown.
    ''' </summary>
    Private Shared Sub ReadRoutes()
        Dim Lines As String()
        Dim Section As String
        Dim FieldSplitter As Regex
        Dim Fields As String()
        Dim Row As DataRow
        Dim SectionName As String
        Dim InSection As Boolean
        Dim DBReader As StreamReader
        Dim Prefix, RegExValue, RouteURI As String
        Try
            ' When DBFile is missing, the table keeps any rows it already had, and the count is
            ' still logged below.
            If My.Computer.FileSystem.FileExists(DBFile) Then
                DBReader = New StreamReader(DBFile)
                ' Lines must end in CR LF, as CommitDB writes them. A file with bare LF endings
                ' arrives as a single line and yields no routes.
                Lines = Regex.Split(DBReader.ReadToEnd(), "\r\n")
                FieldSplitter = New Regex(""",""")
                Section = ""
                SectionName = "routes"
                InSection = False
                DBReader.Close()
                ' The table is cleared only after the file has been read in full, so an open or
                ' read failure leaves the earlier routes in place.
                RoutesTable.Rows.Clear()
                For Each Line As String In Lines
                    ' A header line found outside the section just records itself. Only a header
                    ' that normalizes to "[routes]" turns InSection on.
                    If Regex.Match(Line, "^\s*\[.*\]\s*$").Success AndAlso Not InSection Then
                        Section = Line.Trim()
                        ' Spaces are removed and the text lower-cased before comparing, so "[
                        ' Routes ]" also matches.
                        If Section.ToLowerInvariant().Replace(" ", "") = "[" & SectionName & "]" Then
                            InSection = True
                        End If
                    Else
                        ' The first header after the Routes section ends parsing. Sections after
                        ' it are ignored.
                        If Regex.Match(Line, "^\s*\[.*\]\s*$").Success AndAlso InSection = True Then
                            Exit For
                        End If
                        If InSection AndAlso Line <> "" Then
                            ' Example: the line "44","","sip:gw" splits into "44 (with a leading
                            ' quote), an empty string, and sip:gw" (with a trailing quote).
                            ' Trimming then gives prefix 44, regex ^.*$ and URI sip:gw, with Len
                            ' 2. Lines with fewer than three fields are skipped.
                            Fields = FieldSplitter.Split(Line)
                            If Fields.Length > 2 Then
                                Try
                                    Prefix = Fields(0).TrimStart(""""c).Trim()
                                    ' An empty RegEx field is replaced with ^.*$, which matches
                                    ' any number.
                                    RegExValue = If(Fields(1).TrimStart(""""c).Trim() <> "", Fields(1).TrimStart(""""c).Trim(), "^.*$")
                                    RouteURI = Fields(2).TrimEnd(""""c).Trim()
                                    If Prefix <> "" Then
                                        Row = RoutesTable.NewRow()
                                        Row(0) = Prefix
                                        Row(1) = RegExValue
                                        Row(2) = RouteURI
                                        Row(3) = Prefix.Length
                                        RoutesTable.Rows.Add(Row)
                                    End If
                                Catch ex As Exception
                                    If Logging <> 0 Then
                                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (ReadRoutes-i): " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
                                    End If
                                End Try
                            End If
                        End If
                    End If
                Next
                ' AcceptChanges marks the loaded rows as unchanged, so the table starts without
                ' pending changes.
                RoutesTable.AcceptChanges()
            End If
            If Logging > 0 Then
                LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - " & RoutesTable.Rows.Count & " route entry read into memory." & vbCrLf)
                WritetoEventLog(RoutesTable.Rows.Count & " route entry read into memory.", EventLogEntryType.Information)
            End If
        Catch ex As Exception
            If Logging <> 0 Then
                LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (ReadRoutes-o): " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens the UDP SIP socket and starts the receive thread. On failure it reports through the
    ''' GUI, the event log and the log file, and sets StopSIPThreads.
    ''' </summary>
    Private Shared Sub StartSIPListener()
        Try
            udplistener = New Sockets.UdpClient
            ' The connection-reset control code is applied only on NT-family Windows.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then udplistener.Client.IOControl(CType(SIO_UDP_CONNRESET, IOControlCode), New Byte() {Convert.ToByte(False)}, Nothing)
            udplistener.Client.Bind(New IPEndPoint(IPAddress.Any, ListenPort))

            'start UDP listener
            UDPSIPThread = New Threading.Thread(AddressOf SIPUDPListener)
            ' As a background thread, the listener does not keep the process alive once the
            ' service stops.
            UDPSIPThread.IsBackground = True
            UDPSIPThread.Start()

        Catch ex As Exception
            UpdateGUI("Status_Label", "Unable to initialize UDP thread [" & ListenPort & "]")
            WritetoEventLog("Unable to initialize UDP thread [" & ListenPort & "]", EventLogEntryType.Error)
            If Logging > 0 Then
                LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Unable to initialize UDP thread [" & ListenPort & "]" & vbCrLf)
                If Developer Then
                    LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - " & ex.ToString() & vbCrLf)
                Else
                    LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - " & ex.Message.Replace(vbCrLf, " ") & vbCrLf)
                End If
            End If
            ' Set here so that other code watching the flag knows the SIP side did not start.
            StopSIPThreads = True
        End Try
    End Sub

    ''' <summary>
    ''' Starts the web interface only when a password is configured. The listener runs its session
    ''' loop on a new thread that OnStop later waits for.
    ''' </summary>
    Private Shared Sub StartHTTPServer()
        If HTTPServerPassword <> "" Then

            Try

                ' The running flag is set before the listener starts, and the catch block clears
                ' it again if startup fails.
                HTTPServerRunning = True
                HTTPServer = New TcpListener(IPAddress.Any, HTTPServerPort)
                HTTPServer.Start()
                'start up the http listener

                Dim Session As HTTPSession = New HTTPSession(HTTPServer)

                ' The thread is a foreground thread, so it can keep the process alive. OnStop
                ' waits for it to stop.
                HTTPServerThread = New Thread(New ThreadStart(AddressOf Session.ProcessThread))
                HTTPServerThread.Start()
                WritetoEventLog("Web server started on port " & HTTPServerPort, EventLogEntryType.Information)
                ' Here Logging is converted from Integer to Boolean, so any nonzero level writes
                ' the line.
                If Logging Then LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Web server started on port " & HTTPServerPort & vbCrLf)

            Catch ex As Exception
                ' Clearing HTTPServerEnabled makes OnStop skip the HTTP shutdown steps.
                HTTPServerRunning = False
                HTTPServerEnabled = False
                WritetoEventLog("Web server could not be started on port " & HTTPServerPort & "; " & ex.Message, EventLogEntryType.Warning)
                If Logging Then LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Web server could not be started on port " & HTTPServerPort & "; " & ex.Message & vbCrLf)

            End Try
        Else

            ' This branch writes to the log file whatever the Logging level is.
            WritetoEventLog("A valid HTTP server interaface password is not specified, disabling HTTP interface", EventLogEntryType.Warning)
            LogWriter(writer, (Date.Now).ToString("dd.MM.yyyy HH:mm:ss.fff") & " - A valid HTTP server interaface password is not specified, disabling HTTP interface." & vbCrLf)

        End If
    End Sub

    ''' <summary>
    ''' Startup order matters here. The log writer must exist before anything logs, settings must be
    ''' read before ports and flags are used, route columns must exist before routes load, and the
    ''' SIP listener starts before the HTTP interface and the counters.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        If Not Directory.Exists(My.Application.Info.DirectoryPath & "\Logs") Then
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\Logs")
        End If
        ' Opens the log file in append mode with AutoFlush, so a restart on the same day adds to
        ' the same file and every line reaches disk right away.
        writer = New StreamWriter(LogFile, True)
        writer.AutoFlush = True
        Read_Settings()
        GetIPList()

        ' The columns have to be added before ReadRoutes runs, because it fills rows by position 0
        ' to 3.
        RoutesTable.Columns.Add("Prefix", GetType(String))
        RoutesTable.Columns.Add("RegEx", GetType(String))
        RoutesTable.Columns.Add("URI", GetType(String))
        RoutesTable.Columns.Add("Len", GetType(Integer))
        If UseSQLServer Then
            Dim SQLResult As Integer = TestSQLConnection()
            If SQLResult <> 0 Then
                ' The result code indexes the message array. For example, code 2 produces "SQL
                ' Server connection test failed: the connection could not be opened." The array
                ' covers codes 0 to 3, and 0 means success.
                Dim SQLMessage As String = "SQL Server connection test failed: " & {"", "the Routes table could not be found", "the connection could not be opened", "SQL error"}(SQLResult) & "."
                LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - " & SQLMessage & vbCrLf)
                WritetoEventLog(SQLMessage, EventLogEntryType.Error)
            End If
        Else
            ReadRoutes()
        End If

        LogSender = New Sockets.UdpClient()

        StartSIPListener()

        Dim Resources As New EmbeddedResourceReader
        ContentTypes("png") = "image/png"
        ContentTypes("ico") = "image/x-icon"
        ContentTypes("gif") = "image/gif"
        ContentTypes("js") = "text/javascript"
        ContentTypes("css") = "text/css"
        ' The login page is stored as ASCII bytes, so any non-ASCII characters in it become
        ' question marks.
        httpMenuOptions("sendlogin") = Encoding.ASCII.GetBytes(Resources.GetFromResources("TSRServer.Login.html"))
        httpMenuOptions("delete.png") = Resources.GetBinaryFromResources("TSRServer.delete.png")
        httpMenuOptions("favicon.ico") = Resources.GetBinaryFromResources(IconResource)
        EventType("Information") = "Info"
        EventType("Warning") = "Warning"
        EventType("Error") = "Error"
        EventType("SuccessAudit") = "Audit"
        EventType("FailureAudit") = "Failure"
        TabHeader = Resources.GetFromResources("TSRServer.TabHeader.html")
        TabFooter = Resources.GetFromResources("TSRServer.TabFooter.html")
        If HTTPServerEnabled Then StartHTTPServer()

        Try
            ' Counters and CounterNames are parallel arrays, and index idx pairs each counter with
            ' its name. When adding a counter, extend both arrays in the same order.
            Dim Counters() As PerformanceCounter = {totalUsedMemoryCnt, ItemsinMemoryCacheCnt, SIPReqRecvdCnt, SIPReqRecvdRateCnt, SIPSuccCnt, MemCacheRepliesCnt, SIPFailCnt}
            Dim CounterNames() As String = {"Total used memory (KB)", "Items in memory cache", "SIP requests received", "SIP requests received/sec", "SIP successful replies", "Memory cache replies", "SIP failed replies"}
            ' The category is created only when it is missing. On a machine where it already
            ' exists, a newly added counter name will not exist and binding it fails into the
            ' catch below.
            If Not PerformanceCounterCategory.Exists("TSRServer") Then
                Dim CounterData As New CounterCreationDataCollection
                For Each CounterName As String In CounterNames
                    CounterData.Add(New CounterCreationData(CounterName, CounterName, PerformanceCounterType.NumberOfItems64))
                Next
                PerformanceCounterCategory.Create("TSRServer", "TSRServer counters", PerformanceCounterCategoryType.SingleInstance, CounterData)
            End If
            For idx As Integer = 0 To Counters.Length - 1
                Counters(idx).CategoryName = "TSRServer"
                Counters(idx).CounterName = CounterNames(idx)
                Counters(idx).ReadOnly = False
                ' Every counter restarts at 0 on each service start.
                Counters(idx).RawValue = 0
            Next
            PerformanceCounterInitialized = True
        Catch ex As Exception
            WritetoEventLog("Service counters could not be initialized; " & ex.Message, EventLogEntryType.Warning)
        End Try

        ' Converting a Date at midnight to a string gives only the date part, so adding "
        ' 00:00:00" produces a parseable string for the start of today.
        StartTime = Date.Parse(Now.Date & " 00:00:00")
        Timer.Interval = 1000
        AddHandler Timer.Elapsed, AddressOf Timer_Tick
        Timer.Start()

        ' The handler runs whenever a local network address changes.
        AddHandler NetworkChange.NetworkAddressChanged, AddressOf AddressChangedCallback

        If Logging > 0 Then
            LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - TSRServer started, listening on port " & ListenPort & "." & vbCrLf)
        End If
        WritetoEventLog("TSRServer started, listening on port " & ListenPort & ".", EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Shuts down in order. It sets the stop flag, wakes the SIP socket, closes it, resets the
    ''' memory counter, stops the HTTP listener and waits for its thread, and closes the log writer
    ''' last. Any exception ends the sequence silently.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            Dim StopSender As New Sockets.UdpClient()
            StopSIPThreads = True
            ' Sends one byte, the CR of vbCrLf, to the listen port on loopback, so a receive
            ' blocked on that port returns after StopSIPThreads is already True.
            StopSender.Send(Encoding.ASCII.GetBytes(vbCrLf), 1, "127.0.0.1", ListenPort)
            StopSender.Close()
            udplistener.Close()
            If PerformanceCounterInitialized Then
                totalUsedMemoryCnt.RawValue = 0
            End If
            If HTTPServerEnabled Then
                HTTPServerRunning = False
                Try
                    HTTPServer.Server.Close()
                Catch ex As Exception
                End Try
                Try
                    HTTPServer.Stop()
                Catch ex As Exception
                End Try
                ' Spins without sleeping until the HTTP session thread reaches the Stopped state.
                Do
                Loop While HTTPServerThread.ThreadState <> Threading.ThreadState.Stopped
            End If
            ' The writer is closed last, so every earlier step can still log.
            writer.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
