<%@ Page AutoEventWireup="false" Inherits="DotNetNuke.ExampleSite.SettingsPage" %>
<html><body><form runat="server">
<asp:PlaceHolder ID="phModule" runat="server" />
<asp:Button ID="cmdUpdate" runat="server" Text="Update" />
</form></body></html>
