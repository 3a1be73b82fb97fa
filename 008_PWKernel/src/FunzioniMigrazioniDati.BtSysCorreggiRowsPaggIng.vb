' Writes corrections onto the ingoing delivery-note records of the garrorel_ddtfor_btsis tables,
' one row record and one header record at a time, each keyed by KTESTATA. Each function builds a
' single UPDATE statement by string concatenation and runs it on the caller's ODBC connection and
' transaction. It sets the outcome fields from the correction note, then calls
' BTSYS_AggiornaHeadEsito with the base table name. Neither function commits or rolls back, so the
' caller must call them inside an open transaction and decide what to do with it from the Boolean
' result.
Imports Ionic.Zip
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Math
Imports OfficeOpenXml


Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' Overwrites all five product slots (code, name, unit, type, quantity) of the row record for
    ''' KTESTATA with the values given. Slots the caller does not use must still be passed, because
    ''' every column is written. Returns True only if the UPDATE touched at least one row and
    ''' BTSYS_AggiornaHeadEsito also returned True.
    ''' </summary>
    Public Function BTSYS_CorreggiRowsIng(ByRef DBData As Odbc.OdbcConnection,
                                          ByRef DBDataTran As Odbc.OdbcTransaction,
                                          ByVal KTESTATA As Integer,
                                          ByVal cd_prd01 As String, ByVal nm_prd01 As String, ByVal un_prd01 As String, ByVal tp_prd01 As String, ByVal ps_prd01 As Decimal,
                                          ByVal cd_prd02 As String, ByVal nm_prd02 As String, ByVal un_prd02 As String, ByVal tp_prd02 As String, ByVal ps_prd02 As Decimal,
                                          ByVal cd_prd03 As String, ByVal nm_prd03 As String, ByVal un_prd03 As String, ByVal tp_prd03 As String, ByVal ps_prd03 As Decimal,
                                          ByVal cd_prd04 As String, ByVal nm_prd04 As String, ByVal un_prd04 As String, ByVal tp_prd04 As String, ByVal ps_prd04 As Decimal,
                                          ByVal cd_prd05 As String, ByVal nm_prd05 As String, ByVal un_prd05 As String, ByVal tp_prd05 As String, ByVal ps_prd05 As Decimal,
                                          ByVal NOTAESITO As String) As Boolean
        ' Every failure, including an update that matches no rows, is logged and reported only as
        ' False. The exception never reaches the caller, who must roll back the shared transaction
        ' itself.
        Try
            Dim MySql As String = "UPDATE garrorel_ddtfor_btsis_rows SET"
            Dim Cmd As Odbc.OdbcCommand = Nothing
            MySql = MySql + " cd_prd01='" & Utility.ValidateString(cd_prd01, MatchType.SqlText) & "',"
            MySql = MySql + " nm_prd01='" & Utility.ValidateString(nm_prd01, MatchType.SqlText) & "',"
            MySql = MySql + " un_prd01='" & Utility.ValidateString(un_prd01, MatchType.SqlText) & "',"
            MySql = MySql + " tp_prd01='" & Utility.ValidateString(tp_prd01, MatchType.SqlText) & "',"
            ' Decimal.ToString follows the current culture, so the comma is replaced to give SQL a
            ' dot separator: 12.3456789 rounds to 12.345679, prints as "12,345679" under an
            ' Italian culture, and is sent as 12.345679.
            MySql = MySql + " ps_prd01=" & Math.Round(ps_prd01, 6).ToString.Replace(",", ".") & ","

            MySql = MySql + " cd_prd02='" & Utility.ValidateString(cd_prd02, MatchType.SqlText) & "',"
            MySql = MySql + " nm_prd02='" & Utility.ValidateString(nm_prd02, MatchType.SqlText) & "',"
            MySql = MySql + "un_prd02='" & Utility.ValidateString(un_prd02, MatchType.SqlText) & "',"
            MySql = MySql + " tp_prd02='" & Utility.ValidateString(tp_prd02, MatchType.SqlText) & "',"
            MySql = MySql + " ps_prd02=" & Math.Round(ps_prd02, 6).ToString.Replace(",", ".") & ","

            MySql = MySql + " cd_prd03='" & Utility.ValidateString(cd_prd03, MatchType.SqlText) & "',"
            MySql = MySql + " nm_prd03='" & Utility.ValidateString(nm_prd03, MatchType.SqlText) & "',"
            MySql = MySql + " un_prd03='" & Utility.ValidateString(un_prd03, MatchType.SqlText) & "',"
            MySql = MySql + " tp_prd03='" & Utility.ValidateString(tp_prd03, MatchType.SqlText) & "',"
            MySql = MySql + " ps_prd03=" & Math.Round(ps_prd03, 6).ToString.Replace(",", ".") & ","

            MySql = MySql + " cd_prd04='" & Utility.ValidateString(cd_prd04, MatchType.SqlText) & "',"
            MySql = MySql + " nm_prd04='" & Utility.ValidateString(nm_prd04, MatchType.SqlText) & "',"
            MySql = MySql + " un_prd04='" & Utility.ValidateString(un_prd04, MatchType.SqlText) & "',"
            MySql = MySql + " tp_prd04='" & Utility.ValidateString(tp_prd04, MatchType.SqlText) & "',"
            MySql = MySql + " ps_prd04=" & Math.Round(ps_prd04, 6).ToString.Replace(",", ".") & ","

            MySql = MySql + " cd_prd05='" & Utility.ValidateString(cd_prd05, MatchType.SqlText) & "',"
            MySql = MySql + " nm_prd05='" & Utility.ValidateString(nm_prd05, MatchType.SqlText) & "',"
            MySql = MySql + " un_prd05='" & Utility.ValidateString(un_prd05, MatchType.SqlText) & "',"
            MySql = MySql + " tp_prd05='" & Utility.ValidateString(tp_prd05, MatchType.SqlText) & "',"
            MySql = MySql + " ps_prd05=" & Math.Round(ps_prd05, 6).ToString.Replace(",", ".") & ","

            ' Concatenating with "" lets a Nothing note pass the check without an exception.
            ' Trailing commas are stripped, so "qty,unit,," becomes "qty,unit" and a note of only
            ' commas becomes empty.
            If (NOTAESITO & "").EndsWith(",") Then NOTAESITO = NOTAESITO.TrimEnd(","c)

            ' A non-empty note means the record still carries remarks and gets ESITO 3; an empty
            ' or Nothing note clears the note and gets ESITO 1. Single quotes in the note are
            ' doubled here rather than passed through ValidateString.
            If NOTAESITO <> "" Then
                MySql = MySql & "NOTAESITO='" & NOTAESITO.Replace("'", "''") & "',ESITO=" & 3
            Else
                MySql = MySql & "NOTAESITO='',ESITO=" & 1
            End If
            MySql = MySql & " WHERE KTESTATA=" & KTESTATA
            Cmd = New Odbc.OdbcCommand(MySql, DBData, DBDataTran)
            ' A KTESTATA with no row record affects 0 rows, and the exception raised here turns
            ' that into a False result.
            If Cmd.ExecuteNonQuery() < 1 Then Throw New Exception("er_BTSYS_CorreggiRowsIng__" & KTESTATA)
            ' The base table name is passed, not the _rows table, so the header refresh runs
            ' against garrorel_ddtfor_btsis after every row correction.
            If Not BTSYS_AggiornaHeadEsito(DBData, DBDataTran, KTESTATA, "garrorel_ddtfor_btsis") Then Throw New Exception("er_BTSYS_AggiornaHeadEsito_" & KTESTATA)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Header counterpart of BTSYS_CorreggiRowsIng. It uses the same note and ESITO rules and the
    ''' same header refresh, but writes to garrorel_ddtfor_btsis_pagg.
    ''' </summary>
    Public Function BTSYS_CorreggiPaggIng(ByRef DBData As Odbc.OdbcConnection,
                                          ByRef DBDataTran As Odbc.OdbcTransaction,
                                          ByVal KTESTATA As Integer,
                                          ByVal id_imp As String,
                                          ByVal societa As String,
                                          ByVal area As String,
                                          ByVal impianto As String,
                                          ByVal annofisc As Integer,
                                          ByVal st_h As String,
                                          ByVal ed_h As String,
                                          ByVal camion As String,
                                          ByVal targa As String,
                                          ByVal NOTAESITO As String) As Boolean
        Try
            Dim MySql As String = "UPDATE garrorel_ddtfor_btsis_pagg SET"
            Dim Cmd As Odbc.OdbcCommand = Nothing
            MySql = MySql + "  societa='" & Utility.ValidateString(societa, MatchType.SqlText) & "',"
            MySql = MySql + " area='" & Utility.ValidateString(area, MatchType.SqlText) & "',"
            MySql = MySql + " impianto='" & Utility.ValidateString(impianto, MatchType.SqlText) & "',"
            ' annofisc is an Integer, so it goes into the statement unquoted, unlike the text
            ' columns around it.
            MySql = MySql + "  annofisc=" & annofisc & ","
            MySql = MySql + "  st_h='" & Utility.ValidateString(st_h, MatchType.SqlText) & "',"
            MySql = MySql + "  ed_h='" & Utility.ValidateString(ed_h, MatchType.SqlText) & "',"
            MySql = MySql + " id_imp='" & Utility.ValidateString(id_imp, MatchType.SqlText) & "',"
            MySql = MySql + " camion='" & Utility.ValidateString(camion, MatchType.SqlText) & "',"
            MySql = MySql + " targa='" & Utility.ValidateString(targa, MatchType.SqlText) & "',"
            ' Same note cleanup as in BTSYS_CorreggiRowsIng, so both functions derive ESITO from
            ' identical note text.
            If (NOTAESITO & "").EndsWith(",") Then NOTAESITO = NOTAESITO.TrimEnd(","c)

            If NOTAESITO <> "" Then
                MySql = MySql & "NOTAESITO='" & NOTAESITO.Replace("'", "''") & "',ESITO=" & 3
            Else
                MySql = MySql & "NOTAESITO='',ESITO=" & 1
            End If
            MySql = MySql & " WHERE KTESTATA=" & KTESTATA
            Cmd = New Odbc.OdbcCommand(MySql, DBData, DBDataTran)
            ' When no header record matches KTESTATA, this exception makes the function return
            ' False before the header refresh runs.
            If Cmd.ExecuteNonQuery() < 1 Then Throw New Exception("er_BTSYS_CorreggiPagg__" & KTESTATA)
            If Not BTSYS_AggiornaHeadEsito(DBData, DBDataTran, KTESTATA, "garrorel_ddtfor_btsis") Then Throw New Exception("er_BTSYS_AggiornaHeadEsito_" & KTESTATA)
            Return True
        Catch ex As Exception
            ' The error is recorded against the logged-in user. The caller only ever sees False
            ' and cannot tell a missing record from a failed refresh or a database error.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
