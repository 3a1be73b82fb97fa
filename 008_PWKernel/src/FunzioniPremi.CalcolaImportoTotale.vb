' Selects the invoices that fall under a rebate, totals their taxable amounts, and rewrites the
' rebate's KFATT filter that stores its invoice key list. Each public operation has up to three
' overloads: one opens its own connection from Login.DBAziendaString, one passes Nothing as the
' transaction, and the last does the work on the given connection and transaction. The invoice
' queries are built from the rebate's validity dates, the date column chosen by its competenza,
' the sales causali not excluded from rebates, a fixed set of line types and the SQL returned by
' CreaSQLWhere. Errors are logged through Utility.LogRecord and reported to the caller as False,
' Nothing or Integer.MinValue instead of being thrown.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniPremi


    ''' <summary>
    ''' Rewrites the rebate's filters so that the KFATT filter holds the updated invoice key list.
    ''' Includi adds the keys in listaChiavi. Escludi keeps the stored keys that are not listed
    ''' in listaChiavi. Returns False on any failure.
    ''' </summary>
    Public Function ModificaListaFatture(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal kPremio As Integer, ByVal listaChiavi As String, ByVal Modalita As Modalita) As Boolean
        Try
            ' A rebate whose Chiave is zero or negative is treated as not found, and the method
            ' fails before touching any filter.
            Dim prem As Premio = RecuperaPremio(DBData, DBDataTran, kPremio)
            If prem.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPremio_" & kPremio)
            End If

            ' An empty list is accepted, but Nothing sends control to the Else branch below, which
            ' throws and makes the method return False.
            Dim listaKFatt As ArrayList = RecuperaListaKFattureCalcolo(DBData, DBDataTran, prem.Chiave)
            Dim listaKFattString As String = ""
            If listaKFatt IsNot Nothing Then
                Dim keyFatt As String
                Dim filtriOriginali As Hashtable
                Select Case Modalita
                    Case Modalita.Includi
                        ' Entries that do not parse as Long are skipped, and the rest are
                        ' normalised to invariant digits, so " 0012" is stored as "12".
                        ' ArrayList.Contains matches only elements equal to that string, so a
                        ' stored key counts as a duplicate only if it is held as the same string.
                        For Each keyFatt In listaChiavi.Split(",")
                            Dim chiaveNumerica As Long
                            If Not Long.TryParse(keyFatt.Trim, chiaveNumerica) Then
                                Continue For
                            End If
                            keyFatt = chiaveNumerica.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            If Not listaKFatt.Contains(keyFatt) Then
                                listaKFatt.Add(keyFatt)
                            End If

                        Next
                        ' Example: stored keys 5 and 7 with listaChiavi "7, 9,x" gives "5,7,9,".
                        ' The trailing comma is removed further down.
                        For Each kFatt As Object In listaKFatt
                            listaKFattString &= kFatt & ","
                        Next
                    ' Example: stored keys 5, 7 and 9 with listaChiavi "7" gives "5,9". Stored
                    ' keys are only trimmed, not normalised, so a stored "007" is not removed by
                    ' "7". With any other Modalita the string stays empty.
                    Case Modalita.Escludi
                        Dim chiaviEscluse As New List(Of String)
                        For Each keyFatt In listaChiavi.Split(",")
                            Dim chiaveEsclusa As Long
                            If Long.TryParse(keyFatt.Trim, chiaveEsclusa) Then
                                chiaviEscluse.Add(chiaveEsclusa.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            End If
                        Next
                        For Each kFatt As Object In listaKFatt
                            If Not chiaviEscluse.Contains((kFatt & "").Trim) Then
                                listaKFattString &= kFatt & ","
                            End If
                        Next
                End Select
                ' TrimEnd removes every trailing comma, not just the last one.
                If listaKFattString.EndsWith(",") Then
                    listaKFattString = listaKFattString.TrimEnd(",")
                End If
                ' The filters are read before they are deleted, because the delete-then-reinsert
                ' sequence below rebuilds the whole set from this snapshot.
                filtriOriginali = RecuperaFiltriPremio(DBData, DBDataTran, prem.Chiave, "")

                If Not EliminaFiltriPremio(DBData, DBDataTran, prem.Chiave, "") Then
                    Throw New Exception("er_EliminaFiltriPremio_" & prem.Chiave)
                End If

                ' Every filter except KFATT is written back unchanged, and KFATT is written back
                ' with the new list as Valore1. If the rebate has no KFATT filter, the new list is
                ' not stored at all. Hashtable.Values has no defined order, so reinsertion order
                ' can differ from the original.
                For Each filtro As FiltroPremio In filtriOriginali.Values
                    If (filtro.Campo & "").Trim <> "KFATT" Then
                        If Not InserisciFiltriPremio(DBData, DBDataTran, prem.Chiave, filtro.Campo, filtro.Valore1, filtro.Valore2, filtro.Modalita) Then
                            Throw New Exception("er_InserisciFiltriPremio_" & filtro.Campo & "_" & prem.Chiave)
                        End If
                    Else
                        If Not InserisciFiltriPremio(DBData, DBDataTran, prem.Chiave, filtro.Campo, listaKFattString, filtro.Valore2, filtro.Modalita) Then
                            Throw New Exception("er_InserisciFiltriPremio_" & filtro.Campo & "_" & prem.Chiave)
                        End If
                    End If


                Next
                Return True
            Else
                Throw New Exception("er_RecuperaListaKFattureCalcolo_" & prem.Chiave)
            End If

        Catch ex As Exception
            ' Nothing is rolled back here: if a failure happens after the delete, the rebate is
            ' left with partly rewritten filters until the owner of DBDataTran rolls back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens a dedicated connection and returns Nothing on any error. The Finally block closes the
    ''' connection if the delegated call threw before the explicit Close.
    ''' </summary>
    Public Function RecuperaFatturePerCalcolo(ByVal KPremio As Integer, ByVal hashFiltri As Hashtable, Optional ByVal DataLastJob As Date = #12:00:00 AM#) As ArrayList
        Dim DBData As New OdbcConnection()

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim lista As ArrayList = RecuperaFatturePerCalcolo(DBData, KPremio, hashFiltri, DataLastJob)

            DBData.Close()

            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' With no transaction, the commands in the full overload are created without one.
    ''' </summary>
    Public Function RecuperaFatturePerCalcolo(ByRef DBData As OdbcConnection, ByVal KPremio As Integer, ByVal hashFiltri As Hashtable, Optional ByVal DataLastJob As Date = #12:00:00 AM#) As ArrayList
        Try

            Return RecuperaFatturePerCalcolo(DBData, Nothing, KPremio, hashFiltri, DataLastJob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct invoice keys that match the rebate. When DataLastJob is given, it also
    ''' returns invoices created since that date that pass every filter except KFATT.
    ''' </summary>
    Public Function RecuperaFatturePerCalcolo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal hashFiltri As Hashtable, Optional ByVal DataLastJob As Date = #12:00:00 AM#) As ArrayList
        Try
            'determinazione della data di competenza del premio

            Dim prem As Premio = RecuperaPremio(DBData, DBDataTran, KPremio)

            If prem.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPremio_" & KPremio)
            End If

            ' The competenza decides whether the validity range is applied to DATACOMPETENZA or
            ' DATAFATTURA.
            Dim competenza As CompetenzaPremio = RecuperaCompetenza(DBData, DBDataTran, KPremio)

            If competenza.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCompetenza_" & KPremio)
            End If

            ' Lists the codes of the active sales causali of the current company, or of no
            ' company, that are not flagged ESCLUDIDAPREMI.
            Dim sqlCausali As String = "SELECT CODICE FROM an_causaliven WHERE " _
                                        & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND" _
                                        & " (STATO IS NULL OR STATO = '') AND" _
                                        & " ESCLUDIDAPREMI = 0 "


            ' Lists the active expense item codes flagged CONSIDERAINSTATISTICHE, which lets stock
            ' articles with such a code count as expense lines.
            Dim sqlVoci As String = "SELECT DISTINCT CODICE FROM an_vocidispesa WHERE " _
                                        & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND" _
                                        & " (STATO IS NULL OR STATO = '') AND" _
                                        & " CONSIDERAINSTATISTICHE='true'"

            Dim SqlDoc As String = "SELECT DISTINCT CHIAVEFATTURA" _
                                        & " FROM vl_fatven_prod"
            SqlDoc += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND" _
                                        & " (STATO IS NULL OR STATO = '')"

            ' If DataCalcolo is neither value, no date restriction is added and the validity dates
            ' are ignored.
            Select Case competenza.DataCalcolo
                Case DataCalcoloPremio.DataCompetenza
                    SqlDoc += " AND DATACOMPETENZA >= " & prem.ValiditaDa
                    SqlDoc += " AND DATACOMPETENZA <= " & prem.ValiditaA

                Case DataCalcoloPremio.DataFattura
                    SqlDoc += " AND DATAFATTURA >= " & prem.ValiditaDa
                    SqlDoc += " AND DATAFATTURA <= " & prem.ValiditaA

            End Select
            ' Free goods lines are excluded from the rebate.
            SqlDoc += " AND OMAGGIO = 0"
            ''include articoli di magazzino con voci della tabella an_vocidispesa, consideraInStatistiche=true
            SqlDoc += " AND CAUSALE IN (" & sqlCausali & ")"
            ' Only expense items, the qualifying articles, footer lines and RowHeader lines are
            ' considered. Other line types never match.
            SqlDoc += " AND ("
            SqlDoc += "    (TIPORIGA = '" & TipoRiga.VoceDiSpesa & "')"
            SqlDoc += " OR (TIPORIGA = '" & TipoRiga.Articolo & "' AND CODICEARTICOLO IN(" & sqlVoci & "))"
            SqlDoc += " OR (TIPORIGA = '" & TipoRiga.Piede & "')"
            SqlDoc += " OR (TIPORIGA = '" & TipoRiga.RowHeader & "')"
            SqlDoc += ")"
            Dim sqlFiltri As String = CreaSQLWhere(prem, hashFiltri)

            ' An empty result from CreaSQLWhere is treated as an error, so the query is never run
            ' without the rebate filters.
            If (sqlFiltri & "").Trim = "" Then
                Throw New Exception("er_CreaSQLWhere")
            End If

            'considera anche le fatture create dopo il calcolo dell'ultimo lotto
            If DataLastJob <> Nothing Then
                'RECUPERA I FILTRI MA SENZA KFATT CHE SONO AGGIUNI IN PIù
                Dim copiaHashFiltri As Hashtable = hashFiltri.Clone()
                ' Clone makes a shallow copy, so removing KFATT here leaves the caller's hashtable
                ' unchanged.
                copiaHashFiltri.Remove("KFATT")
                Dim filtriCancellate As String = CreaSQLWhere(prem, copiaHashFiltri)
                If (filtriCancellate & "").Trim = "" Then
                    Throw New Exception("er_CreaSQLWhere_Copia")
                End If
                ''AGGIUNGE FILTRI PER LE FATTURE CREATE DOPO L'ULTIMO LOTTO
                SqlDoc += " AND ((DATACREAZIONE >= '" + DataLastJob.ToSQLDate + "'"
                If filtriCancellate.IsNotEmpty Then
                    SqlDoc += filtriCancellate
                End If
                ''AGGIUNGE FILTRI PER LE FATTURE DELL'ULTIMO LOTTO
                If sqlFiltri.IsNotEmpty Then
                    SqlDoc = SqlDoc & ") OR ("
                    ' The leading " AND " is removed because this text now follows an opening
                    ' parenthesis, where it would be invalid SQL.
                    If sqlFiltri.StartsWith(" AND ") Then
                        sqlFiltri = sqlFiltri.Substring(5)
                    End If
                    SqlDoc = SqlDoc & sqlFiltri
                End If
                SqlDoc = SqlDoc & "))"

            Else
                SqlDoc = SqlDoc & sqlFiltri
            End If

            Dim comandoDocumenti As OdbcCommand = Nothing

            If DBDataTran IsNot Nothing Then
                comandoDocumenti = New OdbcCommand(SqlDoc, DBData, DBDataTran)
            Else
                comandoDocumenti = New OdbcCommand(SqlDoc, DBData)
            End If
            ' ODBC binds '?' placeholders by position and ignores the names. The order must follow
            ' the placeholders in the text: the outer DITTA, then the causali subquery, then the
            ' voci subquery. This works only if the text from CreaSQLWhere adds no placeholders.
            comandoDocumenti.Parameters.AddWithValue("@DittaDoc", Login.Azienda & "")
            comandoDocumenti.Parameters.AddWithValue("@DittaCausali", Login.Azienda & "")
            comandoDocumenti.Parameters.AddWithValue("@DittaVoci", Login.Azienda & "")

            Dim dataAdapterDocumenti As New OdbcDataAdapter(comandoDocumenti)
            Dim DataTableDocumenti As New DataTable

            dataAdapterDocumenti.Fill(DataTableDocumenti)

            ' The query uses DISTINCT, so each invoice key appears once. Keys keep the type of the
            ' column value rather than being converted to strings.
            Dim cursorDocumenti As IEnumerator(Of DataRow) = DataTableDocumenti.Rows.GetEnumerator

            Dim listaKFatt As New ArrayList

            While cursorDocumenti.MoveNext

                listaKFatt.Add(cursorDocumenti.Current("CHIAVEFATTURA"))

            End While
            Return listaKFatt
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Integer.MinValue is the error sentinel, returned as the Decimal -2147483648, so callers must
    ''' compare against it rather than treat it as a real total.
    ''' </summary>
    Public Function CalcolaImportoTotalePremio(ByVal KPremio As Integer, ByVal hashFiltri As Hashtable, ByVal ConsideraScontiPag As Boolean) As Decimal
        Dim DBData As New OdbcConnection()

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim lista As Decimal = CalcolaImportoTotalePremio(DBData, KPremio, hashFiltri, ConsideraScontiPag)

            DBData.Close()

            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction to the full overload.
    ''' </summary>
    Public Function CalcolaImportoTotalePremio(ByRef DBData As OdbcConnection, ByVal KPremio As Integer, ByVal hashFiltri As Hashtable, ByVal ConsideraScontiPag As Boolean) As Decimal
        Try

            Return CalcolaImportoTotalePremio(DBData, Nothing, KPremio, hashFiltri, ConsideraScontiPag)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Sums the taxable amount of the matching lines, but only for the invoices in the rebate's
    ''' stored calculation list. Credit notes are subtracted.
    ''' </summary>
    Public Function CalcolaImportoTotalePremio(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal hashFiltri As Hashtable, ByVal ConsideraScontiPag As Boolean) As Decimal
        Try
            Dim funzAnag As New FunzioniAnagrafiche(Login)

            ' Caches each causale by its code for the length of this call, so each code is looked
            ' up once however many lines use it.
            Dim hashCausali As New Hashtable

            'determinazione della data di competenza del premio
            Dim prem As Premio = RecuperaPremio(DBData, DBDataTran, KPremio)
            If prem.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPremio_" & KPremio)
            End If
            Dim competenza As CompetenzaPremio = RecuperaCompetenza(DBData, DBDataTran, KPremio)

            If competenza.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCompetenza_" & KPremio)
            End If
            Dim imponibileTotale As Decimal = 0
            Dim sqlCausali As String = "SELECT CODICE FROM an_causaliven WHERE " _
                                        & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND" _
                                        & " (STATO IS NULL OR STATO = '') AND" _
                                        & " ESCLUDIDAPREMI = 0"


            Dim sqlVoci As String = "SELECT DISTINCT CODICE FROM an_vocidispesa WHERE " _
                                        & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND" _
                                        & " (STATO IS NULL OR STATO = '') AND" _
                                        & " CONSIDERAINSTATISTICHE='true'"
            ' If the stored list is Nothing or empty, no query runs and the total is 0.
            Dim kfattCalcolo As ArrayList = RecuperaListaKFattureCalcolo(DBData, DBDataTran, prem.Chiave)
            If kfattCalcolo IsNot Nothing AndAlso kfattCalcolo.Count > 0 Then
                ' No DISTINCT here, because every matching line contributes its own amount.
                Dim SqlDoc As String = "SELECT CHIAVEFATTURA, CAUSALE, VATOT"
                ' When payment discounts are not considered, VASCONTOPAG is not selected, and
                ' VaScontoPag keeps the value of a newly created RigaFattura.
                If ConsideraScontiPag Then
                    SqlDoc += " , VASCONTOPAG"
                End If
                SqlDoc += " FROM vl_fatven_prod"

                SqlDoc += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" _
                                        & " AND (STATO IS NULL OR STATO = '')"
                Select Case competenza.DataCalcolo
                    Case DataCalcoloPremio.DataCompetenza
                        SqlDoc += " AND DATACOMPETENZA >= " & prem.ValiditaDa
                        SqlDoc += " AND DATACOMPETENZA <= " & prem.ValiditaA

                    Case DataCalcoloPremio.DataFattura
                        SqlDoc += " AND DATAFATTURA >= " & prem.ValiditaDa
                        SqlDoc += " AND DATAFATTURA <= " & prem.ValiditaA

                End Select
                ''include articoli di magazzino con voci della tabella an_vocidispesa, consideraInStatistiche=true
                SqlDoc += " AND OMAGGIO = 0"
                SqlDoc += " AND CAUSALE IN (" & sqlCausali & ")"
                SqlDoc += " AND ("
                SqlDoc += "    (TIPORIGA = '" & TipoRiga.VoceDiSpesa & "')"
                SqlDoc += " OR (TIPORIGA = '" & TipoRiga.Articolo & "' AND CODICEARTICOLO IN(" & sqlVoci & "))"
                SqlDoc += " OR (TIPORIGA = '" & TipoRiga.Piede & "')"
                SqlDoc += " OR (TIPORIGA = '" & TipoRiga.RowHeader & "')"
                SqlDoc += ")"
                Dim chiaviFattura As New List(Of String)
                For Each kFatt As Object In kfattCalcolo
                    ' Each stored key goes through Int64 and back to invariant text, so only
                    ' numeric keys reach the IN list. A non-numeric key throws, and the method
                    ' returns Integer.MinValue.
                    chiaviFattura.Add(Convert.ToInt64(kFatt, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
                Next
                SqlDoc += " AND CHIAVEFATTURA IN (" & String.Join(",", chiaviFattura) & ")"

                Dim sqlFiltri As String = CreaSQLWhere(prem, hashFiltri)
                If (sqlFiltri & "").Trim = "" Then
                    Throw New Exception("er_CreaSQLWhere")
                End If

                ' Unlike the invoice selection, there is no DataLastJob branch here: the total
                ' covers only the stored invoice keys combined with all filters, KFATT included.
                SqlDoc = SqlDoc & sqlFiltri

                Dim cmdData As OdbcCommand = Nothing
                If DBDataTran IsNot Nothing Then
                    cmdData = New OdbcCommand(SqlDoc, DBData, DBDataTran)
                Else
                    cmdData = New OdbcCommand(SqlDoc, DBData)
                End If
                ' The parameters are in positional order, matching the outer DITTA, the causali
                ' subquery and the voci subquery, as in the invoice selection.
                cmdData.Parameters.AddWithValue("@DittaDoc", Login.Azienda & "")
                cmdData.Parameters.AddWithValue("@DittaCausali", Login.Azienda & "")
                cmdData.Parameters.AddWithValue("@DittaVoci", Login.Azienda & "")
                Dim adpData As New OdbcDataAdapter(cmdData)
                Dim TabData As New DataTable
                adpData.Fill(TabData)
                Dim CursData As IEnumerator(Of DataRow) = TabData.Rows.GetEnumerator

                Dim causali As FunzioniAnagrafiche.CausaleVendita = Nothing
                Dim riga As FunzioniFattureVendita.RigaFattura = Nothing
                While CursData.MoveNext
                    riga = New FunzioniFattureVendita.RigaFattura
                    riga.ChiaveFattura = CursData.Current("CHIAVEFATTURA")
                    riga.VaTot = CursData.Current("VATOT")
                    If ConsideraScontiPag Then
                        riga.VaScontoPag = CursData.Current("VASCONTOPAG")
                    End If
                    ' Credit note lines have both amounts negated before summing. Example: VATOT
                    ' 100.005 and VASCONTOPAG 2 become -100.005 and -2, and the line adds -100.01
                    ' - (-2.00) = -98.01.
                    If hashCausali.ContainsKey(CursData.Current("CAUSALE")) Then
                        causali = hashCausali(CursData.Current("CAUSALE"))
                        If causali.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            riga.VaTot *= -1
                            riga.VaScontoPag *= -1
                        End If
                    Else
                        causali = funzAnag.RecuperaCausaleVendita(DBData, DBDataTran, CursData.Current("CAUSALE") & "")
                        ' A causale that the lookup returns with an empty code aborts the whole
                        ' total rather than skipping the line.
                        If (causali.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaCausaleVendita_" & CursData.Current("CAUSALE"))
                        End If
                        If causali.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            riga.VaTot *= -1
                            riga.VaScontoPag *= -1
                        End If

                        hashCausali.Add(CursData.Current("CAUSALE"), causali)
                    End If
                    ' Each amount is rounded to two decimals away from zero before it is added, so
                    ' the total is a sum of rounded line values and not a rounded sum.
                    imponibileTotale += Math.Round(riga.VaTot, 2, MidpointRounding.AwayFromZero) - Math.Round(riga.VaScontoPag, 2, MidpointRounding.AwayFromZero)

                End While
            End If
            Return imponibileTotale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and returns Nothing on error. listaRighe is passed by reference
    ''' down to the transaction overload, so whatever that overload assigns reaches the caller.
    ''' </summary>
    Public Function RecuperaDettaglioFatturaCalcolo(ByVal KPremio As Integer, ByVal KFatt As Integer, ByRef listaRighe As ArrayList, ByVal hashFiltri As Hashtable, ByVal ConsideraScontiPag As Boolean) As FunzioniFattureVendita.TestataFatturaVendita
        Dim DBData As New OdbcConnection()

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim testata As FunzioniFattureVendita.TestataFatturaVendita = RecuperaDettaglioFatturaCalcolo(DBData, KPremio, KFatt, listaRighe, hashFiltri, ConsideraScontiPag)

            DBData.Close()

            Return testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction and forwards listaRighe by reference.
    ''' </summary>
    Public Function RecuperaDettaglioFatturaCalcolo(ByRef DBData As OdbcConnection, ByVal KPremio As Integer, ByVal KFatt As Integer, ByRef listaRighe As ArrayList, ByVal hashFiltri As Hashtable, ByVal ConsideraScontiPag As Boolean) As FunzioniFattureVendita.TestataFatturaVendita
        Try

            Return RecuperaDettaglioFatturaCalcolo(DBData, Nothing, KPremio, KFatt, listaRighe, hashFiltri, ConsideraScontiPag)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


End Class
