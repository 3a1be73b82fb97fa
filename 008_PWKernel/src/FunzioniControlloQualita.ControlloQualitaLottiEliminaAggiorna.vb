' Deletes a lot quality-control record with everything hanging off it, recomputes a control's
' checked and defective quantities, and sets a control's outcome, all over ODBC.
' EliminaControlloQualitaLotti and the three-argument AggiornaControlloQualitaLotti work inside a
' connection and transaction the caller supplies and never commit or roll back. The
' single-argument AggiornaControlloQualitaLotti and the SettaEsitoControlloQualitaLotti wrapper
' open their own connection and transaction, delegate, and commit only when the inner call returns
' True. Every method catches its exceptions, logs them with the current user and returns False, so
' callers must test the Boolean.
Imports System.Data.Odbc
Imports TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniControlloQualita

#Region "PRIVATE"

    ''' <summary>
    ''' Each failing step throws an "er_..." code that the Catch below logs before returning False.
    ''' Rows deleted before the failure stay deleted in the caller's transaction, so a caller that
    ''' gets False must roll back rather than commit.
    ''' </summary>
    Public Function EliminaControlloQualitaLotti(ByRef DBdata As OdbcConnection, _
                                                 ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal ChiaveControllo As Integer) As Boolean
        Try

            Dim ControlloQ As FunzioniControlloQualita.ControlloQualitaLotti
            Dim ListaCampioni As ArrayList
            Dim ListaAnalisi As ArrayList
            Dim ListaCampoPrecedenti As Specialized.StringCollection

            'Leggo il controllo di qualità
            ControlloQ = RecuperaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControllo)
            ' A key of zero or less is taken to mean the control was not found, so nothing is
            ' deleted.
            If ControlloQ.Chiave <= 0 Then Throw New Exception("er_ControlloOrigine_" & ChiaveControllo)

            'Se il controllo qualità prevedeva il trasferimento del collaudato in un magazzino, devo eliminare il movimento
            If Trim(ControlloQ.MagazzinoDestinazione) <> "" Then
                Dim Funzionimagazzino As FunzioniMagazzino
                Dim InfoMagazzino As FunzioniMagazzino.Magazzino
                Dim Giacenza As FunzioniControlloQualita.GiacenzaLotto
                Dim MagazzinoCollaudo As String
                Dim QtaDisponibile As Decimal
                Dim ListaPrecedente As ArrayList
                Dim MovBase As FunzioniMagazzino.MovimentoMagazzino
                Dim ElencoMagazzini As ArrayList
                Dim Elemento_MagazzinoSubordinato As FunzioniMagazzino.MovimentoMagazzino

                ' This block runs only when the control sent the checked goods to a destination
                ' warehouse; the movements derived from that transfer must be undone before the
                ' control disappears.
                Funzionimagazzino = New FunzioniMagazzino(Login)

                'Leggo informazioni sul magazzino destinazione
                InfoMagazzino = Funzionimagazzino.RecuperaInformazioniMazzino(DBdata, DBdataTran, ControlloQ.MagazzinoDestinazione)
                ' An empty code from the lookup means the destination warehouse does not exist,
                ' which aborts the whole deletion.
                If Trim(InfoMagazzino.Codice) = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & ControlloQ.MagazzinoDestinazione)

                'Vado a leggere la giacenza che dovrei avere per eliminare eventualmente un movimento dal magazzino di partenza
                Giacenza = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, _
                                                                              DBdataTran, _
                                                                              ControlloQ.ChiaveTestataLotto, _
                                                                              InfoMagazzino.Codice)
                ' The lot's stock in the destination warehouse must exist; a missing row aborts
                ' rather than silently skipping the movement clean-up.
                If Giacenza.Chiave <= 0 Then Throw New Exception("er_RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino_" & ControlloQ.ChiaveTestataLotto)

                'Cerco questa giacenza per sapere se posso eliminare o no e quindi con che qta sfonda il controllo qualita
                MagazzinoCollaudo = ""
                ' The inspection warehouse is resolved in order: the destination warehouse's own
                ' setting first, then the company parameter MAGAZZINOCOLLAUDO (the & "" turns a
                ' Nothing value into an empty string before Trim), otherwise the deletion fails.
                If Trim(InfoMagazzino.magazzinoCollaudo) <> "" Then
                    MagazzinoCollaudo = InfoMagazzino.magazzinoCollaudo
                ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").Trim <> "" Then
                    MagazzinoCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
                Else
                    Throw New Exception("er_MAGAZZINOCOLLAUDO")
                End If

                'Controllo se posso eliminare lo scarico e da quale magazzino
                QtaDisponibile = Giacenza.QuantitaDisponibile
                ' Movements are undone only while the destination stock shows a positive available
                ' quantity; with zero or negative availability this step is skipped and the
                ' deletion carries on with samples and analyses.
                If QtaDisponibile > 0 Then
                    ListaPrecedente = Funzionimagazzino.RecuperaMovimentiMagazzinoDaChiaveControlloQ(DBdata, DBdataTran, ControlloQ.Chiave)

                    For Each MovBase In ListaPrecedente

                        ' Only loading movements ("+") into the inspection warehouse that are tied
                        ' to this control act as origins; the movements created from them are what
                        ' get deleted, while the origin movement itself is left in place here.
                        If MovBase.Segno = "+" AndAlso MovBase.Magazzino = MagazzinoCollaudo Then

                            ElencoMagazzini = Funzionimagazzino.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, DBdataTran, MovBase.Chiave)

                            'Itero per eliminare i movimenti di scarico dal magazzino di partenza
                            If ElencoMagazzini.Count > 0 Then
                                ' Every movement whose origin key is the loading movement is
                                ' deleted one by one; the first deletion that returns False stops
                                ' the whole procedure with the failing movement's key in the
                                ' message.
                                For Each Elemento_MagazzinoSubordinato In ElencoMagazzini
                                    'Elimino movimenti da magazzino
                                    If Funzionimagazzino.EliminaMovimentoMagazzino(DBdata, _
                                                                                   DBdataTran, _
                                                                                   Elemento_MagazzinoSubordinato.Chiave, _
                                                                                   True, _
                                                                                   True, _
                                                                                   "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino_" & Elemento_MagazzinoSubordinato.Chiave)
                                Next
                            End If

                        End If

                    Next

                End If

            End If

            ' Samples are removed before analyses, each through its own delete routine; an empty
            ' list simply skips the loop.
            ListaCampioni = RecuperaListaCampioniControlloQualitaLotti(DBdata, _
                                                                       DBdataTran, _
                                                                       ChiaveControllo)


            For Each CampioneCQ As FunzioniControlloQualita.CampioneControlloQualitaLotti In ListaCampioni
                'Elimino campione
                If EliminaCampioneControlloQualitaLotti(DBdata, _
                                                        DBdataTran, _
                                                        CampioneCQ.Chiave) = False Then Throw New Exception("er_EliminaCampioneControlloQualitaLotti")
            Next

            ' Analyses of the same control are removed the same way, and any single failure aborts
            ' with a generic code that does not include the analysis key.
            ListaAnalisi = RecuperaListaAnalisiControlloQualitaLotti(DBdata, _
                                                                     DBdataTran, _
                                                                     ChiaveControllo)

            For Each AnalisiCQ As FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                'Elimino analisi
                If EliminaAnalisiControlloQualitaLotti(DBdata, _
                                                       DBdataTran, _
                                                       AnalisiCQ.Chiave) = False Then Throw New Exception("er_EliminaAnalisiControlloQualitaLotti")
            Next

            'Azzero il riferimento al controllo di qualità dal documento di magazzino
            'di scarico merce collaudata
            ListaCampoPrecedenti = New Specialized.StringCollection
            ' For control 42 the condition string is "CHIAVECONTROLLOQ=42"; SetFlag is given table
            ' dt_maga_mov, the value 0 and field CHIAVECONTROLLOQ with this condition, and only a
            ' negative return counts as failure, so zero matching movements is accepted.
            ListaCampoPrecedenti.Add("CHIAVECONTROLLOQ=" & ChiaveControllo)
            If Utility.SetFlag(DBdata, _
                               DBdataTran, _
                               "dt_maga_mov", _
                               0, _
                               "CHIAVECONTROLLOQ", _
                               ListaCampoPrecedenti) < 0 Then Throw New Exception("er_CHIAVECONTROLLOQ")

            ' Only final-production controls put the lot's usage state back; other control types
            ' leave the lot header untouched.
            If ControlloQ.TipoControllo = TipoControllo.FinaleProduzione Then

                Dim NuovoStato_Utilizzo As FunzioniControlloQualita.StatoUtilizzo
                Dim Funzioniprodotti As FunzioniProdotti
                Dim ParametriCQ As FunzioniProdotti.ParametriControlloQualita
                Dim InformazioniLotto As FunzioniControlloQualita.TestataLotto

                ' Inutilizzo is the default and stays in force when the product has no quality
                ' parameters (key zero or less).
                NuovoStato_Utilizzo = FunzioniControlloQualita.StatoUtilizzo.Inutilizzo

                'Imposto lo stato di utilizzo in base ai piani di ispezione
                Funzioniprodotti = New FunzioniProdotti(Login)

                InformazioniLotto = RecuperaTestataLotto(DBdata, DBdataTran, ControlloQ.ChiaveTestataLotto)
                If InformazioniLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & ControlloQ.ChiaveTestataLotto)

                ParametriCQ = Funzioniprodotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, _
                                                                                                 DBdataTran, _
                                                                                                 InformazioniLotto.CodiceProdotto)

                If ParametriCQ.Chiave > 0 Then
                    ' A storage-from-production inspection plan of Normale, Ridotto or Rinforzato
                    ' puts the lot back into NecessitaContrFinale, so it again waits for a final
                    ' check; any other plan value gives Inutilizzo.
                    If ParametriCQ.ControlloQualita_StoccaggioProduzione = FunzioniControlloQualita.PianoIspezione.Normale OrElse
                        ParametriCQ.ControlloQualita_StoccaggioProduzione = FunzioniControlloQualita.PianoIspezione.Ridotto OrElse
                        ParametriCQ.ControlloQualita_StoccaggioProduzione = FunzioniControlloQualita.PianoIspezione.Rinforzato Then
                        'Devo mettere in blocco il lotto/barcode
                        NuovoStato_Utilizzo = FunzioniControlloQualita.StatoUtilizzo.NecessitaContrFinale
                    Else
                        'tolgo lo stato D che è previsto per l'invio dei sotto ad azienda terza
                        NuovoStato_Utilizzo = FunzioniControlloQualita.StatoUtilizzo.Inutilizzo
                    End If
                End If

                ' The lot header is rewritten with its current external lot, dates and requalified
                ' expiry, so only the usage state actually changes.
                If ModificaTestataLotto(DBdata, DBdataTran, InformazioniLotto.Chiave, _
                                        InformazioniLotto.LottoEsterno, _
                                        InformazioniLotto.DataLotto, _
                                        InformazioniLotto.DataScadenza, _
                                        InformazioniLotto.DataScadenzaRiqualificata, _
                                        NuovoStato_Utilizzo) = False Then Throw New Exception("er_ModificaTestataLotto_" & InformazioniLotto.Chiave)


            End If

            'Controllo se la testata del controllo esiste ancora
            Dim sSQL As String
            Dim TotRec As Integer
            Dim Comando As OdbcCommand
            Dim NuoviCampiPrecedenti As System.Collections.Specialized.StringCollection

            ' The key is an Integer concatenated straight into the SQL, so it needs no quoting.
            sSQL = "SELECT COUNT(*) FROM dt_lotti_co" & " WHERE CHIAVE=" & ChiaveControllo
            Comando = New OdbcCommand(sSQL, _
                                      DBdata, _
                                      DBdataTran)
            TotRec = CInt(Comando.ExecuteScalar)

            ' The header is deleted only if it still exists, so a control whose header row is
            ' already gone still ends with True; when it exists, DeleteRecord must report exactly
            ' one row or the whole operation fails.
            If TotRec > 0 Then
                NuoviCampiPrecedenti = New System.Collections.Specialized.StringCollection
                NuoviCampiPrecedenti.Add("CHIAVE=" & ChiaveControllo)

                'Cancello la testata del controllo
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_co", NuoviCampiPrecedenti, True) <> 1 Then _
                          Throw New Exception("er_DeleteRecord_dt_lotti_co_" & ChiaveControllo)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

#Region "PUBLIC"

    ''' <summary>
    ''' Standalone entry point: opens a company-database connection, starts a transaction, delegates
    ''' to the overload below, and commits only when that returns True; a False return is turned
    ''' into an exception so the transaction is rolled back.
    ''' </summary>
    Public Function AggiornaControlloQualitaLotti(ByVal ChiaveControllo As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            'Creo le connessioni di appoggio
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Until this line succeeds DBdataTran stays Nothing, which is why the Catch checks it
            ' before calling Rollback.
            DBdataTran = DBdata.BeginTransaction

            Dim ReturnValue As Boolean
            ReturnValue = AggiornaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControllo)

            If ReturnValue = False Then Throw New Exception("er_AggiornaControlloQualitaLotti")

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            ' Rollback discards the header update when the recalculation fails; the Finally block
            ' below closes the connection on both paths.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'Chiudo le connessioni
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recomputes the header's checked and defective totals from the sample rows of dt_lotti_co_cam
    ''' and stamps the header with the current user, program and timestamp, inside the caller's
    ''' transaction.
    ''' </summary>
    Public Function AggiornaControlloQualitaLotti(ByRef DBdata As OdbcConnection, _
                                                  ByRef DBdataTran As OdbcTransaction, _
                                                  ByVal ChiaveControllo As Integer) As Boolean
        Try

            Dim sSQL As String

            Dim Totale As Decimal
            Dim Comando As OdbcCommand
            Dim Risultato As Object

            'Calcolo quantita controllata
            Totale = 0
            sSQL = "SELECT SUM(QUANTITA) FROM dt_lotti_co_cam" & _
                  " WHERE CHIAVECONTROLLOQUALITA=" & ChiaveControllo
            ' Only samples that already have a non-empty ESITO count as checked; samples still
            ' waiting for an outcome are left out of the total.
            sSQL = sSQL & " AND ESITO<>''"
            Comando = New OdbcCommand(sSQL, _
                                     DBdata, _
                                     DBdataTran)
            Risultato = Comando.ExecuteScalar
            ' SUM returns NULL when no sample matches, which leaves the total at 0; the value is
            ' parsed with the current culture after conversion to text.
            If Risultato IsNot Nothing AndAlso Risultato IsNot DBNull.Value Then Totale = Decimal.Parse(CStr(Risultato))


            'Calcolo quantita difettosa
            Dim QtaDifettosa As Decimal
            QtaDifettosa = 0
            sSQL = "SELECT SUM(QUANTITA) FROM dt_lotti_co_cam" & _
                  " WHERE CHIAVECONTROLLOQUALITA=" & ChiaveControllo
            ' Defective quantity sums samples with outcome N or NF; for samples of 10 with another
            ' non-empty outcome, 5 with N, 3 with NF and 2 with none, checked is 18 and defective
            ' is 8.
            sSQL = sSQL & " AND (ESITO='N' OR ESITO='NF')"
            Comando = New OdbcCommand(sSQL, _
                                     DBdata, _
                                     DBdataTran)
            Risultato = Comando.ExecuteScalar
            If Risultato IsNot Nothing AndAlso Risultato IsNot DBNull.Value Then QtaDifettosa = Decimal.Parse(CStr(Risultato))


            'Aggiorno testata controllo lotti
            sSQL = "UPDATE dt_lotti_co"
            ' Totals are rounded to 6 decimals and any comma is swapped for a dot so a
            ' comma-decimal culture still yields a valid SQL literal: 12,5 becomes 12.5.
            sSQL = sSQL & " SET PWDATA=CURRENT_TIMESTAMP," & _
                             " PWUTENTE=?," & _
                             " PWPROGRAMMA=?," & _
                             " QUANTITACONTROLLATA=" & Math.Round(Totale, 6).ToString.Replace(",", ".") & "," & _
                             " QUANTITADIFETTOSA=" & Math.Round(QtaDifettosa, 6).ToString.Replace(",", ".")
            sSQL = sSQL & " WHERE CHIAVE=" & ChiaveControllo
            Comando = New OdbcCommand(sSQL, _
                                     DBdata, _
                                     DBdataTran)
            ' ODBC binds "?" placeholders by position, not by name, so these two AddWithValue
            ' calls must stay in the same order as PWUTENTE and PWPROGRAMMA in the SET list.
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim TotRec As Integer
            TotRec = Comando.ExecuteNonQuery

            ' Exactly one header row must be updated; zero rows means the control key does not
            ' exist, and the method then reports failure.
            If TotRec <> 1 Then Throw New Exception("er_AggiornaControlloQualitaLotti")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point for setting a control's outcome: two connections are opened on the
    ''' same company database and the transaction is started on the second one, DBdataCFG.
    ''' </summary>
    Public Function SettaEsitoControlloQualitaLotti(ByVal ChiaveControllo As Integer, _
                                                    ByVal QuantitaControllata As Decimal, _
                                                    ByVal Laboratorio As String, _
                                                    ByVal Esito As String, _
                                                    ByVal Osservazione As String, _
                                                    ByVal NotaOsservazione As String, _
                                                    ByVal QuantitaDifettosa As Decimal, _
                                                    ByVal QuantitaRespinta As Decimal, _
                                                    ByVal Azione As String, _
                                                    ByVal UserDipendente As String, _
                                                    ByVal DataEsito As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataCFG As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'Creo la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataCFG.ConnectionString = Login.DBAziendaString
            DBdataCFG.Open()

            ' Only work done through DBdataCFG with this transaction is covered by Commit and
            ' Rollback; DBdata, also handed to the overload, holds no transaction here.
            DBdataTran = DBdataCFG.BeginTransaction

            ' Every argument is passed through unchanged, and a False result is turned into an
            ' exception so the Catch rolls the transaction back.
            If SettaEsitoControlloQualitaLotti(DBdata, _
                                               DBdataCFG, _
                                               DBdataTran, _
                                               ChiaveControllo, _
                                               QuantitaControllata, _
                                               Laboratorio, _
                                               Esito, _
                                               Osservazione, _
                                               NotaOsservazione, _
                                               QuantitaDifettosa, _
                                               QuantitaRespinta, _
                                               Azione, _
                                               UserDipendente, _
                                               DataEsito) = False Then Throw New Exception("er_SettaEsitoControlloQualitaLotti")

            ' Commit happens before either connection is closed, because closing DBdataCFG first
            ' would end the transaction uncommitted.
            DBdataTran.Commit()

            DBdataCFG.Close()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'Chiudo le connessioni
            If DBdataCFG.State <> ConnectionState.Closed Then DBdataCFG.Close()
            ' Both connections are closed here on every path, including the error path, in case an
            ' exception left either of them open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

#End Region

End Class
