' Moves data into company database tables over ODBC. A bank import copies every row of tm_banche
' into an_banche, updating a bank whose ABI-CAB code already exists and inserting it otherwise. A
' pair of overloads stages a customer's details and contacts into the
' temp_aggiornamentoanagrafiche tables under a session ID. The routines that take a connection and
' transaction work inside the caller's transaction and, on error, log and return False, leaving
' commit or rollback to the caller. The connection string, the company code and the user passed to
' logging all come from the Login field.
Imports System.Data.Odbc
Imports System.IO
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' Source of DBAziendaString for the connections opened here, Azienda for the DITTA column and
    ''' Utente for error logging.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Used for ValidateString on text that is concatenated into SQL and for LogRecord in every
    ''' catch block.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Returns True only if every tm_banche row was written to an_banche. The first failing row
    ''' throws, so the remaining rows are skipped, and rows already written stay pending in the
    ''' caller's transaction, which this method neither commits nor rolls back.
    ''' </summary>
    Public Function CSV_Conferma_temp_importbanche(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean
        Dim LsqlString As String
        Dim LsqlCommand As OdbcCommand
        'CREO LA CONNESSIONE AL DB

        Dim DBAzienda As New OdbcConnection

        Try
            ' DBAzienda is opened and closed here, but every command below runs on DBData inside
            ' DBDataTran.
            DBAzienda.ConnectionString = Login.DBAziendaString

            DBAzienda.Open()
            Dim FunzioniProdotti As New FunzioniProdotti(Me.Login)
            'apro la connessione al db aziende

            LsqlString = "Select * FROM tm_banche"

            LsqlCommand = New OdbcCommand(LsqlString, DBData, DBDataTran)

            ' The whole tm_banche table is buffered in a DataTable, so the loop reads from memory
            ' and can run further commands on the same connection while it iterates.
            Dim objAdapter As New OdbcDataAdapter(LsqlCommand)
            Dim objDataTable As New DataTable

            objAdapter.Fill(objDataTable)

            Dim objDataReader As IDataReader = objDataTable.CreateDataReader

            Do While objDataReader.Read
                ' The bank code is ABI and CAB joined by a dash, e.g. ABI 03069 and CAB 09606 give
                ' "03069-09606". Because of GROUP BY, an absent code returns no row at all rather
                ' than a count of 0.
                LsqlString = "SELECT count(CODICE) AS CODICE FROM an_banche WHERE CODICE = ? GROUP BY CODICE"
                LsqlCommand = New OdbcCommand(LsqlString, DBData, DBDataTran)
                LsqlCommand.Parameters.AddWithValue("@CODICE", objDataReader("ABI") & "-" & objDataReader("CAB"))

                ' When no row comes back, ExecuteScalar returns Nothing, which converts to 0, so
                ' the bank goes down the insert branch.
                Dim count_result As Integer = LsqlCommand.ExecuteScalar()

                Dim indirizzo As String = ""
                Dim civico As String = ""

                ' The existence test matches on CODICE, but the update below matches on the ABI
                ' and CAB columns.
                If count_result > 0 Then ' vado in update
                    ' With a non-blank address, CIVICO is written as "0" because the Integer is
                    ' converted to String. With a blank address, both INDIRIZZO and CIVICO stay
                    ' empty strings.
                    If (objDataReader("INDIRIZZO") & "").trim <> "" Then
                        indirizzo = Utility.ValidateString(objDataReader("INDIRIZZO"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash)
                        civico = 0
                    End If

                    LsqlString = "UPDATE an_banche SET DESCRIZIONE = '" & Utility.ValidateString(objDataReader("DESCRIZIONE"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "', LOCALITA = '" & Utility.ValidateString(objDataReader("COMUNE"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    LsqlString = LsqlString & " PROVINCIA = '" & Utility.ValidateString(objDataReader("PROVINCIA"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "', INDIRIZZO = '" & indirizzo & "', CIVICO = '" & civico & "',"
                    LsqlString = LsqlString & " CAP = '" & Utility.ValidateString(objDataReader("CAP"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "', IDINTERNAZIONALE = ?"
                    ' ODBC binds ? placeholders by position, not by name, so the parameters must
                    ' be added in the order IDINTERNAZIONALE, ABI, CAB.
                    LsqlString = LsqlString & " WHERE ABI = ? AND CAB = ?"

                    LsqlCommand = New OdbcCommand(LsqlString, DBData, DBDataTran)
                    LsqlCommand.Parameters.AddWithValue("@IDINTERNAZIONALE", objDataReader("IDINTERNAZIONALE") & "")
                    LsqlCommand.Parameters.AddWithValue("@ABI", objDataReader("ABI") & "")
                    LsqlCommand.Parameters.AddWithValue("@CAB", objDataReader("CAB") & "")

                    ' Zero affected rows means no row had this ABI and CAB. The exception carries
                    ' both codes in its message and ends in the catch, which makes the method
                    ' return False.
                    If LsqlCommand.ExecuteNonQuery <= 0 Then
                        Throw New Exception("er_aggiornamentobanca_" & objDataReader("ABI") & "_" & objDataReader("CAB"))
                    Else
                        Console.WriteLine("Aggiornata banca: " & objDataReader("Descrizione") & ", " & objDataReader("ABI") & ", " & objDataReader("CAB"))
                    End If

                Else ' vado in inserimento
                    If (objDataReader("INDIRIZZO") & "").trim <> "" Then
                        indirizzo = Utility.ValidateString(objDataReader("INDIRIZZO"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash)
                        civico = 0
                    End If

                    ' Only this insert path writes NAZIONE and the bookkeeping columns. PWDATA
                    ' takes the database's CURRENT_TIMESTAMP and INUSE is 0.
                    LsqlString = "INSERT INTO an_banche (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,ABI,CAB,LOCALITA,PROVINCIA,INDIRIZZO,CIVICO,CAP,NAZIONE,IDINTERNAZIONALE) VALUES "
                    LsqlString = LsqlString & "(0,'','',CURRENT_TIMESTAMP,'',''," &
                        "?,'',?,'" &
                        Utility.ValidateString(objDataReader("DESCRIZIONE"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "'," &
                        "?," &
                        "?,'" &
                        Utility.ValidateString(objDataReader("COMUNE"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "'," &
                        "?,'" &
                        indirizzo & "',"

                    LsqlString = LsqlString & " '" & civico & "', '" &
                        Utility.ValidateString(objDataReader("CAP"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "', '" &
                        Utility.ValidateString(objDataReader("NAZIONE"), TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "', " &
                        "?)"


                    ' The placeholders appear in the order DITTA, CODICE, ABI, CAB, PROVINCIA,
                    ' IDINTERNAZIONALE, and the parameters below are added in that same order.
                    ' PROVINCIA is bound raw here, while the update passes it through
                    ' ValidateString.
                    LsqlCommand = New OdbcCommand(LsqlString, DBData, DBDataTran)
                    LsqlCommand.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda))
                    LsqlCommand.Parameters.AddWithValue("@CODICE", objDataReader("ABI") & "-" & objDataReader("CAB"))
                    LsqlCommand.Parameters.AddWithValue("@ABI", objDataReader("ABI") & "")
                    LsqlCommand.Parameters.AddWithValue("@CAB", objDataReader("CAB") & "")
                    LsqlCommand.Parameters.AddWithValue("@PROVINCIA", objDataReader("PROVINCIA") & "")
                    LsqlCommand.Parameters.AddWithValue("@IDINTERNAZIONALE", objDataReader("IDINTERNAZIONALE") & "")

                    If LsqlCommand.ExecuteNonQuery <= 0 Then
                        Throw New Exception("er_inserimentobanca_" & objDataReader("ABI") & "_" & objDataReader("CAB"))
                    Else
                        Console.WriteLine("Inserita banca: " & objDataReader("Descrizione") & ", " & objDataReader("ABI") & ", " & objDataReader("CAB"))
                    End If

                End If

            Loop

            objDataReader.Close()

            DBAzienda.Close()

            ' Reaching this point means the loop ended without an exception, including the case of
            ' an empty tm_banche.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Wrapper that owns its transaction: it commits when the connection-taking overload returns
    ''' True and rolls back when it returns False, so the customer row and its contacts are stored
    ''' together or not at all.
    ''' </summary>
    Public Function Dordavio_Inserisci_temp_Anagrafica(Cliente As Dordavio_Cliente, SessionID As String) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing
        'CREO LA CONNESSIONE AL DB

        Dim DBAzienda As New OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString

            DBAzienda.Open()

            DBDataTran = DBAzienda.BeginTransaction
            'apro la connessione al db aziende

            Dim result = Dordavio_Inserisci_temp_Anagrafica(DBAzienda, DBDataTran, Cliente, SessionID)

            If result = True Then
                DBDataTran.Commit()
            Else
                DBDataTran.Rollback()
            End If

            DBAzienda.Close()
            Return result
        Catch ex As Exception
            ' The transaction is Nothing when the failure happened before BeginTransaction, e.g.
            ' while opening the connection, and then there is nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one staging row for the customer, then one row per contact in Cliente.Contatti. Any
    ''' insert that fails throws, and the catch logs the error and returns False, leaving rollback
    ''' to the caller.
    ''' </summary>
    Public Function Dordavio_Inserisci_temp_Anagrafica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Cliente As Dordavio_Cliente, SessionID As String) As Boolean
        Dim LsqlString As String
        Dim LsqlCommand As OdbcCommand

        Try
            LsqlString = "INSERT INTO temp_aggiornamentoanagrafiche (INUSE,USERINUSE,PRGINUSE,DITTA,STATO,CODICE,CLIENTEFATTURAZIONE,DESCRIZIONE,DESCRIZIONEVARIATA,INDIRIZZO,INDIRIZZOVARIATO,CITTA,CITTAVARIATA,PROVINCIA,PROVINCIAVARIATA,TELEFONO,TELEFONOVARIATO,ELIMINATO,SESSIONID) VALUES "
            ' ODBC binds positionally: the three ? placeholders here are DITTA, CODICE and
            ' CLIENTEFATTURAZIONE, and the final ? is SESSIONID. The parameters are added in that
            ' order below.
            LsqlString = LsqlString & "(0,'','',?,'',?,?,"
            LsqlString = LsqlString & "'" & Utility.ValidateString(Cliente.Descrizione, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
            LsqlString = LsqlString & Cliente.DescrizioneVariata & ","
            LsqlString = LsqlString & "'" & Utility.ValidateString(Cliente.Indirizzo, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
            LsqlString = LsqlString & Cliente.IndirizzoVariato & ","
            LsqlString = LsqlString & "'" & Utility.ValidateString(Cliente.Citta, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
            LsqlString = LsqlString & Cliente.CittaVariata & ","
            LsqlString = LsqlString & "'" & Utility.ValidateString(Cliente.Provincia, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
            LsqlString = LsqlString & Cliente.ProvinciaVariata & ","
            LsqlString = LsqlString & "'" & Utility.ValidateString(Cliente.Telefono, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
            LsqlString = LsqlString & Cliente.TelefonoVariato & ","
            LsqlString = LsqlString & Cliente.Eliminato & ","
            LsqlString = LsqlString & "?)"

            LsqlCommand = New OdbcCommand(LsqlString, DBData, DBDataTran)
            LsqlCommand.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda))
            ' CODICE is filled from ClienteSpedizione, not from a separate customer code.
            LsqlCommand.Parameters.AddWithValue("@CODICE", Cliente.ClienteSpedizione & "")
            LsqlCommand.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", Cliente.ClienteFatturazione & "")
            LsqlCommand.Parameters.AddWithValue("@SESSIONID", SessionID & "")

            If LsqlCommand.ExecuteNonQuery <= 0 Then
                Throw New Exception("impossiible inserire provincia")
            End If

            ' When Contatti is Nothing or empty, only the customer row is written and the method
            ' still returns True.
            If Cliente.Contatti IsNot Nothing AndAlso Cliente.Contatti.Count > 0 Then
                For Each Contatto As Dordavio_Contatto In Cliente.Contatti
                    ' Each contact row repeats the parent's DITTA, CODICE, CLIENTEFATTURAZIONE and
                    ' SESSIONID, which are the only values linking it to the customer row.
                    LsqlString = "INSERT INTO temp_aggiornamentoanagrafiche_contatti (INUSE,USERINUSE,PRGINUSE,DITTA,STATO,CODICE,CLIENTEFATTURAZIONE,RUOLO,NOMINATIVO,MAIL,TELEFONO,NOTE,CONTATTOGIAESISTENTE,CONTATTOSBAGLIATO,DOCUMENTIASSEGNATI,SESSIONID) VALUES "
                    LsqlString = LsqlString & "(0,'','',?,'',?,?,"
                    LsqlString = LsqlString & "'" & Utility.ValidateString(Contatto.Ruolo, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    LsqlString = LsqlString & "'" & Utility.ValidateString(Contatto.Nominativo, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    LsqlString = LsqlString & "'" & Utility.ValidateString(Contatto.Mail, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    LsqlString = LsqlString & "'" & Utility.ValidateString(Contatto.Telefono, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    LsqlString = LsqlString & "'" & Utility.ValidateString(Contatto.Note, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    LsqlString = LsqlString & "'" & Utility.ValidateString(Contatto.ContattoGiaEsistente, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    ' ContattoSbagliato is inserted unquoted, unlike the other contact fields,
                    ' which are quoted after ValidateString.
                    LsqlString = LsqlString & Contatto.ContattoSbagliato & ","
                    LsqlString = LsqlString & "'" & Utility.ValidateString(Contatto.DocumentiAssegnati, TelnoVan.TelnoVan.MatchType.All_punct_exept_slash) & "',"
                    LsqlString = LsqlString & "?)"

                    LsqlCommand = New OdbcCommand(LsqlString, DBData, DBDataTran)
                    LsqlCommand.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda))
                    LsqlCommand.Parameters.AddWithValue("@CODICE", Cliente.ClienteSpedizione & "")
                    LsqlCommand.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", Cliente.ClienteFatturazione & "")
                    LsqlCommand.Parameters.AddWithValue("@SESSIONID", SessionID & "")

                    ' A contact insert that affects no rows aborts the loop, so later contacts are
                    ' not written and the method returns False.
                    If LsqlCommand.ExecuteNonQuery <= 0 Then

                        Throw New Exception("impossiible inserire provincia")

                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

End Class
