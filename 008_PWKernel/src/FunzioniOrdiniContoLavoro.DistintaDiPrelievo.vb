' Keeps the component rows of contract-work order lines (dt_ordter_rows_dis) and the headers of
' picking lists (dt_ordter_ddp) in the company database. Most operations come in pairs: a public
' overload opens its own connection from Login.DBAziendaString, begins a transaction, calls the
' overload that takes a connection and transaction, then commits or rolls back. The header readers
' chain down to the overload with an optional transaction. Failures are never thrown to the
' caller; they are logged through Utility.LogRecord and reported as False, Nothing or -1, so every
' result must be checked. The UPDATE and INSERT statements built here stamp PWDATA, PWUTENTE and
' PWPROGRAMMA from Login.
Imports TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Loads the component row by key, then hands it to the object overload, so the quantities are
    ''' added to what is stored. A row whose Chiave is not positive counts as not found. If the
    ''' loader returns Nothing, reading Chiave raises an exception, which is caught here and also
    ''' ends in False.
    ''' </summary>
    Public Function AggiornaQuantitaDistintaRigaOrdineContoLavoro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, _
                                                                 ByVal QuantitaInviata As Double, Optional ByVal QuantitaUtilizzata As Double = 0, Optional ByVal QuantitaRicevuta As Double = 0, _
                                                                 Optional ByVal AggiornaAvanzamantoTrasportoTestata As Boolean = False) As Boolean
        Try
            Dim compDistintaOrdine As DistintaRigaOrdineContoLavoro = RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Chiave)

            If Not compDistintaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro_" & Chiave)

            If Not AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, compDistintaOrdine, QuantitaInviata, QuantitaUtilizzata, QuantitaRicevuta, _
                                                      AggiornaAvanzamantoTrasportoTestata) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro_" & compDistintaOrdine.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The quantities are increments, not new values. The new totals are the values held in
    ''' compDistintaOrdine plus the arguments, so the object must carry the stored quantities for
    ''' the sums to be right. Negative arguments lower the totals. The work runs on the caller's
    ''' connection and transaction. This method never commits or rolls back, so on False the caller
    ''' owns the rollback.
    ''' </summary>
    Public Function AggiornaQuantitaDistintaRigaOrdineContoLavoro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                 ByVal compDistintaOrdine As DistintaRigaOrdineContoLavoro, _
                                                                 ByVal QuantitaInviata As Double, ByVal QuantitaUtilizzata As Double, Optional ByVal QuantitaRicevuta As Double = 0, _
                                                                 Optional ByVal AggiornaAvanzamantoTrasportoTestata As Boolean = False) As Boolean
        Try

            ' Example: a stored QuantitaInviata of 10 with an argument of 2.5 gives 12.5. The
            ' other two totals follow the same rule.
            Dim NewQuantitaInviata As Double = compDistintaOrdine.QuantitaInviata + QuantitaInviata
            Dim NewQuantitaUtilizzata As Double = compDistintaOrdine.QuantitaUtilizzata + QuantitaUtilizzata
            Dim NewQuantitaRicevuta As Double = compDistintaOrdine.QuantitaRicevuta + QuantitaRicevuta

            Dim SQLString As String = "UPDATE dt_ordter_rows_dis"
            SQLString = SQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE=?,"
            SQLString = SQLString & " PWPROGRAMMA=?,"
            ' ToString follows the current culture, so under a comma-decimal culture 12.5 becomes
            ' "12,5". The Replace turns it into "12.5" so that SQL reads one number and not two.
            ' Rounding to 6 places turns 1.23456789 into 1.234568.
            SQLString = SQLString & " QUANTITAINVIATA=" & Math.Round(NewQuantitaInviata, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & " QUANTITAUTILIZZATA=" & Math.Round(NewQuantitaUtilizzata, 6).ToString.Replace(",", ".") & ","
            ' The received quantity keeps only 4 decimals, so 3.14159 is written as 3.1416, while
            ' the sent and used quantities keep 6.
            SQLString = SQLString & " QUANTITARICEVUTA=" & Math.Round(NewQuantitaRicevuta, 4).ToString.Replace(",", ".")
            SQLString = SQLString & " WHERE CHIAVE=" & compDistintaOrdine.Chiave

            ' ODBC binds the ? markers by position, not by name. The Parameters must therefore be
            ' added in the same order as the markers: PWUTENTE, then PWPROGRAMMA.
            Dim cmdUpdate As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' If(x, "") sends an empty string when Login.Utente is Nothing, so the parameter is
            ' never left without a value.
            cmdUpdate.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdUpdate.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Exactly one row must change. Zero rows, for example when the key no longer exists,
            ' make the method return False.
            If Not cmdUpdate.ExecuteNonQuery = 1 Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")

            ' The header progress is refreshed only when asked. It uses the order key taken from
            ' the component row and runs in the same transaction, so it sees the quantities just
            ' written.
            If AggiornaAvanzamantoTrasportoTestata Then
                If Not AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(DBdata, DBdataTran, compDistintaOrdine.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point. It opens a connection and transaction, commits only when the inner
    ''' overload returns True, and rolls back otherwise. The Finally block closes the connection on
    ''' every path.
    ''' </summary>
    Public Function ModificaDateImpegnoComponentiRigaOrdineContoLavoro(ByVal kRigaOrd As Integer, _
                                                                       ByVal dataImpegno As Integer) As Boolean
        Dim myDBData As New Odbc.OdbcConnection
        Dim myDBDataTran As Odbc.OdbcTransaction = Nothing
        Try

            myDBData.ConnectionString = Login.DBAziendaString
            myDBData.Open()
            myDBDataTran = myDBData.BeginTransaction

            If Not ModificaDateImpegnoComponentiRigaOrdineContoLavoro(myDBData, myDBDataTran, kRigaOrd, dataImpegno) Then Throw New Exception("er_ModificaDateImpegnoComponentiRigaOrdineContoLavoro_" & kRigaOrd)

            myDBDataTran.Commit()
            myDBData.Close()

            Return True
        Catch ex As Exception
            ' The transaction variable starts as Nothing. If Open or BeginTransaction fails, the
            ' rollback is skipped rather than called on no object.
            If Not myDBDataTran Is Nothing Then myDBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not myDBData.State = ConnectionState.Closed Then myDBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the commitment due date on every component row of one order line, matched by
    ''' CHIAVERIGAORDINE rather than by row key. It also writes the derived year and week.
    ''' dataImpegno is an integer whose first four digits are taken as the year.
    ''' </summary>
    Public Function ModificaDateImpegnoComponentiRigaOrdineContoLavoro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal kRigaOrd As Integer, ByVal dataImpegno As Integer) As Boolean
        Try
            ' When Utility.IsDate rejects the value, nothing is written and the method still
            ' returns True. An invalid date is therefore a silent no-op, not a failure.
            If Utility.IsDate(dataImpegno) Then
                Dim SQLString As String = "UPDATE dt_ordter_rows_dis"
                SQLString = SQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLString = SQLString & " PWUTENTE=?,"
                SQLString = SQLString & " PWPROGRAMMA=?,"
                SQLString = SQLString & " DATASCADENZAIMPEGNO=" & dataImpegno & ","
                ' The year is the first four characters of the integer's text. This works only for
                ' a positive value with the year in its leading digits.
                SQLString = SQLString & " ANNOSCADENZA=" & dataImpegno.ToString.Substring(0, 4) & ","
                SQLString = SQLString & " SETTIMANASCADENZA=" & Utility.WeekOfYear(dataImpegno)
                SQLString = SQLString & " WHERE CHIAVERIGAORDINE=" & kRigaOrd
                Dim cmd As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                ' Any non-negative row count passes, including zero when the order line has no
                ' components. Only a negative count is treated as failure.
                If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaDateImpegnoComponentiRigaOrdineContoLavoro_" & kRigaOrd)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The caller must have called MoveNext already, because Current is read here as a DataRow and
    ''' indexed by column name. Each column is converted on assignment to the matching field. Any
    ''' conversion failure is logged and turns the whole result into Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDistintaDiPrelievo(ByVal RigheDati As IEnumerator) As DistintaPrelievo

        Dim myDistinta As DistintaPrelievo

        Try

            myDistinta = New DistintaPrelievo
            myDistinta.Chiave = RigheDati.Current("CHIAVE")
            myDistinta.Data = RigheDati.Current("DATA")
            myDistinta.Fornitore = RigheDati.Current("FORNITORE")
            myDistinta.AvanzPrelievo = RigheDati.Current("AVANZPRELIEVO")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
        Return myDistinta

    End Function

    ''' <summary>
    ''' Restituisce i dati della DB associato ad una chiave sulla tabella distinte
    ''' </summary>
    ''' <param name="Chiave">Chiave dell'ordine</param>
    ''' <returns>Una struttura contenente i dati trovati o vuota se non viene trovato alcun record</returns>
    Public Function RecuperaDistintaDiPrelievo(ByVal Chiave As Integer) As DistintaPrelievo

        Dim myDBData As New Odbc.OdbcConnection

        Try

            myDBData.ConnectionString = Login.DBAziendaString


            myDBData.Open()

            'Recupero la testata della distinta
            Dim myDistinta As DistintaPrelievo = RecuperaDistintaDiPrelievo(myDBData, Nothing, Chiave)

            myDBData.Close()
            Return myDistinta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not myDBData.State = ConnectionState.Closed Then myDBData.Close()
        End Try

    End Function



    ''' <summary>
    ''' Restituisce i dati della DB associato ad una chiave sulla tabella distinte
    ''' </summary>
    ''' <param name="DBdata">DB di riferimento dove reperire la distinta</param>
    ''' <param name="Chiave">Chiave dell'ordine</param>
    ''' <returns>Una struttura contenente i dati trovati o vuota se non viene trovato alcun record</returns>
    Public Function RecuperaDistintaDiPrelievo(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As DistintaPrelievo

        ' Passes Nothing as the transaction, so the three-argument overload builds a command
        ' without enlisting it.
        Try

            Return RecuperaDistintaDiPrelievo(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Restituisce i dati della DB associato ad una chiave sulla tabella distinte
    ''' </summary>
    ''' <param name="DBdata">DB di riferimento dove reperire la distinta</param>
    ''' <param name="DBdataTran">Eventuale transazione in corso</param>
    ''' <param name="Chiave">Chiave dell'ordine</param>
    ''' <returns>Una struttura contenente i dati trovati o vuota se non viene trovato alcun record</returns>
    Public Function RecuperaDistintaDiPrelievo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As DistintaPrelievo

        Try

            Dim myDistinta As DistintaPrelievo = Nothing

            ' The company is bound as the ? parameter from Login.Azienda, and the key is
            ' concatenated as an integer. A header of another company is not found even when the
            ' key matches.
            Dim SQLString As String = "SELECT * FROM dt_ordter_ddp WHERE DITTA=? AND CHIAVE=" & Chiave
            Dim cmd As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dsDistinta As New DataTable

            ' Fill loads every matching row into memory before the loop below reads them.
            da.Fill(dsDistinta)

            Dim myRighe As IEnumerator = dsDistinta.Rows.GetEnumerator

            ' Each row overwrites myDistinta, so the last row wins; with a unique CHIAVE there is
            ' at most one. No rows leave the result as Nothing, not an empty structure.
            While myRighe.MoveNext

                ' If a row fails to map, RiempiStrutturaDistintaDiPrelievo returns Nothing and
                ' that Nothing replaces any earlier result.
                myDistinta = RiempiStrutturaDistintaDiPrelievo(myRighe)

            End While

            Return myDistinta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Restituisce i dati della DB associato ad una fornitore ed una data sulla tabella distinte
    ''' </summary>
    ''' <param name="Fornitore">Fornitore della distinta</param>
    ''' <param name="Data">Data di ricerca della distinta</param>
    ''' <returns>Una struttura contenente i dati trovati o vuota se non viene trovato alcun record</returns>
    Public Function RecuperaDistintaDiPrelievoDaFornitoreData(ByVal Fornitore As String, ByVal Data As Integer) As DistintaPrelievo

        ' Read-only wrapper around the lookup by supplier and date. It opens and closes its own
        ' connection and uses no transaction.
        Dim myDBData As New Odbc.OdbcConnection

        Try

            myDBData.ConnectionString = Login.DBAziendaString

            myDBData.Open()

            'Recupero la testata della distinta
            Dim myDistinta As DistintaPrelievo = RecuperaDistintaDiPrelievoDaFornitoreData(myDBData, Nothing, Fornitore, Data)

            myDBData.Close()
            Return myDistinta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not myDBData.State = ConnectionState.Closed Then myDBData.Close()
        End Try

    End Function



    ''' <summary>
    ''' Restituisce i dati della DB associato ad una fornitore ed una data sulla tabella distinte
    ''' </summary>
    ''' <param name="DBdata">DB di riferimento dove reperire la distinta</param>
    ''' <param name="Fornitore">Fornitore della distinta</param>
    ''' <param name="Data">Data di ricerca della distinta</param>
    ''' <returns>Una struttura contenente i dati trovati o vuota se non viene trovato alcun record</returns>
    Public Function RecuperaDistintaDiPrelievoDaFornitoreData(ByRef DBdata As Odbc.OdbcConnection, ByVal Fornitore As String, ByVal Data As Integer) As DistintaPrelievo

        Try

            ' Delegates with Nothing as the transaction. An exception from the inner overload is
            ' already logged there, so this Catch only sees failures outside it.
            Return RecuperaDistintaDiPrelievoDaFornitoreData(DBdata, Nothing, Fornitore, Data)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Restituisce i dati della DB associato ad una fornitore ed una data sulla tabella distinte
    ''' </summary>
    ''' <param name="DBdata">DB di riferimento dove reperire la distinta</param>
    ''' <param name="DBdataTran">Eventuale transazione in corso</param>
    ''' <param name="Fornitore">Fornitore della distinta</param>
    ''' <param name="Data">Data di ricerca della distinta</param>
    ''' <returns>Una struttura contenente i dati trovati o vuota se non viene trovato alcun record</returns>
    Public Function RecuperaDistintaDiPrelievoDaFornitoreData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Fornitore As String, ByVal Data As Integer) As DistintaPrelievo

        ' Looks for an open header, one whose STATO is null or empty, for a supplier on a given
        ' integer date. New headers from InserisciTestataDistintaPrelievo are written with STATO
        ' '' and so are found here. The query has no ORDER BY, so with several matches the row the
        ' database returns last is the one kept.
        Try

            Dim myDistinta As DistintaPrelievo = Nothing

            ' DITTA matches the current company, and also any header with a null or empty company.
            ' Headers without a company are shared by every company.
            Dim SQLString As String = "SELECT * FROM dt_ordter_ddp WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SQLString = SQLString & " AND FORNITORE=" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.EsattoCase_Insensitive) & "'"
            SQLString = SQLString & " AND DATA=" & Data
            Dim cmd As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Only one ? marker exists in this query, the DITTA one. Supplier and date are already
            ' part of the SQL text.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dsDistinta As New DataTable

            da.Fill(dsDistinta)

            Dim myRighe As IEnumerator = dsDistinta.Rows.GetEnumerator

            ' Same scan as the lookup by key: the last row read wins, and Nothing is returned when
            ' nothing matches.
            While myRighe.MoveNext

                myDistinta = RiempiStrutturaDistintaDiPrelievo(myRighe)

            End While

            Return myDistinta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Inserisce il header di una distinta di prelievo.
    ''' </summary>
    ''' <param name="Fornitore">Chiave del fornitore della distinta</param>
    ''' <param name="Data">Data della distinta</param>
    ''' <returns>La chiave della distinta di prelievo </returns>
    Public Function InserisciTestataDistintaPrelievo(ByVal Fornitore As String, ByVal Data As Integer) As Integer

        Dim myDBdata As New Odbc.OdbcConnection
        Dim myDBdataTran As Odbc.OdbcTransaction


        Try

            myDBdata.ConnectionString = Login.DBAziendaString
            myDBdata.Open()

            myDBdataTran = myDBdata.BeginTransaction

            Dim Chiave As Integer = InserisciTestataDistintaPrelievo(myDBdata, myDBdataTran, Fornitore, Data)

            If Not Chiave > 0 Then Throw New Exception("er_InserisciTestataDistintaPrelievo")

            myDBdataTran.Commit()
            myDBdata.Close()

            Return Chiave

        Catch ex As Exception

            If Not myDBdataTran Is Nothing Then myDBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            If Not myDBdata.State = ConnectionState.Closed Then myDBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce il header di una distinta di prelievo.
    ''' </summary>
    ''' <param name="DBdata">Db di riferimento dove insrire i dati</param>
    ''' <param name="DBdataTran">Eventuale transazione in corso</param>
    ''' <param name="Fornitore">Chiave del fornitore della distinta</param>
    ''' <param name="Data">Data della distinta</param>
    ''' <returns>La chiave della distinta di prelievo </returns>
    Public Function InserisciTestataDistintaPrelievo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Fornitore As String, ByVal Data As Integer) As Integer

        Try

            Dim SQLString As String = "INSERT INTO dt_ordter_ddp (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,FORNITORE,DATA,AVANZPRELIEVO)"
            SQLString = SQLString & " VALUES(0,'','',"
            SQLString = SQLString & "CURRENT_TIMESTAMP,?,?,"
            ' The four ? markers are PWUTENTE, PWPROGRAMMA, DITTA and FORNITORE, in that order.
            ' Any change to the column list must keep the parameters below in the same sequence.
            SQLString = SQLString & "?,'',"
            SQLString = SQLString & "?,"
            SQLString = SQLString & Data & ","
            SQLString = SQLString & 0 & ")"

            Dim cmdInsert As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            cmdInsert.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdInsert.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmdInsert.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            cmdInsert.Parameters.AddWithValue("@FORNITORE", If(Fornitore, ""))

            Dim NumeroRecordInseriti As Integer
            NumeroRecordInseriti = cmdInsert.ExecuteNonQuery

            ' A count of zero rows is turned into an exception, so the caller receives -1 rather
            ' than a key.
            If Not NumeroRecordInseriti > 0 Then Throw New Exception("er_InserisciTestataDistintaPrelievo")

            ' The new key is read back as the highest CHIAVE among headers with the same user,
            ' company, supplier and date, on the same connection and transaction as the insert.
            cmdInsert = New Odbc.OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ordter_ddp WHERE PWUTENTE=? AND DITTA=? AND FORNITORE=? AND DATA=" & Data, DBdata, DBdataTran)
            cmdInsert.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdInsert.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            cmdInsert.Parameters.AddWithValue("@FORNITORE", If(Fornitore, ""))

            ' The highest key matching these four values is returned to callers. Callers test it
            ' with > 0, since -1 is the failure value.
            Dim Chiave As Integer = CInt(cmdInsert.ExecuteScalar)

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Standalone update of a header. It opens a transaction, delegates with Chiave, Fornitore and
    ''' Data, commits on True and rolls back on False or on any exception.
    ''' </summary>
    Public Function ModificaTestataDistintaPrelievo(ByVal Chiave As Integer, ByVal ChiaveDistinta As Integer, ByVal Fornitore As String, ByVal Data As Integer) As Boolean

        Dim myDBdata As New Odbc.OdbcConnection
        Dim myDBdataTran As Odbc.OdbcTransaction


        Try

            myDBdata.ConnectionString = Login.DBAziendaString
            myDBdata.Open()

            myDBdataTran = myDBdata.BeginTransaction

            If Not ModificaTestataDistintaPrelievo(myDBdata, myDBdataTran, Chiave, Fornitore, Data) Then Throw New Exception("er_ModificaTestataDistintaPrelievo")

            myDBdataTran.Commit()
            myDBdata.Close()

            Return True

        Catch ex As Exception

            If Not myDBdataTran Is Nothing Then myDBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If Not myDBdata.State = ConnectionState.Closed Then myDBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the supplier and the date of the header with this key and stamps the audit columns.
    ''' Exactly one row must change, otherwise the result is False and the caller's transaction is
    ''' left for the caller to roll back.
    ''' </summary>
    Public Function ModificaTestataDistintaPrelievo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Fornitore As String, ByVal Data As Integer) As Boolean

        Try

            Dim SQLString As String = "UPDATE dt_ordter_ddp"
            SQLString = SQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE=?,"
            SQLString = SQLString & " PWPROGRAMMA=?,"
            ' FORNITORE is the third ? marker and is bound third below. The date and the key are
            ' concatenated as integers.
            SQLString = SQLString & " FORNITORE=?,"
            SQLString = SQLString & " DATA=" & Data
            SQLString = SQLString & " WHERE CHIAVE=" & Chiave

            Dim cmd As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("@FORNITORE", If(Fornitore, ""))

            Dim NumeroRecordModificati As Integer = cmd.ExecuteNonQuery

            If Not NumeroRecordModificati = 1 Then Throw New Exception("er_ModificaTestataDistintaPrelievo")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone delete. It wraps the inner overload in its own transaction and rolls back unless
    ''' exactly one header was removed.
    ''' </summary>
    Public Function EliminaTestataDistintaPrelievo(ByVal Chiave As Integer) As Boolean

        Dim myDBdata As New Odbc.OdbcConnection
        Dim myDBdataTran As Odbc.OdbcTransaction


        Try

            myDBdata.ConnectionString = Login.DBAziendaString
            myDBdata.Open()

            myDBdataTran = myDBdata.BeginTransaction

            If Not EliminaTestataDistintaPrelievo(myDBdata, myDBdataTran, Chiave) Then Throw New Exception("er_EliminaTestataDistintaPrelievo")

            myDBdataTran.Commit()
            myDBdata.Close()

            Return True

        Catch ex As Exception

            If Not myDBdataTran Is Nothing Then myDBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If Not myDBdata.State = ConnectionState.Closed Then myDBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes through Utility.DeleteRecord, passing the table name and a list of selection
    ''' conditions. Exactly one deleted row counts as success. Any other count, including zero for a
    ''' missing key, returns False.
    ''' </summary>
    Public Function EliminaTestataDistintaPrelievo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            'Parametri di selezione della riga da cancellare
            Dim SelectionFields As New Collections.Specialized.StringCollection
            ' Each entry is a ready SQL condition. A Chiave of 42 becomes "CHIAVE=42".
            SelectionFields.Add("CHIAVE=" & Chiave)

            Dim CanceledRecord As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_ddp", SelectionFields, True)

            If CanceledRecord <> 1 Then Throw New Exception("Er_EliminaTestataDistintaPrelievo_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Setta l'avanzamento di una distinta di spedizione
    ''' </summary>
    Public Function SettaAvanzamentoPrelievoDistinta(ByVal KDistinta As Integer, ByVal AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo) As Boolean

        Dim myDBdata As New Odbc.OdbcConnection
        Dim myDBdataTran As Odbc.OdbcTransaction

        Try

            myDBdata.ConnectionString = Login.DBAziendaString

            myDBdata.Open()
            myDBdataTran = myDBdata.BeginTransaction

            If Not SettaAvanzamentoPrelievoDistinta(myDBdata, myDBdataTran, KDistinta, AvanzPrelievo) Then Throw New Exception("er_SettaAvanzamentoPrelievoDistinta_" & KDistinta)


            myDBdataTran.Commit()
            myDBdata.Close()
            Return True

        Catch ex As Exception
            If Not myDBdataTran Is Nothing Then myDBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not myDBdata.State = ConnectionState.Closed Then myDBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Setta l'avanzamento di una distinta di spedizione
    ''' </summary>
    Public Function SettaAvanzamentoPrelievoDistinta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KDistinta As Integer, ByVal AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo) As Boolean

        Try

            'Parametri di selezione della riga da aggiornare
            Dim SelectionFields As New Collections.Specialized.StringCollection
            ' The selection uses the same "column=value" form as the delete above, built from the
            ' integer key.
            SelectionFields.Add("CHIAVE=" & KDistinta)

            Dim LockedRecord As Integer
            LockedRecord = Utility.SetFlag(DBdata, DBdataTran, "dt_ordter_ddp", AvanzPrelievo, "AVANZPRELIEVO", SelectionFields)

            If Not LockedRecord = 1 Then Throw New Exception("er_SettaAvanzamentoPrelievoDistinta_" & KDistinta)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


End Class
