<%@ Page AutoEventWireup="false" Inherits="CYVANIX.RSSFeed.RSSGen" %>
