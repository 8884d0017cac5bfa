' Runs the service's periodic housekeeping, its logging and event reporting, and the UDP receive
' loop for SIP traffic. Each timer tick either rotates the daily log file and rechecks the
' evaluation end date, or clears the memory cache when its period is up; in both cases it then
' refreshes the performance counters. LogWriter serializes writes through LogLock and the shared
' Logwriting flag, and the rotation code waits on the same flag and lock before it swaps the
' shared writer. Messages go to the log file, to the Windows Application event log, and to the GUI
' as loopback UDP datagrams.
Imports System.IO
Imports System.Management
Imports System.Exception
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Timers
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Reflection.Assembly
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Diagnostics


Partial Public Class TSRServer
    Inherits System.ServiceProcess.ServiceBase

    ' Global variables

    ' Log file name

    ' UDP Listener

    ' Log writer

    ' SipServer UDP Port

    ' Logging 0 - None/1-Low/2-Medium/3-High/4-VeryHigh/5-Maximum

    ' Running in Developer Mode

    ' Freeware mode on | off

    ' Evaluation mode ON | OFF

    ' Evaluation end date

    ' Use Memory Cache

    ' Time to clear cache

    ' Stop SIP Threads

    ' Underlaying connection to the GUI

    ' GUI UDP Port

    Public Sub Timer_Tick(ByVal sender As Object, _
                      ByVal e As Timers.ElapsedEventArgs)

        Dim SavedLogging As Integer

        ' Rotation sets StartTime to midnight of the current day, so the next rotation happens on
        ' the first tick more than 24 hours after that midnight.
        If Now.Subtract(StartTime).TotalSeconds > 24 * 3600 Then

            SavedLogging = Logging

            ' Month and day under 10 get a leading 0, so month 3 and day 7 become "0307" and the
            ' name follows the yyyyMMdd pattern.
            LogFile = My.Application.Info.DirectoryPath & "\Logs\TSRServer-" & _
                Now.Year & If(Now.Month < 10, 0, "") & Now.Month & If(Now.Day < 10, 0, "") & Now.Day & ".log"

            ' A failure here is ignored; opening the StreamWriter below then fails and is handled
            ' by that block's Catch.
            Try
                If Not Directory.Exists(My.Application.Info.DirectoryPath & "\Logs") Then
                    Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\Logs")
                End If
            Catch
            End Try

            Try
                ' Zero logging stops the Logging-guarded callers from starting new writes, and the
                ' loop waits for a write already in progress. If the reopen fails, Logging is
                ' never restored, which leaves logging disabled as the event log message states.
                Logging = 0

                While (Logwriting = True)
                    Thread.Sleep(10)
                End While

                SyncLock LogLock
                    writer.Close()
                End SyncLock

                ' Passing False overwrites any existing file with the same day's name instead of
                ' appending to it.
                writer = New StreamWriter(LogFile, False)

                writer.AutoFlush = True

                Logging = SavedLogging
            Catch
                WritetoEventLog("Could not open log file: " & LogFile & ". Disabling logging...", EventLogEntryType.Error)
            End Try

            StartTime = Date.Parse(Now.Date & " 00:00:00")

            If Evalulation = True Then
                ' When EvalEnds has been reached, the mode switches to freeware and evaluation
                ' ends. Otherwise the expiry date is logged again on each rotation.
                If EvalEnds.Subtract(Now).TotalSeconds <= 0 Then
                    Freeware = True
                    Evalulation = False
                    If Logging <> 0 Then
                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Evaluation period is expired." & vbNewLine)
                    End If

                    WritetoEventLog("Evaluation period is expired.", EventLogEntryType.Information)

                Else
                    Freeware = False
                    Evalulation = True
                    If Logging <> 0 Then LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Evaluation expires on " & EvalEnds.ToShortDateString() & "." & vbNewLine)

                    WritetoEventLog("Evaluation expires on " & EvalEnds.ToShortDateString() & ".", EventLogEntryType.Information)
                End If
            End If

        Else
            ' This check runs only on ticks that do not rotate the log. With CacheRefreshPeriod at
            ' 6, the cache is cleared on the first such tick more than 6 hours after
            ' CacheStartTime.
            If UseMemoryCache = True Then
                If Now.Subtract(CacheStartTime).TotalHours > CacheRefreshPeriod Then
                    CacheStartTime = Now
                    MemoryCache.Clear()
                    LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Memory cache cleared." & vbNewLine)
                    WritetoEventLog("Memory cache cleared.", EventLogEntryType.Information)
                End If
            End If
        End If

        ' The received-request rate counter is reset to 0 on each tick. The working set is
        ' reported in KB, so 52,428,800 bytes becomes 51200.
        If PerformanceCounterInitialized Then
            ' Connections
            SIPReqRecvdRateCnt.RawValue = 0

            ' Memory Usage
            totalUsedMemoryCnt.RawValue = CLng(Process.GetCurrentProcess.WorkingSet64 / 1024)
            ' Cache Usage
            ItemsinMemoryCacheCnt.RawValue = MemoryCache.Count
        End If

    End Sub

    ''' <summary>
    ''' The handler acts only while not already in freeware mode, so repeated events are logged and
    ''' reported once.
    ''' </summary>
    Private Shared Sub OnDeleted(ByVal source As Object, ByVal e As FileSystemEventArgs)
        If Freeware = False Then
            Freeware = True
            LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Registration Key deleted; changing mode to freeware." & vbNewLine)
            UpdateGUI("Status_Label", "Registration Key deleted; changing mode to freeware.")
            WritetoEventLog("Registration Key deleted; changing mode to freeware.", EventLogEntryType.Warning)
        End If
    End Sub

    ''' <summary>
    ''' A rename gets the same treatment as a deletion, but unlike OnDeleted it does not notify the
    ''' GUI.
    ''' </summary>
    Private Shared Sub OnRenamed(ByVal source As Object, ByVal e As RenamedEventArgs)
        If Freeware = False Then
            Freeware = True
            LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Registration Key deleted; changing mode to freeware." & vbNewLine)
            WritetoEventLog("Registration Key deleted; changing mode to freeware.", EventLogEntryType.Warning)
        End If
    End Sub

    ''' <summary>
    ''' The wait is skipped when Logging is 0, so rotation's own wait cannot be held up here. Write
    ''' errors are swallowed, and Logwriting is cleared after the Try block even when the write
    ''' throws.
    ''' </summary>
    Private Shared Sub LogWriter(ByVal Writer As StreamWriter, ByVal Message As System.String)
        Try
            While Logwriting = True AndAlso Logging <> 0
                Thread.Sleep(10)
            End While
            ' The lock lets one thread at a time write, and none while the writer is swapped.
            SyncLock LogLock
                Logwriting = True
                Writer.WriteLine(Message)
            End SyncLock
        Catch
        End Try
        Logwriting = False
    End Sub

    Public Shared Sub UpdateGUI(ByVal Command As System.String, ByVal Message As System.String)
        ' The command and the message travel as one UTF-8 datagram, split by a newline, which the
        ' receiver can use to separate them.
        Dim Send() As Byte = Encoding.UTF8.GetBytes(Command & vbNewLine & Message)
        Try
            ' The datagram goes to the local machine on GUIPort, and send failures are ignored.
            LogSender.Send(Send, Send.Length, New IPEndPoint(IPAddress.Parse("127.0.0.1"), GUIPort))
        Catch
        End Try
    End Sub

    Public Shared Function WritetoEventLog(ByVal sEvent As System.String, ByVal MessType As EventLogEntryType) As Integer

        Dim sSource As String = "TSRServer"
        Dim sLog As String = "Application"
        Dim sMachine As String = "."
        'Write entry to log.

        Try
            ' The "." machine name means the local computer. The TSRServer source is registered
            ' under the Application log the first time it is needed, and any failure is swallowed
            ' by the Catch.
            If (EventLog.SourceExists(sSource, sMachine) = False) Then
                EventLog.CreateEventSource(sSource, sLog)
            End If

            Dim oEventLog As New EventLog(sLog, sMachine, sSource)
            oEventLog.WriteEntry(sEvent, MessType, 0)
            oEventLog.Dispose()

            Return 0

        Catch
        End Try
    End Function

    Private Shared Function Generatehash(ByVal Source As Byte()) As String
        ' BitConverter gives "AB-CD-…" form; removing hyphens and lowering case yields a
        ' 32-character lowercase hex string for the 16-byte MD5 digest.
        Return BitConverter.ToString(getMd5Hash(Source)).Replace("-", "").ToLower()
    End Function

    Private Shared Function getMd5Hash(ByVal input() As Byte) As Byte()
        Using Hasher As MD5 = MD5.Create()
            Return Hasher.ComputeHash(input)
        End Using
    End Function

#Region "Listeners"

    Private Shared Sub SIPUDPListener()
        ' The loop runs until StopSIPThreads is set; the catch blocks also leave it once the flag
        ' is seen after an exception.
        While Not StopSIPThreads

            Dim ReceivedBytes As Byte()
            Dim RemoteIpEndPoint As IPEndPoint
            Dim PacketData As SendPacket
            Try
                PacketData = New SendPacket
                RemoteIpEndPoint = Nothing
                ' Receive blocks until a datagram arrives, and fills RemoteIpEndPoint with the
                ' sender's address and port.
                ReceivedBytes = udplistener.Receive(RemoteIpEndPoint)
                PacketData.message = System.Text.Encoding.UTF8.GetString(ReceivedBytes).Trim(vbNullChar)

                ' Datagrams of 4 characters or fewer after trimming nulls are dropped without a
                ' reply thread.
                If PacketData.message.Length > 4 Then
                    PacketData.sendto = RemoteIpEndPoint.Address.ToString()
                    PacketData.sendtoport = RemoteIpEndPoint.Port
                    PacketData.receivedport = ListenPort
                    PacketData.transport = "UDP"

                    Dim Sender As UDPSender
                    Sender = New UDPSender(PacketData)
                    Dim SenderThread As Thread
                    ' Each accepted packet is handled on its own thread. IsBackground keeps these
                    ' threads from holding the process open at shutdown.
                    SenderThread = New Thread(AddressOf Sender.SendUDPPacket)
                    SenderThread.IsBackground = True
                    SenderThread.Start()
                End If

            Catch ex As IOException
            Catch ex As ThreadAbortException
                If StopSIPThreads Then Exit While
            Catch ex As SocketException
                ' SocketError.Interrupted (10004) is the error raised when the socket closes during
                ' Receive. It is not logged. Other socket errors are logged only at level 3 (High)
                ' or above.
                If Not StopSIPThreads AndAlso Logging > 2 AndAlso ex.ErrorCode <> SocketError.Interrupted Then
                    If Developer Then
                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (SIPUDPListener-Socket): " & vbNewLine & vbNewLine & ex.ToString() & vbNewLine)
                    Else
                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (SIPUDPListener-Socket): " & ex.Message & vbNewLine)
                    End If
                End If

                If StopSIPThreads Then Exit While
            Catch ex As Exception
                If Not StopSIPThreads AndAlso Logging > 2 Then
                    If Developer Then
                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (SIPUDPListener-General): " & vbNewLine & vbNewLine & ex.ToString() & vbNewLine)
                    Else
                        LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Debug Message (SIPUDPListener-General): " & ex.Message & vbNewLine)
                    End If
                End If

                If StopSIPThreads Then Exit While
            End Try
        End While
        ' The socket is closed only after the loop has ended.
        udplistener.Close()
    End Sub

#End Region

End Class
