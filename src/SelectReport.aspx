<%@ Page Inherits="ezWebReports.SelectReport" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Generate Reports</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
function selected(id) {
  var list = document.getElementById(id);
  return list.selectedIndex < 0 ? '' : list.options[list.selectedIndex].value;
}

function changeDataSource() {
  document.location.href = 'SelectReport.aspx?DataSourceID=' + encodeURIComponent(selected('DataSourceID'));
}

function designReport() {
  document.location.href = 'ReportDesigner.aspx?DataSourceID=' + encodeURIComponent(selected('DataSourceID')) + '&ReportID=' + encodeURIComponent(selected('ReportID'));
}

function editFilter() {
  var filter = selected('FilterID');
  document.location.href = 'FilterEditor.aspx?DataSourceID=' + encodeURIComponent(selected('DataSourceID')) + '&FilterID=' + encodeURIComponent(filter == 'ALL' ? 'NEW' : filter);
}

function showFilterDescription() {
  var list = document.getElementById('FilterID');
  var text = '';
  for (var i = 0; i < list.options.length; i++) {
    if (list.options[i].selected && filterDescription[i]) text += (text == '' ? '' : '<BR><BR>') + filterDescription[i];
  }
  document.getElementById('FilterDescriptionTD').innerHTML = text;
}

// the file name is asked for a file format; View/Print has its own options
function changeOutputFormat() {
  var viewPrint = selected('OutputFormat') == 'ViewPrint';
  document.getElementById('ViewPrintOptionsDIV').style.visibility = viewPrint ? 'visible' : 'hidden';
  document.getElementById('OtherOptionsDIV').style.visibility = viewPrint ? 'hidden' : 'visible';
  document.getElementById('OutputFileName').disabled = viewPrint;
}

// a file generated before and never downloaded is removed first
function submitForm() {
  var request = new XMLHttpRequest();
  request.open('GET', 'DeleteDownloadReport.aspx', true);
  request.onloadend = generateReport;
  request.send();
}

function generateReport() {
  var form = document.MainForm;
  if (selected('OutputFormat') == 'ViewPrint') {
    form.target = document.getElementById('OpenInNewWindow').checked ? '_blank' : '_self';
  } else {
    form.target = 'SubmitFrame';
    var frame = document.getElementById('SubmitFrame');
    frame.style.visibility = 'visible';
    var status = document.getElementById('StatusDIV');
    status.innerHTML = "<IMG SRC='ProgressBar.gif'> Generating the report...";
    status.style.visibility = 'visible';
    document.getElementById('GenerateReportButton2').disabled = true;
  }
  form.submit();
}
</SCRIPT>
</HEAD>
<BODY onLoad="if (document.MainForm) { changeOutputFormat(); showFilterDescription(); }">
<% WriteOutMainMenu(); %>
<% Main(); %>
<DIV ID=StatusDIV STYLE='visibility:hidden' CLASS=Header></DIV>
<IFRAME ID=SubmitFrame NAME=SubmitFrame STYLE='visibility:hidden;width:500px;height:40px;border:0'></IFRAME>
</BODY>
</HTML>
