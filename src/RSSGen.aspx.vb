Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Security
Imports DotNetNuke.Security.Permissions
Imports System.Web
Imports System.Xml
Imports System.Data.SqlClient

''' <summary>
''' Serves an RSS 2.0 document built from the rows of a SQL query stored in one module's settings.
''' Page_Load calls ReadQueryString to get the module and tab ids from the request, loads that
''' module's settings and decides whether the caller may view the feed. It then writes the channel,
''' plus either one item per row or a single refusal item, into an in-memory XML writer and sends
''' the result once at the end. AddUTMTags reads the two UTM fields, so Page_Load has to fill them
''' from settings before any link is written.
''' </summary>
Public Class RSSGen
    Inherits System.Web.UI.Page

#Region "Controls"


#End Region

#Region "Private Members"

    ''' <summary>
    ''' Null.NullInteger means the id was not supplied; Page_Load redirects away when the module id
    ''' keeps this value.
    ''' </summary>
    Private m_moduleID As Integer = Null.NullInteger
    Private m_tabID As Integer = Null.NullInteger
    ''' <summary>
    ''' Set in Page_Load and read there to choose between writing query rows and writing the refusal
    ''' item.
    ''' </summary>
    Private bl_ViewPerms As Boolean = False
    ''' <summary>
    ''' Filled from module settings in Page_Load and read by AddUTMTags; an empty value leaves that
    ''' tag out.
    ''' </summary>
    Private txtUTMSource As String
    Private txtUTMMedium As String

