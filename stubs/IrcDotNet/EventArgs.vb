' Stand-in for IrcDotNet, which the package registry here does not serve: the data that its
' events carry.

Public Class IrcErrorEventArgs
    Inherits EventArgs

    Public Property [Error] As Exception
End Class

Public Class IrcErrorMessageEventArgs
    Inherits EventArgs

    Public Property Message As String
End Class

Public Class IrcProtocolErrorEventArgs
    Inherits EventArgs

    Public Property Code As Integer
    Public Property Message As String
End Class

Public Class IrcRawMessageEventArgs
    Inherits EventArgs

    Public Property Message As IrcClient.IrcMessage
End Class

Public Class IrcChannelEventArgs
    Inherits EventArgs

    Public Property Channel As IrcChannel
End Class

Public Class IrcChannelUserEventArgs
    Inherits EventArgs

    Public Property ChannelUser As IrcChannelUser
    Public Property Comment As String
End Class

Public Class IrcMessageEventArgs
    Inherits EventArgs

    Public Property Source As IIrcMessageSource
    Public Property Text As String
End Class

Namespace Ctcp
    ''' <summary>
    ''' Empty in this stub; IrcDotNet's CtcpClient wraps an IrcClient and handles CTCP requests and
    ''' replies.
    ''' </summary>
    Public Class CtcpClient
    End Class
End Namespace
