<%@ Page Inherits="ezWebReports.Logoff" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Logoff</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
