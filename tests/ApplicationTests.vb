Imports System.IO
Imports System.Web

''' <summary>
''' Application_Start and the output cache's variation by session, through the application class
''' as the host creates it.
''' </summary>
Public Class ApplicationTests

    ''' <summary>
    ''' This is the key that Options builds for service "WebMail", where Application_Start reads its
    ''' options.
    ''' </summary>
    Private Const OPTIONS_KEY As String = "SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options"

    ''' <summary>
    ''' Each call runs Application_Start on a new instance, so registry values written between calls
    ''' take effect on the next start.
    ''' </summary>
    Private Shared Function StartApplication() As Global_WebMail
        Dim oApplication As New Global_WebMail
        oApplication.Application_Start(Nothing, Nothing)
        Return oApplication
    End Function

    <Fact>
    Public Sub ApplicationStart_TakesOptionsWithTheirDefaultsAndLoadsLanguages()
        ' LanguageTokens looks in this folder for application "WebMail".
        Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Language", "WebMail")
        Directory.CreateDirectory(sFolder)
        File.WriteAllText(Path.Combine(sFolder, "TT.xml"), "<language><section name=""login""><token name=""title"">Hello</token></section></language>")
        ' The asserts below fix how these values become application state: a zero MessagesPerPage
        ' comes back as 15, while a zero MarkAsReadDelay stays 0.
        TestRegistry.SetValues(OPTIONS_KEY, "MessagesPerPage", 0, "SessionTimeout", 25, "MarkAsReadDelay", 0, "NotificationStatus", 2,
                               "ForceRootPath", 1, "Editor RTL support", 1)

        Dim oState As HttpApplicationState = StartApplication().Application
        Assert.Equal(15, oState("MessagesPerPage"))
        Assert.Equal(320, oState("MessageListSize"))
        Assert.Equal(25, oState("SessionTimeout"))
        Assert.Equal(1800, oState("ScriptTimeout"))
        Assert.Equal(0, oState("MarkAsReadDelay"))
        Assert.Equal(1, oState("SelectNextMessage"))
        Assert.Equal(2, oState("CacheMode"))
        ' The editor settings come back as Long, the type GetRegistryLong returns, so they are
        ' compared with 1L, because a boxed Integer 1 would not equal them; PasteWebKitStyles is
        ' not set and shows its default.
        Assert.Equal(1L, oState("Editor_RTLSupport"))
        Assert.Equal(1L, oState("Editor_PasteWebKitStyles"))
        ' ForceRootPath 1 makes the web path empty.
        Assert.Equal("", oState("MEWebPath"))
        Dim languages = DirectCast(oState("LanguageManager"), Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))))
        ' "tt" finds the file TT.xml and "LOGIN" finds the section "login".
        Assert.Equal("Hello", languages("tt")("LOGIN")("title"))

        TestRegistry.SetValues(OPTIONS_KEY, "ForceRootPath", 0)
        ' With ForceRootPath 0 and no WebMailWebPath set, the path falls back to "/MEWebMail".
        Assert.Equal("/MEWebMail", StartApplication().Application("MEWebPath"))
        TestRegistry.SetValues(OPTIONS_KEY, "WebMailWebPath", "/mail")
        Assert.Equal("/mail", StartApplication().Application("MEWebPath"))
        ' Deleting the value keeps later starts in the same run from inheriting "/mail", because
        ' the registry is shared.
        TestRegistry.SetValues(OPTIONS_KEY, "WebMailWebPath", Nothing)
    End Sub

    <Fact>
    Public Sub GetVaryByCustomString_GivesTheSessionCookie()
        Dim oApplication As Global_WebMail = StartApplication()
        ' The request starts with no cookies, so the first lookup finds no session.
        Dim oContext As New HttpContext(New HttpRequest("default.aspx", "http://localhost/default.aspx", ""), New HttpResponse(New StringWriter))

        ' Only the "SessionID" string reads the ASP.NET_SessionId cookie, and any other string
        ' gives Nothing.
        Assert.Null(oApplication.GetVaryByCustomString(oContext, "SessionID"))
        oContext.Request.Cookies.Add(New HttpCookie("ASP.NET_SessionId", "abc123"))
        Assert.Equal("abc123", oApplication.GetVaryByCustomString(oContext, "SessionID"))
        Assert.Null(oApplication.GetVaryByCustomString(oContext, "other"))
    End Sub

End Class
