' Reads, lists and creates sales DDT header data over ODBC: it looks up headers in dt_ddtven_head
' by exact or suffix number, lists keys in dt_ddtven_head_pa whose tracking number is still
' unsent, fetches the newest address row from dt_ddtven_indi, inserts a new header with its notes,
' and resolves a numbering counter code from a causal. Three of the lookups come in three
' overloads: one opens its own connection from Login.DBAziendaString, one takes a caller's
' connection, and a worker also takes an optional transaction and enlists its command in it when
' one is given. Every query accepts rows whose DITTA is null, empty or Login.Azienda, bound as the
' first positional ? parameter. Failures are logged through Utility.LogRecord with Login.Utente
' and reported as Nothing, -1 or "" instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniDDTVendita
    ''' <summary>
    ''' recupera l'archivio testata ddt vendita in base al numero del ddt
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="NumDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataDDTVenditaDaNumDDT(ByRef DBdata As Odbc.OdbcConnection, _
                                               ByRef DBdataTran As Odbc.OdbcTransaction, _
                                               ByVal NumDDT As String, ByVal DataDDT As Integer) As TestataDDTVendita

        ' Returns the header whose NUMERODDT matches the trimmed NumDDT and whose DATADDT equals
        ' DataDDT, with no STATO filter, unlike the other lookups. When no row matches, the
        ' freshly built empty TestataDDTVendita is returned, so callers tell "not found" (empty
        ' header) apart from "failed" (Nothing).
        Try
            Dim TestataDDTVendita As New TestataDDTVendita
            Dim CmdSQL As String
            ' NumDDT & "" turns Nothing into an empty string so Trim cannot throw before
            ' Utility.ValidateString runs; DITTA is the only ? placeholder in the text.
            CmdSQL = "SELECT * FROM dt_ddtven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND NUMERODDT = '" & Utility.ValidateString((NumDDT & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"

            ' DataDDT is appended as a bare integer, the same yyyyMMdd numeric form that the LIKE
            ' lookup below parses, so the column is compared as a number rather than a quoted
            ' string.
            CmdSQL = CmdSQL & " AND DATADDT=" & DataDDT

            Dim Cmd As Odbc.OdbcCommand
            ' With no transaction the command runs on the connection alone; when a transaction is
            ' open on the connection, an OdbcCommand must be given it or execution fails, hence
            ' the two constructors.
            If (DBdataTran Is Nothing) Then
                Cmd = New Odbc.OdbcCommand(CmdSQL, DBdata)
            Else
                Cmd = New Odbc.OdbcCommand(CmdSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not name, so this value fills the single ? in the
            ' DITTA test; Login.Azienda & "" sends an empty string instead of Nothing.
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DA_READ As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Cmd)
            Dim DT_READ As New DataTable
            DA_READ.Fill(DT_READ)
            ' RiempiStrutturaTestataDDTVendita receives the enumerator positioned on the current
            ' row; with several matches each one overwrites the previous result, so the last row
            ' returned by the query wins.
            Dim RW_READ As IEnumerator = DT_READ.Rows.GetEnumerator
            While RW_READ.MoveNext
                TestataDDTVendita = RiempiStrutturaTestataDDTVendita(RW_READ)
            End While

            RecuperaTestataDDTVenditaDaNumDDT = TestataDDTVendita
        Catch ex As Exception
            ' Any exception, including a failed Fill, is logged and turned into Nothing.
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataDDTVenditaDaNumDDT = Nothing
        End Try

    End Function


    ''' <summary>
    ''' recupera l'archivio testata ddt vendita LIKE IL NumDDT
    ''' </summary>
    ''' <param name="NumDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <param name="ControllaSoloAnno"></param>
    ''' <param name="Magazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataDDTVenditaLikeNumDDT(ByVal NumDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal ControllaSoloAnno As Boolean, _
                                              ByVal Magazzino As String) As TestataDDTVendita

        ' Opens a connection of its own, delegates to the transaction-aware worker with no
        ' transaction and closes it; the Finally also closes it when Open or the query threw, so
        ' the connection is closed on every path.
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Goes straight to the six-argument worker, passing Nothing as the transaction.
            RecuperaTestataDDTVenditaLikeNumDDT = RecuperaTestataDDTVenditaLikeNumDDT(DBData, Nothing, NumDDT, DataDDT, ControllaSoloAnno, Magazzino)
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataDDTVenditaLikeNumDDT = Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' recupera l'archivio testata ddt vendita LIKE IL NumDDT
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="NumDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <param name="ControllaSoloAnno"></param>
    ''' <param name="Magazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataDDTVenditaLikeNumDDT(ByRef DBdata As Odbc.OdbcConnection, _
                                               ByVal NumDDT As String, _
                                               ByVal DataDDT As Integer, _
                                               ByVal ControllaSoloAnno As Boolean, _
                                               ByVal Magazzino As String) As TestataDDTVendita

        ' Uses a connection the caller owns and leaves open; only the transaction is fixed to
        ' Nothing.
        Try
            RecuperaTestataDDTVenditaLikeNumDDT = RecuperaTestataDDTVenditaLikeNumDDT(DBdata, Nothing, NumDDT, DataDDT, ControllaSoloAnno, Magazzino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataDDTVenditaLikeNumDDT = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Worker for the suffix search: returns the last header whose number ends with NumDDT and
    ''' whose STATO is unset, optionally limited to one warehouse and to the exact date or just its
    ''' year, an empty header when none matches, or Nothing on error.
    ''' </summary>
    Public Function RecuperaTestataDDTVenditaLikeNumDDT(ByRef DBdata As Odbc.OdbcConnection, _
                                              ByRef DBdataTran As Odbc.OdbcTransaction, _
                                              ByVal NumDDT As String, _
                                              ByVal DataDDT As Integer, _
                                              ByVal ControllaSoloAnno As Boolean, _
                                              ByVal Magazzino As String) As TestataDDTVendita

        Try
            Dim TestataDDTVendita As New TestataDDTVendita
            Dim CmdSQL As String
            ' The pattern is '%' followed by the number, so a search for 123 also matches 00123 or
            ' X123; several headers may qualify and the last one read is returned.
            CmdSQL = "SELECT * FROM dt_ddtven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO = '') AND NUMERODDT LIKE '%" & Utility.ValidateString((NumDDT & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            ' The MAGAZZINO placeholder is added only for a non-blank warehouse, and the binding
            ' below uses the same test, so the count of ? marks and bound values always agree.
            If Not (Magazzino & "").Trim = "" Then
                CmdSQL = CmdSQL & " AND MAGAZZINO = ?"
            End If
            ' The date filter is applied only when Utility.IsDate accepts DataDDT as text;
            ' otherwise headers of any date can match.
            If Utility.IsDate(DataDDT & "") Then
                If ControllaSoloAnno Then
                    ' A new DateTimeFormatInfo is culture-independent, so parsing the yyyyMMdd
                    ' text does not depend on the machine's locale. For year Y the clause becomes
                    ' DATADDT >= Y0101 AND DATADDT <= Y1231, built by joining the year to the
                    ' fixed day suffixes.
                    Dim dtData = Date.ParseExact(DataDDT & "", "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                    CmdSQL = CmdSQL & " AND DATADDT >= " & dtData.Year & "0101 AND DATADDT <= " & dtData.Year & "1231"
                Else
                    CmdSQL = CmdSQL & " AND DATADDT=" & DataDDT
                End If
            End If

            Dim Cmd As Odbc.OdbcCommand
            If (DBdataTran Is Nothing) Then
                Cmd = New Odbc.OdbcCommand(CmdSQL, DBdata)
            Else
                Cmd = New Odbc.OdbcCommand(CmdSQL, DBdata, DBdataTran)
            End If
            ' Order matters: DITTA is bound first and MAGAZZINO second, matching the order of ?
            ' marks in the SQL; swapping these lines would compare the company code against the
            ' warehouse column.
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Not (Magazzino & "").Trim = "" Then
                Cmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino)
            End If

            Dim DA_READ As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Cmd)
            Dim DT_READ As New DataTable
            DA_READ.Fill(DT_READ)
            Dim RW_READ As IEnumerator = DT_READ.Rows.GetEnumerator
            ' As in the exact lookup, each matching row overwrites the previous one, so the last
            ' row read wins.
            While RW_READ.MoveNext
                TestataDDTVendita = RiempiStrutturaTestataDDTVendita(RW_READ)
            End While

            RecuperaTestataDDTVenditaLikeNumDDT = TestataDDTVendita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataDDTVenditaLikeNumDDT = Nothing
        End Try

    End Function

    ''' <summary>
    ''' restituisce l'elenco delle chiavi dei ddt di vendita con numero di tracking non ancora inviato
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDDTTrackNumberNonInviato() As ArrayList

        ' Opens its own connection, delegates with no transaction and always closes it; returns
        ' Nothing if opening or querying fails.
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaDDTTrackNumberNonInviato = RecuperaListaDDTTrackNumberNonInviato(DBData, Nothing)
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDDTTrackNumberNonInviato = Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' restituisce l'elenco delle chiavi dei ddt di vendita con numero di tracking non ancora inviato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDDTTrackNumberNonInviato(ByRef DBData As Odbc.OdbcConnection) As ArrayList

        ' Runs on the caller's open connection without a transaction.
        Try
            RecuperaListaDDTTrackNumberNonInviato = RecuperaListaDDTTrackNumberNonInviato(DBData, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDDTTrackNumberNonInviato = Nothing
        End Try

    End Function

    ''' <summary>
    ''' restituisce l'elenco delle chiavi dei ddt di vendita con numero di tracking non ancora inviato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDDTTrackNumberNonInviato(ByRef DBData As Odbc.OdbcConnection, _
                                                ByRef DBDataTran As Odbc.OdbcTransaction) As ArrayList
        ' Collects CHIAVE from dt_ddtven_head_pa for rows of the current or blank company with no
        ' STATO, a tracking number present and TRACKSENT = 0. TRACKNUM <> '' also drops rows where
        ' TRACKNUM is NULL, since a comparison with NULL is never true in SQL.
        Try
            Dim StrSQL As String
            StrSQL = "SELECT CHIAVE FROM dt_ddtven_head_pa" & _
                     " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                     " AND (STATO IS NULL OR STATO = '')" & _
                     " AND TRACKNUM <> ''" & _
                     " AND TRACKSENT = 0"

            Dim cmd As OdbcCommand
            If (DBDataTran Is Nothing) Then
                cmd = New OdbcCommand(StrSQL, DBData)
            Else
                cmd = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DA_Read As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim DT_Read As New DataTable
            DA_Read.Fill(DT_Read)
            Dim RW_Read As IEnumerator = DT_Read.Rows.GetEnumerator
            ' The list stays empty when nothing qualifies; Nothing is returned only when the query
            ' throws.
            Dim IDcodici As ArrayList = New ArrayList
            While RW_Read.MoveNext
                ' Current is typed Object, so indexing it by column name relies on late binding to
                ' DataRow; the raw CHIAVE value is stored unconverted.
                IDcodici.Add(RW_Read.Current("CHIAVE"))
            End While
            RecuperaListaDDTTrackNumberNonInviato = IDcodici

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDDTTrackNumberNonInviato = Nothing
        End Try
    End Function

    ''' <summary>
    ''' ricupera l'ultimo indirizzo selezionato del documento
    ''' </summary>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaUltimoIndizzoDDT(ByVal ChiaveDDT As Integer) As IndizzoDDTVendita

        ' Opens its own connection, delegates to the worker with no transaction and closes it on
        ' every path; Nothing signals failure.
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaUltimoIndizzoDDT = RecuperaUltimoIndizzoDDT(DBData, Nothing, ChiaveDDT)
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaUltimoIndizzoDDT = Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' restituisce l'ultimo indizzo ddt 
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaUltimoIndizzoDDT(ByRef DBData As Odbc.OdbcConnection, _
                                      ByVal ChiaveDDT As Integer) As IndizzoDDTVendita

        ' Same lookup on a connection the caller keeps open, with no transaction.
        Try
            RecuperaUltimoIndizzoDDT = RecuperaUltimoIndizzoDDT(DBData, Nothing, ChiaveDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaUltimoIndizzoDDT = Nothing
        End Try

    End Function

    ''' <summary>
    ''' ricupera l'ultimo indirizzo selezionato del documento
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaUltimoIndizzoDDT(ByRef DBData As Odbc.OdbcConnection, _
                                      ByRef DBDataTran As Odbc.OdbcTransaction, _
                                      ByVal ChiaveDDT As Integer) As IndizzoDDTVendita
        ' Finds the address rows of one DDT by CHIAVEDDT, ignoring any with a STATO set; ChiaveDDT
        ' is an Integer appended directly, so only DITTA is a bound parameter.
        Try
            Dim StrSQL As String
            StrSQL = "SELECT * FROM dt_ddtven_indi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" & _
                                                     " AND CHIAVEDDT = " & ChiaveDDT
            ' Descending PWDATA puts the most recent address first, which is the row the loop
            ' below takes.
            StrSQL &= " ORDER BY PWDATA DESC"
            Dim cmd As OdbcCommand
            If (DBDataTran Is Nothing) Then
                cmd = New OdbcCommand(StrSQL, DBData)
            Else
                cmd = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DA_Read As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim DT_Read As New DataTable
            DA_Read.Fill(DT_Read)
            Dim RW_Read As IEnumerator = DT_Read.Rows.GetEnumerator
            Dim StrutturaDoc As New IndizzoDDTVendita
            ' Exit While stops after the first row, so only the newest address is filled; with no
            ' rows an empty IndizzoDDTVendita is returned, not Nothing.
            While RW_Read.MoveNext
                StrutturaDoc = RiempiStrutturaIndirizzoDDTVendita(RW_Read)
                Exit While
            End While
            RecuperaUltimoIndizzoDDT = StrutturaDoc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaUltimoIndizzoDDT = Nothing
        End Try
    End Function


    ''' <summary>
    ''' crea il ddt di vendita
    ''' </summary>
    ''' <returns>chiaveddt se tutto ok, -1 se ci sono stati problemi</returns>
    Public Function CreaTestataDDTVendita(ByRef NumeroDDT As String, ByVal DataDDT As Integer, ByVal CodiceIntestatario As String, ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, _
                                   ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal Magazzino As String, _
                                   ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal TotaleColli As Integer, ByVal Pallet As Integer, ByVal DataOraSpedizione As DateTime, ByVal Vettore As String, ByVal Vettore2 As String, _
                                   ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal DettagliRitiro As String, ByVal ScontoPagamento As Decimal, _
                                   ByVal BancaCliente As String, ByVal InserisciNoteElemento As Boolean, ByVal TipoSped As String, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal TotaleVolume As Decimal, _
                                   ByVal ColliSfusi As Integer, ByVal DataConsegnaReale As DateTime, ByVal Rotta As String, ByVal TotaleVolumeTeorico As Decimal, ByVal CalcolaDefaultBlocchi As Boolean, BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        ' Wraps creation in a transaction of its own: begins it, delegates to the worker, commits
        ' only when a positive key comes back, and otherwise rolls back and returns -1. NumeroDDT
        ' is ByRef and passed through, so a number assigned during creation reaches the caller.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim result As Integer = CreaTestataDDTVendita(DBData, DBDataTran, NumeroDDT, DataDDT, CodiceIntestatario, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, _
                                                          ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, Magazzino, ModalitaConsegna, ModalitaSpedizione, TotaleColli, Pallet, DataOraSpedizione, _
                                                          Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, DettagliRitiro, ScontoPagamento, _
                                                          BancaCliente, InserisciNoteElemento, TipoSped, PesoNetto, PesoLordo, PesoPallet, TotaleVolume, ColliSfusi, DataConsegnaReale, Rotta, TotaleVolumeTeorico, CalcolaDefaultBlocchi, BlkDDTInFat)

            ' The worker logs its own errors and returns -1 without throwing, so this check turns
            ' that result into an exception to reach the rollback below.
            If Not (result > 0) Then
                Throw New Exception("er_CreaTestataDDTVendita")
            End If

            DBDataTran.Commit()
            DBData.Close()

            CreaTestataDDTVendita = result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing only when the failure happened before BeginTransaction,
            ' for example when Open threw, so there is nothing to roll back then.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            CreaTestataDDTVendita = -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' crea il ddt di vendita
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <returns>chiaveddt</returns>
    Public Function CreaTestataDDTVendita(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                           ByRef NumeroDDT As String, ByVal DataDDT As Integer, ByVal CodiceIntestatario As String, ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, _
                                           ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal Magazzino As String, _
                                           ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal TotaleColli As Integer, ByVal Pallet As Integer, ByVal DataOraSpedizione As DateTime, _
                                           ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, _
                                           ByVal DettagliRitiro As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal InserisciNoteElemento As Boolean, ByVal TipoSped As String, ByVal PesoNetto As Decimal, _
                                           ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal TotaleVolume As Decimal, ByVal ColliSfusi As Integer, ByVal DataConsegnaReale As DateTime, ByVal Rotta As String, _
                                           ByVal TotaleVolumeTeorico As Decimal, ByVal CalcolaDefaultBlocchi As Boolean, BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        ' Validates the causal, numbers the document if no number was given, loads the holder and
        ' derives defaults, inserts the header row, then adds notes from the causal and optionally
        ' from the holder. Everything runs on the caller's connection and transaction, so the
        ' caller decides commit or rollback; any failing step throws here and the method returns
        ' -1.
        Try
            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim FunzioniElem As New FunzioniAnagrafiche(Login)
            Dim FunzioniDocum As New FunzioniDocumentale(Login)

            Dim causale As FunzioniAnagrafiche.CausaleVendita
            causale = FunzioniElem.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            ' An empty Codice means the causal was not found, and creation stops before anything
            ' is written.
            If causale.Codice = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)
            End If

            ' Only a blank number triggers automatic numbering; a number supplied by the caller is
            ' used as given and is not passed to ControllaNumeroDDTVendita here.
            If NumeroDDT = "" Then
                NumeroDDT = Funzioni.calcolaNumDoc(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, causale.TipoCausale, causale.Codice, DataDDT, "", 0, "", "", Nothing, True, False)
                If NumeroDDT = "" Then
                    Throw New Exception("er_CalcolaNumDoc")
                End If

                ' A non-empty result is an error code, appended to the exception message so the
                ' log shows which check rejected the generated number.
                Dim ControlloNumDDT As String = ControllaNumeroDDTVendita(DBdata, DBdataTran, NumeroDDT, DataDDT, causale, 0, True)
                If Not (ControlloNumDDT = "") Then
                    Throw New Exception("er_ControllaNumeroDDTVendita_" & ControlloNumDDT)
                End If
            End If

            'suo allineamento con elemento e aggiunta annotazioni
            Dim FunzioniElementi As New FunzioniElementi(Login)
            ' The holder is loaded with default address retrieval; a blank Codice means it does
            ' not exist and creation stops.
            Dim elemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If (elemento.Codice & "").Trim = "" Then
                Throw New Exception("er_Intestatario_" & CodiceIntestatario)
            End If
            ' When IndirizzoAlternativo equals the first address loaded for the holder, it is
            ' cleared; both codes are trimmed, so "A1 " and "A1" count as equal.
            If Not elemento.Indirizzi Is Nothing AndAlso elemento.Indirizzi.Count > 0 Then
                If (IndirizzoAlternativo & "").Trim = (elemento.Indirizzi(0).Codice & "").trim Then
                    IndirizzoAlternativo = "" 'metto indirizzo principale null
                End If
            End If

            ' With CalcolaDefaultBlocchi the caller's BlkDDTInFat is replaced: a holder whose
            ' financial attributes code is zero or less gets TipoBloccoMov.No, any other takes its
            ' own BlkDDTinFat. Without the flag the passed value is kept.
            If CalcolaDefaultBlocchi Then
                If elemento.AttributiFinanziari.Codice <= 0 Then
                    BlkDDTInFat = TelnoVan.TelnoVan.TipoBloccoMov.No
                Else
                    BlkDDTInFat = elemento.AttributiFinanziari.BlkDDTinFat
                End If
            End If

            'TIPO DOC
            Dim TipoDoc As String = FunzioniDocum.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, causale.TipoCausale, causale.Codice)
            ' Creation stops when no document type is configured for DDTVEN with this causal.
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_DDTVEN_" & CausaleVendita)
            End If
            ' This is the token searched for in the causal's RiportaNotaSuTipiDoc list before its
            ' note is copied onto the header.
            Dim tipoFonteDoc As String = "DDTVENDITA"


            'rotta di passaggio
            If (Rotta & "").Trim = "" Then
                ' A route code is generated only when none was supplied and the GestioneRotte
                ' module is in use: the next ROTTA counter value is computed and then stored with
                ' SettaContatoreNumeroDoc, so both calls must stay in this order within the same
                ' transaction.
                If Funzioni.ControllaUtilizzoModulo("GestioneRotte", "", "", Login.Azienda) Then
                    Dim arrayConfCodici As ArrayList = Funzioni.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA", Nothing)
                    ' CInt(DateTime.Now.ToString("yyyy")) gives the current year as an integer,
                    ' taken from the system clock rather than from DataDDT.
                    Rotta = Funzioni.calcolaNumDoc_Contatore(DBdata, DBdataTran, arrayConfCodici, CInt(DateTime.Now.ToString("yyyy")), True)
                    Funzioni.SettaContatoreNumeroDoc(DBdata, DBdataTran, Rotta, CInt(DateTime.Now.ToString("yyyy")), arrayConfCodici)
                End If

            End If


            ' Writes the header row and returns its key; any value that is not positive aborts
            ' creation.
            Dim ChiaveTestataDDTVendita As Integer = InserisciTestataDDTVendita_Dati(DBdata, DBdataTran, NumeroDDT, DataDDT, CodiceIntestatario, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, _
                                                                                     ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, Magazzino, ModalitaConsegna, ModalitaSpedizione, _
                                                                                     TotaleColli, Pallet, DataOraSpedizione, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, _
                                                                                     OrigineMerce, DettagliRitiro, ScontoPagamento, BancaCliente, TipoSped, PesoNetto, PesoLordo, PesoPallet, TotaleVolume, _
                                                                                     ColliSfusi, DataConsegnaReale, TotaleVolumeTeorico, Rotta, BlkDDTInFat)
            If Not (ChiaveTestataDDTVendita > 0) Then
                Throw New Exception("er_InserisciTestataDDTVendita_Dati")
            End If

            ' The causal's note goes to the "FONDO" position only when RiportaNotaSuTipiDoc
            ' contains DDTVENDITA. The same text, searched as a case-sensitive substring, sets the
            ' three flags passed along: "DDTVENDITA;FATTURAVENDITA" gives FonteFatturaVendita True
            ' and FontePackingList and FonteDDTTraspo False.
            If Not (causale.Codice & "").Trim = "" Then
                'inserisco note da causale
                If Not (causale.Nota & "").Trim = "" Then
                    If Not (causale.RiportaNotaSuTipiDoc & "").Trim = "" Then
                        If Not causale.RiportaNotaSuTipiDoc.IndexOf(tipoFonteDoc) = -1 Then
                            Dim FontePackingList As Boolean = False
                            If Not (causale.RiportaNotaSuTipiDoc & "").Trim = "" Then
                                If Not causale.RiportaNotaSuTipiDoc.IndexOf("PACKINGLIST") = -1 Then FontePackingList = True
                            End If
                            Dim FonteFatturaVendita As Boolean = False
                            If Not (causale.RiportaNotaSuTipiDoc & "").Trim = "" Then
                                If Not causale.RiportaNotaSuTipiDoc.IndexOf("FATTURAVENDITA") = -1 Then FonteFatturaVendita = True
                            End If
                            Dim FonteDDTTraspo As Boolean = False
                            If Not (causale.RiportaNotaSuTipiDoc & "").Trim = "" Then
                                If Not causale.RiportaNotaSuTipiDoc.IndexOf("DOCTRASPORTATORE") = -1 Then FonteDDTTraspo = True
                            End If
                            ' A False return aborts creation; the header already inserted
                            ' disappears only if the caller rolls back the shared transaction.
                            If Not InserisciNotaTestataDDTVendita(DBdata, DBdataTran, ChiaveTestataDDTVendita, _
                                                                  causale.Nota, _
                                                                  "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0, FontePackingList, FonteFatturaVendita, FonteDDTTraspo) Then

                                Throw New Exception("er_InserisciNotaTestataDDTVendita")
                            End If
                        End If
                    End If
                End If
            End If


            'inserisce eventuali note
            If InserisciNoteElemento Then
                ' Holder notes are copied only on request, and a failure aborts creation in the
                ' same way as a failed causal note.
                If Not InserisciNoteTestataDaElemento(DBdata, DBdataTran, ChiaveTestataDDTVendita, elemento.Codice, "", "") Then
                    Throw New Exception("er_InserisciNoteTestataDaElemento_" & elemento.Codice)
                End If
            End If

            ' The new header key is returned only after every note step has succeeded.
            CreaTestataDDTVendita = ChiaveTestataDDTVendita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CreaTestataDDTVendita = -1
        End Try

    End Function

    ''' <summary>
    ''' recupera il codice del padcontatore utilizzato nella generazione del docunto in questione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Causale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function recuperaCodiceContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Causale As String) As String

        ' Resolves the first counter code configured for DDTVEN numbering under the given causal:
        ' it takes the ArrayList of the first hashtable entry with a non-blank key, then the
        ' codice of its first confCodici. Hashtable enumeration order is not defined, so when
        ' several keys are non-blank, which entry is read first is not fixed.
        Try
            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim FunzioniElementi As New FunzioniAnagrafiche(Login)
            Dim Contatore As String = ""

            Dim CausaleDocumento As FunzioniAnagrafiche.CausaleVendita
            CausaleDocumento = FunzioniElementi.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
            If (CausaleDocumento.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperacausaleVen_" & Causale)
            End If

            Dim strConfnumDoc As ArrayList = Nothing
            Dim hashConfNumDoc As Hashtable = Funzioni.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleDocumento.TipoCausale, CausaleDocumento.Codice)
            ' An empty configuration for the causal is treated as an error, and "" is returned.
            If (hashConfNumDoc.Count <= 0) Then
                Throw New Exception("er_hashConfNumDoc_vuoto_DDTVEN")
            End If

            Dim IDEsercizio As DictionaryEntry
            For Each IDEsercizio In hashConfNumDoc
                If Not (IDEsercizio.Key & "").Trim = "" Then
                    strConfnumDoc = CType(IDEsercizio.Value, ArrayList)
                    Exit For
                End If
            Next
            ' If every key was blank, strConfnumDoc is still Nothing and reading Count throws,
            ' which also ends in the Catch and returns "".
            If (strConfnumDoc.Count <= 0) Then
                Throw New Exception("er_listConfNumDoc_DDTVEN")
            End If

            ' Only the first configured counter is read; an element that is not a confCodici makes
            ' the loop's cast throw, ending in the Catch.
            For Each strconfCodici As FunzioniPegasoWeb.confCodici In strConfnumDoc
                Contatore = strconfCodici.codice
                Exit For
            Next

            recuperaCodiceContatore = Contatore

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An empty string is the failure value, so callers must treat "" as no counter found.
            recuperaCodiceContatore = ""
        End Try

    End Function

End Class
