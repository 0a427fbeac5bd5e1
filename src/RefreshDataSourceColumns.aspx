<%@ Page Inherits="ezWebReports.RefreshDataSourceColumns" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Refresh Data Source Columns</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
