' Runs a browser chat window, built on Wisej, that connects to one IRC server through IrcDotNet,
' joins a configured channel and shows each channel or private chat as an HTML log with a
' clickable label. Load reads the settings, builds the client and connects. Registration then
' hooks the local user's events and joins the channel. Each join wraps the IrcDotNet channel in a
' ChatChannel whose events feed back into this form. Incoming text becomes an HtmlMessage through
' FormatText or FormatMessage and is appended by AddMsgtoChannel, which repaints ASChatMain only
' for the channel held in CurChan. ChanList and ChanLbls are kept in step by index, so adding or
' removing an entry in one must do the same in the other.
Imports Wisej.Web
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Drawing
Imports IrcDotNet
Imports IrcDotNet.Ctcp

Public Class ChatWindow
    Private isSorting As Boolean
    ''' <summary>
    ''' These are defaults; Load replaces the server, channel and prefix with any non-empty
    ''' application setting, and sets the port from its own setting.
    ''' </summary>
    Dim ircserver As String = "chat1.ustream.tv"
    Dim port As Integer
    Dim MainChannel As String = "#the-ed-elberen-show"
    Dim anonprefix As String = "VWG-"
    Dim BaseURL As String = ""
    ''' <summary>
    ''' Text colours are picked by sender rank in FormatMessage: owner, operator, half-operator or
    ''' everyone else. The error colour is used for status, notice and system lines.
    ''' </summary>
    Dim COTxtColor As Color = Color.Red
    Dim OpTxtColor As Color = Color.Blue
    Dim HOTxtColor As Color = Color.Blue
    Dim NormTxtColor As Color = Color.Black
    Dim ErrorTxtColor As Color = Color.DarkRed
    Dim Actiontxtcolor As Color = Color.Purple
    ''' <summary>
    ''' These fonts stay Nothing until Load creates them, all Arial 9 pt. FormatText reads their
    ''' Size and Name, so no message may be formatted before Load has set them.
    ''' </summary>
    Dim COtxtFont As Font
    Dim OptxtFont As Font
    Dim HOTxtFont As Font
    Dim NormtxtFont As Font
    Dim ErrortxtFont As Font
    ''' <summary>
    ''' FormatText reads these two flags: BoldNickTime wraps the time and nick in bold tags, and
    ''' ShowTime adds the timestamp.
    ''' </summary>
    Dim BoldNickTime As Boolean = True
    Dim NickPrefix As String = ""
    Dim NickPostfix As String = ""
    Dim ShowTime As Boolean = True
    Dim ChatMainStartSize As Single
    Dim ChatMainPrefix As String = ""
    Dim ChatMainPostfix As String = ""
    Dim timeouter As Integer = 0
    Dim chathasfocus As Boolean = False
    ''' <summary>
    ''' The timestamp is Now minus this span. It is zero unless set elsewhere, so times follow the
    ''' clock of the machine running the code.
    ''' </summary>
    Dim datediff As TimeSpan = New TimeSpan
    Dim myserver As IrcServer
    Dim clientconn As StandardIrcClient
    Dim ctcpclient1 As CtcpClient
    Dim collectedurls As New List(Of String)
    Dim ChanList As New List(Of ChatChannel)
    Dim ChanLbls As New List(Of Wisej.Web.Label)
    ''' <summary>
    ''' CurChan starts as an unnamed ChatChannel that is not in ChanList. It collects status lines
    ''' until the first join takes over its log.
    ''' </summary>
    Dim CurChan As New ChatChannel
    Dim relogin As Boolean
    Dim ri As New IrcUserRegistrationInfo
    Dim isloading As Boolean = True
    ''' <summary>
    ''' Every raw server message is appended here before dispatch, and nothing in this class removes
    ''' entries.
    ''' </summary>
    Dim incominglog As New List(Of IrcRawMessageEventArgs)
