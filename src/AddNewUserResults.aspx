<%@ Page Inherits="ezWebReports.AddNewUserResults" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Add New User Results</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
