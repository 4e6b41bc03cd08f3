<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Window1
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

    'Required by the Wisej Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Wisej Designer
    'It can be modified using the Wisej Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.JavaScript1 = New Wisej.Web.JavaScript(Me.components)
        Me.ASChatMain = New Wisej.Web.HtmlPanel()
        Me.Label1 = New Wisej.Web.Label()
        Me.SuspendLayout()
        '
        'ASChatMain
        '
        Me.ASChatMain.Location = New System.Drawing.Point(36, 46)
        Me.ASChatMain.Name = "ASChatMain"
        Me.ASChatMain.Size = New System.Drawing.Size(309, 306)
        Me.ASChatMain.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = False
        Me.Label1.Location = New System.Drawing.Point(351, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(259, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Label1"
        '
        'Window1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = Wisej.Web.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(613, 432)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ASChatMain)
        Me.Name = "Window1"
        Me.Text = "Window1"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents JavaScript1 As Wisej.Web.JavaScript
    Friend WithEvents ASChatMain As Wisej.Web.HtmlPanel
    Friend WithEvents Label1 As Wisej.Web.Label
End Class
