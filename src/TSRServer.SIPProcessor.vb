' Parses one raw SIP message and builds at most one packet to return to its sender. It works as a
' redirect server: an INVITE is answered with a 302 whose Contacts come from a route lookup, while
' OPTIONS, malformed, looping and unsupported requests get their own replies. SIPProcessor first
' reads the start line to tell a request from a reply and, for an INVITE, derives the dialed
' number and its forward addresses through MemoryCache or RouteLookup. A single pass over the
' headers then fills two text blocks while it picks the contact address and port from the
' Request-URI, Via or Route. messagetext holds the headers to pass on, and replyheaders holds To,
' From, Call-ID and CSeq for locally built replies. The reply is then chosen in a fixed order, and
' the contact address, the ACK rules and the own-Via check decide whether the returned SendPacket
' carries it or comes back empty.
Imports System.Globalization
Imports System.Net
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class TSRServer
    Inherits ServiceBase

    ''' <summary>
    ''' sender and senderport name the packet's source, and every returned message is addressed
    ''' there. receivedport is only compared with an ACK's start line. transport is echoed in the
    ''' result unless a reply's Via switches it between UDP and TCP.
    ''' </summary>
    Private Shared Function SIPProcessor(Message As String, sender As String, senderport As Integer, receivedport As Integer, transport As String) As SendPacket
        ' listenip is the local address for this sender. Its text, alone or with ListenPort, is
        ' how the code recognises this server in the start line, Via, Route and Record-Route
        ' values.
        Dim listenip As String = GetListenIP(sender)
        ' Splits on CRLF only. The header walk below stops at the first element shorter than three
        ' characters, which for a well-formed message is the empty line before the body.
        Dim Lines() As String = Regex.Split(Message, "\r\n")
        Dim HeaderMatching As Regex = New Regex(":")
        ' contactip and contactport start as the packet's source and may be replaced by the
        ' Request-URI host, a reply's first foreign Via or the first foreign Route. They only
        ' steer the send checks at the end. contactport is a String, so the Integer values
        ' assigned to it are stored as text.
        Dim contactip As String = sender
        Dim contactport As String = senderport
        Dim StartLine As String = ""
        Dim Method As String = ""
        Dim status As Integer = 0
        Dim reply As Boolean = False
        Dim ruri As String = ""
        Dim rurihost As String = ""
        Dim routeuri As String = ""
        Dim fromaddr As String = ""
        Dim toaddr As String = ""
        Dim SIPViaMatching As Regex = New Regex("(.+[UDP|TCP]\s+)([a-z|A-Z|0-9|:|\.|\-\\]+).*(;|$)", RegexOptions.IgnoreCase)
        Dim SIPBranchMatching As Regex = New Regex("(;).*(branch.[^;]+)(;|$)", RegexOptions.IgnoreCase)
        ' received= yields an IP in group 2 and rport= a port in group 3; both override the Via
        ' host and port when a reply's contact is chosen.
        Dim SIPReceivedMatching As Regex = New Regex("(received=)([0-9|\.]*)(\s|,|;|$)", RegexOptions.IgnoreCase)
        Dim SIPrportMatching As Regex = New Regex("(.+)(;rport=)(\d+)(\s|,|;|$)", RegexOptions.IgnoreCase)
        Dim SIPToFromTagMatch As Regex = New Regex("(^|<)(...:.*@[a-z|A-Z|0-9|\.|\-]+[:|0-9]*)(>|;|$)")
        Dim SIPContactIPMatching As Regex = New Regex("(.:[a-z|A-Z|0-9|\.|\-]+@)([a-z|A-Z|0-9|\.|\-]+[:|0-9]*)(\?|>|;|$)")
        Dim SIPRuriMatching As Regex = New Regex("(^)([sip|tel].*[@|:])([a-z|A-Z|0-9|\.|\-]+[:|0-9]*)(\s|$|\?|>|;)", RegexOptions.RightToLeft)
        Dim SIPRouteMatching As Regex = New Regex("(<)(.+)(>)")
        Dim SIPRuriMatching2 As Regex = New Regex("(^|\s)(...:.+@|...:)([a-z|A-Z|0-9|\.|\-]+[:|0-9]*)(;|$)")
        ' "res=" also matches the end of "expires=", so a Contact parameter ";expires=600" yields
        ' group 2 "600".
        Dim SIPResMatching As Regex = New Regex("(res=)(\d+)(;|$)", RegexOptions.IgnoreCase)
        Dim HasLetters As Regex = New Regex("[a-z]", RegexOptions.IgnoreCase)
        ' Matches a transport parameter whose value starts with "tc" in any case, which marks the
        ' Contact as TCP.
        Dim TransportMatching As Regex = New Regex(".transport.*=.*tc.", RegexOptions.IgnoreCase)
        Dim SIPtoTagMatching As Regex = New Regex("(.)tag.*=.*(.+)($)")
        Dim totag As String = ""
        Dim replyheaders As String = ""
        Dim contacttransport As String = "UDP"
        ' routeset records that contactip and contactport have been chosen, so later Via values no
        ' longer change them. routetaken records that a Route header chose them, after which
        ' further Route lines are copied unchanged.
        Dim routeset As Boolean = False
        Dim routetaken As Boolean = False
        Dim callid As String = ""
        Dim Cseq As String = ""
        Dim Contact As String = ""
        Dim Branch As String = ""
        Dim listport As Integer = -1
        ' expval defaults to 3600 and can be set by a Contact expires parameter or an Expires
        ' header; negative values are raised to 0 before the answer is built.
        Dim expval As Integer = 3600
        ' A message without a Max-Forwards header keeps 70 here, so it passes the 483 check and
        ' gets "Max-Forwards: 70" appended.
        Dim maxforw As Integer = 70
        Dim handled As Boolean = False
        Dim messageout As SendPacket = Nothing
        ' Set when a reply carries this server's listenip:ListenPort in a Via; only such replies
        ' are returned.
        Dim ownviapresent As Boolean = False
        ' fwdaddr stays Nothing unless a route is found for the dialed number. Whether it is
        ' Nothing or an array decides between the 404 and 302 answers.
        Dim fwdaddr() As String = Nothing
        Dim dialednumber As String = ""
        Dim cleanline As String = ""

        ' Fixes the thread culture to en-US so that number conversions and log timestamps do not
        ' depend on machine settings. The setting remains on this thread after the call.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        ' Starting with an empty message means every later path that does not build an answer
        ' returns a packet with nothing to send.
        messageout.message = ""

        ' Anything with four lines or fewer, or with no "SIP" in its first line, returns
        ' Nothing: a SendPacket with no message.
        If Lines.Length > 4 AndAlso Lines(0).Contains("SIP") Then
            ' A first line with no space skips all processing and ends in the final Return
            ' Nothing.
            If Lines(0).Split(" ").Length > 1 Then
                StartLine = Regex.Replace(CleanString(Lines(0).Trim), ";transport=...", "", RegexOptions.IgnoreCase).Replace(">", "").Replace("<", "")
                ' A first token containing "SIP/" marks a reply, whose second token is the status
                ' code. Example: "SIP/2.0 180 Ringing" gives status 180 and reply True.
                If StartLine.Split(" ").GetValue(0).ToString.Contains("SIP/") Then
                    status = Int(Trim(StartLine.Split(" ").GetValue(1).ToString))
                    reply = (status <> 0)
                Else
                    If StartLine.ToLower.Contains("user=") Then
                        ' Drops ";user=phone" so that it does not reach the Request-URI parsing.
                        StartLine = Regex.Replace(StartLine, ";user=phone", "", RegexOptions.IgnoreCase)
                    End If
                    If StartLine.Contains(listenip & ":" & ListenPort & " ") Then
                        StartLine = StartLine.Replace(":" & ListenPort, "")
                    End If
                    Method = StartLine.Split(" ").GetValue(0)
                    ruri = Regex.Replace(StartLine.Split(" ").GetValue(1).ToString.Trim, "@+", "@")
                    If SIPRuriMatching.Match(ruri).Success Then
                        ruri = SIPRuriMatching.Match(ruri).Groups(2).ToString & SIPRuriMatching.Match(ruri).Groups(3).ToString
                        rurihost = SIPRuriMatching.Match(ruri).Groups(3).ToString
                    Else
                        ruri = "Failed"
                    End If

                    ' Only an INVITE derives a dialed number and looks for forward addresses.
                    ' Every other method leaves dialednumber empty and fwdaddr Nothing.
                    If Method = "INVITE" Then
                        Dim techprefix As String = ""
                        ' Example: "sip:00123@host" gives ruriuser {"sip", "00123"}, and dialednumber
                        ' becomes "123".
                        Dim ruriuser() As String = ruri.Split("@").GetValue(0).ToString.Split(":")
                        If ruriuser.Length > 1 Then
                            dialednumber = ruriuser(1).TrimStart("0")
                        End If
                        ' The tech prefix is removed only when the number has at least
                        ' MinNumberLength digits beyond the prefix. Example: with TechPrefixLength
                        ' 3 and MinNumberLength 6, "999012345" gives techprefix "999" and dialednumber
                        ' "12345".
                        If TechPrefixLength > 0 Then
                            If dialednumber.Length > TechPrefixLength Then
                                If dialednumber.Length >= MinNumberLength + TechPrefixLength Then
                                    techprefix = dialednumber.Substring(0, TechPrefixLength)
                                    dialednumber = dialednumber.Substring(TechPrefixLength, dialednumber.Length - TechPrefixLength).TrimStart("0")
                                End If
                            End If
                        End If
                        ' Example: with Freeware set, "123456" is cut to "1234" before the lookup,
                        ' and the cut is logged.
                        If Freeware AndAlso Method = "INVITE" AndAlso dialednumber.Length > 4 Then
                            dialednumber = dialednumber.Substring(0, 4)
                            LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Freeware edition allows maximum 4 digits length matching, Route lookup will be done for " & dialednumber & "." & vbCrLf)
                        End If

                        If reply = False AndAlso ruri <> "Failed" AndAlso Method <> "ACK" Then
                            ' A start line without "@" addresses a host rather than a number. The
                            ' contact comes from the Request-URI host, no route is looked up, and
                            ' fwdaddr stays Nothing.
                            If Not (StartLine.Contains("@")) AndAlso Not (StartLine.ToLowerInvariant.Contains("@" & listenip)) Then
                                ruri = rurihost
                                If ruri.Contains(":") Then
                                    contactip = ruri.Split(":").GetValue(0)
                                    contactport = ruri.Split(":").GetValue(1)
                                Else
                                    contactip = ruri
                                    contactport = 5060
                                End If
                                routeset = True
                            Else
                                Dim route() As RouteEntry = Nothing
                                ' With UseMemoryCache, a cached route array for the dialed number
                                ' is reused. Otherwise RouteLookup is asked and its result is
                                ' stored in the cache. A lookup that returns Nothing is not
                                ' cached, so the same number is looked up again next time.
                                If UseMemoryCache Then
                                    If MemoryCache.ContainsKey(dialednumber) Then
                                        route = MemoryCache(dialednumber)
                                        ReDim fwdaddr(route.Length - 1)
                                        For idx As Integer = 0 To fwdaddr.Length - 1
                                            If route(idx).RegEx <> "" Then
                                                fwdaddr(idx) = Regex.Replace(dialednumber, route(idx).RegEx, route(idx).URI)
                                            Else
                                                fwdaddr(idx) = route(idx).URI
                                            End If
                                        Next
                                        ' Counts answers served from the memory cache.
                                        MemCacheRepliesCnt.Increment()
                                    Else
                                        route = RouteLookup(dialednumber)
                                        If route IsNot Nothing Then
                                            ReDim fwdaddr(route.Length - 1)
                                            For idx As Integer = 0 To fwdaddr.Length - 1
                                                If route(idx).RegEx <> "" Then
                                                    fwdaddr(idx) = Regex.Replace(dialednumber, route(idx).RegEx, route(idx).URI)
                                                Else
                                                    fwdaddr(idx) = route(idx).URI
                                                End If
                                            Next
                                            If MemoryCache.ContainsKey(dialednumber) Then
                                                MemoryCache(dialednumber) = route
                                            Else
                                                MemoryCache.Add(dialednumber, route)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Without the cache every INVITE goes to RouteLookup. A
                                    ' Nothing result leaves fwdaddr Nothing, which leads to the
                                    ' 404 or the SippyLNR answer.
                                    route = RouteLookup(dialednumber)
                                    If route IsNot Nothing Then
                                        ReDim fwdaddr(route.Length - 1)
                                        For idx As Integer = 0 To fwdaddr.Length - 1
                                            If route(idx).RegEx <> "" Then
                                                fwdaddr(idx) = Regex.Replace(dialednumber, route(idx).RegEx, route(idx).URI)
                                            Else
                                                fwdaddr(idx) = route(idx).URI
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' ruri is emptied after the lookup; a Route header can still set it
                            ' again during the header walk.
                            ruri = ""
                            ' handled marks that this server answers the request itself. It
                            ' enables the 302/404 replies below and the return of a message.
                            handled = True
                        End If
                        If techprefix <> "" AndAlso Not fwdaddr Is Nothing Then
                            For idx As Integer = 0 To fwdaddr.Length - 1
                                If fwdaddr(idx).Contains("@") Then
                                    fwdaddr(idx) = fwdaddr(idx).Replace("sip:", "sip:" & techprefix)
                                Else
                                    fwdaddr(idx) = techprefix & fwdaddr(idx)
                                End If
                            Next
                        End If
                    End If
                End If
                ' stopparsing is set by a malformed CSeq or Contact header and turns the result
                ' into a 400 reply.
                Dim stopparsing As Boolean = False

                Dim i As Integer
                Dim bodyline As Integer

                Dim messagetext As String = ""
                Dim headername As String = ""
                Dim headervalue As String = ""
                ' origvia collects the Via values that every locally built answer starts with, one
                ' "Via:" line per value.
                Dim origvia As String = ""
                Dim recordroute As String = ""

                Dim useragentstring As String = ""

                ' i is declared outside the loop because its final value, the index of the blank
                ' line, is where reply bodies are copied from later.
                For i = 1 To Lines.Length - 2
                    cleanline = CleanString(Lines(i).Trim)
                    ' The length test uses the raw line, so a blank or near-blank line ends the
                    ' headers.
                    If Lines(i).Length < 3 Then Exit For
                    ' Splits at the first colon only, so values such as "sip:host:5060" stay whole
                    ' in headervalue.
                    headername = HeaderMatching.Split(cleanline, 2).GetValue(0).ToString.Trim
                    If HeaderMatching.Split(cleanline, 2).Length > 1 Then
                        headervalue = HeaderMatching.Split(cleanline, 2).GetValue(1).ToString.Trim
                    Else
                        headervalue = ""
                    End If
                    ' Lines with no colon or with an empty value are dropped and reach neither
                    ' header block.
                    If headername <> "" AndAlso headervalue <> "" Then
                        ' Compact names such as "v", "t", "f", "i" and "m" are treated like their
                        ' full header names.
                        If headername.ToLowerInvariant = "via" OrElse headername.ToLowerInvariant = "v" Then
                            If reply Then
                                If headervalue.Split(",").Length > 1 Then
                                    If headervalue.Contains(listenip & ":" & ListenPort) = True Then
                                        ownviapresent = True
                                    End If
                                    origvia = headervalue.Replace(headervalue.Split(",").GetValue(0).ToString & ",", "").Trim.Replace(",", vbCrLf & "Via: ")
                                    headervalue = headervalue.Split(",").GetValue(1).ToString.Trim
                                Else
                                    ' With one Via value per line, foreign values are stacked into
                                    ' origvia as separate Via lines. A value naming
                                    ' listenip:ListenPort only sets ownviapresent.
                                    If headervalue.Contains(listenip & ":" & ListenPort) = False Then
                                        If origvia = "" Then
                                            origvia = headervalue
                                        Else
                                            origvia = origvia & vbCrLf & "Via: " & headervalue
                                        End If
                                    Else
                                        If headervalue.Contains(listenip & ":" & ListenPort) Then
                                            ownviapresent = True
                                        End If
                                    End If
                                End If
                                ' The first foreign Via value of a reply fixes contactip and
                                ' contactport; routeset then stops later Via lines from changing
                                ' them.
                                If SIPViaMatching.Match(headervalue).Success = True AndAlso routeset = False Then
                                    If headervalue.Contains(listenip & ":" & ListenPort) = False Then
                                        If SIPViaMatching.Match(headervalue).Groups(2).ToString.Contains(":") Then
                                            contactip = SIPViaMatching.Match(headervalue).Groups(2).ToString.Split(":").GetValue(0).ToString.Trim
                                            contactport = SIPViaMatching.Match(headervalue).Groups(2).ToString.Split(":").GetValue(1).ToString.Trim
                                        Else
                                            contactip = SIPViaMatching.Match(headervalue).Groups(2).ToString.Trim
                                            contactport = 5060
                                        End If
                                        If SIPReceivedMatching.Match(headervalue).Success = True Then
                                            If contactip <> SIPReceivedMatching.Match(headervalue).Groups(2).ToString.Trim Then
                                                contactip = SIPReceivedMatching.Match(headervalue).Groups(2).ToString.Trim
                                            End If
                                        End If
                                        If headervalue.ToLowerInvariant.Contains("rport") = True Then
                                            contactport = SIPrportMatching.Match(headervalue).Groups(3).ToString.Trim
                                        End If
                                        ' The existing branch value without its "branch=z9hG4bK"
                                        ' prefix is passed to GenerateBranch; a Via with no branch
                                        ' passes an empty string. Only the first qualifying Via
                                        ' produces a Branch, and the 482 check compares it with
                                        ' the outgoing headers.
                                        If Branch = "" AndAlso headervalue.ToLowerInvariant.Contains("branch") Then
                                            Branch = GenerateBranch(SIPBranchMatching.Match(headervalue).Groups(2).ToString.Replace("branch=z9hG4bK", "").Trim)
                                        ElseIf Branch = "" AndAlso headervalue.ToLowerInvariant.Contains("branch") = False Then
                                            Branch = GenerateBranch("")
                                        End If
                                        ' Marking the reply handled lets it reach the return path
                                        ' at the end. A reply whose only Via is this server's
                                        ' never sets handled.
                                        routeset = True
                                        handled = True
                                        ' The transport of the returned packet follows the Via
                                        ' protocol: text containing "UDP" gives UDP and anything
                                        ' else gives TCP, overriding the transport argument.
                                        If SIPViaMatching.Match(headervalue).Groups(1).ToString.Contains("UDP") Then
                                            transport = "UDP"
                                        Else
                                            transport = "TCP"
                                        End If
                                    End If
                                End If
                            Else
                                ' Several Via values on one request line: received= is added to
                                ' the first value, and every comma becomes a separate "Via:" line.
                                ' Below an earlier Via line they are only added as Via lines.
                                If headervalue.Split(",").Length > 1 AndAlso origvia <> "" Then
                                    origvia = origvia & vbCrLf & "Via: " & headervalue.Replace(",", vbCrLf & "Via: ")
                                ElseIf headervalue.Split(",").Length > 1 Then
                                    headervalue = headervalue.Split(",").GetValue(0).ToString.Trim
                                    ' origvia is rebuilt from the raw line with the "Via:" name
                                    ' removed, so the received= edit below touches the first value
                                    ' only.
                                    origvia = Lines(i).Trim
                                    origvia = origvia.Replace("Via:", "")
                                    If origvia.Split(",").GetValue(0).ToString.ToLowerInvariant.Contains("rport") Then
                                        origvia = origvia.Replace(origvia.Split(",").GetValue(0).ToString.Trim, origvia.Split(",").GetValue(0).ToString.Trim.Replace("rport", "received=" & sender & ";rport=" & senderport)).Replace(",", vbCrLf & "Via: ")
                                    Else
                                        origvia = origvia.Replace(origvia.Split(",").GetValue(0).ToString.Trim, origvia.Split(",").GetValue(0).ToString.Trim & ";received=" & sender).Replace(",", vbCrLf & "Via: ")
                                    End If
                                Else
                                    If origvia = "" Then
                                        If headervalue.ToLowerInvariant.Contains("rport") = True Then
                                            origvia = headervalue.Replace("rport", "received=" & sender & ";rport=" & senderport)
                                        Else
                                            If headervalue.Contains(";received=" & sender) = False Then
                                                origvia = headervalue & ";received=" & sender
                                            Else
                                                origvia = headervalue
                                            End If
                                        End If
                                    Else
                                        origvia = origvia & vbCrLf & "Via: " & headervalue
                                    End If
                                End If

                                ' For a request, contactip stays as it was, the sender unless the
                                ' Request-URI set it. Only the port comes from the top Via value,
                                ' defaulting to 5060 when the value has no colon.
                                If routeset = False Then
                                    If headervalue.Contains(":") AndAlso SIPViaMatching.Match(headervalue).Success Then
                                        contactport = SIPViaMatching.Match(headervalue).Groups(2).ToString.Split(":").GetValue(1).ToString.Trim
                                    Else
                                        contactport = 5060
                                    End If
                                    routeset = True
                                End If

                                ' Requests take Branch from the first Via value in the same way as
                                ' replies.
                                If Branch = "" AndAlso headervalue.ToLowerInvariant.Contains("branch") Then
                                    Branch = GenerateBranch(SIPBranchMatching.Match(headervalue).Groups(2).ToString.Replace("branch=z9hG4bK", "").Trim)
                                ElseIf Branch = "" AndAlso headervalue.ToLowerInvariant.Contains("branch") = False Then
                                    Branch = GenerateBranch("")
                                End If
                            End If
                        ElseIf headername.ToLowerInvariant = "to" OrElse headername.ToLowerInvariant = "t" Then
                            If SIPToFromTagMatch.Match(headervalue).Success = True Then
                                ' toaddr is the To URI in lower case with ":ListenPort" removed;
                                ' the sender's IP in it is then replaced by listenip.
                                toaddr = SIPToFromTagMatch.Match(headervalue).Groups(2).Value.ToLowerInvariant.Replace(":" & ListenPort, "")
                            End If
                            If Not SIPtoTagMatching.Match(headervalue).Success Then
                                ' Without a tag parameter in To, totag becomes the first eight
                                ' characters of a hash of the To value.
                                totag = Generatehash(headervalue).Substring(0, 8)
                            End If
                            If ContainsIP(toaddr, sender) = True Then
                                toaddr = toaddr.Replace(sender, listenip)
                            End If
                            ' The To line goes only to replyheaders, so it is not passed on in
                            ' messagetext.
                            replyheaders = replyheaders & cleanline & vbCrLf
                        ElseIf headername.ToLowerInvariant = "from" OrElse headername.ToLowerInvariant = "f" Then
                            ' From is kept in both header blocks, and fromaddr gets its URI in the
                            ' same way as toaddr.
                            Dim SIPFromToMatch As Match = SIPToFromTagMatch.Match(headervalue)
                            If SIPFromToMatch.Success = True Then
                                fromaddr = SIPFromToMatch.Groups(2).Value.ToLowerInvariant.Replace(":" & ListenPort, "")
                            End If
                            messagetext = messagetext & cleanline & vbCrLf
                            replyheaders = replyheaders & cleanline & vbCrLf
                        ElseIf headername.ToLowerInvariant = "max-forwards" Then
                            ' The value is parsed as a Short and clamped, so below 0 becomes 0 and
                            ' above 255 becomes 254. A value that fails to parse, such as text or
                            ' anything over 32767, gives 0 and so a 483 reply for any method but
                            ' OPTIONS.
                            Short.TryParse(headervalue, NumberStyles.Integer, Nothing, maxforw)
                            If maxforw < 0 Then maxforw = 0
                            If maxforw > 255 Then maxforw = 254
                            ' Once a contact has been chosen the header is passed on decremented,
                            ' so "Max-Forwards: 70" becomes 69. Otherwise it is copied as is, and
                            ' a value of 0 is not copied.
                            If maxforw > 0 AndAlso routeset <> False Then
                                messagetext = messagetext & "Max-Forwards: " & maxforw - 1 & vbCrLf
                            ElseIf maxforw > 0 AndAlso routeset = False Then
                                messagetext = messagetext & cleanline & vbCrLf
                            End If
                        ElseIf headername.ToLowerInvariant = "call-id" OrElse headername.ToLowerInvariant = "i" Then
                            ' callid is returned in the packet; the header is kept in both blocks.
                            callid = headervalue
                            messagetext = messagetext & cleanline & vbCrLf
                            replyheaders = replyheaders & cleanline & vbCrLf
                        ElseIf headername.ToLowerInvariant = "route" Then
                            If headervalue.Split(",").Length > 1 Then
                                ruri = headervalue.Split(",").GetValue(0).ToString.Trim
                                headervalue = headervalue.Replace(headervalue.Split(",").GetValue(0).ToString & ",", "").Trim
                                messagetext = messagetext & "Route: " & headervalue & vbCrLf
                            Else
                                ' A single value is copied unchanged once a Route was taken;
                                ' before that it becomes the candidate.
                                If headervalue.Split(",").Length < 2 AndAlso routetaken <> False Then
                                    messagetext = messagetext & Lines(i) & vbCrLf
                                Else
                                    If headervalue.Split(",").Length < 2 AndAlso routetaken = False Then
                                        ruri = headervalue
                                    End If
                                End If
                            End If
                            ' A Route entry that names this server, either "listenip;lr" or
                            ' "listenip:ListenPort", is not used as the next hop. Only the first
                            ' foreign Route takes effect, because routetaken is then set.
                            If ruri.Contains(listenip & ";lr") = False Then
                                If routetaken = False Then
                                    If ruri.Contains(listenip & ":" & ListenPort) = False Then
                                        routeuri = SIPRouteMatching.Match(ruri).Groups(2).Value.Trim
                                        ruri = SIPRuriMatching2.Match(routeuri).Groups(3).Value.Trim
                                        If ruri.Contains(":") Then
                                            contactip = ruri.Split(":").GetValue(0)
                                            contactport = ruri.Split(":").GetValue(1)
                                        Else
                                            contactip = ruri
                                            contactport = 5060
                                        End If
                                        ' routeset stops Via values from overriding this contact.
                                        ' A non-empty routeuri also keeps Record-Route from being
                                        ' framed as a header at the end.
                                        routeset = True
                                        routetaken = True
                                        messagetext = messagetext & Lines(i) & vbCrLf
                                    End If
                                End If
                            End If

                        ElseIf headername.ToLowerInvariant = "record-route" Then
                            ' A comma-separated Record-Route is kept whole. Single values that do
                            ' not contain listenip are stacked as separate Record-Route lines, and
                            ' this server's own entry is dropped.
                            If headervalue.Split(",").Length > 1 Then
                                recordroute = headervalue
                            Else
                                If ContainsIP(headervalue, listenip) = False Then
                                    If recordroute = "" Then
                                        recordroute = headervalue
                                    Else
                                        recordroute = recordroute & vbCrLf & "Record-Route: " & headervalue
                                    End If
                                End If
                            End If
                        ElseIf headername.ToLowerInvariant = "cseq" Then
                            ' CSeq must hold a number and a method. An empty value, or one without
                            ' a space, sets stopparsing and skips the rest of this header.
                            messagetext = messagetext & cleanline & vbCrLf
                            replyheaders = replyheaders & cleanline & vbCrLf
                            Cseq = headervalue
                            If Not Cseq = "" Then
                                If headervalue.Split(" ").Length < 2 Then
                                    stopparsing = True
                                    Continue For
                                End If
                            Else
                                stopparsing = True
                                Continue For
                            End If
                            If reply = False Then
                                ' For requests, the CSeq method replaces the start-line method in
                                ' both Method and StartLine. Example: "CSeq: 1 ACK" turns an INVITE
                                ' start line into ACK.
                                If Cseq.Split(" ").GetValue(1).ToString.Trim <> Method AndAlso stopparsing = False Then
                                    ' Replace swaps every occurrence of the old method text in
                                    ' StartLine.
                                    StartLine = Replace(StartLine, Method, Cseq.Split(" ").GetValue(1).ToString.Trim)
                                    Method = Cseq.Split(" ").GetValue(1).ToString.Trim
                                End If
                            End If
                        ElseIf headername.ToLowerInvariant = "contact" OrElse headername.ToLowerInvariant = "m" Then
                            Dim invalidhost As String = ""
                            ' Collapses repeated "@" as for the Request-URI.
                            headervalue = Regex.Replace(headervalue, "@+", "@")
                            ' A transport parameter starting with "tc" marks the contact as TCP;
                            ' otherwise it stays UDP.
                            If TransportMatching.Match(headervalue).Success Then
                                contacttransport = "TCP"
                            End If
                            If headervalue.Contains("@") = False Then
                                ' A Contact without a user part gets a pattern with no "@". The
                                ' new pattern stays in place for any later Contact header of this
                                ' message.
                                SIPContactIPMatching = New Regex("(.:)([a-z|A-Z|0-9|\.|\-]+[:|0-9]*)(\?|>|;|$)")
                            End If
                            ' Only the first Contact header is examined, since the transport
                            ' suffix appended at the end of this branch always leaves Contact
                            ' non-empty.
                            If Contact = "" Then
                                If headervalue.ToLowerInvariant.Contains("expires") = True Then
                                    ' The digits after "expires=" are read through SIPResMatching;
                                    ' a value that does not parse as a Short sets expval to 0.
                                    Short.TryParse(SIPResMatching.Match(headervalue).Groups(2).ToString.Trim, NumberStyles.Integer, Nothing, expval)
                                End If
                                ' A "?" in a Contact that is not enclosed in both angle brackets
                                ' sets stopparsing, which produces the 400 reply.
                                If headervalue.Contains("?") AndAlso (Not headervalue.Contains("<") OrElse Not headervalue.Contains(">")) Then
                                    stopparsing = True
                                Else
                                    If SIPContactIPMatching.Match(headervalue).Success = True Then
                                        Contact = SIPContactIPMatching.Match(headervalue).Groups(2).Value

                                        ' A host with letters is resolved through DNS and replaced
                                        ' by its first address, keeping the port or adding 5060.
                                        ' Any failure, including an empty address list, falls back
                                        ' to sender:senderport.
                                        If HasLetters.Match(Contact).Success Then
                                            Try
                                                If Contact.Contains(":") Then
                                                    Contact = Dns.GetHostEntry(Contact.Split(":").GetValue(0).ToString).AddressList(0).ToString & ":" & Contact.Split(":").GetValue(1)
                                                Else
                                                    Contact = Dns.GetHostEntry(Contact).AddressList(0).ToString & ":5060"
                                                End If
                                            Catch
                                                Contact = sender & ":" & senderport
                                            End Try
                                        Else
                                            ' A numeric host gets port 5060 when it has none. A
                                            ' host that IsIpValid rejects is replaced by the
                                            ' sender's address, keeping its port, and is
                                            ' remembered in invalidhost so the copied line is
                                            ' rewritten the same way.
                                            If Not Contact.Contains(":") Then
                                                Contact = Contact & ":5060"
                                            End If

                                            If IsIpValid(Contact.Split(":").GetValue(0).ToString) = False Then
                                                invalidhost = Contact.Split(":").GetValue(0).ToString
                                                Contact = sender & ":" & Contact.Split(":").GetValue(1).ToString
                                            End If
                                        End If

                                        If headervalue.Contains(">;") = False Then
                                            If invalidhost = "" Then
                                                messagetext = messagetext & Lines(i).Trim & vbCrLf
                                            Else
                                                messagetext = messagetext & Lines(i).Trim.Replace(invalidhost, sender) & vbCrLf
                                            End If
                                        Else
                                            If invalidhost = "" Then
                                                messagetext = messagetext & "Contact: " & headervalue.Split(">").GetValue(0).ToString.Trim & ">" & vbCrLf
                                            Else
                                                messagetext = messagetext & "Contact: " & headervalue.Split(">").GetValue(0).ToString.Trim.Replace(invalidhost, sender) & ">" & vbCrLf
                                            End If
                                        End If
                                        ' A Contact value mentioning methods adds a fixed Allow
                                        ' header.
                                        If headervalue.ToLowerInvariant.Contains("methods") Then
                                            messagetext = messagetext & "Allow: INVITE, OPTIONS, ACK" & vbCrLf
                                        End If
                                    Else
                                        ' When the address pattern fails, the raw value is stored
                                        ' and nothing is copied to messagetext.
                                        Contact = headervalue
                                    End If
                                End If
                            End If
                            Contact = Contact & ":" & contacttransport
                        ElseIf headername.ToLowerInvariant = "user-agent" Then
                            ' A User-Agent whose whole lower-cased value is a key of
                            ' BannedSIPUATable ends processing at once with an empty packet. This
                            ' is logged when Logging is above 2.
                            If BannedSIPUATable.ContainsKey(headervalue.ToLowerInvariant) Then
                                If Logging > 2 Then
                                    LogWriter(writer, Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Banned SIP UA (" & headervalue & "), ignoring incoming SIP packet from " & sender & ":" & senderport & "." & vbCrLf)
                                End If

                                messageout.message = ""
                                messageout.sendto = ""
                                messageout.sendtoport = 0
                                messageout.transport = transport
                                Return messageout
                            Else
                                useragentstring = cleanline & vbCrLf
                            End If
                        ElseIf headername.ToLowerInvariant = "expires" Then
                            ' Only the first Expires header is parsed and passed on. The check
                            ' looks for "expires" anywhere in the headers collected so far.
                            If messagetext.ToLowerInvariant.Contains("expires") = False Then
                                Short.TryParse(headervalue, NumberStyles.Integer, Nothing, expval)
                                messagetext = messagetext & cleanline & vbCrLf
                            End If
                        ElseIf headername.ToLowerInvariant = "content-length" Then
                        ElseIf headername.ToLowerInvariant = "l" Then
                        ElseIf headername.ToLowerInvariant = "content-type" OrElse headername.ToLowerInvariant = "c" Then
                        ElseIf headername.ToLowerInvariant = "proxy-authorization" Then
                        ElseIf headername.ToLowerInvariant = "subscription-state" Then
                        ElseIf headername.ToLowerInvariant = "event" Then
                        ElseIf headername.ToLowerInvariant = "accept" Then
                        ElseIf headername.ToLowerInvariant = "server" Then
                        ElseIf headername.ToLowerInvariant = "reason" Then
                        ElseIf headername.ToLowerInvariant = "supported" Then
                        ElseIf headername.ToLowerInvariant = "date" Then
                        ElseIf headername.ToLowerInvariant = "timestamp" Then
                        ElseIf headername.ToLowerInvariant = "remote-party-id" Then
                        ElseIf headername.ToLowerInvariant = "min-se" Then
                        ElseIf headername.ToLowerInvariant = "session-expires" Then
                        ElseIf headername.ToLowerInvariant = "p-asserted-identity" Then
                        ElseIf headername.ToLowerInvariant = "expries" Then
                        ElseIf headername.ToLowerInvariant = "history-info" Then
                        ElseIf headername.ToLowerInvariant.StartsWith("ms-") Then

                        Else
                            ' Headers named in the empty branches above are dropped; any other
                            ' header is passed on in cleaned form.
                            messagetext = messagetext & cleanline & vbCrLf
                        End If
                    End If
                Next

                ' Every outgoing header block ends up with a Max-Forwards line, set to 70 when
                ' none was passed on.
                If messagetext.ToLowerInvariant.Contains("max-forwards") = False Then
                    messagetext = messagetext & "Max-Forwards: 70" & vbCrLf
                End If

                ' The first matching error answer wins, in this order. A malformed header gives
                ' 400, an unparsable Request-URI 416, and Max-Forwards 0 on a non-OPTIONS message
                ' 483. Then 482 is sent when Branch already appears in the headers. Each one is
                ' sent back toward the sender.
                If stopparsing = True Then
                    messagetext = "SIP/2.0 400 Invalid Request" & vbCrLf & "Via: " & origvia & vbCrLf & replyheaders & "Server: TSRServer/" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf & vbCrLf
                    contactip = sender
                    contactport = senderport
                ElseIf ruri = "Failed" Then
                    messagetext = "SIP/2.0 416 Unsupported URI Scheme" & vbCrLf & "Via: " & origvia & vbCrLf & replyheaders & "Server: TSRServer/v" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                    handled = True
                    contactip = sender
                    contactport = senderport
                ElseIf Method <> "OPTIONS" AndAlso maxforw = 0 Then
                    messagetext = "SIP/2.0 483 Too Many Hops" & vbCrLf & "Via: " & origvia & vbCrLf & messagetext & recordroute & "Server: TSRServer/v" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                    contactip = sender
                    contactport = senderport
                ElseIf Branch <> "" AndAlso messagetext.Contains(Branch) Then
                    messagetext = "SIP/2.0 482 Loop Detected" & vbCrLf & "Via: " & origvia & vbCrLf & messagetext & recordroute & "Server: TSRServer/" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                    contactip = sender
                    contactport = senderport
                Else
                    If expval < 0 Then expval = 0
                    ' Outside the error cases every answer starts from origvia; the passed-on
                    ' header block gets it as its first line.
                    messagetext = "Via: " & origvia & vbCrLf & messagetext
                    If reply Then
                        ' Only replies set command: 1xx gives "Provisional" and 200 gives
                        ' "Terminate", and other codes leave it unset.
                        If status > 99 AndAlso status < 200 Then
                            messageout.command = "Provisional"
                        End If
                        If status = 200 Then
                            messageout.command = "Terminate"
                        End If
                    End If

                    ' Record-Route is framed as a header line only when no Route was taken and the
                    ' collected value does not contain listenip.
                    If routeuri = "" AndAlso recordroute <> "" AndAlso ContainsIP(recordroute, listenip) = False Then
                        recordroute = "Record-Route: " & recordroute & vbCrLf
                    End If
                    ' An ACK is marked handled so it reaches the final return branch, which hands
                    ' it back without a message.
                    If Method = "ACK" Then handled = True
                    ' A request answered here with forward addresses gets a 302 that has one
                    ' Contact per address after the reply headers.
                    If reply = False AndAlso handled <> False AndAlso Not (fwdaddr Is Nothing) Then
                        messagetext = "SIP/2.0 302 Moved Temporarily" & vbCrLf & "Via: " & origvia & vbCrLf & replyheaders
                        For Each rp As String In fwdaddr
                            Dim contacturi As String = rp
                            If SippyLNR = True Then
                                If contacturi.Contains("@") = False Then
                                    contacturi = contacturi & "@" & sender
                                End If
                                messagetext = messagetext & "Contact: Transfer <sip:" & dialednumber & ";npdi;rn=" & contacturi & ">" & vbCrLf
                            Else
                                If contacturi.Contains("@") = False Then
                                    contacturi = "sip:" & contacturi & "@" & sender
                                End If
                                messagetext = messagetext & "Contact: <" & contacturi & ">" & vbCrLf
                            End If
                        Next
                        messagetext = messagetext & "Server: TSRServer/v" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                        If PerformanceCounterInitialized Then SIPSuccCnt.Increment()
                    ElseIf reply = False AndAlso handled <> False AndAlso fwdaddr Is Nothing AndAlso SippyLNR = True AndAlso dialednumber <> "" Then
                        messagetext = "SIP/2.0 302 Moved Temporarily" & vbCrLf & "Via: " & origvia & vbCrLf & replyheaders
                        messagetext = messagetext & "Contact: Transfer <sip:" & dialednumber & ";>" & vbCrLf
                        messagetext = messagetext & "Server: TSRServer/v" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                        If PerformanceCounterInitialized Then SIPSuccCnt.Increment()
                    Else
                        ' When no 302 was built, REGISTER, REFER and SUBSCRIBE get 501. A handled
                        ' request other than ACK with no forward addresses gets 404, and OPTIONS
                        ' gets 200 OK advertising this server's address and methods.
                        If Method = "REGISTER" OrElse Method = "REFER" OrElse Method = "SUBSCRIBE" Then
                            messagetext = "SIP/2.0 501 Not Implemented" & vbCrLf & "Via: " & origvia & vbCrLf & replyheaders & recordroute & "Content-Length: 0" & vbCrLf & vbCrLf
                            handled = True
                            If PerformanceCounterInitialized Then SIPFailCnt.Increment()
                        ElseIf reply = False AndAlso handled <> False AndAlso Method <> "ACK" AndAlso fwdaddr Is Nothing Then
                            messagetext = "SIP/2.0 404 Not found" & vbCrLf & "Via: " & origvia & vbCrLf & replyheaders & recordroute & "Server: TSRServer/v" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                            If PerformanceCounterInitialized Then SIPFailCnt.Increment()
                        ElseIf Method = "OPTIONS" Then
                            messagetext = "SIP/2.0 200 OK" & vbCrLf & "Via: " & origvia & vbCrLf & replyheaders & recordroute & "Contact: <sip:" & listenip & ":" & ListenPort & ">" & vbCrLf & "Allow: INVITE, ACK, CANCEL, BYE" & vbCrLf & "Server: TSRServer/v" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Accept: application/sdp" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                            handled = True
                            If PerformanceCounterInitialized Then SIPSuccCnt.Increment()
                        End If
                    End If

                    ' Body lines are copied only for replies, starting at i, the blank line that
                    ' ended the header walk. If the walk ran to its end this range is empty. In
                    ' the other branch one CRLF closes the header block.
                    If listport <> 0 AndAlso routeset AndAlso (handled OrElse Method = "INVITE") Then
                        For bodyline = i To Lines.Length - 2
                            If reply = True Then
                                messagetext = messagetext & Lines(bodyline) & vbCrLf
                            End If
                        Next
                    Else
                        messagetext = messagetext & vbCrLf
                    End If

                    ' With listport at -1, a "Content-Length: -1" line is removed if one is
                    ' present.
                    If listport = -1 Then
                        messagetext = messagetext.Replace("Content-Length: " & listport & vbCrLf, "")
                    End If

                    ' When the start line holds a "?" followed by optional dots and whitespace,
                    ' each such run in the answer is replaced, together with the character before
                    ' it, by a single space.
                    If Regex.IsMatch(StartLine, "\?\.*\s+") Then
                        messagetext = Regex.Replace(messagetext, ".\?\.*\s+", " ")
                    End If

                End If

                Dim sendmessage As Boolean = True

                If contactip = "127.0.0.1" OrElse contactip.ToLowerInvariant = "localhost" Then
                    If listenip = "127.0.0.1" AndAlso contactport = ListenPort Then
                        sendmessage = False
                    End If
                End If

                If Method = "ACK" Then
                    If handled = False Then
                        ' An unhandled ACK whose start line targets listenip, followed by a space
                        ' or by ":receivedport", and that has no ";lr", is absorbed by jumping to
                        ' the empty result.
                        If StartLine.ToLowerInvariant.Contains(listenip & " ") OrElse StartLine.ToLowerInvariant.Contains(listenip & ":" & receivedport) Then
                            If StartLine.ToLowerInvariant.Contains(listenip & ";lr") = False Then
                                GoTo skipsend
                            End If
                        End If
                    End If
                End If

                ' Nothing is returned when contactport is 0, when contactip ends in ".255", or
                ' when contactip is empty.
                If contactport <> 0 AndAlso Regex.IsMatch(contactip, "\.255$") = False Then
                    If sendmessage AndAlso contactip <> "" Then
                        ' Requests pass this check; replies pass only when one of this server's
                        ' own Via entries was found.
                        If reply = False OrElse ownviapresent = True Then
                            If PerformanceCounterInitialized Then
                                SIPReqRecvdCnt.Increment()
                                SIPReqRecvdRateCnt.Increment()
                            End If
                            ' Only handled messages other than ACK carry a message; a handled ACK
                            ' returns the packet with its empty message.
                            If handled Then
                                If Method <> "ACK" Then
                                    messageout.message = messagetext
                                    ' errorpacket holds the answer's Via and reply headers with an
                                    ' empty body but no status line.
                                    messageout.errorpacket = "Via: " & origvia & vbCrLf & replyheaders & "Server: TSRServer/v" & My.Application.Info.Version.ToString.Substring(0, 3) & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                                    ' The answer goes back to the packet's source, not to
                                    ' contactip. callid, Branch and the transport travel with it.
                                    messageout.sendto = sender
                                    messageout.sendtoport = senderport
                                    messageout.sender = sender
                                    messageout.senderport = senderport
                                    messageout.callid = callid
                                    messageout.branch = Branch
                                    messageout.transport = transport
                                End If
                                Return messageout
                            Else
                                ' Unhandled messages that passed the checks return an empty
                                ' packet.
                                messageout.message = ""
                                messageout.sendto = ""
                                messageout.sendtoport = 0
                                messageout.transport = transport
                                Return messageout
                            End If
                        End If
                    End If
                End If
skipsend:
                ' Every skipped or rejected case ends here with an empty packet on the current
                ' transport.
                messageout.message = ""
                messageout.sendto = ""
                messageout.sendtoport = 0
                messageout.transport = transport
                Return messageout
            End If
        End If
        ' Reached for messages of four lines or fewer, for those without "SIP" in the first line,
        ' or for a first line of one token.
        Return Nothing
    End Function

End Class
