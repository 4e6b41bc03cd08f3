<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChatWindow
    Inherits Wisej.Web.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.JavaScript1 = New Wisej.Web.JavaScript(Me.components)
        Me.ASChatMain = New Wisej.Web.HtmlPanel()
        Me.SuspendLayout()
        '
        'ASChatMain
        '
        Me.ASChatMain.Location = New System.Drawing.Point(15, 20)
        Me.ASChatMain.Name = "ASChatMain"
        Me.ASChatMain.Size = New System.Drawing.Size(374, 306)
        Me.ASChatMain.TabIndex = 0
        '
        'ChatWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 17.0!)
        Me.AutoScaleMode = Wisej.Web.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(412, 379)
        Me.Controls.Add(Me.ASChatMain)
        Me.Name = "ChatWindow"
        Me.Text = "Chat Window"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents JavaScript1 As Wisej.Web.JavaScript
    Friend WithEvents ASChatMain As Wisej.Web.HtmlPanel
End Class
