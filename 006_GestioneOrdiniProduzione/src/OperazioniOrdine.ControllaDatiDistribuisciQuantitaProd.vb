' Builds parts of a window that spreads one production entry's quantity and scrap over open
' production orders and runs, and checks the values posted back from it. CalcQtaRilevPrecedenti
' totals the earlier entries of one run from dt_ordprz_ril. The two table builders add an intro
' table to a window and a header row to a table, both passed in by reference.
' ControllaDatiDistribuisciQuantitaProd reloads the source entry named in the request, queries two
' lists of candidate rows for the same product and line, and checks that the posted per-row fields
' add up exactly to the source entry's amounts. Every method logs its exceptions through
' Utility.LogRecord with the current user and returns a fallback instead of rethrowing.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


#Region "Dichiarazioni"

#End Region

#Region "Funzioni Window Distribuisci Quantita Prod."

    ''' <summary>
    ''' Sums the quantity of entries for the same run that ended strictly before the source entry's
    ''' end time. When ContaScartiPerDistribuisci is True, each entry counts net of its defects.
    ''' Returns 0 when no earlier entry exists and -1 when the query fails, so a caller has to tell
    ''' -1 apart from a real total.
    ''' </summary>
    Private Function CalcQtaRilevPrecedenti(ByRef dbData As Odbc.OdbcConnection, ByVal objRilevOrigine As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre,
                                            ByVal ContaScartiPerDistribuisci As Boolean) As Decimal
        Try
            Dim QtaRilevPrecedenti As Decimal = 0
            Dim SQL As String = "SELECT "
            If ContaScartiPerDistribuisci = True Then
                SQL &= " SUM(QUANTITA-TOTALEDIFETTOSITA) AS QTA"
            Else
                SQL &= " SUM(QUANTITA) AS QTA"
            End If
            SQL &= " FROM dt_ordprz_ril"
            ' The end time is written in invariant culture as yyyy-MM-dd HH:mm:ss, so the literal
            ' does not change with the current culture's date format.
            SQL &= " WHERE DATAORAFINE<'" & objRilevOrigine.DataOraFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

            SQL &= " AND CHIAVEPROGRAMMA=" & objRilevOrigine.ChiaveProgramma
            ' Grouping on the single filtered key yields one row or none.
            SQL &= " GROUP BY CHIAVEPROGRAMMA"

            Dim l As OdbcCommand = New OdbcCommand(SQL, dbData)
            Dim ris As Object = l.ExecuteScalar

            ' With no rows ExecuteScalar returns Nothing, and a SUM over nulls gives DBNull.
            ' Either case leaves the total at 0.
            If ris IsNot Nothing AndAlso ris IsNot DBNull.Value Then QtaRilevPrecedenti = Decimal.Parse(ris)

            Return QtaRilevPrecedenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds a two-row intro table to the window. The first row holds an icon and the localized
    ''' explanation. The second row holds the product code, its description looked up in an_prod,
    ''' and the quantity and scrap still to distribute. N0 formatting shows whole numbers with group
    ''' separators, so fractional amounts appear rounded.
    ''' </summary>
    Private Sub GeneraWindowDistribuisciQuantitaProd_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As Odbc.OdbcConnection,
                                                                          RilevazioneOrigine As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre,
                                                                          ByVal QuantitaDaDistribuire As Decimal, ByVal QuantitaScartiDaDistribuire As Decimal)
        Try


            Dim Table As New Table()
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(100)
            ' Spanning two rows keeps the icon beside both rows, so the second row's single cell
            ' lines up under the explanation.
            Cell.RowSpan = 2
            Dim objIcon As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            objIcon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(objIcon)
            Row.Cells.Add(Cell)

            Cell = New TableCell()
            ' When a translation is missing, the key itself is shown as the text.
            If Language.ContainsKey("spiegazionedistribuisciquantitaprod") Then
                Cell.Text = Language("spiegazionedistribuisciquantitaprod")
            Else
                Cell.Text = "spiegazionedistribuisciquantitaprod"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Text = " Prod. <font color=#000>" & RilevazioneOrigine.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", RilevazioneOrigine.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "</font>"
            Cell.Text &= "<br> " & Language("quantitadadistribuire") & " <font color=#000>" & QuantitaDaDistribuire.ToString("N0") & " </font>"
            Cell.Text &= " Scarti <font color=#000>" & QuantitaScartiDaDistribuire.ToString("N0") & " </font>"
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one header row to the caller's table. The order label spans two columns and five
    ''' more cells follow, so the row covers seven columns. Missing translations fall back to the
    ''' key text.
    ''' </summary>
    Private Sub GeneraWindowDistribuisciQuantitaProd_Tabella_Header(ByRef Table As Table)
        Try
            Dim Row As New TableRow
            Row.CssClass = "HeaderRow"

            Dim HCell As New TableHeaderCell()
            If Language.ContainsKey("ordine") Then
                HCell.Text = Language("ordine")
            Else
                HCell.Text = "ordine"
            End If
            HCell.ColumnSpan = 2
            Row.Cells.Add(HCell)

            HCell = New TableHeaderCell()
            HCell.Width = Unit.Pixel(100)
            If Language.ContainsKey("dtproduzione") Then
                HCell.Text = Language("dtproduzione")
            Else
                HCell.Text = "dtproduzione"
            End If
            Row.Cells.Add(HCell)

            HCell = New TableHeaderCell()
            HCell.Width = Unit.Pixel(90)
            If Language.ContainsKey("qprogrammata") Then
                HCell.Text = Language("qprogrammata")
            Else
                HCell.Text = "qprogrammata"
            End If
            Row.Cells.Add(HCell)

            HCell = New TableHeaderCell()
            HCell.Width = Unit.Pixel(90)
            If Language.ContainsKey("qprodotta") Then
                HCell.Text = Language("qprodotta")
            Else
                HCell.Text = "qprodotta"
            End If
            Row.Cells.Add(HCell)

            HCell = New TableHeaderCell()
            HCell.Width = Unit.Pixel(90)
            If Language.ContainsKey("qprodotta") Then
                HCell.Text = Language("qprodotta")
            Else
                HCell.Text = "qprodotta"
            End If
            Row.Cells.Add(HCell)

            HCell = New TableHeaderCell()
            HCell.Width = Unit.Pixel(90)
            If Language.ContainsKey("qscarti") Then
                HCell.Text = Language("qscarti")
            Else
                HCell.Text = "qscarti"
            End If
            Row.Cells.Add(HCell)

            Table.Rows.Add(Row)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the posted distribution form and returns a message key. An empty string means the
    ''' posted fields account exactly for the source entry's quantity and scrap. at_quantita or
    ''' at_qscarti means a field is blank or a total does not match.
    ''' er_ControllaDatiDistribuisciQuantitaProd is returned on any exception, including failed
    ''' lookups and text that Decimal.Parse rejects.
    ''' </summary>
    Private Function ControllaDatiDistribuisciQuantitaProd() As String

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'recupero la rilevazione di origine
            Dim RilevazioneOrigine As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DBData, Request("chiaverilevazione"))
            ' Each lookup signals not-found with a key of zero or less. The thrown code only
            ' reaches the log, because the catch below replaces it with the generic error key.
            If RilevazioneOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
            Dim ProgrammaOrigine As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBData, RilevazioneOrigine.ChiaveProgramma)
            If ProgrammaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")
            Dim rigaOrdineCorrente As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, RilevazioneOrigine.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If rigaOrdineCorrente.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            'calcolo quante quantità e quanti scarti è possibile distribuire (tutto quello che è stato rilevato a partire dalla lavorazione inseruiuta manualmente, che è associata al programma di origine)
            Dim QtaDaDistribuire As Decimal = RilevazioneOrigine.Quantita
            Dim QtaScartiDaDistribuire As Decimal = RilevazioneOrigine.TotaleDifettosita
            ' A source entry with zero quantity makes this Decimal division throw, which ends in
            ' the generic error key.
            Dim ScartoPerUnita As Decimal = QtaScartiDaDistribuire / QtaDaDistribuire
            Dim QtaDaDistribuirePerScarti As Decimal = QtaDaDistribuire


            If RilevazioneOrigine.Chiave > 0 Then 'lavorazione iniziale
                ' The source run's own row is read first, under the field names
                ' qprodotta<order>_<run> and qscarti<order>_<run>. A blank field stops validation
                ' before any parsing. For example, 500 available and 200 entered here leaves 300
                ' for the other rows.
                If (Request("qprodotta" & RilevazioneOrigine.ChiaveOrdine & "_" & RilevazioneOrigine.ChiaveProgramma) & "").Trim = "" Then Return "at_quantita"
                Dim QtaProdDistribuita As Decimal = Decimal.Parse(Request("qprodotta" & RilevazioneOrigine.ChiaveOrdine & "_" & RilevazioneOrigine.ChiaveProgramma) & "")
                QtaDaDistribuire = QtaDaDistribuire - QtaProdDistribuita

                If (Request("qscarti" & RilevazioneOrigine.ChiaveOrdine & "_" & RilevazioneOrigine.ChiaveProgramma) & "").Trim = "" Then Return "at_qscarti"
                Dim QtaScartiDistribuita As Decimal = Decimal.Parse(Request("qscarti" & RilevazioneOrigine.ChiaveOrdine & "_" & RilevazioneOrigine.ChiaveProgramma) & "")
                QtaScartiDaDistribuire = QtaScartiDaDistribuire - QtaScartiDistribuita

            End If

            'tabella temporanea che identifica il passaggio fra le lavorazioni (se scarti lo identifica il terzista) 
            Dim ModalitaPassaggio As Boolean = False
            ' A line counts as a passage line when its code occurs anywhere in one of three
            ' parameter strings. IndexOf is a substring test, so a code that is part of a longer
            ' listed code also matches. The first test appends an empty string, so a missing line
            ' code does not reach IndexOf as Nothing.
            If ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTACONDOC") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTACONDOC").Trim.IndexOf(RilevazioneOrigine.LineaProduzione & "") <> -1 Then  'controllo se la linea di produzione gestisce le fasi di conto deposito quindi va considerate la qta prodotta  come in dt_ordprz.QUANTITA - dt_ordprz.QUANTITAPRODOTTA
                ModalitaPassaggio = True
            ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTA") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTA").Trim.IndexOf(RilevazioneOrigine.LineaProduzione) <> -1 Then  'controllo se la linea di produzione gestisce le fasi di esplosioni (strip/fustella) quindi va considerate la qta prodotta come in dt_ordprz.QUANTITA - dt_ordprz.QUANTITAPRODOTTA
                ModalitaPassaggio = True
            ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOCONTASCARTI") AndAlso ListaParametri("ELCOLINEAVERSAMENTOCONTASCARTI").Trim.IndexOf(RilevazioneOrigine.LineaProduzione) <> -1 Then
                ModalitaPassaggio = True
            End If

            ' qta totale in stato non finito
            Dim SQL As String = "SELECT dt_ordprz.CHIAVE as CHIAVEORDINE,dt_ordprz.NUMEROORDINE,dt_ordprz.DATAORDINE,dt_ordprz.STATOORDINE,dt_ordprz.CODICEPRODOTTO,dt_ordprz.DATACONSEGNARICHIESTA,dt_ordprz.QUANTITA as QUANTITAORDINE,"
            SQL &= "dt_ordprz_prog.CHIAVE as CHIAVEPROGRAMMA,dt_ordprz_prog.DATAINIZIO,dt_ordprz_prog.QUANTITA as QUANTITAPROGRAMMA,dt_ordprz_prog.IMPIANTO,dt_ordprz_prog.STATOPROGRAMMA,"
            ' On passage lines, produced amounts are taken net of scrap. An order with 1000
            ' produced and 50 scrap counts as 950, both in these columns and in the open-quantity
            ' filters below.
            If ModalitaPassaggio = True Then
                SQL &= "(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) as QUANTITAPRODOTTAORDINE,"
                SQL &= "(dt_ordprz_prog.QUANTITAPRODOTTA - dt_ordprz_prog.QUANTITASCARTI) as QUANTITAPRODOTTAPROGRAMMA"
            Else
                SQL &= "dt_ordprz.QUANTITAPRODOTTA as QUANTITAPRODOTTAORDINE,"
                SQL &= "dt_ordprz_prog.QUANTITAPRODOTTA as QUANTITAPRODOTTAPROGRAMMA"
            End If
            SQL &= " FROM dt_ordprz inner join dt_ordprz_prog ON dt_ordprz_prog.CHIAVEORDINE=dt_ordprz.CHIAVE"
            SQL &= " WHERE  dt_ordprz.CODICEPRODOTTO=? AND dt_ordprz.LINEAPRODUZIONE=?"
            If ModalitaPassaggio = True Then
                ' Only runs not in state F that still have quantity left are listed. Their orders
                ' must also be open, except the source order, which is kept even when it is
                ' complete so that its other runs still appear.
                SQL &= " AND dt_ordprz_prog.QUANTITA>(dt_ordprz_prog.QUANTITAPRODOTTA - dt_ordprz_prog.QUANTITASCARTI) AND dt_ordprz_prog.STATOPROGRAMMA<>'F'"
                SQL &= " AND ((dt_ordprz.QUANTITA>(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) AND dt_ordprz.STATOORDINE<>'F') OR dt_ordprz.CHIAVE=" & RilevazioneOrigine.ChiaveOrdine & ")"
            Else
                SQL &= " AND dt_ordprz_prog.QUANTITA>dt_ordprz_prog.QUANTITAPRODOTTA AND dt_ordprz_prog.STATOPROGRAMMA<>'F'"
                SQL &= " AND ((dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPRODOTTA AND dt_ordprz.STATOORDINE<>'F') OR dt_ordprz.CHIAVE=" & RilevazioneOrigine.ChiaveOrdine & ")"
            End If
            SQL &= " ORDER BY dt_ordprz_prog.DATAINIZIO,dt_ordprz.DATACONSEGNARICHIESTA"
            Dim ObjDatAdapt As New OdbcDataAdapter(SQL, DBData)
            ' ODBC binds ? placeholders by position, so the product code must be added before the
            ' production line.
            ObjDatAdapt.SelectCommand.Parameters.AddWithValue("@CODICEPRODOTTO", RilevazioneOrigine.CodiceProdotto & "")
            ObjDatAdapt.SelectCommand.Parameters.AddWithValue("@LINEAPRODUZIONE", RilevazioneOrigine.LineaProduzione & "")
            Dim ObjDatTable As New DataTable()
            ObjDatAdapt.Fill(ObjDatTable)

            ' Fill has already loaded every row into memory, so the loop reads from the DataTable
            ' rather than from the open connection.
            Dim ObjReader As System.Data.IDataReader = ObjDatTable.CreateDataReader

            While ObjReader.Read
                ' The source run was already subtracted above, so it is skipped here to avoid
                ' counting its fields twice.
                If CLng(ObjReader("CHIAVEPROGRAMMA")) = RilevazioneOrigine.ChiaveProgramma Then Continue While
                ' Each listed run needs both fields posted. The first blank one returns at once,
                ' leaving later rows unchecked.
                If (Request("qprodotta" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "").Trim = "" Then Return "at_quantita"
                Dim QtaProdDistribuita As Decimal = Decimal.Parse(Request("qprodotta" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "")
                QtaDaDistribuire = QtaDaDistribuire - QtaProdDistribuita

                If (Request("qscarti" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "").Trim = "" Then Return "at_qscarti"
                Dim QtaScartiDistribuita As Decimal = Decimal.Parse(Request("qscarti" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "")
                QtaScartiDaDistribuire = QtaScartiDaDistribuire - QtaScartiDistribuita
            End While
            ObjReader.Close()

            'ordini in stato non finito senza programmi in corso
            SQL = "SELECT dt_ordprz.CHIAVE as CHIAVEORDINE,dt_ordprz.NUMEROORDINE,dt_ordprz.DATAORDINE,dt_ordprz.STATOORDINE,dt_ordprz.CODICEPRODOTTO,dt_ordprz.DATACONSEGNARICHIESTA,dt_ordprz.QUANTITA as QUANTITAORDINE,"
            If ModalitaPassaggio = True Then
                SQL &= "(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) as QUANTITAPRODOTTAORDINE,"
            Else
                SQL &= "dt_ordprz.QUANTITAPRODOTTA as QUANTITAPRODOTTAORDINE,"
            End If
            ' Orders in this list come back with run key 0, so their form fields are named
            ' qprodotta<order>_0 and qscarti<order>_0. The work centre is inlined as a literal
            ' with single quotes doubled.
            SQL &= "0 as CHIAVEPROGRAMMA,0 AS DATAINIZIO,0 as QUANTITAPROGRAMMA,0 as QUANTITAPRODOTTAPROGRAMMA,'" & (RilevazioneOrigine.CentroDiLavoro & "").Replace("'", "''") & "' AS IMPIANTO"
            SQL &= " FROM dt_ordprz"
            SQL &= " WHERE dt_ordprz.CODICEPRODOTTO=? AND dt_ordprz.LINEAPRODUZIONE=?"
            If ModalitaPassaggio = True Then
                ' Only orders whose quantity is not yet fully programmed are listed. The OR branch
                ' adds the source order under the same programming condition, even when its
                ' production already covers its quantity.
                SQL &= " AND ((dt_ordprz.QUANTITA>(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) AND dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F')"
            Else
                SQL &= " AND ((dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPRODOTTA AND dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F')"
            End If
            SQL &= " OR (dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F' AND dt_ordprz.CHIAVE=" & RilevazioneOrigine.ChiaveOrdine & "))"  'per prendere anche l'ordine del programma di origine
            SQL &= " ORDER BY dt_ordprz.DATACONSEGNARICHIESTA"
            ObjDatAdapt = New OdbcDataAdapter(SQL, DBData)
            ObjDatAdapt.SelectCommand.Parameters.AddWithValue("@CODICEPRODOTTO", RilevazioneOrigine.CodiceProdotto & "")
            ObjDatAdapt.SelectCommand.Parameters.AddWithValue("@LINEAPRODUZIONE", RilevazioneOrigine.LineaProduzione & "")
            Dim ObjDatTable1 As New DataTable()
            ObjDatAdapt.Fill(ObjDatTable1)

            ObjReader = ObjDatTable1.CreateDataReader

            While ObjReader.Read
                ' Same rule as the run list: both fields are required, and each parsed value is
                ' subtracted from the remaining totals.
                If (Request("qprodotta" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "").Trim = "" Then Return "at_quantita"
                Dim QtaProdDistribuita As Decimal = Decimal.Parse(Request("qprodotta" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "")
                QtaDaDistribuire = QtaDaDistribuire - QtaProdDistribuita

                If (Request("qscarti" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "").Trim = "" Then Return "at_qscarti"
                Dim QtaScartiDistribuita As Decimal = Decimal.Parse(Request("qscarti" & ObjReader("CHIAVEORDINE") & "_" & ObjReader("CHIAVEPROGRAMMA")) & "")
                QtaScartiDaDistribuire = QtaScartiDaDistribuire - QtaScartiDistribuita
            End While
            ObjReader.Close()

            ' Whatever is left after subtracting the source run's entry and every listed row must
            ' be zero. For example, 500 available with entries of 300 and 150 leaves 50,
            ' so at_quantita is returned.
            If QtaDaDistribuire <> 0 Then Return "at_quantita" 'la quanità inserita è diversa da quella disponibile
            ' Scrap follows the same rule: 40 scrap available with 25 and 10 entered leaves 5, so
            ' at_qscarti is returned.
            If QtaScartiDaDistribuire <> 0 Then Return "at_qscarti" 'gli scarti inseriti sono diversi da quella disponibile

            DBData.Close()
            ' An empty string is the success result; any other value is a message key.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiDistribuisciQuantitaProd"
        Finally
            ' The early returns for blank or mismatched fields skip the Close above, so this block
            ' is what closes the connection on those paths and after exceptions.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
