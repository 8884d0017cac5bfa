Imports System.IO
Imports System.Text
Imports Xunit

Public Class EnumTests

    ' dnsmasq on 127.0.0.1:53 with one NAPTR record for 4321 and no upstream, and a resolv.conf naming it
    ' that only the service sees.
    Private Const NaptrRecord As String = "--naptr-record=1.2.3.4.e164.arpa,100,10,U,E2U+sip,!^[+]4321$!sip:info@enum.test!"
    Private Const Routes As String = """12"",""^(.*)$"",""sip:$1@route.test""" & vbCrLf & """default"",""^(.*)$"",""sip:$1@default.test""" & vbCrLf

    Private Shared Function ResolvConf() As String
        Dim FileName As String = Path.Combine(Path.GetTempPath(), "tsr-resolv-" & Guid.NewGuid().ToString("N"))
        File.WriteAllText(FileName, "nameserver 127.0.0.1" & vbLf)
        Return "unshare -m sh -c 'mount --bind " & FileName & " /etc/resolv.conf && exec {command}'"
    End Function

    <Fact>
    Public Sub UnroutedNumberGetsTheNaptrUriAndRoutedOneTheRoute()
        Dim Queries As New StringBuilder
        Dim Info As New ProcessStartInfo("dnsmasq", "-k -C /dev/null --listen-address=127.0.0.1 --bind-interfaces --port=53 --no-resolv --no-hosts --log-queries --log-facility=- " & NaptrRecord)
        Info.UseShellExecute = False
        Info.RedirectStandardError = True
        Using Dns As Process = Process.Start(Info)
            AddHandler Dns.ErrorDataReceived, Sub(sender, e)
                                                  SyncLock Queries
                                                      Queries.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
            Dns.BeginErrorReadLine()
            Try
                Using Service As New ServiceRun("ENUMLookupEnabled=1", Routes, Wrapper:=ResolvConf())
                    Assert.Contains("Contact: <sip:info@enum.test>", Service.Invite("43219"))
                    Assert.Contains("Contact: <sip:1299@route.test>", Service.Invite("1299"))
                    ' A name is no E.164 number: the default route answers it.
                    Assert.Contains("Contact: <sip:alic@default.test>", Service.Invite("alice"))
                End Using
                SyncLock Queries
                    Assert.Contains("query[NAPTR] 1.2.3.4.e164.arpa from 127.0.0.1", Queries.ToString())
                    Assert.DoesNotContain("9.9.2.1.e164.arpa", Queries.ToString())
                End SyncLock
                Using Service As New ServiceRun("ENUMLookupEnabled=0", Routes, Wrapper:=ResolvConf())
                    Assert.Contains("Contact: <sip:4321@default.test>", Service.Invite("4321"))
                End Using
                Using Service As New ServiceRun("ENUMLookupEnabled=0", Wrapper:=ResolvConf())
                    Assert.StartsWith("SIP/2.0 404", Service.Invite("4321"))
                End Using
            Finally
                Dns.Kill()
            End Try
        End Using
    End Sub

End Class
