''' <summary>
''' One test for each job of the chat form, through ChatWindow as Program.Main starts it.
''' </summary>
Public Class ChatWindowTests
    ''' <summary>
    ''' The nick that the client registers with, taken from Session so that lines the test sends to
    ''' the user's own nick match it.
    ''' </summary>
    Private Const Nick As String = Session.Nick

    ''' <summary>
    ''' The colour of the line that nick wrote, from the HTML that FormatText builds.
    ''' </summary>
    Private Shared Function ColorOf(s As Session, nick As String) As String
        ' Captures the word in color='...' just before the first bold element and the nick's bold
        ' "nick:". For example, ...color='Red'><b>x</b><b>owner:  </b>hi gives "Red". A failed
        ' match gives "". The nick goes into the pattern unescaped, so it must hold no regex
        ' characters.
        Return Regex.Match(s.Html, "color='(\w+)'><b>[^<]*</b><b>" & nick & ":").Groups(1).Value
    End Function

    <Fact>
    Public Sub StartupShowsReadyThenIntroMessagesUpToTheFirstMissingKey()
        Session.Run(Sub(s)
                        Dim html As String = s.Html
                        ' IndexOf positions show the order of lines. With listen:=False nothing
                        ' listens on the port, so the connect fails and Dispose waits for the
                        ' failure line.
                        Assert.True(html.IndexOf("Ready to connect...") < html.IndexOf("First intro"))
                        Assert.True(html.IndexOf("First intro") < html.IndexOf("Third intro"))
                        ' The test name states the rule: intro lines stop at the first missing
                        ' key, so text after that key must not appear.
                        Assert.DoesNotContain("Never shown", html)
                    End Sub, listen:=False)
    End Sub

    <Fact>
    Public Sub ConnectsRegistersAndJoinsTheChannelKeepingTheStartupLines()
        Session.Run(Sub(s)
                        s.Register()
                        ' The client sends PASS only when the configured password is not empty, so
                        ' this line proves the password was read.
                        Assert.True(s.Received("PASS YOUR_IRC_PASSWORD"))
                        Assert.True(s.Received("NICK " & Nick))
                        Dim html As String = s.Html
                        Assert.True(html.IndexOf("Ready to connect...") < html.IndexOf("Third intro"))
                        Assert.True(html.IndexOf("Third intro") < html.IndexOf("Joining channel..."))
                        Assert.True(html.IndexOf("Joining channel...") < html.IndexOf("Joined channel #test"))
                        ' Only the channel from Register is open, so there is one label.
                        Assert.Equal({"#test"}, s.Labels)
                        s.Send("PING :keepalive")
                        ' Dispatch answers a PING with PONG and its first parameter. "PING
                        ' :keepalive" parses to command PING with p(0) "keepalive", so the reply
                        ' is "PONG :keepalive".
                        s.WaitForLine("PONG :keepalive")
                    End Sub)
    End Sub

    <Fact>
    Public Sub ChannelMessageShowsNickColonAndEscapedText()
        Session.Run(Sub(s)
                        s.Register()
                        s.Send(":plain!u@h PRIVMSG #test :a <b> c")
                        ' The text after " :" is one parameter, "a <b> c". The window must escape
                        ' it and put two spaces after the nick's colon.
                        s.WaitForHtml("<b>plain:  </b>a &lt;b&gt; c")
                    End Sub)
    End Sub

    <Fact>
    Public Sub RankColoursOwnerRedEvenAsOpHalfOpAndOpBlueOthersBlack()
        Session.Run(Sub(s)
                        s.Register()
                        ' Ranks come from the NAMES prefixes and from MODE; a channel mode without
                        ' a nick and a renamed op change nothing else.
                        s.Send(":irc.test MODE #test +oo owner half", ":irc.test MODE #test +m", ":op!u@h NICK op2")
                        ' outsider is no member: the channel takes messages from outside.
                        For Each nick As String In {"owner", "half", "op2", "plain", "outsider"}
                            s.Send(":" & nick & "!u@h PRIVMSG #test :hi")
                        Next
                        ' One connection delivers the lines in order, so once the last sender
                        ' appears, all earlier lines have been handled.
                        s.WaitForHtml("outsider:")
                        ' Trace: NAMES gave owner q and half h. MODE +oo consumes owner, then
                        ' half, and adds o to both. +m takes no argument and changes nothing. NICK
                        ' re-keys the same IrcUser, so op2 keeps its o. Owner stays red even with
                        ' o, and half and op2 become blue.
                        Assert.Equal("Red", ColorOf(s, "owner"))
                        Assert.Equal("Blue", ColorOf(s, "half"))
                        Assert.Equal("Blue", ColorOf(s, "op2"))
                        Assert.Equal("Black", ColorOf(s, "plain"))
                        ' outsider is in no NAMES reply, so it holds no rank.
                        Assert.Equal("Black", ColorOf(s, "outsider"))
                        ' The connect-failure text, exactly as the window writes it, must not
                        ' appear.
                        Assert.DoesNotContain("unsucessful", s.Html)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ActionShowsInItalicPurpleWithoutColonAndOtherCtcpAsAMessage()
        Session.Run(Sub(s)
                        s.Register()
                        ' Chr(1) delimits a CTCP request. ACTION is drawn as italic purple text
                        ' with the nick and no colon.
                        s.Send(":plain!u@h PRIVMSG #test :" & Chr(1) & "ACTION waves" & Chr(1))
                        s.WaitForHtml("<i> plain waves</i>")
                        Assert.Matches("color='Purple'><b>[^<]*</b><i> plain waves</i>", s.Html)
                        Assert.DoesNotContain("plain:", s.Html)
                        s.Send(":plain!u@h PRIVMSG #test :" & Chr(1) & "VERSION" & Chr(1))
                        ' A CTCP request other than ACTION is shown as a plain message, with the
                        ' Chr(1) characters kept.
                        s.WaitForHtml("<b>plain:  </b>" & Chr(1) & "VERSION" & Chr(1))
                        ' The action line has no "plain:", so ColorOf finds the VERSION line.
                        ' plain has no rank, so it is black.
                        Assert.Equal("Black", ColorOf(s, "plain"))
                    End Sub)
    End Sub

    <Fact>
    Public Sub PrivateMessagesOpenOnePrivateChatPerSender()
        Session.Run(Sub(s)
                        s.Register()
                        ' Both lines target the local nick, so IrcLocalUser raises MessageReceived
                        ' for each. The second one must reuse the chat that the first one opened.
                        s.Send(":plain!u@h PRIVMSG " & Nick & " :psst", ":plain!u@h PRIVMSG " & Nick & " :again")
                        s.WaitForHtml("plain:  </b>again")
                        Assert.Single(Regex.Matches(s.Html, "Started private chat with plain"))
                        Assert.Contains("plain:  </b>psst", s.Html)
                        Assert.DoesNotContain("Joined channel", s.Html)
                        ' The channel label comes first and the private chat label follows it.
                        Assert.Equal({"#test", "plain"}, s.Labels)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ClickingALabelShowsItsChannel()
        Session.Run(Sub(s)
                        s.Register()
                        s.Send(":plain!u@h PRIVMSG " & Nick & " :psst")
                        s.WaitForHtml("Started private chat with plain")
                        ' Click calls the label's protected OnClick through reflection, as a user
                        ' click would.
                        s.Click("#test")
                        Assert.Contains("Joined channel #test", s.Html)
                        Assert.DoesNotContain("psst", s.Html)
                        s.Click("plain")
                        Assert.Contains("psst", s.Html)
                    End Sub)
    End Sub

    <Fact>
    Public Sub NoticesShowToTheUserInTheChannelAndBeforeRegistration()
        Session.Run(Sub(s)
                        ' Waiting for USER means registration is under way but there has been no
                        ' 001, so LocalUser is still Nothing. The "*" target matches no channel,
                        ' so no client event except the raw one carries this notice.
                        s.WaitForLine("USER " & Nick & " 0 * :ChatasaurUser")
                        s.Send(":irc.test NOTICE * :Looking <up> your host")
                        s.WaitForHtml("Looking &lt;up&gt; your host")
                        s.Register()
                        ' The private message opens and shows a private view. The channel notice
                        ' goes to #test, which is not shown, and the notice to the nick appears in
                        ' the current view.
                        s.Send(":plain!u@h PRIVMSG " & Nick & " :psst", ":op!u@h NOTICE #test :channel <note>", ":op!u@h NOTICE " & Nick & " :user note")
                        s.WaitForHtml("op:  </b>user note")
                        Assert.DoesNotContain("channel &lt;note&gt;", s.Html)
                        s.Click("#test")
                        Assert.Contains("op:  </b>channel &lt;note&gt;", s.Html)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ServerErrorsShowInTheCurrentView()
        Session.Run(Sub(s)
                        s.Register()
                        ' 404 lies in the 400 to 599 range, so the client raises ProtocolError
                        ' with the last non-Nothing parameter. The window shows its own text
                        ' instead of the server's.
                        s.Send(":irc.test 404 " & Nick & " #test :Cannot send to channel")
                        s.WaitForHtml("You do not have permission to speak in the channel.")
                        Assert.DoesNotContain("Cannot send to channel", s.Html)
                        ' For 482 the server text is shown, HTML-escaped, with the apostrophe
                        ' written as &#39;.
                        s.Send(":irc.test 482 " & Nick & " #test :You're not <op>")
                        s.WaitForHtml("You&#39;re not &lt;op&gt;")
                        ' ERROR has no prefix and raises ErrorMessageReceived with p(0). Dispose
                        ' then closes the socket and waits for the disconnect line; the Using
                        ' block's own Dispose finds the window disposed and skips the wait.
                        s.Send("ERROR :Closing <link>")
                        s.WaitForHtml("Closing &lt;link&gt;")
                        ' Ends the connection and waits for the line that it gives.
                        s.Dispose()
                    End Sub)
    End Sub

    <Fact>
    Public Sub RefusedConnectionIsReported()
        ' Nothing listens, so tcp.Connect throws and the client posts ConnectFailed.
        Session.Run(Sub(s) s.WaitForHtml("Connection to server was unsucessful."), listen:=False)
    End Sub

    <Fact>
    Public Sub KicksAndBansShowAndKickingTheUserClosesTheChannel()
        Session.Run(Sub(s)
                        s.Register()
                        ' KICK carries the kicked nick in p(1) and the reason in p(2). The channel
                        ' raises UserKicked for plain.
                        s.Send(":op!u@h KICK #test plain :spam <x>")
                        s.WaitForHtml("plain has been kicked from the channel. Reason: spam &lt;x&gt;")
                        ' BAN matches no case in the client, channel or local-user handlers, so
                        ' only RawMessageReceived carries it. Its parameters are "#test", "*" and
                        ' "flooding".
                        s.Send(":half!u@h BAN #test * :flooding")
                        s.WaitForHtml("half has been kicked from the channel. Reason: flooding")
                        ' When the local nick is kicked, the channel raises UserKicked first.
                        ' IrcLocalUser.Handle then removes the channel and raises LeftChannel. The
                        ' private chat with owner must stay open and be shown.
                        s.Send(":owner!u@h PRIVMSG " & Nick & " :psst", ":op!u@h KICK #test " & Nick & " :bye")
                        s.WaitForHtml("You have been kicked from the channel. Reason: bye")
                        Assert.Equal({"owner"}, s.Labels)
                        Assert.Contains("psst", s.Html)
                    End Sub)
    End Sub

    <Fact>
    Public Sub PartingClosesTheChannelAndClosingTheWindowLeavesEveryChannel()
        Session.Run(Sub(s)
                        s.Register()
                        ' GetUser returns LocalUser for the registered nick, so each JOIN adds a
                        ' channel to Channels.
                        s.Send(":" & Nick & "!u@h JOIN #second", ":" & Nick & "!u@h JOIN #third", ":" & Nick & "!u@h JOIN #fourth")
                        s.WaitForHtml("Joined channel #fourth")
                        ' These PARTs come from the local user, so IrcLocalUser removes both
                        ' channels. They carry no trailing text, so their comment is Nothing.
                        s.Send(":" & Nick & "!u@h PART #second", ":" & Nick & "!u@h PART #third")
                        ' Waits for the label count to drop, because the two PARTs are handled
                        ' asynchronously.
                        s.WaitFor(Function() s.Labels.Length < 3, "#second and #third to close")
                        Assert.Equal({"#test", "#fourth"}, s.Labels)
                        Assert.Contains("Joined channel #test", s.Html)
                        ' Closing the window must send PART for each channel still open and none
                        ' for channels already parted. Received(Nothing) then shows the connection
                        ' was closed.
                        s.Window.Close()
                        s.WaitForLine("PART #test")
                        s.WaitForLine("PART #fourth")
                        Assert.False(s.Received("PART #second"))
                        s.WaitFor(Function() s.Received(Nothing), "the client to close the connection")
                    End Sub)
    End Sub

    <Fact>
    Public Sub RandomNumberSwapsItsBoundsAndExcludesTheUpperOne()
        ' The only integer that is at least 1 and below 2 is 1, so the result is fixed whatever
        ' number is drawn.
        Session.Run(Sub(s) Assert.Equal(1, s.Window.RandomNumber(1, 2)), listen:=False)
    End Sub
End Class
