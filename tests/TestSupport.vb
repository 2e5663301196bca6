Imports System.IO
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32

' The tests share one registry folder and start servers one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The registry of this test run: Mono keeps it in the folder that MONO_REGISTRY_PATH names, which
''' the started servers inherit. It must be set before the registry is first used.
''' </summary>
Public Module TestRegistry

    Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "webmail-tests-" & Guid.NewGuid().ToString("N")))
    End Sub

    Public Sub SetValues(ByVal sKey As String, ByVal ParamArray values() As Object)
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
            For i As Integer = 0 To values.Length - 1 Step 2
                If IsNothing(values(i + 1)) Then
                    oKey.DeleteValue(CStr(values(i)), False)
                Else
                    oKey.SetValue(CStr(values(i)), values(i + 1))
                End If
            Next
        End Using
    End Sub

End Module

''' <summary>
''' The program as the README starts it (start.sh), for a site folder, on a port of the test's own.
''' </summary>
Public Class StartedSite
    Implements IDisposable

    Public Shared ReadOnly RepositoryRoot As String = FindRoot()
    Public ReadOnly BaseUrl As String
    Private ReadOnly oProcess As Process

    Private Shared Function FindRoot() As String
        Dim sPath As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sPath, "start.sh"))
            sPath = Path.GetDirectoryName(sPath.TrimEnd("/"c))
        Loop
        Return sPath
    End Function

    ''' <summary>A copy of src/ whose web.config has the given thread model.</summary>
    Public Shared Function CopySite(ByVal iThreadModel As Integer) As String
        Dim sTarget As String = Path.Combine(Path.GetTempPath(), "webmail-site-" & Guid.NewGuid().ToString("N"))
        Process.Start("cp", "-r """ & Path.Combine(RepositoryRoot, "src") & """ """ & sTarget & """").WaitForExit()
        Dim sConfig As String = Path.Combine(sTarget, "web.config")
        File.WriteAllText(sConfig, File.ReadAllText(sConfig).Replace("""XMPPProxyThreadModel"" value=""0""", """XMPPProxyThreadModel"" value=""" & iThreadModel & """"))
        Return sTarget
    End Function

    Public Sub New(ByVal iPort As Integer, Optional ByVal sSite As String = "")
        Dim oStart As New ProcessStartInfo("bash", "start.sh " & sSite) With {.WorkingDirectory = RepositoryRoot, .UseShellExecute = False}
        oStart.EnvironmentVariables("PORT") = CStr(iPort)
        oProcess = Process.Start(oStart)
        BaseUrl = "http://127.0.0.1:" & iPort

        ' Ready once the first request (which runs Application_Start) has an answer from the
        ' application, not nginx's 502 while Mono is still starting.
        For i As Integer = 1 To 120
            Dim iStatus As Integer = Fetch("GET", "/").Status
            If iStatus <> 0 AndAlso iStatus <> 502 Then Exit Sub
            Thread.Sleep(500)
        Next
        Throw New TimeoutException("The program did not start on " & BaseUrl)
    End Sub

    Public Class Answer
        Public Status As Integer
        Public Location As String
        Public Body As String
    End Class

    Public Function Fetch(ByVal sMethod As String, ByVal sPath As String, Optional ByVal sHost As String = Nothing, Optional ByVal sBody As String = Nothing) As Answer
        Dim oRequest As HttpWebRequest = DirectCast(WebRequest.Create(BaseUrl & sPath), HttpWebRequest)
        oRequest.Method = sMethod
        oRequest.AllowAutoRedirect = False
        oRequest.Proxy = Nothing
        If Not IsNothing(sHost) Then oRequest.Host = sHost
        If Not IsNothing(sBody) Then
            oRequest.ContentType = "text/xml; charset=utf-8"
            Using oWriter As New StreamWriter(oRequest.GetRequestStream())
                oWriter.Write(sBody)
            End Using
        End If

        Dim oResponse As HttpWebResponse
        Try
            oResponse = DirectCast(oRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException When Not IsNothing(ex.Response)
            oResponse = DirectCast(ex.Response, HttpWebResponse)
        Catch ex As WebException
            Return New Answer
        End Try
        Using oResponse
            Using oReader As New StreamReader(oResponse.GetResponseStream())
                Return New Answer With {.Status = oResponse.StatusCode, .Location = oResponse.Headers("Location"), .Body = oReader.ReadToEnd()}
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' start.sh ends its servers when it is sent SIGTERM.
        Process.Start("kill", CStr(oProcess.Id)).WaitForExit()
        oProcess.WaitForExit(10000)
    End Sub

End Class

''' <summary>
''' The XMPP service that web.config names (127.0.0.1:5280): it answers each POST with its body
''' wrapped in an echo element, and keeps the last body it received.
''' </summary>
Public Class XmppService
    Implements IDisposable

    Private ReadOnly oListener As New HttpListener
    Public LastBody As String

    Public Sub New()
        oListener.Prefixes.Add("http://127.0.0.1:5280/")
        oListener.Start()
        Dim oThread As New Thread(AddressOf Serve) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim oContext As HttpListenerContext = oListener.GetContext()
                Using oReader As New StreamReader(oContext.Request.InputStream)
                    LastBody = oReader.ReadToEnd()
                End Using
                Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes("<echo>" & LastBody & "</echo>")
                oContext.Response.ContentType = "text/xml"
                oContext.Response.OutputStream.Write(bytes, 0, bytes.Length)
                oContext.Response.Close()
            Loop
        Catch ex As Exception
            ' Stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Close()
    End Sub

End Class
