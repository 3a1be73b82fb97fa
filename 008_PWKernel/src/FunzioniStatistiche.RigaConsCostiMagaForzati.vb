' Writes rows into the statistics tables over ODBC and reads them back. There are monthly
' consumption rows, each with twelve value columns and twelve quantity or percentage columns, and
' forced cost rows, each holding ten cost components for a product and warehouse over a start and
' end year-month pair. Every statement is built as SQL text. String codes go through
' Utility.ValidateString or apostrophe doubling, and decimals are rounded to six places and
' written with a dot separator. The forced-cost operations are layered: a public overload opens
' its own connection from Login.DBAziendaString (and, for writes, its own transaction), then
' delegates to an overload that works on the caller's connection and optional transaction, so
' several operations can share one unit of work. Failures are logged with Utility.LogRecord and
' reported as False or a default result rather than thrown, and rows are stamped with or filtered
' by Login.Azienda.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Data
Imports System.IO
Imports Siberix.ReportWriter
Imports System.Web
Imports Ionic.Zip

Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Adds one row to st_consumieff using the caller's already open connection and, if given, its
    ''' transaction. The caller owns both and decides whether to commit or roll back. Returns True
    ''' only when exactly one row was inserted. Any exception, including an unexpected row count, is
    ''' logged and turned into False, so a caller batching several rows must check every result
    ''' before committing.
    ''' </summary>
    Public Function InserisciRigaConsEff(ByRef DBdata As OdbcConnection, _
                                        ByRef DBdataTran As OdbcTransaction, _
                                        ByVal TipoRiga As TipoRigaConsEff, _
                                        ByVal Anno As Integer, _
                                        ByVal Magazzino As String, _
                                        ByVal Causale As String, _
                                        ByVal Prodotto As String, _
                                        ByVal ClasseMerceologica As String, _
                                        ByVal Famiglia As String, _
                                        ByVal Gruppo As String, _
                                        ByVal sottoGruppo As String, _
                                        ByVal UM As String, _
                                        ByVal Valore01 As Decimal, _
                                        ByVal Valore02 As Decimal, _
                                        ByVal Valore03 As Decimal, _
                                        ByVal Valore04 As Decimal, _
                                        ByVal Valore05 As Decimal, _
                                        ByVal Valore06 As Decimal, _
                                        ByVal Valore07 As Decimal, _
                                        ByVal Valore08 As Decimal, _
                                        ByVal Valore09 As Decimal, _
                                        ByVal Valore10 As Decimal, _
                                        ByVal Valore11 As Decimal, _
                                        ByVal Valore12 As Decimal, _
                                        ByVal Quantita01 As Decimal, _
                                        ByVal Quantita02 As Decimal, _
                                        ByVal Quantita03 As Decimal, _
                                        ByVal Quantita04 As Decimal, _
                                        ByVal Quantita05 As Decimal, _
                                        ByVal Quantita06 As Decimal, _
                                        ByVal Quantita07 As Decimal, _
                                        ByVal Quantita08 As Decimal, _
                                        ByVal Quantita09 As Decimal, _
                                        ByVal Quantita10 As Decimal, _
                                        ByVal Quantita11 As Decimal, _
                                        ByVal Quantita12 As Decimal, _
                                        ByVal Elemento As String _
                                        ) As Boolean
        Try
            Dim StrInsert As String
            Dim CmdInsert As OdbcCommand

            ' The columns INUSE, USERINUSE, PRGINUSE, PWUTENTE, PWPROGRAMMA and STATO get 0 or
            ' empty strings, and DITTA gets the current company. Every name added to this column
            ' list needs a value at the same position in the VALUES part built below, or the
            ' statement fails or fills the wrong columns.
            StrInsert = "INSERT INTO st_consumieff (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StrInsert = StrInsert & "TIPORIGA,ANNO,MAGAZZINO,PRODOTTO,CLASSEMERCEOLOGICA,FAMIGLIA,GRUPPO,SOTTOGRUPPO,CAUSALE,UM,"
            StrInsert = StrInsert & "VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12,"
            StrInsert = StrInsert & "QUANTITA01,QUANTITA02,QUANTITA03,QUANTITA04,QUANTITA05,QUANTITA06,QUANTITA07,QUANTITA08,QUANTITA09,QUANTITA10,QUANTITA11,QUANTITA12,ELEMENTO)"
            StrInsert = StrInsert & " VALUES (0,'','','','','" & Login.Azienda & "','',"
            ' Concatenating the enum with & converts it to its underlying number, so TIPORIGA
            ' stores the numeric value, not the member name.
            StrInsert = StrInsert & TipoRiga & ","
            StrInsert = StrInsert & Anno & ","
            ' Each code is replaced by an empty string when Nothing, then passed to
            ' Utility.ValidateString with CodiceFilter and wrapped in single quotes. A missing
            ' code is therefore stored as '' instead of raising an error.
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Magazzino, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Prodotto, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(ClasseMerceologica, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Famiglia, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Gruppo, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(sottoGruppo, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Causale, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(UM, ""), MatchType.CodiceFilter) & "',"
            ' Rounding to six places and then swapping commas for dots keeps the SQL literal valid
            ' under a culture with a decimal comma. For example, 12.3456789 rounds to 12.345679,
            ' an Italian culture prints it as "12,345679", and the Replace produces 12.345679.
            ' Decimal's default ToString adds no group separators, so the decimal comma is the
            ' only one replaced.
            StrInsert = StrInsert & Math.Round(Valore01, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore02, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore03, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore04, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore05, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore06, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore07, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore08, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore09, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore10, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore11, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore12, 6).ToString.Replace(",", ".") & ","

            ' Quantities follow in month order 01 to 12 and match QUANTITA01 to QUANTITA12 in the
            ' column list. The comma after the twelfth quantity is followed by ELEMENTO.
            StrInsert = StrInsert & Math.Round(Quantita01, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita02, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita03, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita04, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita05, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita06, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita07, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita08, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita09, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita10, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita11, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Quantita12, 6).ToString.Replace(",", ".") & ","
            ' ELEMENTO gets the same null handling and filtering as the other codes, and the
            ' closing parenthesis ends the VALUES list.
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Elemento, ""), MatchType.CodiceFilter) & "')"

            'effettua insert del consumo effettivo
            CmdInsert = New OdbcCommand(StrInsert, DBdata, DBdataTran)
            ' ExecuteNonQuery returns the number of affected rows. Any count other than one is
            ' turned into an exception, so it takes the same log-and-False path as a driver error.
            If CmdInsert.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_st_consumieff")
            End If

            Return True

        Catch ex As Exception
            ' Only the exception and the current user are logged. The statement text is not
            ' included in the log, and the transaction is left for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Has the same contract as InserisciRigaConsEff but writes to st_consumiperc, filling the
    ''' second block of twelve columns (QTAPERC01 to QTAPERC12) from the QtaPerc arguments. The two
    ''' methods build their statements separately, so a column change to one table must be made in
    ''' its own method.
    ''' </summary>
    Public Function InserisciRigaConsPerc(ByRef DBdata As OdbcConnection, _
                                        ByRef DBdataTran As OdbcTransaction, _
                                        ByVal TipoRiga As TipoRigaConsEff, _
                                        ByVal Anno As Integer, _
                                        ByVal Magazzino As String, _
                                        ByVal Causale As String, _
                                        ByVal Prodotto As String, _
                                        ByVal ClasseMerceologica As String, _
                                        ByVal Famiglia As String, _
                                        ByVal Gruppo As String, _
                                        ByVal sottoGruppo As String, _
                                        ByVal UM As String, _
                                        ByVal Valore01 As Decimal, _
                                        ByVal Valore02 As Decimal, _
                                        ByVal Valore03 As Decimal, _
                                        ByVal Valore04 As Decimal, _
                                        ByVal Valore05 As Decimal, _
                                        ByVal Valore06 As Decimal, _
                                        ByVal Valore07 As Decimal, _
                                        ByVal Valore08 As Decimal, _
                                        ByVal Valore09 As Decimal, _
                                        ByVal Valore10 As Decimal, _
                                        ByVal Valore11 As Decimal, _
                                        ByVal Valore12 As Decimal, _
                                        ByVal QtaPerc01 As Decimal, _
                                        ByVal QtaPerc02 As Decimal, _
                                        ByVal QtaPerc03 As Decimal, _
                                        ByVal QtaPerc04 As Decimal, _
                                        ByVal QtaPerc05 As Decimal, _
                                        ByVal QtaPerc06 As Decimal, _
                                        ByVal QtaPerc07 As Decimal, _
                                        ByVal QtaPerc08 As Decimal, _
                                        ByVal QtaPerc09 As Decimal, _
                                        ByVal QtaPerc10 As Decimal, _
                                        ByVal QtaPerc11 As Decimal, _
                                        ByVal QtaPerc12 As Decimal, _
                                        ByVal Elemento As String _
                                        ) As Boolean
        Try
            Dim StrInsert As String
            Dim CmdInsert As OdbcCommand

            StrInsert = "INSERT INTO st_consumiperc (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StrInsert = StrInsert & "TIPORIGA,ANNO,MAGAZZINO,PRODOTTO,CLASSEMERCEOLOGICA,FAMIGLIA,GRUPPO,SOTTOGRUPPO,CAUSALE,UM,"
            StrInsert = StrInsert & "VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12,"
            StrInsert = StrInsert & "QTAPERC01,QTAPERC02,QTAPERC03,QTAPERC04,QTAPERC05,QTAPERC06,QTAPERC07,QTAPERC08,QTAPERC09,QTAPERC10,QTAPERC11,QTAPERC12,ELEMENTO)"
            ' Uses the same fixed audit values and company stamp as the st_consumieff insert.
            StrInsert = StrInsert & " VALUES (0,'','','','','" & Login.Azienda & "','',"
            StrInsert = StrInsert & TipoRiga & ","
            StrInsert = StrInsert & Anno & ","
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Magazzino, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Prodotto, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(ClasseMerceologica, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Famiglia, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Gruppo, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(sottoGruppo, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Causale, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(UM, ""), MatchType.CodiceFilter) & "',"
            StrInsert = StrInsert & Math.Round(Valore01, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore02, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore03, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore04, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore05, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore06, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore07, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore08, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore09, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore10, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore11, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(Valore12, 6).ToString.Replace(",", ".") & ","

            ' Percentages get the same six-place rounding as the values and no range check, so
            ' whatever scale the caller uses (for example 12.5 or 0.125) is stored unchanged apart
            ' from rounding.
            StrInsert = StrInsert & Math.Round(QtaPerc01, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc02, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc03, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc04, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc05, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc06, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc07, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc08, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc09, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc10, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc11, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & Math.Round(QtaPerc12, 6).ToString.Replace(",", ".") & ","
            StrInsert = StrInsert & "'" & Utility.ValidateString(If(Elemento, ""), MatchType.CodiceFilter) & "')"

            CmdInsert = New OdbcCommand(StrInsert, DBdata, DBdataTran)
            ' As in the other insert, a row count other than one becomes an exception that is
            ' logged and returned as False.
            If CmdInsert.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_st_consumieff")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the current row of an already advanced enumerator into a new CostoMagaForzato. The
    ''' caller must have called MoveNext and received True first. The parameter is the non-generic
    ''' IEnumerator, so Current is Object and each column lookup below is resolved at run time
    ''' through the row's default indexer.
    ''' </summary>
    Private Function RiempiStrutturaCostoMagaForzato(RigheDati As System.Collections.IEnumerator) As CostoMagaForzato
        Try
            Dim RigaCostoForzato As New CostoMagaForzato
            ' Every value is converted implicitly to the type of the target field. A column
            ' missing from the result, or a value that cannot convert (for example a database NULL
            ' going into a numeric field), throws; the catch then leaves the result unassigned, so
            ' the caller gets the type's default instead of a partly filled object.
            RigaCostoForzato.Chiave = RigheDati.Current("CHIAVE")
            RigaCostoForzato.Prodotto = RigheDati.Current("PRODOTTO")
            RigaCostoForzato.Magazzino = RigheDati.Current("MAGAZZINO")
            RigaCostoForzato.AnnoMeseInizio = RigheDati.Current("ANNOMESEINIZIO")
            RigaCostoForzato.AnnoMeseFine = RigheDati.Current("ANNOMESEFINE")
            RigaCostoForzato.UM = RigheDati.Current("UM")
            ' The ten CP columns (CPMANODOPERA to CPAGG3) are copied one by one. A cost component
            ' added to the table must be added here and to the insert statement.
            RigaCostoForzato.CPManodopera = RigheDati.Current("CPMANODOPERA")
            RigaCostoForzato.CPMateriale = RigheDati.Current("CPMATERIALE")
            RigaCostoForzato.CPMacchina = RigheDati.Current("CPMACCHINA")
            RigaCostoForzato.CPLavEsterna = RigheDati.Current("CPLAVESTERNA")
            RigaCostoForzato.CPIndiretto = RigheDati.Current("CPINDIRETTO")
            RigaCostoForzato.CPAltri = RigheDati.Current("CPALTRI")
            RigaCostoForzato.CPDirezionali = RigheDati.Current("CPDIREZIONALI")
            RigaCostoForzato.CPAgg1 = RigheDati.Current("CPAGG1")
            RigaCostoForzato.CPAgg2 = RigheDati.Current("CPAGG2")
            RigaCostoForzato.CPAgg3 = RigheDati.Current("CPAGG3")

            ' The result is assigned only after all sixteen fields have been copied, so a failure
            ' partway through never returns a half-filled object.
            RiempiStrutturaCostoMagaForzato = RigaCostoForzato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one forced cost row by its key on a connection it opens and closes itself. The
    ''' query runs with no transaction. Returns the row, or nothing when the key does not match or
    ''' an error is logged.
    ''' </summary>
    Public Function RecuperaCostoForzato(Chiave As Integer) As CostoMagaForzato
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            ' If Open fails, the catch logs the error and the result stays at its default value.
            dbData.Open()

            ' Passing Nothing as the transaction runs the query outside any transaction, so rows
            ' still uncommitted in another transaction are not involved here.
            RecuperaCostoForzato = RecuperaCostoForzato(dbData, Nothing, Chiave)

            dbData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' On success the connection is already closed and this check does nothing. It only
            ' matters when an exception skipped the earlier Close.
            If dbData.State <> Data.ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction. The connection is
    ''' neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaCostoForzato(ByRef dbData As OdbcConnection, Chiave As Integer) As CostoMagaForzato
        Try
            RecuperaCostoForzato = RecuperaCostoForzato(dbData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Core key lookup that the other overloads delegate to. It uses the caller's connection and
    ''' transaction, so it can read a row inserted earlier in the same uncommitted transaction.
    ''' </summary>
    Public Function RecuperaCostoForzato(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, Chiave As Integer) As CostoMagaForzato
        Try
            Dim Str As String
            ' Rows are accepted when DITTA is NULL, empty, or the current company, so rows with no
            ' company are visible to every company. Rows with a non-empty STATO are excluded.
            Str = "SELECT * FROM st_costforz WHERE " _
                & "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" _
                & " AND (STATO IS NULL OR STATO='')"
            ' Chiave is an Integer, so it is appended as a bare number with no quoting.
            Str = Str & " AND CHIAVE = " & Chiave

            Dim CostoForzato As CostoMagaForzato = Nothing
            ' A Nothing enumerator from Utility.GetIEnumerator is treated as a query failure and
            ' raised with the SQL text. An empty result is not an error: it leaves CostoForzato as
            ' Nothing.
            Dim rowMag As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbData, dbDataTran, Str)
            If rowMag Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Str)
            Else
                ' Only the first row is read. MoveNext must return True before
                ' RiempiStrutturaCostoMagaForzato can read Current.
                If rowMag.MoveNext Then
                    CostoForzato = RiempiStrutturaCostoMagaForzato(rowMag)
                End If
            End If
            ' On the exception path this assignment is skipped, and the function returns its
            ' unassigned default.
            RecuperaCostoForzato = CostoForzato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Finds the forced cost that applies to a product and warehouse in a given year-month, using a
    ''' connection it opens and closes itself. Errors are logged and yield the default result.
    ''' </summary>
    Public Function recuperaCostoMagaForzato(prodotto As String, _
                                            magazzino As String, _
                                            AnnoMese As Integer _
                                            ) As CostoMagaForzato

        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            ' Delegates with no transaction, following the same pattern as RecuperaCostoForzato.
            recuperaCostoMagaForzato = recuperaCostoMagaForzato(dbData, Nothing, prodotto, magazzino, AnnoMese)

            dbData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' This is a no-op after a normal Close. It closes the connection only when an
            ' exception left it open.
            If dbData.State <> Data.ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection and no transaction. The connection stays open
    ''' afterwards.
    ''' </summary>
    Public Function recuperaCostoMagaForzato(ByRef dbData As OdbcConnection, prodotto As String, _
                                             magazzino As String, _
                                             AnnoMese As Integer _
                                             ) As CostoMagaForzato

        Try
            recuperaCostoMagaForzato = recuperaCostoMagaForzato(dbData, Nothing, prodotto, magazzino, AnnoMese)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Core period lookup. Returns the first active row of the current company (or of no company)
    ''' whose start and end year-month enclose AnnoMese. Returns Nothing when no row matches.
    ''' </summary>
    Public Function recuperaCostoMagaForzato(ByRef dbData As OdbcConnection, _
                                             ByRef dbDataTran As OdbcTransaction, _
                                             prodotto As String, _
                                             magazzino As String, _
                                             AnnoMese As Integer _
                                             ) As CostoMagaForzato

        Try
            ' The result is set to Nothing up front, so the no-match path explicitly returns
            ' Nothing.
            recuperaCostoMagaForzato = Nothing

            ' This fresh instance is never returned unless it is replaced by the filled object
            ' from a matching row.
            Dim cmf As New CostoMagaForzato
            Dim StrSelect As String

            StrSelect = "SELECT * FROM st_costforz WHERE " _
                    & "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" _
                    & " AND (STATO IS NULL OR STATO='')"
            ' Product and warehouse are quoted by doubling apostrophes, not by
            ' Utility.ValidateString as in the inserts. A Nothing argument becomes '' and matches
            ' only rows stored with an empty code.
            StrSelect = StrSelect & " AND PRODOTTO='" & If(prodotto, "").Replace("'", "''") & "'"
            StrSelect = StrSelect & " AND MAGAZZINO='" & If(magazzino, "").Replace("'", "''") & "'"
            ' Both bounds are inclusive integer comparisons. For a row with start 202401 and end
            ' 202412, calls with 202401, 202406 or 202412 match it, while 202501 does not.
            StrSelect = StrSelect & " AND ANNOMESEINIZIO<=" & AnnoMese
            StrSelect = StrSelect & " AND ANNOMESEFINE>=" & AnnoMese

            Dim rowMag As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbData, dbDataTran, StrSelect)
            If rowMag Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & StrSelect)
            Else
                ' The query has no ORDER BY. If the periods of several rows overlap for the same
                ' product and warehouse, the row returned is whichever the database yields first.
                If rowMag.MoveNext Then
                    cmf = RiempiStrutturaCostoMagaForzato(rowMag)
                    recuperaCostoMagaForzato = cmf
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one forced cost row in its own connection and transaction. It commits only when the
    ''' inner insert reports success, and rolls back otherwise.
    ''' </summary>
    Public Function InserisciCostiMagaForzati(Prodotto As String _
                                            , Magazzino As String _
                                            , UM As String _
                                            , AnnoMeseInizio As Integer _
                                            , AnnoMeseFine As Integer _
                                            , CPManodopera As Decimal _
                                            , CPMateriale As Decimal _
                                            , CPMacchina As Decimal _
                                            , CPLavEsterna As Decimal _
                                            , CPIndiretto As Decimal _
                                            , CPAltri As Decimal _
                                            , CPDirezionali As Decimal _
                                            , CPAgg1 As Decimal _
                                            , CPAgg2 As Decimal _
                                            , CPAgg3 As Decimal _
                                            ) As Boolean
        Dim dbData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            ' The transaction is started here so that the inner insert and the commit below form
            ' one unit.
            DBDataTran = dbData.BeginTransaction()

            ' The inner overload returns False instead of throwing. The explicit throw below
            ' routes that case into the Catch, which rolls the transaction back.
            If Not InserisciCostiMagaForzati(dbData, DBDataTran, Prodotto, Magazzino, UM, AnnoMeseInizio, AnnoMeseFine, _
                                                    CPManodopera, CPMateriale, CPMacchina, CPLavEsterna, CPIndiretto, CPAltri, _
                                                    CPDirezionali, CPAgg1, CPAgg2, CPAgg3 _
                                                    ) Then
                Throw New Exception("er_InserisciCostiMagaForzati_" & Prodotto & "_" & Magazzino)
            End If

            ' Commit must come before Close so that the insert is kept.
            DBDataTran.Commit()
            dbData.Close()

            InserisciCostiMagaForzati = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so Rollback runs
            ' only when a transaction was actually started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            ' After a failure the caller only sees False. Details are available only in the log
            ' written above.
            InserisciCostiMagaForzati = False
        Finally
            If dbData.State <> Data.ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a forced cost row on the caller's connection and transaction and leaves committing
    ''' to the caller. The start and end year-month values are stored as given; this method does not
    ''' compare them with other rows for the same product and warehouse.
    ''' </summary>
    Public Function InserisciCostiMagaForzati(ByRef dbData As OdbcConnection, _
                                               DBDataTran As OdbcTransaction, _
                                               Prodotto As String, _
                                               Magazzino As String, _
                                               UM As String, _
                                               AnnoMeseInizio As Integer, _
                                               AnnoMeseFine As Integer, _
                                               CPManodopera As Decimal, _
                                               CPMateriale As Decimal, _
                                               CPMacchina As Decimal, _
                                               CPLavEsterna As Decimal, _
                                               CPIndiretto As Decimal, _
                                               CPAltri As Decimal, _
                                               CPDirezionali As Decimal, _
                                               CPAgg1 As Decimal, _
                                               CPAgg2 As Decimal, _
                                               CPAgg3 As Decimal _
                                               ) As Boolean
        Try
            Dim StrIstruzioneSQL As String

            ' CHIAVE is not in the column list, so its value is left to the database. The column
            ' order here has STATO before DITTA, and the VALUES part follows that same order.
            StrIstruzioneSQL = "INSERT INTO st_costforz(INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,MAGAZZINO,PRODOTTO,ANNOMESEINIZIO,ANNOMESEFINE,UM,"
            StrIstruzioneSQL = StrIstruzioneSQL & "CPMANODOPERA,CPMATERIALE,CPMACCHINA,CPLAVESTERNA,CPINDIRETTO,CPALTRI,CPDIREZIONALI,CPAGG1,CPAGG2,CPAGG3)"
            ' PWDATA takes the database's CURRENT_TIMESTAMP, and PWUTENTE and PWPROGRAMMA take the
            ' logged-in user and Login.ApplicazioneDelTab. An empty STATO plus the current company
            ' in DITTA make the new row visible to both lookup methods for this company.
            StrIstruzioneSQL = StrIstruzioneSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            ' Unlike the consumption inserts, these codes are passed to Utility.ValidateString as
            ' received, without first replacing Nothing with an empty string.
            StrIstruzioneSQL = StrIstruzioneSQL & "'" & Utility.ValidateString(Magazzino, MatchType.CodiceFilter) & "',"
            StrIstruzioneSQL = StrIstruzioneSQL & "'" & Utility.ValidateString(Prodotto, MatchType.CodiceFilter) & "',"
            StrIstruzioneSQL = StrIstruzioneSQL & AnnoMeseInizio & ","
            StrIstruzioneSQL = StrIstruzioneSQL & AnnoMeseFine & ","
            StrIstruzioneSQL = StrIstruzioneSQL & "'" & Utility.ValidateString(UM, MatchType.CodiceFilter) & "',"
            ' The cost components use the same six-place rounding and comma-to-dot conversion as
            ' the other numeric literals, in the same order as the column list.
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPManodopera, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPMateriale, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPMacchina, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPLavEsterna, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPIndiretto, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPAltri, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPDirezionali, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPAgg1, 6).ToString.Replace(",", ".") & ","
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPAgg2, 6).ToString.Replace(",", ".") & ","
            ' The last value has no trailing comma. The closing parenthesis is appended on the
            ' next line.
            StrIstruzioneSQL = StrIstruzioneSQL & Math.Round(CPAgg3, 6).ToString.Replace(",", ".")
            StrIstruzioneSQL = StrIstruzioneSQL + ")"

            Dim cmdInsert As New OdbcCommand(StrIstruzioneSQL, dbData, DBDataTran)
            ' Any affected-row count other than one becomes an exception, which is logged and
            ' returned as False. The transaction is left for the caller to roll back.
            If cmdInsert.ExecuteNonQuery() <> 1 Then
                Throw New Exception("Er_Insert_st_costforz")
            End If

            InserisciCostiMagaForzati = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciCostiMagaForzati = False
        End Try

    End Function

    ''' <summary>
    ''' Updates the forced cost row identified by chiave. It mirrors InserisciCostiMagaForzati: it
    ''' opens its own connection and transaction, delegates to the overload that takes them, turns a
    ''' False result into an exception so the Catch rolls back, and returns True only after the
    ''' commit.
    ''' </summary>
    Public Function ModificaCostiMagaForzati(chiave As Integer _
                                            , Prodotto As String _
                                            , Magazzino As String _
                                            , UM As String _
                                            , AnnoMeseInizio As Integer _
                                            , AnnoMeseFine As Integer _
                                            , CPManodopera As Decimal _
                                            , CPMateriale As Decimal _
                                            , CPMacchina As Decimal _
                                            , CPLavEsterna As Decimal _
                                            , CPIndiretto As Decimal _
                                            , CPAltri As Decimal _
                                            , CPDirezionali As Decimal _
                                            , CPAgg1 As Decimal _
                                            , CPAgg2 As Decimal _
                                            , CPAgg3 As Decimal _
                                            ) As Boolean
        Dim dbData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            DBDataTran = dbData.BeginTransaction()

            ' All the new field values, including product, warehouse and both year-month bounds,
            ' are passed through together with the key.
            If Not ModificaCostiMagaForzati(dbData, DBDataTran, chiave, Prodotto, Magazzino, UM, AnnoMeseInizio, AnnoMeseFine, _
                                                    CPManodopera, CPMateriale, CPMacchina, CPLavEsterna, CPIndiretto, CPAltri, _
                                                    CPDirezionali, CPAgg1, CPAgg2, CPAgg3 _
                                                    ) Then
                ' The exception message carries the key, so the logged error points to the row
                ' that failed to update.
                Throw New Exception("er_ModificaForzatura_" & chiave)
            End If

            DBDataTran.Commit()
            dbData.Close()

            ModificaCostiMagaForzati = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only if BeginTransaction succeeded. If the failure happened during
            ' Open, there is nothing to undo.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            ModificaCostiMagaForzati = False
        Finally
            ' This is a no-op after the normal Close. It closes the connection only when an
            ' exception skipped that Close.
            If dbData.State <> Data.ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

End Class
