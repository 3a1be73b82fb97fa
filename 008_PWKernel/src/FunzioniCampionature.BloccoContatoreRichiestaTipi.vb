' Adds three groups of operations to FunzioniCampionature, plus the enums and structures that
' describe requests, opportunities and their details. The first group reads technical
' specification rows and model detail labels for one section. The second locks and unlocks request
' records in dt_camp_rich to decide whether a request card opens in view or edit mode. The third
' reserves, confirms or releases request numbers from the CMPRIC counter in pw_contatori. Most
' public operations come in pairs: a wrapper that opens a connection on Login.DBAziendaString,
' begins a transaction and commits or rolls back, and an overload that joins a caller's connection
' and transaction. Both halves log errors and return Nothing, False or view mode instead of
' throwing.
Imports TelnoVan.TelnoVan
Imports System.Globalization
Imports System.Math
Imports System.Net.Mail
Imports System.Net.Mime


Partial Public Class FunzioniCampionature


    'OVERLOAD FUNNZIONE------------------------------------------------------------
    Public Function RecuperaSpecificheTecniche_DaChiaveRichiesta_Sezione(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRichiesta As Integer, Sezione As FunzioniCampionature.Sezione) As ArrayList

        Try
            ' Passes Nothing as the transaction, so the query runs on the caller's connection
            ' outside any transaction. The inner overload already logs and returns Nothing, so
            ' this catch only sees failures of the call itself.
            Return RecuperaSpecificheTecniche_DaChiaveRichiesta_Sezione(DBdata, Nothing, ChiaveRichiesta, Sezione)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function
    Public Function RecuperaSpecificheTecniche_DaChiaveRichiesta_Sezione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer, Sezione As FunzioniCampionature.Sezione) As ArrayList

        Try
            ' The enum is concatenated through VB's string conversion, which yields its number, so
            ' Specifiche_meccaniche becomes sezione=1. With the section fixed, the ORDER BY
            ' effectively sorts by model and then by Ordine.
            Dim strSql As String = "SELECT * FROM dt_camp_stec WHERE CHIAVERICHIESTA=" & ChiaveRichiesta & " and sezione=" & Sezione & "  ORDER BY CHIAVEMODELLO,SEZIONE,ORDINE"
            Dim Ris As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSql, Nothing)

            ' A missing enumerator is treated as a failure and carries the SQL in its message.
            ' Callers therefore get Nothing on error but an empty list when there are no rows, and
            ' must check for both.
            If IsNothing(Ris) Then Throw New Exception("er_GetIEnumerator_" & strSql)
            Dim Risultati As New ArrayList

            Do While Ris.MoveNext

                ' The enumerator is handed over while positioned on the current row, and one
                ' element is added per row in query order.
                Risultati.Add(RiempiStrutturaSpecificaTecnica(Ris))

            Loop

            Return Risultati

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function

    'overload procedura-----
    Public Function RecuperaOggettoChiaveDettaglio(ChiaveModello As Integer, Sezione As Integer) As SortedList

        ' Opens its own connection without a transaction. This suits read-only callers that have
        ' no connection of their own.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As SortedList
            ' CType does not check the range, so an Integer such as 7 reaches the query unchanged
            ' and simply matches no rows.
            Risultato = RecuperaOggettoChiaveDettaglio(DBdata, Nothing, ChiaveModello, CType(Sezione, FunzioniCampionature.Sezione))
            DBdata.Close()

            Return Risultato
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            ' Close is also called inside the Try, so this check only matters when an exception
            ' left the connection open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function

    Public Function RecuperaOggettoChiaveDettaglio(ByRef DBdata As Odbc.OdbcConnection, ChiaveModello As Integer, Sezione As FunzioniCampionature.Sezione) As SortedList

        Try
            ' Same pattern as the other non-transactional overloads: it delegates with a Nothing
            ' transaction.
            Return RecuperaOggettoChiaveDettaglio(DBdata, Nothing, ChiaveModello, Sezione)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function
    Public Function RecuperaOggettoChiaveDettaglio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveModello As Integer, Sezione As FunzioniCampionature.Sezione) As SortedList


        Try
            ' SortedList orders entries by CHIAVE. A repeated CHIAVE makes Add throw, which is
            ' caught below and turns the whole result into Nothing.
            Dim Risultati As New SortedList
            Dim strSql As String = "SELECT CHIAVE,OGGETTO FROM an_camp_mod_det WHERE CHIAVEMODELLO=" & ChiaveModello & " AND SEZIONE=" & Sezione & "   ORDER BY CHIAVE "
            Dim Ris As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSql, Nothing)

            If IsNothing(Ris) Then Throw New Exception("er_GetIEnumerator_" & strSql)

            Do While Ris.MoveNext

                ' The value is the raw column object, so a NULL OGGETTO is stored as DBNull.Value
                ' rather than as a string.
                Risultati.Add(Ris.Current("CHIAVE"), Ris.Current("OGGETTO"))

            Loop

            Return Risultati

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function


