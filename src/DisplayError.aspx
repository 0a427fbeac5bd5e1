<%@ Page Inherits="ezWebReports.DisplayError" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Display Error</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
