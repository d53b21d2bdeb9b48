<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtLink As System.Windows.Forms.TextBox
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents btnOpenCopy As System.Windows.Forms.Button
    Friend WithEvents chkKeep As System.Windows.Forms.CheckBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtLink = New System.Windows.Forms.TextBox()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.btnOpenCopy = New System.Windows.Forms.Button()
        Me.chkKeep = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'txtLink
        '
        Me.txtLink.Location = New System.Drawing.Point(12, 12)
        Me.txtLink.Name = "txtLink"
        Me.txtLink.ReadOnly = True
        Me.txtLink.Size = New System.Drawing.Size(360, 20)
        Me.txtLink.TabIndex = 0
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(12, 44)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(112, 23)
        Me.btnOpen.TabIndex = 1
        Me.btnOpen.Text = "Open"
        '
        'btnCopy
        '
        Me.btnCopy.Location = New System.Drawing.Point(136, 44)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(112, 23)
        Me.btnCopy.TabIndex = 2
        Me.btnCopy.Text = "Copy"
        '
        'btnOpenCopy
        '
        Me.btnOpenCopy.Location = New System.Drawing.Point(260, 44)
        Me.btnOpenCopy.Name = "btnOpenCopy"
        Me.btnOpenCopy.Size = New System.Drawing.Size(112, 23)
        Me.btnOpenCopy.TabIndex = 3
        Me.btnOpenCopy.Text = "Open and Copy"
        '
        'chkKeep
        '
        Me.chkKeep.Location = New System.Drawing.Point(12, 76)
        Me.chkKeep.Name = "chkKeep"
        Me.chkKeep.Size = New System.Drawing.Size(360, 20)
        Me.chkKeep.TabIndex = 4
        Me.chkKeep.Text = "Always do this and don't ask again"
        '
        'Form2
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(384, 106)
        Me.Controls.Add(Me.txtLink)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.btnCopy)
        Me.Controls.Add(Me.btnOpenCopy)
        Me.Controls.Add(Me.chkKeep)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Your image is online"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
