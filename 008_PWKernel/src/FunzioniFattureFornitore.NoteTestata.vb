' Reads and writes the notes attached to a supplier invoice header, kept in table
' dt_fatfor_head_note, by building filters, field lists and value sets and passing them to
' FunzioniCommenti, which does the database work. Each public overload without a connection opens
' its own from Login.DBAziendaString, starts a transaction when it writes, calls the overload that
' takes a connection and transaction, and then commits or rolls back. Every method catches its
' exceptions, logs them with Utility.LogRecord and the current user, and returns Nothing or False
' instead of throwing, so callers must check the result.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

#Region "Contenuto Private"

#End Region

#Region "Note Fatture  e Note Riga Dettato"


    ''' <summary>
    ''' Recupero tutte le note della testata della fattura fornitore
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura fornitore</param>
    Public Function RecuperaNoteTestataFatturaFornitore(ByRef DBdata As OdbcConnection, _
    ByVal ChiaveFattura As Integer, _
    Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, _
    Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList

        ' Works on the caller's connection without a transaction, passing Nothing for it; this
        ' overload neither opens nor closes DBdata.
        Try

            'Lista delle note
            Dim ListaNote As ArrayList

            'Recupero i dati
            ListaNote = RecuperaNoteTestataFatturaFornitore(DBdata, Nothing, ChiaveFattura, ModalitaRestituzione, NoteDaRecuperare)

            Return ListaNote

        Catch ex As Exception

            ' Nothing marks failure, so a caller needs to check for it before reading the list.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupero tutte le note della testata della fattura fornitore
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura fornitore</param>
    Public Function RecuperaNoteTestataFatturaFornitore(ByRef DBdata As OdbcConnection, _
    ByRef DBdataTran As OdbcTransaction, _
    ByVal ChiaveFattura As Integer, _
    Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, _
    Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList

        ' Builds the conditions and column list for PrelevaNote, which runs the read on the given
        ' connection and transaction, so notes written but not yet committed in that transaction
        ' can be included.
        Try

            'Oggetto commenti 
            Dim Commenti As New FunzioniCommenti(Login)

            'Lista delle note
            Dim ListaNote As ArrayList

            ' Each filter entry is one condition text; for invoice 42 the first entry becomes
            ' "CHIAVEFATTURA=42".
            Dim Filtro As New Specialized.StringCollection

            'Filtra per chiave Fattura
            Filtro.Add("CHIAVEFATTURA=" & ChiaveFattura)

            ' Tutte, the default, adds no condition on the note type, so every note of the invoice
            ' is returned; Normali excludes the commercial type and Commerciali keeps only it. Any
            ' other value adds no condition. The enum is concatenated as its numeric value.
            Select Case NoteDaRecuperare

                Case FunzioniCommenti.NoteDaRecuperare.Normali

                    Filtro.Add("TIPONOTA<>" & FunzioniCommenti.TipoNota.CommercialeFatturaFornitore)

                Case FunzioniCommenti.NoteDaRecuperare.Commerciali

                    Filtro.Add("TIPONOTA=" & FunzioniCommenti.TipoNota.CommercialeFatturaFornitore)

            End Select

            ' These eight columns are the same ones requested by the single-note read below; a new
            ' column should be added to both lists.
            Dim Campi As New Specialized.StringCollection

            'Campi da recuperare
            Campi.Add("CHIAVEFATTURA")
            Campi.Add("POSIZIONE")
            Campi.Add("RIPORTASUFATTURA")
            Campi.Add("TIPONOTA")
            Campi.Add("ARGOMENTONOTA")
            Campi.Add("DATACREAZIONE")
            Campi.Add("UTENTECREAZIONE")
            Campi.Add("DATASCADENZA")

            'Recupero i dati
            ListaNote = Commenti.PrelevaNote(DBdata, DBdataTran, "dt_fatfor_head_note", ModalitaRestituzione, Filtro, Campi, True, "", "")

            Return ListaNote

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Read-only wrapper, so no transaction is started. The Finally closes the connection whenever
    ''' State is nonzero, meaning anything but Closed, so it is released even when an exception
    ''' skips the Close inside Try.
    ''' </summary>
    Public Function RecuperaNotaTestataFatturaFornitore(ByVal ChiaveNota As Integer, _
    Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        'Connessione
        Dim Conn As New OdbcConnection

        Try

            'Apro la connessione
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            'Estraggo i dati
            Dim Ris As FunzioniCommenti.Nota = RecuperaNotaTestataFatturaFornitore(Conn, ChiaveNota, ModalitaRestituzione)

            'Chiudo la connessione
            Conn.Close()

            'Restituisco il commento
            Return Ris

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            'Se necessario chiudo la connessione
            If Conn.State Then Conn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Looks up one note by its own key CHIAVE rather than by invoice, and runs without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaNotaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, _
    ByVal ChiaveNota As Integer, _
    Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try

            'Oggetto commenti 
            Dim Note As New FunzioniCommenti(Login)

            'Nota da restituire
            Dim Nota As FunzioniCommenti.Nota

            ' For note key 7 the condition becomes "CHIAVE=7".
            Dim Filtro As New Specialized.StringCollection

            'Filtra per chiave
            Filtro.Add("CHIAVE=" & ChiaveNota)

            Dim Campi As New Specialized.StringCollection

            'Campi da recuperare
            Campi.Add("CHIAVEFATTURA")
            Campi.Add("POSIZIONE")
            Campi.Add("RIPORTASUFATTURA")
            Campi.Add("TIPONOTA")
            Campi.Add("ARGOMENTONOTA")
            Campi.Add("DATACREAZIONE")
            Campi.Add("UTENTECREAZIONE")
            Campi.Add("DATASCADENZA")


            'Recupero i dati
            Nota = Note.PrelevaNota(DBdata, "dt_fatfor_head_note", ModalitaRestituzione, Filtro, Campi, True, Nothing)

            Return Nota

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' The inner overload returns False on failure instead of throwing, so the False is turned into
    ''' an exception here to reach the Catch, which rolls back. Commit runs only after a successful
    ''' insert.
    ''' </summary>
    Public Function InserisciNotaTestataFatturaFornitore(ByVal ChiaveTestata As Integer, _
    ByVal Nota As String, _
    ByVal Posizione As String, _
    ByVal RiportaNotaSuFattura As Boolean, _
    ByVal ArgomentoNota As String, _
    ByVal DataScadenza As Integer, _
    ByVal TipoNota As FunzioniCommenti.TipoNota) As Boolean

        'Connessione
        Dim Conn As New OdbcConnection

        'Transazione
        Dim Tran As OdbcTransaction = Nothing

        ' Tran starts as Nothing so the Catch can tell whether a transaction was ever begun before
        ' calling Rollback.
        Try

            'Apro la connessione
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            'Spengo l'autocommit
            Tran = Conn.BeginTransaction()

            'Inserisco la nota
            If Not InserisciNotaTestataFatturaFornitore(Conn, Tran, ChiaveTestata, Nota, Posizione, RiportaNotaSuFattura, ArgomentoNota, DataScadenza, TipoNota) Then Throw New Exception("er_InserisciNotaTestataFatturaFornitore")

            'Confermo
            Tran.Commit()

            'Chiudo la connessione
            Conn.Close()

            Return True

        Catch ex As Exception

            'Ripristino il database
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Se necessario chiudo la connessione
            If Conn.State Then Conn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Callers that share their own transaction stay in charge of commit and rollback; this method
    ''' only adds the row and reports success.
    ''' </summary>
    Public Function InserisciNotaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, _
    ByRef DBdataTran As OdbcTransaction, _
    ByVal ChiaveTestata As Integer, _
    ByVal Nota As String, _
    ByVal Posizione As String, _
    ByVal RiportaNotaSuFattura As Boolean, _
    ByVal ArgomentoNota As String, _
    ByVal DataScadenza As Integer, _
    ByVal TipoNota As FunzioniCommenti.TipoNota) As Boolean

        Try

            'Oggetto commenti
            Dim Note As New FunzioniCommenti(Login)
            ' Column names map to values. The boolean is stored as lowercase text ("true" or
            ' "false"). TipoNota goes through CStr, which gives the enum's number, and is then
            ' parsed back to Integer. The creating user comes from Login.Utente. A non-positive
            ' result from InserisciNuovoCommento counts as failure.
            Dim Campi As New Hashtable

            'Chiave fattura
            Campi.Add("CHIAVEFATTURA", ChiaveTestata)

            'Posizione
            Campi.Add("POSIZIONE", Posizione)

            'Riporta su fattura
            Campi.Add("RIPORTASUFATTURA", RiportaNotaSuFattura.ToString.ToLower)

            'Tipo nota
            Campi.Add("TIPONOTA", Integer.Parse(CStr(TipoNota)))

            'Argomento
            Campi.Add("ARGOMENTONOTA", ArgomentoNota)

            'Popolo gli altri campi
            Campi.Add("UTENTECREAZIONE", Login.Utente)
            ' DataScadenza is stored as the integer received, with no conversion or check.
            Campi.Add("DATASCADENZA", DataScadenza)
            ' The creation time is formatted with the invariant culture, so the separators do not
            ' depend on the machine's regional settings; HH gives a 24-hour clock.
            Campi.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

            'Inserisco la nota
            If Note.InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatfor_head_note", Campi, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            'Ritorno
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same open, transaction, commit or rollback pattern as the insert wrapper; only the note key
    ''' identifies the row to change.
    ''' </summary>
    Public Function ModificaNotaTestataFatturaFornitore(ByVal ChiaveNota As Integer, _
    ByVal Nota As String, _
    ByVal Posizione As String, _
    ByVal RiportaNotaSuFattura As Boolean, _
    ByVal ArgomentoNota As String, _
    ByVal DataScadenza As Integer) As Boolean


        'Connessione
        Dim Conn As New OdbcConnection

        'Transazione
        Dim Tran As OdbcTransaction = Nothing

        Try

            'Apro la connessione
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            'Spengo l'autocommit
            Tran = Conn.BeginTransaction()

            'Modifico la nota
            If Not ModificaNotaTestataFatturaFornitore(Conn, Tran, ChiaveNota, Nota, Posizione, RiportaNotaSuFattura, ArgomentoNota, DataScadenza) Then Throw New Exception("er_ModificaNotaTestataFatturaFornitore")

            'Confermo
            Tran.Commit()

            'Chiudo la connessione
            Conn.Close()

            Return True

        Catch ex As Exception

            'Ripristino il database
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Se necessario chiudo la connessione
            If Conn.State Then Conn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Updates the note text together with position, report flag, topic and expiry; invoice key,
    ''' note type, creator and creation date are left as they were.
    ''' </summary>
    Private Function ModificaNotaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, _
    ByRef DBdataTran As OdbcTransaction, _
    ByVal ChiaveNota As Integer, _
    ByVal Nota As String, _
    ByVal Posizione As String, _
    ByVal RiportaNotaSuFattura As Boolean, _
    ByVal ArgomentoNota As String, _
    ByVal DataScadenza As Integer)


        Try

            'Oggetto commenti
            Dim Note As New FunzioniCommenti(Login)
            ' Unlike the insert, the values here are ready-made SET fragments. Text values are
            ' wrapped in single quotes with inner quotes doubled, so a position of l'ordine
            ' becomes POSIZIONE='l''ordine'. The boolean is quoted lowercase text and the expiry
            ' stays unquoted.
            Dim Campi As New Specialized.StringCollection

            'Posizione
            Campi.Add("POSIZIONE='" & Replace(Posizione, "'", "''") & "'")

            'Riporta su fattura
            Campi.Add("RIPORTASUFATTURA='" & RiportaNotaSuFattura.ToString.ToLower & "'")

            'Argomento
            Campi.Add("ARGOMENTONOTA='" & Replace(ArgomentoNota, "'", "''") & "'")

            'Data scadenza
            Campi.Add("DATASCADENZA=" & DataScadenza)

            'Modifico la nota
            If Not Note.ModificaCommento(DBdata, DBdataTran, "dt_fatfor_head_note", ChiaveNota, Nota, Campi, False, True) Then Throw New Exception("er_ModificaCommento")

            'Ritorno
            Return True

        Catch ex As Exception

            ' Returns False so that the public wrapper throws and rolls back the transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same transaction pattern as insert and modify: the row is removed only if the inner delete
    ''' reports success and the commit completes.
    ''' </summary>
    Public Function EliminaNotaTestataFatturaFornitore(ByVal ChiaveNota As Integer) As Boolean

        'Connessione
        Dim Conn As New OdbcConnection

        'Transazione
        Dim Tran As OdbcTransaction = Nothing

        Try

            'Apro la connessione
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            'Spengo l'autocommit
            Tran = Conn.BeginTransaction()

            'Elimino la nota
            If Not EliminaNotaTestataFatturaFornitore(Conn, Tran, ChiaveNota) Then Throw New Exception("er_EliminaNotaTestataFatturaFornitore")

            'Confermo
            Tran.Commit()

            'Chiudo la connessione
            Conn.Close()

            Return True

        Catch ex As Exception

            'Ripristino il database
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Se necessario chiudo la connessione
            If Conn.State Then Conn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Deletes through EliminaCommento using a filter on the note key; a False from it is turned
    ''' into an exception so the method logs the error and returns False.
    ''' </summary>
    Private Function EliminaNotaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, _
    ByRef DBdataTran As OdbcTransaction, _
    ByVal ChiaveNota As Integer)

        Try

            'Oggetto commenti
            Dim Note As New FunzioniCommenti(Login)
            Dim Filtro As New Specialized.StringCollection

            ' The key is wrapped in quotes here, so note 7 yields CHIAVE='7', while the read
            ' filter leaves it unquoted.
            Filtro.Add("CHIAVE='" & ChiaveNota & "'")

            'Elimino la nota
            If Not Note.EliminaCommento(DBdata, DBdataTran, "dt_fatfor_head_note", Filtro) Then Throw New Exception("er_eliminanota")

            'Ritorno
            Return True

        Catch ex As Exception

            ' Any failure, including the one thrown just above, is logged and reported as False to
            ' the wrapper, which then rolls back.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

End Class
