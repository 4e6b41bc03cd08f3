' Stand-in for IrcDotNet, which the package registry here does not serve: a channel that the local
' user is in, with its members and their ranks.

Public Class IrcChannel
    ''' <summary>
    ''' The NAMES prefixes for owner, admin, op, half-op and voice, and the mode letter of each.
    ''' </summary>
    Private Const RankPrefixes As String = "~&@%+"
    ''' <summary>
    ''' These five ranks are fixed in this stub; IrcDotNet takes the rank prefixes and their mode
    ''' letters from the PREFIX token of the server's ISUPPORT reply, with @ and + as the default.
    ''' </summary>
    Private Const RankModes As String = "qaohv"

    Private users As New Dictionary(Of IrcUser, IrcChannelUser)
    Friend Client As IrcClient

    Public Event UsersListReceived As EventHandler(Of EventArgs)
    Public Event ModesChanged As EventHandler(Of EventArgs)
    Public Event TopicChanged As EventHandler(Of EventArgs)
    Public Event UserJoined As EventHandler(Of IrcChannelUserEventArgs)
    Public Event UserLeft As EventHandler(Of IrcChannelUserEventArgs)
    Public Event UserKicked As EventHandler(Of IrcChannelUserEventArgs)
    Public Event MessageReceived As EventHandler(Of IrcMessageEventArgs)
    Public Event NoticeReceived As EventHandler(Of IrcMessageEventArgs)

    Public Property Name As String
    Public Property Topic As String

    Public Function GetChannelUser(user As IrcUser) As IrcChannelUser
        Dim member As IrcChannelUser = Nothing
        users.TryGetValue(user, member)
        Return member
    End Function

    Public Sub Leave()
        Client.SendRawMessage("PART " & Name)
    End Sub

    Friend Sub Handle(msg As IrcClient.IrcMessage, user As IrcUser)
        Dim p() As String = msg.Parameters
        Select Case msg.Command
            Case "JOIN"
                users(user) = New IrcChannelUser With {.User = user}
                If user IsNot Client.LocalUser Then RaiseEvent UserJoined(Me, New IrcChannelUserEventArgs With {.ChannelUser = users(user)})
            Case "PART"
                If user IsNot Client.LocalUser Then RaiseEvent UserLeft(Me, New IrcChannelUserEventArgs With {.ChannelUser = GetChannelUser(user), .Comment = p(1)})
                users.Remove(user)
            Case "KICK"
                Dim kicked As IrcUser = Client.GetUser(p(1))
                RaiseEvent UserKicked(Me, New IrcChannelUserEventArgs With {.ChannelUser = GetChannelUser(kicked), .Comment = p(2)})
                users.Remove(kicked)
            Case "TOPIC", "332"
                Topic = p(If(msg.Command = "TOPIC", 1, 2))
                RaiseEvent TopicChanged(Me, EventArgs.Empty)
            Case "353"
                For Each name As String In p(3).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim nick As String = name.TrimStart(RankPrefixes.ToCharArray())
                    Dim member As New IrcChannelUser With {.User = Client.GetUser(nick)}
                    For Each prefix As Char In name.Substring(0, name.Length - nick.Length)
                        member.Modes.Add(RankModes(RankPrefixes.IndexOf(prefix)))
                    Next
                    users(member.User) = member
                Next
            Case "366"
                RaiseEvent UsersListReceived(Me, EventArgs.Empty)
            Case "MODE"
                ' Rank letters take a nick; b, e, I and k take an argument, and l does when set.
                Dim adding As Boolean = True
                Dim arg As Integer = 2
                For Each letter As Char In p(1)
                    If letter = "+"c OrElse letter = "-"c Then
                        adding = letter = "+"c
                    ElseIf RankModes.Contains(letter) Then
                        Dim member As IrcChannelUser = GetChannelUser(Client.GetUser(p(arg)))
                        If adding Then member.Modes.Add(letter) Else member.Modes.Remove(letter)
                        arg += 1
                    ElseIf "beIk".Contains(letter) OrElse (adding AndAlso letter = "l"c) Then
                        arg += 1
                    End If
                Next
                RaiseEvent ModesChanged(Me, EventArgs.Empty)
            Case "PRIVMSG"
                RaiseEvent MessageReceived(Me, New IrcMessageEventArgs With {.Source = msg.Source, .Text = p(1)})
            Case "NOTICE"
                RaiseEvent NoticeReceived(Me, New IrcMessageEventArgs With {.Source = msg.Source, .Text = p(1)})
        End Select
    End Sub
End Class

Public Class IrcChannelUser
    Public Property User As IrcUser
    Public ReadOnly Property Modes As New HashSet(Of Char)
End Class
