' Builds an Excel (.xlsx) export of sales invoice headers that match a set of search filters, and
' returns the path of the saved file. The constructor stores the login context, the language texts
' and the parameter dictionaries, and reads the decimal settings. GeneraXls opens the system
' database, loads the column configuration for report code "testatefattven" and caches function
' lists per authorization key. It then creates the workbook and attaches GestioneValore,
' GestioneSpecial and GestioneNote to PWReportXLS as its value, special and note handlers.
' GeneraXls_Body then queries the company database with parameters and passes the rows to
' CompilaReport. HashCausali is created once per export and shared by the value and special
' handlers, so sales causali are cached by code across all rows.
Imports System.IO
Imports System.Data.Odbc
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports PWKernel
Imports PWReport
Imports TelnoVan

''' <summary>
''' Keeps one login's context across calls, so a single instance can run GeneraXls more than once;
''' hashFunzioni is rebuilt on each run.
''' </summary>
Public Class ReportXlsTestateFattura
    ''' <summary>
    ''' Dati necessari x il login
    ''' </summary>
    ''' <remarks></remarks>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper built from Login, used here for error logging, function lists, code
    ''' descriptions, export paths, date checks and string validation of filter values.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Lingua selezionata dall'utente
    ''' </summary>
    ''' <remarks></remarks>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Contiene i parametri impostati nella tabella parametri
    ''' </summary>
    ''' <remarks></remarks>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Read only in GeneraXls_Body, where the comma-separated value under key
    ''' GRUPMAGAABILITATI_CICLOATTIVO limits the export to invoices with rows in those warehouse
    ''' groups.
    ''' </summary>
    Private ListaFunzioniImpostazioniPegaso As Dictionary(Of String, String)
    ''' <summary>
    ''' Funzioni del programma con valore
    ''' </summary>
    ''' <remarks></remarks>
    Private hashFunzioni As Hashtable
    ''' <summary>
    ''' Used only to load the column configuration of the report code in GeneraXls.
    ''' </summary>
    Private ReportXLS As Report
    ''' <summary>
    ''' These counts start at the Integer default of 0 until the constructor assigns them.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal ListaFunzioniImpostazioniPegasoValue As Dictionary(Of String, String))
        Try
            Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)
            Language = LanguageValue
            ReportXLS = New PWKernel.Report(Login)
            ListaParametri = ListaParametriValue
            ListaFunzioniImpostazioniPegaso = ListaFunzioniImpostazioniPegasoValue

            ' Each count defaults to 2 and is replaced only when its key exists and its trimmed
            ' value is not blank. A non-numeric value makes Integer.Parse throw, and the catch
            ' logs it; counts assigned after that point then stay at 0.
            NumeroDecimaliValori = 2
            ' Appending "" turns a Nothing value into an empty string, so Trim cannot fail on it.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim() <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If

            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim() <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If

            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim() <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If

            ' The totals count is not read from the parameters and is always 2.
            NumeroDecimaliTotali = 2
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the full path of the saved workbook, or "" when any step fails; the error is logged
    ''' first. The filters are passed unchanged to GeneraXls_Body. Date bounds must be numeric
    ''' strings accepted by Utility.IsDate, and FindDtCreazione must be in yyyyMMdd form.
    ''' </summary>
    Public Function GeneraXls(ByVal OrdDett As String, ByVal OrdVerso As String, ByVal FindNumFatt As String, ByVal FindCausale As String, ByVal FindIntestatario As String, ByVal FindClieFatt As String, ByVal FindClieSped As String, ByVal FindDataCreazIni As String, ByVal FindDataCreazFine As String, ByVal FindDtCreazione As String, ByVal FindUsrCreazione As String, ByVal FindItaEst As String, ByVal FindIndSped As String, ByVal FindDocArch As String, ByVal FindinvioMail As String, ByVal FindStatoPagamento As String, ByVal FindEsitoPagamento As String, ByVal FindStatoFattele As String, ByVal FindStatoCont As String) As String
        Dim DBSys As New Odbc.OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            ' Keyed by the first comma-separated token of each configuration's Autorizzazioni,
            ' with that key's function dictionary as the value. Only values with at least two
            ' tokens are added, for example "A,B" gives key "A", and each key is fetched once.
            ' GeneraXls_Body reads the first key from here.
            hashFunzioni = New Hashtable()

            Dim ListaConfReport = ReportXLS.recuperaConfReport(DBSys, Nothing, "testatefattven")
            ' With no configured columns the export stops here; the exception is caught below and
            ' the method returns "".
            If ListaConfReport.Count = 0 Then
                Throw New Exception("er_recuperaConfReport_testatefattven")
            End If
            For Each rowConf In ListaConfReport.Values
                If (rowConf.Autorizzazioni & "").Trim() <> "" AndAlso ((rowConf.Autorizzazioni & "").Trim().Split(",")).Count > 1 Then
                    If Not hashFunzioni.ContainsKey((rowConf.Autorizzazioni & "").Trim().Split(",")(0)) Then
                        Dim ListaFunzioni As Dictionary(Of String, String) = Utility.GetFunctions((rowConf.Autorizzazioni & "").Trim().Split(",")(0), , True)
                        hashFunzioni.Add((rowConf.Autorizzazioni & "").Trim().Split(",")(0), ListaFunzioni)
                    End If
                End If
            Next

            'imposto intestazione e stile
            Dim StrCampiSelectLingua As New Collections.Specialized.StringCollection
            ' The language filter limits the description lookup to the user's language.
            StrCampiSelectLingua.Add("LINGUA = '" & Login.Lingua & "'")
            ' The localized description of the report code serves as both the sheet name and the
            ' file name.
            Dim NomeFoglioExcel As String = Utility.GetCodeValue(DBSys, "vl_report_xls_desc", "testatefattven", , , , StrCampiSelectLingua)
            Dim NomeFileXLS As String = NomeFoglioExcel & ".xlsx"
            Dim PathFileXLS As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC) & NomeFileXLS
            ' Deleting an earlier file of the same name makes ExcelPackage start from an empty
            ' workbook, so adding the sheet cannot collide with a sheet left by a previous export.
            If File.Exists(PathFileXLS) Then File.Delete(PathFileXLS)
            Dim FileXLS As New FileInfo(PathFileXLS)
            ' One cache per export, captured by both lambdas below, so a causale loaded while
            ' filling one column is reused for every later cell and row with the same code.
            Dim HashCausali As New Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita)

            Using excel As New ExcelPackage(FileXLS)
                Dim Sheet As ExcelWorksheet = excel.Workbook.Worksheets.Add(NomeFoglioExcel)

                Dim xls As New PWReport.PWReportXLS(Login, Language, hashFunzioni, ListaParametri, ListaConfReport)

                'Creo gli stili
                xls.CreaStile(excel.Workbook)

                'eventi
                xls.GestisciValore = Sub(ByRef _DBSys As Odbc.OdbcConnection, ByRef _DBData As Odbc.OdbcConnection, _config As Report.confReportXls, ByRef _WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef _ContaRighe As Integer, ByRef _ContaColonne As Integer, _Current As Object, ByRef _HashGetCode As Dictionary(Of String, String), ByRef _HashNazioni As Dictionary(Of String, String), ByRef _HashUsers As Dictionary(Of String, String), ByRef _HashBancaClie As Dictionary(Of String, FunzioniAnagrafiche.Banca)) GestioneValore(_DBSys, _DBData, _config, _WorkSheet, _ContaRighe, _ContaColonne, _Current, _HashGetCode, _HashNazioni, _HashUsers, _HashBancaClie, HashCausali)
                xls.GestisciSpecial = Sub(ByRef _DBSys As Odbc.OdbcConnection, ByRef _DBData As Odbc.OdbcConnection, _config As Report.confReportXls, ByRef _WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef _ContaRighe As Integer, ByRef _ContaColonne As Integer, _Current As Object, ByRef _HashGetCode As Dictionary(Of String, String), ByRef _HashNazioni As Dictionary(Of String, String), ByRef _HashUsers As Dictionary(Of String, String), ByRef _HashBancaClie As Dictionary(Of String, FunzioniAnagrafiche.Banca)) GestioneSpecial(_DBSys, _DBData, _config, _WorkSheet, _ContaRighe, _ContaColonne, _Current, _HashGetCode, _HashNazioni, _HashUsers, _HashBancaClie, HashCausali)
                xls.GestisciNote = AddressOf GestioneNote

                'compilo l'header
                Dim ContaRighe As Integer = 1
                ' The row counter starts at 1 and the same variable is then handed by reference to
                ' GeneraXls_Body, which continues from its current value.
                xls.CompilaHeader(Sheet, ContaRighe)
                'compilo il body dell'excel
                GeneraXls_Body(DBSys, Sheet, xls, ContaRighe, HashCausali, OrdDett, OrdVerso, FindNumFatt, FindCausale, FindIntestatario, FindClieFatt, FindClieSped, FindDataCreazIni, FindDataCreazFine, FindDtCreazione, FindUsrCreazione, FindItaEst, FindIndSped, FindDocArch, FindinvioMail, FindStatoPagamento, FindEsitoPagamento, FindStatoFattele, FindStatoCont)

                'allargo tutto alla dimensione del testo
                Sheet.Cells.AutoFitColumns()
                ' Writes the package to PathFileXLS; the Using block then disposes it.
                excel.Save()
            End Using
            ' Closing here on success is repeated safely by the Finally block, which closes only a
            ' connection that is still open.
            DBSys.Close()
            Return PathFileXLS
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must treat an empty string as failure. Errors raised in GeneraXls_Body have
            ' already been logged there and are logged again here.
            Return ""
        Finally
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes computed cells for columns whose config.Campo is TOTALEMERCE, IMPONIBILE,
    ''' AVANZAMENTOPAGAMENTO, ESITOPAGAMENTO, TIPOSCONTO, ESENZIONEIVA or TOTALE; any other Campo
    ''' only gets the StyleBlack style. The row's causale is resolved on every call, because amounts
    ''' are negated when its type is NotaAccredito.
    ''' </summary>
    Private Sub GestioneSpecial(ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByVal config As Report.confReportXls, ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, FunzioniAnagrafiche.Banca), ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita))
        Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
        Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"

        Dim CausaleCorrente As FunzioniAnagrafiche.CausaleVendita = Nothing
        ' The lookup key is the trimmed CAUSALE of the row. When a code is not cached it is
        ' loaded, and an empty Codice on the result raises "er_RecuperaCausaleVendita_" plus the
        ' code, which ends the whole export through GeneraXls_Body's rethrow.
        If Not HashCausali.ContainsKey((Current("CAUSALE") & "").Trim) Then
            CausaleCorrente = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, (Current("CAUSALE") & "").Trim)
            If (CausaleCorrente.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & (Current("CAUSALE") & "").Trim)
            HashCausali.Add(CausaleCorrente.Codice, CausaleCorrente)
        Else
            CausaleCorrente = HashCausali((Current("CAUSALE") & "").Trim)
        End If

        Select Case config.Campo
            ' The goods total is the TOTALE column, negated for credit notes. An empty or
            ' non-numeric TOTALE makes Decimal.Parse throw.
            Case "TOTALEMERCE"
                Dim TotaleMerce As Decimal = 0
                If CausaleCorrente.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                    TotaleMerce = -Decimal.Parse((Current("TOTALE") & "").Trim())
                Else
                    TotaleMerce = Decimal.Parse((Current("TOTALE") & "").Trim())
                End If

                Dim NumeroDecimaliTotale As Integer = 0
                ' Decimals come from the second comma-separated token of config.Tipo, so "N,3"
                ' gives 3. When that token is missing or not numeric, 0 is kept and the value is
                ' rounded to a whole number.
                If config.Tipo.Split(",").Count > 1 AndAlso (config.Tipo.Split(",")(1) & "").Trim() <> "" Then Int32.TryParse((config.Tipo.Split(",")(1) & "").Trim(), NumeroDecimaliTotale)

                WorkSheet.Cells(ContaRighe, ContaColonne).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
                WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center

                WorkSheet.Cells(ContaRighe, ContaColonne).Style.Numberformat.Format = PWReport.PWReportXLS.calcolaStringaFormatoValore(NumeroDecimaliTotale)
                ' Math.Round on a Decimal rounds halves to even by default, so 2.5 with 0 decimals
                ' becomes 2 and 3.5 becomes 4.
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Math.Round(TotaleMerce, NumeroDecimaliTotale)

            ' Taxable amount = TOTALE minus VASCONTOPAG, with both signed by the causale. For a
            ' credit note with TOTALE 100 and VASCONTOPAG 10 this gives -100 - (-10) = -90.
            Case "IMPONIBILE"
                Dim Imponibile As Decimal = 0
                If CausaleCorrente.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                    Imponibile = -Decimal.Parse((Current("TOTALE") & "").Trim())
                Else
                    Imponibile = Decimal.Parse((Current("TOTALE") & "").Trim())
                End If

                Dim SC As Decimal = 0
                ' A blank or non-numeric discount fails TryParse and raises "er_sconto", so no
                ' cell is written.
                If Not Decimal.TryParse((Current("VASCONTOPAG") & "").Trim(), SC) Then Throw New Exception("er_sconto")
                If CausaleCorrente.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then SC = -SC
                Dim Tot As Decimal = Imponibile
                If SC <> 0 Then Tot -= SC

                Dim NumeroDecimaliTotale As Integer = 0
                If config.Tipo.Split(",").Count > 1 AndAlso (config.Tipo.Split(",")(1) & "").Trim() <> "" Then Int32.TryParse((config.Tipo.Split(",")(1) & "").Trim(), NumeroDecimaliTotale)

                WorkSheet.Cells(ContaRighe, ContaColonne).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
                WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center

                WorkSheet.Cells(ContaRighe, ContaColonne).Style.Numberformat.Format = PWReport.PWReportXLS.calcolaStringaFormatoValore(NumeroDecimaliTotale)
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Math.Round(Tot, NumeroDecimaliTotale)

            ' Maps the code N, P or C to a language text, falling back to the key itself when no
            ' translation exists. Any other code leaves the cell empty.
            Case "AVANZAMENTOPAGAMENTO"
                Select Case Current(config.Campo)
                    Case "N" 'non iniziato
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("noniniziato")), Language("noniniziato"), "noniniziato")
                    Case "P" 'parziale
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("parziale")), Language("parziale"), "parziale")
                    Case "C" 'completato
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("completo")), Language("completo"), "completo")
                End Select
            Case "ESITOPAGAMENTO"
                ' Codes X, P and V map to their own language keys in the same way as the progress
                ' column above.
                Select Case Current(config.Campo)
                    Case "X" 'senza esito
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("senzaesito")), Language("senzaesito"), "senzaesito")
                    Case "P" 'parziale
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("esitoparziale")), Language("esitoparziale"), "esitoparziale")
                    Case "V" 'completato
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("esitocompleto")), Language("esitocompleto"), "esitocompleto")
                End Select
            Case "TIPOSCONTO"
                ' The discount type is compared with the numbers 0, 1 and 2; any other value
                ' leaves the cell empty.
                Select Case Current(config.Campo)
                    Case 0
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("righe")), Language("righe"), "righe")
                    Case 1
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("totale")), Language("totale"), "totale")
                    Case 2
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Boolean.Parse(Language.ContainsKey("imponibile")), Language("imponibile"), "imponibile")
                End Select
            Case "ESENZIONEIVA"
                ' A blank value or "0" means no exemption, and the cell stays empty. Otherwise the
                ' value is read as the integer id of the declaration.
                If (Current(config.Campo) & "").Trim() <> "" AndAlso (Current(config.Campo) & "").Trim() <> "0" Then
                    Dim Esenzione As FunzioniElementi.DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, Integer.Parse(Current(config.Campo)))
                    ' A Codice of zero or less is treated as not found and raises an error naming
                    ' the id.
                    If Esenzione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & Current(config.Campo))
                    Dim TestoEsenzione As String = PWReport.PWReportXLS.GeneraTestoEsenzioneIVA(Language, Esenzione)
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = TestoEsenzione
                End If
            ' Invoice total = TOTALE + TOTALEIMPOSTE - VASCONTOPAG, each negated for credit notes.
            ' For example, 100 + 22 - 10 = 112; the same credit note gives -100 + -22 - (-10) =
            ' -112. A non-numeric part raises er_totale, er_sconto or er_imposte.
            Case "TOTALE"
                Dim Tot As Decimal = 0
                If Not Decimal.TryParse((Current("TOTALE") & "").Trim(), Tot) Then Throw New Exception("er_totale")
                If CausaleCorrente.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then Tot = -Tot
                'totale sconto
                Dim TotSconto As Decimal = 0
                If Not Decimal.TryParse((Current("VASCONTOPAG") & "").Trim(), TotSconto) Then Throw New Exception("er_sconto")
                If CausaleCorrente.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then TotSconto = -TotSconto
                'imposte
                Dim Impo As Decimal = 0
                If Not Decimal.TryParse((Current("TOTALEIMPOSTE") & "").Trim(), Impo) Then Throw New Exception("er_imposte")
                If CausaleCorrente.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then Impo = -Impo
                Dim TOT_FATT As Decimal = Tot + Impo - TotSconto

                Dim NumeroDecimaliTotale As Integer = 0
                If config.Tipo.Split(",").Count > 1 AndAlso (config.Tipo.Split(",")(1) & "").Trim() <> "" Then Int32.TryParse((config.Tipo.Split(",")(1) & "").Trim(), NumeroDecimaliTotale)

                WorkSheet.Cells(ContaRighe, ContaColonne).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
                WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center

                WorkSheet.Cells(ContaRighe, ContaColonne).Style.Numberformat.Format = PWReport.PWReportXLS.calcolaStringaFormatoValore(NumeroDecimaliTotale)
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Math.Round(TOT_FATT, NumeroDecimaliTotale)
        End Select
    End Sub

    ''' <summary>
    ''' Fills the notes column with the texts of the invoice header's notes, joined by commas. A
    ''' Nothing list raises an error naming CHIAVE, while an empty list gives an empty cell.
    ''' </summary>
    Private Sub GestioneNote(ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByVal config As Report.confReportXls, ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, FunzioniAnagrafiche.Banca))
        Dim FunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)

        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"

        ' The notes are selected by the row's CHIAVE and returned in CodiceCommento mode; each
        ' item is then read as a FunzioniCommenti.Nota.
        Dim lista As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, Current("CHIAVE"), FunzioniCommenti.ModalitaRestituzioneNota.CodiceCommento)
        If lista Is Nothing Then Throw New Exception("er_RecuperaNoteTestataFatturaVendita_" & Current("CHIAVE"))
        Dim Note As String = ""
        For Each itm In lista
            Note &= (CType(itm, FunzioniCommenti.Nota).Nota & "").Trim & ","
        Next
        ' TrimEnd removes every trailing comma, so notes "A" and "" give "A,," and then "A".
        If (Note & "").Trim.EndsWith(",") Then
            Note = (Note & "").Trim.TrimEnd(CChar(",")).Trim
        End If
        WorkSheet.Cells(ContaRighe, ContaColonne).Value = (Note & "").Trim
    End Sub

    ''' <summary>
    ''' Writes plain numeric columns. The cell is set only when the value is not blank and not zero,
    ''' so zero amounts leave the cell empty. A non-blank value that is not numeric makes
    ''' Decimal.Parse throw before the TryParse below.
    ''' </summary>
    Private Sub GestioneValore(ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByVal config As Report.confReportXls, ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, FunzioniAnagrafiche.Banca), ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita))
        Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

        Dim ValoreImporto As Decimal = 0
        Dim NumeroDecimali As Integer = 0

        Dim CausaleCorrente As FunzioniAnagrafiche.CausaleVendita = Nothing
        ' Same causale cache as in GestioneSpecial. Whichever handler loads a code first fills the
        ' cache for the other.
        If Not HashCausali.ContainsKey((Current("CAUSALE") & "").Trim) Then
            CausaleCorrente = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, (Current("CAUSALE") & "").Trim)
            If (CausaleCorrente.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & (Current("CAUSALE") & "").Trim)
            HashCausali.Add(CausaleCorrente.Codice, CausaleCorrente)
        Else
            CausaleCorrente = HashCausali((Current("CAUSALE") & "").Trim)
        End If

        If (Current(config.Campo) & "").Trim <> "" AndAlso Decimal.Parse((Current(config.Campo) & "").Trim) <> 0 Then
            Decimal.TryParse((Current(config.Campo) & "").Trim, ValoreImporto)
            'guardo se devo rendere negativo il valore
            If CausaleCorrente.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                ' For credit notes, only these five fields are negated; every other amount field
                ' keeps its stored sign.
                If (config.Campo & "").Trim = "TOTALEIMPOSTE" OrElse (config.Campo & "").Trim = "VASCONTOPAG" OrElse (config.Campo & "").Trim = "TOTALEIMPSPLIT" OrElse (config.Campo & "").Trim = "TOTALEVALAZIENDA" OrElse (config.Campo & "").Trim = "TOTALE" Then
                    ValoreImporto = Decimal.Negate(ValoreImporto)
                End If
            End If
            ' Decimals come from the second token of config.Tipo as in GestioneSpecial.
            ' NascondiZeroValore is passed on to the number format builder.
            If config.Tipo.Split(",").Count > 1 AndAlso (config.Tipo.Split(",")(1) & "").Trim() <> "" Then Int32.TryParse((config.Tipo.Split(",")(1) & "").Trim(), NumeroDecimali)
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.Numberformat.Format = PWReport.PWReportXLS.calcolaStringaFormatoValore(NumeroDecimali, , config.NascondiZeroValore)
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = Math.Round(ValoreImporto, NumeroDecimali)
        End If
    End Sub

    ''' <summary>
    ''' Opens the company database, builds the query on vl_fatven_head_enti from the non-blank
    ''' filters, and hands the rows to CompilaReport. ODBC binds "?" placeholders by position, so
    ''' every AddWithValue must be added in the same order as its placeholder is appended to Sql;
    ''' moving one filter block without its parameters breaks the binding.
    ''' </summary>
    Private Sub GeneraXls_Body(ByRef DBSys As Odbc.OdbcConnection, ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef Report As PWReport.PWReportXLS, ByRef ContaRighe As Integer, ByRef HashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), ByVal OrdDettaglio As String, ByVal OrdVerso As String, ByVal FindNumFatt As String, ByVal FindCausale As String, ByVal FindIntestatario As String, ByVal FindClieFatt As String, ByVal FindClieSped As String, ByVal FindDataCreazI As String, ByVal FindDataCreazF As String, ByVal FindDtCreazione As String, ByVal FindUsrCreazione As String, ByVal FindItaEst As String, ByVal FindIndSped As String, ByVal FindDocArch As String, ByVal FindinvioMail As String, ByVal FindStatoPagamento As String, ByVal FindEsitoPagamento As String, ByVal FindStatoFattele As String, ByVal FindStatoCont As String)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RicercaElementi As New PWKernel.FunzioniElementi(Login)
            'decodifico i campi fissi estratti dalla testata fattura
            Dim Sql As String = ""
            Dim ComandoData As New Odbc.OdbcCommand()

            Sql = "SELECT * FROM vl_fatven_head_enti "
            ' Every export is limited to the login's company.
            Sql &= "WHERE DITTA = '" & Login.Azienda & "' "
            'condizione di ricerca numero fattura
            If (FindNumFatt & "").Trim() <> "" Then
                Sql &= " AND NUMEROFATTURA LIKE ?"
                ComandoData.Parameters.AddWithValue("?", "%" & Utility.ValidateString((FindNumFatt & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC) & "%")
            End If
            'condizione di ricerca causale vendita
            If (FindCausale & "").Trim <> "" Then
                Dim SegnapostiCausali As New List(Of String)
                ' Each comma-separated causale gets its own placeholder, so "A,B" produces
                ' "CAUSALE IN (?,?)" with two parameters in that order.
                For Each CausaleRicerca As String In Utility.ValidateString((FindCausale & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC).Split(","c)
                    SegnapostiCausali.Add("?")
                    ComandoData.Parameters.AddWithValue("?", CausaleRicerca)
                Next
                Sql &= " AND CAUSALE IN (" & String.Join(",", SegnapostiCausali) & ")"
            End If
            'condizione di ricerca intestatario
            If (FindIntestatario & "").Trim <> "" Then
                Sql &= " AND INTESTATARIO=?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindIntestatario & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If
            'condizione cliente fatturazione
            If (FindClieFatt & "").Trim() <> "" Then
                Sql &= " AND CLIENTEFATTURAZIONE=?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindClieFatt & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If
            'condizione cliente destinatario
            If (FindClieSped & "").Trim() <> "" Then
                Sql &= " AND RIFCLIESPED=?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindClieSped & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If
            ' Both date bounds are inclusive and are bound as Long numbers, so the dates are
            ' compared as numbers.
            If Utility.IsDate((FindDataCreazI & "").Trim()) Then
                Sql &= " AND DATAFATTURA >= ?"
                ComandoData.Parameters.AddWithValue("?", Long.Parse((FindDataCreazI & "").Trim()))
            End If
            If Utility.IsDate((FindDataCreazF & "").Trim()) Then
                Sql &= " AND DATAFATTURA <= ?"
                ComandoData.Parameters.AddWithValue("?", Long.Parse((FindDataCreazF & "").Trim()))
            End If
            'condizione indirizzo spedizione
            If (FindIndSped & "").Trim() <> "" Then
                ' The same pattern is bound three times because the address, postal code and
                ' locality subqueries each have their own placeholder.
                Dim FiltroIndSped As String = "%" & Utility.ValidateString((FindIndSped & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC) & "%"
                Sql &= " AND (INDIRIZZOCLIESPED IN (SELECT CODICE FROM an_enti_indi WHERE INDIRIZZO LIKE ?) OR"
                Sql &= " INDIRIZZOCLIESPED IN (SELECT CODICE FROM an_enti_indi WHERE CAP LIKE ?) OR "
                Sql &= " INDIRIZZOCLIESPED IN (SELECT CODICE FROM an_enti_indi WHERE LOCALITA LIKE ?)) "
                ComandoData.Parameters.AddWithValue("?", FiltroIndSped)
                ComandoData.Parameters.AddWithValue("?", FiltroIndSped)
                ComandoData.Parameters.AddWithValue("?", FiltroIndSped)
            End If

            If (FindDocArch & "").Trim() <> "" Then
                Sql &= " AND STAMPATO = ?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindDocArch & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If

            If (FindinvioMail & "").Trim() <> "" Then
                Sql &= " AND INVIATO = ?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindinvioMail & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If

            If (FindStatoPagamento & "").Trim() <> "" Then
                Sql &= " AND AVANZAMENTOPAGAMENTO = ?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindStatoPagamento & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If
            If (FindEsitoPagamento & "").Trim() <> "" Then
                Sql &= " AND ESITOPAGAMENTO = ?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindEsitoPagamento & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If
            If (FindStatoFattele & "").Trim() <> "" Then
                ' The value is parsed as a Long and written as a number into the SQL; a
                ' non-numeric value throws and ends the export.
                Sql &= " AND STATOFATTELETTRONICA = " & Long.Parse((FindStatoFattele & "").Trim()).ToString()
            End If
            If (FindStatoCont & "").Trim() <> "" Then
                Dim Funzionicontabilita As New PWKernel.FunzioniContabilita(Login)
                ' When an accounting state is given, only causali returned as transferable for
                ' sales are kept, together with the SENTCONTABILITA condition.
                Dim CausaliTrasf As String = Funzionicontabilita.RecuperaCausaliTrasferibili(DBData, FunzioniAnagrafiche.TipoCausale.Vendita)
                If (FindStatoCont & "").Trim() <> "" Then
                    Sql &= " AND SENTCONTABILITA = " & Long.Parse((FindStatoCont & "").Trim()).ToString()
                End If
                If (FindStatoCont & "").Trim() <> "" Then
                    Sql &= " AND CAUSALE IN ('" & CausaliTrasf.Replace(",", "','") & "')"
                End If
            End If

            'condizione Italia estero
            If (FindItaEst & "").Trim() <> "" Then
                ' 1 selects the company's own country, 2 any other country, 3 EU countries except
                ' the company's own, and 4 non-EU countries except it. Any other value adds no
                ' condition.
                Select Case (FindItaEst & "").Trim()
                    Case "1"
                        Sql &= " AND NAZIONE=" & Login.NazioneAzienda
                    Case "2"
                        Sql &= " AND NAZIONE<>" & Login.NazioneAzienda
                    Case "3"
                        Sql &= " AND NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE UE=1 AND CODICE<>'" & Login.NazioneAzienda & "') "
                    Case "4"
                        Sql &= " AND NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE UE=0 AND CODICE<>'" & Login.NazioneAzienda & "') "
                End Select
            End If

            ' The permission list comes from the first key of hashFunzioni; if GeneraXls added no
            ' key, indexing (0) throws.
            Dim ListaFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(hashFunzioni.Keys().Cast(Of Object)()(0) & "")
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim()) Then
                If Login.ElementoCollegato <> "" Then
                    ' Each authorized element becomes its own placeholder, in the same way as the
                    ' causali above.
                    Dim ListaAuth As String = RicercaElementi.RecuperaElementiAutorizzati(DBData, Login.ElementoCollegato)
                    Dim SegnapostiAuth As New List(Of String)
                    For Each ElementoAuth As String In ListaAuth.Split(","c)
                        SegnapostiAuth.Add("?")
                        ComandoData.Parameters.AddWithValue("?", ElementoAuth)
                    Next
                    Sql &= " AND INTESTATARIO IN (" & String.Join(",", SegnapostiAuth) & ")"
                Else
                    'visualizzazione riservata senza elemento collegato: non esporto nulla
                    Sql &= " AND INTESTATARIO =''"
                End If
            End If

            ' Compares only the date part of DATACREAZIONE. An input in yyyyMMdd form is rewritten
            ' as a yyyy/MM/dd literal.
            If Utility.IsDate((FindDtCreazione & "").Trim()) Then
                Sql &= " AND " & Utility.SQL_DateTimeToDate("DATACREAZIONE") & " = '" & Date.ParseExact((FindDtCreazione & "").Trim(), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("yyyy/MM/dd") & "'"
            End If

            If (FindUsrCreazione & "").Trim() <> "" Then
                Sql &= " AND USERCREAZIONE=?"
                ComandoData.Parameters.AddWithValue("?", Utility.ValidateString((FindUsrCreazione & "").Trim(), TelnoVan.TelnoVan.MatchType.GENERIC))
            End If

            'se c'è il parametro GRUPMAGAABILITATI_CICLOATTIVO imposto il filtro
            If ListaFunzioniImpostazioniPegaso.ContainsKey("GRUPMAGAABILITATI_CICLOATTIVO") AndAlso (ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim() <> "" Then
                Dim SegnapostiGruppi As New List(Of String)
                For Each GruppoMagazzino As String In (ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim().Split(","c)
                    SegnapostiGruppi.Add("?")
                    ComandoData.Parameters.AddWithValue("?", Utility.ValidateString(GruppoMagazzino, TelnoVan.TelnoVan.MatchType.GENERIC))
                Next
                Sql &= " AND CHIAVE IN (SELECT CHIAVEFATTURA FROM dt_fatven_rows WHERE MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICEGRUPPO IN (" & String.Join(",", SegnapostiGruppi) & ")))"
            End If

            ' Ordine
            If (OrdDettaglio & "").Trim() <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(OrdDettaglio, "^[A-Za-z0-9_., ]+$") Then
                Sql &= " ORDER BY " & OrdDettaglio
                If (OrdVerso & "") = "decrescente" Then
                    Sql &= " DESC "
                End If
            Else
                Sql &= " ORDER BY DATAFATTURA DESC"
            End If
            'Fetch the data
            ComandoData.CommandText = Sql
            ComandoData.Connection = DBData
            Dim AdapterData As New Odbc.OdbcDataAdapter(ComandoData)
            Dim DatasetData As New DataTable()

            ' All matching rows are loaded into memory before the sheet is filled.
            AdapterData.Fill(DatasetData)
            ' CompilaReport reads the rows through this enumerator and calls the handlers set in
            ' GeneraXls for each cell.
            Report.RigheDati = DatasetData.Rows.GetEnumerator()
            'compilo il report
            Report.CompilaReport(DBSys, DBData, WorkSheet, ContaRighe)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error is rethrown after logging, so GeneraXls stops, logs it again and returns
            ' "".
            Throw
        Finally
            ' Closes the company connection on every path, including after the rethrow.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

End Class
