<%@ Control AutoEventWireup="false" Inherits="CYVANIX.RSSFeed.RSSFeed" %>
<a href="DesktopModules/CYVANIXRSSFeed/RSSGen.aspx?ModuleID=<%= ModuleId %>&amp;TabID=<%= TabId %>">RSS</a>
