Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace Global.Simple.WebJob

    ''' <summary>
    ''' Client of the JalnoNix web job service (SOAP): GetJob returns the next queued job, a job
    ''' file path or a command line, or an empty string when none is waiting.
    ''' </summary>
    <WebServiceBinding(Name:="WebJobSoap", [Namespace]:="http://tempuri.org/")> _
    Public Class WebJob
        Inherits SoapHttpClientProtocol

        <SoapDocumentMethod("http://tempuri.org/GetJob")> _
        Public Function GetJob() As String
            Return CStr(Me.Invoke("GetJob", New Object() {})(0))
        End Function

    End Class

End Namespace
