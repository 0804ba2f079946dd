''' <summary>
''' Credential prompt whose OK button is enabled only while both the user name and password boxes
''' hold text. Cancel closes it, and the caller reads both boxes afterwards.
''' </summary>
Public Class FrmUserCredentials

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    Private Sub TextBox_TextChanged(sender As System.Object, e As System.EventArgs) Handles TxtUsername.TextChanged, TxtPassword.TextChanged
        If TxtUsername.Text = String.Empty OrElse TxtPassword.Text = String.Empty Then
            BtnOK.Enabled = False
        Else
            BtnOK.Enabled = True
        End If
    End Sub

End Class
