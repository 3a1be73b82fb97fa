' Builds an Excel sheet of ADR information for a list of sales delivery notes (DDT). The style
' routine registers named styles on the workbook. The header routine writes five column titles.
' The body routine writes one row per delivery note with its limited-quantity weight, its summed
' risk value and an outcome flag. The routines must run as style, then header, then body: cells
' only refer to styles by name, and header and body share the row counter ContaRighe by reference.
' Errors are logged rather than raised.
Partial Public Class ReportFileVettori

#Region "Modello .xls - Informazioni ADR"

    Private Sub GeneraXls_InfoAdr_Style(ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByVal NumeroDecimaliValori As Integer)

        Try

            Dim CurrentStyle As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml

            ' Styles are created on the workbook rather than on cells, so the header and body
            ' routines can apply them later through StyleName.
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlack")
            CurrentStyle.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Left
            CurrentStyle.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center

            'header colonne 
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleHeader")
            CurrentStyle.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Center
            CurrentStyle.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            CurrentStyle.Style.Font.Bold = True

            'DATA
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlackCenterData")
            CurrentStyle.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Center
            CurrentStyle.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = "dd/MM/yyyy"

            ' The value format follows the requested decimals: 2 gives "#,#0.00", and 0 gives
            ' "#,#0" with no decimal point. A negative count acts like 0, because the If fails and
            ' the loop does not run.
            Dim FormatoNumero As String = "#,#0"
            If NumeroDecimaliValori > 0 Then FormatoNumero &= "."
            For Ind As Integer = 1 To NumeroDecimaliValori
                FormatoNumero &= "0"
            Next

            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Valori")
            CurrentStyle.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            CurrentStyle.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = FormatoNumero

        Catch ex As Exception

            ' The failure is only logged, so the caller continues without knowing whether the
            ' styles exist.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    Private Sub GeneraXls_InfoAdr_Header(ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer)

        Try

            ' The columns are, in order, DDT date, DDT number, limited-quantity weight, computed
            ' value and outcome. The widths are set here once per column, so the body never sets
            ' them.
            Dim Indice As Integer = 1

            'data ddt
            WorkSheet.Column(Indice).Width = 20
            WorkSheet.Cells(ContaRighe, Indice).Value = "data ddt"
            Indice += 1
            WorkSheet.Column(Indice).Width = 20
            WorkSheet.Cells(ContaRighe, Indice).Value = "ddt"
            Indice += 1
            WorkSheet.Column(Indice).Width = 30
            ' The label is taken from the Language dictionary, and the key itself is shown when no
            ' translation exists.
            WorkSheet.Cells(ContaRighe, Indice).Value = If(Language.ContainsKey("totalelimitedqty"), Language("totalelimitedqty"), "totalelimitedqty")
            Indice += 1
            WorkSheet.Column(Indice).Width = 30
            WorkSheet.Cells(ContaRighe, Indice).Value = If(Language.ContainsKey("valorecalcolato"), Language("valorecalcolato"), "valorecalcolato")
            Indice += 1
            WorkSheet.Column(Indice).Width = 30
            WorkSheet.Cells(ContaRighe, Indice).Value = If(Language.ContainsKey("esito"), Language("esito"), "esito")
            Indice += 1

            ' Indice is already 6 at this point, so the header style also covers the empty cell
            ' just after the last title.
            WorkSheet.Cells(ContaRighe, 1, ContaRighe, Indice).StyleName = "StyleHeader"
            ' ContaRighe is passed ByRef, so the caller and then the body continue on the row
            ' below the header.
            ContaRighe += 1

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when every note has been written. On the first failure it logs the error and
    ''' returns False, but rows already written stay on the sheet and ContaRighe has already moved
    ''' past them.
    ''' </summary>
    Private Function GeneraXls_InfoAdr_Body(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByRef ListaDDT As String) As Boolean

        Try

            Dim Indice As Integer
            Dim CicloDDT As String
            Dim ListaAppo_DDT() As String
            Dim FunzDDT As FunzioniDDTVendita
            Dim TestataDDT As FunzioniDDTVendita.TestataDDTVendita
            Dim ListaRigheAdr As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)

            Dim TotRiskTot As Decimal
            Dim ChiaveUsare As Boolean
            Dim ChiaveLimitedQty As Boolean
            Dim StringUMTec As String
            Dim dictQtaTec As Dictionary(Of String, Decimal)

            Indice = 1

            FunzDDT = New FunzioniDDTVendita(Me.Login)

            TestataDDT = New FunzioniDDTVendita.TestataDDTVendita
            ListaRigheAdr = Nothing
            TotRiskTot = 0
            ChiaveUsare = False
            ChiaveLimitedQty = False
            StringUMTec = ""
            dictQtaTec = Nothing

            ' ListaDDT holds comma-separated keys, such as "12,15", which produces two rows. Each
            ' item goes through CInt, so a blank or non-numeric item throws and ends the whole
            ' loop.
            ListaAppo_DDT = ListaDDT.Split(",")

            For Each CicloDDT In ListaAppo_DDT

                TestataDDT = FunzDDT.RecuperaTestataDDTVendita(DBData, CInt(CicloDDT))

                ' A key that yields no header is turned into an error whose message includes that
                ' key.
                If TestataDDT.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataDDTVendita_" & CicloDDT)
                End If

                ListaRigheAdr = FunzDDT.RecuperaListaAdr(DBData, TestataDDT.Chiave)

                Indice = 1
                WorkSheet.Cells(ContaRighe, Indice).StyleName = "StyleBlackCenterData"
                ' DataDDT is stored as yyyyMMdd and is written as dd/MM/yyyy text. When it is not
                ' a valid date, the cell keeps its style but stays empty.
                If Utility.IsDate(CStr(TestataDDT.DataDDT)) Then
                    WorkSheet.Cells(ContaRighe, Indice).Value = DateTime.ParseExact(CStr(TestataDDT.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If
                Indice += 1

                WorkSheet.Cells(ContaRighe, Indice).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, Indice).Value = TestataDDT.NumeroDDT
                Indice += 1

                ' The accumulators are reset for every note, so each row reflects only that note's
                ' ADR lines.
                StringUMTec = ""
                TotRiskTot = 0
                ChiaveUsare = False
                ChiaveLimitedQty = False
                dictQtaTec = New Dictionary(Of String, Decimal)

                If Not ListaRigheAdr Is Nothing AndAlso ListaRigheAdr.Count > 0 Then

                    For Each CiclicoUtilizzare As KeyValuePair(Of FunzioniProdotti.UtilizzareAdr, ArrayList) In ListaRigheAdr

                        For Each CicloRigaAdr As FunzioniDDTVendita.RigaAdr In CiclicoUtilizzare.Value

                            ' Only lines marked Usare add to the risk total. Lines marked
                            ' LimitedQty contribute only their technical quantity.
                            If CicloRigaAdr.UtilizzoADR = FunzioniProdotti.UtilizzareAdr.Usare Then
                                TotRiskTot = TotRiskTot + CicloRigaAdr.RiskTot
                                ChiaveUsare = True
                            End If

                            If CicloRigaAdr.UtilizzoADR = FunzioniProdotti.UtilizzareAdr.LimitedQty Then

                                ChiaveLimitedQty = True

                                ' The unit is compared after trimming, but the dictionary key is
                                ' the untrimmed unit, so "KG" and " KG" would be totalled
                                ' separately.
                                If If(CicloRigaAdr.UMTecnica, "").Trim = "KG" Then

                                    If dictQtaTec.ContainsKey(CicloRigaAdr.UMTecnica) Then
                                        dictQtaTec(CicloRigaAdr.UMTecnica) = dictQtaTec(CicloRigaAdr.UMTecnica) + CicloRigaAdr.QtaTecnica
                                    Else
                                        dictQtaTec.Add(CicloRigaAdr.UMTecnica, CicloRigaAdr.QtaTecnica)
                                    End If

                                End If

                            End If

                        Next

                    Next

                End If

                WorkSheet.Cells(ContaRighe, Indice).StyleName = "StyleBlack"
                StringUMTec = ""
                ' Each unit becomes " unit value,", with the value in N2 format. For example,
                ' {"KG": 12.5} gives " KG 12.50,", which is then trimmed to "KG 12.50". Notes with
                ' no KG lines get an empty cell.
                For Each kvp As KeyValuePair(Of String, Decimal) In dictQtaTec
                    StringUMTec &= " " & kvp.Key & " " & kvp.Value.ToString("N2") & ","
                Next
                If (StringUMTec).Trim.EndsWith(",") Then
                    StringUMTec = (StringUMTec).Trim.TrimEnd(",")
                End If
                WorkSheet.Cells(ContaRighe, Indice).Value = StringUMTec
                Indice += 1

                WorkSheet.Cells(ContaRighe, Indice).StyleName = "StyleDecimalBlack_Valori"
                WorkSheet.Cells(ContaRighe, Indice).Value = TotRiskTot
                Indice += 1

                WorkSheet.Cells(ContaRighe, Indice).StyleName = "StyleBlack"
                ' The outcome label appears only when the total is strictly above 1000. A total of
                ' exactly 1000 leaves a blank.
                If TotRiskTot > 1000 Then
                    WorkSheet.Cells(ContaRighe, Indice).Value = If(Boolean.Parse(Language.ContainsKey("nonesente")), Language("nonesente"), "nonesente")
                Else
                    WorkSheet.Cells(ContaRighe, Indice).Value = " "
                End If
                Indice += 1


                ' Advancing ContaRighe here gives each delivery note exactly one sheet row.
                ContaRighe += 1

            Next

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

End Class
