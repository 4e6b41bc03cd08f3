''' <summary>
''' The Wisej startup: the host calls Main, which opens the chat form.
''' </summary>
Public Module Program
    Public Sub Main()
        Dim window As New ChatWindow
        window.Show()
    End Sub
End Module
