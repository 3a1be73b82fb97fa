' Stores and looks up control specifications in table dt_captco for the company in Login.Azienda:
' lookup by product or family, insert, update, delete together with the analyses, a uniqueness
' check on an association, a search by association, and a copy that includes the analyses. Insert,
' update, delete and copy each have a public wrapper. The wrapper opens a connection from
' Login.DBAziendaString, starts a transaction and calls the overload that takes a connection and
' transaction, then commits or rolls back. The inner overloads do the SQL work, log errors through
' Utility.LogRecord and report failure by return value instead of throwing, so whoever owns the
' transaction must roll back. Copy and delete call the analysis methods on the same transaction,
' so header and analyses change together or not at all.
Imports TelnoVan

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Recupera la lista dei capitolati aventi per famiglia o prodotto i dati passati
    ''' </summary> 
    Public Function RecuperaListaCapitlatiControlloAssegnati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Famiglia As String, ByVal Prodotto As String) As Object
        ' Returns an ArrayList of structures built by RiempiStrutturaCapitolatoControllo, typed as
        ' Object so that Nothing can signal an error. Callers must cast it and test for Nothing
        ' separately from an empty list. The queries run on the given transaction when one is
        ' passed, otherwise on the bare connection.
        Try
            Dim result As New ArrayList
            ' The company filter is concatenated from Login.Azienda, while the product is bound to
            ' the ? placeholder. With a blank product the query still runs, but its rows are
            ' ignored and the family query decides.
            Dim condizione As String = "SELECT * FROM dt_captco WHERE DITTA='" & Login.Azienda & "'"
            condizione &= " AND PRODOTTO=?"

            Dim PWCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then PWCmd = New Odbc.OdbcCommand(condizione, DBdata) Else PWCmd = New Odbc.OdbcCommand(condizione, DBdata, DBdataTran)
            ' Concatenating an empty string turns a Nothing argument into an empty string, so the
            ' parameter value is never null. ODBC binds ? placeholders by position, not by the
            ' parameter name.
            PWCmd.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            Dim PWAdp As New System.Data.Odbc.OdbcDataAdapter(PWCmd)
            Dim PWTab As New DataTable
            PWAdp.Fill(PWTab)

            ' Product-level specifications take precedence. The family query runs when the product
            ' is blank or no row matches it, and the two sets are never merged. If neither query matches,
            ' the result is an empty list; on error it is Nothing.
            If PWTab.Rows.Count > 0 AndAlso (Prodotto & "").Trim <> "" Then
                For Each PWRow As DataRow In PWTab.Rows
                    result.Add(RiempiStrutturaCapitolatoControllo(PWRow))
                Next
            Else

                ' Fallback query with the same shape, filtered on FAMIGLIA instead of PRODOTTO. A
                ' blank Famiglia matches only rows stored with an empty FAMIGLIA.
                condizione = "SELECT * FROM dt_captco WHERE DITTA='" & Login.Azienda & "'"
                condizione &= " AND FAMIGLIA=?"

                ' The command, adapter and table are rebuilt rather than reused, so no rows from
                ' the product query carry over into the family result.
                If DBdataTran Is Nothing Then PWCmd = New Odbc.OdbcCommand(condizione, DBdata) Else PWCmd = New Odbc.OdbcCommand(condizione, DBdata, DBdataTran)
                PWCmd.Parameters.AddWithValue("@FAMIGLIA", Famiglia & "")
                PWAdp = New System.Data.Odbc.OdbcDataAdapter(PWCmd)
                PWTab = New DataTable
                PWAdp.Fill(PWTab)

                ' When no family row matches either, result stays an empty ArrayList rather than
                ' Nothing.
                If PWTab.Rows.Count > 0 Then
                    For Each PWRow As DataRow In PWTab.Rows
                        result.Add(RiempiStrutturaCapitolatoControllo(PWRow))
                    Next
                End If
            End If

            Return result
        Catch ex As Exception
            ' Any failure is logged with the current user and turned into Nothing, so this method
            ' never throws to its caller.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo Capitolato di Controllo
    ''' </summary>
    ''' <returns>Ritorna la Chiave del Capitolato di Controllo o 0 in caso di errore</returns>
    Public Function InserisciCapitolatoControllo(ByVal Descrizione As String, ByVal Famiglia As String, _
                                                ByVal Prodotto As String, ByVal Intestatario As String, ByVal FaseControllo As String, _
                                                ByVal LivelloIspezione As String, ByVal AQL As Decimal, ByVal Note As String, _
                                                ByVal TipoControllo As TipoControllo, ByVal PianoIspezione As PianoIspezione) As Integer
        ' This wrapper owns the connection and transaction, and the inner overload only runs SQL
        ' on them. A zero result therefore means the whole insert was rolled back.
        Dim PWDataConn As New System.Data.Odbc.OdbcConnection
        Dim Tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            PWDataConn.ConnectionString = Login.DBAziendaString
            PWDataConn.Open()
            Tran = PWDataConn.BeginTransaction()

            Dim Chiave As Integer = InserisciCapitolatoControllo(PWDataConn, Tran, _
                                                       Descrizione, Famiglia, Prodotto, Intestatario, FaseControllo, _
                                                       LivelloIspezione, AQL, Note, TipoControllo, PianoIspezione)
            ' The inner overload returns 0 instead of throwing, so this exception is what routes a
            ' failed insert into the rollback below.
            If Chiave <= 0 Then Throw New Exception("er_InserisciCapitolatoControllo")

            Tran.Commit()
            ' The connection is closed before returning on success. Finally closes it only if it
            ' is still open, which covers the error path after the rollback.
            PWDataConn.Close()
            Return Chiave
        Catch ex As Exception
            ' Tran is still Nothing when Open or BeginTransaction failed, so there is nothing to
            ' roll back in that case.
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If PWDataConn.State <> ConnectionState.Closed Then PWDataConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce un nuovo Capitolato di Controllo
    ''' </summary>
    ''' <returns>Ritorna la Chiave del Capitolato di Controllo o 0 in caso di errore</returns>
    Public Function InserisciCapitolatoControllo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                ByVal Descrizione As String, ByVal Famiglia As String, _
                                                ByVal Prodotto As String, ByVal Intestatario As String, ByVal FaseControllo As String, _
                                                ByVal LivelloIspezione As String, ByVal AQL As Decimal, ByVal Note As String, _
                                                ByVal TipoControllo As TipoControllo, ByVal PianoIspezione As PianoIspezione) As Integer
        ' Computes the next key and inserts on the caller's connection and transaction without
        ' committing. On any error it logs and returns 0, leaving the rollback to the caller.
        Try
            Dim Chiave As Integer = 1
            ' MAX is taken over the whole table, not filtered by DITTA, so keys are unique across
            ' all companies.
            Dim campi As String = "SELECT MAX(CHIAVE) FROM dt_captco"
            Dim Comando As New System.Data.Odbc.OdbcCommand(campi, DBdata, DBdataTran)
            ' On an empty table MAX yields DBNull, which the concatenation turns into an empty
            ' string, so the first key stays 1.
            Dim result As String = Comando.ExecuteScalar & ""
            ' Example: if the highest existing CHIAVE is 41, result is "41" and the new key is 42.
            If result <> "" Then Chiave = Integer.Parse(result) + 1

            ' The lock columns INUSE, USERINUSE and PRGINUSE start cleared, so the new record is
            ' not marked as in use. PWUTENTE records Login.Utente and STATO starts empty.
            campi = "INSERT INTO dt_captco (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            campi &= "CHIAVE,DESCRIZIONE,FAMIGLIA,PRODOTTO,INTESTATARIO,FASECONTROLLO,LIVELLOISPEZIONE,AQL,NOTA,TIPOCONTROLLO,PIANOISPEZIONE)"
            campi &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            campi &= Chiave & ","
            ' These six placeholders take DESCRIZIONE through LIVELLOISPEZIONE, in the same order
            ' as the first six AddWithValue calls below.
            campi &= "?,?,?,?,?,?,"
            ' AQL is written as a literal rounded to six decimals, with any comma separator
            ' replaced by a dot so the SQL parses under a comma-decimal culture. Example:
            ' 1.23456789 becomes 1.234568, which an Italian culture prints as "1,234568" and is
            ' sent as 1.234568.
            campi &= Math.Round(AQL, 6).ToString.Replace(",", ".") & ","
            ' Seventh placeholder, bound to NOTA by the last parameter.
            campi &= "?,"
            ' TipoControllo and PianoIspezione are stored as the integer values of their enums, so
            ' changing enum numbering would change how stored rows are read.
            campi &= CType(TipoControllo, Integer) & ","
            campi &= CType(PianoIspezione, Integer) & ")"
            Comando = New System.Data.Odbc.OdbcCommand(campi, DBdata, DBdataTran)
            ' The order of these calls must match the order of the ? placeholders. Reordering them
            ' would write values into the wrong columns without any error.
            Comando.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            Comando.Parameters.AddWithValue("@FAMIGLIA", Famiglia & "")
            Comando.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            Comando.Parameters.AddWithValue("@INTESTATARIO", Intestatario & "")
            Comando.Parameters.AddWithValue("@FASECONTROLLO", FaseControllo & "")
            Comando.Parameters.AddWithValue("@LIVELLOISPEZIONE", LivelloIspezione & "")
            Comando.Parameters.AddWithValue("@NOTA", Note & "")
            Dim updtCount As Integer = Comando.ExecuteNonQuery()
            ' Anything other than exactly one inserted row is treated as failure and ends in a
            ' return of 0.
            If updtCount <> 1 Then Throw New Exception("er_InserisciCapitolatoControllo")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Modifica un Capitolato di Controllo Esistente
    ''' </summary>
    ''' <returns>Ritorna True in caso di successo, False se errore</returns>
    Public Function ModificaCapitolatoControllo(ByVal Chiave As Integer, ByVal Descrizione As String, ByVal Famiglia As String, _
                                                ByVal Prodotto As String, ByVal Intestatario As String, ByVal FaseControllo As String, _
                                                ByVal LivelloIspezione As String, ByVal AQL As Decimal, ByVal Note As String, _
                                                ByVal TipoControllo As TipoControllo, ByVal PianoIspezione As PianoIspezione) As Boolean
        ' Same wrapper pattern as the insert: one transaction around the inner update, committed
        ' only if it reports success, otherwise rolled back and False.
        Dim PWDataConn As New System.Data.Odbc.OdbcConnection
        Dim Tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            PWDataConn.ConnectionString = Login.DBAziendaString
            PWDataConn.Open()
            Tran = PWDataConn.BeginTransaction()

            ' The inner overload returns False instead of throwing, so the failure is raised here
            ' to reach the rollback.
            If Not ModificaCapitolatoControllo(PWDataConn, Tran, _
                                               Chiave, Descrizione, Famiglia, Prodotto, Intestatario, FaseControllo, _
                                               LivelloIspezione, AQL, Note, TipoControllo, PianoIspezione) _
            Then Throw New Exception("er_ModificaCapitolatoControllo")

            Tran.Commit()
            PWDataConn.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If PWDataConn.State <> ConnectionState.Closed Then PWDataConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Modifica un Capitolato di Controllo Esistente
    ''' </summary>
    ''' <returns>Ritorna True in caso di successo, False se errore</returns>
    Public Function ModificaCapitolatoControllo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                ByVal Chiave As Integer, ByVal Descrizione As String, ByVal Famiglia As String, _
                                                ByVal Prodotto As String, ByVal Intestatario As String, ByVal FaseControllo As String, _
                                                ByVal LivelloIspezione As String, ByVal AQL As Decimal, ByVal Note As String, _
                                                ByVal TipoControllo As TipoControllo, ByVal PianoIspezione As PianoIspezione) As Boolean
        ' Rewrites every editable column of one record and stamps PWDATA with the database's
        ' CURRENT_TIMESTAMP. PWUTENTE and PWPROGRAMMA come from Login.Utente and
        ' Login.ApplicazioneDelTab.
        Try
            Dim Campi As String = "UPDATE dt_captco"
            Campi &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Campi &= " PWUTENTE='" & Login.Utente & "',"
            Campi &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Campi &= " DESCRIZIONE=?,"
            Campi &= " FAMIGLIA=?,"
            Campi &= " PRODOTTO=?,"
            Campi &= " INTESTATARIO=?,"
            Campi &= " FASECONTROLLO=?,"
            Campi &= " LIVELLOISPEZIONE=?,"
            ' AQL uses the same six-decimal, dot-separated literal as the insert, so both paths
            ' store identical precision.
            Campi &= " AQL=" & Math.Round(AQL, 6).ToString.Replace(",", ".") & ","
            Campi &= " NOTA=?,"
            Campi &= " TIPOCONTROLLO=" & CType(TipoControllo, Integer) & ","
            Campi &= " PIANOISPEZIONE=" & CType(PianoIspezione, Integer)
            ' The row is selected by CHIAVE alone, with no DITTA filter, relying on keys being
            ' unique across the whole table.
            Campi &= " WHERE CHIAVE=" & Chiave

            Dim PWCmm As New System.Data.Odbc.OdbcCommand(Campi, DBdata, DBdataTran)
            ' Seven positional parameters, DESCRIZIONE through NOTA, in the same order as the ?
            ' placeholders in the SET list.
            PWCmm.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            PWCmm.Parameters.AddWithValue("@FAMIGLIA", Famiglia & "")
            PWCmm.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            PWCmm.Parameters.AddWithValue("@INTESTATARIO", Intestatario & "")
            PWCmm.Parameters.AddWithValue("@FASECONTROLLO", FaseControllo & "")
            PWCmm.Parameters.AddWithValue("@LIVELLOISPEZIONE", LivelloIspezione & "")
            PWCmm.Parameters.AddWithValue("@NOTA", Note & "")
            Dim UpdateCount As Integer = PWCmm.ExecuteNonQuery
            ' An unknown key updates zero rows and raises here, so the method returns False and
            ' the owning transaction is expected to roll back.
            If UpdateCount <> 1 Then Throw New Exception("er_update_dt_captco_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un Capitolato di Controllo
    ''' </summary>
    ''' <returns>Ritorna True in caso di successo, False se errore</returns>
    Public Function EliminaCapitolatoControllo(ByVal Chiave As Integer) As Boolean
        ' Wraps the cascading delete in one transaction, so either the analyses and the header all
        ' disappear, or none do.
        Dim PWDataConn As New System.Data.Odbc.OdbcConnection
        Dim Tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            PWDataConn.ConnectionString = Login.DBAziendaString
            PWDataConn.Open()
            Tran = PWDataConn.BeginTransaction()

            ' The key is passed as text because the inner overload takes a String.
            If Not EliminaCapitolatoControllo(PWDataConn, Tran, CStr(Chiave)) Then Throw New Exception("er_EliminaAnalisiControllo")

            Tran.Commit()
            PWDataConn.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If PWDataConn.State <> ConnectionState.Closed Then PWDataConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Elimina un Capitolato di Controllo
    ''' </summary>
    ''' <returns>Ritorna True in caso di successo, False se errore</returns>
    Public Function EliminaCapitolatoControllo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        ' Deletes every analysis of the specification first, then the header row. The first
        ' failure stops the loop and returns False, so the caller must roll back to undo deletions
        ' already done.
        Try
            ' CInt raises on a key that is not numeric, and that also ends in False.
            Dim ListaAnalisi As ArrayList = RecuperaListaAnalisiCapitolatoControllo(DBdata, DBdataTran, CInt(Chiave))
            For Each Analisi As AnalisiCapitolatoControllo In ListaAnalisi
                If Not EliminaAnalisiCapitolatoControllo(DBdata, DBdataTran, CStr(Analisi.Chiave)) _
                Then Throw New Exception("er_EliminaAnalisiCapitolatoControllo_" & Analisi.Chiave)
            Next

            Dim CampiWhere As New System.Collections.Specialized.StringCollection
            ' The delete condition is built as text from the key. Exactly one header row is
            ' expected to be removed.
            CampiWhere.Add("CHIAVE=" & Chiave)
            Dim updtCount As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_captco", CampiWhere, True)
            If updtCount <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla se l'associazione non sia già stata definita o utilizzata
    ''' </summary>
    ''' <returns>Ritorna True se l'associazione è valida, False se l'associazione già è usata</returns>
    Public Function ControllaAssociazioneCapitolatoControllo(ByVal ChiaveCapitolato As Integer, ByVal Famiglia As String, _
                                                ByVal Prodotto As String, ByVal Intestatario As String, _
                                                ByVal FaseControllo As String, ByVal TipoControllo As Integer) As Boolean
        ' Runs the check on its own connection without a transaction. Any error is logged and
        ' reported as False, the same value used for a conflicting association.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passing a Nothing transaction makes the inner overload build its command without
            ' one.
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Return ControllaAssociazioneCapitolatoControllo(DBData, Tran, ChiaveCapitolato, Famiglia, Prodotto, _
                                                Intestatario, FaseControllo, TipoControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Controlla se l'associazione non sia già stata definita o utilizzata
    ''' </summary>
    ''' <returns>Ritorna True se l'associazione è valida, False se l'associazione già è usata</returns>
    Public Function ControllaAssociazioneCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveCapitolato As Integer, ByVal Famiglia As String, _
                                                ByVal Prodotto As String, ByVal Intestatario As String, _
                                                ByVal FaseControllo As String, ByVal TipoControllo As Integer) As Boolean
        Try
            ' Overload for a caller that already holds an open connection but no transaction. It
            ' neither opens nor closes the connection.
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Return ControllaAssociazioneCapitolatoControllo(DBdata, Tran, ChiaveCapitolato, Famiglia, Prodotto, _
                                                Intestatario, FaseControllo, TipoControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Controlla se l'associazione non sia già stata definita o utilizzata
    ''' </summary>
    ''' <returns>Ritorna True se l'associazione è valida, False se l'associazione già è usata</returns>
    Public Function ControllaAssociazioneCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCapitolato As Integer, ByVal Famiglia As String, _
                                                ByVal Prodotto As String, ByVal Intestatario As String, _
                                                ByVal FaseControllo As String, ByVal TipoControllo As Integer) As Boolean
        ' Returns True only when no other specification of the company has the same family,
        ' product, holder, phase and control type.
        Try
            ' A specification bound to both a family and a product is rejected before any query:
            ' at most one of the two may be filled.
            If Not (Famiglia & "").Trim = "" AndAlso Not (Prodotto & "").Trim = "" Then Return False
            Dim campi As String = "Select COUNT(*) FROM dt_captco"
            campi &= " WHERE DITTA='" & Login.Azienda & "'"
            ' Blank values are compared as empty strings. Example: a product-only association
            ' matches existing rows whose FAMIGLIA is empty and whose PRODOTTO equals the product.
            campi &= " AND FAMIGLIA=?"
            campi &= " AND PRODOTTO=?"
            campi &= " AND INTESTATARIO=?"
            campi &= " AND FASECONTROLLO=?"
            campi &= " AND TIPOCONTROLLO=" & TipoControllo
            ' Excludes the record being edited so it does not collide with itself. Example: when
            ' editing key 7, row 7 is skipped, and a new record passes 0 so nothing is excluded.
            If ChiaveCapitolato > 0 Then campi &= " AND CHIAVE<>" & ChiaveCapitolato

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(campi, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(campi, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@FAMIGLIA", Famiglia & "")
            Comando.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            Comando.Parameters.AddWithValue("@INTESTATARIO", Intestatario & "")
            Comando.Parameters.AddWithValue("@FASECONTROLLO", FaseControllo & "")

            ' Any matching row, one or more, makes the association unavailable.
            Dim result As Integer = CInt(Comando.ExecuteScalar)
            If result > 0 Then Return False

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ricerca e riempie Capitolato associato ai nuovi dati del CQ.
    ''' </summary>
    ''' <returns>Ritorna 0 se capitolato non trovato, 1 se trovato, 2 in caso di errore.</returns>
    Public Function CercaCapitolatoControllo(ByRef Capitolato As CapitolatoControllo, ByVal Famiglia As String, _
                                    ByVal Prodotto As String, ByVal Intestatario As String, _
                                    ByVal FaseControllo As String, ByVal TipoControllo As Integer) As TelnoVan.TelnoVan.stResult
        ' Opens its own connection, with no transaction, for a one-off search. Errors become
        ' stResult.Errore rather than exceptions.
        Dim PWDataConn As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            PWDataConn.Open()
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Dim result As TelnoVan.TelnoVan.stResult = _
                CercaCapitolatoControllo(PWDataConn, Tran, Capitolato, Famiglia, Prodotto, Intestatario, _
                                                 FaseControllo, TipoControllo)

            PWDataConn.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If PWDataConn.State <> ConnectionState.Closed Then PWDataConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ricerca e riempie Capitolato associato ai nuovi dati del CQ.
    ''' </summary>
    ''' <returns>Ritorna 0 se capitolato non trovato, 1 se trovato, 2 in caso di errore.</returns>
    Public Function CercaCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef Capitolato As CapitolatoControllo, ByVal Famiglia As String, _
                                    ByVal Prodotto As String, ByVal Intestatario As String, _
                                    ByVal FaseControllo As String, ByVal TipoControllo As Integer) As TelnoVan.TelnoVan.stResult
        ' Overload for a caller-owned open connection without a transaction. It leaves the
        ' connection open.
        Try
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Return CercaCapitolatoControllo(DBdata, Tran, Capitolato, Famiglia, Prodotto, Intestatario, _
                                             FaseControllo, TipoControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function
    ''' <summary>
    ''' Ricerca e riempie Capitolato associato ai nuovi dati del CQ.
    ''' </summary>
    ''' <returns>Ritorna 0 se capitolato non trovato, 1 se trovato, 2 in caso di errore.</returns>
    Public Function CercaCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef CapitolatoOut As CapitolatoControllo, ByVal CapitolatoCerca As CapitolatoControllo) As TelnoVan.TelnoVan.stResult
        ' Unpacks the search criteria from a CapitolatoControllo and converts its TipoControllo to
        ' the integer the query expects.
        Try
            Return CercaCapitolatoControllo(DBdata, DBdataTran, CapitolatoOut, _
                                            CapitolatoCerca.Famiglia, CapitolatoCerca.Prodotto, CapitolatoCerca.Intestatario, CapitolatoCerca.FaseControllo, CInt(CapitolatoCerca.TipoControllo))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function
    ''' <summary>
    ''' Ricerca e riempie Capitolato associato ai nuovi dati del CQ.
    ''' </summary>
    ''' <returns>Ritorna 0 se capitolato non trovato, 1 se trovato, 2 in caso di errore.</returns>
    Public Function CercaCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Capitolato As CapitolatoControllo, ByVal Famiglia As String, _
                                    ByVal Prodotto As String, ByVal Intestatario As String, _
                                    ByVal FaseControllo As String, ByVal TipoControllo As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ' As in the association check, a family and a product together cannot match anything.
            ' The result is Informazione, the not-found value, and Capitolato is left untouched.
            If Not (Famiglia & "").Trim = "" AndAlso Not (Prodotto & "").Trim = "" Then Return TelnoVan.TelnoVan.stResult.Informazione

            ' Uses the same criteria as ControllaAssociazioneCapitolatoControllo, without
            ' excluding any key, and returns the row instead of a count.
            Dim sSQL As String = "SELECT * FROM dt_captco"
            sSQL &= " WHERE DITTA='" & Login.Azienda & "'"
            sSQL &= " AND FAMIGLIA=?"
            sSQL &= " AND PRODOTTO=?"
            sSQL &= " AND INTESTATARIO=?"
            sSQL &= " AND FASECONTROLLO=?"
            sSQL &= " AND TIPOCONTROLLO=" & TipoControllo

            Dim PWCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then PWCmd = New Odbc.OdbcCommand(sSQL, DBdata) Else PWCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            PWCmd.Parameters.AddWithValue("@FAMIGLIA", Famiglia & "")
            PWCmd.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            PWCmd.Parameters.AddWithValue("@INTESTATARIO", Intestatario & "")
            PWCmd.Parameters.AddWithValue("@FASECONTROLLO", FaseControllo & "")
            Dim PWAdp As New System.Data.Odbc.OdbcDataAdapter(PWCmd)
            Dim PWTab As New DataTable
            PWAdp.Fill(PWTab)

            ' Only the first matching row is used when several exist. Capitolato is assigned only
            ' on a match, so on Informazione the caller's value is unchanged.
            If PWTab.Rows.Count > 0 Then
                Capitolato = RiempiStrutturaCapitolatoControllo(PWTab.Rows(0))
            Else
                Return TelnoVan.TelnoVan.stResult.Informazione
            End If

            Return TelnoVan.TelnoVan.stResult.Trovato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Copia un Capitolato CQ con tutte le sue analisi nuove dati
    ''' </summary>
    ''' <param name="ChiaveCapitolatoOrigine">Capitolato di Origine</param>
    ''' <returns>Ritorna la chiave del nuovo capitolato, -1 in caso di errore</returns> 
    Public Function CopiaCapitolatoControllo(ByVal ChiaveCapitolatoOrigine As Integer, _
                                             ByVal Descrizione As String, ByVal Famiglia As String, _
                                             ByVal Prodotto As String, ByVal Intestatario As String, ByVal FaseControllo As String, _
                                             ByVal LivelloIspezione As String, ByVal AQL As Decimal, ByVal Note As String, _
                                             ByVal TipoControllo As TipoControllo, ByVal pianoIspezione As PianoIspezione) As Integer
        ' Runs the whole copy in one transaction, so a failing analysis insert also discards the
        ' new header. Failure is reported as -1 here, unlike the 0 used by the insert wrapper.
        Dim PWDataConn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            PWDataConn.ConnectionString = Login.DBAziendaString
            PWDataConn.Open()
            Tran = PWDataConn.BeginTransaction

            Dim Chiave As Integer = CopiaCapitolatoControllo(PWDataConn, Tran, ChiaveCapitolatoOrigine, _
                                             Descrizione, Famiglia, Prodotto, Intestatario, FaseControllo, _
                                             LivelloIspezione, AQL, Note, TipoControllo, pianoIspezione)
            ' The inner overload returns -1 on failure, which this test catches along with any
            ' other non-positive key.
            If Chiave <= 0 Then Throw New Exception("er_CopiaCapitolatoControllo")

            Tran.Commit()
            PWDataConn.Close()
            Return Chiave
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If PWDataConn.State <> ConnectionState.Closed Then PWDataConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Copia un Capitolato CQ con tutte le sue analisi nuove dati
    ''' </summary>
    ''' <param name="ChiaveCapitolatoOrigine">Capitolato di Origine</param>
    ''' <returns>Ritorna la chiave del nuovo capitolato, -1 in caso di errore</returns>
    Public Function CopiaCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCapitolatoOrigine As Integer, _
                                             ByVal Descrizione As String, ByVal Famiglia As String, _
                                             ByVal Prodotto As String, ByVal Intestatario As String, ByVal FaseControllo As String, _
                                             ByVal LivelloIspezione As String, ByVal AQL As Decimal, ByVal Note As String, _
                                             ByVal TipoControllo As TipoControllo, ByVal pianoIspezione As PianoIspezione) As Integer
        ' The new header takes the values passed in, not the origin's own fields. Only the list of
        ' analyses is taken from the origin specification.
        Try
            'recupero capitolato origine 
            Dim PWSelected As CapitolatoControllo = RecuperaCapitolatoControllo(DBdata, DBdataTran, ChiaveCapitolatoOrigine)
            ' The origin must be found with a positive key, otherwise nothing is inserted.
            If PWSelected.Chiave <= 0 Then Throw New Exception("er_RecuperaCapitolatoControllo")

            'creo nuovo capitolato
            Dim NewChiave As Integer = InserisciCapitolatoControllo(DBdata, DBdataTran, _
                                           Descrizione, Famiglia, Prodotto, Intestatario, FaseControllo, _
                                           LivelloIspezione, AQL, Note, TipoControllo, pianoIspezione)
            ' The inner insert signals failure with 0, which is converted here into the -1 path.
            If NewChiave <= 0 Then Throw New Exception("er_InserisciCapitolatoControllo")

            'ciclo per copiare le analisi nel nuovo capitolato
            Dim PWListaAnalisiFromCapitolato As ArrayList = RecuperaListaAnalisiCapitolatoControllo(DBdata, DBdataTran, PWSelected.Chiave)
            For Each Analisi As AnalisiCapitolatoControllo In PWListaAnalisiFromCapitolato
                If Not InserisciAnalisiCapitolatoControllo(DBdata, DBdataTran, NewChiave, _
                        Analisi.Codice, Analisi.Descrizione, Analisi.TipoAnalisi, Analisi.TipoRilevazione, Analisi.TipoConfronto, Analisi.UM, _
                        Analisi.NumeroDecimali, Analisi.ValoriPredefiniti, _
                        Analisi.Laboratorio, Analisi.Strumento, Analisi.LivelloAnalisi, Analisi.Note, _
                        Analisi.ValoreBase, Analisi.TolleranzaNegativa, Analisi.TolleranzaPositiva, Analisi.QuoteCritiche, _
                        Analisi.Frequenza, Analisi.DescrizioneFrequenza, Analisi.PezziPzH, Analisi.OrePzH _
                    ) _
                Then Throw New Exception("er_InserisciAnalisiCapitolatoControllo")
            Next

            ' Returns the key produced by the insert step. It becomes permanent only when the
            ' caller commits.
            Return NewChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
End Class
