<%@ Control AutoEventWireup="false" Inherits="CYVANIX.RSSFeed.Settings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<table>
<tr><td><dnn:LabelControl ID="plFeedTitle" runat="server" Text="Feed Title" AssociatedControlID="txtFeedRootTitle" /></td><td><asp:TextBox ID="txtFeedRootTitle" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plFeedDescription" runat="server" Text="Feed Description" AssociatedControlID="txtFeedRootDescription" /></td><td><asp:TextBox ID="txtFeedRootDescription" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plTitle" runat="server" Text="Item Title" AssociatedControlID="chkTitle" /></td><td><asp:CheckBox ID="chkTitle" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plDescription" runat="server" Text="Item Description" AssociatedControlID="chkDescription" /></td><td><asp:CheckBox ID="chkDescription" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plLink" runat="server" Text="Item Link" AssociatedControlID="chkLink" /></td><td><asp:CheckBox ID="chkLink" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plPubDate" runat="server" Text="Item Publication Date" AssociatedControlID="chkPubDate" /></td><td><asp:CheckBox ID="chkPubDate" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plCreator" runat="server" Text="Item Creator" AssociatedControlID="chkCreator" /></td><td><asp:CheckBox ID="chkCreator" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plCategory" runat="server" Text="Item Category" AssociatedControlID="chkCategory" /></td><td><asp:CheckBox ID="chkCategory" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plImageURL" runat="server" Text="Item Image" AssociatedControlID="chkImageURL" /></td><td><asp:CheckBox ID="chkImageURL" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plSQLQuery" runat="server" Text="SQL Query" AssociatedControlID="txtSQLQuery" /></td><td><asp:TextBox ID="txtSQLQuery" runat="server" TextMode="MultiLine" Rows="6" Columns="60" /></td></tr>
<tr><td><dnn:LabelControl ID="plSecurity" runat="server" Text="Security" AssociatedControlID="chkSecurity" /></td><td><asp:CheckBox ID="chkSecurity" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plNoPerms" runat="server" Text="No Permissions Text" AssociatedControlID="txtNoPerms" /></td><td><asp:TextBox ID="txtNoPerms" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plUTCConvert" runat="server" Text="Convert Dates to UTC" AssociatedControlID="chkUTCConvert" /></td><td><asp:CheckBox ID="chkUTCConvert" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plUTMSource" runat="server" Text="UTM Source" AssociatedControlID="txtUTMSource" /></td><td><asp:TextBox ID="txtUTMSource" runat="server" /></td></tr>
<tr><td><dnn:LabelControl ID="plUTMMedium" runat="server" Text="UTM Medium" AssociatedControlID="txtUTMMedium" /></td><td><asp:TextBox ID="txtUTMMedium" runat="server" /></td></tr>
</table>
