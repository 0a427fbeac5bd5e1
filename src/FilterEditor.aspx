<%@ Page Inherits="ezWebReports.FilterEditor" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Edit Filters</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript" SRC="EditorFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
var userID, userName;
var dataSourceIDList = new Array(), dataSourceNameList = new Array(), dataSourceID;
var fieldList = new Array(), fieldNames = new Array(), fieldHeading = new Array(), fieldType = new Array();
var fieldWidths = new Array(), fieldAlignment = new Array(), fieldCanGroupBy = new Array(), fieldCanTotal = new Array();
var fieldExamples = new Array(), fieldHasLookupList = new Array(), fieldLookupValues = new Array();
var filterIDList = new Array(), filterNameList = new Array(), filterName, filterID, filterType;
var filterConjunction = new Array(), filterField = new Array(), filterFieldIndex = new Array();
var filterOperator = new Array(), filterParameters = new Array(), numFilters = 0;
// the FilterOperators, in their seeded order: operatorList[4] (Equals) is a new filter's first operator
var operatorList = new Array('Begins With', 'Contains', 'Does Not Contain', 'Does Not Equal', 'Equals',
  'Is Between', 'Is Greater Than', 'Is Greater Than Or Equal To', 'Is Less Than', 'Is Less Than Or Equal To',
  'Is Not Between', 'Is Not One Of', 'Is One Of');
</SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
<% Main(); %>
</SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
function initEditor() {
  initDataSourceList();
  initFieldList();
  if (typeof initFilterList == 'function') initFilterList();
  initFilter();
  var isBase = (filterType == 'B');
  document.getElementById('HeaderTD').innerHTML = isBase ? 'EDIT BASE FILTER FOR ' + escapeHTML(userName.toUpperCase()) : 'EDIT FILTERS';
  fillList(document.EditorForm.DataSourceList, dataSourceNameList, dataSourceIDList, dataSourceID);
  fillList(document.EditorForm.FilterList, filterNameList, filterIDList, filterID);
  document.EditorForm.DataSourceList.disabled = isBase;
  document.EditorForm.FilterList.disabled = isBase;
  document.getElementById('FilterNameSPAN').innerHTML = escapeHTML(filterName);
  var others = ['SaveAsButton', 'RenameButton', 'DeleteButton', 'SendToButton'];
  for (var i = 0; i < others.length; i++) document.getElementById(others[i]).style.display = isBase ? 'none' : '';
  drawFilter();
}

function changeDataSource() {
  var list = document.EditorForm.DataSourceList;
  document.location.href = 'FilterEditor.aspx?DataSourceID=' + encodeURIComponent(list.options[list.selectedIndex].value);
}

function changeFilter() {
  var list = document.EditorForm.FilterList;
  document.location.href = 'FilterEditor.aspx?DataSourceID=' + encodeURIComponent(dataSourceID) + '&FilterID=' + encodeURIComponent(list.options[list.selectedIndex].value);
}

function reloadEditor(id) {
  if (filterType == 'B') document.location.reload();
  else document.location.href = 'FilterEditor.aspx?DataSourceID=' + encodeURIComponent(dataSourceID) + '&FilterID=' + encodeURIComponent(id);
}

function isBetween(row) {
  return filterOperator[row].indexOf('Between') >= 0;
}

