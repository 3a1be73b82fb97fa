' Reads and maintains the cash-flow parameter and ledger tables of the current company
' (an_liquid_param and an_liquid_mastr), and decides which lookup filters and sort order apply to
' each calculation type. Most public operations come as overload chains. The shortest overload
' opens a connection from Login.DBAziendaString and hands it to one that takes a connection. That
' overload passes Nothing as the transaction to the full overload, which runs the query. Each
' layer catches its own exceptions, logs them with Utility.LogRecord and returns False or Nothing,
' so callers must check the result rather than expect an exception.
Imports PWKernel
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports Ionic.Zip
Imports System.Web
Imports System.IO
Imports System.Data
Imports PWLicenses
Imports GarnoTec.FunzioniGenerali
Imports TelnoVan.TelnoVan
Imports PWEnergia
Imports Siberix.ReportWriter


Namespace Global.PWKernel

Partial Public Class FunzioniCashflow

#Region "Funzioni"

    ''' <summary>
    ''' Reactivates a ledger account by calling SetFlag on the STATO column of an_liquid_mastr,
    ''' limited to rows of the given account whose STATO is 'A'. Any SetFlag result other than 1 is
    ''' treated as failure. The caller owns the connection and the transaction and must commit or
    ''' roll back.
    ''' </summary>
    Public Function RipristinaMastrino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As Boolean
        Try
            ' License check comes first, so an invalid license returns False without touching the
            ' database.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim WhereCodici As New System.Collections.Specialized.StringCollection
            ' Rows with a null or empty DITTA are shared by all companies; this condition selects
            ' them together with the rows of the current company.
            WhereCodici.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            WhereCodici.Add("STATO = 'A'")
            WhereCodici.Add("CODICECONTO = '" & Utility.ValidateString(Codice, MatchType.ExactMatch) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "an_liquid_mastr", "", "STATO", WhereCodici) <> 1 Then
                Throw New Exception("er_Utility.SetFlag_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction. The inner overload
    ''' logs its failures and returns False rather than throwing, so this method throws on False to
    ''' reach the Catch block, where the rollback happens.
    ''' </summary>
    Public Function EliminaMastrino(CodiceContro As String) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaMastrino(DBData, DBDataTran, CodiceContro) Then
                Throw New Exception("er_" + "EliminaMastrino" + "_" + CodiceContro)
            Else
                ' Commit is reached only after the inner delete has reported success.
                DBDataTran.Commit()
            End If
            DBData.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing when opening the connection or beginning the
            ' transaction failed, so there is nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path. If the connection was already closed after the
            ' commit, this check does nothing.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every an_liquid_mastr row for the account that is visible to the current company,
    ''' inside the caller's transaction. A delete that removes zero rows counts as failure, so
    ''' asking to delete an account that does not exist returns False.
    ''' </summary>
    Public Function EliminaMastrino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceContro As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim WhereCodici As New System.Collections.Specialized.StringCollection
            WhereCodici.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            WhereCodici.Add("CODICECONTO = '" & Utility.ValidateString(CodiceContro, MatchType.ExactMatch) & "'")
            Dim Deleted As Integer = Utility.DeleteRecord(DBData, DBDataTran, "an_liquid_mastr", WhereCodici, True)
            If Deleted <= 0 Then
                Throw New Exception("er_" + "EliminaMastrino")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False for the five scadenziario, commission and bank-slip types listed below, and
    ''' True for every other calculation type.
    ''' </summary>
    Public Shared Function AbilitaGruppoIva(Tipo As TipoCalc) As Boolean
        Dim TipiEsclusi As TipoCalc() = {TipoCalc.ScadenziarioClientiNONSCADUTE, TipoCalc.ScadenziarioClientiSCADUTE, TipoCalc.ScadenziarioFornitori, TipoCalc.Provvigioni, TipoCalc.DistinteClientiInBanca}
        Return Not TipiEsclusi.Contains(Tipo)
    End Function

    ''' <summary>
    ''' Builds the five filter configurations once, then picks a subset and an order for the
    ''' calculation type. The Causale entry is built with an empty table name. CopyWith supplies
    ''' an_causaliven for the customer-side types and an_causaliacq for the supplier-side types.
    ''' Types not listed get an empty list.
    ''' </summary>
    Public Shared Function ListaFiltriApplicabili(Tipo As TipoCalc) As List(Of ConfigFiltroApplicabile)
        ' Only for DistinteClientiInBanca does the payment-mode filter receive "R" and False for
        ' its last two arguments. All other types receive "" and True.
        Dim Filtri As New Dictionary(Of FiltroApplicabile, ConfigFiltroApplicabile) From {
            {FiltroApplicabile.ModalitaPagamento, New ConfigFiltroApplicabile(FiltroApplicabile.ModalitaPagamento, DBSelection.Azienda, "an_modpag_tipo", "CODICE", "DESCRIZIONE", "DITTA", "", If(Tipo = TipoCalc.DistinteClientiInBanca, "R", ""), Not (Tipo = TipoCalc.DistinteClientiInBanca))},
            {FiltroApplicabile.Causale, New ConfigFiltroApplicabile(FiltroApplicabile.Causale, DBSelection.Azienda, "", "CODICE", "DESCRIZIONE", "DITTA", "", "", True)},
            {FiltroApplicabile.Banca, New ConfigFiltroApplicabile(FiltroApplicabile.Banca, DBSelection.Sistema, "an_aziende_bank", "CODICEBANCA", "DESCRIZIONE", "CODICEAZIENDA", "", "", True)},
            {FiltroApplicabile.ContoRiepilogo, New ConfigFiltroApplicabile(FiltroApplicabile.ContoRiepilogo, DBSelection.Azienda, "an_contiriep", "CODICE", "DESCRIZIONE", "DITTA", "PIANO=0", "", True)},
            {FiltroApplicabile.Categoria, New ConfigFiltroApplicabile(FiltroApplicabile.Categoria, DBSelection.Azienda, "an_enti_categ", "CODICE", "DESCRIZIONE", "DITTA", "", "", True)}
        }

        Select Case Tipo
            Case TipoCalc.ResiduoOrdiniClienti, TipoCalc.ResiduoOrdiniClientiINSOLVENTI, TipoCalc.ResiduoOrdiniClientiScaduti, TipoCalc.ResiduoOrdiniClientiScadutiINSOLVENTI,
                 TipoCalc.BolleClientiDaFatturare, TipoCalc.BolleClientiDaFatturareINSOLVENTI, TipoCalc.FattureNonContabilizzate, TipoCalc.FattureNonContabilizzateINSOLVENTI,
                 TipoCalc.NoteAccreditoNonContabilizzate, TipoCalc.NoteAccreditoNonContabilizzateINSOLVENTI
                Return New List(Of ConfigFiltroApplicabile) From {Filtri(FiltroApplicabile.ModalitaPagamento), Filtri(FiltroApplicabile.Causale).CopyWith("an_causaliven"), Filtri(FiltroApplicabile.Banca), Filtri(FiltroApplicabile.Categoria)}
            Case TipoCalc.ResiduoOrdiniFornitori, TipoCalc.BolleFornitoriNonFatturare, TipoCalc.FattureFornitoreNonContabilizzate
                Return New List(Of ConfigFiltroApplicabile) From {Filtri(FiltroApplicabile.ModalitaPagamento), Filtri(FiltroApplicabile.Causale).CopyWith("an_causaliacq"), Filtri(FiltroApplicabile.Banca), Filtri(FiltroApplicabile.Categoria)}
            Case TipoCalc.ScadenziarioClientiNONSCADUTE, TipoCalc.ScadenziarioClientiSCADUTE, TipoCalc.ScadenziarioFornitori
                ' In this group the Categoria filter comes before Banca, unlike the order used for
                ' the order and invoice types.
                Return New List(Of ConfigFiltroApplicabile) From {Filtri(FiltroApplicabile.ModalitaPagamento), Filtri(FiltroApplicabile.ContoRiepilogo), Filtri(FiltroApplicabile.Categoria), Filtri(FiltroApplicabile.Banca)}
            Case TipoCalc.Provvigioni, TipoCalc.DistinteClientiInBanca
                Return New List(Of ConfigFiltroApplicabile) From {Filtri(FiltroApplicabile.ModalitaPagamento)}
            Case TipoCalc.RateFinanziamenti, TipoCalc.InteressiRateFinanziamenti
                Return New List(Of ConfigFiltroApplicabile) From {Filtri(FiltroApplicabile.ModalitaPagamento), Filtri(FiltroApplicabile.Banca)}
            Case Else
                Return New List(Of ConfigFiltroApplicabile)
        End Select
    End Function

    ''' <summary>
    ''' Maps a filter to the an_liquid_param column that holds its ModalitaFiltro. These are the
    ''' same names RiempiStrutturaParametro reads. An unhandled filter returns "".
    ''' </summary>
    Public Shared Function NomeCampoModalitaDaFiltro(Filtro As FiltroApplicabile) As String
        Select Case Filtro
            Case FiltroApplicabile.ModalitaPagamento
                Return "MODALITAMODPAG"
            Case FiltroApplicabile.Causale
                Return "MODALITACAUSALI"
            Case FiltroApplicabile.Banca
                Return "MODALITABANCHE"
            Case FiltroApplicabile.ContoRiepilogo
                Return "MODALITACONTIRIEPILOGO"
            Case FiltroApplicabile.Categoria
                Return "MODALITACATEGORIE"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Maps a filter to the an_liquid_param column that holds its selected codes, paired with the
    ''' modality column above.
    ''' </summary>
    Public Shared Function NomeCampoDaFiltro(Filtro As FiltroApplicabile) As String
        Select Case Filtro
            Case FiltroApplicabile.ModalitaPagamento
                Return "TIPOMODPAG"
            Case FiltroApplicabile.Causale
                Return "CAUSALI"
            Case FiltroApplicabile.Banca
                Return "BANCHE"
            Case FiltroApplicabile.ContoRiepilogo
                Return "CONTIRIEPILOGO"
            Case FiltroApplicabile.Categoria
                Return "CATEGORIE"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Builds a descending sort expression for one filter. An empty code column ranks 0, modality 1
    ''' ranks 1, and any other modality ranks 2. So with DESC, a row with codes and modality 2 sorts
    ''' before one with modality 1, and rows with no codes sort last.
    ''' </summary>
    Private Function Sql_OrdinamentoParametri(Filtro As FiltroApplicabile) As String
        Return "CASE WHEN " & NomeCampoDaFiltro(Filtro) & " = '' THEN 0 ELSE CASE WHEN " & NomeCampoModalitaDaFiltro(Filtro) & " = " & 1 & " THEN 1 ELSE 2 END END DESC"
    End Function

    ''' <summary>
    ''' Joins the five expressions with commas, so Categoria is the primary sort key and
    ''' ModalitaPagamento the last tie-breaker.
    ''' </summary>
    Private Function CalcolaOrdinamentoParametri() As String
        Return String.Join(",", New String() {Sql_OrdinamentoParametri(FiltroApplicabile.Categoria),
                                              Sql_OrdinamentoParametri(FiltroApplicabile.ContoRiepilogo),
                                              Sql_OrdinamentoParametri(FiltroApplicabile.Banca),
                                              Sql_OrdinamentoParametri(FiltroApplicabile.Causale),
                                              Sql_OrdinamentoParametri(FiltroApplicabile.ModalitaPagamento)})
    End Function

    ''' <summary>
    ''' Expects an enumerator already advanced with MoveNext, whose Current is a DataRow of
    ''' an_liquid_param. Every column is converted explicitly, so a DBNull in any column makes a
    ''' conversion throw. The row then comes back as Nothing after logging.
    ''' </summary>
    Private Function RiempiStrutturaParametro(RigheDati As IEnumerator) As Parametro
        Try
            Return New Parametro With {
                .Chiave = CInt(RigheDati.Current("CHIAVE")),
                .TipoCalc = CType(RigheDati.Current("TIPOCALC"), TipoCalc),
                .CodGruppo = CStr(RigheDati.Current("CODGRUPPO")),
                .Segno = CType(RigheDati.Current("SEGNO"), Segno),
                .PosticipoScad = CInt(RigheDati.Current("POSTSCAD")),
                .TipoPosticipoScad = CType(RigheDati.Current("TIPOPOSTSCAD"), TipoPosticipoScadenze),
                .PercRisc = CDec(RigheDati.Current("PERCRISC")),
                .CodGruppoIva = CStr(RigheDati.Current("CODGRUPPOIVA")),
                .TipoModPag = CStr(RigheDati.Current("TIPOMODPAG")),
                .ModalitaModPag = CType(RigheDati.Current("MODALITAMODPAG"), ModalitaFiltro),
                .Causali = CStr(RigheDati.Current("CAUSALI")),
                .ModalitaCausali = CType(RigheDati.Current("MODALITACAUSALI"), ModalitaFiltro),
                .Banche = CStr(RigheDati.Current("BANCHE")),
                .ModalitaBanche = CType(RigheDati.Current("MODALITABANCHE"), ModalitaFiltro),
                .ContiRiepilogo = CStr(RigheDati.Current("CONTIRIEPILOGO")),
                .ModalitaContiRiepilogo = CType(RigheDati.Current("MODALITACONTIRIEPILOGO"), ModalitaFiltro),
                .Categorie = CStr(RigheDati.Current("CATEGORIE")),
                .ModalitaCategorie = CType(RigheDati.Current("MODALITACATEGORIE"), ModalitaFiltro)
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single read, with no transaction.
    ''' </summary>
    Public Function RecuperaParametro(ChiaveParam As Integer) As Parametro
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Param As Parametro = RecuperaParametro(DBData, ChiaveParam)
            DBData.Close()
            Return Param
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaParametro(ByRef DBData As OdbcConnection, ChiaveParam As Integer) As Parametro
        Try
            Return RecuperaParametro(DBData, Nothing, ChiaveParam)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the parameter with key ChiaveParam among the current company's rows whose STATO is
    ''' null or empty. The loop keeps overwriting Param, so with several matching rows the last one
    ''' read wins, and with none the result is Nothing.
    ''' </summary>
    Public Function RecuperaParametro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveParam As Integer) As Parametro
        Try
            Dim Sql As String = "SELECT * FROM an_liquid_param WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & ChiaveParam
            Dim Cmd As OdbcCommand = Nothing
            ' A command on a connection with an open transaction must be enlisted in that
            ' transaction, so it is bound to DBDataTran only when one is supplied.
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            ' The adapter fills a disconnected DataTable, so the rows stay readable after the
            ' caller closes the connection.
            Dim Adapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable()
            Adapter.Fill(Tabella)
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Param As Parametro = Nothing
            While Righe.MoveNext()
                Param = RiempiStrutturaParametro(Righe)
            End While
            Return Param
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaParametri() As ArrayList
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista As ArrayList = RecuperaListaParametri(DBData)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaParametri(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaParametri(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all active parameters of the current company in table order, as an ArrayList of
    ''' Parametro. A row that fails conversion adds a Nothing element rather than being skipped. An
    ''' empty table gives an empty list, while a query error gives Nothing.
    ''' </summary>
    Public Function RecuperaListaParametri(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim Sql As String = "SELECT * FROM an_liquid_param WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim Adapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable()
            Adapter.Fill(Tabella)
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Lista As New ArrayList()
            While Righe.MoveNext()
                Lista.Add(RiempiStrutturaParametro(Righe))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the parameters linked to a group code, on its own connection. Passing False for
    ''' FiltraStato also returns parameters whose STATO is set.
    ''' </summary>
    Public Function RecuperaListaParametriDaGruppo(CodiceGruppo As String, Optional FiltraStato As Boolean = True) As ArrayList
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista As ArrayList = RecuperaListaParametriDaGruppo(DBData, CodiceGruppo, FiltraStato)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaParametriDaGruppo(ByRef DBData As OdbcConnection, CodiceGruppo As String, Optional FiltraStato As Boolean = True) As ArrayList
        Try
            Return RecuperaListaParametriDaGruppo(DBData, Nothing, CodiceGruppo, FiltraStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches the code against both CODGRUPPO and CODGRUPPOIVA, so one call returns the parameters
    ''' that use it either as a group or as a VAT group. For example, code "G1" returns a row with
    ''' CODGRUPPO "X" and CODGRUPPOIVA "G1".
    ''' </summary>
    Public Function RecuperaListaParametriDaGruppo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceGruppo As String, Optional FiltraStato As Boolean = True) As ArrayList
        Try
            Dim Sql As String = "SELECT DISTINCT * FROM an_liquid_param WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            ' The status condition is appended only when FiltraStato is True. Otherwise rows of
            ' every STATO are returned.
            If FiltraStato Then Sql &= " AND (STATO IS NULL OR STATO = '')"
            Sql = Sql & " AND ( CODGRUPPO = '" & Utility.ValidateString(CodiceGruppo, MatchType.ExactMatch) & "'"
            Sql = Sql & " OR CODGRUPPOIVA = '" & Utility.ValidateString(CodiceGruppo, MatchType.ExactMatch) & "')"
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim Adapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable()
            Adapter.Fill(Tabella)
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Lista As New ArrayList()
            While Righe.MoveNext()
                Lista.Add(RiempiStrutturaParametro(Righe))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and returns the list of calculation types produced by the connection
    ''' overload. On any failure it logs and returns Nothing.
    ''' </summary>
    Public Function RecuperaListaCalcoliDaEffettuare() As List(Of TipoCalc)
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista As List(Of TipoCalc) = RecuperaListaCalcoliDaEffettuare(DBData)
            DBData.Close()
            Return Lista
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
    ''' Delegates to the transactional overload with no transaction, and turns any exception into a
    ''' logged Nothing.
    ''' </summary>
    Public Function RecuperaListaCalcoliDaEffettuare(ByRef DBData As OdbcConnection) As List(Of TipoCalc)
        Try
            Return RecuperaListaCalcoliDaEffettuare(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
End Namespace
