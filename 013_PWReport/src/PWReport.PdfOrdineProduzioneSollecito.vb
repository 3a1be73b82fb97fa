' Fills the class's shared Report with parameters and data sources for five printouts: a shipment
' analysis, a production order bill, a production order sheet, a recall list and a payment
' reminder. Each method adds ReportParameter entries to the shared ListaParam and pushes them with
' LoadParamsToReport. It then clears Report.DataSources, binds named tables from TableBuilder and
' calls Refresh. Any exception is logged with Utility.LogRecord for the current user and turns
' into a False result. A failure while loading parameters is only logged, so data binding still
' goes ahead.
Imports System.IO
Imports Microsoft.Reporting.WebForms
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports System.Drawing.Printing

Partial Public Class PWReport

#Region " Data Members "
#End Region

  ''' <summary>
  ''' Builds the shipment analysis from optional filters. When HashFiltriAgg is Nothing, the date
  ''' parameter is 0 and every text filter is an empty string. The same hashtable is passed
  ''' unchanged to CreateDataTable_AnalisiSpedizioni.
  ''' </summary>
  Private Function GeneraPDF_AnalisiSpedizione(ByVal HashFiltriAgg As Hashtable) As Boolean
    Try
      ' The decimals setting is read from ListaParametri first, and a non-blank ListaFunzioni
      ' value overrides it. For example, "3" and "4" give 4. A non-numeric value makes
      ' Integer.Parse throw, so the method returns False.
      Dim NumDecimali As Integer = 2
      If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
      End If
      If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
      End If
      ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))
      Dim PathLogo As String = GetCompanyLogoPath()
      ListaParam.Add(New ReportParameter("Logo", If(PathLogo, "").Trim))

      ' Stays 0 unless "dataspedizione" exists and passes Utility.IsDate. In that case it is
      ' converted implicitly to Integer, and a failed conversion goes to the outer Catch.
      Dim data As Integer = 0

      If Not HashFiltriAgg Is Nothing AndAlso HashFiltriAgg.ContainsKey("dataspedizione") AndAlso Utility.IsDate(HashFiltriAgg.Item("dataspedizione")) Then
        data = HashFiltriAgg.Item("dataspedizione")
      End If

      ListaParam.Add(New ReportParameter("dataspedizione", data))

      Dim cercaprodotto As String
      ' A missing Hashtable key yields Nothing, and concatenating "" turns it into an empty
      ' string. Each of the four text filters is guaranteed a non-null value this way.
      cercaprodotto = If(HashFiltriAgg Is Nothing, "", HashFiltriAgg.Item("cercaprodotto") & "")

      ListaParam.Add(New ReportParameter("cercaprodotto", cercaprodotto))

      Dim cercacliente As String
      cercacliente = If(HashFiltriAgg Is Nothing, "", HashFiltriAgg.Item("cercacliente") & "")

      ListaParam.Add(New ReportParameter("cercacliente", cercacliente))

      Dim findordine As String
      findordine = If(HashFiltriAgg Is Nothing, "", HashFiltriAgg.Item("findordine") & "")

      ListaParam.Add(New ReportParameter("findordine", findordine))

      Dim statospedizione As String
      statospedizione = If(HashFiltriAgg Is Nothing, "", HashFiltriAgg.Item("statospedizione") & "")

      ListaParam.Add(New ReportParameter("statospedizione", statospedizione))


      ' The inner Try keeps a parameter mismatch in the report definition from stopping the data
      ' from loading.
      Try
        LoadParamsToReport(Report, Language, ListaParam)
      Catch ex As Exception
        Utility.LogRecord(ex, Login.Utente)
      End Try
      ' Clearing first means only "DataSet1" is bound, whatever this Report held before.
      Report.DataSources.Clear()
      Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_AnalisiSpedizioni(HashFiltriAgg)))
      Report.Refresh()


      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Binds the production order bill for the document ChiaveDoc to four named data sets. An
  ''' optional "Barcode" filter is rendered as a QR image whose file path becomes a report
  ''' parameter.
  ''' </summary>
  Private Function GeneraPDF_DistintaOrdineProduzione(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
    Try
      Dim NumDecimali As Integer = 2
      If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
      End If
      If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
      End If
      ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))
      Dim PathLogo As String = GetCompanyLogoPath()
      ListaParam.Add(New ReportParameter("Logo", If(PathLogo, "").Trim))
      If Not HashFiltriAgg Is Nothing AndAlso HashFiltriAgg.Contains("Barcode") Then

        ' The barcode value is encoded as a QR code and written as a .jpg under the report
        ' attachments path. The report receives the file path, not the bytes.
        Dim NumOdp As String = HashFiltriAgg.Item("Barcode")
        Dim QRCode As New OnBarcode.Barcode.QRCode
        QRCode.Data = NumOdp
        Dim PByte() As Byte = QRCode.drawBarcodeAsBytes
        Dim RepDir As String = Utility.CreatePath(TypePath.pathAllegatiReport, "GENERIC", "", "", 0, "")
        ' The name carries the time and a unique suffix, so each sheet gets its own image file.
        Dim FileName As String = RepDir & "QRCode_" & Date.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".jpg"
        ' FileMode.Create would overwrite a file of the same name. The timestamp plus GUID name
        ' makes that collision practically impossible. The file is not deleted here.
        Dim newFile As New FileStream(FileName, FileMode.Create)
        newFile.Write(PByte, 0, PByte.Length)
        newFile.Close()
        newFile.Dispose()

        ListaParam.Add(New ReportParameter("Barcode", FileName))
      End If

      Try
        LoadParamsToReport(Report, Language, ListaParam)
      Catch ex As Exception
        Utility.LogRecord(ex, Login.Utente)
      End Try
      Report.DataSources.Clear()
      Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_DistintaOrdineProduzione(ChiaveDoc)))
      Report.DataSources.Add(New ReportDataSource("Imballi", TableBuilder.CreateDataTable_ImballiOrdineProduzione(ChiaveDoc)))
      Report.DataSources.Add(New ReportDataSource("OrdineProduzione", TableBuilder.CreateDataTable_OrdineProduzione(ChiaveDoc)))
      ' The company data set is built with Nothing here, while the reminder passes Login.Azienda.
      Report.DataSources.Add(New ReportDataSource("AnagraficaAzienda", TableBuilder.CreateDataTable_AnagraficaAzienda(Nothing)))
      Report.Refresh()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Binds the production order sheet for ChiaveDoc. It uses the same decimals, logo and QR steps
  ''' as the bill, but its four sets are header, specifications, notes and phase data.
  ''' </summary>
  Private Function GeneraPDF_OrdineProduzione(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
    Try
      Dim NumDecimali As Integer = 2
      If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
      End If
      If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
      End If
      ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))
      Dim PathLogo As String = GetCompanyLogoPath()
      ListaParam.Add(New ReportParameter("Logo", If(PathLogo, "").Trim))

      ' Hashtable.Contains and ContainsKey behave the same, so this check matches the one in the
      ' bill method.
      If Not HashFiltriAgg Is Nothing AndAlso HashFiltriAgg.Contains("Barcode") Then
        Dim NumOdp As String = HashFiltriAgg.Item("Barcode")
        Dim QRCode As New OnBarcode.Barcode.QRCode
        QRCode.Data = NumOdp
        Dim PByte() As Byte = QRCode.drawBarcodeAsBytes
        Dim RepDir As String = Utility.CreatePath(TypePath.pathAllegatiReport, "GENERIC", "", "", 0, "")
        Dim FileName As String = RepDir & "QRCode_" & Date.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".jpg"
        Dim newFile As New FileStream(FileName, FileMode.Create)
        newFile.Write(PByte, 0, PByte.Length)
        newFile.Close()
        newFile.Dispose()

        ListaParam.Add(New ReportParameter("Barcode", FileName))
      End If

      Try
        LoadParamsToReport(Report, Language, ListaParam)
      Catch ex As Exception
        Utility.LogRecord(ex, Login.Utente)
      End Try
      Report.DataSources.Clear()
      Report.DataSources.Add(New ReportDataSource("DatiTestata", TableBuilder.CreateDataTable_OrdineProduzione(ChiaveDoc)))
      Report.DataSources.Add(New ReportDataSource("SpecificaODP", TableBuilder.CreateDataTable_SpecificheOrdineProduzione(ChiaveDoc)))
      Report.DataSources.Add(New ReportDataSource("Note", TableBuilder.CreateDataTable_NoteOrdineProduzione(ChiaveDoc)))
      Report.DataSources.Add(New ReportDataSource("DatiFase", TableBuilder.CreateDataTable_DatiFase(ChiaveDoc)))
      Report.Refresh()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Binds the recall list for ChiaveDoc, sorted in memory before it reaches the report.
  ''' </summary>
  Private Function GeneraPDF_ListaRichiamo(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
    Try
      Dim NumDecimali As Integer = 2
      If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
      End If
      If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim <> "" Then
        NumDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
      End If
      ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))
      Dim PathLogo As String = GetCompanyLogoPath()
      ListaParam.Add(New ReportParameter("Logo", If(PathLogo, "").Trim))

      ' The priority ordering and extract-state enum values go in as parameters, so report
      ' expressions can compare row fields against them instead of hard-coding the values.
      ListaParam.Add(New ReportParameter("OrdP", OrderPrioritaScadenza.PIU_PRIORITA))
      ListaParam.Add(New ReportParameter("OrdV", OrderPrioritaScadenza.MENO_PRIORITA))

      ListaParam.Add(New ReportParameter("BA", TipoStatoEstratto.BLOCCATA))
      ListaParam.Add(New ReportParameter("NO", TipoStatoEstratto.NON_GESTITA))
      ListaParam.Add(New ReportParameter("UR", TipoStatoEstratto.URGENTE))
      ListaParam.Add(New ReportParameter("BL", TipoStatoEstratto.WARNING))

      ' "modalita" is only supplied when the filter contains it. Otherwise no such parameter is
      ' added.
      If HashFiltriAgg IsNot Nothing Then
        If HashFiltriAgg.ContainsKey("modalita") Then
          ListaParam.Add(New ReportParameter("modalita", HashFiltriAgg("modalita").ToString))
        End If
      End If
      Try
        LoadParamsToReport(Report, Language, ListaParam)
      Catch ex As Exception
        Utility.LogRecord(ex, Login.Utente)
      End Try
      Report.DataSources.Clear()

      Dim DTP As DataTable = TableBuilder.CreateDataTable_ListaRichiamo(ChiaveDoc, HashFiltriAgg)
      Dim sortstring As String = ""
      ' A custom sort is used only when both "orddettaglio" and "ordverso" are non-blank. If
      ' either is missing, the sort is just " CHIAVE ASC".
      If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("ordverso") AndAlso (HashFiltriAgg.Item("ordverso") & "").Trim <> "" AndAlso HashFiltriAgg.ContainsKey("orddettaglio") AndAlso (HashFiltriAgg.Item("orddettaglio") & "").Trim <> "" Then
        sortstring = (HashFiltriAgg.Item("orddettaglio") & "").Trim
        ' The direction comparison ignores case and surrounding spaces; every other value means
        ' descending. For example, orddettaglio "DATA" with ordverso "Crescente" gives "DATA ASC,
        ' CHIAVE ASC".
        If (HashFiltriAgg.Item("ordverso") & "").Trim.ToLower = "crescente" Then
          sortstring += " ASC,"
        Else
          sortstring += " DESC,"
        End If
      End If

      ' CHIAVE is always the last key, which breaks ties between rows with equal detail values.
      sortstring += " CHIAVE ASC"
      ' orddettaglio must name a column of DTP. Otherwise setting Sort throws and the method
      ' returns False.
      DTP.DefaultView.Sort = sortstring
      ' ToTable copies the rows in view order. The report therefore receives a table already
      ' sorted rather than the original row order.
      DTP = DTP.DefaultView.ToTable

      Report.DataSources.Add(New ReportDataSource("DataSet1", DTP))
      Report.Refresh()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Builds a payment reminder for ChiaveDoc. Unlike the other methods, it needs HashFiltriAgg with
  ''' an "intestatario" entry naming the recipient. The texts are picked in the recipient's
  ''' language, falling back to EN and then IT.
  ''' </summary>
  Private Function GeneraPDF_Sollecito(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
    Try
      Dim FunzElementi As New FunzioniElementi(Login)
      Dim FunzScadenziari As New FunzioniScadenziari(Login)
      Dim FunzCalendario As New FunzioniCalendario(Login)
      Dim FunzPW As New FunzioniPegasoWeb(Login)

      Dim NumDecimali As Integer = 2
      ' This reads NUMERODECIMALIVALORI from ListaParametri only and converts it implicitly. A
      ' non-numeric value reaches the outer Catch.
      If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso ListaParametri("NUMERODECIMALIVALORI").Trim <> "" Then
        NumDecimali = ListaParametri("NUMERODECIMALIVALORI")
      End If
      ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))
      Dim PathLogo As String = GetCompanyLogoPath()
      ListaParam.Add(New ReportParameter("Logo", If(PathLogo, "").Trim))
      ListaParam.Add(New ReportParameter("PathImmagini", Utility.CreatePath(TypePath.pathImageAziendaReport, "GENERIC", "", "", 0, "")))
      ListaParam.Add(New ReportParameter("ValutaAzienda", Login.ValutaAzienda))
      ListaParam.Add(New ReportParameter("SimboloValutaAzienda", Utility.GetCodeValue(Login.DBGlobalString, "an_nazioni", Login.ValutaAzienda, "CODICEVALUTA", "SIMBOLOVALUTA", False, Nothing, "").ToString))

      Dim DatiSollecito As FunzioniScadenziari.ConfSollecito = FunzScadenziari.RecuperaConfSollecito(DBData, ChiaveDoc, True)
      ' A configuration without a positive Chiave aborts the reminder. The exception message
      ' carries the document key.
      If Not DatiSollecito.Chiave > 0 Then
        Throw New Exception("er_RecuperaConfSollecito_" & ChiaveDoc)
      End If
      ' Math.Abs makes a negative configured day count act like a positive one. For example, -5
      ' and 5 both count five working days from now, which are converted to calendar days.
      Dim GGRealiDataScad As Integer = FunzCalendario.RecuperaGGEffettiviDaGGlavorativi(DateTime.Now, System.Math.Abs(DatiSollecito.Giorni), False)
      ListaParam.Add(New ReportParameter("GGRealiDataSCad", GGRealiDataScad))

      Try
        LoadParamsToReport(Report, Language, ListaParam)
      Catch ex As Exception
        Utility.LogRecord(ex, Login.Utente)
      End Try
      Report.DataSources.Clear()

      Dim TrovataLinguaMittente As Boolean = False
      Dim Lin As String = ""
      ' If "intestatario" is missing, this yields an empty code. The lookup then finds no entity,
      ' and the check below throws.
      Dim DestinatarioTmp As String = HashFiltriAgg.Item("intestatario")
      Dim DatiEntita As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBData, If(DestinatarioTmp, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.principale, False, False, False, False, False)
      If If(DatiEntita.Codice, "").Trim = "" Then
        Throw New Exception("er_PrelevaAnagraficaElementi_" & If(DestinatarioTmp, "").Trim)
      End If
      ' Only the first address from the "principale" retrieval mode is used. An empty address list
      ' throws here, which is caught and returned as False.
      Dim DatiIndirizzo As FunzioniElementi.AnagraficaIndirizzo = DatiEntita.Indirizzi(0)

      ' The exact language match ignores whether the text is empty. The EN and IT fallbacks only
      ' accept entries with a non-blank Valore. For example, a recipient in "DE" with IT and EN
      ' texts gets EN, while a recipient in "IT" without an IT entry gets no language.
      If Not DatiSollecito.TestiInLingua Is Nothing AndAlso DatiSollecito.TestiInLingua.Count > 0 Then
        Dim LinguaTesto As PWKernel.FunzioniLingue.StrutturaLingua
        For Each LinguaTesto In DatiSollecito.TestiInLingua
          If If(LinguaTesto.Lingua, "").Trim.ToUpper = If(DatiEntita.Lingua, "").Trim.ToUpper Then
            Lin = If(LinguaTesto.Lingua, "").Trim
            TrovataLinguaMittente = True
            Exit For
          End If
        Next
        ' The recipient language is compared with "IT" after Trim but without case folding, unlike
        ' the matches above.
        If Not TrovataLinguaMittente AndAlso If(DatiEntita.Lingua, "").Trim <> "IT" Then
          For Each LinguaEN As PWKernel.FunzioniLingue.StrutturaLingua In DatiSollecito.TestiInLingua
            If If(LinguaEN.Lingua, "").Trim.ToUpper = "EN" AndAlso If(LinguaEN.Valore, "").Trim <> "" Then
              Lin = If(LinguaEN.Lingua, "").Trim
              TrovataLinguaMittente = True
              Exit For
            End If
          Next
          If Not TrovataLinguaMittente Then
            For Each LinguaIT As PWKernel.FunzioniLingue.StrutturaLingua In DatiSollecito.TestiInLingua
              If If(LinguaIT.Lingua, "").Trim.ToUpper = "IT" AndAlso If(LinguaIT.Valore, "").Trim <> "" Then
                Lin = If(LinguaIT.Lingua, "").Trim
                TrovataLinguaMittente = True
                Exit For
              End If
            Next
          End If
        End If
      End If

      ' These two exits return False without logging, after the data sources have already been
      ' cleared.
      If Not TrovataLinguaMittente Then Return False
      If Not DatiIndirizzo.Codice > 0 Then Return False

      Report.DataSources.Add(New ReportDataSource("AnagraficaAzienda", TableBuilder.CreateDataTable_AnagraficaAzienda(Login.Azienda)))
      Report.DataSources.Add(New ReportDataSource("Scadenze", TableBuilder.CreateDataTable_Scadenze(If(DatiEntita.Codice, "").Trim)))
      ' The reminder configuration is loaded in the chosen language Lin, so the texts match the
      ' language found above.
      Report.DataSources.Add(New ReportDataSource("ConfigSollecito", TableBuilder.CreateDataTable_ConfigSollecito(ChiaveDoc, Lin)))

      ' The entity and its address are bound separately by code. That address code is the same
      ' first-address code checked above.
      Report.DataSources.Add(New ReportDataSource("AnagraficaEntita", TableBuilder.CreateDataTable_Entita(If(DatiEntita.Codice, "").Trim)))
      Report.DataSources.Add(New ReportDataSource("Indirizzo", TableBuilder.CreateDataTable_EntitaIndirizzi(DatiIndirizzo.Codice)))

      Report.Refresh()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#Region "Spedizioni"

#End Region

End Class
