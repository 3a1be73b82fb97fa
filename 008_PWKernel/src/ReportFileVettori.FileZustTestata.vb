' Builds a fixed-width shipment header file for the carrier in VettoreRif, with one record per
' delivery note key in ListaKddt, and stores it in the document archive. It first reads extra
' parameters and looks for an unsent carrier batch row. If one exists, the previously archived
' file is reopened in append mode and then overwritten in the archive. Otherwise a new file is
' created, saved as a new archive document and linked to a newly inserted batch row. Notes with
' missing data get error codes in HashErrori and are left out of the file. All writes run on the
' caller's connections and transactions, and any exception is logged and turns into False.
Partial Public Class ReportFileVettori


#Region "Generazione file testata Zust"
    ''' <summary>
    ''' Funzione per generare il file Testata Zust
    ''' </summary>
    ''' <param name="DBDataRead">Connessione aperta verso il database solo lettura</param>
    ''' <param name="DBData">Connessione aperta verso il database</param>
    ''' <param name="DBDataTran">Eventuale transazione aperta</param>
    ''' <param name="DBArchivio">Connessione aperta verso il database archivio</param>
    ''' <param name="DBArchivioTran">Eventuale transazione aperta verso l'archivio</param>
    ''' <param name="ListaKddt">Lista Ddt da utilizzare per la testata</param>
    ''' <param name="VettoreRif">Vettore di riferimento</param>
    ''' <param name="HashPAElemento">Parametri aggiuntivi dell'elemnto</param>
    ''' <param name="HashErrori">Hashtable degli errori</param>
    ''' <returns>True se la funzione ha successo, False in caso di errore</returns>
    Public Function GeneraFileZustTestata(ByRef DBDataRead As Odbc.OdbcConnection, _
                                          ByRef DBData As Odbc.OdbcConnection, _
                                          ByRef DBDataTran As Odbc.OdbcTransaction, _
                                          ByRef DBArchivio As Odbc.OdbcConnection, _
                                          ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                          ByVal ListaKddt As String, _
                                          ByVal VettoreRif As String, _
                                          ByVal HashPAElemento As Hashtable, _
                                          ByRef HashErrori As Hashtable) As Boolean
        ' Declared outside the Try so the Catch block can close the file if anything fails after
        ' it is opened.
        Dim FileTempZust As System.IO.FileStream = Nothing
        Dim SWright As System.IO.StreamWriter = Nothing
        Try
            Dim FunzDocumentale As New FunzioniDocumentale(Login)
            Dim FunzDDTV As New FunzioniDDTVendita(Login)
            Dim FunzElementi As New FunzioniElementi(Login)
            Dim FunzPA As New FunzioniParametriAggiuntivi(Login)
            Dim Tipoflusso As String = ""
            Dim EstFile As String = ""
            Dim IdFile As Integer = 0
            Dim Chiave As Integer = 0
            Dim ChiaveBart As Integer = 0
            Dim ListaKeyDDT As String = ""
            Dim listaIDDOC As String = ""
            Dim ListDoc As String = ""
            Dim TestataDDT As New FunzioniDDTVendita.TestataDDTVendita
            Dim IndirizzoClienteDef As New FunzioniElementi.AnagraficaIndirizzo
            Dim AnagIntestatario As New FunzioniElementi.AnagraficaElementi
            Dim DefNameFile As String = "SPE"
            Dim Riga As String = ""
            Dim RagSocClente As String = ""
            Dim RagSocClente2 As String = ""
            Dim TempParteIntera As String = ""
            Dim TempParteDecimale As String = ""
            Dim NomeFile As String = ""
            Dim ViaClienteSped As String = ""
            Dim ViaClienteSped2 As String = ""
            Dim CittaClienteSped As String = ""
            Dim CodiceNazione As String = ""
            Dim FlagOk As Boolean = False

            '--------------------
            'Parametri aggiuntivi
            '--------------------
            If HashPAElemento IsNot Nothing Then
                ' Enumerating a Hashtable yields DictionaryEntry items, read here late-bound.
                ' Appending "" turns a Nothing key or value into an empty string before Trim.
                For Each ElementoPA As Object In HashPAElemento
                    If (ElementoPA.key & "").Trim = "TIPOFLUSSO" Then
                        Tipoflusso = (ElementoPA.value & "").Trim
                    ElseIf (ElementoPA.key & "").Trim = "ESTFILE" Then
                        EstFile = (ElementoPA.value & "").Trim
                    End If
                Next
            End If

            ' Defaults apply when a parameter is missing or blank, so the local file is at least
            ' named "SPE.txt".
            If If(Tipoflusso, "").Trim = "" Then Tipoflusso = "SPE"
            If If(EstFile, "").Trim = "" Then EstFile = ".txt"

            ' Temporary local path: the import folder followed by "SPE" and the extension. The
            ' archived name with the batch key is built only later, when a new document is saved.
            NomeFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.FileImportation, "GENERIC", "", "", 0, "") & DefNameFile & EstFile

            'reperisco chiave ddt 
            Dim totaleColli As Decimal = 0
            Dim Peso As Decimal = 0
            Dim Volume As Decimal = 0
            Dim pallets As Decimal = 0

            ' Only batch rows not yet sent for this carrier are read. The read uses the writable
            ' connection inside DBDataTran, the same transaction that later updates or inserts the
            ' batch row.
            Dim SqlQuery As String = "SELECT * FROM dt_bartoliniddt where INVIATO=0 AND VETTORERIF=?"
            Dim cmdLista As New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            ' A Nothing carrier code becomes an empty string, so the query still runs.
            cmdLista.Parameters.AddWithValue("@VETTORERIF", If(VettoreRif, "").Trim)
            Dim adp As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(cmdLista)
            Dim TableBartDDT As DataTable = New DataTable
            adp.Fill(TableBartDDT)
            ' With several matching rows, each pass overwrites the three values, so the last row
            ' wins. With none, ChiaveBart stays 0 and a new file is created.
            For Each RigaBart As Object In TableBartDDT.Rows
                ' Seeds the key list with the notes already in the batch, so new keys are appended
                ' to it and ModificaDocVettore receives the full list.
                ListaKeyDDT = RigaBart("LISTADDT")
                listaIDDOC = RigaBart("LISTADOC")
                ChiaveBart = RigaBart("CHIAVE")
            Next
            '--------------------------------
            ' solo in lettura documento testo
            '--------------------------------
            Dim PropDocFileZust As New FunzioniDocumentale.DocumentProperty
            Dim PropDocStampa As New FunzioniDocumentale.DocumentProperty
            If If(listaIDDOC, "").Trim <> "" Then
                ' LISTADOC holds comma-separated archive document ids. A non-numeric entry makes
                ' Integer.Parse throw, and the call returns False.
                Dim IdDoc() As String = listaIDDOC.Split(",")
                For Each IdDocSingolo As String In IdDoc
                    PropDocFileZust = FunzDocumentale.ProprietaDocumento(DBDataRead, Integer.Parse(IdDocSingolo))
                    ' Only a document of type "VTZU" is kept, the same type SalvaFile uses below,
                    ' so this finds the file written by an earlier run. If several match, the last
                    ' one wins.
                    If PropDocFileZust.TipoDocumento = "VTZU" Then PropDocStampa = PropDocFileZust
                Next
            End If

            '------------------------------------------------------------
            'Apertura del File per la generazione del flusso documentale
            '------------------------------------------------------------
            ' An unsent record already exists, so the archived file is fetched and new records
            ' are appended to it. Chiave takes the archived document code, which
            ' SovraScriviFile later overwrites.
            If ChiaveBart <> 0 Then
                ' NomeFile now points at the local copy fetched from the archive. This is the path
                ' that is appended to, uploaded again and deleted at the end.
                NomeFile = FunzDocumentale.RecuperaFileFromPWArchivio(PropDocStampa)
                FileTempZust = New System.IO.FileStream(NomeFile, System.IO.FileMode.Append, System.IO.FileAccess.Write)
                Chiave = PropDocStampa.Codice
            Else
                Chiave = 0
                ' FileMode.Create truncates any leftover file at the temporary path, so a new
                ' batch never inherits old records.
                FileTempZust = New System.IO.FileStream(NomeFile, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            End If
            ' ASCII encoding writes any non-ASCII character, such as an accented letter, as "?",
            ' and each character takes exactly one byte in the fixed-width layout.
            SWright = New System.IO.StreamWriter(FileTempZust, System.Text.Encoding.ASCII)

            'testata definitiva bartolini
            Dim AnagElemento As FunzioniElementi.AnagraficaElementi
            Dim ListaDatiPAddt As Hashtable = Nothing
            Dim ListaPAddt As ArrayList = Nothing
            Dim DataTassativaSped As Integer = 0


            '-----------------
            'Rif mittente
            '-----------------
            If If(ListaKddt, "").Trim <> "" Then
                ' Keys are split on commas and used untrimmed. Only the whole list is trimmed.
                Dim ElementoDDT() As String = ListaKddt.Trim.Split(",")
                Dim CodContratto As String = ""
                Dim UrgenzaConsegna As String = ""
                For Each KeyDoc As String In ElementoDDT
                    ' Per-note values are reset here, so a note without the parameter does not
                    ' inherit the previous note's date.
                    DataTassativaSped = 0
                    ListaDatiPAddt = New Hashtable
                    ListaPAddt = New ArrayList
                    ' Fetches the list of extra-parameter tables stored for this delivery note
                    ' header.
                    ListaPAddt = FunzPA.RecuperaListaCampoValoreParametri(DBDataRead, "dt_ddtven_head_pa", FunzioniParametriAggiuntivi.keyType.chiave, KeyDoc, True, 0, "")
                    If ListaPAddt IsNot Nothing AndAlso ListaPAddt.Count > 0 Then
                        ' The empty loop body is deliberate in effect: after the loop,
                        ' ListaDatiPAddt holds the last table in the list. With no tables it stays
                        ' the empty Hashtable created above.
                        For Each ListaDatiPAddt In ListaPAddt
                        Next
                    End If
                    If ListaDatiPAddt IsNot Nothing Then
                        For Each ParametroDDT As Object In ListaDatiPAddt
                            If (ParametroDDT.key & "").trim = "DATATASSATIVASPED" Then
                                ' The value is converted implicitly to Integer. A non-numeric text
                                ' raises a conversion error, which aborts the whole file and
                                ' returns False.
                                DataTassativaSped = (ParametroDDT.value & "").trim
                            End If
                        Next
                    End If
                    Riga = ""
                    CodContratto = ""
                    UrgenzaConsegna = ""
                    'recupero dati testata interna
                    TestataDDT = FunzDDTV.RecuperaTestataDDTVendita(DBDataRead, KeyDoc)
                    ' A missing delivery note header aborts the whole run rather than only
                    ' skipping this note.
                    If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & KeyDoc)
                    ' Contract code and urgency come from the element parameters, so every note in
                    ' the run gets the same values.
                    If HashPAElemento IsNot Nothing Then
                        For Each ElementoPA As Object In HashPAElemento
                            If (ElementoPA.key & "").trim = "CODCONTRATTO" Then
                                CodContratto = (ElementoPA.value & "").Trim
                            ElseIf (ElementoPA.key & "").trim = "URGENZACONSEGNA" Then
                                UrgenzaConsegna = (ElementoPA.value & "").Trim
                            End If
                        Next
                    End If

                    ' Each record starts with the type letter "B" and a space.
                    Riga &= "B"
                    Riga &= " "
                    ' Date field: the urgency code followed by the mandatory shipping date when
                    ' that parameter is a valid date. Failing that, a space and the delivery date.
                    ' Otherwise a space and eight zeros.
                    If Utility.IsDate(DataTassativaSped) Then
                        Riga &= UrgenzaConsegna
                        Riga &= DataTassativaSped
                    ElseIf Utility.IsDate(TestataDDT.DataConsegna) Then
                        Riga &= " "
                        Riga &= TestataDDT.DataConsegna
                    Else
                        Riga &= " "
                        Riga &= "00000000"
                    End If
                    ' The note number loses its "DT" text and is zero-padded on the left to 20
                    ' characters, e.g. "DT123" becomes 17 zeros followed by "123". PadLeft never
                    ' shortens a longer value.
                    Riga &= TestataDDT.NumeroDDT.Replace("DT", "").ToString.PadLeft(20, "0")
                    Riga &= TestataDDT.DataDDT
                    '-------------
                    'Ragione Sociale Clien Tesfatt e indirizzo
                    '-------------
                    Dim RagSocClielfatt As String = ""
                    ' The billing customer's default addresses are loaded too, because its first
                    ' address feeds the first address block below.
                    AnagElemento = FunzElementi.PrelevaAnagraficaElementi(DBDataRead, TestataDDT.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                    If If(AnagElemento.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataDDT.ClienteFatturazione)
                    RagSocClielfatt = Utility.ValidateString(If(AnagElemento.RagioneSociale, "").Trim, TelnoVan.TelnoVan.MatchType.HtmlStreep)
                    ' Names longer than 35 characters are split over two 35-character fields. A
                    ' 50-character name gives its first 35 characters, then the remaining 15
                    ' padded with spaces to 35. Anything past 70 characters is dropped.
                    If If(RagSocClielfatt, "").trim.Length > 35 Then
                        RagSocClente = If(RagSocClielfatt, "").trim
                        RagSocClente2 = If(RagSocClielfatt, "").trim.Substring(35, RagSocClente.Length - 35)
                        If If(RagSocClente2, "").trim.Length > 35 Then RagSocClente2 = If(RagSocClente2, "").Trim.Substring(0, 35)
                        RagSocClente = If(RagSocClielfatt, "").trim.Substring(0, 35)
                    Else
                        RagSocClente = If(RagSocClielfatt, "").trim
                        RagSocClente2 = ""
                    End If
                    Riga &= RagSocClente.ToString.PadRight(35, " ")
                    Riga &= RagSocClente2.ToString.PadRight(35, " ")
                    '---------------------
                    'Recupero intestatario
                    '---------------------
                    Dim AnagIntestatario2 As New FunzioniElementi.AnagraficaElementi
                    ' The original holder must exist even when the billing customer has an
                    ' address, since its addresses are the fallback here and again in the
                    ' destination block.
                    AnagIntestatario2 = FunzElementi.PrelevaAnagraficaElementi(DBDataRead, TestataDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                    If If(AnagIntestatario2.Codice, "").Trim = "" Then Throw New Exception("er_Intestatario")
                    ' se l'intestatario è diverso  dal cliente fatturazione prendo l'indirizzo di quest'ultimo se c'è altrimenti prendo quello dell'intestatario
                    IndirizzoClienteDef = New FunzioniElementi.AnagraficaIndirizzo
                    ' The first address block uses the billing customer's first address, else the
                    ' holder's first one. If neither exists, an empty address is used and its
                    ' fields come out blank.
                    If AnagElemento.Indirizzi IsNot Nothing AndAlso AnagElemento.Indirizzi.Count > 0 Then
                        IndirizzoClienteDef = AnagElemento.Indirizzi(0)
                    ElseIf AnagIntestatario2.Indirizzi IsNot Nothing AndAlso AnagIntestatario2.Indirizzi.Count > 0 Then
                        IndirizzoClienteDef = AnagIntestatario2.Indirizzi(0)
                    End If
                    ' Street and house number are joined, sanitized and split into two
                    ' 35-character fields, the same way as the name.
                    ViaClienteSped = Utility.ValidateString((IndirizzoClienteDef.Via & " " & IndirizzoClienteDef.Civico).trim, TelnoVan.TelnoVan.MatchType.HtmlStreep)
                    ViaClienteSped2 = ""
                    If (ViaClienteSped).Length > 35 Then
                        ViaClienteSped2 = ViaClienteSped.Substring(35, ViaClienteSped.Length - 35)
                        If If(ViaClienteSped2, "").Trim.Length > 35 Then ViaClienteSped2 = If(ViaClienteSped2, "").Trim.Substring(0, 35)
                        ViaClienteSped = ViaClienteSped.Substring(0, 35)
                    End If
                    Riga &= ViaClienteSped.ToString.PadRight(35, " ")
                    Riga &= ViaClienteSped2.ToString.PadRight(35, " ")
                    ' Postcode is a fixed 10-character field: longer values are cut and shorter
                    ' ones are padded with spaces.
                    If If(IndirizzoClienteDef.CAP, "").Trim.Length > 10 Then
                        Riga &= If(IndirizzoClienteDef.CAP, "").Trim.Substring(0, 10)
                    Else
                        Riga &= If(IndirizzoClienteDef.CAP, "").Trim.ToString.PadRight(10, " ")
                    End If
                    CittaClienteSped = Utility.ValidateString(If(IndirizzoClienteDef.Localita, "").Trim, TelnoVan.TelnoVan.MatchType.HtmlStreep)
                    If If(CittaClienteSped, "").Trim.ToString.Length > 35 Then
                        Riga &= If(CittaClienteSped, "").Trim.Substring(0, 35)
                    Else
                        Riga &= If(CittaClienteSped, "").ToString.PadRight(35, " ")
                    End If
                    If If(IndirizzoClienteDef.Provincia, "").Trim.ToString.Length > 2 Then
                        Riga &= If(IndirizzoClienteDef.Provincia, "").Trim.Substring(0, 2)
                    Else
                        Riga &= If(IndirizzoClienteDef.Provincia, "").ToString.PadRight(2, " ")
                    End If
                    If IndirizzoClienteDef.Nazione > 0 Then
                        ' The nation id is mapped through an_nazioni to its prefix, written in a
                        ' 3-character field.
                        CodiceNazione = (Utility.GetCodeValue(DBDataRead, "an_nazioni", IndirizzoClienteDef.Nazione, "CODICE", "PREFISSONAZIONE", False, Nothing, "", -1) & "").ToString
                        Riga &= If(CodiceNazione, "").Trim.ToString.PadRight(3, " ")
                    Else
                        ' ListDoc is never assigned in this method, so this and the later ListDoc
                        ' fields write blanks of the given width.
                        Riga &= ListDoc.ToString.PadRight(3, " ")
                    End If
                    '--------------------------
                    'Recupero indirizzo differente
                    '--------------------------
                    AnagIntestatario = AnagIntestatario2
                    ' Destination block. A non-blank alternate address id must parse as an
                    ' integer, or the call throws. If it is positive, that address is used, and
                    ' its owner's data is loaded when the owner is not the original holder.
                    If If(TestataDDT.IndirizzoAlternativo, "").Trim <> "" AndAlso Integer.Parse(If(TestataDDT.IndirizzoAlternativo, "")) > 0 Then
                        IndirizzoClienteDef = FunzElementi.PrelevaAnagraficaIndirizzo(DBDataRead, TestataDDT.IndirizzoAlternativo)
                        If IndirizzoClienteDef.Codice <= 0 Then Throw New Exception("er_IndirizzoAlternativo")
                        If IndirizzoClienteDef.Elemento <> TestataDDT.IntestatarioOriginale Then
                            AnagIntestatario = FunzElementi.PrelevaAnagraficaElementi(DBDataRead, IndirizzoClienteDef.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                            If If(AnagIntestatario.Codice, "").Trim = "" Then Throw New Exception("er_ClienteAlternativoSpedizione")
                        End If
                    ElseIf AnagIntestatario2.Indirizzi IsNot Nothing AndAlso AnagIntestatario2.Indirizzi.Count > 0 Then
                        ' Without an alternate address, the holder's first address becomes the
                        ' destination. The holder is loaded again without addresses just to check
                        ' that it exists.
                        AnagIntestatario = FunzElementi.PrelevaAnagraficaElementi(DBDataRead, TestataDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        If If(AnagIntestatario.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataDDT.IntestatarioOriginale)
                        IndirizzoClienteDef = AnagIntestatario2.Indirizzi(0)
                    End If
                    'recupero intestatario
                    RagSocClente = ""
                    ' When the alternate address belongs to the holder itself and has a
                    ' description, that description is used as the consignee name instead of the
                    ' business name.
                    If TestataDDT.IndirizzoAlternativo <> "" AndAlso TestataDDT.IntestatarioOriginale = IndirizzoClienteDef.Elemento AndAlso IndirizzoClienteDef.Descrizione <> "" Then
                        RagSocClente = IndirizzoClienteDef.Descrizione
                    Else
                        RagSocClente = AnagIntestatario.RagioneSociale
                    End If


                    RagSocClente2 = ""
                    ' Same 35 plus 35 split as the billing name, applied to the consignee name.
                    If RagSocClente.Length > 35 Then
                        RagSocClente2 = RagSocClente.Substring(35, RagSocClente.Length - 35)
                        If If(RagSocClente2, "").trim.Length > 35 Then RagSocClente2 = If(RagSocClente2, "").trim.Substring(0, 35)
                        RagSocClente = RagSocClente.Substring(0, 35)
                    End If
                    Riga &= RagSocClente.ToString.PadRight(35, " ")
                    Riga &= RagSocClente2.ToString.PadRight(35, " ")

                    ' From here on, a missing destination field does not throw. It appends a
                    ' comma-terminated code to this note's entry in HashErrori, e.g.
                    ' "at_indirizzo_zust,at_cap_zust,", and the record is still built.
                    ViaClienteSped = Utility.ValidateString((IndirizzoClienteDef.Via & " " & IndirizzoClienteDef.Civico).trim, TelnoVan.TelnoVan.MatchType.HtmlStreep)
                    If If(ViaClienteSped, "").Trim = "" Then
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_indirizzo_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_indirizzo_zust" & ",")
                        End If
                    End If
                    ViaClienteSped2 = ""
                    If (ViaClienteSped).Length > 35 Then
                        ViaClienteSped2 = ViaClienteSped.Substring(35, ViaClienteSped.Length - 35)
                        If If(ViaClienteSped2, "").Trim.Length > 35 Then ViaClienteSped2 = If(ViaClienteSped2, "").Trim.Substring(0, 35)
                        ViaClienteSped = ViaClienteSped.Substring(0, 35)
                    End If
                    Riga &= ViaClienteSped.ToString.PadRight(35, " ")
                    Riga &= ViaClienteSped2.ToString.PadRight(35, " ")

                    ' Empty postcode is reported, but the field is still written as 10 spaces.
                    If If(IndirizzoClienteDef.CAP, "").Trim = "" Then
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_cap_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_cap_zust" & ",")
                        End If
                    End If
                    If If(IndirizzoClienteDef.CAP, "").Trim.Length > 10 Then
                        Riga &= If(IndirizzoClienteDef.CAP, "").Trim.Substring(0, 10)
                    Else
                        Riga &= If(IndirizzoClienteDef.CAP, "").Trim.ToString.PadRight(10, " ")
                    End If

                    CittaClienteSped = Utility.ValidateString(If(IndirizzoClienteDef.Localita, "").Trim, TelnoVan.TelnoVan.MatchType.HtmlStreep)
                    ' Empty locality is reported and written as 35 spaces.
                    If If(CittaClienteSped, "").Trim = "" Then
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_localita_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_localita_zust" & ",")
                        End If
                    End If
                    If If(CittaClienteSped, "").Trim.ToString.Length > 35 Then
                        Riga &= If(CittaClienteSped, "").Trim.Substring(0, 35)
                    Else
                        Riga &= If(CittaClienteSped, "").ToString.PadRight(35, " ")
                    End If

                    ' Empty province is reported. The field is 2 characters wide, so longer values
                    ' are cut.
                    If If(IndirizzoClienteDef.Provincia, "").Trim = "" Then
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_provincia_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_provincia_zust" & ",")
                        End If
                    End If
                    If If(IndirizzoClienteDef.Provincia, "").Trim.ToString.Length > 2 Then
                        Riga &= If(IndirizzoClienteDef.Provincia, "").Trim.Substring(0, 2)
                    Else
                        Riga &= If(IndirizzoClienteDef.Provincia, "").ToString.PadRight(2, " ")
                    End If

                    If IndirizzoClienteDef.Nazione > 0 Then
                        ' A nation whose lookup yields no prefix is reported the same way as a
                        ' missing nation.
                        CodiceNazione = (Utility.GetCodeValue(DBDataRead, "an_nazioni", IndirizzoClienteDef.Nazione, "CODICE", "PREFISSONAZIONE", False, Nothing, "", -1) & "").ToString
                        If If(CodiceNazione, "").Trim = "" Then
                            If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                                HashErrori(TestataDDT.Chiave) &= "at_nazione_zust" & ","
                            Else
                                HashErrori.Add(TestataDDT.Chiave, "at_nazione_zust" & ",")
                            End If
                        End If
                        Riga &= If(CodiceNazione, "").Trim.ToString.PadRight(3, " ")
                    Else
                        ' No nation on the destination address is an error, and three blanks are
                        ' written.
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_nazione_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_nazione_zust" & ",")
                        End If
                        Riga &= ListDoc.ToString.PadRight(3, " ")
                    End If
                    'Numero di colli
                    If TestataDDT.TotaleColli = 0 Then
                        ' Zero packages is reported as an error, but the value is still written.
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_colli_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_colli_zust" & ",")
                        End If
                    End If
                    totaleColli = TestataDDT.TotaleColli
                    ' Only the integer part of the package count is kept, zero-padded to 5 digits,
                    ' e.g. 12 becomes "00012".
                    TempParteIntera = CStr(Math.Truncate(totaleColli))
                    Riga &= TempParteIntera.ToString.PadLeft(5, "0")
                    'Peso lordo
                    If TestataDDT.PesoLordo = 0 Then
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_peso_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_peso_zust" & ",")
                        End If
                    End If
                    Peso = TestataDDT.PesoLordo
                    TempParteIntera = CStr(Math.Truncate(Peso))
                    ' The decimals are taken as the text after the comma in the "N" format. This
                    ' assumes the current culture uses a comma as the decimal separator, e.g.
                    ' Italian 1234.5 gives "1.234,50", so the field is "01234" followed by "50".
                    TempParteDecimale = Peso.ToString("N").Split(",")(1)
                    If TempParteDecimale.ToString.Length > 2 Then TempParteDecimale = TempParteDecimale.Substring(0, 2)
                    ' Weight is 5 integer digits plus 2 decimals with no separator. An integer
                    ' part over 5 digits is not cut, so the record grows.
                    Riga &= TempParteIntera.ToString.PadLeft(5, "0") & TempParteDecimale.ToString.PadRight(2, "0")
                    Volume = TestataDDT.TotaleVolume
                    TempParteIntera = CStr(Math.Truncate(Volume))
                    TempParteDecimale = Volume.ToString("N").Split(",")(1)
                    If TempParteDecimale.ToString.Length > 2 Then TempParteDecimale = TempParteDecimale.Substring(0, 2)
                    ' Volume uses the same 5 plus 2 layout as weight.
                    Riga &= TempParteIntera.ToString.PadLeft(5, "0") & TempParteDecimale.ToString.PadRight(2, "0")
                    ' Fixed zero-filled field of 9 characters.
                    Riga &= "000000000"
                    pallets = TestataDDT.Pallet
                    TempParteIntera = CStr(Math.Truncate(pallets))
                    TempParteDecimale = pallets.ToString("N").Split(",")(1)
                    If TempParteDecimale.ToString.Length > 2 Then TempParteDecimale = TempParteDecimale.Substring(0, 2)
                    ' Pallets use 7 integer digits plus 2 decimals, derived the same way.
                    Riga &= TempParteIntera.ToString.PadLeft(7, "0") & TempParteDecimale.ToString.PadRight(2, "0")
                    ' Two more zero-filled fields, of 9 and 11 characters.
                    Riga &= "000000000"
                    Riga &= "00000000000"
                    ' testata per vettore
                    Dim Noteletterasped1 As String = ""
                    'Aggiunta segnaposto note lettera di vettura
                    Dim Note As ArrayList = Nothing
                    ' Notes on the delivery note header are read in HTML mode, all of them.
                    Note = FunzDDTV.RecuperaNoteTestataDDTVendita(DBDataRead, TestataDDT.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
                    If Note IsNot Nothing AndAlso Note.Count > 0 Then
                        For Each objNota As FunzioniCommenti.Nota In Note
                            ' Only notes placed at the bottom ("FONDO") and flagged for the
                            ' delivery note are joined, each followed by a space.
                            If (objNota.CampiCodice.Item("POSIZIONE") & "").ToString.Trim.ToUpper = "FONDO" Then
                                'se la nota è solo per il DDT
                                If (objNota.CampiCodice.Item("DDT") & "").ToString.Trim.ToLower = "true" Then
                                    Noteletterasped1 &= If(objNota.pa, "").Trim & " "
                                End If
                            End If
                        Next
                    End If
                    ' The joined notes fill a fixed 250-character field, cut or padded with
                    ' spaces.
                    If If(Noteletterasped1, "").Trim.Length > 250 Then
                        Riga &= If(Noteletterasped1, "").Trim.Substring(0, 250)
                    Else
                        Riga &= If(Noteletterasped1, "").Trim.ToString.PadRight(250, " ")
                    End If

                    ' A missing contract code is reported for every note, since it comes from the
                    ' element parameters.
                    If If(CodContratto, "").Trim = "" Then
                        If HashErrori.ContainsKey(TestataDDT.Chiave) Then
                            HashErrori(TestataDDT.Chiave) &= "at_codicecontratto_zust" & ","
                        Else
                            HashErrori.Add(TestataDDT.Chiave, "at_codicecontratto_zust" & ",")
                        End If
                    End If
                    ' Contract code is padded to 3 characters. A longer code is not cut.
                    Riga &= CodContratto.ToString.PadRight(3, " ")
                    Riga &= ListDoc.ToString.PadRight(10, " ")

                    Riga &= ListDoc.ToString.PadRight(60, " ")
                    Riga &= ListDoc.ToString.PadRight(60, " ")
                    ' Each record ends with "*".
                    Riga &= "*"
                    ' A record is written only if its note has no error entry, including an entry
                    ' the caller may have added before the call. FlagOk marks that at least one
                    ' record was written.
                    If Not HashErrori.ContainsKey(TestataDDT.Chiave) Then
                        SWright.WriteLine(Riga)
                        FlagOk = True
                        '--------------------------------------
                        ' reperimento keyDocumentio bartolini
                        '--------------------------------------
                        If If(ListaKeyDDT, "").Trim = "" Then
                            ' Each written note's key is appended to the batch key list, which may
                            ' already hold the keys of the existing batch.
                            ListaKeyDDT = TestataDDT.Chiave
                        Else
                            ListaKeyDDT &= "," & TestataDDT.Chiave
                        End If
                    End If
                Next
            End If


            ' Closing the writer also closes the file stream and flushes it. The archive calls
            ' below read the finished file, so this must come first.
            SWright.Close()
            ' If no record was written, neither the archive nor the batch rows change. The local
            ' file is still deleted, and the call still returns True.
            If FlagOk Then
                If ChiaveBart > 0 Then
                    ' Existing batch: the archived document is replaced with the appended file,
                    ' then the batch row gets the full key list.
                    If FunzDocumentale.SovraScriviFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, Chiave, NomeFile, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.PWArchivio) <= 0 Then Throw New Exception("er_SovraScriviFile")
                    If FunzDDTV.ModificaDocVettore(DBData, DBDataTran, ChiaveBart, ListaKeyDDT) = False Then Throw New Exception("ER_ModBartDDT_" & ChiaveBart)
                Else
                    ' New batch: the row is inserted first because its key is part of the archived
                    ' file name.
                    ChiaveBart = FunzDDTV.InserisciDocVettore(DBData, DBDataTran, ListaKeyDDT, "", VettoreRif)
                    If ChiaveBart <= 0 Then Throw New Exception("ER_InsBartDoc_")
                    ' Archive name: "SPE" followed by the batch key zero-padded to 5 digits, e.g.
                    ' key 42 gives "SPE00042.txt". Keys longer than 5 digits are not cut.
                    DefNameFile = DefNameFile.Replace("SPE", "SPE" & ChiaveBart.ToString.PadLeft(5, "0")) & EstFile
                    ' Saved as type "VTZU", which is how the lookup above finds it on the next
                    ' run. The carrier passed in comes from the last note processed in the loop.
                    IdFile = FunzDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, DefNameFile, NomeFile, 0, "", "VTZU", DefNameFile, "", "", Login.Utente, 0, EstFile, DateTime.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, TestataDDT.Vettore, 0)
                    If IdFile <= 0 Then Throw New Exception("er_SalvaFile")
                    ' Links the saved file id to the carrier so the document can be found from the
                    ' carrier side.
                    If FunzDDTV.AggiungiDocVettore(DBData, DBDataTran, IdFile, "", "", VettoreRif) = False Then Throw New Exception("er_AggiungiDocVettore_" & VettoreRif)
                End If

            End If
            ' The local copy is removed only on this path. After an exception the temporary file
            ' stays on disk.
            System.IO.File.Delete(NomeFile)
            Return True
        Catch ex As Exception
            ' Any failure, including a thrown error code, is logged under the current user.
            ' HashErrori keeps whatever codes were added before the failure.
            Utility.LogRecord(ex, Login.Utente)
            Try
                ' The inner Try swallows close errors so the method still returns False.
                If SWright IsNot Nothing Then SWright.Close()
                If FileTempZust IsNot Nothing Then FileTempZust.Close()
            Catch
            End Try
            ' False tells the caller to roll back its transactions. This method never commits or
            ' rolls back itself.
            Return False
        End Try
    End Function
#End Region


End Class
