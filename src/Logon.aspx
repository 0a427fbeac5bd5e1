<%@ Page Inherits="ezWebReports.Logon" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Log On</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<% Main(); %>
</BODY>
</HTML>
