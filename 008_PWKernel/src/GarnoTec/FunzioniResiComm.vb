' Edits, deletes, annuls and restores return rows in dt_resi_rows, reads residue records from
' dt_resi_rows_giarim, and moves a return header to the Controllato state once every row's
' quantities have been moved. Most operations come as stacked overloads. The overload without a
' connection opens one from Login.DBAziendaString, begins a transaction and delegates. It commits
' only when the inner overload returns True and rolls back otherwise. Inner overloads catch every
' exception, log it through Utility.LogRecord and return False or Nothing instead of throwing, so
' every caller must test the result. Almost every row change then calls SettaArchiviato with False
' for the owning header inside the same transaction.
Imports PWKernel
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniResiComm


#Region "--Modifica-Elimina--"

    ''' <summary>
    ''' Modifica una riga di reso
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <returns>True se la modifica è avvenuta correttamente</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReso As Integer, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal Quantita As System.Decimal, ByVal QuantitaRicevuta As System.Decimal, ByVal QuantitaAMagazzino As System.Decimal, ByVal QuantitaRottamati As System.Decimal, ByVal QuantitaDaSistemare As System.Decimal, ByVal Nota As String, ByVal Prezzo As System.Decimal, ByVal QuantitaaMagazzinoSpostata As System.Decimal, ByVal QuantitaRottamatiSpostata As System.Decimal, ByVal QuantitaDaSistemareSpostata As System.Decimal) As Boolean

        Try

            Dim SqlStr As String

            ' Builds a single UPDATE for the row picked only by CHIAVERIGA. ChiaveReso is not part
            ' of the filter and is used afterwards only for the header's archived flag. STATO is
            ' forced to an empty string, the same value RipristinaRigaReso writes, so editing a
            ' row also clears the "A" mark written by AnnullaRigaReso.
            SqlStr = "UPDATE dt_resi_rows SET"
            SqlStr += " PWDATA=CURRENT_TIMESTAMP,"
            SqlStr += " PWUTENTE=?,"
            SqlStr += " PWPROGRAMMA=?,"
            SqlStr += " STATO='',"
            SqlStr += " CODICEPRODOTTO=?,"
            ' Decimals are inlined as SQL literals. Rounding to six places and swapping the comma
            ' keeps the literal valid when the current culture uses a comma as decimal separator.
            ' For example, 12.3456789 rounds to 12.345679, prints as "12,345679" under such a
            ' culture and is sent as 12.345679.
            SqlStr += " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SqlStr += " QUANTITARICEVUTA=" & Math.Round(QuantitaRicevuta, 6).ToString.Replace(",", ".") & ","
            SqlStr += " QUANTITAAMAGAZZINO=" & Math.Round(QuantitaAMagazzino, 6).ToString.Replace(",", ".") & ","
            SqlStr += " QUANTITAROTTAMATI=" & Math.Round(QuantitaRottamati, 6).ToString.Replace(",", ".") & ","
            SqlStr += " QUANTITADASISTEMARE=" & Math.Round(QuantitaDaSistemare, 6).ToString.Replace(",", ".") & ","
            SqlStr += " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            ' The note is the only free text inlined into the statement. It goes through
            ' Utility.ValidateString with the StringaDb match type before being wrapped in single
            ' quotes.
            SqlStr += " NOTA='" & Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.StringaDb) & "',"
            SqlStr += " QUANTITAAMAGAZZINOSPOSTATA=" & Math.Round(QuantitaaMagazzinoSpostata, 6).ToString.Replace(",", ".") & ","
            SqlStr += " QUANTITAROTTAMATISPOSTATA=" & Math.Round(QuantitaRottamatiSpostata, 6).ToString.Replace(",", ".") & ","
            SqlStr += " QUANTITADASISTEMARESPOSTATA=" & Math.Round(QuantitaDaSistemareSpostata, 6).ToString.Replace(",", ".")
            SqlStr += " WHERE CHIAVERIGA=" & ChiaveRiga

            ' The command joins the caller's transaction, so this update commits or rolls back
            ' together with the header change below and whatever else the caller has done.
            Dim SQLcomm As New OdbcCommand(SqlStr, DBdata, DBdataTran)
            ' ODBC binds "?" placeholders by position, not by name. These three AddWithValue calls
            ' must stay in the order in which PWUTENTE, PWPROGRAMMA and CODICEPRODOTTO appear in
            ' the SQL. Nothing values are sent as empty strings.
            SQLcomm.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            SQLcomm.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            SQLcomm.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))

            ' Exactly one row must change. An unknown ChiaveRiga updates zero rows, raises an
            ' exception and makes the method return False, leaving the rollback to the caller.
            If SQLcomm.ExecuteNonQuery <> 1 Then Throw New Exception

            ' Marks the owning header as not archived. A failure here also returns False even
            ' though the row UPDATE has already run inside the transaction.
            If Not SettaArchiviato(DBdata, DBdataTran, ChiaveReso, False) Then Throw New Exception("er_ModificaRigaReso_" & ChiaveReso)

            ModificaRigaReso = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaReso = False
        End Try

    End Function

    ''' <summary>
    ''' Elimina la riga di reso
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave riga di reso</param>
    ''' <returns>True se l'eliminazione è stata eseguita con successo</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaReso(ChiaveRiga As Integer) As Boolean

        ' Tran stays Nothing if Open throws, which is why the catch block tests it before calling
        ' Rollback.
        Dim Tran As OdbcTransaction = Nothing

        Using DBdata As New OdbcConnection

            Try

                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()

                Tran = DBdata.BeginTransaction

                ' Delegates to the overload taking a row key. Its False result is turned into an
                ' exception so that the shared catch block rolls back every step.
                If Not EliminaRigaReso(DBdata, Tran, ChiaveRiga) Then Throw New Exception("Er_EliminaRigaReso_" & ChiaveRiga)

                Tran.Commit()

                DBdata.Close()

                Return True

            Catch ex As Exception
                If Tran IsNot Nothing Then Tran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                ' Closes the connection on every exit path, including after a rollback, before
                ' Using disposes it.
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try

        End Using

    End Function

    ''' <summary>
    ''' Elimina la riga di reso
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveRiga">Chiave Riga di reso</param>
    ''' <returns>True se l'eliminazione è stata eseguita correttamente</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRiga As Integer) As Boolean
        Try
            Dim RigaReso As RigaReso

            ' Loads the whole row first because the deletion needs its ChiaveReso and MovConferma,
            ' while the caller supplies only the key.
            RigaReso = RecuperaRigaReso(DBdata, DBdataTran, ChiaveRiga)

            ' A non-positive ChiaveRiga on the loaded row is treated as a row that was not found,
            ' and nothing is deleted.
            If RigaReso.ChiaveRiga <= 0 Then Throw New Exception("er_Riga_" & ChiaveRiga)

            If Not EliminaRigaReso(DBdata, DBdataTran, RigaReso) Then Throw New Exception("er_EliminaRigaReso_" & ChiaveRiga)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes one loaded row and what hangs off it, in this order: the dt_resi_rows record, the
    ''' CHIAVERIGARESO links in dt_ddtfor_rows, the warehouse movements listed in MovConferma, and
    ''' finally the header's archived flag. Every later step reads values from ObJRiga, so the
    ''' record already being gone from the table does not affect them.
    ''' </summary>
    Public Function EliminaRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObJRiga As RigaReso) As Boolean
        Try

            Dim FunzMag As New FunzioniMagazzino(Login)

            Dim Selezione As New StringCollection

            Selezione.Add("CHIAVERIGA=" & ObJRiga.ChiaveRiga)
            ' The delete must remove exactly one record; any other count aborts before links or
            ' movements are touched.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_resi_rows", Selezione, True) <> 1 Then Throw New Exception("Er_EliminaRigaReso_" & ObJRiga.ChiaveRiga)

            Selezione = New StringCollection
            ' Unlike the row delete, the link reset accepts zero affected rows, because only a
            ' negative result from SetFlag counts as failure. A return row that no dt_ddtfor_rows
            ' record points to is therefore still deleted.
            Selezione.Add("CHIAVERIGARESO=" & ObJRiga.ChiaveRiga)
            '##### 18/09/2018 - attenzione!!! Non tutte le transazioni usano i codici... riga, ora usa Utility.SetFlag 0 -> NULL'
            '##### 18/09/2018 - attenzione!!! Non tutte le transazioni usano i codici... riga, ora usa Utility.SetFlag 0 -> NULL'
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_rows", 0, "CHIAVERIGARESO", Selezione) < 0 Then Throw New Exception("ErrDeleteRifRigaResoComm_" & ObJRiga.ChiaveRiga)


            ' MovConferma holds movement keys separated by commas. For example, "105,106" leads to
            ' two deletions, one for 105 and one for 106, while a Nothing or blank value skips
            ' this step. The For Each converts each piece to Integer, so a non-numeric piece
            ' throws and the method returns False.
            If If(ObJRiga.MovConferma, "").Trim <> "" Then
                Dim chiaviMov As String() = If(ObJRiga.MovConferma, "").Trim.Split(","c)
                For Each chiave As Integer In chiaviMov
                    ' Each movement is removed through FunzioniMagazzino on the same connection
                    ' and transaction, so a failed removal is undone together with the row
                    ' deletion when the caller rolls back.
                    If Not FunzMag.EliminaMovimentoMagazzino(DBdata, DBdataTran, chiave, True, False, "") Then Throw New Exception("er_EliminaMovimentoMagazzino" & chiave)
                Next
            End If

            ' Runs once, after the row and its movements are gone, using the header key stored on
            ' the row itself.
            If Not SettaArchiviato(DBdata, DBdataTran, ObJRiga.ChiaveReso, False) Then Throw New Exception("er_SettaArchiviato_" & ObJRiga.ChiaveReso)


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "-- Annullamento --"

    ''' <summary>
    ''' Annulla la riga reso.
    ''' </summary>
    ''' <param name="ChiaveReso">Chiave Reso</param>
    ''' <param name="ChiaveRiga">Chiave Riga</param>
    ''' <returns>True se l'annullamento è avvenuto con successo</returns>
    ''' <remarks></remarks>
    Public Function AnnullaRigaReso(ChiaveReso As Integer, ChiaveRiga As Integer) As Boolean

        Dim Tran As OdbcTransaction = Nothing

        Using DBdata As New OdbcConnection

            Try

                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()

                Tran = DBdata.BeginTransaction

                ' Any False from the inner overload becomes an exception, so the status change and
                ' the header update are rolled back together.
                If Not AnnullaRigaReso(DBdata, Tran, ChiaveReso, ChiaveRiga) Then Throw New Exception("Er_AnnullaRigaReso_" & ChiaveRiga)

                Tran.Commit()

                DBdata.Close()

                Return True

            Catch ex As Exception
                If Tran IsNot Nothing Then Tran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try

        End Using

    End Function

    ''' <summary>
    ''' Annulla la riga reso.
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveReso">Chiave Reso</param>
    ''' <param name="ChiaveRiga">Chiave Riga</param>
    ''' <returns>True se l'annullamento è avvenuto con successo</returns>
    ''' <remarks></remarks>
    Public Function AnnullaRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReso As Integer, ChiaveRiga As Integer) As Boolean
        Try

            Dim Selezione = New StringCollection
            Selezione.Add("CHIAVERIGA='" & ChiaveRiga & "'")
            ' Annulling only sets STATO to "A" on exactly one row. Quantities, MovConferma and the
            ' linked movements stay as they are, which lets RipristinaRigaReso undo it just by
            ' clearing STATO.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_resi_rows", "A", "STATO", Selezione) <> 1 Then Throw New Exception("er_AnnullaRigaReso")

            ' ChiaveReso comes from the caller and is not checked against the header the row
            ' actually belongs to.
            If Not SettaArchiviato(DBdata, DBdataTran, ChiaveReso, False) Then Throw New Exception("er_SettaArchiviato_" & ChiaveReso)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

