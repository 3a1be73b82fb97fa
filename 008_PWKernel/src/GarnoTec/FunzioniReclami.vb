' Computes, stores and deletes the cost breakdown of a claim in dt_reclami_cost, and works out
' which warehouse supplies its unit costs. Most operations come in overloads. The short ones open
' their own company connection and delegate; the long ones take the caller's connection and
' transaction and never commit. The cost calculation loads the claim, its type and its outcome,
' and resolves the cost warehouse from the DDT header's warehouse. It then reads unit costs for
' the product and its components, totals them, and updates or inserts the row. Failures are logged
' through Utility.LogRecord and become False, Nothing or an empty string instead of propagating.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Web
Namespace Global.PWKernel
Partial Public Class FunzioniReclami

#Region "Reclami"
#Region "Costi"
#Region "Modifica Costi"
    ''' <summary>
    ''' Overwrites every cost column of one dt_reclami_cost row inside the caller's transaction. It
    ''' does not commit, so the caller decides whether the change stands. It returns True only when
    ''' exactly one row was updated. A missing key, or a company filter that excludes the row,
    ''' raises an internal exception that is logged and turned into False.
    ''' </summary>
    Function ModificaCostiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, CostoFisso As Decimal, CostoMateriePrime As Decimal, CostoLavorazione As Decimal, CostoTrasporto As Decimal, CostoImballo As Decimal, AccreditoACliente As Decimal, CostoStandard As Decimal, CostoDistintaBase As Decimal, AltriCosti As Decimal, TotCosti As Decimal, Nota As String, DataCompilazione As Integer, UserCompilazione As String) As Boolean
        Try
            Dim ComandoSql As String = "UPDATE dt_reclami_cost SET"
            ComandoSql = ComandoSql & " PWDATA=CURRENT_TIMESTAMP,"
            ComandoSql = ComandoSql & " PWUTENTE='" & Login.Utente & "',"
            ComandoSql = ComandoSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Each amount is rounded to 6 decimals. Any comma is then replaced with a dot so the
            ' SQL literal parses whatever the current culture is. For example, 12.3456789 rounds
            ' to 12.345679; under a comma culture it prints as "12,345679" and is sent as
            ' 12.345679.
            ComandoSql = ComandoSql & " COSTOFISSO=" & Math.Round(CostoFisso, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " COSTOMATERIEPRIME=" & Math.Round(CostoMateriePrime, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " COSTOLAVORAZIONE=" & Math.Round(CostoLavorazione, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " COSTOTRASPORTO=" & Math.Round(CostoTrasporto, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " COSTOIMBALLO=" & Math.Round(CostoImballo, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " ACCREDITOACLIENTE=" & Math.Round(AccreditoACliente, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " COSTOSTANDARD=" & Math.Round(CostoStandard, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " COSTODISTINTABASE=" & Math.Round(CostoDistintaBase, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " ALTRICOSTI=" & Math.Round(AltriCosti, 6).ToString.Replace(",", ".") & ","
            ComandoSql = ComandoSql & " TOTCOSTI=" & Math.Round(TotCosti, 6).ToString.Replace(",", ".") & ","
            ' A Nothing note or user is treated as an empty string before ValidateString filters
            ' it. The result is then embedded between single quotes.
            ComandoSql = ComandoSql & " NOTA='" & Utility.ValidateString(If(Nota, ""), TelnoVan.TelnoVan.MatchType.SoloNumeriELetterE_) & "',"
            ComandoSql = ComandoSql & " USERCOMPILAZIONE='" & Utility.ValidateString(If(UserCompilazione, ""), TelnoVan.TelnoVan.MatchType.SoloNumeriELetterE_) & "',"
            ' DataCompilazione is an integer and is written unquoted. CalcolaCostiReclamo fills it
            ' with a yyyyMMdd value such as 20240315.
            ComandoSql = ComandoSql & " DATACOMPILAZIONE=" & DataCompilazione
            ComandoSql = ComandoSql & " WHERE CHIAVE=" & Chiave
            ' When UsaDittaNuovo is set, only rows with no company or with the logged-in company
            ' can match. A row that belongs to another company therefore counts as not found.
            If UsaDittaNuovo Then
                ComandoSql = ComandoSql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim DBCmd As New OdbcCommand(ComandoSql, DBdata, DBdataTran)
            Dim NumeroRecordModificati As Integer = DBCmd.ExecuteNonQuery
            ' Exactly one affected row is required. Both zero rows and several rows with the same
            ' CHIAVE are treated as failures.
            If NumeroRecordModificati <> 1 Then
                Throw New Exception("er_ModificaCostiReclamo_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Elimina Costi"
    ''' <summary>
    ''' Standalone delete: it opens a company connection and starts its own transaction. It commits
    ''' only if the transactional overload reports success, and otherwise rolls back. The Finally
    ''' block closes the connection on every path.
    ''' </summary>
    Function EliminaCostiReclamo(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' A False result is turned into an exception so that the shared Catch performs the
            ' rollback.
            If Not EliminaCostiReclamo(DBData, DBDataTran, Chiave) Then
                Throw New Exception("Er_Delete")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the cost row by key within the caller's transaction, using the same company filter
    ''' as the update. The caller owns the commit or rollback.
    ''' </summary>
    Function EliminaCostiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim condWhere As New Specialized.StringCollection()
            condWhere.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then
                condWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If

            ' The conditions collected above are passed to Utility.DeleteRecord for
            ' dt_reclami_cost. The count it returns decides success.
            Dim Record_Eliminati As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_cost", condWhere, True)

            ' Success requires exactly one deleted row, so deleting a key that does not exist
            ' returns False.
            If Record_Eliminati <> 1 Then Throw New Exception("ErrDelete")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
#End Region

#Region "Calcola Costi"
    ''' <summary>
    ''' Entry point with no caller connection. It opens one and passes a Nothing transaction, so any
    ''' insert or update runs without an explicit transaction. It returns Nothing on any failure.
    ''' </summary>
    Function CalcolaCostiReclamo(kReclamo As Integer, SoloCalcoloNoInsUpd As Boolean) As CostiReclamo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Return CalcolaCostiReclamo(DBData, DBDataTran, kReclamo, SoloCalcoloNoInsUpd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Variant for a caller that has a connection but no transaction.
    ''' </summary>
    Function CalcolaCostiReclamo(ByRef DBdata As OdbcConnection, kReclamo As Integer, SoloCalcoloNoInsUpd As Boolean) As CostiReclamo
        Try
            Return CalcolaCostiReclamo(DBdata, Nothing, kReclamo, SoloCalcoloNoInsUpd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the claim by key before delegating. A Chiave of zero or less on the loaded object is
    ''' taken to mean the claim does not exist.
    ''' </summary>
    Function CalcolaCostiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, kReclamo As Integer, SoloCalcoloNoInsUpd As Boolean) As CostiReclamo
        Try
            Dim ObjReclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, kReclamo)
            If ObjReclamo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaReclamo_" & kReclamo)
            End If
            Return CalcolaCostiReclamo(DBdata, DBdataTran, ObjReclamo, SoloCalcoloNoInsUpd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core calculation. It starts from the costs already stored for the claim, so fields the code
    ''' does not recompute keep their saved values. It then applies the type's fixed and hourly
    ''' costs and, when a cost warehouse can be found, looks up unit costs. Unless
    ''' SoloCalcoloNoInsUpd is set, it persists the result and reloads it. It returns Nothing on any
    ''' failure.
    ''' </summary>
    Function CalcolaCostiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjReclamo As Reclamo, SoloCalcoloNoInsUpd As Boolean) As CostiReclamo
        Try
            Dim ObjFun As New FunzioniProdotti(Login)

            Dim CostiDaParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", "", True)

            ' The TABCOSTI parameter of GestioneReclami chooses the cost table. "costistd" or any
            ' unknown value selects st_coststprod, "costieff" selects st_costefprod, and
            ' "magazzino" selects st_costunit. A missing key leaves the default st_coststprod.
            Dim mTabCosti As String = "st_coststprod"
            If CostiDaParam.ContainsKey("TABCOSTI") Then
                Select Case If(CostiDaParam.Item("TABCOSTI"), "").Trim
                    Case "costistd" : mTabCosti = "st_coststprod"
                    Case "costieff" : mTabCosti = "st_costefprod"
                    Case "magazzino" : mTabCosti = "st_costunit"
                    Case Else : mTabCosti = "st_coststprod"
                End Select
            End If

            Dim StringaSQL As String = ""
            Dim ComandoSQL As OdbcCommand = Nothing
            Dim NumberFormatCosto As New System.Globalization.NumberFormatInfo
            NumberFormatCosto.CurrencyDecimalSeparator = ","
            ' The stored row is the starting point. When none exists, its Chiave is expected to be
            ' zero or less, which later sends the save path to insert instead of update.
            Dim ObjCostiReclamo As CostiReclamo = RecuperaCostiDaKReclamo(DBdata, DBdataTran, ObjReclamo.Chiave)

            Dim EseguiCalcoloCosto As Boolean = True

            Dim ObjTipologiaReclamo As TipologiaReclamo = RecuperaTipologiaReclamo(DBdata, DBdataTran, ObjReclamo.TipologiaReclamo, False)
            If ObjTipologiaReclamo.Chiave <= 0 Then
                Throw New Exception("er_REcuperaTipologiaReclamo_" & ObjReclamo.TipologiaReclamo)
            End If

            ' The type's fixed cost is copied only when the claim has no fixed cost yet and the
            ' type's value is positive. A fixed cost already saved for the claim is never
            ' overwritten. The value is written with a dot separator before it is parsed back with
            ' NumberFormatCosto.
            If ObjCostiReclamo.CostoFisso = 0 Then
                If ObjTipologiaReclamo.CostoFisso > 0 Then
                    ObjCostiReclamo.CostoFisso = Decimal.Parse(ObjTipologiaReclamo.CostoFisso.ToString.Replace(",", "."), NumberFormatCosto)
                End If
            End If
            ' Labour is recomputed only when both the hourly rate and the analysis hours are
            ' non-zero. For example, 40 per hour with 2.5 hours gives 100. Otherwise the stored
            ' labour cost is kept.
            If ObjTipologiaReclamo.CostoOrario <> 0 Then
                If ObjReclamo.OreAnalisi <> 0 Then
                    ObjCostiReclamo.CostoLavorazione = ObjTipologiaReclamo.CostoOrario * ObjReclamo.OreAnalisi
                End If
            End If

            Dim ObjEsitoReclamo As New EsitoReclamo
            ' The outcome is looked up only when the claim names one. A named outcome that cannot
            ' be found aborts the calculation. With no outcome, a fresh EsitoReclamo is used for
            ' the repair check further down.
            If If(ObjReclamo.EsitoReclamo, "").Trim <> "" Then
                ObjEsitoReclamo = RecuperaEsitoReclamo(DBdata, DBdataTran, If(ObjReclamo.EsitoReclamo, "").Trim)
                If If(ObjEsitoReclamo.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaEsitoReclamo_" & If(ObjReclamo.EsitoReclamo, "").Trim)
                End If
            End If

            ' An empty warehouse result means no warehouse in the chain qualifies, or the lookup
            ' failed. In that case no unit costs are read, and the total falls back to the fixed
            ' cost plus labour.
            Dim MagazzinoAnaliz As String = CalcolaMagazzinoCostiReclamo(DBdata, DBdataTran, ObjReclamo)
            If If(MagazzinoAnaliz, "").Trim = "" Then
                EseguiCalcoloCosto = False
            End If

            If EseguiCalcoloCosto Then
                Dim ObjCostoStandard As FunzioniProdotti.CostoStandard
                ' Standard cost, raw materials, bill-of-materials cost and the full total are
                ' recomputed only when TABCOSTI exists in the parameters. Without the key, those
                ' fields keep the values loaded from the stored row.
                If CostiDaParam.ContainsKey("TABCOSTI") Then
                    Select Case If(CostiDaParam.Item("TABCOSTI"), "").Trim
                        Case "magazzino"
                            ' DataReclamo is read as a yyyyMMdd number. Characters 4–5 give the
                            ' month and characters 0–3 give the year; for 20240315 these are 03
                            ' and 2024.
                            Dim AnnoMese As Integer = ObjReclamo.DataReclamo.ToString.Substring(4, 2)
                            StringaSQL = "select * from " & mTabCosti
                            StringaSQL = StringaSQL & " WHERE PRODOTTO='" & Utility.ValidateString(ObjReclamo.CodiceProdotto, TelnoVan.TelnoVan.MatchType.SoloNumeriELetterE_) & "'"
                            StringaSQL = StringaSQL & " AND MAGAZZINO='" & Utility.ValidateString(MagazzinoAnaliz, TelnoVan.TelnoVan.MatchType.SoloNumeriELetterE_) & "'"
                            StringaSQL = StringaSQL & " AND ANNO<=" & ObjReclamo.DataReclamo.ToString.Substring(0, 4)
                            ' Rows come back newest year first, so the first non-zero monthly
                            ' value found is the one closest to the claim date.
                            StringaSQL = StringaSQL & " ORDER BY ANNO DESC"
                            If DBdataTran Is Nothing Then
                                ComandoSQL = New OdbcCommand(StringaSQL, DBdata)
                            Else
                                ComandoSQL = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
                            End If
                            Dim DataSet As New OdbcDataAdapter(ComandoSQL)
                            Dim DataTable As New DataTable
                            DataSet.Fill(DataTable)
                            Dim RigheDati As IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator()
                            While RigheDati.MoveNext
                                ' The first row is the most recent year not after the claim year.
                                ' In the claim year's row, the scan runs from the claim month back to January. Each
                                ' older row is then scanned from December back. With a claim dated
                                ' 20240315, the order is VALORE03, 02, 01 of 2024, then VALORE12
                                ' down to 01 of 2023, and so on.
                                If CInt(RigheDati.Current("ANNO")) < CInt(ObjReclamo.DataReclamo.ToString.Substring(0, 4)) Then AnnoMese = 12
                                For Cont As Integer = AnnoMese To 1 Step -1
                                    Dim Valore As Object = RigheDati.Current("VALORE" & Cont.ToString("00"))
                                    ' The scan ends at the first non-zero value, and Exit While
                                    ' also stops reading older years. If every month of every year
                                    ' is zero, or there are no rows, CostoStandard keeps its
                                    ' stored value.
                                    If Valore <> 0 Then
                                        ObjCostiReclamo.CostoStandard = Valore
                                        Exit While
                                    End If
                                Next
                                AnnoMese = 12
                            End While

                        Case Else
                            ' For the standard and actual cost tables, FunzioniProdotti supplies
                            ' the latest standard cost for the product, warehouse and claim date.
                            ' Its CostoTotale becomes the unit standard cost.
                            ObjCostoStandard = ObjFun.RecuperaLastCostoStandard(DBdata, DBdataTran, mTabCosti, ObjReclamo.CodiceProdotto, MagazzinoAnaliz, ObjReclamo.DataReclamo, "", True)
                            ObjCostiReclamo.CostoStandard = ObjCostoStandard.CostoTotale

                    End Select

                    Dim ComponentiReclamo As ArrayList = RecuperaComponentiReclamo(DBdata, DBdataTran, ObjReclamo.Chiave)
                    ' Raw materials are recomputed only when the claim has components. They are
                    ' reset to zero and then rebuilt as the sum of unit cost times quantity. For
                    ' example, 3 × 2.50 + 1 × 4.00 gives 11.50. With no components, the stored
                    ' raw-material cost is kept.
                    If ComponentiReclamo IsNot Nothing AndAlso ComponentiReclamo.Count > 0 Then
                        ObjCostiReclamo.CostoMateriePrime = 0
                        For Each ComponenteReclamo As ComponenteReclamo In ComponentiReclamo
                            Select Case If(CostiDaParam.Item("TABCOSTI"), "").Trim
                                Case "magazzino"
                                    ' Each component uses the same newest-first monthly scan as
                                    ' the product. Only the first non-zero value, multiplied by
                                    ' the component quantity, is added. A component with no
                                    ' non-zero value adds nothing.
                                    Dim AnnoMese As Integer = ObjReclamo.DataReclamo.ToString.Substring(4, 2)
                                    StringaSQL = "select * from " & mTabCosti
                                    StringaSQL = StringaSQL & " WHERE PRODOTTO='" & Utility.ValidateString(ComponenteReclamo.Componente, TelnoVan.TelnoVan.MatchType.SoloNumeriELetterE_) & "'"
                                    StringaSQL = StringaSQL & " AND MAGAZZINO='" & Utility.ValidateString(MagazzinoAnaliz, TelnoVan.TelnoVan.MatchType.SoloNumeriELetterE_) & "'"
                                    StringaSQL = StringaSQL & " AND ANNO<=" & ObjReclamo.DataReclamo.ToString.Substring(0, 4)
                                    StringaSQL = StringaSQL & " ORDER BY ANNO DESC"
                                    If DBdataTran Is Nothing Then
                                        ComandoSQL = New OdbcCommand(StringaSQL, DBdata)
                                    Else
                                        ComandoSQL = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
                                    End If
                                    Dim DataSet As New OdbcDataAdapter(ComandoSQL)
                                    Dim DataTable As New DataTable
                                    DataSet.Fill(DataTable)
                                    Dim RigheDati As IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator()
                                    While RigheDati.MoveNext
                                        If CInt(RigheDati.Current("ANNO")) < CInt(ObjReclamo.DataReclamo.ToString.Substring(0, 4)) Then AnnoMese = 12
                                        For Cont As Integer = AnnoMese To 1 Step -1
                                            Dim Valore As Object = RigheDati.Current("VALORE" & Cont.ToString("00"))
                                            If Valore <> 0 Then
                                                ObjCostiReclamo.CostoMateriePrime += Valore * ComponenteReclamo.Quantita
                                                Exit While
                                            End If
                                        Next
                                        AnnoMese = 12
                                    End While

                                Case Else
                                    ' Outside the magazzino mode, each component's latest standard
                                    ' CostoTotale is multiplied by its quantity and added to the
                                    ' running sum.
                                    ObjCostoStandard = ObjFun.RecuperaLastCostoStandard(DBdata, DBdataTran, mTabCosti, ComponenteReclamo.Componente, MagazzinoAnaliz, ObjReclamo.DataReclamo, "", True)
                                    ObjCostiReclamo.CostoMateriePrime += ObjCostoStandard.CostoTotale * ComponenteReclamo.Quantita

                            End Select

                        Next
                    End If

                    ' When the outcome is a repair, the bill-of-materials cost is not recomputed
                    ' and keeps its stored value. Otherwise it is the unit standard cost times the
                    ' claimed quantity; for example, 12.40 × 5 gives 62.00.
                    If Not ObjEsitoReclamo.Riparazione Then
                        ObjCostiReclamo.CostoDistintaBase = ObjCostiReclamo.CostoStandard * ObjReclamo.QuantitaReclamo
                    End If

                    ' The total adds eight components. CostoStandard itself is not added, because
                    ' it only feeds CostoDistintaBase. Transport, packaging, customer credit and
                    ' other costs are never computed here, so their stored values pass straight
                    ' into the total.
                    ObjCostiReclamo.TotCosti = ObjCostiReclamo.CostoFisso + ObjCostiReclamo.CostoMateriePrime + ObjCostiReclamo.CostoLavorazione + ObjCostiReclamo.CostoTrasporto + ObjCostiReclamo.CostoImballo + ObjCostiReclamo.AccreditoACliente + ObjCostiReclamo.AltriCosti + ObjCostiReclamo.CostoDistintaBase
                End If

            Else
                ' With no cost warehouse, only fixed cost and labour make up the total, even if
                ' the other stored fields are non-zero.
                ObjCostiReclamo.TotCosti = ObjCostiReclamo.CostoFisso + ObjCostiReclamo.CostoLavorazione
            End If

            ' Every calculation stamps the current user and today's date as yyyyMMdd. This happens
            ' even when nothing is saved.
            ObjCostiReclamo.UserCompilazione = Login.Utente
            Dim DataOdierna As Date = Date.Now
            ObjCostiReclamo.DataCompilazione = DataOdierna.ToString("yyyyMMdd")

            Dim ReturnValue As New CostiReclamo

            ' When saving, an existing row (Chiave > 0) is updated and a missing one is inserted.
            ' The row is then read back, so the caller receives what the database holds, including
            ' the key of a new row.
            If Not SoloCalcoloNoInsUpd Then
                If ObjCostiReclamo.Chiave > 0 Then
                    If Not ModificaCostiReclamo(DBdata, DBdataTran, ObjCostiReclamo.Chiave, ObjCostiReclamo.CostoFisso, ObjCostiReclamo.CostoMateriePrime, ObjCostiReclamo.CostoLavorazione, ObjCostiReclamo.CostoTrasporto, ObjCostiReclamo.CostoImballo, ObjCostiReclamo.AccreditoACliente, ObjCostiReclamo.CostoStandard, ObjCostiReclamo.CostoDistintaBase, ObjCostiReclamo.AltriCosti, ObjCostiReclamo.TotCosti, ObjCostiReclamo.Nota, ObjCostiReclamo.DataCompilazione, ObjCostiReclamo.UserCompilazione) Then
                        Throw New Exception("er_InserisciCostiReclamo_" & ObjReclamo.Chiave)
                    End If
                Else
                    If InserisciCostiReclamo(DBdata, DBdataTran, ObjReclamo.Chiave, ObjCostiReclamo.CostoFisso, ObjCostiReclamo.CostoMateriePrime, ObjCostiReclamo.CostoLavorazione, ObjCostiReclamo.CostoTrasporto, ObjCostiReclamo.CostoImballo, ObjCostiReclamo.AccreditoACliente, ObjCostiReclamo.CostoStandard, ObjCostiReclamo.CostoDistintaBase, ObjCostiReclamo.AltriCosti, ObjCostiReclamo.TotCosti, ObjCostiReclamo.Nota, ObjCostiReclamo.DataCompilazione, ObjCostiReclamo.UserCompilazione) <= 0 Then
                        Throw New Exception("er_InserisciCostiReclamo_" & ObjReclamo.Chiave)
                    End If
                End If

                ReturnValue = RecuperaCostiDaKReclamo(DBdata, DBdataTran, ObjReclamo.Chiave)
                If ReturnValue.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaCostiDaKReclamo_" & ObjReclamo.Chiave)
                End If
            Else
                ' Calculation-only mode returns the in-memory object. Its Chiave is that of the
                ' stored row, or the value for "none" when no row exists yet.
                ReturnValue = ObjCostiReclamo
            End If

            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#End Region

#Region "Magazzini Costi"
    ''' <summary>
    ''' Standalone form: it opens a company connection, resolves the cost warehouse for the claim
    ''' key with no transaction, and returns an empty string on any failure.
    ''' </summary>
    Function CalcolaMagazzinoCostiReclamo(kReclamo As Integer) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ReturnValue As String = CalcolaMagazzinoCostiReclamo(DBdata, DBDataTran, kReclamo)
            DBdata.Close()
            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Function CalcolaMagazzinoCostiReclamo(ByRef DBdata As OdbcConnection, kReclamo As Integer) As String
        Try
            Return CalcolaMagazzinoCostiReclamo(DBdata, Nothing, kReclamo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Resolves the claim, then its DDT header through FunzioniDDTVendita. The search for a cost
    ''' warehouse starts from the header's warehouse code. A missing claim or header gives an empty
    ''' string.
    ''' </summary>
    Function CalcolaMagazzinoCostiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, kReclamo As Integer) As String
        Try
            Dim ObjFunDDTVend As New FunzioniDDTVendita(Login)
            Dim ObjReclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, kReclamo)
            If ObjReclamo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaReclamo_" & kReclamo)
            End If
            Dim ObjTestDDTVend As FunzioniDDTVendita.TestataDDTVendita = ObjFunDDTVend.RecuperaTestataDDTVendita(DBdata, DBdataTran, ObjReclamo.ChiaveDDT)
            If ObjTestDDTVend.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita_" & ObjReclamo.ChiaveDDT)
            End If
            Return CalcolaMagazzinoCostiReclamo(DBdata, DBdataTran, If(ObjTestDDTVend.Magazzino, "").Trim)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same as the key-based overload, but it starts from a claim object the caller has already
    ''' loaded. This saves one read, which CalcolaCostiReclamo relies on.
    ''' </summary>
    Function CalcolaMagazzinoCostiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjReclamo As Reclamo) As String
        Try
            Dim ObjFunDDTVend As New FunzioniDDTVendita(Login)
            Dim ObjTestDDTVend As FunzioniDDTVendita.TestataDDTVendita = ObjFunDDTVend.RecuperaTestataDDTVendita(DBdata, DBdataTran, ObjReclamo.ChiaveDDT)
            If ObjTestDDTVend.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita_" & ObjReclamo.ChiaveDDT)
            End If
            Return CalcolaMagazzinoCostiReclamo(DBdata, DBdataTran, If(ObjTestDDTVend.Magazzino, "").Trim)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Walks the warehouse chain. It returns the first warehouse that has type INT, belongs to the
    ''' group named by GRPMAGACOSTI and is fiscal; otherwise it follows MagazzinoLE to the next
    ''' warehouse. For example, if A is not INT and links to B, and B meets all three conditions,
    ''' the result is B. The result is empty when the chain ends without a match.
    ''' </summary>
    Function CalcolaMagazzinoCostiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodMagaAnaliz As String) As String
        Try
            Dim ObjFunMaga As New FunzioniMagazzino(Login)
            Dim CostiDaParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", "", True)

            Dim GruppoMagazzino As String = ""
            ' The GRPMAGACOSTI parameter is required. Without it, no warehouse can qualify, so the
            ' method logs the error and returns an empty string.
            If CostiDaParam.ContainsKey("GRPMAGACOSTI") AndAlso If(CostiDaParam.Item("GRPMAGACOSTI"), "").Trim <> "" Then
                GruppoMagazzino = If(CostiDaParam.Item("GRPMAGACOSTI"), "").Trim
            Else
                Throw New Exception("er_NoGruppoMagaCosti")
            End If
            Dim ObjMaga As FunzioniMagazzino.Magazzino = ObjFunMaga.RecuperaInformazioniMazzino(DBdata, DBdataTran, CodMagaAnaliz)
            ' A warehouse code that cannot be found ends the walk with an empty string.
            If If(ObjMaga.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & CodMagaAnaliz)
            End If
            If (If(ObjMaga.TipoMagazzino, "").Trim = "INT" AndAlso If(ObjMaga.CodiceGruppo, "").Trim = If(GruppoMagazzino, "").Trim AndAlso ObjMaga.Fiscale) Then
                Return If(ObjMaga.Codice, "").Trim
            End If
            If If(ObjMaga.MagazzinoLE, "").Trim <> "" Then
                ' The recursion carries the same connection and transaction, so each hop reads
                ' within the same transactional context.
                Return CalcolaMagazzinoCostiReclamo(DBdata, DBdataTran, If(ObjMaga.MagazzinoLE, "").Trim)
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

#Region "Recupera Segnalazione"
    ''' <summary>
    ''' Copies the row currently under the enumerator into a new SegnalazioneReclamo. The caller
    ''' must already have called MoveNext. Any missing column or failed conversion is logged and
    ''' gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaSegnalazioneReclamo(RigheDati As IEnumerator(Of DataRow)) As SegnalazioneReclamo
        Try
            Dim mSegnalazioneReclamo As New SegnalazioneReclamo
            mSegnalazioneReclamo.NumeroSegnalazione = RigheDati.Current("NUMEROSEGNALAZIONE")
            mSegnalazioneReclamo.DataSegnalazione = RigheDati.Current("DATASEGNALAZIONE")
            mSegnalazioneReclamo.CodElemento = RigheDati.Current("CODELEMENTO")
            mSegnalazioneReclamo.PeriodoDa = RigheDati.Current("PERIODODA")
            mSegnalazioneReclamo.PeriodoA = RigheDati.Current("PERIODOA")
            mSegnalazioneReclamo.AddebitaCosti = RigheDati.Current("ADDEBITACOSTI")
            mSegnalazioneReclamo.SostituzioneInGaranzia = RigheDati.Current("SOSTITUZIONEINGARANZIA")
            mSegnalazioneReclamo.ValutazionePeriodica = RigheDati.Current("VALUTAZIONEPERIODICA")
            mSegnalazioneReclamo.CodiceDocumento = RigheDati.Current("CODICEDOC")
            Return mSegnalazioneReclamo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a company connection and delegates to the overload that takes a connection and a
    ''' transaction, passing no transaction. The connection is closed on every path, and failures
    ''' yield Nothing.
    ''' </summary>
    Function RecuperaSegnalazioneReclamo(NumeroSegnalazione As Integer) As SegnalazioneReclamo
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ReturnValue As SegnalazioneReclamo = RecuperaSegnalazioneReclamo(DBdata, DBDataTran, NumeroSegnalazione)
            DBdata.Close()
            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
#End Region

#End Region
End Class
End Namespace
