' Stand-in for the Wisej framework, which the package registry here does not serve. It holds only
' what this project uses, over System.Windows.Forms, so the forms run as desktop windows.

Namespace Web
    Public Enum AutoScaleMode
        None
        Font
        Dpi
        Inherit
    End Enum

    Public Class FormClosingEventArgs
        Inherits EventArgs
    End Class

    Public Class Form
        Inherits System.Windows.Forms.Form

        Public Shadows Event FormClosing As EventHandler(Of FormClosingEventArgs)

        Protected Overrides Sub OnFormClosing(e As System.Windows.Forms.FormClosingEventArgs)
            RaiseEvent FormClosing(Me, New FormClosingEventArgs)
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    Public Class Label
        Inherits System.Windows.Forms.Label
    End Class

    ''' <summary>
    ''' Stands in for a renderer: Html is kept exactly as set, and shown as plain text, with each
    ''' &lt;br&gt; a line break, other tags dropped and entities decoded.
    ''' </summary>
    Public Class HtmlPanel
        Inherits System.Windows.Forms.TextBox

        Private htmltext As String = ""

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        End Sub

        Public Property Html As String
            Get
                Return htmltext
            End Get
            Set(value As String)
                htmltext = value
                Dim plain As String = Regex.Replace(value, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
                Text = WebUtility.HtmlDecode(Regex.Replace(plain, "<[^>]*>", ""))
            End Set
        End Property
    End Class

    Public Class JavaScript
        Inherits System.ComponentModel.Component

        Public Sub New(container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub
    End Class
End Namespace

Namespace Base
    Public Class ApplicationBase
        ''' <summary>
        ''' Wisej pushes changes made outside a browser request to the browser here; a desktop
        ''' window repaints itself, so there is nothing to push.
        ''' </summary>
        Public Shared Sub Update()
        End Sub

        Public Shared Sub StartTask(action As Action)
            Task.Run(action)
        End Sub
    End Class
End Namespace
