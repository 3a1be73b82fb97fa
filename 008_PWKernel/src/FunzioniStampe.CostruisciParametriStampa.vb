' Builds the label print-parameter string, a chain of tag-delimited fields inside <PRM>…</PRM>,
' for one product label. The label's source is one of four records: a production order with its
' deposit, a supplier DDT row, a subcontract order row or a purchase order row. The method opens
' its own company connection (DBMgr) and uses it alongside the caller's DBSys and DBData
' connections and the DBData transaction. It gathers company profile, recipient header and
' address, product reference, packaging codes, lot, warehouse, week, pallet action, quantity
' barcodes and optional product dimensions, and appends tags in a fixed order. Several blocks test
' the sources in the same order (production order, DDT row, subcontract row, purchase row), so the
' first one with a positive Chiave decides. Any exception is logged and turns into a False return,
' and ParametriStampa is assigned only once the closing tag is in place.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Web
Imports Ionic.Zip
Imports Microsoft.Win32.SafeHandles
Imports System.Drawing.Imaging
Imports Siberix.ReportWriter
Imports System.Runtime.InteropServices
Imports System.math
Imports System.Net.Mail
Imports System.Data.Odbc
Imports System.Linq

Imports PWKernel.FunzioniOrdiniProduzione

Partial Public Class FunzioniStampe


    ''' <summary>
    ''' Returns True and sets ParametriStampa when every lookup succeeds. A missing company,
    ''' program, customer, address, lot or pallet label raises an "er_..." exception that the Catch
    ''' turns into False. Callers pass empty record instances for the sources they don't use, since
    ''' only a positive Chiave selects a source. Settimana, Impianto and Note override values
    ''' otherwise derived from the records.
    ''' </summary>
    Public Function CostruisciParametriStampa(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjOrdPrz As OrdineProduzione, ByVal ObjVersamento As VersamentoProduzione, ByVal ObjRigaDDTFor As FunzioniDDTFornitore.RigaDDT, ByVal ObjRigaOrdTer As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro, ByVal ObjRigaOrdAcq As FunzioniOrdiniAcquisto.RigaOrdineAcquisto, _
                            ByVal ObjProdotto As FunzioniProdotti.Prodotto, ByVal QtaToPrint As Decimal, ByVal KLotto As Integer, ByVal AzPID As FunzioniEtichette.AzionePalletID, ByVal KPalletID As String, ByVal UsaFittizio As Boolean, ByVal Provenienza As String, ByVal EtichetteStampate As Integer, ByVal ValoreIniziale As Integer, ByRef ParametriStampa As String, Optional ByVal Settimana As Integer = 0, Optional ByVal Impianto As String = "", Optional ByVal Note As String = "", Optional ByVal ObjElementoReferenza As FunzioniElementi.AnagraficaElementi = Nothing) As Boolean

        ' Separate connection to the company database, opened here and released in the Finally
        ' block. Product, element, nation, reference and view lookups go through it rather than
        ' through the caller's transaction.
        Dim DBMgr As New OdbcConnection
        Try

            DBMgr.ConnectionString = Login.DBAziendaString
            DBMgr.Open()

            ' Each helper is built from the same Login context, so all of them read the same
            ' company and user.
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniProdotti As New FunzioniProdotti(Login)
            Dim ObjFunzioniEtichette As New FunzioniEtichette(Login)
            Dim ObjFunzioniPW As New FunzioniPegasoWeb(Login)
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniDDTFornitore As New FunzioniDDTFornitore(Login)
            Dim ObjFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim ObjFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim ObjFunzioniControlloQualita As New FunzioniControlloQualita(Login)
            Dim ObjFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
            Dim ObjFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim ObjFunzioniParametriAggiuntivi As New FunzioniParametriAggiuntivi(Login)

            ' These start as empty instances so that later tests on Chiave or Codice see default
            ' values when no lookup fills them, rather than Nothing.
            Dim ObjClieFor As FunzioniElementi.AnagraficaElementi = New FunzioniElementi.AnagraficaElementi
            Dim ObjIndirizzoSpedizione As FunzioniElementi.AnagraficaIndirizzo = New FunzioniElementi.AnagraficaIndirizzo
            Dim ObjClieForSped As FunzioniElementi.AnagraficaElementi = New FunzioniElementi.AnagraficaElementi
            Dim ObjTestataOrdineVendita As FunzioniOrdiniVendita.TestataOrdineVendita = New FunzioniOrdiniVendita.TestataOrdineVendita
            Dim ObjReferenza As FunzioniProdotti.ReferenzaProdotto = New FunzioniProdotti.ReferenzaProdotto
            Dim ObjProgramma As FunzioniOrdiniProduzione.ProgrammaProduzione = New FunzioniOrdiniProduzione.ProgrammaProduzione

            ' Customer or supplier code later used to find the product reference. It stays empty
            ' when no header source applies, so the reference is looked up without an element.
            Dim ElementoCorretto As String = ""

            ' Prelevo le informazioni di profilo azienda
            Dim StrAzienda As FunzioniPegasoWeb.StrutturaAzienda = ObjFunzioniPW.RecuperaAzienda(DBSys, Login.Azienda)
            ' A company profile with no code stops the whole build; the exception is logged and
            ' the method returns False.
            If If(StrAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaAzienda_" & Login.Azienda)
            End If

            ' The production program is loaded only for a real deposit. It later supplies
            ' IMPIANTO, QUANTITAPRODOTTA and the plant in TURNO.
            If ObjVersamento.Chiave > 0 Then
                ObjProgramma = ObjFunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBData, DBdataTran, ObjVersamento.ChiaveProgramma)
                If Not ObjProgramma.Chiave > 0 Then
                    Throw New Exception("er__RecuperaProgrammaProduzione_" & ObjVersamento.ChiaveProgramma)
                End If
            End If

            ' Only these two Provenienza values load the sales order header up front. The
            ' production-order header branch below may load it again from the same commessa.
            If If(Provenienza, "").Trim = "GestioneOrdiniProduzione" Then

                ObjTestataOrdineVendita = ObjFunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, DBdataTran, ObjOrdPrz.CodiceCommessa)

            ElseIf If(Provenienza, "").Trim = "GestioneDDTFornitore" Then
                ' A DDT row commessa linked to a sales order has the form "order|line". For
                ' "123|4" the header is looked up by order "123", and the 4 is matched against the
                ' line ordering when packaging codes are collected.
                If If(ObjRigaDDTFor.CodiceCommessa, "").Trim <> "" AndAlso If(ObjRigaDDTFor.CodiceCommessa, "").Trim.Contains("|") Then

                    ObjTestataOrdineVendita = ObjFunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, DBdataTran, If(ObjRigaDDTFor.CodiceCommessa, "").Trim.Split("|")(0))
                End If
            End If
            ' Tags are appended strictly in sequence, and the root is closed just before the
            ' string is handed back.
            Dim Parametri As String = "<PRM>"
            ' Most free-text values pass through Utility.ValidateString with the Espressione match
            ' type before being embedded. Several later tags append their values directly.
            Parametri &= "<AZIENDA>" & Utility.ValidateString(If(StrAzienda.Descrizione, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</AZIENDA>"
            Parametri &= "<INDIAZ>" & Utility.ValidateString(If(StrAzienda.Indirizzo & " " & StrAzienda.Citta & " " & StrAzienda.Provincia, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</INDIAZ>"
            Parametri &= "<DESCLABEL>" & Utility.ValidateString(If(Note, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</DESCLABEL>"
            Parametri &= "<PRODOTTO>" & Utility.ValidateString(If(ObjProdotto.Codice, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</PRODOTTO>"
            Parametri &= "<DESCPROD>" & Utility.ValidateString(If(ObjProdotto.Descrizione, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</DESCPROD>"
            Parametri &= "<EAN>" & Utility.ValidateString(If(ObjProdotto.Ean13, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</EAN>"

            ' Declared outside the header branches because the ORDCLIE block reads its pa value
            ' again. It remains an empty note unless the VELVORO/ELNG/Z1 branch takes the first
            ' note of the production order.
            Dim ObjNota As New FunzioniCommenti.Nota
            ' Header source, checked in this order: an explicit reference element, then the
            ' VELVORO/ELNG branch for warehouse Z1, then a production order with a commessa, then
            ' a DDT row with a commessa, then Provenienza AnalisiTraspMerciMaga, and otherwise
            ' empty tags.
            If If(ObjElementoReferenza.Codice, "").Trim <> "" Then
                Parametri &= "<ELE></ELE>" ' sarà valorizzato dal GTF
                Parametri &= "<RAGSOCIALE>" & ObjElementoReferenza.RagioneSociale & "</RAGSOCIALE>"
                Dim ListaIndirizzi As ArrayList = ObjElementoReferenza.Indirizzi
                ' The element's own address list is used when present. Otherwise addresses are
                ' read from the database in default mode.
                If ListaIndirizzi Is Nothing Then ListaIndirizzi = ObjFunzioniElementi.PrelevaAnagraficaIndirizzi(DBData, DBdataTran, ObjElementoReferenza.Codice, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault)
                ' If the list is empty, no INDI, LOCALITA, CAP or NAZIONE tags are written at all,
                ' only ELE and RAGSOCIALE.
                For Each ObjIndi As FunzioniElementi.AnagraficaIndirizzo In ListaIndirizzi
                    ' Medodo GTF accetta solo un indirizzo quindi per ora prelevo soloo il primo indirizzo
                    Parametri &= "<INDI>" & Utility.ValidateString(ObjIndi.Via & " " & ObjIndi.Civico, TelnoVan.TelnoVan.MatchType.Espressione) & "</INDI>"
                    Parametri &= "<LOCALITA>" & Utility.ValidateString(ObjIndi.Localita, TelnoVan.TelnoVan.MatchType.Espressione) & "</LOCALITA>"
                    Parametri &= "<CAP>" & Utility.ValidateString(ObjIndi.CAP, TelnoVan.TelnoVan.MatchType.Espressione) & "</CAP>"
                    Parametri &= "<NAZIONE>" & Utility.ValidateString(CStr(ObjIndi.Nazione), TelnoVan.TelnoVan.MatchType.Espressione) & "</NAZIONE>"
                    Exit For
                Next
                ' The reference element's code becomes the key for the product-reference lookup
                ' further down.
                ElementoCorretto = ObjElementoReferenza.Codice
            ElseIf If(Login.GruppoAzienda, "").Trim.ToUpper = "VELVORO" AndAlso If(Login.Azienda, "").Trim = "ELNG" AndAlso If(ObjOrdPrz.Magazzino, "").Trim = "Z1" Then
                ' Logica per PRFO3: i dati di intestazione sono recuperati dalle note dell'ordine di produzione
                If ObjOrdPrz.ListaNote IsNot Nothing AndAlso ObjOrdPrz.ListaNote.Count > 0 Then
                    ' Only the first note of the production order is examined. The same note
                    ' object feeds ORDCLIE later.
                    ObjNota = ObjOrdPrz.ListaNote(0)
                    ' The note's pa value must hold at least five pipe-separated fields: name,
                    ' street, locality, CAP and nation. With fewer fields the address tags stay
                    ' empty.
                    If If(ObjNota.pa, "").Trim <> "" AndAlso If(ObjNota.pa, "").Trim.Contains("|") AndAlso ObjNota.pa.Split("|").Length >= 5 Then
                        ' Fields map by position: for "Name|Street 1|Town|12345|Nation|Ref9",
                        ' RAGSOCIALE gets "Name", INDI "Street 1", LOCALITA "Town", CAP "12345"
                        ' and NAZIONE "Nation". The sixth field, when present, is read later as
                        ' the customer order reference.
                        Parametri &= "<ELE></ELE>"
                        Parametri &= "<RAGSOCIALE>" & Utility.ValidateString(ObjNota.pa.Split("|")(0), TelnoVan.TelnoVan.MatchType.Espressione) & "</RAGSOCIALE>"
                        Parametri &= "<INDI>" & Utility.ValidateString(ObjNota.pa.Split("|")(1), TelnoVan.TelnoVan.MatchType.Espressione) & "</INDI>"
                        Parametri &= "<LOCALITA>" & Utility.ValidateString(ObjNota.pa.Split("|")(2), TelnoVan.TelnoVan.MatchType.Espressione) & "</LOCALITA>"
                        Parametri &= "<CAP>" & Utility.ValidateString(ObjNota.pa.Split("|")(3), TelnoVan.TelnoVan.MatchType.Espressione) & "</CAP>"
                        Parametri &= "<NAZIONE>" & Utility.ValidateString(ObjNota.pa.Split("|")(4), TelnoVan.TelnoVan.MatchType.Espressione) & "</NAZIONE>"
                    Else
                        Parametri &= "<ELE></ELE>"
                        Parametri &= "<RAGSOCIALE></RAGSOCIALE>"
                        Parametri &= "<INDI></INDI>"
                        Parametri &= "<LOCALITA></LOCALITA>"
                        Parametri &= "<CAP></CAP>"
                        Parametri &= "<NAZIONE></NAZIONE>"
                    End If
                Else
                    ' With no notes on the order, AnalisiTraspMerciMaga still prints a nation: the
                    ' description of the company's own nation.
                    If If(Provenienza, "").Trim = "AnalisiTraspMerciMaga" Then
                        Parametri &= "<ELE></ELE>"
                        Parametri &= "<RAGSOCIALE></RAGSOCIALE>"
                        Parametri &= "<INDI></INDI>"
                        Parametri &= "<LOCALITA></LOCALITA>"
                        Parametri &= "<CAP></CAP>"
                        ' Looks up DESCRIZIONE in an_nazioni where CODICE equals the company
                        ' nation. Concatenating with "" turns a Nothing result into an empty
                        ' string before validation.
                        Parametri &= "<NAZIONE>" & Utility.ValidateString(CStr(Utility.GetCodeValue(DBMgr, "an_nazioni", Login.NazioneAzienda, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""), TelnoVan.TelnoVan.MatchType.Espressione) & "</NAZIONE>"
                    Else

                        Parametri &= "<ELE></ELE>"
                        Parametri &= "<RAGSOCIALE></RAGSOCIALE>"
                        Parametri &= "<INDI></INDI>"
                        Parametri &= "<LOCALITA></LOCALITA>"
                        Parametri &= "<CAP></CAP>"
                        Parametri &= "<NAZIONE></NAZIONE>"
                    End If
                End If
            ElseIf ObjOrdPrz.Chiave > 0 AndAlso If(ObjOrdPrz.CodiceCommessa, "").Trim <> "" Then
                ObjTestataOrdineVendita = ObjFunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, DBdataTran, ObjOrdPrz.CodiceCommessa)
                ' Without a found header or an original holder, the whole address block falls back
                ' to empty tags.
                If ObjTestataOrdineVendita.Chiave > 0 AndAlso If(ObjTestataOrdineVendita.IntestatarioOriginale, "").Trim <> "" Then
                    ' A holder code that resolves to no element raises an exception, which stops
                    ' the print.
                    ObjClieFor = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBMgr, ObjTestataOrdineVendita.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                    If If(ObjClieFor.Codice, "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElemento_" & ObjTestataOrdineVendita.IntestatarioOriginale)
                    End If

                    ' IndirizzoAlternativo holds a numeric address key as text. Integer.Parse
                    ' throws on non-numeric text, which ends in the Catch and a False return.
                    If If(ObjTestataOrdineVendita.IndirizzoAlternativo, "").Trim <> "" AndAlso Integer.Parse(If(ObjTestataOrdineVendita.IndirizzoAlternativo, "")) > 0 Then
                        ObjIndirizzoSpedizione = ObjFunzioniElementi.PrelevaAnagraficaIndirizzo(DBMgr, CInt(ObjTestataOrdineVendita.IndirizzoAlternativo))
                        If ObjIndirizzoSpedizione.Codice <= 0 Then
                            Throw New Exception("er_IndirizzoAlternativo_" & ObjTestataOrdineVendita.IndirizzoAlternativo)
                        End If
                        ' When the alternative address belongs to a different element, that
                        ' element becomes the shipping party. Its code and name replace the
                        ' holder's in ELE and RAGSOCIALE.
                        If ObjIndirizzoSpedizione.Elemento <> ObjTestataOrdineVendita.IntestatarioOriginale Then
                            ObjClieForSped = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBMgr, ObjIndirizzoSpedizione.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                            If If(ObjClieForSped.Codice, "").Trim = "" Then
                                Throw New Exception("er_ClienteAlternativoSpedizione")
                            End If
                        End If
                    Else
                        ' Inserisco il primo indirizzo selezioanto .....
                        If ObjClieFor.Indirizzi IsNot Nothing AndAlso ObjClieFor.Indirizzi.Count > 0 Then
                            ' Without an alternative address, the holder's first loaded address is
                            ' used. If the holder has none, the address stays an empty instance.
                            ObjIndirizzoSpedizione = ObjClieFor.Indirizzi(0)
                        End If
                    End If

                    ' ObjClieForSped has a code only when the alternative address belonged to
                    ' another element.
                    If If(ObjClieForSped.Codice, "").Trim <> "" Then
                        Parametri &= "<ELE>" & Utility.ValidateString(If(ObjClieForSped.Codice, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</ELE>"
                        Parametri &= "<RAGSOCIALE>" & Utility.ValidateString(If(ObjClieForSped.RagioneSociale, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</RAGSOCIALE>"
                    Else
                        Parametri &= "<ELE>" & Utility.ValidateString(If(ObjClieFor.Codice, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</ELE>"
                        Parametri &= "<RAGSOCIALE>" & Utility.ValidateString(If(ObjClieFor.RagioneSociale, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</RAGSOCIALE>"
                    End If

                    ' An address with Codice 0, meaning none was found, writes none of the INDI,
                    ' LOCALITA, CAP or NAZIONE tags.
                    If ObjIndirizzoSpedizione.Codice > 0 Then
                        Parametri &= "<INDI>" & Utility.ValidateString(If(ObjIndirizzoSpedizione.Via, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</INDI>"
                        Parametri &= "<LOCALITA>" & Utility.ValidateString(If(ObjIndirizzoSpedizione.Localita, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</LOCALITA>"
                        Parametri &= "<CAP>" & Utility.ValidateString(If(ObjIndirizzoSpedizione.CAP, "").Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</CAP>"
                        If ObjIndirizzoSpedizione.Nazione > 0 Then
                            ' The numeric nation key is turned into text and resolved to its
                            ' an_nazioni description. A key of 0 or less prints an empty nation.
                            Parametri &= "<NAZIONE>" & Utility.ValidateString(CStr(Utility.GetCodeValue(DBMgr, "an_nazioni", If(CStr(ObjIndirizzoSpedizione.Nazione), "").Trim, "CODICE", "DESCRIZIONE", False, Nothing, "", -1)), TelnoVan.TelnoVan.MatchType.Espressione) & "</NAZIONE>"
                        Else
                            Parametri &= "<NAZIONE></NAZIONE>"
                        End If
                    End If

                    ' The reference lookup always uses the original holder, even when a different
                    ' shipping party was printed.
                    ElementoCorretto = ObjTestataOrdineVendita.IntestatarioOriginale
                Else
                    Parametri &= "<ELE></ELE>"
                    Parametri &= "<RAGSOCIALE></RAGSOCIALE>"
                    Parametri &= "<INDI></INDI>"
                    Parametri &= "<LOCALITA></LOCALITA>"
                    Parametri &= "<CAP></CAP>"
                    Parametri &= "<NAZIONE></NAZIONE>"
                End If
            ElseIf ObjRigaDDTFor.Chiave > 0 AndAlso If(ObjRigaDDTFor.CodiceCommessa, "").Trim <> "" Then
                ElementoCorretto = ObjRigaDDTFor.Fornitore
                ' Notes come back in Html mode, and only their pa value is used here.
                Dim ListaNote As ArrayList = ObjFunzioniDDTFornitore.PrelevaNoteRigaDDT(DBData, DBdataTran, ObjRigaDDTFor.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If ListaNote IsNot Nothing AndAlso ListaNote.Count > 0 Then
                    For Each ObjNotaRiga As FunzioniCommenti.Nota In ListaNote
                        ' Only the first note whose pa holds five pipe-separated fields is used. If
                        ' notes exist but none has them, no header tags are written at all.
                        If If(ObjNotaRiga.pa, "").Trim <> "" AndAlso If(ObjNotaRiga.pa, "").Trim.Contains("|") AndAlso ObjNotaRiga.pa.Split("|").Length >= 5 Then
                            Parametri &= "<ELE></ELE>" ' sarà valorizzato dal GTF
                            Parametri &= "<RAGSOCIALE>" & Utility.ValidateString(ObjNotaRiga.pa.Split("|")(0), TelnoVan.TelnoVan.MatchType.Espressione) & "</RAGSOCIALE>"
                            Parametri &= "<INDI>" & Utility.ValidateString(ObjNotaRiga.pa.Split("|")(1), TelnoVan.TelnoVan.MatchType.Espressione) & "</INDI>"
                            Parametri &= "<LOCALITA>" & Utility.ValidateString(ObjNotaRiga.pa.Split("|")(2), TelnoVan.TelnoVan.MatchType.Espressione) & "</LOCALITA>"
                            Parametri &= "<CAP>" & Utility.ValidateString(ObjNotaRiga.pa.Split("|")(3), TelnoVan.TelnoVan.MatchType.Espressione) & "</CAP>"
                            Parametri &= "<NAZIONE>" & Utility.ValidateString(ObjNotaRiga.pa.Split("|")(4), TelnoVan.TelnoVan.MatchType.Espressione) & "</NAZIONE>"
                            Exit For
                        End If
                    Next
                Else
                    ' The all-empty header is written only when the row has no notes at all.
                    Parametri &= "<ELE></ELE>"
                    Parametri &= "<RAGSOCIALE></RAGSOCIALE>"
                    Parametri &= "<INDI></INDI>"
                    Parametri &= "<LOCALITA></LOCALITA>"
                    Parametri &= "<CAP></CAP>"
                    Parametri &= "<NAZIONE></NAZIONE>"
                End If

            ElseIf If(Provenienza, "").Trim = "AnalisiTraspMerciMaga" Then
                Parametri &= "<ELE></ELE>"
                Parametri &= "<RAGSOCIALE></RAGSOCIALE>"
                Parametri &= "<INDI></INDI>"
                Parametri &= "<LOCALITA></LOCALITA>"
                Parametri &= "<CAP></CAP>"
                Parametri &= "<NAZIONE>" & Utility.ValidateString(CStr(Utility.GetCodeValue(DBMgr, "an_nazioni", Login.NazioneAzienda, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""), TelnoVan.TelnoVan.MatchType.Espressione) & "</NAZIONE>"
            Else
                Parametri &= "<ELE></ELE>"
                Parametri &= "<RAGSOCIALE></RAGSOCIALE>"
                Parametri &= "<INDI></INDI>"
                Parametri &= "<LOCALITA></LOCALITA>"
                Parametri &= "<CAP></CAP>"
                Parametri &= "<NAZIONE></NAZIONE>"
            End If

            ' Reference lookup for this product and element, valid at today's date, passed as a
            ' yyyyMMdd integer.
            ObjReferenza = ObjFunzioniProdotti.RecuperaReferenza(DBMgr, ObjProdotto.Codice, ElementoCorretto, CInt(DateTime.Now.ToString("yyyyMMdd")))

            ' RFPROD and BARFPROD always carry the same code.
            If ObjReferenza.Chiave > 0 AndAlso If(ObjReferenza.CodiceReferenzaProdotto, "").Trim <> "" Then
                Parametri &= "<RFPROD>" & Utility.ValidateString(ObjReferenza.CodiceReferenzaProdotto.Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</RFPROD>"
                Parametri &= "<BARFPROD>" & Utility.ValidateString(ObjReferenza.CodiceReferenzaProdotto.Trim, TelnoVan.TelnoVan.MatchType.Espressione) & "</BARFPROD>"
            Else
                If Login.GruppoAzienda = "CORO" Then
                    ' CORO fallback: reads the ARTICOLO column of an_prod_pa for the product code
                    ' and appends it to both tags without ValidateString.
                    Dim RefProdoOld As String = CStr(Utility.GetCodeValue(DBMgr, "an_prod_pa", ObjProdotto.Codice, "CODICE", "ARTICOLO", True, New System.Collections.Specialized.StringCollection(), "", -1))
                    Parametri &= "<RFPROD>" & RefProdoOld & "</RFPROD>"
                    Parametri &= "<BARFPROD>" & RefProdoOld & "</BARFPROD>"
                Else
                    Parametri &= "<RFPROD></RFPROD>"
                    Parametri &= "<BARFPROD></BARFPROD>"
                End If

            End If

            ' Starts as a single space, so IMB always begins with one. Codes are joined with
            ' newlines: for codes "A", "" and "B" the result is " A", newline, newline, "B". An
            ' empty code still adds its separator.
            Dim StrTipoImballiOrdine As String = " "

            ' One flag shared by all the packaging loops, so a separator goes before every code
            ' except the first.
            Dim PrimoCodice As Boolean = True

            ' Packaging codes come from the first source record with a key, in the usual order.
            If ObjOrdPrz.Chiave > 0 Then
                Dim ListaPackolini As ArrayList = ObjFunzioniOrdiniProduzione.RecuperaImballiOrdine(DBData, DBdataTran,
                                                                                   ObjOrdPrz.Chiave, "")
                If ListaPackolini IsNot Nothing AndAlso ListaPackolini.Count > 0 Then
                    For Each ObjPackolino As ImballoOrdine In ListaPackolini
                        If Not PrimoCodice Then
                            StrTipoImballiOrdine = StrTipoImballiOrdine & Environment.NewLine
                        End If
                        If If(ObjPackolino.CodiceGruppoImballi, "").Trim <> "" Then
                            StrTipoImballiOrdine = StrTipoImballiOrdine & ObjPackolino.CodiceGruppoImballi
                        End If
                        PrimoCodice = False
                    Next
                End If
            ElseIf ObjRigaDDTFor.Chiave > 0 Then
                If If(ObjRigaDDTFor.CodiceCommessa, "").Trim <> "" AndAlso
                    If(ObjRigaDDTFor.CodiceCommessa, "").Contains("|") Then

                    ' Relies on the sales header loaded at the top for Provenienza
                    ' GestioneDDTFornitore. For other origins the header is the empty instance
                    ' with its default key.
                    Dim ListaRigheOrdine As ArrayList = ObjFunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBData, DBdataTran, ObjTestataOrdineVendita.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)
                    If ListaRigheOrdine IsNot Nothing AndAlso ListaRigheOrdine.Count > 0 Then

                        Dim ObjRigaOrdineVendita As FunzioniOrdiniVendita.RigaOrdine
                        For Each ObjRigaOrdineVendita In ListaRigheOrdine
                            ' The text after the first pipe is parsed as the sales line ordering.
                            ' For "123|4" only the line with Ordinamento 4 contributes packaging.
                            ' The parse is repeated for each line and throws if that part isn't
                            ' numeric.
                            If ObjRigaOrdineVendita.Ordinamento = Integer.Parse(If(ObjRigaDDTFor.CodiceCommessa, "").Trim.Split("|")(1)) Then

                                Dim ListaPackolini2 As ArrayList = ObjFunzioniOrdiniVendita.RecuperaImballiRigaOrdine(DBData, DBdataTran,
                                                                                                                      ObjRigaOrdineVendita.Chiave)
                                If ListaPackolini2 IsNot Nothing AndAlso ListaPackolini2.Count > 0 Then
                                    Dim ObjPackolino As FunzioniOrdiniVendita.ImballoRigaOrdine
                                    For Each ObjPackolino In ListaPackolini2
                                        If Not PrimoCodice Then
                                            StrTipoImballiOrdine =
                                                StrTipoImballiOrdine & Environment.NewLine
                                        End If
                                        If If(ObjPackolino.CodiceGruppoImballi, "").Trim <> "" Then
                                            StrTipoImballiOrdine = StrTipoImballiOrdine &
                                                                   ObjPackolino.CodiceGruppoImballi
                                        End If
                                        PrimoCodice = False
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            ElseIf ObjRigaOrdTer.Chiave > 0 Then
                ' Subcontract row: packaging is taken from that row's own packaging list.
                Dim ListaPackolini As ArrayList = ObjFunzioniOrdiniContoLavoro.RecuperaImballiRigaOrdine(DBData, DBdataTran, ObjRigaOrdTer.Chiave)
                If ListaPackolini IsNot Nothing AndAlso ListaPackolini.Count > 0 Then
                    For Each ObjPackolino As FunzioniOrdiniContoLavoro.ImballoRigaOrdine In ListaPackolini
                        If Not PrimoCodice Then
                            StrTipoImballiOrdine = StrTipoImballiOrdine & Environment.NewLine
                        End If
                        If If(ObjPackolino.CodiceGruppoImballi, "").Trim <> "" Then StrTipoImballiOrdine = StrTipoImballiOrdine & ObjPackolino.CodiceGruppoImballi
                        PrimoCodice = False
                    Next
                End If
            Else
                ' Purchase row is the last source tried. With no source record at all, IMB holds
                ' just the leading space.
                If ObjRigaOrdAcq.Chiave > 0 Then
                    Dim ListaPackolini As ArrayList = ObjFunzioniOrdiniAcquisto.RecuperaImballiRigaOrdine(DBData, DBdataTran, ObjRigaOrdAcq.Chiave)
                    If ListaPackolini IsNot Nothing AndAlso ListaPackolini.Count > 0 Then
                        For Each ObjPackolino As FunzioniOrdiniAcquisto.ImballoRigaOrdine In ListaPackolini
                            If Not PrimoCodice Then
                                StrTipoImballiOrdine = StrTipoImballiOrdine & Environment.NewLine
                            End If
                            If If(ObjPackolino.CodiceGruppoImballi, "").Trim <> "" Then StrTipoImballiOrdine = StrTipoImballiOrdine & ObjPackolino.CodiceGruppoImballi
                            PrimoCodice = False
                        Next
                    End If
                End If
            End If

            Parametri &= "<IMB>" & Utility.ValidateString(StrTipoImballiOrdine, TelnoVan.TelnoVan.MatchType.Espressione) & "</IMB>"
            ' QTA uses CStr on the raw decimal, so its decimal separator follows the current
            ' culture. The barcode quantity below is rounded and always uses a dot.
            Parametri &= "<QTA>" & Utility.ValidateString(CStr(QtaToPrint), TelnoVan.TelnoVan.MatchType.Espressione) & "</QTA>"

            Dim ObjLotto As New FunzioniControlloQualita.TestataLotto
            ' A lot is read only for a positive key, and a key that resolves to no lot stops the
            ' print.
            If KLotto > 0 Then
                ObjLotto = ObjFunzioniControlloQualita.RecuperaTestataLotto(DBData, DBdataTran, KLotto)
                If Not ObjLotto.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto_" & KLotto)
            End If
            Dim MagazzinoDiPartenza As String = ""
            ' Departure warehouse priority: the lot's origin warehouse, then the product's default
            ' picking warehouse, then the company parameter MAGAZZINOPRINCIPALE. It may stay
            ' empty.
            If ObjLotto.Chiave > 0 AndAlso If(ObjLotto.MagazzinoOrigine, "").Trim <> "" Then
                ' Ha priorita sul'altro 
                MagazzinoDiPartenza = If(ObjLotto.MagazzinoOrigine, "").Trim
            ElseIf If(ObjProdotto.MagazzinoPrelievoDefault, "").Trim <> "" Then
                MagazzinoDiPartenza = ObjProdotto.MagazzinoPrelievoDefault
            End If
            If If(MagazzinoDiPartenza, "").Trim = "" Then
                ' The & "" makes a Nothing parameter value an empty string before Trim.
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    MagazzinoDiPartenza = CStr(Login.ParametriAziendali("MAGAZZINOPRINCIPALE"))
                End If
            End If
            Parametri &= "<VALUEMAGAZZINO>" & MagazzinoDiPartenza & "</VALUEMAGAZZINO>"

            ' This test uses the departure warehouse, while the header branch tested the
            ' production order's warehouse. When the header branch didn't run, ObjNota is empty
            ' and ORDCLIE comes out empty.
            If If(Login.GruppoAzienda, "").Trim.ToUpper = "VELVORO" AndAlso If(Login.Azienda, "").Trim = "ELNG" AndAlso If(MagazzinoDiPartenza, "").Trim = "Z1" Then
                ' Il riferimento dell'ordine cliente è recuperato dalla nota dell'ordine di produzione

                If If(ObjNota.pa, "").Trim.Split("|").Count > 5 Then
                    Parametri &= "<ORDCLIE>" & If(ObjNota.pa, "").Trim.Split("|")(5) & "</ORDCLIE>"
                Else
                    Parametri &= "<ORDCLIE></ORDCLIE>"
                End If

            Else
                ' DataOrdine is stored as yyyyMMdd and reprinted as dd/MM/yyyy, so the tag reads
                ' "<number> del <dd/MM/yyyy>".
                If ObjTestataOrdineVendita.Chiave > 0 AndAlso If(ObjTestataOrdineVendita.NumeroOrdine, "").Trim <> "" AndAlso
                Utility.IsDate(CStr(ObjTestataOrdineVendita.DataOrdine)) Then
                    Parametri &= "<ORDCLIE>" & ObjTestataOrdineVendita.NumeroOrdine &
                    " del " & Date.ParseExact(CStr(ObjTestataOrdineVendita.DataOrdine), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "</ORDCLIE>"
                Else
                    Parametri &= "<ORDCLIE></ORDCLIE>"
                End If
            End If

            ' Internal and external lot codes are appended trimmed but not passed through
            ' ValidateString.
            If ObjLotto.Chiave > 0 AndAlso If(ObjLotto.LottoInterno, "").Trim <> "" Then
                Parametri &= "<BATCH>" & If(ObjLotto.LottoInterno, "").Trim & "</BATCH>"
            Else
                Parametri &= "<BATCH></BATCH>"
            End If
            If ObjLotto.Chiave > 0 AndAlso If(ObjLotto.LottoEsterno, "").Trim <> "" Then
                Parametri &= "<EXTBATCH>" & If(ObjLotto.LottoEsterno, "").Trim & "</EXTBATCH>"
            Else
                Parametri &= "<EXTBATCH></EXTBATCH>"
            End If
            If ObjLotto.Chiave > 0 AndAlso Utility.IsDate(CStr(ObjLotto.DataLotto)) Then
                ' DATEBATCH keeps the lot date as stored, without reformatting.
                Parametri &= "<DATEBATCH>" & If(CStr(ObjLotto.DataLotto), "").Trim & "</DATEBATCH>"
            Else
                Parametri &= "<DATEBATCH></DATEBATCH>"
            End If

            If ObjOrdPrz.Chiave > 0 Then
                Parametri &= "<ORDPRZ>" & ObjOrdPrz.NumeroOrdine & "</ORDPRZ>"
            Else
                Parametri &= "<ORDPRZ></ORDPRZ>"
            End If

            ' An explicit Impianto argument wins over the program's plant.
            If If(Impianto, "").Trim <> "" Then
                Parametri &= "<IMPIANTO>" & Impianto & "</IMPIANTO>"
            ElseIf ObjProgramma.Chiave > 0 Then
                Parametri &= "<IMPIANTO>" & ObjProgramma.Impianto & "</IMPIANTO>"
            Else
                Parametri &= "<IMPIANTO></IMPIANTO>"
            End If

            ' An explicit week is paired with the last two digits of the current year: week 7 in a
            ' year ending in 25 gives "7/25". Otherwise the week and year come from the deposit
            ' timestamp.
            If Settimana > 0 Then
                Parametri &= "<WEEK>" & Settimana & "/" & DateTime.Now.Year.ToString.Substring(2, 2) & "</WEEK>"
            ElseIf ObjVersamento.Chiave > 0 AndAlso Utility.IsDate(ObjVersamento.DataOra.ToString("yyyyMMdd")) Then
                Parametri &= "<WEEK>" & Utility.WeekOfYear(ObjVersamento.DataOra).ToString() & "/" & ObjVersamento.DataOra.Year.ToString.Substring(2, 2) & "</WEEK>"
            Else
                Parametri &= "<WEEK></WEEK>"
            End If

            ' Filled only when an existing pallet label is reused.
            Dim ObjPallet As New FunzioniEtichette.LabelPallet
            ' Any AzPID value other than Usa and Inserisci writes no AZPID, PID or MADE tags.
            Select Case AzPID
                Case FunzioniEtichette.AzionePalletID.Usa
                    ' Usa with no pallet id behaves exactly like Inserisci. MADE falls back
                    ' through the source records to the departure warehouse.
                    If If(KPalletID, "").Trim = "" Then
                        Parametri &= "<AZPID>INS</AZPID>" ' Devo inserire la label
                        If ObjOrdPrz.Chiave > 0 Then
                            Parametri &= "<MADE>" & If(ObjOrdPrz.Magazzino, "").Trim & "</MADE>"
                        ElseIf ObjRigaDDTFor.Chiave > 0 Then
                            Parametri &= "<MADE>" & If(ObjRigaDDTFor.MagazzinoDestinazione, "").Trim & "</MADE>"
                        ElseIf ObjRigaOrdTer.Chiave > 0 Then
                            Parametri &= "<MADE>" & If(ObjRigaOrdTer.Magazzino, "").Trim & "</MADE>"
                        ElseIf ObjRigaOrdAcq.Chiave > 0 Then
                            Parametri &= "<MADE>" & If(ObjRigaOrdAcq.Magazzino, "").Trim & "</MADE>"
                        Else
                            Parametri &= "<MADE>" & If(MagazzinoDiPartenza, "").Trim & "</MADE>"
                        End If
                    Else
                        Parametri &= "<AZPID>USE</AZPID>" ' Devo usare la label
                        ' An unknown pallet id stops the print. PID and PID2 both carry the
                        ' label's PalletID, and MADE comes from the stored label.
                        ObjPallet = ObjFunzioniEtichette.RecuperaLabelPallet(DBData, DBdataTran, If(KPalletID, "").Trim)
                        If Not ObjPallet.Chiave > 0 Then
                            Throw New Exception("er_RecuperaLabelPallet_" & KPalletID)
                        End If
                        Parametri &= "<PID>" & ObjPallet.PalletID & "</PID>"
                        Parametri &= "<PID2>" & ObjPallet.PalletID & "</PID2>"
                        Parametri &= "<MADE>" & ObjPallet.MadeIn & "</MADE>"
                    End If
                Case FunzioniEtichette.AzionePalletID.Inserisci
                    Parametri &= "<AZPID>INS</AZPID>" ' Devo inserire la label
                    If ObjOrdPrz.Chiave > 0 Then
                        Parametri &= "<MADE>" & If(ObjOrdPrz.Magazzino, "").Trim & "</MADE>"
                    ElseIf ObjRigaDDTFor.Chiave > 0 Then
                        Parametri &= "<MADE>" & If(ObjRigaDDTFor.MagazzinoDestinazione, "").Trim & "</MADE>"
                    ElseIf ObjRigaOrdTer.Chiave > 0 Then
                        Parametri &= "<MADE>" & If(ObjRigaOrdTer.Magazzino, "").Trim & "</MADE>"
                    ElseIf ObjRigaOrdAcq.Chiave > 0 Then
                        Parametri &= "<MADE>" & If(ObjRigaOrdAcq.Magazzino, "").Trim & "</MADE>"
                    Else
                        Parametri &= "<MADE>" & If(MagazzinoDiPartenza, "").Trim & "</MADE>"
                    End If
            End Select

            ' Quantity text for the barcodes. It stays empty when QtaToPrint is zero or negative.
            Dim StrQta As String = ""
            If QtaToPrint > 0 Then
                Dim intDecimali As Integer = 2
                ' Two decimals by default, replaced by the unit of measure's rounding decimals
                ' when the unit exists.
                Dim Umis As FunzioniAnagrafiche.UnitaMisura = ObjFunzioniAnagrafiche.RecuperaUnitaMisura(DBMgr, ObjProdotto.UnitaMisura)
                If If(Umis.Codice, "").Trim <> "" Then
                    intDecimali = Umis.DecimaliArrotondamento
                End If
                ' A fractional quantity is rounded to the unit's decimals, for example 12.3456
                ' with 2 decimals gives 12.35. A whole quantity such as 10.00 prints as "10".
                If (QtaToPrint - Math.Truncate(QtaToPrint) > 0) Then
                    StrQta = CStr(Math.Round(QtaToPrint, intDecimali))
                Else
                    StrQta = CStr(Math.Round(QtaToPrint, 0))
                End If
            End If


            ' Makes the separator a dot under a comma-decimal culture, so "12,35" becomes "12.35"
            ' in the barcodes.
            StrQta = StrQta.Replace(",", ".")

            ' The back-reference key is KVERS, the deposit key, for a production order, and KRIF
            ' for the other sources. Without a source neither tag is written.
            If ObjOrdPrz.Chiave > 0 Then
                Parametri &= "<KVERS>" & ObjVersamento.Chiave & "</KVERS>"
            ElseIf ObjRigaDDTFor.Chiave > 0 Then
                Parametri &= "<KRIF>" & ObjRigaDDTFor.Chiave & "</KRIF>"
            ElseIf ObjRigaOrdTer.Chiave > 0 Then
                Parametri &= "<KRIF>" & ObjRigaOrdTer.Chiave & "</KRIF>"
            ElseIf ObjRigaOrdAcq.Chiave > 0 Then
                Parametri &= "<KRIF>" & ObjRigaOrdAcq.Chiave & "</KRIF>"
            End If

            ' Serial is labels already printed plus the starting value: 3 printed from an initial
            ' 100 gives 103.
            Parametri &= "<SERIALE>" & CStr(EtichetteStampate + ValoreIniziale) & "</SERIALE>"
            If If(ObjLotto.LottoInterno, "").Trim <> "" Then
                ' Addition binds tighter than &, so the serial is summed before concatenation.
                ' Product P1, lot L9, quantity 12.5 and serial 103 give
                ' "(240)P1(10)L9(30)12.5(21)103". Without a lot the text reads "(10) (30)" with a
                ' space. BARPROD2 repeats the same value.
                Parametri &= "<BARPROD>(240)" & ObjProdotto.Codice & "(10)" & If(ObjLotto.LottoInterno, "").Trim & "(30)" & StrQta & "(21)" & EtichetteStampate + ValoreIniziale & "</BARPROD>"
                Parametri &= "<BARPROD2>(240)" & ObjProdotto.Codice & "(10)" & If(ObjLotto.LottoInterno, "").Trim & "(30)" & StrQta & "(21)" & EtichetteStampate + ValoreIniziale & "</BARPROD2>"
            Else
                Parametri &= "<BARPROD>(240)" & ObjProdotto.Codice & "(10) (30)" & StrQta & "(21)" & EtichetteStampate + ValoreIniziale & "</BARPROD>"
                Parametri &= "<BARPROD2>(240)" & ObjProdotto.Codice & "(10) (30)" & StrQta & "(21)" & EtichetteStampate + ValoreIniziale & "</BARPROD2>"
            End If
            Parametri &= "<PROGORI>" & Provenienza & "</PROGORI>"
            Parametri &= "<PWUSRINS>" & Login.Utente & "</PWUSRINS>"
            ' Product dimensions and label type come from the airp_prodotti view only when it
            ' exists in the company database. Otherwise all those tags are written empty.
            If Utility.DoesViewExists(DBMgr, "airp_prodotti") Then
                Dim StrQuery As String = "SELECT * FROM airp_prodotti WHERE CODICEPRODOTTO=?"
                Dim ObjDa As OdbcDataAdapter = New OdbcDataAdapter(StrQuery, DBMgr)
                ' ODBC uses positional "?" markers, so the product code is bound by order, not by
                ' name.
                ObjDa.SelectCommand.Parameters.AddWithValue("CODICEPRODOTTO", If(ObjProdotto.Codice, ""))
                Dim ObjDT As New DataTable
                ObjDa.Fill(ObjDT)

                Dim TR As IEnumerator = ObjDT.Rows.GetEnumerator
                ' One pass per matching view row, so several rows would append their tags more
                ' than once.
                Do While TR.MoveNext

                    ' When the deposit has a time record, only PESO is written and the loop ends.
                    ' The dimension, label-type and production tags are then left out entirely.
                    If ObjVersamento.ChiaveRilevazione > 0 Then
                        Dim ObjRilevazione As FunzioniOrdiniProduzione.RilevazioneOre
                        ObjRilevazione = ObjFunzioniOrdiniProduzione.RecuperaRilevazioneOre(DBData, DBdataTran, ObjVersamento.ChiaveRilevazione)
                        ' Weight formatted with two decimals in the current culture.
                        Parametri &= "<PESO>" & ObjRilevazione.Peso.ToString("N2") & "</PESO>"
                        Exit Do
                    End If

                    Parametri &= "<ALTEZZA>" & TR.Current("ALTEZZA") & "</ALTEZZA>"
                    Parametri &= "<LUNGHEZZA>" & TR.Current("LUNGHEZZA") & "</LUNGHEZZA>"
                    ' The GRAMMATURA column is what gets printed as SPESSORE, after any accessory
                    ' descriptions.
                    Dim StrSpessore As Object = TR.Current("GRAMMATURA")
                    ' Accessory codes are padded to two characters, so empty, "0" and "00" all
                    ' count as none. A code "3" becomes "03" and appends " + " with its
                    ' description. That text lands between the LUNGHEZZA and SPESSORE tags rather
                    ' than inside a tag.
                    If (TR.Current("CODICEA1") & "").Trim.PadLeft(2, "0") <> "00" Then
                        Parametri &= " + " & TR.Current("DESCRIZIONEA1")
                    End If
                    If (TR.Current("CODICEA2") & "").Trim.PadLeft(2, "0") <> "00" Then
                        Parametri &= " + " & TR.Current("DESCRIZIONEA2")
                    End If
                    If (TR.Current("CODICEA3") & "").Trim.PadLeft(2, "0") <> "00" Then
                        Parametri &= " + " & TR.Current("DESCRIZIONEA3")
                    End If
                    Parametri &= "<SPESSORE>" & StrSpessore & "</SPESSORE>"
                    Parametri &= "<TIPOETICHETTA>" & TR.Current("TIPOETICHETTA") & "</TIPOETICHETTA>"
                    ' Order quantity, produced quantity, order number, shift and free description
                    ' are written only for a production order.
                    If ObjOrdPrz.Chiave > 0 Then
                        Parametri &= "<QUANTITAORDINE>" & ObjOrdPrz.Quantita & "</QUANTITAORDINE>"
                        Parametri &= "<QUANTITAPRODOTTA>" & ObjProgramma.QuantitaProdotta & "</QUANTITAPRODOTTA>"
                        Parametri &= "<NUMEROORDINE>" & ObjOrdPrz.NumeroOrdine & "</NUMEROORDINE>"

                        ' TURNO reads as "dd/MM/yyyy HH:mm", then the shift, then "/" and the
                        ' program's plant.
                        Dim StrTurno As String = Date.Now.ToString("dd/MM/yyyy HH:mm") & " "

                        ' Shift by clock: 5:30–12:59 is 1°T, 13:00–20:59 is 2°T, anything else is
                        ' 3°T. For example 5:45 gives 1°T, 5:10 gives 3°T (minute under 30, hour
                        ' under 6), 6:05 gives 1°T and 21:00 gives 3°T.
                        If ((DateTime.Now.Hour >= 5 AndAlso DateTime.Now.Minute >= 30) OrElse DateTime.Now.Hour >= 6) And
                        DateTime.Now.Hour < 13 Then
                            StrTurno &= "1°T"
                        ElseIf DateTime.Now.Hour >= 13 AndAlso DateTime.Now.Hour < 21 Then
                            StrTurno &= "2°T"
                        Else
                            StrTurno &= "3°T"
                        End If
                        StrTurno &= "/" & ObjProgramma.Impianto

                        Parametri &= "<TURNO>" & StrTurno & "</TURNO>"

                        ' DESCLIBERA shows the linked sales line's DataXAppr, converted from
                        ' yyyyMMdd to dd/MM/yyyy, when that line exists and the date is valid.
                        Dim ObjRigaOrdineVendita As FunzioniOrdiniVendita.RigaOrdine = ObjFunzioniOrdiniVendita.RecuperaRigaOrdineVenditaDaOrdineProduzione(DBData, DBdataTran, ObjOrdPrz.Chiave, False)
                        If ObjRigaOrdineVendita.Chiave > 0 AndAlso Utility.IsDate(CStr(ObjRigaOrdineVendita.DataXAppr)) Then
                            Parametri &= "<DESCLIBERA>" & Date.ParseExact(CStr(ObjRigaOrdineVendita.DataXAppr), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "</DESCLIBERA>"
                        Else
                            Parametri &= "<DESCLIBERA></DESCLIBERA>"
                        End If
                    End If
                Loop
            Else
                ' Without the view, the same tags are written empty so the label still receives
                ' them.
                Parametri &= "<ALTEZZA></ALTEZZA>"
                Parametri &= "<LUNGHEZZA></LUNGHEZZA>"
                Parametri &= "<SPESSORE></SPESSORE>"
                Parametri &= "<DESCLIBERA></DESCLIBERA>"
                Parametri &= "<QUANTITAORDINE></QUANTITAORDINE>"
                Parametri &= "<QUANTITAPRODOTTA></QUANTITAPRODOTTA>"
                Parametri &= "<PESO></PESO>"
                Parametri &= "<NUMEROORDINE></NUMEROORDINE>"
                Parametri &= "<TURNO></TURNO>"
                Parametri &= "<TIPOETICHETTA></TIPOETICHETTA>"
            End If

            ' Color is an additional parameter on the product in an_prod_pa. When set, its code
            ' and its description from coro_colore are both printed. When unset, neither tag is
            ' written.
            Dim StrColore As String = CStr(ObjFunzioniParametriAggiuntivi.recuperaValoreParametro(DBData, DBdataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice, ObjProdotto.Codice, "COLORE", 1))
            If If(StrColore, "").Trim <> "" Then
                Parametri &= "<COLORE>" & StrColore & "</COLORE>"
                Parametri &= "<DESCCOLORE>" & Utility.GetCodeValue(DBMgr, "coro_colore", StrColore, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).trim & "</DESCCOLORE>"
            End If

            ' LINEATO is likewise written only when the product's additional parameter has a
            ' value.
            Dim StrLineato As String = CStr(ObjFunzioniParametriAggiuntivi.recuperaValoreParametro(DBData, DBdataTran, "an_prod_pa", FunzioniParametriAggiuntivi.keyType.codice, ObjProdotto.Codice, "LINEATO", 1))
            If If(StrLineato, "").Trim <> "" Then Parametri &= "<LINEATO>" & StrLineato & "</LINEATO>"

            If Login.GruppoAzienda = "CORO" Then
                ' CStr on the comparison prints "True" or "False", depending on whether the
                ' product's merchandise class is "EA".
                Parametri &= "<EARTHORN>" & CStr(ObjProdotto.ClasseMerceologica = "EA") & "</EARTHORN>"
            End If

            Parametri &= "</PRM>"
            ' The output parameter is assigned only here, after the closing tag.
            ParametriStampa = Parametri

            ' Closed on success as well. The Finally block closes again only when the state isn't
            ' Closed, so that second call is skipped.
            DBMgr.Close()

            Return True

        Catch ex As Exception

            ' Every failure, from missing records to parse errors, is logged with the current user
            ' and reported only as False.
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBMgr.State <> 0 Then DBMgr.Close()
        End Try
    End Function
End Class
