' Builds PDF documents from RDLC templates with the ReportViewer LocalReport engine. A caller
' constructs the class with the login and two option dictionaries, then calls GeneraPDF. The
' overload that takes no connections opens the company and system ODBC connections and hands them
' to the main overload. That overload finds the template file (company, then group, then global
' location), loads a merged multilanguage dictionary and dispatches on the print type to a builder
' that adds report parameters and data sources. It then renders the PDF to disk and returns its
' path, optionally encrypted. Failures are logged and reach the caller as an empty string or
' False.
Imports TelnoVan
Imports System.IO
Imports Microsoft.Reporting.WebForms
Imports PWReport.TipoStampa
Imports System.Data.Odbc
Imports System.Web
Imports Svg
Imports Svg.CSS
Imports OnBarcode.Barcode

Partial Public Class PWReport

    ''' <summary>
    ''' Session data read throughout: connection strings, root path, group and company codes,
    ''' default language, and the user name passed to every log entry.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the login in the constructor; it provides logging, dictionary loading,
    ''' path creation, file name validation and encryption.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Options of the calling function; read after ListaParametri, so its values take precedence,
    ''' for example for NUMERODECIMALI.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' General parameter options; they give the first override of defaults such as NUMERODECIMALI,
    ''' which ListaFunzioni can then replace.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Connections held at class level; the first GeneraPDF overload creates and closes them, while
    ''' the second only stores the ones it receives.
    ''' </summary>
    Private DBSys As OdbcConnection
    Private DBData As OdbcConnection

    ''' <summary>
    ''' Report instance recreated on every GeneraPDF call; the type-specific builders configure it
    ''' through this field before it is rendered.
    ''' </summary>
    Private Report As Microsoft.Reporting.WebForms.LocalReport
    Private ListaParam As List(Of Microsoft.Reporting.WebForms.ReportParameter) 'per creare i parametri da associare al report
    Private Language As Dictionary(Of String, String) ' lista delle key della multilingua
    Private Lingua As String 'lingua da utilizzare
    ''' <summary>
    ''' Produces the DataTables bound to the report data sources; rebuilt on each call with the
    ''' current connections.
    ''' </summary>
    Private TableBuilder As DBTableBuilder


    'costruttore e generatore PDF         ************************************************
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String))
        ' Language and ListaParam stay Nothing until GeneraPDF creates them, so the builders only
        ' work when called from within GeneraPDF.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaFunzioni = ListaFunzioniValue
        ListaParametri = ListaParametriValue
        Language = Nothing
        ListaParam = Nothing
    End Sub

    ''' <summary>
    ''' Overload that owns the connection lifetime: it opens both connections from the login strings
    ''' and delegates. The Finally block closes whatever is still open, including after a failed
    ''' Open. The inner overload traps its own errors, so this Catch mostly sees connection
    ''' failures; in either case the caller gets an empty string.
    ''' </summary>
    Public Function GeneraPDF(ByVal Tipo As PWReport.TipoStampa,
                              ByVal NomeModello As String,
                              ByVal Lingua As String,
                              ByVal NazioneElem As Integer,
                              ByVal ChiaveDoc As Object,
                              ByVal NomeFile As String,
                              ByVal CryptPath As Boolean,
                              ByVal HashFiltriAgg As Hashtable,
                              Optional ByVal NomeModelloDefault As String = "",
                              Optional ByVal SuffissoAggiuntivo As String = "") As String
        DBData = New OdbcConnection(Login.DBAziendaString)
        DBSys = New OdbcConnection(Login.DBString)
        Try
            DBData.Open()
            DBSys.Open()

            Dim Ris As String = GeneraPDF(DBData, DBSys, Tipo, NomeModello, Lingua, NazioneElem, ChiaveDoc, NomeFile, CryptPath, HashFiltriAgg, NomeModelloDefault, SuffissoAggiuntivo)

            DBData.Close()
            DBSys.Close()
            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData IsNot Nothing AndAlso DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys IsNot Nothing AndAlso DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Main generator: it works on connections the caller keeps open and does not close them. It
    ''' returns the written PDF path, encrypted with CryptData when CryptPath is True, or an empty
    ''' string after logging any failure.
    ''' </summary>
    Public Function GeneraPDF(ByVal DBData As OdbcConnection,
                              ByVal DBSys As OdbcConnection,
                              ByVal Tipo As PWReport.TipoStampa,
                              ByVal NomeModello As String,
                              ByVal Lingua As String,
                              ByVal NazioneElem As Integer,
                              ByVal ChiaveDoc As Object,
                              ByVal NomeFile As String,
                              ByVal CryptPath As Boolean,
                              ByVal HashFiltriAgg As Hashtable,
                              Optional ByVal NomeModelloDefault As String = "",
                              Optional ByVal SuffissoAggiuntivo As String = "") As String
        Try
            ' The builder is created first so that every data source in this call reads through
            ' the same two connections.
            TableBuilder = New DBTableBuilder(Login, DBData, DBSys)
            Me.DBSys = DBSys 'doppia memorizzazione utilizzata per fare le verifiche
            Me.DBData = DBData

            'generazione del path del modello
            Dim Location As String = Login.RootPath & "\PWNET\Applications\PWReport\Reports"
            ' Prefixes used in template file names; for example, group G1 and company A1 give G1_
            ' and G1_A1_.
            Dim PrefissoGR As String = Login.GruppoAzienda & "_"
            Dim PrefissoGRAZ = PrefissoGR & Login.Azienda & "_"

            ' Replace removes the extension wherever it occurs, so callers may pass names with or
            ' without .rdlc; CalcolaPathModello adds it back when building each candidate path.
            NomeModello = NomeModello.Trim().Replace(".rdlc", "")
            NomeModelloDefault = NomeModelloDefault.Trim().Replace(".rdlc", "")
            Dim Modello As String = CalcolaPathModello(NomeModello, NomeModelloDefault, Location, PrefissoGR, PrefissoGRAZ, SuffissoAggiuntivo)
            ' A suffixed lookup covers variants such as Offerta_EN. If neither the suffixed name
            ' nor the suffixed default exists, the search is repeated without the suffix before
            ' giving up.
            If If(Modello, "") = "" AndAlso If(SuffissoAggiuntivo, "").Trim <> "" Then
                'se il modello con suffisso non esiste provo a controllare se esiste quello senza suffisso
                Modello = CalcolaPathModello(NomeModello, NomeModelloDefault, Location, PrefissoGR, PrefissoGRAZ, "")
            End If
            ' An empty path here means no candidate template was found, so rendering cannot
            ' proceed.
            If Modello = "" Then
                Throw New Exception("er_ModelloNonEsiste_" & NomeModello)
            End If

            'GENERAZIONE DEI PATH PER TROVARE LA MULTILINGUA, NOME DEL MODELLO - Lingua (GROUP_NOME_LINGUA.xml)
            Dim PathDictRis As String = ""
            Dim PathEstensioneDictRis As String = ""
            Dim PathEstensione2DictRis As String = ""

            ' Languages are tried in priority order, each only once: the requested one, English
            ' when NazioneElem is positive and not 82, the user's login language, and finally
            ' Italian. Example: request DE with NazioneElem 5 and login IT gives de, en, it.
            Lingua = If(Lingua, "").Trim.ToLower
            Dim ListaLingua As New List(Of String)
            If Lingua <> "" Then
                ListaLingua.Add(Lingua)
            End If

            If Not ListaLingua.Contains("en") AndAlso NazioneElem > 0 AndAlso NazioneElem <> 82 Then 'la inglese la vogliamo per default
                ListaLingua.Add("en")
            End If
            If Not ListaLingua.Contains(Login.Lingua.ToLower) Then
                ListaLingua.Add(Login.Lingua.ToLower)
            End If
            If Not ListaLingua.Contains("it") Then
                ListaLingua.Add("it")
            End If
            ' The loop stops at the first language for which CheckDizionari returns True, and the
            ' three path variables are read below. Any path still empty fails File.Exists, and
            ' that dictionary layer is skipped.
            For Each L As String In ListaLingua
                If CheckDizionari(Location, NomeModello, PrefissoGR, PrefissoGRAZ, L, PathDictRis, PathEstensioneDictRis, PathEstensione2DictRis, NomeModelloDefault) Then
                    Exit For
                End If
            Next
            'GESTIONE DELLA LISTA DELLE KEY DELLA MULTILINGUA
            Language = New Dictionary(Of String, String)
            Dim Extension As Dictionary(Of String, String) = Nothing
            ' Base dictionary. A file that exists but cannot be read stops generation instead of
            ' printing untranslated labels.
            If File.Exists(PathDictRis) Then
                'carico le informazioni relative al file xml della multilingua sulla lista "Language"
                Language = Utility.GetDictionary(PathDictRis)
                If Language Is Nothing Then
                    Throw New Exception("er_GetDictionary_" & PathDictRis)
                End If
            End If
            If File.Exists(PathEstensioneDictRis) Then
                'vado a caricare l'estensione della multilingua
                'questa parte la vado a leggere sulla lista Extension
                Extension = Utility.GetDictionary(PathEstensioneDictRis)
                If Extension Is Nothing Then
                    Throw New Exception("er_GetDictionary_" & PathEstensioneDictRis)
                End If
                ' Extension entries override base keys and add new ones. Example: base k=A plus
                ' extension k=B, j=C gives k=B, j=C.
                For Each keypair As KeyValuePair(Of String, String) In Extension
                    If Language.ContainsKey(keypair.Key) Then
                        Language(keypair.Key) = keypair.Value
                    Else
                        Language.Add(keypair.Key, keypair.Value)
                    End If
                Next
            End If
            ' The second extension layer is applied last, so its values win over both the base
            ' dictionary and the first extension.
            If File.Exists(PathEstensione2DictRis) Then
                'vado a caricare l'estensione della multilingua
                'questa parte la vado a leggere sulla lista Extension
                Extension = Utility.GetDictionary(PathEstensione2DictRis)
                If Extension Is Nothing Then
                    Throw New Exception("er_GetDictionary_" & PathEstensione2DictRis)
                End If
                For Each keypair As KeyValuePair(Of String, String) In Extension
                    If Language.ContainsKey(keypair.Key) Then
                        Language(keypair.Key) = keypair.Value
                    Else
                        Language.Add(keypair.Key, keypair.Value)
                    End If
                Next
            End If

            'GENERAZIONE DEL PATH PER IL PDF FINALE dove verrà salvato alla fine dell'elaborazione'
            Dim STR As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.FileName)
            If If(STR, "").Trim = "" Then Throw New Exception("er_CreatePath")
            ' The check ignores case, so X.PDF is kept as is while Offerta_12 becomes
            ' Offerta_12.pdf.
            If Not STR.ToLower.EndsWith(".pdf") Then
                STR = STR & ".pdf"
            End If

            Report = New LocalReport

            Report.ReportPath = Modello 'in modello ci salviamo il path'
            ' Allows the template to show images referenced by path, such as the logo passed as a
            ' parameter.
            Report.EnableExternalImages = True
            ' Fresh parameter list for each call; each builder appends its own parameters before
            ' loading them into the report.
            ListaParam = New List(Of ReportParameter)
            ' Each builder logs its own error and returns False. That result becomes a typed
            ' exception code, which the Catch below handles, so the caller still receives only an
            ' empty string. ChiaveDoc is converted implicitly to the builder's parameter type.
            Select Case Tipo
                Case PWReport.TipoStampa.OfferteVendita
                    If GeneraPDF_OfferteVendita(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_OfferteVendita_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.OrdineVendita
                    If GeneraPDF_OrdineVendita(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_OrdineVendita_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.AllestimentoVendita
                    If GeneraPDF_AllVendita(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_AllVendita_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.DDTVendita
                    If GeneraPDF_DDTVendita(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_DDTVendita_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.FatturaVendita
                    If GeneraPDF_FatVendita(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_FatVendita_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.FatturaProforma
                    If GeneraPDF_FatturaProforma(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_FatturaProforma_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.PackingList
                    If GeneraPDF_PackingList(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_PackingList_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.OrdineAcquisto
                    If GeneraPDF_OrdineFornitore(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_OrdineFornitore_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.OrdineContoLavoro
                    If GeneraPDF_OrdineContoLavoro(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_OrdineContoLavoro_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.ResoCommerciale
                    If GeneraPDF_ResoCom(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_ResoCom_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaProdotto
                    If GeneraPDF_EtichettaProdotto(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_EtichettaProdotto_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaCespite
                    If GeneraPDF_EtichettaCespite(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_EtichettaCespite_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaUbicazione
                    If GeneraPDF_EtichettaUbicazione(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_EtichettaUbicazione_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaDDT
                    If GeneraPDF_EtichettaDDT(ChiaveDoc, HashFiltriAgg, NomeModello) = False Then Throw New Exception("er_GeneraPDF_EtichettaDDT_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaOspite
                    If GeneraPDF_EtichettaOspite(HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_EtichettaOspite_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaReclamo
                    If GeneraPDF_EtichettaReclamo(DBSys, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_EtichettaReclamo_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaPackingList
                    If GeneraPDF_EtichettaPackingList(DBSys, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_EtichettaPackingList_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.EtichettaReclamoGruppoOrdine
                    If GeneraPDF_EtichettaReclamoGruppoOrdine(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_EtichettaReclamoGruppoProdotti_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.DDTTrasporto
                    If GeneraPDF_DDTTrasporto(ChiaveDoc) = False Then Throw New Exception("er_GeneraPDF_DDTTrasporto_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.AnalisiSpedizione
                    If GeneraPDF_AnalisiSpedizione(HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_AnalisiSpedizione_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.ListaRichiamo
                    If GeneraPDF_ListaRichiamo(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_ListaRichiamo_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.DistintaOrdineProduzione
                    If GeneraPDF_DistintaOrdineProduzione(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_DistintaOrdineProduzione" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.OrdineProduzione
                    If GeneraPDF_OrdineProduzione(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_DistintaOrdineProduzione" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.Commessa
                    If GeneraPDF_Commessa(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_Commessa_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.Sollecito
                    ' For reminders and payment notices, the error code also carries the
                    ' intestatario value from HashFiltriAgg.
                    If GeneraPDF_Sollecito(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPdf_Sollecito" & NomeModello & " " & ChiaveDoc & " " & HashFiltriAgg("intestatario"))
                Case PWReport.TipoStampa.AvvisoPagamento
                    If GeneraPDF_AvvisoPag(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_AvvisoPag_" & NomeModello & " " & ChiaveDoc & " " & HashFiltriAgg("intestatario"))
                Case PWReport.TipoStampa.CredenzialiPegaso
                    If GeneraPDF_CredenzialiPegaso(HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_CredenzialiPegaso_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.Rapportino
                    If GeneraPDF_Rapportino(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_Rapportino_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.ElencoCespiti
                    If GeneraPDF_ElencoCespiti(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_ElencoCespiti_" & NomeModello & " " & ChiaveDoc)
                Case PWReport.TipoStampa.Listino
                    If GeneraPDF_LISTINO(ChiaveDoc, HashFiltriAgg) = False Then Throw New Exception("er_GeneraPDF_LISTINO_" & NomeModello & " " & ChiaveDoc)
                ' An unknown print type is treated as an error instead of rendering the template
                ' with no data.
                Case Else
                    Throw New Exception("er_TipoNonValido")
            End Select

            'Rendering del report è stato parametrizzato -> conditional formatting
            Report.EnableHyperlinks = True

            ' Rendering runs only after the selected builder has set parameters and data sources;
            ' the whole PDF is held in memory as one byte array.
            Dim bytes As Byte() = Report.Render("PDF")
            ' FileMode.Create overwrites any existing file with the same name.
            Using fs As New FileStream(STR, FileMode.Create)
                fs.Write(bytes, 0, bytes.Length)
                fs.Close()
            End Using
            If CryptPath = True Then
                Return Utility.CryptData(STR)
            Else
                Return STR
            End If

        Catch ex As Exception
            ' Any exception ends here, including a False from a builder; no path is returned in
            ' that case.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Finds the template file, from most to least specific: company folder with the group-company
    ''' prefix, group folder with the group prefix, then the root folder with the bare name. Only
    ''' when all three miss is the same order tried for NomeModelloDefault. Any miss or exception
    ''' returns an empty string.
    ''' </summary>
    Private Function CalcolaPathModello(ByVal NomeModello As String, ByVal NomeModelloDefault As String, ByVal Location As String, ByVal PrefissoGR As String, ByVal PrefissoGRAZ As String, ByVal SuffissoModello As String) As String
        Try
            ' The suffix is appended to both names. Example: Offerta with suffix EN, group G1 and
            ' company A1 tries Location\G1\A1\G1_A1_Offerta_EN.rdlc, then
            ' Location\G1\G1_Offerta_EN.rdlc, then Location\Offerta_EN.rdlc.
            If SuffissoModello <> "" Then
                NomeModello = NomeModello & "_" & SuffissoModello
            End If
            ' With a suffix, an empty default name becomes an underscore plus the suffix and is no
            ' longer blank, so the default search below runs on that name.
            If SuffissoModello <> "" Then
                NomeModelloDefault = NomeModelloDefault & "_" & SuffissoModello
            End If
            'CONTROLLI DEL MODELLO IN QUESTO ORDINE:
            'PATH_NomeModello
            'PATH_GR_NomeModello e GR_NomeModello
            'NomeModello     
            '*************************************************
            Dim Modello As String = Location & "\" & Login.GruppoAzienda & "\" & Login.Azienda & "\" & PrefissoGRAZ & NomeModello & ".rdlc"
            If Not IO.File.Exists(Modello) Then
                Modello = Location & "\" & Login.GruppoAzienda & "\" & PrefissoGR & NomeModello & ".rdlc"
                If Not IO.File.Exists(Modello) Then
                    Modello = Location & "\" & NomeModello & ".rdlc"
                    If Not IO.File.Exists(Modello) Then
                        If If(NomeModelloDefault, "").Trim <> "" Then
                            Modello = Location & "\" & Login.GruppoAzienda & "\" & Login.Azienda & "\" & PrefissoGRAZ & NomeModelloDefault & ".rdlc"
                            If Not IO.File.Exists(Modello) Then
                                Modello = Location & "\" & Login.GruppoAzienda & "\" & PrefissoGR & NomeModelloDefault & ".rdlc"
                                If Not IO.File.Exists(Modello) Then
                                    Modello = Location & "\" & NomeModelloDefault & ".rdlc"
                                    If Not IO.File.Exists(Modello) Then
                                        ' These Throw statements only jump to the Catch, which
                                        ' turns every miss into an empty return.
                                        Throw New Exception("er_ModelloNonEsiste_" & NomeModelloDefault)
                                    End If
                                End If
                            End If
                        Else
                            Throw New Exception("er_ModelloNonEsiste_" & NomeModello)
                        End If
                    End If
                End If
            End If
            Return Modello

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builder for sales offers; it fills the parameters and three data sources for ChiaveDoc, and
    ''' returns False after logging any failure.
    ''' </summary>
    Private Function GeneraPDF_OfferteVendita(ByVal ChiaveDoc As Integer) As Boolean
        Try
            Dim NumDecimali As Integer = 2 'quello di default

            ' Decimal count defaults to 2 and is overridden first by the general parameter, then
            ' by the function option, so ListaFunzioni wins. Example: parameter 3 and function 4
            ' give 4. A non-numeric value makes Integer.Parse throw, and the builder returns
            ' False.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            'se la lista della funzione ha il parametro della funzione in Listafunzione(NUMERODECIMALI)
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", CStr(NumDecimali)))

            ' A missing logo path is passed as an empty string instead of Nothing.
            Dim LogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", If(LogoPath, "").Trim))
            ' A failure while loading the dictionary keys into the report is logged but tolerated,
            ' so the document still renders without translations.
            Try 'questa parte inserisco tutte le variabili del dizionario nel report
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            Report.DataSources.Clear() 'svuoto il datasource e lo ricreo con la nuova lista
            ' Data source names must match the dataset names declared in the RDLC template; this
            ' template expects DataSet1, NoteDoc and NoteRiga.
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_OfferteVendita(ChiaveDoc)))
            'qui dovevo istanziare un nuovo datasource per la lista delle note
            Report.DataSources.Add(New ReportDataSource("NoteDoc", TableBuilder.CreateDataTable_NoteOfferteVendita(ChiaveDoc)))
            'istanziazione del datasource per le note delle righe
            Report.DataSources.Add(New ReportDataSource("NoteRiga", TableBuilder.CreateDataTable_NoteRigheOfferteVendita(ChiaveDoc)))

            Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builder for sales orders; it uses the same decimal and logo logic as the offer builder and
    ''' also passes the images folder as PathImmagini.
    ''' </summary>
    Private Function GeneraPDF_OrdineVendita(ByVal ChiaveDoc As Integer) As Boolean
        Try
            Dim NumDecimali As Integer = 2 'quello di default

            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            'se la lista della funzione ha il parametro della funzione in Listafunzione(NUMERODECIMALI)
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", CStr(NumDecimali)))

            Dim LogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", If(LogoPath, "").Trim))
            ListaParam.Add(New ReportParameter("PathImmagini", Utility.CreatePath(TelnoVan.TelnoVan.TypePath.IMAGES, "GENERIC", "", "", 0, "")))

            Try 'questa parte inserisco tutte le variabili del dizionario nel report
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            Report.DataSources.Clear() 'svuoto il datasource e lo ricreo con la nuova lista
            ' The order template uses different note dataset names from the offer template
            ' (DataSetNoteDoc and DataSetNoteRighe), so the two builders' names cannot be swapped.
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_OrdineVendita(ChiaveDoc)))
            'qui dovevo istanziare un nuovo datasource per la lista delle note
            Report.DataSources.Add(New ReportDataSource("DataSetNoteDoc", TableBuilder.CreateDataTable_NoteOrdineVendita(ChiaveDoc)))
            'istanziazione del datasource per le note delle righe
            Report.DataSources.Add(New ReportDataSource("DataSetNoteRighe", TableBuilder.CreateDataTable_NoteRigheOrdineVendita(ChiaveDoc)))

            Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

End Class
