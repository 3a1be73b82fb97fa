' Reverses and removes one warehouse movement: it loads the movement and its causale, deletes or
' annuls the stored row, then undoes every stock effect the causale says the movement had. Each
' causale flag set to "+" or "-" leads to a call with the opposite sign: "+" sends minus the
' quantity and "-" sends plus the quantity. This covers real stock, transport, preparation,
' order-related quantities, available movements, lot quantities, production and subcontract bills
' and packaging. The warehouse for order-related quantities comes from the MagazzinoOrdine
' argument or, when that is blank, from the linked purchase, subcontract, production or sales
' order row. On request it calls itself for dependent and linked movements, then removes the
' location movement and calls AssegnaCespiteaUltimoDipendente for the product. All work runs on
' the caller's connection and transaction, and any failure is logged and returned as False.
Imports System.Data.Odbc
Imports System.Xml.Serialization
Imports TelnoVan.FunzioniMatematiche
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter.Report
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports Siberix.ReportWriter

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Returns True only when every step succeeds; any failure, whether thrown here or reported by
    ''' a helper, ends in the Catch and gives False. EliminaRigaFisicamente chooses between
    ''' EliminaMovimentoMagazzino_Dati and AnnullaMovimentoMagazzino_Dati, and it is passed
    ''' unchanged to cascaded deletions. EliminaMovimentoOrigine turns the cascade on. A non-blank
    ''' MagazzinoOrdine replaces the warehouse that would otherwise be read from the linked order
    ''' row.
    ''' </summary>
    Public Function EliminaMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMovimento As Integer, _
                                              Optional ByVal EliminaRigaFisicamente As Boolean = True, Optional ByVal EliminaMovimentoOrigine As Boolean = False, Optional ByVal MagazzinoOrdine As String = "") As Boolean
        Try
            ' The movement is read once, before its row is removed, and this in-memory copy
            ' supplies product, quantity, warehouses, date and keys to every later reversal.
            Dim Movimento As MovimentoMagazzino = Me.RecuperaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento)
            ' A key of zero or less means no movement was found; the requested key is appended to
            ' the error text so the log shows which one failed.
            If Movimento.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino_" & ChiaveMovimento)
            ' Movements whose date Login.DataMovimentoBloccata reports as blocked are refused
            ' here, before any write, so nothing in the transaction is touched.
            If Login.DataMovimentoBloccata(Movimento.Data) Then Throw New Exception("er_DATABLOCKMOV")

            ' The causale drives every reversal below; a blank Codice, with Nothing treated as
            ' empty, counts as a failed lookup and stops the deletion before any change.
            Dim CausaleMovimento As CausaliMovimentoMagazzino = Me.RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, DBdataTran, Movimento.Causale)
            If If(CausaleMovimento.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniCausaliMovimentoMagazzino_" & Movimento.Causale)

            'NEL CASO INVOCATO DALL'ELIMINAZIONE DI UN MOVIMENTO ORIGINE verifica ed assegno MagazzinoOrdine
            If If(MagazzinoOrdine, "").Trim = "" Then
                ' Purchase, subcontract and sales orders are resolved through the row key
                ' ChiaveRigaOrdine, production through the order key ChiaveOrdine. If no branch
                ' matches, MagazzinoOrdine stays blank and the whole order-quantity block further
                ' down is skipped.
                If Movimento.ChiaveRigaOrdine > 0 AndAlso Movimento.TipoOrdine = TipoOrdine.Acquisto Then
                    Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
                    ' Only the Magazzino field of the returned row is used; a row key of zero or
                    ' less means the order row was not found and the deletion stops.
                    Dim RigaOrdineAcquisto As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = FunzioniOrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, Movimento.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RigaOrdineAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & Movimento.ChiaveRigaOrdine)
                    ' Assigning the ByVal parameter changes only the local copy, so the caller's
                    ' value is not affected.
                    MagazzinoOrdine = RigaOrdineAcquisto.Magazzino
                ElseIf Movimento.ChiaveRigaOrdine > 0 AndAlso Movimento.TipoOrdine = TipoOrdine.ContoLavoro Then
                    Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim RigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, Movimento.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & Movimento.ChiaveRigaOrdine)
                    MagazzinoOrdine = RigaOrdineContoLavoro.Magazzino
                ElseIf Movimento.ChiaveOrdine > 0 AndAlso Movimento.TipoOrdine = TipoOrdine.Produzione Then
                    Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    ' For production the lookup goes by the order key, and the whole order's
                    ' Magazzino is taken as the order warehouse.
                    Dim RigaOrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, Movimento.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RigaOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Movimento.ChiaveRigaOrdine)
                    MagazzinoOrdine = RigaOrdineProduzione.Magazzino
                ElseIf Movimento.ChiaveRigaOrdine > 0 AndAlso Movimento.TipoOrdine = TipoOrdine.Vendita Then
                    Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                    Dim RigaOrdineVendita As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, Movimento.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RigaOrdineVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & Movimento.ChiaveRigaOrdine)
                    MagazzinoOrdine = RigaOrdineVendita.Magazzino
                End If
            End If

            ' A quality-control record linked to the movement is deleted only when the movement's
            ' warehouse equals the record's destination warehouse and its inspection level is
            ' exactly "FP"; otherwise the record stays.
            If Movimento.ChiaveControlloQ > 0 Then
                Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
                Dim ControlloQualitaLotto As FunzioniControlloQualita.ControlloQualitaLotti = FunzioniControlloQualita.RecuperaControlloQualitaLotti(DBdata, DBdataTran, Movimento.ChiaveControlloQ)
                If ControlloQualitaLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaControlloQualitaLotti_" & Movimento.ChiaveControlloQ)
                If Movimento.Magazzino = ControlloQualitaLotto.MagazzinoDestinazione AndAlso ControlloQualitaLotto.LivelloIspezione = "FP" Then
                    If Not FunzioniControlloQualita.EliminaControlloQualitaLotti(DBdata, DBdataTran, ControlloQualitaLotto.Chiave) Then Throw New Exception("er_EliminaControlloQualitaLotti_" & ControlloQualitaLotto.Chiave)
                End If
            End If


            ' Richiamo la funzione x eliminare la riga del movimento fisicamente o semplicemene annullarla
            If EliminaRigaFisicamente Then
                ' The stored row is removed or annulled before any stock is reversed; because
                ' Movimento is already in memory, the later steps do not need the row to be
                ' readable.
                If Not EliminaMovimentoMagazzino_Dati(DBdata, DBdataTran, ChiaveMovimento) Then Throw New Exception("er_EliminaMovimentoMagazzino_Dati_" & ChiaveMovimento)
            Else
                If Not AnnullaMovimentoMagazzino_Dati(DBdata, DBdataTran, ChiaveMovimento) Then Throw New Exception("er_AnnullaMovimentoMagazzino_Dati_" & ChiaveMovimento)
            End If

            'Controllo se il movimento ha influito sulla quantità reale dei prodotti, in base alla causale
            If CausaleMovimento.AggQuantita.Trim = "+" Then
                ' Sign reversal on the movement's own warehouse. For example, Quantita 10 on
                ' warehouse A with AggQuantita "+" sends -10 to the Reale stock of A, and with "-"
                ' it sends +10. AggiornaDataUltimoMovimento and the movement date are passed
                ' through unchanged.
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, -Movimento.Quantita, _
                                                TipologiaGiacenza.Reale, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ' With "=", the available-for-picking figure of this movement itself
                ' (ChiaveMovimento) is corrected with the same sign as the real stock. The "+" and
                ' "-" values handled further down act on the origin movement instead.
                If CausaleMovimento.AggMovimentiDisponibili.Trim = "=" Then
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimento, Movimento.Prodotto, Movimento.CodiceCommessa, _
                                                                   -Movimento.Quantita, Movimento.Data, Movimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                End If
            ElseIf CausaleMovimento.AggQuantita.Trim = "-" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, Movimento.Quantita, _
                                                TipologiaGiacenza.Reale, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If CausaleMovimento.AggMovimentiDisponibili.Trim = "=" Then
                    ' This mirrors the "+" case: the positive quantity gives back what the causale
                    ' had taken from this movement's availability.
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimento, Movimento.Prodotto, Movimento.CodiceCommessa, _
                                                                   Movimento.Quantita, Movimento.Data, Movimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                End If
            End If

            'Controllo se il movimento ha influito sulla quantità in trasporto in uscita, in base alla causale
            If CausaleMovimento.AggQuantitaTrasportoInUscita.Trim = "+" Then
                ' Transport-out, transport-in and preparation quantities follow the same rule on
                ' the movement's own warehouse. Each flag is checked on its own, so one causale
                ' can reverse several of them in a single call.
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, -Movimento.Quantita, _
                                                TipologiaGiacenza.TrasportoInUscita, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            ElseIf CausaleMovimento.AggQuantitaTrasportoInUscita.Trim = "-" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, Movimento.Quantita, _
                                                TipologiaGiacenza.TrasportoInUscita, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            'Controllo se il movimento ha influito sulla quantità in trasporto in ingresso, in base alla causale
            If CausaleMovimento.AggQuantitaTrasportoInIngresso.Trim = "+" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, -Movimento.Quantita, _
                                                TipologiaGiacenza.TraportoInEntrata, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            ElseIf CausaleMovimento.AggQuantitaTrasportoInIngresso.Trim = "-" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, Movimento.Quantita, _
                                                TipologiaGiacenza.TraportoInEntrata, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            'Controllo se il movimento ha influito sulla quantità in allestimento, in base alla causale
            If CausaleMovimento.AggQuantitaInAllestimento.Trim = "+" Then
                ' A flag that is neither "+" nor "-" after trimming leaves that quantity
                ' untouched.
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, -Movimento.Quantita, _
                                                TipologiaGiacenza.InAllestimento, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            ElseIf CausaleMovimento.AggQuantitaInAllestimento.Trim = "-" Then
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, Movimento.Quantita, _
                                                TipologiaGiacenza.InAllestimento, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            'Controllo se il movimento ha influito sulle quantità impegnate o in lavorazione, in base alla causale
            If If(MagazzinoOrdine, "").Trim <> "" Then
                ' These quantities are booked on MagazzinoOrdine, which can differ from the
                ' movement's warehouse. For example, a movement on warehouse B whose order row
                ' names warehouse A has its real stock reversed on B and these order quantities
                ' reversed on A.
                If CausaleMovimento.AggQuantitaInLavorazione.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, -Movimento.Quantita, _
                                                    TipologiaGiacenza.InLavorazione, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf CausaleMovimento.AggQuantitaInLavorazione.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, Movimento.Quantita, _
                                                    TipologiaGiacenza.InLavorazione, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                'Controllo se il movimento ha influito sulla quantità inOrdineAcquisto, in base alla causale
                If CausaleMovimento.AggQuantitaInOrdineAcquisto.Trim = "+" Then
                    ' Purchase-order and subcontract-order quantities use the same sign reversal
                    ' on MagazzinoOrdine.
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, -Movimento.Quantita, _
                                                    TipologiaGiacenza.InOrdineAcquisto, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf CausaleMovimento.AggQuantitaInOrdineAcquisto.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, Movimento.Quantita, _
                                                    TipologiaGiacenza.InOrdineAcquisto, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                'Controllo se il movimento ha influito sulla quantità inOrdineContoLavoro, in base alla causale
                If CausaleMovimento.AggQuantitaInOrdineContoLavoro.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, -Movimento.Quantita, _
                                                    TipologiaGiacenza.InOrdineContoLavoro, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf CausaleMovimento.AggQuantitaInOrdineContoLavoro.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, Movimento.Quantita, _
                                                    TipologiaGiacenza.InOrdineContoLavoro, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                'Controllo se il movimento ha influito sulla quantità impegnataPerContoLavoro, in base alla causale
                If CausaleMovimento.AggQuantitaImpegnataPerContoLavoro.Trim = "+" Then
                    ' Unlike its neighbours, the committed-for-subcontract quantity is reversed on
                    ' the movement's own warehouse, yet it is reached only when MagazzinoOrdine is
                    ' not blank.
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, -Movimento.Quantita, _
                                                    TipologiaGiacenza.ImpegnataPerContoLavoro, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf CausaleMovimento.AggQuantitaImpegnataPerContoLavoro.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, Movimento.Magazzino, Movimento.Prodotto, Movimento.Quantita, _
                                                    TipologiaGiacenza.ImpegnataPerContoLavoro, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                'Controllo se il movimento ha influito sulla quantità impegnataPerProduzione, in base alla causale
                If CausaleMovimento.AggQuantitaImpegnataPerProduzione.Trim = "+" Then
                    ' Production and customer-order commitments are reversed on MagazzinoOrdine
                    ' like the in-work and in-order quantities.
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, -Movimento.Quantita, _
                                                    TipologiaGiacenza.ImpegnataPerProduzione, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf CausaleMovimento.AggQuantitaImpegnataPerProduzione.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, Movimento.Quantita, _
                                                    TipologiaGiacenza.ImpegnataPerProduzione, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                'Controllo se il movimento ha influito sulla quantità impegnata per Ordine Cliente, in base alla causale
                If CausaleMovimento.AggQuantitaImpegnataPerOrdineCliente.Trim = "+" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, -Movimento.Quantita, _
                                                    TipologiaGiacenza.ImpegnataPerOrdineCliente, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf CausaleMovimento.AggQuantitaImpegnataPerOrdineCliente.Trim = "-" Then
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Movimento.Prodotto, Movimento.Quantita, _
                                                    TipologiaGiacenza.ImpegnataPerOrdineCliente, CausaleMovimento.AggiornaDataUltimoMovimento, Movimento.Data) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If


            'Controllo se il movimento ha influito sulle quantità dei movimenti disponibili, in base alla causale
            If CausaleMovimento.AggMovimentiDisponibili.Trim = "+" Then
                'ripristino dei valori dei movimenti di origine
                If Movimento.ChiaveMovimentoOrigine > 0 Then
                    ' For "+" and "-", the correction goes to the origin movement named by
                    ' ChiaveMovimentoOrigine, with the usual sign reversal; a movement whose
                    ' origin key is zero or less skips it.
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, Movimento.ChiaveMovimentoOrigine, Movimento.Prodotto, Movimento.CodiceCommessa, _
                                                                   -Movimento.Quantita, Movimento.Data, Movimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                End If

            ElseIf CausaleMovimento.AggMovimentiDisponibili.Trim = "-" Then
                'ripristino dei valori dei movimenti di origine
                If Movimento.ChiaveMovimentoOrigine > 0 Then
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, Movimento.ChiaveMovimentoOrigine, Movimento.Prodotto, Movimento.CodiceCommessa, _
                                                                 Movimento.Quantita, Movimento.Data, Movimento.ChiaveLotto) Then Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                End If
            End If

            'Se si chiede di eliminare i movimenti scarichi di origine associati allora 
            ' qui effettuo il calcolo ed il ripristino delle giacenze e movimenti disponibili
            ' e fisicamente (se previsto dalla modalità di eliminazione) eliminare le righe del movimento origine associate
            If EliminaMovimentoOrigine Then

                ' Each movement that names this one as its origin is deleted by a recursive call
                ' with EliminaMovimentoOrigine False and a blank MagazzinoOrdine. The cascade
                ' therefore goes only one level deep, and each child resolves its own order
                ' warehouse while inheriting the physical-or-annul mode.
                For Each movimentoOrigine As FunzioniMagazzino.MovimentoMagazzino In Me.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, DBdataTran, Movimento.Chiave)
                    ' A failing child has already logged its own error and returned False; this
                    ' call then throws and logs again with the child key.
                    If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, movimentoOrigine.Chiave, EliminaRigaFisicamente, False, "") Then Throw New Exception("er_EliminaMovimentoMagazzino_" & movimentoOrigine.Chiave)
                Next

                ' Elimina movimenti in Scarico ad altro Magazzino- ma solo se il movimento non è legato ad una causale MOVIMENTO A MAGAZZINO
                If Movimento.ChiaveDDT = 0 AndAlso Movimento.ChiaveFattura = 0 AndAlso Movimento.ChiaveOrdine = 0 _
                    AndAlso Movimento.ChiaveCollegamentoMovimenti > 0 Then
                    ' Movements sharing ChiaveCollegamentoMovimenti are deleted the same way, but
                    ' only for a movement without DDT, invoice or order key. The lookup is called
                    ' with zeros and blanks for its remaining arguments.
                    For Each movMagOrigine As FunzioniMagazzino.MovimentoMagazzino In Me.RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimenti(DBdata, DBdataTran, Movimento.ChiaveCollegamentoMovimenti, 0, "", 0, "", 0, "")
                        If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, movMagOrigine.Chiave, EliminaRigaFisicamente, False, "") Then Throw New Exception("er_EliminaMovimentoMagazzino_" & movMagOrigine.Chiave)
                    Next
                End If

            End If

            'Controllo se il movimento riguarda un lotto,e se ha influito sulle quantità di lotto 
            If Movimento.ChiaveLotto <> 0 Then
                ' Lot quantities are touched only when ChiaveLotto is non-zero. The collaudo,
                ' available and used quantities are checked independently, each with the same
                ' "+"/"-" reversal.
                Dim FunzioniControlloQualita As New FunzioniControlloQualita(Me.Login)
                If CausaleMovimento.AggLottoCollaudo.Trim = "+" Then
                    ' A "+" flag sends minus the quantity, e.g. -10 for Quantita 10; a "-" flag
                    ' sends +10.
                    If Not FunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Movimento.ChiaveLotto, -Movimento.Quantita, FunzioniControlloQualita.TipoQuantita.Collaudo) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                ElseIf CausaleMovimento.AggLottoCollaudo.Trim = "-" Then
                    If Not FunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Movimento.ChiaveLotto, Movimento.Quantita, FunzioniControlloQualita.TipoQuantita.Collaudo) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                End If
                If CausaleMovimento.AggLottoDisponibile.Trim = "+" Then
                    If Not FunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Movimento.ChiaveLotto, -Movimento.Quantita, FunzioniControlloQualita.TipoQuantita.Disponibile) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                ElseIf CausaleMovimento.AggLottoDisponibile.Trim = "-" Then
                    If Not FunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Movimento.ChiaveLotto, Movimento.Quantita, FunzioniControlloQualita.TipoQuantita.Disponibile) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                End If
                If CausaleMovimento.AggLottoUtilizzata.Trim = "+" Then
                    If Not FunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Movimento.ChiaveLotto, -Movimento.Quantita, FunzioniControlloQualita.TipoQuantita.Utilizzata) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                ElseIf CausaleMovimento.AggLottoUtilizzata.Trim = "-" Then
                    If Not FunzioniControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Movimento.ChiaveLotto, Movimento.Quantita, FunzioniControlloQualita.TipoQuantita.Utilizzata) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                End If
            End If

            'Controllo se il movimento è legato ad un ordine, se si effettuo tutti i controlli relativi, gli aggiornamenti effettuati differiscono a seconda del tipo di ordine
            'ho deciso di non fare l'aggiornamento dei campi di spedizione
            If Movimento.ChiaveOrdine > 0 AndAlso Movimento.TipoOrdine = TipoOrdine.Produzione Then
                ' For a production order, every bill row of the order with a positive key and the
                ' movement's product gets its picked quantity corrected by the reversed amount; if
                ' two rows match, each receives the full quantity. The flag is compared without
                ' Trim here.
                If CausaleMovimento.AggDistintaProduzioneQtaPrelevata = "+" Then
                    Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    ' The bill list is fetched in each branch only when its flag is set, so orders
                    ' with other flag values cause no lookup.
                    Dim DistinteOrdine As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, Movimento.ChiaveOrdine, "")
                    For Each Distinta As FunzioniOrdiniProduzione.DistintaOrdine In DistinteOrdine
                        If Distinta.Chiave > 0 AndAlso Distinta.CodiceProdotto = Movimento.Prodotto Then
                            If Not FunzioniOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, Distinta.Chiave, -Movimento.Quantita) Then Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")
                        End If
                    Next
                ElseIf CausaleMovimento.AggDistintaProduzioneQtaPrelevata = "-" Then
                    Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    Dim DistinteOrdine As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, Movimento.ChiaveOrdine, "")
                    For Each Distinta As FunzioniOrdiniProduzione.DistintaOrdine In DistinteOrdine
                        If Distinta.Chiave > 0 AndAlso Distinta.CodiceProdotto = Movimento.Prodotto Then
                            If Not FunzioniOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, Distinta.Chiave, Movimento.Quantita) Then Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")
                        End If
                    Next
                End If

                ' Packaging is handled independently of the bill rows, so one causale may reverse
                ' both.
                If CausaleMovimento.AggImballiProduzioneQtaUtilizzata = "+" Then
                    Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    Dim Imballi As ArrayList = FunzioniOrdiniProduzione.RecuperaImballiOrdine(DBdata, DBdataTran, Movimento.ChiaveOrdine, "")
                    For Each Imballo As FunzioniOrdiniProduzione.ImballoOrdine In Imballi
                        ' Only packaging components whose code matches the product (trimmed, with
                        ' Nothing treated as empty), whose unloading mode is Versamento and which
                        ' are not yet Saldato are adjusted; settled packaging keeps its used
                        ' quantity.
                        If (If(Imballo.CodiceComponente, "").Trim = Movimento.Prodotto AndAlso Imballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento AndAlso Not Imballo.Saldato) Then
                            If Not FunzioniOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, Imballo.Chiave, -Movimento.Quantita) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
                        End If
                    Next
                ElseIf CausaleMovimento.AggImballiProduzioneQtaUtilizzata = "-" Then
                    Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    Dim Imballi As ArrayList = FunzioniOrdiniProduzione.RecuperaImballiOrdine(DBdata, DBdataTran, Movimento.ChiaveOrdine, "")
                    For Each Imballo As FunzioniOrdiniProduzione.ImballoOrdine In Imballi
                        If (If(Imballo.CodiceComponente, "").Trim = Movimento.Prodotto AndAlso Imballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento AndAlso Not Imballo.Saldato) Then
                            If Not FunzioniOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, Imballo.Chiave, Movimento.Quantita) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
                        End If
                    Next
                End If
            ElseIf Movimento.ChiaveOrdine > 0 AndAlso Movimento.TipoOrdine = TipoOrdine.ContoLavoro Then
                If CausaleMovimento.AggDistintaContoLavoroQtaUtilizzata = "+" Then
                    Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    ' Subcontract bill rows are looked up by the order row key, not the order key,
                    ' and matched on product. Only the middle quantity argument carries the
                    ' reversed amount; the other two are passed as zero, followed by False.
                    Dim DistinteRigaOrdineContoLavoro As ArrayList = FunzioniOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, Movimento.ChiaveRigaOrdine, "")
                    For Each DistintaRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In DistinteRigaOrdineContoLavoro
                        If DistintaRigaOrdineContoLavoro.Chiave > 0 AndAlso DistintaRigaOrdineContoLavoro.Prodotto = Movimento.Prodotto Then
                            If Not FunzioniOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.Chiave, 0R, _
                                                                                                            -Movimento.Quantita, 0R, False) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                        End If
                    Next
                ElseIf CausaleMovimento.AggDistintaContoLavoroQtaUtilizzata = "-" Then
                    Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim DistinteRigaOrdineContoLavoro As ArrayList = FunzioniOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, Movimento.ChiaveRigaOrdine, "")
                    For Each DistintaRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In DistinteRigaOrdineContoLavoro
                        If DistintaRigaOrdineContoLavoro.Chiave > 0 AndAlso DistintaRigaOrdineContoLavoro.Prodotto = Movimento.Prodotto Then
                            If Not FunzioniOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, DistintaRigaOrdineContoLavoro.Chiave, 0R, _
                                                                                                            Movimento.Quantita, 0R, False) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                        End If
                    Next
                End If
            End If

            ' The location movement tied to this warehouse movement is deleted too; a key of zero
            ' or less means there is none and the step is skipped.
            Dim MovimentoUbicazioni As MovimentoUbicazioni = Me.RecuperaMovimentoUbicazioniDaMovMaga(DBdata, DBdataTran, Movimento.Chiave)
            If MovimentoUbicazioni.Chiave > 0 Then If Not EliminaMovimentoUbicazioni(DBdata, DBdataTran, MovimentoUbicazioni.Chiave, False, 0) Then Throw New Exception("er_EliminaMovimentoUbicazioni_" & MovimentoUbicazioni.Chiave)

            'ASSEGNA CESPITE AL DIPENDENTE
            If Not AssegnaCespiteaUltimoDipendente(DBdata, DBdataTran, Movimento.Prodotto) Then Throw New Exception("er_AssegnaCespiteaUltimoDipendente_" & ChiaveMovimento & "_" & Movimento.Prodotto)

            ' This is reached only after every step, including the asset assignment for the
            ' product, has succeeded; that assignment runs on every deletion whatever the causale.
            Return True
        Catch ex As Exception
            ' Any exception, including the er_ codes thrown above, is logged with the current user
            ' and turned into False. Nothing here rolls back DBdataTran, so writes already made in
            ' it stay pending, and the caller that owns the transaction decides whether to commit
            ' or roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
