''' <summary>
''' Checks that RegisterCustomURLschemePermissions sets the Chrome and Edge policy value under HKLM
''' to 1 when it is missing or 0, and leaves a higher value alone.
''' </summary>
Public Class RegistryKeyHelperTests
    Private Const Chrome = "SOFTWARE\Policies\Google\Chrome", Edge = "SOFTWARE\Policies\Microsoft\Edge"
    Private Const Name = "ExternalProtocolDialogShowAlwaysOpenCheckbox"

    Private Shared Function Policy(key As String) As Object
        Return Registry.LocalMachine.OpenSubKey(key)?.GetValue(Name)
    End Function

    <Fact>
    Public Sub SetsBothPoliciesWhenMissingOrBelowOneAndKeepsHigherValues()
        Registry.LocalMachine.CreateSubKey(Chrome).SetValue(Name, 0, RegistryValueKind.DWord)
        Registry.LocalMachine.CreateSubKey(Edge).DeleteValue(Name, False)
        Call New RegistryKeyHelper().RegisterCustomURLschemePermissions()
        Assert.Equal(1, Policy(Chrome))
        Assert.Equal(1, Policy(Edge))

        ' On the second run Chrome is already 1 and stays 1, and Edge's 3 is kept.
        Registry.LocalMachine.CreateSubKey(Edge).SetValue(Name, 3, RegistryValueKind.DWord)
        Call New RegistryKeyHelper().RegisterCustomURLschemePermissions()
        Assert.Equal(1, Policy(Chrome))
        Assert.Equal(3, Policy(Edge))
    End Sub
End Class
