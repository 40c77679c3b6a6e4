' Backs the settings panel of an RSS feed module by copying stored module settings into text boxes
' and check boxes, then writing them back. LoadSettings runs on the first, non-postback request.
' It fills each control from the module's Settings table and falls back to a fixed default when a
' key is missing or empty. UpdateSettings reads the same controls and stores each value under the
' same key through ModuleController, so the key strings in both methods must stay identical. Check
' boxes round-trip as the text True or False.
Imports DotNetNuke
Imports DotNetNuke.Entities
Imports DotNetNuke.Services

''' <summary>
''' Settings, ModuleId and UserInfo used below come from ModuleSettingsBase, and LoadSettings and
''' UpdateSettings override its hooks.
''' </summary>
Public MustInherit Class Settings
    Inherits Entities.Modules.ModuleSettingsBase

    ''' <summary>
    ''' Each LabelControl named pl... captions the input declared right after it. The inputs are
    ''' filled in LoadSettings and read back in UpdateSettings.
    ''' </summary>
    Protected WithEvents plFeedTitle As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents txtFeedRootTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents plFeedDescription As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents txtFeedRootDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents plTitle As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkTitle As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plDescription As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkDescription As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plLink As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkLink As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plPubDate As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkPubDate As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plCreator As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkCreator As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plCategory As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkCategory As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plImageURL As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkImageURL As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plSQLQuery As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents txtSQLQuery As System.Web.UI.WebControls.TextBox
    Protected WithEvents plSecurity As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkSecurity As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plNoPerms As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents txtNoPerms As System.Web.UI.WebControls.TextBox
    Protected WithEvents plUTCConvert As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents chkUTCConvert As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plUTMSource As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents txtUTMSource As System.Web.UI.WebControls.TextBox
    Protected WithEvents plUTMMedium As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents txtUTMMedium As System.Web.UI.WebControls.TextBox

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Turns stored strings into control state, one key at a time, with a default for each key that
    ''' has no value.
    ''' </summary>
    Public Overrides Sub LoadSettings()
        ' Runs only on the first request, so the values a user has just posted back are not
        ' overwritten before UpdateSettings reads them.
        If Not Page.IsPostBack Then

            ' Only super users can edit the SQL query text box; for everyone else it is shown but
            ' disabled.
            If UserInfo.IsSuperUser Then
                txtSQLQuery.Enabled = True
            Else
                txtSQLQuery.Enabled = False
            End If
            ' A missing key and an empty stored string both take the default. For example, a title
            ' saved as spaces is trimmed to an empty string on save, so the default title appears
            ' on the next load.
            If Settings("rssfeedroottitle") <> "" Then
                txtFeedRootTitle.Text = Settings("rssfeedroottitle")
            Else
                txtFeedRootTitle.Text = "CYVANIX RSS Feed"
            End If
            If Settings("rssfeedrootdescription") <> "" Then
                txtFeedRootDescription.Text = Settings("rssfeedrootdescription")
            Else
                txtFeedRootDescription.Text = "RSS Feed by CYVANIX. Outputs an RSS feed based on a defined SQL Query."
            End If
            If Settings("rssfeedtitle") <> "" Then
                ' The stored text True or False, written by UpdateSettings, is converted
                ' implicitly to Boolean here, so any other non-empty text would fail the
                ' conversion.
                chkTitle.Checked = Settings("rssfeedtitle")
            Else
                chkTitle.Checked = True
            End If
            If Settings("rssfeeddescription") <> "" Then
                chkDescription.Checked = Settings("rssfeeddescription")
            Else
                chkDescription.Checked = True
            End If
            If Settings("rssfeedlink") <> "" Then
                chkLink.Checked = Settings("rssfeedlink")
            Else
                chkLink.Checked = True
            End If
            ' Title, description, link and UTC conversion default to checked. Publication date,
            ' creator, category, image URL and security default to unchecked.
            If Settings("rssfeedpubdate") <> "" Then
                chkPubDate.Checked = Settings("rssfeedpubdate")
            Else
                chkPubDate.Checked = False
            End If
            If Settings("rssfeedcreator") <> "" Then
                chkCreator.Checked = Settings("rssfeedcreator")
            Else
                chkCreator.Checked = False
            End If
            If Settings("rssfeedcategory") <> "" Then
                chkCategory.Checked = Settings("rssfeedcategory")
            Else
                chkCategory.Checked = False
            End If
            If Settings("rssimageurl") <> "" Then
                chkImageURL.Checked = Settings("rssimageurl")
            Else
                chkImageURL.Checked = False
            End If
            ' With no stored query the box stays empty; both branches give the same result for an
            ' empty value.
            If Settings("rssfeedsqlquery") <> "" Then
                txtSQLQuery.Text = Settings("rssfeedsqlquery")
            Else
                txtSQLQuery.Text = ""
            End If
            If Settings("rsssecurity") <> "" Then
                chkSecurity.Checked = Settings("rsssecurity")
            Else
                chkSecurity.Checked = False
            End If
            ' Text entered for users without view permission; a fixed message is used when none is
            ' stored.
            If Settings("rssnoviewperms") <> "" Then
                txtNoPerms.Text = Settings("rssnoviewperms")
            Else
                txtNoPerms.Text = "You do not have permissions for this RSS Feed"
            End If
            If Settings("rssutcconvert") <> "" Then
                chkUTCConvert.Checked = Settings("rssutcconvert")
            Else
                chkUTCConvert.Checked = True
            End If
            ' The UTM source and medium values default to empty, matching what an empty saved
            ' value reloads as.
            If Settings("rssutmsource") <> "" Then
                txtUTMSource.Text = Settings("rssutmsource")
            Else
                txtUTMSource.Text = ""
            End If
            If Settings("rssutmmedium") <> "" Then
                txtUTMMedium.Text = Settings("rssutmmedium")
            Else
                txtUTMMedium.Text = ""
            End If

        End If
    End Sub


    ''' <summary>
    ''' Writes every control's current value as a module setting, one call per key, in the same
    ''' order the keys are read in LoadSettings.
    ''' </summary>
    Public Overrides Sub UpdateSettings()
        Dim objModules As New Entities.Modules.ModuleController
        Try
            ' Text values are trimmed before storing, so a title entered as "  My Feed " is saved
            ' as "My Feed".
            objModules.UpdateModuleSetting(ModuleId, "rssfeedroottitle", txtFeedRootTitle.Text.Trim)
            objModules.UpdateModuleSetting(ModuleId, "rssfeedrootdescription", txtFeedRootDescription.Text.Trim)
            ' Boolean.ToString gives True or False, the exact text that LoadSettings converts back
            ' into a Checked state.
            objModules.UpdateModuleSetting(ModuleId, "rssfeedtitle", chkTitle.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssfeeddescription", chkDescription.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssfeedlink", chkLink.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssfeedpubdate", chkPubDate.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssfeedcreator", chkCreator.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssfeedcategory", chkCategory.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssimageurl", chkImageURL.Checked.ToString)
            ' The query text is saved from the box whatever its enabled state, trimmed like the
            ' other text fields.
            objModules.UpdateModuleSetting(ModuleId, "rssfeedsqlquery", txtSQLQuery.Text.Trim)
            objModules.UpdateModuleSetting(ModuleId, "rsssecurity", chkSecurity.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssnoviewperms", txtNoPerms.Text.Trim)
            objModules.UpdateModuleSetting(ModuleId, "rssutcconvert", chkUTCConvert.Checked.ToString)
            objModules.UpdateModuleSetting(ModuleId, "rssutmsource", txtUTMSource.Text.Trim)
            objModules.UpdateModuleSetting(ModuleId, "rssutmmedium", txtUTMMedium.Text.Trim)
        Catch ex As Exception
            ' Any exception is passed to the module exception handler instead of propagating.
            ' Settings written before the failing call stay stored, so a failure partway through
            ' can leave old and new values mixed.
            DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(Me, ex)
        End Try
    End Sub


End Class
