' Reads and maintains notes attached to rows stored in dt_fatfor_racc_note, and reads rows of the
' dt_fatfor_ractr table into RigaFatturaAccontoInTransito structures. Most operations come as
' layered overloads. One opens its own connection from Login.DBAziendaString. One takes an open
' connection and passes a null transaction. One takes both and does the work, so callers can
' enlist it in an existing transaction. Note storage is delegated to FunzioniCommenti with the
' table name and the RIPORTASUFATTURA flag kept as lowercase text. Row lookups are limited to the
' current company or to rows with no company, can fetch each row's notes, and turn errors into a
' logged False or Nothing instead of rethrowing.
Imports System.Data.Odbc
Imports PWDataEngine.UpgradeDB
Imports System.Web.HttpUtility

Partial Public Class FunzioniFattureFornitore

#Region "Note righe fatture"

#Region "Inserimento"

    ''' <summary>
    ''' Adds a note to the row identified by ChiaveRiga inside the caller's connection and
    ''' transaction, so it commits or rolls back with the caller's work. The row key and the flag go
    ''' into a Hashtable of column values, and the flag is stored as lowercase text: True becomes
    ''' "true". On any failure it logs and returns False, leaving rollback to the caller.
    ''' </summary>
    Public Function InserisciNotaRigaFatturaAcconto(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ChiaveRiga As Integer, _
                                                    Nota As String, _
                                                    RiportaSuFattura As Boolean) As Boolean
        Try
            Dim Note As New PWKernel.FunzioniCommenti(Login)
            Dim Variabili As New Hashtable
            Variabili.Add("CHIAVERIGA", ChiaveRiga)
            ' The lowercase text form matches what ModificaNotaRigaFatturaAcconto writes, so both
            ' paths store "true" or "false" the same way.
            Variabili.Add("RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower)

            ' A result of zero or less counts as failure. Throwing here routes it to the shared
            ' catch so the caller receives False.
            If Note.InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatfor_racc_note", Variabili, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Modifica"

    ''' <summary>
    ''' Self-contained edit that opens its own connection and starts a transaction. It then
    ''' delegates to the transactional overload and commits only when that returns True.
    ''' </summary>
    Public Function ModificaNotaRigaFatturaAcconto(ChiaveNota As Integer, _
                                                   Nota As String, _
                                                   RiportaSuFattura As Boolean) As Boolean
        Dim Db As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Tran = Db.BeginTransaction
            ' The inner overload logs and returns False rather than throwing. The False is
            ' therefore turned into an exception here so control reaches the rollback.
            If Not ModificaNotaRigaFatturaAcconto(Db, Tran, ChiaveNota, Nota, RiportaSuFattura) Then
                Throw New Exception("er_ModificaNotaRigaFatturaAcconto")
            End If
            Tran.Commit()
            Db.Close()
            Return True
        Catch ex As Exception
            ' Tran stays Nothing if Open or BeginTransaction failed, so rollback is attempted only
            ' when a transaction was actually started.
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path; on success it was already closed before
            ' returning.
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates the text of the note with key ChiaveNota and rewrites the flag column through an
    ''' extra SET fragment. It works in the caller's transaction and returns False after logging on
    ''' failure.
    ''' </summary>
    Public Function ModificaNotaRigaFatturaAcconto(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ChiaveNota As Integer, _
                                                   Nota As String, _
                                                   RiportaSuFattura As Boolean) As Boolean
        Try
            Dim Note As New PWKernel.FunzioniCommenti(Login)
            Dim CampiExtra As New System.Collections.Specialized.StringCollection
            ' The fragment is raw SQL text. For RiportaSuFattura = False it reads
            ' RIPORTASUFATTURA='false', matching the lowercase value written on insert.
            CampiExtra.Add("RIPORTASUFATTURA='" & RiportaSuFattura.ToString.ToLower & "'")
            If Not Note.ModificaCommento(DBdata, DBdataTran, "dt_fatfor_racc_note", ChiaveNota, Nota, CampiExtra, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Eliminazione"

    ''' <summary>
    ''' Self-contained delete with its own connection and transaction, following the same commit and
    ''' rollback pattern as the edit wrapper.
    ''' </summary>
    Public Function EliminaNotaRigaFatturaAcconto(ChiaveNota As Integer) As Boolean
        Dim Db As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Tran = Db.BeginTransaction
            ' As in the edit wrapper, a False result becomes an exception so the transaction is
            ' rolled back.
            If Not EliminaNotaRigaFatturaAcconto(Db, Tran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaRigaFatturaAcconto")
            End If
            Tran.Commit()
            Db.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the note whose key equals ChiaveNota within the caller's transaction. The condition
    ''' is built as text, so key 42 gives CHIAVE=42.
    ''' </summary>
    Public Function EliminaNotaRigaFatturaAcconto(ByRef DBdata As OdbcConnection, _
                                                  ByRef DBdataTran As OdbcTransaction, _
                                                  ChiaveNota As Integer) As Boolean
        Try
            Dim Note As New PWKernel.FunzioniCommenti(Login)
            Dim Condizioni As New System.Collections.Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & ChiaveNota)
            If Not Note.EliminaCommento(DBdata, DBdataTran, "dt_fatfor_racc_note", Condizioni) Then
                Throw New Exception("er_EliminaCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Ricerca"

    ''' <summary>
    ''' Lists all notes of one row using a connection opened and closed here. It returns Nothing
    ''' when any step fails.
    ''' </summary>
    Public Function PrelevaNoteRigaFatturaAcconto(ChiaveRiga As Integer) As ArrayList
        Dim Db As New OdbcConnection
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Dim NumProvenienze As ArrayList = PrelevaNoteRigaFatturaAcconto(Db, ChiaveRiga)
            Db.Close()
            Return NumProvenienze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers holding an open connection but no transaction; it forwards
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function PrelevaNoteRigaFatturaAcconto(ByRef DBdata As OdbcConnection,
                                                  ChiaveRiga As Integer) As ArrayList
        Try
            Return PrelevaNoteRigaFatturaAcconto(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects notes by CHIAVERIGA and also requests the RIPORTASUFATTURA column so each note
    ''' carries its flag. The return mode is fixed to TextBox here, unlike the single-note lookup,
    ''' which defaults to Html.
    ''' </summary>
    Public Function PrelevaNoteRigaFatturaAcconto(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ChiaveRiga As Integer) As ArrayList
        Try
            Dim Note As New PWKernel.FunzioniCommenti(Login)
            Dim Condizioni As New System.Collections.Specialized.StringCollection
            Condizioni.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim CampiExtra As New System.Collections.Specialized.StringCollection
            CampiExtra.Add("RIPORTASUFATTURA")
            Return Note.PrelevaNote(DBdata, DBdataTran, "dt_fatfor_racc_note", PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Condizioni, CampiExtra, True, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches a single note by its own key, opening and closing a connection here.
    ''' ModalitaRestituzione defaults to Html.
    ''' </summary>
    Public Function RecuperaNotaRigaFatturaAcconto(ChiaveNota As Integer, _
                                                   Optional ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As PWKernel.FunzioniCommenti.Nota
        Dim Db As New OdbcConnection
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Dim Nota As PWKernel.FunzioniCommenti.Nota = RecuperaNotaRigaFatturaAcconto(Db, ChiaveNota, ModalitaRestituzione)
            Db.Close()
            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards Nothing as the transaction and keeps the chosen return mode.
    ''' </summary>
    Public Function RecuperaNotaRigaFatturaAcconto(ByRef DBdata As OdbcConnection, _
                                                   ChiaveNota As Integer, _
                                                   Optional ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As PWKernel.FunzioniCommenti.Nota
        Try
            Return RecuperaNotaRigaFatturaAcconto(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks the note up by its own CHIAVE, not by the row key. Like the list version, it asks for
    ''' the RIPORTASUFATTURA column alongside the text.
    ''' </summary>
    Public Function RecuperaNotaRigaFatturaAcconto(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ChiaveNota As Integer, _
                                                   Optional ModalitaRestituzione As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As PWKernel.FunzioniCommenti.Nota
        Try
            Dim Note As New PWKernel.FunzioniCommenti(Login)
            Dim Condizioni As New System.Collections.Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & ChiaveNota)
            Dim CampiExtra As New System.Collections.Specialized.StringCollection
            CampiExtra.Add("RIPORTASUFATTURA")
            Return Note.PrelevaNota(DBdata, DBdataTran, "dt_fatfor_racc_note", ModalitaRestituzione, Condizioni, CampiExtra, True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

#End Region

#Region "Ricerca fatture in transito"

    ''' <summary>
    ''' Riempie la struttura della riga fattura acconto in transito dai dati letti da db
    ''' </summary>
    ''' <param name="RigheDati">Dati letti da db con le informazioni della riga</param>
    ''' <returns>Struttura popolata con i dati letti da db</returns>
    Private Function RiempiStrutturaRigaFatturaAccontoInTransito(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaFatturaAccontoInTransito
        ' Maps the DataRow currently under the enumerator into a new structure, so the caller must
        ' already have called MoveNext. If a column is missing or a value cannot be assigned, it
        ' logs and returns Nothing, and callers store that Nothing as they receive it.
        Try
            Dim AccountPiano As New RigaFatturaAccontoInTransito
            AccountPiano.Chiave = RigheDati.Current("CHIAVE")
            AccountPiano.NumeroFattura = RigheDati.Current("NUMEROFATTURA")
            AccountPiano.DataFattura = RigheDati.Current("DATAFATTURA")
            AccountPiano.TipoElemento = RigheDati.Current("TIPOELEMENTO")
            AccountPiano.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            AccountPiano.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")

            ' Appending "" turns a null column into an empty string before trimming. A null, blank
            ' or unknown code therefore maps to Nessuno, while "a" and " A " both map to Acquisto.
            Select Case (RigheDati.Current("TIPOORDINE") & "").Trim.ToUpper
                Case "A"
                    AccountPiano.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto
                Case "C"
                    AccountPiano.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Cessione
                Case Else
                    AccountPiano.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno
            End Select

            AccountPiano.Valore = RigheDati.Current("VALORE")

            ' Only "A" and "P" are mapped; any other code leaves TipoRiga at the default value of
            ' a new structure.
            Select Case (RigheDati.Current("TIPORIGA") & "").Trim.ToUpper
                Case "A"
                    AccountPiano.TipoRiga = TipoRigaFatturaAcconto.ValoreAssoluto
                Case "P"
                    AccountPiano.TipoRiga = TipoRigaFatturaAcconto.PercentualeSulTotale
            End Select


            AccountPiano.ValoreAssoluto = RigheDati.Current("VALOREASSOLUTO")
            AccountPiano.DataCreazione = RigheDati.Current("DATACREAZIONE")
            AccountPiano.RiferimentiCommesse = RigheDati.Current("RIFERIMENTICOMMESSE")
            AccountPiano.KNotif = RigheDati.Current("KNOTIF")


            AccountPiano.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            AccountPiano.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            AccountPiano.ContoStandard = RigheDati.Current("CONTOSTANDARD")
            AccountPiano.Causale = RigheDati.Current("CAUSALEFATTURA")

            ' Clone makes a shallow copy, so adding or removing items in the caller's list
            ' afterwards does not change ListaNote. The note objects themselves are still shared.
            If ArrayNote IsNot Nothing Then
                AccountPiano.ListaNote = ArrayNote.Clone
            End If

            Return AccountPiano
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva i dati di una riga fattura acconto in transito
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga fattura acconto</param>
    ''' <returns>Struttura riga fattura acconto compilata col valore letto da db</returns>
    Public Function RecuperaRigaFatturaAccontoInTransito(ByVal Chiave As Integer, _
                                                         ByVal RecuperaNote As Boolean, _
                                                         ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAccontoInTransito
        ' Opens a connection for a single lookup and forwards with no transaction; it returns
        ' Nothing on failure.
        Dim Db As New OdbcConnection
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Dim NumProvenienze As RigaFatturaAccontoInTransito = RecuperaRigaFatturaAccontoInTransito(Db, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            Db.Close()
            Return NumProvenienze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Preleva i dati di una riga fattura acconto in transito
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="Chiave">Chiave della riga fattura acconto</param>
    ''' <returns>Struttura riga fattura acconto compilata col valore letto da db</returns>
    Public Function RecuperaRigaFatturaAccontoInTransito(ByRef DBdata As OdbcConnection, _
                                                         ByVal Chiave As Integer, _
                                                         ByVal RecuperaNote As Boolean, _
                                                         ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAccontoInTransito
        ' Forwards Nothing as the transaction, keeping the notes options unchanged.
        Try
            Return RecuperaRigaFatturaAccontoInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva i dati di una riga fattura acconto memorizzata nella tabella intermedia
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Puntatore alla Transazione</param>
    ''' <param name="Chiave">Chiave della riga fattura acconto richiesta</param>
    ''' <returns>Struttura riga fattura acconto compilata con il suo valore</returns>
    Public Function RecuperaRigaFatturaAccontoInTransito(ByRef DBdata As OdbcConnection, _
                                                         ByRef DBdataTran As OdbcTransaction, _
                                                         ByVal Chiave As Integer, _
                                                         ByVal RecuperaNote As Boolean, _
                                                         ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAccontoInTransito
        ' Reads the row with the given key from dt_fatfor_ractr, limited to rows of the current
        ' company or rows with no company. It starts from an empty structure, so when no row
        ' matches the caller gets that empty structure, not Nothing. Each matched row overwrites
        ' the result, so the last row read is the one returned.
        Try
            Dim CostoDaFattura As New RigaFatturaAccontoInTransito
            Dim SQLString As String

            ' Chiave is an Integer, so concatenating it yields only digits; the company value
            ' stays a placeholder.
            SQLString = "SELECT * FROM dt_fatfor_ractr WHERE " & _
                        "(DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave

            Dim DBCommand As OdbcCommand = Nothing
            ' When a transaction is open on the connection, ADO.NET requires the command to be
            ' bound to it. With Nothing, a plain command is used.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, so the parameter name is ignored. Appending
            ' "" sends an empty string when Login.Azienda is Nothing.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DBDataReader As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DataTable As New DataTable
            ' Fill loads the whole result into memory before any notes are read. No reader stays
            ' open on the connection while the note queries run on it.
            DBDataReader.Fill(DataTable)
            Dim Righe As IEnumerator = DataTable.Rows.GetEnumerator
            While Righe.MoveNext
                Dim Note As ArrayList = Nothing
                ' Notes are read per row using that row's CHIAVE and the same connection and
                ' transaction, so they see uncommitted changes made in that transaction.
                If RecuperaNote Then
                    Note = PrelevaNoteRigaAccontoInTransito(DBdata, DBdataTran, Righe.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                CostoDaFattura = RiempiStrutturaRigaFatturaAccontoInTransito(Righe, Note)
            End While
            Return CostoDaFattura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for a list lookup and forwards every filter with no transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoInTransito(ByVal NumeroFattura As String, _
                                                          ByVal TipoElemento As String, _
                                                          ByVal CodiceElemento As String, _
                                                          ByVal RecuperaNote As Boolean, _
                                                          ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim Db As New OdbcConnection
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Dim NumProvenienze As ArrayList = RecuperaRigheFatturaAccontoInTransito(Db, _
                                                                                    Nothing, _
                                                                                    NumeroFattura, _
                                                                                    TipoElemento, _
                                                                                    CodiceElemento, _
                                                                                    RecuperaNote, _
                                                                                    ModalitaRecuperaNote)
            Db.Close()
            Return NumProvenienze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Preleva le righe fattura acconto in transito memorizzate nella tabella intermedia
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <returns>Lista delle righe fattura acconto in transito</returns>
    Public Function RecuperaRigheFatturaAccontoInTransito(ByRef DBdata As OdbcConnection, _
                                                          ByVal NumeroFattura As String, _
                                                          ByVal TipoElemento As String, _
                                                          ByVal CodiceElemento As String, _
                                                          ByVal RecuperaNote As Boolean, _
                                                          ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Forwards Nothing as the transaction with the same filters and notes options.
        Try
            Return RecuperaRigheFatturaAccontoInTransito(DBdata, _
                                                        Nothing, _
                                                        NumeroFattura, _
                                                        TipoElemento, _
                                                        CodiceElemento, _
                                                        RecuperaNote, _
                                                        ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva le righe fattura acconto in transito memorizzate nella tabella intermedia
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Puntatore alla Transazione</param>
    ''' <returns>Lista delle righe fattura acconto in transito</returns>
    Public Function RecuperaRigheFatturaAccontoInTransito(ByRef DBdata As OdbcConnection, _
                                                          ByRef DBdataTran As OdbcTransaction, _
                                                          ByVal NumeroFattura As String, _
                                                          ByVal TipoElemento As String, _
                                                          ByVal CodiceElemento As String, _
                                                          ByVal RecuperaNote As Boolean, _
                                                          ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Returns open rows of one invoice element. The company must match or be unset, STATO must
        ' be null or empty, and NUMEROFATTURA, TIPOELEMENTO and CODICEELEMENTO must equal the
        ' arguments. An empty ArrayList means no match, while Nothing means a failure.
        Try
            Dim ListaRighe As New ArrayList
            Dim SQLString As String

            SQLString = "SELECT * FROM dt_fatfor_ractr WHERE " & _
                        "(DITTA IS NULL OR DITTA = '' OR DITTA=?) AND " & _
                        "(STATO IS NULL OR STATO='')"
            SQLString += " AND NUMEROFATTURA=?"
            SQLString += " AND TIPOELEMENTO=?"
            SQLString += " AND CODICEELEMENTO=?"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' These four AddWithValue calls must stay in the order of the four ? placeholders,
            ' because ODBC binds by position. Null arguments are sent as empty strings, which
            ' match stored empty values but not NULL.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@NUMEROFATTURA", NumeroFattura & "")
            DBCommand.Parameters.AddWithValue("@TIPOELEMENTO", TipoElemento & "")
            DBCommand.Parameters.AddWithValue("@CODICEELEMENTO", CodiceElemento & "")

            Dim DBDataReader As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DataTable As New DataTable
            DBDataReader.Fill(DataTable)
            Dim Righe As IEnumerator = DataTable.Rows.GetEnumerator
            While Righe.MoveNext
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = PrelevaNoteRigaAccontoInTransito(DBdata, DBdataTran, Righe.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                ' A row that fails to map adds Nothing to the list rather than being skipped, so
                ' list items can be Nothing.
                ListaRighe.Add(RiempiStrutturaRigaFatturaAccontoInTransito(Righe, Note))
            End While
            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and forwards ListaChiavi unchanged with no transaction; it returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoInTransitoDaListaChiavi(ByVal ListaChiavi As String, _
                                                                       ByVal RecuperaNote As Boolean, _
                                                                       ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim Db As New OdbcConnection
        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Dim NumProvenienze As ArrayList = RecuperaRigheFatturaAccontoInTransitoDaListaChiavi(Db, Nothing, ListaChiavi, RecuperaNote, ModalitaRecuperaNote)
            Db.Close()
            Return NumProvenienze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards Nothing as the transaction, passing ListaChiavi and the notes options through
    ''' unchanged.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoInTransitoDaListaChiavi(ByRef DBdata As OdbcConnection, _
                                                                       ByVal ListaChiavi As String, _
                                                                       ByVal RecuperaNote As Boolean, _
                                                                       ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaRigheFatturaAccontoInTransitoDaListaChiavi(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
