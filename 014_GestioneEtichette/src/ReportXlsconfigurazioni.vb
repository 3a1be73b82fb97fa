' Builds an Excel workbook that lists label-print configuration rows from the pw_config_xstampa
' table. It returns the path of the saved file, or an empty string after logging any failure.
' GeneraStampa opens the system database, loads the report's column configuration and any
' permission sets that configuration names, and creates a temporary .xlsx. It then hands the sheet
' to a PWReportXLS renderer, which writes the header. GeneraExcel_Body opens the company database,
' builds a filtered, parameterised query and passes the resulting rows to the same renderer, while
' GestioneSpecial is registered on the renderer as a callback that turns coded column values into
' translated text or looked-up descriptions.
Imports System.IO
Imports PWKernel
Imports PWReport
Imports System.Data.Odbc
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Drawing.Color
Imports TelnoVan

''' <summary>
''' Each instance keeps the login, language and parameter dictionaries given to the constructor;
''' hashFunzioni is rebuilt on every GeneraStampa call.
''' </summary>
Public Class ReportXlsconfigurazioni

#Region "DICHIARAZIONI VARIABILI"

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login, used here for temp paths, code lookups, permission sets,
    ''' SQL validation and error logging.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Maps translation keys to display text; GestioneSpecial falls back to the key itself when a
    ''' key is missing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by the first comma-separated part of a configuration's Autorizzazioni, each value
    ''' being the dictionary returned by GetFunctions; the table is passed to the renderer.
    ''' </summary>
    Private hashFunzioni As Hashtable
    Private ReportXLS As Report
    ''' <summary>
    ''' Decimal places per kind of value, each starting at 2.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer
#End Region

