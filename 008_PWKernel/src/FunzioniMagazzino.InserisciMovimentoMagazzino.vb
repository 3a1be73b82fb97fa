' Records one warehouse movement and then pushes its quantity into every stock figure that the
' movement's causale asks for, all through the caller's connection and transaction. The movement
' row is written first. Its new key is both the return value and the target when the movement's
' own pick-available quantity is adjusted. The causale object drives every later step: most of its
' flags hold "+", "-" or something else, which add Quantita, subtract it, or leave that figure
' alone. AggMovimentiDisponibili also accepts "=". After the warehouse buckets come the
' order-warehouse buckets, the origin movement, the lot buckets, the production or subcontracting
' order lines and a final asset assignment step, and any failure is logged and turned into a
' return value of -1.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports TelnoVan
Imports Siberix.ReportWriter

Partial Public Class FunzioniMagazzino


    ''' <summary>
    ''' Returns the key of the inserted movement on success and -1 on any failure. The first failing
    ''' step stops the sequence, so updates already made stay pending inside DBdataTran. Nothing
    ''' here commits, rolls back or closes the transaction, so the caller must check for -1 and roll
    ''' back itself to keep movement and stock rows consistent. Prezzo, Nota, VoceDiCosto, the
    ''' location arguments and the DDT, invoice, list, picking and link keys are only handed to
    ''' InserisciMovimentoMagazzino_Dati.
    ''' </summary>
    Public Function InserisciMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objMagazzino As Magazzino, ByVal Prodotto As String, ByVal objCausale As CausaliMovimentoMagazzino, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Data As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoChiaveDettaglioCommessa As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal ChiaveMovimentoOrigine As Integer, ByVal VoceDiCosto As String, ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal ChiavePrelievo As Integer, ByVal Nota As String, ByVal MagazzinoOrdine As String, ByVal Ubicazione As String, ByVal ChiaveRigaLista As Integer) As Integer
        Try
            ' The blocked-date check comes before any write, so a movement dated inside a blocked
            ' period changes nothing. The thrown code reaches the catch block at the end and the
            ' caller just sees -1.
            If Login.DataMovimentoBloccata(Data) Then
                Throw New Exception("er_DATABLOCKMOV")
            End If

            ' Inserisco record nuovo
            InserisciMovimentoMagazzino = InserisciMovimentoMagazzino_Dati(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, objCausale.Codice, objCausale.Segno, UnitaMisura, Quantita, Prezzo, Data, TipoElemento, CodiceElemento, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT, ChiaveFattura, ChiaveRigaFattura, TipoFattura, NumeroFattura, DataFattura, ChiaveOrdine, ChiaveRigaOrdine, NumeroOrdine, DataOrdine, TipoOrdine, RiferimentoNumeroMovimentoContabile, RiferimentoChiaveDettaglioCommessa, CodiceCommessa, ChiaveDettaglioRigaCommessa, ChiaveMovimentoOrigine, VoceDiCosto, ChiaveCollegamentoMovimenti, ChiaveLotto, ChiaveTestataLotto, ChiavePrelievo, Nota, ChiaveRigaLista, objMagazzino.Ubicazioni, Ubicazione)

            ' Inside the function, the bare name InserisciMovimentoMagazzino reads the return
            ' variable just assigned, which is the key produced by
            ' InserisciMovimentoMagazzino_Dati. Zero or a negative key counts as a failed insert.
            ' A good key is reused below to adjust the new movement's own pick-available quantity.
            If InserisciMovimentoMagazzino <= 0 Then
                Throw New Exception("er_InserisciRigaMovimentoMagazzino")
            End If

            ' Real stock of objMagazzino follows the causale's AggQuantita flag. "+" loads
            ' Quantita, "-" unloads it by passing -Quantita, and any other trimmed value,
            ' including an empty one, skips both the stock update and the pick-available update
            ' nested inside. For example, Quantita 5 with "-" asks AggiornaGiacenzaProdotto for a
            ' change of -5 on the Reale bucket.
            If objCausale.AggQuantita.Trim = "+" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, Quantita, TipologiaGiacenza.Reale, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' The "=" value makes the adjustment target the movement just inserted, with the
                ' same sign as the real stock change. The "+" and "-" values of this same flag are
                ' handled further down and target the origin movement instead. Because this check
                ' is nested here, "=" has no effect when AggQuantita is neither "+" nor "-".
                If objCausale.AggMovimentiDisponibili.Trim = "=" Then
                    'Aggiorno i movimenti disponibili per il prelievo
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, InserisciMovimentoMagazzino, Prodotto, CodiceCommessa, Quantita, Data, ChiaveLotto) Then
                        Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    End If
                End If
            ElseIf objCausale.AggQuantita.Trim = "-" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, -Quantita, TipologiaGiacenza.Reale, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' This is the same rule as the loading branch but with the negated quantity, so
                ' Quantita 5 lowers the new movement's available amount by 5 while real stock
                ' drops by 5.
                If objCausale.AggMovimentiDisponibili.Trim = "=" Then
                    'Aggiorno i movimenti disponibili per il prelievo
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, InserisciMovimentoMagazzino, Prodotto, CodiceCommessa, -Quantita, Data, ChiaveLotto) Then
                        Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    End If
                End If
            End If

            '------------------------ Quantità in trasporto in uscita ------------------------'
            If objCausale.AggQuantitaTrasportoInUscita.Trim = "+" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, Quantita, TipologiaGiacenza.TrasportoInUscita, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    ' The transport and preparation sections up to the order-warehouse block all
                    ' update objMagazzino.Codice. Each passes the causale's
                    ' AggiornaDataUltimoMovimento together with Data, exactly as the real-stock
                    ' update does.
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            ElseIf objCausale.AggQuantitaTrasportoInUscita.Trim = "-" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, -Quantita, TipologiaGiacenza.TrasportoInUscita, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            '------------------------ Quantità in trasporto in entrata con DDT ------------------------'
            If objCausale.AggQuantitaTrasportoInIngresso.Trim = "+" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, Quantita, TipologiaGiacenza.TraportoInEntrata, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    ' Inbound-transport quantity is kept apart from real stock. A causale can set
                    ' this flag to "+" while leaving AggQuantita blank, so goods are counted as
                    ' arriving without moving the Reale bucket.
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            ElseIf objCausale.AggQuantitaTrasportoInIngresso.Trim = "-" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, -Quantita, TipologiaGiacenza.TraportoInEntrata, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            '------------------------ Quantità in allestimento ------------------------'
            If objCausale.AggQuantitaInAllestimento.Trim = "+" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, Quantita, TipologiaGiacenza.InAllestimento, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    ' The flags are independent, so one causale may change several buckets at
                    ' once, each by the full Quantita. For example, "-" on AggQuantita and "+" on
                    ' AggQuantitaInAllestimento with Quantita 5 gives -5 on Reale and +5 on
                    ' InAllestimento.
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            ElseIf objCausale.AggQuantitaInAllestimento.Trim = "-" Then
                ' Aggiorno la giacenza del prodotto
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, objMagazzino.Codice, Prodotto, -Quantita, TipologiaGiacenza.InAllestimento, objCausale.AggiornaDataUltimoMovimento, Data) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            '-----------------------------------------------------------------------------------------------'
            '--------------------------- AGGIORNAMENTO MAGAZZINO ORDINE ------------------------------------'
            '-----------------------------------------------------------------------------------------------'
            If If(MagazzinoOrdine, "").Trim <> "" Then

                ' Quantità in lavorazione --------------------------------------------------------------------------
                If objCausale.AggQuantitaInLavorazione.Trim = "+" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, Quantita, TipologiaGiacenza.InLavorazione, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        ' The enclosing block runs only when MagazzinoOrdine is non-empty after
                        ' trimming. If(MagazzinoOrdine, "") turns Nothing into an empty string, so
                        ' a missing order warehouse skips the block instead of failing on Trim.
                        ' All six buckets in the block are written against MagazzinoOrdine, not
                        ' objMagazzino.Codice, so order quantities can sit in a different
                        ' warehouse from the one taking the physical movement.
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                ElseIf objCausale.AggQuantitaInLavorazione.Trim = "-" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, -Quantita, TipologiaGiacenza.InLavorazione, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If
                '---------------------------------------------------------------------------------------------------


                ' Quantità in ordine acquisto -----------------------------------------------------------------------
                If objCausale.AggQuantitaInOrdineAcquisto.Trim = "+" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, Quantita, TipologiaGiacenza.InOrdineAcquisto, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        ' Purchase-order quantity on the order warehouse follows the same "+"/"-"
                        ' rule. Any other flag value leaves this bucket unchanged.
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                ElseIf objCausale.AggQuantitaInOrdineAcquisto.Trim = "-" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, -Quantita, TipologiaGiacenza.InOrdineAcquisto, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If
                '---------------------------------------------------------------------------------------------------


                ' Quantità in ordine conto lavoro ------------------------------------------------------------------
                If objCausale.AggQuantitaInOrdineContoLavoro.Trim = "+" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, Quantita, TipologiaGiacenza.InOrdineContoLavoro, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        ' Subcontracting-order quantity also goes to MagazzinoOrdine, and it is
                        ' independent of the purchase-order flag above.
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                ElseIf objCausale.AggQuantitaInOrdineContoLavoro.Trim = "-" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, -Quantita, TipologiaGiacenza.InOrdineContoLavoro, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If
                '---------------------------------------------------------------------------------------------------

                '------------------------ Quantità impegnata in ingresso per MT conto lavoro --------------------------'
                If objCausale.AggQuantitaImpegnataPerContoLavoro.Trim = "+" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, Quantita, TipologiaGiacenza.ImpegnataPerContoLavoro, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                ElseIf objCausale.AggQuantitaImpegnataPerContoLavoro.Trim = "-" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, -Quantita, TipologiaGiacenza.ImpegnataPerContoLavoro, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If
                '------------------------------------------------------------------------------------------------------------

                ' Quantità impegnata per produzione -----------------------------------------------------------------------
                If objCausale.AggQuantitaImpegnataPerProduzione.Trim = "+" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, Quantita, TipologiaGiacenza.ImpegnataPerProduzione, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        ' The commitment buckets in this block (subcontracting, production,
                        ' customer order) are separate from real stock. Changing one of them never
                        ' touches Reale, which only the AggQuantita flag above moves.
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                ElseIf objCausale.AggQuantitaImpegnataPerProduzione.Trim = "-" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, -Quantita, TipologiaGiacenza.ImpegnataPerProduzione, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If
                '---------------------------------------------------------------------------------------------------

                ' Quantità impegnata per ordine cliente -------------------------------------------------------------------
                If objCausale.AggQuantitaImpegnataPerOrdineCliente.Trim = "+" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, Quantita, TipologiaGiacenza.ImpegnataPerOrdineCliente, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                ElseIf objCausale.AggQuantitaImpegnataPerOrdineCliente.Trim = "-" Then
                    ' Aggiorno la giacenza del prodotto
                    If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, MagazzinoOrdine, Prodotto, -Quantita, TipologiaGiacenza.ImpegnataPerOrdineCliente, objCausale.AggiornaDataUltimoMovimento, Data) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If
                '---------------------------------------------------------------------------------------------------

            End If
            '-----------------------------------------------------------------------------------------------'
            '-----------------------------------------------------------------------------------------------'

            'Se há definito un movimento di origine, modifico la quantita disponibile di tale movimento
            If ChiaveMovimentoOrigine > 0 Then
                ' Only a positive ChiaveMovimentoOrigine reaches this point. Here "+" and "-"
                ' adjust the pick-available quantity of that earlier movement rather than the new
                ' one, and "=" is not acted on. For example, a pick of 3 against an origin
                ' movement with the flag at "-" lowers the origin's available amount by 3, using
                ' the same commission, date and lot arguments as the new movement.
                If objCausale.AggMovimentiDisponibili.Trim = "+" Then
                    'Aggiorno i movimenti disponibili per il prelievo
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimentoOrigine, Prodotto, CodiceCommessa, Quantita, Data, ChiaveLotto) Then
                        Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    End If
                ElseIf objCausale.AggMovimentiDisponibili.Trim = "-" Then
                    'Aggiorno i movimenti disponibili per il prelievo
                    If Not AggiornaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimentoOrigine, Prodotto, CodiceCommessa, -Quantita, Data, ChiaveLotto) Then
                        Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
                    End If
                End If
            End If

            '-----------------------------------------------------------------------------------------------'
            '-------------------------- AGGIORNAMENTO GIACENZA LOTTI -------------------------------------'
            '-----------------------------------------------------------------------------------------------'
            If ChiaveLotto <> 0 Then
                ' Lot quantities are touched only when ChiaveLotto is non-zero. Unlike the
                ' origin-movement check, this test is <> 0, so a negative key also enters. A
                ' single FunzioniControlloQualita instance built from the same Login serves all
                ' three lot buckets below.
                Dim objGestioneControlloQualita As New PWKernel.FunzioniControlloQualita(Login)

                'Lotto in fase di collaudo
                If objCausale.AggLottoCollaudo.Trim = "+" Then
                    ' Testing, available and used lot quantities are three independent flags, each
                    ' changed by the full Quantita. A causale releasing a lot from testing could
                    ' set Collaudo to "-" and Disponibile to "+", so Quantita 10 gives -10 on
                    ' Collaudo and +10 on Disponibile.
                    If Not objGestioneControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, Quantita, FunzioniControlloQualita.TipoQuantita.Collaudo) Then
                        Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    End If
                ElseIf objCausale.AggLottoCollaudo.Trim = "-" Then
                    If Not objGestioneControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, -Quantita, FunzioniControlloQualita.TipoQuantita.Collaudo) Then
                        Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    End If
                End If

                'Lotto disponibile
                If objCausale.AggLottoDisponibile.Trim = "+" Then
                    If Not objGestioneControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, Quantita, FunzioniControlloQualita.TipoQuantita.Disponibile) Then
                        Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    End If
                ElseIf objCausale.AggLottoDisponibile.Trim = "-" Then
                    If Not objGestioneControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, -Quantita, FunzioniControlloQualita.TipoQuantita.Disponibile) Then
                        Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    End If
                End If

                'Lotto utilizzata
                If objCausale.AggLottoUtilizzata.Trim = "+" Then
                    ' The used-quantity bucket follows the same sign rule, so a consumption
                    ' causale with "+" here and "-" on Disponibile shifts the quantity from
                    ' available to used.
                    If Not objGestioneControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, Quantita, FunzioniControlloQualita.TipoQuantita.Utilizzata) Then
                        Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    End If
                ElseIf objCausale.AggLottoUtilizzata.Trim = "-" Then
                    If Not objGestioneControlloQualita.ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto, -Quantita, FunzioniControlloQualita.TipoQuantita.Utilizzata) Then
                        Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    End If
                End If
            End If
            '-----------------------------------------------------------------------------------------------'
            '-----------------------------------------------------------------------------------------------'

            '-----------------------------------------------------------------------------------------------'
            '-------------------------- AGGIORNAMENTO PRELIEVI NELLE DISTINTE ----------------------------'
            '-----------------------------------------------------------------------------------------------'
            If ChiaveOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Produzione Then
                'Distinte produzione
                If objCausale.AggDistintaProduzioneQtaPrelevata = "+" Then
                    ' Recupero le distinte dell'ordine (se ce n'è più d'una)
                    Dim objGestioneOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    ' This block needs ChiaveOrdine > 0 and a production order type. Its flags are
                    ' compared without Trim, unlike the stock flags, so only an exact "+" or "-"
                    ' triggers them. The distinte are fetched for this order and product and are
                    ' then filtered again on a positive Chiave and an exact product code before
                    ' any update.
                    Dim arrDistinteOrdine As ArrayList = objGestioneOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, ChiaveOrdine, Prodotto)

                    ' Each matching distinta receives the whole Quantita rather than a share of
                    ' it. With two matching lines and Quantita 4, each line's picked quantity is
                    ' changed by 4. An empty list updates nothing and raises no error.
                    For Each objDistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine In arrDistinteOrdine
                        If objDistintaOrdine.Chiave > 0 AndAlso objDistintaOrdine.CodiceProdotto = Prodotto Then
                            If Not objGestioneOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, objDistintaOrdine, Quantita) Then
                                Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")
                            End If
                        End If

                    Next
                ElseIf objCausale.AggDistintaProduzioneQtaPrelevata = "-" Then
                    ' Recupero le distinte dell'ordine (se ce n'è più d'una)
                    Dim objGestioneOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    ' This mirrors the branch above, with the same lookup and filter, but passes
                    ' -Quantita so the picked quantity is reduced.
                    Dim arrDistinteOrdine As ArrayList = objGestioneOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, ChiaveOrdine, Prodotto)

                    For Each objDistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine In arrDistinteOrdine
                        If objDistintaOrdine.Chiave > 0 AndAlso objDistintaOrdine.CodiceProdotto = Prodotto Then
                            If Not objGestioneOrdiniProduzione.AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, objDistintaOrdine, -Quantita) Then
                                Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")
                            End If
                        End If

                    Next
                End If

                'Imballi produzione
                If objCausale.AggImballiProduzioneQtaUtilizzata = "+" Then
                    ' Recupero gli imballi dell'ordine
                    Dim objGestioneOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    ' The packaging flag is independent of the distinta flag, so both may run for
                    ' one movement. The packaging list is fetched for the whole order with an
                    ' empty string as the second argument and filtered here. Only components whose
                    ' trimmed code equals Prodotto and whose unloading mode is Versamento are
                    ' updated. If(..., "") keeps a component with no code from failing on Trim.
                    Dim arrImballiOrdine As ArrayList = objGestioneOrdiniProduzione.RecuperaImballiOrdine(DBdata, DBdataTran, ChiaveOrdine, "")

                    For Each objImballoOrdine As FunzioniOrdiniProduzione.ImballoOrdine In arrImballiOrdine
                        If If(objImballoOrdine.CodiceComponente, "").Trim = Prodotto AndAlso objImballoOrdine.ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                            ' Every matching packaging component gets the full Quantita. For
                            ' example, two matching components and Quantita 2 means each
                            ' component's used quantity changes by 2.
                            If Not objGestioneOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, objImballoOrdine, Quantita) Then
                                Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
                            End If
                        End If
                    Next

                ElseIf objCausale.AggImballiProduzioneQtaUtilizzata = "-" Then
                    ' Recupero gli imballi dell'ordine
                    Dim objGestioneOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    ' This mirrors the loading branch with the same lookup and Versamento filter,
                    ' and -Quantita reverses the used quantity.
                    Dim arrImballiOrdine As ArrayList = objGestioneOrdiniProduzione.RecuperaImballiOrdine(DBdata, DBdataTran, ChiaveOrdine, "")

                    For Each objImballoOrdine As FunzioniOrdiniProduzione.ImballoOrdine In arrImballiOrdine
                        If If(objImballoOrdine.CodiceComponente, "").Trim = Prodotto AndAlso objImballoOrdine.ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                            If Not objGestioneOrdiniProduzione.AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, objImballoOrdine, -Quantita) Then
                                Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
                            End If
                        End If
                    Next
                End If
                '-----------------------------------------------------------------------------------------------'

            ElseIf ChiaveOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                ' For a subcontracting order, AggDistintaContoLavoroQtaUtilizzata selects the
                ' update, again compared without Trim. The lookup is keyed by ChiaveRigaOrdine,
                ' the order row, not by ChiaveOrdine, which only gates entry into the branch. An
                ' order type that is neither production nor subcontracting skips the whole order
                ' section.
                If objCausale.AggDistintaContoLavoroQtaUtilizzata = "+" Then
                    ' Recupero le distinte dell'ordine (se ce n'è più d'una)
                    Dim objGestioneOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim arrDistinteRigaOrdineContoLavoro As ArrayList = objGestioneOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, Prodotto)

                    For Each objDistintaRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In arrDistinteRigaOrdineContoLavoro
                        ' The filter repeats the product match and needs a positive row key on
                        ' each returned line, so lines without a row key are left untouched.
                        If objDistintaRigaOrdineContoLavoro.ChiaveRigaOrdine > 0 AndAlso objDistintaRigaOrdineContoLavoro.Prodotto = Prodotto Then
                            If Not objGestioneOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, objDistintaRigaOrdineContoLavoro, 0, Quantita, 0, False) Then
                                Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                            End If
                        End If

                    Next
                ElseIf objCausale.AggDistintaContoLavoroQtaUtilizzata = "-" Then
                    ' Recupero le distinte dell'ordine (se ce n'è più d'una)
                    Dim objGestioneOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim arrDistinteRigaOrdineContoLavoro As ArrayList = objGestioneOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, Prodotto)

                    For Each objDistintaRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In arrDistinteRigaOrdineContoLavoro
                        If objDistintaRigaOrdineContoLavoro.ChiaveRigaOrdine > 0 AndAlso objDistintaRigaOrdineContoLavoro.Prodotto = Prodotto Then
                            ' This is the same call with -Quantita in that position, which
                            ' reverses the used quantity on each matching line.
                            If Not objGestioneOrdiniContoLavoro.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, objDistintaRigaOrdineContoLavoro, 0, -Quantita, 0, False) Then
                                Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                            End If
                        End If

                    Next
                End If
            End If
            '-----------------------------------------------------------------------------------------------'
            '-----------------------------------------------------------------------------------------------'

            If Not AssegnaCespiteaUltimoDipendente(DBdata, DBdataTran, Prodotto) Then
                ' This step runs for every movement that got this far, whatever the causale. The
                ' product code is appended to the error code, so the logged message names the
                ' product involved.
                Throw New Exception("er_AssegnaCespiteaUltimoDipendente_" & Prodotto)
            End If

        Catch ex As Exception
            ' Every thrown code above, and any exception raised inside the helpers, ends here. It
            ' is logged with the current user and not rethrown, so callers see only -1 and must
            ' read the log for the reason, while the transaction is left as it is.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

End Class
