' Creates the header row of a proforma invoice inside the caller's ODBC transaction, then copies
' end-of-document notes onto it. CreaTestataFatturaProforma loads the holder's master data and
' works out the billing customer. It then calls InserisciTestataFatturaProforma_Dati, which
' computes the next key as MAX(CHIAVE)+1 and gets the counter code from recuperaCodiceContatore.
' After the insert it checks the sales causale and its FATPRO document type, and copies notes from
' the holder, from the causale, and from at most one source document. Each step reports failure by
' throwing an error-code exception. The catch logs it and returns -1, "" or False, and commit or
' rollback is left to the caller. CreaTestataFatturaProforma_ArchiviaDoc registers a pdf archive
' record for an existing header.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniFattureProforma

#Region "GestioneFattureProforma"

    ''' <summary>
    ''' Crea la testatina di un documento di TipoDoc di vendita (FATPRO)
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="NumeroFattura">Campo obbligatorio</param>
    ''' <param name="DataFattura">Formato yyyyMMdd Campo obbligatorio</param>
    ''' <param name="CodiceIntestatario">Campo obbligatorio</param>
    ''' <param name="IndirizzoAlternativo">Puo essere vuoto se si deve utilizzare quello standard</param>
    ''' <param name="CausaleVendita">Campo obbligatorio</param>
    ''' <param name="ModalitaPagamento">Campo obbligatorio</param>
    ''' <param name="Valuta">Valuta di fatturazione</param>
    ''' <param name="Cambio">Cambio del documento</param>
    ''' <param name="AspettoEsterioreDeiBeni1"></param>
    ''' <param name="AspettoEsterioreDeiBeni2"></param>
    ''' <param name="ModalitaConsegna"></param>
    ''' <param name="ModalitaSpedizione"></param>
    ''' <param name="Vettore"></param>
    ''' <param name="Vettore2"></param>
    ''' <param name="ContattoRifFatturazione"></param>
    ''' <param name="ContattoRifSpedizione"></param>
    ''' <param name="EsenzioneIva"></param>
    ''' <param name="BancaAppoggio"></param>
    ''' <param name="OrigineMerce"></param>
    ''' <param name="ScontoPagamento"></param>
    ''' <param name="BancaCliente"></param>
    ''' <param name="TempiConsegna"></param>
    ''' <param name="KAllestimento">Chiave dell'allestimento che deve essere prelevato e archiviato automaticamente</param>
    ''' <param name="TrasfNoteFondoAll">la variabile serve per stabilire se le note in FONDO vanno riportate</param>
    ''' <param name="DataDecorrenzaPag">Data Immissione Listino</param>
    ''' <param name="KOrdineVendita"></param>
    ''' <param name="KOffertaVendita"></param>
    ''' <param name="TipoDDT"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns>Chiave della fattura e in caso di errore -1</returns>
    ''' <remarks>MANTENERE I CAMPI COMPATIBILI CON LA CREAZIONE DELLA FATTURA DA PEGASOLITE</remarks>
    Public Function CreaTestataFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Valuta As String,
                                              ByVal Cambio As Decimal, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String,
                                              ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal EsenzioneIva As Integer, ByVal BancaAppoggio As String,
                                              ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TempiConsegna As String, ByVal KAllestimento As Integer, ByVal TrasfNoteFondoAll As Boolean, ByVal DataDecorrenzaPag As Integer, Optional ByVal KOrdineVendita As Integer = 0, Optional ByVal KOffertaVendita As Integer = 0,
                                              Optional ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT = 0, Optional ByVal ChiaveDDT As Integer = 0) As Integer

        ' Every failure below throws an exception whose message is an error code, and the catch
        ' turns it into -1. Rows already inserted stay in the caller's transaction, because
        ' nothing here rolls back.
        Try
            ' Read once per call; below, only the RIPORTONOTECOMMERCIALI entry is consulted.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim FunzioniElementi As New FunzioniElementi(Login)

            ' A blank Codice means the holder was not found; the check runs before anything is
            ' written.
            Dim EleIntestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If (EleIntestatario.Codice & "").Trim = "" Then Throw New Exception("er_Intestatario")

            Dim Indirizzi As ArrayList = EleIntestatario.Indirizzi
            ' An alternative address equal to the first address in the holder's list (trimmed) is
            ' cleared, so the header stores an empty value. Example: " 001 " against first address
            ' "001" becomes "".
            If Indirizzi.Count > 0 AndAlso (IndirizzoAlternativo & "").Trim = (Indirizzi.Item(0).Codice & "").trim Then IndirizzoAlternativo = ""

            ' The billing customer is the holder's ClienteFatturazione, or the holder itself when
            ' that is blank. Example: holder C100 with no billing customer gives C100.
            Dim CodiceEleFatt As String = EleIntestatario.ClienteFatturazione
            If CodiceEleFatt = "" Then CodiceEleFatt = EleIntestatario.Codice

            ' The header is inserted before the causale and document type are checked, so a
            ' failure at those checks leaves this row in the transaction.
            Dim KFattura As Integer = InserisciTestataFatturaProforma_Dati(DBdata, DBdataTran, NumeroFattura, DataFattura, CodiceIntestatario, CodiceEleFatt, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Valuta, Cambio, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, TempiConsegna, DataDecorrenzaPag, TipoDDT, ChiaveDDT)

            ' The helper returns -1 on any failure, which this test treats like a zero key.
            If Not KFattura > 0 Then Throw New Exception("er_InserisciTestataFatturaProforma_Dati")

            Dim FAnag As New FunzioniAnagrafiche(Login)
            ' The causale is looked up again here; recuperaCodiceContatore already did its own
            ' lookup during the insert.
            Dim Causale As FunzioniAnagrafiche.CausaleVendita = FAnag.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            If Causale.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita" & "_" & CausaleVendita)


            Dim funzDoc As New FunzioniDocumentale(Login)
            ' The causale must map to a FATPRO document type; if it has none, the function fails
            ' with -1 even though the header row exists.
            Dim TipoDoc As String = funzDoc.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "FATPRO", FunzioniAnagrafiche.TipoCausale.Vendita, Causale.TipoCausale, Causale.Codice)
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale" & "_FATPRO" & "_" & CausaleVendita)


            ' This token is searched, case-sensitively, in each note's TIPIDOCUMENTO and in the
            ' causale's RiportaNotaSuTipiDoc list.
            Dim TipoDocumento As String = "FATTURAPROFORMA"

            ' Only holder notes whose topic is blank or 'SO' are retrieved.
            Dim lowerFilters As New Specialized.StringCollection()
            lowerFilters.Add("ARGOMENTONOTA IN ('','SO')")
            Dim alNote As ArrayList = FunzioniElementi.RecuperaNote(DBdata, DBdataTran, EleIntestatario.Codice, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, lowerFilters)

            If alNote.Count > 0 Then
                For Each Nota As FunzioniCommenti.Nota In alNote
                    ' A note stays Commerciale if it is one; every other note is marked as coming
                    ' from the element.
                    Dim TipoNota As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then TipoNota = FunzioniCommenti.TipoNota.Commerciale

                    ' Notes that came from a causale are skipped here, so the causale's own note
                    ' is added only once, at the block below.
                    If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then Continue For

                    ' A commercial note is copied only when RIPORTONOTECOMMERCIALI is present and
                    ' parses as True. Any note is copied when its TIPIDOCUMENTO contains
                    ' "FATTURAPROFORMA" as a case-sensitive substring. A blank parameter counts as
                    ' false; any other value that is not a boolean makes Boolean.Parse throw, and
                    ' the whole function returns -1.
                    If (TipoNota = FunzioniCommenti.TipoNota.Commerciale _
                    AndAlso Parametri.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(Parametri("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(Parametri("RIPORTONOTECOMMERCIALI"))) _
                    OrElse ((Nota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso Nota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf(TipoDocumento) <> -1) Then
                        ' Copied notes are always placed at the FONDO position, and any insert
                        ' failure aborts the whole header creation.
                        If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, KFattura, Nota.PosizionamentoNota, "FONDO", True, Nota.CampiCodice("ARGOMENTONOTA"), Nota.CampiCodice("DATASCADENZA"), TipoNota, False) Then Throw New Exception("er_InserisciNotaTestataFatturaProforma")
                    End If
                Next
            End If

            ' The causale note is copied only when it is non-blank and RiportaNotaSuTipiDoc
            ' contains FATTURAPROFORMA. Example: "DDT;FATTURAPROFORMA" copies it, while
            ' "fatturaproforma" does not.
            If (Causale.Codice & "").Trim <> "" AndAlso (Causale.Nota & "").Trim <> "" Then
                If (Causale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso (Causale.RiportaNotaSuTipiDoc.IndexOf(TipoDocumento) <> -1) Then
                    If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, KFattura, Causale.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0) Then Throw New Exception("er_InserisciNotaTestataFatturaProforma")
                End If
            End If

            ' Source-document notes are copied only on request, and the nested Else chain uses
            ' just the first positive key among KAllestimento, KOrdineVendita, KOffertaVendita and
            ' ChiaveDDT. Example: KAllestimento=0, KOrdineVendita=15, KOffertaVendita=7 copies
            ' only the order's notes.
            If TrasfNoteFondoAll Then
                If KAllestimento > 0 Then
                    Dim Allestimento As New FunzioniAllestimentiVendita(Login)
                    alNote = Allestimento.RecuperaNoteTestataAllestimentoVendita(DBdata, DBdataTran, KAllestimento, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                    For Each Nota As FunzioniCommenti.Nota In alNote
                        ' A note is taken when POSIZIONE is FONDO (trimmed, case-insensitive) and
                        ' its ALLESTIMENTO flag reads "true". It is stored as a Utente note
                        ' whatever its original type.
                        If (Nota.CampiCodice("POSIZIONE") & "").ToString.Trim.ToUpper = "FONDO" _
                        AndAlso (Nota.CampiCodice("ALLESTIMENTO") & "").ToString.Trim.ToLower = "true" Then
                            If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then Continue For
                            If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, KFattura, Nota.PosizionamentoNota, "FONDO", True, Nota.CampiCodice("ARGOMENTONOTA"), Nota.CampiCodice("DATASCADENZA"), FunzioniCommenti.TipoNota.Utente, False) Then Throw New Exception("er_InserisciNotaTestataFatturaProformaDaAllestimento")
                        End If
                    Next
                Else
                    If KOrdineVendita > 0 Then
                        Dim OrdVen As New FunzioniOrdiniVendita(Login)
                        alNote = OrdVen.RecuperaNoteTestataOrdineVendita(DBdata, DBdataTran, KOrdineVendita, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                        For Each Nota As FunzioniCommenti.Nota In alNote
                            ' Same filter as the allestimento branch, with the ORDINE flag
                            ' deciding; causale-derived notes are again skipped.
                            If (Nota.CampiCodice("POSIZIONE") & "").ToString.Trim.ToUpper = "FONDO" _
                            AndAlso (Nota.CampiCodice("ORDINE") & "").ToString.Trim.ToLower = "true" Then
                                If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then Continue For
                                If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, KFattura, Nota.PosizionamentoNota, "FONDO", True, Nota.CampiCodice("ARGOMENTONOTA"), Nota.CampiCodice("DATASCADENZA"), FunzioniCommenti.TipoNota.Utente, False) Then Throw New Exception("er_InserisciNotaTestataFatturaProformaDaOrdVen")
                            End If
                        Next
                    Else
                        If KOffertaVendita > 0 Then
                            Dim OffVen As New FunzioniOfferteVendita(Login)
                            alNote = OffVen.RecuperaNoteTestataOffertaVendita(DBdata, DBdataTran, KOffertaVendita, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                            For Each Nota As FunzioniCommenti.Nota In alNote
                                ' Same filter, with the OFFERTA flag deciding.
                                If (Nota.CampiCodice("POSIZIONE") & "").ToString.Trim.ToUpper = "FONDO" _
                                AndAlso (Nota.CampiCodice("OFFERTA") & "").ToString.Trim.ToLower = "true" Then
                                    If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then Continue For
                                    If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, KFattura, Nota.PosizionamentoNota, "FONDO", True, Nota.CampiCodice("ARGOMENTONOTA"), Nota.CampiCodice("DATASCADENZA"), FunzioniCommenti.TipoNota.Utente, False) Then Throw New Exception("er_InserisciNotaTestataFatturaProformaDaOffVen")
                                End If
                            Next
                        Else
                            If ChiaveDDT > 0 Then
                                ' Only a Di_Vendita DDT has its notes copied; any other TipoDDT
                                ' with a positive ChiaveDDT copies nothing.
                                Select Case TipoDDT
                                    Case TelnoVan.TelnoVan.TipoDDT.Di_Vendita
                                        Dim DDTVen As New FunzioniDDTTrasporto(Login)
                                        alNote = DDTVen.RecuperaNoteTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                                        For Each Nota As FunzioniCommenti.Nota In alNote
                                            If (Nota.CampiCodice("POSIZIONE") & "").ToString.Trim.ToUpper = "FONDO" _
                                            AndAlso (Nota.CampiCodice("DDT") & "").ToString.Trim.ToLower = "true" Then
                                                If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then Continue For
                                                If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, KFattura, Nota.PosizionamentoNota, "FONDO", True, Nota.CampiCodice("ARGOMENTONOTA"), Nota.CampiCodice("DATASCADENZA"), FunzioniCommenti.TipoNota.Utente, False) Then Throw New Exception("er_InserisciNotaTestataFatturaProformaDaOffVen")
                                            End If
                                        Next
                                End Select
                            End If
                        End If
                    End If
                End If
            End If

            ' The key is the value computed by InserisciTestataFatturaProforma_Dati, so it is
            ' always positive here.
            Return KFattura

        Catch ex As Exception
            ' The error code and user are logged; the caller sees only -1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the numbering counter code configured for FATPRO documents under the given causale,
    ''' or "" on any failure. InserisciTestataFatturaProforma_Dati treats "" as fatal.
    ''' </summary>
    Private Function recuperaCodiceContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Causale As String) As String

        Try
            Dim Kernel As New FunzioniPegasoWeb(Login)
            Dim FAnag As New FunzioniAnagrafiche(Login)

            Dim Contatore As String = ""

            Dim confContatori As FunzioniAnagrafiche.CausaleVendita = FAnag.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
            ' The causale must exist before its type and code can select a numbering
            ' configuration.
            If (confContatori.Codice & "").Trim = "" Then Throw New Exception("er_RecuperacausaleVen" & "_" & Causale)
            Dim listConfNumDoc As ArrayList = Nothing
            Dim hashConfNumDoc As Hashtable = Kernel.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "FATPRO", FunzioniAnagrafiche.TipoCausale.Vendita, confContatori.TipoCausale, confContatori.Codice)
            ' An empty configuration map throws at once and yields "".
            If hashConfNumDoc.Count <= 0 Then Throw New Exception("er_hashConfNumDoc_vuoto_FATPRO")
            ' The first entry with a non-blank key supplies the list. If several entries qualify,
            ' which one wins follows Hashtable enumeration order, which is not insertion order.
            For Each Elemento As DictionaryEntry In hashConfNumDoc
                If (Elemento.Key & "").Trim <> "" Then
                    listConfNumDoc = Elemento.Value
                    Exit For
                End If
            Next
            ' If no entry had a non-blank key, listConfNumDoc is still Nothing, and reading Count
            ' throws. The catch still returns "".
            If listConfNumDoc.Count <= 0 Then Throw New Exception("er_listConfNumDoc_FATPRO")
            ' Only the first configured counter's codice is used; any others are ignored.
            For Each cont As FunzioniPegasoWeb.confCodici In listConfNumDoc
                Contatore = cont.codice
                Exit For
            Next

            Return Contatore

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Inserisce i dati della testata del contratto di sola manutenzione 
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="NumeroFattura"></param>
    ''' <param name="DataFattura"></param>
    ''' <param name="Intestatario"></param>
    ''' <param name="CausaleVendita"></param>
    ''' <param name="ModalitaPagamento"></param>
    ''' <param name="Valuta"></param>
    ''' <param name="ContattoRifFatturazione"></param>
    ''' <param name="ContattoRifSpedizione"></param>
    ''' <param name="EsenzioneIva"></param>
    ''' <returns>Success Or failure</returns>
    ''' <remarks>Identificativo per il passaggio 3</remarks>
    Private Function InserisciTestataFatturaProforma_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Valuta As String,
                                                       ByVal Cambio As Decimal, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String,
                                                       ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal EsenzioneIva As Integer, ByVal BancaAppoggio As String,
                                                       ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TempiConsegna As String, ByVal DataDecorrenzaPag As Integer,
                                                       ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveDDT As Integer) As Integer
        Try

            ' The license check runs before any database access, so an invalid license writes
            ' nothing and returns -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' The key is MAX(CHIAVE)+1, or 1 when the table is empty: a NULL result becomes ""
            ' through & "". Example: a MAX of 41 gives 42. FOR UPDATE runs inside the caller's
            ' transaction.
            Dim ChiaveTestata As Integer = 1
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM dt_fatpro_head FOR UPDATE"
            Dim SqlCom As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim Kmax As String = SqlCom.ExecuteScalar & ""
            If Kmax <> "" Then ChiaveTestata = Integer.Parse(Kmax) + 1

            ' The counter code is stored in CODCONTATORE; the insert is not attempted without it.
            Dim Contatore As String = recuperaCodiceContatore(DBdata, DBdataTran, CausaleVendita)
            If Contatore = "" Then Throw New Exception("er_recuperaCodiceContatore")

            ' The column list and VALUES must stay aligned one-to-one. The seven ? markers are
            ' bound by position in the order of the AddWithValue calls below, since ODBC ignores
            ' parameter names.
            SQLString = "INSERT INTO dt_fatpro_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,INTESTATARIO,NUMEROFATTURA,"
            SQLString += "DATAFATTURA,CLIENTEFATTURAZIONE,STAMPATO,INVIATO,CAUSALE,INDIRIZZOALTERNATIVO,MODALITAPAGAMENTO,DATACONSEGNA,COLLI,PALLET,VALUTA,PESODERIVATO,PESONETTO,PESOLORDO,PESOPALLET,"
            SQLString += "ASPETTOESTERIOREDEIBENI1,ASPETTOESTERIOREDEIBENI2,TOTALE,MODALITACONSEGNA,MODALITASPEDIZIONE,VETTORE,VETTORE2,CONTATTORIFFATTURAZIONE,CONTATTORIFSPEDIZIONE,ESENZIONEIVA,"
            SQLString += "BANCAAPPOGGIO,ORIGINEMERCE,TOTALEIMPOSTE,CAMBIO,TOTALEVALAZIENDA,TOTALEIMPSPLIT,SCONTOPAGAMENTO,BANCACLIENTE,PREPARATOUSER,PREPARATODATA,APPROVATOUSER,APPROVATODATA,TEMPICONSEGNA,REVISIONE,DATADECORRENZAPAG,ANNO,CODCONTATORE,VASCONTOPAG,"
            SQLString += "TIPODDT,CHIAVEDDT)"
            SQLString += " VALUES(0,'','',"
            ' PWDATA comes from the database clock; PWUTENTE and PWPROGRAMMA are the first two
            ' positional parameters.
            SQLString += "CURRENT_TIMESTAMP,?,?,"
            ' DITTA is the logged-in company, and STATO starts empty.
            SQLString += "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Others) & "','',"
            SQLString += ChiaveTestata & ","
            SQLString += "'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.Others) & "',"
            SQLString += "'" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.Others) & "',"
            SQLString += DataFattura & ","
            SQLString += "'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.Others) & "',"
            ' A new header starts as not printed ('false') and not sent ('N').
            SQLString += "'false',"
            SQLString += "'N',"
            SQLString += "'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.Others) & "',"
            ' INDIRIZZOALTERNATIVO and MODALITAPAGAMENTO are parameters three and four.
            ' DATACONSEGNA, COLLI and PALLET start at 0.
            SQLString += "?,?,0,"
            SQLString += "0,0,"
            ' VALUTA is parameter five; the four weight columns that follow start at 0.
            SQLString += "?,"
            SQLString += "0,0,0,0,"
            SQLString += "'" & Utility.ValidateString(AspettoEsterioreDeiBeni1, TelnoVan.TelnoVan.MatchType.Others) & "',"
            SQLString += "'" & Utility.ValidateString(AspettoEsterioreDeiBeni2, TelnoVan.TelnoVan.MatchType.Others) & "',"
            ' TOTALE starts at 0; totals are not computed during header creation.
            SQLString += "0,"
            SQLString += "'" & Utility.ValidateString(ModalitaConsegna, TelnoVan.TelnoVan.MatchType.Others) & "',"
            SQLString += "'" & Utility.ValidateString(ModalitaSpedizione, TelnoVan.TelnoVan.MatchType.Others) & "',"
            SQLString += "'" & Utility.ValidateString(Vettore & "", TelnoVan.TelnoVan.MatchType.Others) & "',"
            SQLString += "'" & Utility.ValidateString(Vettore2 & "", TelnoVan.TelnoVan.MatchType.Others) & "',"
            ' These integers are concatenated directly as numeric literals.
            SQLString += ContattoRifFatturazione & "," & ContattoRifSpedizione & "," & EsenzioneIva & ","
            SQLString += "'" & Utility.ValidateString(BancaAppoggio & "", TelnoVan.TelnoVan.MatchType.Others) & "',"
            SQLString += "'" & Utility.ValidateString(OrigineMerce & "", TelnoVan.TelnoVan.MatchType.Others) & "',"
            ' Cambio is rounded to 6 decimals and any comma is replaced with a dot, so a
            ' comma-decimal culture still yields a valid SQL literal. Example: 1.23456789 gives
            ' "1,234568" and then "1.234568". TOTALEIMPOSTE, TOTALEVALAZIENDA and TOTALEIMPSPLIT
            ' start at 0.
            SQLString += "0," & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ",0,0,"
            ' Decimal Math.Round uses round-half-to-even, so 2.125 becomes 2.12 and 2.135 becomes
            ' 2.14 before the dot replacement.
            SQLString += Math.Round(ScontoPagamento, 2).ToString.Replace(",", ".") & ","
            SQLString += "'" & Utility.ValidateString(BancaCliente & "", TelnoVan.TelnoVan.MatchType.Others) & "',"
            ' PREPARATOUSER is parameter six and PREPARATODATA is today as a yyyyMMdd number. An
            ' empty APPROVATOUSER and an APPROVATODATA of 0 leave the header unapproved.
            SQLString += "?," & Date.Now.ToString("yyyyMMdd") & ",'',0,"
            SQLString += "'" & Utility.ValidateString(TempiConsegna, TelnoVan.TelnoVan.MatchType.Others) & "',"
            ' REVISIONE starts at 0, followed by DATADECORRENZAPAG as passed.
            SQLString += "0," & DataDecorrenzaPag & ","
            ' ANNO is the first four digits of DataFattura, which assumes the yyyyMMdd form. A
            ' value with fewer than four digits makes Substring throw and returns -1.
            SQLString += DataFattura.ToString.Substring(0, 4) & ","
            ' CODCONTATORE is parameter seven, and VASCONTOPAG starts at 0.
            SQLString += "?,"
            SQLString += "0,"
            ' The enum is written as its numeric value; both DDT columns are 0 when no DDT is
            ' linked.
            SQLString += TipoDDT & ","
            SQLString &= ChiaveDDT
            SQLString += ")"
            SqlCom = New OdbcCommand(SQLString, DBdata, DBdataTran)
            SqlCom.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            SqlCom.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            SqlCom.Parameters.AddWithValue("@INDIRIZZOALTERNATIVO", IndirizzoAlternativo & "")
            SqlCom.Parameters.AddWithValue("@MODALITAPAGAMENTO", ModalitaPagamento & "")
            SqlCom.Parameters.AddWithValue("@VALUTA", Valuta & "")
            SqlCom.Parameters.AddWithValue("@PREPARATOUSER", Login.Utente & "")
            SqlCom.Parameters.AddWithValue("@CODCONTATORE", Contatore & "")
            ' Exactly one affected row counts as success; anything else throws and returns -1.
            Dim count As Integer = SqlCom.ExecuteNonQuery
            If count <> 1 Then Throw New Exception("er_InserisciTestataFatturaProforma_Dati")

            Return ChiaveTestata

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Registers an archive record describing header kTestata as a pdf. It returns True only when
    ''' SalvaFile_insert gives a positive key, and False after logging otherwise.
    ''' </summary>
    Private Function CreaTestataFatturaProforma_ArchiviaDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kTestata As Integer, ByVal tipoDoc As String, ByVal numeroDoc As String, ByVal dataDoc As String, ByVal tipoRiferimento As String, ByVal codeRiferimento As String, ByVal EleIntestatario As String) As Boolean

        Try

            ' -1 is passed as the KAlle argument of SalvaFile_insert, and "pdf" as the version.
            Dim KAlle As Integer = -1
            Dim Versione As String = "pdf"
            Dim Descrizione As String = ""

            ' An "IT" language gives an Italian description and any other language gives English.
            ' dataDoc must be in yyyyMMdd form, or ParseExact throws and the function returns
            ' False.
            If Login.Lingua.ToUpper = "IT" Then
                Descrizione = "Fattura Proforma " & numeroDoc & " del " & Date.ParseExact(dataDoc, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                Descrizione = "Proforma Invoice " & numeroDoc & " date " & Date.ParseExact(dataDoc, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            Dim Documentale As New FunzioniDocumentale(Login)
            ' dataDoc is also converted with CInt, so it must be numeric. The record goes to the
            ' PWArchivio path type with the current time as its timestamp.
            Dim ChiaveDoc As Integer = Documentale.SalvaFile_insert(DBdata, DBdataTran, "", kTestata, Descrizione, tipoDoc, numeroDoc, tipoRiferimento, codeRiferimento, Login.Utente, KAlle, Versione, CInt(dataDoc), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, EleIntestatario, Date.Now, 0)

            If Not ChiaveDoc > 0 Then Throw New Exception("er_SalvaFile_insert")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
