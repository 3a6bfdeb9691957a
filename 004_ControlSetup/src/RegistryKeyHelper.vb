Imports Microsoft.Win32
Public Class RegistryKeyHelper
    ''' <summary>
    ''' A missing key or value gives Nothing, which Val reads as 0, so 1 is written; values of 1 or
    ''' more stay unchanged.
    ''' </summary>
    Public Sub RegisterCustomURLschemePermissions()
        'this code changes chrome and edge to always allow our custom URL protocol handlers to open
        If Val(openkey("SOFTWARE\Policies\Google\Chrome", "ExternalProtocolDialogShowAlwaysOpenCheckbox")) < 1 Then
            Using key = createkey("SOFTWARE\Policies\Google\Chrome", True)
                key.SetValue("ExternalProtocolDialogShowAlwaysOpenCheckbox", 1, RegistryValueKind.DWord)
            End Using
        End If

        If Val(openkey("SOFTWARE\Policies\Microsoft\Edge", "ExternalProtocolDialogShowAlwaysOpenCheckbox")) < 1 Then
            Using key = createkey("SOFTWARE\Policies\Microsoft\Edge", True)
                key.SetValue("ExternalProtocolDialogShowAlwaysOpenCheckbox", 1, RegistryValueKind.DWord)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns a writable LocalMachine key, creating it if absent; writing there needs an elevated
    ''' process. The caller closes it.
    ''' </summary>
    Private Function createkey(keyname As String, writeable As Boolean) As RegistryKey
        Dim Result As RegistryKey
        Result = My.Computer.Registry.LocalMachine.OpenSubKey(keyname, writeable)
        If Result Is Nothing Then
            Result = My.Computer.Registry.LocalMachine.CreateSubKey(keyname, True)
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Gives Nothing when the key or the value is absent.
    ''' </summary>
    Private Function openkey(keyname As String, value As String)
        Dim REgs = My.Computer.Registry.LocalMachine.OpenSubKey(keyname, False)
        If Not REgs Is Nothing Then
            Using REgs
                Return REgs.GetValue(value)
            End Using
        End If
        Return Nothing
    End Function

End Class
