' Reads supplier DDT rows from dt_ddtfor_rows into RigaDDT objects and deletes supplier DDT header
' notes. Each public operation comes as a group of overloads: one opens its own ODBC connection
' from Login.DBAziendaString, one takes an already open connection, and the shorter ones forward
' with a Nothing transaction. Each reader fills a DataTable, optionally fetches a row's notes with
' PrelevaNoteRigaDDT, and hands an enumerator positioned on that row to RiempiStrutturaRigaDDT.
' Errors are logged with Utility.LogRecord and reported to the caller as Nothing or False instead
' of being rethrown.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTFornitore
#Region "Delete Note testata"
    ''' <summary>
    ''' Deletes one header note inside its own connection and transaction, so the deletion is
    ''' committed only when the inner overload reports success. It returns True on commit and False
    ''' on any failure, after rolling back.
    ''' </summary>
    Public Function EliminaNotaTestataDDTFornitore(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction
            ' The private overload logs its own errors and returns False instead of throwing.
            Dim result As Boolean = EliminaNotaTestataDDTFornitore(DBdata, DBDataTran, ChiaveNota)
            ' Turning a False result into an exception routes it to the Catch block, so nothing is
            ' committed and the transaction is rolled back.
            If Not result Then Throw New Exception("er_EliminaNotaTestataDDTFornitore")
            DBDataTran.Commit()
            DBdata.Close()
            Return result
        Catch ex As Exception
            ' DBDataTran stays Nothing when Open or BeginTransaction fails, so there is nothing to
            ' roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths, where the Catch block returned before
            ' the explicit Close was reached.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's connection and transaction and neither commits nor rolls back, leaving
    ''' that to the caller. It returns True only when FunzioniCommenti.EliminaCommento succeeds on
    ''' dt_ddtfor_head_note.
    ''' </summary>
    Private Function EliminaNotaTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer)
        Try
            Dim CommentoManager As New FunzioniCommenti(Login)
            Dim stringa As New Specialized.StringCollection
            ' The key goes into the condition as a quoted literal, for example 15 becomes
            ' CHIAVE='15'. It is the only condition passed, so the deletion targets that key
            ' alone.
            stringa.Add("CHIAVE='" & ChiaveNota & "'")
            Dim result As Boolean = CommentoManager.EliminaCommento(DBdata, DBdataTran, "dt_ddtfor_head_note", stringa)
            If Not result Then Throw New Exception("er_eliminanota")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
