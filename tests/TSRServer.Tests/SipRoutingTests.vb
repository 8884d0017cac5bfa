' Each test starts the service through ServiceRun inside a Using block, sends it SIP text and
' checks the reply, the log or the event log. With no arguments the service loads the two entries
' in ServiceRun.Routes. A test can pass extra settings lines, or replace the route lines, to
' change its behaviour.
Imports Xunit

Public Class SipRoutingTests

    <Fact>
    Public Sub StartAnswersAndStopEndsIt()
        Using Service As New ServiceRun()
            Assert.Contains("2 route entry read into memory.", Service.Log())
            Assert.Contains("TSRServer started", Service.EventLog())
            Assert.StartsWith("SIP/2.0 200 OK", Service.Sip(ServiceRun.Request("OPTIONS", "1234")))
            Service.Stop()
            ' After Stop the same request gets an empty string back, meaning no reply arrives.
            Assert.Equal("", Service.Sip(ServiceRun.Request("OPTIONS", "1234")))
        End Using
    End Sub

    <Fact>
    Public Sub InviteGetsLongestPrefixRewrittenOnItsFirstFourDigits()
        Using Service As New ServiceRun()
            Dim Reply As String = Service.Invite("12345678")
            Assert.StartsWith("SIP/2.0 302 Moved Temporarily", Reply)
            Assert.Contains("Contact: <sip:4@long.test>", Reply)
            ' "1299" does not match the longer prefix, so the shorter one answers, and its capture
            ' keeps the whole number.
            Assert.Contains("Contact: <sip:1299@short.test>", Service.Invite("1299"))
        End Using
    End Sub

    <Fact>
    Public Sub UnroutedNumberGetsDefaultRouteOrNotFound()
        ' The extra CSV line adds a "default" entry whose pattern captures the whole number into
        ' $1.
        Using Service As New ServiceRun(RouteLines:=ServiceRun.Routes & """default"",""^(.*)$"",""sip:$1@default.test""" & vbCrLf)
            Assert.Contains("Contact: <sip:999@default.test>", Service.Invite("999"))
        End Using
        Using Service As New ServiceRun()
            ' Without a default entry, an unrouted number gets 404.
            Assert.StartsWith("SIP/2.0 404 Not found", Service.Invite("999"))
        End Using
    End Sub

    <Fact>
    Public Sub TechPrefixIsRemovedForLookupAndPutBack()
        ' Settings lines are separated by vbLf.
        Using Service As New ServiceRun("TechPrefixLength=3" & vbLf & "MinNumberLength=4")
            Assert.Contains("Contact: <sip:7774@long.test>", Service.Invite("7771234"))
            ' Too short to carry a tech prefix: looked up as it is.
            Assert.StartsWith("SIP/2.0 404", Service.Invite("777123"))
        End Using
    End Sub

    <Fact>
    Public Sub SippyLNRAnswersWithTransferContact()
        Using Service As New ServiceRun("SippyLNR=1")
            ' With SippyLNR the 302 names the dialled number, then npdi, then the routed URI after
            ' rn=.
            Assert.Contains("Contact: Transfer <sip:1234;npdi;rn=sip:4@long.test>", Service.Invite("1234"))
            ' An unrouted number still gets a Transfer contact, with nothing after the semicolon,
            ' instead of a 404.
            Assert.Contains("Contact: Transfer <sip:999;>", Service.Invite("999"))
        End Using
    End Sub

    <Fact>
    Public Sub UnsupportedAndMalformedRequestsGetTheirErrors()
        Using Service As New ServiceRun()
            Assert.StartsWith("SIP/2.0 501 Not Implemented", Service.Sip(ServiceRun.Request("REGISTER", "1234")))
            ' A CSeq with no method makes the request malformed.
            Assert.StartsWith("SIP/2.0 400 Invalid Request", Service.Sip(ServiceRun.Request("INVITE", "1234").Replace("CSeq: 314159 INVITE", "CSeq: 314159")))
            Assert.StartsWith("SIP/2.0 416 Unsupported URI Scheme", Service.Sip(ServiceRun.Request("INVITE", "1234").Replace("INVITE sip:1234@127.0.0.1", "INVITE abc")))
            Assert.StartsWith("SIP/2.0 483 Too Many Hops", Service.Sip(ServiceRun.Request("INVITE", "1234").Replace("Max-Forwards: 70", "Max-Forwards: 0")))
            ' ACK and a truncated datagram both get no reply at all.
            Assert.Equal("", Service.Sip(ServiceRun.Request("ACK", "1234")))
            Assert.Equal("", Service.Sip("OPTI"))
        End Using
    End Sub

    <Fact>
    Public Sub ViaHeadersComeBackWithReceivedOnTheTopmostOne()
        Using Service As New ServiceRun()
            Dim Request As String = ServiceRun.Request("INVITE", "1234")
            ' The first Via is turned into two comma-separated values, with rport on the first
            ' one. The reply must split them into separate Via lines. It adds received to the
            ' topmost value, and its rport must equal the port in that value's sent-by, which is
            ' enforced by the \1 backreference.
            Dim Reply As String = Service.Sip(Request.Replace(";branch=z9hG4bKabcdef", ";rport;branch=z9hG4bKabcdef, SIP/2.0/UDP 192.0.2.1:5060;branch=z9hG4bK222"))
            Assert.Matches("Via: +SIP/2.0/UDP 127.0.0.1:(\d+);received=127.0.0.1;rport=\1;branch=z9hG4bKabcdef\r\nVia: +SIP/2.0/UDP 192.0.2.1:5060;branch=z9hG4bK222\r\n", Reply)
            ' This adds a second Via line holding two values. With no rport present, received is
            ' appended after branch, and the Via order is kept.
            Reply = Service.Sip(Request.Replace("Max-Forwards:", "Via: SIP/2.0/UDP 192.0.2.1:5060;branch=z9hG4bK222, SIP/2.0/UDP 192.0.2.2:5060;branch=z9hG4bK333" & vbCrLf & "Max-Forwards:"))
            Assert.Matches("Via: SIP/2.0/UDP 127.0.0.1:\d+;branch=z9hG4bKabcdef;received=127.0.0.1\r\nVia: SIP/2.0/UDP 192.0.2.1:5060;branch=z9hG4bK222\r\nVia: +SIP/2.0/UDP 192.0.2.2:5060;branch=z9hG4bK333\r\n", Reply)
        End Using
    End Sub

    <Fact>
    Public Sub LoggingLevelTwoWritesSipMessages()
        Using Service As New ServiceRun("Logging=2")
            Service.Invite("1234")
            Assert.Contains("SIP req. from : 127.0.0.1:", Service.Log())
            Assert.Contains("SIP req. to   : 127.0.0.1:", Service.Log())
        End Using
        ' At the default logging level, SIP traffic is not written to the log.
        Using Service As New ServiceRun()
            Service.Invite("1234")
            Assert.DoesNotContain("SIP req. from", Service.Log())
        End Using
    End Sub

End Class
