Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Threading.Tasks
Imports System.Web

Namespace Global.CylaTia.Web

    ''' <summary>
    ''' Passes requests through to another HTTP service, such as the XMPP service whose BOSH
    ''' requests (/xmpp/http-bind) the jabber client of a webmail session posts. The service and the
    ''' way requests are proxied are set in web.config: XMPPServiceURL, XMPPServiceURLStatus
    ''' (1 = proxy on) and XMPPProxyThreadModel (0 request thread, 1 thread pool, 2 async handler).
    ''' </summary>
    Public Class PassThruProxy

        Public Shared Function GetXMPPServiceURL() As String
            Return ConfigurationManager.AppSettings("XMPPServiceURL") & ""
        End Function

        Public Shared Function XMPPServiceURLStatus() As Integer
            Return CInt(Val(ConfigurationManager.AppSettings("XMPPServiceURLStatus")))
        End Function

        Public Shared Function XMPPProxyThreadModel() As Integer
            Return CInt(Val(ConfigurationManager.AppSettings("XMPPProxyThreadModel")))
        End Function

        ''' <summary>
        ''' The service URL joined with the mapping when the request path ends with "/" and the
        ''' mapping (e.g. /xmpp/http-bind for "http-bind"), else "".
        ''' </summary>
        Public Shared Function GetTargetURLMapping(ByVal request As HttpRequest, ByVal sServiceURL As String, ByVal sMapping As String) As String
            If Not request.Path.EndsWith("/" & sMapping, StringComparison.OrdinalIgnoreCase) Then Return ""
            Return sServiceURL.TrimEnd("/"c) & "/" & sMapping
        End Function

        ''' <summary>
        ''' Forwards the request's method, content type and body to sTarget and copies the answer's
        ''' status code, content type and body back. A failure is thrown to the caller.
        ''' </summary>
        Public Shared Sub ProcessRequest(ByVal request As HttpRequest, ByVal response As HttpResponse, ByVal sTarget As String, ByVal oSettings As Object)
            Dim oProxyRequest As HttpWebRequest = DirectCast(WebRequest.Create(sTarget), HttpWebRequest)
            oProxyRequest.Method = request.HttpMethod
            oProxyRequest.ContentType = request.ContentType
            If request.HttpMethod <> "GET" Then
                Using oBody As Stream = oProxyRequest.GetRequestStream()
                    request.InputStream.CopyTo(oBody)
                End Using
            End If

            Dim oProxyResponse As HttpWebResponse
            Try
                oProxyResponse = DirectCast(oProxyRequest.GetResponse(), HttpWebResponse)
            Catch ex As WebException When Not IsNothing(ex.Response)
                ' The service answered with an error status: pass that answer on too.
                oProxyResponse = DirectCast(ex.Response, HttpWebResponse)
            End Try

            Using oProxyResponse
                response.StatusCode = oProxyResponse.StatusCode
                response.ContentType = oProxyResponse.ContentType
                oProxyResponse.GetResponseStream().CopyTo(response.OutputStream)
            End Using
        End Sub

        ''' <summary>
        ''' The begin-request handler for thread model 2. A POST that maps to the XMPP service is
        ''' proxied on the thread pool and completed there; any other request goes on at once.
        ''' </summary>
        Public Shared Function BeginAsyncRequest(ByVal sender As Object, ByVal e As EventArgs, ByVal cb As AsyncCallback, ByVal extraData As Object) As IAsyncResult
            Dim app As HttpApplication = DirectCast(sender, HttpApplication)
            Dim sTarget As String = ""

            If XMPPServiceURLStatus() = 1 AndAlso app.Request.HttpMethod.ToLower = "post" Then
                sTarget = GetTargetURLMapping(app.Request, GetXMPPServiceURL(), "http-bind")
            End If

            If String.IsNullOrEmpty(sTarget) Then
                ' Calling back before returning lets the pipeline go on on the request's own thread.
                Dim done As Task = Task.FromResult(True)
                cb(done)
                Return done
            End If

            Dim work As New Task(Sub() ProxyAsyncRequest(app, sTarget))
            work.ContinueWith(Sub(t)
                                  ' The pipeline goes on on this thread, which needs the request's context.
                                  HttpContext.Current = app.Context
                                  cb(t)
                              End Sub)
            work.Start()
            Return work
        End Function

        Public Shared Sub EndAsyncRequest(ByVal ar As IAsyncResult)
            DirectCast(ar, Task).Wait()
        End Sub

        Private Shared Sub ProxyAsyncRequest(ByVal app As HttpApplication, ByVal sTarget As String)
            HttpContext.Current = app.Context
            Try
                ProcessRequest(app.Request, app.Response, sTarget, Nothing)
            Catch ex As Exception
                app.Response.StatusCode = 403
                app.Response.StatusDescription = "403 Forbidden"
                app.Response.Write(ex.Message)
            End Try
            app.CompleteRequest()
        End Sub

    End Class

End Namespace
