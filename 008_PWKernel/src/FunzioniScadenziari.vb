Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniScadenziari
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' The same login supplies the company connection string, the company filter and the user
    ''' written with every logged error.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Reads the row the enumerator is on, so the caller must have had MoveNext return True first.
    ''' A missing column or a value that cannot be converted to its field's type makes this log the
    ''' error and return Nothing for that row.
    ''' </summary>
    Private Function RiempiStrutturaScadenza(ByVal RigheDati As IEnumerator) As FunzioniScadenziari.Scadenza
        Try
            Return New FunzioniScadenziari.Scadenza() With {
                            .Stato = RigheDati.Current("STATO"),
                            .Chiave = RigheDati.Current("CHIAVE"),
                            .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA"),
                            .ChiaveDistinta = RigheDati.Current("CHIAVEDISTINTA"),
                            .TipoPagamento = RigheDati.Current("TIPOPAGAMENTO"),
                            .Valuta = RigheDati.Current("VALUTA"),
                            .Importo = RigheDati.Current("IMPORTO"),
                            .TotalePagato = RigheDati.Current("TOTALEPAGATO"),
                            .DataScadenza = RigheDati.Current("DATASCADENZA"),
                            .TipoRata = RigheDati.Current("TIPORATA"),
                            .Intestatario = RigheDati.Current("INTESTATARIO"),
                            .NumeroFattura = RigheDati.Current("NUMEROFATTURA"),
                            .DataFattura = RigheDati.Current("DATAFATTURA"),
                            .Ordine = RigheDati.Current("ORDINE"),
                            .AvanzamentoPagamento = RigheDati.Current("PAGAMENTO"),
                            .Causale = RigheDati.Current("CAUSALE"),
                            .CausaleContabile = RigheDati.Current("CAUSALECONT"),
                            .Segno = RigheDati.Current("SEGNO"),
                            .BancaAppoggio = RigheDati.Current("BANCAAPPOGGIO"),
                            .BancaCliente = RigheDati.Current("BANCACLIENTE"),
                            .Nota = RigheDati.Current("NOTA"),
                            .TipoScad = RigheDati.Current("TIPOSCAD"),
                            .ChiaveEffetto = RigheDati.Current("CHIAVEEFFETTO"),
                            .LivelloSoll = RigheDati.Current("LIVELLO"),
                            .TipoScadenziario = RigheDati.Current("TIPOSCADENZIARIO"),
                            .KRegCont = RigheDati.Current("KREGCONT"),
                            .KSepa = RigheDati.Current("KSEPA"),
                            .ImportoAbbuono = RigheDati.Current("IMPABBUONO"),
                            .Cambio = RigheDati.Current("CAMBIO"),
                            .BancaAppForz = RigheDati.Current("BANCAAPPFORZ"),
                            .KScadRichiamata = RigheDati.Current("KSCADRICHIAMATA"),
                            .KAntBon = RigheDati.Current("KANTBON"),
                            .KScadColl = RigheDati.Current("KSCADCOLL"),
                            .StatoApprovazione = RigheDati.Current("STATOAPPROVAZIONE"),
                            .DataScadenzaOrigine = RigheDati.Current("DATASCADENZAORI"),
                            .KPianoRientro = RigheDati.Current("KPIANORIENTRO")
                            }
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva dal database una scadenza
    ''' </summary>
    ''' <param name="ChiaveScadenza">Chiave scadenza da prelevare</param>
    ''' <returns>La struttura della scadenza prelevata</returns>
    Public Function PrelevaScadenza(ByVal ChiaveScadenza As String) As FunzioniScadenziari.Scadenza
        ' Each call gets its own connection. The Finally block closes it whether the query
        ' succeeded, failed or returned early.
        Dim DBDataAzienda As New OdbcConnection
        Try
            'imposto il database dell'azienda
            DBDataAzienda.ConnectionString = Login.DBAziendaString

            'apro il database
            DBDataAzienda.Open()

            'preleva i dati
            Dim Scadenza As FunzioniScadenziari.Scadenza
            ' The overload called here catches its own errors and returns Nothing, so this Catch
            ' mostly sees failures to set up or open the connection.
            Scadenza = PrelevaScadenza(DBDataAzienda, Nothing, ChiaveScadenza)

            'chiudo il database
            DBDataAzienda.Close()

            Return Scadenza
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            'chiudo il database se è aperto
            If DBDataAzienda.State <> ConnectionState.Closed Then
                DBDataAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Preleva dal database una scadenza
    ''' </summary>
    ''' <param name="ChiaveScadenza">Chiave scadenza da prelevare</param>
    ''' <returns>La struttura della scadenza prelevata</returns>
    Public Function PrelevaScadenza(ByRef DBdata As OdbcConnection, ByVal ChiaveScadenza As String) As FunzioniScadenziari.Scadenza
        Try
            ' This passes no transaction, so it can only be used on a connection with no
            ' transaction pending.
            Return PrelevaScadenza(DBdata, Nothing, ChiaveScadenza)
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva dal database una scadenza
    ''' </summary>
    ''' <param name="ChiaveScadenza">Chiave scadenza da prelevare</param>
    ''' <returns>Struttura della scadenza prelevata</returns>
    Public Function PrelevaScadenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScadenza As String) As FunzioniScadenziari.Scadenza
        ' DBdata and DBdataTran are ByRef but are never reassigned here. The caller keeps
        ' ownership of the connection and transaction and must close or commit them itself.
        Try
            'creo la variabile da restituire
            Dim Scadenza As New FunzioniScadenziari.Scadenza

            'riempio la query
            Dim StrSql As String = "SELECT * FROM dt_scad " _
                                & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " _
                                & "AND CHIAVE='" & Utility.ValidateString(If(ChiaveScadenza, ""), MatchType.Left) & "'"

            'connessione al database
            Dim DbCommand As OdbcCommand = Nothing
            ' Once a transaction is open on a connection, ADO.NET refuses commands that are not
            ' bound to it. The transaction is attached whenever one is passed in.
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DbCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)

            'Carica il DataTable
            Dim DbTable As New DataTable
            ' Fill opens a closed connection and closes it again afterwards. It leaves an open
            ' connection open, which must be so when a transaction is passed.
            DbAdapter.Fill(DbTable)

            'Carica l'enumeratore delle righe da estrarre
            Dim I As IEnumerator = DbTable.Rows.GetEnumerator()

            'preleva i campi
            While I.MoveNext()
                ' With several matching rows only the last one is kept. With none, the new empty
                ' Scadenza created above is returned, not Nothing. Nothing therefore means an
                ' error, including a row that failed to convert.
                Scadenza = RiempiStrutturaScadenza(I)
            End While

            Return Scadenza
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    '''<summary>
    '''Preleva dal database una lista di scadenze
    '''</summary>
    '''<param name = "ChiaviScadenze">Le chiavi delle scadenze da prelevare separate da virgola</param>
    Public Function PrelevaListaScadenze(ByVal ChiaviScadenze As String) As ArrayList
        ' Each call gets its own connection. The Finally block closes it whether the query
        ' succeeded, failed or returned early.
        Dim DBDataAzienda As New OdbcConnection
        Try
            'imposto il database dell'azienda
            DBDataAzienda.ConnectionString = Login.DBAziendaString

            'apro il database
            DBDataAzienda.Open()

            'preleva i dati
            Dim ListaRighe As ArrayList
            ' Nothing here means an error was logged. An empty list means no row matched.
            ListaRighe = PrelevaListaScadenze(DBDataAzienda, Nothing, ChiaviScadenze)

            'chiudo il database
            DBDataAzienda.Close()

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            'chiudo il database se è aperto
            If DBDataAzienda.State <> ConnectionState.Closed Then
                DBDataAzienda.Close()
            End If
        End Try
    End Function


    '''<summary>
    '''Preleva dal database una lista di scadenze
    '''</summary>
    '''<param name = "ChiaviScadenze">Le chiavi delle scadenze da prelevare separate da virgola</param>
    Public Function PrelevaListaScadenze(ByRef DBdata As OdbcConnection, ByVal ChiaviScadenze As String) As ArrayList
        Try
            'preleva la lista
            Return PrelevaListaScadenze(DBdata, Nothing, ChiaviScadenze)
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function


    '''<summary>
    '''Preleva dal database una lista di scadenze
    '''</summary>
    '''<param name = "ChiaviScadenze">Le chiavi delle scadenze da prelevare separate da virgola</param>
    Public Function PrelevaListaScadenze(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaviScadenze As String) As ArrayList
        ' DBdata and DBdataTran are ByRef but are never reassigned here. The caller keeps
        ' ownership of the connection and transaction and must close or commit them itself.
        Try
            'creo l'array da restituire
            Dim ListaRighe As New ArrayList

            'separo le chiavi
            Dim Chiavi As New System.Collections.Generic.List(Of String)
            ' A null list is treated as empty, and splitting "" still yields one empty key, so the
            ' query then looks for CHIAVE=''. A key wrapped in single quotes loses them and has
            ' doubled quotes collapsed: 'AB''C' becomes AB'C. Surrounding spaces are trimmed in
            ' every case.
            For Each ChiaveLista As String In If(ChiaviScadenze, "").Split(","c)
                Dim Valore As String = ChiaveLista.Trim()
                If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                    Valore = Valore.Substring(1, Valore.Length - 2).Replace("''", "'")
                End If
                Chiavi.Add(Valore)
            Next
            Dim Segnaposti As New System.Text.StringBuilder
            ' Builds one positional marker per key, so "K1, 'K2'" gives "?,?". ODBC binds
            ' parameters by position, not by name, so the marker count and the parameter count
            ' must stay equal.
            For Indice As Integer = 0 To Chiavi.Count - 1
                If Indice > 0 Then Segnaposti.Append(",")
                Segnaposti.Append("?")
            Next

            'riempio la query
            Dim StrSql As String = "SELECT * FROM dt_scad " _
                                & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " _
                                & "AND CHIAVE IN (" & Segnaposti.ToString() & ")"

            'connessione al database
            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DbCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' The company value must be added first because its marker comes first in the text.
            ' The keys follow in list order. Reordering these calls would shift every value onto
            ' the wrong column.
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' A key listed twice adds two markers with the same value. IN still returns the row
            ' once. Rows come back in database order, not in the order the keys were given.
            For Indice As Integer = 0 To Chiavi.Count - 1
                DbCommand.Parameters.AddWithValue("@CHIAVE" & Indice, Chiavi(Indice))
            Next
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)

            'Carica il DataTable
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)

            'Carica l'enumeratore delle righe da estrarre
            Dim I As IEnumerator = DbTable.Rows.GetEnumerator()

            'preleva i campi
            While I.MoveNext()
                ' A row that fails to convert is added as Nothing, so the list can hold Nothing
                ' entries. Its count always equals the number of rows read.
                ListaRighe.Add(RiempiStrutturaScadenza(I))
            End While

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze senza stato associate ad una fattura
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave fattura</param>
    ''' <param name="TipoScadenziario">tipo scadenziario dalla quale prelevare le scadenze</param>
    Public Function PrelevaListaScadenzeDaChiaveFattura(ByVal ChiaveFattura As Integer, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario) As ArrayList
        ' Each call gets its own connection. The Finally block closes it whether the query
        ' succeeded, failed or returned early.
        Dim DBDataAzienda As New OdbcConnection
        Try
            'imposto il database dell'azienda
            DBDataAzienda.ConnectionString = Login.DBAziendaString

            'apro il database
            DBDataAzienda.Open()

            'preleva i dati
            Dim ListaRighe As ArrayList
            ' Nothing here means an error was logged. An empty list means no row matched.
            ListaRighe = PrelevaListaScadenzeDaChiaveFattura(DBDataAzienda, Nothing, ChiaveFattura, TipoScadenziario)

            'chiudo il database
            DBDataAzienda.Close()

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            'chiudo il database se è aperto
            If DBDataAzienda.State <> ConnectionState.Closed Then
                DBDataAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze senza stato associate ad una fattura
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave fattura</param>
    Public Function PrelevaListaScadenzeDaChiaveFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario) As ArrayList
        Try
            'preleva la lista
            Return PrelevaListaScadenzeDaChiaveFattura(DBdata, Nothing, ChiaveFattura, TipoScadenziario)
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze senza stato associate ad una fattura
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave fattura</param>
    Public Function PrelevaListaScadenzeDaChiaveFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario) As ArrayList
        Try
            'creo l'array da restituire
            Dim ListaRighe As New ArrayList

            'riempio la query
            Dim StrSql As String = "SELECT * FROM dt_scad " _
                                & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " _
                                & "AND (STATO IS NULL OR STATO='') "
            ' ChiaveFattura is an Integer, so only digits and a possible minus sign can reach the
            ' SQL text here.
            StrSql &= " AND CHIAVEFATTURA=" & ChiaveFattura
            ' The enum is joined with &, so its numeric value goes into the SQL, not its name.
            ' Changing the enum's numbers changes which rows match.
            StrSql &= " AND TIPOSCADENZIARIO=" & TipoScadenziario
            ' PAGAMENTO<>'W' is never true when PAGAMENTO is NULL, so rows with no PAGAMENTO value
            ' are left out along with those marked W.
            StrSql &= " AND PAGAMENTO<>'W'"
            'connessione al database
            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DbCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' The only marker is the company one. A null Azienda is sent as "", which then matches
            ' only the rows with no company.
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)

            'Carica il DataTable
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)

            'Carica l'enumeratore delle righe da estrarre
            Dim I As IEnumerator = DbTable.Rows.GetEnumerator()

            'preleva i campi
            While I.MoveNext()
                ListaRighe.Add(RiempiStrutturaScadenza(I))
            End While

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze associate ad una registrazione contabile
    ''' </summary>
    ''' <param name="KregContabile">Chiave di registrazione contabile</param>
    Public Function PrelevaListaScadenzeDaKRegContabile(ByVal KregContabile As Integer) As ArrayList
        ' Each call gets its own connection. The Finally block closes it whether the query
        ' succeeded, failed or returned early.
        Dim DBDataAzienda As New OdbcConnection
        Try
            'imposto il database dell'azienda
            DBDataAzienda.ConnectionString = Login.DBAziendaString

            'apro il database
            DBDataAzienda.Open()

            'preleva i dati
            Dim ListaRighe As ArrayList
            ListaRighe = PrelevaListaScadenzeDaKRegContabile(DBDataAzienda, Nothing, KregContabile)

            'chiudo il database
            DBDataAzienda.Close()

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            'chiudo il database se è aperto
            If DBDataAzienda.State <> ConnectionState.Closed Then
                DBDataAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze associate ad una registrazione contabile
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="KregContabile">Chiave di registrazione contabile</param>
    Public Function PrelevaListaScadenzeDaKRegContabile(ByRef DBdata As OdbcConnection, ByVal KregContabile As Integer) As ArrayList
        Try
            'preleva la lista
            Return PrelevaListaScadenzeDaKRegContabile(DBdata, Nothing, KregContabile)
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze associate ad una registrazione contabile
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione al database</param>
    ''' <param name="KregContabile">Chiave di registrazione contabile</param>
    Public Function PrelevaListaScadenzeDaKRegContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KregContabile As Integer) As ArrayList
        Try
            'creo l'array da restituire
            Dim ListaRighe As New ArrayList

            'riempio la query
            Dim StrSql As String = "SELECT * FROM dt_scad " _
                                & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " _
                                & "AND KREGCONT=" & KregContabile

            'connessione al database
            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DbCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' The only marker is the company one. A null Azienda is sent as "", which then matches
            ' only the rows with no company.
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)

            'Carica il DataTable
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)

            'Carica l'enumeratore delle righe da estrarre
            Dim I As IEnumerator = DbTable.Rows.GetEnumerator()

            'preleva i campi
            While I.MoveNext()
                ListaRighe.Add(RiempiStrutturaScadenza(I))
            End While

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva la lista delle scadenze di un intestatario
    ''' </summary>
    ''' <param name="Intestatario">Chiave dell'intestatario</param>
    ''' <returns>La lista delle scadenze dell'intestatario</returns>
    Public Function PrelevaListaScadenzeDaIntestatario(ByVal Intestatario As String) As ArrayList
        ' Each call gets its own connection. The Finally block closes it whether the query
        ' succeeded, failed or returned early.
        Dim DBDataAzienda As New OdbcConnection
        Try
            'imposto il database dell'azienda
            DBDataAzienda.ConnectionString = Login.DBAziendaString

            'apro il database
            DBDataAzienda.Open()

            'preleva i dati
            Dim ListaRighe As ArrayList
            ListaRighe = PrelevaListaScadenzeDaIntestatario(DBDataAzienda, Nothing, Intestatario)

            'chiudo il database
            DBDataAzienda.Close()

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            'chiudo il database se è aperto
            If DBDataAzienda.State <> ConnectionState.Closed Then
                DBDataAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Preleva la lista delle scadenze di un intestatario
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Intestatario">Chiave dell'intestatario</param>
    ''' <returns>La lista delle scadenze dell'intestatario</returns>
    Public Function PrelevaListaScadenzeDaIntestatario(ByRef DBdata As OdbcConnection, ByVal Intestatario As String) As ArrayList
        Try
            'preleva la lista
            Return PrelevaListaScadenzeDaIntestatario(DBdata, Nothing, Intestatario)
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preleva la lista delle scadenze di un intestatario
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione al database</param>
    ''' <param name="Intestatario">Chiave dell'intestatario</param>
    ''' <returns>La lista delle scadenze dell'intestatario</returns>
    Public Function PrelevaListaScadenzeDaIntestatario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Intestatario As String) As ArrayList
        Try
            'creo l'array da restituire
            Dim ListaRighe As New ArrayList

            'riempio la query
            Dim StrSql As String = "SELECT * FROM dt_scad " _
                                & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " _
                                & "AND INTESTATARIO=?"

            'connessione al database
            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DbCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' A null holder is sent as "", which matches only rows whose INTESTATARIO is empty.
            DbCommand.Parameters.AddWithValue("@INTESTATARIO", If(Intestatario, ""))
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)

            'Carica il DataTable
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)

            'Carica l'enumeratore delle righe da estrarre
            Dim I As IEnumerator = DbTable.Rows.GetEnumerator()

            'preleva i campi
            While I.MoveNext()
                ListaRighe.Add(RiempiStrutturaScadenza(I))
            End While

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze associate ad una distinta
    ''' </summary>
    ''' <param name="KDistinta">Chiave distinta</param>
    Public Function PrelevaListaScadenzeDaKDistinta(ByVal KDistinta As Integer) As ArrayList
        ' Each call gets its own connection. The Finally block closes it whether the query
        ' succeeded, failed or returned early.
        Dim DBDataAzienda As New OdbcConnection
        Try
            'imposto il database dell'azienda
            DBDataAzienda.ConnectionString = Login.DBAziendaString

            'apro il database
            DBDataAzienda.Open()

            'preleva i dati
            Dim ListaRighe As ArrayList
            ListaRighe = PrelevaListaScadenzeDaKDistinta(DBDataAzienda, Nothing, KDistinta)

            'chiudo il database
            DBDataAzienda.Close()

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            'chiudo il database se è aperto
            If DBDataAzienda.State <> ConnectionState.Closed Then
                DBDataAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze associate ad una distinta
    ''' </summary>
    ''' <param name="KDistinta">Chiave distinta</param>
    Public Function PrelevaListaScadenzeDaKDistinta(ByRef DBdata As OdbcConnection, ByVal KDistinta As Integer) As ArrayList
        Try
            'preleva la lista
            Return PrelevaListaScadenzeDaKDistinta(DBdata, Nothing, KDistinta)
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze associate ad una distinta
    ''' </summary>
    ''' <param name="KDistinta">Chiave distinta</param>
    Public Function PrelevaListaScadenzeDaKDistinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDistinta As Integer) As ArrayList
        Try
            'creo l'array da restituire
            Dim ListaRighe As New ArrayList

            'riempio la query
            Dim StrSql As String = "SELECT * FROM dt_scad " _
                                & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " _
                                & "AND CHIAVEDISTINTA=" & KDistinta

            'connessione al database
            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DbCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' The only marker is the company one. A null Azienda is sent as "", which then matches
            ' only the rows with no company.
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)

            'Carica il DataTable
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)

            'Carica l'enumeratore delle righe da estrarre
            Dim I As IEnumerator = DbTable.Rows.GetEnumerator()

            'preleva i campi
            While I.MoveNext()
                ListaRighe.Add(RiempiStrutturaScadenza(I))
            End While

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle scadenze associate ad un effetto
    ''' </summary>
    ''' <param name="KEffetto">Chiave effetto</param>
    Public Function PrelevaListaScadenzeDaKEffetto(ByVal KEffetto As Integer) As ArrayList
        ' Each call gets its own connection. The Finally block closes it whether the query
        ' succeeded, failed or returned early.
        Dim DBDataAzienda As New OdbcConnection
        Try
            'imposto il database dell'azienda
            DBDataAzienda.ConnectionString = Login.DBAziendaString

            'apro il database
            DBDataAzienda.Open()

            'preleva i dati
            Dim ListaRighe As ArrayList
            ListaRighe = PrelevaListaScadenzeDaKEffetto(DBDataAzienda, Nothing, KEffetto)

            'chiudo il database
            DBDataAzienda.Close()

            Return ListaRighe
        Catch excp As Exception
            'gestione errori
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            'chiudo il database se è aperto
            If DBDataAzienda.State <> ConnectionState.Closed Then
                DBDataAzienda.Close()
            End If
        End Try
    End Function

End Class
