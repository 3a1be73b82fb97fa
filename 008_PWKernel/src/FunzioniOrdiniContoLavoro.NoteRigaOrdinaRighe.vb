' Reads, inserts, updates and deletes the notes attached to contract-work order rows in table
' dt_ordter_rows_note, and swaps the position of an order row with its neighbour. Most of the note
' work is delegated to FunzioniCommenti; each operation here mainly builds the filters and extra
' columns for that table. Almost every operation has two forms. The short form opens its own
' connection from Login.DBAziendaString, plus a transaction when it writes, then calls the long
' form. The long form runs on the caller's connection and transaction and never commits. Errors
' are logged with the current user and returned as Nothing or False rather than thrown.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniContoLavoro

#Region " Funzioni e Procedure Ordini Conto Lavoro"

#Region " Note riga ordine "

#Region " Prelevamento note "
    '-------------------------------------------------------------------------------------------------
    ' Prelevamento note
    '-------------------------------------------------------------------------------------------------
    Public Function RecuperaNoteRigaOrdine(ByRef DBdata As Odbc.OdbcConnection,
                                             ByVal ChiaveRiga As Integer,
                                             ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Passes Nothing as the transaction, so the read runs on the given connection outside any
        ' transaction.
        Try
            Return RecuperaNoteRigaOrdine(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)

        Catch ex As Exception
            ' Exceptions never reach the caller: they are logged and Nothing is returned, so
            ' callers must test for Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Full form of the row-notes read; DBdataTran may be Nothing when the caller has no open
    ''' transaction.
    ''' </summary>
    Public Function RecuperaNoteRigaOrdine(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           ByVal ChiaveRiga As Integer,
                                           ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As System.Collections.ArrayList
        Try
            Dim CollNotes As New ArrayList
            Dim FunzNote As New FunzioniCommenti(Login)

            ' The filter text is built by concatenation; because ChiaveRiga is an Integer it is
            ' always a plain number, e.g. 42 gives "CHIAVERIGA=42". It selects every note of that
            ' order row.
            Dim CustomFilters As New System.Collections.Specialized.StringCollection
            CustomFilters.Add("CHIAVERIGA=" & ChiaveRiga)
            ' These four columns are the same extra fields that InserisciNotaRigaOrdine writes, so
            ' they are returned alongside the note text.
            Dim CustomColumns As New System.Collections.Specialized.StringCollection
            CustomColumns.Add("CHIAVERIGA")
            CustomColumns.Add("CHIAVEORDINE")
            CustomColumns.Add("TIPONOTA")
            CustomColumns.Add("RIPORTASUORDINE")
            ' The collection returned by PrelevaNote is passed straight back; its element format
            ' follows ModalitaRestituzione.
            CollNotes = FunzNote.PrelevaNote(DBdata, DBdataTran, "dt_ordter_rows_note", ModalitaRestituzione,
                                             CustomFilters, CustomColumns, True, "", "")
            Return CollNotes
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection of its own so the caller needs none. On error there is no
    ''' Return, so the caller gets the default value of FunzioniCommenti.Nota.
    ''' </summary>
    Public Function RecuperaNotaRigaOrdine(ByVal ChiaveNota As Integer,
                        Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBDataTmp As New Odbc.OdbcConnection
        Try
            DBDataTmp.ConnectionString = Login.DBAziendaString
            DBDataTmp.Open()
            Dim NotaRet As FunzioniCommenti.Nota = RecuperaNotaRigaOrdine(DBDataTmp, Nothing, ChiaveNota, ModalitaRestituzione)
            ' Closing here before returning means the Finally block finds the connection already
            ' closed and does nothing.
            DBDataTmp.Close()
            Return NotaRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection only when an exception skipped the normal Close, so it is
            ' never left open.
            If DBDataTmp.State <> ConnectionState.Closed Then
                DBDataTmp.Close()
            End If
        End Try
    End Function

    Public Function RecuperaNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection,
                            ByVal ChiaveNota As Integer,
                            Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            ' Delegates with Nothing as the transaction, like the row-notes overload.
            Return RecuperaNotaRigaOrdine(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNotaRigaOrdine(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           ByVal ChiaveNota As Integer,
                                           Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Reads a single note by its own key, unlike RecuperaNoteRigaOrdine, which filters on the
        ' row key.
        Try
            Dim FunzNote As New FunzioniCommenti(Login)

            Dim CustomFilters As New System.Collections.Specialized.StringCollection
            ' Filters on the note's CHIAVE, so at most one note matches. 7 gives "CHIAVE=7".
            CustomFilters.Add("CHIAVE=" & ChiaveNota)
            Dim CustomColumns As New System.Collections.Specialized.StringCollection
            ' ModificaNotaRigaOrdine and EliminaNotaRigaOrdine read CampiCodice("CHIAVEORDINE")
            ' from the note returned here to update the order header. CHIAVEORDINE must therefore
            ' stay in this list.
            CustomColumns.Add("CHIAVERIGA")
            CustomColumns.Add("CHIAVEORDINE")
            CustomColumns.Add("TIPONOTA")
            CustomColumns.Add("RIPORTASUORDINE")
            Dim Nota As FunzioniCommenti.Nota = FunzNote.PrelevaNota(DBdata, DBdataTran, "dt_ordter_rows_note", ModalitaRestituzione,
                                                                         CustomFilters, CustomColumns, True, Nothing)
            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

#Region " Inserimento note "
    '-------------------------------------------------------------------------------------------------
    ' Inserimento note
    '-------------------------------------------------------------------------------------------------
    Public Function InserisciNotaRigaOrdine(
                            ByVal ChiaveRiga As Integer,
                            ByVal ChiaveOrdine As Integer,
                            ByVal Nota As String,
                            ByVal TipoNota As TipoNotaRigaOrdineContoLavoro,
                            ByVal RiportaNotaSuOrdine As Boolean,
                            ByVal ifAggiornaTestataOrdineContoLavoro As Boolean) As Boolean
        ' The connection and transaction belong to this method; the long form only works inside
        ' them.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction starts before the insert, so the note insert and the optional header
            ' update commit or roll back together.
            DBDataTran = DBData.BeginTransaction()
            Dim result As Boolean = InserisciNotaRigaOrdine(DBData, DBDataTran, ChiaveRiga, ChiaveOrdine, Nota, TipoNota, RiportaNotaSuOrdine, ifAggiornaTestataOrdineContoLavoro)
            ' The long form catches its own errors and only returns False. Turning that into an
            ' exception routes it to the rollback below.
            If Not result Then Throw New Exception("er_InserisciNotaRigaOrdine")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only when a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection after a failure; on success it was already closed above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Long form of the insert; it never commits or rolls back, which stays with the owner of
    ''' DBdataTran.
    ''' </summary>
    Public Function InserisciNotaRigaOrdine(
                            ByRef DBdata As OdbcConnection,
                            ByRef DBdataTran As OdbcTransaction,
                            ByVal ChiaveRiga As Integer,
                            ByVal ChiaveOrdine As Integer,
                            ByVal Nota As String,
                            ByVal TipoNota As TipoNotaRigaOrdineContoLavoro,
                            ByVal RiportaNotaSuOrdine As Boolean,
                            ByVal ifAggiornaTestataOrdineContoLavoro As Boolean) As Boolean
        Try
            Dim FunzNote As New FunzioniCommenti(Login)

            ' Extra columns are passed as name/value pairs, alongside the note text.
            Dim AltriCampiNota As New Hashtable
            AltriCampiNota.Add("CHIAVERIGA", ChiaveRiga)
            AltriCampiNota.Add("CHIAVEORDINE", ChiaveOrdine)
            ' TIPONOTA is stored as the integer value of the enum.
            AltriCampiNota.Add("TIPONOTA", Integer.Parse(TipoNota))
            ' Boolean.ToString gives "True" or "False"; lowercasing stores "true" or "false".
            AltriCampiNota.Add("RIPORTASUORDINE", RiportaNotaSuOrdine.ToString.ToLower)
            Dim resNote As Integer = FunzNote.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ordter_rows_note", AltriCampiNota, Nota, True, "", False, "", False)
            ' Any result of zero or less from InserisciNuovoCommento is treated as a failed
            ' insert.
            If resNote <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
            ' The header refresh is optional and runs in the same transaction, so a header failure
            ' also undoes the note insert in the wrapper.
            If ifAggiornaTestataOrdineContoLavoro = True Then
                Dim resAggiornaTestata As Boolean = AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, False)
                If Not resAggiornaTestata Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
            End If
            ' Reached only when the insert and any header update both succeeded.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region " Modifica note "
    '-------------------------------------------------------------------------------------------------
    ' Modifica note
    '-------------------------------------------------------------------------------------------------
    Public Function ModificaNotaRigaOrdine(
                            ByVal ChiaveNota As Integer,
                            ByVal Nota As String,
                            ByVal TipoNota As TipoNotaRigaOrdineContoLavoro,
                            ByVal RiportaNotaSuOrdine As Boolean,
                            ByVal ifAggiornaTestataOrdineContoLavoro As Boolean) As Boolean
        ' Same connection and transaction pattern as the insert wrapper: commit only on True, roll
        ' back on False or an exception.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim result As Boolean = ModificaNotaRigaOrdine(DBData, DBDataTran, ChiaveNota, Nota, TipoNota, RiportaNotaSuOrdine, ifAggiornaTestataOrdineContoLavoro)
            If Not result Then Throw New Exception("er_ModificaNotaRigaOrdine")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ModificaNotaRigaOrdine(
                            ByRef DBdata As OdbcConnection,
                            ByRef DBdataTran As OdbcTransaction,
                            ByVal ChiaveNota As Integer,
                            ByVal Nota As String,
                            ByVal TipoNota As TipoNotaRigaOrdineContoLavoro,
                            ByVal RiportaNotaSuOrdine As Boolean,
                            ByVal ifAggiornaTestataOrdineContoLavoro As Boolean) As Boolean

        ' Long form of the update; the caller owns DBdataTran and decides commit or rollback.
        Try
            Dim FunzNote As New FunzioniCommenti(Login)

            ' ----- aggiorno la nota
            Dim AltriCampiNota As System.Collections.Specialized.StringCollection
            ' The note is read first inside the same transaction, to confirm it exists and to get
            ' its order key for the header update.
            Dim RigaNota As FunzioniCommenti.Nota = Me.RecuperaNotaRigaOrdine(DBdata, DBdataTran, _
                                            ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means no note was found.
            If RigaNota.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaOrdine")

            ' Unlike the insert, which used a Hashtable, extra fields here are passed as
            ' assignment strings. A TipoNota value of 2 with True gives "TIPONOTA=2" and
            ' "RIPORTASUORDINE='true'"; the Boolean is quoted because it is stored as text.
            AltriCampiNota = New System.Collections.Specialized.StringCollection
            AltriCampiNota.Add("TIPONOTA=" & Int32.Parse(TipoNota))
            AltriCampiNota.Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")
            ' The note text and the two assignments are written to the row whose key is
            ' ChiaveNota.
            Dim result As Boolean = FunzNote.ModificaCommento(DBdata, DBdataTran, "dt_ordter_rows_note",
                                                               ChiaveNota, Nota, AltriCampiNota, False, True)
            If Not result Then Throw New Exception("er_ModificaCommento")

            If ifAggiornaTestataOrdineContoLavoro = True Then
                ' The order key comes from the stored note, not from a parameter, so the header of
                ' the note's actual order is refreshed.
                result = AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaNota.CampiCodice("CHIAVEORDINE"), False, False, False)
                If Not result Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Eliminazione note "
    '-------------------------------------------------------------------------------------------------
    ' Eliminazione note
    '-------------------------------------------------------------------------------------------------

    Public Function EliminaNotaRigaOrdine(ByVal ChiaveNota As Integer,
                                            ByVal ifAggiornaTestataOrdineContoLavoro As Boolean) As Boolean
        ' Same wrapper pattern as insert and update: one transaction around the delete and the
        ' optional header refresh.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim result As Boolean = EliminaNotaRigaOrdine(DBData, DBDataTran, ChiaveNota, ifAggiornaTestataOrdineContoLavoro)
            If Not result Then Throw New Exception("er_EliminaNotaRigaOrdine")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delete by key: loads the note, then hands it to the overload that takes a Nota.
    ''' </summary>
    Public Function EliminaNotaRigaOrdine(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal ChiaveNota As Integer,
                                                    ByVal ifAggiornaTestataOrdineContoLavoro As Boolean) As Boolean
        Try
            Dim FunzNote As New FunzioniCommenti(Login)

            ' Loading first gives both an existence check and the CHIAVEORDINE value needed after
            ' the row is gone.
            Dim NotaOrigine As FunzioniCommenti.Nota = Me.RecuperaNotaRigaOrdine(DBdata, DBdataTran, _
                                            ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If NotaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaOrdine")

            ' This call resolves to the Nota overload because NotaOrigine is a
            ' FunzioniCommenti.Nota, not an Integer.
            Dim result As Boolean = EliminaNotaRigaOrdine(DBdata, DBdataTran, NotaOrigine, ifAggiornaTestataOrdineContoLavoro)
            If Not result Then Throw New Exception("er_EliminaNotaRigaOrdine")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes an already-loaded note. NotaOrigine must have been read with the CHIAVEORDINE
    ''' column, as RecuperaNotaRigaOrdine does, or the header update cannot find the order.
    ''' </summary>
    Public Function EliminaNotaRigaOrdine(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal NotaOrigine As FunzioniCommenti.Nota,
                                                    ByVal ifAggiornaTestataOrdineContoLavoro As Boolean) As Boolean
        Try
            Dim FunzNote As New FunzioniCommenti(Login)

            Dim CustomFilters As New System.Collections.Specialized.StringCollection
            ' Deletes by the note's own key, so only that single note is removed.
            CustomFilters.Add("CHIAVE=" & NotaOrigine.Chiave)

            Dim result As Boolean = FunzNote.EliminaCommento(DBdata, DBdataTran, "dt_ordter_rows_note", CustomFilters)
            If Not result Then Throw New Exception("er_EliminaCommento")
            ' The header is refreshed after the delete, in the same transaction, using the order
            ' key captured before the row was removed.
            If ifAggiornaTestataOrdineContoLavoro = True Then
                result = AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEORDINE"), False, False, False)
                If Not result Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Ordinamento righe "

    ''' <summary>
    ''' Opens two connections: DBData carries the transaction for the writes, and DBConnLetture is a
    ''' separate connection used only for the reads.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAlto(ByVal ChiaveRiga As Integer)
        Try

            Dim DBData As New OdbcConnection
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim DBConnLetture As New Odbc.OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                DBDataTran = DBData.BeginTransaction()
                DBConnLetture.ConnectionString = Login.DBAziendaString
                DBConnLetture.Open()
                ' Reads run through DBConnLetture, which is not part of the transaction, so they
                ' see committed data rather than the pending updates.
                Dim result As Boolean = OrdinaRigheSpostaInAlto(DBData, DBDataTran, DBConnLetture, ChiaveRiga)
                If Not result Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

                ' Commits only after both position updates succeeded; otherwise the Catch rolls
                ' back both.
                DBDataTran.Commit()
                DBData.Close()
                DBConnLetture.Close()
                Return result
            Catch ex As Exception
                If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                ' Both connections are closed on every path, whichever one failed.
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
                If DBConnLetture.State <> ConnectionState.Closed Then DBConnLetture.Close()
            End Try

        Catch ex As Exception
            ' The outer Catch handles anything thrown outside the inner Try/Catch.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function OrdinaRigheSpostaInAlto(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByRef DBConnLettura As OdbcConnection,
                                                      ByVal ChiaveRiga As Integer)
        Try
            ' Loads the row being moved to get its order key, its own key and its current
            ' RIGAORDINE.
            Dim RigaOgg As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = Me.RecuperaRigaOrdineContoLavoro(DBConnLettura, ChiaveRiga, _
                                                        False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            Dim CustomFilters As New System.Collections.Specialized.StringCollection
            ' Restricts the neighbour search to rows of the same order.
            CustomFilters.Add("CHIAVEORDINE=" & RigaOgg.ChiaveOrdine)
            ' Finds the key of the row one position above. For a row at RIGAORDINE 5 it returns
            ' the CHIAVE of the row at 4 in that order.
            Dim ChiaveSpostato As Integer = Utility.GetCodeValue(DBConnLettura, "dt_ordter_rows", RigaOgg.RigaOrdine - 1, "RIGAORDINE", "CHIAVE", False, _
                                                                 CustomFilters, "", -1)

            Dim resUpdate As Integer
            CustomFilters = New System.Collections.Specialized.StringCollection
            CustomFilters.Add("CHIAVE=" & RigaOgg.Chiave)
            ' Swaps positions in two updates: the moved row takes position-1 (5 becomes 4), then
            ' the neighbour takes the old position (4 becomes 5). The neighbour key was read
            ' before any update, so the brief moment where both rows hold 4 does not matter.
            resUpdate = Utility.SetFlag(DBData, DBDataTran, "dt_ordter_rows", RigaOgg.RigaOrdine - 1, "RIGAORDINE", CustomFilters)
            ' Each update must touch exactly one row; otherwise the method returns False and the
            ' caller must roll back, so a half-done swap is not committed.
            If Not resUpdate = 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")
            CustomFilters = New System.Collections.Specialized.StringCollection
            CustomFilters.Add("CHIAVE=" & ChiaveSpostato)
            ' The neighbour is found by its saved key, not by position, since its position now
            ' equals the moved row's new one.
            resUpdate = Utility.SetFlag(DBData, DBDataTran, "dt_ordter_rows", RigaOgg.RigaOrdine, "RIGAORDINE", CustomFilters)
            If Not resUpdate = 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Mirror of the move-up wrapper, with the same two connections and a single commit.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBasso(ByVal ChiaveRiga As Integer)
        Try

            Dim DBData As New OdbcConnection
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim DBConnLetture As New Odbc.OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                DBDataTran = DBData.BeginTransaction()
                DBConnLetture.ConnectionString = Login.DBAziendaString
                DBConnLetture.Open()
                ' Reads again go through the connection outside the transaction.
                Dim result As Boolean = OrdinaRigheSpostaInBasso(DBData, DBDataTran, DBConnLetture, ChiaveRiga)
                If Not result Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

                DBDataTran.Commit()
                DBData.Close()
                DBConnLetture.Close()
                Return result
            Catch ex As Exception
                If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
                If DBConnLetture.State <> ConnectionState.Closed Then DBConnLetture.Close()
            End Try

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function OrdinaRigheSpostaInBasso(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByRef DBConnLettura As OdbcConnection,
                                                      ByVal ChiaveRiga As Integer)
        Try
            ' Same steps as moving up, but the neighbour is the next row in the order.
            Dim RigaOgg As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = Me.RecuperaRigaOrdineContoLavoro(DBConnLettura, ChiaveRiga, _
                                                        False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            Dim CustomFilters As New System.Collections.Specialized.StringCollection
            CustomFilters.Add("CHIAVEORDINE=" & RigaOgg.ChiaveOrdine)
            ' For a row at RIGAORDINE 5 this looks up the CHIAVE of the row at 6 in the same
            ' order.
            Dim ChiaveSpostato As Integer = Utility.GetCodeValue(DBConnLettura, "dt_ordter_rows", RigaOgg.RigaOrdine + 1, "RIGAORDINE", "CHIAVE", False, _
                                                                 CustomFilters, "", -1)

            Dim resUpdate As Integer
            CustomFilters = New System.Collections.Specialized.StringCollection
            CustomFilters.Add("CHIAVE=" & RigaOgg.Chiave)
            ' The moved row goes from 5 to 6 first, then the neighbour found earlier goes from 6
            ' to 5.
            resUpdate = Utility.SetFlag(DBData, DBDataTran, "dt_ordter_rows", RigaOgg.RigaOrdine + 1, "RIGAORDINE", CustomFilters)
            If Not resUpdate = 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
            CustomFilters = New System.Collections.Specialized.StringCollection
            CustomFilters.Add("CHIAVE=" & ChiaveSpostato)
            resUpdate = Utility.SetFlag(DBData, DBDataTran, "dt_ordter_rows", RigaOgg.RigaOrdine, "RIGAORDINE", CustomFilters)
            ' A count other than 1 on either update fails the move, so the wrapper rolls back both
            ' updates together.
            If Not resUpdate = 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region

#Region " Gestione Distinte "

    ''' <summary>
    ''' Copies the current record of an enumerator into a DistintaRigaOrdineContoLavoro, reading
    ''' each field by column name. MoveNext must already have been called by the caller.
    ''' </summary>
    Private Function RiempiStrutturaDistinteRigaOrdineContoLavoro(ByVal RigheDati As System.Collections.IEnumerator) As DistintaRigaOrdineContoLavoro
        Try
            Dim StrutturaDati As New DistintaRigaOrdineContoLavoro

            ' Values are assigned through late binding without explicit conversion; any failed
            ' read or conversion makes the whole method return Nothing.
            StrutturaDati.Chiave = RigheDati.Current("CHIAVE")
            StrutturaDati.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            StrutturaDati.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            StrutturaDati.Prodotto = RigheDati.Current("PRODOTTO")
            StrutturaDati.sequenza = RigheDati.Current("SEQUENZA")
            StrutturaDati.Coefficiente = RigheDati.Current("COEFFICIENTE")
            StrutturaDati.UnitaMisura = RigheDati.Current("UM")
            StrutturaDati.Magazzino = RigheDati.Current("MAGAZZINO")
            StrutturaDati.QuantitaNecessaria = RigheDati.Current("QUANTITANECESSARIA")
            StrutturaDati.QuantitaInviata = RigheDati.Current("QUANTITAINVIATA")
            StrutturaDati.QuantitaUtilizzata = RigheDati.Current("QUANTITAUTILIZZATA")
            StrutturaDati.QuantitaRicevuta = RigheDati.Current("QUANTITARICEVUTA")
            StrutturaDati.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            StrutturaDati.ChiaveDettaglioRigaCommessa = RigheDati.Current("CHIAVEDETTAGLIORIGACOMMESSA")
            StrutturaDati.DataScadenzaImpegno = RigheDati.Current("DATASCADENZAIMPEGNO")
            StrutturaDati.AnnoScadenza = RigheDati.Current("ANNOSCADENZA")
            StrutturaDati.SettimanaScadenza = RigheDati.Current("SETTIMANASCADENZA")
            StrutturaDati.Recupero = RigheDati.Current("RECUPERO")
            StrutturaDati.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            ' SaldaRigaDistinta defaults to False, so an empty column means "not settled".
            StrutturaDati.SaldaRigaDistinta = False
            ' Concatenating with "" turns a null value into an empty string before the blank test.
            ' Boolean.Parse accepts "true"/"false" in any case; any other text throws, so the row
            ' is returned as Nothing.
            If (RigheDati.Current("SALDARIGADISTINTA") & "").trim <> "" Then StrutturaDati.SaldaRigaDistinta = Boolean.Parse(RigheDati.Current("SALDARIGADISTINTA") & "")

            ' The structure is complete only on this path; on error callers get Nothing and must
            ' check for it.
            Return StrutturaDati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

End Class