#End Region

    ''' <summary>
    ''' Only non-empty numeric values are taken; anything else leaves the field at Null.NullInteger.
    ''' Request(...) also searches form fields, cookies and server variables, not only the query
    ''' string.
    ''' </summary>
    Private Sub ReadQueryString()
        'ModuleID
        If Request("ModuleID") <> "" AndAlso IsNumeric(Request("ModuleID")) Then
            m_moduleID = Convert.ToInt32(Request("ModuleID"))
        End If
        'TabID
        If Request("TabID") <> "" AndAlso IsNumeric(Request("TabID")) Then
            m_tabID = Convert.ToInt32(Request("TabID"))
        End If
    End Sub

    ''' <summary>
    ''' Appends utm_source, then utm_medium. The separator starts as "?" unless the link already has
    ''' one, and becomes "&amp;" after each tag. Example: source "feed" and medium "rss" turn
    ''' "/page?id=3" into "/page?id=3&amp;utm_source=feed&amp;utm_medium=rss", and "/page" into
    ''' "/page?utm_source=feed&amp;utm_medium=rss".
    ''' </summary>
    Private Function AddUTMTags(ByVal inLink As String) As String

        Dim returnvalue As String = inLink
        Dim startChar As String = "?"
        'Check to see if the querystring already has other options
        If InStr(inLink, "?") > 0 Then
            startChar = "&"
        End If
        If txtUTMSource <> "" Then
            returnvalue &= startChar & "utm_source=" & txtUTMSource
            startChar = "&"
        End If
        If txtUTMMedium <> "" Then
            returnvalue &= startChar & "utm_medium=" & txtUTMMedium
            startChar = "&"
        End If

        Return returnvalue

    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim _portalSettings As PortalSettings = CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)
        ReadQueryString()

        If m_moduleID = Null.NullInteger Then
            ' Passing True ends the response here, so the rest of the method never runs without a
            ' module id.
            Response.Redirect(NavigateURL(), True)
        End If

        Dim objModules As New DotNetNuke.Entities.Modules.ModuleController
        Dim RSSSettings As System.Collections.Hashtable = objModules.GetModuleSettings(m_moduleID)

        'Check if the feed is available to this listing only
        Dim rsssecurity As Boolean
        ' Every setting below follows this pattern: blank text falls back to a fixed default,
        ' otherwise the text is converted. A missing key gives Nothing, which VB compares as equal
        ' to "", so absent keys also take the default.
        If CStr(RSSSettings("rsssecurity")) <> "" Then
            rsssecurity = CBool(RSSSettings("rsssecurity"))
        Else
            rsssecurity = False
        End If
        ' With security on, a tab id is required and the current user's view right on that module
        ' decides. With it off, everyone may view.
        If rsssecurity = True Then
            'Check to see if the tab is still active
            If m_tabID = Null.NullInteger Then
                Response.Redirect(NavigateURL(), True)
            End If

            Dim objModule As DotNetNuke.Entities.Modules.ModuleInfo = objModules.GetModule(m_moduleID, m_tabID, False)

            'Check current User for View access
            If ModulePermissionController.CanViewModule(objModule) Then
                bl_ViewPerms = True
            Else
                bl_ViewPerms = False
            End If
        Else
            bl_ViewPerms = True
        End If

        ' Defaults: title, description, link and UTC conversion on; publish date, creator,
        ' category and image off.
        Dim rssfeedroottitle As String
        If CStr(RSSSettings("rssfeedroottitle")) <> "" Then
            rssfeedroottitle = CStr(RSSSettings("rssfeedroottitle"))
        Else
            rssfeedroottitle = "CYVANIX RSS Feed"
        End If

        Dim rssfeedrootdescrip As String
        If CStr(RSSSettings("rssfeedrootdescription")) <> "" Then
            rssfeedrootdescrip = CStr(RSSSettings("rssfeedrootdescription"))
        Else
            rssfeedrootdescrip = "RSS Feed by CYVANIX. Outputs an RSS feed based on a defined SQL Query."
        End If

        Dim rssfeedtitle As Boolean
        If CStr(RSSSettings("rssfeedtitle")) <> "" Then
            rssfeedtitle = CBool(RSSSettings("rssfeedtitle"))
        Else
            rssfeedtitle = True
        End If

        Dim rssfeeddescrip As Boolean
        If CStr(RSSSettings("rssfeeddescription")) <> "" Then
            rssfeeddescrip = CBool(RSSSettings("rssfeeddescription"))
        Else
            rssfeeddescrip = True
        End If

        Dim rssfeedlink As Boolean
        If CStr(RSSSettings("rssfeedlink")) <> "" Then
            rssfeedlink = CBool(RSSSettings("rssfeedlink"))
        Else
            rssfeedlink = True
        End If

        Dim rssfeedpubdate As Boolean
        If CStr(RSSSettings("rssfeedpubdate")) <> "" Then
            rssfeedpubdate = CBool(RSSSettings("rssfeedpubdate"))
        Else
            rssfeedpubdate = False
        End If

        Dim rssfeedcreator As Boolean
        If CStr(RSSSettings("rssfeedcreator")) <> "" Then
            rssfeedcreator = CBool(RSSSettings("rssfeedcreator"))
        Else
            rssfeedcreator = False
        End If

        Dim rssfeedcategory As Boolean
        If CStr(RSSSettings("rssfeedcategory")) <> "" Then
            rssfeedcategory = CBool(RSSSettings("rssfeedcategory"))
        Else
            rssfeedcategory = False
        End If

        Dim rssimageurl As Boolean
        If CStr(RSSSettings("rssimageurl")) <> "" Then
            rssimageurl = CBool(RSSSettings("rssimageurl"))
        Else
            rssimageurl = False
        End If

        ' An empty query means viewers get a channel with no items at all.
        Dim rssfeedSQLquery As String
        If CStr(RSSSettings("rssfeedsqlquery")) <> "" Then
            rssfeedSQLquery = CStr(RSSSettings("rssfeedsqlquery"))
        Else
            rssfeedSQLquery = ""
        End If

        Dim rssfeednoviewperms As String
        If CStr(RSSSettings("rssnoviewperms")) <> "" Then
            rssfeednoviewperms = CStr(RSSSettings("rssnoviewperms"))
        Else
            rssfeednoviewperms = "You do not have permissions for this RSS Feed"
        End If

        Dim rssutcconvert As Boolean
        If CStr(RSSSettings("rssutcconvert")) <> "" Then
            rssutcconvert = CBool(RSSSettings("rssutcconvert"))
        Else
            rssutcconvert = True
        End If

        'UTM Values
        If CStr(RSSSettings("rssutmsource")) <> "" Then
            txtUTMSource = CStr(RSSSettings("rssutmsource"))
        Else
            txtUTMSource = ""
        End If
        If CStr(RSSSettings("rssutmmedium")) <> "" Then
            txtUTMMedium = CStr(RSSSettings("rssutmmedium"))
        Else
            txtUTMMedium = ""
        End If

        ' The feed is built in a StringWriter and written in one call at the end, so no partial
        ' body is sent if an exception is raised part way.
        Response.ContentType = "text/xml"
        Response.ContentEncoding = System.Text.Encoding.UTF8

        Dim stringFeed As New System.IO.StringWriter
        Dim xmlFeed As New XmlTextWriter(stringFeed)

        xmlFeed.WriteStartElement("rss")
        xmlFeed.WriteAttributeString("version", "2.0")
        xmlFeed.WriteAttributeString("xmlns:wfw", "http://wellformedweb.org/CommentAPI/")
        xmlFeed.WriteAttributeString("xmlns:slash", "http://purl.org/rss/1.0/modules/slash/")
        xmlFeed.WriteAttributeString("xmlns:dc", "http://purl.org/dc/elements/1.1/")
        xmlFeed.WriteAttributeString("xmlns:trackback", "http://madskills.com/public/xml/rss/module/trackback/")

        'RSS Channel
        xmlFeed.WriteStartElement("channel")
        ' Joins the portal name and the configured title, for example "My Site - News".
        xmlFeed.WriteElementString("title", _portalSettings.PortalName & " - " & rssfeedroottitle)

        'Determine the http path for the root link
        Dim FeedLink As String
        If _portalSettings.PortalAlias.HTTPAlias.IndexOf("http://") = -1 Then
            FeedLink = "http://" & _portalSettings.PortalAlias.HTTPAlias
        Else
            FeedLink = _portalSettings.PortalAlias.HTTPAlias
        End If

        xmlFeed.WriteElementString("link", AddUTMTags(FeedLink))
        xmlFeed.WriteElementString("description", rssfeedrootdescrip)
        xmlFeed.WriteElementString("ttl", "60")

        ' Three outcomes: a viewer with a query gets one item per row, a viewer without a query
        ' gets an empty channel, and a non-viewer gets a single refusal item whatever the query.
        If bl_ViewPerms = True AndAlso rssfeedSQLquery <> "" Then

            'RSS Items (none while no query is set)
            Dim cyvanixRSS As New RSSDB
            ' The reader must expose the columns named below for each enabled element. Try/Finally
            ' closes it even if writing fails mid-row.
            Dim RSS_rowset As SqlDataReader = cyvanixRSS.GetRows(rssfeedSQLquery)
            Try

                While RSS_rowset.Read()

                    xmlFeed.WriteStartElement("item")
                    If rssfeedtitle = True Then
                        xmlFeed.WriteElementString("title", RSS_rowset.Item("Title").ToString())
                    End If

                    Dim fullImage As String = ""
                    If rssimageurl = True Then
                        ' ToString of a DBNull is empty, and VB treats empty as equal to Nothing,
                        ' so a null or blank image URL adds no image. Height and width are
                        ' optional attributes handled the same way.
                        If RSS_rowset.Item("ImageURL").ToString() <> Nothing Then
                            fullImage = "<br /><a href=""" _
                                        & RSS_rowset.Item("Link").ToString() & """><img src=""" _
                                        & RSS_rowset.Item("ImageURL").ToString() & """"
                            If RSS_rowset.Item("ImageHeight").ToString() <> Nothing Then
                                fullImage &= " height=""" & RSS_rowset.Item("ImageHeight").ToString() & """"
                            End If
                            If RSS_rowset.Item("ImageWidth").ToString() <> Nothing Then
                                fullImage &= " width=""" & RSS_rowset.Item("ImageWidth").ToString() & """"
                            End If
                            fullImage &= " /></a>"
                        End If
                    End If
                    If rssfeeddescrip = True Then
                        ' The image markup is appended to the description text, and the writer
                        ' escapes it as text, so feed readers receive it as encoded HTML.
                        xmlFeed.WriteElementString("description", RSS_rowset.Item("Description").ToString() & fullImage)
                    End If
                    If rssfeedlink = True Then
                        xmlFeed.WriteElementString("link", AddUTMTags(RSS_rowset.Item("Link").ToString()))
                    End If
                    ' A null PubDate skips the element. Format "r" gives an RFC 1123 date and does
                    ' no conversion itself. With conversion on, the value is treated as server
                    ' local time and shifted to UTC first.
                    If rssfeedpubdate = True AndAlso Not IsDBNull(RSS_rowset.Item("PubDate")) Then
                        If rssutcconvert = True Then
                            xmlFeed.WriteElementString("pubDate", CDate(RSS_rowset.Item("PubDate")).ToUniversalTime.ToString("r"))
                        Else
                            xmlFeed.WriteElementString("pubDate", CDate(RSS_rowset.Item("PubDate")).ToString("r"))
                        End If
                    End If
                    If rssfeedcreator = True Then
                        ' The dc prefix matches the namespace attribute declared on the rss
                        ' element.
                        xmlFeed.WriteElementString("dc:creator", RSS_rowset.Item("Creator").ToString())
                    End If
                    If rssfeedcategory = True Then
                        xmlFeed.WriteElementString("category", RSS_rowset.Item("Category").ToString())
                    End If
                    xmlFeed.WriteEndElement()

                End While

            Finally
                RSS_rowset.Close()
            End Try

        ElseIf bl_ViewPerms = False Then
            ' The refusal item reuses the title, description, link and date switches. Creator and
            ' category are never written here, and the link gets no UTM tags.
            xmlFeed.WriteStartElement("item")
            If rssfeedtitle = True Then
                xmlFeed.WriteElementString("title", rssfeednoviewperms)
            End If
            If rssfeeddescrip = True Then
                xmlFeed.WriteElementString("description", rssfeednoviewperms)
            End If
            If rssfeedlink = True Then
                xmlFeed.WriteElementString("link", FeedLink)
            End If
            If rssfeedpubdate = True Then
                ' Uses the current time, since there is no row to take a date from.
                xmlFeed.WriteElementString("pubDate", Date.Now.ToUniversalTime.ToString("r"))
            End If
            xmlFeed.WriteEndElement()

        End If


        ' Closes channel, then rss, matching the two start elements opened above.
        xmlFeed.WriteEndElement()
        xmlFeed.WriteEndElement()

        Response.Write(stringFeed.ToString())

    End Sub

End Class
