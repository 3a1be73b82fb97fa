' Builds an Excel workbook of sales invoice rows and returns the path of the saved file. GeneraXls
' opens the system database and loads the column configuration for "righefattven". It caches
' function lists per authorization code, creates the sheet and header, and then hands off to
' GeneraXls_Body. That method opens the company database, builds a filtered query on vl_fatven and
' lets the report object write one sheet row per record. For custom columns the report object
' calls back into GestioneValore, GestioneSpecial and GestioneNote. hashFunzioni must be filled
' before GeneraXls_Body reads its first key, and the causal cache is shared by every
' GestioneValore call of one run.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Web
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports PWKernel
Imports TelnoVan.Extensions

Public Class ReportXlsRigheFattura

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private Language As System.Collections.Generic.Dictionary(Of String, String)
    Private ListaParametri As System.Collections.Generic.Dictionary(Of String, String)
    Private ListaFunzioniImpostazioniPegaso As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Maps the first code of a config entry's Autorizzazioni list to the function dictionary that
    ''' GetFunctions returns for it. It is rebuilt at each GeneraXls call and read by GeneraXls_Body
    ''' to decide whether rows are limited to authorized elements.
    ''' </summary>
    Private hashFunzioni As Hashtable
    Private ReportXLS As PWKernel.Report

    'Numeri di decimali per la formattazione delle colonne numeriche
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Unlike the other three counts, this one has no parameter override and is always set to 2 by
    ''' the constructor.
    ''' </summary>
    Private NumeroDecimaliTotali As Integer


    ''' <summary>
    ''' Stores the login context, builds the helper objects bound to it and reads the decimal counts
    ''' from the parameter dictionary. Each count starts at 2 and is replaced only when its key
    ''' exists and its value is not blank after trimming.
    ''' </summary>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, LanguageValue As System.Collections.Generic.Dictionary(Of String, String), ListaParametriValue As System.Collections.Generic.Dictionary(Of String, String), ListaFunzioniValue As System.Collections.Generic.Dictionary(Of String, String), ListaFunzioniImpostazioniPegasoValue As System.Collections.Generic.Dictionary(Of String, String))

        Try
            Me.Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)
            ReportXLS = New PWKernel.Report(Login)
            Me.Language = LanguageValue
            Me.ListaParametri = ListaParametriValue
            Me.ListaFunzioniImpostazioniPegaso = ListaFunzioniImpostazioniPegasoValue

            Me.NumeroDecimaliValori = 2
            ' If(..., "") turns a Nothing value into an empty string so Trim cannot fail. For
            ' example "3" gives 3, while "  " keeps 2. Integer.Parse throws on text such as "2,5".
            ' The Catch then logs the error, the remaining assignments are skipped, and the counts
            ' not yet set stay at 0.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso If(ListaParametri("NUMERODECIMALIVALORI"), "").Trim <> "" Then
                Me.NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If

            Me.NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso If(ListaParametri("NUMERODECIMALIQUANTITA"), "").Trim <> "" Then
                Me.NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If

            Me.NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso If(ListaParametri("NUMERODECIMALISCONTI"), "").Trim <> "" Then
                Me.NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If

            Me.NumeroDecimaliTotali = 2

        Catch ex As Exception
            ' The error is only logged, so the constructor still completes and the caller gets a
            ' usable instance.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the full path of the saved .xlsx on success. If any step throws, it logs the error
    ''' and returns an empty string instead. The filter arguments are passed unchanged to
    ''' GeneraXls_Body.
    ''' </summary>
    Public Function GeneraXls(ByVal OrdDettaglio As String, ByVal OrdVerso As String, ByVal CercaNumeroFattura As String, ByVal CercaCausale As String, ByVal CercaClieFatt As String, ByVal CercaClieSped As String, ByVal CercaProdotto As String, ByVal CercaDataFatturaDa As String, ByVal CercaDataFatturaA As String, ByVal SoloPrefatture As Boolean, ByVal FindDtCreazione As String, ByVal FindMagazzino As String, ByVal FindConsorzio As String, ByVal FindAssociazione As String, ByVal FindModPag As String, ByVal FindAgente As String, ByVal FindCapozona As String, ByVal FindClieInt As String, ByVal FindItaEst As String, ByVal FindCodIva As String, ByVal FindFornitoreSuggerito As String) As String
        Dim DBReport As New OdbcConnection
        Try

            DBReport.ConnectionString = Login.DBString
            ' This connection serves the configuration and report name lookups and is handed to
            ' the callbacks as DBSys. Invoice data is read through a separate company connection
            ' opened in GeneraXls_Body.
            DBReport.Open()

            hashFunzioni = New Hashtable()
            Dim dictionaryConfig As System.Collections.Generic.Dictionary(Of Integer, PWKernel.Report.confReportXls) = ReportXLS.recuperaConfReport(DBReport, Nothing, "righefattven")
            ' An empty configuration stops the export. The message is a key and is caught below,
            ' so the caller just receives "".
            If dictionaryConfig.Count = 0 Then
                Throw New Exception("er_recuperaConfReport_righefattven")
            End If

            For Each value As PWKernel.Report.confReportXls In dictionaryConfig.Values
                ' Only entries whose Autorizzazioni text contains at least one comma are cached,
                ' under the code before the first comma. For example, "X,Y" caches
                ' GetFunctions("X", ...) under "X", and a lone "X" is ignored. ContainsKey keeps
                ' GetFunctions from being called twice for a code shared by several columns.
                If If(value.Autorizzazioni, "").Trim <> "" AndAlso If(value.Autorizzazioni, "").Trim.Split(","c).Count > 1 Then
                    If Not hashFunzioni.ContainsKey(If(value.Autorizzazioni, "").Trim.Split(","c)(0)) Then
                        Dim ListaFunzioni As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetFunctions(If(value.Autorizzazioni, "").Trim.Split(","c)(0), "", True, False)
                        hashFunzioni.Add(If(value.Autorizzazioni, "").Trim.Split(","c)(0), ListaFunzioni)
                    End If
                End If
            Next

            Dim where As New StringCollection()
            where.Add("LINGUA = '" & Login.Lingua & "'")
            ' The report title is looked up in the user's language. It becomes both the sheet name
            ' and the file name.
            Dim NomeReport As String = Utility.GetCodeValue(DBReport, "vl_report_xls_desc", "righefattven", "CODICE", "VALORE", False, where, "", -1)

            Dim NomeFileReport As String = NomeReport & ".xlsx"

            Dim PathNomeFileReport As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & NomeFileReport
            ' Any earlier file with the same name is removed first, because ExcelPackage opens an
            ' existing file rather than starting an empty workbook.
            If IO.File.Exists(PathNomeFileReport) Then
                IO.File.Delete(PathNomeFileReport)
            End If

            Dim newFileEx As New System.IO.FileInfo(PathNomeFileReport)
            ' Lives for this one export only and is shared by every GestioneValore call through
            ' the lambda below. Each causal code is therefore read from the database at most once
            ' per run.
            Dim dictionaryCausali As New System.Collections.Generic.Dictionary(Of String, PWKernel.FunzioniAnagrafiche.CausaleVendita)
            Using pck As New ExcelPackage(newFileEx)

                Dim WorkSheet As ExcelWorksheet = pck.Workbook.Worksheets.Add(NomeReport)
                Dim Report As New PWReport.PWReportXLS(Login, Language, hashFunzioni, ListaParametri, dictionaryConfig)
                Report.CreaStile(pck.Workbook)
                ' Adapts the report's delegate signature, which has no causal dictionary, to
                ' GestioneValore by appending dictionaryCausali as the last argument.
                Report.GestisciValore = Sub(ByRef _DBSys, ByRef _DBData, _config, ByRef _WorkSheet, ByRef _ContaRighe, ByRef _ContaColonne, _Current, ByRef _HashGetCode, ByRef _HashNazioni, ByRef _HashUsers, ByRef _HashBancaClie) GestioneValore(_DBSys, _DBData, _config, _WorkSheet, _ContaRighe, _ContaColonne, _Current, _HashGetCode, _HashNazioni, _HashUsers, _HashBancaClie, dictionaryCausali)
                Report.GestisciSpecial = AddressOf GestioneSpecial
                Report.GestisciNote = AddressOf GestioneNote
                ' Sheet rows are 1-based. The counter is passed by reference to the header and
                ' then to the body, so data rows continue from where the header ends.
                Dim ContaRighe As Integer = 1
                Report.CompilaHeader(WorkSheet, ContaRighe, Nothing, True)

                GeneraXls_Body(DBReport, WorkSheet, Report, ContaRighe, OrdDettaglio, OrdVerso, CercaNumeroFattura, CercaCausale, CercaClieFatt, CercaClieSped, CercaProdotto, CercaDataFatturaDa, CercaDataFatturaA, SoloPrefatture, FindDtCreazione, FindMagazzino, FindConsorzio, FindAssociazione, FindModPag, FindAgente, FindCapozona, FindClieInt, FindItaEst, FindCodIva, FindFornitoreSuggerito)

                ' Column widths are fitted only after every row is written, so they reflect the
                ' actual content.
                WorkSheet.Cells.AutoFitColumns()
                pck.Save()
            End Using

            ' The Finally block closes the connection as well when an exception skips this line.
            ' The State check there avoids closing it twice.
            DBReport.Close()

            Return PathNomeFileReport

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBReport.State <> ConnectionState.Closed Then
                DBReport.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes columns configured as special, each cell first getting the StyleBlack style. "MQ"
    ''' writes the product's MQ conversion factor times the quantity. "ORIPREFEU" turns the stored
    ''' flag into a localized yes or no. Any other field is copied as read.
    ''' </summary>
    Private Sub GestioneSpecial(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal config As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca))
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"

        Select Case config.Campo

            Case "MQ"
                ' vado a recuperare il valore del Fattore di Conversione dalla tabella vl_prod_um che fa riferimento al codice prodotto e all'unità di misura MQ
                Dim ConversioneMq As Decimal = 0
                ' The factor is read per row with a parameterized query on the article code. A
                ' missing row or non-numeric value leaves ConversioneMq at 0, so the cell shows 0.
                ' For example, a factor of 0.25 and a quantity of 8 give 2.
                Dim stringa As String = "SELECT VALORE from vl_prod_um WHERE CODICEPRODOTTO = ? and UM = 'MQ'"

                Dim cmd As New OdbcCommand(stringa, DBData)
                cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Current("CODICEARTICOLO") & "")
                Decimal.TryParse((cmd.ExecuteScalar & "").Trim, ConversioneMq)
                'Moltiplico il valore del Fattore di conversione per la quantità e visualizzo il valore ottenuto
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = ConversioneMq * Current("QUANTITA")


            Case "ORIPREFEU"
                ' The raw field is compared with the three enum values. A value matching none of
                ' them leaves the cell with only its style, and NonGestita writes a single space.
                Select Case Current("ORIPREFEU")

                    Case PWKernel.FunzioniProdotti.OriginePreferenziale.NonGestita
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = " "


                    Case PWKernel.FunzioniProdotti.OriginePreferenziale.No
                        ' Uses the translation when present and falls back to the literal key, so
                        ' the column is never left empty for a missing translation.
                        If Language.ContainsKey("no") Then
                            WorkSheet.Cells(ContaRighe, ContaColonne).Value = Language("no")
                        Else
                            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "no"
                        End If

                    Case PWKernel.FunzioniProdotti.OriginePreferenziale.Si
                        If Language.ContainsKey("si") Then
                            WorkSheet.Cells(ContaRighe, ContaColonne).Value = Language("si")
                        Else
                            WorkSheet.Cells(ContaRighe, ContaColonne).Value = "si"
                        End If
                End Select

            Case Else
                WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo)

        End Select
    End Sub
    ''' <summary>
    ''' Writes the notes of the current invoice row, fetched by its CHIAVE, as one comma-joined
    ''' string. A new FunzioniFattureVendita is created for every cell.
    ''' </summary>
    Private Sub GestioneNote(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal config As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca))
        Dim NoteRigheFatture As New PWKernel.FunzioniFattureVendita(Login)
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
        Dim ListaNote As ArrayList = NoteRigheFatture.RecuperaNoteRigaFattura(DBData, Current("CHIAVE"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Note)
        Dim stringaNote As String

        ' A Nothing list counts as a failed lookup and is raised with the row key in the message,
        ' which ends the whole export.
        If ListaNote Is Nothing Then
            Throw New Exception("er_RecuperaNoteRigaFattura_" & Current("CHIAVE"))
        End If
        stringaNote = ""
        For Each item As Object In ListaNote
            Dim nota As PWKernel.FunzioniCommenti.Nota = item
            ' Each note is trimmed and followed by a comma, then trailing commas are removed. For
            ' example, " a " and "b" give "a,b," and then "a,b". An empty note still adds a comma,
            ' so "" followed by "a" ends as ",a".
            stringaNote = stringaNote & If(nota.Nota, "").Trim & ","
        Next

        If If(stringaNote, "").Trim.EndsWith(",") Then
            stringaNote = If(stringaNote, "").Trim.TrimEnd(","c).Trim
        End If
        WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(stringaNote, "").Trim
    End Sub
    ''' <summary>
    ''' Writes a numeric column for the current row. It reads the field, flips the sign where the
    ''' causal or field requires it, applies the column's number format and rounds to the configured
    ''' decimals. A blank or zero value leaves the cell untouched.
    ''' </summary>
    Private Sub GestioneValore(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal config As PWKernel.Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ContaColonne As Integer, ByVal Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca), ByRef HashCausali As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.CausaleVendita))
        Dim FunzioniAnagraficheCAU As New PWKernel.FunzioniAnagrafiche(Login)
        Dim valoreLetto As Decimal = 0
        Dim DecimaliCampo As Integer = 0

        ' The row's causal is loaded on first use and cached under the code it returns. A causal
        ' whose Codice comes back blank raises an error naming the requested code. This lookup
        ' runs even when the value turns out to be zero.
        If Not HashCausali.ContainsKey((Current("CAUSALE") & "").Trim) Then
            Dim causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagraficheCAU.RecuperaCausaleVendita(DBData, (Current("CAUSALE") & "").Trim)
            If If(causale.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & (Current("CAUSALE") & "").Trim)
            End If
            HashCausali.Add(causale.Codice, causale)
        End If

        'trasformo il campo in numerico e se è <> 0 lo trascrivo nell'excel
        If (Current(config.Campo) & "").Trim <> "" AndAlso Decimal.Parse((Current(config.Campo) & "").Trim) <> 0 Then
            ' Solo in questo caso le react del campo "total" vengono calcolate in un update delle righe effettuato da una funzione di lettura della fattura(ead hoc) che sommano alla colonna totale valori negativi.
            ' Perciò non può essere calcolato in fase di ricerca in SQL e rimane necessario il calcolo dentro il ciclo!!!
            Decimal.TryParse((Current(config.Campo) & "").Trim, valoreLetto)
            ' For a credit-note causal, these price and total fields are negated so credit notes
            ' subtract when the column is summed. For example, TOTALE 150.00 is written as
            ' -150.00. Fields outside the list, such as quantities, keep their sign.
            Dim listaTotaliCausaleSegno As New List(Of String)
            listaTotaliCausaleSegno.AddRange({"PREZZO", "PREZZOVALAZIENDA", "VATOT", "VATOTVA", "TOTALE", "TOTALEIMPOSTE", "TOTALEVALAZIENDA"})
            If HashCausali((Current("CAUSALE") & "").Trim).TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then
                If listaTotaliCausaleSegno.Contains(If(config.Campo, "").Trim) Then
                    valoreLetto = Decimal.Negate(valoreLetto)


                End If
            End If
            ' These two payment-discount fields are negated whatever the causal. They are not in
            ' the credit-note list, so they are flipped only once: 5 becomes -5.
            If If(config.Campo, "").Trim = "VASCONTOPAG" OrElse If(config.Campo, "").Trim = "VASCONTOPAGVA" Then
                valoreLetto = Decimal.Negate(valoreLetto)
            End If


            ' i decimali devono tenersi separati mettendoli dopo la virgola e poi attaccandoli al config.tipo che contiene il numero del campo!!!
            If config.Tipo.Split(","c).Count > 1 AndAlso If(config.Tipo.Split(","c)(1), "").Trim <> "" Then
                Integer.TryParse(If(config.Tipo.Split(","c)(1), "").Trim, DecimaliCampo)
            End If
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right

            WorkSheet.Cells(ContaRighe, ContaColonne).Style.VerticalAlignment = ExcelVerticalAlignment.Center
            WorkSheet.Cells(ContaRighe, ContaColonne).Style.Numberformat.Format = PWReport.PWReportXLS.calcolaStringaFormatoValore(DecimaliCampo, False, config.NascondiZeroValore)
            ' Math.Round on a Decimal uses round-half-to-even by default, so 2.345 with 2 decimals
            ' becomes 2.34. The number format set just above controls only how the value is
            ' displayed.
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = Math.Round(CDec(valoreLetto), DecimaliCampo)
        End If
    End Sub
    ''' <summary>
    ''' Opens the company database and builds the vl_fatven query from the non-blank filters. It
    ''' loads all matching rows into a DataTable and lets the report write them starting at
    ''' ContaRighe. Errors are logged and rethrown, so GeneraXls logs them again and returns "".
    ''' </summary>
    Private Sub GeneraXls_Body(ByRef DBSys As OdbcConnection, ByRef WorkSheet As ExcelWorksheet, ByRef Report As PWReport.PWReportXLS, ByRef ContaRighe As Integer, ByVal OrdDettaglio As String, ByVal OrdVerso As String, ByVal CercaNumeroFattura As String, ByVal CercaCausale As String, ByVal CercaClieFatt As String, ByVal CercaClieSped As String, ByVal CercaProdotto As String, ByVal CercaDataFatturaDa As String, ByVal CercaDataFatturaA As String, ByVal SoloPrefatture As Boolean, ByVal FindDtCreazione As String, ByVal FindMagazzino As String, ByVal FindConsorzio As String, ByVal FindAssociazione As String, ByVal FindModPag As String, ByVal FindAgente As String, ByVal FindCapozona As String, ByVal FindClieInt As String, ByVal FindItaEst As String, ByVal FindCodIva As String, ByVal FindFornitoreSuggerito As String)
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim fAna As New PWKernel.FunzioniAnagrafiche(Login)
            Dim fElem As New PWKernel.FunzioniElementi(Login)
            Dim fLingua As New PWKernel.FunzioniLingue(Login)
            Dim fFattureVendita As New PWKernel.FunzioniFattureVendita(Login)

            Dim Contatto As New PWKernel.FunzioniElementi.AnagraficaContatti
            Dim Indirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo


            Dim mySQL As String = ""

            mySQL = "SELECT * FROM vl_fatven "
            ' Every query is limited to the login's company. Each later filter appends an AND
            ' clause only when its argument is not blank after trimming.
            mySQL &= "WHERE DITTA = '" & Login.Azienda & "' "

            If If(CercaNumeroFattura, "").Trim <> "" Then
                ' The % on both sides gives a partial match, so "12" finds any invoice number
                ' containing 12.
                mySQL &= " AND NUMEROFATTURA LIKE '%" & Utility.ValidateString(If(CercaNumeroFattura, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "%'"
            End If
            If If(CercaCausale, "").Trim <> "" Then
                ' A comma-separated list becomes an IN list: "A,B" gives CAUSALE IN ('A','B'). The
                ' warehouse filter below expands its list the same way.
                mySQL &= " AND CAUSALE IN ('" & Utility.ValidateString(If(CercaCausale, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive).Replace(",", "','") & "')"
            End If
            If If(FindClieInt, "").Trim <> "" Then
                mySQL &= " AND ELEMENTO = '" & Utility.ValidateString(If(FindClieInt, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If

            If If(CercaClieFatt, "").Trim <> "" Then
                mySQL &= " AND CLIENTEFATTURAZIONE ='" & Utility.ValidateString(If(CercaClieFatt, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If

            If If(CercaClieSped, "").Trim <> "" Then
                mySQL &= " AND CLIENTESPEDIZIONE='" & Utility.ValidateString(If(CercaClieSped, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If

            If If(CercaProdotto, "").Trim <> "" Then
                ' The parentheses keep the OR between article code and description inside the AND
                ' chain. Without them, a description match would bypass every other filter.
                mySQL &= " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString(CercaProdotto, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "%'" & " OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString(CercaProdotto, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "%') "
            End If

            If Utility.IsDate(If(CercaDataFatturaDa, "").Trim) Then
                ' Date bounds are added only when IsDate accepts the text. The value is appended
                ' as given, with no quotes added.
                mySQL &= " AND DATAFATTURA >= " & Utility.ValidateString(If(CercaDataFatturaDa, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive)
            End If

            If Utility.IsDate(If(CercaDataFatturaA, "").Trim) Then
                mySQL &= " AND DATAFATTURA <= " & Utility.ValidateString(If(CercaDataFatturaA, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive)
            End If

            ' Reads the function list for the first key in hashFunzioni, in Hashtable enumeration
            ' order, which is not insertion order. If the table is empty, ElementAtOrDefault gives
            ' Nothing and & "" turns it into an empty code.
            Dim ListaFunzioni As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetFunctions(hashFunzioni.Keys.Cast(Of Object)().ElementAtOrDefault(0) & "", "", True, False)
            ' Boolean.Parse accepts only true/false text and throws on anything else. When the
            ' flag is true, rows are limited to the elements authorized for the login's linked
            ' element. Without a linked element, the clause ELEMENTO = '' keeps only rows with an
            ' empty element.
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse(If(ListaFunzioni("VISUALIZZASOLOAUTORIZZATI"), "").Trim) Then

                If Login.ElementoCollegato <> "" Then
                    Dim ListaElCollegati As String = fElem.RecuperaElementiAutorizzati(DBData, Login.ElementoCollegato)
                    mySQL &= " AND ELEMENTO IN ('" & ListaElCollegati.Replace(",", "','") & "') "
                Else
                    mySQL &= " AND ELEMENTO =''"


                End If

            End If

            ' Exactly one of the two clauses is always added, so a single export never mixes
            ' PREFATTURA 1 and 0 rows.
            If SoloPrefatture = True Then
                mySQL &= " AND PREFATTURA = 1 "
            Else
                mySQL &= " AND PREFATTURA = 0 "

            End If


            If Utility.IsDate(If(FindDtCreazione, "").Trim) Then
                mySQL = mySQL & " AND DATACREAZIONERIGA = " & Utility.ValidateString(If(FindDtCreazione, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive)
            End If

            If If(FindMagazzino, "").Trim <> "" Then
                ' An explicit warehouse list takes priority. Otherwise, when a group setting
                ' exists, rows are limited to warehouses of those groups, and warehouses with a
                ' null or blank DITTA count for every company.
                mySQL &= " AND MAGAZZINO IN('" & Utility.ValidateString(If(FindMagazzino, "").Trim(), TelnoVan.TelnoVan.MatchType.CaseInsensitive).Replace(",", "','") & "') "
            ElseIf ListaFunzioniImpostazioniPegaso.ContainsKey("GRUPMAGAABILITATI_CICLOATTIVO") AndAlso If(ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO"), "").Trim <> "" Then
                mySQL &= " AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICEGRUPPO IN ('" & Utility.ValidateString(If(ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO"), "").Trim().Replace(",", "','"), TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'))"
            End If

            If If(FindConsorzio, "").Trim <> "" Then
                mySQL = mySQL & " AND CONSORZIO = '" & Utility.ValidateString(If(FindConsorzio, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If
            If If(FindAssociazione, "").Trim <> "" Then
                mySQL = mySQL & " AND ASSOCIAZIONE = '" & Utility.ValidateString(If(FindAssociazione, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If
            If If(FindModPag, "").Trim <> "" Then
                mySQL = mySQL & " AND MODALITAPAGAMENTO = '" & Utility.ValidateString(If(FindModPag, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If
            If If(FindAgente, "").Trim <> "" Then
                mySQL = mySQL & " AND AGENTE = '" & Utility.ValidateString(If(FindAgente, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If
            If If(FindCapozona, "").Trim <> "" Then
                mySQL = mySQL & " AND  CAPOZONA = '" & Utility.ValidateString(If(FindCapozona, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If

            If If(FindItaEst, "").Trim <> "" Then
                ' The trimmed text is compared with numbers. 1 keeps elements in the company's
                ' nation, 2 keeps the others, 3 keeps other nations flagged UE=1, and 4 keeps
                ' other nations flagged UE=0. Any other number adds no clause.
                Select Case If(FindItaEst, "").Trim
                    Case 1
                        mySQL = mySQL & " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE='" & Login.NazioneAzienda & "')"
                    Case 2
                        mySQL = mySQL & " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE<>'" & Login.NazioneAzienda & "')"
                    Case 3
                        mySQL = mySQL & " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE UE=1 AND CODICE<>'" & Login.NazioneAzienda & "')) "
                    Case 4
                        mySQL = mySQL & " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE UE=0 AND CODICE<>'" & Login.NazioneAzienda & "')) "
                End Select
            End If

            If If(FindCodIva, "").Trim <> "" Then
                mySQL = mySQL & " AND CODICEIVA='" & Utility.ValidateString(If(FindCodIva, "").Trim, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "'"
            End If
            ' filtro per vedere i prodotti che hanno un fornitore suggerito indipendentemente dal subtotale
            If FindFornitoreSuggerito.IsNotEmpty Then
                mySQL &= " AND CODICEARTICOLO IN (SELECT CODICE FROM an_prod WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND FORNITORESUGGERITO = '" & Utility.ValidateString(FindFornitoreSuggerito, TelnoVan.TelnoVan.MatchType.CaseInsensitive) & "')"
            End If

            ' The sort text is used only if it contains nothing but letters, digits, underscore,
            ' dot, comma and whitespace. So "DATAFATTURA, NUMEROFATTURA" passes, while text with
            ' quotes or parentheses falls back to the default order. Only the exact value
            ' "decrescente" adds DESC, and in SQL that applies only to the last listed column.
            If If(OrdDettaglio, "").Trim <> "" AndAlso Regex.IsMatch(OrdDettaglio, "^[A-Za-z0-9_.,\s]+$") Then
                ' Ordino come da richiesta
                mySQL &= " ORDER BY " & OrdDettaglio
                If If(OrdVerso, "") = "decrescente" Then
                    mySQL &= " DESC "
                End If
            Else
                ' Ordinamento di default, per mantenere l'ordinamento di inserimento
                mySQL &= " ORDER BY DATAFATTURA DESC"
            End If

            Dim DaRead As New OdbcDataAdapter(mySQL, DBData)
            Dim Dataset As New DataTable

            ' The whole result set is loaded into memory before any row is written.
            DaRead.Fill(Dataset)

            ' CompilaReport walks this enumerator and writes one sheet row per record, calling
            ' back into the Gestione methods for custom columns.
            Report.RigheDati = Dataset.Rows.GetEnumerator()
            Report.CompilaReport(DBSys, DBData, WorkSheet, ContaRighe, 0, 0)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try


    End Sub



End Class
