' Shows the URL a caller stores in s_URL when the form loads, and records in s_approved whether
' the user allowed it.
Imports System.Windows.Forms

Public Class Secure1
    Public s_URL As String
    Public s_approved As Boolean
    Public s_approvedalways As Boolean

    Private Sub Secure1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Pressing Enter triggers the deny button, so an accidental Enter refuses.
        Me.AcceptButton = btnNotAllow
        Label2.Text = s_URL
    End Sub

    Private Sub btnNotAllow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNotAllow.Click
        s_approved = False
        Me.Close()
    End Sub

    Private Sub btnAllow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAllow.Click
        s_approved = True
        Me.Close()
    End Sub
End Class
