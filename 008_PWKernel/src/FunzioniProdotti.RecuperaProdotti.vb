' Finds product records in the an_prod table by description fragment, part codes, EAN13 barcode or
' change date, and resolves a product's description in the language of a given entity. Most
' lookups come in three layers: one opens its own connection from Login.DBAziendaString and closes
' it in Finally, one takes an open connection and passes Nothing as the transaction, and one takes
' both and does the work. The working overloads build the SQL, pick the OdbcCommand constructor by
' whether a transaction exists, fill a DataTable and turn each row into a Prodotto through
' PrelevaProdotto or RiempiStrutturaProdotto. Failures are logged with Utility.LogRecord and
' reported as Nothing or "er_description" instead of being thrown.
Imports PWDatabase
Imports PWDataDictionary
Imports TelnoVan
Imports PWKernel.FunzioniAnagrafiche
Imports System.IO
Imports Ionic.Zip

Partial Public Class FunzioniProdotti
    ''' <summary>
    ''' This overload owns the connection it opens, so it must also close it; on any error it
    ''' returns Nothing, which callers have to check before using the list.
    ''' </summary>
    Public Function RecuperaProdottiDaDescrizione(ByVal Descrizione As String) As ArrayList
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
            ' DBTran is Nothing here, so the working overload builds its command without a
            ' transaction.
            Dim Lista As ArrayList = RecuperaProdottiDaDescrizione(DBAzienda, DBTran, Descrizione)
            DBAzienda.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes only if the connection is still open, which covers the path where Open
            ' succeeded but the inner call threw; after the normal Close in the Try block this
            ' does nothing.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection owned by the caller and leaves it open; passing Nothing as the transaction
    ''' makes the working overload run without one.
    ''' </summary>
    Public Function RecuperaProdottiDaDescrizione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Descrizione As String) As ArrayList
        Try

            Return RecuperaProdottiDaDescrizione(DBdata, Nothing, Descrizione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When DBdataTran is given, the command must be bound to it, because ADO.NET refuses to
    ''' execute a command on a connection with a pending local transaction unless the command
    ''' carries that transaction.
    ''' </summary>
    Public Function RecuperaProdottiDaDescrizione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Descrizione As String) As ArrayList
        Try
            Dim ListaProdotti As New ArrayList
            Dim Query As String
            ' Keeps rows that belong to no company (DITTA null or empty) or to Login.Azienda, and
            ' only rows whose STATO is null or empty.
            Query = "SELECT * FROM  an_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The text goes between % wildcards, so it can match anywhere inside DESCRIZIONE;
            ' appending "" turns a Nothing argument into an empty string before
            ' Utility.ValidateString.
            Query = Query & " AND DESCRIZIONE LIKE '%" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.All) & "%'"
            Dim dbc As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata)
            Else
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, so the name "@DITTA" is not used for matching;
            ' this value fills the single ? marker in the query.
            dbc.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DbDataAdapter1 As New System.Data.Odbc.OdbcDataAdapter(dbc)
            Dim dt As New DataTable
            DbDataAdapter1.Fill(dt)
            Dim Riga As System.Data.DataRow
            For Each Riga In dt.Rows
                ' Each matching row triggers a separate PrelevaProdotto call by CODICE on the same
                ' connection and transaction, so a search that hits N products runs N+1 queries.
                ListaProdotti.Add(PrelevaProdotto(DBdata, DBdataTran, Riga.Item("CODICE"), False, False))
            Next
            Return ListaProdotti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure discards the partial list and returns Nothing rather than an empty list.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection-owning wrapper as above, applied to the part-code search.
    ''' </summary>
    Public Function RecuperaListaProdottiDaCodiceParte(CodiceParte1 As String, CodiceParte2 As String) As ArrayList
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dim Lista As ArrayList = RecuperaListaProdottiDaCodiceParte(DBAzienda, DBTran, CodiceParte1, CodiceParte2)
            DBAzienda.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaListaProdottiDaCodiceParte(ByRef DBdata As System.Data.Odbc.OdbcConnection, CodiceParte1 As String, CodiceParte2 As String) As ArrayList
        Try

            Return RecuperaListaProdottiDaCodiceParte(DBdata, Nothing, CodiceParte1, CodiceParte2)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaProdottiDaCodiceParte(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, CodiceParte1 As String, CodiceParte2 As String) As ArrayList
        Try
            Dim ListaProdotti As New ArrayList
            Dim Query As String
            ' Unlike the description and EAN13 searches there is no DITTA or STATO filter, so
            ' products of every company and state with this part code are returned.
            Query = "SELECT * FROM an_prod WHERE CODICEPARTE1='" & Utility.ValidateString(CodiceParte1 & "", TelnoVan.TelnoVan.MatchType.All) & "'"
            ' CodiceParte2 narrows the search only when it is non-blank after trimming; for
            ' example ("A10", "  ") searches on CODICEPARTE1 alone, while ("A10", "B") also
            ' requires CODICEPARTE2.
            If (CodiceParte2 & "").Trim <> "" Then
                Query = Query & " AND CODICEPARTE2='" & Utility.ValidateString(CodiceParte2 & "", TelnoVan.TelnoVan.MatchType.All) & "'"
            End If
            Dim dbc As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata)
            Else
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' No parameters are added, matching the absence of ? markers in this query.
            Dim DbDataAdapter1 As New System.Data.Odbc.OdbcDataAdapter(dbc)
            Dim dt As New DataTable
            DbDataAdapter1.Fill(dt)
            Dim Riga As System.Data.DataRow
            For Each Riga In dt.Rows
                ListaProdotti.Add(PrelevaProdotto(DBdata, DBdataTran, Riga.Item("CODICE"), False, False))
            Next
            Return ListaProdotti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Popola e ritorna la struttura della descrizione del prodotto
    Public Function RecuperaDescrizioneProdotto(ByVal CodiceProdotto As String, ByVal CodiceEntita As String, ByVal TipoDescrizione As TipoDesc) As String
        ' On failure this returns the marker string "er_description" instead of Nothing, so
        ' callers receive text in place of a description.
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dim Descrizione As String = RecuperaDescrizioneProdotto(DBAzienda, DBTran, CodiceProdotto, CodiceEntita, TipoDescrizione)
            DBAzienda.Close()
            Return Descrizione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_description"
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaDescrizioneProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceEntita As String, ByVal TipoDescrizione As TipoDesc) As String

        Try

            Return RecuperaDescrizioneProdotto(DBData, Nothing, CodiceProdotto, CodiceEntita, TipoDescrizione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_description"
        End Try
    End Function

    ''' <summary>
    ''' Takes an already loaded entity; the product is loaded with both flags True, and an empty
    ''' Codice is treated as not found.
    ''' </summary>
    Public Function RecuperaDescrizioneProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal objEntita As FunzioniElementi.AnagraficaElementi, ByVal TipoDescrizione As TipoDesc) As String
        Try
            Dim objProdotto As Prodotto = Me.PrelevaProdotto(DBData, DBDataTran, CodiceProdotto, True, True)
            ' A missing product shows up as an empty Codice; throwing sends it to the Catch, which
            ' logs the code and returns "er_description".
            If objProdotto.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            Return RecuperaDescrizioneProdotto(DBData, DBDataTran, objProdotto, objEntita, TipoDescrizione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_description"
        End Try
    End Function

    ''' <summary>
    ''' A blank CodiceEntita leaves objEntita as a new, empty AnagraficaElementi, which the final
    ''' overload treats as no entity and answers with the company country's language.
    ''' </summary>
    Public Function RecuperaDescrizioneProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceEntita As String, ByVal TipoDescrizione As TipoDesc) As String
        Try
            Dim objProdotto As Prodotto = Me.PrelevaProdotto(DBData, DBDataTran, CodiceProdotto, True, True)
            If objProdotto.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            Dim ObjFunzioni As New FunzioniElementi(Login)
            Dim objEntita As New FunzioniElementi.AnagraficaElementi
            ' Address retrieval is NonRecuperare and every other flag is False, since the final
            ' overload reads only the entity's Codice, Lingua and Nazione.
            If (CodiceEntita & "").Trim <> "" Then objEntita = ObjFunzioni.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceEntita, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            Return RecuperaDescrizioneProdotto(DBData, DBDataTran, objProdotto, objEntita, TipoDescrizione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_description"
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that uses the caller's connection with no transaction and an already loaded product
    ''' and entity.
    ''' </summary>
    Public Function RecuperaDescrizioneProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Prodotto As Prodotto, ByVal Entita As FunzioniElementi.AnagraficaElementi, ByVal TipoDescrizione As TipoDesc) As String
        Try
            Return RecuperaDescrizioneProdotto(DBData, Nothing, Prodotto, Entita, TipoDescrizione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_description"
        End Try
    End Function

    ''' <summary>
    ''' Resolves the target language first, then searches DescrizioniInLingua in that language, then
    ''' possibly in English, and finally falls back to the base Descrizione.
    ''' </summary>
    Public Function RecuperaDescrizioneProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Prodotto As Prodotto, ByVal Entita As FunzioniElementi.AnagraficaElementi, ByVal TipoDescrizione As TipoDesc) As String
        Try
            Dim Val As String = ""
            Dim LinguaEntita As String = "" 'EN, IT, ES
            Dim objNazione As New FunzioniAnagrafiche.Nazione
            Dim ObjFunzioni As New FunzioniAnagrafiche(Login)
            ' An entity with a code uses its own Lingua if set, otherwise the language of its
            ' country when Nazione is non-zero; without a code the company's country is used.
            If (Entita.Codice & "").Trim <> "" Then
                If (Entita.Lingua & "").Trim <> "" Then
                    LinguaEntita = (Entita.Lingua & "").Trim
                Else
                    If Entita.Nazione <> 0 Then
                        'Recupero i dati della nazione del cliente.
                        objNazione = ObjFunzioni.RecuperaNazione(DBData, DBDataTran, Entita.Nazione)
                        ' A country lookup that returns Codice <= 0 counts as a failure and ends
                        ' the whole call with "er_description" instead of falling back to English.
                        If objNazione.Codice <= 0 Then Throw New Exception("er_recuperaNazione_" & Entita.Nazione)
                        LinguaEntita = (objNazione.CodiceLingua & "").Trim
                    End If
                End If
            Else
                If Login.NazioneAzienda <> "" Then
                    objNazione = ObjFunzioni.RecuperaNazione(DBData, DBDataTran, Login.NazioneAzienda)
                    If objNazione.Codice <= 0 Then Throw New Exception("er_recuperaNazione_" & Login.NazioneAzienda)
                    LinguaEntita = (objNazione.CodiceLingua & "").Trim
                End If
            End If
            'se entita senza nazione allora pos EN
            If (LinguaEntita & "").Trim = "" Then LinguaEntita = "EN"

            ' This check comes after language resolution, so a product with a blank code can still
            ' cause a country query before the call fails.
            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaDescrizioneProdotto_CodiceProdVuoto")
            ' A null or empty DescrizioniInLingua skips both searches and goes straight to
            ' Prodotto.Descrizione.
            If Not Prodotto.DescrizioniInLingua Is Nothing AndAlso Prodotto.DescrizioniInLingua.Count > 0 Then
                'carico la KENT col valore della lingua
                Dim strLingResp As String = ""
                For Each objDesc As DescrizioneProdotto In Prodotto.DescrizioniInLingua
                    ' The first entry in list order wins: either the requested type or a Generica
                    ' entry in the entity language, so a Generica entry listed before the specific
                    ' type hides it.
                    If objDesc.Lingua = LinguaEntita AndAlso (objDesc.TipoDescrizione = TipoDescrizione OrElse objDesc.TipoDescrizione = TipoDesc.Generica) Then
                        ' A matching entry with a blank Valore still ends the loop, leaving Val
                        ' empty so the fallbacks below apply.
                        Val = (objDesc.Valore & "").Trim
                        Exit For
                    End If
                Next
                'Se non ho trovato la descrizione in lingua entità e la lingua azienda è diversa allora carico la descrizione in inglese
                If (Val & "").Trim = "" Then
                    ' strLingResp stays "" when the company has no country; since LinguaEntita is
                    ' never empty by this point, the two then differ and the English search runs.
                    If Login.NazioneAzienda <> "" Then
                        objNazione = ObjFunzioni.RecuperaNazione(DBData, DBDataTran, Login.NazioneAzienda)
                        If objNazione.Codice <= 0 Then Throw New Exception("er_recuperaNazione_" & Login.NazioneAzienda)
                        strLingResp = objNazione.CodiceLingua
                    End If
                    ' English is tried only when the company language differs from the entity
                    ' language; for example, company IT with entity IT and no Italian text skips
                    ' English and uses Prodotto.Descrizione, while company IT with entity DE tries
                    ' EN.
                    If strLingResp <> LinguaEntita Then
                        For Each objDesc As DescrizioneProdotto In Prodotto.DescrizioniInLingua
                            If objDesc.Lingua = "EN" AndAlso (objDesc.TipoDescrizione = TipoDescrizione OrElse objDesc.TipoDescrizione = TipoDesc.Generica) Then
                                Val = (objDesc.Valore & "").Trim
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            ' Last fallback is the trimmed base description, which may itself be empty.
            If (Val & "").Trim = "" Then Val = (Prodotto.Descrizione & "").Trim
            Return Val
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_description"
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper for the barcode lookup; Nothing means an error occurred.
    ''' </summary>
    Public Function RecuperaProdottoDaEan13(ByVal EAN13 As String) As Prodotto
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dim Lista As Prodotto = RecuperaProdottoDaEan13(DBAzienda, DBTran, EAN13)
            DBAzienda.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaProdottoDaEan13(ByRef DBdata As System.Data.Odbc.OdbcConnection, EAN13 As String) As Prodotto
        Try

            Return RecuperaProdottoDaEan13(DBdata, Nothing, EAN13)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaProdottoDaEan13(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, EAN13 As String) As Prodotto
        Try
            ' Starts as a new, empty Prodotto, so a barcode with no match returns this object
            ' rather than Nothing.
            Dim objProdotto As New Prodotto
            Dim Query As String
            Query = "SELECT * FROM  an_prod WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Query = Query & " AND EAN13 = '" & Utility.ValidateString(EAN13 & "", TelnoVan.TelnoVan.MatchType.All) & "'"
            Dim dbc As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata)
            Else
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            dbc.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DbDataAdapter1 As New System.Data.Odbc.OdbcDataAdapter(dbc)
            Dim dt As New DataTable
            DbDataAdapter1.Fill(dt)
            Dim Riga As System.Data.DataRow
            ' If several rows share the EAN13, each is loaded and the last one read overwrites the
            ' others; with no ORDER BY, which one wins depends on the row order the database
            ' returns.
            For Each Riga In dt.Rows
                objProdotto = PrelevaProdotto(DBdata, DBdataTran, Riga.Item("CODICE"), False, False)
            Next
            Return objProdotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i prodotti aggiornati o inseriti in data maggiore a DataLimite.
    ''' </summary>
    ''' <param name="DataLimite">Data limite per aggiornamento o inserimento di nuovo prodotto.</param>
    ''' <param name="FiltraStato">Se settato a true filtra sullo stato '' sui prodotti.</param>
    ''' <param name="TipiProdotto">Elenco dei tipi prodotto separati da virgola da filtrare.</param>
    ''' <returns>ArrayList di Prodotto</returns>
    Public Function RecuperaUltimiProdottiAggiornati(ByVal DataLimite As Date, ByVal FiltraStato As Boolean, EscludiObsoleti As Boolean, ByVal TipiProdotto As String, ByVal DataLimiteInteroGiorno As Boolean, Optional FiltraCodiceLike As String = "") As ArrayList
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            ' All filters pass through unchanged, including FiltraCodiceLike, which defaults to
            ' "".
            Dim Prodotti As ArrayList = RecuperaUltimiProdottiAggiornati(DBAzienda, DBDataTran, DataLimite, FiltraStato, EscludiObsoleti, TipiProdotto, DataLimiteInteroGiorno, FiltraCodiceLike)
            DBAzienda.Close()
            Return Prodotti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    Public Function RecuperaUltimiProdottiAggiornati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal DataLimite As Date, ByVal FiltraStato As Boolean, EscludiObsoleti As Boolean, ByVal TipiProdotto As String, ByVal DataLimiteInteroGiorno As Boolean, Optional FiltraCodiceLike As String = "") As ArrayList
        Try
            Return RecuperaUltimiProdottiAggiornati(DBData, Nothing, DataLimite, FiltraStato, EscludiObsoleti, TipiProdotto, DataLimiteInteroGiorno, FiltraCodiceLike)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i prodotti aggiornati o inseriti in data maggiore a DataLimite.
    ''' </summary>
    ''' <param name="DataLimite">Data limite per aggiornamento o inserimento di nuovo prodotto.</param>
    ''' <param name="FiltraStato">Se settato a true filtra sullo stato '' sui prodotti.</param>
    ''' <param name="TipiProdotto">Elenco dei tipi prodotto separati da virgola da filtrare.</param>
    ''' <returns>ArrayList di Prodotto</returns>
    Public Function RecuperaUltimiProdottiAggiornati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal DataLimite As Date, ByVal FiltraStato As Boolean, EscludiObsoleti As Boolean, ByVal TipiProdotto As String, ByVal DataLimiteInteroGiorno As Boolean, Optional ByVal FiltraCodiceLike As String = "") As ArrayList
        Try
            Dim Query As String
            ' Starting with an empty array means the type-parameter loop adds nothing when no
            ' types are given.
            Dim Tipi As String() = {}
            Query = "SELECT * FROM an_prod WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            If FiltraStato = True Then Query = Query & " AND (STATO IS NULL OR STATO = '')"
            If (TipiProdotto & "").Trim <> "" Then
                ' Each comma-separated type gets its own ? marker; for example "A,B,C" gives
                ' TIPOPRODOTTO IN (?,?,?). The pieces are not trimmed, so "A, B" binds " B" with
                ' its leading space.
                Tipi = (TipiProdotto & "").Trim.Split(","c)
                Query = Query & " AND TIPOPRODOTTO IN (" & String.Join(",", Enumerable.Repeat("?", Tipi.Length)) & ")"
            End If
            ' With DataLimiteInteroGiorno the time part is forced to 00:00:00, so a limit at 15:30
            ' includes the whole of that day; otherwise the exact time is compared.
            Query = Query & " AND PWDATA >= '" & DataLimite.ToString(If(DataLimiteInteroGiorno, "yyyy-MM-dd 00:00:00", "yyyy-MM-dd HH:mm:ss")) & "'"
            If EscludiObsoleti = True Then Query = Query & " AND OBSOLETO = 0"
            ' The value is used as the whole LIKE pattern with no added wildcards, so the caller
            ' must supply any %; without one it acts as an equality test.
            If (FiltraCodiceLike & "").Trim <> "" Then Query = Query & " AND CODICE LIKE '" & Utility.ValidateString((FiltraCodiceLike & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'"
            Dim dbc As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBData, DBDataTran)
            Else
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBData)
            End If
            dbc.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Type parameters are added after @DITTA in split order, matching their positions in
            ' the SQL because the DITTA marker comes first.
            For i As Integer = 0 To Tipi.Length - 1
                dbc.Parameters.AddWithValue("@TIPO" & i, Tipi(i))
            Next
            Dim Adattatore As New System.Data.Odbc.OdbcDataAdapter(dbc)
            Dim dt As New DataTable
            Adattatore.Fill(dt)
            Dim ListaProdotti As New ArrayList
            Dim Riga As System.Data.DataRow
            For Each Riga In dt.Rows
                ' Rows become Prodotto objects directly through RiempiStrutturaProdotto, with no
                ' per-row reload as in the other searches.
                ListaProdotti.Add(RiempiStrutturaProdotto(Riga, Nothing, Nothing))
            Next
            Return ListaProdotti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the codes as one comma-joined string, or Nothing on error.
    ''' </summary>
    Public Function RecuperaProdottiPerCalcRAE() As String
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dim ListaProdotti As String = RecuperaProdottiPerCalcRAE(DBAzienda, DBTran)
            DBAzienda.Close()
            Return ListaProdotti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaProdottiPerCalcRAE(ByRef DBdata As System.Data.Odbc.OdbcConnection) As String
        Try
            Return RecuperaProdottiPerCalcRAE(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaProdottiPerCalcRAE(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction) As String
        Try
            Dim ListaProdotti As String = ""
            Dim Query As String
            ' Rows where both category columns are NULL fail both <> tests and are left out, as
            ' are rows where both are empty strings.
            Query = "SELECT CODICEPRODOTTO FROM vl_rae WHERE (CATEGRAEPRODOTTO<>'' OR CATEGRAESTGR<>'') "
            Dim dbc As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata)
            Else
                dbc = New System.Data.Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim DbDataAdapter1 As New System.Data.Odbc.OdbcDataAdapter(dbc)
            Dim dt As New DataTable
            DbDataAdapter1.Fill(dt)
            Dim Riga As System.Data.DataRow
            For Each Riga In dt.Rows
                ' Each code is trimmed and followed by a comma; for example, codes "P1 " and "P2"
                ' give "P1,P2," before the trailing comma is removed.
                ListaProdotti &= (Riga.Item("CODICEPRODOTTO") & "").Trim & ","
            Next
            ' TrimEnd removes every trailing comma, so an empty last code disappears too ("P1,,"
            ' becomes "P1"); no rows give "", so Nothing still means failure.
            If ListaProdotti.EndsWith(",") Then ListaProdotti = ListaProdotti.Trim().TrimEnd(",")
            Return ListaProdotti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, passes all four filter strings with no transaction to the overload
    ''' that takes a connection and a transaction, and returns that result, or Nothing on error.
    ''' </summary>
    Public Function RecuperaListaProdottiDaAttributo(ByVal CodiceSearch As String, ByVal CampoSearch As String, ByVal ProdottiInclusi As String, ByVal ProdottiEsclusi As String) As String
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dim Lista As String = RecuperaListaProdottiDaAttributo(DBAzienda, DBTran, CodiceSearch, CampoSearch, ProdottiInclusi, ProdottiEsclusi)
            DBAzienda.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

End Class
