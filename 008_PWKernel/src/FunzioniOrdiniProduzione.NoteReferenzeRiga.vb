Imports System.Data
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Collections.Specialized

Imports PWKernel.FunzioniModuloScontistica
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniOrdiniProduzione


Partial Public Class FunzioniOrdiniProduzione


#Region "Note Riga Ordine"

    ''' <summary>
    ''' Valorizza una variabile di tipo NOTA con i valori relativi alla nota della riga
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveNota">Chiave della riga della nota da prelevare</param>
    ''' <param name="ModalitaRestituzione">Specifica se formattare la nota in un formato HTML</param>
    Public Function RecuperaNotaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim CondizioneSql As New StringCollection
            ' The key is an Integer, so the condition can only contain a number.
            CondizioneSql.Add("CHIAVE=" & ChiaveNota)
            Dim ColonneAggiuntive As New StringCollection
            ColonneAggiuntive.Add("TIPONOTA")
            ColonneAggiuntive.Add("RIPORTASUORDINE")
            ' Besides the standard note fields, TIPONOTA and RIPORTASUORDINE are read as extra
            ' columns. Any error is logged and Nothing is returned, so callers must check for
            ' Nothing.
            Return FunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_ordprz_note", ModalitaRestituzione, CondizioneSql, ColonneAggiuntive, True, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserisce la nota relativa all'ordine nella tabella delle note
    ''' </summary>
    ''' <param name="ChiaveOrdine">Riferimento alla chiave dell'ordine di produzione</param>
    ''' <param name="Nota">Nota che si desidera inserire</param>
    ''' <param name="TipoNota">Tipo della nota che si desidera inserire</param>
    ''' <param name="RiportaNotaSuOrdine">Indica se riportare la nota sul documento d'ordine</param>
    Public Function InserisciNotaRigaOrdine(ChiaveOrdine As Integer, Nota As String, TipoNota As TipoNotaRigaOrdineProduzione, RiportaNotaSuOrdine As Boolean) As Integer

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DbdataTran = DBData.BeginTransaction()

            Dim ChiaveGenerata As Integer = InserisciNotaRigaOrdine(DBData, DbdataTran, ChiaveOrdine, Nota, TipoNota, RiportaNotaSuOrdine)

            ' The inner overload logs and returns -1 instead of throwing. Throwing here routes the
            ' failure into the rollback below.
            If ChiaveGenerata <= 0 Then Throw New Exception("er_InserisciNotaRigaOrdine")

            DbdataTran.Commit()
            DBData.Close()

            Return ChiaveGenerata

        Catch ex As Exception
            ' The transaction is Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' This closes the connection on every failure path. On success it was already closed
            ' after the commit.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce la nota relativa all'ordine nella tabella delle note
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveOrdine">Riferimento alla chiave dell'ordine di produzione</param>
    ''' <param name="Nota">Nota che si desidera inserire</param>
    ''' <param name="TipoNota">Enumerativo della nota che si desidera inserire</param>
    ''' <param name="RiportaNotaSuOrdine">Indica se si desidera riportare la nota sul documento d'ordine</param>
    ''' <returns>la chiave sul database della nota inserita, in caso di errore viene
    ''' restituito -1</returns>
    Public Function InserisciNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, Nota As String, TipoNota As TipoNotaRigaOrdineProduzione, RiportaNotaSuOrdine As Boolean) As Integer

        Try

            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim InformazioneAggiuntive As New Hashtable
            InformazioneAggiuntive.Add("CHIAVEORDINE", ChiaveOrdine)
            ' The note type is stored as an integer in TIPONOTA, the column that the
            ' delete-by-type filter compares with integers.
            InformazioneAggiuntive.Add("TIPONOTA", Integer.Parse(TipoNota))
            ' RIPORTASUORDINE is stored as the lowercase text "true" or "false". The update path
            ' writes the same form so that readers see one format.
            InformazioneAggiuntive.Add("RIPORTASUORDINE", RiportaNotaSuOrdine.ToString.ToLower)

            ' All note methods in this region work on dt_ordprz_note, so reads, edits and deletes
            ' see the rows created here.
            Dim ChiaveGenerata As Integer = FunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ordprz_note", InformazioneAggiuntive, Nota, True, "", False, "", False)

            ' A key of zero or less is treated as a failed insert. The exception is logged here,
            ' and -1 goes back to the caller.
            If ChiaveGenerata <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return ChiaveGenerata

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Modifica una nota già presente nella tabella del database
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota sulla tabella dei commenti</param>
    ''' <param name="Nota">Nota che si intende modificare</param>
    ''' <param name="TipoNota">Il nuovo enumerativo da assegnare alla nota</param>
    Public Function ModificaNotaRigaOrdine(ChiaveNota As Integer, Nota As String, TipoNota As TipoNotaRigaOrdineProduzione, RiportaNotaSuOrdine As Boolean) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DbdataTran = DBData.BeginTransaction()

            ' The inner overload reports failure as False without throwing, so the exception is
            ' raised here to reach the rollback.
            If Not ModificaNotaRigaOrdine(DBData, DbdataTran, ChiaveNota, Nota, TipoNota, RiportaNotaSuOrdine) Then Throw New Exception("er_ModificaNotaRigaOrdine")

            DbdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica una nota già presente nella tabella del database
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveNota">Chiave della nota sulla tabella dei commenti</param>
    ''' <param name="Nota">Nota che si intende modificare</param>
    ''' <param name="TipoNota">Il nuovo enumerativo da assegnare alla nota</param>
    ''' <param name="RiportaNotaSuOrdine">Specifica se la nota deve essere riportata sul documento d'ordine </param>
    Public Function ModificaNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveNota As Integer, Nota As String, TipoNota As TipoNotaRigaOrdineProduzione, RiportaNotaSuOrdine As Boolean) As Boolean

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim InformazioneAggiuntive As New StringCollection
            InformazioneAggiuntive.Add("TIPONOTA=" & TipoNota)
            ' The value is quoted as text to match the lowercase form written on insert. TIPONOTA,
            ' on the line above, is written unquoted as a number.
            InformazioneAggiuntive.Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")

            ' Only TIPONOTA and RIPORTASUORDINE are changed besides the note text. CHIAVEORDINE
            ' keeps the value set on insert.
            If Not FunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_ordprz_note", ChiaveNota, Nota, InformazioneAggiuntive, False, True) Then Throw New Exception("er_ModificaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga della nota dalla tabella delle note
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave sulla tabelle delle note della nota che si desidera eliminare</param>
    Public Function EliminaNotaRigaOrdine(ChiaveNota As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DbdataTran = DBData.BeginTransaction()

            ' A False result from the inner delete is turned into an exception so that the
            ' transaction is rolled back.
            If Not EliminaNotaRigaOrdine(DBData, DbdataTran, ChiaveNota) Then Throw New Exception("er_EliminaNotaRigaOrdine")

            DbdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina la riga della nota dalla tabella delle note
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveNota">Chiave sulla tabelle delle note della nota che si desidera eliminare</param>
    Public Function EliminaNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveNota As Integer) As Boolean

        Try

            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim CondizioniAggiuntive As New StringCollection
            ' This deletes only the single note whose CHIAVE matches.
            CondizioniAggiuntive.Add("CHIAVE=" & ChiaveNota)

            If Not FunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_ordprz_note", CondizioniAggiuntive) Then
                Throw New Exception("er_EliminaCommento")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina tutte le Note sulla riga di un'ordine di produzione
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <param name="TipoNote">Enumerativo delle note di quegli da eliminare</param>
    Public Function EliminaNoteRigaOrdine(ChiaveOrdine As Integer, TipoNote As String) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DbdataTran = DBData.BeginTransaction()

            ' Only a negative count is a failure here, so deleting zero notes still commits.
            If EliminaNoteRigaOrdine(DBData, DbdataTran, ChiaveOrdine, TipoNote) < 0 Then Throw New Exception("er_EliminaNoteRigaOfferta_" & ChiaveOrdine)

            DbdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutte le Note sulla riga di un'ordine di produzione
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <param name="TipoNote">Enumerativo delle note di quegli da eliminare</param>
    Public Function EliminaNoteRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, TipoNote As String) As Integer

        Try

            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim CondizioniAggiuntive As New StringCollection From {"CHIAVEORDINE=" & ChiaveOrdine}

            ' An empty or blank TipoNote means no type filter, so every note of the order is
            ' deleted.
            If Trim(TipoNote) <> "" Then
                Dim TipiNota As New List(Of String)
                ' TipoNote is a comma-separated list. Each item is trimmed and parsed as an
                ' integer, so " 1, 3" becomes "TIPONOTA IN (1,3)". An empty item such as "1,,3",
                ' or a non-numeric one, throws and the method returns -1.
                For Each Tipo As String In TipoNote.Split(","c)
                    ' Re-emitting the parsed integer keeps only digits and an optional sign in the
                    ' IN list.
                    TipiNota.Add(Integer.Parse(Tipo.Trim).ToString)
                Next
                CondizioniAggiuntive.Add("TIPONOTA IN (" & String.Join(",", TipiNota) & ")")
            End If

            Dim RecorModificati As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_note", CondizioniAggiuntive, True)

            ' DeleteRecord reports failure with a negative count. Throwing keeps a single logging
            ' path in the catch below.
            If RecorModificati < 0 Then Throw New Exception("er_eliminazionecommenti")

            ' Zero is a valid result when the order had no matching notes.
            Return RecorModificati


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