#Region "Create Connection"
    ''' <summary>
    ''' Channels are left while the client is still live, and the client is disposed only after
    ''' that.
    ''' </summary>
    Private Sub ChatWindow_FormClosing(ByVal sender As Object, ByVal e As Wisej.Web.FormClosingEventArgs) Handles Me.FormClosing
        CloseAllChannels()
        clientconn.Dispose()
    End Sub
    Private Sub ChatWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim temps As String = ""
        temps = System.Configuration.ConfigurationSettings.AppSettings("ircserver")
        ' A missing key returns Nothing, which VB string comparison treats as equal to "", so a
        ' missing setting and an empty one both fall back to the default.
        If temps = "" Then
            ircserver = "chat1.ustream.tv"
        Else
            ircserver = temps
        End If

        temps = System.Configuration.ConfigurationSettings.AppSettings("port")
        If temps = "" Then
            ' An empty or missing port setting falls back to 6667. A non-numeric value makes CInt
            ' throw before any connection is made.
            port = 6667
        Else
            port = CInt(temps)
        End If

        temps = System.Configuration.ConfigurationSettings.AppSettings("channel")
        If temps = "" Then
            MainChannel = "#the-ed-elberen-show"
        Else
            MainChannel = temps
        End If
        temps = System.Configuration.ConfigurationSettings.AppSettings("anonprefix")
        If temps = "" Then
            anonprefix = "VWG-"
        Else
            anonprefix = temps
        End If
        ' All five fonts are built identically; only the colours tell the ranks apart unless these
        ' are changed.
        COtxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        OptxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        HOTxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        NormtxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        ErrortxtFont = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
        Dim temploop As Integer = 1
        Dim caughterror As Boolean = True
        ri.UserName = "Welromex2242"
        ri.NickName = "Welromex2242"
        ri.RealName = "ChatasaurUser"
        ri.Password = "YOUR_IRC_PASSWORD"
        AddMsgtoChannel(CurChan, FormatText("Ready to connect...", "", ErrortxtFont, ErrorTxtColor, False))
        ' Reads intromessage1, intromessage2 and so on, and shows each non-empty one. The first
        ' missing key returns Nothing, and ToString on it throws, which clears caughterror and
        ' ends the loop. The numbering must therefore have no gaps, while a key with an empty
        ' value is skipped without stopping the loop.
        Do While caughterror = True
            Try
                temps = System.Configuration.ConfigurationSettings.AppSettings("intromessage" & temploop).ToString
                If temps <> "" Then
                    AddMsgtoChannel(CurChan, FormatText(temps, "", ErrortxtFont, ErrorTxtColor, False))
                End If
                caughterror = True
            Catch ex As Exception
                caughterror = False
            End Try
            temploop = temploop + 1
        Loop
        ' The client and its handlers must exist before Connect, or clientconn is Nothing and
        ' early events such as Registered would go unhandled.
        CreateConnection()
        clientconn.Connect(ircserver, port, False, ri)


    End Sub

    ''' <summary>
    ''' Builds a fresh client and attaches the connection-level handlers. ConnectFailed and the
    ''' general Error event share one handler, so both report as an unsuccessful connection.
    ''' </summary>
    Private Sub CreateConnection()
        clientconn = New StandardIrcClient
        AddHandler clientconn.Connected, AddressOf ClientConnected
        AddHandler clientconn.Registered, AddressOf ClientRegistered
        AddHandler clientconn.Disconnected, AddressOf ClientDisconnected
        AddHandler clientconn.ProtocolError, AddressOf ClientProtocolError
        AddHandler clientconn.ErrorMessageReceived, AddressOf ircClient1_ErrorMessageReceived
        AddHandler clientconn.ConnectFailed, AddressOf ircClient1_ConnectionFail
        AddHandler clientconn.Error, AddressOf ircClient1_ConnectionFail
        AddHandler clientconn.RawMessageReceived, AddressOf ircClient1_RawMessageReceived
    End Sub

    Private Sub ClientConnected(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub ClientDisconnected(ByVal sender As Object, ByVal e As System.EventArgs)
        AddMsgtoChannel(CurChan, FormatText("You have been disconnected from the server.", "", ErrortxtFont, ErrorTxtColor, False))
    End Sub
    Private Sub ClientProtocolError(ByVal sender As Object, ByVal e As IrcProtocolErrorEventArgs)
        ' IRC numeric 404 is the server refusing a message to a channel, shown here as a plain
        ' explanation instead of the raw server text.
        If e.Code = "404" Then
            AddMsgtoChannel(CurChan, FormatText("You do not have permission to speak in the channel. Please log in or ask your moderator to give you voice.", "", ErrortxtFont, ErrorTxtColor, False))
        Else
            AddMsgtoChannel(CurChan, FormatText(WebUtility.HtmlEncode(e.Message), "", ErrortxtFont, ErrorTxtColor, False))
        End If
    End Sub
    ''' <summary>
    ''' LocalUser events are hooked only once registration completes, and the JOIN is sent from here
    ''' because IRC servers accept channel commands only after registration.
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
    Private Sub ircClient1_ConnectionFail(ByVal sender As Object, ByVal e As IrcErrorEventArgs)
        AddMsgtoChannel(CurChan, FormatText("Connection to server was unsucessful. " & WebUtility.HtmlEncode(e.Error.Message), "", ErrortxtFont, ErrorTxtColor, False))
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
    ''' Wraps the joined IrcDotNet channel in a ChatChannel, routes its events to this form, adds a
    ''' label and switches the view to it.
    ''' </summary>
    Private Sub ircClient1_LocalUser_JoinedChannel(ByVal sender As Object, ByVal e As IrcChannelEventArgs)
        Dim jchan As New ChatChannel
        jchan.ChannelName = e.Channel.Name
        jchan.Channel = e.Channel
        AddHandler jchan.ChannelUserListReceived, AddressOf Channel_UsersListReceived
        AddHandler jchan.ChannelModesChanged, AddressOf Channel_ModesChanged
        AddHandler jchan.ChannelTopicChanged, AddressOf Channel_TopicChanged
        AddHandler jchan.ChannelUserJoined, AddressOf Channel_UserJoined
        AddHandler jchan.ChannelUserLeft, AddressOf Channel_UserLeft
        AddHandler jchan.ChannelUserKicked, AddressOf Channel_UserKicked
        AddHandler jchan.ChannelMessageReceived, AddressOf Channel_MessageReceived
        AddHandler jchan.ChannelNoticeReceived, AddressOf Channel_NoticeReceived
        ' Only the first join inherits CurChan's logs and height, so lines shown before any
        ' channel existed, such as the intro messages, stay at the top of the first channel.
        If ChanList.Count = 0 Then
            jchan.ChannelHeight = CurChan.ChannelHeight
            jchan.FormattedMessageLog = CurChan.FormattedMessageLog
            jchan.MessageLog = CurChan.MessageLog
        End If
        ChanList.Add(jchan)

        AddNewChanLbl(jchan.ChannelName)
        OpenChannel(jchan)
        ' Query windows use a nick as their name, so only names containing "#" get the joined
        ' notice.
        If jchan.ChannelName.IndexOf("#") <> -1 Then
            AddMsgtoChannel(jchan, FormatText("Joined channel " & WebUtility.HtmlEncode(jchan.Channel.Name), "", ErrortxtFont, ErrorTxtColor, False))
        End If
    End Sub
    Private Sub ircClient1_LocalUser_LeftChannel(ByVal sender As Object, ByVal e As IrcChannelEventArgs)
        Dim tchan As ChatChannel
        ' GetChannel returns Nothing for an unknown name, and CloseChannel then does nothing.
        tchan = GetChannel(e.Channel.Name)
        CloseChannel(tchan)
    End Sub
    Private Sub ircClient1_LocalUser_MessageSent(ByVal sender As Object, ByVal e As IrcMessageEventArgs)
    End Sub
    Private Sub ircClient1_LocalUser_NoticeSent(ByVal sender As Object, ByVal e As IrcMessageEventArgs)
    End Sub

    Private Sub ircClient1_LocalUser_MessageReceived(ByVal sender As Object, ByVal e As IrcMessageEventArgs)
        Dim jchan As ChatChannel
        ' Private messages are filed under the sender's nick by exact name match. The first
        ' message from a new nick creates a query window and switches to it before the message is
        ' added.
        jchan = GetChannel(e.Source.Name)
        If IsNothing(jchan) Then
            jchan = CreateNewQueryChannel(e.Source.Name, "Started private chat with " & WebUtility.HtmlEncode(e.Source.Name), "Private chat with " & e.Source.Name)
            OpenChannel(jchan)
        End If
        AddMsgtoChannel(jchan, FormatMessage(jchan, e.Source, e.Text))
    End Sub
    Private Sub ircClient1_ErrorMessageReceived(ByVal sender As Object, ByVal e As IrcErrorMessageEventArgs)
        AddMsgtoChannel(CurChan, FormatText(WebUtility.HtmlEncode(e.Message), "", ErrortxtFont, ErrorTxtColor, False))
    End Sub
    Private Sub ircClient1_RawMessageReceived(ByVal sender As Object, ByVal e As IrcRawMessageEventArgs)


        ' Raw messages are dispatched by command text here. These commands are handled from the
        ' raw line instead of through the typed events.
        incominglog.Add(e)
        Dim i As Integer
        ' The third parameter, when present, is taken as the reason. The ban is reported once for
        ' every channel the client has joined.
        If e.Message.Command = "BAN" Then
            Dim jcmd As IrcClient.IrcMessage = e.Message
            Dim juser As IrcUser = jcmd.Source
            Dim temps As String = ""
            If Not IsNothing(jcmd.Parameters(2)) Then
                temps = e.Message.Parameters(2)
            End If
            For i = 0 To juser.Client.Channels.Count - 1
                Channel_UserBanned(juser.Client.Channels(i), juser, temps)
            Next
        ElseIf e.Message.Command = "QUIT" Then
            Dim jcmd As IrcClient.IrcMessage = e.Message
            Dim juser As IrcUser = jcmd.Source
            For i = 0 To juser.Client.Channels.Count - 1
                Channel_UserQuit(juser.Client.Channels(i), juser)
            Next
        ElseIf e.Message.Command = "MODE" Then
            If Not IsNothing(e.Message.Parameters(0)) Then
                Dim jcmd As IrcClient.IrcMessage = e.Message
                Dim jchan As ChatChannel = GetChannel(jcmd.Parameters(0))
                If Not IsNothing(jchan) Then
                    If Not IsNothing(e.Message.Parameters(2)) Then
                        ' A third parameter that is empty or contains "#" is not taken as a nick,
                        ' so the line is treated as a channel mode change.
                        If (jcmd.Parameters(2) <> "") And (jcmd.Parameters(2).IndexOf("#") = -1) Then
                            Channel_NewUserMode(jchan, jcmd.Parameters(2), e.Message.Parameters(1))
                        Else
                            NewChannelMode(jchan, jcmd.Parameters(1))
                        End If
                    Else
                        NewChannelMode(jchan, jcmd.Parameters(1))
                    End If
                End If
            End If
        ElseIf e.Message.Command = "NICK" Then
            Dim jcmd As IrcClient.IrcMessage = e.Message
            Dim juser As IrcUser = jcmd.Source
            For i = 0 To juser.Client.Channels.Count - 1
                Channel_UserReNick(juser.Client.Channels(i), juser, jcmd.Parameters(0))
            Next
        ElseIf e.Message.Command = "NOTICE" Then
                ' Before registration, server notices have no LocalUser handler to receive them,
                ' so their text (Parameters(1)) is shown in the current view.
                If Not clientconn.IsRegistered Then
                    AddMsgtoChannel(CurChan, FormatText(WebUtility.HtmlEncode(e.Message.Parameters(1)), "", ErrortxtFont, ErrorTxtColor, False))
                End If
        End If
    End Sub
    Private Sub ircClient1_LocalUser_NoticeReceived(ByVal sender As Object, ByVal e As IrcMessageEventArgs)
        ' Notices to the local user appear in whichever channel is open, styled as status lines
        ' with the sender's nick.
        AddMsgtoChannel(CurChan, FormatText(WebUtility.HtmlEncode(e.Text), e.Source.Name, ErrortxtFont, ErrorTxtColor, False))
    End Sub
#End Region

#Region "Channel Functions"
    ''' <summary>
    ''' Linear search by exact name that returns the first match, or Nothing when no channel has
    ''' that name.
    ''' </summary>
    Private Function GetChannel(ByVal channelname As String) As ChatChannel
        Dim tchan As ChatChannel
        For Each tchan In ChanList
            If tchan.ChannelName = channelname Then
                Return tchan
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The new query window has no IrcDotNet channel, so its Channel stays unset. FormatMessage
    ''' avoids it because the name lacks "#", and CloseAllChannels skips Leave for it. The log
    ''' starts with the intro line in the status style, and the topic is set without encoding.
    ''' </summary>
    Private Function CreateNewQueryChannel(ByVal channelname As String, ByVal intromessage As String, ByVal introtopic As String) As ChatChannel
        Dim jchan As New ChatChannel
        jchan.ChannelName = channelname
        jchan.ChannelTopic = introtopic
        Dim tmsg As HtmlMessage = FormatText(intromessage, "", ErrortxtFont, ErrorTxtColor, False)
        jchan.FormattedMessageLog = tmsg.formatmsgtxt
        jchan.MessageLog = tmsg.msgtxt
        ChanList.Add(jchan)
        AddNewChanLbl(jchan.ChannelName)
        Return jchan
    End Function
    ''' <summary>
    ''' Switching views replaces the whole display with the channel's full formatted log.
    ''' </summary>
    Private Sub OpenChannel(ByVal Channel As ChatChannel)
        CurChan = Channel
        ASChatMain.Html = CurChan.FormattedMessageLog
    End Sub
    Private Sub CloseAllChannels()
        Dim i As Integer
        If ChanLbls.Count > 0 Then
            CurChan.ChannelName = ChanLbls(0).Text
        End If
        ' Walks backwards because CloseChannel removes each entry from ChanList, so earlier
        ' indices stay valid.
        For i = ChanList.Count - 1 To 0 Step -1
            If Not IsNothing(ChanList(i).Channel) Then
                ChanList(i).Channel.Leave()
            End If
            CloseChannel(ChanList(i))
        Next
    End Sub
    Private Sub CloseChannel(ByVal Channel As ChatChannel)
        If Not IsNothing(Channel) Then
            ' The ChatChannel's own handlers are removed first, then this form's handlers, so a
            ' closed channel raises nothing into the form.
            Channel.RemoveHandlers()
            Dim idx As Integer
            RemoveHandler Channel.ChannelUserListReceived, AddressOf Channel_UsersListReceived
            RemoveHandler Channel.ChannelModesChanged, AddressOf Channel_ModesChanged
            RemoveHandler Channel.ChannelTopicChanged, AddressOf Channel_TopicChanged
            RemoveHandler Channel.ChannelUserJoined, AddressOf Channel_UserJoined
            RemoveHandler Channel.ChannelUserLeft, AddressOf Channel_UserLeft
            RemoveHandler Channel.ChannelUserKicked, AddressOf Channel_UserKicked
            RemoveHandler Channel.ChannelMessageReceived, AddressOf Channel_MessageReceived
            RemoveHandler Channel.ChannelNoticeReceived, AddressOf Channel_NoticeReceived
            ' The index is read before Remove because the label at the same index in ChanLbls is
            ' removed with it.
            idx = ChanList.IndexOf(Channel)
            ChanList.Remove(Channel)
            Me.Controls.Remove(ChanLbls(idx))
            ChanLbls.RemoveAt(idx)
            ' The first remaining channel becomes current. If none remain, CurChan still refers to
            ' the closed channel.
            If ChanList.Count > 0 Then
                OpenChannel(ChanList(0))
            End If
        End If



    End Sub
    ''' <summary>
    ''' Each label names its channel and sits at the same index in ChanLbls as the channel in
    ''' ChanList, in a row under ASChatMain.
    ''' </summary>
    Private Sub AddNewChanLbl(ByVal ChannelName As String)
        Dim jlbl As New Wisej.Web.Label
        jlbl.AutoSize = True
        jlbl.Text = ChannelName
        jlbl.Location = New Point(ASChatMain.Left, ASChatMain.Bottom + 6)
        If ChanLbls.Count > 0 Then
            ' Labels sit in one row 6 px below ASChatMain. For example, if the last label ends at
            ' Right = 150, the new one starts at Left = 160.
            jlbl.Left = ChanLbls(ChanLbls.Count - 1).Right + 10
        End If
        AddHandler jlbl.Click, AddressOf ChanLbl_Click
        ChanLbls.Add(jlbl)
        Me.Controls.Add(jlbl)
    End Sub
    Private Sub ChanLbl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The label text is the channel name, so the click finds the channel by that text. Two
        ' channels with the same name resolve to the first one.
        OpenChannel(GetChannel(sender.Text))
    End Sub
#End Region

#Region "Raise Channel Handlers"
    Private Sub Channel_UsersListReceived(ByVal sender As System.Object, ByVal e As System.EventArgs)
 
    End Sub
    Private Sub Channel_ModesChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' sender is read through late binding, so the member name is resolved at run time.
        If sender.channelname = CurChan.ChannelName Then
          
        End If
    End Sub
    Private Sub NewChannelMode(ByVal Channel As ChatChannel, ByVal mode As String)
 
    End Sub
    Private Sub Channel_NewUserMode(ByVal Channel As ChatChannel, ByVal User As String, ByVal Mode As String)
 
    End Sub
    Private Sub Channel_TopicChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
      
    End Sub
    Private Sub Channel_UserJoined(ByVal sender As System.Object, ByVal e As IrcChannelUserEventArgs)
 
    End Sub
    Private Sub Channel_UserReNick(ByVal sender As System.Object, ByVal e As IrcUser, ByVal NewName As String)
    End Sub
    Private Sub Channel_UserLeft(ByVal sender As System.Object, ByVal e As IrcChannelUserEventArgs)
        ' The user is removed from the grid only when the event comes from the channel now in
        ' view.
        If sender.ChannelName = CurChan.ChannelName Then
            RemoveUserFromGrid(e.ChannelUser.User.NickName)
        End If
    End Sub
    Private Sub Channel_UserQuit(ByVal sender As System.Object, ByVal e As IrcUser)
        ' sender here is an IrcDotNet channel from the client's channel list, so its Name is
        ' compared with the current ChatChannel's name.
        If sender.name = CurChan.ChannelName Then
            RemoveUserFromGrid(e.NickName)
        End If

    End Sub
    Private Sub Channel_UserKicked(ByVal sender As System.Object, ByVal e As IrcChannelUserEventArgs)
        Dim jmsg As HtmlMessage
        ' Both messages go to the current view whichever channel raised the kick, and the wording
        ' differs only by whether the local user was the one removed.
        If e.ChannelUser.User.NickName = clientconn.LocalUser.NickName Then
            jmsg = FormatText("You have been kicked from the channel. Reason: " & WebUtility.HtmlEncode(e.Comment), "", ErrortxtFont, ErrorTxtColor, False)
            AddMsgtoChannel(CurChan, jmsg)
        Else
            jmsg = FormatText(WebUtility.HtmlEncode(e.ChannelUser.User.NickName) & " has been kicked from the channel. Reason: " & WebUtility.HtmlEncode(e.Comment), "", ErrortxtFont, ErrorTxtColor, False)
            AddMsgtoChannel(CurChan, jmsg)
        End If

        ' The grid is updated only when the raising ChatChannel is the current one, compared by
        ' reference.
        If sender Is CurChan Then
            RemoveUserFromGrid(e.ChannelUser.User.NickName)
        End If
    End Sub
    Private Sub Channel_UserBanned(ByVal sender As System.Object, ByVal e As IrcUser, ByVal Reason As String)
        Dim jmsg As HtmlMessage
        If e.NickName = clientconn.LocalUser.NickName Then
            jmsg = FormatText("You have been kicked from the channel. Reason: " & WebUtility.HtmlEncode(Reason), "", ErrortxtFont, ErrorTxtColor, False)
            ' The message is filed in the ChatChannel whose name matches the IrcDotNet channel's
            ' name.
            AddMsgtoChannel(GetChannel(sender.Name), jmsg)
        Else
            jmsg = FormatText(WebUtility.HtmlEncode(e.NickName) & " has been kicked from the channel. Reason: " & WebUtility.HtmlEncode(Reason), "", ErrortxtFont, ErrorTxtColor, False)
            AddMsgtoChannel(GetChannel(sender.Name), jmsg)
        End If

        ' sender is the IrcChannel that the ban is reported in.
        If sender Is CurChan.Channel Then
            RemoveUserFromGrid(e.NickName)
        End If
    End Sub
    Private Sub RemoveUserFromGrid(ByVal UserName As String)
  
    End Sub
    Private Sub Channel_MessageReceived(ByVal sender As System.Object, ByVal e As IrcMessageEventArgs)
        AddMsgtoChannel(CType(sender, ChatChannel), FormatMessage(CType(sender, ChatChannel), e.Source, e.Text))
    End Sub
    Private Sub Channel_NoticeReceived(ByVal sender As System.Object, ByVal e As IrcMessageEventArgs)
        AddMsgtoChannel(CType(sender, ChatChannel), FormatText(WebUtility.HtmlEncode(e.Text), e.Source.Name, ErrortxtFont, ErrorTxtColor, False))
    End Sub
#End Region

#Region "Chat Functions"
    ''' <summary>
    ''' Appends to both logs of the given channel but repaints only when it is the current one.
    ''' Other channels keep collecting and are shown in full on the next OpenChannel.
    ''' </summary>
    Private Sub AddMsgtoChannel(ByVal ChanneltoChange As ChatChannel, ByVal HMsg As HtmlMessage)
        ' The plain log puts a newline before each entry, while the HTML log needs none because
        ' each entry is its own div.
        ChanneltoChange.MessageLog &= vbNewLine & HMsg.msgtxt
        ChanneltoChange.FormattedMessageLog &= HMsg.formatmsgtxt
        If Not IsNothing(CurChan) Then
            If ChanneltoChange Is CurChan Then
                ' The entire HTML log is reassigned on each message, so repaint cost grows with
                ' the channel's history.
                ASChatMain.Html = ChanneltoChange.FormattedMessageLog
                ASChatMain.Refresh()
                Me.Refresh()
            Else
            End If
        End If


        ' Asks Wisej to send the pending UI changes to the browser after each message.
        Wisej.Base.ApplicationBase.Update()
    End Sub
    ''' <summary>
    ''' One formatted chat line: msgtxt is the plain text for MessageLog, formatmsgtxt the HTML
    ''' block for FormattedMessageLog, and msgfont the font it was built with.
    ''' </summary>
    Private Class HtmlMessage
        Public msgtxt As String
        Public msgfont As Drawing.Font
        Public formatmsgtxt As String

        Sub New()
            msgtxt = ""
            formatmsgtxt = ""
        End Sub


    End Class
    ''' <summary>
    ''' Text goes into the HTML as it is, so callers encode it first; only Nick is encoded here.
    ''' With ShowTime and BoldNickTime on, nick "bob" and text "hi" give the plain line "[14:05]
    ''' bob:  hi" and HTML in which the time and "bob:" are bold inside a coloured font tag. An
    ''' empty nick still leaves the ":  " separator.
    ''' </summary>
    Private Function FormatText(ByVal Text As String, ByVal Nick As String, ByVal FonttoUse As System.Drawing.Font, ByVal ColortoUse As System.Drawing.Color, ByVal IsAction As Boolean) As HtmlMessage
        Dim formattedtext As String = ""
        Dim textout As New HtmlMessage
        Dim boldtext As String = ""
        Dim ebold As String = ""
        If BoldNickTime Then
            boldtext = "<b>"
            ebold = "</b>"
        End If
        ' The font size sets the CSS point size, and the line height is fixed at 12 px whatever
        ' that size is.
        formattedtext = "<div style='font-size: " & FonttoUse.Size & "pt;line-height: 12px;vertical-align: middle; padding-right: 10px;'>"
        formattedtext &= "<font face='" & FonttoUse.Name & "'"
        formattedtext &= " color='" & ColorTranslator.ToHtml(ColortoUse) & "'"
        formattedtext &= ">"
        Dim dt As Date = Now - datediff
        If ShowTime Then
            ' The short-time format follows the current culture, and the same string goes into
            ' both the plain and HTML forms.
            textout.msgtxt &= "[" & FormatDateTime(dt, DateFormat.ShortTime) & "]  "
            formattedtext &= boldtext
            formattedtext &= "[" & FormatDateTime(dt, DateFormat.ShortTime) & "]  "
            formattedtext &= ebold
        End If
        ' An action has no colon after the nick and is italic, so Text is expected to start with
        ' its own space, as in " waves".
        If IsAction Then
            formattedtext &= "<i> "
            formattedtext &= WebUtility.HtmlEncode(Nick)
            formattedtext &= Text
            formattedtext &= "</i>"
            textout.msgtxt &= Nick & Text
            textout.msgfont = New Drawing.Font(FonttoUse, FontStyle.Italic)
        Else
            formattedtext &= boldtext
            formattedtext &= WebUtility.HtmlEncode(Nick)
            formattedtext &= ":  "
            formattedtext &= ebold
            formattedtext &= Text
            textout.msgtxt &= Nick & ":  " & Text
            textout.msgfont = FonttoUse
        End If

        formattedtext &= "</font><br></div>"
        textout.formatmsgtxt = formattedtext
        Return textout
    End Function
    ''' <summary>
    ''' Same layout as the five-argument version, but the plain log gets OText while the HTML gets
    ''' AdjText, so the caller can pass a raw and an escaped copy of one message.
    ''' </summary>
    Private Function FormatText(ByVal OText As String, ByVal AdjText As String, ByVal Nick As String, ByVal FonttoUse As System.Drawing.Font, ByVal ColortoUse As System.Drawing.Color, ByVal IsAction As Boolean) As HtmlMessage
        Dim formattedtext As String = ""
        Dim textout As New HtmlMessage
        Dim boldtext As String = ""
        Dim ebold As String = ""
        If BoldNickTime Then
            boldtext = "<b>"
            ebold = "</b>"
        End If
        formattedtext = "<div style='font-size: " & FonttoUse.Size & "pt;line-height: 12px;vertical-align: middle; padding-right: 10px;'>"
        formattedtext &= "<font face='" & FonttoUse.Name & "'"
        formattedtext &= " color='" & ColorTranslator.ToHtml(ColortoUse) & "'"
        formattedtext &= ">"
        Dim dt As Date = Now - datediff
        If ShowTime Then
            textout.msgtxt &= "[" & FormatDateTime(dt, DateFormat.ShortTime) & "]  "
            formattedtext &= boldtext
            formattedtext &= "[" & FormatDateTime(dt, DateFormat.ShortTime) & "]  "
            formattedtext &= ebold
        End If
        If IsAction Then
            formattedtext &= "<i> "
            formattedtext &= WebUtility.HtmlEncode(Nick)
            formattedtext &= AdjText
            formattedtext &= "</i>"
            textout.msgtxt &= Nick & OText
            textout.msgfont = New Drawing.Font(FonttoUse, FontStyle.Italic)
        Else
            formattedtext &= boldtext
            formattedtext &= WebUtility.HtmlEncode(Nick)
            formattedtext &= ":  "
            formattedtext &= ebold
            formattedtext &= AdjText
            textout.msgtxt &= Nick & ":  " & OText
            textout.msgfont = FonttoUse
        End If
        formattedtext &= "</font><br></div>"
        textout.formatmsgtxt = formattedtext
        Return textout
    End Function
    ''' <summary>
    ''' Picks the style for a user's message and builds both text forms. redtxt keeps the raw text
    ''' for the plain log, and fixedtext is the escaped copy for HTML.
    ''' </summary>
    Private Function FormatMessage(ByVal Channel As ChatChannel, ByVal Person As IrcDotNet.IrcUser, ByVal text As String) As HtmlMessage

        Dim fixedtext As String = ""
        Dim ColortoUse As Drawing.Color
        Dim FonttoUse As Drawing.Font
        Dim jchautor As IrcDotNet.IrcChannelUser
        Dim isact As Boolean

        Dim redtxt As String = text

        ' Only angle brackets are replaced, so any tags in the message are shown as text while
        ' other characters pass through.
        fixedtext = Regex.Replace(text, "<", "&lt;")
        fixedtext = Regex.Replace(fixedtext, ">", "&gt;")
        ' Chr(1) marks a CTCP message. For "\x01ACTION waves\x01" both markers and the word ACTION
        ' are stripped, leaving " waves". It is then shown in italics after the nick, so it reads
        ' "alice waves". Any other CTCP shows as it came, in the normal style.
        If text.IndexOf(Chr(1)) <> -1 Then
            ' Any CTCP text containing "ACTION" anywhere is treated as an action, and both copies
            ' lose the "\x01ACTION" marker and every remaining Chr(1).
            If text.IndexOf("ACTION") <> -1 Then
                fixedtext = Regex.Replace(fixedtext, "" & Chr(1) & "ACTION", "")
                fixedtext = Regex.Replace(fixedtext, "" & Chr(1), "")
                redtxt = Regex.Replace(redtxt, "" & Chr(1) & "ACTION", "")
                redtxt = Regex.Replace(redtxt, "" & Chr(1), "")
                FonttoUse = NormtxtFont
                ColortoUse = Actiontxtcolor
                isact = True
            Else
                FonttoUse = NormtxtFont
                ColortoUse = NormTxtColor
            End If
        Else
            ' A name without "#" is a query window with no IrcDotNet channel, so no rank lookup is
            ' made.
            If Channel.ChannelName.IndexOf("#") = -1 Then
                FonttoUse = NormtxtFont
                ColortoUse = NormTxtColor
            Else
                jchautor = Channel.Channel.GetChannelUser(Person)
                ' Ranks are checked in this order and the first match wins: owner (~ or q), then
                ' h, then o, then normal. A sender outside the member list has no rank.
                If IsNothing(jchautor) Then
                    FonttoUse = NormtxtFont
                    ColortoUse = NormTxtColor
                ElseIf jchautor.Modes.Contains("~"c) Or jchautor.Modes.Contains("q"c) Then
                    FonttoUse = COtxtFont
                    ColortoUse = COTxtColor
                ElseIf jchautor.Modes.Contains("h"c) Then
                    FonttoUse = HOTxtFont
                    ColortoUse = HOTxtColor
                ElseIf jchautor.Modes.Contains("o"c) Then
                    FonttoUse = OptxtFont
                    ColortoUse = OpTxtColor
                Else
                    FonttoUse = NormtxtFont
                    ColortoUse = NormTxtColor
                End If
            End If
            isact = False
        End If
        ' isact stays False, its default, for a CTCP that is not an action, so that message is
        ' shown in the non-action layout.
        Return FormatText(redtxt, fixedtext, Person.NickName, FonttoUse, ColortoUse, isact)
    End Function

    ''' <summary>
    ''' Returns a value from MinNumber up to but not including MaxNumber. When both are equal, that
    ''' value is returned.
    ''' </summary>
    Function RandomNumber(ByVal MaxNumber As Integer, Optional ByVal MinNumber As Integer = 0) As Integer
        'This gets Random Generator
        Dim ranMachine As New Random(DateTime.Now.Millisecond)
        Dim tempint As Integer

        'This swaps max and min in case they were passed the wrong way round.
        If MinNumber > MaxNumber Then
            tempint = MinNumber
            MinNumber = MaxNumber
            MaxNumber = tempint
        End If

        'This is what runs the Random
        Return ranMachine.Next(MinNumber, MaxNumber)
    End Function
#End Region

End Class
