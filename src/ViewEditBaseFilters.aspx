<%@ Page Inherits="ezWebReports.ViewEditBaseFilters" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - View Edit Base Filters</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
function showFilterDescription() {
  var list = document.frm.DataSourceList;
  document.getElementById('FilterDescriptionTD').innerHTML = list.selectedIndex < 0 ? '' : filterDescription[list.selectedIndex];
}

function editBaseFilter() {
  var list = document.frm.DataSourceList;
  if (list.selectedIndex < 0) return;
  document.location.href = 'FilterEditor.aspx?FilterType=B&UserID=' + encodeURIComponent(document.frm.UserID.value) +
    '&DataSourceID=' + encodeURIComponent(list.options[list.selectedIndex].value);
}
</SCRIPT>
</HEAD>
<BODY onLoad="if (document.frm) showFilterDescription()">
<% Main(); %>
</BODY>
</HTML>
