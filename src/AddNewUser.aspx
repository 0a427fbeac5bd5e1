<%@ Page Inherits="ezWebReports.AddNewUser" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Add New User</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
