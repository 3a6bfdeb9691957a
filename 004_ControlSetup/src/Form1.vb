''' <summary>
''' The main window has no code of its own; its layout is in Form1.Designer.vb.
''' </summary>
Public Class Form1
End Class
