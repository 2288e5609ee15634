<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmpwd
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblogin As System.Windows.Forms.Label
    Friend WithEvents txtlogin As System.Windows.Forms.TextBox
    Friend WithEvents txtpwd As System.Windows.Forms.TextBox
    Friend WithEvents lbpwd As System.Windows.Forms.Label
    Friend WithEvents ckrmind As System.Windows.Forms.CheckBox
    Friend WithEvents grpauthenticate As System.Windows.Forms.GroupBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.txtlogin = New System.Windows.Forms.TextBox
        Me.txtpwd = New System.Windows.Forms.TextBox
        Me.lblogin = New System.Windows.Forms.Label
        Me.lbpwd = New System.Windows.Forms.Label
        Me.ckrmind = New System.Windows.Forms.CheckBox
        Me.grpauthenticate = New System.Windows.Forms.GroupBox
        Me.grpauthenticate.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(144, 128)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(73, 25)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "1031=OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(224, 128)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(73, 25)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "1010=Cancel"
        '
        'txtlogin
        '
        Me.txtlogin.Location = New System.Drawing.Point(136, 24)
        Me.txtlogin.Name = "txtlogin"
        Me.txtlogin.Size = New System.Drawing.Size(144, 20)
        Me.txtlogin.TabIndex = 0
        Me.txtlogin.Text = ""
        '
        'txtpwd
        '
        Me.txtpwd.Location = New System.Drawing.Point(136, 56)
        Me.txtpwd.Name = "txtpwd"
        Me.txtpwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtpwd.Size = New System.Drawing.Size(144, 20)
        Me.txtpwd.TabIndex = 1
        Me.txtpwd.Text = ""
        '
        'lblogin
        '
        Me.lblogin.Location = New System.Drawing.Point(16, 22)
        Me.lblogin.Name = "lblogin"
        Me.lblogin.Size = New System.Drawing.Size(112, 24)
        Me.lblogin.TabIndex = 4
        Me.lblogin.Text = "1033=User name :"
        Me.lblogin.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbpwd
        '
        Me.lbpwd.Location = New System.Drawing.Point(16, 54)
        Me.lbpwd.Name = "lbpwd"
        Me.lbpwd.Size = New System.Drawing.Size(112, 24)
        Me.lbpwd.TabIndex = 3
        Me.lbpwd.Text = "1035=Password  :"
        Me.lbpwd.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ckrmind
        '
        Me.ckrmind.Location = New System.Drawing.Point(16, 88)
        Me.ckrmind.Name = "ckrmind"
        Me.ckrmind.Size = New System.Drawing.Size(256, 16)
        Me.ckrmind.TabIndex = 2
        Me.ckrmind.Text = "1032=Remember Password"
        '
        'grpauthenticate
        '
        Me.grpauthenticate.Controls.Add(Me.txtlogin)
        Me.grpauthenticate.Controls.Add(Me.lblogin)
        Me.grpauthenticate.Controls.Add(Me.ckrmind)
        Me.grpauthenticate.Controls.Add(Me.txtpwd)
        Me.grpauthenticate.Controls.Add(Me.lbpwd)
        Me.grpauthenticate.Location = New System.Drawing.Point(8, 8)
        Me.grpauthenticate.Name = "grpauthenticate"
        Me.grpauthenticate.Size = New System.Drawing.Size(288, 112)
        Me.grpauthenticate.TabIndex = 0
        Me.grpauthenticate.TabStop = False
        Me.grpauthenticate.Text = "1034=Please, enter your Internet access information "
        '
        'frmpwd
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(306, 159)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.grpauthenticate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmpwd"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "PIMphony Online Update"
        Me.grpauthenticate.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
