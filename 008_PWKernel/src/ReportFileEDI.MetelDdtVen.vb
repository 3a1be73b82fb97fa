' Builds one fixed-width text file describing a sales delivery note (message type DESADV) and
' files it in the document archive. Records are written in a fixed order. The TA record is the
' interchange header. Four TB records identify the parties: seller, billing customer, document
' holder and invoicee. TC records carry header notes. Each DDT line gets one RA record, followed
' by RB records for its notes. The PT record carries the totals. The file is first written to a
' temporary folder, then saved through FunzioniDocumentale.SalvaFile and linked to the EDI flow,
' and deleted only after both steps succeed. The function returns an empty string on success, or
' an error key that callers can show or log.
Imports System.Data.Odbc
Imports System.Text
Imports System.IO

Partial Public Class ReportFileEDI

    ''' <summary>
    ''' Reads go through DBDataRead. The archive write and the flow link use DBData/DBDataTran and
    ''' DBArchivio/DBArchivioTran; no Commit or Rollback is issued here, so those are left to the
    ''' caller. DocConErrore is filled only for the "at_" validation errors, and names the document
    ''' or registry code at fault.
    ''' </summary>
    Public Function GeneraFile_METEL_DdtVen(ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef DBArchivio As System.Data.Odbc.OdbcConnection, ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String

        ' Declared outside the Try so the Finally block can close the stream when an exception is
        ' thrown after the file was opened.
        Dim fileStream As System.IO.FileStream = Nothing
Try
        ' Every helper is built from the class's Login, so all lookups run for the same user
        ' context.
        Dim Funzioni As New FunzioniAnagrafiche(Login)
        Dim FunzioniPW As New FunzioniPegasoWeb(Login)
        Dim FunzioniDocVen As New FunzioniDDTVendita(Login)
        Dim FunzioniElem As New FunzioniElementi(Login)
        Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
        Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
        Dim Riga As String = ""
        Dim CodEdi As String = ""
        Dim newCol As String = ""
        Dim MittDest As String = ""
        Dim ChiaveFileSupporto As Integer = 0
        Dim NRighe As Integer = 0
        Dim Quant As Decimal = 0
        Dim QuantDec As Decimal = 0
        Dim conttot As Decimal = 0
        Dim DatiTestata As FunzioniDDTVendita.TestataDDTVendita = Nothing
        Dim IntestatarioFatturazione As FunzioniElementi.AnagraficaElementi = Nothing
        Dim AnagraficaElem As FunzioniElementi.AnagraficaElementi = Nothing
        Dim Nazione As FunzioniAnagrafiche.Nazione = Nothing
        Dim ConsorzioFatturazione As FunzioniElementi.AnagraficaElementi = Nothing
        Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo = Nothing
        Dim cols As Hashtable = New Hashtable
        Dim _key As String = ""
        Dim cmd As OdbcCommand = Nothing
        Dim da As OdbcDataAdapter = Nothing
        Dim dt As DataTable = Nothing
        Dim row As DataRow = Nothing

        ' A Chiave of zero or less means the header was not found; nothing has been written yet at
        ' this point.
        DatiTestata = FunzioniDocVen.RecuperaTestataDDTVendita(DBDataRead, KDoc)
        If DatiTestata.Chiave <= 0 Then
            Throw New Exception("er_RecuperaTestataDdtVendita_" & KDoc)

        End If

        ' The sender UNB address is checked right after the header is loaded, so a flow without it
        ' fails before a file is created.
        If (ObjAnagraficaFlusso.IndirizzoUNBMitt & "").Trim = "" Then

            ' "at_" keys also set DocConErrore; here it holds the DDT number, while the
            ' missing-CodEdi case below stores the holder's code instead.
            newCol = "at_indiunbmitt"
            DocConErrore = DatiTestata.NumeroDDT
            Throw New Exception(newCol)

        End If

        ' The original holder and the billing customer are resolved separately: cols is consulted
        ' first, otherwise the registry record is loaded. A record whose Codice is empty counts as
        ' not found and aborts the whole file.
        If cols.ContainsKey((DatiTestata.IntestatarioOriginale & "").Trim) Then
            IntestatarioFatturazione = cols.Item((DatiTestata.IntestatarioOriginale & "").Trim())
        Else
            IntestatarioFatturazione = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, DatiTestata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)

            If (IntestatarioFatturazione.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagaraficaElementi_" & DatiTestata.IntestatarioOriginale)
            End If
        End If
        If cols.ContainsKey((DatiTestata.ClienteFatturazione & "").Trim) Then
            AnagraficaElem = cols.Item((DatiTestata.ClienteFatturazione & "").Trim())
        Else
            AnagraficaElem = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, DatiTestata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)

            If (AnagraficaElem.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagaraficaElementi_" & DatiTestata.ClienteFatturazione)
            End If
        End If

        ' The consortium is loaded only when the billing customer names one. This is the only
        ' place ConsorzioFatturazione is set, and the IV record below reads it when invoicing is
        ' centralized.
        If (AnagraficaElem.Consorzio & "").Trim <> "" Then


            If cols.ContainsKey((AnagraficaElem.Consorzio & "").Trim) Then
                ConsorzioFatturazione = cols.Item((AnagraficaElem.Consorzio & "").Trim())
            Else

                ConsorzioFatturazione = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, AnagraficaElem.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False) 'Fatturazione


                If (ConsorzioFatturazione.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagaraficaElementi_" & AnagraficaElem.Consorzio)
                End If

            End If
        End If


        'recuper UNB
        CodEdi = (IntestatarioFatturazione.ParametriFlussi.CodEdi & "").Trim


        ' The holder's EDI code identifies the interchange and is repeated right after the record
        ' type in every record, so the file cannot be built without it.
        If CodEdi.Trim = "" Then

            newCol = "at_codedinonpresente"
            DocConErrore = IntestatarioFatturazione.Codice
            Throw New Exception(newCol)

        End If

        'creo il file nella cartella di appoggio
        Dim FileNameBolla As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & "EDISP00F" & "_" & DatiTestata.NumeroDDT & ".txt"
        ' FileMode.Create overwrites a leftover file with the same name. The name is EDISP00F_
        ' plus the DDT number, so regenerating the same DDT reuses the path.
        fileStream = New FileStream(FileNameBolla, FileMode.Create, FileAccess.Write)
        ' Code page 1252 is a single-byte encoding, so for the characters it can represent, each
        ' padded character is one byte and field widths match byte positions.
        Dim sw As New StreamWriter(fileStream, System.Text.Encoding.GetEncoding(1252))

        'carica primo record 
        Riga = "TA" 'tipo
        ' TA layout: "TA", "DESADV", "020", "000", holder EDI code (20), sender UNB address (20),
        ' DDT number (16) and DDT date. PadRight only widens a value, so a DDT number longer than
        ' 16 characters shifts every later field.
        Riga = Riga & "DESADV"
        Riga = Riga & "020"
        Riga = Riga & "000"
        Riga = Riga & CodEdi.PadRight(20, " ") 'codice edi intestatario
        Riga = Riga & (ObjAnagraficaFlusso.IndirizzoUNBMitt & "").Trim.PadRight(20, " ") 'destinatario
        Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")
        Riga = Riga & CStr(DatiTestata.DataDDT)

        ' Each VAT number has its country's two-letter prefix removed before padding to 20. For
        ' example, "IT01234567890" with prefix "IT" becomes "01234567890". Replace removes every
        ' occurrence of the prefix, not just a leading one. An empty Nazione.Codice means the
        ' country lookup failed.
        Nazione = Funzioni.RecuperaNazione(DBDataRead, IntestatarioFatturazione.Nazione)
        If Nazione.Codice.ToString = "" Then Throw New Exception("er_RecuperaNazione_Intestatario_" & IntestatarioFatturazione.Nazione.ToString)
        Riga = Riga & IntestatarioFatturazione.PartitaIVA.Trim.Replace(Nazione.PrefissoNazione2, "").PadRight(20, " ")

        ' Same treatment for the seller: the company's own VAT number is stripped of its country
        ' prefix.
        Nazione = Funzioni.RecuperaNazione(DBDataRead, ObjAzienda.Nazione)
        If Nazione.Codice.ToString = "" Then Throw New Exception("er_RecuperaNazione_Venditore_" & ObjAzienda.Nazione.ToString)
        Riga = Riga & ObjAzienda.PartitaIva.Trim.Replace(Nazione.PrefissoNazione2, "").PadRight(20, " ")

        If (IntestatarioFatturazione.ParametriFlussi.CodNad & "").Trim <> "" Then 'codice NAD prod, può essere "" vuota oppure i due punti seguita da spazio
            Riga = Riga & (IntestatarioFatturazione.ParametriFlussi.CodNad).PadRight(20, " ")
        Else

            ' MittDest is never assigned anywhere in this method, so it always stays empty and
            ' every field built from it is pure space filler.
            Riga = Riga & MittDest.PadRight(20, " ")

        End If

        Nazione = Funzioni.RecuperaNazione(DBDataRead, AnagraficaElem.Nazione)
        If Nazione.Codice.ToString = "" Then Throw New Exception("er_RecuperaNazione_CFatturazione_" & AnagraficaElem.Nazione.ToString)
        Riga = Riga & AnagraficaElem.PartitaIVA.Trim.Replace(Nazione.PrefissoNazione2, "").PadRight(20, " ")

        'Cod NAD Fatt 
        Riga = Riga & (MittDest.PadRight(20, " "))

        ' Together with the preceding line this adds two blank 20-character fields after the
        ' billing customer's VAT number.
        Riga = Riga & MittDest.PadRight(20, " ")

        sw.WriteLine(Riga)


        '############################################
        'CARICO LA TESTATA        

        'TB 
        Riga = "TB"
        ' Every TB record shares one layout: "TB", EDI code (20), DDT number (16), a 3-character
        ' party qualifier, name (70), address (35), city (35), province (9), postal code (9) and
        ' country prefix (3). Names and addresses are cut or padded to their width; city, province
        ' and postal code are only padded.
        Riga = Riga & CodEdi.PadRight(20, " ")
        Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")
        Riga = Riga & "SU "

        If ObjAzienda.Descrizione.ToString.Length > 70 Then
            Riga = Riga & ObjAzienda.Descrizione.ToString.Substring(0, 70)
        Else
            Riga = Riga & ObjAzienda.Descrizione.ToString.PadRight(70, " ")
        End If

        If (ObjAzienda.Indirizzo & "").Length > 35 Then
            Riga = Riga & (ObjAzienda.Indirizzo & "").Trim.Substring(0, 35)

        Else
            Riga = Riga & (ObjAzienda.Indirizzo & "").Trim.PadRight(35, " ")

        End If

        Riga = Riga & ObjAzienda.Citta.ToString.PadRight(35, " ")
        Riga = Riga & ObjAzienda.Provincia.ToString.PadRight(9, " ")
        Riga = Riga & ObjAzienda.Cap.ToString.PadRight(9, " ")

        'prefisso nazione intestatario
        _key = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
        ' Only the country prefix is read here. Each matching row appends one 3-character prefix;
        ' if the country code has no row, nothing is appended and the record ends 3 characters
        ' short.
        Dim cmd6 As OdbcCommand = New OdbcCommand(_key, DBDataRead)
        cmd6.Parameters.AddWithValue("@CODICE", ObjAzienda.Nazione.ToString)
        Dim da6 As OdbcDataAdapter = New OdbcDataAdapter(cmd6)
        Dim ds6 As DataTable = New DataTable
        da6.Fill(ds6)

        For Each row In ds6.Rows
            Riga = Riga & (row("PREFISSONAZIONE2").trim.ToString.PadRight(3, " "))
        Next


        sw.WriteLine(Riga)

        'carica sede 
        Riga = "TB" 'tipo
        Riga = Riga & CodEdi.PadRight(20, " ")
        Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")
        Riga = Riga & "BY "

        ' BY is the billing customer; its address is the first entry returned by
        ' PrelevaAnagraficaElementi in default-address mode.
        If AnagraficaElem.RagioneSociale.ToString.Length > 70 Then
            Riga = Riga & AnagraficaElem.RagioneSociale.ToString.Substring(0, 70)
        Else
            Riga = Riga & AnagraficaElem.RagioneSociale.ToString.PadRight(70, " ")
        End If

        ' Indexing entry 0 needs at least one address. An empty list raises an exception, which is
        ' caught below and returned as the error message.
        Indirizzo = AnagraficaElem.Indirizzi(0)

        If (Indirizzo.Via & " " & Indirizzo.Civico).Length > 35 Then
            Riga = Riga & (Indirizzo.Via & " " & Indirizzo.Civico).Trim.Substring(0, 35)
        Else
            Riga = Riga & (Indirizzo.Via & " " & Indirizzo.Civico).Trim.PadRight(35, " ")
        End If

        Riga = Riga & Indirizzo.Localita.ToString.PadRight(35, " ")
        Riga = Riga & Indirizzo.Provincia.ToString.PadRight(9, " ")
        Riga = Riga & Indirizzo.CAP.ToString.PadRight(9, " ")

        'prefisso nazione intestatario
        _key = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
        Dim cmd7 As OdbcCommand = New OdbcCommand(_key, DBDataRead)
        cmd7.Parameters.AddWithValue("@CODICE", Indirizzo.Nazione.ToString)
        Dim da7 As OdbcDataAdapter = New OdbcDataAdapter(cmd7)
        Dim ds7 As DataTable = New DataTable
        da7.Fill(ds7)

        For Each row In ds7.Rows
            Riga = Riga & (row("PREFISSONAZIONE2").trim.ToString.PadRight(3, " "))
        Next


        sw.WriteLine(Riga)

        'Codice DP
        Riga = "TB" 'tipo
        Riga = Riga & CodEdi.PadRight(20, " ")
        Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")
        Riga = Riga & "DP "

        ' DP uses the original holder (IntestatarioFatturazione) rather than the billing customer.
        If IntestatarioFatturazione.RagioneSociale.ToString.Length > 70 Then
            Riga = Riga & IntestatarioFatturazione.RagioneSociale.ToString.Substring(0, 70)
        Else
            Riga = Riga & IntestatarioFatturazione.RagioneSociale.ToString.PadRight(70, " ")
        End If

        Indirizzo = IntestatarioFatturazione.Indirizzi(0)

        ' Count on a string counts its characters, so this test behaves the same as Length in the
        ' BY record.
        If (Indirizzo.Via & " " & Indirizzo.Civico).Count > 35 Then
            Riga = Riga & (Indirizzo.Via & " " & Indirizzo.Civico).Trim.Substring(0, 35)
        Else
            Riga = Riga & (Indirizzo.Via & " " & Indirizzo.Civico).Trim.PadRight(35, " ")
        End If

        Riga = Riga & Indirizzo.Localita.ToString.PadRight(35, " ")
        Riga = Riga & Indirizzo.Provincia.ToString.PadRight(9, " ")
        Riga = Riga & Indirizzo.CAP.ToString.PadRight(9, " ")

        'prefisso nazione intestatario
        _key = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
        Dim cmd8 As OdbcCommand = New OdbcCommand(_key, DBDataRead)
        cmd8.Parameters.AddWithValue("@CODICE", Indirizzo.Nazione.ToString)
        Dim da8 As OdbcDataAdapter = New OdbcDataAdapter(cmd8)
        Dim ds8 As DataTable = New DataTable
        da8.Fill(ds8)

        For Each row In ds8.Rows
            Riga = Riga & (row("PREFISSONAZIONE2").trim.ToString.PadRight(3, " "))
        Next

        sw.WriteLine(Riga)

        'Codice IV
        If AnagraficaElem.AttributiFinanziari.FattCentr = FunzioniElementi.FattCentralizzata.Centralizzata Then


            ' With centralized invoicing, the IV party becomes the consortium's invoicing
            ' customer, which replaces AnagraficaElem. Otherwise IV repeats the BY billing
            ' customer. AnagraficaElem is not read again after the IV record.
            If cols.ContainsKey((ConsorzioFatturazione.ClienteFatturazione & "").Trim) Then
                AnagraficaElem = cols.Item((ConsorzioFatturazione.ClienteFatturazione & "").Trim())
            Else
                AnagraficaElem = FunzioniElem.PrelevaAnagraficaElementi(DBDataRead, ConsorzioFatturazione.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)

                If (AnagraficaElem.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagaraficaElementi_" & ConsorzioFatturazione.ClienteFatturazione)
                End If
            End If

        End If


        Riga = "TB" 'tipo
        Riga = Riga & CodEdi.PadRight(20, " ")
        Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")
        ' IV record: the invoicee. The name is concatenated with "" first so a Nothing value is
        ' treated as empty before measuring.
        Riga = Riga & "IV "

        If (AnagraficaElem.RagioneSociale & "").Length > 70 Then
            Riga = Riga & (AnagraficaElem.RagioneSociale & "").Substring(0, 70)
        Else
            Riga = Riga & (AnagraficaElem.RagioneSociale & "").PadRight(70, " ")
        End If

        Indirizzo = AnagraficaElem.Indirizzi(0)

        If (Indirizzo.Via & " " & Indirizzo.Civico).Count > 35 Then
            Riga = Riga & (Indirizzo.Via & " " & Indirizzo.Civico).Trim.Substring(0, 35)
        Else
            Riga = Riga & (Indirizzo.Via & " " & Indirizzo.Civico).Trim.PadRight(35, " ")
        End If

        Riga = Riga & Indirizzo.Localita.ToString.PadRight(35, " ")
        Riga = Riga & Indirizzo.Provincia.ToString.PadRight(9, " ")
        Riga = Riga & Indirizzo.CAP.ToString.PadRight(9, " ")

        'prefisso nazione intestatario
        _key = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
        Dim cmd2 As OdbcCommand = New OdbcCommand(_key, DBDataRead)
        cmd2.Parameters.AddWithValue("@CODICE", Indirizzo.Nazione.ToString)
        Dim da2 As OdbcDataAdapter = New OdbcDataAdapter(cmd2)
        Dim ds2 As DataTable = New DataTable
        da2.Fill(ds2)

        For Each row In ds2.Rows
            Riga = Riga & (row("PREFISSONAZIONE2").trim.ToString.PadRight(3, " "))
        Next

        sw.WriteLine(Riga)


        'Codice OMA-->Ordinativo digitale acautista
        'Codice VEN-->Nota di consegna
        'Codice VIS-->Istruzione al vettore 


        Dim elencoNote As ArrayList = FunzioniDocVen.RecuperaNoteTestataDDTVendita(DBDataRead, DatiTestata.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)


        If elencoNote.Count > 0 Then

            ' Each header note produces exactly one TC record.
            For Each Nota As FunzioniCommenti.Nota In elencoNote

                ' TC layout: "TC", EDI code, DDT number, "ZZZ", a 3-character note code taken from
                ' the DDT reason type, "IT " and the note text (350).
                Riga = "TC"
                Riga = Riga & CodEdi.PadRight(20, " ")
                Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")

                'recupero tipo causale 

                Riga = Riga & "ZZZ"
                ' The reason type is looked up again for every note even though it depends only on
                ' the header. O maps to OMA, V to VEN, and N or any other value to VIS. If the
                ' reason is not found, no code is added and the text starts 3 characters earlier.
                _key = "SELECT TIPOCAUSALE from an_causaliven WHERE CODICE = ?"
                cmd = New OdbcCommand(_key, DBDataRead)
                cmd.Parameters.AddWithValue("@CODICE", DatiTestata.Causale & "")
                da = New OdbcDataAdapter(cmd)
                dt = New DataTable
                da.Fill(dt)
                For Each row In dt.Rows
                    Select Case row("TIPOCAUSALE")
                        Case Is = "O"
                            Riga = Riga & "OMA"
                        Case "V"
                            Riga = Riga & "VEN" 'nota per DDT
                        Case "N"
                            Riga = Riga & "VIS"
                        Case Else
                            Riga = Riga & "VIS"
                    End Select
                Next

                Riga = Riga & "IT "
                ' Notes come back as HTML; "<BR/>" and "<BR>" each become six spaces before the
                ' text is cut or padded to 350. For example, "A<BR>B" becomes "A      B", 8
                ' characters, then padded to 350.
                If Nota.pa.ToString.Replace("<BR/>", "      ").Replace("<BR>", "      ").Length > 350 Then
                    Riga = Riga & Nota.pa.ToString.Replace("<BR/>", "      ").Replace("<BR>", "      ").Substring(0, 350)
                Else
                    Riga = Riga & Nota.pa.ToString.Replace("<BR/>", "      ").Replace("<BR>", "      ").PadRight(350, " ")
                End If

                sw.WriteLine(Riga)


            Next
        End If
        'fine Note testata


        'recupero righe bolla 

        Dim elencoRigheStanz As ArrayList = FunzioniDocVen.RecuperaRigheDDTVendita(DBDataRead, DatiTestata.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")

        If elencoRigheStanz.Count > 0 Then

            ' NRighe counts DDT lines only, not their RB note records; it becomes the line count
            ' in the PT record.
            NRighe = elencoRigheStanz.Count

            For Each RigaStanz As FunzioniDDTVendita.RigaDDT In elencoRigheStanz

                'recupera ean principale in base all' UM
                Dim EanPrincipale As String = ""
                Dim UMR As String = ""

                ' EAN13 and unit of measure come from the product registry. If several rows match,
                ' the last one wins. If none match, the EAN field is 13 spaces and the unit code
                ' below is three spaces.
                _key = "SELECT UM, EAN13 FROM an_prod WHERE CODICE = ?"
                Dim cmd4 As OdbcCommand = New OdbcCommand(_key, DBDataRead)
                cmd4.Parameters.AddWithValue("@CODICE", RigaStanz.Prodotto & "")
                Dim da4 As OdbcDataAdapter = New OdbcDataAdapter(cmd4)
                Dim ds4 As DataTable = New DataTable
                da4.Fill(ds4)

                For Each row In ds4.Rows
                    EanPrincipale = row("EAN13").ToString
                    UMR = row("UM").ToString
                Next

                Dim RigaOrdineLetta As FunzioniOrdiniVendita.RigaOrdine = Nothing

                If RigaStanz.ChiaveRigaOrdine > 0 Then

                    'leggo la rigaOrdine originale, così ho i valori veri imputati in fase di creazione di ordine e non le formule
                    RigaOrdineLetta = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBDataRead, RigaStanz.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                    ' A positive order-line key that cannot be read aborts the file rather than
                    ' emitting a line without ordered quantities.
                    If RigaOrdineLetta.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineVendita_" & RigaStanz.ChiaveRigaOrdine)
                    End If
                End If

                'Carico recrod RA
                Riga = "RA"
                ' RA layout starts with "RA", EDI code and DDT number, then the line order number
                ' zero-padded to 6 (order 7 becomes "000007"), EAN (13), product code (16) and
                ' brand (3).
                Riga = Riga & CodEdi.PadRight(20, " ") 'codice edi intestatario
                Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")
                Riga = Riga & RigaStanz.Ordinamento.ToString.PadLeft(6, "0")

                If EanPrincipale.Length > 13 Then
                    Riga = Riga & EanPrincipale.Substring(0, 13)
                Else
                    Riga = Riga & EanPrincipale.PadRight(13, " ")
                End If


                ' In VB, comparing a string with = Nothing is true for both Nothing and "", so an
                ' empty product code writes 16 spaces.
                If RigaStanz.Prodotto = Nothing Then
                    Riga = Riga & MittDest.PadRight(16, " ")
                Else
                    Riga = Riga & RigaStanz.Prodotto.ToString.PadRight(16, " ")
                End If

                ' The 3-character brand comes from the flow configuration and is the same on every
                ' line.
                If ObjAnagraficaFlusso.Marchio.Length > 3 Then
                    Riga = Riga & ObjAnagraficaFlusso.Marchio.Substring(0, 3)
                Else
                    Riga = Riga & ObjAnagraficaFlusso.Marchio.PadRight(3, " ")
                End If

                'conversione della quantità come richiesto da Metel, + 5 zeri e solo la parte decimale 
                conttot = conttot + RigaOrdineLetta.Quantita
                ' Quantity is 10 integer digits plus 5 decimal digits. For example, 12.5 is written
                ' as "000000001250000".
                Quant = Math.Truncate(RigaOrdineLetta.Quantita)
                ' Decimal digits beyond the fifth are dropped rather than rounded. For example,
                ' 1.234567 gives integer part "0000000001" and fraction Truncate(0.234567 ×
                ' 100000) = 23456. conttot adds up the ordered quantities for the PT record.
                Riga = Riga & Quant.ToString.PadLeft(10, "0") & Math.Truncate(Math.Abs(CDec(RigaOrdineLetta.Quantita) - Math.Truncate(CDec(RigaOrdineLetta.Quantita))) * 100000D).ToString.PadLeft(5, "0")

                'tipo quantita per sapere se inviare PCE o KG oppure MT

                Select Case UMR
                    ' Registry units map to message codes: NR to PCE, KG to KGM, MT to "LM ". Any
                    ' other unit leaves three spaces.
                    Case Is = "NR"
                        Riga = Riga & "PCE"
                    Case "KG"
                        Riga = Riga & "KGM"
                    Case "MT"
                        Riga = Riga & "LM "
                    Case Else
                        Riga = Riga & "   "
                End Select


                Quant = Math.Truncate(RigaStanz.Quantita)
                ' The second quantity is the shipped amount from the DDT line, encoded the same
                ' way as the ordered amount.
                Riga = Riga & Quant.ToString.PadLeft(10, "0") & Math.Truncate(Math.Abs(CDec(RigaStanz.Quantita) - Math.Truncate(CDec(RigaStanz.Quantita))) * 100000D).ToString.PadLeft(5, "0")

                'gestione BP
                'se la qt letta dall'ordine è la stessa della quant gestita sulla bolla allora non facciamo imballo, qualsiasi altro caso mettiamo imballo
                If RigaOrdineLetta.Quantita = RigaStanz.Quantita Then
                    ' For example, 10 ordered and 10 shipped gives "CC "; 10 ordered and 6 shipped
                    ' gives "BP ".
                    Riga = Riga & "CC "
                Else
                    Riga = Riga & "BP "
                End If

                ' Customer reference (20) followed by its date, left-padded with zeros to 8
                ' characters.
                If RigaStanz.Riferimenti.Trim.Length > 20 Then
                    Riga = Riga & RigaStanz.Riferimenti.Substring(0, 20)
                Else
                    Riga = Riga & RigaStanz.Riferimenti.Trim.ToString.PadRight(20, " ")
                End If

                Riga = Riga & RigaStanz.DataRiferimenti.ToString.PadLeft(8, "0")
                ' Three blank fields of 20, 8 and 56 spaces come from the always-empty MittDest,
                ' followed by the order line's order number padded to 20.
                Riga = Riga & MittDest.PadRight(20, " ")
                Riga = Riga & MittDest.PadLeft(8, " ")
                Riga = Riga & MittDest.PadLeft(56, " ")

                'riga ordine
                Riga = Riga & RigaOrdineLetta.Ordinamento.ToString.PadRight(20, " ") 'riferimento interno cliente/fornitore


                sw.WriteLine(Riga)


                'carica  nota riga
                Dim elencoNoteR As ArrayList = FunzioniDocVen.RecuperaNoteRigaDDT(DBDataRead, RigaStanz.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                ' RB records mirror TC, except the 6-digit line order number takes the place of
                ' the "ZZZ" and note-code fields, tying each note to its RA record.
                If elencoNoteR.Count > 0 Then

                    For Each NotaR As FunzioniCommenti.Nota In elencoNoteR

                        Riga = "RB"
                        Riga = Riga & CodEdi.PadRight(20, " ")
                        Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")
                        Riga = Riga & RigaStanz.Ordinamento.ToString.PadLeft(6, "0")
                        Riga = Riga & "IT "
                        If NotaR.pa.ToString.Replace("<BR/>", "      ").Replace("<BR>", "      ").Length > 350 Then
                            Riga = Riga & NotaR.pa.ToString.Replace("<BR/>", "      ").Replace("<BR>", "      ").Substring(0, 350)
                        Else
                            Riga = Riga & NotaR.pa.ToString.Replace("<BR/>", "      ").Replace("<BR>", "      ").PadRight(350, " ")
                        End If

                        sw.WriteLine(Riga)
                    Next
                End If
                'fine note righe

            Next



        End If

        '############################################
        'CARICA RECORD DI TESTATA
        Riga = "PT" 'tipo
        ' PT layout: "PT", EDI code, DDT number, total quantity (18) and line count (18).
        Riga = Riga & CodEdi.PadRight(20, " ")
        Riga = Riga & DatiTestata.NumeroDDT.PadRight(16, " ")


        Quant = Math.Truncate(conttot)
        ' ToString("N") follows the current culture. Under a culture with a comma decimal
        ' separator, a total of 12.5 renders as "12,50". The part after the comma is then "50",
        ' which is not empty, so QuantDec becomes 0 and the field is 12 left-padded to 18 zeros.
        If conttot.ToString("N").Split(",")(1) <> "" Then
            QuantDec = 0
        Else
            QuantDec = conttot.ToString("N").Split(",")(1)
            If QuantDec.ToString.Length > 5 Then
                QuantDec = QuantDec.ToString.Substring(0, 5)
            End If
        End If

        If QuantDec = 0 Then
            Riga = Riga & Quant.ToString.PadLeft(18, "0")

        Else
            Riga = Riga & Quant.ToString.PadLeft(18 - QuantDec.ToString.Length, "0") & QuantDec.ToString
        End If

        ' For example, 3 DDT lines give "000000000000000003".
        Riga = Riga & NRighe.ToString.PadLeft(18, "0")


        sw.WriteLine(Riga)

        ' Closing the writer flushes its buffer into the file before the path is handed to
        ' SalvaFile below.
        sw.Close()

        fileStream.Close()

        ' The file is archived under the name EDISP00F_<DDT number>.txt with type "DFLU", the DDT
        ' number as reference, today's date as yyyyMMdd and the flow's reference entity. A
        ' returned key of zero or less means the save failed.
        ChiaveFileSupporto = FunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "EDISP00F" & "_" & DatiTestata.NumeroDDT & ".txt", FileNameBolla, 0, "", "DFLU", DatiTestata.NumeroDDT, "", "", Login.Utente, 0, "txt", DateTime.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ObjAnagraficaFlusso.EntitaRif, 0)
        If ChiaveFileSupporto <= 0 Then
            Throw New Exception("er_SalvaFile")
        End If
        ' Links the DDT header key to the archived file key and the flow code under "ddtvendita",
        ' inside the caller's data transaction.
        If Not FunzioniElem.InserisciDocFlussoEDI(DBData, DBDataTran, DatiTestata.Chiave, ChiaveFileSupporto, ObjAnagraficaFlusso.Codice, "ddtvendita") Then
            Throw New Exception("er_InserisciDocFlussoEDI_" & ChiaveFileSupporto)
        End If

        ' Reached only after both the archive save and the link succeed; any earlier failure
        ' leaves the temporary file on disk.
        File.Delete(FileNameBolla)

        Return ""

Catch ex As Exception
        ' Every failure is logged and turned into a return value instead of propagating. Messages
        ' are the "er_" or "at_" keys raised above; an empty message becomes "errore generico".
        Utility.LogRecord(ex, Login.Utente)

        If (ex.Message & "").Trim <> "" Then
            Return ex.Message
        Else
            Return "errore generico"
        End If

Finally
        ' On the success path the stream was already closed; calling Close again on a FileStream
        ' has no further effect.
        If fileStream IsNot Nothing Then
            fileStream.Close()
        End If
End Try

    End Function

End Class
