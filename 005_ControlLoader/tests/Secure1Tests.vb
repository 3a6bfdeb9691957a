''' <summary>
''' Checks Secure1, the dialog that asks whether to approve an update URL. After Load it shows s_URL
''' in Label2. Its allow and refuse buttons set s_approved and close the dialog.
''' </summary>
Public Class Secure1Tests
    ' Shows the dialog, lets Load run, then clicks the named button from inside the dialog's loop.
    Private Shared Function Answer(button As String, approvedBefore As Boolean) As Secure1
        Dim dialog As New Secure1 With {.s_URL = "https://updates.test/launcher", .s_approved = approvedBefore}
        AddHandler dialog.Shown, Sub()
                                     Assert.Equal("https://updates.test/launcher", dialog.Label2.Text)
                                     ' The refusing button is the AcceptButton, so pressing Enter
                                     ' does not approve.
                                     Assert.Same(dialog.btnNotAllow, dialog.AcceptButton)
                                     If button = "allow" Then dialog.btnAllow.PerformClick() Else dialog.btnNotAllow.PerformClick()
                                 End Sub
        dialog.ShowDialog()
        Return dialog
    End Function

    <Fact>
    Public Sub AllowApprovesAndDoNotAllowRefuses()
        Dim allowed = Answer("allow", False)
        Assert.True(allowed.s_approved)
        Assert.False(allowed.Visible)
        Assert.NotNull(allowed.PictureBox1.Image)
        ' Starting with s_approved True shows that refusing sets it to False, rather than leaving
        ' the earlier value.
        Dim refused = Answer("refuse", True)
        Assert.False(refused.s_approved)
    End Sub
End Class
