' Combines WebControlConsts' event flags with Or and tests each with And, as its comment describes.
Module Program
    Sub Main()
        Dim wanted As eEVENT_PROCESSING = eEVENT_PROCESSING.eEVENT_NAVIGATED Or eEVENT_PROCESSING.eEVENT_DOCUMENTCOMPLETED
        Console.WriteLine("flags = " & CInt(wanted))
        For Each flag As eEVENT_PROCESSING In [Enum].GetValues(GetType(eEVENT_PROCESSING))
            Console.WriteLine(flag.ToString() & ": " & ((wanted And flag) = flag))
        Next
    End Sub
End Module
