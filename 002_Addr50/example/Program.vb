' Opens the company or position lookup against a running server:
'   Addr50Example.exe BASEURL COMPANY|POSITION [PCRID]
Module Program
    Sub Main(args As String())
        Dim opener As New AddrControl1 With {.BaseURL = args(0), .PCRID = If(args.Length > 2, args(2), "1")}
        Dim kind As String = If(args.Length > 1, args(1).ToUpperInvariant(), "COMPANY")
        Dim dialog As New Dropdown With {.Opener = opener, .DropdownType = kind, .DropdownCaption = "Choose a " & kind.ToLowerInvariant()}
        dialog.ShowDialog()
        Console.WriteLine("selecteditem: " & dialog.selecteditem)
    End Sub
End Module
