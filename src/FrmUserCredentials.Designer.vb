<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmUserCredentials
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

        Me.TxtUsername = New System.Windows.Forms.TextBox()
        Me.TxtPassword = New System.Windows.Forms.TextBox()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Dim LblLogin As System.Windows.Forms.Label
        LblLogin = New System.Windows.Forms.Label()

        Dim LblUsername As System.Windows.Forms.Label = New System.Windows.Forms.Label()

        Dim LblPassword As System.Windows.Forms.Label = New System.Windows.Forms.Label()

        Me.SuspendLayout()
        '
        'LblLogin
        '
        LblLogin.AutoSize = True
        LblLogin.Location = New System.Drawing.Point(16, 13)
        LblLogin.Name = "LblLogin"
        LblLogin.Size = New System.Drawing.Size(292, 13)
        LblLogin.TabIndex = 2
        LblLogin.Text = "Please enter your username and password to login to last.fm."
        '
        'LblUsername
        '
        LblUsername.AutoSize = True
        LblUsername.Location = New System.Drawing.Point(16, 45)
        LblUsername.Name = "LblUsername"
        LblUsername.Size = New System.Drawing.Size(58, 13)
        LblUsername.TabIndex = 3
        LblUsername.Text = "Username:"
        '
        'LblPassword
        '
        LblPassword.AutoSize = True
        LblPassword.Location = New System.Drawing.Point(16, 72)
        LblPassword.Name = "LblPassword"
        LblPassword.Size = New System.Drawing.Size(56, 13)
        LblPassword.TabIndex = 4
        LblPassword.Text = "Password:"
        '
        'TxtUsername
        '
        Me.TxtUsername.Location = New System.Drawing.Point(82, 42)
        Me.TxtUsername.Name = "TxtUsername"
        Me.TxtUsername.Size = New System.Drawing.Size(244, 20)
        Me.TxtUsername.TabIndex = 0
        '
        'TxtPassword
        '
        Me.TxtPassword.Location = New System.Drawing.Point(82, 69)
        Me.TxtPassword.Name = "TxtPassword"
        Me.TxtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPassword.Size = New System.Drawing.Size(244, 20)
        Me.TxtPassword.TabIndex = 1
        '
        'BtnOK
        '
        Me.BtnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnOK.Enabled = False
        Me.BtnOK.Location = New System.Drawing.Point(91, 102)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(75, 23)
        Me.BtnOK.TabIndex = 5
        Me.BtnOK.Text = "OK"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(172, 102)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 6
        Me.BtnCancel.Text = "Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'FrmUserCredentials
        '
        Me.AcceptButton = Me.BtnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(338, 135)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(LblPassword)
        Me.Controls.Add(LblUsername)
        Me.Controls.Add(LblLogin)
        Me.Controls.Add(Me.TxtPassword)
        Me.Controls.Add(Me.TxtUsername)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "FrmUserCredentials"
        Me.Text = "Login to last.fm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TxtUsername As System.Windows.Forms.TextBox
    Friend WithEvents TxtPassword As System.Windows.Forms.TextBox
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
End Class
