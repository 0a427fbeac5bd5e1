<%@ Application Inherits="ezWebReports.Global" %>
