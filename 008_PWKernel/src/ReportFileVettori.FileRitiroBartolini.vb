' Builds two outputs for a carrier from the company database: a semicolon-separated pickup request
' file for a list of returns, and an xlsx workbook with ADR information. GeneraFileRitiroBartolini
' reads the carrier's extra parameters and any unsent pickup record for that carrier through its
' own connection. It then either appends to that record's archived file or creates a new file, and
' writes one fixed-width line per return. It stores the file and updates or inserts the pickup
' record through the caller's data and archive connections and transactions. GeneraXls_InfoAdr
' reads the carrier's unsent DDT list and hands the styling, header and body of a single worksheet
' to helper methods of the class. Both methods report failure through their return value instead
' of throwing: the first returns an error code or message, the second an empty string.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.IO
Imports System.Text
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports TelnoVan

Partial Public Class ReportFileVettori


    ''' <summary>
    ''' Returns an empty string on success. Otherwise it returns the exception message, such as an
    ''' at_ or er_ code, or "errore generico" when that message is blank. When a return lacks a
    ''' required pickup field, ResoConErrore is set to that return's number before failing.
    ''' ListaResi is a comma-separated list of return keys, and each must convert with CInt. Every
    ''' write goes through DBData/DBArchivio and their transactions, so commit or rollback is left
    ''' to the caller.
    ''' </summary>
    Public Function GeneraFileRitiroBartolini(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ListaResi As String, VettoreRif As String, ByRef ResoConErrore As String) As String
        ' Private connection used only for reads; Finally closes it whatever the outcome.
        Dim DBApp As New OdbcConnection
        ' Declared outside Try so that Finally can close it if an exception occurs between opening
        ' and the explicit Close.
        Dim oFileStream As System.IO.FileStream = Nothing
        Try
            Dim FunzioniDoc As New FunzioniDocumentale(Login)
            Dim FunzioniResi As New FunzioniResiComm(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniParametri As New FunzioniParametriAggiuntivi(Login)

            DBApp.ConnectionString = Login.DBAziendaString
            DBApp.Open()
            Dim ErrorMessage As String = ""
            ' The name ends with the year's last two digits and the zero-padded month and day. So
            ' every new file created on the same day gets the same name.
            Dim NomeFile As String = "FNVAO2201150_" & System.DateTime.Now.Year.ToString.Substring(2, 2) & System.DateTime.Now.Month.ToString.PadLeft(2, "0") & System.DateTime.Now.Day.ToString.PadLeft(2, "0") & ".csv"
            Dim CurrentFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGeneric, "GENERIC", "", "", 0, "") & NomeFile
            Dim TipoDoc As String = ""
            Dim ArrayParametriAggiuntivi As Hashtable = New Hashtable
            ' Extra parameters are looked up by carrier code in an_enti_pa; the result is a list
            ' of Hashtables.
            Dim ListaPatametriAggiuntivi = FunzioniParametri.RecuperaListaCampoValoreParametri(DBApp, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, (VettoreRif & "").Trim, True, 0, "")
            If Not ListaPatametriAggiuntivi Is Nothing AndAlso ListaPatametriAggiuntivi.Count > 0 Then
                ' Only the last Hashtable in the list survives the loop, so when there are several
                ' parameter sets the last one wins.
                For Each lParam As Hashtable In ListaPatametriAggiuntivi
                    ArrayParametriAggiuntivi = lParam
                Next
            End If
            ' TIPODOCRESO selects the document type used when a new file is saved; if it is blank
            ' or missing, the next step falls back to BDRI.
            If Not ArrayParametriAggiuntivi Is Nothing Then
                For Each x In ArrayParametriAggiuntivi
                    Select Case (x.key & "").trim
                        Case "TIPODOCRESO"
                            TipoDoc = (x.value & "").trim
                    End Select
                Next
            End If
            If (TipoDoc & "").Trim = "" Then TipoDoc = "BDRI"
            Dim Chiave As Integer = 0
            Dim Chiaveddt As Integer = 0
            Dim Idddt As Integer = 0
            Dim ListaResiDDt As String = ""
            Dim ListaResiPartiti As String = ""
            Dim CampoVuoto As String = ""
            Dim TestataDoc As New FunzioniResiComm.TestataReso
            Dim Indirizzo As New FunzioniElementi.AnagraficaIndirizzo
            Dim AnagraficaElementi As New FunzioniElementi.AnagraficaElementi
            Dim ParamFinanziari As New FunzioniElementi.ParametriFinanziari
            Dim ContattoRitiro As New FunzioniElementi.AnagraficaContatti

            Dim ReferenteRitiro As String = ""
            Dim TelefonoRitiro As String = ""
            Dim IndirizzoResoOrigine As String = ""
            Dim CapRitiro As String = ""
            Dim LocalitaRitiro As String = ""
            Dim ProvinciaRitiro As String = ""
            Dim nCollis As Decimal = 0
            Dim NumColliStr As String = ""
            Dim PesoLordoStr As String = ""
            Dim VoluemStr As String = ""

            ' Looks for the carrier's pickup record not yet marked as sent. If one exists, this
            ' run extends its file and its return list instead of starting a new document.
            Dim StrSQL As String = "SELECT * FROM dt_docritiro where INVIATO=0 AND VETTORERIF=?"
            Dim DbCommand As OdbcCommand = New OdbcCommand(StrSQL, DBApp)
            DbCommand.Parameters.AddWithValue("VETTORERIF", (VettoreRif & "").Trim)
            Dim DbSDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(DbCommand)
            Dim DtbDati As DataTable = New DataTable()
            DbSDataAdapter.Fill(DtbDati)

            ' With several unsent rows only the last one read is used; with none, Chiaveddt stays
            ' 0 and a new file is created.
            For Each riga As DataRow In DtbDati.Rows
                Chiaveddt = riga("CHIAVE")
                ListaResiDDt = riga("LISTARESI")
                ListaResiPartiti = riga("LISTADOC")
            Next


            Dim DocProp As New FunzioniDocumentale.DocumentProperty
            ' LISTADOC holds the archived document key as text; Integer.Parse throws if it is not
            ' numeric, and the Catch turns that into the return value.
            If (ListaResiPartiti & "").Trim <> "" Then
                DocProp = FunzioniDoc.ProprietaDocumento(DBApp, Integer.Parse(ListaResiPartiti))
            End If
            If Chiaveddt <> 0 Then
                'è un documento già esistente dimuniamo la lista dei resi associati
                CurrentFile = FunzioniDoc.RecuperaFileFromPWArchivio(DocProp)

                ' Append keeps the lines already in the archived file, and the column list is not
                ' written again because Idddt then holds the document code.
                oFileStream = New System.IO.FileStream(CurrentFile, FileMode.Append, FileAccess.Write)
                Idddt = DocProp.Codice
            Else
                'è un nuovo documento
                Idddt = 0
                ' Create overwrites any file with the same name left in the working folder.
                oFileStream = New System.IO.FileStream(CurrentFile, FileMode.Create, FileAccess.Write)
            End If

            ' ASCII encoding writes '?' for any character outside 7-bit ASCII.
            Dim oStreamWriter As New System.IO.StreamWriter(oFileStream, Encoding.ASCII)
            'scriviamo l'intestazione
            Dim intestazione As String = ""
            ' The column list is written only when Idddt is zero, that is for a newly created
            ' file. Each line below writes its fields in this same order, marked by the trailing
            ' column-name comments.
            If Idddt = 0 Then
                intestazione = "VAOATB;VAOPOE;VAONSR;VAONOR;VAONRV;VAOTOR;VAOTCO;VAODAO;VAOOAO;VAOCOR;VAORSO;VAOINO;VAOCAO;VAOLOO;VAOPRO;VAONAO;"
                intestazione &= "VAOCRA;VAORSR;VAOINR;VAOCAR;VAOLOR;VAOPRR;VAONAR;VAORER;VAOTER;VAOCRC;VAORSC;VAOINC;VAOCAC;VAOLOC;VAOPRC;VAONAC;"
                intestazione &= "VAOFFD;VAODAR;VAOORR;VAORMP;VAONAM;VAONCL;VAOPKG;VAOVLM;VAOBNC;VAOBLC;VAOATT;VAOMTC;VAOPAG;VAOKSC;"
                intestazione &= "VAOCTR;VAOPOR;VAOZOR;VAOPOC;VAONO1;VAONO2;VAODDT;VAORFA;VAOSTO;VAOSPI;VAOFLO;VAOFLO2;VAOTSPS;VAONOTE;VAOORDA1;"
                intestazione &= "VAOORAA1;VAOORDA2;VAOORAA2;VAOEMLR;VAOEMLRF;VAOSMSR;VAOSMSRF;VAOORIP;VAODOIO;"
                oStreamWriter.WriteLine(intestazione)
            End If
            ' Split keeps empty entries, so a blank list or a trailing comma gives an empty item
            ' on which CInt fails, and the whole run returns an error.
            Dim ElencoResi() As String = ListaResi.Trim.Split(",")
            'Recupero il documento e ne ricavo il numero ed i destinatari
            For Each resoInserisciViaggio In ElencoResi
                ' The same variable is reused as the line buffer for each return.
                intestazione = ""
                ' Per-return values from the carrier parameters. FilialeDestino is an Integer, so
                ' a non-numeric FILIALEPARTENZA raises a conversion error.
                Dim FilialeDestino As Integer = 0
                Dim CodiceOrdinante As String = ""
                Dim CodiceConsegnaRitiro As String = ""
                Dim FermoDeposito As String = ""
                Dim CodCliPagante As String = ""


                ' Each failing lookup below throws an er_ code carrying the key, which the Catch
                ' returns to the caller.
                TestataDoc = FunzioniResi.RecuperaTestataReso(DBApp, CInt(resoInserisciViaggio))
                If TestataDoc.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataReso_" & resoInserisciViaggio)
                'recupero l'anagrafica di Parametri Finanziari per calcolori il numero delle filiali
                ParamFinanziari = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBApp, TestataDoc.Vettore)
                ' The financial parameters of the return's carrier are only checked for existence;
                ' none of their values go into the line.
                If ParamFinanziari.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaParametriFinanziariDaElemento_" & TestataDoc.Vettore)

                ' The same Hashtable is read again for each return. Missing keys keep the empty
                ' defaults, which are written as zeros or spaces.
                If Not (ArrayParametriAggiuntivi Is Nothing) Then
                    For Each x In ArrayParametriAggiuntivi
                        Select Case (x.key & "").trim
                            Case "FILIALEPARTENZA"
                                FilialeDestino = (x.value & "").trim
                            Case "CODICEORDINANTE"
                                CodiceOrdinante = (x.value & "").trim
                            Case "CODICECONSEGNARITIRO"
                                CodiceConsegnaRitiro = (x.value & "").trim
                            Case "FERMODEPOSITORITIRO"
                                FermoDeposito = (x.value & "").trim
                            Case "CODCLIEPAGANTE"
                                CodCliPagante = (x.value & "").trim
                        End Select
                    Next
                End If
                'Recupero i dati del contatto Mittente 
                AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBApp, TestataDoc.Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                ' The sender is the return's customer, and its first address gives the pickup
                ' location.
                If (AnagraficaElementi.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataDoc.Cliente)
                Indirizzo = New FunzioniElementi.AnagraficaIndirizzo
                If Not AnagraficaElementi.Indirizzi Is Nothing AndAlso AnagraficaElementi.Indirizzi.Count > 0 Then Indirizzo = AnagraficaElementi.Indirizzi(0)
                If Indirizzo.Codice <= 0 Then Throw New Exception("er_Indirizzo_" & AnagraficaElementi.Codice)
                ' Address parts are validated, checked for blank and cut to the line widths:
                ' street 35, postcode 9, locality 35 and province 2 characters. A blank value sets
                ' ResoConErrore and throws an at_ code.
                IndirizzoResoOrigine = Utility.ValidateString((Indirizzo.Via & " " & Indirizzo.Civico).Trim, TelnoVan.TelnoVan.MatchType.Address)
                If (IndirizzoResoOrigine & "").Trim = "" Then
                    ErrorMessage = "at_indirizzononpresente"
                    ResoConErrore = TestataDoc.Numero
                    Throw New Exception(ErrorMessage)
                Else
                    If IndirizzoResoOrigine.Length > 35 Then IndirizzoResoOrigine = IndirizzoResoOrigine.Substring(0, 35)
                End If
                CapRitiro = (Indirizzo.CAP & "").Trim
                If (CapRitiro & "").Trim = "" Then
                    ErrorMessage = "at_capnonpresente"
                    ResoConErrore = TestataDoc.Numero
                    Throw New Exception(ErrorMessage)
                Else
                    If CapRitiro.Length > 9 Then CapRitiro = CapRitiro.Substring(0, 9)
                End If
                LocalitaRitiro = Utility.ValidateString((Indirizzo.Localita & "").Trim, TelnoVan.TelnoVan.MatchType.Address)
                If (LocalitaRitiro & "").Trim = "" Then
                    ErrorMessage = "at_localitanonpresente"
                    ResoConErrore = TestataDoc.Numero
                    Throw New Exception(ErrorMessage)
                Else
                    If LocalitaRitiro.Length > 35 Then LocalitaRitiro = LocalitaRitiro.Substring(0, 35)
                End If
                ProvinciaRitiro = (Indirizzo.Provincia & "").Trim
                If (ProvinciaRitiro & "").Trim = "" Then
                    ErrorMessage = "at_provincianonpresente"
                    ResoConErrore = TestataDoc.Numero
                    Throw New Exception(ErrorMessage)
                Else
                    If ProvinciaRitiro.Length > 2 Then ProvinciaRitiro = ProvinciaRitiro.Substring(0, 2)
                End If
                'Recupero il contatto Ritiro
                ContattoRitiro = FunzioniElementi.PrelevaContatto(DBApp, CStr(TestataDoc.ContattoRitiro))
                ' The pickup contact named on the return header supplies the pickup referent (its
                ' description) and the pickup phone.
                If (ContattoRitiro.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaContatto_" & CStr(TestataDoc.ContattoRitiro))
                ReferenteRitiro = Utility.ValidateString((ContattoRitiro.Descrizione & "").Trim, TelnoVan.TelnoVan.MatchType.Address)
                If (ReferenteRitiro & "").Trim = "" Then
                    ErrorMessage = "at_referenteritiro"
                    ResoConErrore = TestataDoc.Numero
                    Throw New Exception(ErrorMessage)
                Else
                    If (ReferenteRitiro & "").Trim.ToString.Length > 35 Then ReferenteRitiro = (ReferenteRitiro & "").Trim.ToString.Substring(0, 35)
                End If
                If (ContattoRitiro.Telefono & "").Trim = "" Then
                    ErrorMessage = "at_telefonoritiro"
                    ResoConErrore = TestataDoc.Numero
                    Throw New Exception(ErrorMessage)
                Else
                    ' The phone gets a Tel prefix and loses dots and spaces, then is cut to 16
                    ' characters including the prefix. For example, 12 34.56 becomes Tel123456.
                    TelefonoRitiro = "Tel" & (ContattoRitiro.Telefono & "").Trim.Replace(".", "").Replace(" ", "")
                    If (TelefonoRitiro & "").Trim.ToString.Length > 16 Then TelefonoRitiro = (TelefonoRitiro & "").Trim.ToString.Substring(0, 16)
                End If
                ' Each field ends in a semicolon. Numeric fields are a space plus a zero-padded
                ' value, and text fields are right-padded with spaces to their width. CampoVuoto
                ' fills unused fields with blanks or zeros.
                intestazione &= " ;"                                            'VAOATB
                intestazione &= " " & FilialeDestino.ToString.Trim.PadLeft(3, "0") & ";"                           'VAOPOE
                intestazione &= " 00;"                                           'VAONSR
                intestazione &= " 0000000;"                                      'VAONOR
                intestazione &= " 00;"                                           'VAONRV
                intestazione &= "S;"                                            'VAOTOR
                intestazione &= " ;"                                            'VAOTCO
                ' The order date and time come from the moment the line is built, not from the
                ' return.
                intestazione &= " " & System.DateTime.Now.ToString("yyyyMMdd") & ";"  'VAODAO
                intestazione &= " " & System.DateTime.Now.ToString("HHmmss") & ";"   'VAOOAO
                intestazione &= " " & CodiceOrdinante.ToString.PadLeft(10, "0") & ";" 'VAOCOR
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAORSO
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAOINO
                intestazione &= CampoVuoto.ToString.PadRight(9, " ") & ";"          'VAOCAO
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAOLOO
                intestazione &= CampoVuoto.ToString.PadRight(2, " ") & ";"          'VAOPRO
                intestazione &= CampoVuoto.ToString.PadRight(3, " ") & ";"          'VAONAO
                intestazione &= " " & CampoVuoto.ToString.PadLeft(10, "0") & ";"    'VAOCRA
                Dim RagSocMittente As String = ""
                ' A name longer than 35 characters is cut before ValidateString; shorter names are
                ' validated as they are.
                If (AnagraficaElementi.RagioneSociale).ToString.Trim.Length > 35 Then
                    RagSocMittente = Utility.ValidateString((AnagraficaElementi.RagioneSociale & "").Trim.ToString.Substring(0, 35), TelnoVan.TelnoVan.MatchType.Address)
                Else
                    RagSocMittente = Utility.ValidateString(AnagraficaElementi.RagioneSociale, TelnoVan.TelnoVan.MatchType.Address)
                End If
                intestazione &= RagSocMittente.ToString.PadRight(35, " ") & ";" 'VAORSR
                intestazione &= (IndirizzoResoOrigine).ToString.PadRight(35, " ") & ";" 'VAOINR
                intestazione &= (CapRitiro).ToString.PadRight(9, " ") & ";"     'VAOCAR
                intestazione &= (LocalitaRitiro).ToString.PadRight(35, " ") & ";" 'VAOLOR
                intestazione &= (ProvinciaRitiro).ToString.PadRight(2, " ") & ";" 'VAOPRR
                intestazione &= "   ;"                                          'VAONAR
                intestazione &= (ReferenteRitiro).ToString.PadRight(35, " ") & ";" 'VAORER
                intestazione &= (TelefonoRitiro).ToString.PadRight(16, " ") & ";" 'VAOTER
                intestazione &= " " & CodiceConsegnaRitiro.ToString.PadLeft(10, "0") & ";" 'VAOCRC
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAORSC
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAOINC
                intestazione &= CampoVuoto.ToString.PadRight(9, " ") & ";"          'VAOCAC
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAOLOC
                intestazione &= CampoVuoto.ToString.PadRight(2, " ") & ";"          'VAOPRC
                intestazione &= CampoVuoto.ToString.PadRight(3, " ") & ";"          'VAONAC
                ' PadRight(1) turns a blank FERMODEPOSITORITIRO into a single space; a longer
                ' value is not cut.
                intestazione &= FermoDeposito.Trim.PadRight(1, " ") & ";"       'VAOFFD
                intestazione &= " " & TestataDoc.DataOraRitiro.ToString("yyyyMMdd").ToString.PadLeft(8, "0") & ";" 'VAODAR
                ' The time uses HHmm padded to six characters, so 14:05 is written as 001405.
                intestazione &= " " & TestataDoc.DataOraRitiro.ToString("HHmm").ToString.PadLeft(6, "0") & ";" 'VAOORR
                intestazione &= " ;"                                            'VAORMP
                ' The goods description is validated, then cut or padded to exactly 35 characters.
                If Utility.ValidateString((TestataDoc.DescNaturaMerce & "").Trim, TelnoVan.TelnoVan.MatchType.Address).ToString.Length > 35 Then
                    intestazione &= Utility.ValidateString((TestataDoc.DescNaturaMerce & "").Trim, TelnoVan.TelnoVan.MatchType.Address).ToString.Substring(0, 35) & ";" 'VAONAM
                Else
                    intestazione &= Utility.ValidateString((TestataDoc.DescNaturaMerce & "").Trim, TelnoVan.TelnoVan.MatchType.Address).ToString.PadRight(35, " ") & ";" 'VAONAM
                End If
                ' ColliSfusi is parsed with the current culture and only its integer part is
                ' written, so 3,7 gives  00003.
                nCollis = Decimal.Parse(TestataDoc.ColliSfusi)
                NumColliStr = Math.Truncate(nCollis)
                intestazione &= " " & NumColliStr.ToString.PadLeft(5, "0") & ";" 'VAONCL
                ' For one company code the pallet weight is added to the gross weight. nCollis is
                ' reused here for weight and later for volume.
                If Login.Azienda = "TORDELIX" Then
                    nCollis = TestataDoc.PesoLordo + TestataDoc.PesoPallet
                Else
                    nCollis = TestataDoc.PesoLordo
                End If

                NumColliStr = Math.Truncate(nCollis)
                ' The decimal part comes from splitting the N-formatted number on a comma, which
                ' expects a culture whose decimal separator is a comma. For example, 1234,56
                ' formats as 1.234,56, which gives 56, cut to one digit, so the field is  001234,5
                ' (the decimals are truncated, not rounded).
                PesoLordoStr = nCollis.ToString("N").Split(",")(1)
                If PesoLordoStr.ToString.Length > 1 Then PesoLordoStr = PesoLordoStr.Substring(0, 1)
                intestazione &= " " & NumColliStr.ToString.PadLeft(6, "0") & "," & PesoLordoStr.ToString.PadRight(1, "0") & ";" 'VAOPKG
                nCollis = TestataDoc.TotaleVolume
                NumColliStr = Math.Truncate(nCollis)
                ' N uses the culture's default number of decimals. With two decimals, 1,25 gives
                ' 25, padded right to 250, so the field is  01,250. The integer part is padded to
                ' two digits and not cut if it is longer.
                VoluemStr = nCollis.ToString("N").Split(",")(1)
                If VoluemStr.ToString.Length > 3 Then VoluemStr = VoluemStr.Substring(0, 3)
                intestazione &= " " & NumColliStr.ToString.PadLeft(2, "0") & "," & VoluemStr.ToString.PadRight(3, "0") & ";" 'VAOVLM
                ' The pallet count is parsed and truncated the same way as the package count.
                nCollis = Decimal.Parse(TestataDoc.Pallet)
                NumColliStr = Math.Truncate(nCollis)
                intestazione &= " " & NumColliStr.ToString.PadLeft(5, "0") & ";" 'VAOBNC
                intestazione &= " 00000;"                                       'VAOBLC
                intestazione &= " 00000;"                                       'VAOATT
                intestazione &= " 00000;"                                       'VAOMTC
                ' Constant flags and a fixed option string surround the paying customer code,
                ' which comes from CODCLIEPAGANTE padded to seven digits.
                intestazione &= "O;"                                            'VAOPAG
                intestazione &= " " & CodCliPagante.ToString.PadLeft(7, "0") & ";" 'VAOKSC
                intestazione &= CampoVuoto.ToString.PadRight(3, " ") & ";"         'VAOCTR
                intestazione &= " " & CampoVuoto.ToString.PadLeft(3, "0") & ";"     'VAOPOR
                intestazione &= CampoVuoto.ToString.PadRight(2, " ") & ";"         'VAOZOR
                intestazione &= " " & CampoVuoto.ToString.PadLeft(3, "0") & ";"    'VAOPOC
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAONO1
                intestazione &= CampoVuoto.ToString.PadRight(35, " ") & ";"         'VAONO2
                intestazione &= "N;"                                            'VAODDT
                ' The return number links the line to the return; it is padded to 15 characters
                ' but not cut.
                intestazione &= (TestataDoc.Numero).ToString.PadRight(15, " ") & ";" 'VAORFA
                intestazione &= " 000;"                                          'VAOSTO
                intestazione &= " ;"                                               'VASPI
                intestazione &= "_SSS___N            ;"                          'VAOFLO
                intestazione &= CampoVuoto.ToString.PadRight(20, " ") & ";"         'VAOFLo2
                intestazione &= " ;"                                            'VAOTSPS
                intestazione &= CampoVuoto.ToString.PadRight(60, " ") & ";"         'VAONOTE
                ' Opening hours store hours in the integer part and minutes as decimals. 8.30
                ' gives 08 plus 0.30 × 100 formatted with N0 as 30, so the field is 0830. 12.5
                ' gives 1250, and zero gives 0000.
                intestazione &= " " & Math.Truncate(TestataDoc.OraAperturaIni1).ToString.PadLeft(2, "0") & ((TestataDoc.OraAperturaIni1 - Math.Truncate(TestataDoc.OraAperturaIni1)) * 100).ToString("N0").ToString.PadLeft(2, "0") & ";" ';VAOORDA1
                intestazione &= " " & Math.Truncate(TestataDoc.OraAperturaFin1).ToString.PadLeft(2, "0") & ((TestataDoc.OraAperturaFin1 - Math.Truncate(TestataDoc.OraAperturaFin1)) * 100).ToString("N0").ToString.PadLeft(2, "0") & ";" ';VAOORAA1
                intestazione &= " " & Math.Truncate(TestataDoc.OraAperturaIni2).ToString.PadLeft(2, "0") & ((TestataDoc.OraAperturaIni2 - Math.Truncate(TestataDoc.OraAperturaIni2)) * 100).ToString("N0").ToString.PadLeft(2, "0") & ";" ';VAOORDA2
                intestazione &= " " & Math.Truncate(TestataDoc.OraAperturaFin2).ToString.PadLeft(2, "0") & ((TestataDoc.OraAperturaFin2 - Math.Truncate(TestataDoc.OraAperturaFin2)) * 100).ToString("N0").ToString.PadLeft(2, "0") & ";" ';VAOORAA2
                intestazione &= CampoVuoto.ToString.PadRight(60, " ") & ";"         'VAOEMLR
                intestazione &= " ;"                                            'VAOEMLRF
                intestazione &= CampoVuoto.ToString.PadRight(16, " ") & ";"         'VAOSMSR
                intestazione &= " ;"                                            'VAOSMSRF
                intestazione &= CampoVuoto.ToString.PadRight(15, " ") & ";"         'VAOORIP
                intestazione &= CampoVuoto.ToString.PadRight(26, " ") & ";"         'VAODOIO
                ' After the line is written, the return key is added to the comma list that will
                ' be saved on the pickup record.
                oStreamWriter.WriteLine(intestazione)
                If (ListaResiDDt & "").Trim = "" Then
                    ListaResiDDt = TestataDoc.Chiave
                Else
                    ListaResiDDt &= "," & TestataDoc.Chiave
                End If
            Next

            ' Closing flushes the buffered text, so the archive calls below read the complete
            ' file.
            oStreamWriter.Close()
            oFileStream.Close()
            ' For an existing document, its archived file is replaced by the extended one. A new
            ' document is saved under NomeFile with TipoDoc, the user, extension csv, today's date
            ' as a yyyyMMdd integer and the carrier code.
            If Chiaveddt <> 0 Then
                If FunzioniDoc.SovraScriviFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, Idddt, CurrentFile, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.PWArchivio) <= 0 Then
                    Throw New Exception("er_SovraScriviFile")
                End If

            Else
                Chiave = FunzioniDoc.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFile, CurrentFile, 0, "", TipoDoc, NomeFile, "", "", Login.Utente, 0, "csv", CInt(System.DateTime.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, VettoreRif, 0)
                If Chiave <= 0 Then Throw New Exception("er_SalvaFile")

            End If


            ' The working copy is deleted only after the archive step succeeds.
            System.IO.File.Delete(CurrentFile)
            If Chiaveddt <> 0 Then
                'è un documento già esixtente aggiorniamo la testata della lista documenti e viaggi
                If Not FunzioniResi.ModificaDocRitiro(DBData, DBDataTran, CStr(Chiaveddt), ListaResiDDt) Then Throw New Exception("er_ModificaDocRitiro_" & CStr(Chiaveddt))
            Else
                'è un nuovo documento inseriamo la testata della lista documenti e viaggi
                If Not FunzioniResi.InserisciDocRitiro(DBData, DBDataTran, ListaResiDDt, CStr(Chiave), VettoreRif) Then Throw New Exception("er_InserisciDocRitiro_" & CStr(Chiave))
            End If

            DBApp.Close()
            Return ""
        Catch ex As Exception
            ' Each failure is logged with the user before being turned into the return value; no
            ' transaction is rolled back here.
            Utility.LogRecord(ex, Login.Utente)
            If (ex.Message & "").Trim <> "" Then
                Return ex.Message
            End If
            Return "errore generico"
        Finally
            ' On the success path the stream is already closed, and closing it again has no
            ' effect.
            If Not DBApp.State = ConnectionState.Closed Then DBApp.Close()
            If Not oFileStream Is Nothing Then
                oFileStream.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the full path of an xlsx workbook with one ADR sheet for the carrier's unsent DDT
    ''' list, or an empty string after logging any failure. NUMERODECIMALIVALORI in ListaParametri
    ''' sets the number of decimals for values (default 2). A non-numeric value makes Integer.Parse
    ''' fail, which also ends in an empty string.
    ''' </summary>
    Public Function GeneraXls_InfoAdr(VettoreRif As String, IndirizzoDictionary As String, ListaParametri As Dictionary(Of String, String)) As String
        Dim DBApp As New OdbcConnection
        Try
            DBApp.ConnectionString = Login.DBAziendaString
            DBApp.Open()
            ' Sets the class-level Language from the Italian dictionary at IndirizzoDictionary
            ' before the sheet is built.
            Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Dim Decimali As Integer = 2

            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                Decimali = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If
            ' The name is timestamped to the second, so an existing file can only come from a call
            ' within the same second. It is deleted so that EPPlus starts a new workbook instead
            ' of loading the old one.
            Dim NomeFile As String = "InfoADR_" & (VettoreRif & "").Trim & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            Dim FileName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGeneric, "GENERIC", "", "", 0, "") & NomeFile
            If System.IO.File.Exists(FileName) Then System.IO.File.Delete(FileName)
            Dim LisrtaDDt As String = ""
            ' Only the last unsent row's LISTADDT is kept; with no rows the body receives an empty
            ' list.
            Dim StrSQL As String = "SELECT LISTADDT FROM dt_bartoliniddt where INVIATO=0 AND VETTORERIF=?"
            Dim DbCommand As OdbcCommand = New OdbcCommand(StrSQL, DBApp)
            DbCommand.Parameters.AddWithValue("VETTORERIF", (VettoreRif & "").Trim)
            Dim DbSDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(DbCommand)
            Dim DtbDati As DataTable = New DataTable()
            DbSDataAdapter.Fill(DtbDati)

            For Each riga As DataRow In DtbDati.Rows
                LisrtaDDt = riga("LISTADDT")
            Next

            Dim newFileReportSpedizioni As FileInfo = New FileInfo(FileName)
            Dim workSheet As ExcelWorksheet = Nothing
            ' Using disposes the package even when the body fails; Save runs only when the body
            ' returns True.
            Using myPackage As New ExcelPackage(newFileReportSpedizioni)

                'creo un nuovo work sheet
                workSheet = myPackage.Workbook.Worksheets.Add("ADR")
                ' Styles are applied first using the decimal count; then the header and body are
                ' written starting at row 1.
                GeneraXls_InfoAdr_Style(workSheet, Decimali)
                'Add Headers
                Dim riga As Integer = 1 '1-based

                GeneraXls_InfoAdr_Header(workSheet, riga)
                If Not GeneraXls_InfoAdr_Body(DBApp, workSheet, riga, LisrtaDDt) Then Throw New Exception("er_GeneraXls_InfoAdr_Body_" & (VettoreRif & "").Trim)
                myPackage.Save()
            End Using
            ' The workbook stays in the generic folder; unlike the pickup file, this method does
            ' not delete it.
            Return FileName
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Not DBApp.State = ConnectionState.Closed Then DBApp.Close()
        End Try
    End Function
End Class
