' Runs a browser-hosted IRC chat window built on Wisej and IrcDotNet. On load it reads server,
' port, channel and prefix settings from the app config, shows intro lines, builds the client and
' connects. Client events then flow in layers: registration attaches local-user handlers and joins
' the main channel, each joined channel is wrapped in a ChatChannel kept in ChanList, and raw BAN,
' QUIT, MODE, NICK and NOTICE lines are routed to per-channel handlers. Each line shown goes
' through FormatText or FormatMessage into an HtmlMessage, which AddMsgtoChannel appends to a
' channel's logs. CurChan is the channel on screen, and only its messages repaint the display.
Imports IrcDotNet
Imports Wisej
Imports Wisej.Web
Imports System
Imports System.Configuration
Imports System.Drawing
Imports System.Text
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports IrcDotNet.Ctcp
''' <summary>
''' Holds the display styles, the IRC connection and the channel list for one chat session. The font
''' fields stay Nothing until Window1_Load creates them, so no FormatText call can run before that
''' point.
''' </summary>
Public Class Window1
    ''' <summary>
    ''' These initial values match the fallbacks in Window1_Load, which overwrites them from config
    ''' before connecting.
    ''' </summary>
    Dim ircserver As String = "chat1.ustream.tv"
    ''' <summary>
    ''' Has no initializer; Window1_Load always assigns it before Connect uses it.
    ''' </summary>
    Dim port As Integer
    Dim MainChannel As String = "#sample-channel"
    Dim anonprefix As String = "VWG-"
    Dim BaseURL As String = ""
    Dim COTxtColor As Color = Color.Red
    Dim OpTxtColor As Color = Color.Blue
    Dim HOTxtColor As Color = Color.Blue
    Dim NormTxtColor As Color = Color.Black
    Dim ErrorTxtColor As Color = Color.DarkRed
    Dim Actiontxtcolor As Color = Color.Purple
    Dim COtxtFont As Font
    Dim OptxtFont As Font
    Dim HOTxtFont As Font
    Dim NormtxtFont As Font
    Dim ErrortxtFont As Font
    ''' <summary>
    ''' When True, FormatText wraps the timestamp and the "nick:" prefix in &lt;b&gt; tags. It does
    ''' not bold the message body.
    ''' </summary>
    Dim BoldNickTime As Boolean = True
    Dim NickPrefix As String = ""
    Dim NickPostfix As String = ""
    ''' <summary>
    ''' When True, each line gets a "[short time]  " prefix in both the plain and the HTML text.
    ''' </summary>
    Dim ShowTime As Boolean = True
    Dim ChatMainStartSize As Single
    Dim ChatMainPrefix As String = ""
    Dim ChatMainPostfix As String = ""
    Dim timeouter As Integer = 0 
    Dim chathasfocus As Boolean = False
    ''' <summary>
    ''' Subtracted from the current time for every timestamp. A new TimeSpan has zero length, so
    ''' timestamps show local time until this is changed.
    ''' </summary>
    Dim datediff As TimeSpan = New TimeSpan
    Dim myserver As IrcDotNet.IrcServer
    Dim clientconn As IrcDotNet.IrcClient
    Dim ctcpclient1 As CtcpClient
    Dim collectedurls As New List(Of String)
    ''' <summary>
    ''' One ChatChannel per joined channel or private query. GetChannel searches it by name.
    ''' </summary>
    Dim ChanList As New List(Of ChatChannel)
    Dim ChanLbls As New List(Of Wisej.Web.Label)
    ''' <summary>
    ''' Starts as a placeholder that is not in ChanList. Lines logged before the first join collect
    ''' here and are copied into the first real channel.
    ''' </summary>
    Dim CurChan As New ChatChannel
    Dim relogin As Boolean
    Dim ri As New IrcDotNet.IrcUserRegistrationInfo
    Private isloading As Boolean = True
    ''' <summary>
    ''' Every raw message is appended here by ircClient1_RawMessageReceived. Nothing in this class
    ''' removes entries, so the list grows for the life of the window.
    ''' </summary>
    Dim incominglog As New List(Of IrcDotNet.IrcRawMessageEventArgs)
    ''' <summary>
    ''' clientconn is created in Window1_Load through CreateConnection, so this handler relies on
    ''' the form having loaded.
    ''' </summary>
    Private Sub Window1_FormClosing(ByVal sender As Object, ByVal e As Wisej.Web.FormClosingEventArgs) Handles Me.FormClosing
        clientconn.Dispose()
    End Sub
 
    ''' <summary>
    ''' The order matters here: settings and fonts first, then the intro lines, because they use
    ''' ErrortxtFont. CreateConnection comes next, then Connect. The handlers must be attached
    ''' before Connect, or early events would be missed.
    ''' </summary>
    Private Sub Window1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim input = ""
        ' A missing key reads as Nothing, which equals "", so it falls back to the default as an
        ' empty value does.
        input = ConfigurationSettings.AppSettings("ircserver")
        If input = "" Then
            ircserver = "chat1.ustream.tv"
        Else
            ircserver = input
        End If


        input = ConfigurationSettings.AppSettings("port")
        If input = "" Then
            ' port is an Integer, so both the "6667" default and the config string are converted
            ' on assignment. A value that is not numeric throws here and stops the load.
            port = "6667"
        Else
            port = input
        End If

        input = ConfigurationSettings.AppSettings("channel")
        If input = "" Then
            MainChannel = "#sample-channel"
        Else
            MainChannel = input
        End If


        input = ConfigurationSettings.AppSettings("anonprefix")
        If input = "" Then
            anonprefix = "VWG-"
        Else
            anonprefix = input
        End If

        COtxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        OptxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        HOTxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        NormtxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        ErrortxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)

        Dim autologin As Boolean

        ' Intro messages are read from keys numbered upward from 1.
        Dim messagenum As Integer = 1
        Dim keepgoing As Boolean = True
        ri.UserName = "ChatGuest01"
        ri.NickName = "ChatGuest01"
        ri.RealName = "ChatasaurUser"
        ri.Password = "YOUR_PASSWORD"
        AddMsgtoChannel(CurChan, FormatText("Ready to connect...", "", ErrortxtFont, ErrorTxtColor, False))

        ' Reads intromessage1, intromessage2 and so on. A missing key gives Nothing, its ToString
        ' throws, and the Catch ends the loop. An empty value is skipped but does not stop it. For
        ' example, with keys 1 and 2 present and 3 absent, two lines are shown.
        While keepgoing
            Try
                input = ConfigurationSettings.AppSettings("intromessage" & messagenum).ToString
                If input <> "" Then
                    AddMsgtoChannel(CurChan, FormatText(input, "", ErrortxtFont, ErrorTxtColor, False))
                End If
                keepgoing = True
            Catch ex As Exception
                keepgoing = False
            End Try
            messagenum += 1
        End While
        CreateConnection()
        input = ConfigurationSettings.AppSettings("autologin")
        If input <> "" Then
            autologin = input
        Else
            autologin = True
        End If
        ' Connect is given the registration info in ri. What happens after that arrives through
        ' the handlers attached in CreateConnection: ClientRegistered on success,
        ' ircClient1_ConnectionFail on failure.
        clientconn.Connect(ircserver, port, False, ri)
    End Sub
    ''' <summary>
    ''' Returns a value from MinNumber up to MaxNumber - 1, since Random.Next excludes the upper
    ''' bound. Swapped arguments are reordered first. For example, RandomNumber(5, 10) swaps to 5
    ''' and 10 and returns 5 through 9.
    ''' </summary>
    Function RandomNumber(ByVal MaxNumber As Integer, Optional ByVal MinNumber As Integer = 0) As Integer
        Dim TempNumber As Integer
        Dim Generator As System.Random = New System.Random(DateTime.Now.Millisecond)
        ' Swap if MaxNumber is < MinNumber.
        If MinNumber > MaxNumber Then
            TempNumber = MinNumber
            MinNumber = MaxNumber
            MaxNumber = TempNumber
        End If
        Return Generator.Next(MinNumber, MaxNumber)
    End Function

    ''' <summary>
    ''' Each call creates a new IrcClient and attaches the connection-level handlers to it.
    ''' </summary>
    Private Sub CreateConnection()
        clientconn = New IrcDotNet.IrcClient
        AddHandler clientconn.Connected, AddressOf ClientConnected
        AddHandler clientconn.Registered, AddressOf ClientRegistered
        AddHandler clientconn.Disconnected, AddressOf ClientDisconnected
        AddHandler clientconn.ProtocolError, AddressOf ClientProtocolError
        AddHandler clientconn.ErrorMessageReceived, AddressOf ircClient1_ErrorMessageReceived
        AddHandler clientconn.ConnectFailed, AddressOf ircClient1_ConnectionFail
        ' ConnectFailed and Error both carry IrcErrorEventArgs, so one handler reports both as a
        ' failed connection.
        AddHandler clientconn.Error, AddressOf ircClient1_ConnectionFail
        AddHandler clientconn.RawMessageReceived, AddressOf ircClient1_RawMessageReceived
    End Sub
    Private Sub ClientConnected(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub


    Private Sub ClientDisconnected(ByVal sender As Object, ByVal e As System.EventArgs)
        AddMsgtoChannel(CurChan, FormatText("You have been disconnected from the server.", "", ErrortxtFont, ErrorTxtColor, False))
    End Sub
    Private Sub ClientProtocolError(ByVal sender As Object, ByVal e As IrcProtocolErrorEventArgs)
        ' 404 is the IRC numeric for "cannot send to channel". It gets a friendlier message, and
        ' all other protocol errors show the server's text.
        If e.Code = "404" Then
            AddMsgtoChannel(CurChan, FormatText("You do not have permission to speak in the channel. Please log in or ask your moderator to give you voice.", "", ErrortxtFont, ErrorTxtColor, False))
        Else
            AddMsgtoChannel(CurChan, FormatText(e.Message, "", ErrortxtFont, ErrorTxtColor, False))
        End If
    End Sub

    ''' <summary>
    ''' LocalUser only exists once registration is done, so its handlers are attached here rather
    ''' than in CreateConnection. Joining the main channel has to wait for registration for the same
    ''' reason.
    ''' </summary>
    Private Sub ClientRegistered(ByVal sender As Object, ByVal e As System.EventArgs)
        AddHandler clientconn.LocalUser.ModesChanged, AddressOf ircClient1_LocalUser_ModesChanged
        AddHandler clientconn.LocalUser.NickNameChanged, AddressOf ircClient1_LocalUser_NickNameChanged
        AddHandler clientconn.LocalUser.IsAwayChanged, AddressOf ircClient1_LocalUser_IsAwayChanged
        AddHandler clientconn.LocalUser.JoinedChannel, AddressOf ircClient1_LocalUser_JoinedChannel
        AddHandler clientconn.LocalUser.LeftChannel, AddressOf ircClient1_LocalUser_LeftChannel
        AddHandler clientconn.LocalUser.MessageSent, AddressOf ircClient1_LocalUser_MessageSent
        AddHandler clientconn.LocalUser.NoticeSent, AddressOf ircClient1_LocalUser_NoticeSent
        AddHandler clientconn.LocalUser.MessageReceived, AddressOf ircClient1_LocalUser_MessageReceived
        AddHandler clientconn.LocalUser.NoticeReceived, AddressOf ircClient1_LocalUser_NoticeReceived
        AddMsgtoChannel(CurChan, FormatText("Joining channel...", "", ErrortxtFont, ErrorTxtColor, False))
        clientconn.Channels.Join(MainChannel)
    End Sub

    Private Sub ircClient1_ConnectionFail(ByVal sender As Object, ByVal e As IrcDotNet.IrcErrorEventArgs)
        AddMsgtoChannel(CurChan, FormatText("Connection to server was unsucessful. " & e.Error.Message, "", ErrortxtFont, ErrorTxtColor, False))
    End Sub
    Private Sub ircClient1_LocalUser_ModesChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub ircClient1_LocalUser_NickNameChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not IsNothing(CurChan) Then
        End If
    End Sub

    Private Sub ircClient1_LocalUser_IsAwayChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Wraps the joined IrcChannel in a ChatChannel, attaches this window's handlers to it, stores
    ''' it and switches the display to it.
    ''' </summary>
    Private Sub ircClient1_LocalUser_JoinedChannel(ByVal sender As Object, ByVal e As IrcDotNet.IrcChannelEventArgs)
        Dim NewChannel As New ChatChannel
        NewChannel.ChannelName = e.Channel.Name
        NewChannel.Channel = e.Channel


        AddHandler NewChannel.ChannelUserListReceived, AddressOf Channel_UsersListReceived
        AddHandler NewChannel.ChannelModesChanged, AddressOf Channel_ModesChanged
        AddHandler NewChannel.ChannelTopicChanged, AddressOf Channel_TopicChanged
        AddHandler NewChannel.ChannelUserJoined, AddressOf Channel_UserJoined
        AddHandler NewChannel.ChannelUserLeft, AddressOf Channel_UserLeft
        AddHandler NewChannel.ChannelUserKicked, AddressOf Channel_UserKicked
        AddHandler NewChannel.ChannelMessageReceived, AddressOf Channel_MessageReceived
        AddHandler NewChannel.ChannelNoticeReceived, AddressOf Channel_NoticeReceived
        ' With no channels yet, CurChan still holds what was shown before any join, such as the
        ' intro lines and "Joining channel...". Copying its logs carries that text into the first
        ' channel.
        If ChanList.Count = 0 Then
            NewChannel.ChannelHeight = CurChan.ChannelHeight
            NewChannel.FormattedMessageLog = CurChan.FormattedMessageLog
            NewChannel.MessageLog = CurChan.MessageLog
        End If

        ChanList.Add(NewChannel)
        AddNewChanLbl(NewChannel.ChannelName)
        OpenChannel(NewChannel)
        ' Only names containing '#' get the "Joined channel" line.
        If NewChannel.ChannelName.IndexOf("#") <> -1 Then
            AddMsgtoChannel(NewChannel, FormatText("Joined channel " & NewChannel.Channel.Name, "", ErrortxtFont, ErrorTxtColor, False))
        End If
    End Sub

    ''' <summary>
    ''' GetChannel returns Nothing when there is no wrapper for the name, and CloseChannel ignores
    ''' Nothing.
    ''' </summary>
    Private Sub ircClient1_LocalUser_LeftChannel(ByVal sender As Object, ByVal e As IrcDotNet.IrcChannelEventArgs)
        Dim ClosingChannel As ChatChannel = GetChannel(e.Channel.Name)
        CloseChannel(ClosingChannel)
    End Sub

    Private Sub ircClient1_LocalUser_MessageSent(ByVal sender As Object, ByVal e As IrcDotNet.IrcMessageEventArgs)
    End Sub

    Private Sub ircClient1_LocalUser_NoticeSent(ByVal sender As Object, ByVal e As IrcDotNet.IrcMessageEventArgs)
    End Sub

    ''' <summary>
    ''' Private messages are keyed by the sender's name. The first message from someone creates a
    ''' query channel and switches the view to it, and later messages reuse it.
    ''' </summary>
    Private Sub ircClient1_LocalUser_MessageReceived(ByVal sender As Object, ByVal e As IrcDotNet.IrcMessageEventArgs)
        Dim thischan As ChatChannel
        thischan = GetChannel(e.Source.Name)
        If IsNothing(thischan) Then
            thischan = CreateNewQueryChannel(e.Source.Name, "Started private chat with " & e.Source.Name, "Private chat with " & e.Source.Name)
            OpenChannel(thischan)
        End If
        AddMsgtoChannel(thischan, FormatMessage(thischan, e.Source, e.Text))
    End Sub

    Private Sub ircClient1_ErrorMessageReceived(ByVal sender As Object, ByVal e As IrcDotNet.IrcErrorMessageEventArgs)
        AddMsgtoChannel(CurChan, FormatText(e.Message, "", ErrortxtFont, ErrorTxtColor, False))
    End Sub

    ''' <summary>
    ''' Logs each raw line, then routes a few commands by hand. For BAN, QUIT and NICK,
    ''' target.Client.Channels lists every channel this client has joined, not only the sender's. So
    ''' each handler runs once per joined channel and filters for itself.
    ''' </summary>
    Private Sub ircClient1_RawMessageReceived(ByVal sender As Object, ByVal e As IrcDotNet.IrcRawMessageEventArgs)
        Dim curitem As Integer
        incominglog.Add(e)

        If e.Message.Command = "BAN" Then
            Dim target As IrcUser = e.Message.Source
            Dim reason As String = ""
            If Not IsNothing(e.Message.Parameters(2)) Then
                reason = e.Message.Parameters(2)
            End If
            For curitem = 0 To target.Client.Channels.Count - 1
                Channel_UserBanned(target.Client.Channels(curitem), target, reason)
            Next
        ElseIf e.Message.Command = "QUIT" Then
            Dim target As IrcUser = e.Message.Source
            For curitem = 0 To target.Client.Channels.Count - 1
                Channel_UserQuit(target.Client.Channels(curitem), target)
            Next
        ElseIf e.Message.Command = "MODE" Then
            If Not IsNothing(e.Message.Parameters(0)) Then
                Dim curchannel As ChatChannel = GetChannel(e.Message.Parameters(0))
                If Not IsNothing(curchannel) Then
                    If Not IsNothing(e.Message.Parameters(2)) Then
                        If e.Message.Parameters(2) <> "" And e.Message.Parameters(2).IndexOf("#") = -1 Then
                            Channel_NewUserMode(curchannel, e.Message.Parameters(2), e.Message.Parameters(1))
                        Else
                            NewChannelMode(curchannel, e.Message.Parameters(1))
                        End If
                    Else
                        NewChannelMode(curchannel, e.Message.Parameters(1))
                    End If
                End If

            End If

        ElseIf e.Message.Command = "NICK" Then
            Dim target As IrcUser = e.Message.Source

            For curitem = 0 To target.Client.Channels.Count - 1
                ' Parameters(0) of a NICK message is the new nick.
                Channel_UserReNick(target.Client.Channels(curitem), target, e.Message.Parameters(0))
            Next
        ElseIf e.Message.Command = "NOTICE" Then
            ' Notices that arrive before registration, such as server greetings, have no LocalUser
            ' handler yet, so they are shown here. Parameters(1) holds the notice text.
            If Not clientconn.IsRegistered Then
                AddMsgtoChannel(CurChan, FormatText(e.Message.Parameters(1), "", ErrortxtFont, ErrorTxtColor, False))

            End If
        End If
    End Sub


    ''' <summary>
    ''' Each notice goes to whichever channel is on screen, whatever its source, shown as "source:
    ''' text" in the error style.
    ''' </summary>
    Private Sub ircClient1_LocalUser_NoticeReceived(ByVal sender As Object, ByVal e As IrcDotNet.IrcMessageEventArgs)
        AddMsgtoChannel(CurChan, FormatText(e.Text, e.Source.Name, ErrortxtFont, ErrorTxtColor, False))
    End Sub
    ''' <summary>
    ''' Linear scan that returns the first wrapper whose name equals channelname, or Nothing.
    ''' </summary>
    Private Function GetChannel(ByVal channelname As String) As ChatChannel
        For Each chan As ChatChannel In ChanList
            If chan.ChannelName = channelname Then
                Return chan
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a query wrapper whose logs start with one intro line. No handlers are attached and
    ''' Channel stays Nothing, so CloseAllChannels skips Leave for it. The caller decides whether to
    ''' show it.
    ''' </summary>
    Private Function CreateNewQueryChannel(ByVal channelname As String, ByVal intromessage As String, ByVal introtopic As String) As ChatChannel
        Dim NewChannel As New ChatChannel
        Dim returnval As HtmlMessage
        NewChannel.ChannelName = channelname
        NewChannel.ChannelTopic = introtopic
        returnval = FormatText(intromessage, "", ErrortxtFont, ErrorTxtColor, False)
        NewChannel.FormattedMessageLog = returnval.formatmsgtxt
        NewChannel.MessageLog = returnval.msgtxt
        ChanList.Add(NewChannel)
        AddNewChanLbl(NewChannel.ChannelName)
        Return NewChannel
    End Function
    ''' <summary>
    ''' Replaces the whole chat HTML with the channel's stored log rather than appending to it.
    ''' </summary>
    Private Sub OpenChannel(ByVal Channel As ChatChannel)
        CurChan = Channel
        ASChatMain.Html = CurChan.FormattedMessageLog
    End Sub

    ''' <summary>
    ''' Walks ChanList backwards because CloseChannel removes the current item. Only wrappers backed
    ''' by an IrcChannel send a Leave to the server.
    ''' </summary>
    Private Sub CloseAllChannels()
        If ChanLbls.Count > 0 Then
            CurChan.ChannelName = ChanLbls(0).Text
        End If
        For ielm As Integer = ChanList.Count - 1 To 0 Step -1
            If Not IsNothing(ChanList(ielm).Channel) Then
                ChanList(ielm).Channel.Leave()
            End If
            CloseChannel(ChanList(ielm))
        Next
    End Sub

    ''' <summary>
    ''' Detaches the handlers attached in ircClient1_LocalUser_JoinedChannel, removes the wrapper
    ''' and shows the first remaining channel. If none remain, CurChan keeps pointing at the removed
    ''' wrapper.
    ''' </summary>
    Private Sub CloseChannel(ByVal Channel As ChatChannel)
        If IsNothing(Channel) = False Then
            Channel.RemoveHandlers()
            RemoveHandler Channel.ChannelUserListReceived, AddressOf Channel_UsersListReceived
            RemoveHandler Channel.ChannelModesChanged, AddressOf Channel_ModesChanged
            RemoveHandler Channel.ChannelTopicChanged, AddressOf Channel_TopicChanged
            RemoveHandler Channel.ChannelUserJoined, AddressOf Channel_UserJoined
            RemoveHandler Channel.ChannelUserLeft, AddressOf Channel_UserLeft
            RemoveHandler Channel.ChannelUserKicked, AddressOf Channel_UserKicked
            RemoveHandler Channel.ChannelMessageReceived, AddressOf Channel_MessageReceived
            RemoveHandler Channel.ChannelNoticeReceived, AddressOf Channel_NoticeReceived
            ChanList.Remove(Channel)
            If ChanList.Count > 0 Then
                OpenChannel(ChanList(0))
            End If
        End If
    End Sub
    Private Sub AddNewChanLbl(ByVal ChannelName As String)
        
    End Sub

    Private Sub ChanLbl_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub Channel_UsersListReceived(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub Channel_ModesChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender.channelname = CurChan.ChannelName Then
        End If
    End Sub
    Private Sub NewChannelMode(ByVal Channel As ChatChannel, ByVal mode As String)
    End Sub

    Private Sub Channel_NewUserMode(ByVal Channel As ChatChannel, ByVal User As String, ByVal Mode As String)
    End Sub

    Private Sub Channel_TopicChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub Channel_UserJoined(ByVal sender As Object, ByVal e As IrcDotNet.IrcChannelUserEventArgs)

    End Sub
    Private Sub Channel_UserReNick(ByVal sender As Object, ByVal e As IrcDotNet.IrcUser, ByVal NewName As String)

    End Sub
    Private Sub Channel_UserLeft(ByVal sender As Object, ByVal e As IrcDotNet.IrcChannelUserEventArgs)

        ' sender is the ChatChannel raising the event, read late-bound, and it is compared by name
        ' with the channel on screen.
        If sender.ChannelName = CurChan.ChannelName Then
            RemoveUserFromGrid(e.ChannelUser.User.NickName)
        End If
    End Sub

    Private Sub Channel_UserQuit(ByVal sender As Object, ByVal e As IrcDotNet.IrcUser)
        ' Here sender is an IrcChannel from the raw QUIT loop. VB late binding matches members
        ' without regard to case, so "name" resolves to its Name property.
        If sender.name = CurChan.ChannelName Then
            RemoveUserFromGrid(e.NickName)
        End If
    End Sub

    ''' <summary>
    ''' The kick notice always goes to CurChan, even when the kick happened in another channel.
    ''' </summary>
    Private Sub Channel_UserKicked(ByVal sender As Object, ByVal e As IrcDotNet.IrcChannelUserEventArgs)
        If e.ChannelUser.User.NickName = clientconn.LocalUser.NickName Then
            AddMsgtoChannel(CurChan, FormatText("You have been kicked from the channel. Reason: " & e.Comment, "", ErrortxtFont, ErrorTxtColor, False))
        Else
            AddMsgtoChannel(CurChan, FormatText(e.ChannelUser.User.NickName & " has been kicked from the channel. Reason: " & e.Comment, "", ErrortxtFont, ErrorTxtColor, False))
        End If
        ' Reference comparison: the grid is only touched when the kicking wrapper is the one on
        ' screen.
        If sender Is CurChan Then
            RemoveUserFromGrid(e.ChannelUser.User.NickName)
        End If
    End Sub

    ''' <summary>
    ''' sender is an IrcChannel from the raw BAN loop, and GetChannel maps it back to its wrapper by
    ''' name. If there is no wrapper, DoMsg fails on Nothing and AddMsgtoChannel's Catch discards
    ''' the error.
    ''' </summary>
    Private Sub Channel_UserBanned(ByVal sender As Object, ByVal e As IrcDotNet.IrcUser, ByVal Reason As String)

        If e.NickName = clientconn.LocalUser.NickName Then
            AddMsgtoChannel(GetChannel(sender.Name), FormatText("You have been kicked from the channel. Reason: " & Reason, "", ErrortxtFont, ErrorTxtColor, False))
        Else
            AddMsgtoChannel(GetChannel(sender.Name), FormatText(e.NickName & " has been kicked from the channel. Reason: " & Reason, "", ErrortxtFont, ErrorTxtColor, False))
        End If
        ' sender is the IrcChannel that the ban is reported in.
        If sender Is CurChan.Channel Then
            RemoveUserFromGrid(e.NickName)
        End If
    End Sub
    Private Sub RemoveUserFromGrid(ByVal UserName As String)
    End Sub

    ''' <summary>
    ''' sender is the ChatChannel raising the event. Option Strict Off lets it pass as the
    ''' ChatChannel parameter of both calls.
    ''' </summary>
    Private Sub Channel_MessageReceived(ByVal sender As Object, ByVal e As IrcDotNet.IrcMessageEventArgs)
        AddMsgtoChannel(sender, FormatMessage(sender, e.Source, e.Text))
    End Sub

    Private Sub Channel_NoticeReceived(ByVal sender As Object, ByVal e As IrcDotNet.IrcMessageEventArgs)
    End Sub

  
    ''' <summary>
    ''' DoMsg runs as an argument, before StartTask is called. So the log append and the repaint
    ''' happen on the calling thread, and any exception from either is discarded by the empty Catch.
    ''' </summary>
    Private Sub AddMsgtoChannel(ByVal ChanneltoChange As ChatChannel, ByVal HMsg As HtmlMessage)
        Try
            Wisej.Base.ApplicationBase.StartTask(DoMsg(ChanneltoChange, HMsg))

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' MessageLog gets newline-separated plain lines, while FormattedMessageLog gets one
    ''' &lt;div&gt; per line. Only a message for the on-screen channel updates Label1 and reloads
    ''' ASChatMain. Update then pushes the changes to the browser.
    ''' </summary>
    Private Function DoMsg(ByVal ChanneltoChange As ChatChannel, ByVal Hmsg As HtmlMessage)
        ChanneltoChange.MessageLog &= vbNewLine & Hmsg.msgtxt
        ChanneltoChange.FormattedMessageLog &= Hmsg.formatmsgtxt
        If Not IsNothing(CurChan) Then
            If ChanneltoChange Is CurChan Then
                Label1.Text = Hmsg.msgtxt
                ASChatMain.Html = ChanneltoChange.FormattedMessageLog
                ASChatMain.Refresh()
                Me.Refresh()
            End If
        End If
        Wisej.Base.ApplicationBase.Update()

    End Function
   
    ''' <summary>
    ''' Builds one display line from raw text, HTML-encoding both the nick and the text. With
    ''' ShowTime and BoldNickTime on, nick "bob" and text "a&lt;b" give msgtxt "[time]  bob:
    ''' a&lt;b" and HTML "&lt;b&gt;[time]  &lt;/b&gt;&lt;b&gt;bob:  &lt;/b&gt;a&amp;lt;b" inside the
    ''' styled div and font tags. Status lines pass an empty nick, so they read ":  text".
    ''' </summary>
    Private Function FormatText(ByVal Text As String, ByVal Nick As String, ByVal FonttoUse As Font, ByVal ColortoUse As Color, ByVal IsAction As Boolean) As HtmlMessage
        Dim formattedhtml As String = ""
        Dim ReturnMsg As New HtmlMessage
        Dim startbolder As String
        Dim endbolder As String
        Dim showtime1 As DateTime
        startbolder = ""
        endbolder = ""
        If BoldNickTime Then
            startbolder = "<b>"
            endbolder = "</b>"
        End If
        formattedhtml = "<div style='font-size: " & FonttoUse.Size & "pt;line-height: 12px;vertical-align: middle; padding-right: 10px;'>"
        formattedhtml &= "<font face='" & FonttoUse.Name & "'"
        formattedhtml &= " color='" & ColorTranslator.ToHtml(ColortoUse) & "'"
        formattedhtml &= ">"
        showtime1 = DateAndTime.Now - datediff
        If ShowTime Then
            ReturnMsg.msgtxt &= "[" & FormatDateTime(showtime1, DateFormat.ShortTime) & "]  "
            formattedhtml &= startbolder & "[" & FormatDateTime(showtime1, DateFormat.ShortTime) & "]  " & endbolder
        End If


        ' Action lines join the nick and text with no separator, so the text must bring its own
        ' leading space. They are italic and have no colon.
        If IsAction Then

            formattedhtml &= "<i> "
            formattedhtml &= System.Net.WebUtility.HtmlEncode(Nick)
            formattedhtml &= System.Net.WebUtility.HtmlEncode(Text)
            formattedhtml &= "</i>"
            ReturnMsg.msgtxt &= Nick & Text

            ReturnMsg.msgfont = New Font(FonttoUse, FontStyle.Italic)
        Else
            formattedhtml &= startbolder
            formattedhtml &= System.Net.WebUtility.HtmlEncode(Nick)
            formattedhtml &= ":  "
            formattedhtml &= endbolder
            formattedhtml &= System.Net.WebUtility.HtmlEncode(Text)
            ReturnMsg.msgtxt &= Nick & ":  " & Text
            ReturnMsg.msgfont = FonttoUse
        End If
        formattedhtml &= "</font><br></div>"
        ReturnMsg.formatmsgtxt = formattedhtml
        Return ReturnMsg
    End Function
    ''' <summary>
    ''' Same layout as the other overload, but AdjText goes into the HTML as given and OText into
    ''' the plain log. The caller must escape AdjText itself.
    ''' </summary>
    Private Function FormatText(ByVal OText As String, ByVal AdjText As String, ByVal Nick As String, ByVal FonttoUse As Font, ByVal ColortoUse As Color, ByVal IsAction As Boolean) As HtmlMessage
        Dim formattedhtml As String = ""
        Dim ReturnMsg As New HtmlMessage
        Dim startbolder As String
        Dim endbolder As String

        Dim showtime1 As DateTime
        startbolder = ""
        endbolder = ""
        If BoldNickTime Then
            startbolder = "<b>"
            endbolder = "</b>"
        End If
        formattedhtml = "<div style='font-size: " & FonttoUse.Size & "pt;line-height: 12px;vertical-align: middle; padding-right: 10px;'>"
        formattedhtml &= "<font face='" & FonttoUse.Name & "'"
        formattedhtml &= " color='" & ColorTranslator.ToHtml(ColortoUse) & "'"
        formattedhtml &= ">"
        showtime1 = DateAndTime.Now - datediff
        If ShowTime Then
            ReturnMsg.msgtxt &= "[" & FormatDateTime(showtime1, DateFormat.ShortTime) & "]  "
            formattedhtml &= startbolder & "[" & FormatDateTime(showtime1, DateFormat.ShortTime) & "]  " & endbolder
        End If


        If IsAction Then

            formattedhtml &= "<i> "
            formattedhtml &= System.Net.WebUtility.HtmlEncode(Nick)
            formattedhtml &= AdjText
            formattedhtml &= "</i>"
            ReturnMsg.msgtxt &= Nick & OText
            ReturnMsg.msgfont = New Font(FonttoUse, FontStyle.Italic)
        Else
            formattedhtml &= startbolder
            formattedhtml &= System.Net.WebUtility.HtmlEncode(Nick)
            formattedhtml &= ":  "
            formattedhtml &= endbolder
            formattedhtml &= AdjText
            ReturnMsg.msgtxt &= Nick & ":  " & OText
            ReturnMsg.msgfont = FonttoUse
        End If
        formattedhtml &= "</font><br></div>"
        ReturnMsg.formatmsgtxt = formattedhtml
        Return ReturnMsg
    End Function
    Private Function FormatMessage(ByVal Channel As ChatChannel, ByVal Person As IrcDotNet.IrcUser, ByVal text As String) As HtmlMessage
        Dim PersonChanMode As IrcDotNet.IrcChannelUser
        Dim adjtext As String
        Dim ownercolor As Color
        Dim ownerfont As Font
        Dim orgtext As String = text
        Dim IsAction As Boolean
        ' Only < and > are escaped here, so "a<b" becomes "a&lt;b". The result is passed as
        ' AdjText, which the overload inserts unescaped.
        adjtext = System.Text.RegularExpressions.Regex.Replace(text, "<", "&lt;")
        adjtext = System.Text.RegularExpressions.Regex.Replace(adjtext, ">", "&gt;")

        ' ChrW(1) delimits CTCP requests. Any text containing "ACTION" along with that character
        ' is treated as an action, wherever the word appears.
        If (text.IndexOf(ChrW(1)) <> -1) Then

            If (text.IndexOf("ACTION") <> -1) Then
                adjtext = System.Text.RegularExpressions.Regex.Replace(adjtext, ChrW(1) & "ACTION", "")
                adjtext = System.Text.RegularExpressions.Regex.Replace(adjtext, ChrW(1), "")
                orgtext = System.Text.RegularExpressions.Regex.Replace(orgtext, ChrW(1) & "ACTION", "")
                orgtext = System.Text.RegularExpressions.Regex.Replace(orgtext, ChrW(1), "")

                ownerfont = NormtxtFont
                ownercolor = Actiontxtcolor
                IsAction = True
            Else
                ' Any other CTCP shows as it came, in the normal style.
                ownerfont = NormtxtFont
                ownercolor = NormTxtColor
            End If
        Else

            ' A name without '#' is a private query, which has no channel ranks, so it always gets
            ' the normal style.
            If Channel.ChannelName.IndexOf("#") = -1 Then
                ownerfont = NormtxtFont
                ownercolor = NormTxtColor
            Else
                ' Channel.Channel is only set on wrappers from real joins, which is why the query
                ' case is handled above.
                PersonChanMode = Channel.Channel.GetChannelUser(Person)
                ' The order of checks sets precedence. A user holding both o and q gets the owner
                ' colour, and h outranks o. A sender outside the member list has no rank.
                If IsNothing(PersonChanMode) Then
                    ownerfont = NormtxtFont
                    ownercolor = NormTxtColor
                ElseIf PersonChanMode.Modes.Contains("~"c) Or PersonChanMode.Modes.Contains("q"c) Then
                    ownerfont = COtxtFont
                    ownercolor = COTxtColor
                ElseIf PersonChanMode.Modes.Contains("h"c) Then
                    ownerfont = HOTxtFont
                    ownercolor = HOTxtColor
                ElseIf PersonChanMode.Modes.Contains("o"c) Then
                    ownerfont = OptxtFont
                    ownercolor = OpTxtColor
                Else
                    ownerfont = NormtxtFont
                    ownercolor = NormTxtColor
                End If
            End If
            ' Channel messages are never actions.
            IsAction = False
        End If
        Return FormatText(orgtext, adjtext, Person.NickName, ownerfont, ownercolor, IsAction)
    End Function
    ''' <summary>
    ''' Carries one formatted line: msgtxt for MessageLog and Label1, formatmsgtxt for the HTML log,
    ''' and the font chosen for it.
    ''' </summary>
    Private Class HtmlMessage
        Public msgtxt As String = ""
        Public msgfont As Drawing.Font
        Public formatmsgtxt As String = ""
    End Class


End Class