// draws one row a condition: conjunction, field, operator and values
function drawFilter() {
  var html = '<TABLE BORDER=0 CELLSPACING=2><TR><TD CLASS=WhiteFontNavyBG>&nbsp;</TD><TD CLASS=WhiteFontNavyBG>Field</TD>' +
    '<TD CLASS=WhiteFontNavyBG>Operator</TD><TD CLASS=WhiteFontNavyBG>Value(s)</TD><TD></TD></TR>';
  for (var row = 0; row < numFilters; row++) {
    var field = filterFieldIndex[row];
    html += '<TR><TD>';
    if (row > 0) html += '<SELECT NAME=Conjunction' + row + ' onChange="readRow(' + row + ')">' +
      option('and', 'and', filterConjunction[row] != 'or') + option('or', 'or', filterConjunction[row] == 'or') + '</SELECT>';
    html += '</TD><TD><SELECT NAME=Field' + row + ' onChange="changeField(' + row + ')">';
    for (var i = 0; i < fieldList.length; i++) html += option(i, fieldList[i], i == field);
    html += '</SELECT></TD><TD><SELECT NAME=Operator' + row + ' onChange="changeOperator(' + row + ')">';
    for (var i = 0; i < operatorList.length; i++) html += option(operatorList[i], operatorList[i], operatorList[i] == filterOperator[row]);
    html += '</SELECT></TD><TD>';
    var values = String(filterParameters[row]).split(',');
    if (isBetween(row)) {
      html += '<INPUT NAME=Value' + row + ' STYLE="width:100px" VALUE="' + escapeHTML(values[0]) + '" onChange="readRow(' + row + ')"> and ' +
        '<INPUT NAME=SecondValue' + row + ' STYLE="width:100px" VALUE="' + escapeHTML(values[1] || '') + '" onChange="readRow(' + row + ')">';
    } else {
      html += '<INPUT NAME=Value' + row + ' STYLE="width:220px" VALUE="' + escapeHTML(filterParameters[row]) + '" onChange="readRow(' + row + ')">';
    }
    if (fieldHasLookupList[field]) html += ' <INPUT TYPE=BUTTON CLASS=Button VALUE="Pick" onClick="loadLookupList(' + row + ')">';
    html += '<SPAN ID=LookupSPAN' + row + '></SPAN></TD><TD><INPUT TYPE=BUTTON CLASS=Button VALUE="Remove" onClick="removeRow(' + row + ')"></TD></TR>';
  }
  document.getElementById('FilterRowsDIV').innerHTML = html + '</TABLE>';
}

function readRow(row) {
  var form = document.EditorForm;
  filterConjunction[row] = row > 0 ? form['Conjunction' + row].value : '';
  filterOperator[row] = form['Operator' + row].value;
  filterParameters[row] = form['Value' + row].value;
  if (form['SecondValue' + row]) filterParameters[row] += ',' + form['SecondValue' + row].value;
}

function readRows() {
  for (var row = 0; row < numFilters; row++) readRow(row);
}

// a new field starts with its example value(s)
function changeField(row) {
  readRows();
  var field = parseInt(document.EditorForm['Field' + row].value);
  filterFieldIndex[row] = field;
  filterField[row] = fieldList[field];
  filterParameters[row] = fieldExamples[field][0] + (isBetween(row) ? ',' + fieldExamples[field][1] : '');
  drawFilter();
}

function changeOperator(row) {
  readRows();
  var values = String(filterParameters[row]).split(',');
  if (isBetween(row) && values.length < 2) filterParameters[row] = values[0] + ',' + fieldExamples[filterFieldIndex[row]][1];
  if (!isBetween(row) && values.length == 2 && filterOperator[row].indexOf('One Of') < 0) filterParameters[row] = values[0];
  drawFilter();
}

function addRow() {
  readRows();
  filterConjunction[numFilters] = numFilters > 0 ? 'and' : '';
  filterFieldIndex[numFilters] = 0;
  filterField[numFilters] = fieldList[0];
  filterOperator[numFilters] = operatorList[4];
  filterParameters[numFilters] = fieldExamples[0] ? fieldExamples[0][0] : '';
  numFilters++;
  drawFilter();
}

function removeRow(row) {
  readRows();
  var lists = [filterConjunction, filterField, filterFieldIndex, filterOperator, filterParameters];
  for (var i = 0; i < lists.length; i++) lists[i].splice(row, 1);
  numFilters--;
  if (numFilters > 0) filterConjunction[0] = '';
  drawFilter();
}

// the lookup list of a field comes from GetLookupList.aspx, loaded in the hidden LookupFrame
function loadLookupList(row) {
  readRows();
  document.getElementById('LookupFrame').src = 'GetLookupList.aspx?DataSourceID=' + encodeURIComponent(dataSourceID) +
    '&FieldName=' + encodeURIComponent(fieldNames[filterFieldIndex[row]]) + '&Callback=' + encodeURIComponent('lookupListLoaded(' + row + ')');
}

function lookupListLoaded(row) {
  var table = window.frames['LookupFrame'].document.getElementById('Recordset1');
  var field = filterFieldIndex[row];
  fieldLookupValues[field] = new Array();
  for (var i = 0; i < table.rows.length; i++) {
    var cell = table.rows[i].cells[0];
    if (i == 0 && cell.tagName == 'TD' && cell.innerHTML == 'Error') break;
    if (cell.tagName == 'TD') fieldLookupValues[field].push(cell.innerText);
  }
  var html = ' <SELECT NAME=Lookup' + row + ' onChange="pickLookupValue(' + row + ')">' + option('', '(pick a value)', true);
  for (var i = 0; i < fieldLookupValues[field].length; i++) html += option(fieldLookupValues[field][i], fieldLookupValues[field][i], false);
  document.getElementById('LookupSPAN' + row).innerHTML = fieldLookupValues[field].length ? html + '</SELECT>' : ' (no values)';
}

