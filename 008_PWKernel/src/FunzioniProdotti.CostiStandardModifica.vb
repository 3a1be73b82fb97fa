' Maintains rows of a standard-cost table, whose name the caller passes in. Each row is keyed by
' product, warehouse code, price line and an integer validity range VALIDITADA..VALIDITAA. The
' file updates one row, deletes overlapping rows, checks ranges for overlap and confirms costs in
' bulk. Most operations come in layers: an overload with no connection opens one from
' Login.DBAziendaString, an overload with only a connection passes Nothing as the transaction, and
' the innermost overload builds the SQL and runs it on whatever connection and transaction it
' receives. Every query accepts only rows whose DITTA is null, empty or equal to Login.Azienda and
' whose STATO is null or empty. Each layer catches exceptions, logs them through Utility.LogRecord
' and returns False, so callers see only a Boolean.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Rewrites every cost, flag and key column of the single row identified by the old key values
    ''' (product, OldMagazzino, OldValiditaDa/OldValiditaA, OLdLineaPrz), so the key itself can
    ''' change in the same statement. A False result after the statement ran leaves its changes in
    ''' place; when a transaction is passed, the caller decides whether they survive by rolling
    ''' back.
    ''' </summary>
    Public Function ModificaCostiStandard(ByRef DBdata As Odbc.OdbcConnection,
                                          ByRef DBdataTran As Odbc.OdbcTransaction,
                                          ByVal tableName As String, ByVal Prodotto As String, ByVal OldMagazzino As String,
                                          ByVal Magazzino As String, ByVal OldValiditaDa As Integer, ByVal OldValiditaA As Integer,
                                          ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal OLdLineaPrz As String,
                                          ByVal LineaPrz As String, ByVal CPManodopera As Decimal,
                                          ByVal CPMateriale As Decimal, ByVal CPMacchina As Decimal,
                                          ByVal CPLavEsterna As Decimal, ByVal CPIndiretto As Decimal,
                                          ByVal CPAltri As Decimal, ByVal CPDirezionali As Decimal,
                                          ByVal CPAgg1 As Decimal, ByVal CPAgg2 As Decimal, ByVal CPAgg3 As Decimal,
                                          ByVal CDManodopera As Decimal,
                                          ByVal CDMateriale As Decimal, ByVal CDMacchina As Decimal,
                                          ByVal CDLavEsterna As Decimal, ByVal CDIndiretto As Decimal,
                                          ByVal CDAltri As Decimal, ByVal CDDirezionali As Decimal,
                                          ByVal CDAgg1 As Decimal, ByVal CDAgg2 As Decimal, ByVal CDAgg3 As Decimal,
                                          ByVal CPManodoperaManuale As Boolean, ByVal CPMaterialeManuale As Boolean,
                                          ByVal CPMacchinaManuale As Boolean, ByVal CPLavEsternaManuale As Boolean,
                                          ByVal Confermato As Boolean, ByVal ErrConfermato As ErroreConferma) As Boolean
        Dim strSQL As String = ""
        Try
            strSQL = "UPDATE " & tableName & " SET "
            ' PWDATA takes the database server's current time, while user and program fill the
            ' first two positional ? markers.
            strSQL &= "PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= "PWUTENTE=?,"
            strSQL &= "PWPROGRAMMA=?,"
            ' Validity bounds are integers concatenated directly; each text field is trimmed, has
            ' Nothing mapped to an empty string, and is passed through Utility.ValidateString
            ' before being quoted.
            strSQL &= "VALIDITADA=" & ValiditaDa & ","
            strSQL &= "VALIDITAA=" & ValiditaA & ","
            strSQL &= "LINEAPRZ='" & Utility.ValidateString((If(LineaPrz, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "',"
            ' Each cost is rounded to 6 decimals and the culture's decimal comma is turned into a
            ' dot so the literal reads as a SQL number; e.g. 12.3456789 becomes 12.345679, printed
            ' "12,345679" under a comma-decimal culture and sent as 12.345679.
            strSQL &= "CPMANODOPERA=" & Math.Round(CDec(CPManodopera), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPMATERIALE=" & Math.Round(CDec(CPMateriale), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPMACCHINA=" & Math.Round(CDec(CPMacchina), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPLAVESTERNA=" & Math.Round(CDec(CPLavEsterna), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPINDIRETTO=" & Math.Round(CDec(CPIndiretto), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPALTRI=" & Math.Round(CDec(CPAltri), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPDIREZIONALI=" & Math.Round(CDec(CPDirezionali), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPAGG1=" & Math.Round(CDec(CPAgg1), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPAGG2=" & Math.Round(CDec(CPAgg2), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CPAGG3=" & Math.Round(CDec(CPAgg3), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDMANODOPERA=" & Math.Round(CDec(CDManodopera), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDMATERIALE=" & Math.Round(CDec(CDMateriale), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDMACCHINA=" & Math.Round(CDec(CDMacchina), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDLAVESTERNA=" & Math.Round(CDec(CDLavEsterna), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDINDIRETTO=" & Math.Round(CDec(CDIndiretto), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDALTRI=" & Math.Round(CDec(CDAltri), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDDIREZIONALI=" & Math.Round(CDec(CDDirezionali), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDAGG1=" & Math.Round(CDec(CDAgg1), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDAGG2=" & Math.Round(CDec(CDAgg2), 6).ToString.Replace(",", ".") & ","
            strSQL &= "CDAGG3=" & Math.Round(CDec(CDAgg3), 6).ToString.Replace(",", ".") & ","
            ' The four manual-override flags and Confermato are stored as the integer
            ' Utility.Convert_BooleanToInt returns.
            strSQL &= "CPMANODOPERAM=" & Utility.Convert_BooleanToInt(CPManodoperaManuale) & ","
            strSQL &= "CPMATERIALEM=" & Utility.Convert_BooleanToInt(CPMaterialeManuale) & ","
            strSQL &= "CPMACCHINAM=" & Utility.Convert_BooleanToInt(CPMacchinaManuale) & ","
            strSQL &= "CPLAVESTERNAM=" & Utility.Convert_BooleanToInt(CPLavEsternaManuale) & ","
            strSQL &= "CONFERMATO=" & Utility.Convert_BooleanToInt(Confermato) & ","
            ' ErrConfermato is an enum and is stored by its underlying integer value.
            strSQL &= "ERRCONFERMATO=" & CInt(ErrConfermato) & ","
            strSQL &= "MAGAZZINO='" & Utility.ValidateString((If(Magazzino, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            ' The WHERE clause matches the old key values, not the new ones used in SET; the third
            ' ? marker, for DITTA, sits here.
            strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND PRODOTTO ='" & Utility.ValidateString((If(Prodotto, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND VALIDITADA=" & OldValiditaDa
            strSQL &= " AND VALIDITAA=" & OldValiditaA
            strSQL &= " AND MAGAZZINO='" & Utility.ValidateString((If(OldMagazzino, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND LINEAPRZ='" & Utility.ValidateString((If(OLdLineaPrz, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"

            Dim cmdUpdate As Odbc.OdbcCommand = Nothing
            ' An OdbcCommand on a connection with a pending transaction must be given that
            ' transaction, so the command is built to match what the caller passed.
            If DBdataTran Is Nothing Then
                cmdUpdate = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdUpdate = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position, not by name, so these three must be added in the
            ' order the markers appear in strSQL: PWUTENTE, PWPROGRAMMA, DITTA. Appending "" turns
            ' a Nothing value into an empty string.
            cmdUpdate.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdUpdate.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdUpdate.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            ' Only exactly one affected row counts as success. Zero rows (old key not found, or
            ' filtered out by DITTA/STATO) and several rows both throw, putting the SQL text in
            ' the message for the log.
            If cmdUpdate.ExecuteNonQuery = 1 Then
                Return True
            Else
                Throw New Exception("er_strsql_" & strSQL)
            End If

        Catch ex As Exception
            ' This catch handles both database errors and the row-count failure above, so the
            ' caller cannot tell them apart.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained delete: opens its own connection and transaction, delegates to the
    ''' transactional overload, and commits only when that overload reports success.
    ''' </summary>
    Public Function EliminaCostiStandard(ByVal tableName As String, ByVal Prodotto As String, ByVal Magazzino As String, ByVal LineaPrz As String, ByVal ValiditaDA As Integer, ByVal ValiditaA As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction makes the delete all-or-nothing: a failure anywhere reaches the
            ' Rollback in the Catch block.
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload swallows its own errors and returns False, so False is turned
            ' into an exception here to reach the rollback path.
            If Not (EliminaCostiStandard(DBdata, DBdataTran, tableName, Prodotto, Magazzino, LineaPrz, ValiditaDA, ValiditaA)) Then
                Throw New Exception("er_EliminaCostiStandard_" & Prodotto)
            Else
                ' Commit must come before Close, because closing a connection with a pending
                ' transaction rolls it back.
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on every path and closes the connection if an exception left it open; on the
            ' success path it is already closed.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row for the product, warehouse and price line whose validity range overlaps
    ''' ValiditaDA..ValiditaA, not only an exact match.
    ''' </summary>
    Public Function EliminaCostiStandard(ByRef DBdata As Odbc.OdbcConnection,
                                    ByRef DBdataTran As Odbc.OdbcTransaction, ByVal tableName As String, ByVal Prodotto As String, ByVal Magazzino As String, ByVal LineaPrz As String, ByVal ValiditaDA As Integer, ByVal ValiditaA As Integer) As Boolean

        Try

            Dim strSQL As String = "DELETE FROM " & tableName & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND PRODOTTO ='" & Utility.ValidateString((If(Prodotto, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND MAGAZZINO='" & Utility.ValidateString((If(Magazzino, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND LINEAPRZ='" & Utility.ValidateString((If(LineaPrz, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND ("
            ' Three overlap cases, all with inclusive bounds: the row contains the new start, the
            ' row contains the new end, or the row lies wholly inside the new range. For a range
            ' 10..20, rows 5..12, 18..30 and 12..15 are deleted by the first, second and third
            ' case respectively, while 21..25 is kept.
            strSQL &= "       (VALIDITADA<=" & ValiditaDA & " AND VALIDITAA>=" & ValiditaDA & ")"
            strSQL &= "    OR (VALIDITADA<=" & ValiditaA & "  AND VALIDITAA>=" & ValiditaA & " )"
            strSQL &= "    OR (VALIDITADA>=" & ValiditaDA & " AND VALIDITAA<=" & ValiditaA & " )"
            strSQL &= " )"

            ' The command is always built with DBdataTran, so the caller must pass the transaction
            ' that is open on the connection, if any.
            Dim cmdDelete As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdDelete.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            ' ExecuteNonQuery returns the number of deleted rows, so deleting nothing still
            ' returns True; only a negative count is treated as a failure.
            If cmdDelete.ExecuteNonQuery < 0 Then
                Throw New Exception("er_EliminaCostiStandard_" & strSQL)
            Else
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens a short-lived connection with no transaction and asks the full overload whether any
    ''' row overlaps the given range.
    ''' </summary>
    Public Function PresenzaContoStandard(ByVal tableName As String, ByVal CodiceProdotto As String, ByVal ValiditaDA As Integer, ByVal ValiditaA As Integer, ByVal Magazzino As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ritorno As Boolean = PresenzaContoStandard(DBdata, Nothing, tableName, CodiceProdotto, ValiditaDA, ValiditaA, Magazzino)

            DBdata.Close()

            Return ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function PresenzaContoStandard(ByRef DBdata As Odbc.OdbcConnection,
                                     ByVal tableName As String, ByVal CodiceProdotto As String, ByVal ValiditaDA As Integer, ByVal ValiditaA As Integer, ByVal Magazzino As String) As Boolean
        Try

            Return PresenzaContoStandard(DBdata, Nothing, tableName, CodiceProdotto, ValiditaDA, ValiditaA, Magazzino)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reports whether any active row for the product and warehouse has a validity range
    ''' overlapping ValiditaDA..ValiditaA; the price line is not part of the match.
    ''' </summary>
    Public Function PresenzaContoStandard(ByRef DBdata As Odbc.OdbcConnection,
                                ByRef DBdataTran As Odbc.OdbcTransaction, ByVal tableName As String, ByVal CodiceProdotto As String, ByVal ValiditaDA As Integer, ByVal ValiditaA As Integer, ByVal Magazzino As String) As Boolean
        Try

            Dim strSQL As String = "SELECT * FROM " & tableName & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND PRODOTTO='" & Utility.ValidateString((If(CodiceProdotto, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND MAGAZZINO='" & Utility.ValidateString((If(Magazzino, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            ' Interval overlap test: a row is left out only when it starts after the requested end
            ' or ends before the requested start. Bounds are inclusive, so for a request of 10..20
            ' a row 20..30 counts (20 > 20 and 30 < 10 are both false), while a row 21..30 does
            ' not.
            strSQL &= " AND NOT(VALIDITADA>" & ValiditaA & " OR VALIDITAA<" & ValiditaDA & ")"

            Dim cmdSelect As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdSelect = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdSelect = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmdSelect.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The rows are loaded into a DataTable only so they can be counted.
            Dim adpPrecod As New Odbc.OdbcDataAdapter(cmdSelect)
            Dim tblPrecod As DataTable = New DataTable()
            adpPrecod.Fill(tblPrecod)

            ' One or more matching rows means present. A query error also yields False, the same
            ' answer as absent.
            If tblPrecod.Rows.Count > 0 Then
                Return True
            ElseIf tblPrecod.Rows.Count = 0 Then
                Return False
            Else
                Throw New Exception("er_presenzaCostoStandard_" & CodiceProdotto)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Single-date variant: opens its own connection and checks for a row valid on the value
    ''' Validita.
    ''' </summary>
    Public Function PresenzaContoStandardInSingolaData(ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Validita As Integer, ByVal Magazzino As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ritorno As Boolean = PresenzaContoStandardInSingolaData(DBdata, Nothing, tableName, CodiceProdotto, Validita, Magazzino)

            DBdata.Close()

            Return ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function PresenzaContoStandardInSingolaData(ByRef DBdata As Odbc.OdbcConnection,
                                     ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Validita As Integer, ByVal Magazzino As String) As Boolean
        Try

            Return PresenzaContoStandardInSingolaData(DBdata, Nothing, tableName, CodiceProdotto, Validita, Magazzino)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Looks for the row of the product and warehouse whose range contains Validita, inclusive at
    ''' both ends.
    ''' </summary>
    Public Function PresenzaContoStandardInSingolaData(ByRef DBdata As Odbc.OdbcConnection,
                                ByRef DBdataTran As Odbc.OdbcTransaction, ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Validita As Integer, ByVal Magazzino As String) As Boolean
        Try

            Dim strSQL As String = "SELECT * FROM " & tableName & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND PRODOTTO='" & Utility.ValidateString((If(CodiceProdotto, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND MAGAZZINO='" & Utility.ValidateString((If(Magazzino, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            strSQL &= " AND (VALIDITADA<=" & Validita & " AND VALIDITAA>=" & Validita & ")"

            Dim cmdSelect As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdSelect = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdSelect = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmdSelect.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim adpPrecod As New Odbc.OdbcDataAdapter(cmdSelect)
            Dim tblPrecod As DataTable = New DataTable()
            adpPrecod.Fill(tblPrecod)

            ' Unlike PresenzaContoStandard, this requires exactly one match. Two or more matching
            ' rows throw, are logged and produce False, the same answer as no row. For Validita 15
            ' and rows 10..20 and 14..30, the result is False.
            If tblPrecod.Rows.Count = 1 Then
                Return True
            ElseIf tblPrecod.Rows.Count = 0 Then
                Return False
            Else
                Throw New Exception("er_presenzaCostoStandard_" & CodiceProdotto & "_" & Validita)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the proposed range ValiditaDa..ValiditaA overlaps no existing row for the
    ''' product and warehouse. When editing, pass OldValiditaDa/OldValiditaA so the row being edited
    ''' does not clash with itself; for a new row, leave the -1 defaults.
    ''' </summary>
    Public Function ControllaUnivocitaValidita(ByVal tableName As String, ByVal CodiceProdotto As String,
ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal Magazzino As String,
Optional ByVal OldValiditaDa As Integer = -1, Optional ByVal OldValiditaA As Integer = -1) As Boolean

        Dim DBdata As New Odbc.OdbcConnection

        Try


            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The optional old bounds are forwarded unchanged, including the -1 defaults.
            Dim ritorno As Boolean = ControllaUnivocitaValidita(DBdata, Nothing, tableName, CodiceProdotto, ValiditaDa, ValiditaA, Magazzino, OldValiditaDa, OldValiditaA)

            DBdata.Close()

            Return ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function ControllaUnivocitaValidita(ByRef DBData As Odbc.OdbcConnection, ByVal tableName As String, ByVal CodiceProdotto As String,
ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal Magazzino As String,
Optional ByVal OldValiditaDa As Integer = -1, Optional ByVal OldValiditaA As Integer = -1) As Boolean
        Try


            Return ControllaUnivocitaValidita(DBData, Nothing, tableName, CodiceProdotto, ValiditaDa, ValiditaA, Magazzino, OldValiditaDa, OldValiditaA)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Innermost check: loads the validity bounds of the matching rows and tests each one in code
    ''' for overlap with the proposed range.
    ''' </summary>
    Public Function ControllaUnivocitaValidita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal tableName As String, ByVal CodiceProdotto As String,
ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal Magazzino As String,
Optional ByVal OldValiditaDa As Integer = -1, Optional ByVal OldValiditaA As Integer = -1) As Boolean
        Try

            Dim strSQL As String = "SELECT VALIDITADA,VALIDITAA FROM " & tableName
            strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND PRODOTTO='" & Utility.ValidateString((If(CodiceProdotto, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"

            strSQL &= " AND MAGAZZINO='" & Utility.ValidateString((If(Magazzino, "")).Trim, TelnoVan.TelnoVan.MatchType.STRING_NORMAL) & "'"
            ' A non-negative OldValiditaDa excludes rows whose bounds equal the old pair; with the
            ' default -1, no row is excluded. The price line is not in the filter, so every price
            ' line of the product and warehouse with those exact bounds is excluded.
            If OldValiditaDa >= 0 AndAlso Not OldValiditaDa < 0 Then
                strSQL &= " AND NOT (VALIDITADA=" & OldValiditaDa & " AND VALIDITAA=" & OldValiditaA & ")"
            End If

            Dim cmdSelect As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdSelect = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmdSelect = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmdSelect.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim adpPrecod As New Odbc.OdbcDataAdapter(cmdSelect)
            Dim tblPrecod As DataTable = New DataTable()
            adpPrecod.Fill(tblPrecod)

            ' Rows are scanned until the first clash; an empty result leaves ritorno True.
            Dim myEnum As IEnumerator = tblPrecod.Rows.GetEnumerator
            Dim ritorno As Boolean = True
            While myEnum.MoveNext()
                ' Clash when the new start falls inside an existing row, inclusive. Current(...)
                ' returns Objects, so these comparisons use late-bound conversion.
                If ValiditaDa <= myEnum.Current("VALIDITAA") AndAlso ValiditaDa >= myEnum.Current("VALIDITADA") Then
                    ritorno = False
                    Exit While
                End If

                ' Clash when the new end falls inside an existing row.
                If ValiditaA >= myEnum.Current("VALIDITADA") AndAlso ValiditaA <= myEnum.Current("VALIDITAA") Then
                    ritorno = False
                    Exit While
                End If

                ' Clash when the new range wholly covers an existing row. The three tests mirror
                ' the overlap cases of EliminaCostiStandard: a proposed 10..20 against a row
                ' 12..15 fails only here, while a row 21..25 passes all three.
                If ValiditaDa <= myEnum.Current("VALIDITADA") AndAlso ValiditaA >= myEnum.Current("VALIDITAA") Then
                    ritorno = False
                    Exit While
                End If
            End While

            Return ritorno

        Catch ex As Exception
            ' A query error returns False, which callers cannot tell apart from a range clash.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the bulk confirmation: opens a connection and a transaction, runs
    ''' the overload that receives them, and commits only when it returns True.
    ''' </summary>
    Public Function ConfermaCostiDiMassa(ByVal ValiditaDa As Integer, ValiditaA As Integer,
                                   ByVal FiltroLivello As LivelloProdotto,
                                   ByVal FiltroLivelloProd As LivelloProdotto,
                                   ByVal FiltroClsMerc As String,
                                   ByVal FiltroFamiglia As String,
                                   ByVal FiltroMacroFamiglia As String,
                                   ByVal FiltroRaggMacroFamiglia As String,
                                   ByVal FiltroGruppo As String,
                                   ByVal FiltroSottoGruppo As String,
                                   ByVal FiltroMacroSottoGruppo As String,
                                   ByVal FiltroTipoProdotto As String,
                                   ByVal FiltroTipologia As String,
                                   ByVal FiltroMacroTipologia As String,
                                   ByVal FiltroMarca As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try


            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The overload reports failure as False, so that result is turned into an exception to
            ' reach the rollback in the Catch block.
            If Not ConfermaCostiDiMassa(DBdata, DBdataTran,
                                 ValiditaDa, ValiditaA,
                                        FiltroLivelloProd,
                                        FiltroClsMerc,
                                        FiltroFamiglia,
                                        FiltroMacroFamiglia,
                                        FiltroRaggMacroFamiglia,
                                        FiltroGruppo,
                                        FiltroSottoGruppo,
                                        FiltroMacroSottoGruppo,
                                        FiltroTipoProdotto,
                                        FiltroTipologia,
                                        FiltroMacroTipologia,
                                        FiltroMarca) Then
                Throw New Exception("er_ConfermaCostiDiMassa_" & ValiditaDa & "_" & ValiditaA)
            End If

            ' Commit comes before Close so the confirmations are kept; Finally then finds the
            ' connection already closed.
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback is attempted only once BeginTransaction has succeeded; if Open failed,
            ' DBdataTran is still Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
End Class
