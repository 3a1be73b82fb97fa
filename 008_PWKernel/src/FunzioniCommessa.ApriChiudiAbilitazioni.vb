' Manages the state of a job order in table dt_commes (reopening, closing, enabling assembly,
' design and storage, setting the revision) and archives the order's PDF document. Most operations
' come in pairs. A wrapper opens a connection from Login.DBAziendaString, begins a transaction,
' calls the overload that takes a connection and transaction, commits, and rolls back on failure.
' The inner overload runs the statement, logs any exception through Utility.LogRecord and returns
' False instead of throwing. The wrapper therefore turns a False result into a thrown exception so
' that control reaches the rollback, which means a failure inside the inner overload is logged
' twice. The inner overloads let a caller group several updates in a transaction it owns.
Imports System.IO
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniKernel.CColore

Partial Public Class FunzioniCommessa

    'Dichiarazioni classi private

    Public Function ArchiviaDocCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction,
                                        ByVal IndirizzoFileTemporaneo As String, ByVal Commessa As String) As Integer
        ' Archives a PDF as the document of order Commessa and returns the new document code. On
        ' failure it returns 0, because the False in the Catch converts to 0 for an Integer
        ' result. The steps run in this order on the caller's two connections: look up the
        ' existing document, delete it if it is at version -1, flag archive rows obsolete, save
        ' the new file, and set its search filters. Nothing is committed here, so the caller owns
        ' both transactions.
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            ' The stored name is built from the order code; for example, order "A12" gives
            ' "COM_A12.pdf".
            Dim NomeCartella As String = "COM_" & Commessa & ".pdf"
            Dim Codice As Integer
            '
            'Carico il codice del documento se esiste
            Dim Doc As FunzioniDocumentale.DocumentProperty
            ' The code treats Doc.Codice > 0 as an existing document and Versione = -1 as one that
            ' is still in the quote phase.
            Doc = Documentale.RecuperaDocumentoDaRiferimenti(DBdata, DBdataTran, Commessa, "COMMESSA", Commessa, "COMMESSA", "")
            'Settaggio degli altri parametri per il salvataggio
            If Doc.Codice > 0 AndAlso Doc.Versione = -1 Then
                'SE la commessa è ancora in fase di preventivo posso cancellare i documenti esistenti visto che il numero commessa puo' variare
                'eliminazione del documento esistente
                If Not Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Doc.Codice) Then Throw New Exception("er_EliminaFile")
            End If
            'CANCELLO
            'Setto il documento commessa a obsoleto poichè è stata approvata una nuova revisione
            Dim ListaWhere As New Collections.Specialized.StringCollection
            ' Single quotes in the order code are doubled so the value stays inside the SQL
            ' literal, and a Nothing code becomes an empty string.
            ListaWhere.Add("NUMERO='" & If(Commessa, "").Replace("'", "''") & "'")
            ListaWhere.Add("TIPO='COMMESSA'")
            ' Matching dt_arch rows are flagged OBSOLETO before the new file is saved, so the flag
            ' lands on rows that existed before this call. A negative result from SetFlag is
            ' treated as failure, while zero rows is not.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_arch", True, "OBSOLETO", ListaWhere) < 0 Then Throw New Exception("er_SETTA_OBSOLETO")
            'FINE CANCELLO
            Dim Descrizione As String = "Commessa " & Commessa
            ' With no existing document, the new one is saved at version -1. An existing document
            ' at version 3 gives version 4. A document found at -1 is deleted above, and the new
            ' one becomes version 0, because Doc still holds the values read before the deletion.
            Dim Versione As Integer = -1
            If Doc.Codice > 0 Then
                Versione = Doc.Versione + 1
            End If
            'Salva File
            Codice = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeCartella,
                                            IndirizzoFileTemporaneo, 0, Descrizione, "COMMESSA", Commessa, "COMMESSA", Commessa, Login.Utente, Versione, "pdf", 0, FunzioniDocumentale.TipoPercorso.PWArchivio)
            ' A zero or negative code from SalvaFile throws before the search filters are set, so
            ' the method returns 0.
            If Not (Codice > 0) Then Throw New Exception("er_SalvaFile")
            If Not Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, Codice, "", "", 0, Commessa) Then Throw New Exception("er_SettaFiltriRicercaDocumento")
            Return Codice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ApriCommessa(ByVal CodiceCommessa As String, Optional ByVal FiltraAvanzamento As Boolean = True) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            'Imposto Progetto aperto 

            If Not ApriCommessa(DBdata, DBdataTran, CodiceCommessa, FiltraAvanzamento) Then Throw New Exception("impossibile aprire commessa")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' State <> 0 means the connection is not Closed. After an error this closes it; after
            ' a successful Close this does nothing.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets AVANZAMENTO to 'P' and DATACHIUSURA to 0. With FiltraAvanzamento True, only an order
    ''' currently at 'C' qualifies, so reopening an open or unknown order updates zero rows and
    ''' returns False. With False, the row is reset whatever its state.
    ''' </summary>
    Public Function ApriCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String,
                                Optional ByVal FiltraAvanzamento As Boolean = True) As Boolean


        Try

            'Imposto Progetto aperto 
            Dim Sql As String = "UPDATE dt_commes SET AVANZAMENTO ='P',DATACHIUSURA=0 WHERE CODICE=? "
            If FiltraAvanzamento Then
                Sql = Sql & " AND AVANZAMENTO='C'"
            End If
            Dim cmdProgetto As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, so the parameter name is only a label.
            cmdProgetto.Parameters.AddWithValue("@CODICE", If(CodiceCommessa, ""))
            ' Any positive row count is success, so duplicate CODICE rows would all be reopened.
            If Not cmdProgetto.ExecuteNonQuery > 0 Then Throw New Exception("impossibile aprire commessa")


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ChiudiCommessa(ByVal CodiceCommessa As String, ByVal DataChiusura As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ChiudiCommessa(DBdata, DBdataTran, CodiceCommessa, DataChiusura) Then Throw New Exception("impossibile chiudere commessa")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Moves an order from 'P' to 'C', stores DataChiusura as given, and clears ABILITAMONTAGGIO.
    ''' An order not at 'P' is untouched and the call returns False, so closing twice fails the
    ''' second time.
    ''' </summary>
    Public Function ChiudiCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String,
                                   ByVal DataChiusura As String) As Boolean


        Try

            Dim Sql As String = "UPDATE dt_commes SET ABILITAMONTAGGIO='false',AVANZAMENTO ='C',DATACHIUSURA=? WHERE CODICE=? AND AVANZAMENTO='P'"

            Dim cmdProgetto As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Parameters are added in the order of the ? marks: closing date first, then CODICE.
            cmdProgetto.Parameters.AddWithValue("@DATACHIUSURA", If(DataChiusura, ""))
            cmdProgetto.Parameters.AddWithValue("@CODICE", If(CodiceCommessa, ""))
            If Not cmdProgetto.ExecuteNonQuery > 0 Then Throw New Exception("impossibile chiudere commessa")


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AbilitaMontaggio(ByVal CodiceCommessa As String, ByVal Abilita As Boolean, ByVal DataInizioPrev As Integer, ByVal DataFinePrev As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AbilitaMontaggio(DBdata, DBdataTran, CodiceCommessa, Abilita, DataInizioPrev, DataFinePrev) Then Throw New Exception("er_AbilitaMontaggio")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stamps PWDATA, PWUTENTE and PWPROGRAMMA, and sets the assembly flag and the planned start
    ''' and end values. Abilita is written as the text 'true' or 'false'. The integers go into the
    ''' SQL as literal numbers; for example, 5 and 9 give INIZIOMONTAGGIOPREV = 5 and
    ''' FINEMONTAGGIOPREV = 9.
    ''' </summary>
    Public Function AbilitaMontaggio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String, ByVal Abilita As Boolean, ByVal DataInizioPrev As Integer, ByVal DataFinePrev As Integer) As Boolean


        Try
            Dim Sql As String = "UPDATE dt_commes SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            Sql += " ABILITAMONTAGGIO = '" & Abilita.ToString.ToLower & "',"
            Sql += " INIZIOMONTAGGIOPREV = " & DataInizioPrev & ","
            Sql += " FINEMONTAGGIOPREV = " & DataFinePrev
            Sql += " WHERE CODICE=?"
            Dim cmdAbilitaMontaggio As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmdAbilitaMontaggio.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdAbilitaMontaggio.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' The code is passed through Utility.ValidateString with MatchType.CodiceFile before
            ' binding, and a Nothing result is sent as an empty string.
            cmdAbilitaMontaggio.Parameters.AddWithValue("@CODICE", If(Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.CodiceFile), ""))
            ' Exactly one row must change. Zero rows (an unknown code) or several rows (a
            ' duplicated CODICE) both throw and return False, leaving the rollback to the caller.
            If Not cmdAbilitaMontaggio.ExecuteNonQuery = 1 Then Throw New Exception("er_AbilitaMontaggio")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AbilitaProgettazione(ByVal CodiceCommessa As String, ByVal Abilita As Boolean, ByVal DataInizioPrev As Integer, ByVal DataFinePrev As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AbilitaProgettazione(DBdata, DBdataTran, CodiceCommessa, Abilita, DataInizioPrev, DataFinePrev) Then Throw New Exception("er_AbilitaProgettazione")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same structure as the assembly update, but it writes ABILITAPROGETTAZIONE and the planned
    ''' design columns, and it also requires exactly one changed row.
    ''' </summary>
    Public Function AbilitaProgettazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String, ByVal Abilita As Boolean, ByVal DataInizioPrev As Integer, ByVal DataFinePrev As Integer) As Boolean


        Try
            Dim Sql As String = "UPDATE dt_commes SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            Sql += " ABILITAPROGETTAZIONE = '" & Abilita.ToString.ToLower & "',"
            Sql += " INIZIOPROGETTAZIONEPREV = " & DataInizioPrev & ","
            Sql += " FINEPROGETTAZIONEPREV = " & DataFinePrev
            Sql += " WHERE CODICE=?"
            Dim cmdAbilitaProgettazione As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmdAbilitaProgettazione.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdAbilitaProgettazione.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmdAbilitaProgettazione.Parameters.AddWithValue("@CODICE", If(Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.CodiceFile), ""))
            If Not cmdAbilitaProgettazione.ExecuteNonQuery = 1 Then Throw New Exception("er_AbilitaProgettazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AbilitaStoccaggio(ByVal CodiceCommessa As String, ByVal Abilita As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AbilitaStoccaggio(DBdata, DBdataTran, CodiceCommessa, Abilita) Then Throw New Exception("er_AbilitaStoccaggio")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    Public Function AbilitaStoccaggio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String, ByVal Abilita As Boolean) As Boolean

        Try
            Dim ListaCondizioni As New Collections.Specialized.StringCollection
            ' The validated code is quoted into the WHERE condition that is handed to
            ' Utility.SetFlag.
            ListaCondizioni.Add("CODICE='" & Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.CodiceFile) & "'")
            ' SetFlag writes Abilita into ABILITASTOCCAGGIO. Any result other than 1 is treated as
            ' failure, so a missing or duplicated code returns False.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_commes", Abilita, "ABILITASTOCCAGGIO", ListaCondizioni) <> 1 Then Throw New Exception("er_AbilitaStoccaggio")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like the other wrappers, it closes the connection in a Finally block.
    ''' </summary>
    Public Function AggiornaRevisioneCommessa(ByVal CodiceCommessa As String, ByVal Revisione As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The exception text carries the code list, so the log shows which orders failed.
            If Not AggiornaRevisioneCommessa(DBdata, DBdataTran, CodiceCommessa, Revisione) Then Throw New Exception("er_AggiornaRevisioneCommessa_" & CodiceCommessa)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets REVISIONE for one or more orders, given as a comma-separated list, in a single UPDATE.
    ''' </summary>
    Public Function AggiornaRevisioneCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String, ByVal Revisione As Integer) As Boolean

        Try
            ' A Nothing list throws here, and the method returns False. Spaces after commas are
            ' kept, so "A1, A2" looks for " A2".
            Dim Codici() As String = CodiceCommessa.Split(","c)
            Dim Sql As String = "UPDATE dt_commes"
            ' Revisione is written as a quoted literal; for example, 3 gives REVISIONE='3'.
            Sql += " SET REVISIONE='" & Revisione & "'"
            ' One placeholder is built per code. For example, "A1,A2" gives WHERE CODICE IN (?,?),
            ' and the loop below binds the codes in the same order.
            Sql += " WHERE CODICE IN (" & String.Join(",", Enumerable.Repeat("?", Codici.Length)) & ")"
            Dim cmdAggiornaRevisioneCommessa As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            For Each Codice As String In Codici
                cmdAggiornaRevisioneCommessa.Parameters.AddWithValue("@CODICE", Codice)
            Next
            ' Only a negative count is failure, so a list that matches no order still returns
            ' True.
            If cmdAggiornaRevisioneCommessa.ExecuteNonQuery < 0 Then Throw New Exception("er_AggiornaRevisioneCommessa_" & CodiceCommessa)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection without a transaction and delegates to the three-argument overload,
    ''' passing Nothing as the transaction. The text "er_ControllaUtilizzoCommessa" is the error
    ''' result. A trimmed match from the overload is logged with the order code appended, and the
    ''' same text is returned for any exception, so callers compare the result against it.
    ''' </summary>
    Public Function ControllaUtilizzoCommessa(ByVal CodiceCommessa As String) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As String
            Risultato = Me.ControllaUtilizzoCommessa(DBdata, Nothing, CodiceCommessa)
            If If(Risultato, "").Trim = "er_ControllaUtilizzoCommessa" Then Throw New Exception("er_ControllaUtilizzoCommessa_" & CodiceCommessa)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUtilizzoCommessa"
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection as it is and passes Nothing as the transaction. It neither
    ''' opens nor closes the connection, and it returns the same error text on an exception.
    ''' </summary>
    Public Function ControllaUtilizzoCommessa(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceCommessa As String) As String
        Try
            Return Me.ControllaUtilizzoCommessa(DBData, Nothing, CodiceCommessa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUtilizzoCommessa"
        End Try
    End Function


End Class
