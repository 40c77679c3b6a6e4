' Stand-in for the DotNetNuke portal, the host program that loads the module (no registry serves it).
' It holds only the members that the module and this example site's own pages call. Its state: module
' settings in memory for as long as the site runs; the portal's name, its super users and its layout
' (which tab each module stands on and who may view it) in web.config's appSettings.
Imports System.Web.Security

Namespace Common.Utilities
    Public Class Null
        Public Const NullInteger As Integer = -1
    End Class
End Namespace

Namespace Common
    Public Module Globals
        ' The example portal has one tab page.
        Public Function NavigateURL() As String
            Return "~/Default.aspx?TabID=1"
        End Function
    End Module
End Namespace

Namespace Entities.Portals
    Public Class PortalAliasInfo
        Public Property HTTPAlias As String
    End Class

    Public Class PortalSettings
        Public Property PortalName As String
        Public Property PortalAlias As New PortalAliasInfo
    End Class
End Namespace

Namespace Entities.Users
    Public Class UserInfo
        ' appSettings "SuperUsers": the names of the super users, comma-separated.
        Public ReadOnly Property IsSuperUser As Boolean
            Get
                Dim name As String = HttpContext.Current.User.Identity.Name
                Return name <> "" AndAlso Array.IndexOf(ConfigurationManager.AppSettings("SuperUsers").Split(","c), name) >= 0
            End Get
        End Property
    End Class
End Namespace

Namespace Entities.Modules
    Public Class ModuleInfo
        Public Property ModuleID As Integer
        Public Property TabID As Integer
        Public Property ViewRoles As String
    End Class

    Public Class ModuleController
        Private Shared ReadOnly AllSettings As New Hashtable

        Private Shared Function Stored(ByVal ModuleId As Integer) As Hashtable
            If AllSettings(ModuleId) Is Nothing Then AllSettings(ModuleId) = New Hashtable
            Return CType(AllSettings(ModuleId), Hashtable)
        End Function

        Public Function GetModuleSettings(ByVal ModuleId As Integer) As Hashtable
            SyncLock AllSettings
                Return CType(Stored(ModuleId).Clone(), Hashtable)
            End SyncLock
        End Function

        Public Sub UpdateModuleSetting(ByVal ModuleId As Integer, ByVal SettingName As String, ByVal SettingValue As String)
            SyncLock AllSettings
                Stored(ModuleId)(SettingName) = SettingValue
            End SyncLock
        End Sub

        ' appSettings "Module<id>" = "<tab id>,<All Users or Registered Users>"; Nothing when the module is not on that tab.
        Public Function GetModule(ByVal ModuleId As Integer, ByVal TabId As Integer, ByVal ignoreCache As Boolean) As ModuleInfo
            Dim layout As String() = ConfigurationManager.AppSettings("Module" & ModuleId)?.Split(","c)
            If layout Is Nothing OrElse layout(0) <> CStr(TabId) Then Return Nothing
            Return New ModuleInfo With {.ModuleID = ModuleId, .TabID = TabId, .ViewRoles = layout(1)}
        End Function
    End Class

    Public Class PortalModuleBase
        Inherits UserControl

        Public Property ModuleId As Integer
        Public Property TabId As Integer

        Public ReadOnly Property UserInfo As Users.UserInfo
            Get
                Return New Users.UserInfo
            End Get
        End Property

        Public ReadOnly Property Settings As Hashtable
            Get
                Return New ModuleController().GetModuleSettings(ModuleId)
            End Get
        End Property
    End Class

    Public Class ModuleSettingsBase
        Inherits PortalModuleBase

        Public Overridable Sub LoadSettings()
        End Sub

        Public Overridable Sub UpdateSettings()
        End Sub
    End Class
End Namespace

Namespace Security.Permissions
    Public Class ModulePermissionController
        Public Shared Function CanViewModule(ByVal objModule As Entities.Modules.ModuleInfo) As Boolean
            If objModule Is Nothing Then Return False
            Return objModule.ViewRoles = "All Users" OrElse
                (objModule.ViewRoles = "Registered Users" AndAlso HttpContext.Current.Request.IsAuthenticated)
        End Function
    End Class
End Namespace

Namespace UI.UserControls
    ' The label beside a setting; AssociatedControlID names the setting's control.
    Public Class LabelControl
        Inherits Label
    End Class
End Namespace

Namespace Services.Exceptions
    Public Class Exceptions
        ' Shows the error in the module's place.
        Public Shared Sub ProcessModuleLoadException(ByVal ctrl As Control, ByVal exc As Exception)
            ctrl.Controls.Clear()
            ctrl.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(exc.Message)))
        End Sub
    End Class
End Namespace

' The example site's own pages and its per-request PortalSettings.
Namespace ExampleSite
    Public Class PortalModule
        Implements IHttpModule

        Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.BeginRequest,
                Sub()
                    Dim portal As New Entities.Portals.PortalSettings With {.PortalName = ConfigurationManager.AppSettings("PortalName")}
                    portal.PortalAlias.HTTPAlias = app.Request.Url.Authority & app.Request.ApplicationPath.TrimEnd("/"c)
                    app.Context.Items("PortalSettings") = portal
                End Sub
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    ' Default.aspx?TabID=t: the view of each module on tab t that the user may view.
    Public Class TabPage
        Inherits Page

        Private Sub Page_Init() Handles Me.Init
            For Each key As String In ConfigurationManager.AppSettings.AllKeys
                If key.StartsWith("Module") Then
                    Dim objModule = New Entities.Modules.ModuleController().GetModule(CInt(key.Substring(6)), CInt(Val(Request("TabID"))), False)
                    If Security.Permissions.ModulePermissionController.CanViewModule(objModule) Then
                        Dim view = CType(LoadControl("~/DesktopModules/CYVANIXRSSFeed/RSSFeed.ascx"), Entities.Modules.PortalModuleBase)
                        view.ModuleId = objModule.ModuleID
                        view.TabId = objModule.TabID
                        Controls.Add(view)
                    End If
                End If
            Next
        End Sub
    End Class

    ' Settings.aspx?ModuleID=m: the module's settings control and an Update button.
    Public Class SettingsPage
        Inherits Page

        Protected phModule As PlaceHolder
        Protected WithEvents cmdUpdate As Button
        Private objSettings As Entities.Modules.ModuleSettingsBase

        Private Sub Page_Init() Handles Me.Init
            objSettings = CType(LoadControl("~/DesktopModules/CYVANIXRSSFeed/Settings.ascx"), Entities.Modules.ModuleSettingsBase)
            objSettings.ModuleId = CInt(Request("ModuleID"))
            phModule.Controls.Add(objSettings)
        End Sub

        Private Sub Page_Load() Handles Me.Load
            objSettings.LoadSettings()
        End Sub

        Private Sub cmdUpdate_Click() Handles cmdUpdate.Click
            objSettings.UpdateSettings()
            Response.Redirect(Request.RawUrl)
        End Sub
    End Class

    ' Login.aspx: forms sign-in against web.config's credentials.
    Public Class LoginPage
        Inherits Page

        Protected txtUsername, txtPassword As TextBox
        Protected WithEvents cmdLogin As Button

        Private Sub cmdLogin_Click() Handles cmdLogin.Click
            If FormsAuthentication.Authenticate(txtUsername.Text, txtPassword.Text) Then
                FormsAuthentication.RedirectFromLoginPage(txtUsername.Text, False)
            End If
        End Sub
    End Class
End Namespace
