Imports System.Xml.Linq

<Collection("site")>
Public Class ModuleTests
    Private Const TabPage As String = "Default.aspx?TabID=1"
    Private Const Feed As String = "DesktopModules/CYVANIXRSSFeed/RSSGen.aspx"
    Private Const FeedLink1 As String = "RSSGen.aspx?ModuleID=1&amp;TabID=1"
    Private Const FeedLink2 As String = "RSSGen.aspx?ModuleID=2&amp;TabID=1"

    Private Shared Function SignedIn(ByVal name As String) As Browser
        Dim b As New Browser
        b.SignIn(name)
        Return b
    End Function

    ' Stores module 2's settings as host, through the settings page.
    Private Shared Sub SetModule2(ByVal changes As Dictionary(Of String, String))
        SignedIn("host").Submit("Settings.aspx?ModuleID=2", "cmdUpdate", changes)
    End Sub

    <Fact>
    Public Sub TabPageShowsEachModulesFeedLinkToWhoMayViewIt()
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
        Dim fields = Browser.FormFields(host.GetPage("Settings.aspx?ModuleID=1"))
        Assert.Equal("CYVANIX RSS Feed", fields("ctl01$txtFeedRootTitle"))
        Assert.Equal("You do not have permissions for this RSS Feed", fields("ctl01$txtNoPerms"))
        Assert.Equal("", fields("ctl01$txtSQLQuery"))
        Assert.True(fields.ContainsKey("ctl01$chkTitle") AndAlso fields.ContainsKey("ctl01$chkUTCConvert"))
        Assert.False(fields.ContainsKey("ctl01$chkPubDate") OrElse fields.ContainsKey("ctl01$chkSecurity"))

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
        Assert.DoesNotContain("disabled", Regex.Match(SignedIn("host").GetPage("Settings.aspx?ModuleID=1"), "<textarea[^>]*>").Value)
        Assert.Contains("disabled", Regex.Match(SignedIn("admin").GetPage("Settings.aspx?ModuleID=1"), "<textarea[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub FeedWithoutModuleIdRedirectsToTabPage()
        Dim b As New Browser
        b.GetPage(Feed & "?ModuleID=x")
        Assert.EndsWith("/" & TabPage, b.LastUrl.ToString())
    End Sub

    <Fact>
    Public Sub SecuredFeedRedirectsWithoutTabIdAndGivesNoPermissionsItemToWhoMayNotView()
        SetModule2(New Dictionary(Of String, String) From {{"chkSecurity", "on"}, {"txtFeedRootTitle", "Members"}, {"txtNoPerms", "Sign in first"}})
        Dim b As New Browser
        b.GetPage(Feed & "?ModuleID=2")
        Assert.EndsWith("/" & TabPage, b.LastUrl.ToString())

        Dim channel = XDocument.Parse(b.GetPage(Feed & "?ModuleID=2&TabID=1")).Root.Element("channel")
        Assert.Equal("Example Portal - Members", channel.Element("title").Value)
        Assert.Equal("Sign in first", channel.Element("item").Element("title").Value)
        Assert.Single(channel.Elements("item"))
        ' Module 2 is not on tab 2.
        channel = XDocument.Parse(SignedIn("admin").GetPage(Feed & "?ModuleID=2&TabID=2")).Root.Element("channel")
        Assert.Equal("Sign in first", channel.Element("item").Element("description").Value)
    End Sub
End Class
