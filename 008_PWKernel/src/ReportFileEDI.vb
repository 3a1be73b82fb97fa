' Builds the shared login, a utility helper created from that login, and a number culture whose
' separators the caller chooses, for the rest of the class to use.
Imports System.Web
Imports System.Globalization
Imports Ionic.Zip
Imports System.Data.OleDb
Imports System.Net.Mail
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.Definitions

Partial Public Class ReportFileEDI

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    Private FormatoDecimali As CultureInfo

    Sub New(ByVal LoginValue As StrutturaLogin, ByVal CultureInfo As String, ByVal NumberGroupSeparator As String, ByVal NumberDecimalSeparator As String)
        Try
            Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)

            ' Only the group and decimal separators are overridden; every other setting keeps the
            ' named culture's values.
            FormatoDecimali = New CultureInfo(CultureInfo)
            FormatoDecimali.NumberFormat.NumberGroupSeparator = NumberGroupSeparator
            FormatoDecimali.NumberFormat.NumberDecimalSeparator = NumberDecimalSeparator
        Catch ex As Exception
            ' Errors are logged under the login's user instead of being thrown, so construction
            ' can finish with fields unset.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