#End Region


#Region "-- Utility --"

    ''' <summary>
    ''' Writes listaChiaviMov into the MOVCONFERMA column of exactly one row. The delete paths read
    ''' this column back and split it on commas, so the value has to be movement keys joined by
    ''' commas.
    ''' </summary>
    Private Function settaListaMovConferma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRiga As Integer, listaChiaviMov As String) As Boolean
        Try

            Dim Selezione = New StringCollection
            Selezione.Add("CHIAVERIGA=" & ChiaveRiga)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_resi_rows", listaChiaviMov, "MOVCONFERMA", Selezione) <> 1 Then Throw New Exception("er_SetFlag_MOVCONFERMA_" & ChiaveRiga)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

#End Region

#Region "-- Ripristina --"

    ''' <summary>
    ''' Ripristina una riga di reso annullata.
    ''' </summary>
    ''' <param name="ChiaveReso">Chiave Reso</param>
    ''' <param name="ChiaveRiga">Chiave Riga</param>
    ''' <returns>True</returns>
    ''' <remarks></remarks>
    Public Function RipristinaRigaReso(ChiaveReso As Integer, ChiaveRiga As Integer) As Boolean

        Dim Tran As OdbcTransaction = Nothing

        Using DBdata As New OdbcConnection

            Try

                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()

                Tran = DBdata.BeginTransaction

                ' Same wrapper pattern: a False from the inner overload is turned into an
                ' exception that rolls back the transaction.
                If Not RipristinaRigaReso(DBdata, Tran, ChiaveReso, ChiaveRiga) Then Throw New Exception("er_RipristinaRigaReso")

                Tran.Commit()

                DBdata.Close()

                Return True

            Catch ex As Exception
                If Tran IsNot Nothing Then Tran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try

        End Using

    End Function

    ''' <summary>
    ''' Ripristina una riga di reso annullata.
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveReso">Chiave Reso</param>
    ''' <param name="ChiaveRiga">Chiave Riga</param>
    ''' <returns>True</returns>
    ''' <remarks></remarks>
    Public Function RipristinaRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReso As Integer, ChiaveRiga As Integer) As Boolean
        Try

            Dim Selezione = New StringCollection
            Selezione.Add("CHIAVERIGA='" & ChiaveRiga & "'")
            ' Clears STATO to an empty string on exactly one row, reversing the "A" written by
            ' AnnullaRigaReso. Zero or several matching rows count as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_resi_rows", "", "STATO", Selezione) <> 1 Then Throw New Exception("er_RipristinaRigaReso")

            If Not SettaArchiviato(DBdata, DBdataTran, ChiaveReso, False) Then Throw New Exception("ER_SettaArchiviato_" & ChiaveReso)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "-- Elimina Righe Reso --"

    ''' <summary>
    ''' Elimina tutte le righe di reso
    ''' </summary>
    ''' <param name="ChiaveReso">Chiave reso</param>
    ''' <returns>True se l'eliminazione è stata eseguita con successo</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigheReso(ChiaveReso As Integer) As Boolean
        Dim Tran As OdbcTransaction = Nothing


        Using DBdata As New OdbcConnection

            Try

                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()

                Tran = DBdata.BeginTransaction

                ' The inner overload first checks that the header exists, so an unknown ChiaveReso
                ' fails without deleting anything.
                If Not EliminaRigheReso(DBdata, Tran, ChiaveReso) Then Throw New Exception("Er_EliminaRigheReso_" & ChiaveReso)

                Tran.Commit()

                DBdata.Close()

                Return True

            Catch ex As Exception
                If Tran IsNot Nothing Then Tran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Elimina tutte le righe di reso
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveReso">Chiave reso</param>
    ''' <returns>True se l'eliminazione è stata eseguita con successo</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigheReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReso As Integer) As Boolean
        Try
            Dim ObjReso As TestataReso

            ' Loads the header only to confirm it exists. A non-positive Chiave aborts before any
            ' row is touched.
            ObjReso = RecuperaTestataReso(DBdata, DBdataTran, ChiaveReso)

            If ObjReso.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataReso_" & ChiaveReso)

            If Not EliminaRigheReso(DBdata, DBdataTran, ObjReso) Then Throw New Exception("er_EliminaRigheReso_" & ChiaveReso)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Repeats the single-row delete steps for every row of the header and then resets the archived
    ''' flag once at the end.
    ''' </summary>
    Public Function EliminaRigheReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjReso As TestataReso) As Boolean
        Try
            Dim FunzMag As New FunzioniMagazzino(Login)

            Dim Selezione As StringCollection


            ' Rows are fetched once before the loop. A header with no rows skips the loop and
            ' still reaches SettaArchiviato and returns True. A failure partway through leaves the
            ' earlier rows deleted until the caller rolls back.
            For Each Riga As RigaReso In RecuperaRigheReso(DBdata, DBdataTran, ObjReso.Chiave)
                Selezione = New StringCollection
                Selezione.Add("CHIAVERIGA=" & Riga.ChiaveRiga)
                ' Each row must be deleted exactly once; any other count stops the whole loop.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_resi_rows", Selezione, True) <> 1 Then Throw New Exception("Er_EliminaRigaReso_" & Riga.ChiaveRiga)

                Selezione = New StringCollection
                ' As with the single-row delete, clearing these links accepts zero affected rows,
                ' and only a negative result from SetFlag fails.
                Selezione.Add("CHIAVERIGARESO=" & Riga.ChiaveRiga)
                '##### 18/09/2018 - attenzione!!! Non tutte le transazioni usano i codici... riga, ora usa Utility.SetFlag 0 -> NULL'
                '##### 18/09/2018 - attenzione!!! Non tutte le transazioni usano i codici... riga, ora usa Utility.SetFlag 0 -> NULL'
                If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_rows", 0, "CHIAVERIGARESO", Selezione) < 0 Then Throw New Exception("ErrDeleteRifRigaResoComm_" & Riga.ChiaveRiga)

                ' Splits this row's comma-separated movement keys and removes each movement. A
                ' blank or Nothing list skips the step, and a non-numeric piece throws on
                ' conversion to Integer.
                If If(Riga.MovConferma, "").Trim <> "" Then
                    Dim chiaviMov As String() = If(Riga.MovConferma, "").Trim.Split(","c)
                    For Each chiave As Integer In chiaviMov
                        If Not FunzMag.EliminaMovimentoMagazzino(DBdata, DBdataTran, chiave, True, False, "") Then Throw New Exception("er_EliminaMovimentoMagazzino" & chiave)
                    Next
                End If

            Next

            ' Called once for the whole header after all rows are processed, not once per row.
            If Not SettaArchiviato(DBdata, DBdataTran, ObjReso.Chiave, False) Then Throw New Exception("er_SettaArchiviato_" & ObjReso.Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "--Completamento--"

    ''' <summary>
    ''' Controlla ed eventualmente aggiorna lo stato del reso a controllato se tutte le quantità delle righe di reso sono state sistemate a magazzino
    ''' </summary>
    ''' <returns>True se l'aggiornamento dello stato a controllato è avvenuto con successo</returns>
    ''' <remarks></remarks>
    Public Function ControllaCompletamentoRighe(ChiaveReso As Integer, DataMovMagaControllato As Integer) As Boolean
        ' This wrapper creates the connection without Using. The Finally block is what closes it
        ' on every path.
        Dim DBdata As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Tran = DBdata.BeginTransaction

            ' DataMovMagaControllato is passed through untouched; it reaches CambiaStato only if
            ' the rows turn out to be complete.
            If Not ControllaCompletamentoRighe(DBdata, Tran, ChiaveReso, DataMovMagaControllato) Then Throw New Exception("Er_ControllaCompletamentoRighe_" & ChiaveReso)

            Tran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla ed eventualmente aggiorna lo stato del reso a controllato se tutte le quantità delle righe di reso sono state sistemate a magazzino
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <returns>True se l'aggiornamento dello stato a controllato è avvenuto con successo</returns>
    ''' <remarks></remarks>
    Public Function ControllaCompletamentoRighe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReso As Integer, DataMovMagaControllato As Integer) As Boolean
        Try
            Dim ObjReso As TestataReso

            ' Loads the header so that the overload taking TestataReso can pass it to CambiaStato.
            ' A non-positive Chiave means the header was not found.
            ObjReso = RecuperaTestataReso(DBdata, DBdataTran, ChiaveReso)

            If ObjReso.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataReso_" & ChiaveReso)

            If Not ControllaCompletamentoRighe(DBdata, DBdataTran, ObjReso, DataMovMagaControllato) Then Throw New Exception("er_ControllaCompletamentoRighe_" & ChiaveReso)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ControllaCompletamentoRighe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjReso As TestataReso, DataMovMagaControllato As Integer) As Boolean
        ' DBdataStato is a second connection opened apart from the caller's transaction. It is
        ' passed to CambiaStato alongside the transactional connection and is closed in Finally
        ' whatever the outcome.
        Dim DBdataStato As New OdbcConnection
        Try
            DBdataStato.ConnectionString = Login.DBAziendaString
            DBdataStato.Open()

            Dim Righe As ArrayList

            Righe = RecuperaRigheReso(DBdata, DBdataTran, ObjReso.Chiave)

            ' Nothing from RecuperaRigheReso counts as failure. An empty list, however, leaves
            ' Completato True and so moves the header to Controllato.
            If Righe Is Nothing Then Throw New Exception("er_RecuperaRigheReso_" & ObjReso.Chiave)

            Dim Completato As Boolean = True
            For Each riga As RigaReso In Righe
                ' A row is complete when none of the three planned quantities exceeds its moved
                ' counterpart. For example, QuantitaAMagazzino 5 with QuantitaaMagazzinoSpostata 3
                ' makes the row incomplete and stops the scan. Moving more than was planned still
                ' counts as complete.
                If riga.QuantitaAMagazzino > riga.QuantitaaMagazzinoSpostata OrElse riga.QuantitaDaSistemare > riga.QuantitaDaSistemareSpostata OrElse riga.QuantitaRottamati > riga.QuantitaRottamatiSpostata Then
                    Completato = False
                    Exit For
                End If
            Next

            ' True is returned whether or not the state changed. Only a failed lookup, a failed
            ' connection or a failed CambiaStato yields False.
            If Completato Then
                If Not CambiaStato(DBdataStato, DBdata, DBdataTran, ObjReso, StatoReso.Controllato, Nothing, "", False, DataMovMagaControllato) Then Throw New Exception("er_CambiaStato_" & ObjReso.Chiave)
            End If

            DBdataStato.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdataStato.State <> ConnectionState.Closed Then DBdataStato.Close()
        End Try
    End Function

#End Region

#Region "-- Residui --"

    ''' <summary>
    ''' Vengono raggruppati i dati della riga del reso sulla riga dell'ddt di acquisto 
    ''' </summary>
    ''' <param name="RigheDati"></param>
    ''' <returns>Struttura del residuo sulla riga dell'ddt del reso</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaResiduoRigaReso(ByVal RigheDati As IEnumerator(Of DataRow)) As ResiduoRigaReso
        Try
            Dim StrutturaRR As New ResiduoRigaReso

            ' Reads the row the enumerator currently points at, so the caller must have called
            ' MoveNext and got True first. A missing column, or a value that cannot be assigned to
            ' its field, is logged and gives Nothing.
            StrutturaRR.ChiaveReso = RigheDati.Current("CHIAVERESO")
            StrutturaRR.ChiaveRigaReso = RigheDati.Current("CHIAVERIGARESO")
            ' The CHIAVERIGADDTFOR column is stored in the ChiaveDDTFor field.
            StrutturaRR.ChiaveDDTFor = RigheDati.Current("CHIAVERIGADDTFOR")
            StrutturaRR.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            StrutturaRR.Quantita = RigheDati.Current("QUANTITA")
            StrutturaRR.ChiaveTestataLotto = RigheDati.Current("CHIAVETESTATALOTTO")

            Return StrutturaRR
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce struttura di tipo ResiduoRigaReso
    ''' </summary>
    ''' <param name="ChiaveRigaDDT">Chiave riga del DDT del residuo</param>
    ''' <returns>Struttura ResiduoRigaReso</returns>
    ''' <remarks></remarks>
    Public Function RecuperaResiduoRigaReso(ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDT As Integer) As ResiduoRigaReso
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RitornoDatiDaFunzione As ResiduoRigaReso
            Dim DBDataTran As OdbcTransaction = Nothing
            ' Delegates with DBDataTran set to Nothing, so the four-argument overload builds its
            ' command without a transaction on this freshly opened connection.
            RitornoDatiDaFunzione = RecuperaResiduoRigaReso(DBData, DBDataTran, ChiaveRigaReso, ChiaveRigaDDT)

            DBData.Close()

            Return RitornoDatiDaFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Restituisce struttura di tipo ResiduoRigaReso
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="ChiaveRigaReso">Chiave riga di reso</param>
    ''' <param name="ChiaveRigaDDT">Chiave riga DDT</param>
    ''' <returns>Struttura ResiduoRigaReso</returns>
    ''' <remarks></remarks>
    Public Function RecuperaResiduoRigaReso(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDT As Integer) As ResiduoRigaReso
        Try
            ' Passes Nothing as the transaction, so the command runs on the given connection
            ' outside any transaction.
            Return RecuperaResiduoRigaReso(DBdata, Nothing, ChiaveRigaReso, ChiaveRigaDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce struttura di tipo ResiduoRigaReso
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveRigaReso">Chiave riga di reso</param>
    ''' <param name="ChiaveRigaDDT">Chiave riga DDT</param>
    ''' <returns>Struttura RigaReso</returns>
    ''' <remarks></remarks>
    Public Function RecuperaResiduoRigaReso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaReso As Integer, ByVal ChiaveRigaDDT As Integer) As ResiduoRigaReso
        Try
            Dim ResiduoRigaReso As ResiduoRigaReso = Nothing

            ' Both keys are required together; the pair of return row and DDT row selects the
            ' residue records in dt_resi_rows_giarim.
            Dim SQLstring As String = "SELECT * FROM dt_resi_rows_giarim WHERE CHIAVERIGARESO=" & ChiaveRigaReso & " AND CHIAVERIGADDTFOR=" & ChiaveRigaDDT

            Dim myCommand As OdbcCommand = Nothing

            ' OdbcCommand is bound to a transaction only when the caller supplied one. This is
            ' what lets the overloads without a transaction share this code.
            If DBdataTran Is Nothing Then
                myCommand = New OdbcCommand(SQLstring, DBdata)
            Else
                myCommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            End If

            ' Create the DataAdapter & DataTable
            Dim objDA As New OdbcDataAdapter(myCommand)
            Dim objDT As New DataTable()

            objDA.Fill(objDT)

            ' Riempimento delle strutture e restituzione valori

            Dim Enumeratore As IEnumerator(Of DataRow)

            Enumeratore = objDT.Rows.GetEnumerator()

            ' Every matching row is mapped, but each result overwrites the previous one. With
            ' several matches the last row the query returns wins, and with no match the result
            ' stays Nothing.
            Do While Enumeratore.MoveNext
                ResiduoRigaReso = RiempiStrutturaResiduoRigaReso(Enumeratore)
            Loop

            Return ResiduoRigaReso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    Public Function RecuperaListaResiduoDaChiaveReso(ChiaveRigaReso As Integer) As ArrayList
        ' Opens its own connection and delegates to the overload taking a connection and a
        ' transaction, passing no transaction. It returns Nothing if opening the connection or the
        ' delegate throws.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RitornoDatiDaFunzione As ArrayList
            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoDatiDaFunzione = RecuperaListaResiduoDaChiaveReso(DBData, DBDataTran, ChiaveRigaReso)

            DBData.Close()

            Return RitornoDatiDaFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region


End Class
End Namespace
