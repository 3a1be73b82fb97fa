' Copies a sales order row into an existing sales invoice, and provides the low-level inserts,
' component-table upkeep and net-price entry points for invoice rows. Order-row insertion runs
' through a chain of overloads. The key-only entry opens a write connection with a transaction
' plus a separate read connection. The middle overload loads the invoice header and the order row,
' and the last one recomputes the VAT code under an exemption, derives accounts and origin data,
' inserts the row and copies eligible notes. Each inner overload reports failure as -1 or False
' and never commits, so the outer entry turns any failure into a rollback.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Inserisce nella corrente fattura di vendita la riga prelevandola dalla riga dell'ordine associato.
    ''' </summary>
    Public Function InserisciRigaFatturaVenditaDaRigaOrdine(ByVal ChiaveFattura As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Intestatario As String, ByVal ClienteFatt As String, ByVal aggTestataFatt As Boolean) As Integer
        ' DBdata carries every write under one transaction, while DBdataRead is a second
        ' connection used only for lookups made outside that transaction.
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As OdbcConnection = New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction begins before any work, so the insert and the copied notes commit or
            ' roll back together.
            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' Hands both connections and the open transaction to the overload that works from
            ' keys; it returns the new invoice row key, or -1 after logging its own error.
            Dim objChiave As Integer = Me.InserisciRigaFatturaVenditaDaRigaOrdine(DBdataRead, DBdata, DBdataTran, ChiaveFattura, ChiaveRigaOrdine, Intestatario, ClienteFatt, aggTestataFatt)
            ' Throwing here sends a failed or non-positive result into the Catch, where the
            ' transaction is rolled back instead of committed.
            If objChiave <= 0 Then Throw New Exception("er_InserisciRigaFatturaVenditaDaRigaOrdine")

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()

            Return objChiave

        Catch ex As Exception
            ' DBdataTran is still Nothing if opening the connection or starting the transaction
            ' failed, so rollback is attempted only once a transaction exists.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' Callers see -1 for any failure, the same sentinel the inner overloads use.
            Return -1
        Finally
            ' Runs on success and failure alike; after a normal commit both connections are
            ' already closed, so the State checks skip the second Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione richiamata da InserisciRigaFatturaVenditaDaRigaOrdine che inserisce la nuova riga di fattura di vendita dalla riga dell'ordine.
    ''' </summary>
    Public Function InserisciRigaFatturaVenditaDaRigaOrdine(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Intestatario As String, ByVal ClienteFatt As String, ByVal aggTestataFatt As Boolean) As Integer
        Try
            ' The header is read through the write transaction, so it sees any uncommitted changes
            ' already made in it; a Chiave of zero or less means it was not found.
            Dim ObjFatturaOri As TestataFatturaVendita = Me.RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If ObjFatturaOri.Chiave <= 0 Then Throw New Exception("er_objFatturaOri_" & ChiaveFattura)

            Dim MyFunzOrdiniVendita As New FunzioniOrdiniVendita(Login)
            ' The order row is loaded together with its notes, rendered as Html, from the same
            ' transaction; its ListaNote is walked later when notes are copied to the invoice.
            Dim ObjRigaOrd As FunzioniOrdiniVendita.RigaOrdine = MyFunzOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjRigaOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdine)

            ' Delegates to the overload that takes the loaded objects, so callers that already
            ' hold the header and order row can skip these two lookups.
            Dim Chiave As Integer = Me.InserisciRigaFatturaVenditaDaRigaOrdine(dbDataRead, DBdata, DBdataTran, ObjFatturaOri, ObjRigaOrd, Intestatario, ClienteFatt, aggTestataFatt)

            ' The error text carries both keys, so the logged entry identifies the invoice and
            ' order row involved.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaFatturaVenditaDaRigaOrdine_" & ChiaveFattura & "_" & ChiaveRigaOrdine)
            Return Chiave
        Catch ex As Exception
            ' Errors are only logged here; rollback is left to whoever owns the transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Funzione richiamata da InserisciRigaFatturaVenditaDaRigaOrdine che inserisce la nuova riga di fattura di vendita dalla riga dell'ordine.
    ''' </summary>
    Public Function InserisciRigaFatturaVenditaDaRigaOrdine(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjFatturaOri As TestataFatturaVendita, ByVal ObjRigaOrd As FunzioniOrdiniVendita.RigaOrdine, ByVal Intestatario As String, ByVal ClienteFatt As String, ByVal aggTestataFatt As Boolean) As Integer
        ' Builds one invoice row from an order row within the caller's transaction and returns its
        ' key, or -1 after logging.
        Try
            Dim MyFunzPW As New FunzioniPegasoWeb(Login)
            Dim MyFunzElementi As New FunzioniElementi(Login)
            Dim MyFunzAnag As New FunzioniAnagrafiche(Login)

            ' By default the row keeps the order row's VAT code; it is replaced only when the
            ' invoice header carries an exemption.
            Dim CodIva As String = ObjRigaOrd.CodiceIva
            ' With EsenzioneIva above zero the VAT code is recomputed from the billing customer,
            ' the exemption and the free-of-charge flag through the read connection. A Normale row
            ' passes its product code, a Gruppo row passes its group code, and any other row type
            ' passes both empty.
            If ObjFatturaOri.EsenzioneIva > 0 Then
                Dim MyFunzListini As New FunzioniListini(Login)
                Dim prodDaCalcolareIva As String = ""
                Dim gruppoProdDaCalcoloIva As String = ""
                Select Case ObjRigaOrd.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale
                        prodDaCalcolareIva = ObjRigaOrd.Prodotto
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Gruppo
                        gruppoProdDaCalcoloIva = ObjRigaOrd.Prodotto
                End Select
                Dim assoggettamento As FunzioniAnagrafiche.AssoggettamentoFiscale = MyFunzListini.RecuperaAssoggettamentoIva(dbDataRead, ObjFatturaOri.ClienteFatturazione, prodDaCalcolareIva, gruppoProdDaCalcoloIva, ObjFatturaOri.EsenzioneIva, ObjRigaOrd.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                ' The recomputed code is trimmed before use, so padding from the lookup does not
                ' reach the inserted row.
                CodIva = Trim(assoggettamento.Codice)
            End If

            ' These account fields start empty and are handed to CalcolaContiCont and then on to
            ' the insert; a False result from that call aborts the whole row.
            Dim ContoApprovazione As String = ""
            Dim ContoProgetto As String = ""
            Dim ContoMovimentazione As String = ""
            Dim MadeIn As String = ""

            ' Rows that are not Normale keep NonImpostato and an empty MadeIn, because only
            ' Normale rows look up product origin.
            Dim OriPrefEu As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato
            If Not MyFunzPW.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Vendita, ObjRigaOrd.TipoRiga, ContoMovimentazione, ContoApprovazione, ContoProgetto, ObjRigaOrd.Prodotto, ObjRigaOrd.Magazzino, ObjRigaOrd.CausaleVendita, False, False, ObjFatturaOri.IntestatarioOriginale) Then Throw New Exception("er_CalcolaContiCont_RigaOrdine_" & ObjRigaOrd.Chiave)
            If ObjRigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                ' The product code is trimmed before the origin lookup; a failed lookup aborts the
                ' row instead of inserting it without origin data.
                If Not MyFunzAnag.RecuperaMadeInOriPrefEU(dbDataRead, Trim(ObjRigaOrd.Prodotto), MadeIn, OriPrefEu) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & Trim(ObjRigaOrd.Prodotto))
            End If

            ' The invoice header supplies key, number, date, causal, payment discount, discount
            ' type and exchange rate. The order row supplies product, quantities, prices, the nine
            ' discounts, agents and links back to the order. CodIva is the possibly recomputed VAT
            ' code, and aggTestataFatt is passed through unchanged.
            Dim Chiave As Integer = Me.InserisciRigaFatturaVendita(dbDataRead, DBdata, DBdataTran, ObjFatturaOri.Chiave, ObjFatturaOri.NumeroFattura, ObjFatturaOri.DataFattura, 0, 0, ObjRigaOrd.Chiave, ObjRigaOrd.ChiaveOrdine, ObjFatturaOri.Causale, ObjRigaOrd.Magazzino, Intestatario, ClienteFatt, ObjRigaOrd.CodiceCliente, ObjRigaOrd.Valuta,
                                                               ObjRigaOrd.DataConsegnaRichiesta, ObjRigaOrd.TipoProdotto, ObjRigaOrd.TipoRiga, ObjRigaOrd.Prodotto, ObjRigaOrd.UnitaMisura, ObjRigaOrd.Quantita, ObjRigaOrd.Prezzo, ObjRigaOrd.Sconto1, ObjRigaOrd.Sconto2, ObjRigaOrd.Sconto3, ObjRigaOrd.Sconto4, ObjRigaOrd.Sconto5, ObjRigaOrd.Sconto6, ObjRigaOrd.Sconto7, ObjRigaOrd.Sconto8, ObjRigaOrd.Sconto9, ObjRigaOrd.ScontoNC,
                                                               ObjRigaOrd.Riferimenti, ObjRigaOrd.DataRiferimenti, CodIva, 0, 0, ObjRigaOrd.Capozona, ObjRigaOrd.ProvvigioneCapozona, ObjRigaOrd.Agente, ObjRigaOrd.ProvvigioneAgente, ObjRigaOrd.Negozio, ObjRigaOrd.ProvvigioneNegozio, "", False, ObjRigaOrd.Promozione, ObjRigaOrd.DistintaBase, ObjRigaOrd.Coupon, ObjRigaOrd.Omaggio, aggTestataFatt,
                                                               True, False, False, False, False, ObjRigaOrd.DescrizioneProdotto, ObjRigaOrd.Consorzio, ObjRigaOrd.Associazione, ObjRigaOrd.AreaManager, ObjFatturaOri.ScontoPagamento, ObjFatturaOri.tipoScontoPag, True, ContoApprovazione, ContoProgetto, ContoMovimentazione, ObjFatturaOri.Cambio, ObjRigaOrd.KKit, ObjRigaOrd.MegaCons, ObjRigaOrd.Commessa, ObjRigaOrd.UMVendita, ObjRigaOrd.QuantitaVendita, ObjRigaOrd.PrezzoVendita,
                                                               ObjRigaOrd.EsenteConai, MadeIn, OriPrefEu, ObjRigaOrd.ProporzionaValoreSuFatt, True)

            ' The error names the invoice key so the log shows which invoice rejected the row.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaFatturaVendita_" & ObjFatturaOri.Chiave)

            ' Only notes of type Utente or Referenza whose RIPORTASUFATTURA field is true are
            ' copied onto the new invoice row. Boolean.Parse throws on any text other than True or
            ' False, which makes the whole row return -1.
            For Each Nota As FunzioniCommenti.Nota In ObjRigaOrd.ListaNote
                If Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse Nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Then
                    If Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUFATTURA")) Then
                        ' Each copied note is linked to both the new row key and the invoice key,
                        ' and keeps its type and carry-over flag.
                        If Not Me.InserisciNotaRigaFattura(DBdata, DBdataTran, Chiave, ObjFatturaOri.Chiave, Nota.pa, CType(Nota.CampiCodice.Item("TIPONOTA"), Integer), Boolean.Parse(Nota.CampiCodice.Item("RIPORTASUFATTURA"))) Then Throw New Exception("er_InserisciNotaRigaInTransito")
                    End If
                End If
            Next
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Writes one dt_fatven_rows record and returns its key, or -1 after logging. Most values are
    ''' inlined as SQL literals; only DistintaBase travels as a positional ? parameter.
    ''' </summary>
    Private Function InserisciRigaFatturaVendita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, _
                                                      ByVal ChiaveRigaOrdine As String, ByVal ChiaveOrdine As String, _
                                                      ByVal ChiaveRigaDDT As String, ByVal ChiaveDDT As String, _
                                                      ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal ClienteSpedizione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, _
                                                      ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                      ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceIva As String, ByVal Peso As Decimal, ByVal Colli As Decimal, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal ContoStandard As String, ByVal Omaggio As Boolean, _
                                                      ByVal Cambio As Decimal, ByVal PrezzoValAzienda As Decimal, ByVal TariffaDoganale As String, ByVal DescProdotto As String, ByVal Consorzio As String, ByVal Associazione As String, ByVal AreaManager As String, ByVal VaTot As Decimal, ByVal VaTotVa As Decimal, ByVal VaScontoPag As Decimal, ByVal VaScontoPagVa As Decimal, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal KKit As Integer, ByVal MegaCons As String, ByVal Commessa As String, ByVal UMVendita As String, ByVal QuantitaVendta As Decimal, ByVal PrezzoVendita As Decimal, ByVal EsenteConai As Boolean, ByVal PrezzoVenVa As Decimal, ByVal MadeIn As String, ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale, ByVal ProporzionaValoreSuFatt As Decimal, ByVal MegaAssociazione As String) As Integer
        Try
            ' Without a valid license nothing is written and the function returns -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' Group and promotion rows are always stored with quantity 1, whatever quantity the
            ' caller passed.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Gruppo OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Promozione Then Quantita = 1

            Dim Ordine As Integer = 0
            ' The row's position is one past the highest ORDINAMENTO already on this invoice. For
            ' example, rows at 1, 2 and 3 give 4.
            Dim SQLString As String = "SELECT MAX(ORDINAMENTO) FROM dt_fatven_rows WHERE CHIAVEFATTURA='" & ChiaveFattura & "'"
            Dim CMD As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' MAX over no rows yields DBNull, which the VB & operator turns into an empty string;
            ' that case starts numbering at 1.
            Dim resString As String = (CMD.ExecuteScalar & "").ToString.Trim
            If resString <> "" Then
                Ordine = Integer.Parse(resString) + 1
            Else
                Ordine = 1
            End If

            ' The column list and the VALUES list must stay in the same order; adding a column
            ' means adding its value at the matching position. CHIAVE is computed inside the
            ' statement as MAX+1 over the whole table, or 1 when the table is empty. USERINUSE
            ' receives the session ID, which the key read-back below relies on.
            SQLString = "INSERT INTO dt_fatven_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE," & _
                        "TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,CLIENTESPEDIZIONE,VALUTA,DATACREAZIONERIGA,CAUSALE,MAGAZZINO," & _
                        "DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,UM,QUANTITA,PREZZO," & _
                        "SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC," & _
                        "RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CODICEIVA,CHIAVEORDINE,CHIAVERIGAORDINE,CHIAVEDDT,CHIAVERIGADDT,CHIAVEFATTURA,NUMEROFATTURA,DATAFATTURA,PESO,COLLI," & _
                        "CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,ORDINAMENTO,COUPON,CONTOPRODOTTO,OMAGGIO,CAMBIO,PREZZOVALAZIENDA,TARIFFADOGANALE," & _
                        "CONSORZIO,ASSOCIAZIONE,AREAMANAGER,VATOT,VATOTVA,VASCONTOPAG,VASCONTOPAGVA,CENTRODICOSTO,VOCEDICOSTO, KKIT,MEGACONS,COMMESSA,CODRITENUTA,UMVEN,QTAVEN,PRZVEN,ESENTECONAI,PREZZOVENVA," & _
                        "MADEIN,ORIPREFEU,PROPORZIONAVALORESUFATT,MEGAASSOCIAZIONE)" & _
                        " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "'," & _
                                    "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',''," & _
                                    "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_rows AS NEWK)," & _
                                    "'" & Utility.ValidateString(TipoProdotto, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(ClienteSpedizione, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Date.Now.ToString("yyyyMMdd") & "," & _
                                    "'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & DataConsegnaRichiesta & "," & _
                                    "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & TipoRiga & "'," & _
                                    "'" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(Riferimenti, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'," & _
                                    "" & DataRiferimenti & "," & _
                                    "'" & Utility.ValidateString(CodiceIva, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'," & _
                                    "" & ChiaveOrdine & "," & _
                                    "" & ChiaveRigaOrdine & "," & _
                                    "" & ChiaveDDT & "," & _
                                    "" & ChiaveRigaDDT & "," & _
                                    "" & ChiaveFattura & "," & _
                                    "'" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & DataFattura & "," & _
                                    "" & Peso.ToString.Replace(",", ".") & "," & _
                                    "" & Colli.ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(Capozona, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(Agente, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(Negozio, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Promozione & ",?," & _
                                    "" & Ordine & "," & _
                                    "'" & Utility.ValidateString(Coupon, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(ContoStandard, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Utility.Convert_BooleanToInt(Omaggio) & "," & _
                                    "" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(PrezzoValAzienda, 6).ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(TariffaDoganale, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(Consorzio, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(Associazione, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(AreaManager, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Math.Round(VaTot, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(VaTotVa, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(VaScontoPag, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(VaScontoPagVa, 6).ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(VoceDiCosto, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & KKit & "," & _
                                    "'" & Utility.ValidateString(Trim(MegaCons), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "'" & Utility.ValidateString(Trim(Commessa), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "''," & _
                                    "'" & Utility.ValidateString(Trim(UMVendita), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & Math.Round(QuantitaVendta, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & "," & _
                                    "" & Utility.Convert_BooleanToInt(EsenteConai) & "," & _
                                    "" & Math.Round(PrezzoVenVa, 6).ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(Trim(MadeIn), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'," & _
                                    "" & OriPrefEu & "," & _
                                    "" & Math.Round(ProporzionaValoreSuFatt, 6).ToString.Replace(",", ".") & "," & _
                                    "'" & Utility.ValidateString(Trim(MegaAssociazione), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'" & _
                                    ")"
            ' ODBC parameters are positional, so this single value fills the lone ? placed after
            ' PROMOZIONE, in the DISTINTABASE position; a Nothing DistintaBase is stored as an
            ' empty string.
            CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@DistintaBase", If(DistintaBase, ""))
            ' Anything other than exactly one affected row is treated as failure.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaFatturaVendita_Dati")

            Dim check As Integer = 0
            ' The new key is read back as the highest CHIAVE whose USERINUSE matches this session,
            ' inside the same transaction as the insert.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE USERINUSE='" & Login.SessionID & "'"
            CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            resString = CMD.ExecuteScalar & ""
            ' If nothing matches, check stays 0, which callers treat as failure because they test
            ' for keys above zero.
            If resString <> "" Then check = Integer.Parse(resString)

            Return check
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Adds one component line, a product and its coefficient, to the component table under the
    ''' given row key.
    ''' </summary>
    Private Function InserisciRigaFatturaVendita_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As String, ByVal CodiceProdotto As String, ByVal Coefficiente As Decimal) As Boolean
        Try
            ' The component key is MAX+1 over the whole component table, starting at 1 when the
            ' table is empty, worked out inside the INSERT.
            Dim CMD As OdbcCommand
            Dim SQLString As String = "INSERT INTO dt_fatven_rows_dis (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE," & _
                "CHIAVERIGA,PRODOTTO,COEFFICIENTE)" & _
                " VALUES(0,'','',"
            SQLString = SQLString & _
                        "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "'," & _
                        "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "','',"

            ' The two ? placeholders take CHIAVERIGA and PRODOTTO in that order. The coefficient
            ' is inlined with any comma turned into a dot, so 2,5 under a comma-decimal culture
            ' becomes 2.5.
            SQLString = SQLString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_rows_dis AS NEWK),?,?," & Coefficiente.ToString.Replace(",", ".") & ")"
            CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' These AddWithValue calls must stay in the same order as the placeholders, because
            ' ODBC ignores parameter names; a Nothing value becomes an empty string.
            CMD.Parameters.AddWithValue("@ChiaveRiga", If(ChiaveRigaDDT, ""))
            CMD.Parameters.AddWithValue("@Prodotto", If(CodiceProdotto, ""))
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaFatturaVendita_Distinta")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes every component line attached to the given row key inside the caller's transaction.
    ''' </summary>
    Private Function EliminaRigaFatturaVendita_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As String) As Boolean
        Try
            Dim SQLString As String = "DELETE FROM dt_fatven_rows_dis WHERE CHIAVERIGA=?"
            Dim CMD As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@ChiaveRiga", If(ChiaveRigaDDT, ""))
            ' The number of deleted rows is not checked, so a row with no components still returns
            ' True; only an exception returns False.
            Dim resString As Integer = CMD.ExecuteNonQuery

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection, computes the row's net price through the overload that takes a
    ''' connection, a transaction and the key, and closes it again. Errors are only logged, and the
    ''' function then ends without a Return, so it yields 0, the Decimal default.
    ''' </summary>
    Public Function CalcolaPrezzoNettoRigaFatVen(ByVal ChiaveRigaFattura As Integer) As Decimal
        Dim DBdata As OdbcConnection = New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim PrezzoTotale As Decimal = CalcolaPrezzoNettoRigaFatVen(DBdata, Nothing, ChiaveRigaFattura)
            DBdata.Close()
            Return PrezzoTotale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection if an exception was raised before the explicit Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on a connection the caller already opened, reading the invoice row with no
    ''' transaction, then delegates the computation to the overload that takes the RigaFattura
    ''' object.
    ''' </summary>
    Public Function CalcolaPrezzoNettoRigaFatVen(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaFattura As Integer) As Decimal
        Try
            ' The row is loaded with its notes as Html, and a Chiave of zero or less means it was
            ' not found.
            Dim ObjRigaFatt As RigaFattura = Me.RecuperaRigaFatturaVendita(DBdata, Nothing, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjRigaFatt.Chiave <= 0 Then Throw New Exception("er_objRigaFatt_" & ChiaveRigaFattura)

            Return Me.CalcolaPrezzoNettoRigaFatVen(ObjRigaFatt)
        Catch ex As Exception
            ' After logging, execution falls off the end of the function, so a missing row or any
            ' error returns 0.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function
End Class
