' Manages dependency links between tickets, stored in dt_ticket_dipe, or in dt_ticket_save_dipe
' when the Modello flag selects the template table. Public entry points that take only keys open
' their own ODBC connection and transaction. They delegate to an overload that takes a
' caller-owned connection and transaction, then commit, or roll back and log on failure; those
' overloads forward to private workers with the Modello flag set. Inserting a dependency first
' requires both tickets to belong to the same tree, then runs a cycle check. The check rebuilds
' the tree's blocking dependencies as a directed graph of ticket start and end points, with the
' candidate link added. Failures surface as short error-code strings, False or stResult.Indefinito
' rather than as exceptions.
Imports TelnoVan
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniTicket

#Region "Dipendenze"
    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits, so the caller
    ''' decides whether the new row persists. Returns an empty string on success, otherwise an error
    ''' code: "er_alberiDiversi" for tickets in different trees, "er_CicloCreato" when the link
    ''' would close a cycle, "er_ControllaCiclicitaDipendenza" when the cycle check cannot decide,
    ''' and "er_InserisciDipendenza" for any exception.
    ''' </summary>
    Public Function InserisciDipendenza(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, _
                                        ByVal ChiaveTicketDipendente As Integer, _
                                        ByVal Tipo As TipoDipendenza, _
                                        ByVal NonBloccante As Boolean, _
                                        ByVal GeneraNotifica As Boolean, _
                                        Optional Modello As Boolean = False) As String
        Try

            ' The tree check runs first; the cycle check loads only the tree under ChiaveTicket's
            ' root ancestor, so a dependent ticket from another tree would bring none of its
            ' stored links into the graph.
            Select Case ControllaAppartenenzaStessoAlbero(DBdata, DBdataTran, ChiaveTicket, ChiaveTicketDipendente, Modello)
                Case stResult.Indefinito
                    ' An undetermined tree result is thrown rather than returned, so the Catch
                    ' below logs it and the caller sees "er_InserisciDipendenza".
                    Throw New Exception("er_ControllaAppartenenzaStessoAlbero_" & ChiaveTicket & "_" & ChiaveTicketDipendente)
                Case stResult.No
                    Return "er_alberiDiversi"
                Case Else
                    Select Case ControllaCiclicitaDipendenza(DBdata, DBdataTran, ChiaveTicket, ChiaveTicketDipendente, Tipo, Modello)
                        ' The cycle check answers No when the new link would create a cycle and Si
                        ' when it would not; Si falls through to the insert.
                        Case stResult.No
                            Return "er_CicloCreato"

                        Case stResult.Si

                        Case stResult.Indefinito
                            Return "er_ControllaCiclicitaDipendenza"

                    End Select


                    'Genero Chiave
                    Dim PrimaryKey As Integer = CInt(New Odbc.OdbcCommand("SELECT (COALESCE(MAX(CHIAVE),0)+1) FROM " & If(Modello, "dt_ticket_save_dipe", "dt_ticket_dipe") & "", DBdata, DBdataTran).ExecuteScalar)

                    ' The key computed just above is the table's current maximum CHIAVE plus one
                    ' (1 on an empty table), read inside the same transaction. The row starts with
                    ' INUSE 0 and records the current user, application tab and timestamp.
                    Dim SQLStr As String = "INSERT INTO " & If(Modello, "dt_ticket_save_dipe", "dt_ticket_dipe") & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,TICKET,TICKETDIPENDENTE,TIPODIPENDENZA,NONBLOCCANTE,GENERANOTIFICA)"
                    ' Single quotes in the user and application names are doubled so each value
                    ' stays inside its SQL string literal.
                    SQLStr &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
                    SQLStr &= "'',"
                    ' With UsaDittaNuovo the row is tagged with the current company; otherwise
                    ' DITTA is empty, which the delete filters below still match through DITTA =
                    ' ''.
                    If UsaDittaNuovo Then
                        SQLStr &= "'" & Replace(Login.Azienda, "'", "''") & "',"
                    Else
                        SQLStr &= "'',"
                    End If
                    SQLStr &= PrimaryKey & ","
                    SQLStr &= ChiaveTicket & ","
                    SQLStr &= ChiaveTicketDipendente & ","
                    ' The enum is concatenated as its underlying numeric value, not its name.
                    SQLStr &= Tipo & ","
                    SQLStr &= Utility.Convert_BooleanToInt(NonBloccante) & ","
                    SQLStr &= Utility.Convert_BooleanToInt(GeneraNotifica) & ")"


                    Dim Comm As New Odbc.OdbcCommand(SQLStr, DBdata, DBdataTran)
                    ' Exactly one affected row is required; any other count goes to the Catch and
                    ' returns "er_InserisciDipendenza".
                    If Comm.ExecuteNonQuery <> 1 Then
                        Throw New Exception
                    End If


            End Select

            ' Reached only after both checks passed and the row was inserted.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_InserisciDipendenza"

        End Try
    End Function

    ''' <summary>
    ''' Runs the single-row delete in its own transaction: commits when the worker succeeds,
    ''' otherwise rolls back, logs and returns False.
    ''' </summary>
    Public Function EliminaDipendenza(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' With three arguments this resolves to the public overload, which forwards with
            ' Modello False, so the live table is used.
            If EliminaDipendenza(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_EliminaDipendenza_" & Chiave)
            End If


            'COMMIT
            DBDataTran.Commit()
            DBData.Close()


            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Closes the connection on the failure paths, where the explicit Close after Commit
            ' was never reached.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Entry point for callers that already own a connection and transaction on the live table;
    ''' nothing is committed here.
    ''' </summary>
    Public Function EliminaDipendenza(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As String) As Boolean
        Return EliminaDipendenza(DBdata, DBdataTran, Chiave, False)
    End Function
    ''' <summary>
    ''' Same flow as EliminaDipendenza, but the worker targets dt_ticket_save_dipe; the exception
    ''' text reuses the EliminaDipendenza code.
    ''' </summary>
    Public Function EliminaDipendenzaModello(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If EliminaDipendenzaModello(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_EliminaDipendenza_" & Chiave)
            End If


            'COMMIT
            DBDataTran.Commit()
            DBData.Close()


            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Template-table counterpart of the overload above, forwarding with Modello True.
    ''' </summary>
    Public Function EliminaDipendenzaModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As String) As Boolean
        Return EliminaDipendenza(DBdata, DBdataTran, Chiave, True)
    End Function
    ''' <summary>
    ''' Deletes one dependency row by key. With UsaDittaNuovo the row must also belong to the
    ''' current company or have no company. Because exactly one deleted row is required, a key that
    ''' matches nothing returns False, just as a database error does.
    ''' </summary>
    Private Function EliminaDipendenza(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As String, ByVal Modello As Boolean) As Boolean
        Try
            Dim StrEmpty As New System.Collections.Specialized.StringCollection
            ' Each entry in the collection is one condition handed to Utility.DeleteRecord.
            StrEmpty.Add("CHIAVE=" & Chiave & "")


            If UsaDittaNuovo Then
                StrEmpty.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")
            End If


            ' The count returned by DeleteRecord must be exactly 1.
            If Utility.DeleteRecord(DBdata, DBdataTran, If(Modello, "dt_ticket_save_dipe", "dt_ticket_dipe"), StrEmpty, True) <> 1 Then
                Throw New Exception("ErrDeleteDipendenza")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper around the bulk delete of every live dependency that involves a ticket,
    ''' with the same commit, rollback and logging pattern as EliminaDipendenza.
    ''' </summary>
    Public Function EliminaTutteDipendenze(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If EliminaTutteDipendenze(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_EliminaTutteDipendenze_" & Chiave)
            End If


            'COMMIT
            DBDataTran.Commit()
            DBData.Close()


            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Caller-owned-transaction entry for the bulk delete on the live table.
    ''' </summary>
    Public Function EliminaTutteDipendenze(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As String) As Boolean
        Return EliminaTutteDipendenze(DBdata, DBdataTran, Chiave, False)
    End Function

    ''' <summary>
    ''' Template-table variant of EliminaTutteDipendenze, with its own connection and transaction.
    ''' </summary>
    Public Function EliminaTutteDipendenzeModello(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If EliminaTutteDipendenzeModello(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_EliminaTutteDipendenze_" & Chiave)
            End If


            'COMMIT
            DBDataTran.Commit()
            DBData.Close()


            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Forwards to the bulk delete worker with Modello True.
    ''' </summary>
    Public Function EliminaTutteDipendenzeModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As String) As Boolean
        Return EliminaTutteDipendenze(DBdata, DBdataTran, Chiave, True)
    End Function

    ''' <summary>
    ''' Removes every dependency in which the ticket appears on either side, as predecessor or as
    ''' dependent.
    ''' </summary>
    Private Function EliminaTutteDipendenze(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As String, ByVal Modello As Boolean) As Boolean
        Try
            Dim StrEmpty As New System.Collections.Specialized.StringCollection
            StrEmpty.Add("(TICKET =" & Chiave & " OR TICKETDIPENDENTE =" & Chiave & ")")

            If UsaDittaNuovo Then
                StrEmpty.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")
            End If


            ' Unlike the single delete, only a negative count is a failure, so a ticket with no
            ' dependencies still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, If(Modello, "dt_ticket_save_dipe", "dt_ticket_dipe"), StrEmpty, True) < 0 Then
                Throw New Exception("ErrDeleteDipendenza")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Runs the template-table cycle check in its own connection and transaction and commits
    ''' afterwards. Any exception rolls back and yields stResult.Indefinito.
    ''' </summary>
    Public Function ControllaCiclicitaDipendenzaModello(ByVal ChiaveModello As Integer, ByVal ChiaveModelloDipendente As Integer, ByVal Tipo As TipoDipendenza) As stResult
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim iRet As stResult = ControllaCiclicitaDipendenzaModello(DBData, DBDataTran, ChiaveModello, ChiaveModelloDipendente, Tipo)


            'COMMIT
            DBDataTran.Commit()
            DBData.Close()


            Return iRet
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Indefinito

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function ControllaCiclicitaDipendenzaModello(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveModello As Integer, ByVal ChiaveModelloDipendente As Integer, ByVal Tipo As TipoDipendenza) As stResult
        ' Fixes Modello to True so the worker reads the template tables.
        Return ControllaCiclicitaDipendenza(DBData, DBDataTran, ChiaveModello, ChiaveModelloDipendente, Tipo, True)
    End Function

    ''' <summary>
    ''' Live-table counterpart of the wrapper above, with the same Indefinito result on any
    ''' exception.
    ''' </summary>
    Public Function ControllaCiclicitaDipendenza(ByVal ChiaveTicket As Integer, ByVal ChiaveTicketDipendente As Integer, ByVal Tipo As TipoDipendenza) As stResult
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction


            Dim iRet As stResult = ControllaCiclicitaDipendenza(DBData, DBDataTran, ChiaveTicket, ChiaveTicketDipendente, Tipo)


            'COMMIT
            DBDataTran.Commit()
            DBData.Close()


            Return iRet
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Indefinito

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function ControllaCiclicitaDipendenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal ChiaveTicketDipendente As Integer, ByVal Tipo As TipoDipendenza) As stResult
        ' Fixes Modello to False so the worker reads dt_ticket_dipe.
        Return ControllaCiclicitaDipendenza(DBData, DBDataTran, ChiaveTicket, ChiaveTicketDipendente, Tipo, False)
    End Function


    ''' <summary>
    ''' Builds a directed graph whose nodes pair a ticket key with Inizio or Fine and whose edges
    ''' are ordering constraints, then asks the graph for cycles. The result is Si when there is no
    ''' cycle, No when there is one, and Indefinito on any error. The candidate dependency exists
    ''' only in memory; nothing is written.
    ''' </summary>
    Private Function ControllaCiclicitaDipendenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal ChiaveTicketDipendente As Integer, ByVal Tipo As TipoDipendenza, ByVal Modello As Boolean) As stResult
        Try


            Dim LstDipendenze As List(Of Dipendenza)


            Dim Grafo As New GrafoOrientato(Of TicketInFi)
            Grafo.InserimentoCreaNodi = True


            'Ticket antenato
            If Modello Then

                ' The graph spans the whole tree below the root ancestor of ChiaveTicket, not just
                ' the two tickets, so indirect chains through other tasks are detected.
                Dim AntenatoRet As TicketSave = RecuperaModelloTicketPadreOrigine(DBData, DBDataTran, ChiaveTicket, False)
                Dim ChiaveTicketPadre As Integer = AntenatoRet.Chiave

                ' A key of zero or less means no ancestor was found; throwing makes the method
                ' return Indefinito.
                If ChiaveTicketPadre <= 0 Then
                    Throw New Exception("er_RecuperaModelloTicketPadreOrigine_" & ChiaveTicket)
                End If


                'Recupero ticket
                Dim LstTaskTmp As List(Of TicketSave) = RecuperaAlberoTaskDerivatiDaModelloProject(DBData, DBDataTran, ChiaveTicketPadre, False, False)

                If LstTaskTmp Is Nothing Then
                    Throw New Exception("er_RecuperaChiaviAlberoTicket_" & ChiaveTicketPadre)
                End If


                'Recupero albero dipendenze ticket come lista di diadi
                Dim SQLStr As String = "SELECT * FROM dt_ticket_save_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
                ' Only blocking dependencies are loaded. The candidate itself is added later
                ' without regard to its NonBloccante flag, so it is always checked.
                SQLStr &= " AND NONBLOCCANTE = 0 "
                ' A row qualifies when either end is in the tree or is the root. Union drops
                ' duplicates; for task keys 5 and 7 under root 3, the list is "5,7,3".
                SQLStr &= " AND ( TICKET IN (" & String.Join(",", (New List(Of Integer)(LstTaskTmp.Select(Function(P) P.Chiave)).Union({ChiaveTicketPadre}))) & ") "
                SQLStr &= " OR TICKETDIPENDENTE IN (" & String.Join(",", (New List(Of Integer)(LstTaskTmp.Select(Function(P) P.Chiave)).Union({ChiaveTicketPadre}))) & "))"

                LstDipendenze = (From R In Utility.GetIEnumerable(DBData, DBDataTran, SQLStr) Select RiempiStrutturaDipendenza(R)).ToList

                ' Each ticket, root included, gets an Inizio-to-Fine edge, so its start precedes
                ' its end and chains that mix start and end points can pass through it.
                Grafo.AggiungiLato(New TicketInFi(ChiaveTicketPadre, TicketInFi.InFi.Inizio), New TicketInFi(ChiaveTicketPadre, TicketInFi.InFi.Fine))

                For Each T In LstTaskTmp
                    Grafo.AggiungiLato(New TicketInFi(T.Chiave, TicketInFi.InFi.Inizio), New TicketInFi(T.Chiave, TicketInFi.InFi.Fine))

                    ' A task with a positive TicketOrigine gets an implied FineFine dependency on
                    ' that ticket, so the link takes part in cycle detection like a stored one.
                    If T.TicketOrigine > 0 Then
                        LstDipendenze.Add(New Dipendenza With {.ChiaveTicket = T.Chiave, .ChiaveTicketDipendente = T.TicketOrigine, .Tipo = TipoDipendenza.FineFine})
                    End If
                Next

            Else

                ' Live-ticket branch: the same steps as the template branch, using the Ticket
                ' helpers and dt_ticket_dipe.
                Dim AntenatoRet As Ticket = RecuperaTicketPadreOrigine(DBData, DBDataTran, ChiaveTicket)
                Dim ChiaveTicketPadre As Integer = AntenatoRet.Chiave

                If ChiaveTicketPadre <= 0 Then
                    Throw New Exception("er_RecuperaTicketPadreOrigine_" & ChiaveTicket)
                End If


                'Recupero ticket
                Dim LstTaskTmp As List(Of Ticket) = RecuperaAlberoTaskDerivatiDaProject(DBData, DBDataTran, ChiaveTicketPadre, False, False)

                If LstTaskTmp Is Nothing Then
                    Throw New Exception("er_RecuperaChiaviAlberoTicket_" & ChiaveTicketPadre)
                End If


                'Recupero albero dipendenze ticket come lista di diadi
                Dim SQLStr As String = "SELECT * FROM dt_ticket_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
                SQLStr &= " AND NONBLOCCANTE = 0 "
                SQLStr &= " AND ( TICKET IN (" & String.Join(",", (New List(Of Integer)(LstTaskTmp.Select(Function(P) P.Chiave)).Union({ChiaveTicketPadre}))) & ") "
                SQLStr &= " OR TICKETDIPENDENTE IN (" & String.Join(",", (New List(Of Integer)(LstTaskTmp.Select(Function(P) P.Chiave)).Union({ChiaveTicketPadre}))) & "))"

                LstDipendenze = (From R In Utility.GetIEnumerable(DBData, DBDataTran, SQLStr) Select RiempiStrutturaDipendenza(R)).ToList

                Grafo.AggiungiLato(New TicketInFi(ChiaveTicketPadre, TicketInFi.InFi.Inizio), New TicketInFi(ChiaveTicketPadre, TicketInFi.InFi.Fine))

                For Each T In LstTaskTmp
                    Grafo.AggiungiLato(New TicketInFi(T.Chiave, TicketInFi.InFi.Inizio), New TicketInFi(T.Chiave, TicketInFi.InFi.Fine))

                    If T.TicketOrigine > 0 Then
                        LstDipendenze.Add(New Dipendenza With {.ChiaveTicket = T.Chiave, .ChiaveTicketDipendente = T.TicketOrigine, .Tipo = TipoDipendenza.FineFine})
                    End If
                Next

            End If


            'Carico la dipendenza da controllare
            LstDipendenze.Add(New Dipendenza With {.ChiaveTicket = ChiaveTicket, .ChiaveTicketDipendente = ChiaveTicketDipendente, .Tipo = Tipo})


            'Carico tutte le dipendenze nel grafo
            For Each D In LstDipendenze
                ' The candidate was appended after all stored and implied links. Each type becomes
                ' one edge: FineFine and FineFinePos give Fine(ticket) to Fine(dependent);
                ' FineInizio gives Inizio(ticket) to Fine(dependent); InizioFine and InizioFinePos
                ' give Fine(ticket) to Inizio(dependent); InizioInizio gives Inizio to Inizio. A
                ' type not listed adds no edge.
                Select Case D.Tipo
                    Case TipoDipendenza.FineFine
                        ' Example: a stored FineFine from 10 to 20 gives Fine(10) to Fine(20). A
                        ' candidate FineFine from 20 to 10 adds Fine(20) to Fine(10), which closes
                        ' a cycle, so the check returns No.
                        Grafo.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Fine))
                    Case TipoDipendenza.FineFinePos
                        Grafo.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Fine))
                    Case TipoDipendenza.FineInizio
                        Grafo.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Inizio), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Fine))
                    Case TipoDipendenza.InizioFine
                        ' Example: a candidate InizioFine from A to B gives Fine(A) to Inizio(B).
                        ' Together with B's own Inizio(B) to Fine(B) edge and a stored FineFine
                        ' from B to A, the path Fine(A), Inizio(B), Fine(B), Fine(A) forms a
                        ' cycle.
                        Grafo.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Inizio))
                    Case TipoDipendenza.InizioFinePos
                        Grafo.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Inizio))
                    Case TipoDipendenza.InizioInizio
                        Grafo.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Inizio), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Inizio))
                End Select
            Next


            'Controllo cicli
            Dim LstNodi As New List(Of TicketInFi)
            ' The list passed to ControllaPresenzaCicli receives the nodes reported for the cycle;
            ' they are logged at Info level, joined by " -> ", before No is returned.
            If Grafo.ControllaPresenzaCicli(LstNodi) = True Then
                Utility.LogRecord("ControlloCicli", String.Join(" -> ", LstNodi), LogLevel.Info, Login.Utente)
                Return stResult.No
            Else
                Return stResult.Si
            End If


        Catch ex As Exception
            ' Any failure, including a missing ancestor or task tree, is logged and reported as
            ' Indefinito; InserisciDipendenza maps that result to
            ' "er_ControllaCiclicitaDipendenza".
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Indefinito

        End Try
    End Function

#End Region

End Class
