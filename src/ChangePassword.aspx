<%@ Page Inherits="ezWebReports.ChangePassword" %>
<HTML>
<HEAD>
<TITLE>EZ WebReports - Change Password</TITLE>
<LINK REL="stylesheet" HREF="Menu-Style.css" TYPE="text/css">
<SCRIPT LANGUAGE="JavaScript" SRC="MenuFunctions.js"></SCRIPT>
<SCRIPT LANGUAGE="JavaScript">
function submitForm() {
  var frm = document.frm;
  if (frm.NewPassword.value != frm.ConfirmNewPassword.value) {
    alert('The New Password and the Confirm New Password do not match.');
    frm.NewPassword.focus();
    return;
  }
  frm.submit();
}
</SCRIPT>
</HEAD>
<BODY>
<% Main(); %>
</BODY>
</HTML>
