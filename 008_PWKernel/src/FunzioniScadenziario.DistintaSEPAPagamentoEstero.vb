' Writes a CBI cross-border credit-transfer request as an XML file, with one transfer per selected
' scadenza row (or per group of rows), and returns the file path, or "" on any failure. The
' caller's comma-separated key list becomes positional ODBC parameters, and the same dt_scad query
' runs twice. The first pass validates each creditor and sums the amounts into NbOfTxs and
' CtrlSum. The header and debtor blocks are then written, and the second pass writes one
' CdtTrfTxInf per row. Creditor, nation and invoice caches are shared by both passes, so the
' second pass mostly reuses the lookups of the first.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Xml
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.Utility
Imports TelnoVan.Extensions

Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Turns the caller's comma-separated key list into plain values for parameter binding. Each
    ''' element is trimmed. A value wrapped in single quotes loses them, and any doubled quote
    ''' inside becomes one quote. For example, "'A1', 'B''2',,x" gives A1, B'2 and x. Blank elements
    ''' are dropped, so an empty or Nothing list gives an empty list.
    ''' </summary>
    Private Shared Function ElencoChiaviScadenze(Lista As String) As List(Of String)
        Dim Chiavi As New List(Of String)
        ' Concatenating with "" turns Nothing into an empty string, so Split never receives a null
        ' reference.
        For Each Elemento As String In (Lista & "").Split(","c)
            Dim Chiave As String = Elemento.Trim
            ' The length check of at least 2 keeps a lone "'" from being treated as both the
            ' opening and the closing quote.
            If Chiave.Length >= 2 AndAlso Chiave.StartsWith("'") AndAlso Chiave.EndsWith("'") Then
                Chiave = Chiave.Substring(1, Chiave.Length - 2).Replace("''", "'")
            End If
            ' A quoted empty value such as '' becomes "" here and is skipped like a blank element.
            If Chiave <> "" Then Chiavi.Add(Chiave)
        Next
        Return Chiavi
    End Function

    ''' <summary>
    ''' Returns the full path of the generated XML, or "" after logging when any step throws.
    ''' TotaleTransazioni receives the control sum computed in the first pass. Errore and
    ''' ParametroErrore get a short code and the offending key for many validation failures. Some
    ''' throws, such as a failed cache lookup or an unparsable debtor IBAN, leave both of them
    ''' unchanged. Data is the requested execution date as a yyyyMMdd Integer.
    ''' </summary>
    Public Function GeneraFileDistintaSEPA_Pagamento_Estero(ByRef DBDataRead As OdbcConnection, ByRef DBSys As OdbcConnection, _
                                                            Banca As String, Data As Integer, ListaScad As String, ByRef TotaleTransazioni As Decimal, _
                                                            ByRef Errore As String, ByRef ParametroErrore As String, _
                                                            ModRagg As ModalitaRaggruppamentoScad) As String
        Dim NomeFile As String
        Dim xmlSct As XmlTextWriter = Nothing
        Dim RdrScad As OdbcDataReader = Nothing
        Try

            Dim FunAnag As New FunzioniAnagrafiche(Login)
            Dim FunElem As New FunzioniElementi(Login)
            Dim FnFatt As New FunzioniFattureFornitore(Login)
            Dim FunPW As New FunzioniPegasoWeb(Login)

            'Carico l'azienda
            Dim Azi As FunzioniPegasoWeb.StrutturaAzienda = FunPW.RecuperaAzienda(DBSys, Login.Azienda)
            ' A blank company code from the lookup counts as "not found" and aborts before any
            ' file is created.
            If Trim(Azi.Codice) = "" Then Throw New Exception("er_RecuperaAzienda_" & Login.Azienda)

            ' AziNazione starts as the company's nation. Both scadenza loops later overwrite it
            ' with the current creditor's nation, so the debtor block below fetches the company
            ' nation again instead of using this variable.
            Dim AziNazione As FunzioniAnagrafiche.Nazione = FunAnag.RecuperaNazione(DBDataRead, Azi.Nazione)
            If AziNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & Azi.Nazione)
            ' This two-letter prefix is removed from the VAT number wherever the company fiscal ID
            ' is written.
            Dim PrefissoNazioneAzienda As String = Trim(AziNazione.PrefissoNazione2)
            Dim AziIntestazione As FunzioniPegasoWeb.IntestazioneAzienda = FunPW.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If Trim(AziIntestazione.Codice) = "" Then Throw New Exception("er_RecuperaIntestazioneAzienda_" & Login.Azienda)


            'LISTE PER OTTIMIZZAZIONI
            Dim ListaFattureCache As New Hashtable, ListaAnagrafiche As New Hashtable, ListaTipiPag As New Hashtable, ListaNazioni As New Hashtable
            ' Seeding the nation cache with the company nation saves a query for creditors who
            ' share it.
            ListaNazioni.Add(Azi.Nazione, AziNazione)

            ' These start as empty instances and are replaced by lookups. AnagElementi keeps the
            ' last creditor loaded, shared across loop iterations.
            Dim BancaAzi As New FunzioniPegasoWeb.StrutturaBancaAzienda
            Dim AnagElementi As New FunzioniElementi.AnagraficaElementi
            Dim TestataFatt As New FunzioniFattureFornitore.TestataFatturaFornitore
            Dim BancaStr As New FunzioniAnagrafiche.Banca

            '********************************************************
            '****CARICO DATI BANCA AZIENDA                         ***
            '********************************************************
            If Trim(Banca) <> "" Then
                'esiste riferimento alla banca
                BancaAzi = FunPW.RecuperaBancaAzienda(DBSys, Trim(Banca), True)
                ' An unknown bank code and a blank bank parameter both abort. Only the blank case
                ' fills Errore and ParametroErrore.
                If Trim(BancaAzi.CodiceBanca) = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & Trim(Banca))
            Else
                Errore = "er_bancaazienda"
                ParametroErrore = Banca
                Throw New Exception("er_RecuperaBancaAzienda_" & Banca)
            End If

            ' This is the one-based transaction counter used in InstrId and EndToEndId. It is
            ' advanced only after a transaction has been fully written.
            Dim ProgrRec As Integer = 1


            ' Nome has minute resolution ("yyMMdd-HH.mm"), so two runs within the same minute
            ' produce the same file name. It is also reused as MsgId, PmtInfId and the EndToEndId
            ' prefix.
            Dim Nome As String = "Distinta-" & Date.Now.ToString("yyMMdd-HH.mm")

            NomeFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaGenerica, "GENERIC", "", "", 0, "") & Nome & ".xml"

            'VERSIONE
            Dim Versione As String = "00.01.01"
            ' Both namespaces embed Versione. The document namespace goes on the root, and the
            ' message namespace is redeclared as the default on GrpHdr, PmtInf and every
            ' CdtTrfTxInf.
            Dim NamespaceDoc As String = "urn:CBI:xsd:CBIBdyCrossBorderPaymentRequest." & Versione
            Dim NamespaceMsg As String = "urn:CBI:xsd:CBICrossBorderPaymentRequestLogMsg." & Versione

            ' XmlTextWriter creates the file, or truncates an existing one, at this point. The
            ' file therefore exists on disk before any scadenza has been validated.
            ' UTF8Encoding(False) suppresses the byte-order mark.
            xmlSct = New XmlTextWriter(NomeFile, New System.Text.UTF8Encoding(False))
            xmlSct.Formatting = Formatting.Indented

            ' The declaration is emitted with WriteRaw, so its text is exactly this string.
            ' WriteRaw writes without escaping, and the same holds for every value below written
            ' with WriteRaw, unlike the WriteString calls used for TwnNm and Ustrd.
            xmlSct.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8""?>")
            xmlSct.WriteStartElement("CBIBdyCrossBorderPaymentRequest")
            ' An attribute named "xmlns" makes NamespaceDoc the default namespace of the root and
            ' of the elements under it.
            xmlSct.WriteAttributeString("xmlns", NamespaceDoc)
            xmlSct.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            xmlSct.WriteAttributeString("xsi:schemaLocation", NamespaceDoc & " CBIBdyCrossBorderPaymentRequest." & Versione & ".xsd")


            ' TotaleRibaBanco holds the amount of the current row only. Each loop resets it before
            ' every CalcolaValoreSepa call.
            Dim TotaleRibaBanco As Decimal = 0
            Dim Scad As Scadenza = Nothing
            Dim NumTransazioni As Integer = 0

            '*******************************************************************************
            '*******CICLO SCADENZE PER CALCOLO DI ****TotaleTransazioni*************   
            '*******************************************************************************

            Dim SQL As String = ""
            ' TotaleTransazioni is ByRef, so the caller sees this running sum even if a later step
            ' fails.
            TotaleTransazioni = 0

            ' Keys are bound as parameters, never pasted into the SQL text. ODBC placeholders are
            ' positional, so parameters must be added in placeholder order: DITTA first, then the
            ' keys in list order.
            Dim ChiaviScad As List(Of String) = ElencoChiaviScadenze(ListaScad)
            ' One "?" per key. For example, three keys give "?,?,?" inside the IN clause.
            Dim SegnapostiScad As String = String.Join(",", ChiaviScad.ConvertAll(Function(c) "?").ToArray())

            ' In the grouped modes each result row merges every scadenza with the same
            ' INTESTATARIO, VALUTA and BANCACLIENTE. The second mode also splits groups by
            ' DATASCADENZA. The first mode reports the latest due date of the group.
            If ModRagg <> ModalitaRaggruppamentoScad.NoRaggruppamento Then
                SQL = "SELECT  INTESTATARIO,VALUTA,BANCACLIENTE,"
                If ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClie Then
                    SQL &= "MAX(DATASCADENZA) AS DATASCADENZA "
                ElseIf ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad Then
                    SQL &= "DATASCADENZA "
                End If
                ' In the grouped modes the CHIAVE column carries the group's keys joined with
                ' commas. That whole string is later handed to CalcolaValoreSepa as the key
                ' argument.
                SQL &= "," & Utility.SQL_GroupConcat("CHIAVE", ",") & " as CHIAVE"
            Else
                SQL = "SELECT * "
            End If

            ' Rows with no DITTA or an empty DITTA match any company. Otherwise DITTA must equal
            ' the logged-in company, bound as the first parameter.
            SQL &= " FROM dt_scad " & _
                   "WHERE (DITTA Is NULL OR DITTA='' OR DITTA=?) AND CHIAVE IN (" & SegnapostiScad & ")"

            If ModRagg <> ModalitaRaggruppamentoScad.NoRaggruppamento Then
                SQL &= " GROUP BY INTESTATARIO,VALUTA,BANCACLIENTE"
                If ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad Then SQL &= ",DATASCADENZA"
            End If

            ' The "@" names given to AddWithValue are only labels. OdbcCommand binds by position,
            ' which is why the order of the Add calls matters.
            Dim CmdScad As New OdbcCommand(SQL, DBDataRead)
            CmdScad.Parameters.AddWithValue("@DITTA", Login.Azienda)
            For i As Integer = 0 To ChiaviScad.Count - 1
                CmdScad.Parameters.AddWithValue("@CHIAVE" & i, ChiaviScad(i))
            Next
            ' This is the first pass. It reads rows only to validate creditors and compute the
            ' count and the control sum, and writes nothing to the XML.
            RdrScad = CmdScad.ExecuteReader

            Do While RdrScad.Read
                'PRELEVO ANAGRAFICA
                If (RdrScad("INTESTATARIO") & "").Trim <> "" Then
                    ' Creditor records are cached by trimmed INTESTATARIO. Grouped rows, or keys
                    ' sharing a holder, fetch the record only once, and the second pass finds it
                    ' here.
                    If ListaAnagrafiche.ContainsKey((RdrScad("INTESTATARIO") & "").Trim) Then
                        AnagElementi = ListaAnagrafiche((RdrScad("INTESTATARIO") & "").Trim)
                    Else
                        AnagElementi = FunElem.PrelevaAnagraficaElementi(DBDataRead, (RdrScad("INTESTATARIO") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
                        If Trim(AnagElementi.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (RdrScad("INTESTATARIO") & "").Trim)

                        ListaAnagrafiche.Add((RdrScad("INTESTATARIO") & "").Trim, AnagElementi)
                    End If
                Else
                    Errore = "er_intestatarioscadenza"
                    ParametroErrore = RdrScad("INTESTATARIO")
                    Throw New Exception("er_Intestatario_Scadenza_" & RdrScad("INTESTATARIO"))
                End If

                'NAZIONE FORNITORE
                If AnagElementi.Nazione > 0 Then
                    If ListaNazioni.ContainsKey(AnagElementi.Nazione) Then
                        AziNazione = ListaNazioni(AnagElementi.Nazione)
                    Else
                        AziNazione = FunAnag.RecuperaNazione(DBDataRead, AnagElementi.Nazione)
                        If AziNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & AnagElementi.Nazione)
                        ListaNazioni.Add(AnagElementi.Nazione, AziNazione)
                    End If
                Else
                    Errore = "er_nazionefornitore"
                    ParametroErrore = RdrScad("INTESTATARIO")
                    Throw New Exception("er_Nazione_Fornitore_" & RdrScad("INTESTATARIO"))
                End If


                ' The row amount is read back from TotaleRibaBanco after CalcolaValoreSepa
                ' succeeds, and a False return aborts the run. This pass passes "" as the
                ' description argument; the second pass passes Descrizione.
                TotaleRibaBanco = 0

                'NUOVA VERSIONE IMPORTO NETTO
                If Not CalcolaValoreSepa(DBDataRead, Nothing, Data, (RdrScad("CHIAVE") & "").trim, TotaleRibaBanco, ListaFattureCache, "", True) Then Throw New Exception("er_CalcolaValoreSepa_" & (RdrScad("CHIAVE") & "").trim)

                ' A negative row amount aborts, but zero is accepted. A row of 0 still counts as a
                ' transaction, as long as the overall total stays positive.
                If TotaleRibaBanco < 0 Then
                    Errore = "er_importoscadenza"
                    ParametroErrore = RdrScad("INTESTATARIO")
                    Throw New Exception("er_importoscadenza_" & RdrScad("INTESTATARIO"))
                End If

                ' NbOfTxs and CtrlSum are final after this loop. The second pass must visit the
                ' same rows for the header to agree with the written transactions.
                NumTransazioni = NumTransazioni + 1
                TotaleTransazioni += TotaleRibaBanco
            Loop

            ' The reader must be closed before the second command runs on the same connection.
            RdrScad.Close()
            ' An empty key list, or keys matching no row for this company, ends here with
            ' er_nessunascadenza.
            If NumTransazioni = 0 Then
                Errore = "er_nessunascadenza"
                Throw New Exception("er_nessunascadenza")
            End If

            ' Even with rows present, a total of zero (every amount 0) is refused.
            If TotaleTransazioni <= 0 Then
                Errore = "er_totaletransazioni"
                Throw New Exception("er_totaletransazioni")
            End If

            ' The envelope is opened only after the first pass has succeeded, so the header can
            ' carry the final count and sum. The root element has been open since the start.
            xmlSct.WriteStartElement("CBIEnvelCBICrossBorderPaymentRequest")
            xmlSct.WriteStartElement("CBICrossBorderPaymentRequestLogMsg")
            xmlSct.WriteStartElement("GrpHdr")
            ' GrpHdr switches the default namespace to the message namespace for itself and its
            ' children.
            xmlSct.WriteAttributeString("xmlns", NamespaceMsg)

            xmlSct.WriteStartElement("MsgId")
            xmlSct.WriteRaw(Nome.Trim)
            xmlSct.WriteEndElement()


            xmlSct.WriteStartElement("CreDtTm")
            ' The K specifier appends the local UTC offset in "+hh:mm" form, or "Z" for a UTC
            ' DateTime.
            xmlSct.WriteRaw(Date.Now.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ssK"))
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("NbOfTxs")
            ' The Integer is converted to text implicitly before WriteRaw writes it, so 12
            ' transactions produce "12".
            xmlSct.WriteRaw(NumTransazioni)
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("CtrlSum")
            ' Two decimals and a decimal point, whatever the current culture: 1234.5 gives
            ' "1234.50". The same conversion is used for InstdAmt and the reporting amount.
            xmlSct.WriteRaw(Decimal.Parse(TotaleTransazioni).ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
            xmlSct.WriteEndElement()


            xmlSct.WriteStartElement("InitgPty")
            '-----------------------------------------------------------------------------
            'Intestazione Azienda
            '-----------------------------------------------------------------------------
            Dim RagioneSocialeAzienda As String = Utility.ValidateString(AziIntestazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.LettereNumeriSpaziPunteggiatura).Trim
            ' The company name keeps letters, digits, spaces and punctuation. It is cut to its
            ' first 70 characters, and the same rule is applied again for Dbtr/Nm.
            xmlSct.WriteStartElement("Nm")
            If RagioneSocialeAzienda.Trim.Length > 70 Then
                xmlSct.WriteRaw(RagioneSocialeAzienda.Trim.Substring(0, 70))
            Else
                xmlSct.WriteRaw(RagioneSocialeAzienda.Trim)
            End If
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("Id")
            xmlSct.WriteStartElement("OrgId")
            xmlSct.WriteStartElement("Othr")
            ' A CUC from the debtor bank takes precedence, with issuer "CBI". Without one, the
            ' company's fiscal ID is used with issuer "ADE".
            If Trim(BancaAzi.CUC) <> "" Then
                ' A CUC that is present but not exactly 8 characters after trimming aborts the run
                ' instead of falling back to the fiscal ID.
                If Trim(BancaAzi.CUC).Length <> 8 Then
                    Errore = "er_cucbancaazienda"
                    ParametroErrore = BancaAzi.CodiceBanca
                    Throw New Exception("er_cucbancaazienda_" & BancaAzi.CodiceBanca)
                End If
                xmlSct.WriteStartElement("Id")
                xmlSct.WriteRaw(Trim(BancaAzi.CUC).ToUpper)
                xmlSct.WriteEndElement()

                xmlSct.WriteStartElement("Issr")
                xmlSct.WriteRaw("CBI")
                xmlSct.WriteEndElement()
            Else
                ' The VAT number is preferred over the fiscal code. Only the VAT number is
                ' stripped of the nation prefix and zero-padded.
                xmlSct.WriteStartElement("Id")
                If Trim(Azi.PartitaIva) <> "" Then
                    ' Removes the two-letter prefix of the company's nation wherever it appears, then
                    ' left-pads with zeros to 11 characters. With prefix "IT", "IT1234567890"
                    ' becomes "01234567890".
                    xmlSct.WriteRaw(Trim(Azi.PartitaIva).ToUpper.Replace(PrefissoNazioneAzienda, "").PadLeft(11, "0"))
                ElseIf Trim(Azi.CodiceFiscale) <> "" Then
                    xmlSct.WriteRaw(Trim(Azi.CodiceFiscale).ToUpper)
                Else
                    Errore = "er_coordinatafiscaleazienda"
                    ParametroErrore = Azi.Codice
                    Throw New Exception("er_coordinatafiscaleazienda_" & Azi.Codice)
                End If
                xmlSct.WriteEndElement()

                xmlSct.WriteStartElement("Issr")
                xmlSct.WriteRaw("ADE")
                xmlSct.WriteEndElement()
            End If
            ' These three calls close Othr and OrgId, then the Id opened at the start of InitgPty.
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "Id"'
            xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "InitgPty"'
            xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "GrpHdr"'


            '****************************************************************************************************************'
            '*PMTINF *******************************************************************************************************'
            '****************************************************************************************************************' 

            xmlSct.WriteStartElement("PmtInf")
            ' The single PmtInf block holds every transaction, so there is one debtor account and
            ' one execution date for the whole file.
            xmlSct.WriteAttributeString("xmlns", NamespaceMsg)

            ' PmtInfId deliberately repeats MsgId, because both come from Nome.
            xmlSct.WriteStartElement("PmtInfId")
            xmlSct.WriteRaw(Nome.Trim)
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("PmtMtd")
            xmlSct.WriteRaw("TRF")
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("PmtTpInf")
            xmlSct.WriteStartElement("SvcLvl")
            xmlSct.WriteStartElement("Cd")
            xmlSct.WriteRaw("SDVA")
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("ReqdExctnDt")
            ' Data is converted to text implicitly and parsed as yyyyMMdd, then rewritten as
            ' yyyy-MM-dd. This check runs only after the header has been written, so a bad date
            ' still aborts with "" returned.
            If Utility.IsDate(Data) Then
                xmlSct.WriteRaw(DateTime.ParseExact(Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd"))
            Else
                Errore = "er_data"
                Throw New Exception("er_data")
            End If
            xmlSct.WriteEndElement()


            ' The debtor name reuses the header's RagioneSocialeAzienda with the same 70-character
            ' limit.
            xmlSct.WriteStartElement("Dbtr")
            xmlSct.WriteStartElement("Nm")
            If RagioneSocialeAzienda.Trim.Length > 70 Then
                xmlSct.WriteRaw(RagioneSocialeAzienda.Trim.Substring(0, 70))
            Else
                xmlSct.WriteRaw(RagioneSocialeAzienda.Trim)
            End If
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("PstlAdr")
            xmlSct.WriteStartElement("AdrTp")
            xmlSct.WriteRaw("ADDR")
            xmlSct.WriteEndElement()

            '-----------------------------------------------------------------------------
            'Indirizzo Azienda
            '-----------------------------------------------------------------------------
            Dim IndirizzoAzienda As String = Utility.ValidateString(Trim(Azi.Indirizzo), TelnoVan.TelnoVan.MatchType.LettereNumeriSpazi)
            ' The street is optional. It is kept to letters, digits and spaces and cut to 70
            ' characters.
            If IndirizzoAzienda.Trim <> "" Then
                xmlSct.WriteStartElement("StrtNm")
                If IndirizzoAzienda.Trim.Length > 70 Then
                    xmlSct.WriteRaw(IndirizzoAzienda.Trim.Substring(0, 70))
                Else
                    xmlSct.WriteRaw(IndirizzoAzienda.Trim)
                End If
                xmlSct.WriteEndElement()
            End If


            '-----------------------------------------------------------------------------
            'CAP / CITTA' Azienda
            '-----------------------------------------------------------------------------
            If Trim(Azi.Cap) <> "" Then
                ' The postal code is optional and written unfiltered, cut to its first 16
                ' characters.
                xmlSct.WriteStartElement("PstCd")
                If Trim(Azi.Cap).Length > 16 Then
                    xmlSct.WriteRaw(Trim(Azi.Cap).Substring(0, 16))
                Else
                    xmlSct.WriteRaw(Trim(Azi.Cap))
                End If
                xmlSct.WriteEndElement()
            End If

            ' Unlike the street, the town is mandatory. It is filtered the same way and cut to 35
            ' characters.
            Dim CittaAzienda As String = Utility.ValidateString(Trim(Azi.Citta), TelnoVan.TelnoVan.MatchType.LettereNumeriSpazi)
            If CittaAzienda <> "" Then
                xmlSct.WriteStartElement("TwnNm")
                If CittaAzienda.Trim.Length > 35 Then
                    xmlSct.WriteRaw(CittaAzienda.Trim.Substring(0, 35))
                Else
                    xmlSct.WriteRaw(CittaAzienda.Trim)
                End If
                xmlSct.WriteEndElement()
            Else
                Errore = "er_cittaazienda"
                Throw New Exception("er_cittaazienda")
            End If


            ' NazioneAzienda only checks that the company has a nation set. The code written to
            ' Ctry comes from the fresh lookup below.
            Dim NazioneAzienda As String = Utility.ValidateString(Trim(Azi.Nazione), TelnoVan.TelnoVan.MatchType.LettereNumeriSpazi)
            If NazioneAzienda <> "" Then
                Dim FunAnagNazione As FunzioniAnagrafiche.Nazione
                ' This fetches the company nation again because AziNazione now holds the last
                ' creditor's nation from the first pass.
                FunAnagNazione = FunAnag.RecuperaNazione(DBDataRead, Azi.Nazione)

                If FunAnagNazione.Codice <= 0 Then
                    Errore = "er_nazioneazienda"
                    Throw New Exception("er_nazioneazienda")
                Else
                    If Trim(FunAnagNazione.ISO3166) = "" Then
                        Errore = "er_isonazioneazienda"
                        Throw New Exception("er_isonazioneazienda")
                    End If

                    xmlSct.WriteStartElement("Ctry")

                    xmlSct.WriteRaw(FunAnagNazione.ISO3166)

                    xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "Ctry"

                End If
            Else
                Errore = "er_nazioneazienda"
                Throw New Exception("er_nazioneazienda")
            End If

            xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "PstlAdr"'

            ' The debtor Id repeats the InitgPty fiscal-ID rule, but without the CUC alternative:
            ' VAT number first, then fiscal code, always with issuer "ADE".
            xmlSct.WriteStartElement("Id")
            xmlSct.WriteStartElement("OrgId")
            xmlSct.WriteStartElement("Othr")
            xmlSct.WriteStartElement("Id")
            If Trim(Azi.PartitaIva) <> "" Then
                xmlSct.WriteRaw(Trim(Azi.PartitaIva).ToUpper.Replace(PrefissoNazioneAzienda, "").PadLeft(11, "0"))
            ElseIf Trim(Azi.CodiceFiscale) <> "" Then
                xmlSct.WriteRaw(Trim(Azi.CodiceFiscale).ToUpper)
            Else
                Errore = "er_coordinatafiscaleazienda"
                ParametroErrore = Azi.Codice
                Throw New Exception("er_coordinatafiscaleazienda_" & Azi.Codice)
            End If
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("Issr")
            xmlSct.WriteRaw("ADE")
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()

            xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "Dbtr"'

            xmlSct.WriteStartElement("DbtrAcct")
            xmlSct.WriteStartElement("Id")
            xmlSct.WriteStartElement("IBAN")
            ' The IBAN is written as stored, trimmed only, with no check on spaces or dashes,
            ' unlike the creditor IBAN below.
            If Trim(BancaAzi.Iban) <> "" Then
                xmlSct.WriteRaw(Trim(BancaAzi.Iban))
            Else
                Errore = "er_ibanbancaazienda"
                ParametroErrore = BancaAzi.CodiceBanca
                Throw New Exception("er_IBAN_BancaAzienda_" & BancaAzi.CodiceBanca)
            End If
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()

            xmlSct.WriteStartElement("DbtrAgt")
            xmlSct.WriteStartElement("FinInstnId")
            xmlSct.WriteStartElement("ClrSysMmbId")
            xmlSct.WriteStartElement("MmbId")
            Dim Paese As String = ""
            Dim Abi As String = ""
            Dim Cab As String = ""
            Dim Ccb As String = ""

            ' MmbId takes the ABI code extracted from the company IBAN. An IBAN the utility cannot
            ' split aborts the run.
            If Utility.CalcoloCoordinateBancaDaIBAN(Trim(BancaAzi.Iban), Paese, Abi, Cab, Ccb) Then
                If Trim(Abi) <> "" Then
                    xmlSct.WriteRaw(Trim(Abi))
                Else
                    Errore = "er_abibancaazienda"
                    ParametroErrore = BancaAzi.CodiceBanca
                    Throw New Exception("er_abibancaazienda_" & BancaAzi.CodiceBanca)
                End If
            Else
                Throw New Exception("er_IBAN_" & Trim(BancaAzi.Iban))
            End If
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()
            xmlSct.WriteEndElement()

            ' Charges are shared between debtor and creditor for every transaction in the file.
            xmlSct.WriteStartElement("ChrgBr")
            xmlSct.WriteRaw("SHAR")
            xmlSct.WriteEndElement()

            Dim Descrizione As String = ""

            ' The second query is built exactly as the first, with the same parameters, so it is
            ' meant to return the rows already counted in NbOfTxs and CtrlSum.
            If ModRagg <> ModalitaRaggruppamentoScad.NoRaggruppamento Then
                SQL = "SELECT  INTESTATARIO,VALUTA,BANCACLIENTE,"
                If ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClie Then
                    SQL &= "MAX(DATASCADENZA) AS DATASCADENZA "
                ElseIf ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad Then
                    SQL &= "DATASCADENZA "
                End If
                SQL &= "," & Utility.SQL_GroupConcat("CHIAVE", ",") & " as CHIAVE"
            Else
                SQL = "SELECT * "
            End If

            SQL &= " FROM dt_scad " & _
                   "WHERE (DITTA Is NULL Or DITTA='' OR DITTA=?) AND CHIAVE IN (" & SegnapostiScad & ")"

            If ModRagg <> ModalitaRaggruppamentoScad.NoRaggruppamento Then
                SQL &= " GROUP BY INTESTATARIO,VALUTA,BANCACLIENTE"
                If ModRagg = ModalitaRaggruppamentoScad.IntestatarioValutaBancaClieDataScad Then SQL &= ",DATASCADENZA"
            End If


            ' New command and new reader objects. The first reader was closed after the first
            ' pass, so the connection is free again.
            CmdScad = New OdbcCommand(SQL, DBDataRead)
            CmdScad.Parameters.AddWithValue("@DITTA", Login.Azienda)
            For i As Integer = 0 To ChiaviScad.Count - 1
                CmdScad.Parameters.AddWithValue("@CHIAVE" & i, ChiaviScad(i))
            Next
            ' This is the second pass. Every row is validated again and written as one
            ' CdtTrfTxInf.
            RdrScad = CmdScad.ExecuteReader


            '*******************************************************************************
            '*******CICLO SCADENZE PER SCRITTURA TRANSAZIONI********************************   
            '*******************************************************************************

            Do While RdrScad.Read


                'PRELEVO ANAGRAFICA
                If (RdrScad("INTESTATARIO") & "").Trim <> "" Then
                    ' Most creditors come from the cache filled during the first pass, so these
                    ' lookups normally cost no query here.
                    If ListaAnagrafiche.ContainsKey((RdrScad("INTESTATARIO") & "").Trim) Then
                        AnagElementi = ListaAnagrafiche((RdrScad("INTESTATARIO") & "").Trim)
                    Else
                        AnagElementi = FunElem.PrelevaAnagraficaElementi(DBDataRead, (RdrScad("INTESTATARIO") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
                        If Trim(AnagElementi.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (RdrScad("INTESTATARIO") & "").Trim)

                        ListaAnagrafiche.Add((RdrScad("INTESTATARIO") & "").Trim, AnagElementi)
                    End If
                Else
                    Errore = "er_intestatarioscadenza"
                    ParametroErrore = RdrScad("INTESTATARIO")
                    Throw New Exception("er_intestatarioscadenza_" & RdrScad("INTESTATARIO"))
                End If

                'NAZIONE FORNITORE
                If AnagElementi.Nazione > 0 Then
                    ' AziNazione now becomes this creditor's nation. The RgltryRptg test further
                    ' down depends on this assignment.
                    If ListaNazioni.ContainsKey(AnagElementi.Nazione) Then
                        AziNazione = ListaNazioni(AnagElementi.Nazione)
                    Else
                        AziNazione = FunAnag.RecuperaNazione(DBDataRead, AnagElementi.Nazione)
                        If AziNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & AnagElementi.Nazione)
                        ListaNazioni.Add(AnagElementi.Nazione, AziNazione)
                    End If
                Else
                    Errore = "er_nazionefornitore"
                    ParametroErrore = AnagElementi.Codice
                    Throw New Exception("er_nazionefornitore_" & AnagElementi.Codice)
                End If

                ' Descrizione is reset so one row's remittance text never leaks into the next.
                ' CalcolaValoreSepa receives it here, and it is later written as Ustrd.
                TotaleRibaBanco = 0
                Descrizione = ""

                'NUOVA VERSIONE DATA
                If Not CalcolaValoreSepa(DBDataRead, Nothing, Data, (RdrScad("CHIAVE") & "").trim, TotaleRibaBanco, ListaFattureCache, Descrizione, True) Then Throw New Exception("er_CalcolaValoreSepa_" & (RdrScad("CHIAVE") & "").trim)

                ' This repeats the first pass's negative check, because the amount is computed
                ' again rather than reused.
                If TotaleRibaBanco < 0 Then
                    Errore = "er_importoscadenza"
                    ParametroErrore = RdrScad("INTESTATARIO")
                    Throw New Exception("er_importoscadenza_" & RdrScad("INTESTATARIO"))
                End If


                ' Each transaction redeclares the message namespace as its default.
                xmlSct.WriteStartElement("CdtTrfTxInf")
                xmlSct.WriteAttributeString("xmlns", NamespaceMsg)

                xmlSct.WriteStartElement("PmtId")
                xmlSct.WriteStartElement("InstrId")
                ' InstrId is the plain counter: 1, 2, 3, and so on.
                xmlSct.WriteRaw(ProgrRec)
                xmlSct.WriteEndElement()
                ' The counter is zero-padded to four digits, so the third transaction ends in
                ' "-0003". From 10000 on the number simply grows longer.
                xmlSct.WriteStartElement("EndToEndId")
                xmlSct.WriteRaw(Nome.Trim & "-" & ProgrRec.ToString.PadLeft(4, "0"))
                xmlSct.WriteEndElement()
                xmlSct.WriteEndElement() 'FINE PmtId'

                xmlSct.WriteStartElement("PmtTpInf")
                xmlSct.WriteStartElement("CtgyPurp")
                xmlSct.WriteStartElement("Cd")
                xmlSct.WriteRaw("SUPP")
                xmlSct.WriteEndElement()
                xmlSct.WriteEndElement() 'FINE CtgyPurp'
                xmlSct.WriteEndElement() '/PmtTpInf'

                xmlSct.WriteStartElement("Amt")
                xmlSct.WriteStartElement("InstdAmt")
                ' In grouped modes VALUTA is one of the GROUP BY columns, so each row, and each
                ' transaction, carries a single currency.
                xmlSct.WriteAttributeString("Ccy", RdrScad("VALUTA") & "")
                xmlSct.WriteRaw(Decimal.Parse(TotaleRibaBanco).ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
                xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "InstdAmt'
                xmlSct.WriteEndElement() 'FINE CONTENUTO TAG "Amt'


                xmlSct.WriteStartElement("CdtrAgt")
                xmlSct.WriteStartElement("FinInstnId")
                xmlSct.WriteStartElement("BIC")

                ' The creditor BIC is mandatory. A blank value aborts the whole file, not just
                ' this transaction.
                If Trim(AnagElementi.AttributiFinanziari.BicSwift) <> "" Then
                    xmlSct.WriteRaw(Trim(AnagElementi.AttributiFinanziari.BicSwift))
                Else
                    Errore = "er_bicfornitore"
                    ParametroErrore = AnagElementi.Codice
                    Throw New Exception("er_bicfornitore_" & AnagElementi.Codice)
                End If
                xmlSct.WriteEndElement() 'FINE BIC'
                xmlSct.WriteEndElement() 'FINE FinInstnId'
                xmlSct.WriteEndElement() 'FINE CdtrAgt'


                xmlSct.WriteStartElement("Cdtr")
                xmlSct.WriteStartElement("Nm")

                'Carico dati fornitore
                Dim RagioneSociale As String = Utility.ValidateString(Trim(AnagElementi.RagioneSociale), TelnoVan.TelnoVan.MatchType.LettereNumeriSpazi)
                ' The creditor name keeps only letters, digits and spaces, a narrower filter than
                ' the debtor's. An empty result is an error, and longer names are cut to 70
                ' characters.
                If Trim(RagioneSociale) <> "" Then
                    If Trim(RagioneSociale).Length > 70 Then
                        xmlSct.WriteRaw(Trim(RagioneSociale).Substring(0, 70))
                    Else
                        xmlSct.WriteRaw(Trim(RagioneSociale))
                    End If
                Else
                    Errore = "er_ragionesocialefornitore"
                    ParametroErrore = AnagElementi.Codice
                    Throw New Exception("er_ragionesocialefornitore_" & AnagElementi.Codice)
                End If


                xmlSct.WriteEndElement()

                ' Only the first address in the creditor's list is used. A creditor with no
                ' addresses aborts the run.
                If AnagElementi.Indirizzi Is Nothing OrElse AnagElementi.Indirizzi.Count = 0 Then
                    Errore = "er_indirizzomancantefornitore"
                    ParametroErrore = AnagElementi.Codice
                    Throw New Exception("er_IndirizzoMancante_" & AnagElementi.Codice)
                Else
                    Dim objIndirizzo As FunzioniElementi.AnagraficaIndirizzo = AnagElementi.Indirizzi(0)

                    ' A non-empty Stato on that first address raises the same missing-address
                    ' error as an empty address list.
                    If objIndirizzo.Stato.IsNotEmpty Then
                        Errore = "er_indirizzomancantefornitore"
                        ParametroErrore = AnagElementi.Codice
                        Throw New Exception("er_IndirizzoMancante_" & AnagElementi.Codice)
                    End If

                    ' A blank locality and a zero nation each abort. The exception text also
                    ' carries the address code.
                    If objIndirizzo.Localita.IsEmpty Then
                        Errore = "er_localitaindirizzofornitore"
                        ParametroErrore = AnagElementi.Codice
                        Throw New Exception("er_LocalitaIndirizzoMancante_" & AnagElementi.Codice & "_" & objIndirizzo.Codice)
                    End If

                    If objIndirizzo.Nazione = 0 Then
                        Errore = "er_nazioneindirizzofornitore"
                        ParametroErrore = AnagElementi.Codice
                        Throw New Exception("er_NazioneIndirizzoMancante_" & AnagElementi.Codice & "_" & objIndirizzo.Codice)
                    End If

                    ' The address nation can differ from the creditor's own nation and goes
                    ' through the same cache. Only the address nation supplies the Ctry value.
                    Dim objNazIndirizzo As New FunzioniAnagrafiche.Nazione
                    If ListaNazioni.ContainsKey(objIndirizzo.Nazione) Then
                        objNazIndirizzo = ListaNazioni(objIndirizzo.Nazione)
                    Else
                        objNazIndirizzo = FunAnag.RecuperaNazione(DBDataRead, objIndirizzo.Nazione)
                        If objNazIndirizzo.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & objIndirizzo.Nazione)

                        ListaNazioni.Add(objIndirizzo.Nazione, objNazIndirizzo)
                    End If

                    If Trim(objNazIndirizzo.ISO3166) = "" Then
                        Errore = "er_isonazioneindirizzofornitore"
                        ParametroErrore = AnagElementi.Codice
                        Throw New Exception("er_IsoNazioneIndirizzoMancante_" & objNazIndirizzo.Codice)
                    End If

                    xmlSct.WriteStartElement("PstlAdr")

                    xmlSct.WriteStartElement("AdrTp")
                    xmlSct.WriteRaw("ADDR")
                    xmlSct.WriteEndElement()

                    xmlSct.WriteStartElement("TwnNm")
                    Dim DescLocalita As String = Trim(objIndirizzo.Localita)
                    If DescLocalita.Length > 35 Then DescLocalita = DescLocalita.Substring(0, 35).Trim
                    ' The locality is cut to 35 characters and trimmed again, so a cut that ends
                    ' on a space leaves no trailing blank. WriteString escapes XML special
                    ' characters here.
                    xmlSct.WriteString(DescLocalita)
                    xmlSct.WriteEndElement()

                    xmlSct.WriteStartElement("Ctry")
                    xmlSct.WriteRaw(Trim(objNazIndirizzo.ISO3166))
                    xmlSct.WriteEndElement()

                    xmlSct.WriteEndElement() 'FINE PstlAdr
                End If

                xmlSct.WriteEndElement() 'FINE Cdtr'

                xmlSct.WriteStartElement("CdtrAcct")
                xmlSct.WriteStartElement("Id")
                xmlSct.WriteStartElement("IBAN")

                ' The IBAN is accepted only when the financial record exists (Codice > 0) and the
                ' trimmed value is non-empty with no dashes or inner spaces. "IT60 X054…" would be
                ' rejected rather than cleaned.
                If AnagElementi.AttributiFinanziari.Codice > 0 AndAlso Trim(AnagElementi.AttributiFinanziari.IBAN) <> "" AndAlso Trim(AnagElementi.AttributiFinanziari.IBAN).IndexOf("-") = -1 AndAlso Trim(AnagElementi.AttributiFinanziari.IBAN).IndexOf(" ") = -1 Then
                    xmlSct.WriteRaw(Trim(AnagElementi.AttributiFinanziari.IBAN))
                Else
                    Errore = "er_ibanfornitore"
                    ParametroErrore = AnagElementi.Codice
                    Throw New Exception("er_ibanfornitore_" & AnagElementi.Codice)
                End If

                xmlSct.WriteEndElement()
                xmlSct.WriteEndElement()
                xmlSct.WriteEndElement()

                ' This test uses the creditor nation loaded for this row. Any Codice other than 82
                ' adds a regulatory reporting block that repeats the transaction amount and
                ' currency.
                If AziNazione.Codice <> 82 Then
                    xmlSct.WriteStartElement("RgltryRptg")

                    xmlSct.WriteStartElement("DbtCdtRptgInd")
                    xmlSct.WriteRaw("DEBT")
                    xmlSct.WriteEndElement() 'FINE DbtCdtRptgInd'

                    xmlSct.WriteStartElement("Dtls")
                    xmlSct.WriteStartElement("Cd")
                    xmlSct.WriteRaw("INF")
                    xmlSct.WriteEndElement() 'FINE Cd'

                    xmlSct.WriteStartElement("Amt")
                    xmlSct.WriteAttributeString("Ccy", RdrScad("VALUTA") & "")
                    xmlSct.WriteRaw(Decimal.Parse(TotaleRibaBanco).ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
                    xmlSct.WriteEndElement() 'FINE Amt'

                    ' Inf is filled with exactly 35 spaces, written raw.
                    xmlSct.WriteStartElement("Inf")
                    xmlSct.WriteRaw("".PadLeft(35, " "))
                    xmlSct.WriteEndElement() 'FINE Inf'

                    xmlSct.WriteEndElement() 'FINE Dtls'


                    xmlSct.WriteEndElement() 'FINE RgltryRptg'
                End If

                xmlSct.WriteStartElement("RmtInf")
                ' Ustrd carries the description returned by CalcolaValoreSepa. It is trimmed, cut
                ' to 140 characters and escaped by WriteString, and it may be empty.
                xmlSct.WriteStartElement("Ustrd")

                '--DESCRIZIONE FATTURE
                If Trim(Descrizione).Length > 140 Then
                    xmlSct.WriteString(Trim(Descrizione).Substring(0, 140))
                Else
                    xmlSct.WriteString(Trim(Descrizione))
                End If

                xmlSct.WriteEndElement()
                xmlSct.WriteEndElement() 'FINE RmtInf'


                xmlSct.WriteEndElement() 'FINE CdtTrfTxInf'


                ' The counter is advanced only after a transaction is complete, so the numbering
                ' has no gaps in a successful file.
                ProgrRec = ProgrRec + 1

            Loop

            ' Closing here releases the connection. The Finally block checks IsClosed, so closing
            ' twice is avoided.
            RdrScad.Close()


            ' These four calls close PmtInf, the log message, the envelope and finally the root
            ' opened at the start.
            xmlSct.WriteEndElement() 'FINE PmtInf'
            xmlSct.WriteEndElement() 'FINE CBICrossBorderPaymentRequestLogMsg'
            xmlSct.WriteEndElement() 'FINE CBIEnvelCBICrossBorderPaymentRequest'
            xmlSct.WriteEndElement() 'FINE CBIBdyCrossBorderPaymentRequest'

            ' The Close here sets WriteState to Closed, so the Finally block does not close the
            ' writer again on success.
            xmlSct.Flush()
            xmlSct.Close()

            Return NomeFile

        Catch ex As Exception
            ' Every failure ends here. The exception is logged for the current user, and "" is the
            ' only failure signal besides Errore.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' After an exception in mid-write the writer may still be open. Closing it releases
            ' the file, which keeps whatever had already been written.
            If xmlSct IsNot Nothing Then
                If xmlSct.WriteState <> WriteState.Closed Then xmlSct.Close()
            End If
            ' This releases a reader left open when an exception was thrown inside either pass.
            If RdrScad IsNot Nothing AndAlso Not RdrScad.IsClosed Then RdrScad.Close()
        End Try
    End Function

End Class
