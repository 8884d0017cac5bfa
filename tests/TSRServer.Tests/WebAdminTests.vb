Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Each test starts a ServiceRun inside Using, so it is disposed when the test ends, and then
''' drives it through HTTP calls to the admin pages and SIP requests. The assertions check only the
''' text that comes back or the files the service writes.
''' </summary>
Public Class WebAdminTests

    <Fact>
    Public Sub LoginNeedsThePassword()
        ' Before any login, a GET for a protected page returns a LogID cookie and the password
        ' form instead of the page.
        Using Service As New ServiceRun()
            Dim First As String = Service.Http("GET", "/Counters")
            Assert.Contains("Set-Cookie: LogID=", First)
            Assert.Contains("name=""Password""", First)
            Assert.Contains("name=""Password""", Service.Login("wrong"))
            Assert.Contains("HTTP Server login failed from 127.0.0.1", Service.EventLog())
            Assert.Contains("<li id=""selected""><a href=""Counters"">Counters", Service.Login())
        End Using
    End Sub

    <Fact>
    Public Sub CountersCountSipTrafficAndReset()
        Using Service As New ServiceRun()
            Service.Login()
            ' Number 1234 is expected to get a successful reply and 999 a failed one, so each
            ' counter reads exactly 1. The patterns skip the cell attributes and match the digit
            ' right after the font tag.
            Service.Invite("1234")
            Service.Invite("999")
            Dim Page As String = Service.Http("GET", "/Counters")
            Assert.Matches("SIP successful replies</b></font></td><td[^>]*><font[^>]*>1<", Page)
            Assert.Matches("SIP failed replies</b></font></td><td[^>]*><font[^>]*>1<", Page)
            ' Posting Reset returns the refreshed page with the failed count back at 0.
            Page = Service.Http("POST", "/Counters", "Reset=Reset")
            Assert.Matches("SIP failed replies</b></font></td><td[^>]*><font[^>]*>0<", Page)
        End Using
    End Sub

    <Fact>
    Public Sub RoutesPageSavesFiltersSelectsAndDeletes()
        Using Service As New ServiceRun()
            Service.Login()
            ' Until the route is saved, 555512 gets a 404. Once it is saved, the Contact for
            ' 555512 is expected to carry 5555 where the stored URI has $1.
            Assert.StartsWith("SIP/2.0 404", Service.Invite("555512"))
            ' As a browser encodes ^(\d{4}|0)$ and sip:$1@new.test.
            Assert.Contains("Routing table has been updated.", Service.Http("POST", "/Routes", "Prefix=5555&RegEx=%5E%28%5Cd%7B4%7D%7C0%29%24&URI=sip%3A%241%40new.test&Save=Save"))
            Assert.Contains("Contact: <sip:5555@new.test>", Service.Invite("555512"))
            ' The service is stopped before DbFile is read. The route is expected there as three
            ' quoted, comma-separated fields ending in CRLF, and after the restart the route still
            ' redirects.
            Service.Stop()
            Assert.Contains("""5555"",""^(\d{4}|0)$"",""sip:$1@new.test""" & vbCrLf, File.ReadAllText(Service.DbFile))
            Service.Start()
            Assert.Contains("Contact: <sip:5555@new.test>", Service.Invite("555512"))

            Service.Login()
            Dim Filtered As String = Service.Http("POST", "/Routes", "Selection=55&Filter=Filter")
            Assert.Contains("Routes?pfx=5555", Filtered)
            Assert.DoesNotContain("Routes?pfx=123", Filtered)
            Dim Selected As String = Service.Http("GET", "/Routes?pfx=12")
            Assert.Contains("Route for prefix '12' selected.", Selected)
            Assert.Contains("name=""URI"" type=""text"" size=""40"" value=""sip:$1@short.test""", Selected)

            ' The pdx query deletes by prefix. Afterwards 555512 is back to a 404, and 5555 is
            ' gone from the database file.
            Assert.Contains("Route entry for prefix '5555' deleted.", Service.Http("GET", "/Routes?pdx=5555"))
            Assert.StartsWith("SIP/2.0 404", Service.Invite("555512"))
            Assert.DoesNotContain("5555", File.ReadAllText(Service.DbFile))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsSaveMovesTheSipPortAndSurvivesARestart()
        ' The constructor argument sets TechPrefixLength=2, which the Settings form shows before
        ' any edit.
        Using Service As New ServiceRun("TechPrefixLength=2")
            Service.Login()
            Dim Page As String = Service.Http("GET", "/Settings")
            Assert.Contains("name=""ListenPort"" type=""text"" size=""8"" value=""" & Service.SipPort & """", Page)
            Assert.Contains("name=""TechPrefixLength"" type=""text"" size=""8"" value=""2""", Page)

            Dim NewPort As Integer = ServiceRun.FreePort()
            Page = Service.Http("POST", "/Settings", "ListenPort=" & NewPort & "&Logging=1&UseMemoryCache=1&CacheRefreshPeriod=12&TechPrefixLength=0&MinNumberLength=1&StartupMode=Manual&HTTPServerPort=" & Service.HttpPort & "&HTTPServerPassword=Secret&Save=Save")
            Assert.Contains("Setting changes saved", Page)
            Assert.Contains("<option selected=""selected"">Manual</option>", Page)
            ' OPTIONS answers 200 on the new port while the old port gives an empty reply, so the
            ' listener moved without a restart.
            Assert.StartsWith("SIP/2.0 200 OK", Service.Sip(ServiceRun.Request("OPTIONS", "1"), ToPort:=NewPort))
            Assert.Equal("", Service.Sip(ServiceRun.Request("OPTIONS", "1")))
            Dim Ini As String = File.ReadAllText(Service.IniFile)
            Assert.Contains("ListenPort=" & NewPort & vbCrLf, Ini)
            Assert.Contains("CacheRefreshPeriod=12" & vbCrLf, Ini)

            ' After the restart, the old password TSRServer is refused and Secret is accepted. The
            ' form shows the saved port and the checked cache box.
            Service.Stop()
            Service.Start()
            Assert.Contains("name=""Password""", Service.Login("TSRServer"))
            Page = Service.Login("Secret")
            Page = Service.Http("GET", "/Settings")
            Assert.Contains("name=""ListenPort"" type=""text"" size=""8"" value=""" & NewPort & """", Page)
            Assert.Contains("name=""UseMemoryCache"" type=""checkbox"" value=""1"" checked=""CHECKED""", Page)
            Assert.StartsWith("SIP/2.0 200 OK", Service.Sip(ServiceRun.Request("OPTIONS", "1"), ToPort:=NewPort))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsRefuseAPortInUse()
        Using Service As New ServiceRun()
            ' Binding to port 0 lets the system pick a free port, which Blocker then holds. Saving
            ' that port must be refused, and the service keeps answering OPTIONS on its current
            ' port.
            Using Blocker As New UdpClient(New IPEndPoint(IPAddress.Any, 0))
                Dim Busy As Integer = CType(Blocker.Client.LocalEndPoint, IPEndPoint).Port
                Service.Login()
                Dim Page As String = Service.Http("POST", "/Settings", "ListenPort=" & Busy & "&Logging=1&StartupMode=Automatic&HTTPServerPort=" & Service.HttpPort & "&HTTPServerPassword=TSRServer&Save=Save")
                Assert.Contains("Selected SIP UDP port " & Busy & " is being used by", Page)
                Assert.StartsWith("SIP/2.0 200 OK", Service.Sip(ServiceRun.Request("OPTIONS", "1")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AppLogListsAndClears()
        Using Service As New ServiceRun()
            Service.Login()
            Dim Page As String = Service.Http("GET", "/Log")
            ' The log lists the web server start entry at Info level. Clear returns the empty-log
            ' message spelled exactly as the page prints it.
            Assert.Contains("Web server started on port " & Service.HttpPort, Page)
            Assert.Contains(">Info<", Page)
            Assert.Contains("There is not any apllication log entry.", Service.Http("POST", "/Log", "Clear=Clear"))
        End Using
    End Sub

End Class
