' Calendar data access over ODBC: deleting an event together with its notes, attachments and
' notifications, listing calendar types, reading, inserting, editing and deleting event notes, and
' reading event attachments. Most operations come as three overloads. One opens its own connection
' from Login.DBAziendaString, one takes an open connection, and one also takes a transaction and
' does the real work; the outer two delegate to it. The note write wrappers start their own
' transaction and commit only when the inner call returns True. Every level catches exceptions,
' logs them with Utility.LogRecord and returns False or Nothing, so callers must test return
' values. Note storage and edits go through FunzioniCommenti on table dt_calendar_even_note.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCalendario

  ''' <summary>
  ''' Removes an event and its dependants inside the caller's two transactions (company data and
  ''' archive). It never commits or rolls back itself. On failure it returns False and leaves the
  ''' deletes already made pending, so the caller must roll both transactions back.
  ''' </summary>
  Public Function EliminaEventoCalendario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, kEvento As Integer) As Boolean
    Try
      'Devo rimuovere tutti gli allegati e le note prima di eliminare l'evento
      'note
      For Each nota As FunzioniCommenti.Nota In recuperaListaNoteEvento(DBdata, DBdataTran, kEvento, FunzioniCommenti.ModalitaRestituzioneNota.Html)
        If EliminaNotaEvento(DBdata, DBdataTran, CType(nota.Chiave, Integer)) <> True Then Throw New Exception("er_EliminaNotaEvento_" & nota.Chiave)
      Next

      'Allegati
      For Each allegato As AllegatoEvento In RecuperaListaAllegatiEvento(DBdata, DBdataTran, kEvento)
        If EliminaAllegatoEvento(DBdata, DBdataTran, DBArchivio, DBArchivioTran, allegato) <> True Then Throw New Exception("er_EliminaAllegatoEvento_" & allegato.Chiave)
      Next

      Dim FiltriNotifica As New StringCollection
      FiltriNotifica.Add("PROGRAMMAORIGINE='GestioneCalendario' and KORIGINE='" & kEvento & "'")
      ' Any non-negative count is accepted, so an event with no notifications still passes; only a
      ' negative result from DeleteRecord is treated as an error.
      If Utility.DeleteRecord(DBdata, DBdataTran, "pw_notifiche", FiltriNotifica, True) < 0 Then Throw New Exception("ErrDeleteNotificaEventocalendario_" & kEvento)

      Dim Filtri As New StringCollection
      Filtri.Add("CHIAVE=" & kEvento)
      ' Exactly one event row must be deleted. A missing key (0 rows) or a duplicate key (2 rows)
      ' makes the whole deletion fail.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_calendar_even", Filtri, True) <> 1 Then Throw New Exception("er_EliminaEventoCalendario_" & kEvento)

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function



#Region "TipoCalendar"
  ''' <summary>
  ''' No return type is declared, so the result is an Object holding a tipoCalendar. A DBNull in any
  ''' of the five columns makes the assignment throw, and the function then returns Nothing.
  ''' </summary>
  Private Function riempiStrutturaTipoCalendar(ByVal dbRead As OdbcDataReader)
    Dim oTippoCalendar As New tipoCalendar
    Try
      oTippoCalendar.chiave = dbRead.Item("CHIAVE")
      oTippoCalendar.descrizione = dbRead.Item("DESCRIZIONE")
      oTippoCalendar.userOwner = dbRead.Item("USEROWNER")
      oTippoCalendar.color = dbRead.Item("COLOR")
      oTippoCalendar.Programma = dbRead.Item("PROGRAMMA")

      Return oTippoCalendar
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Standalone overload: opens its own connection without a transaction. The Finally block closes
  ''' the connection even when the inner call fails.
  ''' </summary>
  Public Function recuperaListaTipoCalendar(Programma As String) As SortedList
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OdbcTran As OdbcTransaction = Nothing
      Dim lista As SortedList = recuperaListaTipoCalendar(DBdata, OdbcTran, Programma)
      DBdata.Close()
      Return lista
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If (DBdata.State <> ConnectionState.Closed) Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Passes Nothing as the transaction, so the worker builds its command without one.
  ''' </summary>
  Public Function recuperaListaTipoCalendar(ByRef DBdata As OdbcConnection, Programma As String) As SortedList
    Try
      Return recuperaListaTipoCalendar(DBdata, Nothing, Programma)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns calendar types visible to the current company and user, keyed by CHIAVE. A DBNull
  ''' column or a duplicate key throws, and the method then returns Nothing instead of a partial
  ''' list.
  ''' </summary>
  Public Function recuperaListaTipoCalendar(ByRef DBdata As OdbcConnection, ByRef dbDataTran As OdbcTransaction, Programma As String) As SortedList
    Try
      Dim lista As New SortedList
      ' Rows with an empty or NULL DITTA are shared by all companies, and rows with an empty
      ' USEROWNER are shared by all users. The two '?' placeholders are positional in ODBC, so the
      ' AddWithValue calls below must stay in this order.
      Dim StrSql As String = "SELECT * FROM an_calendar_tipo WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND " & _
                             "(USEROWNER='' OR USEROWNER=?)"
      ' The PROGRAMMA filter is added only for a non-blank value. It is trimmed, passed through
      ' Utility.ValidateString and written into the SQL text rather than bound as a parameter.
      If (Programma Is Nothing OrElse Programma.Trim = "") = False Then
        StrSql &= " AND PROGRAMMA='" & Utility.ValidateString(Programma.Trim(), MatchType.SqlString) & "'"
      End If
      ' SortedList re-sorts entries by key ascending, so the returned order does not follow this
      ' DESC clause.
      StrSql &= " ORDER BY CHIAVE DESC"

      Dim cmdMyCommand As OdbcCommand = Nothing

      If dbDataTran Is Nothing Then
        cmdMyCommand = New OdbcCommand(StrSql, DBdata)
      Else
        cmdMyCommand = New OdbcCommand(StrSql, DBdata, dbDataTran)
      End If
      ' Appending "" turns a Nothing company or user into an empty string, so the parameter never
      ' carries a null value.
      cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
      cmdMyCommand.Parameters.AddWithValue("USEROWNER", Login.Utente & "")

      Dim odbRead As OdbcDataReader = cmdMyCommand.ExecuteReader()
      While odbRead.Read()
        lista.Add(odbRead.Item("CHIAVE"), riempiStrutturaTipoCalendar(odbRead))
      End While
      odbRead.Close()
      Return lista
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
#End Region


#Region "Note Eventi"
  Public Function RecuperaNotaEvento(ChiaveNota As Integer) As FunzioniCommenti.Nota
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OdbcTran As OdbcTransaction = Nothing
      Return RecuperaNotaEvento(DBdata, OdbcTran, ChiaveNota)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If (DBdata.State <> ConnectionState.Closed) Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RecuperaNotaEvento(ByRef DBdata As OdbcConnection, ChiaveNota As Integer) As FunzioniCommenti.Nota
    Try
      Return RecuperaNotaEvento(DBdata, Nothing, ChiaveNota)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Loads one note by primary key in TextBox mode. The ordering list only matters if PrelevaNota
  ''' meets more than one row for the key.
  ''' </summary>
  Public Function RecuperaNotaEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveNota As Integer) As FunzioniCommenti.Nota
    Try
      Dim oFunzioniCommenti As New FunzioniCommenti(Login)

      Dim Filtri As New StringCollection
      Filtri.Add("CHIAVE=" & ChiaveNota)

      Dim ordinamenti As New StringCollection
      ordinamenti.Add("ORDINE")
      ordinamenti.Add("DATAORA")
      ordinamenti.Add("UTENTE")
      Dim Nota As FunzioniCommenti.Nota = oFunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_calendar_even_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Filtri, ordinamenti, True, Nothing)

      Return Nota
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  Public Function recuperaListaNoteEvento(kEvento As Integer, ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OdbcTran As OdbcTransaction = Nothing
      Dim collNote As ArrayList = recuperaListaNoteEvento(DBdata, OdbcTran, kEvento, ModalitaRestituzione)
      DBdata.Close()
      Return collNote
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If (DBdata.State <> ConnectionState.Closed) Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function recuperaListaNoteEvento(ByRef DBdata As OdbcConnection, kEvento As Integer, ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Try
      Return recuperaListaNoteEvento(DBdata, Nothing, kEvento, ModalitaRestituzione)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Loads every note of an event ordered by DATAORA then UTENTE, in the representation chosen by
  ''' the caller. It serves both display and EliminaEventoCalendario.
  ''' </summary>
  Public Function recuperaListaNoteEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, kEvento As Integer, ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Try
      Dim collectionNote As New ArrayList
      Dim oFunzioniCommenti As New FunzioniCommenti(Login)

      Dim Filtri As New StringCollection
      Filtri.Add("CHIAVEEVENTO=" & kEvento)
      Dim ordinamenti As New StringCollection
      ordinamenti.Add("DATAORA")
      ordinamenti.Add("UTENTE")
      ' Picks the PrelevaNote overload with no transaction argument when none was supplied, and
      ' otherwise runs inside the caller's transaction.
      If DBdataTran Is Nothing Then
        collectionNote = oFunzioniCommenti.PrelevaNote(DBdata, "dt_calendar_even_note", ModalitaRestituzione, Filtri, ordinamenti, True, "", "")
      Else
        collectionNote = oFunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_calendar_even_note", ModalitaRestituzione, Filtri, ordinamenti, True, "", "")
      End If
      Return collectionNote
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Self-contained insert: opens a connection, starts a transaction and commits only if the worker
  ''' returns True. Any failure rolls back, so no partial note remains.
  ''' </summary>
  Public Function InsertNotaEvento(kEvento As Integer, Nota As String) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If (InsertNotaEvento(DBdata, DBdataTran, kEvento, Nota) <> True) Then Throw New Exception("er_InsertNotaEvento")

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is nothing
      ' to roll back.
      If (DBdataTran Is Nothing = False) Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If (DBdata.State <> ConnectionState.Closed) Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Inserts a note for the event with the next ORDINE value, the current user and a timestamp. The
  ''' insert itself goes to FunzioniCommenti.InserisciNuovoCommento.
  ''' </summary>
  Public Function InsertNotaEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, kEvento As Integer, Nota As String) As Boolean
    Try
      Dim Ordine As Integer = 1
      ' ORDINE is one more than the highest value in the whole table, not per event. For example,
      ' if the maximum is 7 across all events, the new note gets 8.
      Dim strsql As String = "SELECT MAX(ORDINE) FROM dt_calendar_even_note"
      Dim Cmd As New OdbcCommand(strsql, DBdata, DBdataTran)
      ' On an empty table MAX returns DBNull, and concatenating "" turns it into an empty string,
      ' so Ordine keeps its starting value of 1.
      Dim ord As String = (Cmd.ExecuteScalar & "")
      If (ord = "") = False Then
        Ordine = Integer.Parse(ord) + 1
      End If

      Dim oFunzioniCommenti As New FunzioniCommenti(Login)
      Dim hParametriAggiuntivi As New Hashtable
      hParametriAggiuntivi.Add("CHIAVEEVENTO", kEvento) 'fk_relazione
      hParametriAggiuntivi.Add("ORDINE", Ordine) 'Inserisce l'ordine del commento inserito
      hParametriAggiuntivi.Add("UTENTE", Login.Utente) 'Inserisce l'utente autore del commento
      ' The timestamp is stored as an invariant-culture string such as 2000-01-31 14:05:09. This
      ' keeps the format independent of the server's regional settings.
      hParametriAggiuntivi.Add("DATAORA", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
      ' InserisciNuovoCommento's result counts as success only when it is greater than zero.
      If (oFunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_calendar_even_note", hParametriAggiuntivi, Nota, True, "", False, "", False) > 0) <> True Then Throw New Exception("er_InserisciNuovoCommento")

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Transactional wrapper with the same commit and rollback pattern as InsertNotaEvento.
  ''' </summary>
  Public Function EliminaNotaEvento(Chiave As Integer) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If (EliminaNotaEvento(DBdata, DBdataTran, Chiave) <> True) Then Throw New Exception("er_EliminaNotaEvento_" & Chiave)

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If (DBdataTran Is Nothing = False) Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If (DBdata.State <> ConnectionState.Closed) Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Deletes one note by key within the caller's transaction. The key is an Integer, so only digits
  ''' reach the SQL. Zero affected rows, for example an already deleted note, is reported as
  ''' failure.
  ''' </summary>
  Public Function EliminaNotaEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
    Try

      Dim strsql As String = "DELETE FROM dt_calendar_even_note where CHIAVE=" & Chiave
      Dim cmd As New OdbcCommand(strsql, DBdata, DBdataTran)
      If (cmd.ExecuteNonQuery > 0) <> True Then Throw New Exception("er_dt_calendar_even_note")
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Opens its own transaction around the edit and rolls back if the worker reports failure.
  ''' </summary>
  Public Function ModificaNotaEvento(Chiave As Integer, Nota As String) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If (ModificaNotaEvento(DBdata, DBdataTran, Chiave, Nota) <> True) Then Throw New Exception("er_ModificaNotaEvento")

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If (DBdataTran Is Nothing = False) Then
        DBdataTran.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If (DBdata.State <> ConnectionState.Closed) Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' The update is fully delegated to FunzioniCommenti.ModificaCommento on the notes table.
  ''' Anything other than True from it becomes False here.
  ''' </summary>
  Public Function ModificaNotaEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Nota As String) As Boolean
    Try
      Dim oFunzioniCommenti As New FunzioniCommenti(Login)
      If (oFunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_calendar_even_note", Chiave, Nota, Nothing, False, True) <> True) Then Throw New Exception("er_ModificaCommento")

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "Allegati Eventi"

#Region "Funzioni allegati impostati per la condivisione tra tutte le ditte"

  ''' <summary>
  ''' Standalone overload that opens a connection for the company database and closes it in both
  ''' paths.
  ''' </summary>
  Public Function RecuperaAllegatiEvento(ByVal KEvento As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim lista As ArrayList = RecuperaAllegatiEvento(DBdata, KEvento, TipoDocumento)
      DBdata.Close()
      Return lista
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RecuperaAllegatiEvento(ByRef DBdata As OdbcConnection, ByVal KEvento As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
    Try
      Return RecuperaAllegatiEvento(DBdata, Nothing, KEvento, TipoDocumento)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Lists the attachments of an event for the current company, optionally restricted to one
  ''' TIPODOCUMENTO. The event key is an Integer concatenated into the SQL, while DITTA is bound to
  ''' the single positional placeholder.
  ''' </summary>
  Public Function RecuperaAllegatiEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEvento As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
    Try
      Dim lista As New ArrayList
      Dim StrSql As String = "SELECT * FROM dt_calendar_even_all WHERE DITTA=? AND CHIAVEEVENTO=" & KEvento
      ' A blank or Nothing document type means no type filter. A non-blank one is trimmed and
      ' escaped through Utility.ValidateString before being inlined.
      If (TipoDocumento Is Nothing OrElse TipoDocumento.Trim = "") = False Then StrSql &= " AND TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento.Trim, MatchType.SqlString) & "'"

      Dim cmdMyCommand As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        cmdMyCommand = New OdbcCommand(StrSql, DBdata)
      Else
        cmdMyCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
      End If
      cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")

      Dim odbRead As OdbcDataReader = cmdMyCommand.ExecuteReader()
      While odbRead.Read()
        ' Each row is reloaded by key through the single-argument overload. That overload opens a
        ' separate connection per row while this reader is still open, and does not use
        ' DBdataTran.
        lista.Add(RecuperaAllegatoEvento(CInt(odbRead("CHIAVE"))))
      End While
      odbRead.Close()
      Return lista
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  Public Function RecuperaAllegatoEvento(ByVal Chiave As Integer) As AllegatoEvento
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OdbcTran As OdbcTransaction = Nothing
      Dim Allegato As AllegatoEvento = RecuperaAllegatoEvento(DBdata, OdbcTran, Chiave)
      DBdata.Close()
      Return Allegato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RecuperaAllegatoEvento(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoEvento
    Try
      Return RecuperaAllegatoEvento(DBdata, Nothing, Chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Loads one attachment by key without any DITTA filter. If no row matches, it returns an empty
  ''' AllegatoEvento with default fields, not Nothing.
  ''' </summary>
  Public Function RecuperaAllegatoEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoEvento
    Try
      Dim AllegatoEvento As New AllegatoEvento
      Dim StrSql As String = "SELECT * FROM dt_calendar_even_all WHERE CHIAVE=" & Chiave
      Dim cmdMyCommand As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        cmdMyCommand = New OdbcCommand(StrSql, DBdata)
      Else
        cmdMyCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
      End If

      Dim odbRead As OdbcDataReader = cmdMyCommand.ExecuteReader()
      ' If several rows shared the key, the last row read would overwrite the earlier ones. A
      ' DBNull in any mapped column throws, and the method then returns Nothing.
      While odbRead.Read()
        AllegatoEvento.Chiave = odbRead("CHIAVE")
        AllegatoEvento.ChiaveEvento = odbRead("CHIAVEEVENTO")
        AllegatoEvento.CodiceDocumento = odbRead("CODICEDOCUMENTO")
        AllegatoEvento.Descrizione = odbRead("DESCRIZIONE")
        AllegatoEvento.TipoDocumento = odbRead("TIPODOCUMENTO")
      End While
      odbRead.Close()
      Return AllegatoEvento
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

  ''' <summary>
  ''' Opens its own connection and forwards both optional filters, with Nothing as the transaction,
  ''' to the five-argument overload.
  ''' </summary>
  Public Function RecuperaListaAllegatiEvento(ByVal KEvento As Integer, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim lista As ArrayList = RecuperaListaAllegatiEvento(DBdata, Nothing, KEvento, TipoDocumento, TipoImmagine)
      DBdata.Close()
      Return lista
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Connection-only overload: supplies Nothing as the transaction and passes the optional document
  ''' and image type filters through unchanged.
  ''' </summary>
  Public Function RecuperaListaAllegatiEvento(ByRef DBdata As OdbcConnection, ByVal KEvento As Integer, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
    Try
      Return RecuperaListaAllegatiEvento(DBdata, Nothing, KEvento, TipoDocumento, TipoImmagine)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

End Class
