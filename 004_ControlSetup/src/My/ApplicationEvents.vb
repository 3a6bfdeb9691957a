Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' Runs on the Startup event, before the startup form opens, so the browser policies are
        ''' set first.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As Global.Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Call New RegistryKeyHelper().RegisterCustomURLschemePermissions()
        End Sub
    End Class
End Namespace
