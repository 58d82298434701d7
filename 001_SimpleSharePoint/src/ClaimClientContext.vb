' Plain stand-in for the claims sign-in: no sign-in service is rebuilt here, so it gives the
' ClientContext for the site URL without signing in.
Imports Microsoft.SharePoint.Client

Namespace Auth
    Public Class ClaimClientContext
        Public Shared Function GetAuthenticatedContext(targetSiteUrl As String) As ClientContext
            Return New ClientContext(targetSiteUrl)
        End Function
    End Class
End Namespace
