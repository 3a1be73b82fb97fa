' Manages the discount rows of the dt_scoxcatpr table, which give up to three discount rates to a
' product category within a price list. Rows that share company, price list, category and validity
' range form one group of quantity tiers, and the modify, delete and group-read methods find that
' group from the key of any one row. Most operations come in layers: an outer overload opens its
' own connection and usually a transaction, and an inner overload works on the caller's connection
' and optional transaction. Errors are written with Utility.LogRecord and returned as False, -1,
' Nothing or an error string instead of being thrown. Login supplies the connection string, user,
' program and company stamped on or filtered in every row.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc

Partial Public Class FunzioniListini

    'Variabili strutture globali di riferimento

#Region "Sconti per categorie prodotto"

    ''' <summary>
    ''' Self-contained insert: opens a connection from Login.DBAziendaString, runs the transactional
    ''' overload inside a new transaction, and commits only if that overload reports success.
    ''' </summary>
    Public Function InserisciRigaScontiCategorieProdotti(ByVal ChiaveListino As Integer, ByVal Categorie As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal) As Boolean
        'Variabili generiche
        Dim DBDati As New OdbcConnection
        ' Left as Nothing until BeginTransaction succeeds, so the Catch block can tell whether
        ' there is anything to roll back.
        Dim DBDatiTran As OdbcTransaction = Nothing

        Try
            'apro la connessione
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'inizio la transazione di dati
            DBDatiTran = DBDati.BeginTransaction

            ' The inner overload logs its own errors and returns False rather than throwing, so a
            ' failure there is turned into an exception here to reach the rollback path; such a
            ' failure produces two log records.
            If InserisciRigaScontiCategorieProdotti(DBDati, DBDatiTran, ChiaveListino, Categorie, ValiditaDa, ValiditaA, Sconto1, Sconto2, Sconto3) Then
                DBDatiTran.Commit()

                'rilascio la connessione
                DBDati.Close()

                'funzione eseguita
                Return True
            Else
                Throw New Exception("er_InserisciRigaScontiCategorieProdotti_" & ChiaveListino)
            End If
        Catch ex As Exception
            'rollback
            If DBDatiTran IsNot Nothing Then
                ' Skipped when Open or BeginTransaction itself failed, because then no transaction
                ' exists.
                DBDatiTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers every exit that did not pass through the explicit Close on the success path,
            ' such as a failed commit or an exception after Open.
            If Not DBDati.State = ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits, so the caller
    ''' decides whether the new row is kept.
    ''' </summary>
    Public Function InserisciRigaScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListino As Integer, ByVal Categorie As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal) As Boolean
        Try
            'Se vado a inserire il primo scaglione di sconto standard inserisco 1 come numero scaglione e 0 come quantità scaglione.
            Dim NumeroScaglione As Integer = 1
            Dim QuantitaScaglione As Decimal = 0

            'Se tutto va bene inserisco la riga con l'id
            If InserisciRigaScontiCategorieProdotti_Dati(DBdata, DBdataTran, ChiaveListino, Categorie, ValiditaDa, ValiditaA, NumeroScaglione, QuantitaScaglione, Sconto1, Sconto2, Sconto3) > 0 Then

                'funzione eseguita correttamente
                Return True
            Else
                ' InserisciRigaScontiCategorieProdotti_Dati returns the new key on success and -1
                ' on any error, so only a positive key counts as success.
                Throw New Exception("er_InserisciRiga_Dati")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computes the next free key, inserts one complete row with audit stamps, and returns that
    ''' key, or -1 after logging any error.
    ''' </summary>
    Private Function InserisciRigaScontiCategorieProdotti_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListino As Integer, ByVal Categorie As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal NumeroScaglione As Integer, ByVal QuantitaScaglione As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal) As Integer
        Try
            'Calcolo la chiave
            Dim Chiave As Integer = 1
            'recupero la chiave più alta presente in archivio
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_scoxcatpr"
            Dim MySQLCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Concatenating with an empty string turns the NULL that MAX returns on an empty table
            ' into an empty string, so the key stays 1; with a current maximum of 41 the new key
            ' is 42.
            Dim sChiave As String = MySQLCmd.ExecuteScalar & ""

            'se ho già inserito qualche valore in archivio, aggiungo quindi 1 a questo valore per calcolare quello nuovo
            If sChiave <> "" Then Chiave = Integer.Parse(sChiave) + 1

            ' The VALUES list built below must follow this column order exactly; the lock columns
            ' INUSE, USERINUSE and PRGINUSE start as 0 and empty strings.
            sSQL = "INSERT INTO dt_scoxcatpr (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVELISTINO,CATEGORIEPRODOTTO,VALIDITADA,VALIDITAA,NUMEROSCAGLIONE,QUANTITASCAGLIONE,SCONTO1,SCONTO2,SCONTO3 )"
            sSQL += " VALUES(0,'','',"

            'Aggiungo la data
            sSQL += "CURRENT_TIMESTAMP,?,?,"
            ' The placeholder is DITTA and STATO is written as an empty string; the key, price
            ' list, validity and tier number follow as literal integers.
            sSQL += "?,'',"
            sSQL += Chiave & ","
            sSQL += ChiaveListino & ","
            sSQL += "?,"
            sSQL += ValiditaDa & ","
            sSQL += ValiditaA & ","
            sSQL += NumeroScaglione & ","
            ' Rounds to six decimals, then swaps a comma separator for a dot so the literal stays
            ' valid SQL under a comma-decimal culture; 12.5 formatted as "12,5" becomes "12.5".
            sSQL += Math.Round(QuantitaScaglione, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ")"

            'eseguo la query di inserimento sull'archivio dati
            MySQLCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' ODBC placeholders are positional, so these four values must be added in the order
            ' their question marks appear: user, program, company, categories.
            MySQLCmd.Parameters.AddWithValue("?", Login.Utente)
            MySQLCmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            MySQLCmd.Parameters.AddWithValue("?", Login.Azienda)
            MySQLCmd.Parameters.AddWithValue("?", Categorie)
            ' Exactly one affected row is required; any other count is treated as a failed insert.
            If MySQLCmd.ExecuteNonQuery = 1 Then
                Return Chiave
            Else
                Throw New Exception("er_Inserisci")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same connection, transaction, commit and rollback pattern as the insert wrapper, around the
    ''' transactional modify overload.
    ''' </summary>
    Public Function ModificaRigaScontiCategorieProdotti(ByVal ChiaveRiga As Integer, ByVal CategorieProdotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal QuantitaScaglione As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal) As Boolean
        'Variabili generiche
        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing

        Try
            'apro la connessione
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'inizio la transazione di dati
            DBDatiTran = DBDati.BeginTransaction

            If ModificaRigaScontiCategorieProdotti(DBDati, DBDatiTran, ChiaveRiga, CategorieProdotto, ValiditaDa, ValiditaA, QuantitaScaglione, Sconto1, Sconto2, Sconto3) Then
                DBDatiTran.Commit()

                'rilascio la connessione
                DBDati.Close()

                'funzione eseguita
                Return True
            Else
                Throw New Exception("er_ModificaRigaScontiCategorieProdotti_" & ChiaveRiga)
            End If
        Catch ex As Exception
            'rollback
            If DBDatiTran IsNot Nothing Then
                DBDatiTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBDati.State = ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Two updates run in order: the first changes quantity and rates of the single row by key, the
    ''' second moves the whole group to the new category and validity range.
    ''' </summary>
    Public Function ModificaRigaScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CategorieProdotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal QuantitaScaglione As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal) As Boolean
        ' The row is read before any update because the second statement needs the group's old
        ' price list, category and validity values to find its members.
        Try
            'Recupero la categoria attuale
            Dim ScaglioneScontiCategorieProdotti As ScaglioneScontiCategorieProdotti = RecuperaScaglioneScontiCategorieProdotti(DBdata, DBdataTran, ChiaveRiga)

            'Preparo la query per aggiornare questa riga (quella da modificare)
            Dim sSQL As String = "UPDATE dt_scoxcatpr"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"
            ' Uses the same round-to-six-decimals and comma-to-dot formatting as the insert, so
            ' 3.1234567 is written as 3.123457.
            sSQL += " QUANTITASCAGLIONE=" & Math.Round(QuantitaScaglione, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".")
            sSQL += " WHERE CHIAVE=" & ChiaveRiga

            'eseguo l'istruzione
            Dim MySQLCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Positional parameters for PWUTENTE and PWPROGRAMMA, in that order.
            MySQLCmd.Parameters.AddWithValue("?", Login.Utente)
            MySQLCmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)

            ' Only this row gets the new quantity and rates. The category and validity are then
            ' copied to every row of the same company and price list that still has the old
            ' category and validity. This row keeps its
            ' old values after the first update, so it always matches the second one too.
            If MySQLCmd.ExecuteNonQuery = 1 Then
                'Aggiorno la categoria, se presente, di tutte le righe interessate al cambiamento
                sSQL = "UPDATE dt_scoxcatpr"
                sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
                sSQL += " PWUTENTE=?,"
                sSQL += " PWPROGRAMMA=?,"
                sSQL += " CATEGORIEPRODOTTO=?,"
                sSQL += " VALIDITADA=" & ValiditaDa & ","
                sSQL += " VALIDITAA=" & ValiditaA
                ' Parameters for this statement are added below in placeholder order: user,
                ' program, new category, old category, company; price list and validity are
                ' literal values.
                sSQL += " WHERE CATEGORIEPRODOTTO=? AND DITTA=?"
                sSQL += " AND CHIAVELISTINO=" & ScaglioneScontiCategorieProdotti.ChiaveListino
                sSQL += " AND VALIDITADA=" & ScaglioneScontiCategorieProdotti.ValiditaDa
                sSQL += " AND VALIDITAA=" & ScaglioneScontiCategorieProdotti.ValiditaA

                MySQLCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
                MySQLCmd.Parameters.AddWithValue("?", Login.Utente)
                MySQLCmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
                MySQLCmd.Parameters.AddWithValue("?", CategorieProdotto)
                MySQLCmd.Parameters.AddWithValue("?", ScaglioneScontiCategorieProdotti.CategorieProdotto)
                MySQLCmd.Parameters.AddWithValue("?", Login.Azienda)
                ' Because the row changed above still carries the old group values, at least one
                ' row should match here; zero is reported as a failure.
                If MySQLCmd.ExecuteNonQuery > 0 Then
                    'funzione eseguita
                    Return True
                Else
                    Throw New Exception("er_ModificaTuttiScaglioni")
                End If
            Else
                Throw New Exception("er_ModificaRiga")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection, transaction, commit and rollback pattern as the other wrappers, around the
    ''' transactional delete overload.
    ''' </summary>
    Public Function EliminaRigaScontiCategorieProdotti(ByVal ChiaveRiga As Integer) As Boolean
        'Variabili generiche
        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing

        Try
            'apro la connessione
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'inizio la transazione di dati
            DBDatiTran = DBDati.BeginTransaction

            If EliminaRigaScontiCategorieProdotti(DBDati, DBDatiTran, ChiaveRiga) Then
                DBDatiTran.Commit()

                'rilascio la connessione
                DBDati.Close()

                'funzione eseguita
                Return True
            Else
                Throw New Exception("er_EliminaRigaScontiCategorieProdotti_" & ChiaveRiga)
            End If
        Catch ex As Exception
            'rollback
            If DBDatiTran IsNot Nothing Then
                DBDatiTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBDati.State = ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the whole tier group of the given row, every row sharing its company, price list,
    ''' category and validity range, not only that single row.
    ''' </summary>
    Public Function EliminaRigaScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            'Recupero la categoria attuale
            Dim ScaglioneScontiCategorieProdotti As ScaglioneScontiCategorieProdotti = RecuperaScaglioneScontiCategorieProdotti(DBdata, DBdataTran, ChiaveRiga)

            'Recupero i campi chiave della tabella
            Dim keySetDt As New Specialized.StringCollection
            ' Each entry is one column condition identifying the group; text values are passed
            ' through Utility.ValidateString and quoted, numeric ones are written as they are.
            keySetDt.Add("DITTA='" & Utility.ValidateString(Login.Azienda, 4) & "'")
            keySetDt.Add("CHIAVELISTINO=" & ScaglioneScontiCategorieProdotti.ChiaveListino)
            keySetDt.Add("CATEGORIEPRODOTTO='" & Utility.ValidateString(ScaglioneScontiCategorieProdotti.CategorieProdotto, 4) & "'")
            keySetDt.Add("VALIDITADA=" & ScaglioneScontiCategorieProdotti.ValiditaDa)
            keySetDt.Add("VALIDITAA=" & ScaglioneScontiCategorieProdotti.ValiditaA)

            ' Any deleted row counts as success; zero deleted rows leads to the logged error and a
            ' False result.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_scoxcatpr", keySetDt) > 0 Then
                'funzione eseguita
                Return True
            Else
                Throw New Exception("er_EliminaRiga")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext; with Option Strict Off the column lookups and conversions are late bound.
    ''' </summary>
    Private Function RiempiStrutturaScaglioneScontiCategorieProdotti(ByVal RigheDati As IEnumerator) As ScaglioneScontiCategorieProdotti
        Try
            Dim CurrentScaglioneScontiCategorieProdotti As New ScaglioneScontiCategorieProdotti
            CurrentScaglioneScontiCategorieProdotti.Chiave = RigheDati.Current("CHIAVE")
            CurrentScaglioneScontiCategorieProdotti.ChiaveListino = RigheDati.Current("CHIAVELISTINO")
            CurrentScaglioneScontiCategorieProdotti.CategorieProdotto = RigheDati.Current("CATEGORIEPRODOTTO")
            CurrentScaglioneScontiCategorieProdotti.ValiditaDa = RigheDati.Current("VALIDITADA")
            CurrentScaglioneScontiCategorieProdotti.ValiditaA = RigheDati.Current("VALIDITAA")
            CurrentScaglioneScontiCategorieProdotti.NumeroScaglione = RigheDati.Current("NUMEROSCAGLIONE")
            CurrentScaglioneScontiCategorieProdotti.QuantitaScaglione = RigheDati.Current("QUANTITASCAGLIONE")
            CurrentScaglioneScontiCategorieProdotti.Sconto1 = RigheDati.Current("SCONTO1")
            CurrentScaglioneScontiCategorieProdotti.Sconto2 = RigheDati.Current("SCONTO2")
            CurrentScaglioneScontiCategorieProdotti.Sconto3 = RigheDati.Current("SCONTO3")

            Return CurrentScaglioneScontiCategorieProdotti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On a failed read or conversion the caller receives Nothing, which the list reader
            ' adds to its result like any other entry.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only wrapper: opens a connection without a transaction and returns the tier group of
    ''' the given row, or Nothing on error.
    ''' </summary>
    Public Function RecuperaScaglioniScontiCategorieProdotti(ByVal ChiaveRiga As Integer) As ArrayList
        'Variabili generiche
        Dim DBDati As New OdbcConnection

        Try
            'apro la connessione
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'Recupero e restituisco
            Dim Listini As ArrayList = RecuperaScaglioniScontiCategorieProdotti(DBDati, Nothing, ChiaveRiga)

            'rilascio la connessione
            DBDati.Close()

            'restituisco il listino
            Return Listini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            'funzione non eseguita
            Return Nothing
        Finally
            If Not DBDati.State = ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes a Nothing transaction so the inner overload builds its command without one.
    ''' </summary>
    Public Function RecuperaScaglioniScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        'Recupero e restituisco
        Try
            Return RecuperaScaglioniScontiCategorieProdotti(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'funzione non eseguita
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Two steps: reads the row by key and company to learn its group values, then returns every
    ''' row of that group through the group-query overload.
    ''' </summary>
    Public Function RecuperaScaglioniScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            'Variabili di appoggio
            Dim ChiaveListino As Integer = 0
            Dim CategorieProdotto As String = ""
            Dim ValiditaDa As Integer = 0
            Dim ValiditaA As Integer = 0

            'recupero i dati che mi occorrono per effettuare la query successiva, che estrae tutti gli scaglioni in base all'ID, categorieprodotto, validitadal e validitaa
            Dim sqlquery As String = "SELECT * FROM dt_scoxcatpr WHERE DITTA=? AND CHIAVE=" & ChiaveRiga
            Dim MyOdbcCmd As OdbcCommand = Nothing
            ' An OdbcCommand is given a transaction only when one is supplied, so this overload
            ' serves both transactional and plain callers.
            If DBdataTran Is Nothing Then
                MyOdbcCmd = New OdbcCommand(sqlquery, DBdata)
            Else
                MyOdbcCmd = New OdbcCommand(sqlquery, DBdata, DBdataTran)
            End If
            MyOdbcCmd.Parameters.AddWithValue("?", Login.Azienda)
            Dim DatiLetti As New OdbcDataAdapter(MyOdbcCmd)
            Dim tb1 As New DataTable
            DatiLetti.Fill(tb1)
            'Recupero il record
            Dim MyOdbcCmd_Reader As IEnumerator = tb1.Rows.GetEnumerator
            ' If several rows matched, the values of the last one are kept; if none matched, the
            ' initial zero and blank values are used for the group query.
            While MyOdbcCmd_Reader.MoveNext
                ChiaveListino = MyOdbcCmd_Reader.Current("CHIAVELISTINO")
                CategorieProdotto = MyOdbcCmd_Reader.Current("CATEGORIEPRODOTTO")
                ValiditaDa = MyOdbcCmd_Reader.Current("VALIDITADA")
                ValiditaA = MyOdbcCmd_Reader.Current("VALIDITAA")
            End While

            'Restituisco gli scaglioni di sconto associati
            Return RecuperaScaglioniScontiCategorieProdotti(DBdata, DBdataTran, ChiaveListino, CategorieProdotto, ValiditaDa, ValiditaA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'funzione non eseguita
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only wrapper that opens its own connection and returns the tier group for explicit
    ''' price list, category and validity values.
    ''' </summary>
    Public Function RecuperaScaglioniScontiCategorieProdotti(ByVal ChiaveListino As Integer, ByVal CategorieProdotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As ArrayList
        'Variabili generiche
        Dim DBDati As New OdbcConnection

        Try
            'apro la connessione
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'Recupero e restituisco
            Dim Listini As ArrayList = RecuperaScaglioniScontiCategorieProdotti(DBDati, Nothing, ChiaveListino, CategorieProdotto, ValiditaDa, ValiditaA)

            'rilascio la connessione
            DBDati.Close()

            'restituisco il listino
            Return Listini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            'funzione non eseguita
            Return Nothing
        Finally
            If Not DBDati.State = ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the group query with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaScaglioniScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByVal ChiaveListino As Integer, ByVal CategorieProdotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As ArrayList
        'Recupero e restituisco
        Try
            Return RecuperaScaglioniScontiCategorieProdotti(DBdata, Nothing, ChiaveListino, CategorieProdotto, ValiditaDa, ValiditaA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'funzione non eseguita
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one structure per row of the group, in the order the database returns them; an empty
    ''' list means no row matched, Nothing means an error occurred.
    ''' </summary>
    Public Function RecuperaScaglioniScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListino As Integer, ByVal CategorieProdotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As ArrayList
        Try
            'Elenco con le righe
            Dim SconticategoriaList As New ArrayList

            'Istruzione SQL
            Dim sSQL As String = "SELECT * FROM dt_scoxcatpr WHERE DITTA=?"
            ' The price list and validity values are integers written directly into the text,
            ' while company and category go through placeholders.
            sSQL += " AND CHIAVELISTINO=" & ChiaveListino
            sSQL += " AND CATEGORIEPRODOTTO=?"
            sSQL += " AND VALIDITADA=" & ValiditaDa
            sSQL += " AND VALIDITAA=" & ValiditaA

            'eseguo la query
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBdata)
            Else
                Comando = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' Placeholder order in this statement: company first, then category.
            Comando.Parameters.AddWithValue("?", Login.Azienda)
            Comando.Parameters.AddWithValue("?", CategorieProdotto)
            Dim DatiLetti As New OdbcDataAdapter(Comando)
            Dim tb1 As New DataTable
            DatiLetti.Fill(tb1)

            'Recupero il record
            Dim Reader As IEnumerator = tb1.Rows.GetEnumerator
            ' Each row in the filled DataTable is turned into a structure by the shared filler
            ' method.
            While Reader.MoveNext
                SconticategoriaList.Add(RiempiStrutturaScaglioneScontiCategorieProdotti(Reader))
            End While

            Return SconticategoriaList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'funzione non eseguita
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only wrapper that opens its own connection and returns the single row with the given
    ''' key.
    ''' </summary>
    Public Function RecuperaScaglioneScontiCategorieProdotti(ByVal ChiaveRiga As Integer) As ScaglioneScontiCategorieProdotti
        'Variabili generiche
        Dim DBDati As New OdbcConnection

        Try
            'apro la connessione
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'Recupero e restituisco
            Dim Listini As ScaglioneScontiCategorieProdotti = RecuperaScaglioneScontiCategorieProdotti(DBDati, Nothing, ChiaveRiga)

            'rilascio la connessione
            DBDati.Close()

            'restituisco il listino
            Return Listini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            'funzione non eseguita
            Return Nothing
        Finally
            If Not DBDati.State = ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the single-row query with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaScaglioneScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ScaglioneScontiCategorieProdotti
        'Recupero e restituisco
        Try
            Return RecuperaScaglioneScontiCategorieProdotti(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'funzione non eseguita
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by key within the current company; the lookup is filtered by DITTA as well,
    ''' so a key from another company finds nothing.
    ''' </summary>
    Public Function RecuperaScaglioneScontiCategorieProdotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ScaglioneScontiCategorieProdotti
        Try
            'Variabile di ritorno
            Dim Listino As New ScaglioneScontiCategorieProdotti

            'istruzione SQL
            Dim sSQL As String = "SELECT * FROM dt_scoxcatpr WHERE DITTA=?"
            sSQL += " AND CHIAVE=" & ChiaveRiga

            'eseguo la query
            Dim Comando As OdbcCommand = Nothing
            ' Same choice between a command with and without a transaction as in the group
            ' queries.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBdata)
            Else
                Comando = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("?", Login.Azienda)
            Dim DatiLetti As New OdbcDataAdapter(Comando)
            Dim tb1 As New DataTable
            DatiLetti.Fill(tb1)

            'Recupero il record
            Dim Reader As IEnumerator = tb1.Rows.GetEnumerator
            ' Only the first matching row is converted; Exit While stops after it.
            While Reader.MoveNext
                Listino = RiempiStrutturaScaglioneScontiCategorieProdotti(Reader)
                Exit While
            End While

            ' When no row matched, the freshly created empty structure is returned rather than
            ' Nothing, so callers cannot detect a missing row by a Nothing check.
            Return Listino
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'funzione non eseguita
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the text outcome produced by the connection-taking
    ''' overload, passing the optional ChiaveScaglione through with its default of 0.
    ''' </summary>
    Public Function ControllaQuantitaScaglioneScontiCategorieProdotti(ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, Optional ByVal ChiaveScaglione As Integer = 0) As String
        'Variabili generiche
        Dim DBDati As New OdbcConnection

        Try
            'apro la connessione
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'Recupero e restituisco
            Dim Esito As String = ControllaQuantitaScaglioneScontiCategorieProdotti(DBDati, ChiaveRiga, QuantitaScaglione, ChiaveScaglione)

            'rilascio la connessione
            DBDati.Close()

            'restituisco l'esito del controllo
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloquantitascaglione" 'In questo caso la funzione non è riuscita a validare la quantità e potrebbe quindi restituire una scaglione precedentemente inserito
        Finally
            If Not DBDati.State = ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

#End Region

End Class
