' Stand-in for the JalnoNix web job service (a SOAP web service that JalnoNixService polls with
' Simple.WebJob.WebJob.GetJob). It listens on the given prefix (default http://127.0.0.1:8731/):
' a POST to <prefix>queue adds its body to the queue, the SOAP call GetJob takes the oldest
' entry (an empty string when the queue is empty), any GET answers that the service is up.

Imports System.Net

Public Module WebJobService

    Private ReadOnly Jobs As New Queue(Of String)

    Sub Main(ByVal args() As String)
        Start(If(args.Length > 0, args(0), "http://127.0.0.1:8731/"))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal Prefix As String) As HttpListener
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        Dim Worker As New Threading.Thread(Sub() Serve(Listener))
        Worker.IsBackground = True
        Worker.Start()
        Return Listener
    End Function

    Private Sub Serve(ByVal Listener As HttpListener)
        While Listener.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As HttpListenerException
                Return
            End Try
            Dim Request As HttpListenerRequest = Context.Request
            Dim Body As String = New IO.StreamReader(Request.InputStream).ReadToEnd()
            Dim Answer As String = "JalnoNix web job service"
            If Request.HttpMethod = "POST" AndAlso Request.Url.AbsolutePath.EndsWith("/queue") Then
                SyncLock Jobs
                    Jobs.Enqueue(Body)
                End SyncLock
                Answer = "queued"
            ElseIf Request.HttpMethod = "POST" AndAlso Body.Contains("GetJob") Then
                Dim Job As String = String.Empty
                SyncLock Jobs
                    If Jobs.Count > 0 Then Job = Jobs.Dequeue()
                End SyncLock
                Answer = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & _
                    "<GetJobResponse xmlns=""http://tempuri.org/""><GetJobResult>" & Global.System.Security.SecurityElement.Escape(Job) & _
                    "</GetJobResult></GetJobResponse></soap:Body></soap:Envelope>"
                Context.Response.ContentType = "text/xml; charset=utf-8"
            End If
            Dim Bytes() As Byte = Text.Encoding.UTF8.GetBytes(Answer)
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        End While
    End Sub

End Module