#End Region

#Region "Referenza Riga Ordine"

    ''' <summary>
    ''' Compila e restituisce una struttura dati relativa alla Referenza della riga di un ordine
    ''' </summary>
    ''' <param name="RigheDati">Riga contenente i dati della referenza di una riga ordine</param>
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As IEnumerator(Of DataRow)) As ReferenzaRiga

        Try

            Dim ReferenzeRigaOrdine As New ReferenzaRiga

            ' Current must already point at a row, so the caller has to call MoveNext first. A
            ' missing column throws, and this method then returns Nothing.
            ReferenzeRigaOrdine.Chiave = RigheDati.Current.Item("CHIAVE")
            ReferenzeRigaOrdine.ChiaveOrdine = RigheDati.Current.Item("CHIAVEORDINE")
            ReferenzeRigaOrdine.CodiceReferenza = RigheDati.Current.Item("CODEREFPROD")
            ReferenzeRigaOrdine.DescrizioneReferenza = RigheDati.Current.Item("DESCREFPROD")
            ReferenzeRigaOrdine.Etichette = RigheDati.Current.Item("ETICHETTE")
            ReferenzeRigaOrdine.DescrizioneAggiuntiva = RigheDati.Current.Item("DESCRIZIONEAGGIUNTIVA")

            Return ReferenzeRigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati di una Referenza di una riga d'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">La chiave della riga della referenza da trovare</param>
    Public Function RecuperaReferenzaRiga(ChiaveOrdine As Integer) As ReferenzaRiga

        ' There is no transaction here because this overload only reads.
        Dim DBData As OdbcConnection = New OdbcConnection

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            ' No transaction is opened for a plain read, so Nothing is passed as the transaction.
            Dim Esito As ReferenzaRiga = RecuperaReferenzaRiga(DBData, Nothing, ChiaveOrdine)
            DBData.Close()

            Return Esito

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati di una referenza di una riga d'ordine 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveOrdine">La chiave della riga della referenza da trovare</param>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ChiaveOrdine As Integer) As ReferenzaRiga

        Try

            ' This overload is for callers that hold an open connection with no pending
            ' transaction.
            Return RecuperaReferenzaRiga(DBdata, Nothing, ChiaveOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati di una Referenza di una riga d'ordine 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveOrdine">La chiave della riga della referenza da trovare</param>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer) As ReferenzaRiga

        Try

            Dim ReferenzeRigaOrdine As New ReferenzaRiga

            ' Rows with an empty or NULL DITTA are returned for every company, alongside the rows
            ' stamped with the current company. Inserts always stamp the current company, so they
            ' match this filter.
            Dim strSql As String = "SELECT * FROM dt_ordprz_ref WHERE (DITTA='" & Me.Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) AND CHIAVEORDINE=" & ChiaveOrdine
            Dim DBCommand As New OdbcCommand(strSql, DBdata)
            ' When a transaction is passed, the command must be bound to it. ADO.NET refuses to
            ' run a command without it while the connection has a pending local transaction.
            If DBdataTran IsNot Nothing Then DBCommand = New OdbcCommand(strSql, DBdata, DBdataTran)

            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)

            Dim DTReferenzaRiga As New DataTable
            DBDataAdapter.Fill(DTReferenzaRiga)

            Dim RigheDati As IEnumerator(Of DataRow) = DTReferenzaRiga.Rows.GetEnumerator

            ' If several rows share the order key, the last one read wins. If there are no rows,
            ' an empty ReferenzaRiga is returned, not Nothing. Nothing is returned only on error.
            While RigheDati.MoveNext
                ' If a row cannot be copied, the helper returns Nothing, and that replaces any row
                ' already read.
                ReferenzeRigaOrdine = RiempiStrutturaReferenzaRiga(RigheDati)
            End While

            Return ReferenzeRigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserisce i dati sulla tabella delle Referenze di una riga ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave sulla tabella degli Ordini di produzione</param>
    ''' <param name="Codice">Codice della referenza</param>
    ''' <param name="Descrizione">Descrizione della referenza</param>
    ''' <param name="Etichette">Numeri delle etichette riferiti ad un ordine</param>
    ''' <param name="DescrizioneAggiuntiva">Descrizione aggiuntiva della referenza</param>
    Public Function InserisciReferenzaRiga(ChiaveOrdine As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DbdataTran = DBData.BeginTransaction()

            If Not InserisciReferenzaRiga(DBData, DbdataTran, ChiaveOrdine, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_InserisciReferenzaRiga")

            DbdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce i dati sulla tabella delle Referenze di una riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveOrdine">Chiave sulla tabella degli Ordini di produzione</param>
    ''' <param name="Codice">Codice della referenza</param>
    ''' <param name="Descrizione">Descrizione della referenza</param>
    ''' <param name="Etichette">Numeri delle etichette riferiti ad un ordine</param>
    ''' <param name="DescrizioneAggiuntiva">Descrizione aggiuntiva della referenza</param>
    Public Function InserisciReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean

        Try

            Dim strSql As String = "INSERT INTO dt_ordprz_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            ' INUSE is written as 0, and USERINUSE and PRGINUSE as empty strings.
            strSql &= " VALUES(0,'','',"
            'DATI AUDIT
            strSql &= "CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "',"
            ' DITTA is set to the current company and STATO to an empty string. This matches the
            ' company filter used when reading.
            strSql &= "'" & Me.Login.Azienda & "',''," 'DITTA/STATO
            ' The new key is computed inside the INSERT itself as the highest CHIAVE in
            ' dt_ordprz_ref plus one, across all companies. For example, a highest key of 41 gives
            ' 42, and an empty table gives 1 through COALESCE. The value is read inside the
            ' caller's transaction.
            strSql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_ref AS NEWK),"
            strSql &= ChiaveOrdine & ","
            ' Every text value goes through ValidateString with MatchType.Sql before being placed
            ' between quotes.
            strSql &= "'" & Utility.ValidateString(Codice, MatchType.Sql) & "',"
            strSql &= "'" & Utility.ValidateString(Descrizione, MatchType.Sql) & "',"
            strSql &= "'" & Utility.ValidateString(Etichette, MatchType.Sql) & "',"
            strSql &= "'" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.Sql) & "'"
            strSql &= ")"

            Dim DbCommand As New OdbcCommand(strSql, DBdata, DBdataTran)
            Dim intRisposta As Integer = DbCommand.ExecuteNonQuery()

            ' A non-positive row count is treated as a failed insert, so the calling wrapper rolls
            ' back.
            If intRisposta <= 0 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica i dati sulla tabella delle Referenze di una riga ordine
    ''' </summary>
    ''' <param name="ChiaveReferenza">Chiave sulla tabella degli Ordini di produzione</param>
    ''' <param name="Codice">Codice della referenza</param>
    ''' <param name="Descrizione">Descrizione della referenza</param>
    ''' <param name="Etichette">Numeri delle etichette riferiti ad un ordine</param>
    ''' <param name="DescrizioneAggiuntiva">Descrizione aggiuntiva della referenza</param>
    Public Function ModificaReferenzaRiga(ChiaveReferenza As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DbdataTran = DBData.BeginTransaction()

            If Not ModificaReferenzaRiga(DBData, DbdataTran, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_ModificaReferenzaRiga")

            DbdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Modifica i dati sulla tabella delle Referenze di una riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="ChiaveReferenza">Chiave sulla tabella degli Ordini di produzione</param>
    ''' <param name="Codice">Codice della referenza</param>
    ''' <param name="Descrizione">Descrizione della referenza</param>
    ''' <param name="Etichette">Numeri delle etichette riferiti ad un ordine</param>
    ''' <param name="DescrizioneAggiuntiva">Descrizione aggiuntiva della referenza</param>
    Public Function ModificaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReferenza As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean

        Try

            Dim strSql As String = "UPDATE dt_ordprz_ref SET"
            ' The audit columns are refreshed on every update. DITTA and CHIAVEORDINE are left
            ' unchanged.
            strSql &= " PWDATA=CURRENT_TIMESTAMP,"
            strSql &= " PWUTENTE='" & Me.Login.Utente & "',"
            strSql &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            strSql &= " CODEREFPROD='" & Utility.ValidateString(Codice, MatchType.Sql) & "',"
            strSql &= " DESCREFPROD='" & Utility.ValidateString(Descrizione, MatchType.Sql) & "',"
            strSql &= " ETICHETTE= '" & Utility.ValidateString(Etichette, MatchType.Sql) & "',"
            strSql &= " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.Sql) & "'"
            ' ChiaveReferenza is matched against CHIAVE, the key of the reference row itself.
            strSql &= " WHERE CHIAVE=" & ChiaveReferenza


            Dim DbCommand As New OdbcCommand(strSql, DBdata, DBdataTran)
            Dim intRisposta As Integer = DbCommand.ExecuteNonQuery()

            ' Exactly one row must change. A missing key (0 rows) or a duplicated key (more than
            ' 1) aborts, so the caller rolls back.
            If intRisposta <> 1 Then Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Determina le referenze di una riga dell'ordine di produzione ed allinea il database
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice del prodotto di riferimento</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine di produzione</param>
    ''' <param name="CodiceElemento">Codice dell'elemento che si desidera emettere</param>
    ''' <param name="DataValidita">Data di validità in cui vengono ricercate le informazioni anagrafiche</param>
    ''' <param name="CaricaNotePrecedenti">Specifica se le note dell'offerta devono sovrascrivere quelle eventualmente già prensenti</param>
    Public Function CalcolaReferenzeRiga(CodiceProdotto As String, ChiaveOrdine As Integer, CodiceElemento As String, DataValidita As Integer, CaricaNotePrecedenti As Boolean) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DbdataTran = DBData.BeginTransaction()

            ' The inner overload shares this transaction, so any failure in the calculation undoes
            ' all of its writes together.
            If Not CalcolaReferenzeRiga(DBData, DbdataTran, CodiceProdotto, ChiaveOrdine, CodiceElemento, DataValidita, CaricaNotePrecedenti) Then Throw New Exception("er_CalcolaReferenzeRiga")

            DbdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Determina le referenze di una riga dell'ordine di produzione ed allinea il database
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="CodiceProdotto">Codice del prodotto di riferimento</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine di produzione</param>
    ''' <param name="CodiceElemento">Codice dell'elemento che si desidera emettere</param>
    ''' <param name="DataValidita">Data di validità in cui vengono ricercate le informazioni anagrafiche</param>
    ''' <param name="CaricaNotePrecedenti">Specifica se le note dell'offerta devono sovrascrivere quelle eventualmente già prensenti</param>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, CodiceProdotto As String, ChiaveOrdine As Integer, CodiceElemento As String, DataValidita As Integer, CaricaNotePrecedenti As Boolean) As Boolean

        Dim DbdataTran As OdbcTransaction = Nothing

        Try

            ' This overload starts its own transaction on the caller's connection. The connection
            ' must already be open and not inside another transaction. The caller keeps ownership
            ' of the connection and must close it.
            DbdataTran = DBdata.BeginTransaction()

            If Not CalcolaReferenzeRiga(DBdata, DbdataTran, CodiceProdotto, ChiaveOrdine, CodiceElemento, DataValidita, CaricaNotePrecedenti) Then Throw New Exception("er_CalcolaReferenzeRiga")

            ' Only this method's transaction is committed here; the connection stays open for the
            ' caller.
            DbdataTran.Commit()

            Return True

        Catch ex As Exception
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Determina le referenze di una riga dell'ordine di produzione ed allinea il database
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione dello statement</param>
    ''' <param name="CodiceProdotto">Codice del prodotto di riferimento</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine di produzione</param>
    ''' <param name="CodiceElemento">Codice dell'elemento che si desidera emettere</param>
    ''' <param name="DataValidita">Data di validità in cui vengono ricercate le informazioni anagrafiche</param>
    ''' <param name="CaricaNotePrecedenti">Specifica se le note dell'offerta devono sovrascrivere quelle eventualmente già prensenti</param>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceProdotto As String, ChiaveOrdine As Integer, CodiceElemento As String, DataValidita As Integer, CaricaNotePrecedenti As Boolean) As Boolean

        Try

            Dim Funzioni As New FunzioniElementi(Me.Login)

            Dim objEnti As FunzioniElementi.AnagraficaElementi = Funzioni.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An empty code means the element was not found. The calculation stops before anything
            ' is written for the order.
            If Trim(objEnti.Codice) = "" Then Throw New Exception("er_objEnti_" + CodiceElemento)

            ' The element record just loaded is passed on, so the overload that does the work does
            ' not read it again.
            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, objEnti, DataValidita, CaricaNotePrecedenti) Then Throw New Exception("er_calcRef_" & ChiaveOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region


End Class
