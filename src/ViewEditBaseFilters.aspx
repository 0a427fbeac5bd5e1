<%@ Page Inherits="ezWebReports.ViewEditBaseFilters" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - View Edit Base Filters</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
