' Builds a CBI payment-request XML file of SEPA credit transfers, one for each selected dt_scad
' row or group of rows, all paid from one company bank account, and returns the path of the file
' it wrote. GeneraFileDistintaSEPA_Pagamento first loads the company record, its header, its
' nation and its bank. It then runs the same query twice over the selected scadenze. The first
' pass only validates each row and totals the count and amount, because the group header that
' carries those figures must be written before any transaction; the second pass writes one
' transaction per row. Caches of intestatari, nations and currencies filled in the first pass are
' reused in the second, and ValoriListaScad turns the caller's comma list of keys into query
' parameters.
Imports System.Text.RegularExpressions
Imports System.Web
Imports TelnoVan.Utility
Imports TelnoVan.TelnoVan
Imports PWPasswordManager
Imports System.Xml
Imports System.Linq

Imports PWKernel.Utility

Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Returns the full file path on success and "" on any failure. Errore and ParametroErrore
    ''' receive a code and its argument only on the failures that set them before throwing.
    ''' TotaleTransazioni receives the sum of all transaction amounts. Data is the requested
    ''' execution date as a yyyyMMdd integer, and ListaScad holds the keys in the format
    ''' ValoriListaScad accepts. ModRagg decides whether rows go out one per scadenza or are merged
    ''' into one payment per group.
    ''' </summary>
    Public Function GeneraFileDistintaSEPA_Pagamento(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, _
                                            Banca As String, Data As Integer, ListaScad As String, ByRef TotaleTransazioni As Decimal, _
                                            ByRef Errore As String, ByRef ParametroErrore As String, _
                                            ModRagg As ModalitaRaggruppamentoScad) As String
        ' Declared outside the Try so Finally can close them whichever step fails.
        Dim Writer As XmlTextWriter = Nothing
        ' The same variable holds the reader of whichever pass is running, so Finally only has to
        ' check one object.
        Dim rec As Odbc.OdbcDataReader = Nothing

        Try

            ' All helpers share this instance's Login, so every lookup below runs for the same
            ' company and user.
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim FunzioniElementi As New FunzioniElementi(Me.Login)
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Me.Login)
            Dim FunzioniWeb As New FunzioniPegasoWeb(Me.Login)
            ' The company record, its nation and its header must all exist. A missing one aborts
            ' before the writer is opened, so no file is created in that case.
            Dim AziendaRecord As FunzioniPegasoWeb.StrutturaAzienda = FunzioniWeb.RecuperaAzienda(DBSys, Me.Login.Azienda)
            If (AziendaRecord.Codice Is Nothing OrElse AziendaRecord.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaAzienda_" & Me.Login.Azienda)
            End If
            Dim Nazione As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, AziendaRecord.Nazione)
            If Nazione.Codice <= 0 Then
                Throw New Exception("er_RecuperaNazione_" & AziendaRecord.Nazione)
            End If

            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniWeb.RecuperaIntestazioneAzienda(DBSys, Me.Login.Azienda)
            If (IntestazioneAzienda.Codice Is Nothing OrElse IntestazioneAzienda.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaIntestazioneAzienda_" & Me.Login.Azienda)
            End If

            ' Caches keyed by code, so each intestatario and nation is read from the database at
            ' most once across both passes. ColleValutaFatt is handed unchanged to every
            ' CalcolaValoreSepa call.
            Dim ColleValutaFatt As New Hashtable
            Dim ColleAnagraficaIntestatario As New Hashtable
            Dim ColleAnagraficaFornitore As New Hashtable
            Dim ColleNazione As New Hashtable
            ' Seeding the cache with the company nation means an intestatario in the same nation
            ' reuses the record already loaded.
            ColleNazione.Add(AziendaRecord.Nazione, Nazione)
            ' Nazione is overwritten for every row below, so the company nation is kept here for
            ' stripping its prefix from the VAT number later.
            Dim NazioneAzienda As FunzioniAnagrafiche.Nazione = Nazione

            Dim TestataFatt As New FunzioniFattureFornitore.TestataFatturaFornitore
            Dim AnagraficaIntestatario As New FunzioniElementi.AnagraficaElementi
            Dim BancaAnagrafica As New FunzioniAnagrafiche.Banca
            Dim BancaAzienda As New FunzioniPegasoWeb.StrutturaBancaAzienda
            ' A bank code is mandatory, and a whitespace-only code counts as missing. The bank
            ' record must come back with a non-empty CodiceBanca.
            If (Banca & "").Trim <> "" Then
                BancaAzienda = FunzioniWeb.RecuperaBancaAzienda(DBSys, Banca.Trim, True)
                If (BancaAzienda.CodiceBanca Is Nothing OrElse BancaAzienda.CodiceBanca.Trim = "") Then
                    Throw New Exception("er_RecuperaBancaAzienda_" & Banca.Trim)
                End If
            Else
                Errore = "er_bancaazienda"
                ParametroErrore = Banca
                Throw New Exception("er_RecuperaBancaAzienda_" & Banca)
            End If
            ' One-based progressive number written as InstrId and inside EndToEndId; it is
            ' incremented only after a transaction has been fully written.
            Dim CounterPagamento As Integer = 1
            ' The name has minute resolution (Distinta-yyMMdd-HH.mm) and is reused as MsgId and
            ' PmtInfId. Two runs in the same minute therefore get the same identifiers and the
            ' same path.
            Dim NomeFile As String = "Distinta-" & DateTime.Now.ToString("yyMMdd-HH.mm")
            ' The file name and the .xml extension are appended directly to the folder returned by
            ' CreatePath.
            Dim PercorsoFile As String = Utility.CreatePath(TypePath.Generic, "GENERIC", "", "", 0, "") & NomeFile & ".xml"

            ' The same suffix goes into both namespaces and the schema file name, so changing it
            ' here changes all three together.
            Dim AttributoNameSpace As String = "00.04.01"
            Dim Q3 As String = "urn:CBI:xsd:CBIBdyPaymentRequest." & AttributoNameSpace
            Dim Q4 As String = "urn:CBI:xsd:CBIPaymentRequest." & AttributoNameSpace

            ' UTF8Encoding(False) writes no byte-order mark. The file is opened here, so any
            ' failure from this point on happens after the file exists.
            Writer = New XmlTextWriter(PercorsoFile, New System.Text.UTF8Encoding(False))
            Writer.Formatting = Formatting.Indented

            ' The declaration is written as-is with WriteRaw, matching the UTF-8 encoding chosen
            ' above.
            Writer.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8""?>")
            Writer.WriteStartElement("CBIBdyPaymentRequest")
            ' The root and envelope use the Q3 namespace. GrpHdr, PmtInf and each CdtTrfTxInf
            ' redeclare the default namespace as Q4 further down.
            Writer.WriteAttributeString("xmlns", Q3)
            Writer.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            Writer.WriteAttributeString("xsi:schemaLocation", Q3 & " CBIBdyPaymentRequest." & AttributoNameSpace & ".xsd")
            Dim ImportoTransazionePag As Decimal = 0
            Dim Scad As New Scadenza

            Dim myquery As String = ""
            ' Keys are parsed before any query runs. A malformed list throws inside the Try, so it
            ' ends in the Catch and the method returns "".
            Dim ValoriScad As List(Of Object) = ValoriListaScad(ListaScad)
            ' One positional placeholder per key; for example, three keys give "?,?,?".
            Dim SegnapostoScad As String = String.Join(",", Enumerable.Repeat("?", ValoriScad.Count))
            Dim CountRuota As Integer = 0
            TotaleTransazioni = 0
            ' With grouping, each result row becomes one payment and CHIAVE holds the group's keys
            ' joined by commas. IntestatarioValutaBancaClie yields one row per intestatario,
            ' currency and client bank, with the latest due date.
            ' IntestatarioValutaBancaClieDataScad also splits by due date. With No, SELECT *
            ' returns one row per scadenza.
            If (ModRagg <> ModalitaRaggruppamentoScad.No) Then
                myquery = "SELECT  INTESTATARIO,VALUTA,BANCACLIENTE,"
                If (ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClie) Then
                    myquery += "MAX(DATASCADENZA) AS DATASCADENZA "
                ElseIf (ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad) Then
                    myquery += "DATASCADENZA "
                End If
                myquery += "," & Utility.SQL_GroupConcat("CHIAVE", ",") & " as CHIAVE"
            Else
                myquery = "SELECT * "
            End If
            ' Rows with no company, an empty company or the logged-in company all pass the DITTA
            ' filter. Its placeholder comes before the key placeholders.
            myquery += String.Concat(" FROM dt_scad WHERE (DITTA Is NULL Or DITTA='' OR DITTA=?) AND CHIAVE IN (", SegnapostoScad, ")")
            If (ModRagg <> ModalitaRaggruppamentoScad.No) Then
                myquery += " GROUP BY INTESTATARIO,VALUTA,BANCACLIENTE"
                If (ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad) Then
                    myquery += ",DATASCADENZA"
                End If
            End If

            ' ODBC binds parameters by position, so DITTA must be added first and the keys in
            ' placeholder order; the names given here play no part in binding.
            Dim mycommand As New Odbc.OdbcCommand(myquery, DBDataRead)
            mycommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For i As Integer = 0 To ValoriScad.Count - 1
                mycommand.Parameters.AddWithValue("@CHIAVE" & i, ValoriScad(i))
            Next
            rec = mycommand.ExecuteReader()
            ' First pass: nothing is written. It validates every row, fills the caches, and
            ' accumulates the count and total the header needs.
            Do While rec.Read()
                ' A row with a blank intestatario aborts the whole file rather than being skipped.
                If (rec("INTESTATARIO") & "").Trim <> "" Then
                    If (ColleAnagraficaIntestatario.ContainsKey((rec("INTESTATARIO") & "").Trim)) Then
                        AnagraficaIntestatario = CType(ColleAnagraficaIntestatario((rec("INTESTATARIO") & "").Trim), FunzioniElementi.AnagraficaElementi)
                    Else
                        ' Loaded intestatari are cached under the trimmed code, so later rows and
                        ' the second pass reuse the same record.
                        AnagraficaIntestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, (rec("INTESTATARIO") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                        If (AnagraficaIntestatario.Codice Is Nothing OrElse AnagraficaIntestatario.Codice.Trim = "") Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & (rec("INTESTATARIO") & "").Trim)
                        End If
                        ColleAnagraficaIntestatario.Add((rec("INTESTATARIO") & "").Trim, AnagraficaIntestatario)
                    End If
                Else
                    Errore = "er_intestatarioscadenza"
                    ParametroErrore = rec("INTESTATARIO")
                    Throw New Exception("er_Intestatario_Scadenza_" & rec("INTESTATARIO"))
                End If
                ' The intestatario must have a positive nation code. Unknown codes are loaded once
                ' and cached, and an unresolvable code aborts.
                If (AnagraficaIntestatario.Nazione > 0) Then
                    If (ColleNazione.ContainsKey(AnagraficaIntestatario.Nazione)) Then
                        Nazione = ColleNazione(AnagraficaIntestatario.Nazione)
                    Else
                        Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, AnagraficaIntestatario.Nazione)
                        If (Nazione.Codice <= 0) Then
                            Throw New Exception("er_RecuperaNazione_" & AnagraficaIntestatario.Nazione)
                        End If
                        ColleNazione.Add(AnagraficaIntestatario.Nazione, Nazione)
                    End If
                Else
                    Errore = "er_nazionefornitore"
                    ParametroErrore = rec("INTESTATARIO")
                    Throw New Exception("er_Nazione_Fornitore_" & rec("INTESTATARIO"))
                End If

                ' Reset before each call so one row's amount cannot carry into the next.
                ImportoTransazionePag = 0
                ' CHIAVE is passed as it stands, which in grouped modes is the comma list of keys,
                ' along with the requested date. An empty causale is passed because this pass
                ' writes no text.
                If Not CalcolaValoreSepa(DBDataRead, Nothing, Data, (rec("CHIAVE") & "").trim, ImportoTransazionePag, ColleValutaFatt, "", False) Then
                    Throw New Exception("er_CalcolaValoreSepa_" & (rec("CHIAVE") & "").trim)
                End If

                ' Negative amounts abort. A zero amount is accepted on a single row, but the total
                ' must still end up positive.
                If ImportoTransazionePag < 0 Then
                    Errore = "er_importoscadenza"
                    ParametroErrore = rec("INTESTATARIO")
                    Throw New Exception("er_importoscadenza_" & rec("INTESTATARIO"))
                End If

                ' For example, two rows of 10.00 and 5.50 leave CountRuota at 2 and
                ' TotaleTransazioni at 15.50, which become NbOfTxs and CtrlSum.
                CountRuota = CountRuota + 1
                TotaleTransazioni = TotaleTransazioni + ImportoTransazionePag

            Loop
            rec.Close()
            ' No matching rows, or a total of zero or less, aborts after the root element has
            ' already been started.
            If CountRuota = 0 Then
                Errore = "er_nessunascadenza"
                Throw New Exception("er_nessunascadenza")
            End If

            If TotaleTransazioni <= 0 Then
                Errore = "er_totaletransazioni"
                Throw New Exception("er_totaletransazioni")
            End If

            ' The header is written only now because XmlTextWriter is forward-only, and NbOfTxs
            ' and CtrlSum must precede the transactions.
            Writer.WriteStartElement("CBIEnvelPaymentRequest")
            Writer.WriteStartElement("CBIPaymentRequest")
            Writer.WriteStartElement("GrpHdr")
            Writer.WriteAttributeString("xmlns", Q4)
            Writer.WriteStartElement("MsgId")
            Writer.WriteRaw((NomeFile & "").Trim)
            Writer.WriteEndElement()
            Writer.WriteStartElement("CreDtTm")
            ' The quoted literals keep the separators independent of culture, and K appends the
            ' local time-zone offset.
            Writer.WriteRaw(DateTime.Now.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ssK"))
            Writer.WriteEndElement()
            Writer.WriteStartElement("NbOfTxs")
            ' The second pass must produce the same number of rows for this figure to match. That
            ' holds only while dt_scad and the key list are unchanged between the two queries.
            Writer.WriteRaw(CountRuota)
            Writer.WriteEndElement()
            Writer.WriteStartElement("CtrlSum")
            ' Two decimals and a decimal point, whatever the current culture, e.g. 1234.5 →
            ' "1234.50".
            Writer.WriteRaw(Decimal.Parse(TotaleTransazioni).ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
            Writer.WriteEndElement()

            Writer.WriteStartElement("InitgPty")
            ' The ordering party name is filtered through ValidateString and cut to 70 characters.
            ' It is reused as the Dbtr name below.
            Dim RagioneSocialeOrdinante As String = Utility.ValidateString(IntestazioneAzienda.RagioneSociale, MatchType.Urbano).Trim
            Writer.WriteStartElement("Nm")
            If (RagioneSocialeOrdinante & "").Trim.Length > 70 Then
                Writer.WriteRaw(RagioneSocialeOrdinante.Trim.Substring(0, 70))
            Else
                Writer.WriteRaw(RagioneSocialeOrdinante.Trim)
            End If

            Writer.WriteEndElement()
            Writer.WriteStartElement("Id")
            Writer.WriteStartElement("OrgId")
            Writer.WriteStartElement("Othr")
            ' When the bank has a CUC, it must be exactly 8 characters after trimming and is
            ' written uppercased with issuer CBI. Otherwise the company's fiscal identifier is
            ' written with issuer ADE.
            If (BancaAzienda.CUC & "").Trim <> "" Then
                If (BancaAzienda.CUC & "").Trim.Length <> 8 Then
                    Errore = "er_cucbancaazienda"
                    ParametroErrore = BancaAzienda.CodiceBanca
                    Throw New Exception("er_cucbancaazienda_" & BancaAzienda.CodiceBanca)
                End If
                Writer.WriteStartElement("Id")
                Writer.WriteRaw((BancaAzienda.CUC & "").Trim.ToUpper)
                Writer.WriteEndElement()
                Writer.WriteStartElement("Issr")
                Writer.WriteRaw("CBI")
                Writer.WriteEndElement()
            Else
                Writer.WriteStartElement("Id")
                If (AziendaRecord.PartitaIva & "").Trim <> "" Then
                    ' The VAT number is trimmed and uppercased, every occurrence of the company
                    ' nation's two-letter prefix is removed, and the result is left-padded with
                    ' zeros to 11 characters. For example, "IT01234567890" with prefix "IT" gives
                    ' "01234567890", and "1234567" gives "00001234567". Longer values are not cut.
                    Writer.WriteRaw((AziendaRecord.PartitaIva & "").Trim.ToUpper.Replace((NazioneAzienda.PrefissoNazione2 & "").Trim, "").PadLeft(11, "0"))
                ElseIf (AziendaRecord.CodiceFiscale & "").Trim <> "" Then
                    Writer.WriteRaw((AziendaRecord.CodiceFiscale & "").Trim.ToUpper)
                Else
                    Errore = "er_coordinatafiscaleazienda"
                    ParametroErrore = AziendaRecord.Codice
                    Throw New Exception("er_coordinatafiscaleazienda_" & AziendaRecord.Codice)
                End If
                Writer.WriteEndElement()
                Writer.WriteStartElement("Issr")
                Writer.WriteRaw("ADE")
                Writer.WriteEndElement()
            End If
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()

            Writer.WriteEndElement()
            Writer.WriteEndElement()
            ' A single PmtInf block holds every transaction, so all of them share one debtor
            ' account and one execution date.
            Writer.WriteStartElement("PmtInf")
            Writer.WriteAttributeString("xmlns", Q4)
            Writer.WriteStartElement("PmtInfId")
            Writer.WriteRaw((NomeFile & "").Trim)
            Writer.WriteEndElement()

            ' Payment method, instruction priority and service level are fixed values, not taken
            ' from the data.
            Writer.WriteStartElement("PmtMtd")
            Writer.WriteRaw("TRF")
            Writer.WriteEndElement()
            Writer.WriteStartElement("PmtTpInf")
            Writer.WriteStartElement("InstrPrty")
            Writer.WriteRaw("NORM")
            Writer.WriteEndElement()
            Writer.WriteStartElement("SvcLvl")
            Writer.WriteStartElement("Cd")
            Writer.WriteRaw("SEPA")
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()

            ' Data must pass Utility.IsDate. It is then parsed as yyyyMMdd and rewritten as
            ' yyyy-MM-dd. A failure here comes after the header is written but still ends in "".
            If (Utility.IsDate(Data)) Then
                Writer.WriteStartElement("ReqdExctnDt")
                Writer.WriteStartElement("Dt")
                Writer.WriteRaw(Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyy-MM-dd"))
                Writer.WriteEndElement()
            Else
                Errore = "er_data"
                Throw New Exception("er_data")
            End If
            Writer.WriteEndElement()
            Writer.WriteStartElement("Dbtr")
            Writer.WriteStartElement("Nm")
            If (RagioneSocialeOrdinante & "").Trim.Length > 70 Then
                Writer.WriteRaw((RagioneSocialeOrdinante & "").Trim.Substring(0, 70))
            Else
                Writer.WriteRaw((RagioneSocialeOrdinante & "").Trim)
            End If
            Writer.WriteEndElement()
            ' Postal address of the company. Street and postcode are optional and cut to 70 and 16
            ' characters; town (cut to 35) and country are required.
            Writer.WriteStartElement("PstlAdr")
            Writer.WriteStartElement("AdrTp")
            Writer.WriteStartElement("Cd")
            Writer.WriteRaw("ADDR")
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            ' If ValidateString filters the street down to nothing, the StrtNm element is left out
            ' rather than written empty.
            Dim IndirizzoAzienda As String = Utility.ValidateString((AziendaRecord.Indirizzo & "").Trim, MatchType.AlfaNumericoEstesoDichiarazione)

            If IndirizzoAzienda.Trim <> "" Then
                Writer.WriteStartElement("StrtNm")
                If IndirizzoAzienda.Trim.Length > 70 Then
                    Writer.WriteRaw(IndirizzoAzienda.Trim.Substring(0, 70))
                Else
                    Writer.WriteRaw(IndirizzoAzienda.Trim)
                End If
                Writer.WriteEndElement()
            End If
            If Not (AziendaRecord.Cap & "").Trim = "" Then
                Writer.WriteStartElement("PstCd")
                If (AziendaRecord.Cap & "").Trim.Length > 16 Then
                    Writer.WriteRaw((AziendaRecord.Cap & "").Trim.Substring(0, 16))
                Else
                    Writer.WriteRaw((AziendaRecord.Cap & "").Trim)
                End If
                Writer.WriteEndElement()
            End If

            Dim CittaAzienda As String = Utility.ValidateString((AziendaRecord.Citta & "").Trim, MatchType.AlfaNumericoEstesoDichiarazione)
            If CittaAzienda <> "" Then
                Writer.WriteStartElement("TwnNm")
                If CittaAzienda.Trim.Length > 35 Then
                    Writer.WriteRaw(CittaAzienda.Trim.Substring(0, 35))
                Else
                    Writer.WriteRaw(CittaAzienda.Trim)
                End If
                Writer.WriteEndElement()
            Else
                Errore = "er_cittaazienda"
                Throw New Exception("er_cittaazienda")
            End If

            ' The nation code is checked as text for non-emptiness, then the nation is reloaded to
            ' read its ISO3166 code. A missing record or an empty ISO code aborts.
            Dim PaeseDittaMitt As String = Utility.ValidateString((AziendaRecord.Nazione & "").Trim, MatchType.AlfaNumericoEstesoDichiarazione)

            If PaeseDittaMitt <> "" Then
                Dim Naz As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, AziendaRecord.Nazione)
                If Naz.Codice <= 0 Then
                    Errore = "er_nazioneazienda"
                    Throw New Exception("er_nazioneazienda")
                End If
                If (Naz.ISO3166 & "").Trim = "" Then
                    Errore = "er_isonazioneazienda"
                    Throw New Exception("er_isonazioneazienda")
                End If
                Writer.WriteStartElement("Ctry")
                Writer.WriteRaw(Naz.ISO3166)
                Writer.WriteEndElement()
            Else
                Errore = "er_nazioneazienda"
                Throw New Exception("er_nazioneazienda")
            End If
            Writer.WriteEndElement()
            ' The debtor identifier follows the same VAT-or-fiscal-code rule as InitgPty, but the
            ' issuer here is always ADE, even when a CUC was used above.
            Writer.WriteStartElement("Id")
            Writer.WriteStartElement("OrgId")
            Writer.WriteStartElement("Othr")
            Writer.WriteStartElement("Id")
            If (AziendaRecord.PartitaIva & "").Trim <> "" Then
                Writer.WriteRaw((AziendaRecord.PartitaIva & "").Trim.ToUpper.Replace((NazioneAzienda.PrefissoNazione2 & "").Trim, "").PadLeft(11, "0"))
            ElseIf (AziendaRecord.CodiceFiscale & "").Trim <> "" Then
                Writer.WriteRaw((AziendaRecord.CodiceFiscale & "").Trim.ToUpper)
            Else
                Errore = "er_coordinatafiscaleazienda"
                ParametroErrore = AziendaRecord.Codice
                Throw New Exception("er_coordinatafiscaleazienda_" & AziendaRecord.Codice)
            End If
            Writer.WriteEndElement()
            Writer.WriteStartElement("Issr")
            Writer.WriteRaw("ADE")
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteStartElement("DbtrAcct")
            Writer.WriteStartElement("Id")
            Writer.WriteStartElement("IBAN")
            ' The company IBAN is required and written trimmed, with no further checks at this
            ' point.
            If (BancaAzienda.Iban & "").Trim <> "" Then
                Writer.WriteRaw((BancaAzienda.Iban & "").Trim)
            Else
                Errore = "er_ibanbancaazienda"
                ParametroErrore = BancaAzienda.CodiceBanca
                Throw New Exception("er_IBAN_BancaAzienda_" & BancaAzienda.CodiceBanca)
            End If

            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteStartElement("DbtrAgt")
            Writer.WriteStartElement("FinInstnId")
            Writer.WriteStartElement("ClrSysMmbId")
            Writer.WriteStartElement("MmbId")
            Dim tCin As String = ""
            Dim tAbi As String = ""
            Dim tCab As String = ""
            Dim tConto As String = ""
            ' The ABI is derived from the company IBAN by CalcoloCoordinateBancaDaIBAN. CIN, CAB
            ' and account number are extracted but not written. A parse failure or an empty ABI
            ' aborts.
            If Not Utility.CalcoloCoordinateBancaDaIBAN((BancaAzienda.Iban & "").Trim, tCin, tAbi, tCab, tConto) Then
                Throw New Exception("er_IBAN_" & (BancaAzienda.Iban & "").Trim)
            End If
            If (tAbi & "").Trim <> "" Then
                Writer.WriteRaw((tAbi & "").Trim)
            Else
                Errore = "er_abibancaazienda"
                ParametroErrore = BancaAzienda.CodiceBanca
                Throw New Exception("er_abibancaazienda_" & BancaAzienda.CodiceBanca)
            End If
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            ' The charge-bearer code is fixed.
            Writer.WriteStartElement("ChrgBr")
            Writer.WriteRaw("SLEV")
            Writer.WriteEndElement()

            Dim CausaleSca As String = ""

            ' The second pass rebuilds exactly the same query and parameters. Both copies must be
            ' kept in step, or the header count and total will not describe the transactions
            ' written.
            If (ModRagg <> ModalitaRaggruppamentoScad.No) Then
                myquery = "SELECT  INTESTATARIO,VALUTA,BANCACLIENTE,"
                If (ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClie) Then
                    myquery += "MAX(DATASCADENZA) AS DATASCADENZA "
                ElseIf (ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad) Then
                    myquery += "DATASCADENZA "
                End If
                myquery += "," & Utility.SQL_GroupConcat("CHIAVE", ",") & " as CHIAVE"
            Else
                myquery = "SELECT * "
            End If
            myquery += String.Concat(" FROM dt_scad WHERE (DITTA Is NULL Or DITTA='' OR DITTA=?) AND CHIAVE IN (", SegnapostoScad, ")")
            If (ModRagg <> ModalitaRaggruppamentoScad.No) Then
                myquery += " GROUP BY INTESTATARIO,VALUTA,BANCACLIENTE"
                If (ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad) Then
                    myquery += ",DATASCADENZA"
                End If
            End If
            mycommand = New Odbc.OdbcCommand(myquery, DBDataRead)
            mycommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For i As Integer = 0 To ValoriScad.Count - 1
                mycommand.Parameters.AddWithValue("@CHIAVE" & i, ValoriScad(i))
            Next
            rec = mycommand.ExecuteReader()
            ' Second pass: the same checks run again, mostly as cache hits, and one CdtTrfTxInf is
            ' written per row.
            Do While rec.Read()
                If (rec("INTESTATARIO") & "").Trim <> "" Then
                    If (ColleAnagraficaIntestatario.ContainsKey((rec("INTESTATARIO") & "").Trim)) Then
                        AnagraficaIntestatario = CType(ColleAnagraficaIntestatario((rec("INTESTATARIO") & "").Trim), FunzioniElementi.AnagraficaElementi)
                    Else
                        AnagraficaIntestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, (rec("INTESTATARIO") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                        If (AnagraficaIntestatario.Codice Is Nothing OrElse AnagraficaIntestatario.Codice.Trim = "") Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & (rec("INTESTATARIO") & "").Trim)
                        End If
                        ColleAnagraficaIntestatario.Add((rec("INTESTATARIO") & "").Trim, AnagraficaIntestatario)
                    End If
                Else
                    Errore = "er_intestatarioscadenza"
                    ParametroErrore = rec("INTESTATARIO")
                    Throw New Exception("er_intestatarioscadenza_" & rec("INTESTATARIO"))
                End If
                If (AnagraficaIntestatario.Nazione > 0) Then
                    If (ColleNazione.ContainsKey(AnagraficaIntestatario.Nazione)) Then
                        Nazione = ColleNazione(AnagraficaIntestatario.Nazione)
                    Else
                        Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, AnagraficaIntestatario.Nazione)
                        If (Nazione.Codice <= 0) Then
                            Throw New Exception("er_RecuperaNazione_" & AnagraficaIntestatario.Nazione)
                        End If
                        ColleNazione.Add(AnagraficaIntestatario.Nazione, Nazione)
                    End If
                Else
                    Errore = "er_nazionefornitore"
                    ParametroErrore = AnagraficaIntestatario.Codice
                    Throw New Exception("er_nazionefornitore_" & AnagraficaIntestatario.Codice)
                End If
                ImportoTransazionePag = 0
                ' Reset for each row so one row's remittance text cannot reach the next. Whatever
                ' CausaleSca holds after the call becomes the Ustrd text.
                CausaleSca = ""
                If Not CalcolaValoreSepa(DBDataRead, Nothing, Data, (rec("CHIAVE") & "").trim, ImportoTransazionePag, ColleValutaFatt, CausaleSca, False) Then
                    Throw New Exception("er_CalcolaValoreSepa_" & (rec("CHIAVE") & "").trim)
                End If
                If ImportoTransazionePag < 0 Then
                    Errore = "er_importoscadenza"
                    ParametroErrore = rec("INTESTATARIO")
                    Throw New Exception("er_importoscadenza_" & rec("INTESTATARIO"))
                End If
                ' Each transaction redeclares Q4 as its default namespace, like GrpHdr and PmtInf.
                Writer.WriteStartElement("CdtTrfTxInf")
                Writer.WriteAttributeString("xmlns", Q4)
                Writer.WriteStartElement("PmtId")
                Writer.WriteStartElement("InstrId")
                Writer.WriteRaw(CounterPagamento)
                Writer.WriteEndElement()

                Writer.WriteStartElement("EndToEndId")
                ' For example, counter 7 gives the file name followed by "-0007". Counters above
                ' 9999 simply produce longer suffixes.
                Writer.WriteRaw((NomeFile & "").Trim & "-" & CounterPagamento.ToString.PadLeft(4, "0"))
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                Writer.WriteStartElement("PmtTpInf")
                Writer.WriteStartElement("CtgyPurp")
                Writer.WriteStartElement("Cd")
                ' The category purpose code is fixed for every transaction.
                Writer.WriteRaw("SUPP")
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                Writer.WriteStartElement("Amt")
                Writer.WriteStartElement("InstdAmt")
                ' The currency attribute is always EUR, whatever the VALUTA column holds.
                Writer.WriteAttributeString("Ccy", "EUR")
                Writer.WriteRaw(Decimal.Parse(ImportoTransazionePag).ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                ' Nazione now holds this row's creditor nation. When its code is anything other
                ' than 82, a BIC is required and a regulatory-reporting block is added; when it is
                ' 82, both are omitted.
                If (Nazione.Codice <> 82) Then
                    Writer.WriteStartElement("CdtrAgt")
                    Writer.WriteStartElement("FinInstnId")
                    Writer.WriteStartElement("BICFI")
                    If (AnagraficaIntestatario.AttributiFinanziari.BicSwift & "").Trim <> "" Then
                        Writer.WriteRaw((AnagraficaIntestatario.AttributiFinanziari.BicSwift & "").Trim)
                    Else
                        Errore = "er_bicfornitore"
                        ParametroErrore = AnagraficaIntestatario.Codice
                        Throw New Exception("er_bicfornitore_" & AnagraficaIntestatario.Codice)
                    End If
                    Writer.WriteEndElement()
                    Writer.WriteEndElement()
                    Writer.WriteEndElement()
                End If
                Writer.WriteStartElement("Cdtr")
                Writer.WriteStartElement("Nm")

                ' The creditor name is filtered through ValidateString, must not be empty, and is
                ' cut to 70 characters.
                Dim RagioneSociale As String = Utility.ValidateString((AnagraficaIntestatario.RagioneSociale & "").Trim, MatchType.AlfaNumericoEstesoDichiarazione)

                If (RagioneSociale & "").Trim <> "" Then
                    If (RagioneSociale & "").Trim.Length > 70 Then
                        Writer.WriteRaw((RagioneSociale & "").Trim.Substring(0, 70))
                    Else
                        Writer.WriteRaw((RagioneSociale & "").Trim)
                    End If
                Else
                    Errore = "er_ragionesocialefornitore"
                    ParametroErrore = AnagraficaIntestatario.Codice
                    Throw New Exception("er_ragionesocialefornitore_" & AnagraficaIntestatario.Codice)
                End If

                Writer.WriteEndElement()
                Writer.WriteEndElement()
                Writer.WriteStartElement("CdtrAcct")
                Writer.WriteStartElement("Id")
                Writer.WriteStartElement("IBAN")
                ' The creditor IBAN is accepted only if a financial-attributes record exists
                ' (Codice > 0) and the value is non-empty with no hyphen or space. It is written
                ' trimmed, with no other validation.
                If (AnagraficaIntestatario.AttributiFinanziari.Codice > 0 AndAlso (AnagraficaIntestatario.AttributiFinanziari.IBAN & "").Trim <> "" AndAlso (AnagraficaIntestatario.AttributiFinanziari.IBAN & "").Trim.IndexOf("-") = -1 AndAlso (AnagraficaIntestatario.AttributiFinanziari.IBAN & "").Trim.IndexOf(" ") = -1) Then
                    Writer.WriteRaw((AnagraficaIntestatario.AttributiFinanziari.IBAN & "").Trim)
                Else
                    Errore = "er_ibanfornitore"
                    ParametroErrore = AnagraficaIntestatario.Codice
                    Throw New Exception("er_ibanfornitore_" & AnagraficaIntestatario.Codice)
                End If
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                If (Nazione.Codice <> 82) Then
                    Writer.WriteStartElement("RgltryRptg")
                    Writer.WriteStartElement("DbtCdtRptgInd")
                    Writer.WriteRaw("DEBT")
                    Writer.WriteEndElement()
                    Writer.WriteStartElement("Dtls")
                    Writer.WriteStartElement("Cd")
                    Writer.WriteRaw("INF")
                    Writer.WriteEndElement()
                    Writer.WriteStartElement("Amt")
                    Writer.WriteAttributeString("Ccy", "EUR")
                    ' The reported amount repeats the instructed amount, and Inf is always 35
                    ' spaces.
                    Writer.WriteRaw(Decimal.Parse(ImportoTransazionePag).ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
                    Writer.WriteEndElement()
                    Writer.WriteStartElement("Inf")
                    Writer.WriteRaw("".PadLeft(35, " "))
                    Writer.WriteEndElement()
                    Writer.WriteEndElement()
                    Writer.WriteEndElement()
                End If
                ' Ustrd is written with WriteString, which escapes characters such as & and <; the
                ' elements above use WriteRaw, which writes text as-is. The trimmed causale is cut
                ' to 140 characters.
                Writer.WriteStartElement("RmtInf")
                Writer.WriteStartElement("Ustrd")
                Dim Causale As String = CausaleSca
                If ((Causale & "").Trim.Length > 140) Then
                    Writer.WriteString((Causale & "").Trim.Substring(0, 140))
                Else
                    Writer.WriteString((Causale & "").Trim)
                End If
                Writer.WriteEndElement()
                Writer.WriteEndElement()
                Writer.WriteEndElement()

                CounterPagamento = CounterPagamento + 1

            Loop
            rec.Close()
            ' These close PmtInf, CBIPaymentRequest, CBIEnvelPaymentRequest and the root, in that
            ' order. Flush and Close run before the path is returned, so the caller gets a
            ' finished file.
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.Flush()
            Writer.Close()
            Return PercorsoFile
        Catch ex As Exception
            ' Every exception, including the ArgumentException from ValoriListaScad, is logged
            ' with the user and turned into "". Errore keeps whatever was set before the throw.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Finally runs after a successful return too; the WriteState and IsClosed checks stop
            ' the writer and reader from being closed twice.
            If Writer IsNot Nothing AndAlso Writer.WriteState <> WriteState.Closed Then Writer.Close()
            If rec IsNot Nothing AndAlso Not rec.IsClosed Then rec.Close()
        End Try
    End Function

    ''' <summary>
    ''' Splits the caller's list on commas and trims each element. A single-quoted element becomes a
    ''' string with doubled quotes collapsed; otherwise the element must be a signed integer and
    ''' becomes a Long, and anything else raises ArgumentException. For example, "'A''B', 12, -3"
    ''' gives "A'B", 12 and -3. Because every comma splits, a quoted value cannot contain a comma. A
    ''' null or empty list yields one empty element, which throws.
    ''' </summary>
    Private Function ValoriListaScad(ListaScad As String) As List(Of Object)
        Dim Valori As New List(Of Object)
        For Each Elemento As String In (ListaScad & "").Split(","c)
            Dim Valore As String = Elemento.Trim
            Dim Numero As Long
            ' The length check stops a lone "'" from counting as quoted. "''" becomes an empty
            ' string.
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Valori.Add(Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            ElseIf Long.TryParse(Valore, System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, Numero) Then
                Valori.Add(Numero)
            Else
                Throw New ArgumentException("er_ListaScad")
            End If
        Next
        Return Valori
    End Function

End Class
