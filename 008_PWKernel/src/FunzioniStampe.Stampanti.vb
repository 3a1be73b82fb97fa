' Builds the tagged parameter string used to print vector labels, deletes print-archive records,
' and reads, inserts, updates, deletes and checks rows of the printer table. Most operations come
' in layers. An outer overload opens its own ODBC connection from the session's company connection
' string and, for writes, begins a transaction, then calls an overload that takes the open
' connection and sometimes the transaction. Inner layers log errors and return False or Nothing
' instead of throwing; the outer layer turns a False into an exception so that its catch rolls
' back, logs and returns False, while its Finally closes the connection. Reads of printers, queues
' and addresses are limited to the session company (Login.Azienda), while update, delete and the
' key-existence check match on CHIAVE alone.
Imports System.Data.Odbc
Imports System.IO
Imports Siberix.ReportWriter
Imports <xmlns:fo="http://www.w3.org/1999/XSL/Format">
Imports System.Drawing.Printing
Imports TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniStampe

    ''' <summary>
    ''' Opens a dedicated connection, delegates to the key-based overload and closes the connection
    ''' again. ParametriStampa is filled only when the whole label, header, customer and address
    ''' chain succeeds. Any failure is logged and reported as False rather than thrown.
    ''' </summary>
    Public Function CostruisciParametriStampaEtichVett(ByVal KEtich As Integer, ByRef ParametriStampa As String) As Boolean
        'Torna true se tutto questo e' andato a buon fine.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Costruisce i parametri
            If CostruisciParametriStampaEtichVett(DBData, KEtich, ParametriStampa) = False Then
                ' Turning the False result into an exception sends it to the shared catch, which
                ' logs it and returns False; the Finally below still releases the connection.
                Throw New Exception("er_CostruisciParametriStampaEtichVett")
            End If
            DBData.Close()

            'Tutto bene
            CostruisciParametriStampaEtichVett = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CostruisciParametriStampaEtichVett = False
        Finally
            ' Reached with an open connection only when an exception skipped the Close in the Try
            ' block.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the label by key and passes it to the overload that builds the string. A key of zero
    ''' or less skips the lookup, so an empty Etichetta goes on with its default values. A positive
    ''' key whose lookup returns Chiave &lt;= 0 counts as a missing label and fails.
    ''' </summary>
    Public Function CostruisciParametriStampaEtichVett(ByRef DBData As OdbcConnection, ByVal KEtich As Integer, ByRef ParametriStampa As String) As Boolean
        Try
            Dim FunzioniEtichette As New FunzioniEtichette(Login)
            Dim Etichetta As New FunzioniEtichette.Etichetta
            If KEtich > 0 Then
                Etichetta = FunzioniEtichette.RecuperaEtichetta(DBData, KEtich)
                If Etichetta.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaEtichetta_" & KEtich)
                End If
            End If

            If CostruisciParametriStampaEtichVett(DBData, Etichetta, ParametriStampa) = False Then
                Throw New Exception("er_CostruisciParametriStampaEtichVett")
            End If

            'Tutto bene
            CostruisciParametriStampaEtichVett = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CostruisciParametriStampaEtichVett = False
        End Try
    End Function


    ''' <summary>
    ''' Follows the label to its delivery note header, then to the header's customer and an address,
    ''' and writes their values between tags. Every lookup that comes back empty raises an error
    ''' that names the key involved, so the log shows which link in the chain was missing.
    ''' </summary>
    Public Function CostruisciParametriStampaEtichVett(ByRef DBData As OdbcConnection, ByVal Etichetta As FunzioniEtichette.Etichetta, ByRef ParametriStampa As String) As Boolean

        'Estrae le info da passare alla stampa delle etichette vettoriali


        Try
            ' All helper objects share the session Login, so their lookups hit the same company
            ' database as the connection passed in.
            Dim FunzioniEtichette As New FunzioniEtichette(Login)
            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniParametriAggiuntivi As New FunzioniParametriAggiuntivi(Login)

            'recupera la testata collegata
            Dim Testata As New FunzioniDDTVendita.TestataDDTVendita()
            ' A label without a referenced header keeps a blank TestataDDTVendita, and the
            ' customer lookup below then runs with that header's default IntestatarioOriginale.
            If Etichetta.ChiaveTestataRiferimento > 0 Then
                Testata = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, Etichetta.ChiaveTestataRiferimento)
                If Testata.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataDDTVendita_" & Etichetta.ChiaveTestataRiferimento)
                End If
            End If

            'recupera anagrafica cliente
            Dim TestataAnagr As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            ' A customer counts as found only when its Codice is not blank; concatenating with ""
            ' turns Nothing into an empty string before Trim.
            If (TestataAnagr.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.IntestatarioOriginale)
            End If

            Dim TestataIndirizzo As New FunzioniElementi.AnagraficaIndirizzo
            ' An alternative address on the note takes precedence over the customer's first
            ' address. With neither, or when the alternative is not found, the check below reports
            ' the missing address as a failure.
            If Testata.IndirizzoAlternativo <> "" Then
                TestataIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, Testata.IndirizzoAlternativo)
            Else
                If Not TestataAnagr.Indirizzi Is Nothing AndAlso TestataAnagr.Indirizzi.Count > 0 Then
                    TestataIndirizzo = TestataAnagr.Indirizzi(0)
                End If
            End If
            ' An address code of zero or less means no address was found; the message carries the
            ' header key rather than the address code.
            If TestataIndirizzo.Codice <= 0 Then
                Throw New Exception("er_Indirizzo_" & Testata.Chiave)
            End If

            'recuperare se esistono parametri aggiuntivi che sono collegati a valori presenti sulla testata.
            Dim ListaValoriParAgg As New Hashtable
            Dim ListaRecParAgg As New ArrayList
            ' Looks up extra parameters in an_enti_pa keyed by the header's carrier code
            ' (Testata.Vettore). Each element of the returned list is a Hashtable of fields and
            ' values.
            ListaRecParAgg = FunzioniParametriAggiuntivi.RecuperaListaCampoValoreParametri(DBData, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, Testata.Vettore, True, 0, "")
            For Each r As Hashtable In ListaRecParAgg
                ListaValoriParAgg = r
                'Al momento esce fuori solo l'ultimo.
            Next

            'Costruisce i paramentri da passare alla stampa

            Dim prm As String = "<PRM>"
            ' Every value passes through Utility.ValidateString in the Generico mode before it is
            ' placed between its tags, and the tags are written in a fixed order inside one PRM
            ' element.
            prm &= "<RAGSOCIALE>" & Utility.ValidateString(TestataAnagr.RagioneSociale, TelnoVan.TelnoVan.MatchType.Generico) & "</RAGSOCIALE>"
            prm &= "<INDI>" & Utility.ValidateString(TestataIndirizzo.Via, TelnoVan.TelnoVan.MatchType.Generico) & "</INDI>"
            ' INDI2 joins CAP, locality and province with single spaces. For example, "00100",
            ' "Roma" and "RM" give "00100 Roma RM". An empty part still leaves its separating
            ' space.
            prm &= "<INDI2>" & Utility.ValidateString(TestataIndirizzo.CAP & " " & TestataIndirizzo.Localita & " " & TestataIndirizzo.Provincia, TelnoVan.TelnoVan.MatchType.Generico) & "</INDI2>"
            ' BARCODE and BARCODETXT both carry the same label ChiaveQr value.
            prm &= "<BARCODE>" & Utility.ValidateString(Etichetta.ChiaveQr, TelnoVan.TelnoVan.MatchType.Generico) & "</BARCODE>"
            prm &= "<BARCODETXT>" & Utility.ValidateString(Etichetta.ChiaveQr, TelnoVan.TelnoVan.MatchType.Generico) & "</BARCODETXT>"
            prm &= "</PRM>"

            ' Assigned only after every lookup has succeeded, so on failure the caller's string
            ' keeps whatever it held before the call.
            ParametriStampa = prm

            'Tutto bene
            CostruisciParametriStampaEtichVett = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CostruisciParametriStampaEtichVett = False
        End Try
    End Function


    ''' <summary>
    ''' Deletes one print-archive record inside its own transaction and commits only when the inner
    ''' delete reports success.
    ''' </summary>
    Public Function EliminaDocumentoDaStampare(ByVal Chiave As Integer) As Boolean
        'Torna true se tutto questo e' andato a buon fine.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Connessione al database del cliente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Elimina records
            If EliminaDocumentoDaStampare(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_EliminaDocumentoDaStampare")
            End If
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' When Open or BeginTransaction throws, DBDataTran is still Nothing, so the rollback
            ' is skipped and only logging happens.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the dt_arch_xstampa rows with the given CHIAVE using the caller's connection and
    ''' transaction; committing or rolling back is left to the caller.
    ''' </summary>
    Public Function EliminaDocumentoDaStampare(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Dim Condizione As New StringCollection
        Try
            'Eliminazione
            Condizione.Add("CHIAVE=" & Chiave)
            ' Only a negative count from Utility.DeleteRecord is treated as failure, so a key that
            ' matches no rows still returns True. The integer key is concatenated straight into
            ' the condition.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_xstampa", Condizione, True) < 0 Then
                Throw New Exception("er_EliminaDocumentoDaStampare")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Elenco delle stampanti e aggiunta / modifica / eliminazione di una stampante"


    ''' <summary>
    ''' Copies the current reader row into a new Stampante by column name. A column value that
    ''' cannot be converted to its field, such as a database NULL into a string, is caught here: the
    ''' error is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaStampante(ByVal DBRead As OdbcDataReader) As FunzioniStampe.Stampante
        Try

            Dim TR As New Stampante
            TR.Chiave = DBRead("CHIAVE")
            TR.Descrizione = DBRead("DESCRIZIONE")
            TR.Indirizzo = DBRead("INDIRIZZO")
            TR.Formati = DBRead("FORMATI")
            TR.TipiDocumento = DBRead("TIPIDOCUMENTO")
            TR.Aziendale = DBRead("AZIENDALE")
            TR.CodaStampa = DBRead("CODASTAMPA")

            Return TR

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and looks the printer up outside any transaction; Nothing comes
    ''' back on any error.
    ''' </summary>
    Public Function RecuperaStampante(ByVal Chiave As String) As Stampante
        Dim DBData As New Odbc.OdbcConnection

        Dim RecStampante As Stampante

        Try
            'Connessione al database 
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecStampante = RecuperaStampante(DBData, Nothing, Chiave)
            DBData.Close()
            Return RecStampante

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaStampante(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As String) As Stampante
        Try
            Return RecuperaStampante(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaStampante(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Stampante
        Try

            Dim Query As String
            Dim DBCommand As Odbc.OdbcCommand

            Dim Stampante As New Stampante

            ' A printer is found only when it belongs to the session company and has the given
            ' key.
            Query = "SELECT * FROM an_stampanti WHERE DITTA=? AND CHIAVE=?"
            DBCommand = New OdbcCommand(Query, DBdata)
            ' With a transaction supplied, the command is rebuilt to enlist in it. ODBC refuses to
            ' run a command on a connection with a pending transaction unless the command carries
            ' that transaction.
            If Not DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' The "?" placeholders are positional, so parameters must be added in query order:
            ' company first, then key.
            DBCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("?", Chiave & "")

            Dim DRDataReader As OdbcDataReader = DBCommand.ExecuteReader
            ' If several rows match, the last one read wins. With no match, the blank Stampante
            ' created above is returned rather than Nothing, so callers can't use Nothing to
            ' detect a missing printer.
            While DRDataReader.Read
                Stampante = RiempiStrutturaStampante(DRDataReader)
            End While
            DRDataReader.Close()

            Return Stampante

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates with DBDataTran always Nothing, so the query runs outside any transaction. The
    ''' Finally closes the connection even after the successful Return.
    ''' </summary>
    Public Function RecuperaCodeStampaAttive(ByVal FiltraCoda As String) As ArrayList
        'Torna una lista delle code di stampa presenti e non utilizzate
        Dim DBData As New Odbc.OdbcConnection
        Try
            'Connessione al database dell'utente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing

            Return RecuperaCodeStampaAttive(DBData, DBDataTran, FiltraCoda)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaCodeStampaAttive(ByRef DBdata As Odbc.OdbcConnection, ByVal FiltraCoda As String) As ArrayList
        'Torna una lista delle code di stampa presenti e non utilizzate
        Try
            Return RecuperaCodeStampaAttive(DBdata, Nothing, FiltraCoda)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A queue name is included when its printer row belongs to the session company or to no
    ''' company, has a NULL or empty STATO and has a non-empty CODASTAMPA; DISTINCT keeps each name
    ''' once.
    ''' </summary>
    Public Function RecuperaCodeStampaAttive(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal FiltraCoda As String) As ArrayList
        'Torna una lista delle code di stampa presenti e non utilizzate
        Try

            Dim TorCode As New ArrayList

            Dim Query As String = "SELECT DISTINCT CODASTAMPA FROM an_stampanti"
            Query &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Query &= " AND (STATO IS NULL OR STATO='') AND CODASTAMPA<>''  "
            Dim FiltroCode() As String = {}
            ' FiltraCoda is a comma-separated list, and one placeholder is generated per entry.
            ' For example, "A,B" adds "AND CODASTAMPA IN (?,?)". A blank or Nothing filter adds no
            ' clause. Only the whole string is trimmed, so spaces around single entries stay part
            ' of the value that is compared.
            If (FiltraCoda & "").Trim <> "" Then
                FiltroCode = FiltraCoda.Trim.Split(","c)
                Query &= " AND CODASTAMPA IN (" & String.Join(",", Enumerable.Repeat("?", FiltroCode.Length)) & ")"
            End If

            Dim DBCommand As Odbc.OdbcCommand = New OdbcCommand(Query, DBdata)
            If Not DBdataTran Is Nothing Then DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            ' The company parameter comes first, and the codes follow in the order of their
            ' placeholders.
            DBCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            For Each Coda As String In FiltroCode
                DBCommand.Parameters.AddWithValue("?", Coda)
            Next
            Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTable As New DataTable
            DbDataAdapter.Fill(DTable)

            'Riempimento tabella
            For Each riga In DTable.Rows
                ' Names are trimmed before they are returned; an empty list means no row matched,
                ' while Nothing signals an error.
                TorCode.Add((riga("CODASTAMPA") & "").trim)
            Next
            Return TorCode


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a printer in its own transaction, committing only when the inner insert reports
    ''' success and rolling back otherwise.
    ''' </summary>
    Public Function InserisciStampante(ByVal Codice As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Formati As String, ByVal TipiDocumento As String, ByVal Aziendale As String, ByVal CodaStampa As String) As Boolean
        'Torna true se andata a buon fine senno' false
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            'Connessione al database del cliente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Creazione stampante
            If InserisciStampante(DBData, DBDataTran, Codice, Descrizione, Indirizzo, Formati, TipiDocumento, Aziendale, CodaStampa) = False Then
                Throw New Exception("er_InserisciStampante")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a printer row for the session company with cleared lock fields (INUSE 0, empty
    ''' USERINUSE and PRGINUSE), an empty STATO and PWDATA set to the database's current time.
    ''' </summary>
    Public Function InserisciStampante(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Formati As String, ByVal TipiDocumento As String, ByVal Aziendale As String, ByVal CodaStampa As String) As Boolean
        Dim Query As String
        Try

            ' Only PWUTENTE, PWPROGRAMMA and CHIAVE are bound as parameters; the company and the
            ' descriptive values are written inline, in single quotes, after
            ' Utility.ValidateString with mode 4.
            Query = "INSERT INTO an_stampanti (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DESCRIZIONE,INDIRIZZO,FORMATI,TIPIDOCUMENTO,AZIENDALE,CODASTAMPA)"
            Query &= " VALUES(0,'','',"
            Query &= "CURRENT_TIMESTAMP,?,?,"
            Query &= "'" & Utility.ValidateString(Login.Azienda, 4) & "','',"
            Query &= "?,"
            Query &= "'" & Utility.ValidateString(Descrizione & "", 4) & "',"
            Query &= "'" & Utility.ValidateString(Indirizzo & "", 4) & "',"
            Query &= "'" & Utility.ValidateString(Formati & "", 4) & "',"
            Query &= "'" & Utility.ValidateString(TipiDocumento & "", 4) & "',"
            Query &= "'" & Utility.ValidateString(Aziendale & "", 4) & "',"
            Query &= "'" & Utility.ValidateString(CodaStampa & "", 4) & "')"

            Dim DBCommand As OdbcCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            ' Added in the order user, application, key, matching the three "?" placeholders in
            ' the query.
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("?", Codice & "")
            ' Exactly one inserted row counts as success; any other count raises, and the outer
            ' overload then rolls back.
            If DBCommand.ExecuteNonQuery = 1 Then
                'Tutto bene
            Else
                Throw New Exception("er_InserisciStampante")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates a printer in its own transaction; a False from the inner update leads to rollback.
    ''' </summary>
    Public Function ModificaStampante(ByVal Chiave As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Formati As String, ByVal TipiDocumento As String, ByVal Aziendale As String, ByVal CodaStampa As String) As Boolean
        'Torna true se è andata a buon fine altrimenti false
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            'Connessione al database del cliente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Modifica stampante
            If ModificaStampante(DBData, DBDataTran, Chiave, Descrizione, Indirizzo, Formati, TipiDocumento, Aziendale, CodaStampa) = False Then
                Throw New Exception("er_ModificaStampante")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every descriptive field and the audit stamp of the printer matched by CHIAVE alone,
    ''' with no company filter, so callers must pass all values and not only the changed ones.
    ''' </summary>
    Public Function ModificaStampante(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Formati As String, ByVal TipiDocumento As String, ByVal Aziendale As String, ByVal CodaStampa As String) As Boolean
        Dim Query As String
        Try

            Query = "UPDATE an_stampanti"
            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE=?,"
            Query &= " PWPROGRAMMA=?,"
            Query &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", 4) & "',"
            Query &= " INDIRIZZO='" & Utility.ValidateString(Indirizzo & "", 4) & "',"
            Query &= " FORMATI='" & Utility.ValidateString(Formati & "", 4) & "',"
            Query &= " TIPIDOCUMENTO='" & Utility.ValidateString(TipiDocumento & "", 4) & "',"
            Query &= " AZIENDALE='" & Utility.ValidateString(Aziendale & "", 4) & "',"
            Query &= " CODASTAMPA='" & Utility.ValidateString(CodaStampa & "", 4) & "'"
            Query &= " WHERE CHIAVE=?"

            Dim DBCommand As OdbcCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("?", Chiave & "")
            ' At least one row must change; a key that matches nothing fails, and the outer
            ' overload rolls back.
            If DBCommand.ExecuteNonQuery > 0 Then
                'Tutto bene
            Else
                Throw New Exception("er_ModificaStampante")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a printer in its own transaction and commits only after the inner delete confirms a
    ''' single row.
    ''' </summary>
    Public Function EliminaStampante(ByVal Chiave As String) As Boolean
        'Torna true se andata a buon fine senno' false
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            'Connessione al database del cliente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Cancellazione 
            If EliminaStampante(DBData, DBDataTran, Chiave) = False Then
                Throw New Exception("er_EliminaStampante")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Matches the printer by CHIAVE alone; the key is written inline after Utility.ValidateString
    ''' with mode 4.
    ''' </summary>
    Public Function EliminaStampante(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        Try

            'Da Cancellare
            Dim Condizione As New StringCollection
            Condizione.Add("CHIAVE='" & Utility.ValidateString(Chiave & "", 4) & "'")
            ' Exactly one deleted row counts as success. Zero rows fail, and so do several rows
            ' sharing the key, in which case the outer overload's rollback restores them.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_stampanti", Condizione, True) <> 1 Then
                Throw New Exception("er_EliminaStampante")
            End If

            'Tutto bene
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and checks the key outside any transaction. Errors are logged under a
    ''' fixed user name rather than the session user.
    ''' </summary>
    Public Function ControllaChiaveUnivocaStampante(ByVal Chiave As String) As Boolean
        'Agg 08/01/2016
        'Controllo se esiste giå la stampante, se true ok . altrimenti false
        Dim DBData As New Odbc.OdbcConnection

        Try


            'Connessione al database del cliente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing

            Dim Rit As Boolean = ControllaChiaveUnivocaStampante(DBData, DBDataTran, Chiave)

            DBData.Close()
            Return Rit

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the check runs outside any transaction on the caller's
    ''' connection.
    ''' </summary>
    Public Function ControllaChiaveUnivocaStampante(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As String) As Boolean
        'Agg 08/01/2016
        'Controllo se esiste giå la stampante, se true ok . altrimenti false
        Try

            Return ControllaChiaveUnivocaStampante(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False


        End Try


    End Function
    ''' <summary>
    ''' Counts printers with this key in every company, so a key is treated as unique across the
    ''' whole table. False is returned both when the key exists and on any error, so False alone
    ''' does not tell the two apart.
    ''' </summary>
    Public Function ControllaChiaveUnivocaStampante(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        'Agg 08/01/2016
        'Controllo se esiste giå la stampante, se true ok . altrimenti false
        Try

            ' A Nothing or empty key is compared against an empty string, so the result then says
            ' whether a printer with a blank key exists.
            Dim Query As String = "SELECT COUNT(*) FROM an_stampanti WHERE CHIAVE='" & Utility.ValidateString(Chiave & "", 4) & "'"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If

            Dim Record As Integer = CInt(DBCommand.ExecuteScalar)
            If Record > 0 Then
                Return False 'Chiave esistente
            End If

            Return True 'Codice non esistente

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Opens a connection, runs the address check and closes it; an error gives False, the same
    ''' answer as a conflicting address.
    ''' </summary>
    Public Function ControllaIndirizzoStampanteUnivoco(ByVal Indirizzo As String, ByVal ChiaveDaNonControllare As String) As Boolean
        'Agg 08/01/2016
        'Controllo che non ci sia nello stesso ambiente ditta un indirizzo di stampa simile, se true ok . altrimenti false
        Dim DBData As New Odbc.OdbcConnection

        Try


            'Connessione al database del cliente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Rit As Boolean = ControllaIndirizzoStampanteUnivoco(DBData, Indirizzo, ChiaveDaNonControllare)

            'Close database and return
            DBData.Close()
            Return Rit

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Looks for another printer of the session company whose address contains the given text. For
    ''' example, the input "PRN1" matches an existing "PRN10", the count is 1 and the result is
    ''' False. ChiaveDaNonControllare excludes the printer being edited; a blank or Nothing value
    ''' skips the exclusion, because VB compares Nothing equal to "". No transaction is used.
    ''' </summary>
    Public Function ControllaIndirizzoStampanteUnivoco(ByRef DBdata As Odbc.OdbcConnection, ByVal Indirizzo As String, ByVal ChiaveDaNonControllare As String) As Boolean
        'Agg 08/01/2016
        'Controllo che non ci sia nello stesso ambiente ditta un indirizzo di stampa simile, se true ok . altrimenti false
        Try

            Dim Query As String = "SELECT COUNT(*) FROM an_stampanti WHERE DITTA=?"
            Query &= " AND INDIRIZZO LIKE ?"
            If ChiaveDaNonControllare <> "" Then
                Query &= " AND CHIAVE<>?"
            End If
            Dim DBCommand As OdbcCommand
            DBCommand = New OdbcCommand(Query, DBdata)
            DBCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' The value is wrapped in % wildcards for a substring match, so an empty Indirizzo
            ' becomes "%%" and matches every non-NULL address of the company.
            DBCommand.Parameters.AddWithValue("?", "%" & Indirizzo & "%")
            If ChiaveDaNonControllare <> "" Then
                DBCommand.Parameters.AddWithValue("?", ChiaveDaNonControllare)
            End If

            Dim Record As Integer = CInt(DBCommand.ExecuteScalar)

            If Record > 0 Then
                Return False 'Stampante con indirizzo esistente
            End If

            Return True 'Non ci stanno stampante uguali 

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens a connection, passes the company format value and the key to skip to the overload that
    ''' takes a connection, and closes it afterwards. An error returns False, the same as a
    ''' conflict.
    ''' </summary>
    Public Function ControllaFormatoAziendalePredefinitoUnivoco(ByVal Aziendale As String, ByVal ChiaveDaNonControllare As String) As Boolean
        'Agg 22/12/2020
        'Controllo che non ci sia nello stesso ambiente ditta un formato aziendale predefinito
        Dim DBData As New Odbc.OdbcConnection

        Try


            'Connessione al database del cliente
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Rit As Boolean = ControllaFormatoAziendalePredefinitoUnivoco(DBData, Aziendale, ChiaveDaNonControllare)

            'Close database and return
            DBData.Close()
            Return Rit

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
#End Region

End Class
