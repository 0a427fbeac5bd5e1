<%@ Page Inherits="ezWebReports.ReportDesigner" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Design Reports</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript" SRC="EditorFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
var dataSourceIDList = new Array(), dataSourceNameList = new Array(), dataSourceID;
var fieldList = new Array(), fieldNames = new Array(), fieldHeading = new Array(), fieldType = new Array();
var fieldWidths = new Array(), fieldAlignment = new Array(), fieldCanGroupBy = new Array(), fieldCanTotal = new Array();
var fieldExamples = new Array(), fieldHasLookupList = new Array(), fieldLookupValues = new Array();
var firstAlphaField, firstNumericField;
var reportIDList = new Array(), reportNameList = new Array(), reportName, reportID, reportType;
var reportTitle, reportSubTitle, drillDownToID;
var reportFields = new Array(), reportFieldsIndex = new Array(), reportFieldsOrderBy = new Array();
var reportFieldsGroupBy = new Array(), reportFieldsTotal = new Array(), numReportFields = 0;
</SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
<% Main(); %>
</SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
function initDesigner() {
  initDataSourceList();
  initFieldList();
  initReportList();
  initReport();
  var form = document.DesignForm;
  fillList(form.DataSourceList, dataSourceNameList, dataSourceIDList, dataSourceID);
  fillList(form.ReportList, reportNameList, reportIDList, reportID);
  form.ReportType.value = reportType;
  form.DrillDownList.options[0] = new Option('(none)', 'NA');
  for (var i = 1; i < reportIDList.length; i++) {
    if (reportIDList[i] != reportID) form.DrillDownList.options[form.DrillDownList.options.length] = new Option(reportNameList[i], reportIDList[i]);
  }
  form.DrillDownList.value = drillDownToID;
  if (form.DrillDownList.selectedIndex < 0) form.DrillDownList.selectedIndex = 0;
  document.getElementById('ReportNameSPAN').innerHTML = escapeHTML(reportName);
  drawTitles();
  drawColumns();
}

function changeDataSource() {
  var list = document.DesignForm.DataSourceList;
  document.location.href = 'ReportDesigner.aspx?DataSourceID=' + encodeURIComponent(list.options[list.selectedIndex].value);
}

function changeReport() {
  var list = document.DesignForm.ReportList;
  reloadEditor(list.options[list.selectedIndex].value);
}

function reloadEditor(id) {
  document.location.href = 'ReportDesigner.aspx?DataSourceID=' + encodeURIComponent(dataSourceID) + '&ReportID=' + encodeURIComponent(id);
}

function drawTitles() {
  document.getElementById('ReportTitleSPAN').innerHTML = "<A TITLE='Click to change the Report Title' CLASS=ReportTitle HREF=JavaScript:changeReportTitle()>" + escapeHTML(reportTitle) + '</A>';
  document.getElementById('ReportSubTitleSPAN').innerHTML = "<A TITLE='Click to change the Report SubTitle' CLASS=ReportSubTitle HREF=JavaScript:changeReportSubTitle()>" + escapeHTML(reportSubTitle) + '</A>';
}

function changeReportTitle() {
  var title = prompt('Report Title:', reportTitle);
  if (title != null) { reportTitle = title; drawTitles(); }
}

function changeReportSubTitle() {
  var title = prompt('Report SubTitle:', reportSubTitle);
  if (title != null) { reportSubTitle = title; drawTitles(); }
}

