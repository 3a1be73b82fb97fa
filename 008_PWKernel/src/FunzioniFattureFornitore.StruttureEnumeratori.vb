' Declares the data carriers and enumerations used for invoice handling: structures for
' registered, in-transit, down-payment and reversed invoice rows, for electronic-invoice
' supplementary data, for accounting lines, customs tariffs, accruals, attachments, due dates and
' cost distribution. The structures hold no logic. Being value types, they are copied field by
' field on assignment, but any ArrayList or List member is copied only as a reference. The Mkt
' classes are the only members with behaviour. MktInvoiceRow and MktInvoiceNote offer Copy, which
' can sanitise strings for SQL, and Trim. MktAttachment.Validate checks an attachment against two
' database tables and gathers every problem into the caller's list rather than stopping at the
' first.
Imports System.Web
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

#Region "Public Classes"

    ''' <summary>
    ''' Each price is held twice, as PrezzoInValutaAzienda and PrezzoInValutaFattura, next to Valuta
    ''' and Cambio. Assigning a RigaFattura copies every field, but ListaNote then points to the
    ''' same ArrayList in both copies, so a note added through one copy shows in the other.
    ''' </summary>
    Public Structure RigaFattura
        Public Chiave As Integer
        Public Prodotto, UnitaMisura As String
        Public Quantita, PrezzoInValutaAzienda, PrezzoInValutaFattura As Double
        ''' <summary>
        ''' Dates in this and the other structures are Integer fields, the same kind that
        ''' MktAttachment.Validate passes to Utility.IsDate; an unset date stays at 0.
        ''' </summary>
        Public DataCreazione As Integer
        Public TipoElemento As String
        Public CodiceElemento As String
        Public ChiaveFattura As Integer
        Public NumeroFattura As String
        Public DataFattura As Integer
        Public ChiaveDDT, ChiaveRigaDDT As Integer
        Public ChiaveOrdine As Integer
        Public TipoOrdine As TelnoVan.TelnoVan.TipoOrdine
        Public ChiaveRigaOrdine As Integer
        Public CodiceCommessa As String
        Public Valuta As String
        Public Cambio As Decimal
        Public ListaNote As ArrayList
        Public CodiceIva As String
        Public DescProdotto As String
        Public TipoRiga As TipoRigaCicloAttivo
        Public VaTot As Decimal
        Public VaTotVA As Decimal
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public ContoStandard As String
        Public Omaggio As Boolean
        Public Magazzino As String
        Public Kkit As Integer
        Public CodRitenuta As String
        Public DataCompetenzaRiga As Integer
        Public TariffaDoganale As String
        Public Peso As Decimal
        Public CodEnasarco As String
        Public MadeIn As String
        Public OriPrefEu As FunzioniProdotti.OriginePreferenziale
    End Structure
    ''' <summary>
    ''' Unlike RigaFattura, this holds a single Prezzo with no Valuta or Cambio. It adds KNotif,
    ''' KRigaXML and KRigheManuali; note that KRigheManuali is a String while the other keys are
    ''' Integer.
    ''' </summary>
    Public Structure RigaFatturaInTransito
        Public Chiave As Integer
        Public NumeroFattura As String
        Public DataFattura As Integer
        Public CausaleFattura As String
        Public TipoElemento As String
        Public CodiceElemento As String
        Public Prodotto, UnitaMisura As String
        Public Quantita, Prezzo As Double
        Public DataCreazione As Integer
        Public ChiaveDDT As Integer
        Public ChiaveRigaDDT As Integer
        Public ChiaveOrdine As Integer
        Public TipoOrdine As TelnoVan.TelnoVan.TipoOrdine
        Public ChiaveRigaOrdine As Integer
        Public CodiceCommessa As String
        Public ListaNote As ArrayList
        Public DescProdotto As String
        Public TipoRiga As TipoRigaCicloAttivo
        Public Causale As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public ContoStandard As String
        Public Omaggio As Boolean
        Public Magazzino As String
        Public Kkit As Integer
        Public CodIva As String
        Public KNotif As Integer
        Public KRigaXML As Integer
        Public KRigheManuali As String
        Public MadeIn As String
        Public OriPrefEu As FunzioniProdotti.OriginePreferenziale
        Public ChiaveStazione As Integer
        Public CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa
    End Structure
    ''' <summary>
    ''' TipoRigaFatturaAcconto numbers its members from 1, so a newly declared row has TipoRiga 0,
    ''' which matches no named member until it is set. AvanzamentoStorno starts at NonIniziata, the
    ''' 0 member. ValoreAssoluto and ValoreStornato are Double, while their VA counterparts are
    ''' Decimal, so comparing or summing them needs a conversion.
    ''' </summary>
    Public Structure RigaFatturaAcconto
        Public Chiave As Integer
        Public TipoElemento As String
        Public CodiceElemento As String
        Public ChiaveOrdine As Integer
        Public TipoOrdine As TelnoVan.TelnoVan.TipoOrdine
        Public Valore As Double
        Public TipoRiga As TipoRigaFatturaAcconto
        Public ValoreAssoluto As Double
        Public DataCreazione As Integer
        Public ChiaveFattura As Integer
        Public NumeroFattura As String
        Public DataFattura As Integer
        Public AvanzamentoStorno As AvanzamentoStornoFatturaAcconto
        Public ValoreStornato As Double
        Public RiferimentiCommesse As String
        Public ListaNote As ArrayList
        Public CodiceIva As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public ContoStandard As String
        Public Valuta As String
        Public Cambio As Decimal
        Public ValoreAssolutoVA As Decimal
        Public ValoreStornatoVA As Decimal
    End Structure
    ''' <summary>
    ''' Compared with RigaFatturaAcconto, this holds no invoice key, reversal progress, Valuta or
    ''' Cambio; KNotif and Causale take their place.
    ''' </summary>
    Public Structure RigaFatturaAccontoInTransito
        Public Chiave As Integer
        Public NumeroFattura As String
        Public DataFattura As Integer
        Public TipoElemento As String
        Public CodiceElemento As String
        Public ChiaveOrdine As Integer
        Public TipoOrdine As TelnoVan.TelnoVan.TipoOrdine
        Public Valore As Double
        Public TipoRiga As TipoRigaFatturaAcconto
        Public ValoreAssoluto As Double
        Public DataCreazione As Integer
        Public RiferimentiCommesse As String
        Public KNotif As Integer
        Public ListaNote As ArrayList
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public ContoStandard As String
        Public Causale As String
    End Structure
    ''' <summary>
    ''' This carries both its own Chiave and the keys ChiaveRigaAcconto and ChiaveFatturaAcconto,
    ''' plus ChiaveFattura. Like the other row structures, its ListaNote is shared between copies.
    ''' </summary>
    Public Structure RigaFatturaAccontoStornata
        Public Chiave As Integer
        Public ChiaveRigaAcconto As Integer
        Public ChiaveFatturaAcconto As Integer
        Public ChiaveOrdine As Integer
        Public TipoOrdine As TelnoVan.TelnoVan.TipoOrdine
        Public ChiaveFattura As Integer
        Public Valore As Double
        Public TipoRiga As TipoRigaFatturaAcconto
        Public ValoreAssoluto As Double
        Public RiferimentiCommesse As String
        Public ContoStandard As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public Valuta As String
        Public Cambio As Decimal
        Public ValoreAssolutoVA As Decimal
        Public ListaNote As ArrayList
    End Structure
    ''' <summary>
    ''' Importo and Aliquota are Decimal, as in the other XML structures here, so no Double rounding
    ''' enters these amounts.
    ''' </summary>
    Public Structure DatiRitenutaXML
        Public TipoRitenuta As String
        Public ImportoRitenuta As Decimal
        Public AliquotaRitenuta As Decimal
        Public CausalePagamento As String
    End Structure
    Public Structure DatiCigCupXML
        Public CodiceCig As String
        Public CodiceCup As String
    End Structure
    ''' <summary>
    ''' Ritenuta is a Boolean flag here, whereas DatiRitenutaXML carries the full withholding
    ''' detail.
    ''' </summary>
    Public Structure ValoreCassaXML
        Public TipoCassa As String
        Public AlCassa As Decimal
        Public ImportoContributoCassa As Decimal
        Public ImponibileCassa As Decimal
        Public AliquotaIVA As Decimal
        Public Ritenuta As Boolean
        Public Natura As String
        Public RiferimentoAmministrazione As String
    End Structure
    ''' <summary>
    ''' This has the same payment fields as ScadenzaFatturaFornitore, from TipoPagamento to Segno,
    ''' but is keyed by KNotif instead of ChiaveFattura and has no CodiceComponente.
    ''' </summary>
    Public Structure ScadFattEleSuppl
        Public Chiave, KNotif As Integer
        Public TipoPagamento As String
        Public Importo As Decimal
        Public DataScadenza As Integer
        Public TipoRata As String
        Public Ordine As Integer
        Public Nota As String
        Public Segno As String
    End Structure
    ''' <summary>
    ''' Both this and RigaFattEleSuppl carry Natura and CodIvaPW side by side with the rate, so each
    ''' line can be matched to a VAT code.
    ''' </summary>
    Public Structure SuddIvaFattEleSuppl
        Public Chiave, KNotif As Integer
        Public Aliquota As Decimal
        Public Natura As String
        Public SpeseAccessorie As Decimal
        Public Arrotondamento As Decimal
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public Esigibilita As String
        Public RifNormativo As String
        Public CodIvaPW As String
    End Structure
    ''' <summary>
    ''' Because this is declared Private, it can only be used from inside FunzioniFattureFornitore,
    ''' unlike every other structure here.
    ''' </summary>
    Private Structure ScontoFattEle
        Public Chiave As Integer
        Public Tipo As String
        Public Percentuale As Decimal
        Public Importo As Decimal
    End Structure
    ''' <summary>
    ''' Registrata defaults to StatoReg.Nessuno. The Er members of StatoReg distinguish the kind of
    ''' failure recorded for this line.
    ''' </summary>
    Public Structure RigaFattEleSuppl
        Public Chiave, KNotif, NumLinea As Integer
        Public TipoCessione As String
        Public ProdPegaso, ProdRiferim, ProdEAN As String
        Public Descrizione As String
        Public NumDDT As String
        Public DataDDT As Integer
        Public NumOrdNS As String
        Public DataOrdNS As Integer
        Public NumOrdLoro As String
        Public DataOrdLoro As Integer
        Public Quantita, Prezzo, Iva As Decimal
        Public Natura As String
        Public CodIvaPW As String
        Public Registrata As StatoReg
    End Structure
    ''' <summary>
    ''' Each of XmlFilePath, AssoSwFilePath and OrdinarioFilePath has a matching key among KDocXml,
    ''' KDocAssoSW and KDocOrdinario. Visualizzato starts at StatoFattura.NonVisualizzata, the 0
    ''' member.
    ''' </summary>
    Public Structure NotificaFattEleSuppl
        Public Stato, Ditta As String
        Public Chiave As Integer
        Public NomeDocXml, Formato, IdMessaggio As String
        Public NumTentativi, DataRicezione As Integer
        Public CodRicevente, IdSdI, Token As String
        Public Visualizzato As StatoFattura
        Public PaPr As FunzioniElementi.PaPr
        Public Fornitore, RagioneSociale, NumeroFattura As String
        Public DataFattura As Integer
        Public Importo As Decimal
        Public TipoDoc As String
        Public Divisa As String
        Public ChiaveFattura As Integer
        Public XmlFilePath As String
        Public AssoSwFilePath As String
        Public OrdinarioFilePath As String
        Public KDocXml, KDocAssoSW, KDocOrdinario As Integer
        Public StatoApprDoc As StatoApprovazioneDoc
        Public KTicketCostAppr As Integer
        Public KRegCoge As Integer
    End Structure
    ''' <summary>
    ''' This repeats CoGeImposteFat's amount fields and adds ContoClie, Contropartita and Omaggio.
    ''' Both structures carry the StornoAcc flag and a VA copy of each amount.
    ''' </summary>
    Public Structure CoGeFattura
        Public Chiave, KFattura As Integer
        Public ContoClie As String
        Public Contropartita As String
        Public Importo, Imposta As Decimal
        Public CodIva, ContoIva As String
        Public Omaggio As Boolean
        Public ImportoVa, ImpostaVA As Decimal
        Public StornoAcc As Boolean
    End Structure
    Public Structure CoGeImposteFat
        Public Chiave, KFattura As Integer
        Public CodIva As String
        Public Importo, Imposta As Decimal
        Public ContoIva As String
        Public ImportoVa, ImpostaVA As Decimal
        Public StornoAcc As Boolean
    End Structure
    ''' <summary>
    ''' Quantities and weights are Decimal, and each value field has a VA twin next to Valuta and
    ''' Cambio, as VaTot has VaTotVA.
    ''' </summary>
    Public Structure TariffaDoganaleFtFo
        Public Chiave, ChiaveFattura As Integer
        Public CodiceTariffa As String
        Public Qta, PesoNetto, PesoLordo, ValoreMerc, ValoreAgg, VaTot As Decimal
        Public Valuta As String
        Public Cambio, ValoreMercVA, ValoreAggVa, VaTotVA As Decimal
        Public MadeIn As String
    End Structure
    ''' <summary>
    ''' The competence period runs from DataIniComp to DataFineComp. UsaAnalitica is False unless it
    ''' is set.
    ''' </summary>
    Public Structure RateoRiscontoFatFor
        Public Chiave As Integer
        Public KFatt As Integer
        Public Tipo As FunzioniContabilita.TipoRateoRisconto
        Public Conto As String
        Public DataIniComp As Integer
        Public DataFineComp As Integer
        Public Valuta As String
        Public Cambio As Decimal
        Public Importo As Decimal
        Public ImportoVA As Decimal
        Public Descrizione As String
        Public UsaAnalitica As Boolean
    End Structure
    Public Structure Contropartita
        Public Importo As Decimal
        Public Imposta As Decimal
        Public CodIva As String
        Public ImportoVa, ImpostaVA As Decimal
    End Structure
    Public Structure AllegatoFattura
        Public Chiave, ChiaveFattura As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
    End Structure
    Public Structure AllegatoNotifica
        Public Chiave, KNotifica, KDoc As Integer
        Public Path As String
        Public NomeFile As String
        Public Mime As String
        Public Descrizione As String
    End Structure
    Public Structure ScadenzaFatturaFornitore
        Public Chiave As Integer
        Public ChiaveFattura As Integer
        Public Tipopagamento As String
        Public Importo As Decimal
        Public CodiceComponente As String
        Public DataScadenza As Integer
        Public TipoRata As String
        Public Ordine As Integer
        Public Nota As String
        Public Segno As String
    End Structure
    ''' <summary>
    ''' The origin and destination row lists are stored as single strings. Metodo defaults to
    ''' ValoreTotale and Colonna defaults to Aggiuntivi1, because both are the 0 members of their
    ''' enums.
    ''' </summary>
    Public Structure Distribuzione
        Public KDistribuzione As Integer
        Public ListaRigheFattOrigine As String
        Public ListaRigheFattDestinazione As String
        Public Metodo As MetodoDistCosti
        Public Colonna As ColonnaCostiAgg
    End Structure
    ''' <summary>
    ''' Each entry links one origin invoice and row (KFattOri, KRigaOri) to one destination invoice
    ''' and row (KFattDest, KRigaDest), with the Valore moved and the Distribuzione it belongs to.
    ''' </summary>
    Public Structure CostoDistribuito
        Public Chiave As Integer
        Public KDistribuzione As Integer
        Public KFattOri As Integer
        Public KRigaOri As Integer
        Public KFattDest As Integer
        Public KRigaDest As Integer
        Public Valore As Decimal
        Public Metodo As MetodoDistCosti
        Public Colonna As ColonnaCostiAgg
    End Structure
    Public Structure CespFattura
        Public Chiave As Integer
        Public KFattura As Integer
        Public Contropartita As String
        Public CespiteRif As String
        Public Qta As Decimal
        Public Importo As Decimal
        Public CostoAgg As Boolean
    End Structure
    Public Structure CoAnFattura
        Public Chiave As Integer
        Public KFattura As Integer
        Public ContoClie As String
        Public Contropartita As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public DataCompetenza As Integer
        Public Importo As Decimal
        Public ImportoVa As Decimal
    End Structure

