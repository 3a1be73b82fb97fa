' Maintains the scheduling rows in tm_ticket_sched and the progress percentage and hour totals
' stored on dt_ticket tickets. Most operations come in pairs. The overload without a connection
' opens its own OdbcConnection and transaction, calls the overload that takes DBData and
' DBDataTran, then commits or rolls back. The inner overload does the work, logs any error and
' returns False (or -1 for percentages), so the caller owns the transaction. Tickets form a tree
' through TicketOrigine: some methods push changes upward toward the root, while
' RicalcolaAvanzamentiInteroAlberoTicket and EliminaAlberoTicketDaSchedulazione walk downward
' through children.
Imports System.Data.Odbc
Imports System.Drawing
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Supplies the connection string, user, program name and company read by the methods below.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Performs the shared flag, delete, enumeration, validation and logging calls; every catch
    ''' block logs through it.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

#Region "Generiche"

    ''' <summary>
    ''' Sets AZIONE back to 0 on the tm_ticket_sched row with key Chiave, inside the caller's
    ''' transaction; any result from SetFlag other than exactly 1 is treated as failure and reported
    ''' as False.
    ''' </summary>
    Public Function RipristinaTicketInSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim StringaWHERE As New Specialized.StringCollection
            StringaWHERE.Add("CHIAVE =" & Chiave)

            If Utility.SetFlag(DBData, DBDataTran, "tm_ticket_sched", 0, "AZIONE", StringaWHERE) <> 1 Then Throw New Exception("er_RipristinaTicketInSchedulazione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional update below on its own connection: the transaction is committed only
    ''' when the inner call returns True, otherwise it is rolled back, and the Finally closes the
    ''' connection on every path.
    ''' </summary>
    Public Function AutoUpdateSchedulazione(Chiave As Integer, ChiavePadre As Integer, DataInizio As Integer,
                                            DataFine As Integer, UtentiCoinvolti_ERED As String, Ordine As Integer) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AutoUpdateSchedulazione(DBData, DBDataTran, Chiave, ChiavePadre, DataInizio, DataFine, UtentiCoinvolti_ERED, Ordine) Then Throw New Exception("er_AutoUpdateSchedulazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction threw, so this check avoids
            ' rolling back a transaction that never started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the schedule fields of one tm_ticket_sched row and stamps it with the current
    ''' time, user and program; it neither commits nor rolls back, leaving that to whoever owns
    ''' DBDataTran.
    ''' </summary>
    Public Function AutoUpdateSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, ChiavePadre As Integer,
                                            DataInizio As Integer, DataFine As Integer, UtentiCoinvolti_ERED As String, Ordine As Integer) As Boolean
        Try
            Dim Cmd As String

            ' The numeric values are concatenated into the text while the three strings go through
            ' ? placeholders; ODBC binds placeholders by position, so the AddWithValue calls below
            ' must keep the order of the ? marks: user, program, involved users.
            Cmd = "UPDATE tm_ticket_sched SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            Cmd &= " CHIAVEPADRE = " & ChiavePadre & ","
            Cmd &= " DATAINIZIOPREVISTA = " & DataInizio & ","
            Cmd &= " DATAFINEPREVISTA = " & DataFine & ","
            Cmd &= " ORDINECOMPLETAMENTO = " & Ordine & ","
            Cmd &= " UTENTICOINVOLTI_ERED = ?"
            Cmd &= " WHERE CHIAVE = " & Chiave
            Dim DBDataCmd As New OdbcCommand(Cmd, DBData, DBDataTran)
            ' Concatenating with an empty string turns a Nothing value into an empty string before
            ' binding.
            DBDataCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBDataCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The involved-users text is trimmed and passed through Utility.ValidateString before
            ' it is bound.
            DBDataCmd.Parameters.AddWithValue("UTENTICOINVOLTI_ERED", Utility.ValidateString((UtentiCoinvolti_ERED & "").Trim, TelnoVan.TelnoVan.MatchType.Costante1) & "")

            ' Exactly one row must change; a key that matches no row makes the call raise and
            ' return False.
            If DBDataCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AutoUpdateSchedulazione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Elimina"

    ''' <summary>
    ''' Standalone version that opens its own connection and transaction around the single-row
    ''' delete.
    ''' </summary>
    Public Function EliminaTicketDaSchedulazione(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaTicketDaSchedulazione(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaTicketDaSchedulazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the single tm_ticket_sched row with key Chiave; DeleteRecord must return 1,
    ''' otherwise the method logs and returns False without touching the caller's transaction.
    ''' </summary>
    Public Function EliminaTicketDaSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim StringaWHERE As New Specialized.StringCollection, Result As Integer
            StringaWHERE.Add("CHIAVE =" & Chiave)

            Result = Utility.DeleteRecord(DBData, DBDataTran, "tm_ticket_sched", StringaWHERE, True)
#If DEBUG Then
            ' Debug builds also log the returned count, which shows whether the delete matched no
            ' row or several.
            Utility.LogRecord("EliminaTicketDaSchedulazione: " & Chiave & " result: " & Result, Login.Utente)
#End If
            If Result <> 1 Then Throw New Exception("er_EliminaTicketDaSchedulazione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the tree deletion so that either every collected schedule row is removed or the
    ''' rollback keeps them all.
    ''' </summary>
    Public Function EliminaAlberoTicketDaSchedulazione(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaAlberoTicketDaSchedulazione(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the whole schedule subtree for the ticket tree of Chiave. It resolves the origin
    ''' ticket through RecuperaTicketPadreOrigine and finds that ticket's tm_ticket_sched row. It
    ''' then collects all descendant rows through CHIAVEPADRE and removes them in one DELETE.
    ''' </summary>
    Public Function EliminaAlberoTicketDaSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim Cmd As String, ObjTicket As Ticket = RecuperaTicketPadreOrigine(DBData, DBDataTran, Chiave)
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicketPadreOrigine_" & Chiave)

            ' Every schedule query here is also restricted by the DITTA condition built by
            ' Utility.SQL_DittaStato.
            Cmd = "SELECT CHIAVE FROM tm_ticket_sched WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND CHIAVETICKET = " & ObjTicket.Chiave
            ' Prefixing "0" makes a missing row convert to 0, since "0" & Nothing is "0"; a key of
            ' 42 becomes "042", which converts back to 42.
            Dim ChiavePadre As Integer = "0" & New OdbcCommand(Cmd, DBData, DBDataTran).ExecuteScalar
#If DEBUG Then
            Utility.LogRecord("EliminaAlberoTicketDaSchedulazione: " & Chiave & " ticketpadreorigine: " & ObjTicket.Chiave & " cmd: " & Cmd & " chiavepadre: " & ChiavePadre, Login.Utente)
#End If
            ' No schedule row exists for the origin ticket, so there is nothing to delete and the
            ' call counts as success.
            If ChiavePadre <= 0 Then Return True

            ' Depth-first walk with an explicit stack: each popped key is recorded and its
            ' children by CHIAVEPADRE are pushed. For root 10 with children 11 and 12 returned in
            ' that order, and 13 under 12, the list ends as 10, 12, 13, 11.
            Dim StackChiavi As New Stack(Of Integer)
            StackChiavi.Push(ChiavePadre)

            Dim ListaChiavi As New List(Of Integer)
            While StackChiavi.Count > 0
                Dim ChiaveCorrente As Integer = StackChiavi.Pop
                ListaChiavi.Add(ChiaveCorrente)

                Cmd = "SELECT CHIAVE FROM tm_ticket_sched WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND CHIAVEPADRE = " & ChiaveCorrente
                Dim EnumRighe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Cmd, Nothing)
                While EnumRighe.MoveNext
#If DEBUG Then
                    Utility.LogRecord("  EliminaAlberoTicketDaSchedulazione: " & ChiaveCorrente & " chiavecorrente: " & EnumRighe.Current("CHIAVE"), Login.Utente)
#End If
                    StackChiavi.Push(CInt(EnumRighe.Current("CHIAVE")))
                End While
#If DEBUG Then
                Utility.LogRecord("EliminaAlberoTicketDaSchedulazione: " & Chiave & " pila: [" & String.Join(",", StackChiavi) & "]", Login.Utente)
#End If
            End While
#If DEBUG Then
            Utility.LogRecord("EliminaAlberoTicketDaSchedulazione: " & Chiave & " listachiavi: [" & String.Join(",", ListaChiavi) & "]", Login.Utente)
#End If
            ' The collected keys are joined into an IN list; the deleted count must equal the
            ' number collected, so any mismatch returns False and lets the owning transaction be
            ' rolled back.
            Cmd = "DELETE FROM tm_ticket_sched WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND CHIAVE IN (" & String.Join(",", ListaChiavi) & ")"
            If New OdbcCommand(Cmd, DBData, DBDataTran).ExecuteNonQuery <> ListaChiavi.Count Then Throw New Exception("er_DELETE_tm_ticket_sched")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Avanzamento"

    ''' <summary>
    ''' Opens a connection without a transaction and returns the computed percentage, or -1 on any
    ''' error.
    ''' </summary>
    Public Function CalcolaPercentualeAvanzamentoTicket(Chiave As Integer) As Integer
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Result As Integer = CalcolaPercentualeAvanzamentoTicket(DBData, Nothing, Chiave)

            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller that holds an open connection but no transaction.
    ''' </summary>
    Public Function CalcolaPercentualeAvanzamentoTicket(ByRef DBData As OdbcConnection, Chiave As Integer) As Integer
        Try
            Return CalcolaPercentualeAvanzamentoTicket(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Loads the ticket by key and delegates to the Ticket overload; -1 signals that the ticket was
    ''' not found or the calculation failed, and callers test for it with &lt;= -1.
    ''' </summary>
    Public Function CalcolaPercentualeAvanzamentoTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Integer
        Dim ObjTicket As Ticket
        Try
            ObjTicket = RecuperaTicket(DBData, DBDataTran, Chiave)
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Return CalcolaPercentualeAvanzamentoTicket(DBData, DBDataTran, ObjTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Derives the percentage from TipoAvanzamento: Manuale and any unlisted kind return the stored
    ''' Avanzamento, OreEffSuTeo uses the hour ratio, and PercTaskFigli averages the direct
    ''' children.
    ''' </summary>
    Public Function CalcolaPercentualeAvanzamentoTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjTicket As Ticket) As Integer
        Try
            Select Case ObjTicket.TipoAvanzamento
                Case TipoAvanzamento.Manuale
                    Return ObjTicket.Avanzamento
                Case TipoAvanzamento.OreEffSuTeo
                    ' The ratio is capped at 1 before scaling, and zero theoretical hours give 0.
                    ' For 3 effective hours of 4 theoretical the result is 75, for 6 of 4 it is
                    ' 100, and CInt rounds 2 of 3 to 67.
                    Return CInt(If(ObjTicket.OreTeoriche > 0, Math.Min(1, ObjTicket.OreEffettive / ObjTicket.OreTeoriche) * 100, 0))
                Case TipoAvanzamento.PercTaskFigli
                    ' Direct children are read within the same connection and transaction; Nothing
                    ' means the lookup failed.
                    Dim ListaTicket As List(Of Ticket) = RecuperaListaTicketDerivati(DBData, DBDataTran, ObjTicket.Chiave, False, False)
                    If ListaTicket Is Nothing Then Throw New Exception("er_RecuperaListaTicketDerivati_" & ObjTicket.Chiave)

                    ' Starts from the stored value, so a ticket with no children, or whose
                    ' children are all skipped, keeps its current percentage.
                    Dim Result As Integer = ObjTicket.Avanzamento

                    If ListaTicket.Count > 0 Then
                        Dim TotAvanzamento As Decimal = 0, CountTicketCalcolati As Integer = 0

                        For Each ObjTicketFiglio As Ticket In ListaTicket
                            ' A closed child always counts as 100. A child that is not closed,
                            ' uses OreEffSuTeo and has zero theoretical hours is left out of both
                            ' sum and count. Every other child is counted, but only InCorso and
                            ' InAttesa children add their Avanzamento, so any other state counts
                            ' as 0.
                            If ObjTicketFiglio.StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then
                                TotAvanzamento += 100
                            ElseIf ObjTicketFiglio.TipoAvanzamento = TipoAvanzamento.OreEffSuTeo AndAlso ObjTicketFiglio.OreTeoriche = 0 Then
                                Continue For
                            End If

                            CountTicketCalcolati += 1
                            If ObjTicketFiglio.StatoTicket.StatoBase = StatoBaseTicket.InCorso OrElse ObjTicketFiglio.StatoTicket.StatoBase = StatoBaseTicket.InAttesa Then
                                TotAvanzamento += ObjTicketFiglio.Avanzamento
                            End If
                        Next

                        ' The average is floored. A closed child, one InCorso at 40 and a skipped
                        ' zero-hour child give (100 + 40) / 2 = 70; children at 100 and 45 give
                        ' 72.5, returned as 72.
                        If CountTicketCalcolati > 0 Then
                            TotAvanzamento = TotAvanzamento / CountTicketCalcolati
                            Result = CInt(Math.Floor(TotAvanzamento))
                        End If
                    End If

                    Return Result
                Case Else
                    Return ObjTicket.Avanzamento
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Stores an already computed percentage in its own transaction.
    ''' </summary>
    Public Function AggiornaPercentualeAvanzamentoTicket(Chiave As Integer, Avanzamento As Integer) As Boolean
        Dim DBData As New OdbcConnection(Login.DBAziendaString), DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaPercentualeAvanzamentoTicket(DBData, DBDataTran, Chiave, Avanzamento) Then Throw New Exception("er_AggiornaPercentualeAvanzamentoTicket_" & Chiave)

            DBDataTran.Commit() : DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes Avanzamento into dt_ticket for key Chiave. When UsaDittaNuovo is set, the row must
    ''' also have no company or the logged-in one. SetFlag must report 1, otherwise the call returns
    ''' False.
    ''' </summary>
    Public Function AggiornaPercentualeAvanzamentoTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, Avanzamento As Integer) As Boolean
        Try
            Dim StringaWHERE As New Specialized.StringCollection
            StringaWHERE.Add("CHIAVE = " & Chiave)
            ' Apostrophes in the company code are doubled so the SQL literal stays valid, e.g. A'B
            ' becomes A''B.
            If UsaDittaNuovo Then StringaWHERE.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "')")

            If Utility.SetFlag(DBData, DBDataTran, "dt_ticket", Avanzamento, "AVANZAMENTO", StringaWHERE) <> 1 Then Throw New Exception("er_AggiornaPercentualeAvanzamentoTicket_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper that commits the upward recalculation only if every ancestor was updated.
    ''' </summary>
    Public Function RicalcolaAvanzamentiAlberoTicket(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection(Login.DBAziendaString), DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RicalcolaAvanzamentiAlberoTicket(DBData, DBDataTran, Chiave) Then Throw New Exception("er_RicalcolaAvanzamentiAlberoTicket_" & Chiave)

            DBDataTran.Commit() : DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RicalcolaAvanzamentiAlberoTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim ObjTicket As Ticket = RecuperaTicket(DBData, DBDataTran, Chiave)
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Return RicalcolaAvanzamentiAlberoTicket(DBData, DBDataTran, ObjTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Propagates upward only: the ticket passed in is not recalculated. Its origin ticket is
    ''' recomputed and saved, then the same happens for the origin's origin, until a ticket with
    ''' TicketOrigine &lt;= 0 ends the chain.
    ''' </summary>
    Public Function RicalcolaAvanzamentiAlberoTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjTicket As Ticket) As Boolean
        Try
            If ObjTicket.TicketOrigine > 0 Then
                ' Passing the key selects the overload that reloads the parent ticket before
                ' calculating.
                Dim Avanzamento As Integer = CalcolaPercentualeAvanzamentoTicket(DBData, DBDataTran, ObjTicket.TicketOrigine)
                If Avanzamento <= -1 Then Throw New Exception("er_CalcolaPercentualeAvanzamentoTicket_" & ObjTicket.TicketOrigine)

                If Not AggiornaPercentualeAvanzamentoTicket(DBData, DBDataTran, ObjTicket.TicketOrigine, Avanzamento) Then Throw New Exception("er_AggiornaPercentualeAvanzamentoTicket_" & ObjTicket.TicketOrigine)

                ' Recursion through the key overload loads the parent and continues from it, so
                ' the call depth equals the ticket's distance from the root.
                If Not RicalcolaAvanzamentiAlberoTicket(DBData, DBDataTran, ObjTicket.TicketOrigine) Then Throw New Exception("er_RicalcolaAvanzamentiAlberoTicket_" & ObjTicket.TicketOrigine)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes an entire subtree bottom-up: every child subtree is finished first, so the
    ''' children's stored percentages are written before this ticket's own calculation and write.
    ''' </summary>
    Public Function RicalcolaAvanzamentiInteroAlberoTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveTicket As Integer) As Boolean
        Try
            Dim ObjTicket As Ticket = RecuperaTicket(DBData, DBDataTran, ChiaveTicket)
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)

            Dim ListaTicket As List(Of Ticket) = RecuperaListaTicketDerivati(DBData, DBDataTran, ChiaveTicket, False, False)
            If ListaTicket Is Nothing Then Throw New Exception("er_RecuperaListaTicketDerivati_" & ChiaveTicket)

            For Each ObjTicketFiglio As Ticket In ListaTicket
                ' A child without a valid key aborts the whole walk instead of being skipped.
                If ObjTicketFiglio.Chiave <= 0 Then Throw New Exception("er_Figlio_" & ChiaveTicket)

                If Not RicalcolaAvanzamentiInteroAlberoTicket(DBData, DBDataTran, ObjTicketFiglio.Chiave) Then Throw New Exception("er_RicalcolaAvanzamentiInteroAlberoTicket_" & ObjTicketFiglio.Chiave)
            Next

            ' ObjTicket was read before the children were updated; for PercTaskFigli the
            ' calculation fetches the children again instead of relying on that earlier read.
            Dim CalcoloAvanzamento As Integer = CalcolaPercentualeAvanzamentoTicket(DBData, DBDataTran, ObjTicket)
            If CalcoloAvanzamento <= -1 Then Throw New Exception("er_CalcolaPercentualeAvanzamentoTicket_" & ObjTicket.Chiave)

            If Not AggiornaPercentualeAvanzamentoTicket(DBData, DBDataTran, ObjTicket.Chiave, CalcoloAvanzamento) Then Throw New Exception("er_AggiornaPercentualeAvanzamentoTicket_" & ObjTicket.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Ore"

    ''' <summary>
    ''' Standalone wrapper; the hour change and its propagation to ancestors are committed together
    ''' or rolled back together.
    ''' </summary>
    Public Function AggiornaOreTeoricheEffettiveTicket(ChiaveTicket As Integer, OreTeoriche As Decimal, OreEffettive As Decimal,
                                                       OreTeoricheDerivate As Decimal, OreEffettiveDerivate As Decimal) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaOreTeoricheEffettiveTicket(DBData, DBDataTran, ChiaveTicket, OreTeoriche, OreEffettive, OreTeoricheDerivate, OreEffettiveDerivate) Then Throw New Exception("er_InserisciOreTicket_" & ChiaveTicket)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves new own and derived hours on a ticket and carries the net change up the TicketOrigine
    ''' chain. Each pass computes the delta against the values stored before the update, then writes
    ''' the row. It then moves to the parent, whose own hours stay as stored and whose derived hours
    ''' grow by the delta.
    ''' </summary>
    Public Function AggiornaOreTeoricheEffettiveTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                       ChiaveTicket As Integer, OreTeoriche As Decimal, OreEffettive As Decimal,
                                                       OreTeoricheDerivate As Decimal, OreEffettiveDerivate As Decimal) As Boolean
        Try
            Dim ObjTicket As Ticket = RecuperaTicket(DBData, DBDataTran, ChiaveTicket)
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)

            Dim OreTeoricheVariate As Decimal, OreEffettiveVariate As Decimal
            ' The loop continues while there is a parent and the delta is non-zero. Example: a
            ' child's own theoretical hours go from 4 to 6 and its parent has 10 derived hours.
            ' The delta is +2, the parent is rewritten with 12 derived hours, and its own delta is
            ' again +2, so the change reaches the root.
            Do
                OreTeoricheVariate = (OreTeoriche - ObjTicket.OreTeoriche) + (OreTeoricheDerivate - ObjTicket.OreTeoricheDerivate)
                OreEffettiveVariate = (OreEffettive - ObjTicket.OreEffettive) + (OreEffettiveDerivate - ObjTicket.OreEffettiveDerivate)

                Dim Cmd As String = "UPDATE dt_ticket SET PWDATA = CURRENT_TIMESTAMP, PWPROGRAMMA = ?, PWUTENTE = ?,"
                ' Values are rounded to six decimals away from zero, and a comma decimal separator
                ' from the current culture is replaced by a dot, so 1,5 is written as 1.5 in the
                ' SQL text.
                Cmd &= " ORETEORICHE = " & Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
                Cmd &= " ORETEORICHEDERIVATE = " & Math.Round(OreTeoricheDerivate, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
                Cmd &= " OREEFFETTIVE = " & Math.Round(OreEffettive, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
                Cmd &= " OREEFFETTIVEEDERIVATE = " & Math.Round(OreEffettiveDerivate, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                If ObjTicket.TipoAvanzamento = TipoAvanzamento.OreEffSuTeo Then
                    ' Floored ratio capped at 100; with no theoretical hours the ticket is set to
                    ' 100, whereas CalcolaPercentualeAvanzamentoTicket returns 0 in that case.
                    Dim AvanzamentoOre As Decimal = If(OreTeoriche > 0, Math.Floor(Math.Min((OreEffettive / OreTeoriche) * 100, 100)), 100)
                    Cmd &= ", AVANZAMENTO = " & Math.Round(AvanzamentoOre, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                ElseIf ObjTicket.TipoAvanzamento = TipoAvanzamento.PercTaskFigli Then
                    ' Averages AVANZAMENTO over the direct children whose STATO is null or empty,
                    ' filtered by company only when UsaDittaNuovo is set; COALESCE yields 100 when
                    ' no such child exists.
                    Dim CmdFigli As New OdbcCommand("SELECT COALESCE(AVG(AVANZAMENTO),100) FROM dt_ticket WHERE (STATO IS NULL OR STATO = '') " & If(UsaDittaNuovo, " AND (DITTA IS NULL OR DITTA = '' OR DITTA = ?)", "") & " AND TICKETORIGINE = " & ChiaveTicket, DBData, DBDataTran)
                    ' The DITTA parameter is bound only when its placeholder was appended, keeping
                    ' positional binding aligned.
                    If UsaDittaNuovo Then CmdFigli.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                    Dim AvanzamentoFigli As Decimal = CmdFigli.ExecuteScalar
                    Cmd &= ", AVANZAMENTO = " & Math.Round(AvanzamentoFigli, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                End If
                Cmd &= " WHERE CHIAVE = " & ChiaveTicket
                Dim DBDataCmd As New OdbcCommand(Cmd, DBData, DBDataTran)
                ' Placeholder order in Cmd is program then user, matching these two calls.
                DBDataCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                DBDataCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")

                If DBDataCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaOreTeoricheEffettiveTicket_" & ChiaveTicket)

                ' The move to the parent happens after the write; at the root ChiaveTicket becomes
                ' 0 or less and the loop ends.
                ChiaveTicket = ObjTicket.TicketOrigine
                If ChiaveTicket > 0 Then
                    ObjTicket = RecuperaTicket(DBData, DBDataTran, ChiaveTicket)
                    If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)

                    ' The parent's own hours are written back unchanged; only its derived totals
                    ' absorb the child's delta.
                    OreTeoriche = ObjTicket.OreTeoriche : OreEffettive = ObjTicket.OreEffettive
                    OreTeoricheDerivate = ObjTicket.OreTeoricheDerivate + OreTeoricheVariate
                    OreEffettiveDerivate = ObjTicket.OreEffettiveDerivate + OreEffettiveVariate
                End If
            Loop While ChiaveTicket > 0 AndAlso (OreTeoricheVariate <> 0 OrElse OreEffettiveVariate <> 0)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
