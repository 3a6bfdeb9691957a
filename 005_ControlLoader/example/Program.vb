' Shows the update-approval dialog for the URL given on the command line and prints the answer.
Module Program
    Sub Main(args As String())
        Dim dialog As New Secure1
        dialog.s_URL = If(args.Length > 0, args(0), "https://example.com/update")
        dialog.ShowDialog()
        Console.WriteLine("approved: " & dialog.s_approved)
    End Sub
End Module
