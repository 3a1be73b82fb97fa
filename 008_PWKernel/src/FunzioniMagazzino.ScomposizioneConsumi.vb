' Provides warehouse routines over ODBC: accumulating decomposition quantities per warehouse and
' product, setting a decomposition's state, listing warehouses or products by their movements,
' choosing the warehouse for a purchase or subcontracting row, and reading weekly consumption,
' effective consumption, lot dates and order quantities. Public overloads without a connection
' parameter open one from Login.DBAziendaString, delegate to the overload that takes a connection
' (and transaction when there is one), and close it in Finally. Every routine catches its own
' exceptions, logs them with Utility.LogRecord and returns a sentinel (False, Nothing,
' "er_recuperamaga", -1, 0 or "") instead of throwing, so callers must test the result. Overloads
' that receive a transaction never commit or roll back; the caller owns it.
Imports System.IO
Imports TelnoVan
Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Upserts one row of dt_maga_sco_sco keyed by decomposition key, warehouse and product, inside
    ''' the caller's transaction. Success returns True and failure False, both converted to the
    ''' Integer return type. Example: two calls for the same key, warehouse and product with 2.5 and
    ''' then 1.25 leave a single row with QUANTITA 3.75.
    ''' </summary>
    Private Function CalcolaScomposizione_Insert_Row(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveScomposizione As Integer, codMagazzino As String, codProdotto As String, Quantita As Decimal) As Integer

        Try

            Dim SQLString As String
            Dim DBDataCommand As Odbc.OdbcCommand
            Dim RecordNum As Integer

            ' The count decides the branch below; appending "" turns a Nothing code into an empty
            ' string before validation.
            SQLString = "SELECT COUNT(*) FROM dt_maga_sco_sco WHERE CHIAVESCOMPOSIZIONE=" & ChiaveScomposizione
            SQLString = SQLString & " AND MAGAZZINO='" & Utility.ValidateString(codMagazzino & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
            SQLString = SQLString & " AND PRODOTTO='" & Utility.ValidateString(codProdotto & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
            DBDataCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            RecordNum = DBDataCommand.ExecuteScalar
            ' Zero rows inserts a new row, exactly one row adds to it, and more than one means the
            ' key is duplicated, which is reported as "er_conta".
            If RecordNum = 0 Then
                SQLString = "INSERT INTO dt_maga_sco_sco (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
                SQLString = SQLString & "CHIAVESCOMPOSIZIONE,MAGAZZINO,PRODOTTO,QUANTITA)"
                SQLString = SQLString & " VALUES(0,'','',"
                ' Audit columns come from the current Login; INUSE 0 with empty lock user and
                ' program leaves the row unlocked, and an empty STATO is what the reading queries
                ' in this class treat as an active row.
                SQLString = SQLString & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
                SQLString = SQLString & "'" & Login.Azienda & "','',"
                SQLString = SQLString & ChiaveScomposizione & ","
                SQLString = SQLString & "'" & Utility.ValidateString(codMagazzino, TelnoVan.TelnoVan.MatchType.Exact) & "',"
                SQLString = SQLString & "'" & Utility.ValidateString(codProdotto, TelnoVan.TelnoVan.MatchType.Exact) & "',"
                ' Rounding to 6 decimals and replacing the comma keeps the literal valid SQL when
                ' the current culture uses a comma separator, e.g. 1,2345678 becomes 1.234568.
                SQLString = SQLString & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ")"
                DBDataCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                RecordNum = DBDataCommand.ExecuteNonQuery
                ' Any affected-row count other than 1 is turned into an error naming the product,
                ' so the caller sees False.
                If RecordNum <> 1 Then
                    Throw New Exception("er_insert_dt_maga_sco_sco_" & codProdotto)
                End If
            ElseIf RecordNum = 1 Then
                ' The increment is done in SQL rather than by reading and rewriting the value, so
                ' it uses the row as it stands inside the same transaction.
                SQLString = "UPDATE dt_maga_sco_sco SET QUANTITA=QUANTITA+" & Math.Round(Quantita, 6).ToString.Replace(",", ".")
                SQLString = SQLString & " WHERE CHIAVESCOMPOSIZIONE=" & ChiaveScomposizione
                SQLString = SQLString & " AND MAGAZZINO='" & Utility.ValidateString(codMagazzino & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
                SQLString = SQLString & " AND PRODOTTO='" & Utility.ValidateString(codProdotto & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
                DBDataCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                RecordNum = DBDataCommand.ExecuteNonQuery
                If RecordNum <> 1 Then
                    Throw New Exception("er_update_dt_maga_sco_sco_" & codProdotto)
                End If
            Else
                Throw New Exception("er_conta")
            End If
            Return True
        Catch ex As Exception
            ' The exception is swallowed here; since the transaction belongs to the caller, it is
            ' the caller that must roll back when this returns False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens a dedicated connection and transaction, delegates to the transactional overload and
    ''' commits only when it reports success; any failure rolls back and returns False.
    ''' </summary>
    Public Function ImpostaStatoScomposizione(ChiaveScomposizione As Integer, NewStato As statoScomposizione) As Boolean
        Dim db As New Odbc.OdbcConnection
        Dim dbT As Odbc.OdbcTransaction = Nothing
        Dim success As Boolean
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            dbT = db.BeginTransaction

            success = ImpostaStatoScomposizione(db, dbT, ChiaveScomposizione, NewStato)
            ' The inner overload signals failure by returning False rather than throwing, so it is
            ' converted into an exception to reach the rollback path.
            If Not success Then Throw New Exception("er_ImpostaStatoScomposizione")

            dbT.Commit()
            db.Close()

            Return True
        Catch ex As Exception
            ' dbT is still Nothing when Open or BeginTransaction failed, in which case there is
            ' nothing to roll back.
            If dbT IsNot Nothing Then dbT.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every exit path; after the normal Close in the Try block
            ' this test is already false.
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try

    End Function

    ''' <summary>
    ''' Translates the state enum into a one-letter code and writes it to the STATOSCOPOSIZIONE
    ''' column of the dt_maga_sco row whose CHIAVE equals the given key, within the caller's
    ''' transaction.
    ''' </summary>
    Public Function ImpostaStatoScomposizione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveScomposizione As Integer, NewStato As statoScomposizione) As Boolean

        Try
            Dim DBpar As String = ""
            Select Case NewStato
                Case statoScomposizione.Nuovo : DBpar = "N"
                Case statoScomposizione.CalcoloInCorso : DBpar = "I"
                Case statoScomposizione.Scomposto : DBpar = "S"
                Case statoScomposizione.Errore : DBpar = "E"
            End Select
            Dim Filtri As New Specialized.StringCollection
            Filtri.Add("CHIAVE=" & ChiaveScomposizione)
            ' The count returned by Utility.SetFlag must be exactly 1: no header with that key, or
            ' more than one, is treated as failure and returns False.
            Dim cnt As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_maga_sco", DBpar, "STATOSCOPOSIZIONE", Filtri)
            If cnt <> 1 Then Throw New Exception("er_stato_dt_maga_sco_" & ChiaveScomposizione)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct warehouses with active movements of a product for the current company,
    ''' optionally restricted to a comma-separated list of warehouses; returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaMagaMovimentatiProd(ByRef dbData As Odbc.OdbcConnection, codProdotto As String, FiltraMagazzino As String) As ArrayList

        Try
            Dim MagaMovimentati As New ArrayList
            Dim SQLString As String = "select distinct MAGAZZINO from dt_maga_mov"
            ' Rows whose DITTA is null or empty count as shared by every company, and only rows
            ' with null or empty STATO are considered active.
            SQLString &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLString &= " AND (STATO IS NULL OR STATO='')"
            SQLString &= " AND PRODOTTO='" & Utility.ValidateString(codProdotto, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            If (FiltraMagazzino & "").Trim <> "" Then
                ' The comma-separated filter becomes an IN list, e.g. "01,02" gives IN
                ' ('01','02'); validation is applied to the whole string before the commas are
                ' expanded.
                SQLString &= " AND MAGAZZINO IN ('" & Utility.ValidateString(FiltraMagazzino, TelnoVan.TelnoVan.MatchType.Exact).Replace(",", "','") & "')"
            End If
            Dim DBDataCommand As New Odbc.OdbcCommand(SQLString, dbData)
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBDataCommand)
            Dim DBDataTable As New DataTable
            DBDataAdapter.Fill(DBDataTable)
            For Each row In DBDataTable.Rows
                ' Movements with a blank warehouse code are skipped, so the list holds only real
                ' codes.
                If (row("MAGAZZINO") & "").trim <> "" Then
                    MagaMovimentati.Add(row("MAGAZZINO"))
                End If
            Next

            Return MagaMovimentati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a comma-separated string of distinct product codes found in st_dataultmov with
    ''' KTLOTTO 0 and a positive DATA, e.g. "A,B"; no rows give "" and an error gives Nothing.
    ''' </summary>
    Public Function RecuperaListaCodProdNoMov(ByRef DBDataRead As Odbc.OdbcConnection, dataLimite As Integer) As String

        Try
            Dim strListaProdotti As String = ""
            Dim SQLString As String = "SELECT distinct CODPRODOTTO FROM st_dataultmov WHERE CODPRODOTTO<>'' AND KTLOTTO=0 AND DATA>0"
            ' dataLimite 0 or less disables the upper bound; otherwise only products whose DATA is
            ' strictly below it are listed, so it must be in the same integer form as the DATA
            ' column.
            If dataLimite > 0 Then
                SQLString &= "  AND DATA<" & dataLimite
            End If
            Dim DBDataCommand As New Odbc.OdbcCommand(SQLString, DBDataRead)
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBDataCommand)
            Dim DBDataTable As New DataTable
            DBDataAdapter.Fill(DBDataTable)
            For Each row In DBDataTable.Rows
                If (row("CODPRODOTTO") & "").trim <> "" Then
                    strListaProdotti &= row("CODPRODOTTO") & ","
                End If
            Next
            ' Each code was appended with a trailing comma, so the final one is stripped to leave
            ' a clean list.
            If strListaProdotti.EndsWith(",") Then
                strListaProdotti = strListaProdotti.TrimEnd(",")
            End If

            Return strListaProdotti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for the lookup below and returns either a warehouse code or
    ''' "er_recuperamaga" on error.
    ''' </summary>
    Public Function RecuperaMagazzinoPerRigaOrdineAcqTer(CodiceProdotto As String, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo) As String
        Dim db As New Odbc.OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()

            Dim retVal As String = RecuperaMagazzinoPerRigaOrdineAcqTer(db, CodiceProdotto, TipoRiga)

            db.Close()

            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_recuperamaga"
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the product only when TipoRiga has the numeric value 1; for any other row type a new,
    ''' unfilled Prodotto is passed on, so only row-type rules apply. An empty Codice after loading
    ''' means the product was not found.
    ''' </summary>
    Public Function RecuperaMagazzinoPerRigaOrdineAcqTer(ByRef DBdataRead As Odbc.OdbcConnection, CodiceProdotto As String, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo) As String

        Try
            Dim objProdotto As New FunzioniProdotti.Prodotto
            If TipoRiga = 1 Then
                Dim objFP As New FunzioniProdotti(Login)
                objProdotto = objFP.PrelevaProdotto(DBdataRead, CodiceProdotto, False, False)
                If objProdotto.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            End If
            Dim retVal As String = RecuperaMagazzinoPerRigaOrdineAcqTer(objProdotto, TipoRiga)

            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_recuperamaga"
        End Try

    End Function

    ''' <summary>
    ''' Chooses the warehouse for an order row. For ACQUISTO the product's default picking warehouse
    ''' wins, then for an asset (Cespite) the MAGAZZINOCESPITI parameter, which is then mandatory.
    ''' ACQUISTO rows still without a code and all CONTOLAVORO rows fall back to the mandatory
    ''' MAGAZZINOPRINCIPALE parameter. Any other row type returns "". Example: ACQUISTO, no default,
    ''' not an asset, MAGAZZINOPRINCIPALE "01" gives "01".
    ''' </summary>
    Public Function RecuperaMagazzinoPerRigaOrdineAcqTer(objProdotto As FunzioniProdotti.Prodotto, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo) As String

        Try
            Dim codMagazzino As String = ""
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ACQUISTO OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CONTOLAVORO Then
                If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ACQUISTO Then
                    If objProdotto.MagazzinoPrelievoDefault <> "" Then
                        codMagazzino = objProdotto.MagazzinoPrelievoDefault
                    Else
                        If objProdotto.Cespite Then
                            If Login.ParametriAziendali.ContainsKey("MAGAZZINOCESPITI") AndAlso Login.ParametriAziendali.Item("MAGAZZINOCESPITI") <> "" Then
                                codMagazzino = Login.ParametriAziendali.Item("MAGAZZINOCESPITI")
                            Else
                                ' A missing or empty parameter is raised and caught below, so the
                                ' caller receives "er_recuperamaga" and must tell it apart from a
                                ' real warehouse code.
                                Throw New Exception("Er_ParametroAziendale_MAGAZZINOCESPITI")
                            End If
                        End If
                    End If
                End If

                If codMagazzino = "" Then
                    If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") <> "" _
                    Then
                        codMagazzino = Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE")
                    Else
                        Throw New Exception("Er_ParametroAziendale_MAGAZZINOPRINCIPALE")
                    End If
                End If

            End If

            Return codMagazzino

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_recuperamaga"
        End Try

    End Function

    ''' <summary>
    ''' Reads MEDIA from st_consumi for the latest week not after settimana within the same year,
    ''' e.g. rows for weeks 10, 14 and 20 with settimana 16 give week 14. Earlier years are never
    ''' searched: with no such week no row is found, ExecuteScalar yields Nothing and the Decimal
    ''' becomes 0. An error returns -1.
    ''' </summary>
    Public Function recuperaConsumoSettimanale(ByRef dbDataRead As Odbc.OdbcConnection, objProdotto As FunzioniProdotti.Prodotto, anno As Integer, settimana As Integer)
        Try
            Dim retValue As Decimal = 0
            Dim sqlQuery As String = "SELECT MEDIA FROM st_consumi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sqlQuery &= " AND ANNO=" & anno
            sqlQuery &= " AND SETT = (SELECT MAX(SETT) FROM st_consumi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sqlQuery &= " AND ANNO=" & anno
            sqlQuery &= " AND SETT<=" & settimana
            sqlQuery &= " AND PRODOTTO='" & Utility.ValidateString(objProdotto.Codice & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
            ' The warehouse is the product's default picking warehouse, else MAGAZZINOPRINCIPALE,
            ' else '01'; the same choice is applied inside the subquery and again in the outer
            ' query, so the week and the value come from the same product and warehouse.
            If (objProdotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                sqlQuery &= " AND MAGAZZINO='" & Utility.ValidateString(objProdotto.MagazzinoPrelievoDefault & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
            Else
                If Login.ParametriAziendali.Contains("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    sqlQuery &= " AND MAGAZZINO='" & (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim & "'"
                Else
                    sqlQuery &= " AND MAGAZZINO='01'"
                End If
            End If
            sqlQuery &= " )"
            sqlQuery &= " AND PRODOTTO='" & Utility.ValidateString(objProdotto.Codice & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
            If (objProdotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                sqlQuery &= " AND MAGAZZINO='" & Utility.ValidateString(objProdotto.MagazzinoPrelievoDefault & "", TelnoVan.TelnoVan.MatchType.Exact) & "'"
            Else
                If Login.ParametriAziendali.Contains("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    sqlQuery &= " AND MAGAZZINO='" & (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim & "'"
                Else
                    sqlQuery &= " AND MAGAZZINO='01'"
                End If
            End If

            Dim dbCommand As New Odbc.OdbcCommand(sqlQuery, dbDataRead)
            retValue = dbCommand.ExecuteScalar
            Return retValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sums the monthly QUANTITAnn columns of st_consumieff over numeroMesi whole months ending
    ''' with the previous month. Returns 0 when nothing matches and -1 on error.
    ''' </summary>
    Public Function RecuperaConsumoEffettivoUltimiMesi(ByRef dbDataRead As Odbc.OdbcConnection, objProdotto As FunzioniProdotti.Prodotto, numeroMesi As Integer)
        Try
            Dim datiDataFiltro As DateTime = Date.Today.AddMonths(-1)
            ' The window starts numeroMesi-1 months before the last month; numeroMesi 0 or less
            ' puts the start after the end, the field list stays empty and the function returns 0.
            Dim datiDataStart As DateTime = datiDataFiltro.AddMonths(-(numeroMesi - 1))
            Dim magazzino As String = "01"
            If (objProdotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                magazzino = objProdotto.MagazzinoPrelievoDefault
            Else
                If Login.ParametriAziendali.Contains("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    magazzino = (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim
                End If
            End If

            Dim yearStart As Integer = datiDataStart.Year
            Dim yearEnd As Integer = datiDataFiltro.Year

            Dim campi As String = ""
            Dim strMonth As String = ""
            Dim strSQLFilterYear As String = ""
            ' Within one year the month columns are simply added, e.g. in May with numeroMesi 3
            ' the months run February to April and campi is QUANTITA02+QUANTITA03+QUANTITA04.
            If yearStart = yearEnd Then
                strSQLFilterYear = " AND ANNO = " & yearStart
                For i = datiDataStart.Month To datiDataFiltro.Month
                    strMonth = i.ToString.PadLeft(2, "0")
                    campi &= "QUANTITA" & strMonth & "+"
                Next
            Else
                ' Across years each month column counts only for the years in which it falls
                ' inside the window. Example: in February with numeroMesi 3 the window is November
                ' of year Y-1 to January of year Y, so QUANTITA01 counts only when ANNO is Y, and
                ' QUANTITA11 and QUANTITA12 only when ANNO is Y-1.
                strSQLFilterYear = " AND ANNO BETWEEN " & yearStart & " AND " & yearEnd
                For i = 1 To 12
                    strMonth = i.ToString.PadLeft(2, "0")
                    Dim strYear As String = ""
                    For j = yearStart To yearEnd
                        If (j = yearStart AndAlso i < datiDataStart.Month) OrElse (j = yearEnd AndAlso i > datiDataFiltro.Month) Then
                            'niente
                        Else
                            strYear &= j & ","
                        End If
                    Next
                    If (strYear & "") <> "" Then
                        campi &= "CASE WHEN ANNO IN(" & strYear.TrimEnd(",") & ") THEN QUANTITA" & strMonth & " ELSE 0 END+"
                    End If
                Next
            End If

            ' The trailing plus sign left by the loops is removed before the expression is put
            ' inside SUM.
            campi = campi.TrimEnd("+")
            If campi = "" Then
                Return 0
            End If

            ' SUM runs over the rows for every year in the filter, and COALESCE turns the absence
            ' of rows into 0.
            Dim sqlQuery As String = "SELECT COALESCE(SUM(" & campi & "),0) AS MEDIA FROM st_consumieff WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sqlQuery &= strSQLFilterYear
            sqlQuery &= " AND PRODOTTO = '" & Utility.ValidateString(objProdotto.Codice, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            sqlQuery &= " AND MAGAZZINO = '" & Utility.ValidateString(magazzino, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            Dim dbCommand As New Odbc.OdbcCommand(sqlQuery, dbDataRead)
            Dim retValue As Object = dbCommand.ExecuteScalar
            Dim numValue As Decimal = 0
            If retValue IsNot DBNull.Value Then
                numValue = retValue
            End If
            Return numValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns DATALOTTO of the newest lot header (highest CHIAVE) linked to a stock row of
    ''' dt_maga_ubi_gia with the given product, warehouse, location and exact quantity; an error,
    ''' including an unparsable quantity, returns "".
    ''' </summary>
    Public Function recuperaDataLottoperUbiGestione(Prodotto As String, Magazzino As String, Ubicazione As String, Quantita As String) As String
        Dim db As New Odbc.OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()

            ' The quantity text may use a comma or a dot, e.g. "1,5" is normalized to 1.5 and
            ' written with a dot so the SQL comparison is numeric.
            Dim valQuantita As String = Decimal.Parse(Quantita.Replace(",", "."), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
            Dim SQLString As String = "SELECT DATALOTTO FROM dt_lotti_head WHERE CHIAVE IN "
            SQLString &= "(SELECT CHIAVETESTATALOTTO FROM dt_maga_ubi_gia WHERE PRODOTTO = '" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            SQLString &= " AND MAGAZZINO = '" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Exact) & "' AND UBICAZIONE ='" & Utility.ValidateString(Ubicazione & "", TelnoVan.TelnoVan.MatchType.Exact) & "' AND QUANTITA = " & valQuantita & ") ORDER BY CHIAVE DESC"
            Dim DBDataCommand As New Odbc.OdbcCommand(SQLString, db)
            ' ExecuteScalar takes only the first row, which is the newest lot because of ORDER BY
            ' CHIAVE DESC; with no match it yields Nothing.
            Dim retVal As String = DBDataCommand.ExecuteScalar

            db.Close()

            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            db.Close()
            Return ""
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads QUANTITAINCOMMESSA from vl_maga_list_commesse for one list row, with NULL read as 0.
    ''' No row and errors both give 0, so a caller cannot tell them apart.
    ''' </summary>
    Public Function RecuperaQuantitaCommessaDaRigaLista(ByRef DBData As Odbc.OdbcConnection, ChiaveRigaLista As Integer) As Decimal

        Try
            Dim retVal As Decimal = 0
            Dim SQLString As String = "SELECT COALESCE(QUANTITAINCOMMESSA,0) AS QUANTITAINCOMMESSA FROM vl_maga_list_commesse"
            SQLString &= " WHERE CHIAVERIGALISTA=" & ChiaveRigaLista
            Dim DBDataCommand As New Odbc.OdbcCommand(SQLString, DBData)
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBDataCommand)
            Dim DBDataTable As New DataTable
            DBDataAdapter.Fill(DBDataTable)
            ' When several rows match, the loop keeps the value of the last one returned.
            For Each row In DBDataTable.Rows
                retVal = row("QUANTITAINCOMMESSA")
            Next

            Return retVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

End Class
