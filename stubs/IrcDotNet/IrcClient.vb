' Stand-in for IrcDotNet, which the package registry here does not serve: a small IRC client over
' TCP, written from this project's callers, with only the members that they use.

''' <summary>
''' Connects in the background, registers, answers PING and turns each line from the server into
''' events, raised through the SynchronizationContext that was current when Connect was called.
''' </summary>
Public Class IrcClient
    Implements IDisposable

    Public Class IrcMessage
        Public Source As IIrcMessageSource
        Public Command As String
        ''' <summary>
        ''' IRC allows 15 parameters; the slots past the last one given hold Nothing.
        ''' </summary>
        Public Parameters(14) As String
    End Class

    Private tcp As New TcpClient
    Private disposed As Boolean
    Private writer As StreamWriter
    Private context As SynchronizationContext
    Private registration As IrcUserRegistrationInfo
    Private users As New Dictionary(Of String, IrcUser)(StringComparer.OrdinalIgnoreCase)

    Public Event Connected As EventHandler(Of EventArgs)
    Public Event ConnectFailed As EventHandler(Of IrcErrorEventArgs)
    Public Event Registered As EventHandler(Of EventArgs)
    Public Event Disconnected As EventHandler(Of EventArgs)
    Public Event [Error] As EventHandler(Of IrcErrorEventArgs)
    Public Event ProtocolError As EventHandler(Of IrcProtocolErrorEventArgs)
    Public Event ErrorMessageReceived As EventHandler(Of IrcErrorMessageEventArgs)
    Public Event RawMessageReceived As EventHandler(Of IrcRawMessageEventArgs)

    ''' <summary>
    ''' This stub's collection is a plain List that any caller can change, unlike IrcDotNet, where
    ''' the channel collection is read-only and only the client adds or removes channels.
    ''' </summary>
    Public ReadOnly Property Channels As New IrcChannelCollection With {.Client = Me}
    Public ReadOnly Property LocalUser As IrcLocalUser
    Public ReadOnly Property IsRegistered As Boolean

    ''' <summary>
    ''' This stub ignores useSsl and always uses plain TCP, unlike IrcDotNet's StandardIrcClient,
    ''' which wraps the stream in SSL when useSsl is True.
    ''' </summary>
    Public Sub Connect(hostName As String, port As Integer, useSsl As Boolean, registrationInfo As IrcUserRegistrationInfo)
        registration = registrationInfo
        context = SynchronizationContext.Current
        Dim reading As New Thread(Sub() Run(hostName, port))
        reading.IsBackground = True
        reading.Start()
    End Sub

    ''' <summary>
    ''' Closes the connection; the client raises no event after this.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        disposed = True
        tcp.Close()
    End Sub

    Friend Sub SendRawMessage(line As String)
        SyncLock Me
            writer.WriteLine(line)
        End SyncLock
    End Sub

    Friend Function GetUser(nickName As String) As IrcUser
        If Not users.ContainsKey(nickName) Then users(nickName) = New IrcUser With {.NickName = nickName, .Client = Me}
        Return users(nickName)
    End Function

    Private Sub Run(hostName As String, port As Integer)
        Try
            tcp.Connect(hostName, port)
        Catch ex As Exception
            Post(Sub() RaiseEvent ConnectFailed(Me, New IrcErrorEventArgs With {.Error = ex}))
            Return
        End Try
        writer = New StreamWriter(tcp.GetStream(), New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbCrLf}
        Post(Sub() RaiseEvent Connected(Me, EventArgs.Empty))
        If Not String.IsNullOrEmpty(registration.Password) Then SendRawMessage("PASS " & registration.Password)
        SendRawMessage("NICK " & registration.NickName)
        SendRawMessage("USER " & registration.UserName & " 0 * :" & registration.RealName)
        Try
            Dim reader As New StreamReader(tcp.GetStream(), Encoding.UTF8)
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Post(Sub() Handle(line))
            Loop
        Catch ex As Exception
            Post(Sub() RaiseEvent [Error](Me, New IrcErrorEventArgs With {.Error = ex}))
        End Try
        Post(Sub() RaiseEvent Disconnected(Me, EventArgs.Empty))
    End Sub

    Private Sub Post(action As Action)
        If context Is Nothing Then
            If Not disposed Then action()
        Else
            context.Post(Sub(state) If Not disposed Then action(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Parses "[:prefix] command params [:trailing]", raises RawMessageReceived, then the events
    ''' that the command stands for. An exception in any of it raises Error.
    ''' </summary>
    Private Sub Handle(line As String)
        Try
            Dim msg As New IrcMessage
            Dim rest As String = line
            If rest.StartsWith(":") Then
                Dim prefix As String = rest.Substring(1, rest.IndexOf(" "c) - 1)
                rest = rest.Substring(prefix.Length + 2)
                If prefix.Contains(".") AndAlso Not prefix.Contains("!") Then
                    msg.Source = New IrcServer With {.Name = prefix}
                Else
                    msg.Source = GetUser(prefix.Split("!"c, "@"c)(0))
                End If
            End If
            Dim trailing As Integer = rest.IndexOf(" :")
            Dim words As New List(Of String)(rest.Substring(0, If(trailing < 0, rest.Length, trailing)).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            If trailing >= 0 Then words.Add(rest.Substring(trailing + 2))
            msg.Command = words(0).ToUpperInvariant()
            words.CopyTo(1, msg.Parameters, 0, words.Count - 1)
            RaiseEvent RawMessageReceived(Me, New IrcRawMessageEventArgs With {.Message = msg})
            Dispatch(msg)
        Catch ex As Exception
            RaiseEvent [Error](Me, New IrcErrorEventArgs With {.Error = ex})
        End Try
    End Sub

    Private Sub Dispatch(msg As IrcMessage)
        Dim p() As String = msg.Parameters
        Dim user As IrcUser = TryCast(msg.Source, IrcUser)
        Dim target As String = p(0)
        Dim code As Integer
        Select Case msg.Command
            Case "PING"
                SendRawMessage("PONG :" & p(0))
            Case "001"
                _LocalUser = New IrcLocalUser With {.NickName = p(0), .UserName = registration.UserName, .Client = Me}
                users(p(0)) = LocalUser
                _IsRegistered = True
                RaiseEvent Registered(Me, EventArgs.Empty)
            Case "ERROR"
                RaiseEvent ErrorMessageReceived(Me, New IrcErrorMessageEventArgs With {.Message = p(0)})
            Case "NICK"
                users.Remove(user.NickName)
                user.NickName = p(0)
                users(p(0)) = user
            Case "JOIN"
                If user Is LocalUser Then Channels.Add(New IrcChannel With {.Name = p(0), .Client = Me})
            Case "332", "366"
                target = p(1)
            Case "353"
                target = p(2)
            Case Else
                If Integer.TryParse(msg.Command, code) AndAlso code >= 400 AndAlso code < 600 Then
                    RaiseEvent ProtocolError(Me, New IrcProtocolErrorEventArgs With {.Code = code, .Message = p.Last(Function(text) text IsNot Nothing)})
                End If
        End Select
        Dim channel As IrcChannel = Channels.Find(Function(c) String.Equals(c.Name, target, StringComparison.OrdinalIgnoreCase))
        If channel IsNot Nothing Then channel.Handle(msg, user)
        If LocalUser IsNot Nothing Then LocalUser.Handle(msg, channel)
    End Sub
End Class

''' <summary>
''' Empty in this stub, because IrcClient here holds the connection itself; in IrcDotNet, IrcClient
''' is abstract and StandardIrcClient supplies the TCP connection.
''' </summary>
Public Class StandardIrcClient
    Inherits IrcClient
End Class

''' <summary>
''' The channels that the local user is in.
''' </summary>
Public Class IrcChannelCollection
    Inherits List(Of IrcChannel)

    Friend Client As IrcClient

    Public Sub Join(channelName As String)
        Client.SendRawMessage("JOIN " & channelName)
    End Sub
End Class

Public Class IrcUserRegistrationInfo
    Public Property NickName As String
    Public Property UserName As String
    Public Property RealName As String
    Public Property Password As String
End Class
