' Manages the lifecycle of records in an_enti and its child tables: it reactivates rows marked
' STATO='S', hard-deletes an element together with its child rows, attached files and attachments,
' and computes an ISIC class by following billing-client, association and consortium links. Most
' operations come as a wrapper that opens its own connection(s) and an overload that works inside
' transactions supplied by the caller, where the caller must commit or roll back. The core
' overloads log any exception and return False or Nothing, and the wrappers turn that result into
' a rollback or a logged failure. Optional child tables are probed with Utility.DoesTableExists,
' so company databases that lack them are skipped. AttivaElemento and the transactional
' EliminaElemento refuse to run without a valid license.
Imports System.Data.Odbc
Imports System.Xml.Schema
Imports System.IO
Imports TelnoVan.PWDataTableExtensions
Imports TelnoVan.Extensions

Partial Public Class FunzioniElementi

#Region "Procedure per le gestione Elementi"

#Region "Elementi"

    ''' <summary>
    ''' Reactivates an element by clearing STATO='S' on its an_enti row, then on each optional child
    ''' table, then on the linked login user in the system database. Every statement runs in the
    ''' transactions passed in, so nothing is committed here. On failure the method returns False
    ''' and the caller must roll back both transactions.
    ''' </summary>
    Public Function AttivaElemento(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Tipo As String) As Boolean
        Dim myQuery As String
        Dim myOdbcCommand As OdbcCommand
        Dim myOdbcDataReader As OdbcDataReader

        Try
            ' The license check runs before any write, so an unlicensed call changes nothing and
            ' ends in the Catch with False.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            'Ripristino Anagrafica
            myQuery = "UPDATE an_enti"
            ' OdbcCommand binds the ? markers by position and ignores the parameter names, so the
            ' AddWithValue calls below must follow the order of the markers in the text: PWUTENTE,
            ' PWPROGRAMMA, TIPO, CODICE, DITTA.
            myQuery = myQuery & " SET PWUTENTE=?,"
            myQuery = myQuery & " PWPROGRAMMA=?,"
            myQuery = myQuery & " PWDATA=CURRENT_TIMESTAMP,"
            myQuery = myQuery & " STATO=''"
            ' Only rows in state 'S' for the current company are touched, so calling this on an
            ' element that is already active updates zero rows.
            myQuery = myQuery & " WHERE STATO='S' AND TIPO=? AND CODICE=? AND DITTA=?"

            myOdbcCommand = New OdbcCommand(myQuery, DBdata, DBdataTran)
            myOdbcCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            myOdbcCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            myOdbcCommand.Parameters.AddWithValue("@TIPO", Tipo & "")
            myOdbcCommand.Parameters.AddWithValue("@CODICE", Codice & "")
            myOdbcCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' The main row is the only mandatory step: if no an_enti row was restored, the method
            ' fails before touching child tables. The child updates below ignore their row counts,
            ' so having no child rows is not an error.
            If myOdbcCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_ripristinaelemento")

            'Ripristino Indirizzi
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_indi", False) Then
                ' Unlike the other child tables, addresses are matched on ELEMENTO and DITTA only,
                ' without the element type, and PWPROGRAMMA is not set. The same command object is
                ' reused, so Parameters.Clear is required before rebinding.
                myQuery = "UPDATE an_enti_indi"
                myQuery = myQuery & " SET PWUTENTE=?,"
                myQuery = myQuery & " PWDATA=CURRENT_TIMESTAMP,"
                myQuery = myQuery & " STATO=''"
                myQuery = myQuery & " WHERE STATO='S' AND ELEMENTO=? AND DITTA=?"
                myOdbcCommand.CommandText = myQuery
                myOdbcCommand.Parameters.Clear()
                myOdbcCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                myOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Codice & "")
                myOdbcCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                myOdbcCommand.ExecuteNonQuery()
            End If

            'Ripristino Contatti
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_cont", False) Then
                ' Contacts, financial payments, payment blocks and the rappf table all share the
                ' same filter on TIPOELEMENTO, ELEMENTO and DITTA, in that marker order.
                myQuery = "UPDATE an_enti_cont"
                myQuery = myQuery & " SET PWUTENTE=?,"
                myQuery = myQuery & " PWDATA=CURRENT_TIMESTAMP,"
                myQuery = myQuery & " STATO=''"
                myQuery = myQuery & " WHERE STATO='S' AND TIPOELEMENTO=? AND ELEMENTO=? AND DITTA=?"
                myOdbcCommand.CommandText = myQuery
                myOdbcCommand.Parameters.Clear()
                myOdbcCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                myOdbcCommand.Parameters.AddWithValue("@TIPOELEMENTO", Tipo & "")
                myOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Codice & "")
                myOdbcCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                myOdbcCommand.ExecuteNonQuery()
            End If
            'Ripristino pagamenti Fin
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pfin", False) Then
                myQuery = "UPDATE an_enti_pfin"
                myQuery = myQuery & " SET PWUTENTE=?,"
                myQuery = myQuery & " PWDATA=CURRENT_TIMESTAMP,"
                myQuery = myQuery & " STATO=''"
                myQuery = myQuery & " WHERE STATO='S' AND TIPOELEMENTO=? AND ELEMENTO=? AND DITTA=?"
                myOdbcCommand.CommandText = myQuery
                myOdbcCommand.Parameters.Clear()
                myOdbcCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                myOdbcCommand.Parameters.AddWithValue("@TIPOELEMENTO", Tipo & "")
                myOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Codice & "")
                myOdbcCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                myOdbcCommand.ExecuteNonQuery()
            End If
            'Ripristino blocco pagamento
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_blk", False) Then
                myQuery = "UPDATE an_enti_blk"
                myQuery = myQuery & " SET PWUTENTE=?,"
                myQuery = myQuery & " PWDATA=CURRENT_TIMESTAMP,"
                myQuery = myQuery & " STATO=''"
                myQuery = myQuery & " WHERE STATO='S' AND TIPOELEMENTO=? AND ELEMENTO=? AND DITTA=?"
                myOdbcCommand.CommandText = myQuery
                myOdbcCommand.Parameters.Clear()
                myOdbcCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                myOdbcCommand.Parameters.AddWithValue("@TIPOELEMENTO", Tipo & "")
                myOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Codice & "")
                myOdbcCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                myOdbcCommand.ExecuteNonQuery()
            End If
            'Ripristino rag.paff
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rappf", False) Then
                myQuery = "UPDATE an_enti_rappf"
                myQuery = myQuery & " SET PWUTENTE=?,"
                myQuery = myQuery & " PWDATA=CURRENT_TIMESTAMP,"
                myQuery = myQuery & " STATO=''"
                myQuery = myQuery & " WHERE STATO='S' AND TIPOELEMENTO=? AND ELEMENTO=? AND DITTA=?"
                myOdbcCommand.CommandText = myQuery
                myOdbcCommand.Parameters.Clear()
                myOdbcCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                myOdbcCommand.Parameters.AddWithValue("@TIPOELEMENTO", Tipo & "")
                myOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Codice & "")
                myOdbcCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                myOdbcCommand.ExecuteNonQuery()
            End If

            'Rendi attivo anche l'utente abbinato
            myQuery = "SELECT CODICEUTENTE FROM an_utenti_leel WHERE CODICEELEMENTO=?"
            ' The linked login is looked up in the system database through DBsys and DBsysTran, so
            ' this step belongs to the caller's second transaction and not to the company one.
            myOdbcCommand = New OdbcCommand(myQuery, DBsys, DBsysTran)
            myOdbcCommand.Parameters.AddWithValue("@CODICEELEMENTO", Codice & "")
            ' When no row links this element to a user, ExecuteScalar returns Nothing, which VB
            ' compares as equal to "", so the user update is skipped.
            Dim codiceAbbinatoLogin As String = myOdbcCommand.ExecuteScalar
            If codiceAbbinatoLogin <> "" Then
                myQuery = "UPDATE an_utenti SET STATO='' WHERE CODICE=?"
                myOdbcCommand = New OdbcCommand(myQuery, DBsys, DBsysTran)
                myOdbcCommand.Parameters.AddWithValue("@CODICE", codiceAbbinatoLogin)
                myOdbcCommand.ExecuteNonQuery()
            End If

            ' Reaching this point means the an_enti row and the linked user, if any, were updated;
            ' the caller still has to commit.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Escapes a value for a single-quoted SQL literal by doubling each apostrophe, with Nothing
    ''' treated as empty; for example O'Neil becomes O''Neil, so the clause reads CODICE='O''Neil'.
    ''' </summary>
    Private Function ValoreSql(ByVal Valore As String) As String
        Return If(Valore, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Standalone deletion: it opens the company and archive databases, runs the transactional
    ''' overload inside one transaction on each, and commits both only if that overload reports
    ''' success.
    ''' </summary>
    Public Function EliminaElemento(ByVal Codice As String, ByVal Tipo As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBarchivio As New Odbc.OdbcConnection
        Dim DBarchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Both transactions are opened before any work, so a failure while opening the archive
            ' still leaves DBdataTran available to the Catch for rollback.
            DBdataTran = DBdata.BeginTransaction
            DBarchivio.ConnectionString = Login.DBArchivioString
            DBarchivio.Open()
            DBarchivioTran = DBarchivio.BeginTransaction

            ' A False result is turned into an exception so that the Catch rolls back both
            ' transactions.
            If Not EliminaElemento(DBdata, DBdataTran, DBarchivio, DBarchivioTran, Codice, Tipo) Then
                Throw New Exception("er_EliminaElemento_" & Codice)
            Else
                DBdataTran.Commit()
                ' DBdataTran is cleared right after its commit so that, if the archive commit then
                ' throws, the Catch does not try to roll back a transaction that is already
                ' committed.
                DBdataTran = Nothing
                DBarchivioTran.Commit()
                DBdata.Close()
                DBarchivio.Close()
                Return True
            End If

        Catch ex As Exception
            ' Each transaction is rolled back only if it was started and, for the company one, not
            ' already committed.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBarchivioTran IsNot Nothing Then DBarchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally closes any connection still open after an exception, including one that
            ' failed during commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBarchivio.State <> ConnectionState.Closed Then DBarchivio.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes an element inside the caller's transactions: first the an_enti row, then the rows in
    ''' each optional child table, linked files and attachments, HR data, and finally a refresh of
    ''' the supplier notification state. Any step that throws makes the whole call return False, and
    ''' the caller is expected to roll back.
    ''' </summary>
    Public Function EliminaElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Tipo As String) As Boolean
        Dim StrutturaClientiFornitori As FunzioniFattureFornitore
        Dim Campi As System.Collections.Specialized.StringCollection
        Dim Preseente As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            'Elimina i record nelle tabelle generali
            Campi = New System.Collections.Specialized.StringCollection
            ' The main row is matched for the current company or for an empty company, so an
            ' element shared by all companies is deleted too.
            Campi.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            Campi.Add("CODICE='" & ValoreSql(Codice) & "'")
            ' Exactly one an_enti row must be deleted. Zero rows (unknown code) or more than one
            ' row raise an error before any child table is touched.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti", Campi, True) <> 1 Then
                Throw New Exception("er_delete_an_enti")
            Else
                'enti_indi
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_indi", False) Then
                    ' After the delete, this counts any an_enti row that is still left for this
                    ' company and code, to decide whether the addresses belong to a record that
                    ' remains.
                    Dim myQuery As String = "SELECT COUNT(*) FROM an_enti WHERE DITTA=? AND CODICE=?"
                    Dim myCommand As OdbcCommand = New OdbcCommand(myQuery, DBdata, DBdataTran)
                    myCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    myCommand.Parameters.AddWithValue("@CODICE", Codice & "")
                    Dim contaRecord As Object = myCommand.ExecuteScalar

                    ' Addresses are deleted by default. A Nothing or DBNull count keeps that
                    ' default, and only a count above zero keeps them.
                    Preseente = True

                    If contaRecord IsNot Nothing AndAlso contaRecord IsNot DBNull.Value Then
                        If Integer.Parse(contaRecord) > 0 Then
                            'Nel caso in cui c'è nell'azienda solo il destinatario allora non comparia nella tabella enti quindi non esiste nessun oggetto al quale sono associati gli indirizzi da cancellare
                            Preseente = False
                        End If
                    End If

                    ' For example, a count of 0 leaves Preseente True and deletes the addresses,
                    ' while a count of 1 keeps them.
                    If Preseente = True Then
                        Campi = New System.Collections.Specialized.StringCollection
                        Campi.Add("DITTA='" & Login.Azienda & "'")
                        Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                        Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_indi", Campi, True)
                    End If
                End If

                'enti_cont
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_cont", False) Then
                    ' Cancello gli eventuali file allegati
                    Dim Lista_file As String = ""
                    Dim Lista_file_an_enti_cont As String = ""
                    ' Contacts are read before they are deleted, because their IMMAGINE column
                    ' holds the document codes of the attached files that must be removed
                    ' afterwards.
                    Dim myQuery As String = "SELECT CODICE,IMMAGINE FROM an_enti_cont WHERE DITTA=? AND ELEMENTO=? AND TIPOELEMENTO=?"
                    Dim myCommand As OdbcCommand = New OdbcCommand(myQuery, DBdata, DBdataTran)
                    myCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    myCommand.Parameters.AddWithValue("@ELEMENTO", Codice & "")
                    myCommand.Parameters.AddWithValue("@TIPOELEMENTO", Tipo & "")
                    ' The reader is closed before the delete runs on the same connection and
                    ' transaction.
                    Dim myReader As OdbcDataReader = myCommand.ExecuteReader

                    While myReader.Read
                        Lista_file_an_enti_cont = Lista_file_an_enti_cont & "'" & myReader("CODICE") & "',"
                        Lista_file = Lista_file & myReader("IMMAGINE") & ","
                    End While

                    myReader.Close()

                    ' The trailing comma is trimmed from the list built in the loop: IMMAGINE
                    ' values 12, 0 and 15 give "12,0,15," and then "12,0,15".
                    If Lista_file.EndsWith(",") Then Lista_file = Lista_file.Remove(Lista_file.Length - 1, 1)
                    If Lista_file_an_enti_cont.EndsWith(",") Then Lista_file_an_enti_cont = Lista_file_an_enti_cont.Remove(Lista_file_an_enti_cont.Length - 1, 1)
                    If Lista_file_an_enti_cont = "" Then Lista_file_an_enti_cont = "''"

                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                    Campi.Add("TIPOELEMENTO='" & ValoreSql(Tipo) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_cont", Campi, True)

                    'Cancello i file associati in doc_file
                    Dim Documentale As New FunzioniDocumentale(Login)
                    ' Split yields one entry per contact, and blank entries or "0" mean no file.
                    ' In the example, files 12 and 15 are removed and 0 is skipped. CLng throws on
                    ' a non-numeric code, which ends the whole deletion with False.
                    Dim listafile() As String = Lista_file.Split(",")
                    For Each CodiceF As String In listafile
                        If CodiceF.Trim <> "" AndAlso CodiceF <> "0" Then
                            ' EliminaFile receives neither the connection nor the transaction used
                            ' here. A False result aborts the deletion.
                            If Not Documentale.EliminaFile(CLng(CodiceF)) Then Throw New Exception("er_eliminaelemento")
                        End If
                    Next
                End If

                'enti_pfin
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pfin", False) Then
                    ' The following child tables are deleted with the same filter on company,
                    ' element code and element type, and their row counts are not checked, so an
                    ' element with no rows in them is fine.
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                    Campi.Add("TIPOELEMENTO='" & ValoreSql(Tipo) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_pfin", Campi, True)
                End If

                'enti_blk
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_blk", False) Then
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                    Campi.Add("TIPOELEMENTO='" & ValoreSql(Tipo) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_blk", Campi, True)
                End If

                'enti_rappf
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rappf", False) Then
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                    Campi.Add("TIPOELEMENTO='" & ValoreSql(Tipo) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_rappf", Campi, True)
                End If

                'Enti_dicesen 
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_dicesen", False) Then
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                    Campi.Add("TIPOELEMENTO='" & ValoreSql(Tipo) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_dicesen", Campi, True)
                End If

                'Enti_esenconai
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_esenconai", False) Then
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                    Campi.Add("TIPOELEMENTO='" & ValoreSql(Tipo) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_esenconai", Campi, True)
                End If

                'Enti_pagg
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pagg", False) Then
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("ELEMENTO='" & ValoreSql(Codice) & "'")
                    Campi.Add("TIPOELEMENTO='" & ValoreSql(Tipo) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_pagg", Campi, True)
                End If

                'Enti_pa
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pa", False) Then
                    ' an_enti_pa is keyed by CODICE and an_enti_note by CODICEELEMENTO, without
                    ' the element type.
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("CODICE='" & ValoreSql(Codice) & "'")
                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_pa", Campi, True)
                End If

                'enti_note
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_note", False) Then
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("DITTA='" & Login.Azienda & "'")
                    Campi.Add("CODICEELEMENTO='" & ValoreSql(Codice) & "'")

                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_note", Campi, True)
                End If

                'enti_all
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_all", False) Then
                    ' Attachment keys are matched for the current company, an empty company or a
                    ' NULL company. They are collected into a list first so that the reader is
                    ' closed before EliminaAllegato issues its own commands on the same
                    ' connection.
                    Dim listaCodAllegati As New ArrayList
                    Dim query As String = "SELECT CHIAVE FROM an_enti_all WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CODICEELEMENTO=? AND TIPOELEMENTO=?"
                    Dim cmd As OdbcCommand = New OdbcCommand(query, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmd.Parameters.AddWithValue("@CODICEELEMENTO", Codice & "")
                    cmd.Parameters.AddWithValue("@TIPOELEMENTO", Tipo & "")
                    Dim reader As OdbcDataReader = cmd.ExecuteReader
                    While reader.Read
                        listaCodAllegati.Add(reader("CHIAVE"))
                    End While
                    reader.Close()

                    ' Each CHIAVE is converted to Integer by the For Each. Each attachment is
                    ' removed through EliminaAllegato with both the company and archive
                    ' transactions, and its return value is not checked.
                    For Each codAllegato As Integer In listaCodAllegati
                        EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, codAllegato)
                    Next
                End If

                'Elimina i record nelle tabelle di clientifornitori
                'an_enti_rinv
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rinv", False) Then
                    ' an_enti_rinv and an_enti_rimp, like an_enti, also accept rows with an empty
                    ' company.
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
                    Campi.Add("CODICEELEMENTO='" & ValoreSql(Codice) & "'")

                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_rinv", Campi, True)
                End If

                'Elimina i record nelle tabelle di clientifornitori
                'an_enti_rimp
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rimp", False) Then
                    Campi = New System.Collections.Specialized.StringCollection
                    Campi.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
                    Campi.Add("CODICEELEMENTO='" & ValoreSql(Codice) & "'")

                    Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_rimp", Campi, True)
                End If

                'Elimina i record presenti in an_enti_hr
                If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_hr", False) Then
                    ' HR data is removed only when at least one an_enti_hr row references the
                    ' element. A failure in EliminaDatiHr aborts the deletion.
                    Dim myQuery As String = "SELECT COUNT(*) from an_enti_hr where ELEMENTO=?"
                    Dim myOdbcCommand As OdbcCommand = New OdbcCommand(myQuery, DBdata, DBdataTran)
                    myOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Codice & "")
                    Dim conta As String = myOdbcCommand.ExecuteScalar & ""

                    ' The scalar is concatenated with "" to get a string, trimmed, and parsed as
                    ' an integer; a count of 0 skips the HR step.
                    If Integer.Parse(If(conta, "").Trim) > 0 Then
                        If Not EliminaDatiHr(DBdata, DBdataTran, Codice) Then Throw New Exception("Er_EliminaDatiHR_ELEMENTO_" & Codice)
                    End If
                End If

                ' Runs last, after all deletions, so that it sees the reduced set of suppliers
                ' within the same transaction. A False result makes the whole deletion fail.
                StrutturaClientiFornitori = New FunzioniFattureFornitore(Login)
                If Not StrutturaClientiFornitori.AggiornaStatoNotificaConFornitoriPresenti(DBdata, DBdataTran) Then Throw New Exception("er_AggiornaStatoNotificaConFornitoriPresenti")

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own company connection without a transaction, computes the class by element code,
    ''' and closes the connection. An empty string is a valid result meaning no class was found,
    ''' while Nothing signals an error.
    ''' </summary>
    Public Function CalcolaClasseISIC(ByVal CodiceElemento As String) As String
        Dim DbDataTmp As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DbDataTmp.Open()
            Dim ClasseISIC As String = CalcolaClasseISIC(DbDataTmp, Nothing, CodiceElemento)
            ' Only Nothing is treated as failure; an empty class passes through unchanged.
            If ClasseISIC Is Nothing Then Throw New Exception("er_CalcolaClasseISIC_" & CodiceElemento)
            DbDataTmp.Close()
            Return ClasseISIC
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbDataTmp.State <> ConnectionState.Closed Then DbDataTmp.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on a connection supplied by the caller, with no transaction.
    ''' </summary>
    Public Function CalcolaClasseISIC(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceElemento As String) As String
        Try
            Return CalcolaClasseISIC(DBData, Nothing, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the element without addresses and then resolves its class from the loaded record.
    ''' </summary>
    Public Function CalcolaClasseISIC(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String) As String
        Try
            Dim ObjElem As AnagraficaElementi = PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceElemento, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An empty Codice on the loaded record means the code was not found, which is reported
            ' as Nothing.
            If ObjElem.Codice.IsEmpty Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)
            Return CalcolaClasseISIC(DBData, DBDataTran, ObjElem)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as the code-based wrapper, but starts from a record the caller has already loaded, so
    ''' no initial lookup is needed.
    ''' </summary>
    Public Function CalcolaClasseISIC(ByVal ObjElem As AnagraficaElementi) As String
        Dim DbDataTmp As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DbDataTmp.Open()
            Dim ClasseISIC As String = CalcolaClasseISIC(DbDataTmp, Nothing, ObjElem)
            If ClasseISIC Is Nothing Then Throw New Exception("er_CalcolaClasseISIC_" & ObjElem.Codice)
            DbDataTmp.Close()
            Return ClasseISIC
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbDataTmp.State <> ConnectionState.Closed Then DbDataTmp.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection with no transaction, for an already loaded record.
    ''' </summary>
    Public Function CalcolaClasseISIC(ByRef DBData As Odbc.OdbcConnection, ByVal ObjElem As AnagraficaElementi) As String
        Try
            Return CalcolaClasseISIC(DBData, Nothing, ObjElem)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the ISIC class by priority: the element's own class first; otherwise, for a CLIENTE
    ''' that is not its own billing client, the billing client's class; otherwise the class reached
    ''' through Associazione, and only when Associazione is empty, the class reached through
    ''' Consorzio. Each chain goes at most two levels up. If nothing is found, the result is "". For
    ''' example, element A with Associazione=G, where G has no class and Associazione=H, and H has
    ''' class X, gives X. If H has no class either, the result is "".
    ''' </summary>
    Public Function CalcolaClasseISIC(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ObjElem As AnagraficaElementi) As String
        Try
            Dim ClasseISIC As String = ""

            ' A class stored on the element itself always wins, whatever its type or links.
            If ObjElem.ClasseISIC.IsNotEmpty Then
                ClasseISIC = ObjElem.ClasseISIC
            Else
                ' The billing-client branch restarts the whole resolution from the billing
                ' client's own record by reloading it by code, so that record's own class and
                ' links decide the result.
                If ObjElem.Tipo = "CLIENTE" AndAlso ObjElem.Codice <> ObjElem.ClienteFatturazione Then
                    'Il cliente passato non è ClienteFatturazione quindi giro sull'effettivo Cliente di Fatturazione
                    Return CalcolaClasseISIC(DBData, DBDataTran, ObjElem.ClienteFatturazione)
                ElseIf ObjElem.Associazione.IsNotEmpty Then
                    'L'elemento è associato ad un gruppo di imprese, quindi la classe ISIC è assegnata via
                    'an_enti.associazione e non via sottopagina enti_classifiche
                    Dim ObjMacroElem As AnagraficaElementi = PrelevaAnagraficaElementi(DBData, DBDataTran, ObjElem.Associazione, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    ' A missing association record is an error and gives Nothing, not an empty
                    ' class.
                    If If(ObjMacroElem.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_Associazione_" & ObjElem.Associazione)

                    ' The association's own class is used first. The second level is tried only if
                    ' the association points to a different element, which avoids reloading the
                    ' same record when it refers to itself.
                    If ObjMacroElem.ClasseISIC.IsNotEmpty Then
                        ClasseISIC = ObjMacroElem.ClasseISIC
                    ElseIf ObjMacroElem.Associazione <> "" AndAlso ObjMacroElem.Associazione <> ObjMacroElem.Codice Then
                        'Non ho trovato la classe ISIC nella gerarachi con l'associazione di an_enti quindi controllo la gerarchia con il consorzio
                        'del macroelemento
                        Dim ObjMacroMacroElem As AnagraficaElementi = PrelevaAnagraficaElementi(DBData, DBDataTran, ObjMacroElem.Associazione, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        ' The chain stops at the second level: if the association's association
                        ' has no class, ClasseISIC stays "".
                        If If(ObjMacroMacroElem.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_MacroAssociazione_" & ObjMacroElem.Associazione)
                        If ObjMacroMacroElem.ClasseISIC.IsNotEmpty Then ClasseISIC = ObjMacroMacroElem.ClasseISIC
                    End If

                ElseIf ObjElem.Consorzio.IsNotEmpty Then
                    'L'elemento è associato ad un consorzio/reti di imprese, quindi la classe ISIC è assegnata via
                    'an_enti.Consorzio e non via sottopagine classifiche

                    'Carico l'object del consorzio
                    Dim ObjMacroElem As AnagraficaElementi = PrelevaAnagraficaElementi(DBData, DBDataTran, ObjElem.Consorzio, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    ' Same rules as the association branch, applied to the Consorzio links.
                    If If(ObjMacroElem.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_Consorzio_" & ObjElem.Consorzio)

                    If ObjMacroElem.ClasseISIC.IsNotEmpty Then
                        ClasseISIC = ObjMacroElem.ClasseISIC
                    ElseIf ObjMacroElem.Consorzio <> "" AndAlso ObjMacroElem.Consorzio <> ObjMacroElem.Codice Then
                        'Non ho trovato la classe ISIC nella gerarachi con il consorzio di an_enti quindi controllo la gerarchia con il consorzio
                        'del consorzio
                        Dim ObjMacroMacroElem As AnagraficaElementi = PrelevaAnagraficaElementi(DBData, DBDataTran, ObjMacroElem.Consorzio, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        If If(ObjMacroMacroElem.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_MacroConsorzio_" & ObjMacroElem.Consorzio)
                        If ObjMacroMacroElem.ClasseISIC.IsNotEmpty Then ClasseISIC = ObjMacroMacroElem.ClasseISIC
                    End If

                End If
            End If

            ' Returns "" when no level in the hierarchy has a class; Nothing is returned only
            ' through the Catch.
            Return ClasseISIC
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own company connection without a transaction and delegates to the transactional
    ''' overload. A Nothing list is turned into an exception that is logged, so callers get Nothing
    ''' on error and a list otherwise.
    ''' </summary>
    Public Function CalcolaElementiInClasseISIC(ByVal TipoElemento As String, ByVal ClasseISIC As String, ByVal SoloFatturazione As Boolean, ByVal ListaElementiEsclusi As List(Of String)) As List(Of String)
        Dim DbDataTmp As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DbDataTmp.Open()
            Dim ListaElemInClasseIsic As List(Of String) = CalcolaElementiInClasseISIC(DbDataTmp, Nothing, TipoElemento, ClasseISIC, SoloFatturazione, ListaElementiEsclusi)
            If ListaElemInClasseIsic Is Nothing Then Throw New Exception("er_CalcolaElementiInClasseISIC_" & TipoElemento & "_" & ClasseISIC)
            DbDataTmp.Close()
            Return ListaElemInClasseIsic
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbDataTmp.State <> ConnectionState.Closed Then DbDataTmp.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection with no transaction and returns the result of the transactional
    ''' overload as it is.
    ''' </summary>
    Public Function CalcolaElementiInClasseISIC(ByRef DBData As Odbc.OdbcConnection, ByVal TipoElemento As String, ByVal ClasseISIC As String, ByVal SoloFatturazione As Boolean, ByVal ListaElementiEsclusi As List(Of String)) As List(Of String)
        Try
            Return CalcolaElementiInClasseISIC(DBData, Nothing, TipoElemento, ClasseISIC, SoloFatturazione, ListaElementiEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

End Class
