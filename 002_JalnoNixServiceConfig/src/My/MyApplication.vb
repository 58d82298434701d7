' Attaches a handler to the application's Startup event in the partial MyApplication class; the
' handler runs no code.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        End Sub

    End Class
End Namespace
