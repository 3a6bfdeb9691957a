' Strips RTF markup by setting RTF1.Rtf and returning RTF1.Text, with errors suppressed.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Class RTFConvertOld
	Inherits System.Windows.Forms.Form
	
	Function ConvertRTF(ByRef rtftext As String) As String
		
		On Error Resume Next
		
		RTF1.Rtf = rtftext
		ConvertRTF = RTF1.Text
		
	End Function
End Class
