' Writes the scheduled window of a production order back to AS400 order tables, and inserts,
' updates, marks, deletes and reads reservation rows in dt_ordprz_ril_pren. Most reservation
' operations come in pairs. A public overload opens its own connection from Login.DBAziendaString,
' starts a transaction, calls the overload that takes a connection and transaction, commits on
' success, and rolls back and logs on failure. The inner overload only runs SQL inside the
' caller's transaction and reports failure through its return value (-1, False or Nothing) after
' logging, never by throwing. AggiornaOrdineAS400 runs on connections and transactions supplied by
' the caller and commits nothing itself.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.Mail
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.Extensions


Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Derives the earliest start, the latest end and the total programmed quantity from every
    ''' production program of the order, then updates the AS400 header and daily tables for type "I"
    ''' or type "E" orders. Nothing is written when no program exists, when the total is zero, or
    ''' for any other order type. Committing the AS400 transaction is left to the caller.
    ''' </summary>
    Public Sub AggiornaOrdineAS400(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal DBAS400 As OdbcConnection, ByVal DBAS400Tran As OdbcTransaction, ByVal ChiaveOrdine As Integer)

        ' The order row is read through the data connection and transaction, so uncommitted
        ' changes made by the caller in that transaction are visible here.
        Dim OrdineProduzione As OrdineProduzione = RecuperaRigaOrdineProduzione(DBData, DBDataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
        Dim Query As String
        Dim Qta_Programmata As Decimal
        ' Dates are kept as yyyyMMdd integers so they can be compared numerically and concatenated
        ' directly into the SQL text. A value of 0 means no date has been seen yet.
        Dim DataInizio As Integer = 0
        Dim DataFine As Integer = 0

        Qta_Programmata = 0

        Dim Listaprogrammi As ArrayList
        Listaprogrammi = RecuperaProgrammaProduzioneDaChiaveOrdine(DBData, DBDataTran, OrdineProduzione.Chiave)

        Dim ProgProd As ProgrammaProduzione
        For Each ProgProd In Listaprogrammi
            ' The first program seeds DataInizio, because the starting 0 would otherwise always be
            ' the smallest value. DataFine needs no seed, since any real date is greater than 0.
            If DataInizio = 0 Then DataInizio = ProgProd.DataInizio.ToString("yyyyMMdd")
            If ProgProd.DataInizio.ToString("yyyyMMdd") < DataInizio Then DataInizio = ProgProd.DataInizio.ToString("yyyyMMdd")
            If ProgProd.DataFine.ToString("yyyyMMdd") > DataFine Then DataFine = ProgProd.DataFine.ToString("yyyyMMdd")
            ' Quantities are summed across all programs. For example, programs of 60 and 40 give a
            ' total of 100, which is compared below with the order quantity.
            Qta_Programmata += ProgProd.Quantita
        Next

        ' A positive programmed total is required, so an order with no programs never has its
        ' AS400 status changed to 'R'.
        If OrdineProduzione.TipoOrdine = "I" AndAlso Qta_Programmata > 0 Then
            Query = "UPDATE orpr200f"
            Query = Query & " SET STAPP='R',"
            Query = Query + " DAIEF=" & DataInizio & ","
            Query = Query + " SETPI=" & Utility.WeekOfYear(DataInizio) & ","
            ' The first four characters of the yyyyMMdd value give the year, paired with the week
            ' computed by Utility.WeekOfYear from the same integer.
            Query = Query + " ANNPI=" & DataInizio.ToString.Substring(0, 4) & ","
            ' The end fields take the latest program end only when the programs cover the whole
            ' order quantity. With programs of 60 and 40 against an order of 100, DAFEF gets the
            ' latest DataFine. Against an order of 120, the shortfall sets the end fields to the
            ' start date instead.
            If Qta_Programmata >= OrdineProduzione.Quantita Then
                Query = Query + " DAFEF=" & DataFine & ","
                Query = Query + " SETPF=" & Utility.WeekOfYear(DataFine) & ","
                Query = Query + " ANNPF=" & DataFine.ToString.Substring(0, 4) & ","
            Else
                Query = Query + " DAFEF=" & DataInizio & ","
                Query = Query + " SETPF=" & Utility.WeekOfYear(DataInizio) & ","
                Query = Query + " ANNPF=" & DataInizio.ToString.Substring(0, 4) & ","
            End If

            ' Every SET fragment ends with a comma, so the trailing one has to be stripped before
            ' WHERE is appended, or the statement would be invalid.
            If Query.EndsWith(",") Then
                Query = Query.Remove(Query.Length - 1, 1)
            End If

            ' Rows are matched on the company alias and the order number, both passed through
            ' Utility.ValidateSQL because they are concatenated into the SQL text.
            Query = Query & " WHERE CDDIT='" & Utility.ValidateSQL(Login.AliasAzienda) & "' AND CDORD='" & Utility.ValidateSQL(OrdineProduzione.NumeroOrdine) & "'"

            ' The command joins the caller's AS400 transaction, so this update and the daily-table
            ' update below succeed or roll back together under the caller's control.
            Dim Comando As New OdbcCommand(Query, DBAS400, DBAS400Tran)
            Comando.ExecuteNonQuery()

            ' Aggiorno i dati giornalieri dell'ordine
            Query = "UPDATE impr2a1l"
            ' Only the start date is copied to the daily rows of the order. The end date is not
            ' written here.
            Query = Query & " SET DASCI=" & DataInizio
            Query = Query & " WHERE IMDIT='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"
            Query = Query & " AND CDORD='" & Utility.ValidateSQL(OrdineProduzione.NumeroOrdine) & "'"

            Comando = New OdbcCommand(Query, DBAS400, DBAS400Tran)
            Comando.ExecuteNonQuery()
        ElseIf OrdineProduzione.TipoOrdine = "E" AndAlso Qta_Programmata > 0 Then

            ' Type "E" orders use the orte200f table, keyed by CDORT rather than CDORD, with a
            ' different set of date columns.
            Query = "UPDATE orte200f"
            Query = Query & " SET STAPP='R',"
            Query = Query + " DIPRT=" & DataInizio & ","
            If Qta_Programmata >= OrdineProduzione.Quantita Then
                ' DACON is written only when the programmed quantity covers the order quantity.
                ' When it falls short, only DACEF is set, and it gets the start date.
                Query = Query + " DACEF=" & DataFine & ","
                Query = Query + " DACON=" & DataFine & ","
            Else
                Query = Query + " DACEF=" & DataInizio & ","
            End If

            If Query.EndsWith(",") Then
                Query = Query.Remove(Query.Length - 1, 1)
            End If

            Query = Query & " WHERE CDDIT='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"
            Query = Query & " AND CDORT='" & Utility.ValidateSQL(OrdineProduzione.NumeroOrdine) & "'"

            Dim Comando As New OdbcCommand(Query, DBAS400, DBAS400Tran)
            Comando.ExecuteNonQuery()

            ' Aggiorno i dati giornalieri dell'ordine
            Query = "UPDATE ortr2a5l"
            ' Same pattern as the "I" branch: the daily rows of the order receive only the start
            ' date.
            Query = Query & " SET DUTTE=" & DataInizio
            Query = Query & " WHERE ORDIT='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"
            Query = Query & " AND CDORT='" & Utility.ValidateSQL(OrdineProduzione.NumeroOrdine) & "'"

            Comando = New OdbcCommand(Query, DBAS400, DBAS400Tran)
            Comando.ExecuteNonQuery()
        End If

    End Sub

#Region "Gestione dati prenotazioni di rilevazione"

    ''' <summary>
    ''' Maps the row the enumerator currently points to, so the caller must already have called
    ''' MoveNext and got True. A DBNull in any of these columns makes the CInt, CDec, CStr or CDate
    ''' conversion throw.
    ''' </summary>
    Public Function RiempiStrutturaPrenotazioneRilevazione(ByVal RigheDati As IEnumerator(Of DataRow)) As PrenotazioneRilevazione
        Return New PrenotazioneRilevazione With {
            .Chiave = CInt(RigheDati.Current("CHIAVE")),
            .TipoPrenotazione = CType(CInt(RigheDati.Current("TIPOPRENOTAZIONE")), TipoPrenotazione),
            .ChiaveRilevazione = CInt(RigheDati.Current("CHIAVERILEVAZIONE")),
            .ChiaveDistinta = CInt(RigheDati.Current("CHIAVEDISTINTA")),
            .CodiceProdotto = CStr(RigheDati.Current("CODICEPRODOTTO")),
            .Quantita = CDec(RigheDati.Current("QUANTITA")),
            .DataPrelievo = CDate(RigheDati.Current("DATAPRELIEVO")),
            .ChiaveLottoPrelievo = CInt(RigheDati.Current("CHIAVELOTTOPRELIEVO")),
            .ChiaveTestataLotto = CInt(RigheDati.Current("CHIAVETESTATALOTTO")),
            .ChiavePrelievoOrigine = CInt(RigheDati.Current("CHIAVEPRELIEVOORIGINE")),
            .ChiaveVersamento = CInt(RigheDati.Current("CHIAVEVERSAMENTO"))
        }
    End Function

    ''' <summary>
    ''' Standalone insert that owns its connection and transaction. It returns the new key, or -1
    ''' after rolling back and logging.
    ''' </summary>
    Public Function InserisciPrenotazioneRilevazione(TipoPrenotazione As TipoPrenotazione,
                                      ChiaveRilevazione As Integer,
                                      ChiaveDistinta As Integer,
                                      CodiceProdotto As String,
                                      Quantita As Decimal,
                                      DataPrelievo As DateTime,
                                      ChiaveLottoPrelievo As Integer,
                                      ChiaveTestataLotto As Integer,
                                      ChiavePrelievoOrigine As Integer) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            Dim RetVal As Integer = InserisciPrenotazioneRilevazione(DBdata, DBDataTran, TipoPrenotazione,
                                                                     ChiaveRilevazione, ChiaveDistinta, CodiceProdotto,
                                                                     Quantita, DataPrelievo,
                                                                     ChiaveLottoPrelievo, ChiaveTestataLotto,
                                                                     ChiavePrelievoOrigine)

            ' The inner overload logs and returns -1 rather than throwing. Generated keys start at
            ' 1, so any value of 0 or less is turned into an exception here to reach the rollback
            ' path.
            If RetVal <= 0 Then Throw New Exception("er_InserisciPrenotazioneRilevazione")

            DBDataTran.Commit()

            DBdata.Close()

            Return RetVal

        Catch ex As Exception
            ' DBDataTran is still Nothing if the failure happened while opening the connection, so
            ' there is nothing to roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection on the failure path. On success it is already closed above.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts within the caller's transaction and returns the generated key, or -1 after logging.
    ''' It never rolls back, so the caller must check the result and abort its own transaction.
    ''' </summary>
    Public Function InserisciPrenotazioneRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                      TipoPrenotazione As TipoPrenotazione,
                                      ChiaveRilevazione As Integer,
                                      ChiaveDistinta As Integer,
                                      CodiceProdotto As String,
                                      Quantita As Decimal,
                                      DataPrelievo As DateTime,
                                      ChiaveLottoPrelievo As Integer,
                                      ChiaveTestataLotto As Integer,
                                      ChiavePrelievoOrigine As Integer) As Integer

        Try
            Dim Chiave As Object
            ' The next key is MAX(CHIAVE)+1 across the whole table. On an empty table COALESCE
            ' yields 0, so the first key is 1. It is read in the same transaction as the insert.
            Dim Stringa As String = "SELECT COALESCE(MAX(CHIAVE),0) + 1 FROM dt_ordprz_ril_pren"

            Chiave = (New OdbcCommand(Stringa, DBdata, DBdataTran)).ExecuteScalar

            Stringa = "INSERT INTO dt_ordprz_ril_pren(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, TIPOPRENOTAZIONE, CHIAVERILEVAZIONE, CHIAVEDISTINTA, CODICEPRODOTTO, QUANTITA, DATAPRELIEVO, CHIAVELOTTOPRELIEVO, CHIAVETESTATALOTTO, CHIAVEPRELIEVOORIGINE, CHIAVEVERSAMENTO)"
            ' A new reservation is written with INUSE 0, the current user, program and company,
            ' and CHIAVEVERSAMENTO 0. That column is filled in later by
            ' ImpostaPrenotazioneUtilizzata or ModificaPrenotazioneRilevazione.
            Stringa &= "VALUES (" & 0 & ",'','',CURRENT_TIMESTAMP,'" & Utility.ValidateSQL(Login.Utente) & "','" & Utility.ValidateSQL(Login.ApplicazioneDelTab) & "','" & Utility.ValidateSQL(Login.Azienda) & "','" & "" & "'," & Chiave & "," & TipoPrenotazione & "," & ChiaveRilevazione & "," & ChiaveDistinta & ",'" & Utility.ValidateSQL(CodiceProdotto) & "'," & Quantita.ToSql() & "," & "'" & DataPrelievo.ToSQLDateTime & "'," & ChiaveLottoPrelievo & "," & ChiaveTestataLotto & "," & ChiavePrelievoOrigine & "," & "0);"

            ' Any affected-row count other than exactly 1 is treated as a failed insert.
            If (New OdbcCommand(Stringa, DBdata, DBdataTran)).ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT dt_ordprz_ril_pren")

            InserisciPrenotazioneRilevazione = CInt(Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Standalone update that owns its connection and transaction. It returns True only when
    ''' exactly one row was updated and committed.
    ''' </summary>
    Public Function ModificaPrenotazioneRilevazione(Chiave As Integer,
                                      TipoPrenotazione As TipoPrenotazione,
                                      ChiaveRilevazione As Integer,
                                      ChiaveDistinta As Integer,
                                      CodiceProdotto As String,
                                      Quantita As Decimal,
                                      DataPrelievo As DateTime,
                                      ChiaveLottoPrelievo As Integer,
                                      ChiaveTestataLotto As Integer,
                                      ChiavePrelievoOrigine As Integer,
                                      ChiaveVersamento As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            If Not ModificaPrenotazioneRilevazione(DBdata, DBDataTran, Chiave, TipoPrenotazione,
                                                  ChiaveRilevazione, ChiaveDistinta, CodiceProdotto,
                                                  Quantita, DataPrelievo,
                                                  ChiaveLottoPrelievo, ChiaveTestataLotto,
                                                  ChiavePrelievoOrigine, ChiaveVersamento) Then
                Throw New Exception("er_ModificaPrenotazioneRilevazione_" & Chiave)
            End If

            DBDataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every business column of the row with key Chiave, CHIAVEVERSAMENTO included, and
    ''' refreshes the audit columns. It returns False after logging and leaves rollback to the
    ''' caller.
    ''' </summary>
    Public Function ModificaPrenotazioneRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                      Chiave As Integer,
                                      TipoPrenotazione As TipoPrenotazione,
                                      ChiaveRilevazione As Integer,
                                      ChiaveDistinta As Integer,
                                      CodiceProdotto As String,
                                      Quantita As Decimal,
                                      DataPrelievo As DateTime,
                                      ChiaveLottoPrelievo As Integer,
                                      ChiaveTestataLotto As Integer,
                                      ChiavePrelievoOrigine As Integer,
                                      ChiaveVersamento As Integer) As Boolean
        Try

            Dim Stringa As String

            Stringa = "UPDATE dt_ordprz_ril_pren SET " &
                        "  PWUTENTE = '" & Utility.ValidateSQL(Login.Utente) & "'," &
                        "  PWDATA = CURRENT_TIMESTAMP," &
                        "  PWPROGRAMMA = '" & Utility.ValidateSQL(Login.ApplicazioneDelTab) & "'," &
                        "  TIPOPRENOTAZIONE = " & CInt(TipoPrenotazione) & "," &
                        "  CHIAVERILEVAZIONE = " & ChiaveRilevazione & "," &
                        "  CHIAVEDISTINTA = " & ChiaveDistinta & "," &
                        "  CODICEPRODOTTO = '" & Utility.ValidateSQL(CodiceProdotto) & "'," &
                        "  QUANTITA = " & Quantita.ToSql & "," &
                        "  DATAPRELIEVO = '" & DataPrelievo.ToSQLDateTime & "'" & "," &
                        "  CHIAVELOTTOPRELIEVO = " & ChiaveLottoPrelievo & "," &
                        "  CHIAVETESTATALOTTO = " & ChiaveTestataLotto & "," &
                        "  CHIAVEPRELIEVOORIGINE = " & ChiavePrelievoOrigine & "," &
                        "  CHIAVEVERSAMENTO = " & ChiaveVersamento &
                        "  WHERE CHIAVE = " & CStr(Chiave) & ";"

            ' A key that matches no row gives a count of 0, which is reported as failure rather
            ' than passing silently.
            If (New OdbcCommand(Stringa, DBdata, DBdataTran)).ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPrenotazioneRilevazione_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone wrapper that marks a reservation as used inside its own transaction. It returns
    ''' False after rollback and logging.
    ''' </summary>
    Public Function ImpostaPrenotazioneUtilizzata(ChiavePrenotazione As Integer,
                                                  ChiaveVersamento As Integer,
                                                  ChiavePrelievoOrigine As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdata.Close()
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            If Not ImpostaPrenotazioneUtilizzata(DBdata, DBDataTran, ChiavePrenotazione, ChiaveVersamento, ChiavePrelievoOrigine) Then
                Throw New Exception("er_ImpostaPrenotazioneUtilizzata_" & ChiavePrenotazione)
            End If

            DBDataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Stores the versamento key on the reservation and, when ChiavePrelievoOrigine is not -1, the
    ''' origin withdrawal key too. Both writes go through Utility.SetFlag with a filter on CHIAVE.
    ''' </summary>
    Public Function ImpostaPrenotazioneUtilizzata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                              ChiavePrenotazione As Integer,
                              ChiaveVersamento As Integer,
                              ChiavePrelievoOrigine As Integer) As Boolean
        Try
            ' Utility.SetFlag must return 1 for the single filtered row. Any other result aborts
            ' before the second write.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_ril_pren", ChiaveVersamento, "CHIAVEVERSAMENTO",
                               New StringCollection From {"CHIAVE = " & ChiavePrenotazione}) <> 1 Then
                Throw New Exception("er_ImpostaPrenotazioneUtilizzata_" & ChiavePrenotazione)
            End If

            ' Passing -1 skips the second write. A value of 0 is still written, because only
            ' values above -1 take this path.
            If ChiavePrelievoOrigine > -1 Then

                ' ATTENZIONE! solo per le prenotazioni di recuperi
                If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_ril_pren", ChiavePrelievoOrigine, "CHIAVEPRELIEVOORIGINE",
                                   New StringCollection From {"CHIAVE = " & ChiavePrenotazione}) <> 1 Then
                    Throw New Exception("er_ImpostaPrenotazioneUtilizzata_" & ChiavePrenotazione)
                End If

            End If

            ImpostaPrenotazioneUtilizzata = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete that owns its connection and transaction. It returns True only after a
    ''' committed deletion of exactly one row.
    ''' </summary>
    Public Function EliminaPrenotazioneRilevazione(ChiavePrenotazione As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaPrenotazioneRilevazione(DBData, DBDataTran, ChiavePrenotazione) Then
                Throw New Exception("er_EliminaPrenotazioneRilevazione")
            End If

            DBDataTran.Commit()

            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function EliminaPrenotazioneRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                   ChiavePrenotazione As Integer) As Boolean
        Try
            Dim Filtri As New StringCollection

            Filtri.Add("CHIAVE=" & ChiavePrenotazione)

            ' The filter selects the row by key, and any count other than 1 from
            ' Utility.DeleteRecord is treated as failure. That includes 0 when the key does not
            ' exist.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_ril_pren", Filtri, True) <> 1 Then Throw New Exception("er_EliminaPrenotazioneRilevazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one reservation on its own connection without a transaction. It returns Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaPrenotazioneRilevazione(Chiave As Integer) As PrenotazioneRilevazione

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Lista As PrenotazioneRilevazione = RecuperaPrenotazioneRilevazione(DBData, Chiave)

            DBData.Close()

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaPrenotazioneRilevazione(ByRef DBdata As OdbcConnection, Chiave As Integer) As PrenotazioneRilevazione
        Try

            ' Delegates with no transaction, so the read runs outside any open transaction on this
            ' connection.
            Return RecuperaPrenotazioneRilevazione(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the reservation with key Chiave for the current company. A key that is not found
    ''' still yields a default-constructed object; Nothing means an error occurred.
    ''' </summary>
    Public Function RecuperaPrenotazioneRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                    Chiave As Integer) As PrenotazioneRilevazione
        Try
            Dim RetVal As New PrenotazioneRilevazione
            ' Besides the key, rows are restricted on the DITTA column by the condition that
            ' Utility.SQL_DittaStato builds.
            Dim Query As String = "SELECT * FROM dt_ordprz_ril_pren WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CHIAVE = " & Chiave
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query, Nothing)

            ' Only the first row is mapped. CHIAVE is expected to identify a single reservation.
            If Righe.MoveNext Then
                RetVal = RiempiStrutturaPrenotazioneRilevazione(Righe)
            End If

            ' The enumerator is disposed once the row has been read. If an exception is thrown
            ' before this point, it is not disposed.
            Righe.Dispose()

            Return RetVal

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the reservations of one rilevazione filtered by type and distinta, using its own
    ''' connection without a transaction. It returns Nothing on error.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazione(ChiaveRilevazione As Integer,
                                                    Tipo As TipoPrenotazione,
                                                    ChiaveDistinta As Integer) As List(Of PrenotazioneRilevazione)

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Lista As List(Of PrenotazioneRilevazione) = RecuperaPrenotazioniRilevazione(DBData, ChiaveRilevazione, Tipo, ChiaveDistinta)

            DBData.Close()

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaPrenotazioniRilevazione(ByRef DBdata As OdbcConnection, ChiaveRilevazione As Integer,
                                                    Tipo As TipoPrenotazione, ChiaveDistinta As Integer) As List(Of PrenotazioneRilevazione)
        Try
            ' Delegates with a Nothing transaction, following the same chaining as the
            ' single-record read.
            Return RecuperaPrenotazioniRilevazione(DBdata, Nothing, ChiaveRilevazione, Tipo, ChiaveDistinta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
