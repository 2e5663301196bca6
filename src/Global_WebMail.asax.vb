Imports CylaTia.Administration
Imports System.Threading
Imports System.Reflection
Imports System.Web

Public Class Global_WebMail
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        ' Assembly.Load throws when MEWebmail cannot be found, so the application instance fails
        ' to construct.
        Assembly.Load("MEWebmail")

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Private Shared Function AsyncBeginProxyCallback(ByVal sender As Object, ByVal e As System.EventArgs, ByVal cb As System.AsyncCallback, ByVal extraData As Object) As IAsyncResult
        Return CylaTia.Web.PassThruProxy.BeginAsyncRequest(sender, e, cb, extraData)
    End Function

    Private Shared Sub AsyncEndProxyCallback(ByVal asr As IAsyncResult)
        CylaTia.Web.PassThruProxy.EndAsyncRequest(asr)
    End Sub

    Public Overrides Sub Init()
        MyBase.Init()

        ' Init runs for every HttpApplication instance. Thread model 2 is handled only by these
        ' async begin-request handlers, because Application_BeginRequest does nothing for model 2.
        If CylaTia.Web.PassThruProxy.XMPPProxyThreadModel() = 2 Then
            Me.AddOnBeginRequestAsync(New BeginEventHandler(AddressOf AsyncBeginProxyCallback), New EndEventHandler(AddressOf AsyncEndProxyCallback))
        End If

    End Sub

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Quickwebsoft.Licensing.Serial = "<LICENSE-SERIAL>"

        Quickwebsoft.Licensing.LicenseKey = "<LICENSE-KEY>"
        Quickwebsoft.Licensing.SetLicense()

        Dim sWebMailVirtualPath As String
        Dim iPollFrequency As Integer
        Dim bAllowNewWindows As Integer
        Dim bClearDeletedOnLogOff As Integer
        Dim iNotificationStatus As Integer
        Dim iMarkAsReadDelay As Integer
        Dim iMessagePopupMenu As Integer
        Dim iSelectNextMessage As Integer

        Dim languageManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))

        sWebMailVirtualPath = Options.GetOptionString("WebMailWebPath", "", "", "WebMail")

        ' With no configured path, ForceRootPath = 1 mounts at the site root (empty path),
        ' otherwise "/MEWebMail".
        If Len(sWebMailVirtualPath) = 0 Then
            If Options.GetOptionValue("ForceRootPath", "", "", 0, "WebMail", -1, Nothing) = 1 Then
                sWebMailVirtualPath = ""
            Else
                sWebMailVirtualPath = "/MEWebMail"
            End If
        End If

        bClearDeletedOnLogOff = Options.GetOptionValue("ClearDeletedOnLogOff", "", "", 0, "WebMail", -1, Nothing)

        bAllowNewWindows = Options.GetOptionValue("AllowNewWindows", "", "", 0, "WebMail", -1, Nothing)
        iPollFrequency = Options.GetOptionValue("PollFrequency", "", "", 0, "WebMail", -1, Nothing)

        Dim iMessageListSize As Integer
        Dim iMessagesPerPage As Integer
        Dim iSessionTimeout As Integer
        Dim iScriptTimeout As Integer

        iMessagesPerPage = Options.GetOptionValue("MessagesPerPage", "", "", 0, "WebMail", -1, Nothing)
        ' A zero result counts as unset for these four options, so a stored 0 cannot be used. The
        ' defaults are 15, 320, 40 and 1800.
        If iMessagesPerPage = 0 Then iMessagesPerPage = 15

        iMessageListSize = Options.GetOptionValue("MessageListSize", "", "", 0, "WebMail", -1, Nothing)
        If iMessageListSize = 0 Then iMessageListSize = 320

        iSessionTimeout = Options.GetOptionValue("SessionTimeout", "", "", 0, "WebMail", -1, Nothing)
        If iSessionTimeout = 0 Then iSessionTimeout = 40

        iScriptTimeout = Options.GetOptionValue("ScriptTimeout", "", "", 0, "WebMail", -1, Nothing)
        If iScriptTimeout = 0 Then iScriptTimeout = 1800

        iNotificationStatus = Options.GetOptionValue("NotificationStatus", "", "", 0, "WebMail", -1, Nothing)

        ' These two pass their defaults of 3000 and 1 into the lookup instead of testing for zero,
        ' so an explicit 0 is kept.
        iMarkAsReadDelay = Options.GetOptionValue("MarkAsReadDelay", "", "", 3000, "WebMail", -1, Nothing)
        iSelectNextMessage = Options.GetOptionValue("SelectNextMessage", "", "", 1, "WebMail", -1, Nothing)

        iMessagePopupMenu = Options.GetOptionValue("MessagePopUpMenu", "", "", 0, "WebMail", -1, Nothing)

        Application("MEWebPath") = sWebMailVirtualPath
        Application("MessagePollFrequency") = iPollFrequency
        Application("MarkAsReadDelay") = iMarkAsReadDelay
        Application("SelectNextMessage") = iSelectNextMessage
        Application("MessagesPerPage") = iMessagesPerPage
        Application("MessageListSize") = iMessageListSize
        Application("SessionTimeout") = iSessionTimeout
        Application("ClearDeletedOnLogOff") = bClearDeletedOnLogOff
        Application("AllowNewWindows") = bAllowNewWindows
        Application("ScriptTimeout") = iScriptTimeout
        Application("NotificationStatus") = iNotificationStatus
        Application("Initialised") = True
        Application("MessagePopUpMenu") = iMessagePopupMenu

        ' CacheMode always mirrors NotificationStatus.
        Application("CacheMode") = iNotificationStatus
        Application("Version") = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Version", "", "")

        'Wed, 09 Apr 2008
        'Added option to enable rich text editor to use on the mailbody when composing a message
        Application("Editor_RTLSupport") = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Editor RTL support", 0, "")

        'Wed, 03 Sep 2008
        'Adds a new option under the Rich text editor so that site admin can force the editor to strip text formating from
        'the content pasted from word applications or another source.
        'Defaults to true
        Application("Editor_PasteWebKitStyles") = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Editor Paste WebKit", 1, "")


        'Tue, 03 Nov 2009
        'Added the option to explicitly force the redirect before the mainpage loads. The forced redirect is used to permanently expire the default/hoodoo folders.
        If System.String.IsNullOrEmpty(CStr(Application("ExpireLegacyBases"))) Then
            ' Only filled when not already present. The default "1" means redirect, and the value
            ' is stored as a string and converted in Application_BeginRequest.
            Application("ExpireLegacyBases") = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Expire Legacy Bases", "1", "")
        End If

        'Sat, 06 Mar 2010
        'Cache the session cookie name
        Dim stateSection As System.Web.Configuration.SessionStateSection = DirectCast(System.Web.Configuration.WebConfigurationManager.GetSection("system.web/sessionState"), System.Web.Configuration.SessionStateSection)
        ' Cached once so that GetVaryByCustomString does not read configuration on every request.
        Me.Application("SessionCookieName") = stateSection.CookieName

        'Fri, 21 Oct 2011
        ' New caching routine of language information
        languageManager = New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
        LanguageTokens.LoadApplicationLanguages(languageManager, "WebMail")
        Application("LanguageManager") = languageManager
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)


    End Sub

    ''' <summary>
    ''' The folder test is a lowercase substring match, so "/skins/" anywhere in the path counts.
    ''' The extension is the text after the last dot, e.g. "/skins/blue/x.aspx" gives "aspx" and a
    ''' 403.
    ''' </summary>
    Function DenyScripting(ByVal App As System.Web.HttpApplication, ByVal sURL As String, Optional ByVal sPath As String = "/skins/") As Boolean
        Dim bDeny As Boolean
        bDeny = False

        Try
            'check the requested URL
            'has the dst directory been requested
            'is a script file requested

            Dim sLowerURL As String = sURL.ToLowerInvariant()
            Dim ulResources() As String
            ulResources = Split(sLowerURL, "?", 2, CompareMethod.Text)
            Dim ScriptExtensions() As String = {"dll", "exe", "aspx", "asp", "ascx", "config"}
            Dim x As Integer
            Dim ext As String

            If ulResources(0).Contains(sPath) Then

                x = sLowerURL.LastIndexOf(".")
                ext = ""

                If x > 0 Then 'We have an extension
                    ext = sLowerURL.Substring(x + 1)

                    If Array.IndexOf(ScriptExtensions, ext) >= 0 Then
                        'forbidden
                        App.Response.StatusCode = 403
                        App.Response.StatusDescription = "Forbidden"
                        App.Response.End()

                        bDeny = True
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

        Return bDeny
    End Function

    Private Sub DoBeginProxyRequest(ByVal state As ProxyRequest)
        CylaTia.Web.PassThruProxy.ProcessRequest(state.Context.Request, state.Context.Response, state.Target, Nothing)
    End Sub

    Private Class ProxyRequest

        Public Context As HttpContext
        Public Target As String

    End Class

    ''' <summary>
    ''' When the work is queued, the caller waits for it, and for its failure, before it completes the
    ''' request, so that the answer is written first.
    ''' </summary>
    Private Sub BeginProcessRequest(ByVal state As ProxyRequest, ByVal runSynchronously As Boolean)

        If runSynchronously Then
            DoBeginProxyRequest(state)
            Exit Sub
        End If

        Tasks.Task.Run(Sub() DoBeginProxyRequest(state)).GetAwaiter().GetResult()

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

        Dim app As HttpApplication

        Try
            app = TryCast(sender, HttpApplication)
        Catch ex As Exception
            ' Should not really be able to get here.
            app = Nothing
        End Try

        Dim bUseXMPPProxy As Boolean = False
        Try
            ' Any failure reading the status turns the proxy off rather than failing the request.
            bUseXMPPProxy = (CylaTia.Web.PassThruProxy.XMPPServiceURLStatus() = 1)
        Catch ex As Exception
            ' Should not be able to get here.
            bUseXMPPProxy = False
        End Try

        If bUseXMPPProxy = True Then
            ' Is a post, proxy for XMPP requests here to access the xmpp service running on a port in web.config
            ' The Xmpp service is used by only those agents running the jabber client during a webmail session
            Dim sHttpMethod As String = ""
            Try
                sHttpMethod = app.Request.HttpMethod.ToLower
            Catch ex As Exception
            End Try

            ' Models 0 and 1 proxy POSTs here. Model 0 runs on the request thread (the "< 1" test)
            ' and model 1 on the thread pool.
            Select Case CylaTia.Web.PassThruProxy.XMPPProxyThreadModel()
                Case 0, 1

                    If sHttpMethod = "post" Then

                        Dim sXMPPTarget As String
                        '/xmpp/http-bind
                        sXMPPTarget = CylaTia.Web.PassThruProxy.GetTargetURLMapping(Request, CylaTia.Web.PassThruProxy.GetXMPPServiceURL(), "http-bind")

                        ' An empty target means this POST is not an http-bind mapping, so it falls
                        ' through to normal handling.
                        If Not String.IsNullOrEmpty(sXMPPTarget) Then

                            Try
                                Dim c As New ProxyRequest() With {.Context = app.Context, .Target = sXMPPTarget}
                                Me.BeginProcessRequest(c, CylaTia.Web.PassThruProxy.XMPPProxyThreadModel() < 1)
                            Catch ex As Exception
                                Response.StatusCode = 403
                                Response.StatusDescription = "403 Forbidden"
                                Response.Write(ex.Message)
                            End Try

                            ' Skips the rest of the pipeline, including after the 403 written by
                            ' the catch, so scripting and legacy checks never see proxied
                            ' requests.
                            CompleteRequest()
                            Exit Sub
                        End If
                    End If


                Case 2
                    'Response async implemented as in the application init() call. 
                    'Do Nothing.
            End Select

        End If

        Dim sURL As String
        sURL = ""
        Try
            sURL = app.Context.Request.Url.AbsolutePath  ' Get the Requested URL
        Catch ex As Exception
        End Try

        ' Denied requests stop here, before the legacy folder check.
        If DenyScripting(app, sURL) Then Exit Sub

        Try

            Dim efpe As Integer = 0 ' Expire Folders pre Expiry option, default is redirect to sys.login.do

            Try
                ' A missing or non-numeric value becomes 0, which turns the legacy folder handling
                ' off.
                efpe = Application("ExpireLegacyBases")
            Catch innerEx As System.Exception
                efpe = 0
            End Try

            'Sat, 06 Mar 2010
            If efpe <> 0 AndAlso Not app Is Nothing AndAlso sURL.ToLowerInvariant.Contains("hoodoo/lang/sys/") Then
                Select Case efpe
                    Case 1
                        Response.Redirect(app.Context.Request.Url.AbsolutePath.ToLowerInvariant.Replace("hoodoo/lang/sys/", "mondo/lang/sys/"))
                    Case 2
                        app.Response.StatusCode = 403
                        app.Response.StatusDescription = "Forbidden"

                        app.Response.End()
                End Select

            End If

        Catch innerEx As System.Exception
        End Try


    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)


    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)


    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)


    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Since application ends on a restart, we can use this to clean up resources
        ' if needed.
    End Sub

    ' The override must be included for caching to occur correctly on
    ' the SessionManagerModule.
    Public Overrides Function GetVaryByCustomString(ByVal context As System.Web.HttpContext, ByVal arg As String) As String
        ' Only "sessionid" (any case) varies by the session cookie value. Requests without the
        ' cookie fall back to the base result and share its cache entry.
        If arg.ToLower = "sessionid" Then
            ' Retrieve the sessionid from the authentication cookie name.

            Dim session As System.Web.HttpCookie
            session = context.Request.Cookies.Item(Me.Application("SessionCookieName"))
            If session IsNot Nothing Then
                Return session.Value
            End If
        End If

        Return MyBase.GetVaryByCustomString(context, arg)
    End Function
End Class
