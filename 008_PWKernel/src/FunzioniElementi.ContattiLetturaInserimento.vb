' Reads and changes an element's addresses (table an_enti_indi) and contacts (table an_enti_cont),
' keeping any time slot tied to an address in step with it. Most operations come in pairs. A
' public overload opens its own connection from Login.DBAziendaString, starts a transaction when
' it writes, and calls the overload that takes a connection and transaction. It commits only if
' that call succeeds, otherwise rolls back, and closes the connection in Finally. The inner
' overloads expect an open connection and never commit or roll back, so several of them can share
' one caller's transaction. No method lets an exception escape: each logs through
' Utility.LogRecord and returns False, 0 or Nothing.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Checks the license, then loads the element with no addresses only to learn that it exists
    ''' and which billing client it has. It restores a time slot found for that client, element and
    ''' address, then clears STATO on the address row. Works inside the caller's transaction; on
    ''' False the caller must roll back to undo a time slot that was already restored.
    ''' </summary>
    Public Function RipristinaIndirizzo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBTrann As System.Data.Odbc.OdbcTransaction, ByVal CodiceIndirizzo As String, ByVal Elemento As String) As Boolean
        Try
            ' The license check comes before any database access, so an invalid license returns
            ' False without touching the database.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim DatiElemento As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBTrann, Elemento, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A blank or missing Codice is read as "element not found"; the message carries the
            ' element code for the log.
            If (DatiElemento.Codice Is Nothing OrElse DatiElemento.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Elemento)
            Dim FasciaOraria As FasciaOraria = PrelevaFasciaOraria(DBdata, DBTrann, DatiElemento.ClienteFatturazione, Elemento, CodiceIndirizzo)
            ' A blank CodClieFatt means no time slot exists for this address, so restoring is
            ' skipped and is not an error.
            If (Not FasciaOraria.CodClieFatt Is Nothing AndAlso FasciaOraria.CodClieFatt.Trim <> "") Then
                ' The two client codes are trimmed before the call, while CodIndirizzo is passed
                ' as stored; the message joins all three for the log.
                If Not RipristinaFasciaOraria(DBdata, DBTrann, FasciaOraria.CodClieFatt.Trim, Trim(FasciaOraria.CodClieSped), FasciaOraria.CodIndirizzo) Then Throw New Exception("er_RipristinaFasciaOraria_" & FasciaOraria.CodClieFatt & "_" & FasciaOraria.CodClieSped & "_" & FasciaOraria.CodIndirizzo)
            End If
            Dim SQLString As String
            SQLString = "UPDATE an_enti_indi"
            SQLString &= " SET PWUTENTE=?,"
            SQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWPROGRAMMA=?,"
            ' Setting STATO to an empty string is the restore itself; PWDATA is stamped by the
            ' database clock rather than the client.
            SQLString &= " STATO=''"
            SQLString &= " WHERE DITTA=? AND ELEMENTO=?"
            SQLString &= " AND CODICE=?"
            ' OdbcCommand binds "?" placeholders by position, not by name, so the AddWithValue
            ' calls below must stay in the order PWUTENTE, PWPROGRAMMA, DITTA, ELEMENTO, CODICE.
            Dim Comando As New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBTrann)
            ' Appending "" turns a Nothing value into an empty string, so no parameter is ever
            ' bound as null.
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("ELEMENTO", Elemento & "")
            Comando.Parameters.AddWithValue("CODICE", CodiceIndirizzo & "")
            ' Zero updated rows means no address matched company, element and code; it counts as
            ' failure even though the time slot was already restored in the same transaction.
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_ripristinaindirizzo")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained delete: one transaction covers both the time slot and the address, so either
    ''' both go or neither does.
    ''' </summary>
    Public Function EliminaIndirizzo(ByVal CodiceIndirizzo As String, ByVal Elemento As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTrann As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrann = DBData.BeginTransaction

            ' The exception carries the address code so the log shows which delete failed; the
            ' Catch then rolls back.
            If Not EliminaIndirizzo(DBData, DBTrann, CodiceIndirizzo, Elemento) Then Throw New Exception("er_EliminaIndirizzo_" & CodiceIndirizzo)

            DBTrann.Commit()
            DBData.Close()
            Return True

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTrann is still Nothing if Open or BeginTransaction failed, and in that case no
            ' rollback is tried.
            If Not DBTrann Is Nothing Then DBTrann.Rollback()
            Return False
        Finally
            ' Runs on every path; after the explicit Close on success the state is already Closed,
            ' so the connection is not closed twice.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as RipristinaIndirizzo, but it deletes: first the time slot, if one exists, then
    ''' the address row matched on company, code and element. It runs in the caller's transaction
    ''' and leaves commit or rollback to the caller.
    ''' </summary>
    Public Function EliminaIndirizzo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBTrann As System.Data.Odbc.OdbcTransaction, ByVal CodiceIndirizzo As String, ByVal Elemento As String) As Boolean
        Try
            Dim DatiElemento As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBTrann, Elemento, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (DatiElemento.Codice Is Nothing OrElse DatiElemento.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Elemento)

            Dim FasciaOraria As FasciaOraria = PrelevaFasciaOraria(DBdata, DBTrann, DatiElemento.ClienteFatturazione, Elemento, CodiceIndirizzo)
            If (Not FasciaOraria.CodClieFatt Is Nothing AndAlso FasciaOraria.CodClieFatt.Trim <> "") Then
                If Not EliminaFasciaOraria(DBdata, DBTrann, FasciaOraria.CodClieFatt.Trim, Trim(FasciaOraria.CodClieSped), FasciaOraria.CodIndirizzo) Then Throw New Exception("er_EliminaFascia_" & FasciaOraria.CodClieFatt & "_" & FasciaOraria.CodClieSped & "_" & FasciaOraria.CodIndirizzo)
            End If

            ' Each entry is a complete column='value' condition. Values go through
            ' Utility.ValidateString with ForInsert and into quotes, because this path uses
            ' literal text rather than parameters.
            Dim DatiCollection As New System.Collections.Specialized.StringCollection
            DatiCollection.Add("DITTA='" & Utility.ValidateString(Login.Azienda & "", MatchType.ForInsert) & "'")
            DatiCollection.Add("CODICE='" & Utility.ValidateString(CodiceIndirizzo & "", MatchType.ForInsert) & "'")
            DatiCollection.Add("ELEMENTO='" & Utility.ValidateString(Elemento & "", MatchType.ForInsert) & "'")

            ' A result of zero or less is treated as "nothing deleted" and fails the whole
            ' operation.
            If (Utility.DeleteRecord(DBdata, DBTrann, "an_enti_indi", DatiCollection, True)) <= 0 Then Throw New Exception("er_eliminaindirizzo")

            Return True

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points to into an AnagraficaContatti; the caller
    ''' must already have called MoveNext. Current is late-bound and indexed by column name, so each
    ''' column listed must exist in the result set. Any failure is logged and gives Nothing, which
    ''' the list reader adds like any other entry.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaContatti(ByVal RigheDati As System.Collections.IEnumerator) As AnagraficaContatti
        Try
            Dim Descrittore As New AnagraficaContatti
            Descrittore.Inuse = RigheDati.Current("INUSE")
            Descrittore.UserInuse = RigheDati.Current("USERINUSE")
            Descrittore.PrgInuse = RigheDati.Current("PRGINUSE")
            Descrittore.PWData = RigheDati.Current("PWDATA")
            Descrittore.PWUtente = RigheDati.Current("PWUTENTE")
            Descrittore.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            Descrittore.Stato = RigheDati.Current("STATO")
            Descrittore.Codice = RigheDati.Current("CODICE")
            Descrittore.Elemento = RigheDati.Current("ELEMENTO")
            Descrittore.TipoElemento = RigheDati.Current("TIPOELEMENTO")
            Descrittore.Descrizione = RigheDati.Current("DESCRIZIONE")
            Descrittore.Sesso = RigheDati.Current("SESSO")
            Descrittore.DataNascita = RigheDati.Current("DATANASCITA")
            Descrittore.LocNascita = RigheDati.Current("LOCNASCITA")
            Descrittore.ProvNascita = RigheDati.Current("PROVNASCITA")
            Descrittore.NazNascita = RigheDati.Current("NAZNASCITA")
            Descrittore.Telefono = RigheDati.Current("TELEFONO")
            Descrittore.Fax = RigheDati.Current("FAX")
            Descrittore.Cellulare = RigheDati.Current("CELLULARE")
            Descrittore.Email = RigheDati.Current("EMAIL")
            Descrittore.Ruolo = RigheDati.Current("RUOLO")
            Descrittore.Ufficio = RigheDati.Current("UFFICIO")
            Descrittore.Immagine = RigheDati.Current("IMMAGINE")
            Descrittore.Predefinito = RigheDati.Current("PREDEFINITO")
            Descrittore.DimensioniMassimeMail = RigheDati.Current("DIMENSIONIMASSIMEMAIL")
            Descrittore.DocumentiAssegnati = RigheDati.Current("DOCUMENTIASSEGNATI")
            ' Only PWINDATE is checked for DBNull; when it is null, PWInDate keeps the structure's
            ' default value.
            If RigheDati.Current("PWINDATE") IsNot DBNull.Value Then Descrittore.PWInDate = RigheDati.Current("PWINDATE")
            Descrittore.PWInUser = RigheDati.Current("PWINUSER")

            RiempiStrutturaAnagraficaContatti = Descrittore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaAnagraficaContatti = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection without a transaction, which reading does not need, and returns
    ''' Nothing on any error.
    ''' </summary>
    Public Function PrelevaAnagraficaContatti(ByVal Elemento As String) As ArrayList
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            ' Passing a Nothing transaction makes the inner overload build its command without
            ' one.
            PrelevaAnagraficaContatti = PrelevaAnagraficaContatti(DBdata, DBdataTran, Elemento)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaAnagraficaContatti = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaContatti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Elemento As String) As ArrayList
        Try
            PrelevaAnagraficaContatti = PrelevaAnagraficaContatti(DBdata, Nothing, Elemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaAnagraficaContatti = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists an element's contacts for the current company plus those whose DITTA is blank or null,
    ''' so contacts without a company show up under every company. Rows are sorted by PREDEFINITO
    ''' descending. No match gives an empty list, and an error gives Nothing.
    ''' </summary>
    Public Function PrelevaAnagraficaContatti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Elemento As String) As ArrayList
        Try
            Dim Contatti As New ArrayList
            Dim SQLString As String = "SELECT * FROM an_enti_cont WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND ELEMENTO=?  ORDER BY PREDEFINITO DESC"
            Dim SQLCommand As System.Data.Odbc.OdbcCommand = Nothing
            ' When a connection has a pending local transaction, ADO.NET requires each command on
            ' it to be enlisted, so the transaction is attached only when one is given.
            If DBdataTran Is Nothing Then
                SQLCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Parameters are positional: DITTA fills the third "?" of the company test and
            ' ELEMENTO the last one.
            SQLCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("ELEMENTO", Elemento & "")
            Dim RDOdataAdapter As New Odbc.OdbcDataAdapter(SQLCommand)
            Dim RDOTableData As New DataTable
            RDOdataAdapter.Fill(RDOTableData)
            ' The enumerator itself is passed to the filler, which reads Current from it after
            ' each MoveNext.
            Dim TmpRiga As System.Collections.IEnumerator = RDOTableData.Rows.GetEnumerator
            While TmpRiga.MoveNext
                Contatti.Add(RiempiStrutturaAnagraficaContatti(TmpRiga))
            End While

            PrelevaAnagraficaContatti = Contatti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaAnagraficaContatti = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Self-contained read of a single contact by code; it returns Nothing on connection or query
    ''' errors.
    ''' </summary>
    Public Function PrelevaContatto(ByVal CodiceContatto As String) As AnagraficaContatti
        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            PrelevaContatto = PrelevaContatto(DBData, DBDataTran, CodiceContatto)
            DBData.Close()
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaContatto = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function PrelevaContatto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodiceContatto As String) As AnagraficaContatti
        Try
            ' For callers with an open connection and no transaction.
            PrelevaContatto = PrelevaContatto(DBdata, Nothing, CodiceContatto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaContatto = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the list query, DITTA must equal the current company exactly, so contacts with a
    ''' blank company are not found by code. No matching row gives a new, empty AnagraficaContatti
    ''' rather than Nothing.
    ''' </summary>
    Public Function PrelevaContatto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceContatto As String) As AnagraficaContatti
        Try
            Dim Destinazione As New AnagraficaContatti
            Dim SQLString As String = "SELECT * FROM an_enti_cont WHERE  DITTA=?" & " AND CODICE=?"
            Dim SQLCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            SQLCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("CODICE", CodiceContatto & "")
            Dim RDOdataAdapter As New Odbc.OdbcDataAdapter(SQLCommand)
            Dim RDOTableData As New DataTable
            RDOdataAdapter.Fill(RDOTableData)
            Dim TmpRiga As System.Collections.IEnumerator = RDOTableData.Rows.GetEnumerator
            ' Each pass overwrites Destinazione, so if several rows match, the last one is
            ' returned.
            While TmpRiga.MoveNext
                Destinazione = RiempiStrutturaAnagraficaContatti(TmpRiga)
            End While

            PrelevaContatto = Destinazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaContatto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained insert: returns the new numeric contact code after commit, or 0 after
    ''' rollback on any failure.
    ''' </summary>
    Public Function InserisciContatto(ByVal CodiceElemento As String, ByVal Descrizione As String, ByVal Sesso As String, ByVal DataNascita As Integer, ByVal LocNascita As String, ProvNascita As String, NazNascita As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Email As String, ByVal Ruolo As String, ByVal Ufficio As String, ByVal Predefinito As String, ByVal Immagine As Integer, ByVal DimensioniMassimeMail As Integer, ByVal DocumentiAssegnati As String) As Integer
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTrann As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrann = DBData.BeginTransaction

            Dim Codice As Integer
            Codice = InserisciContatto(DBData, DBTrann, CodiceElemento, Descrizione, Sesso, DataNascita, LocNascita, ProvNascita, NazNascita, Telefono, Cellulare, Fax, Email, Ruolo, Ufficio, Predefinito, Immagine, DimensioniMassimeMail, DocumentiAssegnati)
            ' The inner overload reports failure as 0, so any value of zero or less triggers the
            ' rollback.
            If Codice <= 0 Then Throw New Exception("er_InserisciContatto")

            DBTrann.Commit()
            DBData.Close()
            Return Codice

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTrann Is Nothing Then DBTrann.Rollback()
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the element so that the stored ELEMENTO and TIPOELEMENTO come from its record
    ''' (Codice and Tipo) rather than from the caller. It returns the new code, or 0 when the
    ''' element is missing or the insert fails.
    ''' </summary>
    Public Function InserisciContatto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal Descrizione As String, ByVal Sesso As String, ByVal DataNascita As Integer, ByVal LocNascita As String, ProvNascita As String, NazNascita As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Email As String, ByVal Ruolo As String, ByVal Ufficio As String, ByVal Predefinito As String, ByVal Immagine As Integer, ByVal DimensioniMassimeMail As Integer, ByVal DocumentiAssegnati As String) As Integer
        Try
            Dim DatiElemento As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (DatiElemento.Codice Is Nothing OrElse DatiElemento.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi")

            Dim Codice As Integer = InserisciContatto_Dati(DBdata, DBdataTran, DatiElemento.Codice, DatiElemento.Tipo, Descrizione, Sesso, DataNascita, LocNascita, ProvNascita, NazNascita, Telefono, Cellulare, Fax, Email, Ruolo, Ufficio, Predefinito, Immagine, DimensioniMassimeMail, DocumentiAssegnati)
            If Codice <= 0 Then Throw New Exception("er_InserisciContatto_Dati")

            Return Codice
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Checks the license, takes the next code from the largest CODICE in the table, and inserts
    ''' one row built as literal SQL text. It returns the code as an integer, while the row stores
    ''' it as a 10-character zero-padded string.
    ''' </summary>
    Private Function InserisciContatto_Dati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Elemento As String,
                       ByVal TipoElemento As String, ByVal Descrizione As String, ByVal Sesso As String, ByVal DataNascita As Integer, ByVal LocNascita As String, ProvNascita As String,
                       NazNascita As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Email As String, ByVal Ruolo As String, ByVal Ufficio As String,
                       ByVal Predefinito As String, ByVal Immagine As Integer, ByVal DimensioniMassimeMail As Integer, ByVal DocumentiAssegnati As String) As Integer
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicence")

            Dim Codice As Integer = 1

            ' MAX runs over the whole table, not one company, so new codes are numbered across all
            ' companies.
            Dim SQLString As String = "SELECT MAX(CODICE) FROM an_enti_cont"
            Dim SQLCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)

            Dim Conta As String = SQLCommand.ExecuteScalar & ""
            ' When the query yields no value, Conta is empty and Codice stays 1. A maximum of
            ' "0000000041" parses to 41 and gives 42. A non-numeric maximum makes Integer.Parse
            ' throw, and the method returns 0.
            If Conta <> "" Then Codice = Integer.Parse(Conta) + 1

            SQLString = "INSERT INTO an_enti_cont (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,ELEMENTO,TIPOELEMENTO,DESCRIZIONE,SESSO,DATANASCITA,LOCNASCITA,PROVNASCITA,NAZNASCITA,TELEFONO,CELLULARE,FAX,EMAIL,RUOLO,UFFICIO,PREDEFINITO,IMMAGINE,DIMENSIONIMASSIMEMAIL,DOCUMENTIASSEGNATI,PWINDATE,PWINUSER) "
            ' The first three values start INUSE at 0 and PRGINUSE and USERINUSE empty; the column
            ' list and the values that follow must stay in the same order.
            SQLString &= "VALUES(0,'','',"
            SQLString &= "CURRENT_TIMESTAMP,"
            SQLString &= "'" & Utility.ValidateString(Login.Utente & "", MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Login.ApplicazioneDelTab & "", MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda & "", MatchType.ForInsert) & "',"
            ' STATO starts empty, the same value RipristinaIndirizzo writes to addresses.
            SQLString &= "'',"
            ' Codice 42 is stored as "0000000042". The fixed width makes text ordering of CODICE
            ' follow numeric order among codes written this way.
            SQLString &= "'" & Utility.ValidateString(Codice.ToString.PadLeft(10, "0"), MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Elemento, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(TipoElemento, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Descrizione, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Sesso, MatchType.ForInsert) & "',"
            ' DataNascita is an integer and goes in unquoted.
            SQLString &= DataNascita & ","
            SQLString &= "'" & Utility.ValidateString(LocNascita, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(ProvNascita, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(NazNascita, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Telefono, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Cellulare, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Fax, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Email, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Ruolo, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Ufficio, MatchType.ForInsert) & "',"
            SQLString &= "'" & Utility.ValidateString(Predefinito, MatchType.ForInsert) & "',"
            ' Immagine is an integer; its text form goes through ValidateString and in unquoted.
            SQLString &= Utility.ValidateString(Immagine, MatchType.ForInsert) & ","
            ' A zero or negative size is stored as 0, so the column never holds a negative value.
            If DimensioniMassimeMail > 0 Then
                SQLString &= DimensioniMassimeMail & ","
            Else
                SQLString &= "0,"
            End If
            SQLString &= "'" & Utility.ValidateString(DocumentiAssegnati & "", MatchType.ForInsert) & "',"
            ' PWINDATE and PWINUSER record when and by whom the row was created, next to PWDATA
            ' and PWUTENTE set above.
            SQLString &= "CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente & "", MatchType.ForInsert) & "'"
            SQLString &= ")"

            SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            If SQLCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_inseriscicontatto")

            ' The caller gets the unpadded integer; to find the row again, pad it to 10 digits.
            InserisciContatto_Dati = Codice
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciContatto_Dati = 0
        End Try
    End Function
    ''' <summary>
    ''' Self-contained update: it wraps the overload that takes a connection and transaction, and
    ''' commits only when that returns True. Codice is the contact code as text. Unlike
    ''' InserisciContatto, DocumentiAssegnati comes before DimensioniMassimeMail, and Predefinito
    ''' and Immagine are not taken.
    ''' </summary>
    Public Function ModificaContatto(ByVal Codice As String, ByVal Descrizione As String, ByVal Sesso As String, ByVal DataNascita As Integer, ByVal LocNascita As String, ProvNascita As String, NazNascita As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Email As String, ByVal Ruolo As String, ByVal Ufficio As String, ByVal DocumentiAssegnati As String, ByVal DimensioniMassimeMail As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTrann As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrann = DBData.BeginTransaction

            If Not ModificaContatto(DBData, DBTrann, Codice, Descrizione, Sesso, DataNascita, LocNascita, ProvNascita, NazNascita, Telefono, Cellulare, Fax, Email, Ruolo, Ufficio, DocumentiAssegnati, DimensioniMassimeMail) Then Throw New Exception("er_ModificaContatto_" & Codice)

            DBTrann.Commit()
            DBData.Close()
            Return True

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTrann Is Nothing Then DBTrann.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
