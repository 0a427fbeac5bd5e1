<%@ Page Inherits="ezWebReports.SelectReport" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% WriteOutMainMenu(); %>
<% Main(); %>
</BODY>
</HTML>
