' Fills a shared Report object's parameters and data sources for two printouts, a payment notice
' and a job order ("Commessa"), and provides helpers for logo paths, template lookup and
' enum-to-parameter conversion. Each GeneraPDF_ method follows the same order. It adds decimals
' and logo to the shared ListaParam list. It pushes those and the Language strings into Report
' through LoadParamsToReport. It then clears Report.DataSources, refills it from TableBuilder
' tables and calls Refresh. Failures are logged through Utility.LogRecord and reported as False or
' an empty string rather than thrown. StampaEtichettaOspite uses a separate PWReport instance to
' render guest labels and queue them inside the caller's transaction.
Imports System.IO
Imports System.Data.Odbc
Imports System.Linq
Imports Microsoft.Reporting.WebForms
Imports PWKernel
Imports Svg
Imports System.Drawing.Imaging
Imports OnBarcode.Barcode
Imports TelnoVan.TelnoVan

Partial Public Class PWReport

  ''' <summary>
  ''' Needs HashFiltriAgg keys "intestatario", "datapartenzaanalisi" and "datafineanalisi". Returns
  ''' False when no usable language text exists, when the main address code is not positive, or when
  ''' any step throws (logged in the outer catch).
  ''' </summary>
  Private Function GeneraPDF_AvvisoPag(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
    Try
      Dim ObjFunzElementi As New FunzioniElementi(Login)
      Dim ObjFunzScadenziari As New FunzioniScadenziari(Login)
      Dim ObjFunzioni As New PWKernel.FunzioniPegasoWeb(Login)

      Dim NumDecimali As Integer = 2
      ' NUMERODECIMALIVALORI replaces the default of 2 only when present and non-blank; a
      ' non-numeric value makes CInt throw, so the method returns False.
      If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso ListaParametri("NUMERODECIMALIVALORI").Trim <> "" Then NumDecimali = CInt(ListaParametri("NUMERODECIMALIVALORI"))
      ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))
      Dim PathImmagine As String = GetCompanyLogoPath()
      ListaParam.Add(New ReportParameter("Logo", (PathImmagine).Trim))
      ListaParam.Add(New ReportParameter("PathImmagini", Utility.CreatePath(TypePath.DirectoryGenericFiles, "GENERIC")))
      ListaParam.Add(New ReportParameter("ValutaAzienda", Login.ValutaAzienda))
      ' The currency symbol comes from an_nazioni, from the row whose CODICEVALUTA equals the
      ' company currency.
      ListaParam.Add(New ReportParameter("SimboloValutaAzienda", Utility.GetCodeValue(Login.DBGlobalString, "an_nazioni", Login.ValutaAzienda, "CODICEVALUTA", "SIMBOLOVALUTA", False).ToString))

      ' Parameter loading problems are only logged, so the report still gets its data sources.
      Try
        LoadParamsToReport(Report, Language, ListaParam)
      Catch ex As Exception
        Utility.LogRecord(ex, Login.Utente)
      End Try

      ' Clearing first means only the sources added below stay bound to the shared Report.
      Report.DataSources.Clear()

      Dim LinguaTrovata As Boolean = False
      Dim LinguaDaCercare As String = ""
      ' A missing key gives Nothing, and the Trim on the next line then throws, ending in the
      ' outer catch with False.
      Dim CodiceIntestatario As String = HashFiltriAgg("intestatario")

      'Recupero dell'intestatario
      Dim Intestatario As FunzioniElementi.AnagraficaElementi = ObjFunzElementi.PrelevaAnagraficaElementi(DBData, CodiceIntestatario.Trim, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPrincipale)
      ' An empty Codice is treated as "holder not found"; the message carries the requested code.
      If Intestatario.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestatario.Trim)

      'Recupero indirizzo principale
      Dim IndirizzoPrincipale As FunzioniElementi.AnagraficaIndirizzo = Intestatario.Indirizzi.Item(0)

      'Recupero la configurazione dell'avviso di pagamento
      Dim ConfigAvviso As FunzioniScadenziari.ConfAvvisoPagamento = ObjFunzScadenziari.RecuperaConfAvvisoPagamento(DBData, ChiaveDoc, True)
      ' A non-positive Chiave means no notice configuration exists for ChiaveDoc.
      If ConfigAvviso.Chiave <= 0 Then Throw New Exception("er_RecuperaConfAvvisoPagamento_" & ChiaveDoc)

      'Controllo che esista una lingua utile nella testata, altrimenti il referto non verrà stampato
      If ConfigAvviso.TestiInLingua IsNot Nothing AndAlso ConfigAvviso.TestiInLingua.Count > 0 Then
        'Controllo per trovare prima la lingua dell'intestatario
        For Each RigaLing As FunzioniLingue.StrutturaLingua In ConfigAvviso.TestiInLingua
          ' First choice is the holder's own language, matched after Trim and ToUpper, and only if
          ' its text is non-blank. Example: holder "de" with texts for EN and IT gives no match
          ' here, so the EN fallback below picks "EN".
          If CType(RigaLing.Lingua, String).Trim.ToUpper = CType(Intestatario.Lingua, String).Trim.ToUpper AndAlso CType(RigaLing.Valore, String).Trim <> "" Then
            LinguaDaCercare = CType(RigaLing.Lingua, String).Trim
            LinguaTrovata = True
            Exit For
          End If
        Next

        ' The holder language is compared after Trim only, without ToUpper, so only an exact "IT"
        ' skips the EN/IT fallbacks. An Italian holder with no IT text therefore ends with no
        ' language.
        If LinguaTrovata = False AndAlso CType(Intestatario.Lingua, String).Trim <> "IT" Then

          'Se non ha trovato la lingua dell'intestatario controlla se c'è lingua inglese
          For Each RigaLing2 As FunzioniLingue.StrutturaLingua In ConfigAvviso.TestiInLingua
            If CType(RigaLing2.Lingua, String).Trim.ToUpper = "EN" AndAlso CType(RigaLing2.Valore, String).Trim <> "" Then
              LinguaDaCercare = CType(RigaLing2.Lingua, String).Trim
              LinguaTrovata = True
              Exit For
            End If
          Next

          ' Italian is the last fallback, tried only when no non-blank English text exists.
          If LinguaTrovata = False Then
            'Se non c'è lingua inglese cerco lingua Italiana
            For Each RigaLing3 As FunzioniLingue.StrutturaLingua In ConfigAvviso.TestiInLingua
              If CType(RigaLing3.Lingua, String).Trim.ToUpper = "IT" AndAlso CType(RigaLing3.Valore, String).Trim <> "" Then
                LinguaDaCercare = CType(RigaLing3.Lingua, String).Trim
                LinguaTrovata = True
                Exit For
              End If
            Next

          End If

        End If


      End If


      ' Returning here does not log anything, unlike the exception paths.
      If Not LinguaTrovata Then Return False

      ' The first address returned in IndirizzoPrincipale mode must carry a positive code, or
      ' nothing is rendered.
      If Not IndirizzoPrincipale.Codice > 0 Then Return False

      'Popola i datasource
      Report.DataSources.Add(New ReportDataSource("AnagraficaAzienda", TableBuilder.CreateDataTable_AnagraficaAzienda(Login.Azienda)))
      ' Due dates are filtered by the holder, by the date range taken from the filters, and by the
      ' causal code and payment type from the notice configuration.
      Report.DataSources.Add(New ReportDataSource("PagamentiScadenze", TableBuilder.CreateDataTable_PagamentiScadenze(Intestatario.Codice.Trim, HashFiltriAgg("datapartenzaanalisi"), HashFiltriAgg("datafineanalisi"), ConfigAvviso.CodCausCont, ConfigAvviso.TipoPagamento)))
      If LinguaTrovata Then
        ' The configuration texts are loaded in the language chosen by the cascade above.
        Report.DataSources.Add(New ReportDataSource("ConfigAvvisoPag", TableBuilder.CreateDataTable_ConfigAvvisoPag(ChiaveDoc, LinguaDaCercare)))
      Else
        Report.DataSources.Add(New ReportDataSource("ConfigAvvisoPag", New PagamentiScadenze.ConfigAvvisoPagDataTable))
      End If

      Report.DataSources.Add(New ReportDataSource("AnagraficaEntita", TableBuilder.CreateDataTable_Entita(Intestatario.Codice.Trim)))
      If IndirizzoPrincipale.Codice > 0 Then
        Report.DataSources.Add(New ReportDataSource("Indirizzo", TableBuilder.CreateDataTable_EntitaIndirizzi(IndirizzoPrincipale.Codice)))
      Else
        Report.DataSources.Add(New ReportDataSource("Indirizzo", New Anagrafiche.IndirizzoEntitaDataTable))
      End If

      ' Refresh runs only after every data source the template expects has been added.
      Report.Refresh()

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Renders a job order from its string key; the HashFiltriAgg key "ModExport" controls how much
  ''' of the bill of materials is loaded.
  ''' </summary>
  Private Function GeneraPDF_Commessa(ByVal ChiaveDoc As String, ByVal HashFiltriAgg As Hashtable) As Boolean
    Try
      Dim NumDecimali As Integer = 2
      If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso ListaParametri("NUMERODECIMALI").Trim <> "" Then
        NumDecimali = CInt(Integer.Parse(ListaParametri("NUMERODECIMALI")))
      End If
      ' ListaFunzioni is read after ListaParametri, so it wins when both are set. Example: 3 in
      ' ListaParametri and 4 in ListaFunzioni gives 4.
      If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso ListaFunzioni("NUMERODECIMALI").Trim <> "" Then
        NumDecimali = CInt(Integer.Parse(ListaFunzioni("NUMERODECIMALI")))
      End If

      ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))

      Dim PathImmagine As String = GetCompanyLogoPath()
      ListaParam.Add(New ReportParameter("Logo", (PathImmagine).Trim))

      ' A missing ModExport behaves as "testata", meaning the header only.
      Dim ModalitaExport As String = If(HashFiltriAgg.ContainsKey("ModExport"), HashFiltriAgg("ModExport"), "testata")

      Try
        LoadParamsToReport(Report, Language, ListaParam)
      Catch ex As Exception
        Utility.LogRecord(ex, Login.Utente)
      End Try

      Report.DataSources.Clear()

      Report.DataSources.Add(New ReportDataSource("Commessa", TableBuilder.CreateDataTable_Commessa(ChiaveDoc)))
      Report.DataSources.Add(New ReportDataSource("Note", TableBuilder.CreateDataTable_NoteCommessa(ChiaveDoc)))
      ' For "testata" the Distinta source is an empty table. For "completa" the builder gets True.
      ' Any other value gets False.
      Report.DataSources.Add(New ReportDataSource("Distinta", If(ModalitaExport <> "testata", TableBuilder.CreateDataTable_DistintaCommessa(ChiaveDoc, (ModalitaExport = "completa")), New DataTable)))

      Report.Refresh()

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Merges the Language entries, each renamed with a "Lng_" prefix (key "Titolo" becomes
  ''' "Lng_Titolo"), with the custom parameters. It then sets them one at a time on the report,
  ''' language entries first.
  ''' </summary>
  Private Function LoadParamsToReport(ByRef Report As Microsoft.Reporting.WebForms.LocalReport,
                                      ByVal Language As Dictionary(Of String, String),
                                      Optional ByVal CustomParams As List(Of ReportParameter) = Nothing) As Boolean
    Try

      Dim FullParams As IEnumerable(Of ReportParameter) = Nothing
      ' Select is lazy; the projection runs when Count and the loop enumerate FullParams, so it is
      ' built twice.
      If Language IsNot Nothing Then FullParams = Language.Select(Function(kvp) New ReportParameter("Lng_" & kvp.Key, kvp.Value))
      If CustomParams IsNot Nothing Then FullParams = If(FullParams IsNot Nothing, FullParams.Union(CustomParams.Select(Function(el) el)), CustomParams.Select(Function(el) el))

      If FullParams IsNot Nothing AndAlso FullParams.Count > 0 Then
        For Each ItemParam As ReportParameter In FullParams
          Try
            ' Each parameter has its own try, so one the template rejects is skipped silently and
            ' the rest are still set.
            Report.SetParameters(ItemParam)
          Catch ex As Exception

          End Try
        Next
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns the logo to print. The company's own logo file comes first, then LogoAzienda.png, then
  ''' LogoAzienda.jpg, and otherwise "". Each name is appended directly to the generic files
  ''' directory.
  ''' </summary>
  Private Function GetCompanyLogoPath() As String
    Dim sRet As String = ""

    Dim DBCon As OdbcConnection = Nothing
    Try
      ' The shared DBSys connection is reused when available; otherwise a private connection is
      ' opened from Login.DBString.
      If DBSys Is Nothing Then
        DBCon = New OdbcConnection(Login.DBString)
        DBCon.Open()
      Else
        DBCon = DBSys
      End If

      Dim ObjFunzioni As New PWKernel.FunzioniPegasoWeb(Login)

      'Recupero dell'azienda
      Dim Azienda As FunzioniPegasoWeb.StrutturaAzienda = ObjFunzioni.RecuperaAzienda(DBCon, Login.Azienda)
      ' Throwing here routes to the catch, which returns "".
      If Azienda.Codice.Trim = "" Then Throw New Exception("er_RecuperaAzienda_" & Login.Azienda)

      'Manipolazione immagini
      Dim DirectoryImmagini As String = Utility.CreatePath(TypePath.DirectoryGenericFiles, "GENERIC").Trim
      Dim PathImmagine As String

      If Azienda.Logo.Trim <> "" Then
        ' If the configured logo file is missing, the generic LogoAzienda images are tried, the
        ' same way as when no logo is configured.
        If File.Exists(DirectoryImmagini & Azienda.Logo.Trim) Then
          PathImmagine = (DirectoryImmagini & Azienda.Logo.Trim)
        ElseIf File.Exists(DirectoryImmagini & "LogoAzienda.png") Then
          PathImmagine = (DirectoryImmagini & "LogoAzienda.png")
        ElseIf File.Exists(DirectoryImmagini & "LogoAzienda.jpg") Then
          PathImmagine = (DirectoryImmagini & "LogoAzienda.jpg")
        Else
          PathImmagine = ""
        End If
      ElseIf File.Exists(DirectoryImmagini & "LogoAzienda.png") Then
        PathImmagine = (DirectoryImmagini & "LogoAzienda.png")
      ElseIf File.Exists(DirectoryImmagini & "LogoAzienda.jpg") Then
        PathImmagine = (DirectoryImmagini & "LogoAzienda.jpg")
      Else
        PathImmagine = ""
      End If

      sRet = PathImmagine


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      sRet = ""
    Finally

      ' Only a connection opened by this method is closed; DBSys stays open for its owner.
      If DBSys Is Nothing AndAlso DBCon.State <> ConnectionState.Closed Then DBCon.Close()

    End Try

    Return sRet

  End Function

  ''' <summary>
  ''' Takes the carrier code as the second underscore-separated part of the model name. Example:
  ''' "Etichetta_XYZ_A4" gives "XYZ", and the result is the generic directory plus "XYZ.png" only if
  ''' that file exists, else "".
  ''' </summary>
  Private Function GetCarrierLogoPath(ByVal NomeModello As String) As String
    Dim sRet As String = ""

    Try

      'Manipolazione immagini
      Dim DirectoryImmagini As String = Utility.CreatePath(TypePath.DirectoryGenericFiles, "GENERIC").Trim
      Dim PathImmAuto As String = ""

      Dim CodCorriere As String = If(NomeModello.Trim.Contains("_"), NomeModello.Split(CChar("_"))(1), "")

      If CodCorriere.Trim <> "" Then
        PathImmAuto = DirectoryImmagini & CodCorriere.Trim & ".png"
        If Not File.Exists(PathImmAuto) Then
          PathImmAuto = ""
        End If
      End If

      sRet = PathImmAuto

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      sRet = ""
    End Try

    Return sRet

  End Function

  ''' <summary>
  ''' Verifica l'esistenza del modello di stampa nei vari livelli
  ''' </summary>
  ''' <param name="PathBase">Path del dizionario a livello generico</param>
  ''' <param name="NomeModello">Nome del modello da valutare</param>
  ''' <param name="PrefissoGR">Prefisso del dizionario di gruppo</param>
  ''' <param name="PrefissoAZ">Prefisso del modello di azienda</param>
  ''' <param name="DizGe">Path del dizionario generico</param>
  ''' <param name="DizGr">Path del dizionario di gruppo</param>
  ''' <param name="DizAz">Path del dizionario aziendale</param>
  ''' <returns>Esito della verifica</returns>
  Private Function CheckDizionari(ByVal PathBase As String, ByVal NomeModello As String, ByVal PrefissoGR As String,
                                  ByVal PrefissoAZ As String, ByVal Lingua As String, ByRef DizGe As String,
                                  ByRef DizGr As String, ByRef DizAz As String, ByVal NomeModelloDefault As String) As Boolean

    'Costruzione dei percorsi sui 3 livelli e verifica della presenza, partendo da quello generico
    Dim NomeModelloRapp As String = NomeModello & "." & Lingua.ToLower
    ' Example: PathBase "R", model "Fattura", language "IT", group "G1", company "A1", prefixes
    ' "GR_" and "AZ_" give "R\Fattura.it", "R\G1\GR_Fattura.it" and "R\G1\A1\AZ_Fattura.it".
    DizGe = PathBase & "\" & NomeModelloRapp
    DizGr = PathBase & "\" & Login.GruppoAzienda & "\" & PrefissoGR & NomeModelloRapp
    DizAz = PathBase & "\" & Login.GruppoAzienda & "\" & Login.Azienda & "\" & PrefissoAZ & NomeModelloRapp

    ' The default model is used only when none of the three levels exists and a default name was
    ' given. The ByRef paths then point at the default's files even if those are missing too.
    If Not File.Exists(DizGe) AndAlso Not File.Exists(DizGr) AndAlso Not File.Exists(DizAz) AndAlso NomeModelloDefault.Trim <> "" Then
      NomeModelloRapp = NomeModelloDefault & "." & Lingua.ToLower
      DizGe = PathBase & "\" & NomeModelloRapp
      DizGr = PathBase & "\" & Login.GruppoAzienda & "\" & PrefissoGR & NomeModelloRapp
      DizAz = PathBase & "\" & Login.GruppoAzienda & "\" & Login.Azienda & "\" & PrefissoAZ & NomeModelloRapp
    End If

    ' True when at least one level exists; the caller reads the three ByRef paths to see which.
    Return (File.Exists(DizGe) OrElse File.Exists(DizGr) OrElse File.Exists(DizAz))

  End Function

  ''' <summary>
  ''' Adds one parameter per enum value, with the value as an Int64 string. Without a prefix the
  ''' name is EnumType.Name plus "_", for example "TipoStampa_Commessa" = "28". If() replaces only
  ''' Nothing, so an empty prefix gives bare member names.
  ''' </summary>
  Private Shared Sub AddEnumValuesToParameters(ByVal Parametri As List(Of ReportParameter), ByVal EnumType As Type, Optional ByVal Prefisso As String = Nothing)
    ' Only types deriving directly from System.Enum are accepted; anything else throws
    ' "er_TipoNonEnum".
    If EnumType.BaseType IsNot GetType([Enum]) Then
      Throw New Exception("er_TipoNonEnum")
    End If

    For Each EnumVal In [Enum].GetValues(EnumType)
      Parametri.Add(New ReportParameter((If(Prefisso, EnumType.Name & "_")) & EnumVal.ToString(), Convert.ToInt64(EnumVal).ToString()))
    Next
  End Sub

  Public Enum TipoStampa
    OfferteVendita = 1
    OrdineVendita = 2
    AllestimentoVendita = 3
    DDTVendita = 4
    PackingList = 5
    FatturaVendita = 6
    FatturaProforma = 17
    OrdineAcquisto = 7
    OrdineContoLavoro = 8
    DDTFornitore = 9
    FatturaFornitore = 10
    ResoCommerciale = 11
    DDTTrasporto = 12
    EtichettaProdotto = 13
    EtichettaUbicazione = 14
    EtichettaCespite = 15
    EtichettaDDT = 23
    EtichettaOspite = 24
    EtichettaReclamo = 25
    EtichettaPackingList = 26
    EtichettaReclamoGruppoOrdine = 27
    AnalisiSpedizione = 16
    ListaRichiamo = 18
    DistintaOrdineProduzione = 19
    Commessa = 28
    Sollecito = 20
    AvvisoPagamento = 21
    OrdineProduzione = 22
    CredenzialiPegaso = 96
    Rapportino = 97
    ElencoCespiti = 98
    Listino = 99
    ''' <summary>
    ''' These aliases reuse the codes of Rapportino (97) and EtichettaProdotto (13), so they select
    ''' the same value.
    ''' </summary>
    StampaRapportinoLavorazione = Rapportino : StampaRappFirmato = Rapportino : Etichetta = EtichettaProdotto : PROLABEL = EtichettaProdotto
  End Enum

  ''' <summary>
  ''' For each guest-label printer configuration of UtenteStampanti, this renders a PDF with the
  ''' guest name and company and queues it using DBData and DBDataTran. Commit and rollback are left
  ''' to the caller. Returns True also when no configuration exists.
  ''' </summary>
  Public Function StampaEtichettaOspite(ByRef DBDataRead As OdbcConnection,
                                       ByRef DBData As OdbcConnection,
                                       ByRef DBDataTran As OdbcTransaction,
                                       ByVal ObjOspite As FunzioniGestioneAccessiHR.AnagraficaOspite,
                                       ByVal ListaParametri As Dictionary(Of String, String),
                                       ByVal UtenteStampanti As String) As Boolean

    Try
      'Setto la KEY ETICHETTA = 0
      Dim KEtichetta As Integer = 0

      'Istanzio la classe di upload di PWReport
      Dim ObjUpload As New PWReport(Login, New Dictionary(Of String, String), ListaParametri)

      Dim ObjFunctionEtich As New PWKernel.FunzioniEtichette(Login)
      Dim ObjFunzioniStampe As New PWKernel.FunzioniStampe(Login)


      Dim ObjFormat As New PWKernel.FunzioniStampe.FormatoFoglio
      Dim HashFormati As New Dictionary(Of String, PWKernel.FunzioniStampe.FormatoFoglio)
      ' PWKernel.FunzioniStampe.RecuperaConfigurazioni is called with only the type and
      ' UtenteStampanti set; the blank and zero arguments are passed as they stand.
      Dim ListaConfig As ArrayList = ObjFunzioniStampe.RecuperaConfigurazioni(DBDataRead, PWKernel.FunzioniStampe.Tipologia.EtichettaOspite, "", "", 0, "", UtenteStampanti)

      If ListaConfig IsNot Nothing AndAlso ListaConfig.Count > 0 Then

        For Each RowConfig In ListaConfig
          Dim ConfPrinter As PWKernel.FunzioniStampe.ConfigurazioneStampa = RowConfig

          'Recupero il formato del foglio per verificare il codice associato
          If Not HashFormati.ContainsKey(ConfPrinter.Formato.Trim) Then
            ' Formats are cached by trimmed code, so configurations sharing a format read it from
            ' the database once.
            HashFormati.Add(ConfPrinter.Formato.Trim, ObjFunzioniStampe.RecuperaFormatoFoglio(DBDataRead, ConfPrinter.Formato.Trim))
          End If

          ObjFormat = HashFormati(ConfPrinter.Formato.Trim)
          ' An empty format code stops the whole loop; queue rows already inserted stay in the
          ' caller's transaction.
          If ObjFormat.Codice.Trim = "" Then Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & ConfPrinter.Chiave)

          'Dettaglio dell'etichetta in un hash
          Dim HashFilters As New Hashtable
          HashFilters.Add("OSPITE", ObjOspite.Nome & " " & ObjOspite.Cognome)
          HashFilters.Add("DITTA", ObjOspite.Azienda)

          ' The file name uses the guest code plus a timestamp to the second; KEtichetta stays 0
          ' throughout.
          Dim NomeFilePDF As String = ObjUpload.GeneraPDF(PWReport.TipoStampa.EtichettaOspite, ObjFormat.NomeFile, Login.Lingua, Login.NazioneAzienda, KEtichetta, "EtichettaOspite_" _
                                                                & ObjOspite.Codice & "_" & DateTime.Now.ToString("yyyyMMddHHmmss"), False, HashFilters)
          If NomeFilePDF.Trim = "" Then Throw New Exception("er_EtichettaOspite_" & ObjOspite.Codice)

          'Inserimento in  coda di stampa
          If Not ObjFunzioniStampe.InserisciDocumentoDaStampare(DBData, DBDataTran, NomeFilePDF, ConfPrinter.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.EtichettaOspite, 1, 0, ConfPrinter.Chiave, 1, KEtichetta, ConfPrinter.CodaStampa, ConfPrinter.IncrementaEtich) Then
            Throw New Exception("er_InserisciDocumentoDaStampare_")
          Else
            If ConfPrinter.IncrementaEtich Then
              ' The printed-label counter is updated only for configurations flagged
              ' IncrementaEtich, inside the same transaction as the queue insert.
              If Not ObjFunctionEtich.SettaEtichetteStampate(DBData, DBDataTran, KEtichetta, 1) Then
                Throw New Exception("er_SettaEtichetteStampate_" & KEtichetta)
              End If
            End If
          End If
        Next

      End If

      'ritorno l'esito
      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
End Class
