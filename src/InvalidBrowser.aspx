<%@ Page Inherits="ezWebReports.InvalidBrowser" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Invalid Browser</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
