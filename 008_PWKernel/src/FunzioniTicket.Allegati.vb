' Manages ticket attachments: editing an attachment row together with its document attributes,
' deleting an attachment and removing every reference to it, copying an attachment onto another
' ticket, and building a zip of a ticket's attachments. Overloads without connection parameters
' open the company and archive connections from Login, start transactions and delegate to the
' overload that takes connections and transactions. They commit on success and roll back on
' failure. The inner overloads signal errors by throwing coded message strings, which they catch
' locally, log with Utility.LogRecord and turn into False, -1 or "". Their callers must therefore
' check the result and roll back the transactions they own. When UsaDittaNuovo is set, every
' statement here only touches rows whose DITTA is NULL, empty or equal to Login.Azienda.
Imports System.Linq
Imports System.Xml.Serialization
Imports System.Data.Odbc
Imports System.IO
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

#Region "   Allegati"

    ''' <summary>
    ''' Aggiorna allegato ticket.
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave ticket.</param>
    ''' <param name="ChiaveAllegato">Chiave allegato.</param>
    ''' <param name="ChiaveDocumento">Chiave documento.</param>
    ''' <param name="DescrizioneAllegato">Descrizione allegato.</param>
    ''' <param name="NumeroDocumento">Numero documento.</param>
    ''' <param name="DataDocumento">Data documento.</param>
    ''' <param name="TipoDocumento">Tipo documento.</param>
    ''' <returns>Esito dell' operazione.</returns>
    ''' <remarks>
    ''' Tabelle utilizzate:
    ''' <list type="bullet">
    '''     <item>DT_TICKET_ALL</item>
    ''' </list></remarks>
    Public Function ModificaAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean

        ' Runs entirely inside the caller's transaction. On False nothing is rolled back here, so
        ' the caller must roll back to undo a partial update.
        Try

            'Verifico l'esistenza della testata
            If RecuperaTicket(DBdata, DBdataTran, ChiaveTicket).Chiave <= 0 Then
                ' A ticket whose Chiave is zero or less is treated as not found, and the
                ' attachment is left untouched.
                Throw New Exception("er_TestataTicket")
            End If

            ' ModificaRigaAllegatoTicket takes Tipo before Numero and Data, so the arguments are
            ' reordered here relative to this method's own parameter list.
            If Not ModificaRigaAllegatoTicket(DBdata, DBdataTran, ChiaveAllegato, ChiaveTicket, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True

        Catch ex As Exception
            ' The error is only logged with the current user; no rollback happens here.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica i dati della riga degli allegati ticket.
    ''' </summary>
    ''' <param name="ChiaveAllegato">Chiave allegato.</param>
    ''' <param name="ChiaveTicket">Chiave ticket.</param>
    ''' <param name="ChiaveDocumento">Chiave documento.</param>
    ''' <param name="Descrizione">Descrizione riga allegato ticket.</param>
    ''' <param name="Tipo">Tipo riga ticket.</param>
    ''' <param name="Numero">Numero allegato ticket.</param>
    ''' <param name="Data">Data allegato ticket.</param>
    ''' <returns>Esito dell' operazione.</returns>
    ''' <remarks>
    ''' Tabelle utilizzate:
    '''    <list type="bullet">
    '''        <item>DT_TICKET_ALL</item>
    '''    </list>
    ''' </remarks>
    Public Function ModificaRigaAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveTicket As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean

        Try

            ' Built on the same Login. It is used after the row update to keep the archived
            ' document's attributes in step with the attachment row.
            Dim PWDocFunctions As New FunzioniDocumentale(Login)

            'Variabili
            Dim sql As String = ""
            Dim cmd As OdbcCommand

            'Update
            sql = "UPDATE dt_ticket_all SET" & _
            " PWDATA=CURRENT_TIMESTAMP," & _
            " PWUTENTE='" & Login.Utente & "'," & _
            " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "'," & _
            " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), MatchType.DoppieVirgolette) & "'," & _
            " TIPODOCUMENTO=?" & _
            " WHERE CHIAVE = " & ChiaveAllegato

            If UsaDittaNuovo Then sql = sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' The description is embedded in the SQL text after Utility.ValidateString with
            ' DoppieVirgolette, and Nothing becomes "". Only the document type goes through a
            ' parameter.
            cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            ' ODBC binds "?" markers by position, so this single parameter fills TIPODOCUMENTO
            ' whatever name it is given. A Nothing type is stored as "".
            cmd.Parameters.AddWithValue("TIPODOCUMENTO", If(Tipo, ""))
            ' Exactly one row must change. A wrong key, a row of another company, or a key
            ' matching several rows all count as failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificarigaallegato")

            ' The same type, number, date and description are written to the document, so the row
            ' and its document agree. If this fails, the row UPDATE above is still pending in the
            ' caller's transaction.
            If Not PWDocFunctions.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) Then
                Throw New Exception("er_modificadocumentoallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On any failure the caller gets False and must roll back the shared transaction.
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Elimina un allegato ticket.
    ''' </summary>
    ''' <param name="Chiave">Chiave allegato.</param>
    ''' <param name="ChiaveDocEliminato">Se l’allegato viene eliminato a seguito dell’eliminazione di un documento, specificare la chiave del documento cancellato, in modo da evitare la cancellazione del documento stesso.</param>
    ''' <returns>Esito dell’operazione.</returns>
    ''' <remarks>
    ''' Tabelle utilizzate:
    ''' <list type="bullet">
    '''    <item>DT_TICKET_DETT</item>
    '''    <item>DT_TICKET_ATT</item>
    '''    <item>DT_TICKET_ALL</item>
    ''' </list>
    ''' </remarks>
    Public Function EliminaAllegatoTicket(ByVal Chiave As String, Optional ChiaveDocEliminato As Integer = 0) As Boolean
        ' Owns both connections and both transactions, so a failed deletion can be undone across
        ' the company and archive databases together.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArch As New OdbcConnection
        Dim DBArchTran As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            DBArch.ConnectionString = Login.DBArchivioString
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction

            ' A False from the inner overload becomes an exception, which sends control to the
            ' rollback below.
            If Not EliminaAllegatoTicket(DBAzienda, DBAziendaTran, DBArch, DBArchTran, Chiave, ChiaveDocEliminato) Then Throw New Exception("er_EliminaAllegato")

            DBAziendaTran.Commit()
            ' Clearing the company transaction after its commit keeps the Catch from rolling back
            ' an already committed transaction if the archive commit then throws. The two commits
            ' are separate operations.
            DBAziendaTran = Nothing
            DBArchTran.Commit()

            DBAzienda.Close()
            DBArch.Close()
            Return True
        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path, including when Open or BeginTransaction threw, and closes
            ' whichever connection is still open.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
    End Function
    ''' <summary>
    ''' Steps run in this order: validate the key, load the attachment, delete its row, delete its
    ''' document unless that document is the one already being removed, zero CHIAVEALLEGATO on
    ''' activities, strip the key from detail attachment lists, and delete details left with
    ''' nothing. All of this runs in the caller's transactions.
    ''' </summary>
    Public Function EliminaAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal Chiave As String, Optional ChiaveDocEliminato As Integer = 0) As Boolean
        Try
            Dim ChiaveNumerica As Integer
            ' NumberStyles.Integer allows surrounding whitespace and a sign, so " +7" parses to 7.
            ' Text that is not a number fails at once.
            If Not Integer.TryParse(Chiave, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ChiaveNumerica) Then
                Throw New Exception("er_Allegato_" & Chiave)
            End If
            ' The key is rewritten in canonical form because it is concatenated into SQL and LIKE
            ' patterns below. For example, "007" becomes "7" and so matches list entries stored as
            ' "7".
            Chiave = ChiaveNumerica.ToString(Globalization.CultureInfo.InvariantCulture)

            Dim Allegato As AllegatoTicket = RecuperaAllegatoTicket(DBdata, DBdataTran, Chiave)
            ' The attachment is read before its row is deleted, because its CodiceDocumento is
            ' still needed for the document deletion below.
            If Allegato.Chiave <= 0 Then
                Throw New Exception("er_Allegato_" & Chiave)
            End If

            'Elimino l'allegato
            Dim LstWhere As New StringCollection
            LstWhere.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then LstWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            ' Nothing deleted counts as failure. This filter matches the current company or an
            ' empty or NULL DITTA.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_all", LstWhere, True) <= 0 Then
                Throw New Exception("er_delete_dt_ticket_all_" & Chiave)
            End If


            'Verifico se il documento è sotto gestione documentale e inoltre se è la chiave da eliminare sui dati della tabella allegati   
            If ChiaveDocEliminato = 0 OrElse (Allegato.CodiceDocumento <> ChiaveDocEliminato) Then
                ' The document is deleted unless the caller passed its key as ChiaveDocEliminato.
                ' With ChiaveDocEliminato=55 and CodiceDocumento=55 the file is kept; with 0 it is
                ' always deleted.
                Dim PWDocFunc As New FunzioniDocumentale(Login)
                ' EliminaFile receives both connections and transactions, so the file removal is
                ' committed or rolled back with the rest.
                If Not PWDocFunc.EliminaFile(DBdata, DBdataTran, DBArch, DBArchTran, Allegato.CodiceDocumento) Then
                    Throw New Exception("er_EliminaFile_" & Allegato.CodiceDocumento)
                End If
            End If

            '--------------------------------------------------------------------------------------------------------
            'Update Chiave Allegato su Attività
            '--------------------------------------------------------------------------------------------------------
            Dim sql As String = ""
            Dim cmd As OdbcCommand
            ' Activities that pointed to this attachment are unlinked by setting CHIAVEALLEGATO to
            ' 0 rather than being deleted.
            sql = "UPDATE dt_ticket_att SET"
            sql = sql & " PWDATA=CURRENT_TIMESTAMP,"
            sql = sql & " PWUTENTE='" & Login.Utente & "',"
            sql = sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sql = sql & " CHIAVEALLEGATO=0"
            sql = sql & " WHERE CHIAVEALLEGATO = " & Chiave

            If UsaDittaNuovo Then sql = sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Zero affected rows is accepted, because an attachment need not be referenced by any
            ' activity.
            If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_UpdateChiaveAllegatoAttivita")
            '--------------------------------------------------------------------------------------------------------

            'Pulisco le chiavi allegati all' interno del dettaglio
            sql = "SELECT CHIAVE, CHIAVIALLEGATI "
            sql = sql & " FROM dt_ticket_dett  "
            ' The four patterns match the key as the only, last, first or middle entry of a
            ' comma-separated list. For Chiave 7 they are "7", "%,7", "7,%" and "%,7,%", which do
            ' not match lists such as "17,3" or "3,70".
            sql = sql & " WHERE (CHIAVIALLEGATI LIKE '" & Chiave & "'"
            sql = sql & " OR CHIAVIALLEGATI LIKE '%," & Chiave & "'"
            sql = sql & " OR CHIAVIALLEGATI LIKE '" & Chiave & ",%'"
            sql = sql & " OR CHIAVIALLEGATI LIKE '%," & Chiave & ",%')"
            ' Only details whose STATO is empty or NULL are cleaned.
            sql = sql & " AND (STATO='' OR STATO IS NULL)"
            If UsaDittaNuovo Then sql = sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            '--------------------------------------------------------------------------------------------------------

            Dim drDettaglio As IEnumerator
            Dim Attivita As AttivitaTicket
            Dim ArrAttivita As New ArrayList
            ' Maps each matching detail CHIAVE to its original CHIAVIALLEGATI text, so each detail
            ' is rewritten once.
            Dim DictElementoToUpdate As New Hashtable
            Dim StrAllCottimoAtt As String = ""

            drDettaglio = Utility.GetIEnumerator(DBdata, DBdataTran, sql, Nothing)

            Attivita = Nothing

            'Leggo tutti gli allegati
            While drDettaglio.MoveNext
                If (drDettaglio.Current("CHIAVE") & "").Trim <> "" Then
                    ' Integer.Parse throws on a non-numeric CHIAVE, and that aborts the whole
                    ' deletion through the Catch.
                    If Integer.Parse((drDettaglio.Current("CHIAVE") & "").Trim) > 0 Then

                        If (drDettaglio.Current("CHIAVIALLEGATI") & "").Trim <> "" Then

                            '--------------------------------------------------------------------------------------------------------
                            'preparo il nuovo array dell' allegato senza considerare quello da eliminare.
                            '--------------------------------------------------------------------------------------------------------
                            For Each ChiaveSottoscortaVoceRif As String In (drDettaglio.Current("CHIAVIALLEGATI") & "").Trim.Split(",")
                                If (ChiaveSottoscortaVoceRif & "").Trim <> "" Then
                                    If Integer.Parse((ChiaveSottoscortaVoceRif & "").Trim) > 0 Then
                                        ' Each entry is parsed and compared numerically with
                                        ' Chiave, which confirms the LIKE match. A non-numeric
                                        ' entry makes Integer.Parse throw.
                                        If Integer.Parse((ChiaveSottoscortaVoceRif & "").Trim) = Chiave Then
                                            ' ContainsKey keeps a list such as "7,7" from adding
                                            ' the same detail twice, which would make
                                            ' Hashtable.Add throw.
                                            If Not DictElementoToUpdate.ContainsKey(Integer.Parse((drDettaglio.Current("CHIAVE") & "").Trim)) Then DictElementoToUpdate.Add(Integer.Parse((drDettaglio.Current("CHIAVE") & "").Trim), (drDettaglio.Current("CHIAVIALLEGATI") & "").Trim)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End While

            '--------------------------------------------------------------------------------------------------------
            'Scandisco gli elementi da modificare (Dettaglio)
            '--------------------------------------------------------------------------------------------------------

            Dim IsRigaDaEliminareDettaglio As Boolean = False
            Dim Dettaglio As Dettaglio = Nothing

            'Elimino il riferimento allegato dal dettaglio e cancello le righe senza descrizione.
            For Each KeyAllegato As DictionaryEntry In DictElementoToUpdate
                ' Reset for each detail, so a deletion decision never carries over from the
                ' previous entry.
                IsRigaDaEliminareDettaglio = False

                If (DictElementoToUpdate.Item(KeyAllegato.Key) & "").Trim <> "" Then
                    StrAllCottimoAtt = ""
                    ' Rebuilds the list without Chiave and without blank or non-positive entries,
                    ' keeping the kept entries as written. For Chiave 7, "3,7,12" becomes "3,12,"
                    ' and then "3,12", while "7" becomes "".
                    For Each ChiaveSottoscortaVoceRif As String In (DictElementoToUpdate.Item(KeyAllegato.Key) & "").Trim.Split(",")
                        If (ChiaveSottoscortaVoceRif & "").Trim <> "" Then
                            If Integer.Parse((ChiaveSottoscortaVoceRif & "").Trim) > 0 Then
                                If Integer.Parse((ChiaveSottoscortaVoceRif & "").Trim) <> Chiave Then
                                    StrAllCottimoAtt = StrAllCottimoAtt & ChiaveSottoscortaVoceRif & ","
                                End If
                            End If
                        End If
                    Next
                    ' Drops the trailing comma left by the loop, which appends one after every
                    ' kept entry.
                    StrAllCottimoAtt = StrAllCottimoAtt.TrimEnd(",")

                    'Update dell' allegato sul dettaglio
                    sql = "UPDATE dt_ticket_dett SET" & _
                    " PWDATA=CURRENT_TIMESTAMP," & _
                    " PWUTENTE='" & Login.Utente & "'," & _
                    " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "'," & _
                    " CHIAVIALLEGATI= '" & StrAllCottimoAtt & "'" & _
                    " WHERE CHIAVE = " & KeyAllegato.Key

                    If UsaDittaNuovo Then sql = sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

                    cmd = New OdbcCommand(sql, DBdata, DBdataTran)
                    ' Zero affected rows is not treated as failure here.
                    If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_UpdateStrChiaviAllegatiDettaglio")
                    ' A list that is now empty makes the detail a candidate for deletion. It is
                    ' actually deleted only if the checks below also pass.
                    If (StrAllCottimoAtt & "").Trim = "" Then
                        IsRigaDaEliminareDettaglio = True
                    End If
                Else
                    IsRigaDaEliminareDettaglio = True

                End If

                If IsRigaDaEliminareDettaglio Then
                    'Recupero il dataset del dettaglio
                    Dettaglio = RecuperaDettaglio(DBdata, DBdataTran, "dt_ticket_dett", KeyAllegato.Key)
                    If Dettaglio.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaDettaglio_" & KeyAllegato.Key)
                    End If

                    ' The detail is removed only when it has no attachments left and its
                    ' DescrizioniInLingua collection is present and empty. A Nothing collection
                    ' keeps the row.
                    If Dettaglio.DescrizioniInLingua IsNot Nothing AndAlso Dettaglio.DescrizioniInLingua.Count = 0 AndAlso (Dettaglio.ChiaviAllegati & "").Trim = "" Then
                        If Not EliminaDettaglio(DBdata, DBdataTran, DBArch, DBArchTran, "dt_ticket_dett", Dettaglio.Chiave, 0) Then
                            Throw New Exception("er_EliminaDettaglio_" & Dettaglio.Chiave)
                        End If
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Partial changes remain in the caller's transactions. The outer overload rolls them
            ' back when it receives False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copia allegato ticket.
    ''' </summary>
    ''' <param name="ChiaveAllegato">Chiave allegato.</param>
    ''' <param name="ChiaveTicketDestinazione">Chiave ticket in cui copiare l' allegato.</param>
    ''' <returns>Numero del record in caso di successo altrimenti -1.</returns>
    ''' <remarks></remarks>
    Public Function CopiaAllegatoTicket(ByVal ChiaveAllegato As Integer, ByVal ChiaveTicketDestinazione As Integer) As Integer
        ' Returns the value from InserisciRigaAllegatoTicket on success and -1 on any failure,
        ' after both transactions are rolled back.
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
        Dim DBAziendaTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            'Apro la connessione
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            'Eseguo la copia dell'allegato
            Dim NumRecord As Integer = CopiaAllegatoTicket(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, ChiaveAllegato, ChiaveTicketDestinazione)

            ' A zero or negative result becomes an exception, so both transactions are rolled back
            ' together.
            If NumRecord <= 0 Then Throw New Exception("er_InserisciAllegatoTicket")

            DBAziendaTran.Commit()
            ' Cleared for the same reason as in the outer delete: a failure on the archive commit
            ' must not roll back the committed company transaction.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()

            DBAzienda.Close()
            DBArchivio.Close()

            Return NumRecord

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the company transaction, but the archive transaction is opened and committed
    ''' here. The archive write is therefore already committed when the caller decides to commit or
    ''' roll back the company side.
    ''' </summary>
    Public Function CopiaAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveTicketDestinazione As Integer) As Integer
        Dim DBArchivio As New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            'Apro la connessione
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            'Eseguo la copia dell'allegato 
            Dim NumRecord As Integer = CopiaAllegatoTicket(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveAllegato, ChiaveTicketDestinazione)

            ' A result of zero or less rolls back only the archive transaction; the company side
            ' is left to the caller.
            If NumRecord <= 0 Then Throw New Exception("er_InserisciAllegatoTicket")

            DBArchivioTran.Commit()

            DBArchivio.Close()

            Return NumRecord
        Catch ex As Exception
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Copies the document file into the archive as a new document linked to the destination ticket
    ''' under CodContatoreTicket. It then inserts a new attachment row pointing to that document and
    ''' returns that insert's result.
    ''' </summary>
    Public Function CopiaAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveTicketDestinazione As Integer) As Integer
        Try

            'Cerco la ticket destinazione
            If RecuperaTicket(DBdata, DBdataTran, ChiaveTicketDestinazione).Chiave <= 0 Then
                Throw New Exception("er_TestataTicket")
            End If

            Dim Allegato As AllegatoTicket = RecuperaAllegatoTicket(DBdata, DBdataTran, ChiaveAllegato)
            ' An attachment whose Chiave is zero or less is treated as missing.
            If Allegato.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAllegatoTicket_" & ChiaveAllegato)
            End If

            Dim DocFunctions As New FunzioniDocumentale(Login)
            Dim Documento As FunzioniDocumentale.DocumentProperty
            Documento = DocFunctions.ProprietaDocumento(DBdata, DBdataTran, Allegato.CodiceDocumento)

            Dim StrNomeFileDaDocumento As String = ""
            ' Appending "" turns a Nothing path into "", so the blank check below covers both
            ' cases.
            Dim strFileToCopy As String = DocFunctions.RecuperaFileFromPWArchivio(DBdata, DBdataTran, Documento.Codice) & ""
            If strFileToCopy.Trim = "" Then
                Throw New Exception("er_RecuperaFileFromPWArchivio_" & Documento.Codice)
            End If

            StrNomeFileDaDocumento = strFileToCopy
            ' Takes the extension including the dot. For example, "C:\x\doc.pdf" gives ".pdf", and
            ' the dot is stripped when passed to SalvaFile. A path without "." gives an empty
            ' extension.
            Dim StrEstensioneFile As String = If(StrNomeFileDaDocumento.LastIndexOf(".") >= 0, StrNomeFileDaDocumento.Substring(StrNomeFileDaDocumento.LastIndexOf("."), StrNomeFileDaDocumento.Length - StrNomeFileDaDocumento.LastIndexOf(".")), "")

            ' Keeps the text after the last backslash. "C:\x\doc.pdf" gives "doc.pdf", and a path
            ' without a backslash gives LastIndexOf -1 + 1 = 0, which keeps the whole string.
            Dim StrNomeFileAttach As String = StrNomeFileDaDocumento.ToString.Substring(StrNomeFileDaDocumento.LastIndexOf("\") + 1)

            ' Used as the stored description when the source document has a blank description.
            Dim StrNomeFileDaInserire As String = "Allegato Ticket"
            If ((Documento.Descrizione & "").Trim <> "") Then
                StrNomeFileDaInserire = Documento.Descrizione
            End If

            ' The copy keeps the source document's type, number and date, and passes the extension
            ' without its dot. A returned key of 0 means the save failed.
            Dim Ris As Long = DocFunctions.SalvaFile(DBdata, DBdataTran, DBArch, DBArchTran, StrNomeFileAttach, StrNomeFileDaDocumento, Nothing, StrNomeFileDaInserire, Documento.TipoDocumento, Documento.Numero, CodContatoreTicket, ChiaveTicketDestinazione, Login.Utente, 0, StrEstensioneFile.Replace(".", ""), Documento.Data, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If Ris = 0 Then Throw New Exception("er_SalvaFile")
            ' The new row takes the source attachment's own Descrizione and links to the new
            ' document key Ris, not to the original document.
            Dim NumRecord As Integer = InserisciRigaAllegatoTicket(DBdata, DBdataTran, ChiaveTicketDestinazione, Ris, Allegato.Descrizione, Documento.TipoDocumento)
            If NumRecord <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If

            Return NumRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Genera il file .zip con gli allegati del ticket.
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave ticket.</param>
    ''' <param name="ChiaveModelloTicket">Chiave modello ticket.</param>
    ''' <returns>File .zip con gli allegati del ticket.</returns>
    ''' <remarks></remarks>
    Public Function GeneraZipAllegatiTicket(ByVal ChiaveTicket As Integer, ByVal ChiaveModelloTicket As Integer) As String
        ' Opens only the company connection, without a transaction. It returns the generated file
        ' name, or "" when anything fails.
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
        Try

            'Apro la connessione
            DBAzienda.Open()

            ' Delegates to the overload that takes the open connection. The connection is closed
            ' here on success and in Finally otherwise.
            Dim FileName As String = GeneraZipAllegatiTicket(DBAzienda, ChiaveTicket, ChiaveModelloTicket)

            DBAzienda.Close()

            Return FileName

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

#End Region


End Class
