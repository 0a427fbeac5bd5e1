<%@ Page Inherits="ezWebReports.ViewEditDataSourcesResults" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - View Edit Data Sources Results</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
