' Copies a registry element to a new code inside a connection and transaction the caller owns.
' CopiaElemento reads the source once, inserts the new base record, then copies only the sections
' whose flag is set: financial parameters with the fiscal representative, contacts, addresses,
' sending and import rules, flows, notes and HR data. Any failed insert raises an exception that
' is logged and turned into a False return. The CalcolaContiRiepilogoElemento overloads fill
' default summary accounts from configuration by country and element type.
' InserisciParametroFinanziario_CliFor uses them to build a default financial record, and
' AnnullaElemento wraps the transactional cancel in its own connection.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi

    Public Function CopiaElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceOri As String, ByVal CodiceNew As String,
                                  ByVal Tipo As String, ByVal AliasCodice As String,
                                  ByVal Ragione As String, ByVal PartitaIva As String, ByVal CodiceFiscale As String, ByVal Persona As String,
                                  ByVal Lingua As String, ByVal Nazione As Integer, ByVal Zona As String, ByVal Valuta As String, ByVal CategoriaAppartenenza As String, ByVal Sigla As String,
                                  ByVal CopiaParamFin As Boolean, ByVal CopiaPfinConta As Boolean, ByVal CopiaContatti As Boolean, ByVal CopiaIndirizzi As Boolean, ByVal CopiaInvioDoc As Boolean, ByVal CopiaFlussi As Boolean, ByVal CopiaNote As Boolean,
                                  ByVal ClieFatt As String, ByVal Capozona As String, ByVal Agente As String, ByVal Associazione As String, ByVal Consorzio As String, ByVal Negozio As String,
                                  ByVal CopiaDatiHr As Boolean,
                                  ByVal ClienteFornitore As Boolean,
                                  ByVal AreaManager As String,
                                  ByVal ClasseISIC As String, Fascia As String) As Boolean

        Try
            ' A missing licence throws here and reaches the Catch below, so the caller gets False
            ' and a log entry, and nothing is written.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            ' The source is read once here, and every later section copies from this snapshot or
            ' looks it up by Elemento.Codice. A blank Codice on the returned object means the
            ' source code was not found.
            Dim Elemento As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceOri, ModalitaRecuperoindirizzi.RecuperaTutti, True, True, True, False, False)
            If Elemento.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceOri)
            ' The new element takes the source's Stato; it is not passed in by the caller.
            Dim Stato as String = Elemento.Stato

            ' The CodiceNew start value is always replaced below. If the new code is both its own
            ' ClieFatt and its own Agente, the slot after AliasCodice gets Capozona, otherwise
            ' ClieFatt. For example, CodiceNew "A1" with ClieFatt "A1" and Agente "A1" sends
            ' Capozona; with Agente "B2" it sends "A1".
            Dim ClieFattCopia As String = CodiceNew
            If CodiceNew = ClieFatt AndAlso CodiceNew = Agente Then
                ClieFattCopia = Capozona
            Else
                ClieFattCopia = ClieFatt
            End If

            ' The base record is inserted before any optional section, so every section below
            ' writes rows keyed on CodiceNew.
            If Not InserisciElemento(DBdata, DBdataTran, CodiceNew, Tipo,
                                     AliasCodice, ClieFattCopia, Ragione, PartitaIva, CodiceFiscale, Persona,
                                     Lingua, Nazione, Zona, Valuta, CategoriaAppartenenza, ClieFatt, Capozona, Agente,
                                     Associazione, Consorzio, Negozio, Sigla, AreaManager, Stato, ClasseISIC, Fascia) Then Throw New Exception("er_InserisciElemento_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)

            If CopiaParamFin Then
                Dim PFin As ParametriFinanziari = Elemento.AttributiFinanziari
                ' Codice > 0 shows the source has a financial-parameter row. With none, nothing
                ' financial is copied, although the fiscal representative below is still checked.
                If PFin.Codice > 0 Then
                    ' With ClienteFornitore set, the source's financial values are ignored and a
                    ' fresh default record is built from the account configuration for Tipo and
                    ' Nazione.
                    If ClienteFornitore Then
                        If Not InserisciParametroFinanziario_CliFor(DBdata, DBdataTran, Tipo, CodiceNew, Nazione) > 0 Then Throw New Exception("Er_InserisciParametroFinanziario_CliFor_CodNew_" & CodiceNew)
                    Else
                        Dim ContoStandard As String = ""
                        Dim AliasRagioneSocialeContabilita As String = ""
                        Dim ContoRiep As String = ""
                        Dim ContoRiepA1 As String = ""
                        Dim ContoRiepA2 As String = ""

                        ' Accounts are taken from the source when Tipo is Nothing or is not
                        ' CLIENTE, or when the new CLIENTE bills itself (CodiceNew = ClieFatt). A
                        ' CLIENTE billed to another code keeps all five as "". The source's A1, A2
                        ' and A3 summary values fill ContoRiep, ContoRiepA1 and ContoRiepA2.
                        If (Tipo Is Nothing) OrElse ((Tipo Is Nothing) OrElse (Tipo.Trim <> "CLIENTE")) OrElse ((Tipo IsNot Nothing) AndAlso (Tipo.Trim = "CLIENTE") AndAlso (CodiceNew = ClieFatt)) Then
                            ContoStandard = PFin.ContoStandard
                            AliasRagioneSocialeContabilita = PFin.AliasRagioneSocialeContabilita
                            ContoRiep = PFin.ContoRiepilogoA1
                            ContoRiepA1 = PFin.ContoRiepilogoA2
                            ContoRiepA2 = PFin.ContoRiepilogoA3
                        End If

                        ' With CopiaPfinConta off, the same elements get their standard account
                        ' and summary accounts from configuration defaults, replacing any values
                        ' copied just above.
                        If Not CopiaPfinConta Then
                            If (Tipo Is Nothing) OrElse ((Tipo Is Nothing) OrElse (Tipo.Trim <> "CLIENTE")) OrElse ((Tipo IsNot Nothing) AndAlso (Tipo.Trim = "CLIENTE") AndAlso (CodiceNew = ClieFatt)) Then
                                ContoStandard = RecuperaContoStandardDefault(DBdata, DBdataTran, Tipo, Nazione)
                                ' Nothing is the failure signal; an empty prefix still passes.
                                If ContoStandard Is Nothing Then Throw New Exception("er_RecuperaContoStandardDefault_" & Tipo & "_" & Nazione)
                                ' The standard account is the configured prefix with the new code
                                ' appended, so prefix "411" and CodiceNew "A1" give "411A1".
                                ContoStandard &= CodiceNew
                                ' The arguments are shifted on purpose. The subject summary
                                ' account lands in AliasRagioneSocialeContabilita, and the A1 to
                                ' A3 defaults land in ContoRiep, ContoRiepA1 and ContoRiepA2. This
                                ' matches the slots used by the insert below and by
                                ' InserisciParametroFinanziario_CliFor.
                                CalcolaContiRiepilogoElemento(DBdata, DBdataTran, Nazione, Tipo,
                                                              AliasRagioneSocialeContabilita,
                                                              ContoRiep, ContoRiepA1, ContoRiepA2)
                            End If
                        End If

                        ' Each document kind's block is rebuilt from the source's block type and
                        ' its origin, so blocks copy over unchanged.
                        Dim BlkOffVen As New BloccoMovimento(PFin.BlkOffVen, PFin.OriBlkOffVen)
                        Dim BlkOrdVen As New BloccoMovimento(PFin.BlkOrdVen, PFin.OriBlkOrdVen)
                        Dim BlkAllVen As New BloccoMovimento(PFin.BlkAllVen, PFin.OriBlkAllVen)
                        Dim BlkDDTVen As New BloccoMovimento(PFin.BlkDDTVen, PFin.OriBlkDDTVen)
                        Dim BlkFatVen As New BloccoMovimento(PFin.BlkFatVen, PFin.OriBlkFatVen)
                        Dim BlkFatPro As New BloccoMovimento(PFin.BlkFatPro, PFin.OriBlkFatPro)
                        Dim BlkNotCre As New BloccoMovimento(PFin.BlkNotCre, PFin.OriBlkNotCre)
                        Dim BlkOrdTer As New BloccoMovimento(PFin.BlkOrdTer, PFin.OriBlkOrdTer)
                        Dim BlkOrdAcq As New BloccoMovimento(PFin.BlkOrdAcq, PFin.OriBlkOrdAcq)
                        Dim BlkDDTTra As New BloccoMovimento(PFin.BlkDDTTra, PFin.OriBlkDDTTra)
                        Dim BlkCnsParRow As New BloccoMovimento(PFin.BlkCnsParRow, PFin.OriBlkCnsParRow)
                        Dim BlkCnsParOrd As New BloccoMovimento(PFin.BlkCnsParOrd, PFin.OriBlkCnsParOrd)
                        Dim BlkDDTinFat As New BloccoMovimento(PFin.BlkDDTinFat, PFin.OriBlkDDTinFat)
                        Dim BlkOrdinDDT As New BloccoMovimento(PFin.BlkOrdinDDT, PFin.OriBlkOrdinDDT)

                        ' The insert returns the new row key, and anything not above zero aborts
                        ' the copy. Apart from the accounts chosen above, every value comes from
                        ' the source's financial parameters.
                        If Not InserisciParametroFinanziario(DBdata, DBdataTran, Tipo, CodiceNew,
                                                             PFin.ModalitaPagamento, PFin.ModalitaCalcDataScad, PFin.ModalitaSpedizione, PFin.ModalitaConsegna, PFin.Vettore, PFin.DaysAntSped,
                                                             PFin.IBAN, PFin.Banca,
                                                             PFin.AssoggettamentoFiscale, PFin.ScontiIncodizionatiSuRighe,
                                                             PFin.ListinoVendita, PFin.ListinoAcquisto, PFin.ListinoContoLavoro,
                                                             PFin.ProvvigioneCapozona, PFin.RimuoviProvvCapozona,
                                                             PFin.ProvvigioneAgente, PFin.RimuoviProvvAgente,
                                                             PFin.ProvvigioneNegozio, PFin.RimuoviProvvNegozio,
                                                             AliasRagioneSocialeContabilita, PFin.Etichette,
                                                             ContoStandard,
                                                             PFin.NonSolvente,
                                                             BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra,
                                                             BlkCnsParRow, BlkCnsParOrd,
                                                             BlkDDTinFat, BlkOrdinDDT,
                                                             PFin.ValMinOrd, PFin.ValMaxOrd, PFin.NotaBlk, PFin.NotaImp, PFin.Note,
                                                             PFin.BancaAppPag, PFin.FattCentr,
                                                             PFin.Assicurazione, PFin.ValFranchigia, PFin.CodFornCorr,
                                                             PFin.DataObsolescenza,
                                                             PFin.TipoLiquidazioneProvv, PFin.Cig, PFin.Cup,
                                                             PFin.MeseDaSost1Pag, PFin.GgDaSost1Pag, PFin.MeseSost1Pag, PFin.GgSost1Pag,
                                                             PFin.MeseDaSost2Pag, PFin.GgDaSost2Pag, PFin.MeseSost2Pag, PFin.GgSost2Pag,
                                                             PFin.MeseDaSost3Pag, PFin.GgDaSost3Pag, PFin.MeseSost3Pag, PFin.GgSost3Pag,
                                                             PFin.ContoContropartita, PFin.SoggCONAI,
                                                             PFin.FattSingolaXClieSped, PFin.PaPr,
                                                             PFin.CodDestFatEl, PFin.PecDestFatEl, PFin.ContrattoFornitura,
                                                             PFin.BicSwift, PFin.DataContratto, PFin.CodiceAmm, PFin.CodRitenuta, PFin.CentroDiCosto, PFin.CadenzaLiquid, PFin.EntitaLiquid,
                                                             PFin.VCostoStd, PFin.RegimeFiscale, PFin.NumeroREA, PFin.UfficioREA, PFin.SocioUnico, PFin.Liquidazione, PFin.CapitaleSociale, PFin.TipoSocieta,
                                                             PFin.CausaleAcqDef, PFin.CausaleVenDef, PFin.Dogana, PFin.ModRilevRitenuta,
                                                             PFin.CodElemSost,
                                                             PFin.MagaImpegno, PFin.CodCassa,
                                                             PFin.CodEnasarco,
                                                             PFin.TipoRigaDefAcq, PFin.ProdottoDefAcq,
                                                             PFin.NonConsiderareScontoIncondizionato,
                                                             ContoRiep, ContoRiepA1, ContoRiepA2, PFin.DettagliRitiro,
                                                             PFin.AspettoBeni1, PFin.AspettoBeni2, PFin.Priorita, PFin.NotaBlkAuto, True) > 0 Then Throw New Exception("Er_InserisciParametroFinanziario_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                    End If
                End If

                ' The fiscal representative is copied under the CopiaParamFin flag only, whether
                ' the financial record was copied or rebuilt. Chiave > 0 marks that the source has
                ' one.
                Dim Fisc As RappresentanteFiscale = Elemento.RappresentanteFiscale
                If Fisc.Chiave > 0 Then
                    If Not InserisciRappresentanteFiscale(DBdata, DBdataTran, Tipo, CodiceNew, Fisc.Denominazione, Fisc.Nazione, Fisc.PartitaIva, Fisc.CodiceFiscale, Fisc.Persona, Fisc.Nome, Fisc.Cognome, Fisc.Titolo, Fisc.CodEori) > 0 Then Throw New Exception("er_InserisciRappresentanteFiscale_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                End If
            End If

            If CopiaContatti Then
                ' Contacts are inserted one by one. The first failure throws, and earlier rows
                ' stay in DBdataTran; undoing them is up to whoever owns the transaction.
                For Each Item_Contatto As AnagraficaContatti In Elemento.Contatti
                    With Item_Contatto
                        If Not InserisciContatto(DBdata, DBdataTran, CodiceNew, .Descrizione, .Sesso, .DataNascita, .LocNascita, .ProvNascita, .NazNascita,
                                                 .Telefono, .Cellulare, .Fax, .EMail, .Ruolo, .Ufficio,
                                                 .Predefinito,
                                                 .Immagine, .DimensioniMassimeMail, .DocumentiAssegnati) > 0 Then Throw New Exception("Er_InserisciContatto_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                    End With
                Next Item_Contatto
            End If

            If CopiaIndirizzi Then
                ' Addresses come from the snapshot read at the start, which was loaded with every
                ' address. The first failed insert aborts the whole copy.
                For Each Item_Indirizzo As AnagraficaIndirizzo In Elemento.Indirizzi
                    With Item_Indirizzo
                        If Not InserisciIndirizzo(DBdata, DBdataTran, CodiceNew, .Descrizione, .Via, .Civico, .Localita, .Provincia, .CAP, .Nazione, .Telefono, .Fax, .Cellulare, .SitoWeb, .Predefinito, .EMail, .Nota, .CodAS400, .CodiceNegozio, .CodiceGLN,
                                                  .PersonaRiferimento, .PrenotazioneSpedizione, .DettagliRitiro) > 0 Then Throw New Exception("Er_InserisciIndirizzo_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                    End With
                Next Item_Indirizzo
            End If

            If CopiaInvioDoc Then
                ' A non-blank CodiceElemento on the returned rules means the source has sending
                ' rules; without them nothing is inserted.
                Dim RegoleInvioDoc As RegoleInvioDoc = RecuperaRegoleInvioDoc(DBdata, DBdataTran, Elemento.Codice)
                If RegoleInvioDoc.CodiceElemento <> "" Then
                    If Not InserisciRegoleInvioDoc(DBdata, DBdataTran, Login.Azienda, CodiceNew, RegoleInvioDoc.InoltroIntestatario, RegoleInvioDoc.InoltroClienteFatturazione, RegoleInvioDoc.InoltroCapozona, RegoleInvioDoc.InoltroAgente, RegoleInvioDoc.InoltroAssociazione, RegoleInvioDoc.InoltroConsorzio, RegoleInvioDoc.InoltroNegozio, RegoleInvioDoc.InoltroDefaultLivelliInf) Then Throw New Exception("er_InserisciRegoleInvioDoc_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                End If

                ' Import rules are looked up and written for the current company (Login.Azienda),
                ' separately from the sending rules, and are skipped when the source has none.
                Dim RegoleImportazioneDoc As RegoleImportazioneDoc = RecuperaRegoleImportazioneDoc(DBdata, DBdataTran, Login.Azienda, Elemento.Codice)
                If RegoleImportazioneDoc.CodiceElemento <> "" Then
                    If Not InserisciRegoleImportazioneDoc(DBdata, DBdataTran, Login.Azienda, CodiceNew, RegoleImportazioneDoc.ImportaDocumenti, RegoleImportazioneDoc.DocumentiEsclusiImportazioni) Then Throw New Exception("er_InserisciRegoleImportazioneDoc_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                End If
            End If

            If CopiaFlussi Then
                Dim Flussi As ParametriFlussi = PrelevaAnagraficaParametriFlussi(DBdata, DBdataTran, Elemento.Codice)
                ' Codice > 0 means the source has flow parameters.
                If Flussi.Codice > 0 Then
                    If Not InserisciParametroFlussi(DBdata, DBdataTran, CodiceNew,
                                                       Flussi.CodEdi, Flussi.CodNad, Flussi.Cooccl, Flussi.Coocclas, Flussi.DDTVen, Flussi.FtVen, Flussi.Nccl, Flussi.TipoFlusso, Flussi.UtilizzaFattElettronica, Flussi.DDTTra) > 0 Then Throw New Exception("er_InserisciParametroFlussi_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                End If
            End If

            If CopiaNote Then
                ' Every note of the source is fetched. Each insert below copies the stored
                ' CODICECOMMENTO as it is, so copied notes at first still point at the source's
                ' comment keys.
                Dim ElencoNote As ArrayList = RecuperaNote(DBdata, DBdataTran, Elemento.Codice, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Nothing)

                ' Maps each old head-note key to its new key. A head note is one whose own key
                ' equals its CODICECOMMENTO.
                Dim CodificaNote As New Hashtable
                For Each Nota As FunzioniCommenti.Nota In ElencoNote
                    Dim NewChiave As Integer = InserisciNota_Singola(DBdata, DBdataTran, CodiceNew, Nota.pa, CStr(Nota.CampiCodice("TIPIDOCUMENTO")), CStr(Nota.CampiCodice("ARGOMENTONOTA")), CInt(Nota.CampiCodice("DATASCADENZA")), CStr(Nota.CampiCodice("LINGUA")), CInt(Nota.CampiCodice("CODICECOMMENTO")), CType(CInt(Nota.CampiCodice("TIPONOTA")), FunzioniCommenti.TipoNota))
                    ' A key of zero or less is treated as a failed insert.
                    If NewChiave <= 0 Then Throw New Exception("Er_InserisciNota_CodOri_" & CodiceOri & "_CodNew_" & CodiceNew)
                    ' For example, source notes 10 and 11 both carry CODICECOMMENTO 10 and are
                    ' inserted as 50 and 51. Only note 10 is a head, so the map gets 10 → 50.
                    If Nota.Chiave = Nota.CampiCodice("CODICECOMMENTO") Then
                        CodificaNote.Add(Nota.Chiave, NewChiave)
                    End If
                Next

                ' Relinking runs only after every note exists, because a new head key is known
                ' only once its note is inserted. In the example, SetFlag on an_enti_note gets key
                ' 50, column CODICECOMMENTO and the condition CODICECOMMENTO=10.
                For Each ItemNote As DictionaryEntry In CodificaNote
                    Dim Campi As New Collections.Specialized.StringCollection()
                    Campi.Add("CODICECOMMENTO=" & ItemNote.Key)
                    If Not Utility.SetFlag(DBdata, DBdataTran, "an_enti_note", ItemNote.Value, "CODICECOMMENTO", Campi) Then Throw New Exception("er_SetFlag_CODICECOMMENTO_note_" & CodiceOri & "_CodNew_" & CodiceNew)
                Next
            End If

            If CopiaDatiHr Then
                ' A blank Elemento on the returned HR data means the source has none, and nothing
                ' is copied.
                Dim DatiHr As DatiHr = PrelevaAnagraficaDatiHR(DBdata, DBdataTran, Elemento.Codice)
                If Trim(DatiHr.Elemento) <> "" Then
                    If Not InserisciDatiHR(DBdata, DBdataTran, CodiceNew, DatiHr.Cittadinanza, DatiHr.Patente, DatiHr.Automunito, DatiHr.Lingue, DatiHr.TitoloStudio, DatiHr.StudiEffettuati, DatiHr.EsperienzeLavorative, DatiHr.CapacitaRelazionali, DatiHr.CapacitaOrganizzative, DatiHr.CapacitaLavorative, DatiHr.Hobby, DatiHr.ValPer, DatiHr.ValTec, DatiHr.ValCom, DatiHr.Opinioni) Then Throw New Exception("er_CopiaDatiHr")
                End If
            End If

            ' True is returned only when every requested section was copied; committing is left to
            ' the caller.
            Return True
        Catch ex As Exception
            ' The exception is logged and not raised again, so the Boolean is the caller's only
            ' sign of failure, and partial rows are still in the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This opens its own connection and transaction and commits them. The inner overload logs and
    ''' raises its own errors again, so the rollback below is reached by those and by open, begin or
    ''' commit failures.
    ''' </summary>
    Public Sub CalcolaContiRiepilogoElemento(ByVal Nazione As Integer, ByVal Tipo As String,
                                             ByRef ContoRiep As String,
                                             ByRef ContoRiepA1 As String, ByRef ContoRiepA2 As String, ByRef ContoRiepA3 As String)
        ' The transaction starts as Nothing so the Catch can tell whether BeginTransaction was
        ' reached before rolling back.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' This call fills the ByRef outputs directly, so values set before a failure still
            ' reach the caller even when the transaction is rolled back.
            CalcolaContiRiepilogoElemento(DBdata, DBdataTran, Nazione, Tipo, ContoRiep, ContoRiepA1, ContoRiepA2, ContoRiepA3)

            DBdataTran.Commit()
            ' After a successful commit the connection is closed here, and the Finally below then
            ' finds it closed and skips it.
            DBdata.Close()
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection after a failure at any step, including when Open succeeded but
            ' BeginTransaction did not.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Sub

    Public Sub CalcolaContiRiepilogoElemento(ByRef DBdata As Odbc.OdbcConnection, ByVal Nazione As Integer, ByVal Tipo As String,
                                             ByRef ContoRiep As String,
                                             ByRef ContoRiepA1 As String, ByRef ContoRiepA2 As String, ByRef ContoRiepA3 As String)
        Try
            ' No transaction is used on this connection. Errors are logged by the inner overload
            ' and again here, then swallowed, so the caller cannot tell failure from empty
            ' configuration, and the outputs keep any partial values.
            CalcolaContiRiepilogoElemento(DBdata, Nothing, Nazione, Tipo, ContoRiep, ContoRiepA1, ContoRiepA2, ContoRiepA3)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' This works out the default summary accounts for a country and element type. Every error is
    ''' logged and raised again, so the caller can tell a failure from an empty configuration. The
    ''' ByRef outputs keep whatever was set before the failure.
    ''' </summary>
    Public Sub CalcolaContiRiepilogoElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Nazione As Integer, ByVal Tipo As String,
                                             ByRef ContoRiep As String,
                                             ByRef ContoRiepA1 As String, ByRef ContoRiepA2 As String, ByRef ContoRiepA3 As String)

        Try
            ' Both helper objects are built from the current Login, so configuration reads use the
            ' same session.
            Dim PegasoWeb As New FunzioniPegasoWeb(Login)

            'BeginCode Soggetto Riepilogo
            Dim FunzAnagra As New FunzioniAnagrafiche(Login)
            Dim DatiNazione As New FunzioniAnagrafiche.Nazione

            ' An Integer converted to Boolean is False only for 0, so Nazione 0 skips the subject
            ' summary account and ContoRiep keeps the value it came in with.
            If Nazione Then
                ' Trim turns Nothing into "", so a Nothing or unknown Tipo matches no case and the
                ' outputs stay as passed.
                Select Case Trim(Tipo)
                    Case "CLIENTE"
                        ' A home-country element gets the local key, and no country lookup is
                        ' done.
                        If Nazione = Login.NazioneAzienda Then
                            ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPCLIELOC")
                        Else
                            ' A foreign country is looked up first, and a Codice of zero or less
                            ' means it is unknown, which throws.
                            DatiNazione = FunzAnagra.RecuperaNazione(DBdata, DBdataTran, Nazione)
                            If DatiNazione.Codice <= 0 Then
                                Throw New Exception("er_RecuperaNazione_" & Nazione)
                            Else
                                ' EU countries use the EU key and fall back to the non-EU key when
                                ' that is blank. So an EU client with CRIEPCLIECEE empty gets
                                ' CRIEPCLIEEST.
                                If DatiNazione.UE Then
                                    ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPCLIECEE")
                                    If Trim(ContoRiep) = "" Then ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPCLIEEST")
                                Else
                                    ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPCLIEEST")
                                End If
                            End If
                        End If
                    Case "FORNITORE"
                        If Nazione = Login.NazioneAzienda Then
                            ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPFORNLOC")
                        Else
                            ' Suppliers follow the same country rules as clients, using the FORN
                            ' keys.
                            DatiNazione = FunzAnagra.RecuperaNazione(DBdata, DBdataTran, Nazione)
                            If DatiNazione.Codice <= 0 Then
                                Throw New Exception("er_RecuperaNazione_" & Nazione)
                            Else
                                If DatiNazione.UE Then
                                    ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPFORNCEE")
                                    If Trim(ContoRiep) = "" Then ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPFORNEST")
                                Else
                                    ContoRiep = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CRIEPFORNEST")
                                End If
                            End If
                        End If
                End Select
            End If
            'EndCode Soggetto Riepilogo

            Select Case Trim(Tipo)
                ' The A1 to A3 accounts depend only on Tipo and are set even when Nazione is 0.
                Case "CLIENTE"
                    ContoRiepA1 = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CONTORIEPA1CLIE")
                    ContoRiepA2 = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CONTORIEPA2CLIE")
                    ContoRiepA3 = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CONTORIEPA3CLIE")
                Case "FORNITORE"
                    ContoRiepA1 = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CONTORIEPA1FORN")
                    ContoRiepA2 = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CONTORIEPA2FORN")
                    ContoRiepA3 = PegasoWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "CONTORIEPA3FORN")
            End Select

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Logging and then raising again lets callers such as
            ' InserisciParametroFinanziario_CliFor and CopiaElemento abort on a failure here.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' There is no Try here, so any error, including a bad configuration value, goes up to the
    ''' caller's handler. The return value is the key of the new financial-parameter row.
    ''' </summary>
    Private Function InserisciParametroFinanziario_CliFor(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                          ByVal TipoElemento As String, ByVal Elemento As String,
                                                          ByVal Nazione As Integer) As Integer
        If Not Login.validLicense Then Throw New Exception("er_validLicence")

        ' Element-management parameters; only CODSTDCODELE is read from them.
        Dim ParametriConfiguraConta As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneElementi", "", True)

        ' Nothing means failure. A non-blank prefix gets the element code appended. A blank prefix
        ' becomes the element code alone only when CODSTDCODELE is present, non-empty and parses
        ' as True, and otherwise stays blank. Boolean.Parse throws on any text other than true or
        ' false.
        Dim ContoStandard As String = RecuperaContoStandardDefault(DBdata, DBdataTran, TipoElemento, Nazione)
        If ContoStandard Is Nothing Then Throw New Exception("er_RecuperaContoStandardDefault_" & TipoElemento & "_" & Nazione)
        If ContoStandard.Trim <> "" Then
            ContoStandard &= Elemento
        ElseIf ParametriConfiguraConta.ContainsKey("CODSTDCODELE") AndAlso ParametriConfiguraConta("CODSTDCODELE") <> "" AndAlso Boolean.Parse(ParametriConfiguraConta("CODSTDCODELE")) Then
            ContoStandard = Elemento
        End If

        Dim ContoRiep As String = ""
        Dim ContoRiepA1 As String = ""
        Dim ContoRiepA2 As String = ""
        Dim ContoRiepA3 As String = ""
        ' Fills all four summary accounts from configuration. Values it cannot resolve stay "".
        CalcolaContiRiepilogoElemento(DBdata, DBdataTran, Nazione, TipoElemento, ContoRiep, ContoRiepA1, ContoRiepA2, ContoRiepA3)

        ' One no-block instance with manual origin is passed in all fourteen block slots.
        Dim BloccoNothing As New BloccoMovimento(TipoBloccoMov.NoBlock, OrigineBlocco.Manuale)
        ' Apart from the standard account and the four summary accounts, every field gets an
        ' empty, zero or "none" default. ContoRiep goes in the slot the copy path fills with
        ' AliasRagioneSocialeContabilita.
        Dim Chiave As Integer = InserisciParametroFinanziario(DBdata, DBdataTran, TipoElemento, Elemento,
                                                              "", FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "", "", -1, "", "", "", "", "", "", "", 0.0, False, 0.0, False, 0.0, False, ContoRiep, "", ContoStandard, False,
                                                              BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing, BloccoNothing,
                                                              0.0, 0.0, "", "", "", "", FattCentralizzata.NonCentralizzata, "", 0.0, "", 0, TipoLiquidazioniProvv.Pagato, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, False, PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "", CadenzaLiquidProvv.Nessuno, EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0.0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "", TipoRigaCicloAttivo.Nessuno, "", False, ContoRiepA1, ContoRiepA2, ContoRiepA3, "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", True)
        ' A key of zero or less is turned into an exception so callers abort.
        If Chiave <= 0 Then Throw New Exception("er_InserisciParametroFinanziario_" & Elemento)

        Return Chiave
    End Function

    ''' <summary>
    ''' Runs the transactional cancel in its own connection and transaction, and returns True only
    ''' after a commit.
    ''' </summary>
    Public Function AnnullaElemento(ByVal Codice As String, ByVal Tipo As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False result from the inner call is turned into an exception, so the rollback
            ' below runs and nothing is committed.
            If Not AnnullaElemento(DBdata, DBdataTran, Codice, Tipo) Then Throw New Exception("er_AnnullaElemento_" & Codice)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only if BeginTransaction was reached. The error is logged and reported
            ' as False, and the Finally closes the connection.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
End Class
