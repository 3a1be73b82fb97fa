' Reads and writes the weekly capacity rows of a commercial line's calendar in dt_lincom_rows.
' Rows are keyed by line code, year and week, and each query only sees rows whose DITTA is null,
' empty or the current company and whose STATO is null or empty. Most operations come as a pair. A
' wrapper opens its own ODBC connection, begins a transaction, calls the overload that takes a
' connection and transaction, then commits, or rolls back when that overload returns False. The
' inner overloads log errors and return False instead of throwing, and the writers first require
' Login.validLicense and exactly one affected row. AggiornaCapacitaUtilizzataLineaComm ties these
' together: it maps an order line to a shifted calendar week, prices it in cycle hours, and writes
' new used totals through ModificaCapacitaImpegnataLineaComm.
Imports System.Globalization

Imports PWKernel.PWFunctions
Imports System.Web.UI.WebControls
Imports TelnoVan

Partial Public Class FunzioniLogistica


    ''' <summary>
    ''' Self-contained read. The result is filled through the ByRef argument. When no row matches,
    ''' the argument keeps whatever the caller passed in and the call still returns True, because
    ''' the inner read does not treat "no row" as an error.
    ''' </summary>
    Public Function RecuperaRigaCalendarioLineaComm(ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByRef RigaCalendarioLineaCommerciale As RigaCalendarioLineaCommerciale) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()
            DBtran = DBdata.BeginTransaction
            ' A False result from the inner read is turned into an exception, so rollback, logging
            ' and the False return all go through the single Catch block.
            If Not RecuperaRigaCalendarioLineaComm(DBdata, DBtran, CodiceLinea, Anno, Settimana, RigaCalendarioLineaCommerciale) Then Throw New Exception("er_RigaCalendarioLineaCommerciale_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            DBtran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBtran is still Nothing when Open or BeginTransaction failed, so a rollback is only
            ' attempted once a transaction exists.
            If DBtran IsNot Nothing Then DBtran.Rollback()

            Utility.LogRecord(ex, "CalcoloMancanti")
            Console.WriteLine(ex.Message)
            Return False
        Finally
            ' On the success path the connection was already closed before Return; this state
            ' check closes it only when an exception left it open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Runs on a connection the caller owns, passing Nothing as the transaction, so the query is
    ''' not enlisted in any transaction and the connection is left open for the caller.
    ''' </summary>
    Public Function RecuperaRigaCalendarioLineaComm(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByRef RigaCalendarioLineaCommerciale As RigaCalendarioLineaCommerciale) As Boolean

        Try
            If Not RecuperaRigaCalendarioLineaComm(DBdata, Nothing, CodiceLinea, Anno, Settimana, RigaCalendarioLineaCommerciale) Then Throw New Exception("er_RigaCalendarioLineaCommerciale_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "RecuperaRigaCalendarioLineaComm")
            Console.WriteLine(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Core read. Every matching record overwrites the ByRef structure in turn, so if duplicates
    ''' exist for the same line, year and week, the last one read wins. With zero records the
    ''' structure is untouched and the result is still True, so callers detect absence by inspecting
    ''' the structure.
    ''' </summary>
    Public Function RecuperaRigaCalendarioLineaComm(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByRef RigaCalendarioLineaCommerciale As RigaCalendarioLineaCommerciale) As Boolean
        Dim strSQL As String
        Dim Leggi As IEnumerator

        Try
            ' Rows with null or empty DITTA match every company. The company value has its quotes
            ' doubled so that it stays a single SQL literal: a value like ab'c is sent as 'ab''c'.
            strSQL = "SELECT * FROM dt_lincom_rows " & _
                        "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "') AND " & _
                    " (STATO IS NULL OR STATO = '') "
            strSQL = strSQL & " AND CODICELINEA = '" & Utility.ValidateString(CodiceLinea, TelnoVan.TelnoVan.MatchType.MinorUguale) & "'"
            ' Anno and Settimana are Integers, so concatenation yields plain digits with no
            ' culture formatting.
            strSQL = strSQL & " AND ANNO = " & Anno
            strSQL = strSQL & " AND SETTIMANA = " & Settimana
            ' When a transaction is passed, the read runs inside it and therefore sees rows
            ' changed earlier in that same transaction.
            Leggi = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            While Leggi.MoveNext

                RigaCalendarioLineaCommerciale = RiempiStrutturaRigaCalendarioLineaCommerciale(Leggi)

            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained insert of one week row. It returns False, with everything rolled back, if the
    ''' inner insert fails.
    ''' </summary>
    Public Function InserisciRigaCalendarioLineaComm(ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal TipoCalcolo As TipoCalcolo, ByVal ValoreMaxSettimanalePZ As Decimal, ByVal ValoreMaxSettimanaleOre As Decimal) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()
            DBtran = DBdata.BeginTransaction()
            If Not InserisciRigaCalendarioLineaComm(DBdata, DBtran, CodiceLinea, Anno, Settimana, TipoCalcolo, ValoreMaxSettimanalePZ, ValoreMaxSettimanaleOre) Then Throw New Exception("er_InserisciRigaCalendarioLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            DBtran.Commit()
            DBdata.Close()
            Return True

        Catch Err As Exception
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Utility.LogRecord(Err, "CalcoloMancanti")
            Console.WriteLine(Err.Message)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Creates a week row whose used pieces, used hours and BLOCCATO all start at 0, with STATO
    ''' empty so the row is visible to the reads and updates. No existing row is looked up first. If
    ''' the database accepts a second row for the same week, the update methods, which demand
    ''' exactly one affected row, fail for that week.
    ''' </summary>
    Public Function InserisciRigaCalendarioLineaComm(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal TipoCalcolo As TipoCalcolo, ByVal ValoreMaxSettimanalePZ As Decimal, ByVal ValoreMaxSettimanaleOre As Decimal) As Boolean

        Try

            ' The licence check precedes any SQL; failing it ends in the Catch and returns False
            ' without touching the table.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim strSQL As String


            ' The five ? markers bind by position, not by name: USERINUSE, PWUTENTE, PWPROGRAMMA,
            ' DITTA, CODICELINEA. ODBC ignores the "@..." names, so the AddWithValue calls below
            ' must stay in this order.
            strSQL = "INSERT INTO dt_lincom_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," _
                   & "CODICELINEA,ANNO,SETTIMANA,TIPOCALCOLO,VALMAXPZSETT,VALMAXORESETT,VALUTILIZZATOPZSETT,VALUTILIZZATOORESETT,BLOCCATO)"

            strSQL &= " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            strSQL &= "?,"
            strSQL &= Anno & ","
            strSQL &= Settimana & ","
            ' The TipoCalcolo enum is stored as its integer value.
            strSQL &= CType(TipoCalcolo, Integer) & ","
            ' The Decimal is rounded to 6 places and printed with the current culture, then any
            ' comma becomes a dot so the SQL sees a decimal literal. In a comma culture, 7.25
            ' prints as "7,25" and is sent as 7.25.
            strSQL &= Math.Round(ValoreMaxSettimanalePZ, 6).ToString.Replace(",", ".") & ","
            strSQL &= Math.Round(ValoreMaxSettimanaleOre, 6).ToString.Replace(",", ".") & ","
            ' Used pieces, used hours and BLOCCATO are written as literal zeros.
            strSQL &= 0 & ","
            strSQL &= 0 & ","
            strSQL &= 0
            strSQL &= ")"


            Dim cmdDB As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Prefixing "" turns a Nothing value into an empty string, so no parameter is bound as
            ' null.
            cmdDB.Parameters.AddWithValue("@USERINUSE", "" & Login.SessionID)
            cmdDB.Parameters.AddWithValue("@PWUTENTE", "" & Login.Utente)
            cmdDB.Parameters.AddWithValue("@PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            cmdDB.Parameters.AddWithValue("@DITTA", "" & Login.Azienda)
            cmdDB.Parameters.AddWithValue("@CODICELINEA", "" & Utility.ValidateString(CodiceLinea, TelnoVan.TelnoVan.MatchType.MinorUguale))
            ' Exactly one inserted row is required; any other count makes the call fail.
            If cmdDB.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaCalendarioLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained update of a week's calculation type and maxima, wrapped in its own
    ''' transaction.
    ''' </summary>
    Public Function ModificaRigaCalendarioLineaComm(ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal TipoCalcolo As TipoCalcolo, ByVal ValoreMaxSettimanalePZ As Decimal, ByVal ValoreMaxSettimanaleOre As Decimal) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()
            DBtran = DBdata.BeginTransaction()
            If Not ModificaRigaCalendarioLineaComm(DBdata, DBtran, CodiceLinea, Anno, Settimana, TipoCalcolo, ValoreMaxSettimanalePZ, ValoreMaxSettimanaleOre) Then Throw New Exception("er_InserisciRigaCalendarioLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            DBtran.Commit()
            DBdata.Close()
            Return True

        Catch Err As Exception
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Utility.LogRecord(Err, "CalcoloMancanti")
            Console.WriteLine(Err.Message)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Changes only TIPOCALCOLO and the two weekly maxima plus the audit columns PWDATA, PWUTENTE
    ''' and PWPROGRAMMA. Used values, BLOCCATO and DITTA are left as they are.
    ''' </summary>
    Public Function ModificaRigaCalendarioLineaComm(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal TipoCalcolo As TipoCalcolo, ByVal ValoreMaxSettimanalePZ As Decimal, ByVal ValoreMaxSettimanaleOre As Decimal) As Boolean

        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim strSQL As String


            strSQL = "UPDATE dt_lincom_rows SET "
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " TIPOCALCOLO=" & CType(TipoCalcolo, Integer) & ","
            strSQL &= " VALMAXPZSETT=" & Math.Round(ValoreMaxSettimanalePZ, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VALMAXORESETT =" & Math.Round(ValoreMaxSettimanaleOre, 6).ToString.Replace(",", ".")

            ' The four markers bind in textual order, SET first and then WHERE: PWUTENTE,
            ' PWPROGRAMMA, CODICELINEA, DITTA. The parameter additions below follow that sequence.
            strSQL &= " WHERE CODICELINEA=? AND ANNO = " & Anno & " AND SETTIMANA = " & Settimana
            ' These are the same DITTA and STATO filters as the read, so the update targets the
            ' row the read returns.
            strSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO = '')"

            Dim cmdDB As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdDB.Parameters.AddWithValue("@PWUTENTE", "" & Login.Utente)
            cmdDB.Parameters.AddWithValue("@PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            cmdDB.Parameters.AddWithValue("@CODICELINEA", "" & Utility.ValidateString(CodiceLinea, TelnoVan.TelnoVan.MatchType.MinorUguale))
            cmdDB.Parameters.AddWithValue("@DITTA", "" & Login.Azienda)
            ' A missing week makes the count differ from 1. That fails the call, and the wrapper
            ' rolls back.
            If cmdDB.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Self-contained change of a week's BLOCCATO flag, run in its own transaction.
    ''' </summary>
    Public Function ImpostaBloccoSettimana(ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal Bloccato As TipoBlocco) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()
            DBtran = DBdata.BeginTransaction()
            If Not ImpostaBloccoSettimana(DBdata, DBtran, CodiceLinea, Anno, Settimana, Bloccato) Then Throw New Exception("er_ImpostaBloccoSettimana_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            DBtran.Commit()
            DBdata.Close()
            Return True

        Catch Err As Exception
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Utility.LogRecord(Err, "ImpostaBloccoSettimana")
            Console.WriteLine(Err.Message)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Writes only BLOCCATO, as the integer value of TipoBlocco, plus the audit columns. As with
    ''' the other updates, a week with no row, or with more than one, makes the call return False.
    ''' </summary>
    Public Function ImpostaBloccoSettimana(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal Bloccato As TipoBlocco) As Boolean

        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim strSQL As String


            strSQL = "UPDATE dt_lincom_rows SET "
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " BLOCCATO=" & CType(Bloccato, Integer)

            strSQL &= " WHERE CODICELINEA=? AND ANNO = " & Anno & " AND SETTIMANA = " & Settimana
            strSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO = '')"

            Dim cmdDB As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdDB.Parameters.AddWithValue("@PWUTENTE", "" & Login.Utente)
            cmdDB.Parameters.AddWithValue("@PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            cmdDB.Parameters.AddWithValue("@CODICELINEA", "" & Utility.ValidateString(CodiceLinea, TelnoVan.TelnoVan.MatchType.MinorUguale))
            cmdDB.Parameters.AddWithValue("@DITTA", "" & Login.Azienda)
            If cmdDB.ExecuteNonQuery <> 1 Then Throw New Exception("er_ImpostaBloccoSettimana_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Self-contained write of a week's used pieces and hours in its own transaction.
    ''' </summary>
    Public Function ModificaCapacitaImpegnataLineaComm(ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal ValoreImpegnatoPZ As Decimal, ByVal ValoreImpegnatoOre As Decimal) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()
            DBtran = DBdata.BeginTransaction()
            If Not ModificaCapacitaImpegnataLineaComm(DBdata, DBtran, CodiceLinea, Anno, Settimana, ValoreImpegnatoPZ, ValoreImpegnatoOre) Then Throw New Exception("er_ModificaCapacitaImpegnataLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            DBtran.Commit()
            DBdata.Close()
            Return True

        Catch Err As Exception
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Utility.LogRecord(Err, "CalcoloMancanti")
            Console.WriteLine(Err.Message)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Overwrites the used values with absolute totals rather than adding to them. Callers must
    ''' read the row, compute the new totals and pass them in, as
    ''' AggiornaCapacitaUtilizzataLineaComm does. Values are rounded and dot-formatted like the
    ''' insert.
    ''' </summary>
    Public Function ModificaCapacitaImpegnataLineaComm(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceLinea As String, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal ValoreImpegnatoPZ As Decimal, ByVal ValoreImpegnatoOre As Decimal) As Boolean

        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim strSQL As String


            strSQL = "UPDATE dt_lincom_rows SET "
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " VALUTILIZZATOPZSETT=" & Math.Round(ValoreImpegnatoPZ, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VALUTILIZZATOORESETT =" & Math.Round(ValoreImpegnatoOre, 6).ToString.Replace(",", ".")

            strSQL &= " WHERE CODICELINEA=? AND ANNO = " & Anno & " AND SETTIMANA = " & Settimana
            strSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO = '')"

            Dim cmdDB As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdDB.Parameters.AddWithValue("@PWUTENTE", "" & Login.Utente)
            cmdDB.Parameters.AddWithValue("@PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            cmdDB.Parameters.AddWithValue("@CODICELINEA", "" & Utility.ValidateString(CodiceLinea, TelnoVan.TelnoVan.MatchType.MinorUguale))
            cmdDB.Parameters.AddWithValue("@DITTA", "" & Login.Azienda)
            ' Zero or several affected rows raise an exception, so a week that was never inserted
            ' cannot receive used capacity.
            If cmdDB.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses two connections. DBdata serves reads outside the transaction, and DBdataWriter carries
    ''' the transaction. They are passed in that order into the overload's DBdataRead and DBdata
    ''' parameters, so master data is read outside the transaction while the order line and calendar
    ''' row are read and written inside it.
    ''' </summary>
    Public Function AggiornaCapacitaUtilizzataLineaComm(ByVal ChiaveRigaOrdine As Integer, ByVal AggiungiValore As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataWriter As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()
            DBdataWriter.ConnectionString = Login.DBAziendaString()
            DBdataWriter.Open()
            DBtran = DBdataWriter.BeginTransaction
            If Not AggiornaCapacitaUtilizzataLineaComm(DBdata, DBdataWriter, DBtran, ChiaveRigaOrdine, AggiungiValore) Then Throw New Exception("er_AggiornaCapacitaUtilizzataLineaComm_" & ChiaveRigaOrdine & "_" & AggiungiValore)
            DBtran.Commit()
            DBdataWriter.Close()
            DBdata.Close()
            Return True


        Catch Err As Exception
            ' Only the writer connection's transaction is rolled back; the plain reads had nothing
            ' to undo.
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Utility.LogRecord(Err, "AggiornaCapacitaUtilizzataLineaComm")
            Console.WriteLine(Err.Message)
            Return False
        Finally
            ' Both connections are closed here if an exception skipped the closes in the Try
            ' block.
            If DBdataWriter.State <> ConnectionState.Closed Then
                DBdataWriter.Close()
            End If
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Walks order line, sales reason, product, calendar header, shifted week, calendar row, then
    ''' cycle hours, and finally writes new used totals. The cases that need no capacity update
    ''' return True early, so the outer transaction commits with no changes.
    ''' </summary>
    Public Function AggiornaCapacitaUtilizzataLineaComm(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal AggiungiValore As Boolean) As Boolean

        Try

            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            ' A fresh instance of this same class is used for the final write of used capacity.
            Dim objFunzioniLineeCommerciali As New FunzioniLogistica(Login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniOrdini As New FunzioniOrdiniVendita(Login)
            Dim objFunzioniCicloProduzione As New FunzioniCicliProduzione(Login)

            Dim RigaCalendarioLineeCommerciali As New RigaCalendarioLineaCommerciale

            ' The order line is read through the transacted connection, so it reflects changes
            ' made earlier in the same transaction.
            Dim Rg As FunzioniOrdiniVendita.RigaOrdine = objFunzioniOrdini.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A Chiave of zero or less means no order line was found, and the call fails.
            If Rg.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdine)
            ' Only lines of type RigaOrdine consume capacity; any other line type succeeds without
            ' changes.
            If Rg.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdine Then Return True
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBdataRead, Rg.CausaleVendita)
            ' With ?. a Nothing Codice yields Nothing, and VB's string = treats Nothing as equal
            ' to "", so a missing code and a blank one both count as not found.
            If CausaleVendita.Codice?.Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Rg.CausaleVendita)
            ' Lines whose sales reason is a sales programme do not consume line capacity.
            If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then Return True
            Dim Prodotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdataRead, Rg.Prodotto, False, False)
            If Prodotto.Codice?.Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Rg.Prodotto)
            ' A product without a commercial line code has no calendar to charge, so this counts
            ' as success rather than error.
            If Prodotto.CodiceLineaCommerciale?.Trim = "" Then Return True
            ' DataXAppr must be exactly eight digits as year, month, day; anything else throws and
            ' the call returns False.
            Dim DataOrdine As Date = Date.ParseExact(Rg.DataXAppr, "yyyyMMdd", New DateTimeFormatInfo())
            Dim AnnoSettimana As New TelnoVan.AnnoSettimana(DataOrdine, False)
            Dim TestataCalendarioLineaComm As TestataCalendarioLineaCommerciale

            ' The header is looked up for the year of the unshifted order date, before
            ' SettimaneScostamento is applied.
            If Not RecuperaTestataCalendarioLineaComm(DBdataRead, Prodotto.CodiceLineaCommerciale, AnnoSettimana.Anno, TestataCalendarioLineaComm) Then Throw New Exception("er_RecuperaTestataCalendarioLineaComm_" & Prodotto.CodiceLineaCommerciale & "_" & AnnoSettimana.Anno)

            'Se ho dei ritardi di pianificazione allora procedo all'allungamento dell'anno della settimana in modo da incorporare il ritardo stesso
            DataOrdine = DataOrdine.AddDays(-7 * TestataCalendarioLineaComm.SettimaneScostamento)
            ' The year-week pair is rebuilt from the shifted date, so both the week and possibly
            ' the year change. With SettimaneScostamento = 2 the date moves 14 days earlier, and
            ' the charge lands two weeks before the order's week.
            AnnoSettimana = New TelnoVan.AnnoSettimana(DataOrdine, False)

            ' RigaCalendarioLineeCommerciali was created fresh, so if no row exists for that week
            ' its CodiceLinea stays unset.
            If Not RecuperaRigaCalendarioLineaComm(DBdata, DBdataTran, Prodotto.CodiceLineaCommerciale, AnnoSettimana.Anno, AnnoSettimana.Settimana, RigaCalendarioLineeCommerciali) Then Throw New Exception("er_RecuperaRigaCalendarioLineaComm_" & Prodotto.CodiceLineaCommerciale & "_" & AnnoSettimana.Anno & "_" & AnnoSettimana.Settimana)
            ' A week with no calendar row is skipped with success, instead of letting the absolute
            ' update below fail on zero affected rows.
            If RigaCalendarioLineeCommerciali.CodiceLinea?.Trim = "" Then Return True

            '------------------------------------------------------------
            'Per ogni prodotto devo verificare se è definito un ciclo di lavorazione.
            'Calcolo quanto tempo c'è voleva per fabbricare (solo MOD e TAC) il quantitativo dell'ordine
            'Poi detraggo (o sommo) al programma di vendita
            '------------------------------------------------------------

            Dim ValoreImpegnato As Decimal = 0D

            ' A Nothing cycle is an error. An empty list leaves ValoreImpegnato at 0, so only the
            ' piece count changes.
            Dim ArrayFasiCiclo As ArrayList = objFunzioniCicloProduzione.RecuperaCicloProdotto(DBdataRead, Prodotto.Codice, "")
            If ArrayFasiCiclo Is Nothing Then Throw New Exception("er_RecuperaCicloProdotto_" & Prodotto.Codice)

            For Each FaseCicloProduzione As FunzioniCicliProduzione.FaseCicloProduzione In ArrayFasiCiclo
                ' For each phase, setup is added whole, machine and labour times are divided by
                ' QuantitaBase, and overlap is subtracted per base quantity. Setup 0.5, machine 2,
                ' labour 1, overlap 0.5 and base 10 give 0.5 + 0.2 + 0.1 - 0.05 = 0.75.
                ValoreImpegnato += (FaseCicloProduzione.TempoAttrezzaggio + FaseCicloProduzione.TempoMacchina / FaseCicloProduzione.QuantitaBase + FaseCicloProduzione.TempoManodopera / FaseCicloProduzione.QuantitaBase - FaseCicloProduzione.TempoSovrapposizione / FaseCicloProduzione.QuantitaBase)
            Next

            ' The per-unit sum, setup included, is multiplied by the ordered quantity: 0.75 for 4
            ' pieces gives 3 hours.
            ValoreImpegnato = ValoreImpegnato * Rg.Quantita

            ' True adds the quantity and hours to the week, False subtracts them. A True/False
            ' pair on the same unchanged line and cycle returns to the starting totals. Nothing
            ' stops the totals from going below zero.
            If AggiungiValore Then
                RigaCalendarioLineeCommerciali.UtilizzoSettimanalePezzi += Rg.Quantita
                RigaCalendarioLineeCommerciali.UtilizzoSettimanaleOre += ValoreImpegnato
            Else
                RigaCalendarioLineeCommerciali.UtilizzoSettimanalePezzi -= Rg.Quantita
                RigaCalendarioLineeCommerciali.UtilizzoSettimanaleOre -= ValoreImpegnato
            End If

            ' modificare la riga lincom
            If Not objFunzioniLineeCommerciali.ModificaCapacitaImpegnataLineaComm(DBdata, DBdataTran, RigaCalendarioLineeCommerciali.CodiceLinea, RigaCalendarioLineeCommerciali.Anno, RigaCalendarioLineeCommerciali.Settimana, RigaCalendarioLineeCommerciali.UtilizzoSettimanalePezzi, RigaCalendarioLineeCommerciali.UtilizzoSettimanaleOre) Then Throw New Exception("er_ModificaCapacitaImpegnataLineaComm_" & RigaCalendarioLineeCommerciali.CodiceLinea & "_" & RigaCalendarioLineeCommerciali.Anno & "_" & RigaCalendarioLineeCommerciali.Settimana)
            ' Reached only after ModificaCapacitaImpegnataLineaComm stored the new totals inside
            ' the caller's transaction. A failure there throws into the Catch, and the wrapper
            ' then rolls back.
            Return True

        Catch Err As Exception
            ' Errors are logged with the current user as context, and False tells the caller to
            ' roll back.
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#Region "Controlli"


    ''' <summary>
    ''' Opens a connection without a transaction, returns whatever the overload with a transaction
    ''' parameter decides, and maps any exception to stResult.Err.
    ''' </summary>
    Public Function ControllaInserimentoLineaCommerciale(ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal DataRiferimento As Date, ByVal ControllaRigheTransito As Boolean, ByVal ChiaveRigaTransito As Integer) As TelnoVan.TelnoVan.stResult

        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString()
            DBdata.Open()

            Dim risultato As TelnoVan.TelnoVan.stResult = ControllaInserimentoLineaCommerciale(DBdata, Nothing, CodiceProdotto, Quantita, DataRiferimento, ControllaRigheTransito, ChiaveRigaTransito)

            DBdata.Close()

            Return risultato

        Catch Err As Exception
            Utility.LogRecord(Err, "ControllaInserimentoLineaCommerciale")
            Return TelnoVan.TelnoVan.stResult.Err
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's open connection with Nothing as the transaction and leaves the connection
    ''' open.
    ''' </summary>
    Public Function ControllaInserimentoLineaCommerciale(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal DataRiferimento As Date, ByVal ControllaRigheTransito As Boolean, ByVal ChiaveRigaTransito As Integer) As TelnoVan.TelnoVan.stResult

        Return ControllaInserimentoLineaCommerciale(DBdata, Nothing, CodiceProdotto, Quantita, DataRiferimento, ControllaRigheTransito, ChiaveRigaTransito)

    End Function

#End Region

End Class
