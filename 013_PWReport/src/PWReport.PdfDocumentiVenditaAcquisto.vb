' Prepares the shared report viewer for sales and purchase documents. Each private generator takes
' a document key and appends display parameters to the shared ListaParam list. It pushes those
' parameters into Report through LoadParamsToReport, replaces Report's data sources with tables
' that TableBuilder builds for that key, and refreshes. Decimal precision comes from
' ListaParametri and then ListaFunzioni, and line-type enum values are passed as integers. The
' invoice and supplier order generators load the document header first to learn its currency.
' Every generator returns True once the report is refreshed and False after logging any exception,
' so callers must check the result before using Report.
Imports Microsoft.Reporting.WebForms
Imports PWKernel

Partial Public Class PWReport

#Region "Variables"

#End Region

#Region "Public Functions"

#Region "Private Functions"

    ''' <summary>
    ''' Builds the sales attachment report for ChiaveDoc from three tables: document rows in
    ''' "DataSet1", packaging in "IMBALLI_SOURCE" and header notes in "Note". These names must match
    ''' the datasets declared in the report definition, or the viewer cannot bind them.
    ''' </summary>
    Private Function GeneraPDF_AllVendita(ChiaveDoc As Integer) As Boolean
        Try
            'Imposto il numero di decimali visualizzati (parametro report)
            Dim NumDec As Integer = 2
            ' Appending "" before Trim lets a Nothing entry count as blank, so a missing or empty
            ' setting keeps the default of 2. A non-numeric value makes Integer.Parse throw, and
            ' the whole method then returns False.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            ' ListaFunzioni is checked after ListaParametri, so it wins when both are set. For
            ' example, ListaParametri "3" and ListaFunzioni "4" give 4, while ListaFunzioni "  "
            ' leaves the value at 3.
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ' Parameters are appended to ListaParam, which this method does not clear, so any
            ' entries already in the list are passed to the report as well.
            ListaParam.Add(New ReportParameter("NumDecimali", NumDec))

            'Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ' Appending "" and trimming turns a Nothing path into an empty string, so the Logo
            ' parameter always receives a string.
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            ' The row-type enum members are converted to plain integers so the report's
            ' expressions can compare each row's type code against them rather than hard-coding
            ' numbers in the layout.
            ListaParam.Add(New ReportParameter("TipoRiga_Desc", CInt(TelnoVan.TelnoVan.TipoRiga.Descrizione)))
            ListaParam.Add(New ReportParameter("TipoRiga_Class", CInt(TelnoVan.TelnoVan.TipoRiga.Classificatore)))
            ListaParam.Add(New ReportParameter("TipoRiga_ClassLib", CInt(TelnoVan.TelnoVan.TipoRiga.ClassificatoreLibero)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloVal", CInt(TelnoVan.TelnoVan.TipoRiga.SoloVal)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloValLib", CInt(TelnoVan.TelnoVan.TipoRiga.SoloValLib)))

            ' Se serve una versione generica basta mettere come valore "E" => Escludi che poi idealmente va'  ad escludere tutti quelli passati
            ListaParam.Add(New ReportParameter("TipoComp_Esterno", "E"))

            'Carica ed inizializza il report
            Try
                ' Parameter loading has its own Try, so a failure here is only logged. Execution
                ' still goes on to bind the data sources, and the method can still return True.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            'Imposta le sorgenti dati del report
            Report.DataSources.Clear()

            '"DataSet1" è la tabella con la riga documento e le fatture
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_AllVendita(ChiaveDoc)))
            ' Packaging rows for the same document key feed the "IMBALLI_SOURCE" dataset.
            Report.DataSources.Add(New ReportDataSource("IMBALLI_SOURCE", TableBuilder.CreateDataTable_AllVendita_Imballi(ChiaveDoc)))
            ' Header notes for the same key go to the "Note" dataset, built separately from the
            ' row table.
            Report.DataSources.Add(New ReportDataSource("Note", TableBuilder.CreateDataTable_AllVendita_NoteTestata(ChiaveDoc)))

            'Refresh the report
            Report.Refresh()

            ' True only means the report was prepared and refreshed; nothing is rendered or
            ' exported in this method.
            Return True
        Catch ex As Exception
            ' Any exception not caught by the inner Try, such as a bad decimal setting or a
            ' failing table build, is logged for the current user and turned into False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Delivery note variant: it passes the same parameters as the sales attachment except
    ''' TipoComp_Esterno, and it binds a single "DataSet1" table from CreateDataTable_DDTVendita.
    ''' </summary>
    Private Function GeneraPDF_DDTVendita(ChiaveDoc As Integer) As Boolean
        Try
            'Imposto il numero di decimali visualizzati (parametro report)
            Dim NumDec As Integer = 2
            ' Same precision rule as the other generators: the default is 2, ListaParametri may
            ' replace it, and a non-blank ListaFunzioni entry overrides both.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", NumDec))

            'Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            ListaParam.Add(New ReportParameter("TipoRiga_Desc", CInt(TelnoVan.TelnoVan.TipoRiga.Descrizione)))
            ListaParam.Add(New ReportParameter("TipoRiga_Class", CInt(TelnoVan.TelnoVan.TipoRiga.Classificatore)))
            ListaParam.Add(New ReportParameter("TipoRiga_ClassLib", CInt(TelnoVan.TelnoVan.TipoRiga.ClassificatoreLibero)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloVal", CInt(TelnoVan.TelnoVan.TipoRiga.SoloVal)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloValLib", CInt(TelnoVan.TelnoVan.TipoRiga.SoloValLib)))

            'Carica ed inizializza il report
            Try
                ' A failure while loading parameters is logged here, and the data source below is
                ' still bound.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            'Imposta le sorgenti dati del report
            Report.DataSources.Clear()

            '"DataSet1" è la tabella con la riga documento e le fatture
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_DDTVendita(ChiaveDoc)))

            'Refresh the report
            Report.Refresh()

            ' Reached only when every table was built and the refresh completed without throwing.
            Return True
        Catch ex As Exception
            ' Logs the failure for the current user and returns False, so the caller knows the
            ' report was not prepared.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sales invoice generator. Unlike the simpler generators, it needs the invoice header to
    ''' resolve the invoice currency symbol. It also passes separate precision for values,
    ''' quantities and discounts plus an images path, and it binds "DataSet1" and "FattureAcconto".
    ''' </summary>
    Private Function GeneraPDF_FatVendita(ChiaveDoc As Integer) As Boolean
        Try
            ' A fresh invoice-functions object is created for the current login on each call and
            ' used only to read the header.
            Dim FunzFatVend As New PWKernel.FunzioniFattureVendita(Login)

            ' The header is read from DBData before any parameter is added, so a missing invoice
            ' stops the method before ListaParam is touched.
            Dim Testata As FunzioniFattureVendita.TestataFatturaVendita = FunzFatVend.RecuperaTestataFatturaVendita(DBData, ChiaveDoc)
            ' A key of zero or less counts as not found. The message carries the document key, for
            ' example "er_RecuperaTestataFatturaVendita_125" for ChiaveDoc 125, and the outer
            ' Catch logs it and returns False.
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveDoc)

            ' Imposta il numero di decimali visualizzati (parametro report)
            Dim NumDecimali As Integer = 2
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))

            ' Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            ListaParam.Add(New ReportParameter("TipoRiga_Desc", CInt(TelnoVan.TelnoVan.TipoRiga.Descrizione)))
            ListaParam.Add(New ReportParameter("TipoRiga_Class", CInt(TelnoVan.TelnoVan.TipoRiga.Classificatore)))
            ListaParam.Add(New ReportParameter("TipoRiga_ClassLib", CInt(TelnoVan.TelnoVan.TipoRiga.ClassificatoreLibero)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloVal", CInt(TelnoVan.TelnoVan.TipoRiga.SoloVal)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloValLib", CInt(TelnoVan.TelnoVan.TipoRiga.SoloValLib)))

            ' PathImmagini is the generic folder that Utility.CreatePath builds for the DbSetting
            ' path type, giving the report a base path for images.
            ListaParam.Add(New ReportParameter("PathImmagini", Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DbSetting, "GENERIC")))

            ' Values, quantities and discounts each default to 2 decimals. Unlike NumDecimali,
            ' they are read only from ListaParametri, so ListaFunzioni has no effect on them.
            Dim NumDecimaliV As Integer = 2
            Dim NumDecimaliQ As Integer = 2
            Dim NumDecimaliS As Integer = 2
            ' Uses the same blank check as above: a missing or whitespace setting keeps 2, and a
            ' non-numeric one makes the method return False.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                NumDecimaliV = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
            End If
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumDecimaliQ = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
            End If
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumDecimaliS = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecVal", NumDecimaliV))
            ListaParam.Add(New ReportParameter("NumDecQta", NumDecimaliQ))
            ListaParam.Add(New ReportParameter("NumDecSct", NumDecimaliS))
            ' TipoCausaleAutoFat is a fixed value handed to the report unchanged.
            ListaParam.Add(New ReportParameter("TipoCausaleAutoFat", "W"))

            ' The company currency code comes from the login, not from the invoice.
            ListaParam.Add(New ReportParameter("ValutaAzienda", Login.ValutaAzienda))
            ' The symbol is looked up in an_Nazioni by matching CODICEVALUTA to the company
            ' currency and reading SIMBOLOVALUTA, then converted with ToString.
            ListaParam.Add(New ReportParameter("SimboloValutaAzienda", Utility.GetCodeValue(Login.DBGlobalString, "an_Nazioni", Login.ValutaAzienda, "CODICEVALUTA", "SIMBOLOVALUTA").ToString))

            ' The invoice symbol uses the header's Valuta, so the report receives both symbols,
            ' and they differ when the invoice is in another currency.
            ListaParam.Add(New ReportParameter("SimboloValutaFattura", Utility.GetCodeValue(Login.DBGlobalString, "an_Nazioni", Testata.Valuta, "CODICEVALUTA", "SIMBOLOVALUTA").ToString))

            ' Carica ed inizializza il report
            Try : LoadParamsToReport(Report, Language, ListaParam) : Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try

            ' Imposta le sorgenti dati del report.
            Report.DataSources.Clear()

            ' "DataSet1" è la tabella con la riga documento e le fatture.
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_FatVendita(ChiaveDoc)))
            ' Advance invoices linked to the same document key feed the "FattureAcconto" dataset.
            Report.DataSources.Add(New ReportDataSource("FattureAcconto", TableBuilder.CreateDataTable_FattureAcconto(ChiaveDoc)))

            'Refresh the report
            Report.Refresh()

            ' Returned only after both tables were built and the report refreshed.
            Return True

        Catch ex As Exception

            ' A missing header, a bad setting or a failed lookup all end here: the error is logged
            ' and the method returns False.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Proforma invoice: it passes the same precision, logo and row-type parameters as the delivery
    ''' note, with data from CreateDataTable_FatturaProforma.
    ''' </summary>
    Private Function GeneraPDF_FatturaProforma(ChiaveDoc As Integer) As Boolean
        Try
            'Imposto il numero di decimali visualizzati (parametro report)
            Dim NumDec As Integer = 2
            ' NumDecimali follows the usual order: default 2, then ListaParametri, then
            ' ListaFunzioni.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", NumDec))

            'Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            ListaParam.Add(New ReportParameter("TipoRiga_Desc", CInt(TelnoVan.TelnoVan.TipoRiga.Descrizione)))
            ListaParam.Add(New ReportParameter("TipoRiga_Class", CInt(TelnoVan.TelnoVan.TipoRiga.Classificatore)))
            ListaParam.Add(New ReportParameter("TipoRiga_ClassLib", CInt(TelnoVan.TelnoVan.TipoRiga.ClassificatoreLibero)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloVal", CInt(TelnoVan.TelnoVan.TipoRiga.SoloVal)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloValLib", CInt(TelnoVan.TelnoVan.TipoRiga.SoloValLib)))

            'Carica ed inizializza il report
            Try
                ' Failure is logged only, and the data source below is still bound.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            'Imposta le sorgenti dati del report
            Report.DataSources.Clear()

            '"DataSet1" è la tabella con la riga documento e le fatture
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_FatturaProforma(ChiaveDoc)))

            'Refresh the report
            Report.Refresh()

            ' Reached only when the table build and the refresh both succeed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The packing list passes only precision and logo, with no row-type values. It binds detail
    ''' rows to "PklistDettRows" and company data to "Azienda".
    ''' </summary>
    Private Function GeneraPDF_PackingList(ChiaveDoc As Integer) As Boolean
        Try
            'Imposto il numero di decimali visualizzati (parametro report)
            Dim NumDec As Integer = 2
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", NumDec))

            'Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ' An empty logo path still yields a string parameter, because Nothing becomes "".
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            'Carica ed inizializza il report
            Try
                ' Parameter load errors are logged, and both data sources are still added.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            'Imposta le sorgenti dati del report
            Report.DataSources.Clear()

            ' The detail rows are built from the document key.
            Report.DataSources.Add(New ReportDataSource("PklistDettRows", TableBuilder.CreateDataTable_PackingList(ChiaveDoc)))
            ' The company table is built with Nothing rather than the document key, so its content
            ' does not depend on ChiaveDoc.
            Report.DataSources.Add(New ReportDataSource("Azienda", TableBuilder.CreateDataTable_AnagraficaAzienda(Nothing)))

            'Refresh the report
            Report.Refresh()

            ' Returns True once both datasets are bound and the report is refreshed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the ResoCom report with the standard precision, logo and row-type parameters and a
    ''' single "DataSet1" from CreateDataTable_ResoCom.
    ''' </summary>
    Private Function GeneraPDF_ResoCom(ChiaveDoc As Integer) As Boolean
        Try
            'Imposto il numero di decimali visualizzati (parametro report)
            Dim NumDec As Integer = 2
            ' Same NumDecimali precedence: ListaFunzioni, when not blank, overrides
            ' ListaParametri.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", NumDec))

            'Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            ListaParam.Add(New ReportParameter("TipoRiga_Desc", CInt(TelnoVan.TelnoVan.TipoRiga.Descrizione)))
            ListaParam.Add(New ReportParameter("TipoRiga_Class", CInt(TelnoVan.TelnoVan.TipoRiga.Classificatore)))
            ListaParam.Add(New ReportParameter("TipoRiga_ClassLib", CInt(TelnoVan.TelnoVan.TipoRiga.ClassificatoreLibero)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloVal", CInt(TelnoVan.TelnoVan.TipoRiga.SoloVal)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloValLib", CInt(TelnoVan.TelnoVan.TipoRiga.SoloValLib)))

            'Carica ed inizializza il report
            Try
                ' Load errors are only logged here, so binding proceeds.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            'Imposta le sorgenti dati del report
            Report.DataSources.Clear()

            '"DataSet1" è la tabella con la riga documento e le fatture
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_ResoCom(ChiaveDoc)))

            'Refresh the report
            Report.Refresh()

            ' True means the ResoCom data was bound and the report refreshed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Supplier order generator. It mirrors the invoice generator's header check and currency
    ''' handling, and it also passes ValutaFattura and Azienda. It has no TipoCausaleAutoFat and
    ''' binds a single "DataSet1".
    ''' </summary>
    Private Function GeneraPDF_OrdineFornitore(ChiaveDoc As Integer) As Boolean
        Try
            Dim FunzOrdAcq As New PWKernel.FunzioniOrdiniAcquisto(Login)

            ' The order header supplies the currency used for SimboloValutaFattura and
            ' ValutaFattura.
            Dim Testata As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = FunzOrdAcq.RecuperaTestataOrdineAcquisto(DBData, ChiaveDoc)
            ' A header key of zero or less aborts with a message carrying ChiaveDoc, which the
            ' outer Catch logs before returning False.
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveDoc)

            ' Imposta il numero di decimali visualizzati (parametro report)
            Dim NumDecimali As Integer = 2
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))

            'Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            ' Uses the same generic image path as the invoice, built from the DbSetting path type.
            ListaParam.Add(New ReportParameter("PathImmagini", Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DbSetting, "GENERIC")))

            ListaParam.Add(New ReportParameter("TipoRiga_Desc", CInt(TelnoVan.TelnoVan.TipoRiga.Descrizione)))
            ListaParam.Add(New ReportParameter("TipoRiga_Class", CInt(TelnoVan.TelnoVan.TipoRiga.Classificatore)))
            ListaParam.Add(New ReportParameter("TipoRiga_ClassLib", CInt(TelnoVan.TelnoVan.TipoRiga.ClassificatoreLibero)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloVal", CInt(TelnoVan.TelnoVan.TipoRiga.SoloVal)))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloValLib", CInt(TelnoVan.TelnoVan.TipoRiga.SoloValLib)))

            'Imposto il numero di decimali
            Dim NumDec_V As Integer = 2, NumDec_Q As Integer = 2, NumDec_S As Integer = 2
            ' The three precisions are read only from ListaParametri, each defaulting to 2 when
            ' the key is absent or blank.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                NumDec_V = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
            End If
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumDec_Q = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
            End If
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumDec_S = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecVal", NumDec_V))
            ListaParam.Add(New ReportParameter("NumDecQta", NumDec_Q))
            ListaParam.Add(New ReportParameter("NumDecSct", NumDec_S))

            'Passa la valuta e il simbolo della valuta dell'azienda
            ListaParam.Add(New ReportParameter("ValutaAzienda", Login.ValutaAzienda))
            ' The company symbol is looked up in an_Nazioni from the login's currency code.
            ListaParam.Add(New ReportParameter("SimboloValutaAzienda", Utility.GetCodeValue(Login.DBGlobalString, "an_Nazioni", Login.ValutaAzienda, "CODICEVALUTA", "SIMBOLOVALUTA").ToString))
            ' The order symbol uses the header's currency, so the report can tell the two apart
            ' when they differ.
            ListaParam.Add(New ReportParameter("SimboloValutaFattura", Utility.GetCodeValue(Login.DBGlobalString, "an_Nazioni", Testata.Valuta, "CODICEVALUTA", "SIMBOLOVALUTA").ToString))
            ' The raw currency code of the order is also passed, alongside its symbol.
            ListaParam.Add(New ReportParameter("ValutaFattura", Testata.Valuta))

            'Passa l' azienda
            ListaParam.Add(New ReportParameter("Azienda", Login.Azienda))

            'Carica ed inizializza il report
            Try
                ' Load errors are logged, and the order data is still bound.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            'Imposta le sorgenti dati del report
            Report.DataSources.Clear()

            '"DataSet1" è la tabella con la riga documento e le fatture
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_OrdineFornitore(ChiaveDoc)))

            'Refresh the report
            Report.Refresh()

            ' Reached only when the order table was built and the report refreshed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Work order variant: it passes only precision and logo, with data from
    ''' CreateDataTable_OrdineContolavoro.
    ''' </summary>
    Private Function GeneraPDF_OrdineContoLavoro(ChiaveDoc As Integer) As Boolean
        Try
            'Imposto il numero di decimali visualizzati (parametro report)
            Dim NumDec As Integer = 2
            ' NumDecimali defaults to 2 and follows the usual ListaParametri then ListaFunzioni
            ' order.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
                NumDec = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
            ListaParam.Add(New ReportParameter("NumDecimali", NumDec))

            'Individua il logo della compagnia
            Dim Logo As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (Logo & "").Trim))

            'Carica ed inizializza il report
            Try
                ' A failure is logged and binding continues.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            'Imposta le sorgenti dati del report
            Report.DataSources.Clear()

            '"DataSet1" è la tabella con la riga documento e le fatture
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_OrdineContolavoro(ChiaveDoc)))

            'Refresh the report
            Report.Refresh()

            ' True once the single dataset is bound and refreshed.
            Return True
        Catch ex As Exception
            ' Any failure is logged for the current user and reported as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
