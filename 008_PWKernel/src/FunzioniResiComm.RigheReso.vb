' Manages the records behind product returns: return headers in dt_resi_head and their lines in
' dt_resi_rows, accessed through ODBC. Header columns CHIAVEDDT and KFATTURACOLL hold
' comma-separated key lists, which the Slega and Lega functions edit as text inside the caller's
' transaction. Most reads come in three overloads: one opens and closes its own connection, one
' takes an open connection, and one also takes a transaction, and the first two funnel into the
' third. The row readers map each DataRow into a RigaReso through RiempiStrutturaRigaReso. Insert
' and update each have a wrapper that owns a transaction, commits on success and rolls back on any
' failure. Errors are logged and reported as Nothing, False or -1 rather than rethrown.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniResiComm


    ''' <summary>
    ''' Detaches delivery note ChiaveDDT from the return whose CHIAVEDDT list holds it, inside
    ''' the caller's transaction. It returns True when no return references the note.
    ''' </summary>
    Public Function SlegaDDT(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim Risultato As Integer
            Dim Comando As Odbc.OdbcCommand
            Dim Query As String


            ' CHIAVEDDT is a comma-separated list, and the key is searched as one of its entries.
            Query = "SELECT COUNT(*) FROM dt_resi_head WHERE CONCAT(',', CHIAVEDDT, ',') LIKE '%," & ChiaveDDT & ",%'"
            Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' The count only decides whether the UPDATE runs at all; with zero matches the
            ' function skips straight to returning True.
            Risultato = Comando.ExecuteScalar
            If Risultato > 0 Then
                'ESISTONO RESI LEGATI AL DDT
                'AGG. A RESI
                Query = "UPDATE dt_resi_head SET"
                Query += " PWDATA=CURRENT_TIMESTAMP,"
                Query += " PWUTENTE=?,"
                Query += " PWPROGRAMMA=?,"
                ' Detaching the delivery note also puts the return back to state 1, so it drops
                ' out of RecuperaResiPerCreazioneListe, which selects state 2.
                Query += " STATORESO=1,"
                ' REPLACE strips the key's entry from the list and leaves the other entries in
                ' place.
                Query += " CHIAVEDDT=TRIM(BOTH ',' FROM REPLACE(CONCAT(',', CHIAVEDDT, ','),'," & ChiaveDDT & ",',',')) "
                ' The WHERE clause repeats the wrapped LIKE test, so only rows that really contain
                ' the key as a whole entry are touched; for example, key 7 does not match a list
                ' holding 17.
                Query += " WHERE CONCAT(',', CHIAVEDDT, ',') LIKE '%," & ChiaveDDT & ",%'"
                Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
                ' ODBC binds the ? markers by position, so these two AddWithValue calls must stay
                ' in the same order as PWUTENTE and PWPROGRAMMA in the SET clause.
                Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Risultato = Comando.ExecuteNonQuery()
                ' The update must change exactly one header; if two returns list the same key, the
                ' count is 2, the exception is logged and False is returned, and the caller's
                ' transaction is left for the caller to roll back.
                If Risultato <> 1 Then Throw New Exception("er_dt_resi_head_" & ChiaveDDT)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like SlegaDDT on the KFATTURACOLL list of credit-note keys, but leaves STATORESO
    ''' unchanged; it returns True when nothing references ChiaveNC or one header was updated, and
    ''' False otherwise.
    ''' </summary>
    Public Function SlegaNotaAccredito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNC As Integer) As Boolean
        Try
            Dim Risultato As Integer
            Dim Comando As Odbc.OdbcCommand
            Dim Query As String

            Query = "SELECT COUNT(*) FROM dt_resi_head WHERE CONCAT(',', KFATTURACOLL, ',') LIKE '%," & ChiaveNC & ",%'"
            Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Risultato = Comando.ExecuteScalar
            If Risultato > 0 Then
                'ESISTONO RESI LEGATI ALLA NOTA DI ACCREDITO
                'AGG. A RESI
                Query = "UPDATE dt_resi_head SET"
                Query += " PWDATA=CURRENT_TIMESTAMP,"
                Query += " PWUTENTE=?,"
                Query += " PWPROGRAMMA=?,"
                ' Worked example: KFATTURACOLL "3,7,9" with ChiaveNC 7 becomes ",3,7,9,", then
                ' ",3,9," after REPLACE, then "3,9" after TRIM; a list holding only "7" ends up as
                ' an empty string.
                Query += " KFATTURACOLL=TRIM(BOTH ',' FROM REPLACE(CONCAT(',', KFATTURACOLL, ','),'," & ChiaveNC & ",',',')) "
                Query += " WHERE CONCAT(',', KFATTURACOLL, ',') LIKE '%," & ChiaveNC & ",%'"
                Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Risultato = Comando.ExecuteNonQuery()
                ' As in SlegaDDT, more than one matching header makes the count differ from 1 and
                ' turns into a logged False.
                If Risultato <> 1 Then Throw New Exception("er_dt_resi_head_" & ChiaveNC)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'LEGA LA NOTA DI ACCREDITO AL RESO
    Public Function LegaNotaAccredito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal KFatt As Integer) As Boolean
        Try
            Dim Comando As Odbc.OdbcCommand
            Dim Query As String
            Dim Risultato As String
            Dim KFatts As String

            KFatts = ""
            ' The header is read inside the caller's transaction, so it sees links added earlier
            ' in the same transaction; a missing header yields an empty string here.
            Query = "SELECT KFATTURACOLL FROM dt_resi_head WHERE CHIAVE=" & Chiave
            Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Risultato = Comando.ExecuteScalar & "" 'estr. chiavi fatture

            ' Wrapping both sides in commas makes the check match whole entries only, so linking a
            ' key already present is a no-op that returns True without writing.
            If ("," & Risultato & ",").Contains("," & KFatt & ",") Then Return True

            'CONCATENO LE CHIAVI
            If Risultato = "" OrElse (Risultato <> "" AndAlso Not Risultato.Contains(",") AndAlso Integer.Parse(Risultato) = 0) Then KFatts = KFatt Else KFatts = Risultato & "," & KFatt

            'CARICO QUI LA TAB
            Query = "UPDATE dt_resi_head SET"
            Query += " PWDATA=CURRENT_TIMESTAMP,"
            Query += " PWUTENTE=?,"
            Query += " PWPROGRAMMA=?,"
            ' The list is written as a literal after passing through Utility.ValidateString, while
            ' the user and program columns stay as positional parameters.
            Query += " KFATTURACOLL= '" & Utility.ValidateString(KFatts, CType(4, MatchType)) & "'" 'chiave
            Query += " WHERE CHIAVE=" & Chiave
            Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Risultato = Comando.ExecuteNonQuery()
            ' ExecuteNonQuery's count is stored in the String variable Risultato and compared with
            ' 1; a missing header with key Chiave updates nothing and produces False.
            If Risultato <> 1 Then Throw New Exception("er_update_dt_resi_head")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#Region " -- RESI: CREAZIONE LISTE ARMO -- "

    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString for the duration of the call, and the Finally
    ''' block closes it even when the inner query fails.
    ''' </summary>
    Public Function RecuperaResiPerCreazioneListe() As ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaResiPerCreazioneListe = RecuperaResiPerCreazioneListe(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaResiPerCreazioneListe = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    'SELECT * FROM DT_RESI_HEAD WHERE STATO=""
    Public Function RecuperaResiPerCreazioneListe(ByRef DBdata As Odbc.OdbcConnection) As ArrayList
        Try
            ' Passing Nothing as the transaction makes the three-argument overload build its
            ' command without one.
            RecuperaResiPerCreazioneListe = RecuperaResiPerCreazioneListe(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaResiPerCreazioneListe = Nothing
        End Try
    End Function

    Public Function RecuperaResiPerCreazioneListe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim Comando As Odbc.OdbcCommand
            Dim Lista As ArrayList
            Dim Adattatore As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator
            Dim Query As String

            Lista = New ArrayList
            ' A header qualifies when its DITTA is empty, null or equal to the current company,
            ' its STATO is blank and its STATORESO is 2.
            Query = "SELECT * FROM dt_resi_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Query += " AND STATORESO = 2"
            Comando = New Odbc.OdbcCommand(Query, DBdata)
            ' The command is first built without a transaction and is replaced by one bound to
            ' DBdataTran only when the caller supplied it.
            If DBdataTran IsNot Nothing Then Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Adattatore = New Odbc.OdbcDataAdapter(Comando)
            Tabella = New DataTable()
            Adattatore.Fill(Tabella)
            ' Each row is handed to RiempiStrutturaReso through the enumerator's current position;
            ' no matching headers gives an empty list, while any error gives Nothing.
            RigheDati = Tabella.Rows.GetEnumerator()
            While RigheDati.MoveNext
                Lista.Add(RiempiStrutturaReso(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " -- RESI: CREAZIONE LISTE RECUPERO FILIALI -- "

    ''' <summary>
    ''' Same three-overload pattern as RecuperaResiPerCreazioneListe, with the return state chosen
    ''' by the caller instead of being fixed at 2.
    ''' </summary>
    Public Function RecuperaResiDaStato(ByVal StatoReso As StatoReso) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaResiDaStato = RecuperaResiDaStato(DBdata, Nothing, StatoReso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaResiDaStato = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    'SELECT * FROM DT_RESI_HEAD WHERE STATO=""
    Public Function RecuperaResiDaStato(ByRef DBdata As Odbc.OdbcConnection, ByVal StatoReso As StatoReso) As ArrayList
        Try
            RecuperaResiDaStato = RecuperaResiDaStato(DBdata, Nothing, StatoReso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaResiDaStato = Nothing
        End Try
    End Function

    Public Function RecuperaResiDaStato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal StatoReso As StatoReso) As ArrayList
        Try
            Dim Comando As Odbc.OdbcCommand
            Dim Lista As ArrayList
            Dim Adattatore As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator
            Dim Query As String

            Lista = New ArrayList
            Query = "SELECT * FROM dt_resi_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The enum value is concatenated into the SQL as its numeric value, alongside the same
            ' company and blank-STATO filter used for list creation.
            Query += " AND STATORESO = " & StatoReso
            Comando = New Odbc.OdbcCommand(Query, DBdata)
            If DBdataTran IsNot Nothing Then Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Adattatore = New Odbc.OdbcDataAdapter(Comando)
            Tabella = New DataTable()
            Adattatore.Fill(Tabella)
            RigheDati = Tabella.Rows.GetEnumerator()
            While RigheDati.MoveNext
                Lista.Add(RiempiStrutturaReso(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " -- RESI: RIGHE -- "

    ''' <summary>
    ''' Maps the row at the enumerator's current position onto a RigaReso; STATO is the only column
    ''' that gets a default, so a DBNull in any other column makes its assignment throw.
    ''' </summary>
    Private Function RiempiStrutturaRigaReso(ByVal RigheDati As IEnumerator(Of DataRow)) As RigaReso
        Try
            Dim Riga As RigaReso

            Riga = New RigaReso
            ' A null or DBNull STATO becomes an empty string, so callers can compare Stato without
            ' checking for null.
            If RigheDati.Current.Item("STATO") IsNot DBNull.Value AndAlso RigheDati.Current.Item("STATO") IsNot Nothing Then Riga.Stato = RigheDati.Current.Item("STATO") Else Riga.Stato = ""
            Riga.ChiaveRiga = RigheDati.Current.Item("CHIAVERIGA")
            Riga.ChiaveReso = RigheDati.Current.Item("CHIAVERESO")
            Riga.CodiceProdotto = RigheDati.Current.Item("CODICEPRODOTTO")
            Riga.UM = RigheDati.Current.Item("UM")
            Riga.Quantita = RigheDati.Current.Item("QUANTITA")
            Riga.QuantitaRicevuta = RigheDati.Current.Item("QUANTITARICEVUTA")
            Riga.PrezzoNettoVendita = RigheDati.Current.Item("PREZZONETTOVENDITA")
            Riga.ValoreProposto = RigheDati.Current.Item("VALOREPROPOSTO")
            Riga.Nota = RigheDati.Current.Item("NOTA")
            Riga.QuantitaAMagazzino = RigheDati.Current.Item("QUANTITAAMAGAZZINO")
            Riga.QuantitaRottamati = RigheDati.Current.Item("QUANTITAROTTAMATI")
            Riga.QuantitaDaSistemare = RigheDati.Current.Item("QUANTITADASISTEMARE")
            Riga.MovConferma = RigheDati.Current.Item("MOVCONFERMA")
            Riga.Prezzo = RigheDati.Current.Item("PREZZO")
            Riga.QuantitaaMagazzinoSpostata = RigheDati.Current.Item("QUANTITAAMAGAZZINOSPOSTATA")
            Riga.QuantitaRottamatiSpostata = RigheDati.Current.Item("QUANTITAROTTAMATISPOSTATA")
            Riga.QuantitaDaSistemareSpostata = RigheDati.Current.Item("QUANTITADASISTEMARESPOSTATA")
            Return Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheReso(ByVal ChiaveReso As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaRigheReso = RecuperaRigheReso(DBdata, Nothing, ChiaveReso)
            ' The explicit Close on success and the check in Finally together make sure the
            ' connection is closed on both paths without closing it twice.
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheReso = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaRigheReso(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveReso As Integer) As ArrayList
        Try
            RecuperaRigheReso = RecuperaRigheReso(DBdata, Nothing, ChiaveReso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheReso = Nothing
        End Try
    End Function

    Public Function RecuperaRigheReso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveReso As Integer) As ArrayList
        Try
            Dim Comando As Odbc.OdbcCommand
            Dim Adattatore As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator(Of DataRow)
            Dim Query As String
            Dim Lista As ArrayList


            Lista = Nothing
            ' Reads every line of one return; ChiaveReso is an Integer, so only a number can reach
            ' the SQL text.
            Query = "SELECT * FROM dt_resi_rows WHERE CHIAVERESO=" & ChiaveReso
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Query, DBdata) Else Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Adattatore = New Odbc.OdbcDataAdapter(Comando)
            Tabella = New DataTable()
            Adattatore.Fill(Tabella)
            RigheDati = Tabella.Rows.GetEnumerator
            Lista = New ArrayList
            While RigheDati.MoveNext
                Lista.Add(RiempiStrutturaRigaReso(RigheDati))
            End While
            ' A return with no lines yields an empty list, while a query or mapping error yields
            ' Nothing, so callers can tell the two apart.
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaReso(ByVal ChiaveRiga As Integer) As RigaReso
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaRigaReso = RecuperaRigaReso(DBdata, Nothing, ChiaveRiga)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaReso = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaRigaReso(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer) As RigaReso
        Try
            RecuperaRigaReso = RecuperaRigaReso(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaReso = Nothing
        End Try
    End Function

    'recupera * from dt_resi_rows where chiave...
    Public Function RecuperaRigaReso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As RigaReso
        Try
            Dim Comando As Odbc.OdbcCommand
            Dim Adattatore As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator(Of DataRow)
            Dim Query As String
            Dim Riga As RigaReso

            ' Looks up a single line by its own key, CHIAVERIGA, rather than by the return it
            ' belongs to.
            Query = "SELECT * FROM dt_resi_rows WHERE CHIAVERIGA=" & ChiaveRiga
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Query, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Adattatore = New Odbc.OdbcDataAdapter(Comando)
            Tabella = New DataTable()
            Adattatore.Fill(Tabella)
            RigheDati = Tabella.Rows.GetEnumerator
            ' Starting from a blank RigaReso means an unknown key returns an empty object instead
            ' of Nothing; Nothing is returned only when an error occurs.
            Riga = New RigaReso
            ' If several rows matched, each overwrites Riga and the last one read is returned.
            While RigheDati.MoveNext
                Riga = RiempiStrutturaRigaReso(RigheDati)
            End While
            Return Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'DT_RESI_ROWS
    Public Function InserisciRigaReso(ByVal ChiaveReso As Integer, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal QuantitaRicevuta As Decimal, ByVal Nota As String, ByVal Prezzo As Decimal) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' This overload owns the transaction, so the insert and the header update done by
            ' SettaArchiviato are committed or rolled back together.
            DBdataTran = DBdata.BeginTransaction

            Dim Risultato As Integer
            Risultato = InserisciRigaReso(DBdata, DBdataTran, ChiaveReso, CodiceProdotto, UM, Quantita, QuantitaRicevuta, Nota, Prezzo)

            ' The inner overload returns -1 on error and 0 when the new key could not be read
            ' back, and both cases roll back the insert.
            If Risultato <= 0 Then Throw New Exception("Er_Insert")

            DBdataTran.Commit()
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one line into the caller's transaction and returns its new CHIAVERIGA, 0 if that key
    ''' cannot be read back, or -1 on any failure.
    ''' </summary>
    Public Function InserisciRigaReso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveReso As Integer, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal QuantitaRicevuta As Decimal, ByVal Nota As String, ByVal Prezzo As Decimal) As Integer
        Try
            Dim Query As String
            Dim Comando As Odbc.OdbcCommand
            Dim Risultato As Integer

            Query = "INSERT INTO dt_resi_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,"
            Query += "DITTA,STATO,CHIAVERIGA,CHIAVERESO,CODICEPRODOTTO,UM,"
            Query += "QUANTITA,QUANTITARICEVUTA,PREZZONETTOVENDITA,VALOREPROPOSTO,NOTA,"
            Query += "QUANTITAAMAGAZZINO,QUANTITAROTTAMATI,QUANTITADASISTEMARE,MOVCONFERMA,PREZZO,QUANTITAAMAGAZZINOSPOSTATA,QUANTITAROTTAMATISPOSTATA,QUANTITADASISTEMARESPOSTATA)"
            ' The row is marked as held by the current session: INUSE is 0, USERINUSE receives
            ' Login.SessionID and PRGINUSE is empty.
            Query += " VALUES(0,?,'',CURRENT_TIMESTAMP,"
            Query += "?,?,?,'',"
            ' The new key is computed in the same statement as the current maximum plus one, or 1
            ' when the table is empty; for example, a maximum of 41 gives 42.
            Query += "(SELECT COALESCE(MAX(CHIAVERIGA)+1,1) FROM dt_resi_rows AS NEWK),"
            Query += ChiaveReso & ","
            Query += "?,"
            Query += "?,"
            ' Quantities and price are rounded to 6 decimals and any comma is turned into a dot,
            ' so a value that prints as "2,5" under a comma-decimal culture becomes the SQL
            ' literal 2.5.
            Query += System.Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Query += System.Math.Round(QuantitaRicevuta, 6).ToString.Replace(",", ".") & ","
            Query += "0,"
            Query += "0,"
            ' Net sale price, proposed value, the three destination quantities, the three moved
            ' quantities and MOVCONFERMA all start at zero or empty; only Quantita,
            ' QuantitaRicevuta, Nota and Prezzo come from the caller.
            Query += "'" & Utility.ValidateString(Nota, CType(4, MatchType)) & "',0,0,0,'',"
            Query += System.Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            Query += "0,0,0)"
            Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' The six values must be added in the order their ? markers appear in the statement:
            ' session, user, program, company, product code and unit of measure.
            Comando.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            Comando.Parameters.AddWithValue("UM", UM & "")
            Risultato = Comando.ExecuteNonQuery()
            If Risultato <> 1 Then Throw New Exception("er_insert_dt_resi_rows")

            Dim ChiaveRiga As Integer = 0
            ' The new key is read back as the highest CHIAVERIGA carrying this session's
            ' USERINUSE, which inside the same transaction is the row just inserted.
            Query = "SELECT MAX(CHIAVERIGA) FROM dt_resi_rows WHERE USERINUSE=?"
            Comando = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim Valore As String = Comando.ExecuteScalar & ""

            ' An empty result leaves ChiaveRiga at 0, which the transactional wrapper treats as a
            ' failure.
            If Valore <> "" Then ChiaveRiga = Integer.Parse(Valore)

            ' SettaArchiviato is called with False on the parent return; if it fails, the whole
            ' insert is reported as -1.
            If Not SettaArchiviato(DBdata, DBdataTran, ChiaveReso, False) Then Throw New Exception("er_SettaArchiviato_" & ChiaveReso)

            Return ChiaveRiga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function ModificaRigaReso(ByVal ChiaveReso As Integer, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String,
                                     ByVal Quantita As Decimal, ByVal QuantitaRicevuta As Decimal,
                                     ByVal QuantitaAMagazzino As Decimal, ByVal QuantitaRottamati As Decimal,
                                     ByVal QuantitaDaSistemare As Decimal, ByVal Nota As String, ByVal Prezzo As Decimal,
                                     ByVal QuantitaaMagazzinoSpostata As Decimal, ByVal QuantitaRottamatiSpostata As Decimal, ByVal QuantitaDaSistemareSpostata As Decimal
                                     ) As Boolean


        ' Wraps the transactional ModificaRigaReso overload in a transaction of its own, so every
        ' field change for the line commits or rolls back as one unit.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaRigaReso(DBdata, DBdataTran, ChiaveReso, ChiaveRiga, CodiceProdotto,
                                    Quantita, QuantitaRicevuta,
                                    QuantitaAMagazzino, QuantitaRottamati, QuantitaDaSistemare, Nota, Prezzo,
                                    QuantitaaMagazzinoSpostata, QuantitaRottamatiSpostata, QuantitaDaSistemareSpostata) Then
                Throw New Exception("er_modificareso_" & ChiaveReso)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Rollback runs only when BeginTransaction had already succeeded; a failure while
            ' opening the connection leaves DBdataTran as Nothing and skips it.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
