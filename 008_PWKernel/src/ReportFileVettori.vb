' Builds a carrier's export files for a comma-separated list of document keys. It reads the
' carrier's standard accessory parameters, keeps only the keys that pass the label check, and then
' runs the VAB, VAT and VAC generators in that order. All three share the same connections,
' transactions and parameter table. Errors are logged and returned as False, and on success the
' caller's key list is replaced by the keys actually processed.
Imports TelnoVan
Imports System.Data.Odbc

Partial Public Class ReportFileVettori
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Italian culture with no group separator and a comma decimal separator, so 1234.5 is written
    ''' as "1234,5".
    ''' </summary>
    Private FormatoDecimali As System.Globalization.CultureInfo

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Try
            Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)
            FormatoDecimali = New System.Globalization.CultureInfo("it-IT")
            FormatoDecimali.NumberFormat.NumberGroupSeparator = ""
            FormatoDecimali.NumberFormat.NumberDecimalSeparator = ","

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Public Function GeneraFileBartolini(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal ObjForn As FunzioniElementi.AnagraficaElementi, ByRef ListaKddt As String, ByVal VettoreRif As String) As Boolean
        Try
            Dim ObjFunz As New FunzioniParametriAggiuntivi(Login)
            Dim CollAccessori As New Hashtable
            Dim ListaAccessoriStdEnte As ArrayList = ObjFunz.RecuperaListaCampoValoreParametri(DBDataRead, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, (VettoreRif & "").Trim, True, 0, "")

            If Not ListaAccessoriStdEnte Is Nothing AndAlso ListaAccessoriStdEnte.Count > 0 Then
                ' Only the last row is kept, so earlier rows are overwritten. If nothing is
                ' returned, CollAccessori stays an empty Hashtable and all three flags stay False.
                For Each Riga As Hashtable In ListaAccessoriStdEnte
                    CollAccessori = Riga
                Next
            End If

            ' Computed once, to the minute, so the VAB and VAT generators receive the same
            ' timestamp.
            Dim DataProd As String = Date.Now.ToString("yyyyMMddHHmm")
            Dim CodaDirectPrintSuRepertorio As Boolean = False
            Dim AggTelDest As Boolean = False
            Dim AggMailAlert As Boolean = False


            If Not CollAccessori Is Nothing Then
                For Each Chiave In CollAccessori
                    Dim keyval As String = Chiave.key & ""
                    Select Case keyval.Trim()
                        Case "ACCODADATANOMEFILE"
                            ' The trimmed text is converted implicitly to Boolean. Text that
                            ' cannot convert throws, so the whole call ends in the catch with
                            ' False.
                            CodaDirectPrintSuRepertorio = (Chiave.value & "").Trim
                            Exit Select
                        Case "AGGTELDESTINATARIO"
                            AggTelDest = Chiave.value
                            Exit Select
                        Case "AGGMAILDESTXALERT"
                            AggMailAlert = Chiave.value
                            Exit Select
                    End Select
                Next
            End If

            Dim StringaElementiDaLavorare As String = ""
            Dim ListaDatiDaTrattare() As String = ListaKddt.Trim.Split(",")
            For Each kddt As String In ListaDatiDaTrattare
                ' Integer.Parse throws on non-numeric keys and fails the whole call. Blank, zero
                ' and negative keys are skipped, so " 12, ,0,7" yields candidates 12 and 7.
                If (kddt & "").Trim <> "" AndAlso Integer.Parse((kddt & "").Trim) > 0 Then
                    If ControllaPresenzaEtichette(DBDataRead, kddt, AggTelDest, AggMailAlert, True) = True Then StringaElementiDaLavorare &= (kddt & "").Trim & ","
                End If
            Next
            ' Drops the trailing separator, so "12,7," becomes "12,7".
            If (StringaElementiDaLavorare & "").Trim.EndsWith(",") = True Then StringaElementiDaLavorare = (StringaElementiDaLavorare & "").Trim.TrimEnd(",")

            If (StringaElementiDaLavorare & "").Trim <> "" Then
                ' A failing generator throws, so the later ones never run. VAC is not given the
                ' timestamp or the repertory flag.
                If GeneraFileVAB(DBData, DBDataTran, DBArchivio, DBArchivioTran, DBDataRead, ObjForn, StringaElementiDaLavorare, VettoreRif, CollAccessori, CodaDirectPrintSuRepertorio, DataProd) = False Then Throw New Exception("er_GeneraFileVAB")
                If GeneraFileVAT(DBData, DBDataTran, DBArchivio, DBArchivioTran, DBDataRead, ObjForn, StringaElementiDaLavorare, VettoreRif, CollAccessori, CodaDirectPrintSuRepertorio, DataProd) = False Then Throw New Exception("er_GeneraFileVAt")
                If GeneraFileVAC(DBData, DBDataTran, DBArchivio, DBArchivioTran, DBDataRead, ObjForn, StringaElementiDaLavorare, VettoreRif, CollAccessori) = False Then Throw New Exception("er_GeneraFileVAC")
            End If

            ' If no key qualifies, this becomes empty and the method still returns True. On
            ' failure the list is left unchanged.
            ListaKddt = (StringaElementiDaLavorare & "").Trim

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
