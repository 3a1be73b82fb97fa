' Produces the PDF of return labels for a customer complaint and records how many labels were
' printed. Three overloads of StampaEtichettaReso build on one another. The one taking only login
' data opens its own connections and a transaction, then commits or rolls back depending on the
' result. The one taking caller connections opens only an extra read connection. The full overload
' does the work: it reads the complaint data, creates any missing lot header or label record
' inside the caller's transaction, and renders EtichReclamo.rdlc. The second and third overloads
' log any exception and return an empty string instead of throwing.
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniAnagrafiche.Contatto
Imports PWKernel.FunzioniAnagrafiche.Indirizzo
Imports PWKernel.FunzioniCommesse
Imports PWKernel.FunzioniCommesse.Commessa
Imports PWKernel.FunzioniCommesse.Commessa.CommessaDocumento
Imports PWKernel.FunzioniCommesse.Fase
Imports PWKernel.FunzioniCosti
Imports PWKernel.FunzioniCosti.CentroCosto
Imports PWKernel.FunzioniCosti.CentroCosto.AnagraficaCentroCosto
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniElementi.AnagraficaIndirizzo
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniEtichette.Etichetta
Imports PWKernel.FunzioniInsiemi
Imports PWKernel.FunzioniInsiemi.Insieme
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniMagazzino.Magazzino
Imports PWKernel.FunzioniMessaggiConfigurazione
Imports PWKernel.FunzioniOrdiniAcquisto
Imports PWKernel.FunzioniOrdiniAcquisto.OrdineAcquisto
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniOrdiniVendita.OrdineVendita
Imports PWKernel.FunzioniOrdiniVendita.OrdineVendita.TestataOrdineVendita
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniProdotti.Prodotto
Imports PWKernel.FunzioniProduzione
Imports PWKernel.FunzioniProduzione.RigaDistinta
Imports PWKernel.FunzioniStampe
Imports PWKernel.FunzioniStampe.DatiHTMLDiponibili
Imports PWKernel.FunzioniStampe.ElementoSezione
Imports PWKernel.FunzioniStampe.FormatoFoglio
Imports PWKernel.FunzioniStampe.FormatoSezione
Imports PWKernel.FunzioniStampe.SezioneSubReport
Imports PWKernel.FunzioniStampe.TipoFormato
Imports PWKernel.FunzioniStampe.TipoTestoSezione
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.IO
Imports PWKernel
Imports System.Data.Odbc

Public Module Stampe

