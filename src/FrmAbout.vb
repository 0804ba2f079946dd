' Fills the about dialog with the running assembly's version and turns two link labels into
' clickable links. Each click opens the link's data through the shell, and an error message is
' shown if that fails. A label whose target is empty is disabled instead.
Imports System.ComponentModel
Imports System.Diagnostics

Public Class FrmAbout

    Private Sub FrmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim versionNumber = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        LblVersion.Text = "Version: " & versionNumber

        AddLinkLabelContent(LlblHomepage, "https://www.quanorex.de")
        AddLinkLabelContent(LlblMail, "mailto:quanorex@gmx.de")

    End Sub

    Private Sub LinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LlblMail.LinkClicked, LlblHomepage.LinkClicked

        Try
            Using Process.Start(CStr(e.Link.LinkData))

            End Using
        Catch ex As Win32Exception
            MessageBox.Show(ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Shared Sub AddLinkLabelContent(lLabel As LinkLabel, lData As String, Optional additionalText As String = "")

        If lData <> String.Empty Then
            ' The whole label text becomes one link. Its LinkData is the optional prefix plus the
            ' target, which the click handler passes to Process.Start.
            lLabel.Links.Add(0, Len(lLabel.Text))
            lLabel.Links(0).LinkData = additionalText & lData
        Else
            lLabel.Enabled = False
        End If

    End Sub

End Class
