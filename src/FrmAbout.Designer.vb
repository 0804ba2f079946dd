<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmAbout
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LblVersion = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LlblHomepage = New System.Windows.Forms.LinkLabel()
        Me.LlblMail = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'LblVersion
        '
        Me.LblVersion.Location = New System.Drawing.Point(12, 32)
        Me.LblVersion.Name = "LblVersion"
        Me.LblVersion.Size = New System.Drawing.Size(323, 23)
        Me.LblVersion.TabIndex = 3
        Me.LblVersion.Text = "lbl_version"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 77)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(337, 29)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "This application uses the LPFM Last.fm Scrobbler which is a simple .NET API libra" & _
    "ry for scrobbling to the Last.fm web service."
        '
        'LlblHomepage
        '
        Me.LlblHomepage.AutoSize = True
        Me.LlblHomepage.Location = New System.Drawing.Point(12, 55)
        Me.LlblHomepage.Name = "LlblHomepage"
        Me.LlblHomepage.Size = New System.Drawing.Size(102, 13)
        Me.LlblHomepage.TabIndex = 6
        Me.LlblHomepage.TabStop = True
        Me.LlblHomepage.Text = "www.quanorex.de"
        '
        'LlblMail
        '
        Me.LlblMail.AutoSize = True
        Me.LlblMail.Location = New System.Drawing.Point(12, 9)
        Me.LlblMail.Name = "LlblMail"
        Me.LlblMail.Size = New System.Drawing.Size(105, 13)
        Me.LlblMail.TabIndex = 7
        Me.LlblMail.TabStop = True
        Me.LlblMail.Text = "quanorex@gmx.de"
        '
        'FrmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(364, 115)
        Me.Controls.Add(Me.LlblMail)
        Me.Controls.Add(Me.LlblHomepage)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LblVersion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(380, 154)
        Me.Name = "FrmAbout"
        Me.Text = "About"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblVersion As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LlblHomepage As LinkLabel
    Friend WithEvents LlblMail As LinkLabel
End Class