#Region "PROCEDURE"

    ''' <summary>
    ''' Stores the inputs and sets each decimal count to 2 unless ListaParametri holds a non-blank
    ''' value under its key; e.g. "3" gives 3, while "" or a missing key keeps 2, and a non-numeric
    ''' value makes Integer.Parse throw so construction fails.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String))
        'LOGIN PER ACCEDERE AI DATABASE
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ReportXLS = New Report(Login)
        'LANGUAGE
        Language = LanguageValue
        'LISTA FUNZIONI PER GESTIRE LE AUTORIZZAZIONI DI LETTURA O SCRITTURA
        ListaFunzioni = ListaFunzioniValue
        ListaParametri = ListaParametriValue
        'DETERMINO I NUMERI DI DECIMALI PER I VARI TIPI DI VALORI
        NumeroDecimaliValori = 2
        ' Appending "" turns a Nothing value into an empty string, so a key present with no value
        ' keeps the default instead of reaching Integer.Parse.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        NumeroDecimaliQuantita = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        NumeroDecimaliSconti = 2
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
        ' NumeroDecimaliTotali has no parameter override and stays at 2.
        NumeroDecimaliTotali = 2
    End Sub

    ''' <summary>
    ''' The Cerca arguments become WHERE conditions (blank means no condition) and
    ''' OrdDettaglio/OrdVerso set the sort; all are passed unchanged to GeneraExcel_Body. Any
    ''' exception, including an empty configuration or a failure rethrown by the body, is logged
    ''' with the user name and turned into a return value of "".
    ''' </summary>
    Public Function GeneraStampa(ByVal CercaStato As String, ByVal CercaTipologia As String, ByVal CercaCausale As String, ByVal CercaProdotto As String, ByVal CercaElemento As String, ByVal CercaModCopie As String, ByVal CercaSovrascrivi As String, ByVal CercaStampante As String, ByVal OrdDettaglio As String, ByVal OrdVerso As String) As String
        Dim DBSys As New OdbcConnection
        Try
            'APERTURA DATABASE
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            'RECUPERO AUTORIZZAZIONI PER LE FUNZIONALITA' COLLEGATE
            hashFunzioni = New Hashtable
            'RECUPERO CONFIGURAZIONI PER QUELLO SPECIFICO REPORT
            Dim Trans As OdbcTransaction = Nothing
            ' The column configuration for the "configetichette" report is read on the system
            ' connection with no transaction; the same dictionary later drives the renderer.
            Dim ListaConfig As Dictionary(Of Integer, Report.confReportXls) = ReportXLS.recuperaConfReport(DBSys, Trans, "configetichette")
            ' Without configuration there is nothing to render, so an exception carrying a message
            ' code is thrown and ends in the Catch, which returns "".
            If ListaConfig.Count = 0 Then
                Throw New Exception("er_recuperaConfReport_configetichette")
            Else
                ' Permissions are fetched only when Autorizzazioni splits into at least two comma
                ' parts, and only once per first part: "X,Y" and "X,Z" share key "X" and cause one
                ' GetFunctions call, while a lone "X" is skipped.
                For Each Config As Report.confReportXls In ListaConfig.Values
                    'RECUPERO AUTORIZZAZIONI SE NECESSARIE
                    If (Config.Autorizzazioni & "").Trim <> "" AndAlso (Config.Autorizzazioni & "").Trim.Split(",").Count > 1 Then
                        If Not hashFunzioni.ContainsKey((Config.Autorizzazioni & "").Trim.Split(",")(0)) Then
                            Dim hashUtility As Dictionary(Of String, String) = Utility.GetFunctions((Config.Autorizzazioni & "").Trim.Split(",")(0), "", True, False)
                            hashFunzioni.Add((Config.Autorizzazioni & "").Trim.Split(",")(0), hashUtility)
                        End If
                    End If
                Next
            End If

            'RECUPERO NOME FILE DAL CODICE LANGUAGE
            Dim filtri As New Collections.Specialized.StringCollection
            ' Restricts the file-name lookup to the user's language, so the report name follows
            ' Login.Lingua.
            filtri.Add("LINGUA = '" & Login.Lingua & "'")
            ' The file name is the VALORE stored for code "configetichette" in vl_report_xls_desc
            ' for that language; ".xlsx" is appended next.
            Dim xlsFileName As String = Utility.GetCodeValue(DBSys, "vl_report_xls_desc", "configetichette", "CODICE", "VALORE", False, filtri, "", -1)
            xlsFileName = xlsFileName & ".xlsx"
            ' The workbook goes into the server temporary folder for "GENERIC", and this full path
            ' is what GeneraStampa returns.
            Dim xlsPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TmpServer, "GENERIC", "", "", 0, "") & xlsFileName
            ' EPPlus opens an existing file instead of starting a blank workbook, so without the
            ' delete an earlier report would be loaded and adding a worksheet with the same name
            ' would fail.
            If IO.File.Exists(xlsPath) Then IO.File.Delete(xlsPath)
            Dim newFile As New FileInfo(xlsPath)
            'CREO IL FILE XLSX E COMPILO REPORT
            Using MyPackage As New ExcelPackage(newFile)
                Dim DatiGenerali As ExcelWorksheet
                ' The worksheet is named after the file, extension included.
                DatiGenerali = MyPackage.Workbook.Worksheets.Add(xlsFileName)
                'INIZIALIZZAZIONE CLASSE GENERICA (UTILITY) PER IL RENDERING DEL REPORT XLS
                Dim PWReport As New PWReportXLS(Login, Language, hashFunzioni, ListaParametri, ListaConfig)
                ' Styles are created on the workbook before any rendering; GestioneSpecial assigns
                ' the named style "StyleBlack", which EPPlus looks up among the workbook's named
                ' styles.
                PWReport.CreaStile(MyPackage.Workbook)
                ' Registers GestioneSpecial as the renderer's callback; its parameters give it
                ' both connections, the current row and lookup dictionaries supplied by the
                ' caller.
                PWReport.GestisciSpecial = AddressOf GestioneSpecial
                'RIGA 1: CAPTION
                Dim ContaRighe As Integer = 1
                PWReport.CompilaHeader(DatiGenerali, ContaRighe, Nothing, True)
                'Compilazione body
                GeneraExcel_Body(DBSys, DatiGenerali, PWReport, ContaRighe, CercaStato, CercaTipologia, CercaCausale, CercaProdotto, CercaElemento, CercaModCopie, CercaSovrascrivi, CercaStampante, OrdDettaglio, OrdVerso)
                ' Column widths are fitted only after every row is written, so they reflect the
                ' widest value.
                DatiGenerali.Cells.AutoFitColumns()
                ' Save writes the package to newFile, that is to xlsPath.
                MyPackage.Save()
            End Using
            DBSys.Close()
            Return xlsPath
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must treat "" as failure; the details exist only in the log.
            Return ""
        Finally
            ' Closes the system connection when an exception skipped the Close above.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fills one cell for the fields listed below, reading Current by config.Campo; every field
    ''' first gets the black style, and fields not listed get nothing else. Coded values become
    ''' Language text for a fixed key, or the key itself when untranslated, and a value matching no
    ''' case leaves the cell without a value. ContaRighe and ContaColonne only select the cell and
    ''' are not changed here.
    ''' </summary>
    Private Sub GestioneSpecial(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, config As Report.confReportXls, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ContaColonne As Integer, Current As Object, ByRef HashGetCode As Dictionary(Of String, String), ByRef HashNazioni As Dictionary(Of String, String), ByRef HashUsers As Dictionary(Of String, String), ByRef HashBancaClie As Dictionary(Of String, FunzioniAnagrafiche.Banca))
        'NB: AUTORIZZAZIONE GIA' TROVATA NELLA GENERICA
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
        Select Case config.Campo
            Case "STATO"
                'in base al suo valore vado a ricercare il corrispondente in language
                Dim valoreStato As Object = (Current(config.Campo) & "").Trim
                If valoreStato = "" Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("attivo"), Language.Item("attivo"), "attivo")
                ElseIf valoreStato = "A" Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("annullato"), Language.Item("annullato"), "annullato")
                ElseIf valoreStato = "S" Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("sospeso"), Language.Item("sospeso"), "sospeso")
                End If
            Case "MODCOPIE"
                Dim valoreCopie As Object = Current(config.Campo)
                ' The value, held as Object, is compared with each enumeration member in turn, and
                ' the first match decides the translation key.
                If valoreCopie = FunzioniStampe.enumModalitaCopie.nessuno Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("nessuno"), Language.Item("nessuno"), "nessuno")
                ElseIf valoreCopie = FunzioniStampe.enumModalitaCopie.perpezzo Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("perpezzo"), Language.Item("perpezzo"), "perpezzo")
                ElseIf valoreCopie = FunzioniStampe.enumModalitaCopie.perimballo Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("perimballo"), Language.Item("perimballo"), "perimballo")
                End If
            Case "SOVRASCRIVI"
                Dim valoreSovrascrivi As Object = Current(config.Campo)
                If valoreSovrascrivi = FunzioniStampe.SovrascriviDefault.usadefault Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("usadefault"), Language.Item("usadefault"), "usadefault")
                ElseIf valoreSovrascrivi = FunzioniStampe.SovrascriviDefault.sovrascrivi Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("sovrascrivi"), Language.Item("sovrascrivi"), "sovrascrivi")
                End If
            Case "TIPOLOGIA"
                'carica la tipologia corretta in base al suo valore numerico
                Dim valoreTipologia As Object = Current(config.Campo)
                ' For example, a stored value equal to Tipologia.ddtfornitore shows
                ' Language("ddtfornitore"), or the text "ddtfornitore" when no translation exists.
                If valoreTipologia = FunzioniStampe.Tipologia.generica Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("generica"), Language.Item("generica"), "generica")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.ddtfornitore Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("ddtfornitore"), Language.Item("ddtfornitore"), "ddtfornitore")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.produzioneinterna Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("produzioneinterna"), Language.Item("produzioneinterna"), "produzioneinterna")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.ordineproduzione Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("ordineproduzione"), Language.Item("ordineproduzione"), "ordineproduzione")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.ordineterzista Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("ordineterzista"), Language.Item("ordineterzista"), "ordineterzista")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.ordineacquisto Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("ordineacquisto"), Language.Item("ordineacquisto"), "ordineacquisto")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.docallestimento Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("docallestimento"), Language.Item("docallestimento"), "docallestimento")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.docddtven Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("docddtven"), Language.Item("docddtven"), "docddtven")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.docordter Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("docordter"), Language.Item("docordter"), "docordter")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.docfatven Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("docfatven"), Language.Item("docfatven"), "docfatven")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.etichvettore Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("etichvettore"), Language.Item("etichvettore"), "etichvettore")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.ubicazioni Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("ubicazioni"), Language.Item("ubicazioni"), "ubicazioni")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.etichpklist Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("etichpklist"), Language.Item("etichpklist"), "etichpklist")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.trasportomerci Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("trasportomerci"), Language.Item("trasportomerci"), "trasportomerci")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.cespite Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("cespite"), Language.Item("cespite"), "cespite")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.prelevddtven Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("prelddtven"), Language.Item("prelddtven"), "prelddtven")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.etichettaospite Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("etichettaospite"), Language.Item("etichettaospite"), "etichettaospite")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.etichettareclamo Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("etichettareclamo"), Language.Item("etichettareclamo"), "etichettareclamo")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.tavolaprodotto Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("tavolaprodotto"), Language.Item("tavolaprodotto"), "tavolaprodotto")
                ElseIf valoreTipologia = FunzioniStampe.Tipologia.distintaordineproduzione Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("distintaordineproduzione"), Language.Item("distintaordineproduzione"), "distintaordineproduzione")
                End If

            Case "CAUSALE"
                WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
                ' A causale is shown only when TIPOLOGIA is non-blank and not generica and CAUSALE
                ' is non-blank; otherwise the cell keeps only its style.
                If (Current("TIPOLOGIA") & "").Trim <> "" AndAlso Current("TIPOLOGIA") <> FunzioniStampe.Tipologia.generica Then
                    ' For example, CAUSALE "V01" is written as "V01 - " followed by its
                    ' DESCRIZIONE, searched on the company connection with the column's
                    ' config.Filtri.
                    If (Current(config.Campo) & "").Trim <> "" Then
                        Dim Tabella As String = ""
                        ' The table holding the causali depends on the document type, so it is
                        ' resolved from TIPOLOGIA before the lookup; a new FunzioniStampe is built
                        ' for each such cell.
                        Dim FunctionStampe As New FunzioniStampe(Login)
                        'recupero la tabella di riferimento a seconda della tipologia del documento 
                        Tabella = FunctionStampe.recuperaTabellaCausaleDaTipologia(Current("TIPOLOGIA"))

                        '/RECUPERO IL CODICE DELLA CAUSALE IN DB E POI TRADUCO CON IL CLIENTE DB
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo) & " - " & Utility.GetCodeValue(DBData, Tabella, Current(config.Campo), "CODICE", "DESCRIZIONE", True, config.Filtri, "", -1) & ""
                    End If
                End If

            Case "AUTOSTAMPA"
                Dim valoreAutoStampa As Object = Current(config.Campo)
                ' Same pattern for EnumAutoStampa, reusing the "nessuno" key that MODCOPIE also
                ' uses.
                If valoreAutoStampa = FunzioniStampe.EnumAutoStampa.nessuno Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("nessuno"), Language.Item("nessuno"), "nessuno")
                ElseIf valoreAutoStampa = FunzioniStampe.EnumAutoStampa.stampa Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("stampa"), Language.Item("stampa"), "stampa")
                ElseIf valoreAutoStampa = FunzioniStampe.EnumAutoStampa.invia Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("invia"), Language.Item("invia"), "invia")
                ElseIf valoreAutoStampa = FunzioniStampe.EnumAutoStampa.stampainvia Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("stampainvia"), Language.Item("stampainvia"), "stampainvia")
                ElseIf valoreAutoStampa = FunzioniStampe.EnumAutoStampa.archiviastampa Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = If(Language.ContainsKey("archiviastampa"), Language.Item("archiviastampa"), "archiviastampa")
                End If

            Case "NAZIONE"
                If (Current(config.Campo) & "").Trim <> "" Then
                    WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
                    ' HashNazioni keeps descriptions by trimmed code between calls, so each
                    ' country code queries an_nazioni on the company connection only the first
                    ' time it appears.
                    If HashNazioni.ContainsKey((Current(config.Campo) & "").Trim) Then
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = HashNazioni((Current(config.Campo) & "").Trim) & ""
                    Else
                        ' The looked-up description, with Nothing turned into "", is stored before
                        ' being written, so a code without a description is also remembered and
                        ' not queried again.
                        HashNazioni.Add((Current(config.Campo) & "").Trim, Utility.GetCodeValue(DBData, "an_nazioni", Current(config.Campo) & "", "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = HashNazioni((Current(config.Campo) & "").Trim)
                    End If
                Else
                    ' A blank code gets an explicit empty value.
                    WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
                    WorkSheet.Cells(ContaRighe, ContaColonne).Value = ""

                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs the data query on a second connection to the company database while DBSys stays open.
    ''' Report then writes one row per record, continuing from ContaRighe.
    ''' </summary>
    Private Sub GeneraExcel_Body(ByRef DBSys As OdbcConnection, ByRef WorkSheet As ExcelWorksheet, ByRef Report As PWReportXLS, ByRef ContaRighe As Integer, CercaStato As String, CercaTipologia As String, CercaCausale As String, CercaProdotto As String, CercaElemento As String, CercaModCopie As String, CercaSovrascrivi As String, CercaStampante As String, OrdDettaglio As String, OrdVerso As String)
        Dim DBData As New OdbcConnection
        Try
            Try
                'DATABASE
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                'DETERMINO LA QUERY 
                Dim Parametri As New List(Of OdbcParameter)
                Dim strSQL As String = "SELECT * FROM pw_config_xstampa"
                ' Rows for the current company and rows with no company (NULL or empty DITTA) are
                ' both included.
                strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                ' ODBC binds ? markers by position, so each Parametri.Add must follow the order in
                ' which its condition is appended to strSQL.
                Parametri.Add(New OdbcParameter("DITTA", Login.Azienda & ""))
                ' Status words map to stored codes: "attivo" to blank, "sospeso" to S and
                ' "annullato" to A; any other word adds no condition.
                If CercaStato <> "" Then
                    Select Case CercaStato
                        Case "attivo"
                            strSQL &= " AND STATO=''"
                        Case "sospeso"
                            strSQL &= " AND STATO='S'"
                        Case "annullato"
                            strSQL &= " AND STATO='A'"
                    End Select
                End If
                If (CercaTipologia & "").Trim <> "" Then
                    strSQL &= " AND TIPOLOGIA=?"
                    Parametri.Add(New OdbcParameter("TIPOLOGIA", CercaTipologia))
                End If
                If (CercaCausale & "").Trim <> "" Then
                    ' Wildcards on both sides match any CAUSALE containing the text: "V0" matches
                    ' both "V01" and "AV02".
                    strSQL &= " AND CAUSALE like ?"
                    Parametri.Add(New OdbcParameter("CAUSALE", "%" & CercaCausale & "%"))
                End If
                If (CercaProdotto & "").Trim <> "" Then
                    strSQL &= " AND PRODOTTO=?"
                    Parametri.Add(New OdbcParameter("PRODOTTO", CercaProdotto))
                End If
                If (CercaElemento & "").Trim <> "" Then
                    strSQL &= " AND ELEMENTO=?"
                    Parametri.Add(New OdbcParameter("ELEMENTO", CercaElemento))
                End If
                If (CercaModCopie & "").Trim <> "" Then
                    strSQL &= " AND MODCOPIE=?"
                    Parametri.Add(New OdbcParameter("MODCOPIE", CercaModCopie))
                End If
                If (CercaSovrascrivi & "").Trim <> "" Then
                    strSQL &= " AND SOVRASCRIVI=?"
                    Parametri.Add(New OdbcParameter("SOVRASCRIVI", CercaSovrascrivi))
                End If
                If (CercaStampante & "").Trim <> "" Then
                    strSQL &= " AND STAMPANTE =?"
                    Parametri.Add(New OdbcParameter("STAMPANTE", CercaStampante))
                End If
                If OrdDettaglio <> "" Then
                    ' Column names cannot be bound as parameters, so the sort field is
                    ' concatenated after passing through ValidateString with MatchType.Sql.
                    strSQL &= " ORDER BY " & Utility.ValidateString(OrdDettaglio, TelnoVan.TelnoVan.MatchType.Sql)
                End If
                If OrdVerso <> "" Then
                    ' "crescente" appends ASC and "decrescente" appends DESC; other values add
                    ' nothing.
                    Select Case OrdVerso
                        Case "crescente"
                            strSQL &= " ASC"
                        Case "decrescente"
                            strSQL &= " DESC"
                    End Select
                End If

                'ESECUZIONE DELLA QUERY E VISUALIZZAZIONE DEI RISULTATI
                Dim DaMaster As New OdbcDataAdapter(strSQL, DBData)
                DaMaster.SelectCommand.Parameters.AddRange(Parametri.ToArray)
                Dim DatiMaster As New DataTable
                ' Every matching row is loaded into memory before rendering starts.
                DaMaster.Fill(DatiMaster)
                ' The renderer receives the rows as an enumerator, and both connections go to
                ' CompilaReport, matching the DBSys and DBData parameters of GestioneSpecial.
                Report.RigheDati = DatiMaster.Rows.GetEnumerator
                Report.CompilaReport(DBSys, DBData, WorkSheet, ContaRighe, 0, 0)
                DBData.Close()
            Catch ex As Exception
                ' Errors here are logged and rethrown, so GeneraStampa does not save a workbook
                ' holding only the header when the query or rendering fails.
                Utility.LogRecord(ex, "PWNET")
                Throw
            End Try
        Finally
            ' Closes the company connection if an exception skipped the Close in the inner Try;
            ' the inner Catch has already rethrown, so GeneraStampa's Catch still runs.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

#End Region

End Class
