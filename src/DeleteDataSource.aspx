<%@ Page Inherits="ezWebReports.DeleteDataSource" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Delete Data Source</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
