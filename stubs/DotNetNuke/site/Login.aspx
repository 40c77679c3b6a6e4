<%@ Page AutoEventWireup="false" Inherits="DotNetNuke.ExampleSite.LoginPage" %>
<html><body><form runat="server">
User <asp:TextBox ID="txtUsername" runat="server" />
Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
<asp:Button ID="cmdLogin" runat="server" Text="Sign in" />
</form></body></html>
