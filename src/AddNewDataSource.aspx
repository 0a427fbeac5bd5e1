<%@ Page Inherits="ezWebReports.AddNewDataSource" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Add New Data Source</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
