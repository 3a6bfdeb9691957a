Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Class ShowWeb1
	Inherits System.Windows.Forms.Form
	
	Private Sub ShowWeb1_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        ' Setting TopMost on, pumping messages, then setting it off brings the window to the front
        ' without leaving it pinned above others.
        Me.TopMost = True
        System.Windows.Forms.Application.DoEvents()
        Me.TopMost = False
    End Sub
    Private Sub ShowWeb1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load

        Web1.Navigate(Me.URL)

	End Sub
	Private Sub ShowWeb1_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
    End Sub
    Public URL As String

    Private Sub Web1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles Web1.DocumentCompleted

    End Sub
End Class
