' Wraps one IrcDotNet channel so the rest of the program can listen to a single object per chat
' channel. Assigning the Channel property subscribes private handlers to eight events of the
' underlying IrcChannel. Each handler re-raises a matching public event with this ChatChannel as
' sender and passes the original event args through unchanged. The topic handler also copies the
' channel's current topic into the local field before raising, so listeners see an up-to-date
' ChannelTopic. Before a ChatChannel is discarded, call RemoveHandlers or set Channel to Nothing
' so the IrcChannel's event lists stop referencing it.
Imports IrcDotNet

Public Class ChatChannel
    Private thisname As String = ""
    Private thistopic As String = ""
    ''' <summary>
    ''' Both logs change only through their property setters, so callers own and maintain their
    ''' contents.
    ''' </summary>
    Private msglog As String = ""
    Private formattedmsglog As String = ""
    Private ircchannel As IrcChannel = Nothing
    ''' <summary>
    ''' Stored for callers only; no code in this class reads or changes it.
    ''' </summary>
    Private height As Double = 0.0

    Public Property ChannelName As String
        Get
            Return thisname
        End Get
        Set(value As String)
            thisname = value
        End Set
    End Property
    Public Property ChannelTopic As String
        Get
            Return thistopic
        End Get
        Set(value As String)
            thistopic = value
        End Set
    End Property
    Public Property MessageLog As String
        Get
            Return msglog
        End Get
        Set(value As String)
            msglog = value
        End Set
    End Property
    Public Property FormattedMessageLog As String
        Get
            Return formattedmsglog
        End Get
        Set(value As String)
            formattedmsglog = value
        End Set
    End Property
    Public Property Channel As IrcChannel
        Get
            Return ircchannel
        End Get
        Set(value As IrcChannel)
            If Not IsNothing(ircchannel) Then
                RemoveHandler ircchannel.UsersListReceived, AddressOf ircClient1_Channel_UsersListReceived
                RemoveHandler ircchannel.ModesChanged, AddressOf ircClient1_Channel_ModesChanged
                RemoveHandler ircchannel.TopicChanged, AddressOf ircClient1_Channel_TopicChanged
                RemoveHandler ircchannel.UserJoined, AddressOf ircClient1_Channel_UserJoined
                RemoveHandler ircchannel.UserLeft, AddressOf ircClient1_Channel_UserLeft
                RemoveHandler ircchannel.UserKicked, AddressOf ircClient1_Channel_UserKicked
                RemoveHandler ircchannel.MessageReceived, AddressOf ClientChannel_MessageReceived
                RemoveHandler ircchannel.NoticeReceived, AddressOf ircClient1_Channel_NoticeReceived
            End If
            ircchannel = value
            If Not IsNothing(ircchannel) Then
                AddHandler ircchannel.UsersListReceived, AddressOf ircClient1_Channel_UsersListReceived
                AddHandler ircchannel.ModesChanged, AddressOf ircClient1_Channel_ModesChanged
                AddHandler ircchannel.TopicChanged, AddressOf ircClient1_Channel_TopicChanged
                AddHandler ircchannel.UserJoined, AddressOf ircClient1_Channel_UserJoined
                AddHandler ircchannel.UserLeft, AddressOf ircClient1_Channel_UserLeft
                AddHandler ircchannel.UserKicked, AddressOf ircClient1_Channel_UserKicked
                AddHandler ircchannel.MessageReceived, AddressOf ClientChannel_MessageReceived
                AddHandler ircchannel.NoticeReceived, AddressOf ircClient1_Channel_NoticeReceived
            End If
        End Set
    End Property
    Public Property ChannelHeight As Double
        Get
            Return height
        End Get
        Set(value As Double)
            height = value
        End Set
    End Property

    Public Event ChannelUserListReceived As ChannelUserListReceivedEventHandler
    Public Event ChannelModesChanged As ChannelModesChangedEventHandler
    Public Event ChannelTopicChanged As ChannelTopicChangedEventHandler
    Public Event ChannelUserJoined As ChannelUserJoinedEventHandler
    Public Event ChannelUserLeft As ChannelUserLeftEventHandler
    Public Event ChannelUserKicked As ChannelUserKickedEventHandler
    Public Event ChannelMessageReceived As ChannelMessageReceivedEventHandler
    Public Event ChannelNoticeReceived As ChannelNoticeReceivedEventHandler

    Private Sub ircClient1_Channel_UsersListReceived(sender As Object, e As EventArgs)
        RaiseEvent ChannelUserListReceived(Me, e)
    End Sub

    Private Sub ircClient1_Channel_ModesChanged(sender As Object, e As EventArgs)
        RaiseEvent ChannelModesChanged(Me, e)
    End Sub

    Private Sub ircClient1_Channel_TopicChanged(sender As Object, e As EventArgs)
        ' The plain EventArgs carries no topic, so the new value is read from the channel itself.
        ' It is stored before the event is raised, so handlers that read ChannelTopic get the new
        ' topic.
        thistopic = ircchannel.Topic
        RaiseEvent ChannelTopicChanged(Me, e)
    End Sub

    ''' <summary>
    ''' The joined, left and kicked handlers pass IrcChannelUserEventArgs through, so listeners can
    ''' tell which user was affected.
    ''' </summary>
    Private Sub ircClient1_Channel_UserJoined(sender As Object, e As IrcChannelUserEventArgs)
        RaiseEvent ChannelUserJoined(Me, e)
    End Sub

    Private Sub ircClient1_Channel_UserLeft(sender As Object, e As IrcChannelUserEventArgs)
        RaiseEvent ChannelUserLeft(Me, e)
    End Sub

    Private Sub ircClient1_Channel_UserKicked(sender As Object, e As IrcChannelUserEventArgs)
        RaiseEvent ChannelUserKicked(Me, e)
    End Sub

    ''' <summary>
    ''' Message and notice events both forward the library's IrcMessageEventArgs unchanged, and only
    ''' the sender is replaced with this object.
    ''' </summary>
    Private Sub ClientChannel_MessageReceived(sender As Object, e As IrcMessageEventArgs)
        RaiseEvent ChannelMessageReceived(Me, e)
    End Sub

    Private Sub ircClient1_Channel_NoticeReceived(sender As Object, e As IrcMessageEventArgs)
        RaiseEvent ChannelNoticeReceived(Me, e)
    End Sub

    ''' <summary>
    ''' Detaches the same eight handlers as the Channel setter but keeps the field set, so Channel
    ''' still returns the old channel afterwards. Reassigning that channel subscribes again. A
    ''' second call is a no-op, because removing a delegate that is not attached does nothing.
    ''' </summary>
    Public Sub RemoveHandlers()
        If Not IsNothing(ircchannel) Then
            RemoveHandler ircchannel.UsersListReceived, AddressOf ircClient1_Channel_UsersListReceived
            RemoveHandler ircchannel.ModesChanged, AddressOf ircClient1_Channel_ModesChanged
            RemoveHandler ircchannel.TopicChanged, AddressOf ircClient1_Channel_TopicChanged
            RemoveHandler ircchannel.UserJoined, AddressOf ircClient1_Channel_UserJoined
            RemoveHandler ircchannel.UserLeft, AddressOf ircClient1_Channel_UserLeft
            RemoveHandler ircchannel.UserKicked, AddressOf ircClient1_Channel_UserKicked
            RemoveHandler ircchannel.MessageReceived, AddressOf ClientChannel_MessageReceived
            RemoveHandler ircchannel.NoticeReceived, AddressOf ircClient1_Channel_NoticeReceived
        End If
    End Sub

    ''' <summary>
    ''' These delegate signatures use the same args types as the IrcDotNet events they mirror, so
    ''' the forwarding handlers need no conversion.
    ''' </summary>
    Public Delegate Sub ChannelTopicChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub ChannelModesChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub ChannelUserListReceivedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub ChannelUserKickedEventHandler(ByVal sender As Object, ByVal e As IrcChannelUserEventArgs)
    Public Delegate Sub ChannelUserJoinedEventHandler(ByVal sender As Object, ByVal e As IrcChannelUserEventArgs)
    Public Delegate Sub ChannelUserLeftEventHandler(ByVal sender As Object, ByVal e As IrcChannelUserEventArgs)

    Public Delegate Sub ChannelMessageReceivedEventHandler(ByVal sender As Object, ByVal e As IrcMessageEventArgs)
    Public Delegate Sub ChannelNoticeReceivedEventHandler(ByVal sender As Object, ByVal e As IrcMessageEventArgs)
End Class