#Region "Stampe"

    ''' <summary>
    ''' Opens a separate read connection on the company database for the duration of the call and
    ''' disposes it at the end of the Using block. The caller keeps ownership of DBData and
    ''' DBDataTran, so nothing is committed or rolled back here. An error while opening the
    ''' connection is not caught and reaches the caller.
    ''' </summary>
    Public Function StampaEtichettaReso(ByVal DBSys As Data.Odbc.OdbcConnection, ByVal DBData As Data.Odbc.OdbcConnection, ByVal DBDataTran As Data.Odbc.OdbcTransaction, ByVal Login As StrutturaLogin, Utility As TelnoVan.TelnoVan, ByVal ChiaveReclamo As Integer, ByVal Etichette As List(Of Tuple(Of Integer, Decimal))) As String
        Using DbDataRead As New Odbc.OdbcConnection(Login.DBAziendaString)
            DbDataRead.Open()
            Return StampaEtichettaReso(DBSys, DbDataRead, DBData, DBDataTran, Login, Utility, ChiaveReclamo, Etichette)
        End Using

    End Function

    ''' <summary>
    ''' Self-contained entry point: opens three connections, begins a transaction on DBDati,
    ''' delegates to the full overload, and decides commit or rollback from its result.
    ''' </summary>
    Public Function StampaEtichettaReso(ByVal Login As StrutturaLogin, Utility As TelnoVan.TelnoVan, ByVal ChiaveReclamo As Integer, ByVal Etichette As List(Of Tuple(Of Integer, Decimal))) As String
        Dim DBSystem As New Data.Odbc.OdbcConnection
        Dim DBDati As New Data.Odbc.OdbcConnection
        Dim DBLeggiDati As New Data.Odbc.OdbcConnection
        Dim DBTranDati As Data.Odbc.OdbcTransaction = Nothing

        Try
            ' Created before anything else so that the full overload receives a ready instance and
            ' the Catch block can log through it.
            If Utility Is Nothing Then
                Utility = New TelnoVan.TelnoVan(Login)
            End If

            DBSystem.ConnectionString = Login.DBAziendaString
            DBSystem.Open()
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBLeggiDati.ConnectionString = Login.DBString
            DBLeggiDati.Open()


            ' Only DBDati carries the transaction, and every insert and update made by the full
            ' overload goes through it.
            DBTranDati = DBDati.BeginTransaction

            Dim pdf As String = StampaEtichettaReso(DBLeggiDati, DBSystem, DBDati, DBTranDati, Login, Utility, ChiaveReclamo, Etichette)

            ' The full overload catches its own errors and returns an empty string. An empty
            ' result is therefore the only failure signal here, and it discards every lot and
            ' label write made during the call.
            If String.IsNullOrEmpty(pdf) Then
                DBTranDati.Rollback()
                Return String.Empty
            End If

            DBTranDati.Commit()

            DBDati.Close()
            DBLeggiDati.Close()
            DBSystem.Close()

            Return pdf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction exists only if BeginTransaction was reached, so an exception while
            ' opening a connection skips the rollback.
            If Not DBTranDati Is Nothing Then
                DBTranDati.Rollback()
            End If
            Return String.Empty
        Finally
            ' State 0 is ConnectionState.Closed. Connections already closed in the Try, or that
            ' never opened, are skipped.
            If (DBDati.State <> 0) Then
                DBDati.Close()
            End If
            If (DBLeggiDati.State <> 0) Then
                DBLeggiDati.Close()
            End If
            If (DBSystem.State <> 0) Then
                DBSystem.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Full overload that does the work. Reads go through DBDataRead, which does not share the
    ''' transaction. Writes, and any read that must see them, use DBData with DBDataTran. It never
    ''' commits or rolls back, leaving that to the caller.
    ''' </summary>
    Public Function StampaEtichettaReso(ByVal DBSys As Data.Odbc.OdbcConnection, ByVal DBDataRead As Data.Odbc.OdbcConnection, ByVal DBData As Data.Odbc.OdbcConnection, ByVal DBDataTran As Data.Odbc.OdbcTransaction, ByVal Login As StrutturaLogin, Utility As TelnoVan.TelnoVan, ByVal ChiaveReclamo As Integer, ByVal Etichette As List(Of Tuple(Of Integer, Decimal))) As String
        Try
            If Utility Is Nothing Then
                Utility = New TelnoVan.TelnoVan(Login)
            End If

            Dim FE As New PWKernel.FunzioniEtichette(Login)
            Dim FC As New PWKernel.FunzioniControlloQualita(Login)
            Dim FOV As New PWKernel.FunzioniOrdiniVendita(Login)
            Dim FM As New PWKernel.FunzioniMagazzino(Login)
            Dim FR As New PWKernel.FunzioniReclami(Login, Nothing)
            Dim FE_ As New PWKernel.FunzioniElementi(Login)
            Dim FP As New PWKernel.FunzioniProdotti(Login)
            Dim FA As New PWKernel.FunzioniAnagrafiche(Login)

            Dim Formati As New Generic.Dictionary(Of String, PWKernel.FunzioniStampe.FormatoFoglio)
            Dim Lotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim TipoEtichetta As New FormatoFoglio
            Dim IndirizzoArr As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
            Dim Riga As Integer = 0
            Dim IndirizzoPartenza As String = ""
            Dim IndirizzoArrivo As String = ""
            Dim CodiceReferenzaProdotto As String = ""
            Dim DescrizioneReferenzaProdotto As String = ""

            ' Each lookup below is checked through its key or code field. An empty result throws a
            ' coded message, which the Catch at the end logs before returning an empty string.
            Dim Reclamo As PWKernel.FunzioniReclami.Reclamo = FR.RecuperaReclamo(DBDataRead, ChiaveReclamo)

            If Reclamo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaReclamo_" & ChiaveReclamo)
            End If

            ' Each tuple is one print request: Item1 is the number of copies and Item2 the
            ' quantity shown on each of them. With no requests, one label carrying the whole
            ' complaint quantity is printed.
            If Etichette Is Nothing Then
                Etichette = New List(Of Tuple(Of Integer, Decimal))
            End If

            If Etichette.Count = 0 Then
                Etichette.Add(New Tuple(Of Integer, Decimal)(1, Reclamo.QuantitaReclamo))
            End If

            Dim ClienteReclamo As AnagraficaElementi = FE_.PrelevaAnagraficaElementi(DBDataRead, Reclamo.Elemento, ModalitaRecuperoindirizzi.indirizzo_nessuno, False, False, False, False, False)
            If Trim(ClienteReclamo.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Reclamo.Elemento)
            End If

            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FP.PrelevaProdotto(DBDataRead, Reclamo.CodiceProdotto, False, False)
            If Trim(Prodotto.Codice) = "" Then
                Throw New Exception("er_PrelevaProdotto_" & Reclamo.CodiceProdotto)
            End If

            ' The return order header is found through the complaint's KOrdineColl. It is needed
            ' later only for its alternative address.
            Dim TestataReso As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FOV.RecuperaTestataOrdineVendita(DBDataRead, Reclamo.KOrdineColl)
            If TestataReso.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineVendita_" & Reclamo.KOrdineColl)
            End If

            'reperisco la referenza
            Dim RefProdotti As ArrayList = FP.CalcolaReferenza(DBDataRead, Nothing, Prodotto.Codice, ClienteReclamo, PWKernel.FunzioniProdotti.TipoReferenza.FATTURAZIONE_VENDITA, Date.Now.ToString("yyyyMMdd"))
            If RefProdotti Is Nothing Then
                Throw New Exception("er_CalcolaReferenza_" & Prodotto.Codice & "_" & ClienteReclamo.Codice)
            End If

            If RefProdotti.Count > 0 Then
                CodiceReferenzaProdotto = RefProdotti.Item(0).CodiceReferenzaProdotto
                DescrizioneReferenzaProdotto = RefProdotti.Item(0).DescrizioneReferenzaProdotto
            End If

            'Reperisco l'indirizzo di arrivo
            If (Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim() <> "") Then
                Dim Deposito As Magazzino = FM.RecuperaInformazioniMazzino(DBDataRead, Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE"))
                If Trim(Deposito.Codice) = "" Then
                    Throw New Exception("er_RecuperaInformazioniMazzino_" & Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE"))
                End If
                Dim IndirizziDeposito As ArrayList = FM.PrelevaAnagraficaIndirizzi(DBDataRead, Deposito.Codice)
                If IndirizziDeposito.Count > 0 Then
                    Dim DefDeposito As PWKernel.FunzioniMagazzino.AnagraficaIndirizzo = IndirizziDeposito.Item(0)
                    Dim NazioneMag As New PWKernel.FunzioniAnagrafiche.Nazione
                    If DefDeposito.Nazione > 0 Then
                        NazioneMag = FA.RecuperaNazione(DBDataRead, DefDeposito.Nazione)
                        If NazioneMag.Codice <= 0 Then
                            Throw New Exception("er_RecuperaNazione_" & DefDeposito.Nazione)
                        End If
                    End If
                    ' Builds two lines. For example, Via Roma, civic 5, Milano, 20100, MI and a
                    ' nation lead to "Via Roma 5", then "Milano 20100 (MI) " followed by the
                    ' nation description. Province and nation are dropped when blank or not found.
                    IndirizzoArrivo = (DefDeposito.Via & " ")
                    IndirizzoArrivo &= If(Trim(DefDeposito.Civico) <> "", DefDeposito.Civico, "")
                    IndirizzoArrivo &= (System.Environment.NewLine & DefDeposito.Localita & " " & DefDeposito.CAP & If(Trim(DefDeposito.Provincia) <> "", " (" & DefDeposito.Provincia & ")", "") & If(NazioneMag.Codice > 0, " " & NazioneMag.Descrizione, ""))
                End If
            Else
                Throw New Exception("er_MAGAZZINOPRINCIPALE")
            End If

            'reperisco l'indirizzo di partenza
            If Trim(TestataReso.IndirizzoAlternativo) <> "" AndAlso Integer.Parse(TestataReso.IndirizzoAlternativo) > 0 Then
                IndirizzoArr = FE_.PrelevaAnagraficaIndirizzo(DBDataRead, TestataReso.IndirizzoAlternativo)
                If IndirizzoArr.Codice <= 0 Then
                    Throw New Exception("er_IndirizzoAlternativo")
                End If
            End If

            ' Without a valid alternative address, the customer's first address is used. If that
            ' is also unavailable, IndirizzoPartenza stays empty and the label is still printed.
            If IndirizzoArr.Codice <= 0 Then
                If ClienteReclamo.Indirizzi.Count > 0 Then
                    IndirizzoArr = ClienteReclamo.Indirizzi.Item(0)
                End If
            End If

            If IndirizzoArr.Codice > 0 Then
                Dim NazioneCli As New PWKernel.FunzioniAnagrafiche.Nazione
                If IndirizzoArr.Nazione > 0 Then
                    NazioneCli = FA.RecuperaNazione(DBDataRead, IndirizzoArr.Nazione)
                    If NazioneCli.Codice <= 0 Then
                        Throw New Exception("er_RecuperaNazione_" & IndirizzoArr.Nazione)
                    End If
                End If
                ' Same layout as the arrival address, except that a space is also appended after
                ' the civic number.
                IndirizzoPartenza = (IndirizzoArr.Via & " ")
                IndirizzoPartenza &= If(Trim(IndirizzoArr.Civico) <> "", IndirizzoArr.Civico & " ", "")
                IndirizzoPartenza &= (System.Environment.NewLine & IndirizzoArr.Localita & " " & IndirizzoArr.CAP & If(Trim(IndirizzoArr.Provincia) <> "", " (" & IndirizzoArr.Provincia & ")", "") & If(NazioneCli.Codice > 0, " " & NazioneCli.Descrizione, ""))
            End If

            'Reperisco il lotto esterno originale
            If Trim(Reclamo.NumeroLotto) <> "" Then
                Lotto = FC.RecuperaTestataLottoDaLottoInterno(DBDataRead, Reclamo.NumeroLotto, Prodotto.Codice)
            End If

            If Lotto.Chiave <= 0 Then
                If FP.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataRead, Prodotto.Codice).Tracciabilita Then
                    Lotto = FC.RecuperaTestataLottoDaLottoEsterno(DBDataRead, Prodotto.Codice, FunzioniControlloQualita.TipoLotto.Acquisto, "", "")
                    If Lotto.Chiave <= 0 Then
                        Dim KLotto As Integer = FC.InserisciTestataLotto(DBData, DBDataTran, FunzioniControlloQualita.TipoLotto.Acquisto, "", "", Prodotto.Codice, "", Date.Now.ToString("yyyyMMdd"), 0, 0, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ordine_di_acquisto, 0, 0, "")
                        If KLotto <= 0 Then
                            Throw New Exception("er_InserisciTestataLotto_X_" & Prodotto.Codice)
                        Else
                            ' Re-read through DBData and the transaction, because the new row is
                            ' not yet committed and DBDataRead cannot see it.
                            Lotto = FC.RecuperaTestataLotto(DBData, DBDataTran, KLotto)
                            If Lotto.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataLotto_X_" & Prodotto.Codice)
                            End If
                        End If
                    End If
                End If
            End If

            Dim KEtichetta As Integer = 0

            'reperisco progressivo etichetta e chiave ultima etichetta
            Dim DatiEtichetta As ArrayList = FE.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(DBData, DBDataTran, Lotto.Chiave, Prodotto.Codice)
            If DatiEtichetta Is Nothing Then
                Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif_" & Lotto.Chiave & "_" & Prodotto.Codice)
            Else
                For Each Etichetta As FunzioniEtichette.Etichetta In DatiEtichetta
                    KEtichetta = Etichetta.Chiave
                    Riga = Etichetta.Progressivo
                    Exit For
                Next
            End If

            ' With no existing label, one is created for the full complaint quantity. Riga then
            ' stays 0, so numbering starts at 1.
            If KEtichetta <= 0 Then
                KEtichetta = FE.InserisciEtichetta(DBData, DBDataTran, FunzioniEtichette.TipoEtichetta.PRODOTTO, Prodotto.Codice, Lotto.Chiave, Prodotto.UnitaMisura, Reclamo.QuantitaReclamo, FunzioniEtichette.TipoRiferimento.nessuno, 0, 0, "", "", 0)
                If KEtichetta <= 0 Then
                    Throw New Exception("er_inserisciEtichetta_PRODOTTO_" & Prodotto.Codice & "_" & Lotto.Chiave)
                End If
            End If

            Dim NumeroEtichette As Integer = 0
            Dim TabellaInfoEtichette As New EtichReclamo.InfoEtichetteDataTable

            ' Worked example: with a last progressive of 4 and requests [(2, 5), (1, 3)], three
            ' rows are added: row 5 with quantity 5, row 6 with quantity 5, and row 7 with
            ' quantity 3. NumeroEtichette becomes 3.
            For Each Stampa As Tuple(Of Integer, Decimal) In Etichette
                NumeroEtichette += Stampa.Item1
                For Copia As Integer = 1 To Stampa.Item1
                    Riga += 1

                    TabellaInfoEtichette.AddInfoEtichetteRow(
                        Stampa.Item2,
                        "",
                        Riga
                    )
                Next
            Next

            ' These keys and the InfoEtichette table are the values the report layout receives.
            ' Both addresses are uppercased before being passed.
            Dim HT As New Hashtable
            HT.Add("CHIAVERECLAMO", Reclamo.Chiave)
            HT.Add("ETICHETTE", TabellaInfoEtichette)
            HT.Add("CODICEPRODOTTO", Prodotto.Codice)
            HT.Add("DESCRIZIONEPRODOTTO", Prodotto.Descrizione)
            HT.Add("NUMERORECLAMO", Reclamo.NumeroReclamo)
            HT.Add("NUMEROLOTTO", Trim(Lotto.LottoInterno))
            HT.Add("UM", Prodotto.UnitaMisura)
            HT.Add("RAGIONECLIENTE", ClienteReclamo.RagioneSociale)

            HT.Add("INDIRIZZOPARTENZA", IndirizzoPartenza.ToUpper)
            HT.Add("INDIRIZZOARRIVO", IndirizzoArrivo.ToUpper)

            HT.Add("CODICEREFERENZA", CodiceReferenzaProdotto)
            HT.Add("DESCRIZIONEREFERENZA", DescrizioneReferenzaProdotto)

            HT.Add("NOTAMAGAZZINO", Reclamo.NotaMagazzino)

            ' Report functions and parameters are read from DBSys under the GestioneReclami area
            ' and handed to the PWReport instance.
            Dim FunctionsHT As Generic.Dictionary(Of String, String) = Utility.GetFunctions(DBSys, "GestioneReclami", "", True, False)
            Dim ParametriHT As Generic.Dictionary(Of String, String) = Utility.GetParameters(DBSys, "GestioneReclami", "", True)

            Dim oPWReport As New PWReport(Login, FunctionsHT, ParametriHT)
            ' The layout is rendered in the customer's language and nation. The name is "Reclamo_"
            ' plus the complaint number and a yyyyMMddHHmmss timestamp, passed through
            ' ValidateString with the file-name rule.
            Dim pdf As String = oPWReport.GeneraPDF(DBData, DBSys, PWReport.TipoStampa.EtichettaReclamo, "EtichReclamo.rdlc", ClienteReclamo.Lingua, ClienteReclamo.Nazione, Reclamo.Chiave, "Reclamo_" & Utility.ValidateString(Reclamo.NumeroReclamo & "_" & Date.Now.ToString("yyyyMMddHHmmss"), TelnoVan.TelnoVan.MatchType.NomeFileRegEx), False, HT, "", "")

            ' Records the printed count on the label chosen above, inside the transaction. A
            ' failure here throws, so the caller receives an empty string even though a PDF was
            ' produced.
            If Not FE.SettaEtichetteStampate(DBData, DBDataTran, KEtichetta, NumeroEtichette) Then
                Throw New Exception("er_SettaEtichetteStampate_" & KEtichetta)
            End If

            Return pdf

        Catch ex As Exception
            ' Every failure in this overload, coded or unexpected, ends here. The empty string
            ' tells the wrapping overload to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return String.Empty
        End Try


    End Function

#End Region

End Module
