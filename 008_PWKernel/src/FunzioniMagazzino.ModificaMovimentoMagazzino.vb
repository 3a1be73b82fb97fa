' Edits an existing stock movement and keeps the counters that depend on it in step with the edit.
' ModificaMovimentoMagazzino reads the stored movement, its causal rules, its warehouse and any
' linked order. It then rewrites the movement row. For each counter the causal marks with "+" or
' "-", it first reverses the stored quantity and then applies the new one. The counters are
' warehouse stock by type, availability of this or the origin movement, lot quantities, production
' bill and packaging lines, subcontract bill lines and a linked location movement. All reads and
' writes go through the caller's connection and transaction, and a failure is logged and returned
' as False instead of being thrown.
Imports System.Data.Odbc
Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Returns True only when every step succeeded. Each failing step throws inside the Try, so the
    ''' first failure stops the remaining updates. Writes already made through DBdataTran are not
    ''' undone here; the caller decides what to do with its transaction when False comes back.
    ''' Quantita, PrezzoMov, Data, CodElemento, ChiaveLotto and Magazzino are the new values, and
    ''' the old values come from the stored row. ModificaMovimentoOrigine set to True also carries
    ''' the same new values to related movements.
    ''' </summary>
    Public Function ModificaMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveMovimento As Integer, Quantita As Double, PrezzoMov As Decimal, Data As Integer, CodElemento As String, ChiaveLotto As Integer, ModificaMovimentoOrigine As Boolean, Magazzino As String) As Boolean
        Try
            ' Snapshot of the movement before the edit. It is read before the row is rewritten
            ' further down because every reversal below subtracts the stored quantity and uses the
            ' stored warehouse, lot, product and date from this object, not from the database.
            Dim objRecordMovimento As MovimentoMagazzino = RecuperaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento)

            ' A key of zero or less means the movement could not be read, so nothing is changed
            ' and the method returns False.
            If objRecordMovimento.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino")

            ' Both the new date and the stored date must lie outside the blocked period. Moving a
            ' movement into a locked date is refused, and so is moving one out of it.
            If Login.DataMovimentoBloccata(Data) OrElse Login.DataMovimentoBloccata(objRecordMovimento.Data) Then Throw New Exception("er_DATABLOCKMOV")

            ' The causal of the stored movement decides which counters move and in which
            ' direction. This method never changes the causal, so the same rules govern both the
            ' reversal and the new amount.
            Dim objInfoCausaleMovimento As CausaliMovimentoMagazzino = RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, DBdataTran, objRecordMovimento.Causale)
            ' Appending "" turns a Nothing code into an empty string, so a missing causal and a
            ' blank code both abort here.
            If (objInfoCausaleMovimento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniCausaliMovimentoMagazzino_" & objRecordMovimento.Causale)

            ' Created up front so that, when no element code is given, a blank type and code reach
            ' the row update below.
            Dim objElemento As New FunzioniElementi.AnagraficaElementi
            Dim objMagazzino As FunzioniMagazzino.Magazzino

            If (CodElemento & "").Trim <> "" Then
                Dim objFunzioniElementi As New FunzioniElementi(Login)
                ' The causal's NecessitaElemento is passed to the lookup. An element code that
                ' resolves to a blank code aborts the edit.
                objElemento = objFunzioniElementi.PrelevaAnagraficaElementiDipendenti(DBdata, DBdataTran, CodElemento, objInfoCausaleMovimento.NecessitaElemento)
                If (objElemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementiDipendenti_" & CodElemento)
            End If

            ' The lookup uses the stored warehouse, not the new Magazzino argument, so it only
            ' checks that the original warehouse still exists.
            objMagazzino = RecuperaInformazioniMazzino(DBdata, DBdataTran, objRecordMovimento.Magazzino)
            If (objMagazzino.Codice & "").Trim = "" Then Throw New Exception("er_objMagazzino_" & objRecordMovimento.Magazzino)

            ' Warehouse of the linked order. It stays empty when no branch below matches, and then
            ' the whole block of order-related counters further down is skipped.
            Dim CodiceMagazzinoPR As String = ""

            ' The branches are checked in order and the first match wins. Purchase, subcontract
            ' and sales are keyed on ChiaveRigaOrdine, while production is keyed on ChiaveOrdine.
            ' For example, a production movement with ChiaveOrdine 7 and ChiaveRigaOrdine 0 still
            ' reaches the production branch.
            If objRecordMovimento.ChiaveRigaOrdine > 0 AndAlso objRecordMovimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                Dim objFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
                Dim objRigaOrdineAcquisto As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = objFunzioniOrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, objRecordMovimento.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                ' A linked line that cannot be read aborts the edit. Leaving CodiceMagazzinoPR
                ' empty instead would skip the order counters without any error.
                If objRigaOrdineAcquisto.Chiave <= 0 Then Throw New Exception("er_RigaOrdineAcquisto")

                CodiceMagazzinoPR = objRigaOrdineAcquisto.Magazzino

            ElseIf objRecordMovimento.ChiaveRigaOrdine > 0 AndAlso objRecordMovimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                Dim objRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, objRecordMovimento.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If objRigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RigaOrdineContoLavoro")

                CodiceMagazzinoPR = objRigaOrdineContoLavoro.Magazzino

            ElseIf objRecordMovimento.ChiaveOrdine > 0 AndAlso objRecordMovimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Produzione Then
                Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                ' Production is looked up by the order header key, and its warehouse becomes the
                ' order warehouse for the counters below.
                Dim objRigaOrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione = objFunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, objRecordMovimento.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If objRigaOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                CodiceMagazzinoPR = objRigaOrdineProduzione.Magazzino

            ElseIf objRecordMovimento.ChiaveRigaOrdine > 0 AndAlso objRecordMovimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Vendita Then
                Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                Dim objRigaOrdineVendita As FunzioniOrdiniVendita.RigaOrdine = objFunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, objRecordMovimento.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If objRigaOrdineVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")

                CodiceMagazzinoPR = objRigaOrdineVendita.Magazzino
            End If

            ' Only movements that carry a quality-check key enter this block.
            If objRecordMovimento.ChiaveControlloQ > 0 Then

                Dim objFunzioniControlloQualita As New FunzioniControlloQualita(Login)
                Dim objControlloQualita As FunzioniControlloQualita.ControlloQualitaLotti = objFunzioniControlloQualita.RecuperaControlloQualitaLotti(DBdata, DBdataTran, objRecordMovimento.ChiaveControlloQ)

                If objControlloQualita.Chiave <= 0 Then Throw New Exception("er_RecuperaControlloQualitaLotti")

                ' The lot quantity on the check is overwritten only when the movement sits in the
                ' check's destination warehouse and the inspection level is exactly "FP". Any
                ' other combination leaves it untouched.
                If objRecordMovimento.Magazzino = objControlloQualita.MagazzinoDestinazione AndAlso objControlloQualita.LivelloIspezione = "FP" Then
                    Dim whereString1 As New System.Collections.Specialized.StringCollection
                    whereString1.Add("CHIAVE=" & objControlloQualita.Chiave)
                    ' Writes the new Quantita into QUANTITALOTTO as an absolute value, not as a
                    ' difference. For example, editing 10 to 12 sets the column to 12 whatever it
                    ' held. A result other than 1 aborts the edit.
                    If Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_co", Quantita, "QUANTITALOTTO", whereString1) <> 1 Then Throw New Exception("er_ModificaQuantitaControlloQualitaLotti")

                End If
            End If

            ' Rewrites the movement row itself with the new values. Element type and code come
            ' from the lookup above and are blank when no code was given. This runs before any
            ' counter is touched, but the counters below still take the old side from the
            ' snapshot.
            If Not ModificaMovimentoMagazzino_Dati(DBdata, DBdataTran, ChiaveMovimento, Quantita, PrezzoMov, Data, objElemento.Tipo & "", objElemento.Codice & "", ChiaveLotto, Magazzino) Then Throw New Exception("er_ModificaMovimentoMagazzino")

            ' Every counter block follows one pattern. Under "+", the stored quantity is
            ' subtracted from the stored warehouse and the new quantity is added to the new one;
            ' under "-", the signs are swapped. Example with "+": stored 10 in warehouse A, edited
            ' to 12 in warehouse B, gives A -10 and B +12. If A and B are the same warehouse, the
            ' net effect is +2. After trimming, any value other than "+" or "-" leaves that
            ' counter alone.
            If objInfoCausaleMovimento.AggQuantita.Trim = "+" Then
                ' Every stock update passes the stored date, not the new Data, together with the
                ' causal's AggiornaDataUltimoMovimento flag.
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.Reale, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.Reale, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                ' "=" here targets the availability of this movement itself. The "+" and "-"
                ' values of the same field are handled further down against the origin movement
                ' instead.
                If objInfoCausaleMovimento.AggMovimentiDisponibili.Trim = "=" Then
                    ' Reverses the stored quantity and then applies the new one. Product, job
                    ' code, date and lot all come from the snapshot, not from the arguments.
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimento, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, -(objRecordMovimento.Quantita), objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimento, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, Quantita, objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                End If
            ElseIf objInfoCausaleMovimento.AggQuantita.Trim = "-" Then
                ' Mirror of the "+" case: the stored quantity goes back to the stored warehouse
                ' and the new quantity is taken from the new one. For example, stored 10 in A
                ' edited to 12 in B gives A +10 and B -12.
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.Reale, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.Reale, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If objInfoCausaleMovimento.AggMovimentiDisponibili.Trim = "=" Then
                    ' Same pattern with the signs swapped: the old quantity is added back to this
                    ' movement's availability and the new quantity is subtracted.
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimento, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, objRecordMovimento.Quantita, objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimento, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, -Quantita, objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                End If
            End If

            ' Outgoing-transport stock follows the same reverse-then-apply rule, with the stored
            ' warehouse on the old side and the Magazzino argument on the new side.
            If objInfoCausaleMovimento.AggQuantitaTrasportoInUscita.Trim = "+" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.TrasportoInUscita, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.TrasportoInUscita, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            ElseIf objInfoCausaleMovimento.AggQuantitaTrasportoInUscita.Trim = "-" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.TrasportoInUscita, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.TrasportoInUscita, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            ' Incoming-transport stock follows the same rule, with the same two warehouses as
            ' above.
            If objInfoCausaleMovimento.AggQuantitaTrasportoInIngresso.Trim = "+" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.TraportoInEntrata, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.TraportoInEntrata, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            ElseIf objInfoCausaleMovimento.AggQuantitaTrasportoInIngresso.Trim = "-" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.TraportoInEntrata, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.TraportoInEntrata, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            ' Stock in preparation follows the same rule, with the same two warehouses as above.
            If objInfoCausaleMovimento.AggQuantitaInAllestimento.Trim = "+" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.InAllestimento, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.InAllestimento, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            ElseIf objInfoCausaleMovimento.AggQuantitaInAllestimento.Trim = "-" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.InAllestimento, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.InAllestimento, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            ' Counters tied to an order are adjusted only when a linked order supplied a
            ' warehouse. Most of them use that order warehouse on both sides, so changing
            ' Magazzino does not shift them between warehouses. Only the quantity difference
            ' counts: 10 edited to 12 under "+" nets +2.
            If (CodiceMagazzinoPR & "").Trim <> "" Then

                ' Work-in-progress stock on the order warehouse.
                If objInfoCausaleMovimento.AggQuantitaInLavorazione.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.InLavorazione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.InLavorazione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf objInfoCausaleMovimento.AggQuantitaInLavorazione.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.InLavorazione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.InLavorazione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' Quantity on purchase order, on the order warehouse.
                If objInfoCausaleMovimento.AggQuantitaInOrdineAcquisto.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.InOrdineAcquisto, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.InOrdineAcquisto, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf objInfoCausaleMovimento.AggQuantitaInOrdineAcquisto.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.InOrdineAcquisto, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.InOrdineAcquisto, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' Quantity on subcontract order, on the order warehouse.
                If objInfoCausaleMovimento.AggQuantitaInOrdineContoLavoro.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.InOrdineContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.InOrdineContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf objInfoCausaleMovimento.AggQuantitaInOrdineContoLavoro.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.InOrdineContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.InOrdineContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' Unlike its neighbours, this counter uses the stored movement warehouse on both
                ' sides. It is still adjusted only when a linked order warehouse is present.
                If objInfoCausaleMovimento.AggQuantitaImpegnataPerContoLavoro.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.ImpegnataPerContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.ImpegnataPerContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf objInfoCausaleMovimento.AggQuantitaImpegnataPerContoLavoro.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.ImpegnataPerContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRecordMovimento.Magazzino, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.ImpegnataPerContoLavoro, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' Quantity committed to production, on the order warehouse.
                If objInfoCausaleMovimento.AggQuantitaImpegnataPerProduzione.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.ImpegnataPerProduzione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.ImpegnataPerProduzione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf objInfoCausaleMovimento.AggQuantitaImpegnataPerProduzione.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.ImpegnataPerProduzione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.ImpegnataPerProduzione, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' Quantity committed to customer orders, on the order warehouse.
                If objInfoCausaleMovimento.AggQuantitaImpegnataPerOrdineCliente.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -(objRecordMovimento.Quantita), TipologiaGiacenza.ImpegnataPerOrdineCliente, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, Quantita, TipologiaGiacenza.ImpegnataPerOrdineCliente, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf objInfoCausaleMovimento.AggQuantitaImpegnataPerOrdineCliente.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, objRecordMovimento.Quantita, TipologiaGiacenza.ImpegnataPerOrdineCliente, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzinoPR, objRecordMovimento.Prodotto, -Quantita, TipologiaGiacenza.ImpegnataPerOrdineCliente, objInfoCausaleMovimento.AggiornaDataUltimoMovimento, objRecordMovimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

            End If

            ' For a movement drawn from another movement, "+" or "-" in AggMovimentiDisponibili
            ' adjusts the availability left on that origin movement. "=" was already handled above
            ' against this movement.
            If objRecordMovimento.ChiaveMovimentoOrigine > 0 Then
                ' Under "+", the old quantity is removed from the origin's availability and the
                ' new one is added, so old 4 and new 6 net +2 on the origin.
                If objInfoCausaleMovimento.AggMovimentiDisponibili.Trim = "+" Then
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, objRecordMovimento.ChiaveMovimentoOrigine, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, -(objRecordMovimento.Quantita), objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, objRecordMovimento.ChiaveMovimentoOrigine, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, Quantita, objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                ElseIf objInfoCausaleMovimento.AggMovimentiDisponibili.Trim = "-" Then
                    ' Under "-", the old quantity is given back to the origin and the new one is
                    ' taken, so old 4 and new 6 net -2.
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, objRecordMovimento.ChiaveMovimentoOrigine, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, objRecordMovimento.Quantita, objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, objRecordMovimento.ChiaveMovimentoOrigine, objRecordMovimento.Prodotto, objRecordMovimento.CodiceCommessa, -Quantita, objRecordMovimento.Data, objRecordMovimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                End If
            End If

            ' The reversal goes to the stored lot objRecordMovimento.ChiaveLotto and the new amount
            ' to the lot passed in as ChiaveLotto. A key of zero skips its own side; any other
            ' value, negative included, is processed.
            If ChiaveLotto <> 0 OrElse objRecordMovimento.ChiaveLotto <> 0 Then

                ' One helper object serves all three lot quantity kinds below.
                Dim objFunzioniControlloQualita As New FunzioniControlloQualita(Login)

                ' Each lot kind follows the usual reverse-then-apply rule, but each side is
                ' guarded on its own key. Editing a movement from lot 5 to no lot only reverses
                ' lot 5. Editing from no lot to lot 5 only applies to lot 5.
                If objInfoCausaleMovimento.AggLottoCollaudo.Trim = "+" Then
                    If objRecordMovimento.ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, objRecordMovimento.ChiaveLotto, -(objRecordMovimento.Quantita), FunzioniControlloQualita.TipoQuantita.Collaudo) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    If ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, Quantita, FunzioniControlloQualita.TipoQuantita.Collaudo) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                ElseIf objInfoCausaleMovimento.AggLottoCollaudo.Trim = "-" Then
                    If objRecordMovimento.ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, objRecordMovimento.ChiaveLotto, objRecordMovimento.Quantita, FunzioniControlloQualita.TipoQuantita.Collaudo) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    If ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, -Quantita, FunzioniControlloQualita.TipoQuantita.Collaudo) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                End If

                ' Available quantity of the lot, with the same two guards.
                If objInfoCausaleMovimento.AggLottoDisponibile.Trim = "+" Then
                    If objRecordMovimento.ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, objRecordMovimento.ChiaveLotto, -(objRecordMovimento.Quantita), FunzioniControlloQualita.TipoQuantita.Disponibile) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    If ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, Quantita, FunzioniControlloQualita.TipoQuantita.Disponibile) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                ElseIf objInfoCausaleMovimento.AggLottoDisponibile.Trim = "-" Then
                    If objRecordMovimento.ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, objRecordMovimento.ChiaveLotto, objRecordMovimento.Quantita, FunzioniControlloQualita.TipoQuantita.Disponibile) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    If ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, -Quantita, FunzioniControlloQualita.TipoQuantita.Disponibile) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                End If

                ' Used quantity of the lot, with the same two guards.
                If objInfoCausaleMovimento.AggLottoUtilizzata.Trim = "+" Then
                    If objRecordMovimento.ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, objRecordMovimento.ChiaveLotto, -(objRecordMovimento.Quantita), FunzioniControlloQualita.TipoQuantita.Utilizzata) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    If ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, Quantita, FunzioniControlloQualita.TipoQuantita.Utilizzata) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                ElseIf objInfoCausaleMovimento.AggLottoUtilizzata.Trim = "-" Then
                    If objRecordMovimento.ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, objRecordMovimento.ChiaveLotto, objRecordMovimento.Quantita, FunzioniControlloQualita.TipoQuantita.Utilizzata) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    If ChiaveLotto <> 0 AndAlso Not objFunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, -Quantita, FunzioniControlloQualita.TipoQuantita.Utilizzata) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                End If

            End If

            ' Production bill and packaging lines are touched only for a movement linked to a
            ' production order by its header key.
            If objRecordMovimento.ChiaveOrdine > 0 AndAlso objRecordMovimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Produzione Then
                ' This flag is compared without Trim, unlike the stock counters above, so only an
                ' exact "+" or "-" matches.
                If objInfoCausaleMovimento.AggDistintaProduzioneQtaPrelevata = "+" Then

                    Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    ' Bill lines of the stored order, fetched with an empty string as the last
                    ' argument.
                    Dim objListaDistinta As ArrayList = objFunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, objRecordMovimento.ChiaveOrdine, "")

                    ' Every bill line with a positive key whose product equals the stored product
                    ' gets the full adjustment. If two lines match, each receives it.
                    For Each objDistintaOrdiniProduzione As FunzioniOrdiniProduzione.DistintaOrdine In objListaDistinta

                        If objDistintaOrdiniProduzione.Chiave > 0 AndAlso objDistintaOrdiniProduzione.CodiceProdotto = objRecordMovimento.Prodotto Then

                            ' The old quantity is taken off the picked quantity and the new one is
                            ' put on, so 10 edited to 12 nets +2 picked on each matching line.
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, objDistintaOrdiniProduzione.Chiave, -(objRecordMovimento.Quantita)) Then Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, objDistintaOrdiniProduzione.Chiave, Quantita) Then Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")

                        End If

                    Next

                ElseIf objInfoCausaleMovimento.AggDistintaProduzioneQtaPrelevata = "-" Then

                    Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    Dim objListaDistinta As ArrayList = objFunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, objRecordMovimento.ChiaveOrdine, "")

                    For Each objDistintaOrdiniProduzione As FunzioniOrdiniProduzione.DistintaOrdine In objListaDistinta

                        If objDistintaOrdiniProduzione.Chiave > 0 AndAlso objDistintaOrdiniProduzione.CodiceProdotto = objRecordMovimento.Prodotto Then

                            ' "-" variant with the signs swapped: the old quantity is put back and
                            ' the new one is taken off.
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, objDistintaOrdiniProduzione.Chiave, objRecordMovimento.Quantita) Then Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, objDistintaOrdiniProduzione.Chiave, -Quantita) Then Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")

                        End If

                    Next

                End If

                ' Packaging usage, compared exactly, without Trim, like the bill flag above.
                If objInfoCausaleMovimento.AggImballiProduzioneQtaUtilizzata = "+" Then

                    Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    Dim objListaimballi As ArrayList = objFunzioniOrdiniProduzione.RecuperaImballiOrdine(DBdata, DBdataTran, objRecordMovimento.ChiaveOrdine, "")

                    For Each objImballoOrdini As FunzioniOrdiniProduzione.ImballoOrdine In objListaimballi

                        ' Only packaging components whose trimmed code equals the stored product,
                        ' discharged at Versamento, and not marked Saldato are adjusted. Lines
                        ' already marked Saldato keep their used quantity.
                        If (objImballoOrdini.CodiceComponente & "").Trim = objRecordMovimento.Prodotto AndAlso objImballoOrdini.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento AndAlso Not objImballoOrdini.Saldato Then

                            ' Reverses the old used quantity and applies the new one on each
                            ' qualifying line, so 10 edited to 12 nets +2.
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, objImballoOrdini.Chiave, -(objRecordMovimento.Quantita)) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, objImballoOrdini.Chiave, Quantita) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")

                        End If

                    Next

                ElseIf objInfoCausaleMovimento.AggImballiProduzioneQtaUtilizzata = "-" Then

                    Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    Dim objListaimballi As ArrayList = objFunzioniOrdiniProduzione.RecuperaImballiOrdine(DBdata, DBdataTran, objRecordMovimento.ChiaveOrdine, "")

                    For Each objImballoOrdini As FunzioniOrdiniProduzione.ImballoOrdine In objListaimballi

                        If (objImballoOrdini.CodiceComponente & "").Trim = objRecordMovimento.Prodotto AndAlso objImballoOrdini.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento AndAlso Not objImballoOrdini.Saldato Then

                            ' "-" variant with the signs swapped: the old used quantity is added
                            ' back and the new one is subtracted.
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, objImballoOrdini.Chiave, objRecordMovimento.Quantita) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
                            If Not objFunzioniOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, objImballoOrdini.Chiave, -Quantita) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")

                        End If

                    Next

                End If

            ElseIf objRecordMovimento.ChiaveOrdine > 0 AndAlso objRecordMovimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                ' This branch is entered on the order header key, but the bill lines are then
                ' fetched by the stored ChiaveRigaOrdine.
                If objInfoCausaleMovimento.AggDistintaContoLavoroQtaUtilizzata = "+" Then

                    Dim objFunzioniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim objListaDistinta As ArrayList = objFunzioniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, objRecordMovimento.ChiaveRigaOrdine, "")

                    For Each objDistintaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In objListaDistinta

                        ' Lines match on the stored product and need a key greater than zero;
                        ' every matching line gets the full difference.
                        If objDistintaOrdineContoLavoro.Chiave > 0 AndAlso objDistintaOrdineContoLavoro.Prodotto = objRecordMovimento.Prodotto Then

                            ' The quantity difference goes in the second quantity position while
                            ' the other two quantities are passed as 0, so 10 edited to 12 nets +2
                            ' there.
                            If Not objFunzioniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, objDistintaOrdineContoLavoro.Chiave, 0, -(objRecordMovimento.Quantita), 0, False) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                            If Not objFunzioniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, objDistintaOrdineContoLavoro.Chiave, 0, Quantita, 0, False) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")

                        End If

                    Next

                ElseIf objInfoCausaleMovimento.AggDistintaContoLavoroQtaUtilizzata = "-" Then

                    Dim objFunzioniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim objListaDistinta As ArrayList = objFunzioniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, objRecordMovimento.ChiaveRigaOrdine, "")

                    For Each objDistintaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In objListaDistinta

                        If objDistintaOrdineContoLavoro.Chiave > 0 AndAlso objDistintaOrdineContoLavoro.Prodotto = objRecordMovimento.Prodotto Then

                            ' "-" variant: the old quantity is added back and the new one is
                            ' subtracted.
                            If Not objFunzioniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, objDistintaOrdineContoLavoro.Chiave, 0, objRecordMovimento.Quantita, 0, False) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                            If Not objFunzioniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, objDistintaOrdineContoLavoro.Chiave, 0, -Quantita, 0, False) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")

                        End If

                    Next

                End If
            End If

            'Modifica dell'eventuale Movimento Ubicazioni che è collegato al Movimento magazzino
            Dim objMovimentoUbicazioni As MovimentoUbicazioni = RecuperaMovimentoUbicazioniDaMovMaga(DBdata, DBdataTran, objRecordMovimento.Chiave)
            ' A key of zero means no location movement is linked to this stock movement.
            If objMovimentoUbicazioni.Chiave > 0 Then
                ' The location movement keeps its own date and receives only the new quantity,
                ' together with the stored causal and a True flag.
                If Not ModificaMovimentoUbicazioni(DBdata, DBdataTran, objMovimentoUbicazioni, objMovimentoUbicazioni.Data, Quantita, objInfoCausaleMovimento, True) Then Throw New Exception("er_ModificaMovimentoUbcazioni_" & objMovimentoUbicazioni.Chiave)
            End If

            ' Applies the same new values to the movements found through this movement's key. The
            ' nested call passes False, so propagation goes only one level deep and never
            ' re-enters this block.
            If ModificaMovimentoOrigine Then

                'con questo codice il movimento origine viene modificato ma anche gli eventuali movimenti chiusi
                For Each objRecordMovimentoOrigine As MovimentoMagazzino In RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, DBdataTran, objRecordMovimento.Chiave)

                    ' Each related movement goes through this whole method with its own stored
                    ' snapshot and causal, so its counters are reversed and reapplied as well. A
                    ' failure in any of them aborts the outer edit too.
                    If Not ModificaMovimentoMagazzino(DBdata, DBdataTran, objRecordMovimentoOrigine.Chiave, Quantita, PrezzoMov, Data, CodElemento, ChiaveLotto, False, Magazzino) Then Throw New Exception("er_ModificaMovimentoMagazzino")

                Next

            End If

            ' Runs on every successful edit, for the stored product, after all other updates. A
            ' False result is reported with both the movement key and the product in the message.
            If Not AssegnaCespiteaUltimoDipendente(DBdata, DBdataTran, objRecordMovimento.Prodotto) Then Throw New Exception("er_AssegnaCespiteaUltimoDipendente_" & ChiaveMovimento & "_" & objRecordMovimento.Prodotto)

            Return True

        Catch ex As Exception
            ' The exception, whose message is one of the er_ codes above, is logged with the
            ' current user before the method returns failure.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


End Class
