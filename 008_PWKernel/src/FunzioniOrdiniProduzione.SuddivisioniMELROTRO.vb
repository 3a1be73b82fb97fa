' Splits a production order stored in pdpro00f into extra rows, removes those rows, changes a
' row's quantity, and synchronises two databases in one run. Each operation is a pair of
' overloads: the public one opens a connection from Login.DBAziendaString, begins a transaction,
' calls the overload that takes the connection and transaction, then commits, or rolls back when
' that call returns False or throws. The inner overloads log their own exceptions and return False
' instead of throwing, so several of them can be chained inside one caller's transaction. Rows of
' one order share PDPRG and differ by PDSQF: the first split flags the row with PDSQF 0 as 9999,
' and deleting a single split sets it back to 0 once it is the only row left for that PDPRG.
Imports System.Drawing.Imaging
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports FileManager.FTPManager

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Runs the insert below in its own transaction, so the new row and the flag change on the
    ''' original row are committed or rolled back together.
    ''' </summary>
    Public Function InserisciSuddivisioneOrdineMelrotro(ByVal ChiaveOrd As Integer,
                                                    ByVal Qta As Integer,
                                                    ByVal PrimaSuddivisione As Boolean,
                                                    ByVal MaxSeq As Integer,
                                                    ByVal MaxSeqProd As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Result As Boolean = InserisciSuddivisioneOrdineMelrotro(DBData, DBDataTran, ChiaveOrd, Qta, PrimaSuddivisione, MaxSeq, MaxSeqProd)
            ' The inner overload has already logged and swallowed any exception, so its Boolean is
            ' the only failure signal; throwing here sends control to the rollback, and the
            ' failure is logged a second time.
            If Not Result Then
                Throw New Exception("er_InserisciSuddivisioneOrdineMelrotro")
            End If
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
            ' Reached after Commit, Rollback or an exception thrown by either, so the connection
            ' is closed on every path.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads an existing row of the order, inserts a copy carrying the new quantity, and on the
    ''' first split flags the source row with PDSQF 9999, using the caller's connection and
    ''' transaction.
    ''' </summary>
    Public Function InserisciSuddivisioneOrdineMelrotro(ByRef DBData As OdbcConnection,
                                                    ByRef DBDataTran As OdbcTransaction,
                                                    ByVal ChiaveOrd As Integer,
                                                    ByVal Qta As Integer,
                                                    ByVal PrimaSuddivisione As Boolean,
                                                    ByVal MaxSeq As Integer,
                                                    ByVal MaxSeqProd As Integer) As Boolean
        Try
            ' The sequence selects the source row: PrimaSuddivisione True reads the PDSQF 0 row
            ' that has not been split yet, False reads the row already flagged 9999 by an earlier
            ' first split.
            Dim SeqInizOrd As Integer = 9999
            If PrimaSuddivisione Then
                SeqInizOrd = 0
            End If
            Dim OrdineProduz As OrdineProduzioneMELROTRO = RecuperaOrdineProduzioneMELROTRO(DBData, DBDataTran, ChiaveOrd, SeqInizOrd, "")
            ' A Chiave of 0 or less means no row was found for that key and sequence, which ends
            ' in the exception below.
            If OrdineProduz.Chiave > 0 Then
                ' All fields are copied from the source row except the quantity (Qta), the two
                ' sequence values MaxSeqProd and MaxSeq supplied by the caller, and the
                ' modification date, which becomes today as an eight-digit yyyyMMdd integer.
                Dim ResOrdProd As Integer = InserisciOrdineProduzioneMELROTRO(DBData, DBDataTran, ChiaveOrd, OrdineProduz.Reparto, OrdineProduz.Prodotto, _
                                                           OrdineProduz.DescProd, OrdineProduz.NumeroOrdine, OrdineProduz.NumeroRiga, OrdineProduz.DataOrdineClie, OrdineProduz.DataConsegnaRich, _
                                                           OrdineProduz.CodiceOrdine, OrdineProduz.Lotto, OrdineProduz.CodiceCommessa, OrdineProduz.CodCliente, OrdineProduz.RagioneSocialeClie, _
                                                           OrdineProduz.DataOrdineProd, OrdineProduz.LineaProd, MaxSeqProd, OrdineProduz.DataProduzione, OrdineProduz.ConfermaDef, Qta, 0, OrdineProduz.Disponibilità, OrdineProduz.Scorta, _
                                                           OrdineProduz.DscImballo, OrdineProduz.NrImballi, OrdineProduz.CapacImballi, _
                                                           OrdineProduz.Nota1, OrdineProduz.Nota2, OrdineProduz.Nota3, OrdineProduz.Nota4, OrdineProduz.Nota5, _
                                                           OrdineProduz.ValiditaDB, OrdineProduz.ProdRaffinato, _
                                                           OrdineProduz.SchieraAllergeni, OrdineProduz.SchieraIncompatibilita, OrdineProduz.SchieraImpConsentiti, OrdineProduz.SchieraImpEsclusi, _
                                                           OrdineProduz.RigaValida, OrdineProduz.FlagErrore, OrdineProduz.DescErrore, _
                                                           CInt(DateTime.Now.ToString("yyyyMMdd")), OrdineProduz.OraModifica, OrdineProduz.FlagModificato, _
                                                           OrdineProduz.TollTipColonnaSospesi, OrdineProduz.TooltipCalendario, OrdineProduz.QtaXLotto, OrdineProduz.PresenzaInterm, _
                                                           MaxSeq, "")
                ' A result of zero or less from the insert is treated as failure.
                If ResOrdProd <= 0 Then
                    Throw New Exception("er_InserisciOrdineProduzioneMELROTRO")
                End If
                If PrimaSuddivisione Then
                    'devo resettare il flag 
                    Dim Keys As StringCollection = Nothing
                    Keys = New StringCollection
                    ' The keys still match the source row with PDSQF 0, so only that row gets
                    ' 9999; on later calls PrimaSuddivisione is False and this step is skipped.
                    Keys.Add("PDPRG=" & OrdineProduz.Chiave)
                    Keys.Add("PDSQF=0")
                    ' A result of zero or less means no row was flagged, which fails the whole
                    ' split.
                    If Utility.SetFlag(DBData, DBDataTran, "pdpro00f", 9999, "PDSQF", Keys) <= 0 Then
                        Throw New Exception("er_SetFlag_PDSQF_" & OrdineProduz.Chiave)
                    End If
                End If
            Else
                Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_" & ChiaveOrd)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Wraps the bulk delete below in its own transaction on the Login.DBAziendaString connection,
    ''' the same database the other public overloads open.
    ''' </summary>
    Public Function EliminaSuddivisioniOrdProdMELROTRO_AS400(ByVal ChiaveOrd As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Result As Boolean = EliminaSuddivisioniOrdProdMELROTRO_AS400(DBData, DBDataTran, ChiaveOrd)
            If Not Result Then
                Throw New Exception("er_EliminaSuddivisioniOrdProdMELROTRO_AS400")
            End If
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

    Public Function EliminaSuddivisioniOrdProdMELROTRO_AS400(ByRef DBAS400 As OdbcConnection, ByRef DBAS400Tran As OdbcTransaction, ByVal ChiaveOrd As Integer) As Boolean
        Try
            ' Deletes every row of the order except the 9999 row in one statement, so the original
            ' row survives and keeps its 9999 flag.
            Dim CmdSQL As String = "DELETE FROM lannetia_fil.pdpro00f WHERE"
            CmdSQL += " PDPRG=" & ChiaveOrd & " AND PDSQF<>9999"
            Dim CmdOrdini As New OdbcCommand(CmdSQL, DBAS400, DBAS400Tran)
            Dim Result As Integer = CmdOrdini.ExecuteNonQuery()
            ' Only a negative count is an error; deleting zero rows, as for an order with no
            ' splits, counts as success.
            If Result < 0 Then
                Throw New Exception("er_EliminaSuddivisioniOrdProdMELROTRO_AS400")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all splits of an order in one transaction, so a failure partway leaves every split
    ''' in place.
    ''' </summary>
    Public Function EliminaSuddivisioniOrdProdMELROTRO(ByVal ChiaveOrd As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Result As Boolean = EliminaSuddivisioniOrdProdMELROTRO(DBData, DBDataTran, ChiaveOrd)
            If Not Result Then
                Throw New Exception("er_EliminaSuddivisioniOrdProdMELROTRO")
            End If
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

    Public Function EliminaSuddivisioniOrdProdMELROTRO(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrd As Integer) As Boolean
        Try
            'Cerco le cancellazioni che ci sono su LANNETIA_DAT
            Dim OrdineProduz As OrdineProduzioneMELROTRO = RecuperaOrdineProduzioneMELROTRO(DBData, DBDataTran, ChiaveOrd, 9999, "")
            If OrdineProduz.Chiave > 0 Then
                Dim Keys As StringCollection = Nothing
                ' Splits are deleted one at a time through the single-delete method rather than by
                ' one DELETE, so its reset of the 9999 flag runs after the last one.
                Dim OrdProdLst As ArrayList = RecuperaListaSuddivisioni(DBData, DBDataTran, OrdineProduz.Chiave)
                If OrdProdLst IsNot Nothing AndAlso OrdProdLst IsNot DBNull.Value AndAlso OrdProdLst.Count > 0 Then
                    For Each OrdProd As OrdineProduzioneMELROTRO In OrdProdLst
                        ' Any failed deletion stops the loop and returns False, leaving the
                        ' caller's transaction to undo the earlier deletions.
                        If Not EliminaSingolaSuddivisioneOrdProdMELROTRO(DBData, DBDataTran, OrdProd.Chiave, OrdProd.SequenzaGenerazione) Then
                            Throw New Exception("er_EliminaSingolaSuddivisioneOrdProdMELROTRO_" & OrdProd.Chiave)
                        End If
                    Next
                End If
            Else
                Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_" & ChiaveOrd)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single split in its own transaction, so the deletion and any reset of the flag
    ''' commit together.
    ''' </summary>
    Public Function EliminaSingolaSuddivisioneOrdProdMELROTRO(ByVal ChiaveOrd As Integer, ByVal SeqGenerazione As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Result As Boolean = EliminaSingolaSuddivisioneOrdProdMELROTRO(DBData, DBDataTran, ChiaveOrd, SeqGenerazione)
            If Not Result Then
                Throw New Exception("er_EliminaSingolaSuddivisioneOrdProdMELROTRO")
            End If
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
    ''' Deletes the row with this PDPRG and sequence, then resets the 9999 flag to 0 if that row is
    ''' the only one left; a sequence of 9999 is left alone and still returns True.
    ''' </summary>
    Public Function EliminaSingolaSuddivisioneOrdProdMELROTRO(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrd As Integer, ByVal SeqGenerazione As Integer) As Boolean
        Try
            Dim Keys As StringCollection = Nothing
            Dim ResCanc As Integer = -1
            If SeqGenerazione <> 9999 Then
                Keys = New StringCollection
                Keys.Add("PDPRG=" & ChiaveOrd)
                Keys.Add("PDSQF=" & SeqGenerazione)
                ResCanc = Utility.DeleteRecord(DBData, DBDataTran, "pdpro00f", Keys, True)
                ' A negative result is an error; zero deleted rows is accepted.
                If ResCanc < 0 Then
                    Throw New Exception("er_EliminaOrdProdMelrotro_" & ChiaveOrd & "_Seq_" & SeqGenerazione)
                End If
                ' Counts the rows still sharing this PDPRG. For example, with the 9999 row plus
                ' splits 1 and 2, deleting split 1 leaves 2 rows and nothing changes; deleting
                ' split 2 leaves 1 row and its PDSQF goes from 9999 back to 0.
                Dim Sql As String = "SELECT COUNT(*) from pdpro00f where PDPRG=" & ChiaveOrd
                Dim CmdOrdine As New OdbcCommand(Sql, DBData, DBDataTran)
                Dim res As Object = CmdOrdine.ExecuteScalar()
                If res IsNot Nothing AndAlso res IsNot DBNull.Value AndAlso Integer.Parse(res.ToString) = 1 Then
                    Keys = New StringCollection
                    Keys.Add("PDPRG=" & ChiaveOrd)
                    Keys.Add("PDSQF=9999")
                    ' Keyed on PDSQF=9999, so when the remaining row is not the flagged one
                    ' nothing matches and the call fails.
                    If Utility.SetFlag(DBData, DBDataTran, "pdpro00f", 0, "PDSQF", Keys) <= 0 Then
                        Throw New Exception("er_SetFlag_PDSQF_" & ChiaveOrd)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes a row's quantity in its own transaction.
    ''' </summary>
    Public Function ModificaQtaOrdProdMELROTRO(ByVal ChiaveOrd As Integer, ByVal QtaOrdine As Decimal, ByVal QtaXLotto As Integer, ByVal SeqGenerazione As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Result As Boolean = ModificaQtaOrdProdMELROTRO(DBData, DBDataTran, ChiaveOrd, QtaOrdine, QtaXLotto, SeqGenerazione)
            If Not Result Then
                Throw New Exception("er_ModificaQtaOrdProdMELROTRO")
            End If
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
    ''' Rewrites the ordered quantity (PDORD) and quantity per lot (PDQTL) of one row, stamping the
    ''' current timestamp, user and program; the transaction may be Nothing, and then the command
    ''' runs outside one.
    ''' </summary>
    Public Function ModificaQtaOrdProdMELROTRO(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveOrd As Integer, ByVal QtaOrdine As Decimal, ByVal QtaXLotto As Integer, ByVal SeqGenerazione As Integer) As Boolean
        Try
            Dim CmdSQL As OdbcCommand = Nothing
            Dim SQLUpd As String = "UPDATE pdpro00f SET "
            SQLUpd += "PWDATA=CURRENT_TIMESTAMP,"
            SQLUpd += " PWUTENTE=?,"
            SQLUpd += " PWPROGRAMMA=?,"
            ' Rounds to six decimals and swaps a comma decimal separator for a dot so the SQL
            ' literal is valid under cultures such as Italian: 12.3456789 becomes 12.345679, then
            ' the text "12,345679" becomes "12.345679".
            SQLUpd += " PDORD=" & Math.Round(QtaOrdine, 6).ToString().Replace(",", ".") & ","
            SQLUpd += " PDQTL=" & QtaXLotto
            SQLUpd += " WHERE PDPRG=" & ChiaveOrd & " AND PDSQF=" & SeqGenerazione
            If DBdataTran Is Nothing Then
                CmdSQL = New OdbcCommand(SQLUpd, DBdata)
            Else
                CmdSQL = New OdbcCommand(SQLUpd, DBdata, DBdataTran)
            End If
            ' ODBC binds the ? markers by position, so these two calls must stay in the order of
            ' PWUTENTE then PWPROGRAMMA; the names given are not used for matching, and a Nothing
            ' value is sent as DBNull.
            CmdSQL.Parameters.AddWithValue("@PWUTENTE", If(CObj(Login.Utente), DBNull.Value))
            CmdSQL.Parameters.AddWithValue("@PWPROGRAMMA", If(CObj(Login.ApplicazioneDelTab), DBNull.Value))
            ' Exactly one row must change; zero (no such row) or more than one fails the update.
            If CmdSQL.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaQtaOrdProdMELROTRO" & ChiaveOrd)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections, one from Login.DBAzienda2String and one from Login.DBAziendaString,
    ''' each with its own transaction, and passes both to the overload that does the work.
    ''' </summary>
    Public Function SincronizzaOrdiniAS400(ByVal Reparto As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBAS400 As New OdbcConnection
        Dim DBAS400Tran As OdbcTransaction = Nothing
        Try
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBAS400.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBAS400Tran = DBAS400.BeginTransaction
            Dim Result As Boolean = SincronizzaOrdiniAS400(DBData, DBDataTran, DBAS400, DBAS400Tran, Reparto)
            If Not Result Then
                Throw New Exception("er_SincronizzaOrdiniAS400")
            End If
            ' The two commits are separate steps: the DBData transaction commits first, and if the
            ' AS400 commit then fails, only the AS400 side is rolled back.
            DBDataTran.Commit()
            ' Cleared after the commit so the Catch block does not try to roll back a transaction
            ' that is already committed.
            DBDataTran = Nothing
            DBData.Close()
            DBAS400Tran.Commit()
            DBAS400.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            If DBAS400Tran IsNot Nothing Then
                DBAS400Tran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Each connection is closed on its own, so a failure on one still lets the other
            ' close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBAS400.State <> ConnectionState.Closed Then
                DBAS400.Close()
            End If
        End Try
    End Function

End Class