#Region "Utility"
    ''' <summary>
    ''' Turns a comma-separated type list into one "?" placeholder per element, and appends the
    ''' matching typed values to Valori in the same order. Quoted elements lose their quotes and
    ''' have doubled quotes collapsed, integers become Integer, and anything else stays as trimmed
    ''' text. For example, "1, 'X', 'O''K'" adds 1, "X" and "O'K" to Valori and returns "?,?,?".
    ''' Callers must bind Valori right after any parameters whose placeholders come earlier in the
    ''' SQL text.
    ''' </summary>
    Private Function SegnapostiTipoRiga(ByVal FiltroTipoRiga As String, ByVal Valori As ArrayList) As String
        Dim segnaposti As New List(Of String)
        For Each elemento As String In FiltroTipoRiga.Split(","c)
            Dim valore As String = elemento.Trim()
            Dim numero As Integer
            ' The length check means a lone "'" is not taken as a quoted value and goes to the
            ' text branch.
            If valore.Length >= 2 AndAlso valore.StartsWith("'") AndAlso valore.EndsWith("'") Then
                Valori.Add(valore.Substring(1, valore.Length - 2).Replace("''", "'"))
            ElseIf Integer.TryParse(valore, numero) Then
                Valori.Add(numero)
            Else
                ' An empty element, as in "1,,2", also lands here and is bound as an empty string.
                Valori.Add(valore)
            End If
            segnaposti.Add("?")
        Next
        Return String.Join(",", segnaposti)
    End Function

    ''' <summary>
    ''' Copies the row at RigheDati.Current into a new RigaDDT, so the caller must already have
    ''' called MoveNext successfully. Coded columns are mapped onto enums, and any failure, such as
    ''' a missing column or a value the property cannot take, is logged and makes the method return
    ''' Nothing for that row.
    ''' </summary>
    Public Function RiempiStrutturaRigaDDT(ByVal RigheDati As IEnumerator(Of System.Data.DataRow), ByVal ArrayNote As ArrayList) As RigaDDT
        Try
            Dim app As New RigaDDT
            app.Chiave = RigheDati.Current.Item("CHIAVE")
            app.Fornitore = RigheDati.Current.Item("CODICEFORNITORE")
            app.Causale = RigheDati.Current.Item("CAUSALE")
            app.MagazzinoOrigine = RigheDati.Current.Item("MAGAZZINOORIGINE")
            app.MagazzinoDestinazione = RigheDati.Current.Item("MAGAZZINODESTINAZIONE")
            app.Prodotto = RigheDati.Current.Item("PRODOTTO")
            app.UnitaMisura = RigheDati.Current.Item("UM")
            app.Quantita = RigheDati.Current.Item("QUANTITA")
            app.PrezzoInValutaAzienda = RigheDati.Current.Item("PREZZO")
            app.DataCreazione = RigheDati.Current.Item("DATACREAZIONE")
            app.NumeroRiga = RigheDati.Current.Item("NUMERORIGA")

            ' Any TIPORIGA value other than the two known ones is read as Normale.
            Select Case RigheDati.Current.Item("TIPORIGA")
                Case TipoRigaCicloAttivo.Normale
                    app.TipoRiga = TipoRigaCicloAttivo.Normale
                Case TipoRigaCicloAttivo.InseritaDopaOrdineFornitore
                    app.TipoRiga = TipoRigaCicloAttivo.InseritaDopaOrdineFornitore
                Case Else
                    app.TipoRiga = TipoRigaCicloAttivo.Normale
            End Select
            app.ChiaveDDT = RigheDati.Current.Item("CHIAVEDDT")
            app.NumeroDDT = RigheDati.Current.Item("NUMERODDT")
            app.DataDDT = RigheDati.Current.Item("DATADDT")
            app.ChiaveOrdine = RigheDati.Current.Item("CHIAVEORDINE")

            ' Concatenating with "" turns a DBNull column into an empty string, so a null
            ' TIPOORDINE is read as NonDefinito.
            Select Case (RigheDati.Current.Item("TIPOORDINE") & "").ToString().Trim().ToUpper()
                Case "A"
                    app.TipoOrdine = TipoOrdine.OrdineFornitore
                Case "C"
                    app.TipoOrdine = TipoOrdine.ContoLavoro
                Case ""
                    app.TipoOrdine = TipoOrdine.NonDefinito
            End Select

            app.ChiaveRigaOrdine = RigheDati.Current.Item("CHIAVERIGAORDINE")
            app.SaldaRigaOrdine = False
            ' A blank or null flag gives False. Any non-blank text must parse as True or False in
            ' any letter case, otherwise Boolean.Parse throws and the whole row comes back as
            ' Nothing.
            If (RigheDati.Current.Item("SALDARIGAORDINE") & "").trim <> "" AndAlso Boolean.Parse(RigheDati.Current.Item("SALDARIGAORDINE") & "") Then
                app.SaldaRigaOrdine = True
            End If
            ' The column name is spelled AVANZAMETOFATTURAZIONE in the table. Blank, null or
            ' unknown codes are read as NonIniziata.
            Select Case (RigheDati.Current.Item("AVANZAMETOFATTURAZIONE") & "").ToString().Trim().ToUpper()
                Case "N"
                    app.AvanzamentoFatturazione = AvanzamentoDDTFornitore.NonIniziata
                Case "P"
                    app.AvanzamentoFatturazione = AvanzamentoDDTFornitore.Parziale
                Case "C"
                    app.AvanzamentoFatturazione = AvanzamentoDDTFornitore.Completata
                Case Else
                    app.AvanzamentoFatturazione = AvanzamentoDDTFornitore.NonIniziata
            End Select
            app.ValoreFatturato = RigheDati.Current.Item("VALOREFATTURATO")
            app.QuantitaEvasa = RigheDati.Current.Item("QUANTITAEVASA")
            app.CodiceCommessa = RigheDati.Current.Item("CODICECOMMESSA")
            app.ChiaveLotto = RigheDati.Current.Item("CHIAVELOTTO")
            app.ChiaveTestataLotto = RigheDati.Current.Item("CHIAVETESTATALOTTO")
            app.Valuta = RigheDati.Current.Item("VALUTA")
            app.Cambio = RigheDati.Current.Item("CAMBIO")
            app.PrezzoInValutaDDT = RigheDati.Current.Item("PREZZOINVALUTA")
            ' ArrayList.Clone is a shallow copy, so each row gets its own list while sharing the
            ' note objects with ArrayNote. ListaNote is left untouched when notes were not
            ' requested.
            If ArrayNote IsNot Nothing Then app.ListaNote = ArrayNote.Clone
            app.DescProdotto = RigheDati.Current.Item("DESCPRODOTTO")
            app.VoceDiCosto = RigheDati.Current.Item("VOCEDICOSTO")
            app.ChiaveRigaReso = RigheDati.Current.Item("CHIAVERIGARESO")
            app.KKit = RigheDati.Current.Item("KKIT")
            app.CentroDiCosto = RigheDati.Current.Item("CENTRODICOSTO")
            app.ComportamentoCausale = RigheDati.Current.Item("COMPORTAMENTOCAUSALE")
            app.ChiavePrebolla = RigheDati.Current.Item("CHIAVEPREBOLLA")
            app.ChiaveRigaPrebolla = RigheDati.Current.Item("CHIAVERIGAPREBOLLA")
            Return app
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
#Region "Righe DDT"
    ''' <summary>
    ''' Opens a connection only for this read and closes it on every path. It returns Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaRigaDDTFornitore(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDT
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim result As RigaDDT = RecuperaRigaDDTFornitore(DBdata, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads without a transaction by forwarding Nothing to the full overload.
    ''' </summary>
    Public Function RecuperaRigaDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDT
        Try
            Return RecuperaRigaDDTFornitore(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When no row matches, the loop never runs and an empty new RigaDDT is returned rather than
    ''' Nothing. If several rows matched, each would overwrite app and the last one read would win.
    ''' </summary>
    Public Function RecuperaRigaDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaDDT
        Try
            Dim app As New RigaDDT
            ' Chiave is an Integer and is concatenated straight into the text. Only DITTA is bound
            ' through the positional "?" placeholder.
            Dim QuerySelect As String = "SELECT * FROM dt_ddtfor_rows WHERE DITTA=? AND CHIAVE=" & Chiave
            Dim MyCommand As New Odbc.OdbcCommand(QuerySelect, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim i As IEnumerator(Of DataRow) = MyDT.Rows.GetEnumerator
            While i.MoveNext

                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then ArrayNote = PrelevaNoteRigaDDT(DBdata, DBdataTran, i.Current.Item("CHIAVE"), ModalitaRecuperaNote)
                app = RiempiStrutturaRigaDDT(i, ArrayNote)

            End While
            Return app
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the read of all rows of one DDT and closes it on every path. The
    ''' filters are passed through unchanged.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitore(ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal OrdinatoPerChiaveOrdine As Boolean, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroProdotto As String = "", Optional ByVal FiltraMagazzino As String = "", Optional ByVal FiltroDescProdotto As String = "") As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim result As ArrayList = RecuperaRigheDDTFornitore(DBdata, ChiaveDDT, RecuperaNote, ModalitaRecuperaNote, OrdinatoPerChiaveOrdine, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltroDescProdotto)
            DBdata.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal OrdinatoPerChiaveOrdine As Boolean, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroProdotto As String = "", Optional ByVal FiltraMagazzino As String = "", Optional ByVal FiltroDescProdotto As String = "") As ArrayList
        Try
            Return RecuperaRigheDDTFornitore(DBdata, Nothing, ChiaveDDT, RecuperaNote, ModalitaRecuperaNote, OrdinatoPerChiaveOrdine, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltroDescProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the active rows of DDT ChiaveDDT as an ArrayList of RigaDDT, applying the optional
    ''' filters and ordering. An empty result gives an empty list, while an error gives Nothing. A
    ''' row that RiempiStrutturaRigaDDT cannot read is added as Nothing, so the list keeps one entry
    ''' per fetched row.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal OrdinatoPerChiaveOrdine As Boolean, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroProdotto As String = "", Optional ByVal FiltraMagazzino As String = "", Optional ByVal FiltroDescProdotto As String = "") As ArrayList
        Try
            Dim app As New ArrayList
            Dim ManagerCommento As New FunzioniCommenti(Login)
            Dim ValoriTipoRiga As New ArrayList
            ' Rows with an empty or null DITTA match any company, and only rows with an empty or
            ' null STATO are returned.
            Dim QuerySelect As String = "SELECT * FROM dt_ddtfor_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVEDDT=" & ChiaveDDT
            If FiltroTipoRiga <> "" Then
                ' The TIPORIGA placeholders come after DITTA=? in the SQL text, and ODBC binds by
                ' position, so their values must be added after @DITTA.
                QuerySelect = QuerySelect & " AND TIPORIGA IN (" & SegnapostiTipoRiga(FiltroTipoRiga, ValoriTipoRiga) & ")"
            End If
            ' FiltroDescProdotto works only as a switch: when it is non-blank, FiltroProdotto is
            ' searched as a substring of both PRODOTTO and DESCPRODOTTO. When it is blank,
            ' PRODOTTO must equal FiltroProdotto exactly.
            If FiltroProdotto <> "" Then
                If FiltroDescProdotto <> "" Then
                    QuerySelect = QuerySelect & " AND (PRODOTTO like '%" & Utility.ValidateString(FiltroProdotto, MatchType.Sql) & "%'"
                    QuerySelect = QuerySelect & " OR DESCPRODOTTO like '%" & Utility.ValidateString(FiltroProdotto, MatchType.Sql) & "%')"
                Else
                    QuerySelect = QuerySelect & " AND PRODOTTO='" & Utility.ValidateString(FiltroProdotto, MatchType.Sql) & "'"
                End If
            End If

            If FiltraMagazzino <> "" Then
                QuerySelect = QuerySelect & " AND MAGAZZINODESTINAZIONE='" & Utility.ValidateString(FiltraMagazzino, MatchType.Sql) & "'"
            End If
            ' Grouping by order puts the highest CHIAVEORDINE first, with lines sorted by
            ' NUMERORIGA inside each order.
            If OrdinatoPerChiaveOrdine Then
                QuerySelect = QuerySelect & " ORDER BY CHIAVEORDINE DESC,NUMERORIGA"
            Else
                QuerySelect = QuerySelect & " ORDER BY NUMERORIGA"
            End If
            Dim MyCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                MyCommand = New Odbc.OdbcCommand(QuerySelect, DBdata, DBdataTran)
            Else
                MyCommand = New Odbc.OdbcCommand(QuerySelect, DBdata)
            End If
            ' Parameter names are ignored by ODBC positional binding. Only the order of these
            ' AddWithValue calls matters, and it must follow the placeholder order in QuerySelect.
            MyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For n As Integer = 0 To ValoriTipoRiga.Count - 1
                MyCommand.Parameters.AddWithValue("@TIPORIGA" & n, ValoriTipoRiga(n))
            Next

            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            Dim i As IEnumerator = MyDT.Rows.GetEnumerator
            While i.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                ' Notes are fetched on the same connection and transaction, one query per row.
                If RecuperaNote Then ArrayNote = PrelevaNoteRigaDDT(DBdata, DBdataTran, i.Current("CHIAVE"), ModalitaRecuperaNote)
                app.Add(RiempiStrutturaRigaDDT(i, ArrayNote))
            End While

            Return app
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the read of DDT rows linked to one order line and closes it on every
    ''' path.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitoreDaChiaveRigaOrdine(ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim result As ArrayList = RecuperaRigheDDTFornitoreDaChiaveRigaOrdine(DBdata, Nothing, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBdata.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitoreDaChiaveRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Return RecuperaRigheDDTFornitoreDaChiaveRigaOrdine(DBdata, Nothing, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the DDT rows that point to order line ChiaveRigaOrdine of order ChiaveOrdine of the
    ''' given type, optionally limited by TIPORIGA. On error it returns Nothing.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitoreDaChiaveRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim app As New ArrayList
            Dim ManagerCommento As New FunzioniCommenti(Login)
            Dim ValoriTipoRiga As New ArrayList
            ' This query has no DITTA condition, and only rows whose STATO is exactly an empty
            ' string match. Because there is no DITTA placeholder, the TIPORIGA values are the
            ' only bound parameters.
            Dim QuerySelect As String = "SELECT * FROM dt_ddtfor_rows WHERE STATO='' AND CHIAVEORDINE=" & ChiaveOrdine
            ' Maps the order type onto the stored code, for example ContoLavoro gives
            ' TIPOORDINE='C'. Any type not listed here matches rows with a blank code.
            Select Case TipoOrdine
                Case TipoOrdine.OrdineFornitore
                    QuerySelect = QuerySelect & " AND TIPOORDINE='A'"
                Case TipoOrdine.ContoLavoro
                    QuerySelect = QuerySelect & " AND TIPOORDINE='C'"
                Case TipoOrdine.Preventivo
                    QuerySelect = QuerySelect & " AND TIPOORDINE='P'"
                Case Else
                    QuerySelect = QuerySelect & " AND TIPOORDINE=''"
            End Select
            If FiltroTipoRiga <> "" Then
                QuerySelect = QuerySelect & " AND TIPORIGA IN (" & SegnapostiTipoRiga(FiltroTipoRiga, ValoriTipoRiga) & ")"
            End If
            ' The order line key is appended after the TIPORIGA list, and it is inlined rather
            ' than bound, so the placeholder order stays the same.
            QuerySelect = QuerySelect & " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            QuerySelect = QuerySelect & " ORDER BY CHIAVEORDINE,NUMERORIGA"
            Dim MyCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                MyCommand = New Odbc.OdbcCommand(QuerySelect, DBdata, DBdataTran)
            Else
                MyCommand = New Odbc.OdbcCommand(QuerySelect, DBdata)
            End If
            ' These are bound in the same order SegnapostiTipoRiga produced the "?" placeholders.
            For n As Integer = 0 To ValoriTipoRiga.Count - 1
                MyCommand.Parameters.AddWithValue("@TIPORIGA" & n, ValoriTipoRiga(n))
            Next

            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim i As IEnumerator = MyDT.Rows.GetEnumerator
            While i.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then ArrayNote = PrelevaNoteRigaDDT(DBdata, DBdataTran, i.Current("CHIAVE"), ModalitaRecuperaNote)
                app.Add(RiempiStrutturaRigaDDT(i, ArrayNote))
            End While
            Return app
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the read of DDT rows tied to a return row and lot header, passing a
    ''' Nothing transaction, and closes the connection on every path.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitoreDaChiaveRigaReso(ByVal ChiaveRigaReso As Integer, ByVal ChiaveTestataLotto As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim result As ArrayList = RecuperaRigheDDTFornitoreDaChiaveRigaReso(DBdata, Nothing, ChiaveRigaReso, ChiaveTestataLotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBdata.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection with a Nothing transaction. Errors are logged and
    ''' reported as Nothing.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitoreDaChiaveRigaReso(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaReso As Integer, ByVal ChiaveTestataLotto As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Return RecuperaRigheDDTFornitoreDaChiaveRigaReso(DBdata, Nothing, ChiaveRigaReso, ChiaveTestataLotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

End Class
