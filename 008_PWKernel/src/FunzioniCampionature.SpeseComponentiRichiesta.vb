' Reads and writes three tables tied to an assistance request: notes in dt_camp_rich_note,
' expenses in dt_camp_rich_spi and components in dt_camp_rich_com. Most operations come in pairs.
' A public entry point opens an ODBC connection from Login.DBAziendaString and, for writes, begins
' a transaction. It then delegates to an overload that takes an existing connection and
' transaction, committing when that overload succeeds and rolling back when it fails. The
' connection-taking overloads let a caller chain several steps inside one transaction. Errors are
' logged through Utility.LogRecord and returned as False or Nothing instead of propagating, and
' expense rows feed AggiornaCostoTotaleRichiesta, which writes their euro sum back into
' dt_camp_rich.
Partial Public Class FunzioniCampionature

#Region "Strutture dati e variabili private"

#End Region

#Region "Commenti"

    ''' <summary>
    ''' Modifica il commento relativo ad una richiesta di assistenza con la relativa visibilità web
    ''' </summary>  
    Public Function ModificaCommentoRichiesta(ByVal Chiave As Integer, ByVal ChiaveRichiesta As Integer, ByVal Commento As String, ByVal TipiDocSuCuiRiportare As String, ByVal VisualizzaSulWeb As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        ' The connection is created before Try so the Finally block can test its state and close
        ' it even when Open or the inner call throws.
        Dim DBDati As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached
        ' before attempting a rollback.
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try

            DBDati.ConnectionString = Login.DBAziendaString

            DBDati.Open()

            DBTran = DBDati.BeginTransaction

            'Modifica il commento
            If Not Me.ModificaCommentoRichiesta(DBDati, DBTran, Chiave, ChiaveRichiesta, Commento, TipiDocSuCuiRiportare, VisualizzaSulWeb, ArgomentoNota, DataScadenza) Then
                ' Turning the inner False into an exception routes the failure into the shared
                ' Catch, which rolls back and returns False.
                Throw New Exception("er_ModificaCommento")
            End If

            ' The commit happens only after the inner overload reported success; the close that
            ' follows makes the Finally check find the connection already closed.
            DBTran.Commit()

            DBDati.Close()

            Return True
        Catch ex As Exception
            ' If Open or BeginTransaction failed, DBTran is still Nothing and there is nothing to
            ' roll back.
            If Not DBTran Is Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Finally runs on both paths, and the state check prevents a second close after the
            ' success path has already closed.
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica il commento relativo ad una richiesta di assistenza con la relativa visibilità web
    ''' </summary>  
    Public Function ModificaCommentoRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveRichiesta As Integer, ByVal Commento As String, ByVal TipiDocSuCuiRiportare As String, ByVal VisualizzaSulWeb As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        ' Neither opens, commits nor rolls back; the caller owns the connection and transaction,
        ' so this update can be part of a larger unit of work.
        Try

            ' FunzioniCommenti performs the actual update; this method only supplies the table
            ' name, the note key, the text and the extra columns.
            Dim uf As New PWKernel.FunzioniCommenti(Login)
            Dim ColCampiDaModificare As New Specialized.StringCollection

            ' Each entry is a complete "COLUMN=value" fragment; a Nothing argument becomes an
            ' empty string before Utility.ValidateString with StringaSQL matching, so
            ' TipiDocSuCuiRiportare = Nothing yields TIPIDOCUMENTO=''.
            ColCampiDaModificare.Add("TIPIDOCUMENTO='" & Utility.ValidateString(If(TipiDocSuCuiRiportare, ""), TelnoVan.TelnoVan.MatchType.StringaSQL) & "'")
            ' Boolean.ToString gives "True" or "False", and lowering it stores the text 'true' or
            ' 'false'.
            ColCampiDaModificare.Add("VISUALIZZAWEB='" & VisualizzaSulWeb.ToString.ToLower & "'")
            ColCampiDaModificare.Add("ARGOMENTONOTA='" & Utility.ValidateString(If(ArgomentoNota, ""), TelnoVan.TelnoVan.MatchType.StringaSQL) & "'")
            ' The integer is written unquoted, so a DataScadenza of 0 is stored as the number 0.
            ColCampiDaModificare.Add("DATASCADENZA=" & DataScadenza)

            If Not uf.ModificaCommento(DBdata, DBdataTran, "dt_camp_rich_note", Chiave, Commento, ColCampiDaModificare, False, True) Then
                ' The key is placed in the exception text so the log shows which note failed.
                Throw New Exception("er_ModificaCommento_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina il commento relativo ad una richiesta di assistenza
    ''' </summary>
    Public Function EliminaCommentoRichiesta(ByVal ChiaveCommento As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction

            ' The delete runs inside a transaction so that whatever FunzioniCommenti changes can
            ' be undone if it reports failure.
            If Not EliminaCommentoRichiesta(DBdata, DBtran, ChiaveCommento) Then
                Throw New Exception("er_EliminaCommento_" & ChiaveCommento)
            End If

            DBtran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBtran Is Nothing Then
                DBtran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina il commento relativo ad una richiesta di assistenza
    ''' </summary>
    Public Function EliminaCommentoRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCommento As Integer) As Boolean
        Try
            Dim uf As New PWKernel.FunzioniCommenti(Login)
            Dim ColChiaviDaEliminare As New Specialized.StringCollection

            ' A single "CHIAVE=n" fragment is the only filter, so only the note with that key is
            ' targeted.
            ColChiaviDaEliminare.Add("CHIAVE=" & ChiaveCommento)

            ' Success is whatever FunzioniCommenti.EliminaCommento reports; this method does not
            ' count the rows removed.
            If Not uf.EliminaCommento(DBdata, DBdataTran, "dt_camp_rich_note", ColChiaviDaEliminare) Then
                Throw New Exception("er_EliminaCommento_" & ChiaveCommento)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Spese di magazzino richiesta"
    ''' <summary>
    ''' Maps the current row of an enumerator the caller has already advanced with MoveNext; any
    ''' failed conversion is logged and yields Nothing instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaSpesaRichiesta(ByVal RigheDati As IEnumerator(Of DataRow)) As SpesaRichiesta
        Try
            Dim st As New SpesaRichiesta

            st.Chiave = RigheDati.Current.Item("CHIAVE")
            st.ChiaveRichiesta = RigheDati.Current.Item("CHIAVERICHIESTA")
            st.CodiceSpesa = RigheDati.Current.Item("CODSPESA")
            ' DATA is the only column checked for DBNull; when it is null st.Data keeps its
            ' default value.
            If Not RigheDati.Current("DATA") Is DBNull.Value Then st.Data = RigheDati.Current("DATA")
            st.ValoreValuta = RigheDati.Current.Item("VALOREVALUTA")
            st.Valuta = RigheDati.Current.Item("VALUTA")
            st.Cambio = RigheDati.Current.Item("CAMBIO")
            st.ValoreEuro = RigheDati.Current.Item("VALOREEURO")

            Return st
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative ad una spesa associata ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaSpesaRichiesta(ByVal Chiave As Integer) As SpesaRichiesta
        Dim DBDati As New Odbc.OdbcConnection
        Try

            DBDati.ConnectionString = Login.DBAziendaString

            DBDati.Open()

            ' Nothing is passed as the transaction because this path only reads.
            Dim st As SpesaRichiesta = RecuperaSpesaRichiesta(DBDati, Nothing, Chiave)

            DBDati.Close()
            Return st
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative ad una spesa associata ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaSpesaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As SpesaRichiesta
        Try
            ' Shortcut for callers that hold an open connection but no transaction.
            Return RecuperaSpesaRichiesta(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative ad una spesa associata ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaSpesaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As SpesaRichiesta
        Try

            Dim SQL As String = "SELECT * FROM dt_camp_rich_spi WHERE CHIAVE=" & Chiave
            ' Utility.GetIEnumerator returning Nothing is turned into an exception that carries
            ' the SQL text, so the log shows the failing query.
            Dim DRS As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            If DRS Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim st As SpesaRichiesta = Nothing
            ' Starting from an empty SpesaRichiesta means a key with no row returns a default
            ' object rather than Nothing; Nothing signals only a query or mapping error.
            st = New SpesaRichiesta
            ' The loop keeps whatever the last row produced, so if several rows matched, only the
            ' last would be returned.
            Do While DRS.MoveNext
                st = RiempiStrutturaSpesaRichiesta(DRS)
            Loop

            Return st
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative alle spese associate ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaSpesaRichiesta_DaChiaveRichiesta(ByVal ChiaveRichiesta As Integer) As List(Of SpesaRichiesta)
        Dim DBDati As New Odbc.OdbcConnection
        Try

            DBDati.ConnectionString = Login.DBAziendaString

            DBDati.Open()

            Dim st As List(Of SpesaRichiesta) = RecuperaSpesaRichiesta_DaChiaveRichiesta(DBDati, Nothing, ChiaveRichiesta)

            DBDati.Close()
            Return st
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative alle spese associate ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaSpesaRichiesta_DaChiaveRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRichiesta As Integer) As List(Of SpesaRichiesta)
        Try
            Return RecuperaSpesaRichiesta_DaChiaveRichiesta(DBdata, Nothing, ChiaveRichiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative alle spese associate ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaSpesaRichiesta_DaChiaveRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer) As List(Of SpesaRichiesta)
        Try

            ' Every expense row of the request is read, in whatever order the driver returns them,
            ' since there is no ORDER BY.
            Dim SQL As String = "SELECT * FROM dt_camp_rich_spi WHERE CHIAVERICHIESTA=" & ChiaveRichiesta
            Dim DRS As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            If DRS Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            ' No matching rows give an empty list, while Nothing is returned only when the query
            ' fails.
            Dim Lista As List(Of SpesaRichiesta) = New List(Of SpesaRichiesta)
            Do While DRS.MoveNext
                ' A row whose mapping failed is added as a Nothing entry, so consumers of the list
                ' may meet Nothing items.
                Lista.Add(RiempiStrutturaSpesaRichiesta(DRS))
            Loop

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce nella tabella delle spese della richiesta l'importo relativo alla spesa sostenuta
    ''' </summary>
    ''' <param name="ChiaveRichiesta">Chiave della richiesta a cui associare il costo</param>
    ''' <param name="CodiceSpesa">Codice caratterizzante del costo (vedi tabella dt_fl3)</param>
    ''' <param name="Data">Data di inserimento del costo in formato intero AAAAMMGG</param>
    Public Function InserisciSpesaRichiesta(ByVal ChiaveRichiesta As Integer, ByVal CodiceSpesa As String, ByVal Data As Integer, ByVal ValoreValuta As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal) As Boolean
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction

            If Not InserisciSpesaRichiesta(DBdata, DBtran, ChiaveRichiesta, CodiceSpesa, Data, ValoreValuta, Valuta, Cambio, ValoreEuro) Then
                Throw New Exception("Er_Insert")
            End If

            DBtran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Logging here happens before the rollback, unlike the note wrappers above.
            Utility.LogRecord(ex, Login.Utente)
            If Not DBtran Is Nothing Then
                DBtran.Rollback()
            End If
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce nella tabella delle spese della richiesta l'importo relativo alla spesa sostenuta
    ''' </summary>
    ''' <param name="ChiaveRichiesta">Chiave della richiesta a cui associare il costo</param>
    ''' <param name="CodiceSpesa">Codice caratterizzante del costo (vedi tabella dt_fl3)</param>
    ''' <param name="Data">Data di inserimento del costo in formato intero AAAAMMGG</param>
    Public Function InserisciSpesaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal CodiceSpesa As String, ByVal Data As Integer, ByVal ValoreValuta As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal) As Boolean
        Try

            ' The audit columns get fixed values (0, empty strings, empty STATO) plus the user,
            ' application tab and company from Login, and PWDATA comes from the database's
            ' CURRENT_TIMESTAMP.
            Dim SQL As String = "INSERT INTO dt_camp_rich_spi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERICHIESTA,CODSPESA,DATA,VALOREVALUTA,VALUTA,CAMBIO,VALOREEURO)"
            SQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"    'INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO
            ' The new key is computed inside the INSERT as the current maximum plus one, and
            ' COALESCE gives 1 when the table is empty; for example, an existing maximum of 41
            ' produces 42.
            SQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_camp_rich_spi AS NEWK),"    'CHIAVE
            SQL &= ChiaveRichiesta & ","    'CHIAVERICHIESTA
            SQL &= "'" & Utility.ValidateString(If(CodiceSpesa, ""), TelnoVan.TelnoVan.MatchType.StringaSQL) & "',"    'CODSPESA
            SQL &= Data & ","    'DATA
            ' Decimals are rounded to six places and any comma is replaced with a point, so a
            ' comma-decimal culture still yields a SQL literal: 12.3456789 becomes "12,345679" and
            ' then "12.345679".
            SQL &= Math.Round(ValoreValuta, 6).ToString.Replace(",", ".") & ","    'VALOREVALUTA
            ' The currency is trimmed before validation, so " EUR " is stored as 'EUR', and
            ' Nothing becomes ''.
            SQL &= "'" & Utility.ValidateString(If(Valuta, "").Trim, TelnoVan.TelnoVan.MatchType.StringaSQL) & "',"    'VALUTA
            SQL &= Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","    'CAMBIO
            SQL &= Math.Round(ValoreEuro, 6).ToString.Replace(",", ".")    'VALOREEURO
            SQL &= ")"

            Dim cmd As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)

            ' Exactly one inserted row counts as success; any other count is a failure that makes
            ' the wrapper roll back.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciSpesaRichiesta")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Somma tutte le spese associate ad un intervento e aggiorna il costo totale
    ''' </summary>
    ''' <param name="ChiaveRichiesta">Chiave della richiesta</param>    
    Public Function AggiornaCostoTotaleRichiesta(ByVal ChiaveRichiesta As String) As Boolean
        ' ChiaveRichiesta arrives as a String and is converted implicitly to the Integer parameter
        ' of the inner overload; a non-numeric value throws during that conversion and ends in
        ' Catch with False.
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction

            If Not AggiornaCostoTotaleRichiesta(DBdata, DBtran, ChiaveRichiesta) Then
                Throw New Exception("Er_AggiornaCostoTotaleRichiesta_ChiaveRichiesta" & ChiaveRichiesta)
            End If

            DBtran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The inner overload rolls back the same transaction on its own errors, which sets its
            ' Connection to Nothing; the extra check skips a second rollback in that case.
            If Not DBtran Is Nothing AndAlso DBtran.Connection IsNot Nothing Then
                DBtran.Rollback()
            End If
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Somma tutte le spese associate ad un intervento e aggiorna il costo totale
    ''' </summary>
    ''' <param name="ChiaveRichiesta">Chiave della richiesta</param>    
    Public Function AggiornaCostoTotaleRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer) As Boolean
        Try

            ' The request is loaded within the same transaction, and a result whose Chiave is not
            ' positive is treated as "request not found".
            Dim st As PWKernel.FunzioniCampionature.Richiesta = RecuperaRichiesta(DBdata, DBdataTran, ChiaveRichiesta)

            If Not st.Chiave > 0 Then
                Throw New Exception("er_RecuperaRichiesta_" & ChiaveRichiesta)
            End If

            ' The total is the sum of the euro values of all expense rows for the request.
            Dim SQL As String = "SELECT SUM(VALOREEURO) AS VALORE FROM dt_camp_rich_spi WHERE CHIAVERICHIESTA=" & st.Chiave
            Dim cmd As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)

            Dim Costo As New Decimal
            ' With no expense rows SUM returns NULL, so Costo stays 0 and COSTOTOTALE is written
            ' as 0.
            Costo = 0

            If Not cmd.ExecuteScalar Is DBNull.Value Then Costo = cmd.ExecuteScalar

            'Aggiorna la richiesta
            SQL = "UPDATE dt_camp_rich  SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE='" & Login.Utente & "',"
            SQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The total uses the same six-decimal rounding and point separator as the insert.
            SQL &= " COSTOTOTALE=" & Math.Round(Costo, 6).ToString.Replace(",", ".")
            ' ROI is written only when Pmv is positive and the cost is nonzero, which avoids
            ' dividing by zero and otherwise leaves the stored ROI unchanged; for example, Pmv 150
            ' and Costo 60 write ROI=2.5.
            If st.Pmv > 0 AndAlso Costo <> 0 Then SQL &= " ,ROI=" & Math.Round(st.Pmv / Costo, 6).ToString.Replace(",", ".")
            SQL &= " WHERE CHIAVE=" & st.Chiave
            cmd = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)

            ' Exactly one updated row is required, so a request key matching nothing or several
            ' rows fails.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("Er_AggiornaCostoTotaleRichiesta _ChiaveRichiesta_" & st.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Unlike the other connection-taking overloads, this one rolls back the caller's
            ' transaction itself on error, so the caller cannot keep using that transaction
            ' afterwards.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one expense row in its own transaction; it does not recompute COSTOTOTALE, so
    ''' callers that need the total to stay current must call AggiornaCostoTotaleRichiesta
    ''' afterwards.
    ''' </summary>
    Public Function EliminaSpesaRichiesta(ByVal Chiave As Integer) As Boolean
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try

            DBDati.ConnectionString = Login.DBAziendaString

            DBDati.Open()

            DBTran = DBDati.BeginTransaction

            If Not Me.EliminaSpesaRichiesta(DBDati, DBTran, Chiave) Then
                Throw New Exception("er_EliminaSpesaRichiesta_" & Chiave)
            End If

            DBTran.Commit()

            DBDati.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina la spesa associata ad un intervento
    ''' </summary>
    ''' <param name="Chiave">Chiave record Spesa Associata da eliminare</param>
    Public Function EliminaSpesaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try

            Dim SelClause As New Specialized.StringCollection

            SelClause.Add("CHIAVE=" & Chiave)

            ' Utility.DeleteRecord must report exactly one row, so a key that matches nothing is
            ' treated as a failure and rolled back by the wrapper.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_camp_rich_spi", SelClause) = 1 Then
                Throw New Exception("er_EliminaSpesaRichiesta_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Componenti della Richiesta"
    ''' <summary>
    ''' Maps the current enumerator row into a ComponenteRichiesta; unlike the expense mapping, no
    ''' column is checked for DBNull here, and any failed conversion is logged and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaComponentiRichiesta(ByVal RigheDati As IEnumerator(Of DataRow)) As ComponenteRichiesta
        Try
            Dim st As New ComponenteRichiesta

            st.Chiave = RigheDati.Current.Item("CHIAVE")
            st.ChiaveRichiesta = RigheDati.Current.Item("CHIAVERICHIESTA")
            st.Tipo = RigheDati.Current.Item("TIPO")
            st.CodProdotto = RigheDati.Current.Item("CODPROD")
            st.DescProd = RigheDati.Current.Item("DESCPROD")
            st.Quantita = RigheDati.Current.Item("QUANTITA")
            st.Um = RigheDati.Current.Item("UM")
            st.Nota = RigheDati.Current.Item("NOTA")

            Return st
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative ad una componente associata ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaComponenteRichiesta(ByVal Chiave As Integer) As ComponenteRichiesta
        Dim DBDati As New Odbc.OdbcConnection
        Try

            DBDati.ConnectionString = Login.DBAziendaString

            DBDati.Open()

            ' The read goes through the transaction-taking overload with Nothing, since no write
            ' is involved.
            Dim st As ComponenteRichiesta = RecuperaComponenteRichiesta(DBDati, Nothing, Chiave)

            DBDati.Close()
            Return st
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative ad una componente associata ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaComponenteRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As ComponenteRichiesta
        Try
            ' Shortcut for callers that already hold an open connection without a transaction.
            Return RecuperaComponenteRichiesta(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative ad una componente associata ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaComponenteRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As ComponenteRichiesta
        Try

            ' The component is looked up by its own key in dt_camp_rich_com, concatenated as an
            ' integer.
            Dim SQL As String = "SELECT * FROM dt_camp_rich_com WHERE CHIAVE=" & Chiave
            Dim DRS As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            If DRS Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim st As ComponenteRichiesta = Nothing
            ' A key with no row returns this empty ComponenteRichiesta rather than Nothing, and
            ' only the last matching row would survive the loop.
            st = New ComponenteRichiesta
            Do While DRS.MoveNext
                st = RiempiStrutturaComponentiRichiesta(DRS)
            Loop

            Return st
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative alle componenti associate ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaComponenti_DaChiaveRichiesta(ByVal ChiaveRichiesta As Integer) As List(Of ComponenteRichiesta)
        Dim DBDati As New Odbc.OdbcConnection
        Try

            DBDati.ConnectionString = Login.DBAziendaString

            DBDati.Open()

            ' All components of the request are loaded in one query on a connection that is closed
            ' immediately afterwards.
            Dim lst As List(Of ComponenteRichiesta) = RecuperaComponenti_DaChiaveRichiesta(DBDati, Nothing, ChiaveRichiesta)

            DBDati.Close()
            Return lst
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Carica le informazioni relative alle componenti associate ad una richiesta di assistenza
    ''' </summary>
    Public Function RecuperaComponenti_DaChiaveRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRichiesta As Integer) As List(Of ComponenteRichiesta)
        Try
            ' Delegates with Nothing as the transaction, for callers that hold an open connection
            ' but no transaction.
            Return RecuperaComponenti_DaChiaveRichiesta(DBdata, Nothing, ChiaveRichiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
