<%@ Page Inherits="ezWebReports.SendTo" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Send To</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
