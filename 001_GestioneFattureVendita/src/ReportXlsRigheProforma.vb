' Builds an Excel workbook of proforma invoice rows that match the given search filters, saves it
' to a generic path and returns that path, or an empty string on error. The constructor reads
' decimal-count settings. GeneraXls opens the system database, loads the column configuration for
' "righefattprof", collects function lists into hashFunzioni, writes the header and then calls
' GeneraXls_Body. GeneraXls_Body reads hashFunzioni, so it must run after that loop; it queries
' vl_fatpro on the company database and passes the rows to PWReportXLS. GestioneSpecial and
' GestioneNote are handed to PWReportXLS as callbacks that fill individual cells.
Imports PWReport
Imports TelnoVan.TelnoVan

Imports PWKernel
Imports System.Data.Odbc
Imports OfficeOpenXml
Imports System.IO
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Web.HttpContext

Public Class ReportXlsRigheProforma
    Dim Login As StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    Dim Language As Dictionary(Of String, String)
    Dim ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by the first comma-separated item of a column's Autorizzazioni, with the GetFunctions
    ''' result for that code as the value; it is rebuilt on each GeneraXls call.
    ''' </summary>
    Dim hashFunzioni As Hashtable
    Dim ReportXLS As Report

    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer

    Sub New(ByVal LoginValue As StrutturaLogin,
            ByVal LanguageValue As Dictionary(Of String, String),
            ByVal ListaParametriValue As Dictionary(Of String, String),
            ByVal ListaFunzioniValue As Dictionary(Of String, String))
        ' A failure is only logged, so the object is still built and any count not yet assigned
        ' keeps the Integer default 0.
        Try
            Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)
            ReportXLS = New Report(Login)
            Language = LanguageValue
            ListaParametri = ListaParametriValue

            ' Each count defaults to 2 and is replaced only when its key exists with non-blank
            ' text; Integer.Parse throws on non-numeric text such as "2,5".
            NumeroDecimaliValori = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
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
            ' Totals always use 2 decimals, with no parameter lookup.
            NumeroDecimaliTotali = 2

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Sorting and filter arguments are passed unchanged to GeneraXls_Body; the return value is the
    ''' full path of the saved .xlsx file, or "" if any step failed.
    ''' </summary>
    Function GeneraXls(ByVal OrdDettaglio As String,
                                      ByVal OrdVerso As String,
                                      CercaNumeroFattura As String,
                                      CercaCausale As String,
                                      CercaIntestatario As String,
                                      CercaClieFatt As String,
                                      CercaProdotto As String,
                                      CercaDataFatturaDa As String,
                                      CercaDataFatturaA As String) As String
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            hashFunzioni = New Hashtable
            Dim HashConfReport As Dictionary(Of Integer, PWKernel.Report.confReportXls) = ReportXLS.recuperaConfReport(DBSys, Nothing, "righefattprof")
            ' With no configured columns the report would be empty, so this is treated as an error
            ' and the method returns "".
            If HashConfReport.Count = 0 Then Throw New Exception("er_recuperaConfReport_righefattprof")

            'Caricamento delle funzioni
            For Each c As Report.confReportXls In HashConfReport.Values
                ' Only values with at least two items count: "X,Y" adds key "X", while a single
                ' "X" is skipped.
                If (c.Autorizzazioni & "").Trim <> "" AndAlso (c.Autorizzazioni & "").Trim.Split(",").Count > 1 Then
                    If Not hashFunzioni.ContainsKey((c.Autorizzazioni & "").Trim.Split(",")(0)) Then
                        Dim TempListaFunzioni As Dictionary(Of String, String) = Utility.GetFunctions((c.Autorizzazioni & "").Trim.Split(",")(0), "", True, False)
                        hashFunzioni.Add((c.Autorizzazioni & "").Trim.Split(",")(0), TempListaFunzioni)
                    End If
                End If
            Next


            Dim Filter As New StringCollection
            ' Picks the report description in the user's language; it becomes both the file name
            ' and the sheet name.
            Filter.Add("LINGUA = '" & Login.Lingua & "'")
            'Viene recuperata la descrizione dell'attività per comporre la "testata" del report
            Dim desc As String = Utility.GetCodeValue(DBSys, "vl_report_xls_desc", "righefattprof", "CODICE", "VALORE", False, Filter, "", -1)
            'Nome con estensione del file richiesto dall'utente
            Dim fileName As String = desc & ".xlsx"
            'path dove salvare il file temporaneo
            Dim path As String
            path = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "")
            ' The file name is appended with no separator added in between.
            path = path & fileName

            'Cancellazione di file eventualmente presente con lo stesso percorso+nome
            If IO.File.Exists(path) Then
                ' ExcelPackage loads an existing file, so deleting it first ensures the new
                ' workbook starts empty and the sheet name added below does not collide.
                IO.File.Delete(path)
            End If

            Dim newFile As New IO.FileInfo(path)

            Using xlsPackage As New ExcelPackage(newFile)

                Dim wsheet As ExcelWorksheet
                wsheet = xlsPackage.Workbook.Worksheets.Add(desc)

                Dim RepXLS As New PWReportXLS(Login, Language, hashFunzioni, ListaParametri, HashConfReport)
                RepXLS.CreaStile(xlsPackage.Workbook)
                ' PWReportXLS calls these delegates for columns that need custom cell filling.
                RepXLS.GestisciSpecial = AddressOf GestioneSpecial
                RepXLS.GestisciNote = AddressOf GestioneNote
                Dim ContaRighe As Integer
                ' Rows are 1-based in EPPlus; the counter is passed by reference so the header and
                ' body writers can advance it.
                ContaRighe = 1
                RepXLS.CompilaHeader(wsheet, ContaRighe, Nothing, True)

                GeneraXls_Body(DBSys, wsheet, RepXLS, ContaRighe, OrdDettaglio, OrdVerso,
                               CercaNumeroFattura,
                               CercaCausale,
                               CercaIntestatario,
                               CercaClieFatt,
                               CercaProdotto,
                               CercaDataFatturaDa,
                               CercaDataFatturaA)

                ' Runs after all rows are written, so the column widths fit the actual content.
                wsheet.Cells.AutoFitColumns()

                xlsPackage.Save()
            End Using

            DBSys.Close()
            Return path

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Covers the error paths, where the Close call above was never reached.
            If DBSys.State <> Data.ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the raw value of the configured field from the current row, in black style, with no
    ''' formatting applied.
    ''' </summary>
    Private Sub GestioneSpecial(ByRef DBSys As OdbcConnection,
                                ByRef DBData As OdbcConnection,
                                ByVal config As Report.confReportXls,
                                ByRef WorkSheet As ExcelWorksheet,
                                ByRef ContaRighe As Integer,
                                ByRef ContaColonne As Integer,
                                ByVal Current As Object,
                                ByRef HashGetCode As Dictionary(Of String, String),
                                ByRef HashNazioni As Dictionary(Of String, String),
                                ByRef HashUsers As Dictionary(Of String, String),
                                ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca))

        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
        WorkSheet.Cells(ContaRighe, ContaColonne).Value = Current(config.Campo)
    End Sub
    Private Sub GestioneNote(ByRef DBSys As OdbcConnection,
                                ByRef DBData As OdbcConnection,
                                ByVal config As Report.confReportXls,
                                ByRef WorkSheet As ExcelWorksheet,
                                ByRef ContaRighe As Integer,
                                ByRef ContaColonne As Integer,
                                ByVal Current As Object,
                                ByRef HashGetCode As Dictionary(Of String, String),
                                ByRef HashNazioni As Dictionary(Of String, String),
                                ByRef HashUsers As Dictionary(Of String, String),
                                ByRef HashBancaClie As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Banca))
        ' Puts all notes of one row into a single cell, using the row's CHIAVE as the key.
        Dim Fatturaproforma As New PWKernel.FunzioniFattureProforma(Login)

        WorkSheet.Cells(ContaRighe, ContaColonne).StyleName = "StyleBlack"
        ' CInt throws if CHIAVE is null or not numeric, and the report then fails.
        Dim Note As ArrayList = Fatturaproforma.RecuperaNoteRigaFatturaProforma(DBData, CInt(Current("CHIAVE")), FunzioniCommenti.ModalitaRestituzioneNota.DataTable)
        If Note Is Nothing Then
            ' A Nothing result is an error, while an empty list just leaves the cell blank.
            Throw New Exception("er_RecuperaNoteRigaFatturaProforma_" & Current("CHIAVE"))
        Else
            Dim Sink As String = ""
            ' Trimmed note texts are joined with commas, each followed by one: " a", "b " gives
            ' "a,b,".
            For Each TempNota As FunzioniCommenti.Nota In Note
                Sink = Sink & (TempNota.Nota & "").Trim & ","
            Next

            ' TrimEnd removes every trailing comma, so "a", "" gives "a". Blank notes in the
            ' middle stay: "a", "", "b" gives "a,,b".
            If (Sink & "").Trim.EndsWith(",") Then Sink = (Sink & "").Trim.TrimEnd(",").Trim

            WorkSheet.Cells(ContaRighe, ContaColonne).Value = (Sink & "").Trim
        End If
    End Sub

    ''' <summary>
    ''' Errors here are logged and rethrown, so GeneraXls does not save the workbook and returns an
    ''' empty string.
    ''' </summary>
    Private Sub GeneraXls_Body(ByRef DBSys As OdbcConnection, ByRef WorkSheet As ExcelWorksheet, ByRef Report As PWReportXLS, ByRef ContaRighe As Integer, OrdDettaglio As String, OrdVerso As String, CercaNumeroFattura As String, CercaCausale As String, CercaIntestatario As String, CercaClieFatt As String, CercaProdotto As String, CercaDataFatturaDa As String, CercaDataFatturaA As String)
        ' Separate connection to the company database, where the invoice data is stored; the
        ' system connection is passed in from the caller.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Elementi As New PWKernel.FunzioniElementi(Login)
            Dim strSQL As String = ""

            Dim Parametri As New List(Of String)

            ' ODBC parameters are positional, so each value in Parametri must be added in the same
            ' order as its ? placeholder.
            strSQL = "SELECT * FROM vl_fatpro "
            strSQL = strSQL & "WHERE DITTA = ? "
            ' The company filter is always applied, so it is always the first parameter.
            Parametri.Add(Login.Azienda & "")

            ' Text filters match a substring: "12" finds "2024/0012".
            If (CercaNumeroFattura & "").Trim <> "" Then
                strSQL = strSQL & " AND NUMEROFATTURA LIKE ?"
                Parametri.Add("%" & (CercaNumeroFattura & "").Trim & "%")
            End If
            If (CercaCausale & "").Trim <> "" Then
                strSQL = strSQL & " AND CAUSALE LIKE ?"
                Parametri.Add("%" & (CercaCausale & "").Trim & "%")
            End If
            If (CercaClieFatt & "").Trim <> "" Then
                ' Customer filters need an exact code match.
                strSQL = strSQL & " AND CLIENTEFATTURAZIONE=?"
                Parametri.Add((CercaClieFatt & "").Trim)
            End If
            If (CercaIntestatario & "").Trim <> "" Then
                strSQL = strSQL & " AND INTESTATARIO=?"
                Parametri.Add((CercaIntestatario & "").Trim)
            End If
            If (CercaProdotto & "").Trim <> "" Then
                strSQL = strSQL & " AND (CODICEARTICOLO LIKE ? OR DESCRIZIONEARTICOLO LIKE ?) "
                ' Two values are added, one for each placeholder. Unlike the other filters, the
                ' product text is not trimmed.
                Parametri.Add("%" & CercaProdotto & "%")
                Parametri.Add("%" & CercaProdotto & "%")
            End If
            ' Only values that Utility.IsDate accepts are applied. The dates are sent as strings,
            ' and both bounds are inclusive.
            If [Utility].IsDate((CercaDataFatturaDa & "").Trim) Then
                strSQL = strSQL & " AND DATAFATTURA >= ?"
                Parametri.Add((CercaDataFatturaDa & "").Trim)
            End If
            If [Utility].IsDate((CercaDataFatturaA & "").Trim) Then
                strSQL = strSQL & " AND DATAFATTURA <= ?"
                Parametri.Add((CercaDataFatturaA & "").Trim)
            End If

            'Limitazione alle sole fatture relative gli elementi collegabili
            Dim ListaFunzioni As Dictionary(Of String, String) = Utility.GetFunctions(hashFunzioni.Keys(0) & "", "", True, False)
            ' Boolean.Parse throws on anything but "True" or "False", and the export then
            ' fails.
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                ' The comma list of authorized elements is turned into a quoted IN list: "A,B"
                ' gives IN ('A','B'). With no linked element, only rows whose ELEMENTO is empty
                ' match.
                If Login.ElementoCollegato <> "" Then
                    Dim ElementiAut As String = Elementi.RecuperaElementiAutorizzati(DBData, Login.ElementoCollegato)
                    strSQL = strSQL & " AND ELEMENTO IN ('" & ElementiAut.Replace(",", "','") & "') "
                Else
                    strSQL = strSQL & " AND ELEMENTO =''"
                End If
            End If

            ' The sort text is placed in the SQL directly. It is accepted only if it contains
            ' letters, digits, underscore, dot, comma or whitespace; otherwise rows are sorted
            ' newest first.
            If (OrdDettaglio & "").Trim <> "" AndAlso Regex.IsMatch(OrdDettaglio, "^[A-Za-z0-9_.,\s]+$") Then
                strSQL = strSQL & " ORDER BY " & OrdDettaglio
                ' Only the exact value "decrescente" adds DESC; any other value keeps the default
                ' ascending order.
                If OrdVerso & "" = "decrescente" Then strSQL = strSQL & " DESC "
            Else
                strSQL = strSQL & " ORDER BY DATAFATTURA DESC"
            End If

            Dim adapter As New Odbc.OdbcDataAdapter(strSQL, DBData)
            For Each Valore As String In Parametri
                ' The values are bound in list order, matching the placeholders built above.
                adapter.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next
            Dim sheet As New Data.DataTable
            adapter.Fill(sheet)
            ' PWReportXLS reads the rows through this enumerator during CompilaReport.
            Report.RigheDati = sheet.Rows.GetEnumerator

            Report.CompilaReport(DBSys, DBData, WorkSheet, ContaRighe, 0, 0)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrowing makes GeneraXls skip saving the file and return "".
            Throw
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub
End Class
