' Stand-in for IrcDotNet, which the package registry here does not serve: the users and servers
' that messages come from.

Public Interface IIrcMessageSource
    ReadOnly Property Name As String
End Interface

Public Class IrcServer
    Implements IIrcMessageSource

    Public Property Name As String Implements IIrcMessageSource.Name
End Class

''' <summary>
''' A client keeps one IrcUser per nick, so the same object stands for the same person everywhere.
''' </summary>
Public Class IrcUser
    Implements IIrcMessageSource

    Public Property NickName As String
    Public Property UserName As String
    Public Property Client As IrcClient

    Public ReadOnly Property Name As String Implements IIrcMessageSource.Name
        Get
            Return NickName
        End Get
    End Property
End Class

Public Class IrcLocalUser
    Inherits IrcUser

    Public Event JoinedChannel As EventHandler(Of IrcChannelEventArgs)
    Public Event LeftChannel As EventHandler(Of IrcChannelEventArgs)
    Public Event MessageReceived As EventHandler(Of IrcMessageEventArgs)
    Public Event NoticeReceived As EventHandler(Of IrcMessageEventArgs)
    Public Event ModesChanged As EventHandler(Of EventArgs)
    Public Event NickNameChanged As EventHandler(Of EventArgs)
    Public Event IsAwayChanged As EventHandler(Of EventArgs)
    Public Event MessageSent As EventHandler(Of IrcMessageEventArgs)
    Public Event NoticeSent As EventHandler(Of IrcMessageEventArgs)

    ''' <summary>
    ''' Raises the local user's own JOIN and PART, its being kicked, and messages to its nick.
    ''' </summary>
    Friend Sub Handle(msg As IrcClient.IrcMessage, channel As IrcChannel)
        Dim p() As String = msg.Parameters
        Select Case msg.Command
            Case "JOIN"
                If msg.Source Is Me Then RaiseEvent JoinedChannel(Me, New IrcChannelEventArgs With {.Channel = channel})
            Case "PART", "KICK"
                If If(msg.Command = "PART", msg.Source, Client.GetUser(p(1))) Is Me Then
                    Client.Channels.Remove(channel)
                    RaiseEvent LeftChannel(Me, New IrcChannelEventArgs With {.Channel = channel})
                End If
            Case "PRIVMSG", "NOTICE"
                If String.Equals(p(0), NickName, StringComparison.OrdinalIgnoreCase) Then
                    Dim e As New IrcMessageEventArgs With {.Source = msg.Source, .Text = p(1)}
                    If msg.Command = "PRIVMSG" Then RaiseEvent MessageReceived(Me, e) Else RaiseEvent NoticeReceived(Me, e)
                End If
        End Select
    End Sub
End Class
