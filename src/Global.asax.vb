Option Explicit On 

Imports System.Web
Imports System.Web.SessionState
Imports System.ComponentModel
Imports System.Configuration

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

        ' get GLOBAL application-wide setting values
        ApplicationLicenseCode = ConfigurationSettings.AppSettings("LicenseCode")
        If ValidateLicenseCode(ApplicationLicenseCode) = True Then
            ApplicationWatermark = ""
        Else
            ApplicationWatermark = "[ezWebReports Unlicensed Evaluation]"
        End If
        ApplicationDataProviderName = ConfigurationSettings.AppSettings("DataProviderName")
        ApplicationConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
        ApplicationUsesWindowsSecurity = ConfigurationSettings.AppSettings("UseWindowsSecurity")
        If ApplicationUsesWindowsSecurity = "" Or (Not ApplicationUsesWindowsSecurity = "Y" And Not ApplicationUsesWindowsSecurity = "N") Then ApplicationUsesWindowsSecurity = "N"
        ApplicationPasswordExpireDays = ConfigurationSettings.AppSettings("PasswordExpireDays")
        If ApplicationPasswordExpireDays <= 0 Then ApplicationPasswordExpireDays = 30
        ApplicationAllowAllDataFilter = ConfigurationSettings.AppSettings("AllowAllDataFilter")
        If ApplicationAllowAllDataFilter = "" Or (Not ApplicationAllowAllDataFilter = "Y" And Not ApplicationAllowAllDataFilter = "N") Then ApplicationAllowAllDataFilter = "Y"

        FormattingCurrencySymbol = Left(ConfigurationSettings.AppSettings("ReportFormatting.CurrencySymbol"), 1)
        FormattingCurrencyPosition = ConfigurationSettings.AppSettings("ReportFormatting.CurrencyPosition")
        FormattingDateFormat = ConfigurationSettings.AppSettings("ReportFormatting.DateFormat")
        If FormattingCurrencySymbol = "" Then FormattingCurrencySymbol = "$"
        If FormattingCurrencyPosition = "" Then FormattingCurrencyPosition = "Left"
        If FormattingDateFormat = "" Then FormattingDateFormat = "MM/dd/yyyy"
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
        If InStr(Request.ServerVariables("HTTP_USER_AGENT"), "MSIE") Then
            Session("IsMSIE") = True
        Else
            Session("IsMSIE") = False
        End If
        Session("ApplicationName") = "EZ WebReports"
        Session("CopyrightMessage") = "Copyright &copy; 2003 Elberen Software, LLC - All Rights Reserved"
        Session("MaxViewPrintRows") = 10000
        Session("AppPhysicalPath") = Request.PhysicalApplicationPath
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the user
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub

End Class
