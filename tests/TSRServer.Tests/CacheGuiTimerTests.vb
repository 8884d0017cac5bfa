Imports System.IO
Imports System.Threading
Imports Xunit

Public Class CacheGuiTimerTests

    <Fact>
    Public Sub MemoryCacheAnswersUntilGuiDeletesTheEntry()
        Using Service As New ServiceRun("UseMemoryCache=1")
            Assert.Contains("Contact: <sip:4@long.test>", Service.Invite("12345"))
            Service.Login()
            Assert.Contains("Route entry for prefix '123' deleted.", Service.Http("GET", "/Routes?pdx=123"))
            Assert.Contains("Contact: <sip:4@long.test>", Service.Invite("12345"))
            Assert.Matches("Memory cache replies</b></font></td><td[^>]*><font[^>]*>1<", Service.Http("GET", "/Counters"))

            Assert.Equal("Status_Label" & vbCrLf & "Memory cache entry for 1234 has been removed.", Service.Sip("DeleteRoute" & vbCrLf & "1234", FromPort:=Service.GuiPort))
            Assert.Contains("Contact: <sip:1234@short.test>", Service.Invite("12345"))
            Assert.Equal("", Service.Sip("DeleteRoute" & vbCrLf & "9999", FromPort:=Service.GuiPort))
        End Using
    End Sub

    <Fact>
    Public Sub TimerClearsTheCacheAfterTheRefreshPeriod()
        Using Service As New ServiceRun("UseMemoryCache=1" & vbLf & "CacheRefreshPeriod=0")
            Assert.Contains("Contact: <sip:4@long.test>", Service.Invite("1234"))
            Service.Login()
            Service.Http("GET", "/Routes?pdx=123")
            Thread.Sleep(1500)
            Assert.Contains("Contact: <sip:1234@short.test>", Service.Invite("1234"))
            Assert.Contains("Memory cache cleared.", Service.Log())
            Assert.Contains("Memory cache cleared.", Service.EventLog())
        End Using
        Using Service As New ServiceRun("UseMemoryCache=1")
            Assert.Contains("Contact: <sip:4@long.test>", Service.Invite("1234"))
            Thread.Sleep(1500)
            Assert.DoesNotContain("Memory cache cleared.", Service.Log())
        End Using
    End Sub

    <Fact>
    Public Sub GuiClearLogEmptiesTheLogFile()
        Using Service As New ServiceRun()
            Assert.Contains("TSRServer started", Service.Log())
            Assert.Equal("Status_Label" & vbCrLf & "Log file cleared.", Service.Sip("ClearLog" & vbCrLf & "x", FromPort:=Service.GuiPort))
            Assert.Equal("", Service.Log())
            ' From any other port the same datagram is not a command.
            Service.Sip("ClearLog" & vbCrLf & "x")
            Assert.StartsWith("SIP/2.0 200", Service.Sip(ServiceRun.Request("OPTIONS", "1")))
        End Using
    End Sub

    <Fact>
    Public Sub AddressChangeRereadsTheInterfaceList()
        ' A veth pair of the test's own gets a documentation address; the datagram from it goes to 127.0.0.1.
        Using Service As New ServiceRun()
            Try
                For Each Command As String In {"link add tsrv0 type veth peer name tsrv1", "link set tsrv1 up", "link set tsrv0 up", "addr add 198.51.100.7/32 dev tsrv0"}
                    Process.Start("ip", Command).WaitForExit()
                Next
                Thread.Sleep(1500)
                Using Gui As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Parse("198.51.100.7"), Service.GuiPort))
                    Dim Data() As Byte = Text.Encoding.UTF8.GetBytes("ClearLog" & vbCrLf & "x")
                    Gui.Send(Data, Data.Length, "127.0.0.1", Service.SipPort)
                End Using
                Thread.Sleep(500)
                Assert.Equal("", Service.Log())
            Finally
                Process.Start("ip", "link del tsrv0").WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TimerMovesTheLogToTheNewDayAfterMidnight()
        Using Service As New ServiceRun("Logging=2", Wrapper:="env LD_PRELOAD=$(echo /usr/lib/*/faketime/libfaketime.so.1) FAKETIME='@2027-01-31 23:59:57' FAKETIME_DONT_FAKE_MONOTONIC=1 {command}")
            Dim Logs As String = Path.Combine(Service.Folder, "Logs")
            Assert.Contains("TSRServer started", File.ReadAllText(Path.Combine(Logs, "TSRServer-20270131.log")))
            Thread.Sleep(5000)
            Service.Invite("1234")
            Dim NewDay As String = File.ReadAllText(Path.Combine(Logs, "TSRServer-20270201.log"))
            Assert.Contains("SIP req. from", NewDay)
            Assert.DoesNotContain("SIP req. from", File.ReadAllText(Path.Combine(Logs, "TSRServer-20270131.log")))
        End Using
    End Sub

End Class
