<%@ Page Inherits="ezWebReports.DeleteUser" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Delete User</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
