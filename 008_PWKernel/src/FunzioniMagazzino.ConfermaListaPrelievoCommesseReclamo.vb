' Confirms stock movement lists for two kinds of origin and provides helpers for list state and
' derived lists. For a pick-up from commesse, each picked quantity is spread over the commessa
' detail rows named on the list row. A stock movement is inserted for each share, and the detail's
' quantity in commessa is lowered by the same amount. For a complaint, the complaint's components
' are deleted and rebuilt from the picked quantities. Functions that receive a connection and
' transaction never commit: they log any exception and return False or Nothing, and rolling back
' is left to the caller, while the overloads without them open their own connection and
' transaction, commit on success and roll back on failure.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized
Partial Public Class FunzioniMagazzino


    ''' <summary>
    ''' Books every picked quantity of every row inside the caller's transaction; reads of products
    ''' and the causale go through DBDataRead, while prelievi and commessa details are read through
    ''' DBData with DBDataTran, so they go through the same connection and transaction as the writes
    ''' made during this call.
    ''' </summary>
    Public Function ConfermaListaMovimentazione_PrelievoCommesse(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjLista As ListaMovimentazione, ListaRighe As System.Collections.ArrayList) As Boolean
        Try
            Dim ObjFunzioniCommessa As New PWKernel.FunzioniCommessa(Login)
            Dim ObjFunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            'recupero causale movimento
            Dim Causale As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, ComportamentoCausale.PrelievoDaCommessaManuale)
            ' Appending "" makes a Nothing code compare as empty, so a missing causale stops the
            ' whole confirmation before anything is written.
            If (Causale.Codice & "").Trim = "" Then Throw New System.Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.PrelievoDaCommessaManuale)

            ' Per prelievo, maps a commessa detail key to the quantity assigned to it; key 0 holds
            ' the part that no detail could absorb.
            Dim PrelieviDaCommesseMap As New Dictionary(Of Integer, Decimal)
            ' Cache of commessa details for the whole call; the in-memory QuantitaInCommessa is
            ' reduced as quantity is assigned, so later rows and prelievi sharing a detail see
            ' what is left, not the stored value.
            Dim DettagliCommessa As New Dictionary(Of Integer, FunzioniCommessa.DettaglioRigaCommessa)
            ' Cache so each product code is loaded once per call.
            Dim Prodotti As New Dictionary(Of String, FunzioniProdotti.Prodotto)

            Dim DettaglioCommessa As FunzioniCommessa.DettaglioRigaCommessa = Nothing
            Dim ObjProdotto As FunzioniProdotti.Prodotto = Nothing
            Dim QuantitaOriginale, QuantitaDaPrelevare As Decimal
            ' Assigning Nothing to a Decimal gives 0.
            QuantitaOriginale = Nothing
            QuantitaDaPrelevare = Nothing

            For Each Riga As RigaListaMovimentazione In ListaRighe
                If Prodotti.ContainsKey(Riga.CodiceProdotto) Then
                    ObjProdotto = Prodotti.Item(Riga.CodiceProdotto)
                Else
                    ObjProdotto = ObjFunzioniProdotti.PrelevaProdotto(DBDataRead, Riga.CodiceProdotto, False, False)
                    If (ObjProdotto.Codice & "").Trim = "" Then Throw New System.Exception("er_PrelevaProdotto_" & Riga.CodiceProdotto)
                    Prodotti.Add(Riga.CodiceProdotto, ObjProdotto)
                End If

                ' Prelievi of the row, grouped and ordered by CHIAVE; Nothing is treated as a
                ' failure, an empty list simply books nothing for the row.
                Dim ListaPrelievi As System.Collections.ArrayList = RecuperaPrelieviListaMovimentazioneRaggruppate(DBData, DBDataTran, Riga.Chiave, "CHIAVE")
                If ListaPrelievi Is Nothing Then Throw New System.Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & Riga.Chiave)
                For Each Pren As PrelievoListaMovimentazione In ListaPrelievi
                    ' Rows with no origin keys skip the distribution and book the whole prelievo
                    ' as one movement under key 0.
                    If (Riga.ListaChiaviRigheOrigine & "").Trim <> "" Then
                        QuantitaOriginale = Pren.Quantita

                        ' Keys are visited in the order written, so earlier details are filled
                        ' first; each part is converted to Integer, and a part that does not
                        ' convert raises and makes the function return False.
                        Dim ChiaviDettagliCommessa() As String = Riga.ListaChiaviRigheOrigine.Split(",")
                        Dim i As Integer = 0
                        Do While i < ChiaviDettagliCommessa.Length
                            Dim ChiaveDettaglioCommessa As Integer = ChiaviDettagliCommessa(i)
                            If DettagliCommessa.ContainsKey(ChiaveDettaglioCommessa) Then
                                DettaglioCommessa = DettagliCommessa.Item(ChiaveDettaglioCommessa)
                            Else
                                DettaglioCommessa = ObjFunzioniCommessa.RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglioCommessa)
                                If DettaglioCommessa.Chiave <= 0 Then Throw New System.Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglioCommessa)
                                DettagliCommessa.Add(ChiaveDettaglioCommessa, DettaglioCommessa)
                            End If

                            ' Details with nothing left in commessa are skipped. Example: prelievo
                            ' 10, keys "5,7", detail 5 holds 4 and detail 7 holds 3: detail 5 gets
                            ' min(4,10)=4 leaving 6, detail 7 gets min(3,6)=3 leaving 3, and the
                            ' remaining 3 goes under key 0, giving three movements of 4, 3 and 3.
                            If DettaglioCommessa.QuantitaInCommessa > 0 Then
                                QuantitaDaPrelevare = Math.Min(DettaglioCommessa.QuantitaInCommessa, QuantitaOriginale)
                                ' A key listed twice on the same row adds to its existing share
                                ' instead of failing on a duplicate Add.
                                If PrelieviDaCommesseMap.ContainsKey(ChiaveDettaglioCommessa) Then
                                    PrelieviDaCommesseMap.Item(ChiaveDettaglioCommessa) += QuantitaDaPrelevare
                                Else
                                    PrelieviDaCommesseMap.Add(ChiaveDettaglioCommessa, QuantitaDaPrelevare)
                                End If

                                DettaglioCommessa.QuantitaInCommessa -= QuantitaDaPrelevare
                                QuantitaOriginale -= QuantitaDaPrelevare

                                ' Writes the reduced quantity back into the cache so the next
                                ' lookup of this key starts from the remainder.
                                DettagliCommessa.Item(ChiaveDettaglioCommessa) = DettaglioCommessa
                            End If

                            ' Stops as soon as the prelievo is fully assigned, leaving later keys
                            ' untouched.
                            If QuantitaOriginale = 0 Then Exit Do
                            i += 1
                        Loop

                        ' Only a positive remainder is booked without a commessa detail; the map
                        ' is empty of key 0 at this point because it is cleared after every
                        ' prelievo.
                        If QuantitaOriginale > 0 Then
                            PrelieviDaCommesseMap.Add(0, QuantitaOriginale)
                        End If
                    Else
                        PrelieviDaCommesseMap.Add(0, Pren.Quantita)
                    End If

                    ' One stock movement per map entry, taken from the prelievo's origin warehouse
                    ' and location and linked to the list row key and the list's origin keys.
                    For Each prel As KeyValuePair(Of Integer, Decimal) In PrelieviDaCommesseMap
                        ' Reset so an entry with no cached detail, such as key 0, does not reuse
                        ' the detail from the previous iteration.
                        DettaglioCommessa = Nothing
                        If DettagliCommessa.ContainsKey(prel.Key) Then
                            DettaglioCommessa = DettagliCommessa.Item(prel.Key)
                        End If
                        Dim ChiaveMovimento As Integer = InserisciMovimentoMagazzino(DBData, DBDataTran, Pren.MagazzinoOrigine, ObjProdotto.Codice, Causale, Riga.UM, prel.Value, 0, ObjLista.DataMovimenti, "", "", 0, DettaglioCommessa.Chiave, 0, 0, "", 0, TipoDDT.Generico, 0, 0, "", 0, TipoOrdine.Generico, 0, 0, TipoFattura.Generico, "", 0, ObjLista.ChiaviOrigine, DettaglioCommessa.Chiave, 0, ObjProdotto.VoceDiCosto, 0, 0, 0, 0, "", "", Pren.UbicazioneOrigine, Riga.Chiave)
                        If ChiaveMovimento <= 0 Then Throw New System.Exception("er_InserisciMovimentoMagazzino")

                        ' The commessa quantity is lowered by the booked amount only for entries
                        ' tied to a real detail; remainder entries produce just the movement.
                        If DettaglioCommessa.Chiave > 0 Then
                            If Not ObjFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, DettaglioCommessa.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, -prel.Value) Then Throw New System.Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & DettaglioCommessa.Chiave)
                        End If

                    Next
                    ' Clearing is required before the next prelievo: otherwise its entries would
                    ' be booked again and a second Add of key 0 would raise.
                    PrelieviDaCommesseMap.Clear()
                Next
            Next

            Return True

        Catch ex As Exception
            ' The exception is logged and swallowed; nothing is rolled back here, so the caller
            ' must roll back DBDataTran when False comes back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the component list of the complaint referenced by the list's origin keys: existing
    ''' components are deleted first, then one component is inserted per prelievo, all within the
    ''' caller's transaction.
    ''' </summary>
    Public Function ConfermaListaMovimentazione_ComponentiReclamo(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjLista As ListaMovimentazione, ListaRighe As System.Collections.ArrayList) As Boolean
        Try
            Dim ObjFunzioniReclami As New PWKernel.FunzioniReclami(Login, Nothing)
            Dim ObjFunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim ObjFunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)

            ' Cache of lot headers by key, so each lot is read once per call.
            Dim LottiInterni As New Dictionary(Of Integer, FunzioniControlloQualita.TestataLotto)
            Dim TestataLotto As FunzioniControlloQualita.TestataLotto = Nothing

            'recupero reclamo
            Dim objReclamo As FunzioniReclami.Reclamo = ObjFunzioniReclami.RecuperaReclamo(DBDataRead, ObjLista.ChiaviOrigine)
            ' The complaint is read through DBDataRead, outside the transaction; a non-positive
            ' key means it was not found.
            If objReclamo.Chiave <= 0 Then Throw New System.Exception("er_RecuperaReclamo_" & ObjLista.ChiaviOrigine)
            Dim ListaComponenti As System.Collections.ArrayList = ObjFunzioniReclami.RecuperaComponentiReclamo(DBDataRead, objReclamo.Chiave)
            If ListaComponenti Is Nothing Then Throw New System.Exception("er_RecuperaComponentiReclamo_" & objReclamo.Chiave)

            ' All current components are removed, so a confirmation replaces the previous set
            ' instead of adding to it.
            For Each obj As FunzioniReclami.ComponenteReclamo In ListaComponenti
                If Not ObjFunzioniReclami.EliminaComponenteReclamo(DBData, DBDataTran, obj.Chiave) Then Throw New System.Exception("er_EliminaComponenteReclamo_" & obj.Chiave)
            Next

            For Each Riga As RigaListaMovimentazione In ListaRighe
                ' Rows whose origin is this complaint (positive key) are deliberately skipped;
                ' only the other rows produce components.
                If (Riga.TipoListaChiaviOrigine = TipoListaChiaviOrigine.ChiaveReclamo AndAlso Riga.ChiaveOrigine > 0) Then

                Else
                    Dim ListaPrelievi As System.Collections.ArrayList = RecuperaPrelieviListaMovimentazioneRaggruppate(DBData, DBDataTran, Riga.Chiave, "CHIAVE")
                    If ListaPrelievi Is Nothing Then Throw New System.Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & Riga.Chiave)

                    For Each Pr As PrelievoListaMovimentazione In ListaPrelievi
                        ' Reset per prelievo so a prelievo without a lot does not inherit the
                        ' previous one's lot.
                        TestataLotto = Nothing
                        ' Only a positive lot key triggers a lookup; TryGetValue fills
                        ' TestataLotto from the cache when present.
                        If Pr.ChiaveTestataLotto > 0 Then
                            If Not LottiInterni.TryGetValue(Pr.ChiaveTestataLotto, TestataLotto) Then
                                TestataLotto = ObjFunzioniControlloQualita.RecuperaTestataLotto(DBDataRead, Pr.ChiaveTestataLotto)
                                If TestataLotto.Chiave <= 0 Then Throw New System.Exception("er_RecuperaTestataLotto_" & Pr.ChiaveTestataLotto)
                                LottiInterni.Add(Pr.ChiaveTestataLotto, TestataLotto)
                            End If
                        End If
                        ' The component gets the row's product, the lot key and internal lot code,
                        ' and the prelievo quantity.
                        If Not ObjFunzioniReclami.InserisciComponenteReclamo(DBData, DBDataTran, objReclamo.Chiave, "", Riga.CodiceProdotto, TestataLotto.Chiave, TestataLotto.LottoInterno, Pr.Quantita) Then Throw New System.Exception("er_InserisciComponenteReclamo_" & Pr.Chiave)
                    Next
                End If
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone version: opens its own connection and transaction, and commits only if the flag
    ''' update succeeds.
    ''' </summary>
    Public Function SettaFlagInviataLista(ChiaveLista As Integer, NewStato As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction

            If Not SettaFlagInviataLista(DBdata, DBDataTran, ChiaveLista, NewStato) Then Throw New System.Exception("er_SettaFlagInviato_" & ChiaveLista)

            DBDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if opening or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every exit path, including after an exception or an early
            ' Return.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the INVIATO flag of one row of dt_maga_list, identified by CHIAVE, inside the caller's
    ''' transaction.
    ''' </summary>
    Public Function SettaFlagInviataLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveLista As Integer, NewStato As Boolean) As Boolean
        Try
            Dim ClausolaWhere As New System.Collections.Specialized.StringCollection
            ClausolaWhere.Add("CHIAVE=" & ChiaveLista)

            ' Any result other than 1 is treated as failure, so a missing list fails as well as an
            ' unexpected multi-row match.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_list", NewStato, "INVIATO", ClausolaWhere) <> 1 Then
                Throw New System.Exception("er_SetFlag")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone version: opens its own connection and transaction around the key-based check and
    ''' commits it.
    ''' </summary>
    Public Function ControllaListaPadre(ChiaveListaPadre As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction

            If Not ControllaListaPadre(DBdata, DBDataTran, ChiaveListaPadre) Then Throw New System.Exception("er_ControllaListaPadre_" & ChiaveListaPadre)

            DBDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the parent list by key, then delegates to the overload taking the list object; a
    ''' non-positive key on the loaded list means it was not found.
    ''' </summary>
    Public Function ControllaListaPadre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveListaPadre As Integer) As Boolean
        Try
            Dim ObjLista As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, ChiaveListaPadre)
            If ObjLista.Chiave <= 0 Then Throw New System.Exception("er_RecuperaListaMovimentazione_" & ChiaveListaPadre)

            If Not ControllaListaPadre(DBdata, DBdataTran, ObjLista) Then Throw New System.Exception("er_ControllaListaPadre_" & ObjLista.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reopens a parent list only when it is waiting: Attesa becomes Aperta, and any other state is
    ''' left as it is and still returns True.
    ''' </summary>
    Public Function ControllaListaPadre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ListaPadre As ListaMovimentazione) As Boolean
        Try
            'controllo se lista padre è in stato attesa
            If ListaPadre.StatoLista = StatoListaMovimentazione.Attesa Then
                If Not SettaStatoListaMovimentazione(DBdata, DBdataTran, ListaPadre.Chiave, StatoListaMovimentazione.Aperta) Then Throw New System.Exception("er_SettaStatoListaMovimentazione_" & ListaPadre.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and returns the derived lists, or Nothing on
    ''' any failure.
    ''' </summary>
    Public Function RecuperaListeDerivate(Chiave As String) As System.Collections.ArrayList
        Dim objConnection As New OdbcConnection
        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            ' Always Nothing here, so the query runs without a transaction.
            Dim Tran As OdbcTransaction = Nothing
            Dim ListaIsp As System.Collections.ArrayList = RecuperaListeDerivate(objConnection, Tran, Chiave)
            objConnection.Close()
            Return ListaIsp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaListeDerivate(ByRef DBdata As OdbcConnection, Chiave As String) As System.Collections.ArrayList
        Try
            Return RecuperaListeDerivate(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the lists whose LISTAORIGINE equals Chiave, with an empty or null STATO and either
    ''' no company or the login's company, ordered by description and number; no match yields an
    ''' empty list, a failure yields Nothing.
    ''' </summary>
    Public Function RecuperaListeDerivate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As String) As System.Collections.ArrayList
        Try
            Dim ArrIspez As New System.Collections.ArrayList
            Dim Sql As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            Sql &= " AND LISTAORIGINE = ?"

            Sql &= " ORDER BY DESCRIZIONE,NUMERO"

            Dim Comando As OdbcCommand = Nothing
            ' The transaction is attached only when given, so the same query serves both
            ' transactional and plain callers.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, not by name, so these parameters must be
            ' added in the order DITTA then LISTAORIGINE; appending "" passes an empty string when
            ' Azienda is Nothing.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@LISTAORIGINE", Chiave)
            Dim Adatep As New OdbcDataAdapter(Comando)
            Dim TabellaD As New DataTable
            Adatep.Fill(TabellaD)

            For Each Row As DataRow In TabellaD.Rows
                ' Each row becomes a ListaMovimentazione through
                ' RiempiStrutturaListaMovimentazione.
                ArrIspez.Add(RiempiStrutturaListaMovimentazione(Row))
            Next
            Return ArrIspez
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone version: wraps the unlock in its own transaction, committed only on success and
    ''' otherwise rolled back.
    ''' </summary>
    Public Function SbloccaListaMovimentazione(Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction

            If Not SbloccaListaMovimentazione(DBdata, DBDataTran, Chiave) Then Throw New System.Exception("er_SbloccaListaMovimentazione_" & Chiave)

            DBDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function SbloccaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            ' Loads the list and its rows, ordered by CHIAVE, inside the transaction, then hands
            ' both to the overload that performs the unlock.
            Dim ObjLista As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, Chiave)

            If ObjLista.Chiave <= 0 Then Throw New System.Exception("er_RecuperaListaMovimentazione_" & Chiave)

            Dim ListaRighe As System.Collections.ArrayList = RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ObjLista.Chiave, False, "CHIAVE", Nothing)
            ' Nothing means the rows could not be read; an empty list is passed on unchanged.
            If ListaRighe Is Nothing Then Throw New System.Exception("er_RecuperaRigheListaMovimentazione_" & ObjLista.Chiave)

            If Not SbloccaListaMovimentazione(DBdata, DBdataTran, ObjLista, ListaRighe) Then Throw New System.Exception("er_SbloccaListaMovimentazione_" & ObjLista.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