#End Region
#Region "Classes"
#Region "Mkt"
    ''' <summary>
    ''' Validate writes the integer value of RegistraFattura, which is 0, straight into its SQL.
    ''' Reordering these members would therefore change which queue rows it matches.
    ''' </summary>
    Public Enum AzioneMktPlatform
        RegistraFattura
        RegistraAllegato
    End Enum

    Partial Public Class MktInvoiceRow
        Public ProductCode As String
        Public ProductDesc As String
        Public RowType As TipoRigaCicloAttivo
        Public UnitOfMeasure As String
        Public Quantity As Decimal
        Public Price As Decimal
        Public CreditNote As Decimal
        Public FreeSample As Boolean
        Public VATCode As String
        Public CostCenter As String
        Public CostCenterDescription As String
        Public CostItem As String
        Public Notes As List(Of MktInvoiceNote)

        ''' <summary>
        ''' When ForDBSave is False, the result is a shallow copy: strings keep their values,
        ''' including Nothing, and Notes points to the same list. When it is True, each string goes
        ''' through Utility.ValidateString with MatchType.ForSQL, any Nothing string becomes ""
        ''' first, and each note is copied the same way into a new list. A Notes value of Nothing
        ''' stays Nothing in both cases.
        ''' </summary>
        Public Function Copy(ByVal Utility As TelnoVan.TelnoVan, ByVal ForDBSave As Boolean) As MktInvoiceRow
            Return New MktInvoiceRow With {
                    .ProductCode = If(ForDBSave, Utility.ValidateString(If(ProductCode, ""), TelnoVan.TelnoVan.MatchType.ForSQL), ProductCode),
                    .ProductDesc = If(ForDBSave, Utility.ValidateString(If(ProductDesc, ""), TelnoVan.TelnoVan.MatchType.ForSQL), ProductDesc),
                    .RowType = RowType,
                    .UnitOfMeasure = If(ForDBSave, Utility.ValidateString(If(UnitOfMeasure, ""), TelnoVan.TelnoVan.MatchType.ForSQL), UnitOfMeasure),
                    .Quantity = Quantity,
                    .Price = Price,
                    .CreditNote = CreditNote,
                    .FreeSample = FreeSample,
                    .VATCode = If(ForDBSave, Utility.ValidateString(If(VATCode, ""), TelnoVan.TelnoVan.MatchType.ForSQL), VATCode),
                    .CostCenter = If(ForDBSave, Utility.ValidateString(If(CostCenter, ""), TelnoVan.TelnoVan.MatchType.ForSQL), CostCenter),
                    .CostCenterDescription = If(ForDBSave, Utility.ValidateString(If(CostCenterDescription, ""), TelnoVan.TelnoVan.MatchType.ForSQL), CostCenterDescription),
                    .CostItem = If(ForDBSave, Utility.ValidateString(If(CostItem, ""), TelnoVan.TelnoVan.MatchType.ForSQL), CostItem),
                    .Notes = If(ForDBSave AndAlso Notes IsNot Nothing, (From n In Notes Select n.Copy(Utility, ForDBSave)).ToList(), Notes)
                }
        End Function

        ''' <summary>
        ''' A string field or Notes left Nothing stays Nothing.
        ''' </summary>
        Protected Friend Sub Trim()
            ProductCode = ProductCode?.Trim()
            ProductDesc = ProductDesc?.Trim()
            UnitOfMeasure = UnitOfMeasure?.Trim()
            VATCode = VATCode?.Trim()
            CostCenter = CostCenter?.Trim()
            CostCenterDescription = CostCenterDescription?.Trim()
            CostItem = CostItem?.Trim()
            ' Select calls Trim on each existing note object and returns that same object. The new
            ' list therefore holds the original notes, which have been trimmed in place and are
            ' still shared with any other list that holds them.
            Notes = If(Notes Is Nothing, Notes, Notes.Select(Function(n)
                                                                 n.Trim()
                                                                 Return n
                                                             End Function).ToList())
        End Sub
    End Class

    Public Class MktInvoiceNote
        Public Note As String

        ''' <summary>
        ''' This works the same way as MktInvoiceRow.Copy: with ForDBSave a Nothing Note becomes ""
        ''' before being validated for SQL, and without it the value is copied unchanged.
        ''' </summary>
        Public Function Copy(ByVal Utility As TelnoVan.TelnoVan, ByVal ForDBSave As Boolean) As MktInvoiceNote
            Return New MktInvoiceNote With {
                .Note = If(ForDBSave, Utility.ValidateString(If(Note, ""), TelnoVan.TelnoVan.MatchType.ForSQL), Note)
                }
        End Function

        ''' <summary>
        ''' A Note left Nothing stays Nothing.
        ''' </summary>
        Protected Friend Sub Trim()
            Note = Note?.Trim()
        End Sub
    End Class

    Public Class MktAttachment
        Public DocumentID As String
        Public DocumentDate As Integer
        Public Document As String

        ''' <summary>
        ''' Each check appends a message to errors and carries on, so one call can report several
        ''' problems; the caller must supply an existing list. A DocumentID counts as found if
        ''' dt_fatfor_head has a row whose IDESTERNO matches it. Failing that, it counts as found if
        ''' ws_fatfor_ric_queue holds a RegistraFattura entry for it whose STATO is Nothing or
        ''' empty.
        ''' </summary>
        Public Sub Validate(ByRef DBData As Odbc.OdbcConnection, ByVal Utility As TelnoVan.TelnoVan, ByRef errors As List(Of String))
            ' There is no early return, so the queries still run when DocumentID is empty.
            If String.IsNullOrEmpty(DocumentID) Then errors.Add("DocumentID not set")

            Dim sqlQuery As String = "SELECT CHIAVE FROM dt_fatfor_head WHERE IDESTERNO = ?"
            Dim ExecQuery As New Odbc.OdbcCommand(sqlQuery, DBData)
            Dim result As Object
            Try
                ' The ID is first reduced by Utility.ValidateString with MatchType.NumericOnly,
                ' and is then bound as a positional ODBC parameter, which fills the ? in the
                ' query.
                ExecQuery.Parameters.AddWithValue("@IDESTERNO", If(Utility.ValidateString(If(DocumentID, ""), TelnoVan.TelnoVan.MatchType.NumericOnly), ""))
                result = ExecQuery.ExecuteScalar()
            Finally
                ExecQuery.Dispose()
            End Try

            ' The queue is searched only when the head table gave no CHIAVE. A hit in either table
            ' is enough, and only a miss in both adds "No invoice found".
            If result Is Nothing OrElse result Is DBNull.Value Then
                sqlQuery = "SELECT CHIAVE FROM ws_fatfor_ric_queue WHERE (STATO IS NULL OR STATO = '') AND AZIONE = " & CInt(AzioneMktPlatform.RegistraFattura) & " AND IDDOCUMENTO = ?"
                ExecQuery = New Odbc.OdbcCommand(sqlQuery, DBData)
                Try
                    ExecQuery.Parameters.AddWithValue("@IDDOCUMENTO", If(Utility.ValidateString(DocumentID, TelnoVan.TelnoVan.MatchType.NumericOnly), ""))
                    result = ExecQuery.ExecuteScalar()
                Finally
                    ExecQuery.Dispose()
                End Try

                If result Is Nothing OrElse result Is DBNull.Value Then errors.Add("No invoice found")
            End If

            ' A DocumentDate of 0 means no date was given and skips the date check. Any other
            ' value must pass Utility.IsDate.
            If DocumentDate <> 0 Then If Not Utility.IsDate(DocumentDate) Then errors.Add("Invalid Document Date")
            ' An empty or Nothing Document also fails Uri.TryCreate below, so in that case both
            ' "Document url not provided" and "Document url not valid" are added.
            If String.IsNullOrEmpty(Document) Then
                errors.Add("Document url not provided")
            End If
            ' UriKind.Absolute rejects relative paths. For example, "files/a.pdf" fails here,
            ' while a full address with a scheme passes.
            If Not Uri.TryCreate(Document, UriKind.Absolute, Nothing) Then
                errors.Add("Document url not valid")
            End If
        End Sub
    End Class
