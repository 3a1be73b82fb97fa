Imports System.Data.Odbc
Imports System.Math

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Returns an ArrayList of Listino objects, or Nothing on any failure. The list is ordered as
    ''' the queries run: element code, billing customer (customers only), consorzio, associazione,
    ''' category, generic. Every query shares the company, type, currency and PrezzoMinimoVendita
    ''' filters and differs only in which of CODICEELEMENTO, CONSORZIO, ASSOCIAZIONE and
    ''' CATEGORIAELEMENTO is bound.
    ''' </summary>
    Private Function RecuperaListiniElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal codElemento As String, ByVal ValiditaAl As Integer, ByVal PrezzoMinimoVendita As Boolean) As ArrayList
        Try
            Dim FEls As New FunzioniElementi(Me.Login)
            ' Addresses are not loaded and all optional flags are False. Only Codice, Tipo,
            ' Valuta, ClienteFatturazione, Consorzio, Associazione and CategoriaAppartenenza are
            ' read below.
            Dim AnagEls As FunzioniElementi.AnagraficaElementi = FEls.PrelevaAnagraficaElementi(DBdata, DBdataTran, codElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An empty Codice means the element was not found. The throw goes to the Catch, so the
            ' caller gets Nothing rather than an empty list.
            If AnagEls.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & codElemento)

            '*** Variabili
            Dim ListaListiniApplicati As New ArrayList

            '*** Cerca il listino associato
            Dim StrSQL As String
            ' Rows with a null or empty DITTA are shared across companies and match alongside the
            ' current company's rows. The three empty columns keep this query to lists bound
            ' directly to the element code.
            StrSQL = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StrSQL = StrSQL & " AND TIPOELEMENTO=?"
            StrSQL = StrSQL & " AND CODICEELEMENTO=?"
            StrSQL = StrSQL & " AND CONSORZIO=''"
            StrSQL = StrSQL & " AND ASSOCIAZIONE=''"
            StrSQL = StrSQL & " AND CATEGORIAELEMENTO=''"
            StrSQL = StrSQL & " AND VALUTA=?"
            ' The flag is concatenated as an integer, so each call returns either the normal lists
            ' or the minimum-selling-price lists, never both kinds.
            StrSQL = StrSQL & " AND PREZZOMINIMOVENDITA=" & Me.Utility.Convert_BooleanToInt(PrezzoMinimoVendita)


            Dim CMDcerca As OdbcCommand = Nothing
            ' When a transaction is open on the connection, ADO.NET requires each command to be
            ' enlisted in it. Every command in this file therefore picks the three-argument
            ' constructor when DBdataTran is set.
            If DBdataTran Is Nothing Then
                CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position and ignores the names, so the AddWithValue
            ' order must match the SQL: Ditta, TipoElemento, CodiceElemento, Valuta. The If(x, "")
            ' calls turn Nothing into an empty string.
            CMDcerca.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
            CMDcerca.Parameters.AddWithValue("@TipoElemento", If(AnagEls.Tipo, ""))
            CMDcerca.Parameters.AddWithValue("@CodiceElemento", If(AnagEls.Codice, ""))
            CMDcerca.Parameters.AddWithValue("@Valuta", If(AnagEls.Valuta, ""))

            Dim RDcerca As OdbcDataReader = CMDcerca.ExecuteReader
            Do While RDcerca.Read = True
                Dim flgValiditaOk As Object = Nothing
                ' The date check runs only when Utility.IsDate accepts ValiditaAl; otherwise every
                ' matching list is taken.
                If Utility.IsDate(ValiditaAl) Then
                    ' ControllaValiditaListinoInData returns an Object. Nothing aborts the whole
                    ' lookup through the Catch, while a true or false value decides inclusion.
                    flgValiditaOk = ControllaValiditaListinoInData(DBdata, DBdataTran, RDcerca("CHIAVE"), ValiditaAl)
                    If IsNothing(flgValiditaOk) Then Throw New Exception("er_ContollaValiditaListinoInData_" & RDcerca("CHIAVE"))
                Else
                    flgValiditaOk = True
                End If
                ' Only the key is passed to RecuperaInformazioniListino; neither the connection
                ' nor the transaction is handed on.
                If flgValiditaOk Then ListaListiniApplicati.Add(RecuperaInformazioniListino(RDcerca("CHIAVE")))
            Loop
            RDcerca.Read()


            ' For a customer (type compared case-insensitively) whose billing customer differs
            ' from its own code, the billing customer's lists are added right after the customer's
            ' own. For example, customer C2 billed to C1 gets C2's lists, then C1's.
            If AnagEls.Tipo.ToUpper = "CLIENTE" AndAlso AnagEls.Codice <> AnagEls.ClienteFatturazione Then
                '*** Cerca il listino associato del CLIFAT
                If If(AnagEls.ClienteFatturazione, "").Trim <> "" Then
                    StrSQL = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                    StrSQL = StrSQL & " AND TIPOELEMENTO=?"
                    StrSQL = StrSQL & " AND CODICEELEMENTO=?"
                    StrSQL = StrSQL & " AND CONSORZIO=''"
                    StrSQL = StrSQL & " AND ASSOCIAZIONE=''"
                    StrSQL = StrSQL & " AND CATEGORIAELEMENTO=''"
                    StrSQL = StrSQL & " AND VALUTA=?"
                    StrSQL = StrSQL & " AND PREZZOMINIMOVENDITA=" & Me.Utility.Convert_BooleanToInt(PrezzoMinimoVendita)
                    If DBdataTran Is Nothing Then
                        CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata)
                    Else
                        CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                    End If
                    CMDcerca.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
                    CMDcerca.Parameters.AddWithValue("@TipoElemento", If(AnagEls.Tipo, ""))
                    ' This is the same query as the element level, with only the CODICEELEMENTO
                    ' placeholder bound to the billing code; the positional order is unchanged.
                    CMDcerca.Parameters.AddWithValue("@CodiceElemento", If(AnagEls.ClienteFatturazione, ""))
                    CMDcerca.Parameters.AddWithValue("@Valuta", If(AnagEls.Valuta, ""))
                    RDcerca = CMDcerca.ExecuteReader
                    Do While RDcerca.Read = True
                        Dim flgValiditaOk As Object = Nothing
                        If Utility.IsDate(ValiditaAl) Then
                            flgValiditaOk = ControllaValiditaListinoInData(DBdata, DBdataTran, RDcerca("CHIAVE"), ValiditaAl)
                            If IsNothing(flgValiditaOk) Then Throw New Exception("er_ContollaValiditaListinoInData_" & RDcerca("CHIAVE"))
                        Else
                            flgValiditaOk = True
                        End If
                        If flgValiditaOk Then ListaListiniApplicati.Add(RecuperaInformazioniListino(RDcerca("CHIAVE")))
                    Loop
                    RDcerca.Read()
                End If
            End If

            '*** Cerca il listino associato della sede
            If If(AnagEls.Consorzio, "").Trim <> "" Then
                StrSQL = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                StrSQL = StrSQL & " AND TIPOELEMENTO=?"
                StrSQL = StrSQL & " AND CODICEELEMENTO=''"
                StrSQL = StrSQL & " AND CONSORZIO=?"
                StrSQL = StrSQL & " AND ASSOCIAZIONE=''"
                StrSQL = StrSQL & " AND CATEGORIAELEMENTO=''"
                StrSQL = StrSQL & " AND VALUTA=?"
                StrSQL = StrSQL & " AND PREZZOMINIMOVENDITA=" & Me.Utility.Convert_BooleanToInt(PrezzoMinimoVendita)
                If DBdataTran Is Nothing Then
                    CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata)
                Else
                    CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                End If
                CMDcerca.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
                ' The parameter order here is Ditta, TipoElemento, Consorzio, Valuta, following
                ' the placeholders above.
                CMDcerca.Parameters.AddWithValue("@TipoElemento", If(AnagEls.Tipo, ""))
                CMDcerca.Parameters.AddWithValue("@Consorzio", If(AnagEls.Consorzio, ""))
                CMDcerca.Parameters.AddWithValue("@Valuta", If(AnagEls.Valuta, ""))
                RDcerca = CMDcerca.ExecuteReader
                Do While RDcerca.Read = True
                    Dim flgValiditaOk As Object = Nothing
                    If Utility.IsDate(ValiditaAl) Then
                        flgValiditaOk = ControllaValiditaListinoInData(DBdata, DBdataTran, RDcerca("CHIAVE"), ValiditaAl)
                        If IsNothing(flgValiditaOk) Then Throw New Exception("er_ContollaValiditaListinoInData_" & RDcerca("CHIAVE"))
                    Else
                        flgValiditaOk = True
                    End If
                    If flgValiditaOk Then ListaListiniApplicati.Add(RecuperaInformazioniListino(RDcerca("CHIAVE")))
                Loop
                RDcerca.Read()
            End If

            '*** Cerca il listino associato dell'associazione se è un acquirente
            If If(AnagEls.Associazione, "").Trim <> "" Then
                StrSQL = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                StrSQL = StrSQL & " AND TIPOELEMENTO=?"
                StrSQL = StrSQL & " AND CODICEELEMENTO=''"
                StrSQL = StrSQL & " AND CONSORZIO=''"
                StrSQL = StrSQL & " AND ASSOCIAZIONE=?"
                StrSQL = StrSQL & " AND CATEGORIAELEMENTO=''"
                StrSQL = StrSQL & " AND VALUTA=?"
                StrSQL = StrSQL & " AND PREZZOMINIMOVENDITA=" & Me.Utility.Convert_BooleanToInt(PrezzoMinimoVendita)
                If DBdataTran Is Nothing Then
                    CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata)
                Else
                    CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                End If
                CMDcerca.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
                CMDcerca.Parameters.AddWithValue("@TipoElemento", If(AnagEls.Tipo, ""))
                CMDcerca.Parameters.AddWithValue("@Associazione", If(AnagEls.Associazione, ""))
                CMDcerca.Parameters.AddWithValue("@Valuta", If(AnagEls.Valuta, ""))
                RDcerca = CMDcerca.ExecuteReader
                Do While RDcerca.Read = True
                    Dim flgValiditaOk As Object = Nothing
                    If Utility.IsDate(ValiditaAl) Then
                        flgValiditaOk = ControllaValiditaListinoInData(DBdata, DBdataTran, RDcerca("CHIAVE"), ValiditaAl)
                        If IsNothing(flgValiditaOk) Then Throw New Exception("er_ContollaValiditaListinoInData_" & RDcerca("CHIAVE"))
                    Else
                        flgValiditaOk = True
                    End If
                    If flgValiditaOk Then ListaListiniApplicati.Add(RecuperaInformazioniListino(RDcerca("CHIAVE")))
                Loop
                RDcerca.Read()
            End If

            '*** Cerca il listino della categoria nella quale è inserito l'elemento
            If If(AnagEls.CategoriaAppartenenza, "").Trim <> "" Then
                StrSQL = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                StrSQL = StrSQL & " AND TIPOELEMENTO=?"
                StrSQL = StrSQL & " AND CODICEELEMENTO=''"
                StrSQL = StrSQL & " AND CONSORZIO=''"
                StrSQL = StrSQL & " AND ASSOCIAZIONE=''"
                StrSQL = StrSQL & " AND CATEGORIAELEMENTO=?"
                StrSQL = StrSQL & " AND VALUTA=?"
                StrSQL = StrSQL & " AND PREZZOMINIMOVENDITA=" & Me.Utility.Convert_BooleanToInt(PrezzoMinimoVendita)
                If DBdataTran Is Nothing Then
                    CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata)
                Else
                    CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                End If
                CMDcerca.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
                CMDcerca.Parameters.AddWithValue("@TipoElemento", If(AnagEls.Tipo, ""))
                CMDcerca.Parameters.AddWithValue("@CategoriaElemento", If(AnagEls.CategoriaAppartenenza, ""))
                CMDcerca.Parameters.AddWithValue("@Valuta", If(AnagEls.Valuta, ""))
                RDcerca = CMDcerca.ExecuteReader
                Do While RDcerca.Read = True
                    Dim flgValiditaOk As Object = Nothing
                    If Utility.IsDate(ValiditaAl) Then
                        flgValiditaOk = ControllaValiditaListinoInData(DBdata, DBdataTran, RDcerca("CHIAVE"), ValiditaAl)
                        If IsNothing(flgValiditaOk) Then Throw New Exception("er_ContollaValiditaListinoInData_" & RDcerca("CHIAVE"))
                    Else
                        flgValiditaOk = True
                    End If
                    If flgValiditaOk Then ListaListiniApplicati.Add(RecuperaInformazioniListino(RDcerca("CHIAVE")))
                Loop
                RDcerca.Read()
            End If

            '*** Cerca il listino associato all'elemento
            StrSQL = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StrSQL = StrSQL & " AND TIPOELEMENTO=?"
            StrSQL = StrSQL & " AND CODICEELEMENTO=''"
            StrSQL = StrSQL & " AND CONSORZIO=''"
            StrSQL = StrSQL & " AND ASSOCIAZIONE=''"
            StrSQL = StrSQL & " AND CATEGORIAELEMENTO=''"
            ' VALUTA='' lets a list without a currency apply to an element of any currency, while
            ' one placeholder still carries the element's currency.
            StrSQL = StrSQL & " AND (VALUTA=? OR VALUTA='')"
            StrSQL = StrSQL & " AND PREZZOMINIMOVENDITA=" & Me.Utility.Convert_BooleanToInt(PrezzoMinimoVendita)
            If DBdataTran Is Nothing Then
                CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                CMDcerca = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' Only three parameters are bound because every specific column is a literal empty
            ' string here.
            CMDcerca.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
            CMDcerca.Parameters.AddWithValue("@TipoElemento", If(AnagEls.Tipo, ""))
            CMDcerca.Parameters.AddWithValue("@Valuta", If(AnagEls.Valuta, ""))
            RDcerca = CMDcerca.ExecuteReader
            Do While RDcerca.Read = True
                Dim flgValiditaOk As Object = Nothing
                If Utility.IsDate(ValiditaAl) Then
                    flgValiditaOk = ControllaValiditaListinoInData(DBdata, DBdataTran, RDcerca("CHIAVE"), ValiditaAl)
                    If IsNothing(flgValiditaOk) Then Throw New Exception("er_ContollaValiditaListinoInData_" & RDcerca("CHIAVE"))
                Else
                    flgValiditaOk = True
                End If
                If flgValiditaOk Then ListaListiniApplicati.Add(RecuperaInformazioniListino(RDcerca("CHIAVE")))
            Loop
            RDcerca.Read()
            ' The position in the returned list follows the query order above, so index 0 holds a
            ' list from the earliest level that produced one.
            Return ListaListiniApplicati

        Catch ex As Exception
            ' Any exception is logged with the current user, and Nothing is returned. Nothing
            ' therefore marks a failure, while an empty list means no lists were found.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload: it opens its own connection from Login.DBAziendaString and asks for
    ''' normal (non-minimum-price) lists with no transaction.
    ''' </summary>
    Public Function RecuperaListiniProdotti(ByVal codProdotto As String, ByVal ValiditaAl As Integer) As ArrayList
        Dim Dbdata As New OdbcConnection
        Try
            Dbdata.ConnectionString = Me.Login.DBAziendaString
            Dbdata.Open()
            ' The private overload catches its own exceptions and returns Nothing, so Nothing can
            ' reach the caller through either path.
            Dim ListaListini As ArrayList = RecuperaListiniProdotti(Dbdata, Nothing, codProdotto, ValiditaAl, False)
            Dbdata.Close()
            Return ListaListini
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' This also closes the connection when Open or the lookup threw before the explicit
            ' Close.
            If Dbdata.State <> ConnectionState.Closed Then Dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's connection, which must already be open. It is neither opened nor closed
    ''' here, and no transaction is passed.
    ''' </summary>
    Public Function RecuperaListiniProdotti(ByRef DBdata As Odbc.OdbcConnection, ByVal codProdotto As String, ByVal ValiditaAl As Integer) As ArrayList
        Try
            Return RecuperaListiniProdotti(DBdata, Nothing, codProdotto, ValiditaAl, False)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the standalone overload, but passes True to select minimum-selling-price lists.
    ''' </summary>
    Public Function RecuperaListiniProdottiPMV(ByVal codProdotto As String, ByVal ValiditaAl As Integer) As ArrayList
        Dim Dbdata As New OdbcConnection
        Try
            Dbdata.ConnectionString = Me.Login.DBAziendaString
            Dbdata.Open()
            Dim ListaListini As ArrayList = RecuperaListiniProdotti(Dbdata, Nothing, codProdotto, ValiditaAl, True)
            Dbdata.Close()
            Return ListaListini
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Dbdata.State <> ConnectionState.Closed Then Dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant for minimum-selling-price lists; the connection is left open.
    ''' </summary>
    Public Function RecuperaListiniProdottiPMV(ByRef DBdata As Odbc.OdbcConnection, ByVal codProdotto As String, ByVal ValiditaAl As Integer) As ArrayList
        Try
            Return RecuperaListiniProdotti(DBdata, Nothing, codProdotto, ValiditaAl, True)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Searches the list rows rather than the list headers. A list qualifies when at least one of
    ''' its rows names the product and is valid on ValiditaAl. The minimum-price filter is applied
    ''' in memory on each loaded Listino.
    ''' </summary>
    Private Function RecuperaListiniProdotti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal codProdotto As String, ByVal ValiditaAl As Integer, ByVal PrezzoMinVendita As Boolean) As ArrayList
        Try
            '*** Inizializzo lista finale
            Dim ListaListiniApplicati As New ArrayList
            '*** Cerco i codici listino dove è stato inserito il prodotto
            Dim StrSQL As String = ""
            ' DISTINCT makes a list with several rows for the same product load only once.
            StrSQL = "SELECT DISTINCT CHIAVELISTINO FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
            StrSQL = StrSQL & " AND PRODOTTO=?"
            ' Both bounds are inclusive and the date is always applied, with no IsDate check. For
            ' example, a row valid from 100 to 200 matches ValiditaAl 100 or 200 but not 201.
            StrSQL = StrSQL & " AND VALIDITADA<=" & ValiditaAl
            StrSQL = StrSQL & " AND VALIDITAA>=" & ValiditaAl
            Dim CMDcercalistini As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDcercalistini = New Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                CMDcercalistini = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' The positional order is Ditta then Prodotto; the dates are literals.
            CMDcercalistini.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
            CMDcercalistini.Parameters.AddWithValue("@Prodotto", If(codProdotto, ""))
            Dim RDfind As OdbcDataReader = CMDcercalistini.ExecuteReader
            Do While RDfind.Read = True
                Dim Listino As FunzioniListini.Listino = RecuperaInformazioniListino(RDfind("CHIAVELISTINO"))
                ' Lists of the other kind are loaded and then discarded, so each row costs a
                ' RecuperaInformazioniListino call either way.
                If Listino.PrezzoMinimoVendita = PrezzoMinVendita Then ListaListiniApplicati.Add(Listino)
            Loop
            RDfind.Read()
            Return ListaListiniApplicati

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the Scaglione's category-discount fields for one list. With category codes A, B, C it
    ''' builds "A", "A,B", "A,B,C", then tries "A,B,C", "A,B" and "A" in that order until a discount
    ''' key is found.
    ''' </summary>
    Private Sub RecuperaScaglione_CalcolaScontiCategorieProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Scaglione As Scaglione, ByVal ChiaveListino As Integer, ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal)
        Try
            Dim stringheCategorieProdotto As New ArrayList
            Dim FProe As New FunzioniProdotti(Me.Login)
            Dim LegameCategorie As ArrayList = FProe.RecuperaLegameCategorieDaCodiceProdotti(DBdata, DBdataTran, Scaglione.Prodotto, "", "")
            For Each LegameCategoria As FunzioniProdotti.LegameCategorieProdotti In LegameCategorie
                Dim StringaParziale As String = ""
                ' The last string added is the previous prefix, so each entry extends it by one
                ' more code.
                If stringheCategorieProdotto.Count > 0 Then StringaParziale &= stringheCategorieProdotto(stringheCategorieProdotto.Count - 1) & ","
                StringaParziale = StringaParziale & LegameCategoria.Codice
                stringheCategorieProdotto.Add(StringaParziale)
            Next
            '*** Inverto l'ordine
            Dim i As Integer = stringheCategorieProdotto.Count - 1
            Dim StringheInverso As New ArrayList
            For i2 As Integer = 0 To i
                ' The slots are pre-filled because assigning an ArrayList index needs an existing
                ' element.
                StringheInverso.Add("")
            Next
            For Each Stringa As String In stringheCategorieProdotto
                StringheInverso(i) = Stringa
                i = i - 1
            Next
            stringheCategorieProdotto = New ArrayList
            stringheCategorieProdotto = StringheInverso
            '*** Calcolo gli sconti
            For Each StringaCategorie As String In stringheCategorieProdotto
                RecuperaScaglione_CalcolaScontiCategorieProd_ScontiCategoria(DBdata, DBdataTran, Scaglione, ChiaveListino, StringaCategorie, ValiditaAl, QuantitaScaglione)
                ' The loop stops at the first path that sets a positive key, so a longer path wins
                ' over its shorter prefixes.
                If Scaglione.ChiaveScontoSuCategoriaProdotto > 0 Then Exit For
            Next

        Catch ex As Exception
            ' Errors are only logged. The Scaglione keeps whatever values were assigned before the
            ' failure.
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up dt_scoxcatpr for one list and one exact category path valid on ValiditaAl. It first
    ''' tries tiers whose QUANTITASCAGLIONE does not exceed the quantity, then falls back to every
    ''' tier. If both find nothing, the Scaglione is left unchanged and the caller tries the next
    ''' path.
    ''' </summary>
    Private Sub RecuperaScaglione_CalcolaScontiCategorieProd_ScontiCategoria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Scaglione As Scaglione, ByVal ChiaveListino As Integer, ByVal ListaCategorie As String, ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal)
        Try
            Dim StrSQL As String = ""
            ' DITTA must equal the current company here; unlike the list queries, rows with an
            ' empty company do not match.
            StrSQL = "SELECT * FROM dt_scoxcatpr WHERE DITTA=?"
            StrSQL = StrSQL & " AND CHIAVELISTINO=" & ChiaveListino
            StrSQL = StrSQL & " AND CATEGORIEPRODOTTO=?"
            StrSQL = StrSQL & " AND VALIDITADA<=" & ValiditaAl
            StrSQL = StrSQL & " AND VALIDITAA>=" & ValiditaAl
            ' Decimal.ToString follows the current culture, so a comma decimal separator becomes a
            ' dot for the SQL literal: 2,5 turns into 2.5.
            StrSQL = StrSQL & " AND QUANTITASCAGLIONE<=" & QuantitaScaglione.ToString.Replace(",", ".")
            Dim CMDfind As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDfind = New Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                CMDfind = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' The positional order is Ditta then CategorieProdotto; the list key, dates and
            ' quantity are all literals.
            CMDfind.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
            CMDfind.Parameters.AddWithValue("@CategorieProdotto", If(ListaCategorie, ""))
            Dim DAfind As New OdbcDataAdapter(CMDfind)
            Dim DTfind As New DataTable
            DAfind.Fill(DTfind)
            If DTfind.Rows.Count > 0 Then
                ' Each row overwrites the four fields, so the last row read decides the values.
                ' This query has no ORDER BY, so that row follows the database's return order.
                For Each DRfind As DataRow In DTfind.Rows
                    Scaglione.ChiaveScontoSuCategoriaProdotto = DRfind.Item("CHIAVE")
                    Scaglione.ScontoCateProd1 = DRfind.Item("SCONTO1")
                    Scaglione.ScontoCateProd2 = DRfind.Item("SCONTO2")
                    Scaglione.ScontoCateProd3 = DRfind.Item("SCONTO3")
                Next
            Else
                ' Fallback for a quantity below every tier. With ascending order and the overwrite
                ' loop, the highest tier is left in the Scaglione. For example, tiers 10 and 50
                ' with quantity 5 end on tier 50.
                StrSQL = "SELECT * FROM dt_scoxcatpr WHERE DITTA=?"
                StrSQL = StrSQL & " AND CHIAVELISTINO=" & ChiaveListino
                StrSQL = StrSQL & " AND CATEGORIEPRODOTTO=?"
                StrSQL = StrSQL & " AND VALIDITADA<=" & ValiditaAl
                StrSQL = StrSQL & " AND VALIDITAA>=" & ValiditaAl
                StrSQL = StrSQL & " ORDER BY QUANTITASCAGLIONE ASC"
                If DBdataTran Is Nothing Then
                    CMDfind = New Odbc.OdbcCommand(StrSQL, DBdata)
                Else
                    CMDfind = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                End If
                CMDfind.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
                CMDfind.Parameters.AddWithValue("@CategorieProdotto", If(ListaCategorie, ""))
                DAfind = New OdbcDataAdapter(CMDfind)
                DTfind = New DataTable
                DAfind.Fill(DTfind)
                For Each DRfind As DataRow In DTfind.Rows
                    Scaglione.ChiaveScontoSuCategoriaProdotto = DRfind.Item("CHIAVE")
                    Scaglione.ScontoCateProd1 = DRfind.Item("SCONTO1")
                    Scaglione.ScontoCateProd2 = DRfind.Item("SCONTO2")
                    Scaglione.ScontoCateProd3 = DRfind.Item("SCONTO3")
                Next
            End If

        Catch ex As Exception
            ' A failed query or a column cast error is logged. Fields already assigned stay set,
            ' so the caller may stop early on a positive key.
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub

End Class
