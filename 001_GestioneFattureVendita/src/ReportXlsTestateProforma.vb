''' <summary>
''' Builds an Excel (.xlsx) export of proforma invoice headers from dt_fatpro_head and returns the
''' saved file path, or an empty string when anything fails. The constructor reads decimal counts
''' from the parameter list. GeneraXls opens the system connection, loads the "testatefattprof"
''' report configuration, fills hashFunzioni with the parameters of each authorizing function,
''' creates the workbook and wires GestioneSpecial and GestioneNote into the report object.
''' GeneraXls_Body then opens the company connection, builds the filtered and ordered query, and
''' lets the report write the rows. hashFunzioni must be filled by GeneraXls before GeneraXls_Body
''' reads its first key, and ColonnaOrdinabile checks a requested sort column against the table's
''' real columns.
''' </summary>
Public Class ReportXlsTestateProforma
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    Dim Language As Dictionary(Of String, String)
    Dim ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by the function name found before the first comma of a configuration entry's
    ''' Autorizzazioni; each value is the parameter set returned by GetFunctions for that name. It
    ''' is rebuilt on every GeneraXls call.
    ''' </summary>
    Dim hashFunzioni As Hashtable
    Dim ReportXLS As PWKernel.Report
    ' NUMERO DECIMALI CONFIGURABILI PER CAMPI E NON PER MACRO TIPI 
    Dim NumeroDecimaliValori As Integer
    Dim NumeroDecimaliQuantita As Integer
    Dim NumeroDecimaliSconti As Integer
    Dim NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Each decimal count defaults to 2 and is replaced only when its key exists with a non-blank
    ''' value. A non-numeric value makes Integer.Parse throw and the Catch only logs it, so later
    ''' counts keep the field default: with NUMERODECIMALIQUANTITA = "x", Quantita stays 2 (set just
    ''' before the parse) while Sconti and Totali stay 0.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String))
        Try
            Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)
            ReportXLS = New PWKernel.Report(Login)
            Language = LanguageValue
            ListaParametri = ListaParametriValue
            ' NUMERO DECIMALI CONFIGURABILI PER CAMPI E NON PER MACRO TIPI 
            NumeroDecimaliValori = 2
            ' Appending "" turns a Nothing value into an empty string, so Trim cannot fail on a
            ' missing value.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim() <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If
            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If
            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If
            ' Unlike the other three counts, the totals count has no parameter override and is
            ' always 2.
            NumeroDecimaliTotali = 2
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the full path of the written file. Every failure, including one rethrown by
    ''' GeneraXls_Body, is logged and turns into an empty string, so callers must test for "".
    ''' </summary>
    Public Function GeneraXls(ByVal OrdDettaglio As String, OrdVerso As String, _
                            ByVal CercaNumeroFattura As String, _
                            ByVal CercaCausale As String, _
                            ByVal CercaIntestatario As String, _
                            ByVal CercaClieFatt As String, _
                            ByVal CercaDataFatturaDa As String, _
                            ByVal CercaDataFatturaA As String) As String
        Dim DBSys As New Odbc.OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            hashFunzioni = New Hashtable 'hashFunzioni["nomeFunzione"] ritorna i parametri della funzione
            Dim config = ReportXLS.recuperaConfReport(DBSys, Nothing, "testatefattprof")
            ' A missing configuration is raised as a message key so it reaches the Catch, which
            ' logs it and returns "".
            If config.Count = 0 Then
                Throw New Exception("er_recuperaConfReport_testatefattprof")
            End If
            'Scorre l'array tb_config_reportxls per recuperare lutorizzazioni
            For Each elem In config.Values
                If Not (elem.Autorizzazioni & "").Trim = "" Then
                    ' Only entries with at least two comma-separated parts register a function;
                    ' for "FATTPROF,VIS" the key is "FATTPROF". The ContainsKey check keeps each
                    ' function to one GetFunctions call and avoids a duplicate-key error from
                    ' Hashtable.Add.
                    If (elem.Autorizzazioni & "").Trim.Split(",").Count > 1 Then
                        If Not hashFunzioni.ContainsKey((elem.Autorizzazioni & "").Trim.Split(",")(0)) Then
                            Dim hashparamFunz = Utility.GetFunctions((elem.Autorizzazioni & "").Trim.Split(",")(0), "", True)
                            hashFunzioni.Add((elem.Autorizzazioni & "").Trim.Split(",")(0), hashparamFunz)
                        End If
                    End If
                End If
            Next
            'PRELEVO LA LINGUA:
            Dim condWhereLang As New System.Collections.Specialized.StringCollection
            condWhereLang.Add("LINGUA = '" & Login.Lingua & "'")
            ' The description for the user's language gives both the file name and the sheet name.
            Dim DescrTabella As String = Utility.GetCodeValue(DBSys, "vl_report_xls_desc", "testatefattprof", "CODICE", "VALORE", False, condWhereLang)
            Dim FileName As String = DescrTabella & ".xlsx"
            Dim FileTmp As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generici) & FileName
            ' Deleting a previous export means the package starts from an empty workbook instead
            ' of loading the old file, where adding a sheet with the same name would fail.
            If IO.File.Exists(FileTmp) Then
                IO.File.Delete(FileTmp)
            End If
            Dim rif_file As New IO.FileInfo(FileTmp)
            Using rif_ExcelDoc As New OfficeOpenXml.ExcelPackage(rif_file)
                Dim WorkSh As OfficeOpenXml.ExcelWorksheet
                WorkSh = rif_ExcelDoc.Workbook.Worksheets.Add(DescrTabella)
                Dim Report As New PWReport.PWReportXLS(Login, Language, hashFunzioni, ListaParametri, config)
                Report.CreaStile(rif_ExcelDoc.Workbook)
                ' Both handlers have the signature the report expects and write into the cell at
                ' ContaRighe and ContaColonne.
                Report.GestisciSpecial = AddressOf GestioneSpecial
                Report.GestisciNote = AddressOf GestioneNote
                ' Row counter shared by the header and the body; starting at 1 puts the header on
                ' the first sheet row.
                Dim ContaRighe As Integer = 1
                Report.CompilaHeader(WorkSh, ContaRighe)
                GeneraXls_Body(DBSys, WorkSh, Report, ContaRighe, OrdDettaglio, OrdVerso, CercaNumeroFattura, CercaCausale, CercaIntestatario, CercaClieFatt, CercaDataFatturaDa, CercaDataFatturaA)
                ' Auto-fitting runs after all rows are written, so column widths cover the data as
                ' well as the header.
                WorkSh.Cells.AutoFitColumns()
                rif_ExcelDoc.Save()
            End Using
            DBSys.Close()
            Return FileTmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Also closes the connection when an exception skipped the Close inside the Try.
            If DBSys.State = ConnectionState.Open Then
                DBSys.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Handles only the ESENZIONEIVA field; any other field name leaves the cell untouched. A blank
    ''' or "0" value means no exemption, a looked-up code of -1 is an error, a code above 0 writes
    ''' the generated exemption text, and a code of 0 leaves the cell empty. A non-numeric value
    ''' makes Integer.Parse throw.
    ''' </summary>
    Private Sub GestioneSpecial(ByRef DBSys As Odbc.OdbcConnection, _
                                ByRef DBData As Odbc.OdbcConnection, _
                                ByVal config As PWKernel.Report.confReportXls, _
                                ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, _
                                ByRef ContaRighe As Integer, _
                                ByRef ContaColonne As Integer, _
                                ByVal Current As Object, _
                                ByRef HashGetCode As Dictionary(Of String, String), _
                                ByRef HashNazioni As Dictionary(Of String, String), _
                                ByRef HashUsers As Dictionary(Of String, String), _
                                ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca))
        Dim funzElem As New PWKernel.FunzioniElementi(Login)
        Select Case config.Campo.ToUpper.Trim
            Case "ESENZIONEIVA"
                If (Current.Item(config.Campo) & "").Trim <> "" AndAlso _
                    (Current.Item(config.Campo) & "").Trim <> "0" Then
                    Dim dichEsen As PWKernel.FunzioniElementi.DichiarazioneEsenzione = funzElem.PrelevaDichiarazioneEsenzione(DBData, Integer.Parse(Current.Item(config.Campo)))
                    If dichEsen.Codice = -1 Then
                        Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & Current.Item(config.Campo))
                    ElseIf dichEsen.Codice > 0 Then
                        Dim DescrEsen As String
                        DescrEsen = PWReport.PWReportXLS.GeneraTestoEsenzioneIVA(Language, dichEsen)
                        WorkSheet.Cells(ContaRighe, ContaColonne).Value = DescrEsen
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Writes the header notes of the current invoice, identified by its CHIAVE column, as one
    ''' comma-joined string. The style is set before the lookup, so the cell gets StyleBlack even
    ''' when there are no notes.
    ''' </summary>
    Private Sub GestioneNote(ByRef DBSys As Odbc.OdbcConnection, _
                             ByRef DBData As Odbc.OdbcConnection, _
                             ByVal config As PWKernel.Report.confReportXls, _
                             ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, _
                             ByRef ContaRighe As Integer, _
                             ByRef ContaColonne As Integer, _
                             ByVal Current As Object, _
                             ByRef HashGetCode As Dictionary(Of String, String), _
                             ByRef HashNazioni As Dictionary(Of String, String), _
                             ByRef HashUsers As Dictionary(Of String, String), _
                             ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca))
        Dim funzComm As New PWKernel.FunzioniFattureProforma(Login)
        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
        Dim Note As ArrayList = funzComm.RecuperaNoteTestataFatturaProforma(DBData, Current("CHIAVE"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloNota)
        ' Nothing signals a lookup failure; an empty list is valid and writes an empty string.
        If Note Is Nothing Then
            Throw New Exception("er_RecuperaNoteTestataFatturaProforma_" & Current("CHIAVE"))
        Else
            Dim DescrTipoFatt As String = ""
            For Each nota As PWKernel.FunzioniCommenti.Nota In Note
                DescrTipoFatt &= (nota.Nota & "").Trim & ","
            Next
            ' TrimEnd removes every trailing comma, so notes "A" and "" build "A,," and end as
            ' "A".
            If (DescrTipoFatt & "").Trim.EndsWith(",") Then
                DescrTipoFatt = (DescrTipoFatt & "").Trim.TrimEnd(",").Trim
            End If
            WorkSheet.Cells(ContaRighe, ContaColonne).Value = (DescrTipoFatt & "").Trim
        End If
    End Sub
    ''' <summary>
    ''' Runs on the company connection, while DBSys stays the system connection. Every exception is
    ''' logged and rethrown, so GeneraXls logs it again and returns "".
    ''' </summary>
    Private Sub GeneraXls_Body(ByRef DBSys As Odbc.OdbcConnection, ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef Report As PWReport.PWReportXLS, ByRef ContaRighe As Integer, _
                              ByVal OrdDettaglio As String, OrdVerso As String, _
                              ByVal CercaNumeroFattura As String, _
                               ByVal CercaCausale As String, _
                                ByVal CercaIntestatario As String, _
                                ByVal CercaClieFatt As String, _
                                 ByVal CercaDataFatturaDa As String, _
                                 ByVal CercaDataFatturaA As String)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim funzelem As New PWKernel.FunzioniElementi(Login)
            Dim ParametriSql As New List(Of String)
            Dim Sql As String = ""
            Sql = "SELECT * FROM dt_fatpro_head "
            ' The company filter is always applied; every search below only narrows it further.
            Sql &= "WHERE DITTA = '" & Login.Azienda & "' "
            'NumeroFattura
            If (CercaNumeroFattura & "").Trim <> "" Then
                ' Each ? is filled later from ParametriSql, and ODBC binds placeholders by
                ' position, so values must be added in the same order as their clauses.
                Sql &= " AND NUMEROFATTURA LIKE ?"
                ' Invoice number and reason match anywhere in the column through the surrounding
                ' %; customer and holder below match exactly.
                ParametriSql.Add("%" & Utility.ValidateString((CercaNumeroFattura & "").Trim, TelnoVan.TelnoVan.MatchType.Ci_Contiene_String) & "%")
            End If
            'Causale
            If (CercaCausale & "").Trim <> "" Then
                Sql &= " AND CAUSALE LIKE ?"
                ParametriSql.Add("%" & Utility.ValidateString((CercaCausale & "").Trim, TelnoVan.TelnoVan.MatchType.Ci_Contiene_String) & "%")
            End If
            'Cliente Fatturazione
            If (CercaClieFatt & "").Trim <> "" Then
                Sql &= " AND CLIENTEFATTURAZIONE=?"
                ParametriSql.Add(Utility.ValidateString((CercaClieFatt & "").Trim, TelnoVan.TelnoVan.MatchType.Ci_Contiene_String))
            End If
            'Intestatario
            If (CercaIntestatario & "").Trim <> "" Then
                Sql &= " AND INTESTATARIO=?"
                ParametriSql.Add(Utility.ValidateString((CercaIntestatario & "").Trim, TelnoVan.TelnoVan.MatchType.Ci_Contiene_String))
            End If
            'Data Fattura
            If Utility.IsDate((CercaDataFatturaDa & "").Trim) Then
                Sql &= " AND DATAFATTURA >= " & Utility.ValidateString((CercaDataFatturaDa & "").Trim, TelnoVan.TelnoVan.MatchType.Ci_Contiene_String)
            End If
            If Utility.IsDate((CercaDataFatturaA & "").Trim) Then
                Sql &= " AND DATAFATTURA <= " & Utility.ValidateString((CercaDataFatturaA & "").Trim, TelnoVan.TelnoVan.MatchType.Ci_Contiene_String)
            End If
            ' Uses the parameters of the first function key in hashFunzioni, which GeneraXls fills
            ' from the report configuration.
            Dim hashparamFunz = Utility.GetFunctions(hashFunzioni.Keys(0) & "", "", True)
            'solo autorizzati
            If hashparamFunz.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((hashparamFunz("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                If Login.ElementoCollegato <> "" Then
                    Dim AutorizzatiA As String = funzelem.RecuperaElementiAutorizzati(DBData, Login.ElementoCollegato)
                    Sql &= " AND ELEMENTO IN ('" & AutorizzatiA.Replace(",", "','") & "') "
                Else
                    Sql &= " AND ELEMENTO =''"

                End If
            End If
            'ordinamento 
            Dim ColonnaOrdinamento As String = Utility.ValidateString((OrdDettaglio & "").Trim, TelnoVan.TelnoVan.MatchType.Ci_Contiene_String) & ""
            ' A sort column is used only when it exists in dt_fatpro_head; otherwise the newest
            ' invoices come first. Only the exact value "decrescente" adds DESC, so any other
            ' direction sorts ascending.
            If ColonnaOrdinamento.Trim <> "" AndAlso ColonnaOrdinabile(DBData, ColonnaOrdinamento.Trim) Then
                Sql &= " ORDER BY " & ColonnaOrdinamento.Trim
                If OrdVerso & "" = "decrescente" Then
                    Sql &= " DESC "
                End If
            Else
                Sql &= " ORDER BY DATAFATTURA DESC"
            End If
            Dim sda As New Odbc.OdbcDataAdapter(Sql, DBData)
            For Each ValoreParametro As String In ParametriSql
                sda.SelectCommand.Parameters.AddWithValue("?", ValoreParametro)
            Next
            Dim myTable As New DataTable
            sda.Fill(myTable)
            ' The report reads the filled rows through this enumerator, so the query must run
            ' before CompilaReport.
            Report.RigheDati = myTable.Rows.GetEnumerator()
            Report.CompilaReport(DBSys, DBData, WorkSheet, ContaRighe)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        Finally
            If DBData.State = ConnectionState.Open Then
                DBData.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the name matches a column of dt_fatpro_head. The WHERE 1=0 query
    ''' returns no rows, so FillSchema loads only the column metadata.
    ''' </summary>
    Private Function ColonnaOrdinabile(ByRef DBData As Odbc.OdbcConnection, ByVal Colonna As String) As Boolean
        Dim tabColonne As New DataTable
        Using sdaSchema As New Odbc.OdbcDataAdapter("SELECT * FROM dt_fatpro_head WHERE 1=0", DBData)
            sdaSchema.FillSchema(tabColonne, SchemaType.Source)
        End Using
        Return tabColonne.Columns.Contains(Colonna)
    End Function
End Class
