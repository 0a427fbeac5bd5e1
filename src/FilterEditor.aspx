<%@ Page Inherits="ezWebReports.FilterEditor" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript"><% Main(); %></SCRIPT>
</HEAD>
<BODY>
<% WriteOutMainMenu(); %>
</BODY>
</HTML>
