' Pays, rejects and recalls effetti in the scadenziario by updating their scadenze, invoices and
' distinta headers through ODBC. The public overloads that take only keys and dates open their own
' connections, start a transaction on the company database, delegate to the overload that takes
' connections, and commit only when that overload returns True, otherwise rolling back. The
' overloads that receive connections never commit or roll back: they log any exception with the
' current user and return False, leaving the transaction to the caller. Settings in the
' "GestioneScadenziari" parameter group (MODCONTABILITA, AZIONEPAGA, TIPOMODPAGAINS) decide
' whether an accounting entry is posted for each payment or rejection.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniScadenziari

#Region "Variabili"

#End Region

    ''' <summary>
    ''' Pays one or more effetti against a distinta, either one payment header per effetto or, when
    ''' the bank's RaggruppaPagaRiba flag is set, one header per currency and due date. Any failure
    ''' throws inside the Try, is logged and yields False. Rows already written for earlier effetti
    ''' in the same call stay in DBdataTran, so the caller must roll back on False.
    ''' </summary>
    Public Function PagaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ChiaveEffetto As String, DataReg As Integer, DataDoc As Integer, ObjDistinta As Distinta, ObjBancaApp As FunzioniPegasoWeb.StrutturaBancaAzienda) As Boolean
        Try
            Dim ObjFunzAnagr As New FunzioniAnagrafiche(Login)
            Dim FunzContab As New FunzioniContabilita(Login)
            Dim FunzPW As New FunzioniPegasoWeb(Login)
            Dim ArrayRigheBancheAppoggio As New Hashtable

            ' The parameter group is read without a connection here, unlike RespingiEffetto, which
            ' passes Dbsys.
            Dim ParametriGestScadenziari As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari")
            ' An absent MODCONTABILITA, or a value not listed below, leaves the mode at Nessuno,
            ' so no accounting entry is posted.
            Dim ModContabilita As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
            If ParametriGestScadenziari.ContainsKey("MODCONTABILITA") Then
                Select Case (If(ParametriGestScadenziari("MODCONTABILITA"), "")).Trim
                    Case "GALDANEX_IBMACG" : ModContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE" : ModContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE" : ModContabilita = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS" : ModContabilita = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO" : ModContabilita = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO" : ModContabilita = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB" : ModContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    Case "AS400_ACG" : ModContabilita = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                    Case Else : ModContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
                End Select
            End If

            ' ListaScadenze, TotImporto, ChiaveTestata and EseguiInsInContab are reset for each
            ' effetto inside the loop, so each effetto in the standard path gets its own payment
            ' header.
            Dim ListaScadenze As ArrayList = Nothing
            Dim TotImporto As Decimal = 0
            Dim ChiaveTestata As Integer = 0
            Dim EseguiInsInContab As Boolean = True
            Dim ObjEffetto As New Effetto

            ' ChiaveEffetto is a comma-separated list of effetto keys, for example "12,15". An
            ' empty or non-numeric element makes the Integer conversion throw, so the whole call
            ' logs and returns False.
            For Each ChiaveEff As String In (If(ChiaveEffetto, "")).Trim.ToString.Split(",")
                Dim ChiaveEffInt As Integer = ChiaveEff
                ObjEffetto = PrelevaEffetto(DBdata, DBdataTran, ChiaveEffInt)
                ' A Chiave of zero or less means the effetto was not found, and the whole batch is
                ' abandoned.
                If ObjEffetto.Chiave <= 0 Then Throw New Exception("er_PrelevaEffetto_" & ChiaveEffInt)
                TotImporto = 0
                ChiaveTestata = 0
                EseguiInsInContab = True
                ChiaveTestata = 0
                TotImporto = 0

                ' In grouped mode effetti are only collected here. Payment happens after the loop,
                ' one header per group.
                If ObjBancaApp.RaggruppaPagaRiba Then
                    ' The group key joins currency and due date with ";", so two effetti in EUR
                    ' with the same due date share one list. The key is split on ";" again further
                    ' down to recover the currency.
                    If ArrayRigheBancheAppoggio.ContainsKey(ObjEffetto.Valuta & ";" & ObjEffetto.DataScadenza) Then
                        ArrayRigheBancheAppoggio(ObjEffetto.Valuta & ";" & ObjEffetto.DataScadenza).add(ObjEffetto)
                    Else
                        Dim ArValore As New ArrayList
                        ArValore.Add(ObjEffetto)
                        ArrayRigheBancheAppoggio.Add(ObjEffetto.Valuta & ";" & ObjEffetto.DataScadenza, ArValore)
                    End If
                Else 'pagamento effetto standard
                    Dim Cambio As Decimal = 0
                    ' The exchange rate for DataDoc is looked up only when the effetto currency
                    ' differs from the company currency. Otherwise the rate is 1.
                    If (If(ObjEffetto.Valuta, "")).Trim <> (If(Login.ValutaAzienda, "")).Trim Then
                        Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, (If(ObjEffetto.Valuta, "")).Trim, DataDoc, 1, Cambio)
                    Else
                        Cambio = 1
                    End If

                    ' Nothing from the lookup is treated as an error. An empty list pays nothing,
                    ' so no accounting entry follows.
                    ListaScadenze = PrelevaListaScadenzeDaEffetto(DBdata, DBdataTran, ChiaveEffInt)
                    If ListaScadenze Is Nothing Then Throw New Exception("er_PrelevaListaScadenzeDaEffetto_" & ChiaveEffInt)

                    For Each ObjScadenza As Scadenza In ListaScadenze
                        ' Every scadenza of the effetto is paid with the same ChiaveTestata, the
                        ' same dates and the same rate. In this path each scadenza keeps its own
                        ' BancaAppoggio.
                        If Not PagaScadenza(DBdata, DBdataTran, ObjScadenza.Chiave, True, 0, ChiaveTestata, DataDoc, DataReg, ObjScadenza.BancaAppoggio, Cambio) Then Throw New Exception("er_pagaScadenza_" & ObjScadenza.Chiave)
                    Next

                    'inserisco nella prima nota
                    If ChiaveTestata > 0 Then
                        ' An accounting entry is posted only when ChiaveTestata ended up above
                        ' zero, the mode selects the one accounting package handled here, and
                        ' AZIONEPAGA is 4, 5, 8 or 9.
                        If ModContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                            If ParametriGestScadenziari.ContainsKey("AZIONEPAGA") AndAlso (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim <> "" Then
                                ' AZIONEPAGA is compared as a number. A value such as "5" matches,
                                ' while a non-numeric value makes the comparison throw and the
                                ' call return False.
                                If (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 4 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 5 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 8 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 9 Then
                                    ' The posting is skipped when the credit account equals the
                                    ' riba account. The anticipo accounts are checked for anticipo
                                    ' distinte and the ordinary riba accounts otherwise.
                                    If ObjDistinta.AnticipoRiba AndAlso ObjBancaApp.ContoAccreditoRibaAnticipi = ObjBancaApp.ContoRibaAnticipi Then EseguiInsInContab = False
                                    If Not ObjDistinta.AnticipoRiba AndAlso ObjBancaApp.ContoAccreditoRiba = ObjBancaApp.ContoRiba Then EseguiInsInContab = False
                                    If EseguiInsInContab Then
                                        ' In this path the entry uses the single effetto's amount,
                                        ' currency and document number, tied to the payment header
                                        ' in ChiaveTestata.
                                        If Not FunzContab.PegasoWeb_InserisciRegPagScadDistinta(DBSys, DBdata, DBdataTran, DBDataRead, DataDoc, DataReg, "Dist. Num. " & ObjDistinta.Chiave, ObjEffetto.Valuta, ObjEffetto.Importo, ObjBancaApp.CodiceBanca, ChiaveTestata, ObjEffetto.NumeroDoc, ObjDistinta) Then Throw New Exception("er_IsnerisciPagCOnta")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The Hashtable is filled only in grouped mode, so with grouping off this block does
            ' nothing.
            If Not ArrayRigheBancheAppoggio Is Nothing AndAlso ArrayRigheBancheAppoggio.Count > 0 Then

                Dim ImportoDistinta As Decimal = 0
                Dim Valuta As String = ""
                ChiaveTestata = 0
                Dim Cambio As Decimal = 0
                EseguiInsInContab = True
                Dim NumeriEffetti As String = ""

                ' Each group yields one payment header, one set of scadenza payments and at most
                ' one accounting entry. The flags and totals are reset at the start of each group.
                For Each riga As DictionaryEntry In ArrayRigheBancheAppoggio
                    EseguiInsInContab = True
                    ChiaveTestata = 0
                    ImportoDistinta = 0
                    Cambio = 0
                    Valuta = riga.Key.ToString.Split(";")(0)
                    NumeriEffetti = ""

                    If (If(Valuta, "")).Trim <> (If(Login.ValutaAzienda, "")).Trim Then
                        ' As in the standard path, a rate is fetched only for a foreign currency,
                        ' here the currency taken from the group key.
                        Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, Valuta, DataDoc, 1, Cambio)
                    Else
                        Cambio = 1
                    End If

                    ' The group total is the sum of the effetti amounts. For example, effetti of
                    ' 100 and 250 give an ImportoDistinta of 350 on a single header.
                    For Each ObjEff As Effetto In riga.Value
                        ImportoDistinta = ImportoDistinta + ObjEff.Importo
                    Next

                    ' The header is created before any scadenza is paid, so every scadenza in the
                    ' group can be linked to its key. It is written as type "R", for the customer
                    ' ledger and not yet sent to accounting, with the distinta number as its
                    ' description.
                    ChiaveTestata = InserisciTestataPagamento(DBdata, DBdataTran, DataReg, DataDoc, "Dist. Num. " & ObjDistinta.Chiave, "", Valuta, ImportoDistinta, ObjBancaApp.CodiceBanca, "Dist. Num. " & ObjDistinta.Chiave, 0, "", False, 0, "R", StatoInvioContabilita.NonInviato, TipoScadenziario.Cliente, 0, Cambio)
                    ' A key of zero or less means the insert failed, and the whole call returns
                    ' False.
                    If ChiaveTestata <= 0 Then Throw New Exception("er_InserisciTestataPagamentoRiba_" & riga.Key)

                    For Each ObjEff As Effetto In riga.Value
                        NumeriEffetti &= ObjEff.NumeroDoc & ","

                        ' The scadenze are fetched separately for each effetto in the group and
                        ' all point to the shared header.
                        Dim ElencoScadenze As ArrayList = PrelevaListaScadenzeDaEffetto(DBdata, DBdataTran, ObjEff.Chiave)
                        For Each ObjScad As Scadenza In ElencoScadenze
                            ' Unlike the standard path, every scadenza here is paid on the company
                            ' bank code of ObjBancaApp rather than on the scadenza's own
                            ' BancaAppoggio.
                            If Not PagaScadenza(DBdata, DBdataTran, ObjScad.Chiave, True, 0, ChiaveTestata, DataDoc, DataReg, ObjBancaApp.CodiceBanca, Cambio) Then Throw New Exception("er_pagaScadenza_" & ObjScad.Chiave)
                        Next
                    Next

                    ' As in the single-effetto path, this posting depends on MODCONTABILITA,
                    ' AZIONEPAGA and the account checks.
                    If ModContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb AndAlso ParametriGestScadenziari.ContainsKey("AZIONEPAGA") AndAlso (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim <> "" Then
                        If (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 4 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 5 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 8 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 9 Then
                            If ObjDistinta.AnticipoRiba AndAlso ObjBancaApp.ContoAccreditoRibaAnticipi = ObjBancaApp.ContoRibaAnticipi Then EseguiInsInContab = False
                            If Not ObjDistinta.AnticipoRiba AndAlso ObjBancaApp.ContoAccreditoRiba = ObjBancaApp.ContoRiba Then EseguiInsInContab = False
                            If EseguiInsInContab Then
                                ' NumeriEffetti is built with a trailing comma, so "12,15,"
                                ' becomes "12,15" before it goes into the entry.
                                If (If(NumeriEffetti, "")).Trim.EndsWith(",") Then NumeriEffetti = (If(NumeriEffetti, "")).Trim.TrimEnd(",")
                                ' The grouped entry carries the summed ImportoDistinta and the
                                ' joined document numbers of the whole group, not the values of a
                                ' single effetto.
                                If Not FunzContab.PegasoWeb_InserisciRegPagScadDistinta(DBSys, DBdata, DBdataTran, DBDataRead, DataDoc, DataReg, "Dist. Num. " & ObjDistinta.Chiave, Valuta, ImportoDistinta, ObjBancaApp.CodiceBanca, ChiaveTestata, NumeriEffetti, ObjDistinta) Then Throw New Exception("er_IsnerisciPagCOnta")
                            End If
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' The transaction is neither committed nor rolled back here. The caller owns
            ' DBdataTran and decides from the False result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>Resping un effetto precedentemente pagato</summary>
    Public Function RespingiEffetto(ChiaveEffetto As Integer, DataReg As Integer, DataDoc As Integer) As Boolean
        ' DBDati uses Login.DBString and is passed as the system connection. DBAzienda holds the
        ' only transaction, so only company-database writes are rolled back.
        Dim DBAzienda As New OdbcConnection
        Dim DBDati As New OdbcConnection
        Dim DBAziendaTRAN As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBString
            DBDati.Open()

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTRAN = DBAzienda.BeginTransaction

            ' The Integer key is passed to the overload's String parameter, where it is treated as
            ' a list of effetto keys.
            If Not RespingiEffetto(DBDati, DBAzienda, DBAziendaTRAN, ChiaveEffetto, DataReg, DataDoc) Then Throw New Exception("er_RespingiEffetto_" & ChiaveEffetto)

            DBAziendaTRAN.Commit()
            DBAzienda.Close()
            DBDati.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBAziendaTRAN is still Nothing when opening a connection fails, in which case there
            ' is nothing to roll back.
            If Not DBAziendaTRAN Is Nothing Then DBAziendaTRAN.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>Resping un effetto precedentemente pagato</summary>
    Public Function RespingiEffetto(ByRef Dbsys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveEffetto As String, DataReg As Integer, DataDoc As Integer) As Boolean
        ' A separate read connection on the company database is opened outside DBdataTran for
        ' lookups and the accounting call, and it is closed in Finally on every path.
        Dim DBDataRead As New OdbcConnection
        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            Dim FunzContabilita As New FunzioniContabilita(Login)
            Dim FunzPW As New FunzioniPegasoWeb(Login)
            Dim ObjFunzAnagr As New FunzioniAnagrafiche(Login)

            'recupera il tipo di coabilita utilizzato
            Dim ParametriGestScadenziari As Generic.Dictionary(Of String, String) = Utility.GetParameters(Dbsys, "GestioneScadenziari")
            ' Here the default mode is the one accounting package handled in this file, not
            ' Nessuno, and there is no Case Else. A missing or unlisted MODCONTABILITA, AS400_ACG
            ' included, therefore keeps that default.
            Dim ModContabilita As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
            If ParametriGestScadenziari.ContainsKey("MODCONTABILITA") Then
                Select Case (If(ParametriGestScadenziari("MODCONTABILITA"), "")).Trim
                    Case "GALDANEX_IBMACG" : ModContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE" : ModContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE" : ModContabilita = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS" : ModContabilita = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO" : ModContabilita = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO" : ModContabilita = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB" : ModContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                End Select
            End If

            'inizializzo variabili scadenze
            Dim ChiaviInsoluto As String = ""
            Dim NumeriFatture As String = ""
            Dim CambioScad As Decimal = 0
            Dim IntestatarioScad As String = ""
            Dim AvanzamentoPagamento As String = ""
            Dim ChiaveDistinta As Integer = 0

            'reset oggetto
            Dim ObjScadenza As New Scadenza

            Dim SqlUpdate As String = ""
            Dim ComandoSQL As OdbcCommand = Nothing

            ' The keys of the effetto's scadenze arrive as a comma-separated string. When it is
            ' empty nothing is updated and the method returns True.
            Dim ListaChiaviScad As String = PrelevaListaChiaviScadDaEffetto(DBdata, DBdataTran, ChiaveEffetto)
            If (If(ListaChiaviScad, "")).Trim <> "" Then

                For Each ChiaveScad As String In (If(ListaChiaviScad, "")).Trim.Split(",")
                    Dim ChiaveScadInt As Integer = ChiaveScad
                    ObjScadenza = PrelevaScadenza(DBdata, DBdataTran, ChiaveScadInt)
                    If ObjScadenza.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ChiaveScadInt)

                    ' AvanzamentoPagamento, ChiaveDistinta, CambioScad and IntestatarioScad are
                    ' overwritten on every pass, so the later distinta update and accounting entry
                    ' use the values of the last scadenza.
                    AvanzamentoPagamento = ObjScadenza.AvanzamentoPagamento
                    ChiaveDistinta = ObjScadenza.ChiaveDistinta
                    CambioScad = ObjScadenza.Cambio
                    IntestatarioScad = ObjScadenza.Intestatario
                    ' Setting PAGAMENTO to 'X' marks the scadenza as rejected. Zero affected rows
                    ' counts as a failure.
                    SqlUpdate = "UPDATE dt_scad SET PAGAMENTO='X' WHERE CHIAVE=" & ChiaveScadInt
                    ComandoSQL = New OdbcCommand(SqlUpdate, DBdata, DBdataTran)
                    If ComandoSQL.ExecuteNonQuery <= 0 Then Throw New Exception("er_updateScadenza_" & ChiaveScadInt)
                    ' The linked invoice is refreshed only when the scadenza has one
                    ' (ChiaveFattura above zero).
                    If ObjScadenza.ChiaveFattura > 0 Then If Not AggiornaPagamentoFattura(DBdata, DBdataTran, ObjScadenza.ChiaveFattura, True, ObjScadenza.TipoScadenziario) Then Throw New Exception("er_AggiornaPagamentoFattura_" & ObjScadenza.ChiaveFattura)
                    ' Only riba scadenze (type "R") become insoluti. Their keys and invoice
                    ' numbers are collected for the entry or for the new rows below.
                    If ObjScadenza.TipoPagamento = "R" Then
                        ChiaviInsoluto &= ObjScadenza.Chiave & ","
                        NumeriFatture &= ObjScadenza.NumeroFattura & ","
                    End If
                Next
                'alla fine dei vari aggiornamenti rimuovo la , all'ultima posizione della stringa
                If (If(ChiaviInsoluto, "")).Trim.EndsWith(",") Then ChiaviInsoluto = (If(ChiaviInsoluto, "")).Trim.TrimEnd(",")
                If (If(NumeriFatture, "")).Trim.EndsWith(",") Then NumeriFatture = (If(NumeriFatture, "")).Trim.TrimEnd(",")

                'set variabili pagamento della distinta
                If ChiaveDistinta > 0 Then
                    ' The distinta header is refreshed once, after all scadenze are updated, using
                    ' the distinta key of the last scadenza.
                    If Not AggiornaTestataDistinta(DBdata, DBdataTran, ChiaveDistinta) Then Throw New Exception("er_AggiornaTestataDistinta_" & ChiaveDistinta)
                End If

            End If

            ' Without riba scadenze no insoluto is recorded.
            If (If(ChiaviInsoluto, "")).Trim <> "" Then
                Dim CausaleResping As String = ""
                ' TIPOMODPAGAINS, when set, becomes the causale passed to the accounting entry and
                ' the payment type of the new insoluto rows.
                If ParametriGestScadenziari.ContainsKey("TIPOMODPAGAINS") AndAlso (If(ParametriGestScadenziari("TIPOMODPAGAINS"), "")).Trim <> "" Then
                    CausaleResping = (If(ParametriGestScadenziari("TIPOMODPAGAINS"), "")).Trim
                End If

                ' InsRegInContab chooses between the two outcomes: either an accounting insoluto
                ' entry is posted, or new scadenziario rows are written, never both.
                Dim InsRegInContab As Boolean = False
                If ParametriGestScadenziari.ContainsKey("AZIONEPAGA") AndAlso (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim <> "" Then
                    If (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 4 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 5 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 8 OrElse (If(ParametriGestScadenziari("AZIONEPAGA"), "")).Trim = 9 Then
                        If ModContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                            ' The entry receives the joined insoluto keys and invoice numbers
                            ' together with the last scadenza's rate, holder, distinta and
                            ' progress. A key of zero or less is treated as failure.
                            Dim ChiavePrimNotaInt As Integer = FunzContabilita.PegasoWeb_InserisciRegInsolutoDaRespEffetto(Dbsys, DBdata, DBdataTran, DBDataRead, ChiaveEffetto, (If(ChiaviInsoluto, "")).Trim, (If(NumeriFatture, "")).Trim, CambioScad, IntestatarioScad, DataReg, DataDoc, ChiaveDistinta, AvanzamentoPagamento, (If(CausaleResping, "")).Trim)
                            If ChiavePrimNotaInt <= 0 Then Throw New Exception("er_PegasoWeb_InserisciRegInsolutoDaRespEffetto_" & ChiaveEffetto)
                            InsRegInContab = True
                        End If
                    End If
                End If

                If InsRegInContab = False Then
                    ' When no accounting entry was posted, each insoluto becomes a new scadenza
                    ' row. Its causale is the configured CAUSALEINSOLUTI value, or "INS" when that
                    ' value is empty.
                    Dim CausaleInsol As String = FunzPW.RecuperaValoreDefConfConta(DBDataRead, "CAUSALEINSOLUTI")
                    If (If(CausaleInsol, "")).Trim = "" Then CausaleInsol = "INS"

                    For Each ChiaveIns As String In (If(ChiaviInsoluto, "")).Trim.Split(",")
                        Dim ChiaveInsInt As Integer = ChiaveIns
                        ObjScadenza = PrelevaScadenza(DBdata, DBdataTran, ChiaveInsInt)
                        If ObjScadenza.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ChiaveInsInt)
                        Dim TipoPagScadVal As String = If((If(CausaleResping, "")).Trim <> "", (If(CausaleResping, "")).Trim, ObjScadenza.TipoPagamento)
                        ' The new row copies amount, currency, holder, invoice, banks, sign, rate
                        ' and due date from the rejected scadenza. It uses DataReg and DataDoc as
                        ' its dates and passes the original key as a link.
                        Dim ChiaveScadenza As Integer = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, 0, TipoPagScadVal, ObjScadenza.Valuta, ObjScadenza.Importo, DataReg, ObjScadenza.TipoRata, ObjScadenza.Intestatario, ObjScadenza.NumeroFattura, DataDoc, 0, ObjScadenza.Causale, ObjScadenza.Segno, "", ObjScadenza.BancaAppoggio, ObjScadenza.BancaCliente, CausaleInsol, ObjScadenza.TipoScadenziario, ObjScadenza.Cambio, False, ObjScadenza.Chiave, Nothing, ObjScadenza.DataScadenza)
                        If ChiaveScadenza <= 0 Then Throw New Exception("er_InserisciRigaScadenziarioFatturaVendita_Dati_" & ObjScadenza.Chiave)
                    Next
                End If
            End If

            DBDataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>Riapre un effetto precedentemente pagato</summary>
    Public Function RichiamaEffetto(ChiaveEffetto As Integer, DataReg As Integer, DataDoc As Integer) As Boolean
        ' Only the company database is opened, and its single transaction covers all work done by
        ' the connection overload.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTRAN As OdbcTransaction = Nothing
        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTRAN = DBAzienda.BeginTransaction

            ' The commit is reached only when the overload returns True. A False result is turned
            ' into an exception so the Catch rolls back.
            If Not RichiamaEffetto(DBAzienda, DBAziendaTRAN, ChiaveEffetto, DataReg, DataDoc) Then Throw New Exception("er_RichiamaEffetto_" & ChiaveEffetto)

            DBAziendaTRAN.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBAziendaTRAN Is Nothing Then DBAziendaTRAN.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function


End Class
