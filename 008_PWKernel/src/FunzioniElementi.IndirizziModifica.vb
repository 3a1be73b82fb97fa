' Reads, inserts, updates, marks as default, cancels and restores rows of the an_enti_indi address
' table. Each write has a standalone overload and a transactional overload. The standalone one
' opens a connection from Login.DBAziendaString, begins a transaction and calls the overload that
' takes a connection and transaction, then commits or rolls back. The transactional one works on
' the caller's connection and leaves commit or rollback to the caller. Every method catches its
' own exceptions, logs them through Utility.LogRecord and signals failure through its return value
' (Nothing, -1 or False) instead of rethrowing. Queries are scoped by Login.Azienda, and the
' writes stamp audit columns from Login.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan

Partial Public Class FunzioniElementi

#Region "INDIRIZZI"

#Region "ELEMENTI STANDARD"

#Region "RECUPERA"

    ''' <summary>
    ''' Recupera i dati di un indirizzo appartenente ad un cliente partendo dal suo codice AS400
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione eventuale</param>
    ''' <param name="Elemento">CF : cliente fatturazione - CS : cliente spedizione - AG : agente </param>
    ''' <param name="CodAs400">codice as400 da ricercare</param>
    ''' <param name="CheckStato">Se true scarta gli indirizzi non utilizzabili</param>
    ''' <returns>Struttura AnagraficaIndirizzo</returns>
    ''' <remarks>Utilizzare solo per gli indirizzi del cliente (End user)</remarks>
    Public Function RecuperaIndirizzoClienteInCodAS400(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Elemento As String, ByVal CodAs400 As String, ByVal CheckStato As Boolean) As AnagraficaIndirizzo
        Try

            Dim cmdText As String

            cmdText = "SELECT * FROM an_enti_indi "
            ' Rows whose DITTA is blank or null are shared, so they match alongside the current
            ' company's rows.
            cmdText &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"

            ' When CheckStato is True, any row with a non-blank STATO is dropped, including rows
            ' set to 'A' by AnnullaIndirizzo.
            If CheckStato Then
                cmdText &= " AND (STATO IS NULL OR STATO = '')"
            End If

            ' ELEMENTO and CODAS400 go in as literals after Utility.ValidateString. The company is
            ' the only bound value, and ODBC binds '?' by position, so it must remain the first
            ' and only placeholder.
            cmdText &= " AND ELEMENTO = '" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Stretta) & "'"
            cmdText &= " AND CODAS400 = '" & Utility.ValidateString(CodAs400, TelnoVan.TelnoVan.MatchType.Stretta) & "'"

            Dim cmd As OdbcCommand

            ' With no transaction the command runs on the caller's connection alone. Otherwise it
            ' is enlisted in the caller's transaction, so it sees that transaction's uncommitted
            ' writes.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(cmdText, DBData)
            Else
                cmd = New OdbcCommand(cmdText, DBData, DBDataTran)
            End If
            ' Appending "" turns a Nothing company into an empty string, so the bound value is
            ' never null.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim adp As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            adp.Fill(dt)

            Dim ilen As IEnumerator
            ilen = dt.Rows.GetEnumerator()

            ' Each matching row overwrites ris in turn, so when several rows share the code the
            ' last row returned wins. With no rows the result stays Nothing, which is
            ' indistinguishable from the error return.
            Dim ris As AnagraficaIndirizzo = Nothing
            While ilen.MoveNext()
                ' RiempiStrutturaAnagraficaIndirizzo receives the enumerator itself and reads the
                ' row it is currently positioned on.
                ris = RiempiStrutturaAnagraficaIndirizzo(ilen)
            End While

            Return ris

        Catch ex As Exception
            ' Any failure, from the connection or the SQL, is logged and reported as Nothing
            ' rather than rethrown.
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera gli indirizzi partendo dal suo codice Magento
    ''' </summary>
    ''' <param name="CodiceClienteMagento">Codice magento ricercando</param>
    ''' <remarks>Utilizzare solo per gli indirizzi del cliente (End user)</remarks>
    Public Function RecuperaIndirizziDaCodiceMagento(ByVal CodiceClienteMagento As Integer) As ArrayList

        ' Standalone read: it opens a connection without a transaction and delegates to the
        ' overload that takes only the connection.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ris As ArrayList

            ris = RecuperaIndirizziDaCodiceMagento(DBData, CodiceClienteMagento)

            DBData.Close()

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            ' The Close in the Try body is skipped when an exception occurs, so the connection is
            ' closed here if it is still open.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Recupera gli indirizzi partendo dal suo codice Magento
    ''' </summary>
    ''' <param name="CodiceClienteMagento">Codice magento ricercando</param>
    ''' <remarks>Utilizzare solo per gli indirizzi del cliente (End user)</remarks>
    Public Function RecuperaIndirizziDaCodiceMagento(ByRef DBData As OdbcConnection, ByVal CodiceClienteMagento As Integer)

        Try

            ' Nothing is passed as the transaction, so the three-argument overload builds its
            ' command outside any transaction.
            Return RecuperaIndirizziDaCodiceMagento(DBData, Nothing, CodiceClienteMagento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera gli indirizzi partendo dal suo codice Magento
    ''' </summary>
    ''' <param name="CodiceClienteMagento">Codice magento ricercando</param>
    ''' <remarks>Utilizzare solo per gli indirizzi del cliente (End user)</remarks>
    Public Function RecuperaIndirizziDaCodiceMagento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceClienteMagento As Integer) As ArrayList

        Try

            Dim cmdText As String

            cmdText = "SELECT * FROM an_enti_indi"
            cmdText &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Cancelled rows (non-blank STATO) are always excluded here. The LIKE prefix match is
            ' coarse: for customer 12 it also returns 123 and 1234, which the loop below discards.
            ' The Integer is concatenated directly, so the pattern contains only digits.
            cmdText &= " AND CODAS400 LIKE '" & CodiceClienteMagento & "%'"

            Dim cmd As OdbcCommand

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(cmdText, DBData)
            Else
                cmd = New OdbcCommand(cmdText, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim adp As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            adp.Fill(dt)

            Dim ilen As IEnumerator
            ilen = dt.Rows.GetEnumerator()

            Dim ris As New ArrayList
            ' The prefix is the decimal text of the customer number, the same text the LIKE used;
            ' for example 12 gives "12".
            Dim prefisso As String = "" & CodiceClienteMagento

            While ilen.MoveNext()

                'scarta i codici che proseguono con altre cifre (appartengono ad un altro cliente)
                Dim codRiga As String = (CType(ilen.Current, DataRow)("CODAS400") & "").TrimEnd()
                ' Worked cases for prefix "12": "12" is kept because there is no further
                ' character, and "12/B" is kept because the next character is '/'. "123" is
                ' skipped because the character at index 2 is '3'. The value is trimmed first, so
                ' a padded "12   " counts as exactly "12".
                If codRiga.Length > prefisso.Length AndAlso Char.IsDigit(codRiga(prefisso.Length)) Then Continue While

                ' Accepted rows keep the order in which the database returned them. An empty list
                ' means no match, while Nothing means an error.
                ris.Add(RiempiStrutturaAnagraficaIndirizzo(ilen))

            End While

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function

#End Region

#Region "INSERISCI"

    ''' <summary>
    ''' Standalone insert: the whole insert runs in its own transaction. It returns the new CODICE,
    ''' or -1 after rolling back on any failure.
    ''' </summary>
    Public Function InserisciIndirizzo(
                                ByVal Elemento As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Localita As String, ByVal Provincia As String,
                                ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String,
                                ByVal Predefinito As String, ByVal Email As String, ByVal Nota As String, ByVal CodAS400 As String, ByVal CodiceNegozio As String, ByVal CodiceGLN As String, ByVal PersonaRif As String,
                                ByVal PrenotazSpedizione As PrenotazioneSpedizione, ByVal DettagliRitiro As String
    ) As Integer

        Dim DbData As New OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DbTrans = DbData.BeginTransaction()

            Dim ris As Integer = InserisciIndirizzo(DbData, DbTrans, Elemento, Descrizione, Indirizzo, Civico, Localita, Provincia, Cap, Nazione, Telefono, Fax, Cellulare, Web, Predefinito, Email, Nota, CodAS400, CodiceNegozio, CodiceGLN, PersonaRif, PrenotazSpedizione, DettagliRitiro)

            ' A non-positive code is turned into an exception, so the catch rolls back instead of
            ' committing.
            If ris <= 0 Then Throw New Exception("er_InserisciIndirizzo")

            DbTrans.Commit()
            DbData.Close()

            Return ris

        Catch ex As Exception
            ' DbTrans is still Nothing if Open or BeginTransaction failed, so rollback is only
            ' attempted once a transaction exists.
            If DbTrans IsNot Nothing Then DbTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not DbData.State = ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Transactional insert for callers that already hold a connection and transaction. It never
    ''' commits and returns -1 on failure, so the caller decides on rollback.
    ''' </summary>
    Public Function InserisciIndirizzo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                ByVal Elemento As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Localita As String, ByVal Provincia As String,
                                ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String, ByVal Predefinito As String, ByVal Email As String, ByVal Nota As String,
                                ByVal CodAS400 As String, ByVal CodiceNegozio As String, ByVal CodiceGLN As String, ByVal PersonaRif As String,
                                ByVal PrenotazSpedizione As PrenotazioneSpedizione, ByVal DettagliRitiro As String) As Integer
        Try

            Dim ris As Integer = InserisciIndirizzo_Dati(DBdata, DBdataTran, Elemento, Descrizione, Indirizzo, Civico, Localita, Provincia, Cap, Nazione, Telefono, Fax, Cellulare, Web, Predefinito, Email, Nota, CodAS400, CodiceNegozio, CodiceGLN, PersonaRif, PrenotazSpedizione, DettagliRitiro)

            ' Any non-positive result from the data layer is normalised to -1 through the catch.
            If ris <= 0 Then Throw New Exception("er_InserisciIndirizzo")

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Performs the INSERT and then reads back the generated key. The new row's USERINUSE is tagged
    ''' with the session id, which is how the key is found again afterwards.
    ''' </summary>
    Private Function InserisciIndirizzo_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                ByVal Elemento As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Localita As String, ByVal Provincia As String,
                                ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String, ByVal Predefinito As String, ByVal Email As String, ByVal Nota As String,
                                ByVal CodAS400 As String, ByVal CodiceNegozio As String, ByVal CodiceGLN As String, ByVal PersonaRif As String,
                                ByVal PrenotazSpedizione As PrenotazioneSpedizione, ByVal DettagliRitiro As String) As Integer
        Try

            ' The license is checked before any SQL, so an unlicensed session writes nothing.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim cmdText As String
            Dim cmd As OdbcCommand

            cmdText = "INSERT INTO an_enti_indi (INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,CODICE,ELEMENTO,DESCRIZIONE,INDIRIZZO,CIVICO,LOCALITA,PROVINCIA,CAP,NAZIONE,TELEFONO,FAX,CELLULARE,WEB,PREDEFINITO,EMAIL,NOTA,CODAS400,CODICENEGOZIO,CODICEGLN,PERSONARIF,PRENOTAZIONESPEDIZIONE,DETTAGLIRITIRO,PWINDATE,PWINUSER)"
            ' INUSE starts at 0 and PRGINUSE blank. USERINUSE is the first '?' and receives
            ' Login.SessionID.
            cmdText &= " VALUES(0,'',?,"
            cmdText &= "'" & Utility.ValidateString(Login.Utente & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "CURRENT_TIMESTAMP,"
            cmdText &= "'" & Utility.ValidateString(Login.ApplicazioneDelTab & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            ' The company is written as a literal and STATO as '', so the new row counts as active
            ' for the retrievals that filter on blank STATO.
            cmdText &= "'" + Utility.ValidateString(Login.Azienda & "", TelnoVan.TelnoVan.MatchType.Stretta) + "','',"
            ' The database computes CODICE as one more than the highest CODICE in the whole table,
            ' across every company, or 1 when the table is empty. For example, with codes up to 41
            ' present the new row gets 42.
            cmdText &= "(SELECT COALESCE(MAX(CODICE)+1,1) FROM an_enti_indi AS NEWK),"
            cmdText &= "'" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Indirizzo, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Civico, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Localita, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Provincia, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Cap, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Nazione, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Telefono, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Fax, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Cellulare, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Web, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Predefinito, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Email, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.VicinoA) & "',"
            cmdText &= "'" & Utility.ValidateString(CodAS400, TelnoVan.TelnoVan.MatchType.VicinoA) & "',"
            cmdText &= "'" & Utility.ValidateString(CodiceNegozio, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(CodiceGLN, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= "'" & Utility.ValidateString(PersonaRif, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            ' The enum is concatenated without quotes, so its numeric value is stored in
            ' PRENOTAZIONESPEDIZIONE.
            cmdText &= "" & PrenotazSpedizione & ","
            cmdText &= "'" & Utility.ValidateString(DettagliRitiro, TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            ' The second '?' is PWINUSER. PWINDATE and PWDATA both take the database's current
            ' timestamp.
            cmdText &= "CURRENT_TIMESTAMP,?"
            cmdText &= ")"

            cmd = New OdbcCommand(cmdText, DBdata, DBdataTran)
            ' Parameters bind by position, not by their @ names, so USERINUSE must be added before
            ' PWINUSER to match the order of the '?' markers.
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PWINUSER", Login.Utente & "")
            Dim Result As Integer
            Result = cmd.ExecuteNonQuery
            If Result <= 0 Then Throw New Exception("er_InserisciIndirizzo_Dati")

            ' This default is used when the read-back returns no value.
            Dim CodiceIndirizzo As Integer = 1

            ' The new key is recovered as the highest CODICE tagged with this session's id. The
            ' query runs in the same transaction, so it sees the row just inserted.
            cmdText = "SELECT MAX(CODICE) FROM an_enti_indi WHERE USERINUSE = ?"
            cmd = New OdbcCommand(cmdText, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim ris As String
            ' Appending "" turns a DBNull or Nothing scalar into "", so the default of 1 is kept
            ' instead of a parse error.
            ris = cmd.ExecuteScalar & ""
            If ris <> "" Then CodiceIndirizzo = Integer.Parse(ris)

            Return CodiceIndirizzo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "MODIFICA"

    ''' <summary>
    ''' Standalone update: it wraps the transactional ModificaIndirizzo in its own transaction and
    ''' throws on False so the catch rolls back. The message carries the address code for the log.
    ''' </summary>
    Public Function ModificaIndirizzo(ByVal Codice As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Localita As String, ByVal Provincia As String,
                                ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String, ByVal Email As String, ByVal Note As String,
                                ByVal CodAS400 As String, ByVal CodiceNegozio As String, ByVal CodiceGLN As String, ByVal PersonaRif As String,
                                ByVal PrenotazSpedizione As PrenotazioneSpedizione, ByVal DettagliRitiro As String, Optional ByVal Tabella As String = "an_enti_indi", Optional ByVal WhereCondictions As StringCollection = Nothing, Optional Stato As String = Nothing, Optional Predefinito As String = Nothing) As Boolean

        Dim DbData As New OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DbTrans = DbData.BeginTransaction()

            If Not ModificaIndirizzo(DbData, DbTrans, Codice, Descrizione, Indirizzo, Civico, Localita, Provincia, Cap, Nazione, Telefono, Fax, Cellulare, Web, Email, Note, CodAS400, CodiceNegozio, CodiceGLN, PersonaRif, PrenotazSpedizione, DettagliRitiro, Tabella, WhereCondictions, Stato, Predefinito) Then Throw New Exception("er_ModificaIndirizzi_" & Codice)

            DbTrans.Commit()
            DbData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbTrans IsNot Nothing Then
                DbTrans.Rollback()
            End If

            Return False
        Finally
            If Not DbData.State = ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the editable columns of one address, identified by CODICE within the current
    ''' company. Tabella lets the same update run on another table with these columns, and
    ''' WhereCondictions adds further predicates. Stato and Predefinito are written only when not
    ''' Nothing, so Nothing leaves them unchanged while "" clears them.
    ''' </summary>
    Public Function ModificaIndirizzo(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Localita As String, ByVal Provincia As String,
                                ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String, ByVal Email As String, ByVal Note As String,
                                ByVal CodAS400 As String, ByVal CodiceNegozio As String, ByVal CodiceGLN As String, ByVal PersonaRif As String,
                                ByVal PrenotazSpedizione As PrenotazioneSpedizione, ByVal DettagliRitiro As String, Optional ByVal Tabella As String = "an_enti_indi", Optional ByVal WhereCondictions As StringCollection = Nothing, Optional Stato As String = Nothing, Optional Predefinito As String = Nothing) As Boolean

        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim cmdText As String

            ' The table name is concatenated as given, so it must name a table with the same
            ' columns as an_enti_indi.
            cmdText = "UPDATE " & Tabella
            cmdText &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " PWDATA=CURRENT_TIMESTAMP,"
            ' PWPROGRAMMA is the first '?'. The other two placeholders are CODICE and DITTA in the
            ' WHERE clause.
            cmdText &= " PWPROGRAMMA=?,"
            cmdText &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " INDIRIZZO='" & Utility.ValidateString(Indirizzo & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " CIVICO='" & Utility.ValidateString(Civico & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " LOCALITA='" & Utility.ValidateString(Localita & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " PROVINCIA='" & Utility.ValidateString(Provincia & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " CAP='" & Utility.ValidateString(Cap & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " NAZIONE='" & Utility.ValidateString(Nazione & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " TELEFONO='" & Utility.ValidateString(Telefono & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " FAX='" & Utility.ValidateString(Fax & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " CELLULARE='" & Utility.ValidateString(Cellulare & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " EMAIL='" & Utility.ValidateString(Email & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " WEB='" & Utility.ValidateString(Web & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " NOTA='" & Utility.ValidateString(Note & "", TelnoVan.TelnoVan.MatchType.VicinoA) & "',"
            cmdText &= " CODAS400='" & Utility.ValidateString(CodAS400 & "", TelnoVan.TelnoVan.MatchType.VicinoA) & "',"
            cmdText &= " CODICENEGOZIO='" & Utility.ValidateString(CodiceNegozio & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " CODICEGLN='" & Utility.ValidateString(CodiceGLN & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " PERSONARIF='" & Utility.ValidateString(PersonaRif & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            cmdText &= " PRENOTAZIONESPEDIZIONE=" & PrenotazSpedizione & ","
            cmdText &= " DETTAGLIRITIRO='" & Utility.ValidateString(DettagliRitiro & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            If Stato IsNot Nothing Then cmdText &= " STATO='" & Utility.ValidateString(Stato & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            If Predefinito IsNot Nothing Then cmdText &= " PREDEFINITO='" & Utility.ValidateString(Predefinito & "", TelnoVan.TelnoVan.MatchType.Stretta) & "',"
            ' Removes the trailing comma left by whichever SET item came last, whether
            ' DETTAGLIRITIRO or an optional column. Trimming first keeps trailing spaces from
            ' hiding the comma.
            If cmdText.EndsWith(",") Then cmdText = (cmdText & "").Trim().Trim().TrimEnd(","c)
            ' Unlike the retrievals, this matches only rows whose DITTA equals the current
            ' company, so rows with a blank or null DITTA are not changed here.
            cmdText &= " WHERE CODICE=? AND DITTA=?"

            If WhereCondictions IsNot Nothing Then
                Dim iEnum As StringEnumerator = WhereCondictions.GetEnumerator
                Dim condiction As String
                While iEnum.MoveNext
                    condiction = iEnum.Current
                    ' Each extra condition is appended verbatim after AND. It must be a complete
                    ' predicate with no '?' markers, since only three parameters are bound.
                    cmdText &= " AND " & condiction
                End While
            End If
            Dim cmd As OdbcCommand

            Dim Result As Integer

            cmd = New OdbcCommand(cmdText, DBdata, DBTrann)
            ' Parameters are added in the order of the '?' markers: PWPROGRAMMA, then CODICE, then
            ' DITTA.
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@CODICE", Codice & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Result = cmd.ExecuteNonQuery
            ' Zero affected rows counts as failure: an unknown code, another company, or an extra
            ' condition that is not met.
            If Result <= 0 Then Throw New Exception("er_inserisciindirizzo")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone variant: both updates of the transactional overload run in one transaction, so a
    ''' failure in the second undoes the clearing done by the first.
    ''' </summary>
    Public Function SettaIndirizzoPredefinito(ByVal Codice As String, ByVal Elemento As String, Optional ByVal Tabella As String = "an_enti_indi", Optional ByVal NumeroProposta As Integer = 0) As Boolean

        Dim DbData As New OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DbTrans = DbData.BeginTransaction()

            If Not SettaIndirizzoPredefinito(DbData, DbTrans, Codice, Elemento, Tabella, NumeroProposta) Then Throw New Exception("er_SettaIndirizzoPredefinito_" & Codice)

            DbTrans.Commit()
            DbData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbTrans IsNot Nothing Then DbTrans.Rollback()

            Return False
        Finally
            If Not DbData.State = ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Makes address CODICE the only default (PREDEFINITO = 'S') among the addresses of Elemento in
    ''' the current company. It first clears PREDEFINITO on all of them and then sets it on the
    ''' chosen one. NumeroProposta 0 means no NUMEROPROPOSTA filter; any other value narrows both
    ''' updates to that proposal.
    ''' </summary>
    Public Function SettaIndirizzoPredefinito(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ByVal Codice As String, ByVal Elemento As String, Optional ByVal Tabella As String = "an_enti_indi", Optional ByVal NumeroProposta As Integer = 0) As Boolean
        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim cmdText As String

            cmdText = "UPDATE " & Tabella
            cmdText &= " SET PWUTENTE=?,"
            cmdText &= " PWDATA=CURRENT_TIMESTAMP,"
            cmdText &= " PWPROGRAMMA=?,"
            cmdText &= " PREDEFINITO=''"
            cmdText &= " WHERE DITTA=? AND ELEMENTO=?"
            If NumeroProposta <> 0 Then
                ' NumeroProposta is an Integer, so it is written as a quoted numeric literal.
                cmdText &= " AND NUMEROPROPOSTA='" & NumeroProposta & "'"
            End If

            Dim cmd As OdbcCommand

            Dim Result As Integer

            cmd = New OdbcCommand(cmdText, DBdata, DBTrann)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            ' The row count of the clearing step is ignored, so an element with no rows to clear
            ' is not an error.
            Result = cmd.ExecuteNonQuery


            cmdText = "UPDATE " & Tabella
            cmdText &= " SET PWUTENTE=?,"
            cmdText &= " PWDATA=CURRENT_TIMESTAMP,"
            cmdText &= " PWPROGRAMMA=?,"
            cmdText &= " PREDEFINITO='S'"
            cmdText &= " WHERE DITTA=? AND ELEMENTO=?"
            If NumeroProposta <> 0 Then
                cmdText &= " AND NUMEROPROPOSTA='" & NumeroProposta & "'"
            End If
            cmdText &= " AND CODICE=?"

            ' The same command object is reused. Its four existing parameters still match the
            ' first four '?' markers, and CODICE is appended last to match the final '?'. Adding
            ' it anywhere else would shift every binding.
            cmd.CommandText = cmdText
            cmd.Parameters.AddWithValue("@CODICE", Codice & "")

            Result = cmd.ExecuteNonQuery
            ' Exactly one row must be marked. Example: element C01 has addresses 3, 5 and 7, and
            ' Codice is 5. The first update touches three rows, the second touches one, and the
            ' method returns True. Codice 9 would touch none and fail, after the clearing has
            ' already run.
            If Result <> 1 Then Throw New Exception("er_settaindirizzopredefinito")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Annulla un indirizzo di un elemento (Cliente / Fornitore / Agente)
    ''' </summary>
    ''' <param name="CodiceIndirizzo">CODICE INDIRIZZO</param>
    ''' <param name="Elemento">ELEMENTO</param>
    Public Function AnnullaIndirizzo(ByVal CodiceIndirizzo As String, ByVal Elemento As String) As Boolean
        ' Standalone cancel: the time-slot cancellation and the STATO update done by the
        ' transactional overload commit together or roll back together.
        Dim DbData As New OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DbTrans = DbData.BeginTransaction()

            If Not AnnullaIndirizzo(DbData, DbTrans, CodiceIndirizzo, Elemento) Then Throw New Exception("er_AnnullaIndirizzo_" & CodiceIndirizzo)

            DbTrans.Commit()
            DbData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbTrans IsNot Nothing Then DbTrans.Rollback()

            Return False
        Finally
            If Not DbData.State = ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Soft-deletes an address by setting STATO to 'A' instead of removing the row. Any time slot
    ''' tied to the address is cancelled first.
    ''' </summary>
    Public Function AnnullaIndirizzo(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ByVal CodiceIndirizzo As String, ByVal Elemento As String) As Boolean

        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' Loads only the element's master record, with addresses not requested and the
            ' remaining flags False. Its billing client is needed as the key for the time-slot
            ' lookup.
            Dim aEle As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBTrann, Elemento, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            ' A blank Codice on the returned structure means the element was not found.
            If ((aEle.Codice & "").Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Elemento)

            Dim Fascia As FasciaOraria = PrelevaFasciaOraria(DBdata, DBTrann, aEle.ClienteFatturazione, Elemento, CodiceIndirizzo)

            ' A blank CodClieFatt means no time slot exists for this address, so nothing needs
            ' cancelling.
            If Not ((Fascia.CodClieFatt & "").Trim = "") Then
                'annullo la fascia oraria 
                If Not AnnullaFasciaOraria(DBdata, DBTrann, (Fascia.CodClieFatt & "").Trim, (Fascia.CodClieSped & "").Trim, Fascia.CodIndirizzo) Then Throw New Exception("er_AnnullaFasciaOraria_" & Fascia.CodClieFatt & "_" & Fascia.CodClieSped & "_" & Fascia.CodIndirizzo)

            End If

            Dim cmdText As String

            cmdText = "UPDATE an_enti_indi"
            cmdText &= " SET PWUTENTE=?,"
            cmdText &= " PWDATA=CURRENT_TIMESTAMP,"
            cmdText &= " PWPROGRAMMA=?,"
            ' A non-blank STATO hides the row from RecuperaIndirizziDaCodiceMagento, and from
            ' RecuperaIndirizzoClienteInCodAS400 when CheckStato is True.
            cmdText &= " STATO='A'"
            cmdText &= " WHERE DITTA=? AND ELEMENTO=?"
            cmdText &= " AND CODICE=?"


            Dim cmd As OdbcCommand

            Dim Result As Integer

            ' Parameters follow the order of the '?' markers: PWUTENTE, PWPROGRAMMA, DITTA,
            ' ELEMENTO, CODICE.
            cmd = New OdbcCommand(cmdText, DBdata, DBTrann)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            cmd.Parameters.AddWithValue("@CODICE", CodiceIndirizzo & "")
            Result = cmd.ExecuteNonQuery

            ' If no row matches, the method fails even though the time slot was already cancelled.
            ' The standalone overload then rolls both back.
            If Result <= 0 Then Throw New Exception("er_annullaindirizzo")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Ripristina un indirizzo annullato di un elemento (Cliente / Fornitore / Agente)
    ''' </summary>
    ''' <param name="CodiceIndirizzo">CODICE INDIRIZZO</param>
    ''' <param name="Elemento">ELEMENTO</param>
    Public Function RipristinaIndirizzo(ByVal CodiceIndirizzo As String, ByVal Elemento As String) As Boolean
        ' Standalone restore using the same wrapper pattern: its own connection and transaction,
        ' commit on success, and rollback with False on any failure.
        Dim DbData As New OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DbTrans = DbData.BeginTransaction()

            If Not RipristinaIndirizzo(DbData, DbTrans, CodiceIndirizzo, Elemento) Then Throw New Exception("er_RipristinaIndirizzo_" & CodiceIndirizzo)

            DbTrans.Commit()
            DbData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbTrans IsNot Nothing Then DbTrans.Rollback()

            Return False
        Finally
            If Not DbData.State = ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try

    End Function
#End Region

#End Region

#End Region

End Class
