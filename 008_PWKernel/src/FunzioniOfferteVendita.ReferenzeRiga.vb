' Manages the rows of the dt_offven_tran_ref table that belong to one offer line: reading one
' back, inserting, updating, deleting, and filling them from the product's computed customer
' references along with their notes. Most operations come as an overload set. One version opens
' its own ODBC connection from Login.DBAziendaString and wraps the work in a transaction. For some
' operations another version starts a transaction on a connection the caller already opened. A
' worker takes both connection and transaction and runs the SQL. Workers never commit or roll
' back; they log any exception through Utility.LogRecord and return False or Nothing, and the
' wrapper turns a False into a thrown exception so its own catch rolls back.
Imports System.Collections.Specialized

Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Copies the columns of the DataRow currently under the enumerator into a new structure, so
    ''' the caller must already have called MoveNext successfully. Access to Current is late-bound:
    ''' a missing column, or a value that can't be converted to the target field's type, throws, and
    ''' that is logged and turned into Nothing.
    ''' </summary>
    Private Function RiempiStrutturaReferenzaRigaTransito(ByVal RigheDati As IEnumerator) As ReferenzaRigaTransito
        Try
            Return New ReferenzaRigaTransito With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveRigaOfferta = RigheDati.Current("CHIAVERIGAOFFERTA"),
                .CodiceReferenza = RigheDati.Current("CODEREFPROD"),
                .DescrizioneReferenza = RigheDati.Current("DESCREFPROD"),
                .Etichette = RigheDati.Current("ETICHETTE"),
                .DescrizioneAggiuntiva = RigheDati.Current("DESCRIZIONEAGGIUNTIVA")
            }
        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            'Se qualcosa va storto, esco senza modificare nulla
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and reads without a transaction by passing Nothing to the
    ''' worker, then closes it. The Finally closes the connection when an exception skipped the
    ''' explicit Close, and any failure returns Nothing.
    ''' </summary>
    Public Function RecuperaReferenzaRigaTransito(ByVal ChiaveRigaOfferta As Integer) As ReferenzaRigaTransito
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBdata, Nothing, ChiaveRigaOfferta)
            DBdata.Close()
            Return Risultato
        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            'Se qualcosa va storto, esco senza modificare nulla
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection: the connection is neither opened nor
    ''' closed here, and no transaction is used.
    ''' </summary>
    Public Function RecuperaReferenzaRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaOfferta As Integer) As ReferenzaRigaTransito
        Try
            Return RecuperaReferenzaRigaTransito(DBdata, Nothing, ChiaveRigaOfferta)
        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            'Se qualcosa va storto, esco senza modificare nulla
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rows match the offer line and either the current company or a blank or NULL company, so
    ''' company-neutral rows are visible to every company. With several matches each pass overwrites
    ''' Risposta, so the last row returned wins. With no rows the freshly created empty structure is
    ''' returned, so Nothing comes only from an error here or while reading a row.
    ''' </summary>
    Public Function RecuperaReferenzaRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOfferta As Integer) As ReferenzaRigaTransito
        Try
            Dim Risposta As New ReferenzaRigaTransito
            Dim SQLString As String = "SELECT * FROM dt_offven_tran_ref WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CHIAVERIGAOFFERTA=?"
            Dim Select_Command As New Odbc.OdbcCommand(SQLString, DBdata)
            ' When a transaction is supplied, the command is rebuilt and bound to it so the read
            ' runs inside the caller's pending transaction and can see rows that transaction has
            ' not yet committed.
            If Not DBdataTran Is Nothing Then Select_Command = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC parameters are positional: the names are ignored and values must be added in
            ' the order of the ? markers. A null company becomes an empty string, and then both
            ' company conditions match only blank-company rows.
            Select_Command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Select_Command.Parameters.AddWithValue("@CHIAVERIGAOFFERTA", ChiaveRigaOfferta)
            Dim Dati As New Odbc.OdbcDataAdapter(Select_Command)
            Dim DatiDT As New DataTable
            Dim Righe As IEnumerator
            Dati.Fill(DatiDT)
            Righe = DatiDT.Rows.GetEnumerator
            While Righe.MoveNext
                Risposta = RiempiStrutturaReferenzaRigaTransito(Righe)
            End While
            Return Risposta
        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            'Se qualcosa va storto, esco senza modificare nulla
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert in its own connection and transaction. A False from the worker is turned
    ''' into an exception so the single catch rolls back, logs and returns False.
    ''' </summary>
    Public Function InserisciReferenzaRigaTransito(ByVal ChiaveRigaOfferta As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciReferenzaRigaTransito(DBdata, DBdataTran, ChiaveRigaOfferta, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then
                Throw New Exception("er_InserisciReferenzaRiga")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Errore As Exception
            ' The transaction is still Nothing when the failure happened before BeginTransaction,
            ' for example while opening the connection, so there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row with the lock columns cleared (INUSE 0, empty user and program), PWDATA set
    ''' to the current timestamp, the current user and tab program as audit values, and an empty
    ''' STATO. Null text arguments are stored as empty strings.
    ''' </summary>
    Public Function InserisciReferenzaRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOfferta As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim StringaSQL As String
            StringaSQL = "INSERT INTO dt_offven_tran_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAOFFERTA,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            StringaSQL += " VALUES(0,'','',"
            StringaSQL += "CURRENT_TIMESTAMP,?,?,"
            StringaSQL += "?,'',"
            ' The new key is computed inside the statement as one more than the highest existing
            ' key, or 1 on an empty table. For example, with keys 3, 5 and 9 present the row gets
            ' 10, so gaps are never reused.
            StringaSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_offven_tran_ref AS NEWK),"
            StringaSQL += "?,"
            StringaSQL += "?,"
            StringaSQL += "?,"
            StringaSQL += "?,"
            StringaSQL += "?"
            StringaSQL += ")"
            Dim Comando As New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            ' Values follow the order of the ? markers: user and program for the audit columns,
            ' then company, offer line key and the four text values.
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Comando.Parameters.AddWithValue("@CHIAVERIGAOFFERTA", ChiaveRigaOfferta)
            Comando.Parameters.AddWithValue("@CODEREFPROD", If(Codice, ""))
            Comando.Parameters.AddWithValue("@DESCREFPROD", If(Descrizione, ""))
            Comando.Parameters.AddWithValue("@ETICHETTE", If(Etichette, ""))
            Comando.Parameters.AddWithValue("@DESCRIZIONEAGGIUNTIVA", If(DescrizioneAggiuntiva, ""))
            ' Anything other than exactly one affected row counts as failure. The exception is
            ' caught by this method's own handler, so the caller sees only False.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaOfferta)
            End If
            Return True

        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection and transaction pattern as the insert wrapper: it commits only when the
    ''' worker returns True, otherwise it rolls back and returns False.
    ''' </summary>
    Public Function ModificaReferenzaRigaTransito(ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaReferenzaRigaTransito(DBdata, DBdataTran, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then
                Throw New Exception("er_ModificaReferenzaRiga")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the row identified by CHIAVE alone and refreshes the audit columns. The company is
    ''' not part of the filter, and the row's offer line key is left unchanged.
    ''' </summary>
    Public Function ModificaReferenzaRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim StringaSQL As String
            StringaSQL = "UPDATE dt_offven_tran_ref SET"
            StringaSQL += " PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL += " PWUTENTE=?,"
            StringaSQL += " PWPROGRAMMA=?,"
            StringaSQL += " CODEREFPROD=?,"
            StringaSQL += " DESCREFPROD=?,"
            StringaSQL += " ETICHETTE=?,"
            StringaSQL += " DESCRIZIONEAGGIUNTIVA=?"
            StringaSQL += " WHERE CHIAVE=?"
            Dim Comando As New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("@CODEREFPROD", If(Codice, ""))
            Comando.Parameters.AddWithValue("@DESCREFPROD", If(Descrizione, ""))
            Comando.Parameters.AddWithValue("@ETICHETTE", If(Etichette, ""))
            Comando.Parameters.AddWithValue("@DESCRIZIONEAGGIUNTIVA", If(DescrizioneAggiuntiva, ""))
            ' The key is added last because its marker is the last one in the statement.
            Comando.Parameters.AddWithValue("@CHIAVE", ChiaveReferenza)
            ' A key that matches no row updates zero rows and fails here, which makes the wrapper
            ' roll back.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)
            End If
            Return True
        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calcola le referenze e le inserisce in transito
    ''' </summary>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="ChiaveRigaOfferta"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaReferenzeRigaTransito(ByVal CodiceProdotto As String, ByVal ChiaveRigaOfferta As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        ' Owns the whole cycle: it opens the connection, begins a transaction, and commits only if
        ' the worker returns True. Otherwise it rolls back, so references or notes inserted before
        ' a failure are discarded.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not CalcolaReferenzeRigaTransito(DBdata, DBdataTran, CodiceProdotto, ChiaveRigaOfferta, CodiceElemento, DataValidita) Then
                Throw New Exception("er_CalcolaReferenzeRiga")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Uses a connection the caller has already opened and leaves it open, but starts and finishes
    ''' its own transaction on it. It is meant for a connection with no transaction already pending.
    ''' </summary>
    Public Function CalcolaReferenzeRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal ChiaveRigaOfferta As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdataTran = DBdata.BeginTransaction

            If Not CalcolaReferenzeRigaTransito(DBdata, DBdataTran, CodiceProdotto, ChiaveRigaOfferta, CodiceElemento, DataValidita) Then
                Throw New Exception("er_CalcolaReferenzeRiga")
            End If

            DBdataTran.Commit()

            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the element's master data without addresses. It then asks the product functions for
    ''' the product's customer-type references valid at DataValidita, inserts the reference row, and
    ''' copies that reference's notes into the offer line's transit notes, all within the caller's
    ''' transaction.
    ''' </summary>
    Public Function CalcolaReferenzeRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveRigaOfferta As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Try
            Dim Prodotto As New FunzioniProdotti(Login)
            Dim Elemento As New FunzioniElementi(Login)
            Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = Elemento.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A record with a blank or null code means the element was not found, and processing
            ' stops before anything is inserted.
            If If(AnagraficaElemento.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)
            End If

            Dim ListaReferenze As ArrayList = Prodotto.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, AnagraficaElemento, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)
            ' Because the loop body ends with Exit For, only the first reference in the list is
            ' written. An empty list inserts nothing, and the method still returns True.
            For Each Referenza As FunzioniProdotti.ReferenzaProdotto In ListaReferenze
                If Not InserisciReferenzaRigaTransito(DBdata, DBdataTran, ChiaveRigaOfferta, Referenza.CodiceReferenzaProdotto, Referenza.DescrizioneReferenzaProdotto, Referenza.Etichette, Referenza.DescrizioneAggiuntiva) Then
                    Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaOfferta)
                End If

                'Prelevo le note e le inserisco
                Dim NoteLetta As ArrayList = Prodotto.RecuperaListaNoteReferenza(DBdata, DBdataTran, Referenza.Chiave)
                ' Nothing from the note lookup signals an error and aborts. An empty list just
                ' means the reference has no notes.
                If NoteLetta Is Nothing Then
                    Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)
                End If
                For Each Nota As FunzioniProdotti.NoteReferenzaProdotto In NoteLetta
                    ' Only notes whose offer carry-over setting evaluates true are copied. The
                    ' flag passed for the offer is True only when that setting equals Si, while
                    ' the settings for the other documents are passed through as read.
                    If Nota.RiportaSuOffertaVendita Then
                        If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaOfferta, Nota.Nota, FunzioniCommenti.TipoNota.Referenza, Nota.RiportaSuOffertaVendita = TelnoVan.TelnoVan.TipoRiportoNota.Si, Nota.RiportaSuOrdineVendita, Nota.RiportaSuOrdineVendita, Nota.RiportaSuDDTVendita, Nota.RiportaSuFattureVendita, Nota.RiportaSuOrdineProduzione) Then
                            Throw New Exception("er_InserisciNotaRigaOfferta_" & Nota.Chiave)
                        End If
                    End If
                Next

                Exit For
            Next
            Return True
        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all reference rows of one offer line in its own connection and transaction, rolling
    ''' back if the worker reports failure.
    ''' </summary>
    Public Function EliminaReferenzeRigaTransito(ByVal ChiaveRigaOfferta As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaReferenzeRigaTransito(DBdata, DBdataTran, ChiaveRigaOfferta) Then
                Throw New Exception("er_EliminaReferenzeRiga")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Like the other caller-connection overloads, it starts and commits its own transaction on an
    ''' already open connection and does not close it.
    ''' </summary>
    Public Function EliminaReferenzeRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaOfferta As Integer) As Boolean
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzeRigaTransito(DBdata, DBdataTran, ChiaveRigaOfferta) Then
                Throw New Exception("er_EliminaReferenzeRiga")
            End If

            DBdataTran.Commit()

            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every reference row of the offer line through Utility.DeleteRecord, using a filter
    ''' built by concatenating the integer key; for example, 42 gives CHIAVERIGAOFFERta=42. Only a
    ''' negative result counts as failure, so a line with no references deletes zero rows and still
    ''' succeeds.
    ''' </summary>
    Public Function EliminaReferenzeRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOfferta As Integer) As Boolean
        Try
            Dim Filtri As New Collections.Specialized.StringCollection
            Filtri.Add("CHIAVERIGAOFFERta=" & ChiaveRigaOfferta)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_tran_ref", Filtri, True) < 0 Then
                Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaOfferta)
            End If
            Return True

        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single reference by its own key in a dedicated connection and transaction.
    ''' </summary>
    Public Function EliminaReferenzaRigaTransito(ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaReferenzaRigaTransito(DBdata, DBdataTran, ChiaveReferenza) Then
                Throw New Exception("er_EliminaReferenzaRiga")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Caller-connection variant: it opens and commits its own transaction but leaves the
    ''' connection open for the caller.
    ''' </summary>
    Public Function EliminaReferenzaRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzaRigaTransito(DBdata, DBdataTran, ChiaveReferenza) Then
                Throw New Exception("er_EliminaReferenzaRiga")
            End If

            DBdataTran.Commit()

            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the per-line delete but filtered on the reference's own CHIAVE. A key that matches
    ''' no row still succeeds, because only a negative result from Utility.DeleteRecord is treated
    ''' as an error.
    ''' </summary>
    Public Function EliminaReferenzaRigaTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            Dim Filtri As New Collections.Specialized.StringCollection
            Filtri.Add("CHIAVE=" & ChiaveReferenza)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_tran_ref", Filtri, True) < 0 Then
                Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)
            End If
            Return True

        Catch Errore As Exception
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the overload that takes a connection and transaction, passing the outcome and
    ''' the integer Data through unchanged. It commits on True, rolls back on False or on an
    ''' exception, and always closes the connection in the Finally.
    ''' </summary>
    Public Function SettaEsitoOffertaVendita(ByVal ChiaveOfferta As Integer, ByVal Esito As FunzioniOfferteVendita.EsitoOffertaVendita, ByVal Data As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SettaEsitoOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, Esito, Data) Then
                Throw New Exception("ER_SettaEsitoOffertaVendita")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Errore As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Errore, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
