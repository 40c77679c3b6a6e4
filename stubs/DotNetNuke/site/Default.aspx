<%@ Page AutoEventWireup="false" Inherits="DotNetNuke.ExampleSite.TabPage" %>
