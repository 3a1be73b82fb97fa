' Saves edits to a sales invoice header, then carries the effects of each changed field through to
' dependent data inside the caller's ODBC transaction. ModificaTestataFatturaVendita compares the
' stored header with the new values and rewrites the header row. It then runs only the follow-up
' steps whose inputs changed: row recalculation for currency and payment discount, due-date
' regeneration, renumbering through AggiornaRiferimentiTestataFatturaVendita,
' exemption-declaration balances, causale and stamp-duty notes, and a final total recompute. A
' second connection opened inside the method is used for lookups and some helpers, while the
' header write goes through the passed connection and transaction, which this method neither
' commits nor rolls back. Failures are raised as exceptions carrying an er_ code, logged, and
' turned into a False return; SettaFlagSentContabilita differs by managing its own transaction.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports Siberix.ReportWriter

Partial Public Class FunzioniFattureVendita
	''' <summary>
	''' Returns True only when the header update and every triggered follow-up step succeed.
	''' OldTestataFattura is the header as it was before the edit, and each follow-up is decided by
	''' comparing one of its fields with the matching new argument. Commit and rollback are left to
	''' whoever owns DBdataTran.
	''' </summary>
	Public Function ModificaTestataFatturaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal OldTestataFattura As TestataFatturaVendita, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal IndirizzoClieFatt As Integer, ByVal RifClieSped As String, ByVal IndirizzoClieSped As Integer, ByVal Causale As String, ByVal Valuta As String, ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal RiferimentiFatture As String, ByVal EsenzioneIva As Integer, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRiFSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal vaScontoPag As Decimal, ByVal aggFlagStampato As Boolean, ByVal ContattoRifIntestatario As Integer, ByVal IndirizzoIntestatario As Integer, ByVal BancaCliente As String, ByVal DataDecorrenzaPag As Integer, ByVal Cambio As Decimal, ByVal RaggruppaRighe As RaggrupaRighe, ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, ByVal DataCompetenza As Integer, ByVal BolloVirtuale As Boolean, ByVal RifFattEle As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer) As Boolean
		' Separate connection to the company database, outside the caller's transaction. It serves
		' the payment-method and causale lookups and is passed to row, due-date and total helpers.
		' It is closed in Finally on both success and failure.
		Dim Fatt As New OdbcConnection
		Try
			Dim result As Boolean = False

			Fatt.ConnectionString = Login.DBAziendaString
			Fatt.Open()

			' Helper objects built with the same Login, so lookups read the same company database
			' as the transaction.
			Dim FunzioniMODPA As New FunzioniModalitaPagamento(Login)
			Dim FunzioniAna As New FunzioniAnagrafiche(Login)
			' Reused by the currency block and the payment-discount block, each of which reloads
			' the invoice rows.
			Dim dt As Collections.ArrayList
            ' Configuration for sales invoice handling; only the IMPORTOBOLLODEF and NOTABOLLO
            ' keys are read here.
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim nfi As New System.Globalization.NumberFormatInfo
            nfi.CurrencyDecimalSeparator = ","
            Dim BolloImporto As Decimal = 0
            ' The stamp amount stays 0 unless stamp duty is on and a non-empty default is
            ' configured, so every save rewrites IMPORTOBOLLO, not only saves where the flag
            ' changes.
            If BolloVirtuale Then
                If Parametri.ContainsKey("IMPORTOBOLLODEF") AndAlso Parametri("IMPORTOBOLLODEF") <> "" Then
                    ' A comma in the setting is turned into a dot before parsing, e.g. "2,00"
                    ' becomes "2.00" and parses to 2.00.
                    BolloImporto = Decimal.Parse(Parametri("IMPORTOBOLLODEF").Replace(",", "."), nfi)
                End If
            End If
            'modifica testata
            Dim sSQL As String = "UPDATE dt_fatven_head "
            ' Each "?" is an ODBC positional placeholder, so the AddWithValue calls below must add
            ' values in exactly the order the placeholders appear in this SQL; the parameter names
            ' play no part in binding.
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE=?,"
            sSQL &= " PWPROGRAMMA=?,"
            sSQL &= " NUMEROFATTURA=?,"
            ' Integer and decimal fields are written as literals instead of placeholders, so only
            ' the text columns are bound as parameters.
            sSQL &= " DATAFATTURA=" & DataFattura & ","
            sSQL &= " INDIRIZZOCLIEFATT=" & IndirizzoClieFatt & ","
            sSQL &= " RIFCLIESPED=?,"
            sSQL &= " INDIRIZZOCLIESPED=" & IndirizzoClieSped & ","
            sSQL &= " MODALITAPAGAMENTO=?,"
            sSQL &= " MODALITACONSEGNA=?,"
            sSQL &= " MODALITASPEDIZIONE=?,"
            sSQL &= " CAUSALE=?,"
            sSQL &= " ASPETTOESTERIOREDEIBENI1=?,"
            sSQL &= " ASPETTOESTERIOREDEIBENI2=?,"

            sSQL &= " VETTORE=?,"
            sSQL &= " VETTORE2=?,"
            sSQL &= " COLLI=" & Colli & ","
            sSQL &= " PALLET=" & Pallet & ","
            ' Rounded to 6 decimals, then any comma from the current culture is replaced with a
            ' dot so the SQL literal reads as a number, e.g. 12.3456789 in an Italian culture
            ' gives "12,345679" and then "12.345679".
            sSQL &= " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            sSQL &= " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            sSQL &= " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            ' Nothing is turned into an empty string before validation, and the result is embedded
            ' between single quotes.
            sSQL &= " RIFERIMENTIFATTURE='" & Utility.ValidateString(If(RiferimentiFatture, ""), MatchType.StringaGenerica) & "',"
            sSQL &= " CONTATTORIFFATTURAZIONE=" & ContattoRifFatturazione & ","
            sSQL &= " CONTATTORIFSPEDIZIONE=" & ContattoRiFSpedizione & ","
            sSQL &= " ESENZIONEIVA=" & EsenzioneIva & ","

            sSQL &= " BANCAAPPOGGIO='" & Utility.ValidateString(If(BancaAppoggio, ""), MatchType.StringaGenerica) & "',"
            sSQL &= " ORIGINEMERCE='" & Utility.ValidateString(If(OrigineMerce, ""), MatchType.StringaGenerica) & "',"
            sSQL &= " SCONTOPAGAMENTO=" & Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","
            ' The enum is concatenated as its underlying integer value.
            sSQL &= " TIPOSCONTOPAG=" & tipoScontoPag & ","
            sSQL &= " VASCONTOPAG=" & Math.Round(vaScontoPag, 6).ToString.Replace(",", ".") & ","
            ' When requested, the printed flag is reset so the edited invoice shows as not yet
            ' printed; otherwise STAMPATO is left untouched.
            If aggFlagStampato Then
                sSQL &= " STAMPATO='false',"
            End If
            sSQL &= " CONTATTORIFINTESTATARIO=" & ContattoRifIntestatario & ","
            sSQL &= " INDIRIZZOINTESTATARIO=" & IndirizzoIntestatario & ","
            sSQL &= " BANCACLIENTE='" & Utility.ValidateString(If(BancaCliente, ""), MatchType.StringaGenerica) & "',"
            sSQL &= " DATADECORRENZAPAG=" & DataDecorrenzaPag & ","
            sSQL &= " VALUTA='" & Utility.ValidateString(If(Valuta, ""), MatchType.StringaGenerica) & "',"
            sSQL &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            sSQL &= " DDTRIF='" & Utility.ValidateString(If(RiferimentiDDT, ""), MatchType.StringaGenerica) & "',"
            sSQL &= " DATADDTRIF=" & DataDDTRiferimento & ","
            sSQL &= " MOTIVAZIONEDOC='" & Utility.ValidateString(If(MotivazioneDoc, ""), MatchType.StringaGenerica) & "',"
            sSQL &= " DATACOMPETENZA=" & DataCompetenza & ","
            sSQL &= " BOLLOVIRTUALE=" & Utility.Convert_BooleanToInt(BolloVirtuale) & ","
            ' Holds the configured default when stamp duty is on and 0 when it is off.
            sSQL &= " IMPORTOBOLLO=" & Math.Round(BolloImporto, 6).ToString.Replace(",", ".") & ","
            '20230225 
            sSQL &= " ANNO=" & DataFattura.ToString.Substring(0, 4) & ","
            '20240716
            sSQL &= " RIFFATTELE='" & Utility.ValidateString(If(RifFattEle, "").Trim(), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            ' Last SET item, so it has no trailing comma; any column added after it has to move
            ' the comma.
            sSQL &= " FATTDAEMETTERE=" & Utility.Convert_BooleanToInt(FattDaEmettere) & ","
            sSQL &= " DATAFATTDAEMETTERE=" & DataFattDaEmettere
            ' The key comes from the old header, so the key itself cannot be changed by this
            ' method.
            sSQL &= " WHERE CHIAVE=" & OldTestataFattura.Chiave
            ' Enlisted in the caller's transaction, so this write commits or rolls back together
            ' with the caller's other work.
            Dim comm As New OdbcCommand(sSQL, DBdata, DBdataTran)
            comm.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            comm.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            comm.Parameters.AddWithValue("NUMEROFATTURA", If(NumeroFattura, ""))
            comm.Parameters.AddWithValue("RIFCLIESPED", If(RifClieSped, ""))
            comm.Parameters.AddWithValue("MODALITAPAGAMENTO", If(ModalitaPagamento, ""))
            comm.Parameters.AddWithValue("MODALITACONSEGNA", If(ModalitaConsegna, ""))
            comm.Parameters.AddWithValue("MODALITASPEDIZIONE", If(ModalitaSpedizione, ""))
            comm.Parameters.AddWithValue("CAUSALE", If(Causale, ""))
            comm.Parameters.AddWithValue("ASPETTOESTERIOREDEIBENI1", If(AspettoEsterioreDeiBeni1, ""))
            comm.Parameters.AddWithValue("ASPETTOESTERIOREDEIBENI2", If(AspettoEsterioreDeiBeni2, ""))
            comm.Parameters.AddWithValue("VETTORE", If(Vettore, ""))
            comm.Parameters.AddWithValue("VETTORE2", If(Vettore2, ""))
            ' Exactly one header row must be affected; zero rows, for a missing key, or more than
            ' one both abort the edit.
            If comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaTestataFatturaVendita")
            End If

            ' Runs on every save, whether or not the grouping changed.
            If Not AggiornaRaggruppamentoRigheTestata(DBdata, DBdataTran, OldTestataFattura.Chiave, RaggruppaRighe, False) Then
                Throw New Exception("er_AggiornaRaggruppamentoRigheTestata_" & OldTestataFattura.Chiave)
            End If

            ' Flags collected by the blocks below and used once in the final
            ' AggiornaTestataFatturaVendita call; later blocks can overwrite what earlier ones
            ' set.
            Dim RicalcoloPrezziRighe As Boolean = False
            Dim RicalcoloTotFatt As Boolean = False
            Dim AggScadenze As Boolean = False

            ' A change in row grouping only needs the header totals recomputed.
            If OldTestataFattura.RaggruppaRighe <> RaggruppaRighe Then
                RicalcoloTotFatt = True
            End If


            '**************VALUTA E CAMBIO******************
            If OldTestataFattura.Valuta <> Valuta OrElse OldTestataFattura.Cambio <> Cambio Then


                '***RICALCOLO IMPORTO E VATOT RIGHE
                'modifico righe
                dt = RecuperaRigheFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "")
                ' Nothing means the row read failed, which is different from an invoice with no
                ' rows, where the loop simply does nothing.
                If dt Is Nothing Then
                    Throw New Exception("er_RecuperaRigheFatturaVendita_" & OldTestataFattura.Chiave)
                End If
                For Each OldRigaFattura As RigaFattura In dt
                    ' The row update receives the lookup connection Fatt as well as the
                    ' transaction, and any single failing row aborts the whole header edit.
                    If Not ModificaRigaFatturaVendita(Fatt, DBdata, DBdataTran, OldRigaFattura.Chiave, OldRigaFattura.Prodotto, OldRigaFattura.Quantita, OldRigaFattura.Prezzo, OldRigaFattura.Sconto1, OldRigaFattura.Sconto2, OldRigaFattura.Sconto3, OldRigaFattura.Sconto4, OldRigaFattura.Sconto5, OldRigaFattura.Sconto6, OldRigaFattura.Sconto7, OldRigaFattura.Sconto8, OldRigaFattura.Sconto9, OldRigaFattura.ScontoNC, OldRigaFattura.CodiceIva, OldRigaFattura.Capozona, OldRigaFattura.ProvvigioneCapozona, OldRigaFattura.Agente, OldRigaFattura.ProvvigioneAgente, OldRigaFattura.Negozio, OldRigaFattura.ProvvigioneNegozio, OldRigaFattura.Riferimenti, OldRigaFattura.DataRiferimenti, OldRigaFattura.ContoProdotto, OldRigaFattura.Omaggio, False, False, False, OldRigaFattura.DescrizioneProdotto, OldRigaFattura.Promozione, False, ScontoPagamento, tipoScontoPag, OldRigaFattura.CentroDiCosto, OldRigaFattura.VoceDiCosto, Valuta, Cambio, OldRigaFattura.UMVendita, OldRigaFattura.QuantitaVendita, OldRigaFattura.PrezzoVendita, OldRigaFattura.Commessa, OldRigaFattura.Magazzino) Then
                        Throw New Exception("er_ModificaRigaFatturaVendita_" & OldRigaFattura.Chiave)
                    End If
                Next
                RicalcoloTotFatt = True
                RicalcoloPrezziRighe = True
                AggScadenze = True
            End If

            '**************MODPAG E DATADECPAG E DATAFATT******************
            Dim NewModPag As FunzioniModalitaPagamento.ModalitaPagamento
            ' Loaded through the lookup connection; an empty code means the new payment method
            ' does not exist, and the edit fails.
            NewModPag = FunzioniMODPA.RecuperaModalitaPagamento(Fatt, ModalitaPagamento, False)
            If If(NewModPag.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaModalitaPagamento_" & ModalitaPagamento)
            End If

            ' Due dates are rebuilt if any one of these holds: the payment method changed, the
            ' payment start date changed, the invoice date changed and the method counts from the
            ' invoice date or from an advance, or the competence date changed and the method
            ' counts from the competence date. The checks stop at the first one that is true.
            Dim AggiornaScadenze As Boolean = False
            If If(NewModPag.Codice, "").Trim <> OldTestataFattura.ModalitaPagamento Then AggiornaScadenze = True
            If Not AggiornaScadenze Then
                If DataDecorrenzaPag <> OldTestataFattura.DataDecorrenzaPag Then AggiornaScadenze = True
            End If
            If Not AggiornaScadenze Then
                If (NewModPag.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataFattura) OrElse (NewModPag.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.Anticipo) Then
                    If DataFattura <> OldTestataFattura.DataFattura Then AggiornaScadenze = True
                End If
            End If

            'DATA COMPETENZA
            If Not AggiornaScadenze Then
                If NewModPag.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataCompetenza Then
                    If DataCompetenza <> OldTestataFattura.DataCompetenza Then AggiornaScadenze = True
                End If
            End If

            If AggiornaScadenze Then
                ' Due dates are regenerated inside the transaction, and then ALLINEAMENTOSCADENZE
                ' is cleared on exactly this header; any other affected-row count is treated as
                ' failure.
                If Not AggiornaScadenzeFattura(DBdata, DBdataTran, Fatt, OldTestataFattura.Chiave) Then
                    Throw New Exception("er_AggiornaScadenzeFattura")
                End If
                Dim Where As New Collections.Specialized.StringCollection
                Where.Add("CHIAVE=" & OldTestataFattura.Chiave)
                If Utility.SetFlag(DBdata, DBdataTran, "dt_fatven_head", "false", "ALLINEAMENTOSCADENZE", Where) <> 1 Then
                    Throw New Exception("er_SetFlag_ALLINEAMENTOSCADENZE_KFatt_" & OldTestataFattura.Chiave)
                End If
            End If

            '******MODIFICA DATI DOCUMENTO************
            If OldTestataFattura.NumeroFattura <> NumeroFattura OrElse OldTestataFattura.DataFattura <> DataFattura Then
                If Not AggiornaRiferimentiTestataFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, NumeroFattura, DataFattura) Then
                    Throw New Exception("er_AggiornaRiferimentiTestataFatturaVendita")
                End If
            End If

            '*****GESTIONE ESENZIONI*****************
            Dim CausaleVend As New FunzioniAnagrafiche.CausaleVendita
            ' The exemption block first gives the old declaration back what this invoice used,
            ' then charges the new declaration. It reads the old causale, so the credit-note check
            ' depends on the invoice type before this edit.
            If OldTestataFattura.EsenzioneIva <> EsenzioneIva Then
                CausaleVend = FunzioniAna.RecuperaCausaleVendita(Fatt, OldTestataFattura.Causale)
                If If(CausaleVend.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & OldTestataFattura.Causale)
                End If
                ' Rows are re-marked with the new exemption before the totals below are read, so
                ' RecuperaRigheFatturaVenditaConEsenzione sees the new assignment.
                If Not RicalcolaEsenzioneIVAFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, EsenzioneIva) Then
                    Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & OldTestataFattura.Chiave)
                End If

                Dim FunzioniElem As New FunzioniElementi(Login)

                If OldTestataFattura.EsenzioneIva > 0 Then
                    Dim DiE As FunzioniElementi.DichiarazioneEsenzione
                    DiE = FunzioniElem.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, OldTestataFattura.EsenzioneIva)
                    If DiE.Codice <= 0 Then
                        Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & OldTestataFattura.EsenzioneIva)
                    End If
                    Dim ValoreUtilizzato As Decimal = 0

                    'ripristina valore utilizzato
                    If CausaleVend.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        ' Undoes the old charge using the stored TotEsenzione: a credit note had
                        ' reduced the used value, so it is added back, and an invoice had
                        ' increased it, so it is subtracted. For example, 10000 used with an old
                        ' total of 1500 on an invoice becomes 8500.
                        ValoreUtilizzato = DiE.ValoreUtilizzato + OldTestataFattura.TotEsenzione
                    Else
                        ValoreUtilizzato = DiE.ValoreUtilizzato - OldTestataFattura.TotEsenzione
                    End If

                    ' Every declaration field is written back unchanged except the used value.
                    If Not FunzioniElem.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, DiE.Codice, DiE.NumeroEsenzione, DiE.Protocollo, DiE.RilasciatoDa, DiE.AssoggettamentoFiscale, DiE.DataInizio, DiE.DataFine, DiE.Nota, DiE.ValorePlafond, ValoreUtilizzato, DiE.DataRilascio) Then
                        Throw New Exception("er_ModificaDichiarazioneEsenzione_" & DiE.Codice)
                    End If
                End If

                If EsenzioneIva > 0 Then
                    Dim DiE As FunzioniElementi.DichiarazioneEsenzione
                    DiE = FunzioniElem.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, EsenzioneIva)
                    If DiE.Codice <= 0 Then
                        Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & EsenzioneIva)
                    End If

                    Dim TotEsenzione As Decimal = 0
                    Dim ValoreUtilizzato As Decimal = 0
                    'Recupero Tot esenzione
                    Dim dtRighe As ArrayList = RecuperaRigheFatturaVenditaConEsenzione(DBdata, DBdataTran, OldTestataFattura.Chiave, DiE.AssoggettamentoFiscale, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If dtRighe IsNot Nothing AndAlso dtRighe.Count > 0 Then
                        For Each RigaFatt As RigaFattura In dtRighe
                            If Not RigaFatt.Omaggio Then
                                ' Free-gift rows are excluded, and each row total is rounded to 2
                                ' decimals away from zero before summing, e.g. 100.005 and 50.00
                                ' give 100.01 + 50.00 = 150.01.
                                TotEsenzione += Math.Round(RigaFatt.VaTotVa, 2, MidpointRounding.AwayFromZero)
                            End If
                        Next
                    End If

                    ' Mirror of the restore step: a credit note lowers the used value by the new
                    ' total, and an invoice raises it.
                    If CausaleVend.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        ValoreUtilizzato = DiE.ValoreUtilizzato - TotEsenzione
                    Else
                        ValoreUtilizzato = DiE.ValoreUtilizzato + TotEsenzione
                    End If
                    If Not FunzioniElem.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, DiE.Codice, DiE.NumeroEsenzione, DiE.Protocollo, DiE.RilasciatoDa, DiE.AssoggettamentoFiscale, DiE.DataInizio, DiE.DataFine, DiE.Nota, DiE.ValorePlafond, ValoreUtilizzato, DiE.DataRilascio) Then
                        Throw New Exception("er_ModificaDichiarazioneEsenzione_" & DiE.Codice)
                    End If
                    RicalcoloTotFatt = True
                    AggScadenze = True
                Else
                    'ripianamento totesenzione
                    If Not ImpostaTotEsenzione(DBdata, DBdataTran, OldTestataFattura, 0) Then
                        Throw New Exception("er_ImpostaTotEsenzione_" & OldTestataFattura.Chiave)
                    End If
                End If
            End If

            '*CAUSALE-----------------------------------------------------

            If OldTestataFattura.Causale <> Causale Then
                'inserisco la nota se esiste sulla causale

                Dim Tp As String = "FATTURAVENDITA"

                ' The causale block only adds a note and changes no amounts. The new causale is
                ' looked up, and this overwrites CausaleVend from the exemption block.
                CausaleVend = FunzioniAna.RecuperaCausaleVendita(Fatt, Causale)
                ' Comparing Nothing with "" is True in Visual Basic, so a missing code also fails
                ' here.
                If CausaleVend.Codice = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
                End If
                If If(CausaleVend.Codice, "").Trim <> "" AndAlso If(CausaleVend.Nota, "").Trim <> "" Then
                    If If(CausaleVend.RiportaNotaSuTipiDoc, "").Trim <> "" Then
                        ' Substring search, so the note is inserted when "FATTURAVENDITA" appears
                        ' anywhere in the causale's list of document types. It is added at the
                        ' bottom ("FONDO") and tagged as coming from the causale.
                        If CausaleVend.RiportaNotaSuTipiDoc.IndexOf(Tp) <> -1 Then
                            If Not InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, CausaleVend.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0, Login.Utente) Then
                                Throw New Exception("er_InserisciNotaTestataFatturaVendita")
                            End If
                        End If
                    End If
                End If
            End If
            '*************BOLLO VIRTUALE***********************

            If OldTestataFattura.BolloVirtuale <> BolloVirtuale Then
                ' Runs only when the stamp-duty flag changes; it keeps at most one stamp note in
                ' step with the flag.
                Dim dtNote As ArrayList = RecuperaNoteTestataFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

                'ricerca della nota del bollo
                Dim ChiaveNotaBollo As Integer = 0
                ' Takes the first note tagged as a stamp note and ignores any further ones.
                For Each Nt As FunzioniCommenti.Nota In dtNote
                    If Nt.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.BolloVirtuale Then
                        ChiaveNotaBollo = Nt.Chiave
                        Exit For
                    End If
                Next

                If BolloVirtuale Then
                    'inserimento della nota Bollo
                    If ChiaveNotaBollo <= 0 Then
                        If Parametri.ContainsKey("NOTABOLLO") AndAlso If(Parametri("NOTABOLLO"), "").Trim <> "" Then
                            If Not InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, If(Parametri("NOTABOLLO"), "").Trim, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.BolloVirtuale, 0, Login.Utente) Then
                                Throw New Exception("er_InserisciNotaTestataFatturaVenditaBOLLO")
                            End If
                        End If
                    End If
                Else
                    'cancellazione della nota
                    If ChiaveNotaBollo > 0 Then
                        ' Turning the flag off deletes the stamp note found above, if there is
                        ' one.
                        If Not EliminaNotaTestataFatturaVendita(DBdata, DBdataTran, ChiaveNotaBollo, False) Then
                            Throw New Exception("er_EliminaNotaTestataFatturaVenditaBOLLO_" & ChiaveNotaBollo)
                        End If
                    End If
                End If
            End If

            'SCONTO PAGAMENTO
            If OldTestataFattura.ScontoPagamento <> ScontoPagamento OrElse OldTestataFattura.tipoScontoPag <> tipoScontoPag Then
                ' Rows are recalculated unless the old and the new discount types are both
                ' non-zero and neither is the imponibile type. For example, a change to or from
                ' type 0, or one involving imponibile, reprocesses every row.
                If Not (CInt(OldTestataFattura.tipoScontoPag) <> 0 AndAlso CInt(tipoScontoPag) <> 0) OrElse (OldTestataFattura.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.imponibile OrElse tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.imponibile) Then
                    'modifico righe
                    dt = RecuperaRigheFatturaVendita(DBdata, DBdataTran, OldTestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "")
                    If dt Is Nothing Then
                        Throw New Exception("er_RecuperaRigheFatturaVendita_" & OldTestataFattura.Chiave)
                    End If
                    For Each OldRigaFattura As RigaFattura In dt
                        ' Each row's discount is recomputed from its stored totals with the new
                        ' percentage and type; gift rows pass their Omaggio flag along.
                        If Not RicalcolaScontoPagamentoRigaFatturaVendita(DBdata, DBdataTran, OldRigaFattura.Chiave, OldRigaFattura.TipoRiga, OldRigaFattura.Prodotto, OldRigaFattura.VaTot, OldRigaFattura.VaTotVa, ScontoPagamento, tipoScontoPag, OldRigaFattura.Omaggio) Then
                            Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaVendita_" & OldRigaFattura.Chiave)
                        End If
                    Next
                End If
                'mi ricalcolo anche la testata
                RicalcoloTotFatt = True
                ' Forced off even when the currency block turned it on earlier, because this block
                ' runs later. If both currency and payment discount change, the final update runs
                ' without row price recomputation.
                RicalcoloPrezziRighe = False
                AggScadenze = True
            End If

            ' A new invoice date also triggers the final header recompute.
            If OldTestataFattura.DataFattura <> DataFattura Then
                RicalcoloTotFatt = True
            End If

            If RicalcoloTotFatt Then
                ' One consolidated recompute of the header, using the lookup connection. It runs
                ' with row price recomputation and due-date update as decided by the flags above.
                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, Fatt, OldTestataFattura.Chiave, True, "modificatestata", RicalcoloPrezziRighe, True, False, AggScadenze) Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita_" & OldTestataFattura.Chiave)
                End If
            End If

            result = True
            Return result
		Catch ex As Exception
			' Any failure above lands here, is logged for the current user, and returns False; the
			' caller's transaction is left open for the caller to roll back.
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' Only the lookup connection is closed; DBdata belongs to the caller and stays open.
			If Fatt.State <> ConnectionState.Closed Then
				Fatt.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Copies a new invoice number, and a new date when given, onto three dependent tables inside
	''' the caller's transaction: invoice rows, stock movements and the document archive. Returns
	''' True even when no rows match.
	''' </summary>
	Public Function AggiornaRiferimentiTestataFatturaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean
		Try
			Dim sSQL As String
			Dim row As OdbcCommand
			' Holds the affected-row counts from the first two updates, which are never checked,
			' so an invoice with no rows or no stock movements is not an error.
			Dim DupRow As Integer

			'UPDATE ROWS

			sSQL = "UPDATE dt_fatven_rows"
			sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
			sSQL += " PWUTENTE=?,"
			sSQL += " PWPROGRAMMA=?,"

			' A DataFattura of 0 leaves the stored date on rows unchanged and updates only the
			' number.
			If DataFattura <> 0 Then
				sSQL += " DATAFATTURA=" & DataFattura & ","
			End If

			sSQL += " NUMEROFATTURA=?"

			sSQL += " WHERE CHIAVEFATTURA=" & ChiaveFattura

			' The PWUTENTE, PWPROGRAMMA and number values are bound positionally in the same order
			' as the "?" placeholders.
			row = New OdbcCommand(sSQL, DBdata, DBdataTran)
			row.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
			row.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			row.Parameters.AddWithValue("NUMEROFATTURA", If(NumeroFattura, ""))
			DupRow = row.ExecuteNonQuery()
			'UPDATE Magazzino 
			sSQL = "UPDATE dt_maga_mov"
			sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
			sSQL += " PWUTENTE=?,"
			sSQL += " PWPROGRAMMA=?,"

			If DataFattura <> 0 Then
				sSQL += " DATAFATTURA=" & DataFattura & ","
			End If

			sSQL += " NUMEROFATTURA=?"

			' Limited to movements with TIPOFATTURA 'V', so movements linked to other kinds of
			' invoice with the same key are not touched.
			sSQL += " WHERE CHIAVEFATTURA=" & ChiaveFattura & " AND TIPOFATTURA='V'"

			row = New OdbcCommand(sSQL, DBdata, DBdataTran)
			row.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
			row.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			row.Parameters.AddWithValue("NUMEROFATTURA", If(NumeroFattura, ""))
			DupRow = row.ExecuteNonQuery()


			'UPDATE DT_ARCH
			sSQL = "UPDATE dt_arch"
			sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
			sSQL += " PWUTENTE=?,"
			sSQL += " PWPROGRAMMA=?,"
			' The archive date uses Utility.IsDate instead of the non-zero test used for the other
			' two tables.
			If Utility.IsDate(DataFattura) Then
				sSQL += " DATA=" & DataFattura & ","
			End If
			sSQL += " NUMERO=?"
			' Archive entries are matched by ALIAS holding the invoice key together with the
			' FATTURAVENDITA reference type.
			sSQL += " WHERE ALIAS=" & ChiaveFattura
			sSQL += " AND TIPORIFERIMENTO='FATTURAVENDITA'"

			row = New OdbcCommand(sSQL, DBdata, DBdataTran)
			row.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
			row.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			row.Parameters.AddWithValue("NUMERO", If(NumeroFattura, ""))
			' Only a negative count fails; zero matching archive entries is accepted.
			If row.ExecuteNonQuery() < 0 Then
				Throw New Exception("er_dt_archiviodocumentale")
			End If

			Return True

		Catch ex As Exception
			' Logged and reported as False; no rollback here, as the transaction belongs to the
			' caller.
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	'20200113
	Public Function SettaFlagSentContabilita(ByVal ChiaveFattura As Integer, ByVal FlagSentContabilita As Boolean) As Boolean
		' Standalone entry point with its own connection and transaction. It delegates to the
		' overload that takes a connection and transaction, and commits only if that overload
		' returns True.
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try

			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			' Assigned only after the connection opens, so a failure while opening leaves
			' DBdataTran as Nothing and skips the rollback below.
			DBdataTran = DBdata.BeginTransaction

			If Not SettaFlagSentContabilita(DBdata, DBdataTran, ChiaveFattura, FlagSentContabilita) Then
				Throw New Exception("er_SettaFlagSentContabilita_" & ChiaveFattura)
			End If

			DBdataTran.Commit()
			DBdata.Close()
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' Rolls back whatever the overload had written before failing.
			If DBdataTran IsNot Nothing Then
				DBdataTran.Rollback()
			End If
			Return False
		Finally
			' 0 is ConnectionState.Closed, so this closes the connection only if it is still open,
			' which is the case on the failure path.
			If DBdata.State <> 0 Then
				DBdata.Close()
			End If

		End Try
	End Function

End Class
