''' <summary>
''' Checks that every eEVENT_PROCESSING value is one bit, that no two values share a bit, and that
''' flags combine with Or and test with And.
''' </summary>
Public Class WebControlConstsTests
    <Fact>
    Public Sub EventFlagsAreDistinctBitsThatCombineWithOrAndTestWithAnd()
        Dim seen As Integer = 0
        For Each flag As eEVENT_PROCESSING In [Enum].GetValues(GetType(eEVENT_PROCESSING))
            Dim bits As Integer = flag
            ' x And (x - 1) clears the lowest set bit, so 8 And 7 = 0, while 12 And 11 = 8.
            Assert.Equal(0, bits And (bits - 1))
            Assert.Equal(0, seen And bits)
            seen = seen Or bits
        Next
        Dim wanted = eEVENT_PROCESSING.eEVENT_NAVIGATED Or eEVENT_PROCESSING.eEVENT_DRAGENTER
        Assert.Equal(eEVENT_PROCESSING.eEVENT_DRAGENTER, wanted And eEVENT_PROCESSING.eEVENT_DRAGENTER)
        Assert.Equal(0, CInt(wanted And eEVENT_PROCESSING.eEVENT_DOCUMENTCOMPLETED))
    End Sub
End Class
