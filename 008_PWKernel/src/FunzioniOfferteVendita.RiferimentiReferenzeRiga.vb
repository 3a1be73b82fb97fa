' Reads the highest revision of a sales offer, rewrites the customer reference and its date on
' offer rows, and manages the product reference rows stored in dt_offven_rows_ref (read, insert,
' update, derive from product and element, delete). Most operations come as overload sets: an
' outer overload opens its own connection from Login.DBAziendaString with a transaction, calls the
' overload that takes a caller's connection and transaction, then commits or rolls back. Inner
' overloads log errors through Utility.LogRecord and return False, Nothing or -1 instead of
' throwing, so outer overloads turn False into an exception to reach their rollback. Company scope
' comes from Login.Azienda, and the PWUTENTE and PWPROGRAMMA audit columns come from Login.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports PWKernel.FunzioniConfigurazione


Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Returns 0 when the offer number has no header rows, because MAX over no rows yields NULL. It
    ''' returns -1 on any error, so callers must tell "no revision" apart from failure. It works
    ''' with or without a transaction.
    ''' </summary>
    Public Function RecuperaMaxRevisioneOfferta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroOfferta As String) As Integer
        Try
            Dim Revisione As Integer = 0
            ' Header rows with an empty DITTA match every company as well as the current one.
            Dim SQLQuery As String = "SELECT MAX(REVISIONE) FROM dt_offven_head WHERE (DITTA='' OR DITTA=?) AND NUMEROOFFERTA=?"
            Dim SQLCommand As OdbcCommand = Nothing
            ' When the connection has a pending transaction, the command must be enlisted in it,
            ' so a transaction is attached only when one is passed.
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLQuery, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" markers by position and ignores parameter names, so the order of
            ' AddWithValue calls must follow the SQL. Appending "" turns a Nothing value into an
            ' empty string.
            SQLCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("NUMEROOFFERTA", NumeroOfferta & "")
            Dim Dati As Object = SQLCommand.ExecuteScalar
            ' Example: with revisions 0, 1 and 2 stored, the scalar is 2 and the method returns 2.
            ' A NULL scalar leaves Revisione at 0.
            If Not Dati Is Nothing AndAlso Not Dati Is DBNull.Value AndAlso (Dati & "").trim <> "" Then Revisione = Integer.Parse(Dati)
            Return Revisione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value, kept apart from the valid result 0.
            Return -1
        End Try
    End Function

#Region " Modifica Riferimenti e Data Riferimenti Righe Offerta"

    ''' <summary>
    ''' Opens its own connection and transaction and commits only when the inner overload reports
    ''' success.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOfferta(ByVal ChiaveOfferta As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim Trans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Trans = DBData.BeginTransaction
            ' The inner overload returns False instead of throwing, so an exception is raised here
            ' to reach the rollback in the Catch.
            If Not ModificaRiferimentiRigheOfferta(DBData, Trans, ChiaveOfferta, OldRiferimenti, OldDataRiferimenti, NewRiferimenti, NewDataRiferimenti) Then Throw New Exception("er_ModificaRiferimentiRigheOfferta")
            Trans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Trans is still Nothing if Open or BeginTransaction failed, and then there is nothing
            ' to roll back.
            If Not Trans Is Nothing Then Trans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' A conditional replace across every row of the offer: only rows whose current reference and
    ''' reference date equal the old pair get the new pair. Example: rows holding ("A",1), ("A",1)
    ''' and ("B",1), with old ("A",1) and new ("C",2), change the first two rows only.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer) As Boolean
        Try
            Dim sql As String
            sql = "UPDATE dt_offven_rows"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"
            sql &= " RIFERIMENTICLIENTE=?,"
            sql &= " DATARIFERIMENTICLIENTE=?"
            sql &= " WHERE CHIAVEOFFERTA=?"
            sql &= " AND RIFERIMENTICLIENTE=?"
            sql &= " AND DATARIFERIMENTICLIENTE=?"

            ' DBdataTran is passed as given; when it is Nothing the update runs outside any
            ' transaction.
            Dim sqlComm As New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            ' Positional order: audit values, the two new values, the offer key, then the old
            ' reference and old date used in the WHERE.
            sqlComm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            sqlComm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            sqlComm.Parameters.AddWithValue("NEWRIFERIMENTICLIENTE", NewRiferimenti & "")
            sqlComm.Parameters.AddWithValue("NEWDATARIFERIMENTICLIENTE", NewDataRiferimenti)
            sqlComm.Parameters.AddWithValue("CHIAVEOFFERTA", ChiaveOfferta)
            sqlComm.Parameters.AddWithValue("OLDRIFERIMENTICLIENTE", OldRiferimenti & "")
            sqlComm.Parameters.AddWithValue("OLDDATARIFERIMENTICLIENTE", OldDataRiferimenti)
            ' Zero matched rows still counts as success; only a negative count is treated as
            ' failure.
            If sqlComm.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaRiferimentiRigheOfferta")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Gestione Referenze in Offerta"

    ''' <summary>
    ''' Maps the row at the enumerator's current position to a ReferenzaRiga, so the caller must
    ''' already have called MoveNext. Any mapping error is logged and the method returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As System.Collections.IEnumerator) As ReferenzaRiga
        Try
            Dim ReferenzaRiga As New ReferenzaRiga
            With ReferenzaRiga
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
                .ChiaveRigaOfferta = RigheDati.Current("CHIAVERIGAOFFERTA")
                .CodiceReferenza = RigheDati.Current("CODEREFPROD")
                .DescrizioneReferenza = RigheDati.Current("DESCREFPROD")
                .Etichette = RigheDati.Current("ETICHETTE")
                .DescrizioneAggiuntiva = RigheDati.Current("DESCRIZIONEAGGIUNTIVA")
            End With
            Return ReferenzaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads on a connection it opens itself, with no transaction, and closes it in all paths.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByVal ChiaveRigaOfferta As Integer) As ReferenzaRiga
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim ReferenzaRiga As ReferenzaRiga
            ' Nothing as the transaction makes the inner overload build a plain command.
            ReferenzaRiga = RecuperaReferenzaRiga(Connessione, Nothing, ChiaveRigaOfferta)

            Connessione.Close()
            Return ReferenzaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOfferta As Integer) As ReferenzaRiga
        Try
            Dim ReferenzaRiga As ReferenzaRiga = RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaOfferta)
            Return ReferenzaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When no row matches, it returns a new empty ReferenzaRiga rather than Nothing, so Nothing
    ''' means an error only. When several rows match, each one overwrites the previous, and the last
    ''' row read is returned.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOfferta As Integer) As ReferenzaRiga
        Try
            Dim ReferenzaRiga As New ReferenzaRiga

            Dim sql As String
            ' Unlike the revision query, rows with a NULL DITTA also match here, along with empty
            ' and current company.
            sql = "SELECT * FROM dt_offven_rows_ref WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CHIAVERIGAOFFERTA=?"
            Dim objCmd As New OdbcCommand(sql, DBdata)
            ' The command is rebuilt with the transaction only when one is supplied.
            If Not DBdataTran Is Nothing Then objCmd = New OdbcCommand(sql, DBdata, DBdataTran)
            objCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            objCmd.Parameters.AddWithValue("CHIAVERIGAOFFERTA", ChiaveRigaOfferta)

            Dim dataAdapter As New OdbcDataAdapter(objCmd)
            Dim dataTable As New DataTable
            dataAdapter.Fill(dataTable)

            Dim RigheDati As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                ReferenzaRiga = RiempiStrutturaReferenzaRiga(RigheDati)
            End While
            Return ReferenzaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction, rolling back when the row count is
    ''' not exactly one.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByVal ChiaveOfferta As Integer, ByVal ChiaveRigaOfferta As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not InserisciReferenzaRiga(Connessione, Transazione, ChiaveOfferta, ChiaveRigaOfferta, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_InserisciReferenzaRiga")

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a single unlocked reference row (INUSE 0, empty lock user and program, empty STATO)
    ''' for the current company.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal ChiaveRigaOfferta As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim sql As String

            ' Richiamo scrittura SQL della query di inserimento
            sql = "INSERT INTO dt_offven_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEOFFERTA,CHIAVERIGAOFFERTA,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            sql &= " VALUES(0,'','',"
            sql &= "CURRENT_TIMESTAMP,?,?,"
            sql &= "?,'',"
            ' The new CHIAVE is computed inside the statement as the table's highest key plus one,
            ' or 1 on an empty table. Example: highest key 41 gives 42.
            sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_offven_rows_ref AS NEWK),"
            sql &= "?,"
            sql &= "?,"
            sql &= "?,"
            sql &= "?,"
            sql &= "?,"
            sql &= "?"
            sql &= ")"

            ' Positional order: user, program, company, then the six values that follow CHIAVE in
            ' the column list.
            Dim objCmd As New OdbcCommand(sql, DBdata, DBdataTran)
            objCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            objCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            objCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            objCmd.Parameters.AddWithValue("CHIAVEOFFERTA", ChiaveOfferta)
            objCmd.Parameters.AddWithValue("CHIAVERIGAOFFERTA", ChiaveRigaOfferta)
            objCmd.Parameters.AddWithValue("CODEREFPROD", Codice & "")
            objCmd.Parameters.AddWithValue("DESCREFPROD", Descrizione & "")
            objCmd.Parameters.AddWithValue("ETICHETTE", Etichette & "")
            objCmd.Parameters.AddWithValue("DESCRIZIONEAGGIUNTIVA", DescrizioneAggiuntiva & "")
            ' Exactly one inserted row is required, and anything else becomes a logged failure.
            If Not objCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaOfferta)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the update in its own connection and transaction, committing only on success.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not ModificaReferenzaRiga(Connessione, Transazione, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_ModificaReferenzaRiga")

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates one reference row by CHIAVE alone, without a company filter, and refreshes its audit
    ''' columns.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim sql As String

            sql = "UPDATE dt_offven_rows_ref SET"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"
            sql &= " CODEREFPROD=?,"
            sql &= " DESCREFPROD=?,"
            sql &= " ETICHETTE=?,"
            sql &= " DESCRIZIONEAGGIUNTIVA=?"
            sql &= " WHERE CHIAVE=?"

            Dim objCmd As New OdbcCommand(sql, DBdata, DBdataTran)
            objCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            objCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            objCmd.Parameters.AddWithValue("CODEREFPROD", Codice & "")
            objCmd.Parameters.AddWithValue("DESCREFPROD", Descrizione & "")
            objCmd.Parameters.AddWithValue("ETICHETTE", Etichette & "")
            objCmd.Parameters.AddWithValue("DESCRIZIONEAGGIUNTIVA", DescrizioneAggiuntiva & "")
            ' The key is added last because its "?" is the last one in the statement.
            objCmd.Parameters.AddWithValue("CHIAVE", ChiaveReferenza)
            ' A key that matches no row gives a count of 0, which is treated as failure, so the
            ' outer overload rolls back.
            If Not objCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the whole derivation (element lookup, reference insert, note inserts) in one
    ''' transaction, so a failure in any step undoes the rows already inserted.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByVal CodiceProdotto As String, ByVal ChiaveOfferta As Integer, ByVal ChiaveRigaOfferta As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not CalcolaReferenzeRiga(Connessione, Transazione, CodiceProdotto, ChiaveOfferta, ChiaveRigaOfferta, CodiceElemento, DataValidita) Then Throw New Exception("er_CalcolaReferenzeRiga")

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection but begins and commits its own transaction on it. The
    ''' connection is left open for the caller.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal ChiaveOfferta As Integer, ByVal ChiaveRigaOfferta As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Transazione = DBdata.BeginTransaction
            If Not CalcolaReferenzeRiga(DBdata, Transazione, CodiceProdotto, ChiaveOfferta, ChiaveRigaOfferta, CodiceElemento, DataValidita) Then Throw New Exception("er_CalcolaReferenzeRiga")
            Transazione.Commit()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the element master data, computes the customer-type references for the product and
    ''' element valid at DataValidita, then inserts the first reference found together with its
    ''' notes. Existing reference rows for the offer row are not removed, so each successful call
    ''' adds rows.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOfferta As Integer, ByVal ChiaveRigaOfferta As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Try
            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            Dim FunzioniElemento As New FunzioniElementi(Login)

            ' RECUPERO L'ELEMENTO ASSOCIATO ALLA RIGA (PER RISOLVERE LA REFRENZA CON LA GERARCHIA DELL ELEMENTO STESSO)
            Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = FunzioniElemento.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A blank element code in the result means the element was not found, and the
            ' derivation stops there.
            If (AnagraficaElemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)

            ' CALCOLA LE REFRENZE PER L'ELEMENTO 
            Dim ReferenzeProdotto As ArrayList = FunzioniProdotto.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, AnagraficaElemento, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)

            ' RECUPERO I DATI DELL'UNICA REFERENZA TROVATA
            For Each Noreferenzaprodotto As FunzioniProdotti.ReferenzaProdotto In ReferenzeProdotto
                ' INSERIMENTO CODICE DESCRIZIONE REFERENZA
                If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOfferta, ChiaveRigaOfferta, Noreferenzaprodotto.CodiceReferenzaProdotto, Noreferenzaprodotto.DescrizioneReferenzaProdotto, Noreferenzaprodotto.Etichette, Noreferenzaprodotto.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaOfferta)

                ' INSERIMENTO DELLE NOTE DELLA REFERENZA
                Dim NoteReferenze As ArrayList = FunzioniProdotto.RecuperaListaNoteReferenza(DBdata, DBdataTran, Noreferenzaprodotto.Chiave)
                ' Nothing signals that reading the notes failed. An empty list just means the
                ' reference has no notes.
                If NoteReferenze Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Noreferenzaprodotto.Chiave)
                ' Each note of the chosen reference is checked for being carried onto the sales
                ' offer row.
                For Each Nonota As FunzioniProdotti.NoteReferenzaProdotto In NoteReferenze
                    ' Any nonzero RiportaSuOffertaVendita setting copies the note. Whether that
                    ' setting equals TipoRiportoNota.Riporta is then passed on as a separate flag.
                    If Nonota.RiportaSuOffertaVendita Then
                        ' The note is linked to both the offer row and the offer, and is typed as
                        ' a reference note.
                        If Not InserisciNotaRigaOfferta(DBdata, DBdataTran, ChiaveRigaOfferta, ChiaveOfferta, Nonota.Nota, FunzioniCommenti.TipoNota.Referenza, Nonota.RiportaSuOffertaVendita = TelnoVan.TelnoVan.TipoRiportoNota.Riporta, Nonota.RiportaSuOrdineVendita, True, Nonota.RiportaSuDDTVendita, Nonota.RiportaSuFattureVendita, Nonota.RiportaSuOrdineProduzione, False) Then Throw New Exception("er_InserisciNotaRigaOfferta_" & Nonota.Chiave)
                    End If
                Next
                ' Only the first computed reference is used. With an empty list, nothing is
                ' inserted.
                Exit For
            Next
            ' Returns True even when no reference was computed, because an empty result is not
            ' treated as an error.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every reference row of one offer row, using its own connection and transaction.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByVal ChiaveRigaOfferta As Integer) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not EliminaReferenzeRiga(Connessione, Transazione, ChiaveRigaOfferta) Then Throw New Exception("er_EliminaReferenzeRiga")

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' Begins its own transaction on the caller's connection and leaves the connection open
    ''' afterwards.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOfferta As Integer) As Boolean
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Transazione = DBdata.BeginTransaction
            If Not EliminaReferenzeRiga(DBdata, Transazione, ChiaveRigaOfferta) Then Throw New Exception("er_EliminaReferenzeRiga")
            Transazione.Commit()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The condition is built as a text fragment from the integer key and passed to
    ''' Utility.DeleteRecord as a collection of conditions.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOfferta As Integer) As Boolean
        Try
            ' dichiarazione di una collection per la condizione 
            Dim Condizione As New StringCollection

            ' inserimento della condizione 
            Condizione.Add("CHIAVERIGAOFFERTA=" & ChiaveRigaOfferta)
            ' Only a negative result counts as failure. Deleting zero rows still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_rows_ref", Condizione, True) < 0 Then Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaOfferta)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one reference row by its own key, using its own connection and transaction.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByVal ChiaveReferenza As Integer) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not EliminaReferenzaRiga(Connessione, Transazione, ChiaveReferenza) Then Throw New Exception("er_EliminaReferenzaRiga")

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' Begins its own transaction on the caller's connection and leaves the connection open
    ''' afterwards.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Transazione = DBdata.BeginTransaction
            If Not EliminaReferenzaRiga(DBdata, Transazione, ChiaveReferenza) Then Throw New Exception("er_EliminaReferenzaRiga")
            Transazione.Commit()
            Return True
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same delete path as the per-row removal, but filtered on CHIAVE, so at most one reference
    ''' row is targeted.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            ' dichiarazione di una collection per la condizione 
            Dim Condizione As New StringCollection

            ' inserimento della condizione 
            Condizione.Add("CHIAVE=" & ChiaveReferenza)
            ' A negative result is failure. A key that matches nothing deletes zero rows and still
            ' returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_rows_ref", Condizione, True) < 0 Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


End Class
