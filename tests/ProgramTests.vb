''' <summary>src/ started as the README starts it: thread model 0, legacy bases at their default.</summary>
Public Class DefaultSite
    Implements IDisposable

    ''' <summary>
    ''' The class fixture shares this site across every test of ProgramTests, so the server starts
    ''' only once.
    ''' </summary>
    Public ReadOnly Site As StartedSite

    Public Sub New()
        Const SITES As String = "SOFTWARE\CylaTia\CylaTia\Services\WebMail\Sites\"
        ' Site keys use the Host header as it is sent, so the second host carries its port in the
        ' key name.
        TestRegistry.SetValues(SITES & "mail.example.org", "Base Name", "enterprise", "Language", "FR")
        TestRegistry.SetValues(SITES & "old.example.org:18080", "Base Name", "hoodoo")
        TestRegistry.SetValues(SITES & "other.example.org", "Base Name", "mondo", "Language", "DE")
        ' Deleting "Expire Legacy Bases" leaves legacy bases at their default, under which they
        ' redirect instead of being refused; a value left behind by AsyncSiteTests would otherwise
        ' change these tests.
        TestRegistry.SetValues("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Expire Legacy Bases", Nothing)
        ' With no site folder, the start script runs src/ as it stands.
        Site = New StartedSite(18080)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Dispose()
    End Sub

End Class

''' <summary>
''' The default page, the skins and legacy base checks and the XMPP proxy, through the started
''' program.
''' </summary>
Public Class ProgramTests
    Implements IClassFixture(Of DefaultSite)

    Private ReadOnly oSite As StartedSite

    Public Sub New(ByVal oFixture As DefaultSite)
        oSite = oFixture.Site
    End Sub

    <Fact>
    Public Sub DefaultPage_RedirectsToTheLoginOfTheHostsSite()
        ' A base with language FR goes to lang/FR/Forms, hoodoo with no language goes to EN
        ' without Forms, mondo with DE still gets lang/sys, and an unknown host falls back to base
        ' "default" with EN.
        Assert.EndsWith("/enterprise/lang/FR/Forms/login.aspx", oSite.Fetch("GET", "/", "mail.example.org").Location)
        Assert.EndsWith("/hoodoo/lang/EN/login.aspx", oSite.Fetch("GET", "/", "old.example.org:18080").Location)
        Assert.EndsWith("/mondo/lang/sys/login.aspx", oSite.Fetch("GET", "/", "other.example.org").Location)
        Assert.EndsWith("/default/lang/EN/Forms/login.aspx", oSite.Fetch("GET", "/", "unknown.example.org").Location)
    End Sub

    <Fact>
    Public Sub Skins_RefusesScriptFiles()
        ' A script under skins is refused while the default page still redirects, so the refusal
        ' depends on the folder, not on every .aspx.
        Assert.Equal(403, oSite.Fetch("GET", "/skins/blue/x.aspx").Status)
        Assert.Equal(302, oSite.Fetch("GET", "/default.aspx").Status)
    End Sub

    <Fact>
    Public Sub LegacyBase_RedirectsToMondoByDefault()
        Dim oAnswer As StartedSite.Answer = oSite.Fetch("GET", "/hoodoo/lang/sys/login.aspx")
        Assert.Equal(302, oAnswer.Status)
        ' The path after the base is kept, and only the base changes from hoodoo to mondo.
        Assert.EndsWith("/mondo/lang/sys/login.aspx", oAnswer.Location)
    End Sub

    <Fact>
    Public Sub XmppBind_IsProxiedOnTheRequestThread()
        ' The fake service listens on the port that web.config names, so it must be running before
        ' the POST and closed before the refused case.
        Using oService As New XmppService
            Dim oAnswer As StartedSite.Answer = oSite.Fetch("POST", "/xmpp/http-bind", Nothing, "<body rid='1'/>")
            Assert.Equal(200, oAnswer.Status)
            Assert.Equal("<echo><body rid='1'/></echo>", oAnswer.Body)

            ' A POST elsewhere is not proxied.
            oService.LastBody = Nothing
            ' A POST to the default page still gets that page's redirect and reaches no service,
            ' so only http-bind is proxied.
            Assert.Equal(302, oSite.Fetch("POST", "/default.aspx", Nothing, "<body rid='2'/>").Status)
            Assert.Null(oService.LastBody)
        End Using

        ' Nothing listens after Dispose, so the failed connection comes back as 403 with the error
        ' message in the body.
        Dim oRefused As StartedSite.Answer = oSite.Fetch("POST", "/xmpp/http-bind", Nothing, "<body rid='3'/>")
        Assert.Equal(403, oRefused.Status)
        Assert.Contains("Connection refused", oRefused.Body)
    End Sub

End Class

''' <summary>
''' The XMPP proxy and the legacy base check on copies of src/ with thread models 1 and 2, and
''' legacy bases expired (2).
''' </summary>
Public Class AsyncSiteTests

    <Fact>
    Public Sub XmppBindIsProxiedOnThePool_AndAnsweredBeforeTheRequestCompletes()
        ' Each site gets its own port so it does not clash with the fixture's site; thread model 1
        ' proxies on the pool.
        Using oSite As New StartedSite(18081, StartedSite.CopySite(1))
            Using oService As New XmppService
                Assert.Equal("<echo><body rid='5'/></echo>", oSite.Fetch("POST", "/xmpp/http-bind", Nothing, "<body rid='5'/>").Body)
            End Using
            ' Once the service has stopped, the pool model also answers 403.
            Assert.Equal(403, oSite.Fetch("POST", "/xmpp/http-bind", Nothing, "<body rid='6'/>").Status)
        End Using
    End Sub

    <Fact>
    Public Sub XmppBindIsProxiedByTheAsyncHandler_AndLegacyBaseIsForbidden()
        ' Value 2 expires legacy bases for this site, and DefaultSite deletes the value again
        ' before its own site starts.
        TestRegistry.SetValues("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Expire Legacy Bases", "2")
        Using oSite As New StartedSite(18082, StartedSite.CopySite(2)), oService As New XmppService
            Dim oAnswer As StartedSite.Answer = oSite.Fetch("POST", "/xmpp/http-bind", Nothing, "<body rid='4'/>")
            Assert.Equal("<echo><body rid='4'/></echo>", oAnswer.Body)
            ' LastBody shows that the body reached the service unchanged.
            Assert.Equal("<body rid='4'/>", oService.LastBody)
            ' A GET passes through the async handler untouched and gets the default page's
            ' redirect.
            Assert.Equal(302, oSite.Fetch("GET", "/").Status)

            ' With legacy bases expired, the same path that redirects under the default now gets
            ' 403.
            Assert.Equal(403, oSite.Fetch("GET", "/hoodoo/lang/sys/login.aspx").Status)
        End Using
    End Sub

End Class