// the report's columns in order, each with its sort, group by and total, and a preview of the layout
function drawColumns() {
  var html = '<TABLE BORDER=0 CELLSPACING=2><TR><TD CLASS=WhiteFontNavyBG>Column</TD><TD CLASS=WhiteFontNavyBG>Sort</TD>' +
    '<TD CLASS=WhiteFontNavyBG>Group By</TD><TD CLASS=WhiteFontNavyBG>Total</TD><TD></TD></TR>';
  var preview = '<TABLE BORDER=1 CELLSPACING=0 CELLPADDING=2><TR>';
  var examples = ['', ''];
  for (var n = 0; n < numReportFields; n++) {
    var field = reportFieldsIndex[n];
    html += '<TR><TD><SELECT NAME=Field' + n + ' onChange="changeField(' + n + ')">';
    for (var i = 0; i < fieldList.length; i++) html += option(i, fieldList[i], i == field);
    html += '</SELECT></TD><TD><SELECT NAME=OrderBy' + n + ' onChange="reportFieldsOrderBy[' + n + '] = this.value">' +
      option('N', '(none)', reportFieldsOrderBy[n] == 'N') + option('A', 'Ascending', reportFieldsOrderBy[n] == 'A') +
      option('D', 'Descending', reportFieldsOrderBy[n] == 'D') + '</SELECT></TD>' +
      '<TD ALIGN=CENTER><INPUT TYPE=CHECKBOX NAME=GroupBy' + n + (reportFieldsGroupBy[n] ? ' CHECKED' : '') + (fieldCanGroupBy[field] ? '' : ' DISABLED') +
      ' onClick="reportFieldsGroupBy[' + n + '] = this.checked"></TD>' +
      '<TD ALIGN=CENTER><INPUT TYPE=CHECKBOX NAME=Total' + n + (reportFieldsTotal[n] ? ' CHECKED' : '') + (fieldCanTotal[field] ? '' : ' DISABLED') +
      ' onClick="reportFieldsTotal[' + n + '] = this.checked"></TD><TD>' +
      '<INPUT TYPE=BUTTON CLASS=Button VALUE="Up" onClick="moveColumn(' + n + ',-1)"> ' +
      '<INPUT TYPE=BUTTON CLASS=Button VALUE="Down" onClick="moveColumn(' + n + ',1)"> ' +
      '<INPUT TYPE=BUTTON CLASS=Button VALUE="Remove" onClick="removeColumn(' + n + ')"></TD></TR>';
    preview += '<TD CLASS=WhiteFontNavyBG STYLE="width:' + fieldWidths[field] + 'px" ALIGN=' + fieldAlignment[field] + '>' + fieldHeading[field] + '</TD>';
    for (var e = 0; e < 2; e++) examples[e] += '<TD ALIGN=' + fieldAlignment[field] + '>' + escapeHTML(fieldExamples[field][e]) + '</TD>';
  }
  document.getElementById('ColumnsDIV').innerHTML = html + '</TABLE>';
  document.getElementById('PreviewDIV').innerHTML = preview + '</TR><TR>' + examples[0] + '</TR><TR>' + examples[1] + '</TR></TABLE>';
}

function changeField(n) {
  var field = parseInt(document.DesignForm['Field' + n].value);
  reportFieldsIndex[n] = field;
  reportFields[n] = fieldNames[field];
  reportFieldsGroupBy[n] = reportFieldsGroupBy[n] && fieldCanGroupBy[field];
  reportFieldsTotal[n] = reportFieldsTotal[n] && fieldCanTotal[field];
  drawColumns();
}

function addColumn() {
  reportFieldsIndex[numReportFields] = 0;
  reportFields[numReportFields] = fieldNames[0];
  reportFieldsOrderBy[numReportFields] = 'N';
  reportFieldsGroupBy[numReportFields] = false;
  reportFieldsTotal[numReportFields] = false;
  numReportFields++;
  drawColumns();
}

function columnLists() {
  return [reportFields, reportFieldsIndex, reportFieldsOrderBy, reportFieldsGroupBy, reportFieldsTotal];
}

function removeColumn(n) {
  var lists = columnLists();
  for (var i = 0; i < lists.length; i++) lists[i].splice(n, 1);
  numReportFields--;
  drawColumns();
}

function moveColumn(n, step) {
  var m = n + step;
  if (m < 0 || m >= numReportFields) return;
  var lists = columnLists();
  for (var i = 0; i < lists.length; i++) { var kept = lists[i][n]; lists[i][n] = lists[i][m]; lists[i][m] = kept; }
  drawColumns();
}

function reportFieldsToPost(name) {
  var form = document.DesignForm;
  var fields = ['DataSourceID', dataSourceID, 'ReportID', reportID, 'ReportType', form.ReportType.value, 'ReportName', name,
    'ReportTitle', reportTitle, 'ReportSubTitle', reportSubTitle, 'DrillDownToID', form.DrillDownList.value, 'NumReportFields', numReportFields];
  for (var n = 0; n < numReportFields; n++) {
    fields.push('ReportField' + n, fieldNames[reportFieldsIndex[n]], 'ReportFieldsOrderBy' + n, reportFieldsOrderBy[n],
      'ReportFieldsGroupBy' + n, String(reportFieldsGroupBy[n] == true), 'ReportFieldsTotal' + n, String(reportFieldsTotal[n] == true));
  }
  return fields;
}

