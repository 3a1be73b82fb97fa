' Maintains warehouse location movements (dt_maga_ubi_mov) and reads location stock records
' (dt_maga_ubi_gia), keeping stock quantities in step with each deleted or edited movement. Each
' public operation comes as a pair or a chain of overloads: one opens its own ODBC connection and
' transaction, commits on success and rolls back on failure, while the others take the caller's
' connection and transaction and report failure as False after logging. Inner overloads signal
' errors by throwing coded messages that the local Catch logs, so the outermost wrapper decides
' whether everything is rolled back. A movement may point to a linked movement through
' CHIAVEMOVIMENTOCOLLEGATO, and deletion or editing can follow that link one step.
Imports System.Data.Odbc

Partial Public Class FunzioniMagazzino

#Region "Procedure MovimentoUbicazioni"

    ''' <summary>
    ''' Links ChiaveMovimento to ChiaveMovimentoCollegato and can align the last-entry date of the
    ''' stock record on the inbound side. It runs inside the caller's transaction and returns False
    ''' after logging any failure.
    ''' </summary>
    Public Function SettaMovimentoUbicazioneCollegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMovimento As Integer, ByVal ChiaveMovimentoCollegato As Integer, Optional ByVal AggiornaDataIngresso As Boolean = True) As Boolean

        Try

            ' Holds the WHERE conditions handed to Utility.SetFlag; it is cleared before each use
            ' because the same collection serves up to two updates.
            Dim CollCampiRec As New Specialized.StringCollection

            Dim objMovUbi, objMovUbiColl As FunzioniMagazzino.MovimentoUbicazioni
            Dim objGiac, objGiacColl As FunzioniMagazzino.GiacenzaUbicazione

            ' When False, both movements and their stock records are skipped and only the link
            ' column is written.
            If AggiornaDataIngresso Then

                objMovUbi = RecuperaMovimentoUbicazioni(DBdata, DBdataTran, ChiaveMovimento)
                ' Callers treat a Chiave of zero or less as "not found", so each lookup is checked
                ' before its fields are used to find the stock records.
                If objMovUbi.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoUbicazioni_" & ChiaveMovimento)
                objMovUbiColl = RecuperaMovimentoUbicazioni(DBdata, DBdataTran, ChiaveMovimentoCollegato)
                If objMovUbiColl.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoUbicazioni_" & ChiaveMovimentoCollegato)

                objGiac = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, objMovUbi.Magazzino, objMovUbi.Ubicazione, objMovUbi.Prodotto, objMovUbi.ChiaveLotto)
                If objGiac.Chiave <= 0 Then Throw New Exception("er_RecuperaGiacenzaUbicazione_" & objMovUbi.Magazzino & objMovUbi.Ubicazione & "_" & objMovUbi.Prodotto & "_" & objMovUbi.ChiaveLotto)
                objGiacColl = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, objMovUbiColl.Magazzino, objMovUbiColl.Ubicazione, objMovUbiColl.Prodotto, objMovUbiColl.ChiaveLotto)
                If objGiacColl.Chiave <= 0 Then Throw New Exception("er_RecuperaGiacenzaUbicazione_" & objMovUbiColl.Magazzino & objMovUbiColl.Ubicazione & "_" & objMovUbiColl.Prodotto & "_" & objMovUbiColl.ChiaveLotto)

                ' The sign of ChiaveMovimento picks the side whose stock date is overwritten: on
                ' "+" its own stock takes the linked stock's entry date; otherwise the linked
                ' stock takes this one's. Example: stock 10, movement 4 gives 10 - 4 = 6 > 0, so
                ' the date is copied; stock 4, movement 4 gives 0, so the date is copied only if
                ' the other side's date is earlier.
                If objMovUbi.Segno = "+" Then
                    If objGiac.Quantita - objMovUbi.Quantita > 0 OrElse objGiacColl.DataUltimaMovimentazioneIngresso < objGiac.DataUltimaMovimentazioneIngresso Then
                        ' Butto fuori dall'ubicazione la merce tornata a casa, aggiorno però a data movimenatzione ingresso per eventuali situazioni di disponibilità
                        CollCampiRec.Clear()
                        CollCampiRec.Add("CHIAVE=" & objGiac.Chiave)
                        ' The update must touch exactly one stock row; any other count aborts
                        ' before the link is written.
                        If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_ubi_gia", objGiacColl.DataUltimaMovimentazioneIngresso, "DATAULTIMAMOVIMENTAZIONEINGRESSO", CollCampiRec) <> 1 Then Throw New Exception("er_SettaMovimentoUbicazioneCollegato_" & ChiaveMovimento & "_" & ChiaveMovimentoCollegato)
                    End If
                Else
                    ' Mirror of the "+" branch, testing the linked stock's remaining quantity and
                    ' comparing the dates the other way round.
                    If objGiacColl.Quantita - objMovUbiColl.Quantita > 0 OrElse objGiac.DataUltimaMovimentazioneIngresso < objGiacColl.DataUltimaMovimentazioneIngresso Then
                        ' Butto fuori dall'ubicazione la merce tornata a casa, aggiorno però a data movimenatzione ingresso per eventuali situazioni di disponibilità
                        CollCampiRec.Clear()
                        CollCampiRec.Add("CHIAVE=" & objGiacColl.Chiave)
                        If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_ubi_gia", objGiac.DataUltimaMovimentazioneIngresso, "DATAULTIMAMOVIMENTAZIONEINGRESSO", CollCampiRec) <> 1 Then Throw New Exception("er_SettaMovimentoUbicazioneCollegato_" & ChiaveMovimento & "_" & ChiaveMovimentoCollegato)
                    End If
                End If

            End If

            ' The link is written only on ChiaveMovimento's row; the linked movement's own
            ' CHIAVEMOVIMENTOCOLLEGATO is left as it is.
            CollCampiRec.Clear()
            CollCampiRec.Add("CHIAVE=" & ChiaveMovimento)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_ubi_mov", ChiaveMovimentoCollegato, "CHIAVEMOVIMENTOCOLLEGATO", CollCampiRec) <> 1 Then Throw New Exception("er_SettaMovimentoUbicazioneCollegato_" & ChiaveMovimento & "_" & ChiaveMovimentoCollegato)

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point: runs the by-key deletion inside a new transaction so the movement
    ''' row, the stock change, any warehouse movement and any linked movement are undone together if
    ''' one step fails.
    ''' </summary>
    Public Function EliminaMovimentoUbicazioni(ByVal Chiave As Integer, ByVal EliminaMovCollegato As Boolean, ByVal EliminaMovMaga As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBdataTran = DBAzienda.BeginTransaction()

            If Not EliminaMovimentoUbicazioni(DBAzienda, DBdataTran, Chiave, EliminaMovCollegato, EliminaMovMaga) Then Throw New Exception("er_EliminaMovimentoUbicazioni_" & Chiave)

            DBdataTran.Commit()

            DBAzienda.Close()

            Return True

        Catch Err As Exception

            ' The transaction is Nothing when the failure happened while opening the connection,
            ' so there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            ' Closes the connection on every failure path; on success it was already closed after
            ' the commit.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()

        End Try

    End Function

    ''' <summary>
    ''' Loads the movement by key so the object overload has the sign, quantity, location and link
    ''' it needs after the row is gone.
    ''' </summary>
    Public Function EliminaMovimentoUbicazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal EliminaMovCollegato As Boolean, ByVal EliminaMovMaga As Integer) As Boolean

        Try

            Dim objMoviUbi As FunzioniMagazzino.MovimentoUbicazioni
            objMoviUbi = RecuperaMovimentoUbicazioni(DBdata, DBdataTran, Chiave)
            If objMoviUbi.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoUbicazioni_" & Chiave)

            If Not EliminaMovimentoUbicazioni(DBdata, DBdataTran, objMoviUbi, EliminaMovCollegato, EliminaMovMaga) Then Throw New Exception("er_EliminaMovimentoUbicazioni_" & objMoviUbi.Chiave)

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes one movement and undoes its effect: removes the row, optionally removes its
    ''' warehouse movement, reverses its quantity on the location stock and optionally deletes the
    ''' linked movement. Everything uses the caller's transaction.
    ''' </summary>
    Public Function EliminaMovimentoUbicazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjMovOri As FunzioniMagazzino.MovimentoUbicazioni, ByVal EliminaMovCollegato As Boolean, ByVal EliminaMovMaga As Integer) As Boolean

        Try

            Dim Coll As New Specialized.StringCollection
            Coll.Add("CHIAVE=" & ObjMovOri.Chiave)
            ' Deletion must remove exactly one row; otherwise nothing else is touched.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_ubi_mov", Coll, False) <> 1 Then Throw New Exception("er_DeleteRecordMovUbi_" & ObjMovOri.Chiave)

            ' Integer tested as a condition, so any non-zero value, including True passed as -1,
            ' enables removal of the warehouse movement.
            If EliminaMovMaga Then
                If ObjMovOri.ChiaveMovMaga > 0 Then
                    If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, ObjMovOri.ChiaveMovMaga, True, False, "") Then Throw New Exception("er_EliminaMovimentoMagazzino_" & ObjMovOri.ChiaveMovMaga)
                End If
            End If

            ' Reversal follows the stored sign: an inbound quantity of 4 is applied as -4, an
            ' outbound one as +4; any other sign leaves the stock unchanged.
            If ObjMovOri.Segno = "+" Then
                If Not AggiornaGiacenzaUbicazione(DBdata, DBdataTran, ObjMovOri.Magazzino, ObjMovOri.Ubicazione, ObjMovOri.Prodotto, ObjMovOri.ChiaveLotto, ObjMovOri.ChiaveTestataLotto, (-1) * ObjMovOri.Quantita, 0, 0) Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & ObjMovOri.Ubicazione & "_" & ObjMovOri.Prodotto)
            ElseIf ObjMovOri.Segno = "-" Then
                If Not AggiornaGiacenzaUbicazione(DBdata, DBdataTran, ObjMovOri.Magazzino, ObjMovOri.Ubicazione, ObjMovOri.Prodotto, ObjMovOri.ChiaveLotto, ObjMovOri.ChiaveTestataLotto, ObjMovOri.Quantita, 0, 0) Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & ObjMovOri.Ubicazione & "_" & ObjMovOri.Prodotto)
            End If

            ' The linked movement is deleted with EliminaMovCollegato False, so the chain stops
            ' after one step and does not return to this already deleted movement.
            If ObjMovOri.ChiaveMovimentoCollegato > 0 AndAlso EliminaMovCollegato Then
                If Not EliminaMovimentoUbicazioni(DBdata, DBdataTran, ObjMovOri.ChiaveMovimentoCollegato, False, EliminaMovMaga) Then Throw New Exception("er_EliminaMovimentoUbicazioni_" & ObjMovOri.ChiaveMovimentoCollegato)
            End If

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that wraps the list-level deletion in its own transaction, so a
    ''' failure on any movement rolls back all of them.
    ''' </summary>
    Public Function EliminaMovimentoUbicazioniListaMovimentazione(ByVal ChiaveLista As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBdataTran = DBAzienda.BeginTransaction()

            If Not EliminaMovimentoUbicazioniListaMovimentazione(DBAzienda, DBdataTran, ChiaveLista) Then Throw New Exception("er_EliminaMovimentoUbicazioniListaMovimentazione_" & ChiaveLista)

            DBdataTran.Commit()

            DBAzienda.Close()

            Return True

        Catch Err As Exception

            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()

        End Try

    End Function

    ''' <summary>
    ''' Walks the rows of the list, then the pickings of each row, then the movements originating
    ''' from each row and picking pair, deleting each one together with its warehouse movement but
    ''' without following its link.
    ''' </summary>
    Public Function EliminaMovimentoUbicazioniListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer) As Boolean

        Try

            Dim CollTestata As ArrayList = RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ChiaveLista, False, "CHIAVE", Nothing)
            Dim CollRighe As ArrayList
            Dim Collmovi As ArrayList
            Dim objTestata As FunzioniMagazzino.RigaListaMovimentazione
            Dim objPrelievi As FunzioniMagazzino.PrelievoListaMovimentazione
            Dim ObjMovUbiOri As FunzioniMagazzino.MovimentoUbicazioni


            For Each objTestata In CollTestata

                CollRighe = RecuperaPrelieviListaMovimentazione(DBdata, DBdataTran, objTestata.Chiave, "CHIAVE")

                For Each objPrelievi In CollRighe

                    Collmovi = RecuperaMovimentiUbicazioniDaOrigine(DBdata, DBdataTran, objTestata.Chiave, objPrelievi.Chiave)

                    For Each ObjMovUbiOri In Collmovi

                        ' The first failure throws and stops all remaining loops; only the
                        ' caller's rollback undoes movements already deleted in this pass.
                        If Not EliminaMovimentoUbicazioni(DBdata, DBdataTran, ObjMovUbiOri, False, True) Then Throw New Exception("er_EliminaMovimentoUbicazioni_" & ObjMovUbiOri.Chiave)

                    Next

                Next

            Next

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point that runs the edit inside a new transaction, so the movement, its
    ''' stock and any linked movement change together or not at all.
    ''' </summary>
    Public Function ModificaMovimentoUbicazioni(ByVal kMoviUbi As Integer, ByVal DataMovimento As Integer, ByVal Quantita As Decimal, ByVal ModMoviOrigine As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaMovimentoUbicazioni(DBdata, DBdataTran, kMoviUbi, DataMovimento, Quantita, ModMoviOrigine) Then Throw New Exception("er_ModificaMovimentoUbicazioni_" & kMoviUbi)

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch Err As Exception

            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(Err, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Loads the movement and its reason code, which the object overload uses to decide the sign of
    ''' the stock correction.
    ''' </summary>
    Public Function ModificaMovimentoUbicazioni(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kMoviUbi As Integer, ByVal DataMovimento As Integer, ByVal Quantita As Decimal, ByVal ModMoviOrigine As Boolean) As Boolean

        Try

            Dim objMoviUbi As FunzioniMagazzino.MovimentoUbicazioni
            objMoviUbi = RecuperaMovimentoUbicazioni(dbData, dbDataTran, kMoviUbi)
            If objMoviUbi.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoUbicazioni_" & kMoviUbi)
            Dim objCausale As FunzioniMagazzino.CausaliMovimentoMagazzino = RecuperaInformazioniCausaliMovimentoMagazzino(dbData, dbDataTran, objMoviUbi.Causale)
            ' A reason code whose Codice is Nothing or blank is treated as not found and stops the
            ' edit.
            If (objCausale.Codice Is Nothing OrElse objCausale.Codice.Trim = "") Then Throw New Exception("er_objCausale_" & objMoviUbi.Causale)

            If Not ModificaMovimentoUbicazioni(dbData, dbDataTran, objMoviUbi, DataMovimento, Quantita, objCausale, ModMoviOrigine) Then Throw New Exception("er_ModificaMovimentoUbcazioni_" & kMoviUbi)

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Sets the new date and quantity and corrects the location stock by the difference, taking the
    ''' sign from the reason code's AggQuantita rather than the movement's own sign.
    ''' </summary>
    Public Function ModificaMovimentoUbicazioni(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal objMoviUbi As FunzioniMagazzino.MovimentoUbicazioni, ByVal DataMovimento As Integer, ByVal Quantita As Decimal, ByVal objCausale As FunzioniMagazzino.CausaliMovimentoMagazzino, ByVal ModMoviOrigine As Boolean) As Boolean

        Try

            ' The row is rewritten first, but objMoviUbi was loaded before the update and still
            ' holds the old quantity used by the reversal below.
            If Not ModificaMovimentoUbicazioni_dati(dbData, dbDataTran, objMoviUbi.Chiave, DataMovimento, Quantita) Then Throw New Exception("er_ModificaMovimentoUbcazioni_dati_" & objMoviUbi.Chiave)

            ' Old quantity 5, new 8 on a "+" reason code: the stock gets -5 then +8, a net +3; on
            ' "-" it gets +5 then -8, a net -3. Any other value changes only the movement row.
            If objCausale.AggQuantita.Trim = "+" Then

                If Not AggiornaGiacenzaUbicazione(dbData, dbDataTran, objMoviUbi.Magazzino, objMoviUbi.Ubicazione, objMoviUbi.Prodotto, objMoviUbi.ChiaveLotto, objMoviUbi.ChiaveTestataLotto, (-1) * objMoviUbi.Quantita, 0, 0) Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & objMoviUbi.Chiave)
                If Not AggiornaGiacenzaUbicazione(dbData, dbDataTran, objMoviUbi.Magazzino, objMoviUbi.Ubicazione, objMoviUbi.Prodotto, objMoviUbi.ChiaveLotto, objMoviUbi.ChiaveTestataLotto, Quantita, 0, 0) Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & objMoviUbi.Chiave)

            ElseIf objCausale.AggQuantita.Trim = "-" Then

                If Not AggiornaGiacenzaUbicazione(dbData, dbDataTran, objMoviUbi.Magazzino, objMoviUbi.Ubicazione, objMoviUbi.Prodotto, objMoviUbi.ChiaveLotto, objMoviUbi.ChiaveTestataLotto, objMoviUbi.Quantita, 0, 0) Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & objMoviUbi.Chiave)
                If Not AggiornaGiacenzaUbicazione(dbData, dbDataTran, objMoviUbi.Magazzino, objMoviUbi.Ubicazione, objMoviUbi.Prodotto, objMoviUbi.ChiaveLotto, objMoviUbi.ChiaveTestataLotto, (-1) * Quantita, 0, 0) Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & objMoviUbi.Chiave)

            End If

            ' The linked movement gets the same date and quantity; ModMoviOrigine False stops the
            ' recursion after that single step.
            If objMoviUbi.ChiaveMovimentoCollegato > 0 AndAlso ModMoviOrigine Then
                If Not ModificaMovimentoUbicazioni(dbData, dbDataTran, objMoviUbi.ChiaveMovimentoCollegato, DataMovimento, Quantita, False) Then Throw New Exception("er_ModificaMovimentoUbcazioni_" & objMoviUbi.ChiaveMovimentoCollegato)
            End If

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Rewrites date, quantity and audit fields of one movement row; the stock is not touched here.
    ''' </summary>
    Private Function ModificaMovimentoUbicazioni_dati(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kMoviUbi As Integer, ByVal DataMovimento As Integer, ByVal Quantita As Decimal) As Boolean

        Try

            Dim Query As String

            Query = "UPDATE dt_maga_ubi_mov"
            Query = Query & " SET PWDATA=CURRENT_TIMESTAMP,"
            Query = Query & " PWUTENTE=?,"
            Query = Query & " PWPROGRAMMA=?,"
            Query = Query & " DATA=" & DataMovimento & ","
            ' Rounding to 6 decimals and replacing the culture's comma with a dot keeps the
            ' literal valid SQL on systems whose decimal separator is a comma.
            Query = Query & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".")
            Query = Query & " WHERE CHIAVE=" & kMoviUbi

            Dim DbCmd As New Odbc.OdbcCommand(Query, dbData, dbDataTran)
            ' ODBC binds "?" placeholders by position, so these parameters must stay in the same
            ' order as PWUTENTE and PWPROGRAMMA in the query; a missing user or program name is
            ' sent as an empty string.
            DbCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DbCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim iRetConta As Integer = DbCmd.ExecuteNonQuery()

            ' Exactly one updated row is required; zero means the key was not found.
            If iRetConta <> 1 Then Throw New Exception("er_ModificaMovimentoUbcazioni_datiModificaMovimentoUbcazioni_dati")

            Return True

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "Procedure GiacenzaUbicazione"

    ''' <summary>
    ''' Copies the enumerator's current row into a new stock record; the caller must have called
    ''' MoveNext first. On any failure the error is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaGiacenzaUbicazione(ByRef RigheDati As IEnumerator(Of DataRow)) As FunzioniMagazzino.GiacenzaUbicazione

        Try

            Dim strutGiacenzaUbicazione As New FunzioniMagazzino.GiacenzaUbicazione

            strutGiacenzaUbicazione.Chiave = RigheDati.Current.Item("CHIAVE")
            strutGiacenzaUbicazione.Magazzino = RigheDati.Current.Item("MAGAZZINO")
            strutGiacenzaUbicazione.Ubicazione = RigheDati.Current.Item("UBICAZIONE")
            strutGiacenzaUbicazione.Prodotto = RigheDati.Current.Item("PRODOTTO")
            strutGiacenzaUbicazione.ChiaveLotto = RigheDati.Current.Item("CHIAVELOTTO")
            strutGiacenzaUbicazione.ChiaveTestataLotto = RigheDati.Current.Item("CHIAVETESTATALOTTO")
            strutGiacenzaUbicazione.DataUltimaMovimentazioneIngresso = RigheDati.Current.Item("DATAULTIMAMOVIMENTAZIONEINGRESSO")
            strutGiacenzaUbicazione.DataUltimaMovimentazioneUscita = RigheDati.Current.Item("DATAULTIMAMOVIMENTAZIONEUSCITA")

            ' Quantity is read only when STATO, trimmed and upper-cased, is not "A" (a Null STATO
            ' becomes an empty string); for "A" the record keeps its default quantity.
            If (CStr(RigheDati.Current.Item("STATO") & "")).ToString.Trim.ToUpper <> "A" Then strutGiacenzaUbicazione.Quantita = RigheDati.Current.Item("QUANTITA")

            Return strutGiacenzaUbicazione

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads one stock record by key on a fresh connection without a transaction; returns Nothing
    ''' after logging if anything fails.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByVal Chiave As Integer) As FunzioniMagazzino.GiacenzaUbicazione

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim StrGiUbi As FunzioniMagazzino.GiacenzaUbicazione
            StrGiUbi = RecuperaGiacenzaUbicazione(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return StrGiUbi

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    Public Function RecuperaGiacenzaUbicazione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As FunzioniMagazzino.GiacenzaUbicazione

        Try

            ' Delegates with no transaction, so the read runs outside any pending work on this
            ' connection.
            Return RecuperaGiacenzaUbicazione(DBdata, Nothing, Chiave)

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads the stock record with the given key for the current company, or a record with no
    ''' company set.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As FunzioniMagazzino.GiacenzaUbicazione

        Try

            Dim StrutGiacenzeUbicazione As New FunzioniMagazzino.GiacenzaUbicazione

            Dim sSQLS As String = "SELECT * FROM dt_maga_ubi_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            sSQLS = sSQLS & " AND CHIAVE=" & Chiave

            Dim MyComm As OdbcCommand = Nothing
            ' Joining the caller's transaction when one is given lets the read see that
            ' transaction's uncommitted changes to stock rows.
            If DBdataTran Is Nothing Then
                MyComm = New OdbcCommand(sSQLS, DBdata)
            Else
                MyComm = New OdbcCommand(sSQLS, DBdata, DBdataTran)
            End If
            ' A missing company becomes an empty string, which then matches only rows whose DITTA
            ' is Null or empty.
            MyComm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim MyDA As New OdbcDataAdapter(MyComm)
            Dim dbTable As New DataTable
            MyDA.Fill(dbTable)

            ' With several matching rows the last one wins; with none, the freshly constructed
            ' record is returned and callers judge it by its Chiave.
            Dim Righe As IEnumerator = dbTable.Rows.GetEnumerator

            While Righe.MoveNext

                StrutGiacenzeUbicazione = RiempiStrutturaGiacenzaUbicazione(Righe)

            End While

            Return StrutGiacenzeUbicazione

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

End Class