#End Region
#End Region
#Region "Enum"
    Public Enum AvanzamentoFatturaFornitore
        NonIniziata
        Parziale
        Completata
    End Enum

    Public Enum AvanzamentoStornoFatturaAcconto
        NonIniziata
        Parziale
        Completata
    End Enum

    Public Enum ColonnaCostiAgg
        Aggiuntivi1
        Aggiuntivi2
        Aggiuntivi3
    End Enum

    ''' <summary>
    ''' These members have explicit values from 1 to 5, so none of them equals 0, the default of an
    ''' unset variable.
    ''' </summary>
    Public Enum ErContabilità
        TotaleFattTotaleElettr = 1
        ScadFattScadElettr = 2
        TotaleScadTotaleFatt = 3
        ScadModPagScadElettr = 4
        ControllaRatRis = 5
    End Enum

    Public Enum EsitoPagamentoFattura
        SenzaEsito
        EsitoParziale
        EsitoCompletato
    End Enum

    Public Enum MetodoDistCosti
        ValoreTotale
        Quantita
        Peso
        Volume
        Dazio
    End Enum

    ''' <summary>
    ''' NonVisualizzata is 0, so a newly declared NotificaFattEleSuppl starts in that state.
    ''' </summary>
    Public Enum StatoFattura
        NonVisualizzata
        Visualizzata
        NessunFornitore
        InRegistrazione
        Registrata
    End Enum

    Public Enum StatoPagamentoFattura
        NonGestita
        EmessaScadenza
    End Enum

    ''' <summary>
    ''' Nessuno is 0, so a RigaFattEleSuppl starts with no registration outcome.
    ''' </summary>
    Public Enum StatoReg
        Nessuno
        Registrata
        ErProd
        ErQtaPrz
        ErGenerico
    End Enum

    Public Enum TipoFatturaFornitore
        FatturaFornitore
        FatturaAcconto
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, and the last three members share one line, separated by colons, with
    ''' the values 2, 3 and 4; a TipoRiga of 0 therefore means no type has been set.
    ''' </summary>
    Public Enum TipoRigaFatturaAcconto
        ValoreAssoluto = 1
        PercentualeSulTotale = 2 : RigaDescrittiva = 3 : CicloTerminato = 4
    End Enum

#End Region
#Region "Constants"
#End Region


End Class