#Region "Blocchi"
    ''' <summary>
    ''' Runs the lock in its own short transaction and commits only when the inner overload reports
    ''' success.
    ''' </summary>
    Public Function BloccaRecordRichiesta(ChiaveRichiesta As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not BloccaRecordRichiesta(DBdata, DBdataTran, ChiaveRichiesta) Then Throw New Exception("er_BloccaRecordRichiesta")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' If Open or BeginTransaction failed, the transaction is still Nothing and there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function


    ''' <summary>
    ''' Locks the request row identified by CHIAVE. If the row is already locked, by any session, it
    ''' returns True without taking a lock. Callers that need ownership must compare
    ''' RecordLock.UserCode, as ImpostaModalitaSchedaRichiesta does.
    ''' </summary>
    Public Function BloccaRecordRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRichiesta As Integer) As Boolean

        Try

            Dim Key As New System.Collections.Specialized.StringCollection
            Key.Add("CHIAVE=" & ChiaveRichiesta)

            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, Key, "dt_camp_rich", True).isLock Then
                ' The session ID and program name passed here are the same values the unlock
                ' methods filter on in USERINUSE and PRGINUSE.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_camp_rich", Key, True, Login.SessionID, "GestioneCampionature", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try


    End Function
    'True false
    Public Function SbloccaRecordRichiesta(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean

        ' Transactional wrapper for the release below. Every lock matched by the filter is freed
        ' or none is, because all are freed in one commit.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SbloccaRecordRichiesta(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordRichiesta")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function


    ''' <summary>
    ''' The default "SessionID" is a sentinel meaning the current Login.SessionID, so the literal
    ''' string "SessionID" cannot be used as a real session ID. SbloccaInteroLogin uses LIKE
    ''' 'IDLogin%' to free the locks of every session whose USERINUSE starts with the login ID.
    ''' False frees only one session's locks.
    ''' </summary>
    Public Function SbloccaRecordRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean

        Try

            Dim KeyFree As New System.Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                KeyFree.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    KeyFree.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    KeyFree.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' Restricting to PRGINUSE keeps locks placed on dt_camp_rich by other programs
            ' untouched.
            KeyFree.Add("PRGINUSE='GestioneCampionature'")

            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_camp_rich", KeyFree, False, "SessionID", "GestioneCampionature", True) Then Throw New Exception("er_DBRecordLock")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Frees only one request's lock, and only when this session holds it under
    ''' GestioneCampionature. The DBRecordLock result is returned as is, so a failed release yields
    ''' False without an exception.
    ''' </summary>
    Private Function SbloccaRecordRichiesta_Chiave(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRichiesta As Integer) As Boolean

        Try

            Dim KeyFree As New System.Collections.Specialized.StringCollection
            KeyFree.Add("CHIAVE=" & ChiaveRichiesta)
            KeyFree.Add("USERINUSE='" & Login.SessionID & "'")
            KeyFree.Add("PRGINUSE='GestioneCampionature'")

            Return Utility.DBRecordLock(DBdata, DBdataTran, "dt_camp_rich", KeyFree, False, "SessionID", "GestioneCampionature", True)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Any error rolls back and reports view mode, so a failure never hands the caller an edit mode
    ''' it did not obtain.
    ''' </summary>
    Public Function ImpostaModalitaSchedaRichiesta(ChiaveRichiesta As Integer, ByRef RecordLock As RecordLock, Optional ModalitaDaImpostare As String = "") As ModalitaScheda

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Risultato As ModalitaScheda
            Risultato = ImpostaModalitaSchedaRichiesta(DBdata, DBdataTran, ChiaveRichiesta, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()

            Return Risultato

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return ModalitaScheda.Visualizza

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function
    ''' <summary>
    ''' The RecordLock returned ByRef shows the lock state read at the start, before any lock or
    ''' release done in this call. Mode names are compared case-insensitively. For example, an empty
    ''' ModalitaDaImpostare keeps an owned lock in Modifica and leaves a free record in Visualizza.
    ''' </summary>
    Public Function ImpostaModalitaSchedaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRichiesta As Integer, ByRef RecordLock As RecordLock, Optional ModalitaDaImpostare As String = "") As ModalitaScheda

        Try

            ' The lock is looked up only by CHIAVE, so locks held by any session or program count
            ' here.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, New System.Collections.Specialized.StringCollection From {"CHIAVE=" & ChiaveRichiesta}, "dt_camp_rich", True)

            If RecordLock.isLock Then

                ' A lock held by another session always yields view mode, whatever mode was
                ' requested.
                If RecordLock.UserCode <> Login.SessionID Then Return ModalitaScheda.Visualizza

                ' Returning to view mode on an owned lock frees only this request's dt_camp_rich
                ' lock held by this session under GestioneCampionature. If the release fails the
                ' card stays in edit mode.
                If ModalitaDaImpostare.ToLower = "visualizza" AndAlso SbloccaRecordRichiesta_Chiave(DBdata, DBdataTran, ChiaveRichiesta) Then
                    Return ModalitaScheda.Visualizza
                Else
                    Return ModalitaScheda.Modifica
                End If

            Else

                ' AndAlso means a lock is attempted only when "modifica" is requested. A failed
                ' lock falls back to view mode.
                If ModalitaDaImpostare.ToLower = "modifica" AndAlso BloccaRecordRichiesta(DBdata, DBdataTran, ChiaveRichiesta) Then
                    Return ModalitaScheda.Modifica
                Else
                    Return ModalitaScheda.Visualizza
                End If

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ModalitaScheda.Visualizza

        End Try


    End Function
#End Region


#Region "SettaPrenNum"
    ''' <summary>
    ''' Returns the formatted number, or Nothing on any failure. The reservation is committed here,
    ''' while confirming or discarding it is a later, separate call to
    ''' SettaContatoreNumeroRichiesta.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroRichieste(AnnoContatore As Integer) As String

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ProssimoContatore As String
            ProssimoContatore = RecuperaProssimoContatoreNumeroRichieste(DBdata, DBdataTran, AnnoContatore)
            If ProssimoContatore Is Nothing Then Throw New Exception("er_RecuperaProssimoContatoreNumeroRichieste")

            DBdataTran.Commit()
            DBdata.Close()

            Return ProssimoContatore

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return Nothing

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    Public Function RecuperaProssimoContatoreNumeroRichieste(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, AnnoContatore As Integer) As String

        Try

            ' The counter is keyed by code CMPRIC, company and year. The result goes through
            ' ToString and CInt, so a non-numeric value throws and ends as Nothing.
            Dim Numero As Integer = CInt(Utility.GetNextNumber(DBdata, DBdataTran, "CMPRIC", Login.Azienda, True, True, AnnoContatore, "", "Contatore numero richieste campionature").ToString)

            ' Zero or a negative number is treated as a failed reservation.
            If Numero <= 0 Then Throw New Exception("er_GetNextNumber")

            ' Drops the first two digits of the year and pads the counter to four digits. For year
            ' 2024 and counter 37 this gives "24" & "0037" = "240037". A counter of 12345 gives
            ' "2412345", because PadLeft never truncates.
            Dim ProssimoContatore As String = AnnoContatore.ToString.Remove(0, 2) & Numero.ToString.PadLeft(4, "0"c)

            Return ProssimoContatore

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Confirming or discarding a number runs in one transaction here, so a thrown error rolls back
    ''' the counter update.
    ''' </summary>
    Public Function SettaContatoreNumeroRichiesta(NumeroRichiesta As String, Confermato As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing


        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not SettaContatoreNumeroRichiesta(DBdata, DBdataTran, NumeroRichiesta, Confermato) Then Throw New Exception("er_SettaContatoreNumeroRichiesta")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function

    ''' <summary>
    ''' Decodes numbers in the format built above: the first two characters are the year within the
    ''' current century and the rest is the counter. "240037" in a year of the 2000s gives
    ''' NumeroRich 37 and AnnoContatore (2024\100)*100+24 = 2024. A non-numeric string makes Parse
    ''' throw, and the method returns False.
    ''' </summary>
    Public Function SettaContatoreNumeroRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NumeroRichiesta As String, Confermato As Boolean) As Boolean

        Try

            ' A blank or Nothing number skips decoding and releases this session's CMPRIC counter
            ' locks instead.
            If If(NumeroRichiesta, "").Trim <> "" Then

                Dim NumeroRich As Integer = Integer.Parse(NumeroRichiesta.Remove(0, 2))
                Dim AnnoContatore As Integer = (DateTime.Today.Year \ 100) * 100 + Integer.Parse(NumeroRichiesta.Substring(0, 2))

                If Confermato Then

                    ' DITTA is bound as a parameter. ODBC binds "?" placeholders by position, so
                    ' the name given to AddWithValue does not matter.
                    Dim strSql As String = "SELECT NUMERO FROM pw_contatori WHERE DITTA=? AND CODICE='CMPRIC' AND ANNO=" & AnnoContatore
                    Dim Risultato As String
                    Dim Cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
                    Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

                    ' When no counter row exists, ExecuteScalar returns Nothing, and concatenating
                    ' with "" turns that into an empty string.
                    Risultato = Cmd.ExecuteScalar & ""

                    ' The number is written back only when it is the next in sequence or no
                    ' counter is stored yet. For example, stored 36 with number 37 sets 37, while
                    ' stored 38 leaves the counter alone. OrElse keeps Parse from running on an
                    ' empty string.
                    If If(Risultato, "").Trim = "" OrElse Integer.Parse(Risultato) + 1 = NumeroRich Then

                        If Not Utility.SetNextNumber(DBdata, DBdataTran, "CMPRIC", NumeroRich, Login.Azienda, AnnoContatore, "") Then Throw New Exception("er_SetNextNumber")

                    Else

                        ' When the number is out of sequence, nothing is written. The counter lock
                        ' is only released, and only if it is present.
                        Dim Key As New System.Collections.Specialized.StringCollection
                        Key.Add("CODICE='CMPRIC'")
                        Key.Add("ANNO=" & AnnoContatore)


                        If Utility.IsDBRecordLock(DBdata, DBdataTran, Key, "pw_contatori", True).isLock Then
                            If Not Utility.UnlockCounter(DBdata, DBdataTran, "CMPRIC", AnnoContatore, "", True) Then Throw New Exception("er_UnlockCounter")
                        End If


                    End If

                Else

                    ' An unconfirmed number is discarded: the stored counter is not changed, and
                    ' any lock on the CMPRIC row for that year is released.
                    Dim Key As New System.Collections.Specialized.StringCollection
                    Key.Add("CODICE='CMPRIC'")
                    Key.Add("ANNO=" & AnnoContatore)


                    If Utility.IsDBRecordLock(DBdata, DBdataTran, Key, "pw_contatori", True).isLock Then
                        If Not Utility.UnlockCounter(DBdata, DBdataTran, "CMPRIC", AnnoContatore, "", True) Then Throw New Exception("er_UnlockCounter")
                    End If

                End If

            Else
                ' This call opens its own connection and transaction, separate from the DBdataTran
                ' passed in. Its release is committed even if the caller's transaction later rolls
                ' back.
                If Not SbloccaContatoreNumeroRichiesta(False) Then Throw New Exception("er_SbloccaContatoreNumeroRichiesta")
            End If
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try


    End Function

    'True false
    Public Function SbloccaContatoreNumeroRichiesta(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean

        ' Transactional wrapper for the counter release below.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SbloccaContatoreNumeroRichiesta(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaContatoreNumeroRichiesta")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function

    ''' <summary>
    ''' Uses the same sentinel and LIKE logic as SbloccaRecordRichiesta, but on pw_contatori.
    ''' PRGINUSE 'GETNEXTNUMBER' and CODICE 'CMPRIC' limit the release to locks on this counter,
    ''' leaving other counters alone.
    ''' </summary>
    Public Function SbloccaContatoreNumeroRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean

        Try

            Dim KeyFree As New System.Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                KeyFree.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    KeyFree.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    KeyFree.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            KeyFree.Add("PRGINUSE='GETNEXTNUMBER'")
            KeyFree.Add("CODICE='CMPRIC'")

            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", KeyFree, False, "SessionID", "GETNEXTNUMBER", True) Then Throw New Exception("er_BloccaRecord")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try


    End Function

#End Region


#Region "Enumeratori"
    'enumeratori campionature
    Public Enum StatoRich
        ''' <summary>
        ''' The values are explicit, so their numbers stay fixed if members are reordered.
        ''' </summary>
        Nuova = 0           'Richiesta inserita
        Rilasciata = 1           'Visible xEdit
        InElaborazione = 2      'Lock visibile nel lavoro + protetto da cancellazione
        Revisionata = 3          'Lock come sopra + protetto da modifica
        Sospesa = 4    'Lock come sopra + protetto da modifica
        Evasa = 5           'Immodificabile
    End Enum

    Public Enum StatoEsito
        ''' <summary>
        ''' Nessuno has no explicit value, so VB gives it 0, before InAttesa = 1.
        ''' </summary>
        Nessuno       'Richiesta inserita
        InAttesa = 1          'Visible xEdit
        InTest = 2            'Lock visibile nel lavoro + protetto da cancellazione
        Approvata = 3           'Lock come sopra + protetto da modifica
        Rifiutata = 4     'Lock come sopra + protetto da modifica
    End Enum

    Public Enum StatoNopp
        Nuova = 0           'Richiesta inserita
        Rilasciata = 1           'Visible xEdit
        InElaborazione = 2      'Lock visibile nel lavoro + protetto da cancellazione
        Revisionata = 3          'Lock come sopra + protetto da modifica
        Accettata = 4    'Lock come sopra + protetto da modifica
        Rifiutata = 5           'Immodificabile
    End Enum

    Public Enum MacchinariClie
        Produzione = 0
        Sviluppo = 1
    End Enum

    Public Enum ComportamentoMercato
        Aggiuntivo = 0
        Sostitutivo = 1
    End Enum

    ''' <summary>
    ''' Type of a model field, carried by DettaglioModello.Tipo.
    ''' </summary>
    Public Enum TipoCampoModello
        Titolo = 0
        Testo = 1
        Numero = 2
        Ricerca = 3
        Selezione = 4
        Nota = 5
        Firma = 6
        Data = 7
        Sottotitolo = 8
        RigaVuota = 9
        DescLavoro = 10
    End Enum

    ''' <summary>
    ''' These numbers are what the queries above embed in their sezione= filters, so renumbering
    ''' them changes which rows are read.
    ''' </summary>
    Public Enum Sezione
        Specifiche_elettriche = 0
        Specifiche_meccaniche = 1
        Attrezzature = 2
        Programmazione_Lavoro = 3
    End Enum

    Public Enum TipoRigaComponente
        Classica = 0        'riferita a prodotto
        Libera = 1          'scrivo io
    End Enum

#End Region


#Region "Strutture"
    ''' <summary>
    ''' One model, identified by Chiave. Its detail rows in DettaglioModello point back to it
    ''' through ChiaveModello.
    ''' </summary>
    Structure Modello
        Dim Chiave As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim Revisione As Integer        'progressivo che indica la revisione del modello
    End Structure

    ''' <summary>
    ''' One field of a model. Sezione and Ordine match the columns used by the section queries above
    ''' to filter and sort.
    ''' </summary>
    Structure DettaglioModello
        Dim Chiave As Integer
        Dim ChiaveModello As Integer
        Dim Sezione As Sezione
        Dim Tipo As TipoCampoModello
        Dim Oggetto As String 'titolo, label o similari
        Dim DefValore As String 'valore iniziale già inserito
        Dim Ordine As Integer 'ordine di visualizzazione
    End Structure

    ''' <summary>
    ''' The two attachment structures match field for field, apart from the key of the owner they
    ''' hang from.
    ''' </summary>
    Structure AllegatoRichiesta
        Dim Chiave As Integer
        Dim ChiaveRichiesta As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure


    Structure AllegatoOpportunita
        Dim Chiave As Integer
        Dim Chiaveopportunita As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Dates in this structure are held as Integer fields, like the other date fields in this file.
    ''' </summary>
    Structure Richiesta
        Dim Chiave As Integer
        Dim Utente As String
        Dim Responsabile As String
        Dim UtenteCreazione As String
        Dim DataCreazione As Integer
        Dim NumRich As Integer
        Dim DataRich As Integer
        Dim StatoRich As StatoRich
        Dim Revisione As Integer
        Dim UnitaProd As String
        Dim Ufficio As String
        Dim Applicazione As String
        Dim Prodotto As String
        Dim DataIniPrev As Integer
        Dim DataFinPrev As Integer
        Dim DataIniEff As Integer
        Dim DataFinEff As Integer
        Dim Esito As StatoEsito
        Dim DataEsito As Integer
        Dim DataEvasione As Integer
        Dim ClienteRich As String
        Dim ClienteFin As String
        Dim ContattiRich As Integer
        Dim ContattiFin As Integer
        Dim ConsegnaPrevista As String
        Dim NoteCliente As String
        Dim TipoProdotto As String
        Dim RifProdotto As String
        Dim RifOpportunita As String
        Dim NoteProdotto As String
        Dim QtaPrevPrimoOrd As Decimal
        Dim QtaPrevAnnua As Decimal
        Dim CadConsegne As String
        Dim PrezzoTarget As Decimal
        Dim AttConcorrenza As String
        Dim MacchinariClie As MacchinariClie
        Dim ComportamentoMercato As ComportamentoMercato
        Dim NoteMercato As String
        Dim DescProdTec As String
        Dim DescProgetto As String
        Dim CostoTotale As Decimal
        Dim Pmv As Decimal
        Dim Roi As Decimal
        Dim Fattibilita As Boolean
        Dim MotivoFatt As String

        Dim ConsegnaPrevistaTec As String
        Dim DataFinale As Integer
        Dim DirTecnico As String
        Dim NPezzi As Integer
        Dim Resa As String
        Dim PrezzoCamp As Decimal
        Dim NotaCamp As String
        'offerta
        Dim ChiaveOfferta As Integer
        Dim NumOfferta As String
        Dim DataOfferta As Integer
        Dim NotaOfferta As String
        'report
        Dim NotaRepCamp As String
        Dim DataRepCamp As Integer
        Dim FirmaRepCamp As String
        'Laboratorio
        Dim NotaLab As String
        Dim DataLab As Integer
        Dim FirmaLab As String
    End Structure

    Structure Opportunita
        Dim Chiave As Integer
        Dim Utente As String
        Dim Responsabile As String
        Dim UtenteCreazione As String
        Dim DataCreazione As Integer
        Dim NumOpp As Integer
        Dim DataOpp As Integer
        Dim StatoNOpp As StatoNopp
        Dim Revisione As Integer
        Dim UnitaProd As String
        Dim Ufficio As String
        Dim Applicazione As String
        Dim Prodotto As String
        Dim ClienteRich As String
        Dim ClienteFin As String
        Dim ContattiRich As Integer
        Dim ContattiFin As Integer
        Dim ConsegnaPrevista As String
        Dim NoteCliente As String
        Dim TipoProdotto As String
        Dim RifProdEsist As String
        Dim NoteProdotto As String
        Dim QtaPrevPrimoOrd As Decimal
        Dim QtaPrevAnnua As Decimal
        Dim CadConsegne As String
        Dim PrezzoTarget As Decimal
        Dim AttConcorrenza As String
        Dim MacchinariClie As MacchinariClie
        Dim ComportamentoMercato As ComportamentoMercato
        Dim NoteMercato As String
        Dim DescProdTec As String
        Dim DescProgetto As String
        Dim CostoTotale As Decimal
        Dim Pmv As Decimal
        Dim Roi As Decimal
        Dim Fattibilita As Boolean
        Dim MotivoFatt As String
        Dim DataFinale As Integer
        Dim ControlloGestione As String
        Dim DirIndust As String
        Dim DirTecnico As String
    End Structure

    ''' <summary>
    ''' One expense line. ValoreValuta, Valuta and Cambio sit beside ValoreEuro; no conversion
    ''' between them happens here.
    ''' </summary>
    Structure SpesaRichiesta
        Dim Chiave As Integer
        Dim ChiaveRichiesta As Integer
        Dim CodiceSpesa As String
        Dim Data As Integer
        Dim ValoreValuta As Decimal
        Dim Valuta As String
        Dim Cambio As Decimal
        Dim ValoreEuro As Decimal
    End Structure

    ''' <summary>
    ''' Same layout as SpesaRichiesta, owned by an opportunity instead of a request.
    ''' </summary>
    Structure SpesaOpportunita
        Dim Chiave As Integer
        Dim ChiaveOpportunita As Integer
        Dim CodiceSpesa As String
        Dim Data As Integer
        Dim ValoreValuta As Decimal
        Dim Valuta As String
        Dim Cambio As Decimal
        Dim ValoreEuro As Decimal
    End Structure

    ''' <summary>
    ''' Tipo selects between a catalogue row (CodProdotto) and a free-text row (DescProd), as the
    ''' TipoRigaComponente comments describe.
    ''' </summary>
    Structure ComponenteRichiesta
        Dim Chiave As Integer
        Dim ChiaveRichiesta As Integer
        Dim Tipo As TipoRigaComponente
        Dim CodProdotto As String  'prodotto da catalogo
        Dim DescProd As String
        Dim Quantita As Integer
        Dim Um As String
        Dim Nota As String
    End Structure

    ''' <summary>
    ''' Its Chiave, Sezione and Ordine sit beside the dt_camp_stec columns CHIAVERICHIESTA,
    ''' CHIAVEMODELLO, SEZIONE and ORDINE, which the specification query above filters and sorts on.
    ''' </summary>
    Structure SpecificaTecnica
        Dim Chiave As Integer
        Dim ChiaveRichiesta As Integer
        Dim ChiaveModello As Integer
        Dim DetRefModello As Integer 'chiave del record del modello dal quale deriva
        Dim Sezione As Sezione
        Dim Ordine As Integer
        Dim Valore As String
        Dim ValoreAlternativo As String
        Dim Data As Integer

    End Structure

#End Region


End Class
