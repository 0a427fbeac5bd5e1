<%@ Page Inherits="ezWebReports.ViewEditDataSources" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - View Edit Data Sources</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
function submitForm() {
  document.frm.submit();
}

function deleteDataSource() {
  if (confirm('Delete this data source, with its columns, filters, reports and user rights?'))
    document.location.href = 'DeleteDataSource.aspx?DataSourceID=' + encodeURIComponent(document.frm.DataSourceID.value);
}

// a heading's <BR> line breaks are posted as @!@, which ViewEditDataSourcesResults turns back
function submitForm2() {
  for (var i = 0; i < document.frm2.elements.length; i++) {
    var field = document.frm2.elements[i];
    if (field.name.indexOf('dscHeading') == 0) field.value = field.value.replace(/<BR>/gi, '@!@');
  }
  document.frm2.submit();
}

function refreshColumns() {
  document.location.href = 'RefreshDataSourceColumns.aspx?DataSourceID=' + encodeURIComponent(document.frm2.DataSourceID.value);
}
</SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
