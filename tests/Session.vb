''' <summary>
''' One run of the program against a scripted IRC server on this machine: the server listens on
''' the port that App.config names, records the lines that the client sends and sends the lines
''' that a test gives. Program.Main opens the window, as the host does.
''' </summary>
Public Class Session
    Implements IDisposable

    Public Const Nick As String = "Welromex2242"
    Private ReadOnly listener As TcpListener
    Private peer As TcpClient
    Private ReadOnly lines As New List(Of String)
    Private ReadOnly panel As Wisej.Web.HtmlPanel
    Public ReadOnly Window As ChatWindow

    Public Sub New(Optional listen As Boolean = True)
        If listen Then
            listener = New TcpListener(IPAddress.Loopback, CInt(ConfigurationManager.AppSettings("port")))
            listener.Start()
            listener.BeginAcceptTcpClient(AddressOf Accepted, Nothing)
        End If
        Program.Main()
        Window = Application.OpenForms(Application.OpenForms.Count - 1)
        panel = Window.Controls.OfType(Of Wisej.Web.HtmlPanel)().Single()
    End Sub

    Private Sub Accepted(result As IAsyncResult)
        Try
            peer = listener.EndAcceptTcpClient(result)
            Dim reader As New StreamReader(peer.GetStream())
            Dim line As String
            Do
                line = reader.ReadLine()
                SyncLock lines
                    lines.Add(line)
                End SyncLock
            Loop Until line Is Nothing
        Catch ex As Exception
            ' The test closed the connection.
        End Try
    End Sub

    Public ReadOnly Property Html As String
        Get
            Return panel.Html
        End Get
    End Property

    Public ReadOnly Property Labels As String()
        Get
            Return Window.Controls.OfType(Of Wisej.Web.Label)().Select(Function(l) l.Text).ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Received(Nothing) tells that the client has closed the connection.
    ''' </summary>
    Public Function Received(line As String) As Boolean
        SyncLock lines
            Return lines.Contains(line)
        End SyncLock
    End Function

    ''' <summary>
    ''' Pumps the window's messages, where the client's events arrive, until the condition holds.
    ''' </summary>
    Public Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim deadline As Date = Now.AddSeconds(10)
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException("Waited in vain for " & what & " in: " & Html)
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
    End Sub

    Public Sub WaitForHtml(text As String)
        WaitFor(Function() Html.Contains(text), text)
    End Sub

    Public Sub WaitForLine(line As String)
        WaitFor(Function() Received(line), "the client to send " & line)
    End Sub

    Public Sub Send(ParamArray script() As String)
        For Each line As String In script
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(line & vbCrLf)
            peer.GetStream().Write(bytes, 0, bytes.Length)
        Next
    End Sub

    ''' <summary>
    ''' Answers the registration and the JOIN of the configured channel, whose members are the
    ''' local user, owner (~), half (%), op (@) and plain.
    ''' </summary>
    Public Sub Register()
        WaitForLine("USER " & Nick & " 0 * :ChatasaurUser")
        Send(":irc.test 001 " & Nick & " :Welcome")
        WaitForLine("JOIN #test")
        Send(":" & Nick & "!u@h JOIN #test", ":irc.test 353 " & Nick & " = #test :" & Nick & " ~owner %half @op plain", ":irc.test 366 " & Nick & " #test :End of NAMES list")
        WaitForHtml("Joined channel #test")
    End Sub

    ''' <summary>
    ''' Shows a label's channel the way a click does.
    ''' </summary>
    Public Sub Click(label As String)
        Dim target As Wisej.Web.Label = Window.Controls.OfType(Of Wisej.Web.Label)().Single(Function(l) l.Text = label)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Ends the connection first and lets the window take its last event, Disconnected, or
    ''' ConnectFailed where nothing listens, so that no event of this session reaches the next one.
    ''' A closed window has already ended its client.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        peer?.Close()
        listener?.Stop()
        If Not Window.IsDisposed Then WaitForHtml(If(listener Is Nothing, "Connection to server was unsucessful.", "You have been disconnected from the server."))
        Window.Dispose()
    End Sub

    ''' <summary>
    ''' Runs a test on one thread for the whole run, as the host runs the program on its main
    ''' thread: the Windows Forms synchronization context posts the client's events to the thread
    ''' that first created a control.
    ''' </summary>
    Public Shared Sub Run(test As Action(Of Session), Optional listen As Boolean = True)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim
            work.Add(Sub()
                         Try
                             Using session As New Session(listen)
                                 test(session)
                             End Using
                         Catch ex As Exception
                             failure = ex
                         End Try
                         done.Set()
                     End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Shared ReadOnly work As BlockingCollection(Of Action) = StartWorker()

    Private Shared Function StartWorker() As BlockingCollection(Of Action)
        Dim queue As New BlockingCollection(Of Action)
        Dim worker As New Thread(Sub()
                                     For Each job As Action In queue.GetConsumingEnumerable()
                                         job()
                                     Next
                                 End Sub)
        worker.IsBackground = True
        worker.Start()
        Return queue
    End Function
End Class
