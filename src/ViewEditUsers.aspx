<%@ Page Inherits="ezWebReports.ViewEditUsers" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - View Edit Users</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
// the user's data sources can be chosen only while All Data Sources is not ticked
function changeAccessAllDataSources() {
  if (document.frm.AccessAllDataSources)
    document.frm.DataSourceList.disabled = document.frm.AccessAllDataSources.checked;
}

function editBaseFilters() {
  document.location.href = 'ViewEditBaseFilters.aspx?UserID=' + encodeURIComponent(document.frm.UserID.value);
}

function submitForm() {
  document.frm.submit();
}

function deleteUser() {
  if (confirm('Delete this user, with their filters, reports and data source rights?'))
    document.location.href = 'DeleteUser.aspx?UserID=' + encodeURIComponent(document.frm.UserID.value);
}
</SCRIPT>
</HEAD>
<BODY onLoad="changeAccessAllDataSources()">
<% Main(); %>
</BODY>
</HTML>
