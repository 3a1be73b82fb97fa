' Manages the multilingual description rows kept in a companion table named after a detail table
' plus the suffix "_desc", and the cancel/restore state of the detail rows themselves. Most
' operations come in layers: a wrapper opens its own connection from Login.DBAziendaString (and a
' transaction for writes), then calls an overload that takes the connection and transaction. The
' wrapper then commits, or on any exception rolls back, logs and returns a failure value. Read
' overloads that receive no transaction pass Nothing down, and their commands then run without
' one. When UsaDittaNuovo is set, the work is narrowed to the company in Login.Azienda, and reads
' also accept rows whose DITTA is null or empty.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports System.Uri

Partial Public Class FunzioniTicket

#Region "Operazioni tabella descrizioni dettagli - multilingua"
    ''' <summary>
    ''' Cancels a detail row and its descriptions as one unit. Everything runs in one transaction,
    ''' which is committed only if the inner overload returns True; otherwise it is rolled back, the
    ''' error is logged and False is returned.
    ''' </summary>
    Public Function AnnullaDettaglio(ByVal Tabella As String, ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload returns False instead of throwing, so its failure is turned into
            ' an exception here to reach the rollback path.
            If Not AnnullaDettaglio(DBdata, DBdataTran, Tabella, Chiave) Then
                Throw New Exception("er_AnnullaDescrizioneDettaglio_" & Chiave & "_Tabella_" & Tabella)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' After a successful commit the connection is already closed, so this close only takes
            ' effect on the error path.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Marks the row with STATO = 'A', then cancels each of its description rows in Tabella_desc on
    ''' the caller's connection and transaction. Any failure returns False without logging and
    ''' leaves the rollback to the caller.
    ''' </summary>
    Public Function AnnullaDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Chiave As Integer) As Boolean
        Dim CampiWhere As StringCollection
        Dim LstCampiDescDettagli As ArrayList
        Try


            CampiWhere = New StringCollection

            ' The key is an Integer concatenated into the text, giving e.g. CHIAVE=15; the company
            ' value goes in as quoted text.
            CampiWhere.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then
                CampiWhere.Add("DITTA='" & Login.Azienda & "'")
            End If

            ' Only a negative result from Utility.SetFlag counts as failure; zero passes through.
            If Utility.SetFlag(DBdata, DBdataTran, Tabella, "A", "STATO", CampiWhere) < 0 Then
                Throw New Exception("er_AnnullaDettaglio_" & Chiave & "_Tabella_" & Tabella)
            End If

            'SPERO NON SIA NECESSARIO ANNULLARE LE DESCRIZIONI PERCHè C'è ANCHE LO STESSO CONTROLLO IN "FlagDescrizioneDettaglio"
            LstCampiDescDettagli = RecuperaListaDescrizioneLingueDettaglio(Tabella, Chiave)
            ' The description list is read through the overload that opens a new connection, not
            ' on DBdata/DBdataTran. If that read fails it returns Nothing; the For Each then
            ' throws, and the method returns False.
            For Each Desc As DescrizioneDettaglio In LstCampiDescDettagli
                ' Entries with a key of zero or less are skipped rather than cancelled.
                If Desc.Chiave > 0 Then
                    If Not AnnullaDescrizioneDettaglio(DBdata, DBdataTran, Tabella & "_desc", Desc.Chiave) Then
                        Throw New Exception("er_EliminaDescrizioneDettaglio_" & Chiave & "_" & Desc.Chiave)
                    End If
                End If
            Next 
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transaction wrapper as AnnullaDettaglio, here around the restore overload.
    ''' </summary>
    Public Function RipristinaDettaglio(ByVal Tabella As String, ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            If Not RipristinaDettaglio(DBdata, DBDataTran, Tabella, Chiave) Then
                Throw New Exception("er_RipristinaDescrizioneDettaglio_" & Chiave & "_Tabella_" & Tabella)
            End If

            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reverses AnnullaDettaglio: it sets STATO to an empty string on the row and restores each
    ''' description through RipristinaDescrizioneDettaglio. Unlike the cancel overload, this one
    ''' logs its exception before returning False.
    ''' </summary>
    Public Function RipristinaDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Chiave As Integer) As Boolean
        Dim CampiWhere As StringCollection
        Dim LstCampiDescDettagli As ArrayList
        Try
            CampiWhere = New StringCollection

            CampiWhere.Add("CHIAVE =" & Chiave)
            If UsaDittaNuovo Then
                CampiWhere.Add("DITTA='" & Login.Azienda & "'")
            End If

            If Utility.SetFlag(DBdata, DBdataTran, Tabella, "", "STATO", CampiWhere) < 0 Then
                Throw New Exception("er_RipristinaDettaglio_" & Chiave & "_Tabella_" & Tabella)
            End If

            'SPERO NON SIA NECESSARIO ANNULLARE LE DESCRIZIONI PERCHè C'è ANCHE LO STESSO CONTROLLO IN "FlagDescrizioneDettaglio"
            LstCampiDescDettagli = RecuperaListaDescrizioneLingueDettaglio(Tabella, Chiave)
            ' As in the cancel path, the list comes from a separate connection, and a Nothing list
            ' makes the loop throw, so False is returned.
            For Each Desc As DescrizioneDettaglio In LstCampiDescDettagli
                If Desc.Chiave > 0 Then
                    If Not RipristinaDescrizioneDettaglio(DBdata, DBdataTran, Tabella & "_desc", Desc.Chiave) Then
                        Throw New Exception("er_RipristinaDescrizioneDettaglio_" & Chiave & "_" & Desc.Chiave)
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of an enumerator from Utility.GetIEnumerator into a
    ''' DescrizioneDettaglio, reading the columns by name. The caller must already have called
    ''' MoveNext. A missing column or an unconvertible value is logged and yields Nothing.
    ''' </summary>
    Public Function RiempiStrutturaDescrizioneDettaglio(ByVal RigheDati As IEnumerator) As DescrizioneDettaglio
        Dim Data As DescrizioneDettaglio
        Try

            Data = New DescrizioneDettaglio With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveDettaglio = RigheDati.Current("CHIAVEDETTAGLIO"),
                .Lingua = RigheDati.Current("LINGUA"),
                .Titolo = RigheDati.Current("TITOLO"),
                .Descrizione = RigheDati.Current("DESCRIZIONE")
            }

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Data = Nothing
        End Try
        Return Data
    End Function
    ''' <summary>
    ''' Opens a short-lived connection, delegates with no transaction and closes the connection
    ''' afterwards; any error gives Nothing.
    ''' </summary>
    Public Function RecuperaSingoloValoreDescrizioneDettaglio(ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaSingoloValoreDescrizioneDettaglio = RecuperaSingoloValoreDescrizioneDettaglio(DBdata, Nothing, TabellaDettagli, ChiaveDettaglio, Lingua)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overload for a caller that already holds an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaSingoloValoreDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As String
        Try
            Return RecuperaSingoloValoreDescrizioneDettaglio(DBdata, Nothing, TabellaDettagli, ChiaveDettaglio, Lingua)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the VALORE column of the first matching description row for one detail key and
    ''' language. The result is an empty string when no row matches or the value is NULL, and
    ''' Nothing on error.
    ''' </summary>
    Public Function RecuperaSingoloValoreDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As String
        Dim Valore As String
        Dim CmdSql As OdbcCommand
        Dim DRDbReader As Object

        Try
            Valore = ""
            ' LINGUA and DITTA are bound as positional ODBC ? parameters, so the AddWithValue
            ' calls below must stay in the same order as the placeholders. The detail key is an
            ' Integer and is written straight into the text.
            Dim Sql As String = "SELECT VALORE FROM " & TabellaDettagli & "_desc  WHERE CHIAVEDETTAGLIO =" & ChiaveDettaglio & " AND LINGUA=? "
            If UsaDittaNuovo Then
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If
            CmdSql = Nothing
            ' The command is enlisted in DBdataTran only when one is passed.
            If DBdataTran Is Nothing Then
                CmdSql = New OdbcCommand(Sql, DBdata)
            Else
                CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' A Nothing language or company is sent as an empty string.
            CmdSql.Parameters.AddWithValue("LINGUA", If(Lingua, ""))
            If UsaDittaNuovo Then
                CmdSql.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            DRDbReader = CmdSql.ExecuteScalar
            ' ExecuteScalar gives Nothing when no row matches and DBNull when VALORE is NULL; both
            ' cases leave the empty string in place.
            If DRDbReader IsNot Nothing AndAlso DRDbReader IsNot System.DBNull.Value Then
                Valore = DRDbReader
            End If
            Return Valore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection for a single-language lookup and closes it whether or not the lookup
    ''' succeeds.
    ''' </summary>
    Public Function RecuperaDescrizioneLinguaDettaglio(ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As DescrizioneDettaglio
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim Data As DescrizioneDettaglio
        Try
            DBdata.Open()
            Data = RecuperaDescrizioneLinguaDettaglio(DBdata, Nothing, TabellaDettagli, ChiaveDettaglio, Lingua)
            DBdata.Close()
            Return Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaDescrizioneLinguaDettaglio(ByRef DBdata As OdbcConnection, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As DescrizioneDettaglio
        Try
            Return RecuperaDescrizioneLinguaDettaglio(DBdata, Nothing, TabellaDettagli, ChiaveDettaglio, Lingua)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the whole description row for one detail key and language. If no row matches, the
    ''' empty DescrizioneDettaglio created at declaration is returned, not Nothing; Nothing comes
    ''' back only on error.
    ''' </summary>
    Public Function RecuperaDescrizioneLinguaDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As DescrizioneDettaglio
        Dim Data As New DescrizioneDettaglio
        Dim RigheDati As IEnumerator
        Dim Sql As String
        Try

            ' Unlike RecuperaSingoloValoreDescrizioneDettaglio, this method writes the values into
            ' the SQL text. Single quotes in Lingua are doubled, so d'x becomes 'd''x'.
            Sql = "SELECT * FROM " & TabellaDettagli & "_desc  WHERE CHIAVEDETTAGLIO =" & ChiaveDettaglio & " AND LINGUA='" & Replace(Lingua, "'", "''") & "'"
            If UsaDittaNuovo Then
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)

            ' Every matching row is read, and each one overwrites Data. When several rows match
            ' (for example one with an empty DITTA and one with the current company), the last row
            ' returned by the query wins.
            While RigheDati.MoveNext
                Data = RiempiStrutturaDescrizioneDettaglio(RigheDati)
            End While

            Return Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that opens and closes its own connection around the list read.
    ''' </summary>
    Public Function RecuperaListaDescrizioneLingueDettaglio(ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim ArrayDettagli As ArrayList
        Try
            DBdata.Open()
            ArrayDettagli = RecuperaListaDescrizioneLingueDettaglio(DBdata, Nothing, TabellaDettagli, ChiaveDettaglio)
            DBdata.Close()
            Return ArrayDettagli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaDescrizioneLingueDettaglio(ByRef DBdata As OdbcConnection, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer) As ArrayList
        Try
            Return RecuperaListaDescrizioneLingueDettaglio(DBdata, Nothing, TabellaDettagli, ChiaveDettaglio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every description row of a detail key across all languages, in query order. An empty
    ''' list means no rows, and Nothing means the query failed. A single entry can be Nothing when
    ''' RiempiStrutturaDescrizioneDettaglio fails for that row.
    ''' </summary>
    Public Function RecuperaListaDescrizioneLingueDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer) As ArrayList
        Dim ArrayDettagli As ArrayList
        Dim RigheDati As IEnumerator
        Dim Sql As String
        Try
            ArrayDettagli = New ArrayList

            Sql = "SELECT * FROM " & TabellaDettagli & "_desc WHERE CHIAVEDETTAGLIO =" & ChiaveDettaglio
            If UsaDittaNuovo Then
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)

            While RigheDati.MoveNext
                ArrayDettagli.Add(RiempiStrutturaDescrizioneDettaglio(RigheDati))
            End While

            Return ArrayDettagli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' InserisciDescrizioneDettaglio()
    ''' Aggiunge una descrizione multilingua nel dettaglio 
    ''' </summary>
    ''' <param name="TabellaDettagli">Deve essere la tabella del dettaglio es: ticket_rows</param>
    ''' <param name="ArrayValori">Passare un arraylist di strutture DescrizioneDettaglio per aggiungere in cascata le lingue al dettaglio precedentemente inserito</param>
    ''' <returns>
    ''' n =chiave restituita dall'ultimo inserimento
    ''' -1 =errore
    ''' </returns>
    ''' <remarks></remarks>
    Public Function InserisciDescrizioneDettaglio(ByVal TabellaDettagli As String, ByVal ArrayValori As ArrayList) As Integer
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim Chiave As Integer
        Try

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Chiave = InserisciDescrizioneDettaglio(DBdata, DBdataTran, TabellaDettagli, ArrayValori)
            ' Zero counts as failure here. When no element has a title the inner overload returns
            ' 0, so this wrapper rolls back and returns -1 even though nothing was written.
            If Chiave <= 0 Then
                Throw New Exception("er_inserisciDescrizioneDettaglio")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' InserisciDescrizioneDettaglio()
    ''' Aggiunge una descrizione multilingua nel dettaglio gestendo transazioni, connessioni da fuori
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="TabellaDettagli"></param>
    ''' <param name="ArrayValori"></param>
    ''' <returns>
    ''' n =chiave restituita dall'ultimo inserimento (0 se nessun titolo valorizzato)
    ''' -1 =errore
    ''' </returns>
    ''' <remarks></remarks>
    Public Function InserisciDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ArrayValori As ArrayList) As Integer
        Dim RetValue As Integer
        Try
            RetValue = 0

            ' Each element must be a DescrizioneDettaglio, or the cast fails and -1 is returned.
            ' Elements with a Nothing or blank Titolo are skipped: in a list of three where only
            ' the second has a title, one row is inserted and its key is returned.
            For Each ElDescrizione As DescrizioneDettaglio In ArrayValori
                If (ElDescrizione.Titolo Is Nothing OrElse ElDescrizione.Titolo.Trim = "") Then
                    'no record utili
                Else
                    RetValue = InserisciDescrizioneDettaglio(DBdata, DBdataTran, TabellaDettagli, ElDescrizione.ChiaveDettaglio, ElDescrizione.Lingua, ElDescrizione.Titolo, ElDescrizione.Descrizione)
                    ' The first failed insert stops the loop. Rows already inserted stay in the
                    ' caller's transaction, so the caller must roll back when it gets -1.
                    If RetValue <= 0 Then
                        Throw New Exception("er_InserisciDescrizioneDettaglio_" & ElDescrizione.ChiaveDettaglio)
                    End If
                End If
            Next
            ' RetValue holds the key from the last insert, or 0 if every element was skipped.
            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Inserts one description row and returns its key, or -1 on error.
    ''' </summary>
    Private Function InserisciDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String, ByVal Titolo As String, ByVal Descrizione As String) As Integer
        Dim StringaSQL As String
        Dim Chiave As Integer
        Dim CmdSql As OdbcCommand
        Dim RetValue As Integer
        Try


            ' INUSE, USERINUSE, PRGINUSE and STATO get fixed values (0 and empty strings), PWDATA
            ' takes the database's CURRENT_TIMESTAMP, and CHIAVEDETTAGLIO is written in as an
            ' integer. The six ? placeholders are filled by position: PWUTENTE, PWPROGRAMMA,
            ' DITTA, LINGUA, TITOLO, DESCRIZIONE.
            StringaSQL = " INSERT INTO " & TabellaDettagli & "_desc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEDETTAGLIO,LINGUA,TITOLO,DESCRIZIONE) VALUES "
            StringaSQL &= " (0,'','',"
            StringaSQL &= "CURRENT_TIMESTAMP,?,?,"
            StringaSQL &= "?,"
            StringaSQL &= "'',"
            StringaSQL &= ChiaveDettaglio & ","
            StringaSQL &= "?,"
            StringaSQL &= "?,"
            StringaSQL &= "?)"

            CmdSql = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            CmdSql.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            ' DITTA is written as Login.Azienda only when UsaDittaNuovo is set; otherwise it is an
            ' empty string, which the read filters also accept.
            If UsaDittaNuovo Then
                CmdSql.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Else
                CmdSql.Parameters.AddWithValue("DITTA", "")
            End If
            CmdSql.Parameters.AddWithValue("LINGUA", If(Lingua, ""))
            CmdSql.Parameters.AddWithValue("TITOLO", If(Titolo, ""))
            ' Descrizione is percent-decoded before storage, e.g. "a%20b" is stored as "a b". A
            ' Nothing Descrizione is stored as an empty string.
            CmdSql.Parameters.AddWithValue("DESCRIZIONE", UnescapeDataString(If(Descrizione, "")))
            RetValue = CmdSql.ExecuteNonQuery
            ' Exactly one affected row is required; any other count is raised as an error and
            ' gives -1.
            If RetValue <> 1 Then
                Throw New Exception("er_insert_" & TabellaDettagli & "_desc")
            End If
            ' The new key is taken as the largest CHIAVE in the whole _desc table, read inside the
            ' same transaction right after the insert.
            CmdSql = New OdbcCommand("SELECT MAX(CHIAVE) FROM " & TabellaDettagli & "_desc", DBdata, DBdataTran)
            Chiave = CmdSql.ExecuteScalar
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper for updating the descriptions of one detail, identified by its key; it
    ''' commits only when the inner overload returns True.
    ''' </summary>
    Public Function ModificaDescrizioneDettaglio(ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal ArrayValori As ArrayList) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaDescrizioneDettaglio(DBdata, DBdataTran, TabellaDettagli, ChiaveDettaglio, ArrayValori) Then
                Throw New Exception("er_ModificaDescrizioneDettaglio")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Loads the detail row by key through RecuperaDettaglio and hands it to the overload that
    ''' takes a Dettaglio. A key of zero or less on the loaded row is treated as not found, and the
    ''' method returns False.
    ''' </summary>
    Public Function ModificaDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal ArrayValori As ArrayList) As Boolean
        Dim DettaglioTesta As Dettaglio
        Try
            DettaglioTesta = RecuperaDettaglio(DBdata, DBdataTran, TabellaDettagli, ChiaveDettaglio)
            If DettaglioTesta.Chiave <= 0 Then
                Throw New Exception("PrelevaDettaglio" & ChiaveDettaglio)
            End If

            If Not ModificaDescrizioneDettaglio(DBdata, DBdataTran, TabellaDettagli, DettaglioTesta, ArrayValori) Then
                Throw New Exception("er_ModificaDescrizioneDettaglio_" & DettaglioTesta.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
