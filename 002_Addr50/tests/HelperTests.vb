Imports System.IO
Public Class HelperTests
    Private Const Root As String = "Software\Addr50Tests"
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "addr50-registry-" & Process.GetCurrentProcess().Id)

    Public Sub New()
        ' ADVAPI32_ROOT sends the registry helpers to files under this folder, one folder per key
        ' and one file per value, as the path on the line that writes "Empty" shows. The folder's
        ' name holds the process id, so separate test processes do not clash.
        Environment.SetEnvironmentVariable("ADVAPI32_ROOT", folder)
    End Sub

    <Fact>
    Public Sub RegistryValuesAndKeysRoundTrip()
        Dim val As String = ""
        Assert.True(SetKeyValue(HKEY_CURRENT_USER, Root, "Name", "abc"))
        ' The read asks for "name" and finds the value written as "Name", so value names ignore
        ' case.
        Assert.True(GetKeyValue(HKEY_CURRENT_USER, Root, "name", val))
        Assert.Equal("abc", val)
        Assert.True(SetKeyValueLong(HKEY_CURRENT_USER, Root, "Count", 42))
        val = ""
        ' A value stored with SetKeyValueLong reads back as its decimal text.
        Assert.True(GetKeyValue(HKEY_CURRENT_USER, Root, "Count", val))
        Assert.Equal("42", val)
        ' 1000 and 1280 are too big for one byte, so these check that the wider values round trip.
        For Each n In {1000, 1280}
            Assert.True(SetKeyValueLong(HKEY_CURRENT_USER, Root, "Count", n))
            Assert.True(GetKeyValue(HKEY_CURRENT_USER, Root, "Count", val))
            Assert.Equal(CStr(n), val)
        Next
        Assert.True(SetKeyValue(HKEY_CURRENT_USER, Root, "Dessert", "Crème brûlée"))
        Assert.True(GetKeyValue(HKEY_CURRENT_USER, Root, "Dessert", val))
        Assert.Equal("Crème brûlée", val)
        ' Writes a value file directly; GetKeyValue still succeeds and reads it as an empty
        ' string.
        File.WriteAllBytes(Path.Combine(folder, "HKEY_CURRENT_USER", "Software", "Addr50Tests", "Empty"), {1, 0, 0, 0})
        Assert.True(GetKeyValue(HKEY_CURRENT_USER, Root, "Empty", val))
        Assert.Equal("", val)
        Assert.True(DeleteKeyValue(HKEY_CURRENT_USER, Root, "Name"))
        Assert.False(GetKeyValue(HKEY_CURRENT_USER, Root, "Name", val))
        ' A failed read sets the output argument to Nothing, not leaving the old text in it.
        Assert.Null(val)
        Assert.False(DeleteKeyValue(HKEY_CURRENT_USER, Root, "Name"))
    End Sub

    <Fact>
    Public Sub CreateKeyTellsExistingKeysAndDeleteKeyRemovesNestedOnes()
        ' CreateKey returns False when it made the key and True when the key already existed, so
        ' the key is deleted first.
        DeleteKey(HKEY_CURRENT_USER, Root)
        Assert.False(CreateKey(HKEY_CURRENT_USER, Root & "\A\B"))
        Assert.True(CreateKey(HKEY_CURRENT_USER, Root & "\A\B"))
        Assert.True(SetKeyValue(HKEY_CURRENT_USER, Root & "\A\C\D", "v", "x"))
        ' A trailing backslash still deletes Root, together with the nested A\B and A\C\D.
        DeleteKey(HKEY_CURRENT_USER, Root & "\")
        Assert.False(CreateKey(HKEY_CURRENT_USER, Root))
        Assert.False(GetKeyValue(HKEY_CURRENT_USER, Root & "\A\C\D", "v", ""))
    End Sub

    <Fact>
    Public Sub DBOpensOneSecondConnectionOnlyFromAnOpenDBc()
        Dim file = Path.Combine(Path.GetTempPath(), "addr50-db-" & Process.GetCurrentProcess().Id & ".db")
        DBc_ConnectionString = "Data Source=" & file
        DBc = CreateObject("ADODB.Connection")
        DBc.ConnectionString = DBc_ConnectionString
        DBc.ConnectionTimeout = 7
        DBc.CommandTimeout = 9
        DB_ = Nothing
        ' DB_ is the cached second connection. sqldata 0 means DB() returns DBc itself.
        sqldata = 0
        Assert.Same(DBc, DB())
        sqldata = 1
        ' DB() only opens a second connection once DBc is open.
        Assert.Same(DBc, DB()) ' DBc is still closed
        DBc.Open()
        DBc_ConnectionString = "Data Source=" & Path.Combine(file, "missing", "x.db")
        ' When the second connection fails to open, DB() falls back to DBc.
        Assert.Same(DBc, DB()) ' the second connection fails to open
        DBc_ConnectionString = "Data Source=" & file
        Dim second = DB()
        Assert.NotSame(DBc, second)
        ' The second connection is open (State 1). It copies DBc's timeouts, uses cursor location
        ' 2, and is cached for later calls.
        Assert.Equal(1, second.State)
        Assert.Equal(7, second.ConnectionTimeout)
        Assert.Equal(9, second.CommandTimeout)
        Assert.Equal(2, second.CursorLocation)
        Assert.Same(second, DB())
        Assert.Equal("", OpenNull(DBNull.Value))
        Assert.Equal("text", OpenNull("text"))
    End Sub

    <Fact>
    Public Sub ShowWeb1OpensWithItsIconAndNavigatesOnLoad()
        ' Mono's WebBrowser has no engine here (its null browser ignores Navigate), so only the
        ' opening and the Load that navigates are seen.
        Using web As New ShowWeb1 With {.URL = "about:blank"}
            Assert.Equal(16, web.Icon.Width)
            web.Show()
            ' DoEvents lets Load run, which navigates to URL.
            Application.DoEvents()
            Assert.True(web.Visible)
        End Using
    End Sub
End Class
