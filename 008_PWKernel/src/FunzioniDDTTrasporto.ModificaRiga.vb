' Edits one row of a transport delivery note, then brings the records tied to that row into line
' with the new values: stock movements, subcontracting bill quantities, job quantities and lot
' withdrawals. It finishes by recomputing the note header. ModificaRigaDDTTrasporto sends every
' write through the caller's connection and transaction, and reads product, store and sale reason
' data over a second connection it opens itself, so the caller decides whether all the changes
' commit or roll back. On any error it logs and returns False. AnnullaRigaDDTTrasporto cancels a
' row on its own: it opens a transaction, hands the work to its six-argument overload, and commits
' or rolls back around that call.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTTrasporto

#Region "Righe DDT Trasporto"


    ''' <summary>
    ''' Updates the row identified by Chiave and realigns what depends on it. The stored row is read
    ''' before the UPDATE, so every RigaDDT field below holds the old values and the parameters hold
    ''' the new ones. The path taken depends on the stored row type, the product's traceability
    ''' flag, whether it is a service, whether withdrawals already exist and PrelieviAutomatici.
    ''' Returns True only when every step succeeded. It never commits or rolls back; the caller owns
    ''' DBdataTran and must roll back when False comes back.
    ''' </summary>
    Public Function ModificaRigaDDTTrasporto(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal Chiave As Integer, _
                                          ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                          ByVal UnitaMisura As String, _
                                          ByVal Quantita As Double, _
                                          ByVal MagazzinoOrigine As String, _
                                          ByVal CodiceCommessa As String, _
                                          ByVal DescProdotto As String, _
                                          ByVal Temporanea As Boolean, _
                                          ByVal MagazzinoDestinazione As String, _
                                          ByVal PrelieviAutomatici As Boolean) As Boolean

        Dim appFunzioniProdotti As FunzioniProdotti
        Dim appFunzioniMagazzino As FunzioniMagazzino
        Dim appFunzioniControlloQualita As FunzioniControlloQualita
        Dim appFunzioniAnagrafiche As FunzioniAnagrafiche
        ' Second connection, opened here and closed in Finally. It is used only for lookups and as
        ' the first argument of the insert helpers. It is not enlisted in the caller's
        ' transaction.
        Dim DBTran As OdbcConnection
        Dim RigaDDT As FunzioniDDTTrasporto.RigaDDT
        Dim InformazioniProdotto As FunzioniProdotti.Prodotto
        ' New row weight, scaled from the stored weight in proportion to the new quantity.
        Dim PesoRiga As Decimal

        ' Stays False unless the Try block reaches its Return True.
        ModificaRigaDDTTrasporto = False

        DBTran = New OdbcConnection
        Try

            ' Both connections point at the same company database taken from Login.
            DBTran.ConnectionString = Login.DBAziendaString
            DBTran.Open()

            ' Each helper is built from the same Login, so all of them work against the same
            ' company and user context.
            appFunzioniProdotti = New FunzioniProdotti(Login)
            appFunzioniMagazzino = New FunzioniMagazzino(Login)
            appFunzioniControlloQualita = New FunzioniControlloQualita(Login)
            appFunzioniAnagrafiche = New FunzioniAnagrafiche(Login)

            ' Read through the caller's transaction, so the row is seen as it stands inside that
            ' transaction. The result is a snapshot of the old values that the later steps compare
            ' against.
            RigaDDT = Me.RecuperaRigaDDTTrasporto(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the row was not found. The exception is caught below and
            ' becomes a False return.
            If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTTrasporto")

            ' The product code comes from the stored row, not from a parameter, so this method
            ' never changes the product on a row.
            InformazioniProdotto = appFunzioniProdotti.PrelevaProdotto(DBTran, RigaDDT.Prodotto, False, False)
            ' Appending "" turns a Nothing code into an empty string before Trim, so a missing
            ' product is caught by the blank test instead of a null reference.
            If (InformazioniProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaDDT.Prodotto)

            PesoRiga = 0
            ' Keeps the weight per unit fixed. Example: stored weight 10 for stored quantity 4,
            ' new quantity 6, gives (10/4)*6 = 15. When either stored value is zero or less the
            ' weight is written as 0, which also avoids dividing by zero.
            If RigaDDT.Peso > 0 AndAlso RigaDDT.Quantita > 0 Then PesoRiga = (RigaDDT.Peso / RigaDDT.Quantita) * Quantita

            ' Comment and credit note rows always store quantity 1. This runs after the weight
            ' calculation, so PesoRiga was computed from the quantity passed in.
            If TipoRiga = TipoRigaCicloAttivo.CommentoGenerico Or TipoRiga = TipoRigaCicloAttivo.NotaDiCredito Then
                Quantita = 1
            End If

            'aggiorno i dettagli della riga ddt
            Dim StringaSQL As String
            ' Stamps the row with the current time, user and application, and overwrites its
            ' editable fields. The product, key and note link are never touched.
            StringaSQL = "UPDATE dt_ddttra_rows"
            StringaSQL = StringaSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL = StringaSQL & " PWUTENTE='" & Login.Utente & "',"
            StringaSQL = StringaSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Free-text values pass through Utility.ValidateString before being placed between
            ' quotes in the statement.
            StringaSQL = StringaSQL & " UM='" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            ' Rounded to 4 decimals. Any comma is turned into a dot so the SQL literal parses
            ' whatever the culture's decimal separator, for example 2,5 becomes 2.5.
            StringaSQL = StringaSQL & " QUANTITA=" & Math.Round(Quantita, 4).ToString.Replace(",", ".") & ","
            StringaSQL = StringaSQL & " MAGAZZINOORIGINE='" & Utility.ValidateString(MagazzinoOrigine, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            ' Same rounding and separator handling as the quantity, applied to the scaled weight.
            StringaSQL = StringaSQL & " PESO=" & Math.Round(PesoRiga, 4).ToString.Replace(",", ".") & ","
            StringaSQL = StringaSQL & " CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            StringaSQL = StringaSQL & " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            ' The Boolean is stored as an integer column through Utility.Convert_BooleanToInt.
            StringaSQL = StringaSQL & " TEMPORANEA=" & Utility.Convert_BooleanToInt(Temporanea) & ","
            ' The only value bound as a parameter. ODBC matches parameters by the position of each
            ' ? marker, not by the name given when it is added.
            StringaSQL = StringaSQL & " MAGAZZINODESTINAZIONE=?"
            ' Chiave is an Integer, so it is appended as a plain number.
            StringaSQL = StringaSQL & " WHERE CHIAVE=" & Chiave

            Dim Comando As OdbcCommand
            ' Bound to the caller's connection and transaction, so the update becomes part of the
            ' caller's unit of work.
            Comando = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            ' Appending "" sends an empty string instead of Nothing when no destination store was
            ' given.
            Comando.Parameters.AddWithValue("@MAGAZZINODESTINAZIONE", MagazzinoDestinazione & "")

            ' Exactly one row must change. Zero means the key no longer matches a row, and more
            ' than one would mean the key is not unique.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRigaDDTTrasporto")

            ' Branches on the stored row type, not on the TipoRiga parameter. Rows of any other
            ' type skip all stock handling and go straight to the header update.
            If RigaDDT.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                'prelevo le info del diario per connetermi al magazzino (prodotti normali e servizi)

                Dim InformazioniDiario As FunzioniMagazzino.Magazzino
                Dim TracciabilitaProdotto As Boolean

                ' Store data is looked up with the new origine store passed in. The result is
                ' reused by every stock branch below: location flags, default transport location
                ' and code.
                InformazioniDiario = appFunzioniMagazzino.RecuperaInformazioniMazzino(DBTran, MagazzinoOrigine)
                ' A blank code means the store does not exist, and the whole edit fails.
                If (InformazioniDiario.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & MagazzinoOrigine)

                ' The product's traceability flag chooses between editing existing movements and
                ' rebuilding withdrawals or movements.
                TracciabilitaProdotto = appFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBTran, RigaDDT.Prodotto).Tracciabilita

                ' Untraced products keep their existing movements and only have their quantities
                ' and stores rewritten.
                If Not TracciabilitaProdotto Then 'prodotto non tracciato
                    'AGGIORNO I CARICHI/SCARICHI A MAGAZZINO

                    For Each MovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino In appFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, RigaDDT.ChiaveDDT, TipoDDT.DDTTrasporto, RigaDDT.Chiave)
                        ' Each movement tied to this note row is classified by its reason code. A
                        ' reason that cannot be found aborts the edit.
                        Dim CausaleMovimento As FunzioniMagazzino.CausaliMovimentoMagazzino = appFunzioniMagazzino.RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzino.Causale)
                        If (CausaleMovimento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniCausaliMovimentoMagazzino")
                        ' Loading reasons ("+") get the destination store and unloading reasons
                        ' ("-") get the origine store. Both get the new quantity. Price, date,
                        ' element and lot stay as stored. Reasons with any other sign are left
                        ' unchanged.
                        If CausaleMovimento.AggQuantita.Trim = "+" Then
                            'aggiorno i valori
                            If appFunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, _
                                                                               MovimentoMagazzino.Chiave, _
                                                                               Quantita, _
                                                                               MovimentoMagazzino.Prezzo, _
                                                                               MovimentoMagazzino.Data, _
                                                                               MovimentoMagazzino.CodiceElemento, _
                                                                               MovimentoMagazzino.ChiaveLotto, _
                                                                               False, _
                                                                               MagazzinoDestinazione) = False Then Throw New Exception("er_ModificaMovimentoMagazzino")
                        ElseIf CausaleMovimento.AggQuantita.Trim = "-" Then
                            'aggiorno i valori
                            If appFunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, _
                                                                               MovimentoMagazzino.Chiave, _
                                                                               Quantita, _
                                                                               MovimentoMagazzino.Prezzo, _
                                                                               MovimentoMagazzino.Data, _
                                                                               MovimentoMagazzino.CodiceElemento, _
                                                                               MovimentoMagazzino.ChiaveLotto, _
                                                                               False, _
                                                                               MagazzinoOrigine) = False Then Throw New Exception("er_ModificaMovimentoMagazzino")
                        End If
                    Next

                    'SE riga di entrata da commessa, riporto a magazzino anche l'eventuale quantità impegnata a conto lavoro
                    If RigaDDT.ChiaveOrdineContoLavoro > 0 Then
                        'prima rimuovo la quantità precedentemente impegnata
                        Dim appFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                        ' The stored quantity is taken off the subcontracting bill line first, so
                        ' the next call can add the new quantity from a clean base.
                        If RigaDDT.Quantita > 0 Then
                            'prima tolgo aggiornando la distinta di quantita negative
                            If Not appFunzioniOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDDT.ChiaveDistintaRigaOrdineContoLavoro, -RigaDDT.Quantita, 0, 0, True) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                        Else
                            'prima metto aggiornando la distinta di quantita positive
                            If Not appFunzioniOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDDT.ChiaveDistintaRigaOrdineContoLavoro, -RigaDDT.Quantita, 0, 0, True) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                        End If
                        ' Adds the new quantity after the old one was removed. Example: stored 5,
                        ' new 8, gives -5 then +8, a net change of +3 on the bill line.
                        If Not appFunzioniOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDDT.ChiaveDistintaRigaOrdineContoLavoro, Quantita, 0, 0, True) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")

                        'recupero la distinta per aggiornare la quantita in commessa
                        Dim DistintaRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro
                        ' Re-read after the updates so its link to a job detail row is current.
                        DistintaRigaOrdineContoLavoro = appFunzioniOrdiniContoLavoro.RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDDT.ChiaveDistintaRigaOrdineContoLavoro)
                        ' A key of zero or less means the bill line was not found, and the edit
                        ' fails.
                        If DistintaRigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro_" & RigaDDT.ChiaveDistintaRigaOrdineContoLavoro)

                        ' Job quantities are handled only when the edited row carries a job code.
                        If (CodiceCommessa & "").Trim <> "" Then

                            Dim appFunzioniCommessa As New FunzioniCommessa(Login)
                            ' Stays empty when the bill line has no job detail link; then the
                            ' blocks below do nothing.
                            Dim RigaCommessaCollegata As New FunzioniCommessa.DettaglioRigaCommessa
                            ' Holds the amount moved into or out of the "in job" quantity by
                            ' whichever block below runs last.
                            Dim QuantitaInCommessa As Decimal

                            'riga commessa coll. se è presente

                            If DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa > 0 Then
                                'aggiorno le quantità impegnate per conto lavoro, consumo e allestimento se i codici commessa coincidono, 
                                'altrimenti se quantita vecchia e nuova in commessa sono diverse rilascio le quantità
                                'e aggiorno i componenti per bilanciare quantita e giacenza
                                RigaCommessaCollegata = appFunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                ' A key of zero or less means the linked job detail row is
                                ' missing, and the edit fails.
                                If RigaCommessaCollegata.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                QuantitaInCommessa = 0
                                ' Snapshot taken before any change. It is compared with the final
                                ' value to decide whether a component movement is needed.
                                Dim QuantitaInCommessaPrecedente As Decimal = RigaCommessaCollegata.QuantitaInCommessa
                                ' First block, run when the linked job matches the job stored on
                                ' the row. It moves up to the stored quantity out of "in
                                ' preparation" into "in job" and "committed for subcontracting",
                                ' capped by what is in preparation. Example: stored 3 with 4 in
                                ' preparation moves 3.
                                If (RigaCommessaCollegata.CodiceCommessa & "").Trim = (RigaDDT.CodiceCommessa & "").Trim Then
                                    ' Math.Min keeps the preparation quantity from going negative.
                                    QuantitaInCommessa = Math.Min(RigaDDT.Quantita, RigaCommessaCollegata.QuantitaInAllestimento)
                                    'aggiorno quantità impegnate
                                    If appFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RigaCommessaCollegata.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, QuantitaInCommessa) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_QTACOMMESSA_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    'prima torno indietro togliendo quantità all'allestimento e impegnate per conto lavoro
                                    If appFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RigaCommessaCollegata.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, -QuantitaInCommessa) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    ' Same amount, added to the subcontracting commitment, so "in
                                    ' preparation" plus "committed for subcontracting" keeps the
                                    ' same total.
                                    If appFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RigaCommessaCollegata.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, QuantitaInCommessa) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)

                                    'aggiorno manualmente la riga letta per poi aggiornare i componenti
                                    RigaCommessaCollegata.QuantitaInCommessa += QuantitaInCommessa
                                    ' The in-memory row is changed by the same deltas just sent,
                                    ' so the second block and the final comparison see the updated
                                    ' quantities without reading the row again.
                                    RigaCommessaCollegata.QuantitaImpegnataPerContoLavoro += QuantitaInCommessa
                                    RigaCommessaCollegata.QuantitaInAllestimento -= QuantitaInCommessa
                                End If
                                ' Second block, run when the linked job matches the new job code.
                                ' The two blocks are independent, so when the job is unchanged
                                ' both run one after the other on the in-memory values.
                                If (RigaCommessaCollegata.CodiceCommessa & "").Trim = (CodiceCommessa & "").Trim Then
                                    ' How much of the subcontracting commitment the new quantity
                                    ' releases back to preparation, capped by what is committed.
                                    Dim QuantitaImpegnataPerContoLavoroDaRilasciare As Decimal = Math.Min(Quantita, RigaCommessaCollegata.QuantitaImpegnataPerContoLavoro)
                                    ' How much the new quantity removes from "in job", capped by
                                    ' the current "in job" value.
                                    QuantitaInCommessa = Math.Min(Quantita, RigaCommessaCollegata.QuantitaInCommessa)
                                    'aggiorno quantità impegnate

                                    If appFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RigaCommessaCollegata.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, -QuantitaInCommessa) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_QTACOMMESSA_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    ' The released commitment goes back into preparation,
                                    ' balancing the subtraction on the next line.
                                    If appFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RigaCommessaCollegata.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, QuantitaImpegnataPerContoLavoroDaRilasciare) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    If appFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, RigaCommessaCollegata.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, -QuantitaImpegnataPerContoLavoroDaRilasciare) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & DistintaRigaOrdineContoLavoro.ChiaveDettaglioRigaCommessa)
                                    'aggiorno manualmente la riga letta per poi aggiornare i componenti
                                    RigaCommessaCollegata.QuantitaInCommessa -= QuantitaInCommessa
                                    ' In-memory row kept in step with the three updates above, so
                                    ' the final comparison uses post-update values.
                                    RigaCommessaCollegata.QuantitaImpegnataPerContoLavoro -= QuantitaImpegnataPerContoLavoroDaRilasciare
                                    RigaCommessaCollegata.QuantitaInAllestimento += QuantitaImpegnataPerContoLavoroDaRilasciare

                                End If
                                ' A component movement is generated only when the two blocks
                                ' together changed the "in job" quantity. Example: start with 10
                                ' in job and 4 in preparation, stored 3, new 5, same job code.
                                ' Block one moves 3, giving 13 in job. Block two removes min(5,13)
                                ' = 5, giving 8. The change is -2.
                                If RigaCommessaCollegata.QuantitaInCommessa <> QuantitaInCommessaPrecedente Then
                                    Dim VariazioneQuantitaInCommessa As Decimal = RigaCommessaCollegata.QuantitaInCommessa - QuantitaInCommessaPrecedente
                                    Dim ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.Nessuno
                                    ' The sign of the change picks the movement reason. A change
                                    ' of zero leaves the reason as Nessuno, but that case cannot
                                    ' reach here because of the test above.
                                    Select Case VariazioneQuantitaInCommessa
                                        ' More in the job means components are loaded onto the
                                        ' job.
                                        Case Is > 0
                                            'consumo componenti
                                            ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa
                                        ' Less in the job means a withdrawal from the job. The
                                        ' size becomes positive and is capped by the previous "in
                                        ' job" value. Example: -2 with 10 before gives 2.
                                        Case Is < 0
                                            ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa
                                            VariazioneQuantitaInCommessa = Math.Min(Math.Abs(VariazioneQuantitaInCommessa), QuantitaInCommessaPrecedente)
                                    End Select
                                    ' After the Select this is the positive size of the movement.
                                    ' It can only be zero or negative here if the previous "in
                                    ' job" quantity was zero or less, and then no movement is
                                    ' inserted.
                                    If VariazioneQuantitaInCommessa > 0 Then
                                        ' Posted on the origine store with price 0, tied to the
                                        ' note and to the linked job detail row, on the store's
                                        ' default transport location. A returned key of zero or
                                        ' less counts as failure.
                                        If appFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBTran, _
                                                                   DBdata, _
                                                                   DBdataTran, _
                                                                   InformazioniDiario, _
                                                                   InformazioniProdotto.Codice, _
                                                                   ComportamentoCausale, _
                                                                   UnitaMisura, _
                                                                   VariazioneQuantitaInCommessa, _
                                                                   0, _
                                                                   RigaDDT.DataDDT, _
                                                                   RigaDDT.TipoElemento, _
                                                                   RigaDDT.CodiceElemento, _
                                                                   RigaDDT.ChiaveDDT, _
                                                                   0, _
                                                                   RigaDDT.NumeroDDT, _
                                                                   RigaDDT.DataDDT, _
                                                                   TipoDDT.DDTTrasporto, _
                                                                   0, _
                                                                   0, _
                                                                   "", _
                                                                   0, _
                                                                   TipoOrdine.Nessuno, _
                                                                   0, _
                                                                   0, _
                                                                   TipoFattura.Nessuno, _
                                                                   "", _
                                                                   0, _
                                                                   CodiceCommessa & "", _
                                                                   RigaCommessaCollegata.Chiave, _
                                                                   0, _
                                                                   InformazioniProdotto.VoceDiCosto, _
                                                                   0, _
                                                                   0, _
                                                                   0, _
                                                                   0, _
                                                                   "", _
                                                                   "", _
                                                                   InformazioniDiario.UbicazioneDefaultTrasporto, _
                                                                   RigaCommessaCollegata.Chiave) <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                    End If
                                End If
                            End If
                        End If
                    End If

                Else
                    'prodotto tracciato (servizi e prodotti finiti, componenti non tracciati)

                    If Not InformazioniProdotto.LivelloProd = FunzioniProdotti.LivelloProdotto.Servizi Then
                        'creo solo i movimenti manuali(direttamente i prelievi) se ho inserito la riga a mano
                        Dim InserisciMovimentoManuale As Boolean = True
                        ' Total of the withdrawals already recorded for this row in the stored
                        ' origine store.
                        Dim totalePrelievi As Decimal = 0
                        ' Looked up by destination type and row key, with 0 as the last filter
                        ' argument.
                        For Each Prelievo As FunzioniControlloQualita.Prelievo In appFunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, _
                                                                                                                              FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, _
                                                                                                                              Chiave, _
                                                                                                                              RigaDDT.MagazzinoOrigine, _
                                                                                                                              0)
                            totalePrelievi += Prelievo.Quantita
                        Next
                        ' When any withdrawals exist they are left exactly as they are and nothing
                        ' else is rebuilt for this row. Movements are recreated only for rows that
                        ' have none.
                        If totalePrelievi > 0 Then InserisciMovimentoManuale = False

                        'Aggiorno i lotti e la tracciabilità
                        If InserisciMovimentoManuale Then
                            'elimino tutti i movimenti di magazzino collegati
                            If Not appFunzioniMagazzino.EliminaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, RigaDDT.ChiaveDDT, TipoDDT.DDTTrasporto, RigaDDT.Chiave, False) Then Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaDDT")

                            'e poi faccio partire la funzione di prelievi automatici se richiesto
                            If PrelieviAutomatici Then

                                'gestione prelievi automatica su lotti o ubicazioni
                                If InformazioniDiario.Ubicazioni AndAlso (InformazioniDiario.UbicazioneDefaultTrasporto & "").Trim() <> "" Then

                                    'prelievo ubicazioni
                                    Dim daPrelevare As Decimal = Quantita

                                    ' Location-based picking draws from the stocks at the store's
                                    ' default transport location, in the order the helper returns
                                    ' them.
                                    For Each giacenzaUbicazione As FunzioniMagazzino.GiacenzaUbicazione In appFunzioniMagazzino.RecuperaGiacenzeUbiDisponibiliProd(DBdata, DBdataTran, InformazioniDiario.UbicazioneDefaultTrasporto, RigaDDT.Prodotto, InformazioniDiario.Codice)
                                        ' Takes each stock in full unless the remaining need is
                                        ' smaller. Example: need 10 with stocks 4, 3 and 8 gives
                                        ' withdrawals of 4, 3 and 3.
                                        Dim daPrelevareLotto As Decimal = giacenzaUbicazione.Quantita
                                        If giacenzaUbicazione.Quantita > daPrelevare Then
                                            daPrelevareLotto = daPrelevare
                                        End If
                                        ' Reduced before the positive check, so empty stocks use
                                        ' up nothing.
                                        daPrelevare -= daPrelevareLotto
                                        ' Stocks with no quantity produce no withdrawal record.
                                        If daPrelevareLotto > 0 Then
                                            'faccio il prelievo con solo chiave lotto
                                            If appFunzioniControlloQualita.InserisciPrelievo(DBTran, _
                                                                                             DBdata, _
                                                                                             DBdataTran, _
                                                                                             FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, _
                                                                                             Chiave, _
                                                                                             False, _
                                                                                             giacenzaUbicazione.ChiaveLotto, _
                                                                                             RigaDDT.Prodotto, _
                                                                                             daPrelevareLotto, _
                                                                                             RigaDDT.DataDDT, _
                                                                                             InformazioniDiario.Codice, _
                                                                                             0, _
                                                                                             0, _
                                                                                             0) <= 0 Then
                                                ' A non-positive key from the insert aborts the
                                                ' edit, and the caller's transaction is expected to
                                                ' roll back the withdrawals already inserted.
                                                Throw New Exception("er_InserisciPrelievo")
                                            End If
                                        End If
                                        ' Stops as soon as the need is covered, so later stocks
                                        ' are not touched.
                                        If daPrelevare = 0 Then Exit For
                                    Next
                                    ' Whatever the stocks could not cover is still recorded, as
                                    ' one withdrawal with lot 0 and the True flag. The row's full
                                    ' quantity is therefore always withdrawn. Example: need 10
                                    ' with stocks 4 and 3 leaves 3 here.
                                    If daPrelevare > 0 Then
                                        'faccio il prelievo con solo chiave lotto a zero senza obbligo, poiche' non disponibile
                                        If appFunzioniControlloQualita.InserisciPrelievo(DBTran, _
                                                                                         DBdata, _
                                                                                         DBdataTran, _
                                                                                         FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, _
                                                                                         Chiave, _
                                                                                         True, _
                                                                                         0, _
                                                                                         RigaDDT.Prodotto, _
                                                                                         daPrelevare, _
                                                                                         RigaDDT.DataDDT, _
                                                                                         InformazioniDiario.Codice, _
                                                                                         0, _
                                                                                         0, _
                                                                                         0) <= 0 Then
                                            ' Failure here also aborts the whole edit.
                                            Throw New Exception("er_InserisciPrelievo")
                                        End If
                                    End If

                                Else
                                    'prelievo lotti
                                    Dim daPrelevare As Decimal = Quantita
                                    ' Lot-based picking, used when the store has no locations or
                                    ' no default transport location. It works the same greedy way
                                    ' over available lot stocks.
                                    For Each giacenzaLotto As FunzioniControlloQualita.GiacenzaLotto In appFunzioniControlloQualita.RecuperaGiacenzeLottiDisponibiliProdotto(DBdata, DBdataTran, RigaDDT.Prodotto, InformazioniDiario.Codice)
                                        'MODIFICA X NON PERMETTERE LO SCARICO QUANDO LA GIACENZA DEL PRODOTTO NON E' SUFFICIENTE.
                                        Dim daPrelevareLotto As Decimal = giacenzaLotto.QuantitaDisponibile
                                        ' The share taken from a lot is capped by the remaining
                                        ' need. Example: need 5 with lots of 2 and 6 takes 2, then
                                        ' 3.
                                        If giacenzaLotto.QuantitaDisponibile > daPrelevare Then
                                            daPrelevareLotto = daPrelevare
                                        End If
                                        ' Updated before the zero test so the loop ends once the
                                        ' need reaches 0.
                                        daPrelevare -= daPrelevareLotto
                                        ' Unlike the location branch, this passes the stored row
                                        ' key, the product code read earlier and the whole store
                                        ' record to the insert.
                                        If daPrelevareLotto > 0 Then
                                            If appFunzioniControlloQualita.InserisciPrelievo(DBTran, _
                                                                                             DBdata, _
                                                                                             DBdataTran, _
                                                                                             FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, _
                                                                                             RigaDDT.Chiave, _
                                                                                             False, _
                                                                                             giacenzaLotto.Chiave, _
                                                                                             InformazioniProdotto.Codice, _
                                                                                             daPrelevareLotto, _
                                                                                             RigaDDT.DataDDT, _
                                                                                             InformazioniDiario, _
                                                                                             0, _
                                                                                             0, _
                                                                                             0) <= 0 Then
                                                ' A failed insert aborts, and earlier inserts wait
                                                ' on the caller's rollback.
                                                Throw New Exception("er_InserisciPrelievo")
                                            End If
                                        End If
                                        ' Ends the scan once the quantity is fully covered.
                                        If daPrelevare = 0 Then Exit For
                                    Next
                                    ' The uncovered rest becomes one withdrawal without a lot (key
                                    ' 0), with the True flag.
                                    If daPrelevare > 0 Then
                                        'faccio il prelievo senza lotto se la funzionalità è attiva
                                        If appFunzioniControlloQualita.InserisciPrelievo(DBTran, _
                                                                                         DBdata, _
                                                                                         DBdataTran, _
                                                                                         FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, _
                                                                                         RigaDDT.Chiave, _
                                                                                         True, _
                                                                                         0, _
                                                                                         InformazioniProdotto.Codice, _
                                                                                         daPrelevare, _
                                                                                         RigaDDT.DataDDT, _
                                                                                         InformazioniDiario, _
                                                                                         0, _
                                                                                         0, _
                                                                                         0) <= 0 Then
                                            ' Failure of the lot-free withdrawal also makes the
                                            ' method return False.
                                            Throw New Exception("er_InserisciPrelievo")
                                        End If
                                    End If

                                End If

                            Else

                                ' Without automatic picking, a single stock movement is built. Its
                                ' behaviour depends on the row's stored sale reason.
                                Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = appFunzioniAnagrafiche.RecuperaCausaleVendita(DBTran, RigaDDT.Causale)
                                ' A blank reason type means the reason could not be read, and the
                                ' edit fails.
                                If (CausaleVendita.TipoCausale & "").Trim = "" Then Throw New Exception("er_TipoCausale")

                                ' The default is an outgoing transport movement. Gift and return
                                ' reasons replace it with their own behaviour.
                                Dim ComportamentoRiga As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.TrasportoInUscita
                                If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                                    ComportamentoRiga = FunzioniMagazzino.ComportamentoCausale.Omaggio
                                ElseIf CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Reso Then
                                    ComportamentoRiga = FunzioniMagazzino.ComportamentoCausale.Reso
                                End If

                                Dim ChiaveMovimento As Integer

                                ' The outgoing movement is posted on the origine store, on its
                                ' default transport location, for the new quantity at price 0, and
                                ' is tied to the note and the row.
                                ChiaveMovimento = appFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBTran, _
                                          DBdata, _
                                          DBdataTran, _
                                          InformazioniDiario, _
                                          InformazioniProdotto.Codice, _
                                          ComportamentoRiga, _
                                          UnitaMisura, _
                                          Quantita, _
                                          0, _
                                          RigaDDT.DataDDT, _
                                          RigaDDT.TipoElemento, _
                                          RigaDDT.CodiceElemento, _
                                          RigaDDT.ChiaveDDT, _
                                          RigaDDT.Chiave, _
                                          RigaDDT.NumeroDDT, _
                                          RigaDDT.DataDDT, _
                                          TipoDDT.DDTTrasporto, _
                                          0, _
                                          0, _
                                          "", _
                                          0, _
                                          TipoOrdine.Nessuno, _
                                          0, _
                                          0, _
                                          TipoFattura.Nessuno, _
                                          "", _
                                          0, _
                                          CodiceCommessa & "", _
                                          0, _
                                          0, _
                                          InformazioniProdotto.VoceDiCosto, _
                                          RigaDDT.ChiaveDDT, _
                                          0, _
                                          0, _
                                          0, _
                                          "", _
                                          "", _
                                          InformazioniDiario.UbicazioneDefaultTrasporto, _
                                          0) 'UBIC DI TRASPORTO

                                ' Zero or less means no movement was created.
                                If ChiaveMovimento <= 0 Then
                                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                Else
                                    'Se causale Trasporto, cerco di generare anche il movimento in ingresso su magazzino unificato
                                    If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Trasporto Then
                                        ' Only Trasporto reasons get a second, incoming movement
                                        ' on the destination store, so stock leaves one store and
                                        ' enters the other.
                                        Dim ChiaveMovimentoTrasporto As Integer

                                        ' The incoming movement uses the destination store, an
                                        ' empty location and the same quantity, and the outgoing
                                        ' movement key is passed with it. It is posted after the
                                        ' outgoing one so that key is available.
                                        ChiaveMovimentoTrasporto = appFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBTran, _
                                                  DBdata, _
                                                  DBdataTran, _
                                                  MagazzinoDestinazione, _
                                                  InformazioniProdotto.Codice, _
                                                  FunzioniMagazzino.ComportamentoCausale.TrasportoInIngresso, _
                                                  UnitaMisura, _
                                                  Quantita, _
                                                  0, _
                                                  RigaDDT.DataDDT, _
                                                  RigaDDT.TipoElemento, _
                                                  RigaDDT.CodiceElemento, _
                                                  RigaDDT.ChiaveDDT, _
                                                  RigaDDT.Chiave, _
                                                  RigaDDT.NumeroDDT, _
                                                  RigaDDT.DataDDT, _
                                                  TipoDDT.DDTTrasporto, _
                                                  0, _
                                                  0, _
                                                  "", _
                                                  0, _
                                                  TipoOrdine.Nessuno, _
                                                  0, _
                                                  0, _
                                                  TipoFattura.Nessuno, _
                                                  "", _
                                                  0, _
                                                  CodiceCommessa & "", _
                                                  0, _
                                                  ChiaveMovimento, _
                                                  InformazioniProdotto.VoceDiCosto, _
                                                  RigaDDT.ChiaveDDT, _
                                                  0, _
                                                  0, _
                                                  0, _
                                                  "", _
                                                  "", _
                                                  "", _
                                                  0)

                                        ' A failed incoming movement fails the edit, even though
                                        ' the outgoing one was already inserted in the caller's
                                        ' transaction.
                                        If ChiaveMovimentoTrasporto <= 0 Then
                                            Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                        End If

                                    End If

                                End If

                            End If
                        End If

                    End If
                End If

            End If

            'aggiorno sempre e comunque, anche aggiornando le riga
            'aziono la verifica delle quantita e degli importi per riallineare la testata
            If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, RigaDDT.ChiaveDDT) Then Throw New Exception("er_AggiornaTestataDDTTrasporto_" & RigaDDT.ChiaveDDT)

            ' The lookup connection is closed on success. Finally closes it again only if it is
            ' still open.
            DBTran.Close()

            ' Reached only after the header has been recomputed.
            Return True

        Catch ex As Exception

            'scrittura log x eventuale debug inserire qui
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged with the user and turned into False. The caller's transaction is
            ' not rolled back here.
            Return False

        Finally

            ' Closes the lookup connection on every exit path, including after an exception.
            If DBTran.State <> ConnectionState.Closed Then DBTran.Close()

        End Try

    End Function


    ''' <summary>
    ''' Cancels one note row inside its own transaction. AggiornaTestata and the list are passed
    ''' unchanged to the overload that does the work. Returns True only after a successful commit.
    ''' </summary>
    Public Function AnnullaRigaDDTTrasporto(ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean, ByVal ListaKTIcketLegatiPernotifiche As ArrayList) As Boolean

        ' DB carries the transaction. DBar is a separate connection outside it, handed to the
        ' overload first.
        Dim DB, DBar As OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether a transaction was ever begun.
        Dim DBdataTran As OdbcTransaction = Nothing

        ' Stays False unless the commit succeeds.
        AnnullaRigaDDTTrasporto = False

        DB = New OdbcConnection
        DBar = New OdbcConnection
        Try

            ' Both connections use the same company database string.
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            'INIZIO TRANSACTION
            DBdataTran = DB.BeginTransaction()

            ' Opened after the transaction has begun. If this open fails, the Catch rolls back the
            ' transaction that was already started.
            DBar.ConnectionString = Login.DBAziendaString
            DBar.Open()

            ' The overload does the cancellation using DBar for work outside the transaction and
            ' DB with DBdataTran for work inside it. False from it is turned into an exception so
            ' the rollback path runs.
            If Not AnnullaRigaDDTTrasporto(DBar, DB, DBdataTran, Chiave, AggiornaTestata, ListaKTIcketLegatiPernotifiche) Then Throw New Exception("er_EliminaRigaDDTTrasporto")

            ' The commit happens only after the overload returned True.
            DBdataTran.Commit()

            ' Connections are closed on success. Finally also covers the error paths.
            DB.Close()
            DBar.Close()

            ' Reached only when everything inside the transaction was committed.
            Return True

        Catch ex As Exception

            'scrittura log x eventuale debug inserire qui
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            ' The error is logged with the current user after the rollback.
            Utility.LogRecord(ex, Login.Utente)
            ' False tells the caller nothing was committed.
            Return False

        Finally

            ' Each connection is closed only if it is still open, so a connection already closed
            ' on the success path is not closed twice.
            If DB.State <> ConnectionState.Closed Then DB.Close()
            If DBar.State <> ConnectionState.Closed Then DBar.Close()

        End Try

    End Function


#End Region

End Class
