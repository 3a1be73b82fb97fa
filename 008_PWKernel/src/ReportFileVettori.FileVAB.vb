' Builds a fixed-width consignment text file for one carrier from a list of sales delivery notes
' (DDT), one ASCII line per note. It then stores the file in the document archive and records
' which notes it now covers. Run-time options come from the carrier's additional parameters in
' HashPAElemento. Each record draws on the note header, the consignee's master data and address,
' and the note's own extra parameters. If an open, unsent carrier document already exists for the
' company and carrier, the new lines are appended to its archived file and its note list is
' extended. Otherwise a new file and carrier document are created. Any failure is logged and turns
' into a False result.
Imports System.IO
Imports TelnoVan
Imports FileManager

Partial Public Class ReportFileVettori
    Inherits Utility


    ''' <summary>
    ''' Returns True only when every note in ListaKddt was written and both the archive save and the
    ''' carrier-document write succeeded. Every error, including failed type conversions of
    ''' parameter values, is caught below and gives False. DBData/DBDataTran carry all writes and
    ''' the lookup of the open document; DBDataRead is used for master-data reads;
    ''' DBArchivio/DBArchivioTran are passed only to the archive save.
    ''' </summary>
    Public Function GeneraFileVAB(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ObjForn As FunzioniElementi.AnagraficaElementi, ListaKddt As String, VettoreRif As String, HashPAElemento As Hashtable, AccodaDataNomeFile As Boolean, DataNomeFile As String) As Boolean
        ' The stream and writer are declared outside the Try so the Catch block can close
        ' whichever of them was opened before the failure.
        Dim myFileStream As FileStream = Nothing
        Dim myStrWr As StreamWriter = Nothing
        Try

            Dim FunFIL As New FunzioniDocumentale(Login)
            Dim FunVenDoc As New FunzioniDDTVendita(Login)
            Dim FunAnag As New FunzioniElementi(Login)
            Dim FunPA As New FunzioniParametriAggiuntivi(Login)

            Dim objODBCDataAdapter As Odbc.OdbcDataAdapter
            Dim objOdbcCommand As Odbc.OdbcCommand
            Dim objDataTable As DataTable


            'parametri aggiuntivi file VAB 
            Dim TipoDocVAB As String = ""
            Dim EstensionefileVAB As String = ""
            Dim filialeMittente As Integer = 0
            Dim filialeDestinatario As Integer = 0
            Dim Codicebollavettore As String = ""
            Dim Codclieemittente As String = ""
            Dim CodiceTariffa As Integer = 0
            Dim Tiposervizio As String = ""
            Dim Naturamerce As String = ""
            Dim Giornochiusura1 As String = ""
            Dim Giornochiusura2 As String = ""
            Dim Zonaconsegna As String = ""
            Dim CodtrattoMerce As String = ""
            Dim fermodeposito As String = ""
            Dim tipoconsegna As String = ""
            Dim codpartcons As String = ""
            Dim codpartgiac As String = ""
            Dim codpartvar As String = ""
            Dim Consegnapart1 As String = ""
            Dim Consegnapart2 As String = ""
            Dim nonesclvolume As Boolean = False
            Dim chiudiFilaogni700byte As Boolean = False
            Dim PrintRifMitt As Boolean = False
            Dim PrintData As Boolean = False
            Dim TipoBancale As String = ""

            ' IntCod receives the archive key of a newly saved file. ChiaveDocVet is the key of an
            ' open carrier document, where 0 means none exists. idImport is the archive key that
            ' gets overwritten when appending.
            Dim IntCod As Integer = 0
            Dim ChiaveDocVet As Integer = 0
            Dim idImport As Integer = 0
            Dim Progressivo As Integer = 0
            ' ListaDDTNew starts from the open document's LISTADDT, so the keys of the notes
            ' written now are added after the ones it already holds.
            Dim ListaDDTNew As String = ""
            Dim listadoc As String = ""
            ' CampoVuoto is never assigned, so padding it yields runs of pad characters only:
            ' PadLeft(2,"0") gives "00" and PadRight(25," ") gives 25 blanks.
            Dim CampoVuoto As String = ""


            'IndirizzoAlternativo
            Dim ddtven As New FunzioniDDTVendita.TestataDDTVendita
            Dim indirizzo As New FunzioniElementi.AnagraficaIndirizzo
            Dim anag As New FunzioniElementi.AnagraficaElementi


            ' The carrier must resolve to financial parameters with a positive Codice; otherwise
            ' the run stops before any file is touched.
            If FunAnag.PrelevaAnagraficaParametriFinanziariDaElemento(DBDataRead, (VettoreRif & "").Trim).Codice <= 0 Then
                Throw New Exception("er_PrelevaAnagraficaParametriFinanziariDaElemento_" & (VettoreRif & "").Trim)
            End If


            'Variabili campi anagrafici  
            Dim DestinatarioMerce As String = ""   'RagSoc.Trim
            Dim DestinatarioMerceAgg As String = "" 'Continuazione RagSoc.trim
            Dim via As String = ""
            Dim cap As String = ""
            Dim citta As String = ""
            Dim prov As String = ""
            Dim nazione As String = ""
            Dim codifnazioni As String = ""
            Dim note As String = ""
            Dim totper As Integer = 0
            Dim totriv As Integer = 0
            Dim datatassativa As Integer = 0
            Dim HashParam As Hashtable = Nothing
            Dim [ParamArray] As ArrayList = Nothing

            ' A missing hashtable leaves every option at its default, and the defaults for
            ' document type and extension are applied below.
            If Not HashPAElemento Is Nothing Then

                For Each Parametro As Object In HashPAElemento

                    ' Keys are matched after trimming, and unknown keys are ignored. The numeric
                    ' options (branches, tariff) and the Boolean flags rely on implicit
                    ' conversion, so a non-convertible value throws and the function returns
                    ' False.
                    Select Case (Parametro.key & "").trim

                        Case "TIPODOCVAB"

                            TipoDocVAB = (Parametro.value & "").trim

                        Case "ESTFILE"

                            EstensionefileVAB = (Parametro.value & "").trim

                        Case "FILIALEPARTENZA"

                            filialeMittente = (Parametro.value & "").trim

                        Case "FILIALEDIARRIVO"

                            filialeDestinatario = (Parametro.value & "").trim

                        Case "CODICEBOLLAVETTORE"

                            Codicebollavettore = (Parametro.value & "").trim
                            ' Both the carrier bill code and the sender customer code are cut to
                            ' their field widths here (2 and 7 characters). The record builder
                            ' later pads them but never truncates them.
                            If (Codicebollavettore & "").Trim.Length > 2 Then Codicebollavettore = (Codicebollavettore & "").Trim.Substring(0, 2)

                        Case "CODCLIEMITTENTE"

                            Codclieemittente = (Parametro.value & "").trim
                            If (Codclieemittente & "").Trim.Length > 7 Then Codclieemittente = (Codclieemittente & "").Trim.Substring(0, 7)

                        Case "CODICETARIFFA"

                            CodiceTariffa = (Parametro.value & "").trim

                        Case "TIPOSERVIZIOVETTORE"

                            Tiposervizio = (Parametro.value & "").trim

                        Case "NATURAMERCEMITTENTE"

                            Naturamerce = (Parametro.value & "").trim


                        Case "GIORNOCHIUSURA1"
                            Giornochiusura1 = (Parametro.value & "").trim

                        Case "GIORNOCHIUSURA2"
                            Giornochiusura2 = (Parametro.value & "").trim

                        Case "ZONACONSEGNA"
                            Zonaconsegna = (Parametro.value & "").trim

                        Case "CODTRATTMERCE"
                            CodtrattoMerce = (Parametro.value & "").trim

                        Case "FERMODEPOSITO"
                            fermodeposito = (Parametro.value & "").trim

                        Case "TIPOCONSEGNA"
                            tipoconsegna = (Parametro.value & "").trim

                        Case "CODPARTCONS"
                            codpartcons = (Parametro.value & "").trim

                        Case "CODPARTGIAC"
                            codpartgiac = (Parametro.value & "").trim

                        Case "CODPARTVAR"
                            codpartvar = (Parametro.value & "").trim

                        Case "CONSEGNAPARTICOLARE1"
                            Consegnapart1 = (Parametro.value & "").trim

                        Case "CONSEGNAPARTICOLARE2"
                            Consegnapart2 = (Parametro.value & "").trim

                        ' A True value here makes the volume field write zero; despite the
                        ' variable name, False keeps the note's real volume.
                        Case "ESCLUDIVOLUME"
                            nonesclvolume = Parametro.value

                        Case "NOTAINDIDETTRITIRO"
                            chiudiFilaogni700byte = Parametro.value

                        Case "PRINTRIFMITTENTE"
                            PrintRifMitt = Parametro.value

                        Case "PRINTDATACONS"
                            PrintData = Parametro.value

                        Case "TIPOBANCALE"
                            TipoBancale = Parametro.value

                    End Select

                Next

            End If


            ' Default document type used both to recognise an existing archived file and to type a
            ' newly saved one.
            If (TipoDocVAB & "").Trim = "" Then TipoDocVAB = "BARVAB"

            If (EstensionefileVAB & "").Trim = "" Then EstensionefileVAB = ".txt"

            ' With AccodaDataNomeFile set and DataNomeFile "X", the name becomes "FNVAB00R_X.txt"
            ' when the extension is left at its default.
            Dim nomeFIlE As String = "FNVAB00R"
            If AccodaDataNomeFile Then nomeFIlE = nomeFIlE & "_" & DataNomeFile
            nomeFIlE = nomeFIlE & EstensionefileVAB
            ' This temporary path is used only when no open carrier document exists; otherwise it
            ' is replaced by the path of the file retrieved from the archive.
            Dim tempFilePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & nomeFIlE
            Dim Effettivo As Decimal = 0
            Dim QtaInc As String = ""
            Dim QtaDec As String = ""
            Dim stringaRecord As String = ""


            'carica dal db la lista di DDT
            Dim Qry As String = "SELECT * FROM dt_bartoliniddt where (DITTA IS NULL OR DITTA = '' OR DITTA  = ?) AND " &
                             "(STATO IS NULL OR STATO = '') AND " &
                             "INVIATO=0 AND " &
                             "VETTORERIF=?"
            ' The query selects unsent carrier documents with no state for this carrier whose
            ' company is blank or the current company. Parameters are positional, so the two
            ' AddWithValue calls must stay in the order of the question marks.
            objOdbcCommand = New Odbc.OdbcCommand(Qry, DBData, DBDataTran)
            objOdbcCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            objOdbcCommand.Parameters.AddWithValue("VETTORERIF", (VettoreRif & "").Trim)
            objODBCDataAdapter = New Odbc.OdbcDataAdapter(objOdbcCommand)
            objDataTable = New DataTable
            objODBCDataAdapter.Fill(objDataTable)

            ' If several rows match, the values of the last one win. If none match, ChiaveDocVet
            ' stays 0 and a new file is created.
            For Each riga As Object In objDataTable.Rows
                ChiaveDocVet = riga("CHIAVE")
                ListaDDTNew = riga("LISTADDT")
                listadoc = riga("LISTADOC")
            Next


            'verifica che esista già il documento 
            Dim itemStringDB As FunzioniDocumentale.DocumentProperty = Nothing
            Dim itemStringDB2 As FunzioniDocumentale.DocumentProperty = Nothing
            ' LISTADOC is a comma-separated list of archive keys. A non-numeric entry makes
            ' Integer.Parse throw, which ends the run with False.
            If (listadoc & "").Trim <> "" Then
                Dim listaD() As String = listadoc.Split(",")
                For Each chiave As String In listaD
                    itemStringDB = FunFIL.ProprietaDocumento(DBData, DBDataTran, Integer.Parse(chiave))
                    ' Among the linked documents, the last one whose type equals TipoDocVAB is the
                    ' file that gets extended.
                    If itemStringDB.TipoDocumento = TipoDocVAB Then itemStringDB2 = itemStringDB
                Next 'recupero chiave documento 
            End If '(listadoc & "").Trim <> "" 


            If ChiaveDocVet <> 0 Then
                'recupera il file 
                tempFilePath = FunFIL.RecuperaFileFromPWArchivio(itemStringDB2)
                ' Append mode adds the new records after the lines already in the retrieved file.
                myFileStream = New FileStream(tempFilePath, System.IO.FileMode.Append, System.IO.FileAccess.Write)
                idImport = itemStringDB2.Codice
            Else
                idImport = 0
                myFileStream = New FileStream(tempFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            End If

            ' ASCII encoding writes any character outside the ASCII range as "?", so accented
            ' names do not shift the fixed field widths.
            myStrWr = New StreamWriter(myFileStream, System.Text.Encoding.ASCII)


            ' Each comma-separated entry is a DDT key. The per-record working values are reset
            ' first so that nothing carries over from the previous note.
            For Each ddt As String In ListaKddt.Trim.Split(",")

                stringaRecord = ""
                datatassativa = 0
                ddtven = FunVenDoc.RecuperaTestataDDTVendita(DBDataRead, ddt)

                ' One unknown note aborts the whole batch: the lines already written stay in the
                ' temporary file and are never stored.
                If ddtven.Chiave <= 0 Then

                    Throw New Exception("er_RecuperaTestataDDTVendita_" & ddt)

                Else

                    'recupera le date tassative da parametro aggiuntivo 
                    HashParam = Nothing
                    ' The empty loop below just leaves HashParam pointing at the last hashtable in
                    ' the list, and only that one is searched for the mandatory delivery date.
                    [ParamArray] = FunPA.RecuperaListaCampoValoreParametri(DBDataRead, "dt_ddtven_head_pa", FunzioniParametriAggiuntivi.keyType.chiave, ddtven.Chiave, True, 0, "")
                    If Not [ParamArray] Is Nothing AndAlso [ParamArray].Count > 0 Then
                        For Each HashParam In [ParamArray]
                        Next
                    End If
                    ' Without a DATATASSATIVASPED value, datatassativa stays 0, which later
                    ' selects the note's own delivery date.
                    If Not HashParam Is Nothing Then

                        For Each Param As Object In HashParam

                            Select Case (Param.key & "").trim

                                Case "DATATASSATIVASPED"
                                    datatassativa = (Param.value & "").trim

                            End Select

                        Next

                    End If


                    ' An alternative delivery address takes precedence; its owner element supplies
                    ' the master data. Otherwise the original holder's first address is used, and
                    ' it must have a positive Codice.
                    If ddtven.IndirizzoAlternativo <> "" Then
                        indirizzo = FunAnag.PrelevaAnagraficaIndirizzo(DBDataRead, ddtven.IndirizzoAlternativo)
                        If indirizzo.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & ddtven.IndirizzoAlternativo)
                        anag = FunAnag.PrelevaAnagraficaElementi(DBDataRead, indirizzo.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        If (anag.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & indirizzo.Elemento)
                    Else
                        anag = FunAnag.PrelevaAnagraficaElementi(DBDataRead, ddtven.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                        If (anag.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ddtven.IntestatarioOriginale)
                        indirizzo = New FunzioniElementi.AnagraficaIndirizzo
                        If Not anag.Indirizzi Is Nothing AndAlso anag.Indirizzi.Count > 0 Then
                            indirizzo = anag.Indirizzi(0)
                        End If
                        If indirizzo.Codice <= 0 Then Throw New Exception("er_Indirizzo_" & anag.Codice)
                    End If

                    ' The address description replaces the company name only when the alternative
                    ' address belongs to the note's original holder and has a description.
                    DestinatarioMerce = ""
                    If ddtven.IndirizzoAlternativo <> "" AndAlso ddtven.IntestatarioOriginale = indirizzo.Elemento AndAlso indirizzo.Descrizione <> "" Then
                        DestinatarioMerce = indirizzo.Descrizione
                    Else
                        DestinatarioMerce = anag.RagioneSociale
                    End If
                    DestinatarioMerceAgg = ""
                    ' The name is split across two 35-character fields, and anything beyond 70
                    ' characters is dropped. A 50-character name gives the first 35 characters
                    ' plus the remaining 15 padded to 35.
                    If DestinatarioMerce.Length > 35 Then
                        DestinatarioMerceAgg = DestinatarioMerce.Substring(35, DestinatarioMerce.Length - 35)
                        If DestinatarioMerceAgg.Length > 35 Then DestinatarioMerceAgg = DestinatarioMerceAgg.Substring(0, 35)
                        DestinatarioMerce = DestinatarioMerce.Substring(0, 35)
                    End If
                    ' Street and number are joined, then each address field is cut to its record
                    ' width: 35 for street and city, 9 for postcode, 2 for province.
                    via = (indirizzo.Via & " " & indirizzo.Civico).Trim
                    If via.Length > 35 Then via = via.Substring(0, 35)
                    cap = (indirizzo.CAP & "").Trim
                    If cap.Length > 9 Then cap = cap.Substring(0, 9)
                    citta = (indirizzo.Localita & "").Trim
                    If citta.Length > 35 Then citta = citta.Substring(0, 35)
                    prov = (indirizzo.Provincia & "").Trim
                    If prov.Length > 2 Then prov = prov.Substring(0, 2)
                    nazione = indirizzo.Nazione
                    ' An empty or "0" nation on the address falls back to the element's nation. If
                    ' both are unset, the note is rejected.
                    If (nazione & "").Trim = "" OrElse (nazione & "").Trim = "0" Then nazione = anag.Nazione
                    If (nazione & "").Trim = "" OrElse (nazione & "").Trim = "0" Then Throw New Exception("er_NazioneNonImpostata_" & anag.Codice)
                    ' The nation is translated into the carrier's own code, which is required and
                    ' written into a 3-character field.
                    codifnazioni = FunAnag.RecuperaCodificaNazioneElemento(DBDataRead, ddtven.Vettore, nazione)
                    If (codifnazioni & "").Trim = "" Then Throw New Exception("er_RecuperaCodificaNazioneElemento_" & ddtven.Vettore & "_" & nazione)

                    'NOTAINDIDETTRITIRO
                    If chiudiFilaogni700byte Then
                        note = (ddtven.DettagliRitiro & "").Trim
                    Else
                        note = (indirizzo.Nota & "").Trim
                    End If


                    ' From here the record is built strictly left to right; each field's position
                    ' depends on the widths of all the fields before it, so widths and separator
                    ' spaces must not change.
                    stringaRecord = stringaRecord & " "
                    stringaRecord = stringaRecord & " " & Codclieemittente.Trim.ToString.PadLeft(7, "0")
                    stringaRecord = stringaRecord & " " & filialeMittente.ToString.Trim.PadLeft(3, "0")
                    ' The first four characters of the note date form one field and the next four
                    ' form another, so DataDDT must render with at least eight characters.
                    stringaRecord = stringaRecord & " " & ddtven.DataDDT.ToString.Substring(0, 4)
                    stringaRecord = stringaRecord & " " & ddtven.DataDDT.ToString.Substring(4, 4)
                    stringaRecord = stringaRecord & " " & CampoVuoto.ToString.PadLeft(2, "0")
                    ' The "DT" text is removed and the rest is zero-padded, e.g. "DT123" becomes
                    ' "0000123". The same number appears again later padded to 15.
                    stringaRecord = stringaRecord & " " & ddtven.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                    ' No separator space precedes the bill code, so it sits right after the
                    ' 7-digit note number.
                    stringaRecord = stringaRecord & Codicebollavettore.Trim.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & " " & filialeDestinatario.ToString.Trim.PadLeft(3, "0")

                    'RAGSOCDESTINAT.
                    stringaRecord = stringaRecord & DestinatarioMerce.ToString.PadRight(35, " ")
                    ' The second name line is blank-padded even when the name fits in 35
                    ' characters.
                    stringaRecord = stringaRecord & DestinatarioMerceAgg.ToString.PadRight(35, " ")

                    'INDIRIZZODEST
                    If via.Trim.ToString.Length > 35 Then
                        stringaRecord = stringaRecord & via.Trim.Substring(0, 35)
                    Else
                        stringaRecord = stringaRecord & via.ToString.PadRight(35, " ")
                    End If

                    'CAPDEST
                    stringaRecord = stringaRecord & cap.ToString.PadRight(9, " ")

                    'LOCALITADEST
                    If citta.Trim.ToString.Length > 35 Then
                        stringaRecord = stringaRecord & citta.Trim.Substring(0, 35)
                    Else
                        stringaRecord = stringaRecord & citta.ToString.PadRight(35, " ")
                    End If

                    'PROVINCIADEST
                    stringaRecord = stringaRecord & prov.ToString.PadRight(2, " ")

                    'CODICENAZ.DEST
                    stringaRecord = stringaRecord & codifnazioni.ToString.PadRight(3, " ")

                    ' The closing days, tariff, service type and goods nature are written as
                    ' configured, padded to 2, 2, 3, 1 and 15 characters. The amount placeholders
                    ' such as "0000000000,000" are fixed text.
                    stringaRecord = stringaRecord & Giornochiusura1.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & Giornochiusura2.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & " " & CodiceTariffa.ToString.PadLeft(3, "0")
                    stringaRecord = stringaRecord & Tiposervizio.ToString.PadRight(1, " ")
                    stringaRecord = stringaRecord & " " & "0000000000,000"
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(3, " ")
                    stringaRecord = stringaRecord & Naturamerce.ToString.PadRight(15, " ")

                    'Colli
                    Effettivo = ddtven.Pallet + ddtven.ColliSfusi
                    ' The package count is pallets plus loose parcels, truncated to an integer.
                    ' For example, 3 + 9 gives " 00012".
                    QtaInc = Math.Truncate(Effettivo)
                    QtaDec = Effettivo.ToString("N", FormatoDecimali).Split(",")(1)
                    ' The decimal part of the package count is emptied, so only the integer part
                    ' reaches the record.
                    If QtaDec.ToString.Length > 0 Then QtaDec = QtaDec.Substring(0, 0)
                    stringaRecord = stringaRecord & " " & QtaInc.ToString.PadLeft(5, "0")

                    'Peso
                    If Login.Azienda = "TORDELIX" Then
                        ' For the company TORDELIX only, the pallet weight is added to the gross
                        ' weight.
                        Effettivo = ddtven.PesoLordo + ddtven.PesoPallet
                    Else
                        Effettivo = ddtven.PesoLordo
                    End If
                    ' Both the integer part and the decimals come from the rounded "N" text. If
                    ' FormatoDecimali gives two decimals, 12.999 formats as "13,00", so the weight
                    ' is written as "000013,0".
                    QtaInc = Math.Truncate(Decimal.Parse(Effettivo.ToString("N", FormatoDecimali), FormatoDecimali))
                    QtaDec = Effettivo.ToString("N", FormatoDecimali).Split(",")(1)

                    ' The weight keeps a single decimal digit, cut rather than rounded from the
                    ' formatted text: "12,46" is written as "000012,4".
                    If QtaDec.ToString.Length > 1 Then QtaDec = QtaDec.Substring(0, 1)
                    stringaRecord = stringaRecord & " " & QtaInc.ToString.PadLeft(6, "0") & "," & (QtaDec.ToString.PadRight(1, "0"))

                    'Volume
                    If nonesclvolume = False Then
                        ' The volume keeps three decimals padded with zeros. If FormatoDecimali
                        ' gives two decimals, 1.2345 formats as "1,23" and is written as "01,230".
                        Effettivo = ddtven.TotaleVolume
                    Else
                        Effettivo = 0
                    End If

                    QtaInc = Math.Truncate(Decimal.Parse(Effettivo.ToString("N", FormatoDecimali), FormatoDecimali))
                    QtaDec = Effettivo.ToString("N", FormatoDecimali).Split(",")(1)
                    If QtaDec.ToString.Length > 3 Then QtaDec = QtaDec.Substring(0, 3)

                    stringaRecord = stringaRecord & " " & QtaInc.ToString.PadLeft(2, "0") & "," & (QtaDec.ToString.PadRight(3, "0"))
                    stringaRecord = stringaRecord & " " & "0000000000,000"
                    stringaRecord = stringaRecord & " " & "0000000000,000"
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(3, " ")
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(2, " ")
                    ' The note number is repeated here, zero-padded to 15 characters, with "DT"
                    ' removed as before.
                    stringaRecord = stringaRecord & " " & ddtven.NumeroDDT.ToString.Replace("DT", "").PadLeft(15, "0")

                    Dim NotaDistavarie As String = ""
                    ' The note text is already trimmed, so its first 15 characters fill this
                    ' field. When PRINTRIFMITTENTE is set, the consignee element's code is written
                    ' in its place.
                    If note.Trim.Length > 15 Then
                        NotaDistavarie = note.ToString.Substring(0, 15)
                    Else
                        NotaDistavarie = note
                    End If
                    If PrintRifMitt = False Then
                        stringaRecord = stringaRecord & NotaDistavarie.PadRight(15, " ")
                    Else
                        stringaRecord = stringaRecord & anag.Codice.PadRight(15, " ")
                    End If

                    ' totper and totriv stay 0 in this method, so both of these fields come out as
                    ' "0000000".
                    stringaRecord = stringaRecord & " " & totper.ToString.PadLeft(7, "0")

                    If totriv > 0 Then
                        stringaRecord = stringaRecord & " " & totriv.ToString.PadLeft(7, "0")
                    Else
                        stringaRecord = stringaRecord & " " & "0000000"
                    End If


                    stringaRecord = stringaRecord & " "

                    Dim NotaDistavarie01 As String = ""
                    Dim NotaDistavarie02 As String = ""

                    ' The same note text is also split into two 35-character fields. Characters
                    ' beyond 70 are dropped because the second part is cut to 35.
                    If note.Trim.ToString.Length > 35 Then

                        NotaDistavarie02 = note.Substring(35, note.Length - 35)
                        NotaDistavarie01 = note.Substring(0, 35)
                    Else
                        NotaDistavarie01 = note
                    End If

                    stringaRecord = stringaRecord & NotaDistavarie01.ToString.PadRight(35, " ")
                    If NotaDistavarie02.Trim.Length > 35 Then
                        NotaDistavarie02 = NotaDistavarie02.Trim.Substring(0, 35)
                    End If
                    stringaRecord = stringaRecord & NotaDistavarie02.ToString.PadRight(35, " ")

                    ' The delivery zone is padded with zeros on the right, while the
                    ' goods-treatment and hold-at-depot codes are blank-padded on the left.
                    stringaRecord = stringaRecord & " " & Zonaconsegna.ToString.PadRight(2, "0")
                    stringaRecord = stringaRecord & CodtrattoMerce.Trim.PadLeft(2, " ")
                    stringaRecord = stringaRecord & fermodeposito.Trim.PadLeft(1, " ")

                    'Data consegna
                    If PrintData = True Then
                        ' With PRINTDATACONS set, the mandatory delivery date from the note's
                        ' parameters wins over the note's delivery date. Either value is written
                        ' unpadded; without the flag the field is eight zeros.
                        If datatassativa <> 0 Then
                            stringaRecord = stringaRecord & " " & datatassativa
                        Else
                            stringaRecord = stringaRecord & " " & ddtven.DataConsegna
                        End If
                        stringaRecord = stringaRecord & tipoconsegna.Trim.PadLeft(1, " ")
                        stringaRecord = stringaRecord & " " & "0000"
                    Else
                        stringaRecord = stringaRecord & " " & "00000000"
                        stringaRecord = stringaRecord & tipoconsegna.Trim.PadLeft(1, " ")
                        stringaRecord = stringaRecord & " " & "0000"
                    End If


                    ' The special-delivery codes follow fixed widths of 2, 2, 2, 1 and 1
                    ' characters.
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & " "
                    stringaRecord = stringaRecord & " " & "0000000000,000"
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(3, " ")
                    stringaRecord = stringaRecord & (codpartcons & "").Trim.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & (codpartgiac & "").Trim.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & (codpartvar & "").Trim.ToString.PadRight(2, " ")
                    stringaRecord = stringaRecord & (Consegnapart1 & "").Trim.ToString.PadRight(1, " ")
                    stringaRecord = stringaRecord & (Consegnapart2 & "").Trim.ToString.PadRight(1, " ")
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(1, " ")

                    'TIPOBANCALE
                    If (codpartvar & "").Trim = "B" Then
                        ' When the variation code is "B", the pallet block is TipoBancale, then
                        ' the truncated pallet count as two digits, then "00000". For example, 4
                        ' pallets give "04". Any other code writes nine zeros.
                        stringaRecord = stringaRecord & " " & TipoBancale & Math.Truncate(ddtven.Pallet).ToString.PadLeft(2, "0") & "00000"
                    Else
                        stringaRecord = stringaRecord & " " & "000000000"
                    End If

                    ' The record closes with 37 blanks of trailing padding.
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(25, " ")
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(9, " ")
                    stringaRecord = stringaRecord & CampoVuoto.ToString.PadRight(3, " ")

                    ' One line per note, with the platform's line terminator.
                    myStrWr.WriteLine(stringaRecord)
                    ' A note key is recorded only after its line is written, so the list matches
                    ' exactly the notes in the file.
                    If (ListaDDTNew & "").Trim = "" Then
                        ListaDDTNew = ddtven.Chiave
                    Else
                        ListaDDTNew = ListaDDTNew & "," & ddtven.Chiave
                    End If


                End If 'ddtven.Chiave <= 0 

            Next

            ' The writer is closed (flushing and releasing the file) before the archive reads it.
            ' In the append case the stored file replaces archive entry idImport.
            myStrWr.Close()


            If ChiaveDocVet <> 0 Then

                If FunFIL.SovraScriviFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, idImport, tempFilePath, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.PWArchivio) <= 0 Then Throw New Exception("er_SovraScriviFile")

            Else
                Dim Descrizione As String = TipoDocVAB & Date.Now.ToString("yyyyMMddHHmmss")
                ' A new file is saved under the document type TipoDocVAB and linked to the
                ' supplier element's code; a non-positive key aborts the run.
                IntCod = FunFIL.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, nomeFIlE, tempFilePath, 0, "", TipoDocVAB, nomeFIlE, "", "", Login.Utente, 0, "txt", Date.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ObjForn.Codice, 0)

                If IntCod <= 0 Then
                    Throw New Exception("er_SalvaFile")
                End If
            End If

            ' Deletion happens only after a successful store. On the failure path the temporary
            ' file is left on disk.
            File.Delete(tempFilePath)

            ' An existing carrier document gets its note list replaced by the extended list.
            ' Otherwise a new one is inserted that links the notes, the archived file key and the
            ' carrier.
            If ChiaveDocVet <> 0 Then

                If Not FunVenDoc.ModificaDocVettore(DBData, DBDataTran, ChiaveDocVet, ListaDDTNew) Then
                    Throw New Exception("ER_ModBartDDT_" & ChiaveDocVet)
                End If

            Else

                If FunVenDoc.InserisciDocVettore(DBData, DBDataTran, ListaDDTNew, IntCod, VettoreRif) <= 0 Then
                    Throw New Exception("ER_InsBartDoc_" & IntCod)
                End If

            End If

            Return True

        Catch ex As Exception
            ' The error is logged with the current user. The writer and stream are closed whether
            ' or not they were opened, and a failure in closing the writer is swallowed.
            Utility.LogRecord(ex, Login.Utente)
            Try
                If Not myStrWr Is Nothing Then myStrWr.Close()
            Catch
            End Try
            If Not myFileStream Is Nothing Then myFileStream.Close()
            ' Database writes made on the passed transactions are not undone here; the caller
            ' receives only False.
            Return False
        End Try
    End Function

End Class
