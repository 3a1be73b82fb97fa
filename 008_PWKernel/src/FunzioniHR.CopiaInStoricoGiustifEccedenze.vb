' The code reads and writes timecard data over ODBC. It collects the order numbers of
' justifications for each day. It copies one day's punches, computed rows, recaps, hour lists and
' justifications into their _sto history tables. It also reads and inserts rows of dt_giustif_ecc.
' Most public operations come as overload pairs: one opens a connection from
' Login.DBAziendaString, starts a transaction, delegates, then commits or rolls back, while the
' other works on a caller's connection and transaction so several steps can share one unit of
' work. Read and copy queries match the logged-in company (null or empty DITTA also matches) and
' null or empty STATO, and each method logs errors with Login.Utente and returns False or Nothing
' instead of rethrowing.
Imports System.Math
Imports TelnoVan
Imports System.Data.Odbc
Imports Siberix.ReportWriter

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Returns a Hashtable keyed by the integer GIORNOLAV. Each value is a SortedList keyed by
    ''' ORDINEGIUSTIF whose value is the CHIAVE of the vl_giustif row, or several keys joined by
    ''' commas when rows share a day and order. OrdMin and OrdMax are set only when at least one row
    ''' is read, so with no rows they keep whatever the caller passed in. Example: orders 3, 1, 5 on
    ''' one day give OrdMin 1 and OrdMax 5.
    ''' </summary>
    Private Function RecuperaOrdiniGiustificativiGiorni(ByRef DBDataRead As OdbcConnection, ByVal Dipendente As String,
                ByVal DataDa As Integer,
                ByVal DataA As Integer,
                ByRef OrdMin As Integer,
                ByRef OrdMax As Integer,
                Optional ByVal ConsideraOrdineZero As Boolean = False) As Hashtable
        '*******************************
        ' Funzione per recuperare per ogni giorno gli ordini dei giustificativi 
        ' che poi utilizzeranno per inserire gli ordini nei recuperi e nelle
        ' eccedenze
        '
        ' parametri:
        '   dipendente: Dipendente
        '   datada: data di inizio periodo
        '   dataa: data di fine periodo
        '   ordmin: ordine giustificativo minimo trovato
        '   ordmax: ordine giustificativo massimo trovato
        '
        ' ritorna: una Hashtable in cui la chiave è il giorno lavorativo
        '********************************
        Try


            Dim Condizione As String

            Condizione = "SELECT GIORNOLAV, ORDINEGIUSTIF, CHIAVE FROM vl_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + (Login.Azienda & "").Replace("'", "''") + "') AND (STATO IS NULL OR STATO = '')"
            Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
            ' A single day is matched with equality, otherwise with an inclusive BETWEEN; if
            ' DataDa is greater than DataA, BETWEEN matches no rows and an empty Hashtable is
            ' returned.
            If DataDa = DataA Then
                Condizione = Condizione & " AND GIORNOLAV = " & DataDa
            Else
                Condizione = Condizione & " AND GIORNOLAV BETWEEN " & DataDa & " AND " & DataA
            End If
            ' Only rows with TIPOGIUST 1 and ABBUONO 0 are taken, so other justification types and
            ' rows with a nonzero ABBUONO never reach the result.
            Condizione = Condizione & " AND TIPOGIUST = " & 1 & " AND ABBUONO = 0 "

            ' By default rows with order 0 or less are dropped; passing ConsideraOrdineZero as
            ' True keeps them, and OrdMin can then be 0 or lower.
            If Not ConsideraOrdineZero Then
                Condizione = Condizione & " AND ORDINEGIUSTIF > 0"
            End If

            ' This read runs on the connection alone, without a transaction, so it sees only what
            ' is visible outside any open transaction on other commands.
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBDataRead, Condizione)
            Dim Risultato As New Hashtable
            Dim Giorno As Integer = 0
            Dim Ordine As Integer = 0
            Dim Inizio As Boolean = True

            While RigheDati.MoveNext
                ' Integer.Parse raises an exception on a null or non-numeric value, which sends
                ' control to the Catch and makes the whole function return Nothing.
                Giorno = Integer.Parse(RigheDati.Current("GIORNOLAV"))
                Ordine = Integer.Parse(RigheDati.Current("ORDINEGIUSTIF"))

                'Se il giorno non esiste aggiungo
                If Not Risultato.ContainsKey(Giorno) Then
                    ' A SortedList keeps each day's orders ascending, so callers walking a day's
                    ' entries get them from lowest to highest order. Example: on one day, order 2
                    ' with keys 10 and 14 is stored as "10,14".
                    Risultato.Add(Giorno, New SortedList)
                End If


                'Se l'ordine non esiste per il giorno
                If Not Risultato(Giorno).ContainsKey(Ordine) Then
                    ' Aggiungo l'ordine e la chiave
                    Risultato(Giorno).Add(Ordine, RigheDati.Current("CHIAVE"))
                Else
                    'Se l'ordine esiste aggiungo la chiave
                    Risultato(Giorno)(Ordine) = Risultato(Giorno)(Ordine) & "," & RigheDati.Current("CHIAVE")
                End If

                ' Inizio makes the first row seed both bounds, so their incoming values never take
                ' part in Min or Max.
                If Inizio Then
                    OrdMin = Ordine
                    OrdMax = Ordine
                    Inizio = False
                Else
                    OrdMin = Min(OrdMin, Ordine)
                    OrdMax = Max(OrdMax, Ordine)
                End If
            End While

            Return Risultato

        Catch ex As Exception
            ' On failure the caller gets Nothing, and OrdMin and OrdMax may already hold values
            ' from the rows read before the error.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs the copy in its own transaction, so the five history copies are committed together or
    ''' all rolled back.
    ''' </summary>
    Public Function CopiaTimbratureGiustificativiInStorico(ByVal Dipendente As String, ByVal Data As Date) As Boolean
        Dim DBDataRead As New System.Data.Odbc.OdbcConnection
        Dim DBDataReadTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            DBDataReadTran = DBDataRead.BeginTransaction
            '-----------------------------------------------------------------------------------------------
            If Not CopiaTimbratureGiustificativiInStorico(DBDataRead, DBDataReadTran, Dipendente, Data) Then
                ' The inner overload logs and returns False rather than throwing, so this throw is
                ' what routes a failed copy into the Catch and its Rollback.
                Throw New Exception("er_CopiaTimbratureGiustificativiInStorico_" & Dipendente & "_" & Data)
            End If
            '-----------------------------------------------------------------------------------------------
            DBDataReadTran.Commit()
            ' Closing here covers the success path; the Finally block closes the connection on the
            ' failure paths.
            DBDataRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing if Open or BeginTransaction failed, and then there
            ' is nothing to roll back.
            If DBDataReadTran IsNot Nothing Then
                DBDataReadTran.Rollback()
            End If
            Return False
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Copies one day's rows with INSERT ... SELECT into five _sto tables, in this order: dt_timbr,
    ''' dt_timbr_eff, dt_timbr_recap, dt_timbr_listaore, dt_giustif. Source rows are left in place.
    ''' Everything runs on the caller's connection and transaction; on error it returns False
    ''' without rolling back, and the caller decides whether to commit.
    ''' </summary>
    Public Function CopiaTimbratureGiustificativiInStorico(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Dipendente As String, ByVal Data As Date) As Boolean
        Try

            ' The date is formatted with the yyyyMMdd pattern and stored as an eight-digit
            ' Integer. It is compared with GIORNOLAV in dt_timbr and dt_giustif and with DATA in
            ' the other three tables.
            Dim ConvertedDate As Integer = Utility.FormatDateTime(Data, "yyyyMMdd")
            Dim Condizione As String
            Dim Conta As System.Data.Odbc.OdbcCommand


            '************************ Copio in dt_timbr_sto se necessario
            Condizione = "SELECT COUNT(*) FROM dt_timbr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + (Login.Azienda & "").Replace("'", "''") + "') AND (STATO IS NULL OR STATO = '')"
            ' In every table, a blank Dipendente drops the employee filter, so every employee's
            ' rows for that day are copied.
            If (Dipendente & "").Trim() <> "" Then
                Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
            End If
            Condizione = Condizione & " AND GIORNOLAV =" & ConvertedDate
            Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            ' Counting first lets a table with no rows for the day be skipped, instead of its
            ' insert touching zero rows and tripping the failure check below.
            If Conta.ExecuteScalar() > 0 Then
                ' The INSERT and SELECT column lists are matched by position, so a column added to
                ' either table must be added to both lists in the same place.
                Condizione = "INSERT INTO dt_timbr_sto (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATAORA, DATAORATIMBR, TIPOTIMBR, MANUALE, BADGE, OSSERVAZIONI, GIORNOLAV)"
                Condizione = Condizione & "SELECT INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATAORA, DATAORATIMBR, TIPOTIMBR, MANUALE, BADGE, OSSERVAZIONI, GIORNOLAV"
                Condizione = Condizione & " FROM dt_timbr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                If (Dipendente & "").Trim() <> "" Then
                    Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
                End If
                Condizione = Condizione & " AND GIORNOLAV =" & ConvertedDate
                Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
                ' The count was positive, so an insert that affects no rows is treated as an error
                ' and aborts the remaining copies.
                If Conta.ExecuteNonQuery() <= 0 Then
                    Throw New Exception("er_INSERT INTO dt_timbr_sto")
                End If
            End If

            '************************ Copio in dt_timbr_eff_sto se necessario
            Condizione = "SELECT COUNT(*) FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + (Login.Azienda & "").Replace("'", "''") + "') AND (STATO IS NULL OR STATO = '')"
            If (Dipendente & "").Trim() <> "" Then
                Condizione = Condizione & " AND DIPENDENTE  = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
            End If
            Condizione = Condizione & " AND DATA = " & ConvertedDate
            Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            ' Same count-then-copy step for dt_timbr_eff, filtered on DATA rather than GIORNOLAV.
            If Conta.ExecuteScalar() > 0 Then
                'Copio in Storico
                Condizione = "INSERT INTO dt_timbr_eff_sto (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATA, DATAINIZIO, TIPODATAINIZIO, DATAFINE, TIPODATAFINE, ORE, RISULTATO, CODTURNO, KGIUSTIF, ALERT, USAXCALCOLO, OSSERVAZIONI, TIPOTOLL, TIPOSFORO, AVVISOTOLLERANZA)"
                Condizione = Condizione & "SELECT INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATA, DATAINIZIO, TIPODATAINIZIO, DATAFINE, TIPODATAFINE, ORE, RISULTATO, CODTURNO, KGIUSTIF, ALERT, USAXCALCOLO, OSSERVAZIONI, TIPOTOLL, TIPOSFORO, AVVISOTOLLERANZA"
                Condizione = Condizione & " FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                If (Dipendente & "").Trim() <> "" Then
                    Condizione = Condizione & " AND DIPENDENTE  = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
                End If
                Condizione = Condizione & " AND DATA = " & ConvertedDate
                Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
                If Conta.ExecuteNonQuery() <= 0 Then
                    Throw New Exception("er_INSERT INTO dt_timbr_eff_sto")
                End If
            End If

            '************************ Copio in dt_timbr_recap_sto se necessario
            Condizione = "SELECT COUNT(*) FROM dt_timbr_recap WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + (Login.Azienda & "").Replace("'", "''") + "') AND (STATO IS NULL OR STATO = '')"
            If (Dipendente & "").Trim() <> "" Then
                Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
            End If
            Condizione = Condizione & " AND DATA = " & ConvertedDate
            Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            ' Same step for the daily recap rows; this table is filtered on DATA.
            If Conta.ExecuteScalar() > 0 Then
                'Copio in Storico
                Condizione = "INSERT INTO dt_timbr_recap_sto (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, DIPENDENTE, DATA, ORETEORICHE, OREEFFETTIVE, ORESALDO, LISTAGIUSTIF, ALERT, OSSERVAZIONI, ORESTRAORD, OREASSENZA, OREGIUSTSTRAORD, OREGIUSTASSENZA, OREXANOMALIA, ANNO, MESE, SETT, NOTARICALCOLO)"
                ' Unlike the punch, computed and justification copies, the recap and hour-list
                ' copies carry no CHIAVE column.
                Condizione = Condizione & " SELECT INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, DIPENDENTE, DATA, ORETEORICHE, OREEFFETTIVE, ORESALDO, LISTAGIUSTIF, ALERT, OSSERVAZIONI, ORESTRAORD, OREASSENZA, OREGIUSTSTRAORD, OREGIUSTASSENZA, OREXANOMALIA, ANNO, MESE, SETT, NOTARICALCOLO"
                Condizione = Condizione & " FROM dt_timbr_recap WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                If (Dipendente & "").Trim <> "" Then
                    Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
                End If
                Condizione = Condizione & " AND DATA = " & ConvertedDate
                Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
                If Conta.ExecuteNonQuery() <= 0 Then
                    Throw New Exception("er_INSERT INTO dt_timbr_recap_sto")
                End If
            End If

            '************************ Copio in dt_timbr_listaore_sto se necessario
            Condizione = "SELECT COUNT(*) FROM dt_timbr_listaore WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + (Login.Azienda & "").Replace("'", "''") + "') AND (STATO IS NULL OR STATO = '')"
            If (Dipendente & "").Trim <> "" Then
                Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
            End If
            Condizione = Condizione & " AND DATA =" & ConvertedDate
            Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            ' Same step for dt_timbr_listaore, again with DATA as the day column.
            If Conta.ExecuteScalar() > 0 Then
                'Copio in Storico
                Condizione = "INSERT INTO dt_timbr_listaore_sto (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, DIPENDENTE, ANNO, MESE, SETT, DATA, ENTRATA, INIZIOPAUSA, FINEPAUSA, USCITA, ERRTIMBR, ALERT, OSSERVAZIONI, OREALERT, AVVISOENTRATA, AVVISOINIZIOPAUSA, AVVISOFINEPAUSA, AVVISOUSCITA)"
                Condizione = Condizione & "SELECT INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, DIPENDENTE, ANNO, MESE, SETT, DATA, ENTRATA, INIZIOPAUSA, FINEPAUSA, USCITA, ERRTIMBR, ALERT, OSSERVAZIONI, OREALERT, AVVISOENTRATA, AVVISOINIZIOPAUSA, AVVISOFINEPAUSA, AVVISOUSCITA"
                Condizione = Condizione & " FROM dt_timbr_listaore WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                If (Dipendente & "").Trim <> "" Then
                    Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
                End If
                Condizione = Condizione & " AND DATA =" & ConvertedDate
                Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
                If Conta.ExecuteNonQuery() <= 0 Then
                    Throw New Exception("er_INSERT INTO dt_timbr_listaore_sto")
                End If
            End If

            '************************ Copio in dt_giustif_sto se necessario
            Condizione = "SELECT COUNT(*) FROM dt_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + (Login.Azienda & "").Replace("'", "''") + "') AND (STATO IS NULL OR STATO = '')"
            If (Dipendente & "").Trim() <> "" Then
                Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
            End If
            Condizione = Condizione & " AND GIORNOLAV =" & ConvertedDate
            Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            ' Last step copies the justifications of the day, filtered on GIORNOLAV like dt_timbr.
            If Conta.ExecuteScalar() > 0 Then
                Condizione = "INSERT INTO dt_giustif_sto (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATAINIZIO, DATAFINE, GIUSTIFICATIVO, NOTE, VALIDITAMM, ORIGINE, GIORNOLAV, ABBUONO, APPROVATO, UTENTEAPPROVAZIONE, DATAAPPROVAZIONE, RESPONSABILE)"
                Condizione = Condizione & "SELECT INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATAINIZIO, DATAFINE, GIUSTIFICATIVO, NOTE, VALIDITAMM, ORIGINE, GIORNOLAV, ABBUONO, APPROVATO, UTENTEAPPROVAZIONE, DATAAPPROVAZIONE, RESPONSABILE"
                Condizione = Condizione & " FROM dt_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                If (Dipendente & "").Trim <> "" Then
                    Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
                End If
                Condizione = Condizione & " AND GIORNOLAV =" & ConvertedDate
                Conta = New System.Data.Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
                If Conta.ExecuteNonQuery() <= 0 Then
                    Throw New Exception("er_INSERT INTO dt_giustif_sto")
                End If
            End If

            ' True is also returned when none of the five tables had rows for the day, because
            ' every count was zero and nothing was inserted.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the enumerator's current row to a GiustifEcc, so it must be called only after MoveNext
    ''' has returned True. If a column is missing or a value cannot be assigned, the error is logged
    ''' and Nothing is returned, and the caller then adds that Nothing to its list.
    ''' </summary>
    Private Function RiempiStrutturaGiustifEcc(RigheDati As IEnumerator) As GiustifEcc
        Try
            Return New GiustifEcc With {.Chiave = RigheDati.Current("CHIAVE"),
                                        .KGiustif = RigheDati.Current("KGIUSTIF"),
                                        .Dipendente = RigheDati.Current("DIPENDENTE"),
                                        .Data = RigheDati.Current("DATA"),
                                        .CodGiustif = RigheDati.Current("CODGIUSTIF"),
                                        .ValiditaMM = RigheDati.Current("VALIDITAMM")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection but starts no transaction; DBDataTran stays Nothing and is passed
    ''' on as is, so the read runs outside any transaction.
    ''' </summary>
    Public Function RecuperaListaGiustificativiEccedenze(ByVal Dipendente As String, ByVal Data As Integer) As ArrayList
        '***********************************************
        ' Restituisce la lista delle eccedenze giustificate
        ' 
        ' Parametri:
        '       Dipendete: Codice del dipendente
        '       Data: data 
        '
        ' Ritorna Arraylist di righe della tabella dt_giustif_ecc
        '***********************************************
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            ' The connection string comes from the logged-in session, so the read always targets
            ' the current company database.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            '-----------------------------------------------------------------------------------------------
            RecuperaListaGiustificativiEccedenze = RecuperaListaGiustificativiEccedenze(DBData, DBDataTran, Dipendente, Data)
            '-----------------------------------------------------------------------------------------------

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Overload for callers that already have an open connection but no transaction; it forwards
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaGiustificativiEccedenze(ByRef DBData As OdbcConnection, ByVal Dipendente As String, ByVal Data As Integer) As ArrayList
        Try

            Return RecuperaListaGiustificativiEccedenze(DBData, Nothing, Dipendente, Data)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one GiustifEcc per dt_giustif_ecc row of the given employee and day. An empty list
    ''' means no rows, and Nothing means the query or enumeration failed.
    ''' </summary>
    Public Function RecuperaListaGiustificativiEccedenze(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Data As Integer) As ArrayList
        '
        ' Restituisce la lista delle eccedenze giustificate
        ' 
        ' Parametri:
        '       DBData: Connessione dati
        '       DBDataTran: Transazione 
        '       Dipendete: Codice del dipendente
        '       Data: Data dela ricerca
        '
        ' Ritorna Arraylist di righe della tabella dt_giustif_ecc
        '
        Try
            Dim Condizione As String

            ' SELECT * must include CHIAVE, KGIUSTIF, DIPENDENTE, DATA, CODGIUSTIF and VALIDITAMM,
            ' the columns RiempiStrutturaGiustifEcc reads.
            Condizione = "SELECT * FROM dt_giustif_ecc WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + (Login.Azienda & "").Replace("'", "''") + "') AND (STATO IS NULL OR STATO = '')"
            ' Unlike the history copy, the employee filter is always applied, so a blank code does
            ' not mean all employees.
            Condizione = Condizione & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "'"
            Condizione = Condizione & " AND DATA = " & Data

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Condizione)
            ' A missing enumerator is turned into an exception carrying the query text, which is
            ' logged and makes the method return Nothing.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Condizione)

            Dim Risultato As New ArrayList
            While RigheDati.MoveNext
                Risultato.Add(RiempiStrutturaGiustifEcc(RigheDati))
            End While

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a single row in its own transaction, committing on success and rolling back when the
    ''' inner overload reports failure.
    ''' </summary>
    Public Function InserisciGiustifEccedenza(KGiustif As Integer, Dipendente As String, Data As Integer, CodGiustif As String, ValiditaMM As Decimal) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is started before delegating so that the key subquery and the insert
            ' run in the same unit of work.
            DBDataTran = DBData.BeginTransaction()
            '-----------------------------------------------------------------------------------------------
            If Not InserisciGiustifEccedenza(DBData, DBDataTran, KGiustif, Dipendente, Data, CodGiustif, ValiditaMM) Then Throw New Exception("er_InserisciGiustifEccedenza_" & Dipendente & "_" & Data)
            '-----------------------------------------------------------------------------------------------

            DBDataTran.Commit()
            ' Closing here covers success; the Finally block closes the connection when an
            ' exception interrupted the normal path.
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is Nothing when Open or BeginTransaction failed, so Rollback is only
            ' attempted once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds and runs one INSERT into dt_giustif_ecc on the caller's connection and transaction.
    ''' It returns True only when at least one row was written, so a caller holding the transaction
    ''' can roll back on False.
    ''' </summary>
    Public Function InserisciGiustifEccedenza(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KGiustif As Integer, Dipendente As String, Data As Integer, CodGiustif As String, ValiditaMM As Decimal) As Boolean
        '********************************************
        ' Inserisce un giustificativo delle eccedenze
        '
        ' Parametri:
        '       DBData: Connessione dati
        '       DBDataTran: Transazione 
        '       KGiustif: Chiave dela riga del giustificativo rilevato quando è stato inserito
        '       Dipendete: Codice del dipendente
        '       Data: Data dela ricerca
        '       CodGiustif: Causale giustificativa
        '       ValiditaMM: Minuti da recupera negare o assegnare
        '
        ' Ritorna: vero se inserito con successo
        '********************************************
        Try
            Dim StringaCondizione As String

            StringaCondizione = "INSERT INTO dt_giustif_ecc(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, KGIUSTIF, DIPENDENTE, DATA, CODGIUSTIF, VALIDITAMM) VALUES"
            ' Fills the tracking columns: INUSE 0, USERINUSE the session id, PRGINUSE empty,
            ' PWDATA the server timestamp, PWUTENTE the user, PWPROGRAMMA the application and
            ' DITTA the company. STATO is empty, which lets the row pass the STATO filter used
            ' when reading.
            StringaCondizione = StringaCondizione & "(" & "0, '" & (Login.SessionID & "").Replace("'", "''") & "', '', CURRENT_TIMESTAMP, '" & (Login.Utente & "").Replace("'", "''") & "', '" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "', '" + (Login.Azienda & "").Replace("'", "''") + "', '',"
            ' CHIAVE is one more than the highest key in the whole table, with no company filter,
            ' or 1 when the table is empty. Example: a highest existing key of 41 gives 42.
            StringaCondizione = StringaCondizione & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_giustif_ecc AS NEWK),"
            StringaCondizione = StringaCondizione & KGiustif & ","
            StringaCondizione = StringaCondizione & "'" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "',"
            StringaCondizione = StringaCondizione & Data & ","
            StringaCondizione = StringaCondizione & "'" & Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Complete_String) & "',"
            ' VALIDITAMM is rounded to six decimals away from zero, so 12.3456785 becomes
            ' 12.345679. Any comma produced by the current culture, as in "12,5", is turned into a
            ' dot so the SQL literal reads 12.5.
            StringaCondizione = StringaCondizione & Math.Round(ValiditaMM, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            StringaCondizione = StringaCondizione & ")"

            Dim Ris As New System.Data.Odbc.OdbcCommand(StringaCondizione, DBData, DBDataTran)

            ' Zero affected rows is raised as an error, so the method returns False and the
            ' self-contained overload rolls back.
            If Ris.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciGiustifEccedenza")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