function saveReport() {
  if (reportID == 'NEW') saveReportAs();
  else postFields('SaveReport.aspx', reportFieldsToPost(reportName));
}

function saveReportAs() {
  var name = askName('Save the report as:', reportName == '(untitled)' ? '' : reportName);
  if (name != null) postFields('SaveReport.aspx', reportFieldsToPost(name));
}

function renameReport() {
  if (reportID == 'NEW') return alert('Save the report first.');
  var name = askName('Rename the report to:', reportName);
  if (name != null) postFields('RenameReport.aspx', ['ReportID', reportID, 'NewReportName', name]);
}

function deleteReport() {
  if (reportID == 'NEW') return alert('Save the report first.');
  if (confirm('Delete the report ' + reportName + '?')) postFields('DeleteReport.aspx', ['ReportID', reportID]);
}

function sendReport() {
  if (reportID == 'NEW') return alert('Save the report first.');
  postFields('SendTo.aspx', ['SendToType', 'R', 'DataSourceID', dataSourceID, 'SendToID', reportID, 'Name', reportName], '_self');
}
</SCRIPT>
</HEAD>
<BODY onLoad="initDesigner()">
<% WriteOutMainMenu(); %>
<TABLE WIDTH='100%' BORDER=0 CELLPADDING=0 CELLSPACING=0>
<TR><TD STYLE='width:10'>&nbsp;</TD></TR>
<TR><TD CLASS=Header>DESIGN REPORTS</TD></TR>
</TABLE>
<BR>
<FORM NAME=DesignForm onSubmit="return false">
<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=2>
<TR><TD><B>Data Source:</B></TD><TD><SELECT NAME=DataSourceList STYLE='width:250px' onChange="changeDataSource()"></SELECT></TD>
<TD>&nbsp; <B>Report:</B></TD><TD><SELECT NAME=ReportList STYLE='width:250px' onChange="changeReport()"></SELECT></TD></TR>
<TR><TD><B>Report Name:</B></TD><TD><SPAN ID=ReportNameSPAN></SPAN></TD>
<TD>&nbsp; <B>Type:</B></TD><TD><SELECT NAME=ReportType><OPTION VALUE=Detail>Detail</OPTION><OPTION VALUE=Summary>Summary</OPTION></SELECT></TD></TR>
<TR><TD><B>Title:</B></TD><TD><SPAN ID=ReportTitleSPAN></SPAN></TD>
<TD>&nbsp; <B>Drill Down To:</B></TD><TD><SELECT NAME=DrillDownList STYLE='width:250px'></SELECT></TD></TR>
<TR><TD><B>SubTitle:</B></TD><TD COLSPAN=3><SPAN ID=ReportSubTitleSPAN></SPAN></TD></TR>
</TABLE>
<BR>
<DIV ID=ColumnsDIV></DIV>
<INPUT TYPE=BUTTON CLASS=Button VALUE='Add Column' onClick="addColumn()">
<BR><BR><B>Layout:</B><BR>
<DIV ID=PreviewDIV></DIV>
<BR>
<INPUT TYPE=BUTTON CLASS=Button ID=SaveButton VALUE='Save' onClick="saveReport()">
<INPUT TYPE=BUTTON CLASS=Button ID=SaveAsButton VALUE='Save As' onClick="saveReportAs()">
<INPUT TYPE=BUTTON CLASS=Button ID=RenameButton VALUE='Rename' onClick="renameReport()">
<INPUT TYPE=BUTTON CLASS=Button ID=DeleteButton VALUE='Delete' onClick="deleteReport()">
<INPUT TYPE=BUTTON CLASS=Button ID=SendToButton VALUE='Send To' onClick="sendReport()">
</FORM>
<DIV ID=MessageDIV CLASS=GreenFont></DIV>
<IFRAME NAME=WorkFrame ID=WorkFrame STYLE='display:none'></IFRAME>
</BODY>
</HTML>