// a picked value replaces the value, or joins the list for an One Of operator
function pickLookupValue(row) {
  var form = document.EditorForm;
  var value = form['Lookup' + row].value;
  if (value == '') return;
  var input = form['Value' + row];
  input.value = (filterOperator[row].indexOf('One Of') >= 0 && input.value != '') ? input.value + ',' + value : value;
  readRow(row);
}

function filterFields(name) {
  readRows();
  var fields = ['DataSourceID', dataSourceID, 'FilterType', filterType, 'FilterID', filterID, 'FilterName', name, 'NumFilters', numFilters];
  for (var row = 0; row < numFilters; row++) {
    fields.push('FilterConjunction' + row, filterConjunction[row], 'FilterField' + row, fieldNames[filterFieldIndex[row]],
      'FilterOperator' + row, filterOperator[row], 'FilterParameters' + row, filterParameters[row],
      'FilterFieldType' + row, fieldType[filterFieldIndex[row]]);
  }
  return fields;
}

function saveFilter() {
  if (filterID == 'NEW') saveFilterAs();
  else postFields('SaveFilter.aspx', filterFields(filterName));
}

function saveFilterAs() {
  var name = askName('Save the filter as:', filterName == '(untitled)' ? '' : filterName);
  if (name != null) postFields('SaveFilter.aspx', filterFields(name));
}

function renameFilter() {
  if (filterID == 'NEW') return alert('Save the filter first.');
  var name = askName('Rename the filter to:', filterName);
  if (name != null) postFields('RenameFilter.aspx', ['FilterID', filterID, 'NewFilterName', name]);
}

function deleteFilter() {
  if (filterID == 'NEW') return alert('Save the filter first.');
  if (confirm('Delete the filter ' + filterName + '?')) postFields('DeleteFilter.aspx', ['FilterID', filterID]);
}

function sendFilter() {
  if (filterID == 'NEW') return alert('Save the filter first.');
  postFields('SendTo.aspx', ['SendToType', 'F', 'DataSourceID', dataSourceID, 'SendToID', filterID, 'Name', filterName], '_self');
}
</SCRIPT>
</HEAD>
<BODY onLoad="initEditor()">
<% WriteOutMainMenu(); %>
<TABLE WIDTH='100%' BORDER=0 CELLPADDING=0 CELLSPACING=0>
<TR><TD STYLE='width:10'>&nbsp;</TD></TR>
<TR><TD ID=HeaderTD CLASS=Header></TD></TR>
</TABLE>
<BR>
<FORM NAME=EditorForm onSubmit="return false">
<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=2>
<TR><TD><B>Data Source:</B></TD><TD><SELECT NAME=DataSourceList STYLE='width:250px' onChange="changeDataSource()"></SELECT></TD>
<TD>&nbsp; <B>Filter:</B></TD><TD><SELECT NAME=FilterList STYLE='width:250px' onChange="changeFilter()"></SELECT></TD></TR>
<TR><TD><B>Filter Name:</B></TD><TD COLSPAN=3><SPAN ID=FilterNameSPAN></SPAN></TD></TR>
</TABLE>
<BR>
<DIV ID=FilterRowsDIV></DIV>
<INPUT TYPE=BUTTON CLASS=Button VALUE='Add Condition' onClick="addRow()">
<BR><BR>
<INPUT TYPE=BUTTON CLASS=Button ID=SaveButton VALUE='Save' onClick="saveFilter()">
<INPUT TYPE=BUTTON CLASS=Button ID=SaveAsButton VALUE='Save As' onClick="saveFilterAs()">
<INPUT TYPE=BUTTON CLASS=Button ID=RenameButton VALUE='Rename' onClick="renameFilter()">
<INPUT TYPE=BUTTON CLASS=Button ID=DeleteButton VALUE='Delete' onClick="deleteFilter()">
<INPUT TYPE=BUTTON CLASS=Button ID=SendToButton VALUE='Send To' onClick="sendFilter()">
</FORM>
<DIV ID=MessageDIV CLASS=GreenFont></DIV>
<IFRAME NAME=WorkFrame ID=WorkFrame STYLE='display:none'></IFRAME>
<IFRAME NAME=LookupFrame ID=LookupFrame STYLE='display:none'></IFRAME>
</BODY>
</HTML>
