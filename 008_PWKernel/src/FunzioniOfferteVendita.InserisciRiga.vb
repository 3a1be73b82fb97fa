' Inserts sales-offer lines and their bill-of-materials component rows into the company database
' over ODBC, and unlinks a promotion from an offer's lines. Each public operation comes in two
' overloads. One opens its own connection and transaction, calls the other, commits on success and
' rolls back on any failure. The other works inside a caller-supplied connection and transaction
' and reports failure by logging and returning False or -1. Inserting a line computes its totals
' and writes the row, then in order adds the user note, component rows, product notes, stock
' commitments, references and the header refresh, stopping at the first step that fails.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Xml.XPath
Imports System.IO
Imports System.Web

Partial Public Class FunzioniOfferteVendita

#Region "Gestione One to Many DETTAGLIPROMOZIONI"
    ''' <summary>
    ''' Standalone entry point that owns the connection and transaction. A failure in the inner
    ''' overload becomes an exception here, so the rollback undoes any partial update, and True is
    ''' returned only after the commit.
    ''' </summary>
    Public Function SlegaPromozione(ChiaveOfferta As Integer, ChiaveDettaglioPromozione As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload logs and returns False instead of throwing, so turning False into
            ' an exception is what sends control to the rollback path.
            If Not SlegaPromozione(DBData, DBDataTran, ChiaveOfferta, ChiaveDettaglioPromozione) Then Throw New Exception("er_SlegaPromozione_KO_" & ChiaveOfferta & "_KDP_" & ChiaveDettaglioPromozione)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if opening the connection or starting the transaction
            ' failed, so only a transaction that actually began is rolled back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            ' Runs on both paths; the success path has already closed the connection, so the state
            ' check avoids a second close.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transaction-bound overload: it never commits or rolls back, leaving that to whoever owns
    ''' DBData and DBDataTran.
    ''' </summary>
    Public Function SlegaPromozione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveOfferta As Integer, ChiaveDettaglioPromozione As Integer) As Boolean
        Try
            ' Two condition strings restrict the change to lines of this offer that carry this
            ' promotion key, e.g. offer 120 and promotion 7 give PROMOZIONE=7 and
            ' CHIAVEOFFERTA=120.
            Dim sQuery As New Specialized.StringCollection

            sQuery.Add("PROMOZIONE=" & ChiaveDettaglioPromozione)
            sQuery.Add("CHIAVEOFFERTA=" & ChiaveOfferta)

            ' Utility.SetFlag receives the table, the value 0, the field PROMOZIONE and the two
            ' conditions; a result of zero or less is treated as failure.
            If Utility.SetFlag(DBData, DBDataTran, "dt_offven_rows", 0, "PROMOZIONE", sQuery) <= 0 Then Throw New Exception("er_SlegaPromozione_KO_" & ChiaveOfferta & "_KDP_" & ChiaveDettaglioPromozione)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
#End Region

#Region "Funzioni OFFERTE di VENDITA"
    ''' <summary>
    ''' Standalone wrapper: forwards every argument unchanged to the transaction-bound overload and
    ''' commits only when a positive line key comes back; returns that key, or -1 after rollback.
    ''' </summary>
    Public Function InserisciRigaOffertaVendita(ChiaveOfferta As Integer, NumeroOfferta As String, Revisione As String, DataOfferta As Integer, Intestatario As String, ClienteFatturazione As String, DataConsegnaRichiesta As Integer, CausaleVendita As String, Magazzino As String,
                                                Valuta As String, TipoProdotto As String, TipoRiga As TipoRigaCicloAttivo, CodiceProdotto As String, UM As String, Quantita As Decimal, Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal,
                                                Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, ScontoNC As Decimal, Riferimenti As String, DataRiferimenti As Integer, Nota As String, RiportaNotaSuOfferta As Boolean, CodiceIva As String, Capozona As String, ProvvigioneCapozona As Decimal, Agente As String, ProvvigioneAgente As Decimal,
                                                Negozio As String, ProvvigioneNegozio As Decimal, Promozione As Integer, DistintaBase As String, Omaggio As Boolean, InserisciDistintaBaseInTabellaDistinta As Boolean, AggiornaTestataOfferta As Boolean, DescProdotto As String, Consorzio As String, Associazione As String, AreaManager As String, dimensLun As Decimal, dimensLar As Decimal, dimensAlt As Decimal,
                                                dimensioni As String, volume As Decimal, kkit As Integer, UMVendita As String, QuantitaVendita As Decimal, PrezzoVendita As Decimal, CalcolaReferenza As Boolean, Commessa As String, DataConsegnaPrevista As Integer, ProporzionaValoreSuFatt As Decimal, InserisciNoteProdotto As Boolean, PrezzoNettoListino As Decimal) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim ChiaveRiga As Integer = InserisciRigaOffertaVendita(DBData, DBDataTran, ChiaveOfferta, NumeroOfferta, Revisione, DataOfferta, Intestatario, ClienteFatturazione, DataConsegnaRichiesta, CausaleVendita, Magazzino, Valuta, TipoProdotto, TipoRiga, CodiceProdotto, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, Nota, RiportaNotaSuOfferta, CodiceIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Promozione, DistintaBase, Omaggio, InserisciDistintaBaseInTabellaDistinta, AggiornaTestataOfferta, DescProdotto, Consorzio, Associazione, AreaManager, dimensLun, dimensLar, dimensAlt, dimensioni, volume, kkit, UMVendita, QuantitaVendita, PrezzoVendita, CalcolaReferenza, Commessa, DataConsegnaPrevista, ProporzionaValoreSuFatt, InserisciNoteProdotto, PrezzoNettoListino)

            ' The inner overload signals failure with -1, so this check converts it into an
            ' exception and the rollback discards any rows it had already written.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOffertaVendita")

            DBDataTran.Commit()
            DBData.Close()

            Return ChiaveRiga
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Transaction-bound overload that does every write on DBdata/DBdataTran and never commits or
    ''' rolls back. When it returns -1 the caller must roll back, because earlier steps such as the
    ''' line row or its note may already be written.
    ''' </summary>
    Public Function InserisciRigaOffertaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOfferta As Integer, NumeroOfferta As String, Revisione As String, DataOfferta As Integer, Intestatario As String, ClienteFatturazione As String, DataConsegnaRichiesta As Integer, CausaleVendita As String, Magazzino As String,
                                                Valuta As String, TipoProdotto As String, TipoRiga As TipoRigaCicloAttivo, CodiceProdotto As String, UM As String, Quantita As Decimal, Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal,
                                                Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, ScontoNC As Decimal, Riferimenti As String, DataRiferimenti As Integer, Nota As String, RiportaNotaSuOfferta As Boolean, CodiceIva As String, Capozona As String, ProvvigioneCapozona As Decimal, Agente As String, ProvvigioneAgente As Decimal,
                                                Negozio As String, ProvvigioneNegozio As Decimal, Promozione As Integer, DistintaBase As String, Omaggio As Boolean, InserisciDistintaBaseInTabellaDistinta As Boolean, AggiornaTestataOfferta As Boolean, DescProdotto As String, Consorzio As String, Associazione As String, AreaManager As String, dimensLun As Decimal, dimensLar As Decimal, dimensAlt As Decimal,
                                                dimensioni As String, volume As Decimal, kkit As Integer, UMVendita As String, QuantitaVendita As Decimal, PrezzoVendita As Decimal, CalcolaReferenza As Boolean, Commessa As String, DataConsegnaPrevista As Integer, ProporzionaValoreSuFatt As Decimal, InserisciNoteProdotto As Boolean, PrezzoNettoListino As Decimal) As Integer

        ' A second connection to the same company database, opened independently of DBdata and
        ' outside its transaction; it is closed on both the success and failure paths.
        Dim DBConnessione As New OdbcConnection

        Try
            Dim Prodotti As New FunzioniProdotti(Me.Login)

            DBConnessione.ConnectionString = Login.DBAziendaString
            DBConnessione.Open()

            ' The discounted unit price starts from PrezzoVendita, not Prezzo, and applies the
            ' nine discounts; Omaggio is passed along as well.
            Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaOfferta(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Omaggio)
            ' CambioEuro starts at 1, and whatever value it holds after the currency step is what
            ' gets stored in the line's CAMBIO column.
            Dim CambioEuro As Decimal = 1
            ' Cambio starts as the discounted price itself, so when the offer currency equals the
            ' company currency, VaTotVA equals VaTot.
            Dim Cambio As Decimal = PrezzoScontato
            ' Only a foreign-currency offer has its discounted price converted, using the offer
            ' date.
            If Login.ValutaAzienda <> Valuta Then Cambio = CDec(Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, Valuta, DataOfferta, CDbl(PrezzoScontato), CambioEuro))
            ' Totals use the sales-unit quantity and are rounded to 2 decimals with halves away
            ' from zero: a price of 10.125 and a quantity of 3 give 30.375, stored as 30.38.
            Dim VaTot As Decimal = Math.Round(PrezzoScontato * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            Dim VaTotVA As Decimal = Math.Round(Cambio * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            Dim ChiaveRiga As Integer = InserisciRigaOffertaVendita_Dati(DBdata, DBdataTran, ChiaveOfferta, NumeroOfferta, Revisione, DataOfferta, CausaleVendita, Magazzino, Intestatario, ClienteFatturazione, Valuta, DataConsegnaRichiesta, TipoProdotto, TipoRiga, CodiceProdotto, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, CodiceIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Promozione, DistintaBase, Omaggio, DescProdotto, Consorzio, Associazione, AreaManager, VaTot, CambioEuro, VaTotVA, dimensLun, dimensLar, dimensAlt, dimensioni, volume, kkit, UMVendita, QuantitaVendita, PrezzoVendita, Commessa, DataConsegnaPrevista, ProporzionaValoreSuFatt, PrezzoNettoListino)

            ' A result of -1 means the row was not inserted or its key could not be read back;
            ' stopping here keeps dependent rows from pointing at a bad key.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOffertaVendita_Dati")

            ' A blank or whitespace-only note is skipped. Otherwise the note is tied to the new
            ' line key, with RiportaNotaSuOfferta passed for all six flag arguments and False for
            ' the last.
            If (Nota IsNot Nothing AndAlso Nota.Trim() <> "") Then
                If Not InserisciNotaRigaOfferta(DBdata, DBdataTran, ChiaveRiga, ChiaveOfferta, Nota, FunzioniCommenti.TipoNota.Utente, RiportaNotaSuOfferta, RiportaNotaSuOfferta, RiportaNotaSuOfferta, RiportaNotaSuOfferta, RiportaNotaSuOfferta, RiportaNotaSuOfferta, False) Then Throw New Exception("er_InserisciNotaRigaOfferta")
            End If

            ' Components are copied only when the line carries no bill-of-materials code, has no
            ' promotion (key 0) and the caller asks for it.
            If DistintaBase = "" AndAlso Promozione = 0 Then
                If InserisciDistintaBaseInTabellaDistinta = True Then
                    Dim FDistinta As New FunzioniDistintaBase(Me.Login)
                    ' Each returned element is treated as a FunzioniDistintaBase.DistintaBase, and
                    ' its Codice and Coefficiente become one row tied to the new line key; one
                    ' failed insert aborts the whole line.
                    Dim Distinta As ArrayList = FDistinta.RecuperaFigli(DBdata, DBdataTran, CodiceProdotto, DataOfferta, "", 1, False)

                    If Distinta.Count > 0 Then
                        For Each Componente As FunzioniDistintaBase.DistintaBase In Distinta
                            If Not InserisciRigaOffertaVendita_Distinta(DBdata, DBdataTran, ChiaveRiga, Componente.Codice, Componente.Coefficiente) Then Throw New Exception("er_InserisciRigaOfferta_Distinta")
                        Next
                    End If
                End If
            End If

            ' Product-only steps: any other line type skips product notes, stock commitments and
            ' references.
            If TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                If InserisciNoteProdotto = True Then
                    Dim NoteProdotto As ArrayList = Prodotti.RecuperaNote(DBdata, DBdataTran, CodiceProdotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                    For Each i As FunzioniCommenti.Nota In NoteProdotto
                        ' Appending "" turns a missing value into an empty string so Trim cannot
                        ' fail, and notes with no document types are skipped.
                        If (i.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" Then
                            ' Only notes whose document-type list mentions sales offers are
                            ' copied.
                            If i.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("OFFERTAVENDITA") > -1 Then
                                ' A note with no language applies to everyone; otherwise its
                                ' language must match the user's, ignoring case.
                                If (i.CampiCodice("LINGUA") & "").trim = "" OrElse ((i.CampiCodice("LINGUA") & "").trim.ToLower = Login.Lingua.ToLower) Then
                                    ' Each flag is True when the list contains that document
                                    ' type's name as a substring. A value containing
                                    ' OFFERTAVENDITA and DDTVENDITA gives DdtVendita True and the
                                    ' other four False, while the flag argument before
                                    ' OrdineVendita is always True for product notes.
                                    Dim AllestimentoVendita As Boolean = i.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ALLESTIMENTOVENDITA") > -1
                                    Dim DdtVendita As Boolean = i.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") > -1
                                    Dim FatturaVendita As Boolean = i.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") > -1
                                    Dim OrdineProduzione As Boolean = i.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEPRODUZIONE") > -1
                                    Dim OrdineVendita As Boolean = i.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEVENDITA") > -1
                                    If Not InserisciNotaRigaOfferta(DBdata, DBdataTran, ChiaveRiga, ChiaveOfferta, i.pa, FunzioniCommenti.TipoNota.RiportataDaProdotto, True, OrdineVendita, AllestimentoVendita, DdtVendita, FatturaVendita, OrdineProduzione, False) Then Throw New Exception("er_InserisciNotaRigaOfferta")
                                End If
                            End If
                        End If
                    Next
                End If

                ' Stock commitments are recalculated only when the company parameter exists and
                ' reads True; Boolean.Parse throws on text other than True or False, which ends
                ' the insert with -1.
                If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(Login.ParametriAziendali("IMPEGNIMAGAOFFVEN")) = True Then
                    Dim FMaga As New FunzioniMagazzino(Login)

                    ' The recalculation runs after the insert, on the same transaction, so it can
                    ' see the new line for this product and warehouse.
                    If Not FMaga.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, CodiceProdotto, Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OFFVen_" & CodiceProdotto & "_" & Magazzino)
                End If

                If CalcolaReferenza = True Then
                    If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOfferta, ChiaveRiga, Intestatario, DataOfferta) Then Throw New Exception("Er_CalcolaReferenzeRiga")
                End If
            End If

            ' The header refresh comes last so it reflects the line just written; passing False
            ' leaves the refresh to the caller.
            If AggiornaTestataOfferta = True Then
                If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) Then Throw New Exception("er_AggiornaTestataOffertaVendita")
            End If

            DBConnessione.Close()

            Return ChiaveRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If Not DBConnessione.State = ConnectionState.Closed Then DBConnessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a single INSERT with most values written into the SQL text and four positional
    ''' parameters, then reads back the new key; returns that key or -1.
    ''' </summary>
    Private Function InserisciRigaOffertaVendita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOfferta As String, NumeroOfferta As String, Revisione As String, DataOfferta As Integer, CausaleVendita As String, Magazzino As String,
                                            Intestatario As String, ClienteFatturazione As String, Valuta As String, DataConsegnaRichiesta As Integer, TipoProdotto As String, TipoRiga As TipoRigaCicloAttivo, Prodotto As String, UnitaMisura As String, Quantita As Decimal, Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal,
                                            Sconto5 As Decimal, Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, ScontoNC As Decimal, Riferimenti As String, DataRiferimenti As Integer, CodiceIva As String, Capozona As String, ProvvigioneCapozona As Decimal, Agente As String, ProvvigioneAgente As Decimal,
                                            Negozio As String, ProvvigioneNegozio As Decimal, Promozione As Integer, DistintaBase As String, Omaggio As Boolean, DescProdotto As String, Consorzio As String, Associazione As String, AreaManager As String, VaTot As Decimal, Cambio As Decimal, VaTotVA As Decimal, dimensLun As Decimal, dimensLar As Decimal, dimensAlt As Decimal,
                                            dimensioni As String, volume As Decimal, kkit As Integer, UMVendita As String, QuantitaVendita As Decimal, PrezzoVendita As Decimal, Commessa As String, DataConsegnaPrevista As Integer, ProporzionaValoreSuFatt As Decimal, PrezzoNettoListino As Decimal) As Integer
        Try
            ' Label and expense lines are always stored with Quantita 1, whatever was passed;
            ' QuantitaVendita is left as given.
            If TipoRiga = TipoRigaCicloAttivo.Etichetta OrElse TipoRiga = TipoRigaCicloAttivo.Spesa Then
                Quantita = 1
            End If

            ' The column list must match the VALUES list item for item, so adding a column means
            ' adding its value at the same position.
            Dim SQLString As String = "INSERT INTO dt_offven_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVE,CHIAVEOFFERTA,NUMEROOFFERTA,DATAOFFERTA,REVISIONE,TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,"
            SQLString &= "DATACREAZIONERIGA,CAUSALE,MAGAZZINO,DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,"
            SQLString &= "UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,"
            SQLString &= "SCONTO7,SCONTO8,SCONTO9,SCONTONC,RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,ORDINAMENTO,CODICEIVA,"
            SQLString &= "CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,OMAGGIO,RICALCOLOPRZNETTO,"
            SQLString &= "CONSORZIO,ASSOCIAZIONE,AREAMANAGER,VATOT,CAMBIO,VATOTVA,DIMENSLUN,DIMENSLAR,DIMENSALT,DIMENSIONI,VOLUME,KKIT,UMVEN,QTAVEN,PRZVEN,COMMESSA,DATACONSPREVISTA,"
            SQLString &= "PROPORZIONAVALORESUFATT,PRZNETTOLISTINO)"
            ' Fixed tracking fields: INUSE 0, USERINUSE set to the session id (later used to find
            ' the new key), PRGINUSE empty, and PWDATA from the database clock.
            SQLString &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, MatchType.AlphaNumeric) & "','',"
            ' The new key is one above the largest key in the whole table, or 1 when the table is
            ' empty, computed inside the statement itself.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_offven_rows AS NEWK),"
            ' The first two placeholders are NUMEROOFFERTA and REVISIONE, bound below in that
            ' order.
            SQLString &= ChiaveOfferta & ",?," & DataOfferta & ",?,"
            SQLString &= "'" & Utility.ValidateString(TipoProdotto, MatchType.AlphaNumeric) & "',"
            SQLString &= "'" & Utility.ValidateString(Intestatario, MatchType.AlphaNumeric) & "',"
            SQLString &= "'" & Utility.ValidateString(ClienteFatturazione, MatchType.AlphaNumeric) & "',"
            SQLString &= "'" & Utility.ValidateString(Valuta, MatchType.AlphaNumeric) & "',"
            ' The creation date comes from the application server's clock as an eight-digit
            ' year-month-day number, unlike PWDATA, which uses the database time.
            SQLString &= DateTime.Now.ToString("yyyyMMdd") & ","
            SQLString &= "'" & Utility.ValidateString(CausaleVendita, MatchType.AlphaNumeric) & "',"
            SQLString &= "'" & Utility.ValidateString(Magazzino, MatchType.AlphaNumeric) & "',"
            SQLString &= DataConsegnaRichiesta & ","
            SQLString &= "'" & Utility.ValidateString(Prodotto, MatchType.AlphaNumeric) & "',"
            SQLString &= "'" & Utility.ValidateString(DescProdotto, MatchType.AlphaNumeric) & "',"
            ' The line type is stored as its enum integer value, in quotes.
            SQLString &= "'" & CInt(TipoRiga) & "',"
            SQLString &= "'" & Utility.ValidateString(UnitaMisura, MatchType.AlphaNumeric) & "',"
            ' Decimals are rounded to 6 places and any comma becomes a dot, so the literal reads
            ' correctly under a comma-decimal culture, e.g. 12,5 becomes 12.5.
            SQLString &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(Riferimenti, MatchType.AlphaNumeric) & "',"
            SQLString &= DataRiferimenti & ","
            ' The display order is counted per offer: if the offer's lines reach 4, the new line
            ' gets 5, and the first line of an offer gets 1.
            SQLString &= "(SELECT COALESCE(MAX(ORDINAMENTO)+1,1) FROM dt_offven_rows AS NEWORD WHERE CHIAVEOFFERTA = " & ChiaveOfferta & "),"
            ' The third placeholder is CODICEIVA.
            SQLString &= "?,"
            ' Commission holders fall back to an empty string when Nothing is passed.
            SQLString &= "'" & Utility.ValidateString(If(Capozona, ""), MatchType.AlphaNumeric) & "',"
            SQLString &= Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(If(Agente, ""), MatchType.AlphaNumeric) & "',"
            SQLString &= Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(If(Negozio, ""), MatchType.AlphaNumeric) & "',"
            SQLString &= Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            ' The promotion key is written inline, the fourth placeholder is DISTINTABASE, Omaggio
            ' becomes an integer, and RICALCOLOPRZNETTO is always 0.
            SQLString &= Promozione & ",?," & Utility.Convert_BooleanToInt(Omaggio) & ",0,"
            SQLString &= "'" & Utility.ValidateString(Consorzio, MatchType.AlphaNumeric) & "',"
            SQLString &= "'" & Utility.ValidateString(Associazione, MatchType.AlphaNumeric) & "',"
            SQLString &= "'" & Utility.ValidateString(AreaManager, MatchType.AlphaNumeric) & "',"
            SQLString &= Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(VaTotVA, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(dimensLun, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(dimensLar, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(dimensAlt, 6).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(dimensioni, MatchType.AlphaNumeric) & "',"
            SQLString &= Math.Round(volume, 6).ToString.Replace(",", ".") & ","
            SQLString &= kkit & ","
            SQLString &= "'" & Utility.ValidateString(UMVendita, MatchType.AlphaNumeric) & "',"
            SQLString &= Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(If(Commessa, ""), MatchType.AlphaNumeric) & "',"
            SQLString &= DataConsegnaPrevista & ","
            SQLString &= Math.Round(ProporzionaValoreSuFatt, 6).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(PrezzoNettoListino, 6).ToString.Replace(",", ".")
            SQLString &= ")"

            Dim MyCMD As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC binds ? by position, not by name, so these four calls must stay in the same
            ' order as the placeholders: NUMEROOFFERTA, REVISIONE, CODICEIVA, DISTINTABASE.
            MyCMD.Parameters.AddWithValue("@NUMEROOFFERTA", If(NumeroOfferta, ""))
            MyCMD.Parameters.AddWithValue("@REVISIONE", If(Revisione, ""))
            MyCMD.Parameters.AddWithValue("@CODICEIVA", If(CodiceIva, ""))
            MyCMD.Parameters.AddWithValue("@DISTINTABASE", If(DistintaBase, ""))

            ' Exactly one row must be affected, otherwise the insert counts as failed.
            If MyCMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_offven_rows")

            Dim ChiaveInseritaRiga As Integer = 0

            ' The new key is read back as the highest CHIAVE whose USERINUSE holds this session
            ' id, which the insert just wrote.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_offven_rows WHERE USERINUSE = '" & Login.SessionID & "'"

            MyCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)

            ' Appending "" turns a NULL or Nothing result into an empty string, which leaves the
            ' key at 0 and fails the check below.
            Dim ChiaveSTR As String = MyCMD.ExecuteScalar & ""

            ' Integer.Parse throws on text that is not an integer; the exception is caught and the
            ' method returns -1.
            If ChiaveSTR <> "" Then ChiaveInseritaRiga = Integer.Parse(ChiaveSTR)

            If ChiaveInseritaRiga <= 0 Then Throw New Exception("er_chiave_dt_offertevenditarighe")

            Return ChiaveInseritaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Inserts one component row for a line; the line key is written inline, the product code is
    ''' the only parameter, and the coefficient has its comma replaced (0,25 becomes 0.25) without
    ''' rounding.
    ''' </summary>
    Private Function InserisciRigaOffertaVendita_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRigaOfferta As String, CodiceProdotto As String, Coefficiente As Decimal) As Boolean
        Try
            Dim SQLString As String = "INSERT INTO dt_offven_rows_dis (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQLString &= "CHIAVERIGA,PRODOTTO,COEFFICIENTE)"
            SQLString &= " VALUES(0,'" & Login.SessionID & "','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, MatchType.AlphaNumeric) & "','',"
            ' Same highest-plus-one key scheme as the line table, applied to dt_offven_rows_dis.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_offven_rows_dis AS NEWK),"
            SQLString &= ChiaveRigaOfferta & ",?," & Coefficiente.ToString().Replace(",", ".") & ")"

            Dim MyCMD As New OdbcCommand(SQLString, DBdata, DBdataTran)
            MyCMD.Parameters.AddWithValue("@PRODOTTO", If(CodiceProdotto, ""))

            If MyCMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaOfferta_Distinta")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every component row of a line and returns True even when there were none; only an
    ''' error from the database returns False. The caller owns the transaction.
    ''' </summary>
    Private Function EliminaRigaOfferta_Distinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRigaOfferta As String) As Boolean
        Try
            Dim SQLString As String

            SQLString = "DELETE FROM " & " dt_offven_rows_dis WHERE CHIAVERIGA=?"

            Dim MyCMD As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' The line key is bound as a string parameter, with Nothing replaced by an empty
            ' string.
            MyCMD.Parameters.AddWithValue("@CHIAVERIGA", If(ChiaveRigaOfferta, ""))

            MyCMD.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

#End Region

End Class
