Imports System.Xml.Linq

''' <summary>
''' Every test shares the one Site started by the "site" collection fixture. Settings stored through
''' the settings page stay in the portal's memory, so each test that reads module 2 sets every
''' option it depends on.
''' </summary>
<Collection("site")>
Public Class ModuleTests
    Private Const TabPage As String = "Default.aspx?TabID=1"
    Private Const Feed As String = "DesktopModules/CYVANIXRSSFeed/RSSGen.aspx"
    ''' <summary>
    ''' "&amp;amp;" because the tests match the raw HTML of the tab page, where the link's ampersand
    ''' is encoded.
    ''' </summary>
    Private Const FeedLink1 As String = "RSSGen.aspx?ModuleID=1&amp;TabID=1"
    Private Const FeedLink2 As String = "RSSGen.aspx?ModuleID=2&amp;TabID=1"

    ''' <summary>
    ''' SignIn posts the name as both user name and password; the Browser's cookie container then
    ''' carries the forms sign-in into later requests.
    ''' </summary>
    Private Shared Function SignedIn(ByVal name As String) As Browser
        Dim b As New Browser
        b.SignIn(name)
        Return b
    End Function

    ' Stores module 2's settings as host, through the settings page.
    Private Shared Sub SetModule2(ByVal changes As Dictionary(Of String, String))
        ' Submit first reads the page, so fields not named in changes are posted back with their
        ' current values.
        SignedIn("host").Submit("Settings.aspx?ModuleID=2", "cmdUpdate", changes)
    End Sub

    <Fact>
    Public Sub TabPageShowsEachModulesFeedLinkToWhoMayViewIt()
        ' A fresh Browser sends no sign-in cookie, so CanViewModule admits only modules whose
        ' ViewRoles is "All Users"; module 1 is expected to be one of them and module 2 not.
        Dim anonymous = New Browser().GetPage(TabPage)
        Assert.Contains(FeedLink1, anonymous)
        Assert.DoesNotContain(FeedLink2, anonymous)
        Dim registered = SignedIn("admin").GetPage(TabPage)
        Assert.Contains(FeedLink1, registered)
        Assert.Contains(FeedLink2, registered)
    End Sub

    <Fact>
    Public Sub SettingsShowDefaultsThenStoreWhatIsEnteredTrimmed()
        Dim host = SignedIn("host")
        ' Names carry the settings control's "ctl01$" prefix; unchecked boxes are left out, so
        ' ContainsKey tells a box's state.
        Dim fields = Browser.FormFields(host.GetPage("Settings.aspx?ModuleID=1"))
        Assert.Equal("CYVANIX RSS Feed", fields("ctl01$txtFeedRootTitle"))
        Assert.Equal("You do not have permissions for this RSS Feed", fields("ctl01$txtNoPerms"))
        Assert.Equal("", fields("ctl01$txtSQLQuery"))
        Assert.True(fields.ContainsKey("ctl01$chkTitle") AndAlso fields.ContainsKey("ctl01$chkUTCConvert"))
        Assert.False(fields.ContainsKey("ctl01$chkPubDate") OrElse fields.ContainsKey("ctl01$chkSecurity"))

        ' Keys match by name suffix, and Nothing drops chkTitle so it posts unchecked; the page
        ' returned follows the update's redirect, so its fields show what was stored.
        fields = Browser.FormFields(host.Submit("Settings.aspx?ModuleID=1", "cmdUpdate", New Dictionary(Of String, String) From {
            {"txtFeedRootTitle", "  News  "}, {"txtSQLQuery", " SELECT 1 "}, {"txtUTMMedium", " rss"},
            {"chkTitle", Nothing}, {"chkPubDate", "on"}}))
        Assert.Equal("News", fields("ctl01$txtFeedRootTitle"))
        Assert.Equal("SELECT 1", fields("ctl01$txtSQLQuery"))
        Assert.Equal("rss", fields("ctl01$txtUTMMedium"))
        Assert.False(fields.ContainsKey("ctl01$chkTitle"))
        Assert.True(fields.ContainsKey("ctl01$chkPubDate"))
    End Sub

    <Fact>
    Public Sub SqlBoxIsEnabledForSuperUserOnly()
        ' Only the first textarea's opening tag is checked; "host" is expected in appSettings
        ' SuperUsers and "admin" not.
        Assert.DoesNotContain("disabled", Regex.Match(SignedIn("host").GetPage("Settings.aspx?ModuleID=1"), "<textarea[^>]*>").Value)
        Assert.Contains("disabled", Regex.Match(SignedIn("admin").GetPage("Settings.aspx?ModuleID=1"), "<textarea[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub FeedWithoutModuleIdRedirectsToTabPage()
        Dim b As New Browser
        ' "x" is not a module number; LastUrl is where HttpClient ended after following the
        ' redirect.
        b.GetPage(Feed & "?ModuleID=x")
        Assert.EndsWith("/" & TabPage, b.LastUrl.ToString())
    End Sub

    <Fact>
    Public Sub SecuredFeedRedirectsWithoutTabIdAndGivesNoPermissionsItemToWhoMayNotView()
        SetModule2(New Dictionary(Of String, String) From {{"chkSecurity", "on"}, {"chkTitle", "on"}, {"chkDescription", "on"}, {"txtFeedRootTitle", "Members"}, {"txtNoPerms", "Sign in first"}})
        Dim b As New Browser
        b.GetPage(Feed & "?ModuleID=2")
        ' Even a valid ModuleID redirects when TabID is missing.
        Assert.EndsWith("/" & TabPage, b.LastUrl.ToString())

        ' The anonymous reader gets a single item holding txtNoPerms, under a title that joins
        ' PortalName and the root title.
        Dim channel = XDocument.Parse(b.GetPage(Feed & "?ModuleID=2&TabID=1")).Root.Element("channel")
        Assert.Equal("Example Portal - Members", channel.Element("title").Value)
        Assert.Equal("Sign in first", channel.Element("item").Element("title").Value)
        Assert.Single(channel.Elements("item"))
        ' Module 2 is not on tab 2.
        channel = XDocument.Parse(SignedIn("admin").GetPage(Feed & "?ModuleID=2&TabID=2")).Root.Element("channel")
        ' Signing in is not enough here: GetModule returns Nothing for a tab the module is not on,
        ' so CanViewModule refuses.
        Assert.Equal("Sign in first", channel.Element("item").Element("description").Value)
    End Sub

    ' Module 2's feed channel, with its query over the test rows and the given settings, as the reader reads it.
    Private Shared Function ReadModule2(ByVal settings As Dictionary(Of String, String), ByVal reader As Browser) As XElement
        ' This also adds the query to the caller's dictionary. ORDER BY Id puts "First" (Id 1)
        ' ahead of "Second", though "Second" was inserted first.
        settings("txtSQLQuery") = "SELECT * FROM Items ORDER BY Id"
        SetModule2(settings)
        Return XDocument.Parse(reader.GetPage(Feed & "?ModuleID=2&TabID=1")).Root.Element("channel")
    End Function

    <Fact>
    Public Sub SecuredFeedListsRowsWithEveryOptionOnToSignedInReader()
        Dim reader = SignedIn("admin")
        Dim dc As XNamespace = "http://purl.org/dc/elements/1.1/"
        Dim channel = ReadModule2(New Dictionary(Of String, String) From {
            {"chkSecurity", "on"}, {"chkTitle", "on"}, {"chkDescription", "on"}, {"chkLink", "on"}, {"chkPubDate", "on"},
            {"chkCreator", "on"}, {"chkCategory", "on"}, {"chkImageURL", "on"}, {"chkUTCConvert", "on"},
            {"txtUTMSource", "news"}, {"txtUTMMedium", "rss"}}, reader)
        Dim rows = channel.Elements("item").ToList()

        Assert.Equal({"First", "Second"}, rows.Select(Function(item) item.Element("title").Value))
        Assert.Equal("One<br /><a href=""http://example.com/1""><img src=""http://example.com/1.png"" height=""40"" width=""60"" /></a>",
                     rows(0).Element("description").Value)
        Assert.Equal("Two", rows(1).Element("description").Value)
        ' The UTM pair follows "?" on a link without a query and "&" on one with a query.
        Assert.Equal("http://example.com/1?utm_source=news&utm_medium=rss", rows(0).Element("link").Value)
        Assert.Equal("http://example.com/2?id=2&utm_source=news&utm_medium=rss", rows(1).Element("link").Value)
        ' The site runs with TZ Asia/Kolkata (UTC+5:30), so the stored 10:00:00 converts to 04:30
        ' GMT.
        Assert.Equal("Tue, 01 Dec 2026 04:30:00 GMT", rows(0).Element("pubDate").Value)
        Assert.Equal("Ann", rows(0).Element(dc + "creator").Value)
        Assert.Equal("News", rows(0).Element("category").Value)
        ' NULL columns: empty texts, no image and no pubDate.
        Assert.Equal({"", ""}, {rows(1).Element(dc + "creator").Value, rows(1).Element("category").Value})
        Assert.Null(rows(1).Element("pubDate"))
        ' The channel link is the request's authority plus the trimmed application path, followed
        ' by the UTM query.
        Assert.Equal("http://127.0.0.1:8080?utm_source=news&utm_medium=rss", channel.Element("link").Value)
    End Sub

    <Fact>
    Public Sub OptionsOffLeaveTheirElementsOutAndDatesLocal()
        Dim rows = ReadModule2(New Dictionary(Of String, String) From {
            {"chkSecurity", Nothing}, {"chkTitle", Nothing}, {"chkDescription", "on"}, {"chkLink", Nothing}, {"chkPubDate", "on"},
            {"chkCreator", Nothing}, {"chkCategory", Nothing}, {"chkImageURL", Nothing}, {"chkUTCConvert", Nothing}}, New Browser).Elements("item").ToList()

        ' Security is off, so an anonymous reader gets rows, each holding only the two elements
        ' whose options stay on.
        Assert.Equal({"description", "pubDate"}, rows(0).Elements().Select(Function(e) e.Name.LocalName))
        Assert.Equal("One", rows(0).Element("description").Value)
        ' Without UTC conversion the local 10:00 is written unchanged, still labelled GMT.
        Assert.Equal("Tue, 01 Dec 2026 10:00:00 GMT", rows(0).Element("pubDate").Value)
    End Sub
End Class
