' Inserts, updates and reads rows of the dt_scad table through paired overloads. One overload of
' each pair opens its own connection from Login.DBAziendaString, begins a transaction, delegates,
' commits on success and rolls back on failure. The other works on a caller's connection and
' optional transaction so it can join a larger unit of work. The connection-based overloads log
' errors and return 0 or False instead of throwing, and the wrappers turn that result back into an
' exception so control reaches the rollback. Inserting or fully updating a row requires that
' CausaleCont resolves to a TIPO in an_causalicont, which is stored as TIPOSCAD.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Web
Imports System.IO


Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Runs the connection-based overload inside its own transaction and commits only when a
    ''' positive key comes back; returns the new CHIAVE or 0. The inner overloads log and return 0
    ''' rather than throw, so the throw on a non-positive key is what routes control into the Catch
    ''' where the rollback runs.
    ''' </summary>
    Public Function InserisciRigaScadenziario_Dati(ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal DataScadenza As Integer, ByVal TipoRata As String, ByVal Intestatario As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal Ordine As Integer, ByVal Causale As String, ByVal Segno As String, ByVal Nota As String, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal CausaleCont As String, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario, ByVal Cambio As Decimal, ByVal BancaAppForz As Boolean, ByVal KScadColl As Integer, ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataScadenzaOri As Integer) As Integer
        ' registro chiave generata
        Dim DBazienda As New OdbcConnection
        Dim DBaziendaTran As OdbcTransaction = Nothing
        Try
            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()

            ' The transaction is handed on through both inner overloads, so the TIPO lookup, the
            ' MAX(CHIAVE) read and the INSERT all run inside it and are discarded together on
            ' rollback.
            DBaziendaTran = DBazienda.BeginTransaction()

            Dim Chiave As Integer
            Chiave = InserisciRigaScadenziario_Dati(DBazienda, DBaziendaTran, ChiaveFattura, TipoPagamento, Valuta, Importo, DataScadenza, TipoRata, Intestatario, NumeroFattura, DataFattura, Ordine, Causale, Segno, Nota, BancaAppoggio, BancaCliente, CausaleCont, TipoScadenziario, Cambio, BancaAppForz, KScadColl, StatoApprovazione, DataScadenzaOri)
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRigaScadenziario_Dati")
            End If

            DBaziendaTran.Commit()

            ' Finally closes only when the state is not Closed, so this close and the Finally do
            ' not conflict; the Finally covers the paths that leave through the Catch.
            DBazienda.Close()
            Return Chiave
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBaziendaTran IsNot Nothing Then
                ' DBaziendaTran is still Nothing when Open or BeginTransaction failed, so the
                ' check avoids calling Rollback on a transaction that never started.
                DBaziendaTran.Rollback()
            End If
            Return 0
        Finally
            If DBazienda.State <> ConnectionState.Closed Then
                DBazienda.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Resolves the TIPO for CausaleCont, then delegates to the overload that also takes
    ''' TipoScadClie; the two differ only by that parameter. Works on the caller's connection, and
    ''' when DBdataTran is Nothing the commands run without a transaction. Returns the new key, or 0
    ''' after logging.
    ''' </summary>
    Public Function InserisciRigaScadenziario_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal DataScadenza As Integer, ByVal TipoRata As String, ByVal Intestatario As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal Ordine As Integer, ByVal Causale As String, ByVal Segno As String, ByVal Nota As String, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal CausaleCont As String, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario, ByVal Cambio As Decimal, ByVal BancaAppForz As Boolean, ByVal KScadColl As Integer, ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataScadenzaOri As Integer) As Integer
        Try
            'Controllo del Tipo scadenza cliente
            Dim TipoScadClie As String = ""
            If (CausaleCont & "").Trim <> "" Then
                ' Accepts causal rows that belong to no company (DITTA null or empty) or to
                ' Login.Azienda, and only rows whose STATO is null or empty. CODICE is matched
                ' against the trimmed CausaleCont, which is passed as a parameter.
                Dim SQL_TipoScadClie As String = "SELECT TIPO FROM an_causalicont WHERE " & _
                                             " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " & _
                                             " (STATO IS NULL OR STATO='')" & _
                                             " AND CODICE=?"
                Dim oDBCommand_SQL_TipoScadClie As OdbcCommand
                If DBdataTran Is Nothing Then
                    oDBCommand_SQL_TipoScadClie = New OdbcCommand(SQL_TipoScadClie, DBdata)
                Else
                    oDBCommand_SQL_TipoScadClie = New OdbcCommand(SQL_TipoScadClie, DBdata, DBdataTran)
                End If
                oDBCommand_SQL_TipoScadClie.Parameters.AddWithValue("?", (CausaleCont & "").Trim)
                ' ExecuteScalar gives Nothing when no row matches and DBNull when TIPO is null;
                ' appending "" turns both into an empty string, so the next check catches them as
                ' well as a blank CausaleCont.
                TipoScadClie = oDBCommand_SQL_TipoScadClie.ExecuteScalar & ""
            End If
            ' A blank or unknown CausaleCont therefore always ends here. The exception is logged
            ' and turned into a return of 0, and no row is written.
            If (TipoScadClie & "").Trim = "" Then
                Throw New Exception("ER_NoTipoScadClie_CausaleCont_" & CausaleCont)
            End If

            Return InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ChiaveFattura, TipoPagamento, Valuta, Importo, DataScadenza, TipoRata, Intestatario, NumeroFattura, DataFattura, Ordine, Causale, Segno, Nota, BancaAppoggio, BancaCliente, CausaleCont, TipoScadenziario, Cambio, TipoScadClie, BancaAppForz, KScadColl, StatoApprovazione, DataScadenzaOri)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Writes one dt_scad row with key MAX(CHIAVE)+1 and returns that key, or 0 on any failure; the
    ''' caller owns the connection and transaction and nothing is committed here. Columns the call
    ''' does not supply start at fixed values: TOTALEPAGATO 0, PAGAMENTO 'N', STATO and the in-use
    ''' fields empty, and the distinta, effetto, livello, KREGCONT, KSEPA, abbuono, KSCADRICHIAMATA,
    ''' KANTBON and KPIANORIENTRO fields 0.
    ''' </summary>
    Public Function InserisciRigaScadenziario_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal DataScadenza As Integer, ByVal TipoRata As String, ByVal Intestatario As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal Ordine As Integer, ByVal Causale As String, ByVal Segno As String, ByVal Nota As String, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal CausaleCont As String, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario, ByVal Cambio As Decimal, ByVal TipoScadClie As String, ByVal BancaAppForz As Boolean, ByVal KScadColl As Integer, ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataScadenzaOri As Integer) As Integer
        ' registro chiave generata
        Try
            Dim DBCommand As OdbcCommand
            Dim Chiave As Integer = 1
            Dim Scad_Chiave As String = ""
            Dim sSQL As String
            sSQL = "SELECT MAX(CHIAVE) FROM dt_scad"

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' On an empty table MAX returns NULL, which becomes "" here, so Chiave keeps its start
            ' value 1; with keys up to 57 the new key is 58. The read uses the same transaction as
            ' the insert that follows.
            Scad_Chiave = DBCommand.ExecuteScalar & ""
            If Scad_Chiave <> "" Then
                Chiave = Integer.Parse(Scad_Chiave) + 1
            End If

            ' Repeated after the key read so that callers passing TipoScadClie directly are held
            ' to the same rule as the lookup overload.
            If (TipoScadClie & "").Trim = "" Then
                Throw New Exception("ER_NoTipoScadClie_CausaleCont_" & CausaleCont)
            End If

            sSQL = "INSERT INTO dt_scad (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
            sSQL = sSQL & "CHIAVE,CHIAVEFATTURA,TIPOPAGAMENTO,VALUTA,IMPORTO,TOTALEPAGATO,DATASCADENZA,TIPORATA,INTESTATARIO,"
            sSQL = sSQL & "NUMEROFATTURA,DATAFATTURA,PAGAMENTO,ORDINE,CHIAVEDISTINTA,DATADISTINTA,NOTA,CAUSALE,SEGNO,BANCAAPPOGGIO,BANCACLIENTE,CAUSALECONT,TIPOSCAD,CHIAVEEFFETTO,LIVELLO,TIPOSCADENZIARIO,KREGCONT,KSEPA,IMPABBUONO,CAMBIO,BANCAAPPFORZ,KSCADRICHIAMATA,KANTBON,"
            sSQL = sSQL & " KSCADCOLL,STATOAPPROVAZIONE,DATASCADENZAORI,KPIANORIENTRO) VALUES "
            ' Numeric values and keys are concatenated into the text, while free-text fields go as
            ' '?' placeholders. ChiaveFattura is written inside quotes even though it is an
            ' Integer.
            sSQL = sSQL & "('','" & Login.Azienda & "',0,'','','','',"
            ' Importo is rounded to two decimals, and any comma in its text becomes a point so the
            ' literal reads as SQL in any culture. For example, 1234.567 becomes 1234.57; in an
            ' Italian culture it renders as "1234,57" and is sent as 1234.57. DataScadenza is an
            ' integer written unquoted.
            sSQL = sSQL & Chiave & ",'" & ChiaveFattura & "',?,?," & Math.Round(Importo, 2).ToString.Replace(",", ".") & ",0," & DataScadenza & ",?,?,"
            sSQL = sSQL & "?,?,'N'," & Ordine & ",0,0,?,?,?,"
            sSQL = sSQL & "?,?,"
            sSQL = sSQL & "?,"
            sSQL = sSQL & "?,"
            ' TipoScadenziario here and StatoApprovazione below are enums stored as their integer
            ' values through CInt.
            sSQL = sSQL & "0,0," & CInt(TipoScadenziario) & ",0,0,0,"
            ' Cambio keeps six decimals with the same comma-to-point swap, so 1.2345678 is written
            ' as 1.234568.
            sSQL = sSQL & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & Utility.Convert_BooleanToInt(BancaAppForz) & ",0,0," & KScadColl & "," & CInt(StatoApprovazione) & "," & DataScadenzaOri & ",0)"

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds '?' by position, so these thirteen calls must follow the placeholder
            ' order in VALUES: TIPOPAGAMENTO, VALUTA, TIPORATA, INTESTATARIO, NUMEROFATTURA,
            ' DATAFATTURA, NOTA, CAUSALE, SEGNO, BANCAAPPOGGIO, BANCACLIENTE, CAUSALECONT,
            ' TIPOSCAD. Appending "" sends an empty string when an argument is Nothing.
            DBCommand.Parameters.AddWithValue("?", TipoPagamento & "")
            DBCommand.Parameters.AddWithValue("?", Valuta & "")
            DBCommand.Parameters.AddWithValue("?", TipoRata & "")
            DBCommand.Parameters.AddWithValue("?", Intestatario & "")
            DBCommand.Parameters.AddWithValue("?", NumeroFattura & "")
            DBCommand.Parameters.AddWithValue("?", DataFattura & "")
            DBCommand.Parameters.AddWithValue("?", Nota & "")
            DBCommand.Parameters.AddWithValue("?", Causale & "")
            DBCommand.Parameters.AddWithValue("?", Segno & "")
            DBCommand.Parameters.AddWithValue("?", BancaAppoggio & "")
            DBCommand.Parameters.AddWithValue("?", BancaCliente & "")
            DBCommand.Parameters.AddWithValue("?", CausaleCont & "")
            DBCommand.Parameters.AddWithValue("?", (TipoScadClie & "").Trim)
            ' An affected-row count of zero or less counts as a failed insert and reaches the
            ' caller as 0 through the Catch.
            If DBCommand.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_insert_dt_scad")
            End If

            Return Chiave
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Runs the full update inside its own transaction, commits when the inner overload returns
    ''' True, and otherwise rolls back and returns False.
    ''' </summary>
    Public Function ModificaRigaScadenziario_Dati(ByVal Chiave As Integer, ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal TotalePagato As Decimal, ByVal DataScadenza As Integer, ByVal TipoRata As String, ByVal Intestatario As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal Ordine As Integer, ByVal Causale As String, ByVal Segno As String, ByVal Nota As String, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal CausaleCont As String, ByVal ChiaveEffetto As Integer, ByVal BancaAppForz As Boolean, ByVal LivelloSollecito As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaRigaScadenziario_Dati(DBdata, DBdataTran, Chiave, ChiaveFattura, TipoPagamento, Valuta, Importo, TotalePagato, DataScadenza, TipoRata, Intestatario, NumeroFattura, DataFattura, Ordine, Causale, Segno, Nota, BancaAppoggio, BancaCliente, CausaleCont, ChiaveEffetto, BancaAppForz, LivelloSollecito) Then
                Throw New Exception("er_ModificaRigaScadenziarioFatturaVendita_Dati_" & Chiave)
            End If

            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable fields of the row with key Chiave and stamps PWDATA, PWUTENTE and
    ''' PWPROGRAMMA. TIPOSCAD is recomputed from CausaleCont with the same lookup and the same rule
    ''' as the insert path. CAMBIO, STATOAPPROVAZIONE, KREGCONT, TIPOSCADENZIARIO, KSCADCOLL and
    ''' DATASCADENZAORI are not touched.
    ''' </summary>
    Public Function ModificaRigaScadenziario_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Valuta As String, ByVal Importo As Decimal, ByVal TotalePagato As Decimal, ByVal DataScadenza As Integer, ByVal TipoRata As String, ByVal Intestatario As String, ByVal NumeroFattura As String, ByVal DataFattura As String, ByVal Ordine As Integer, ByVal Causale As String, ByVal Segno As String, ByVal Nota As String, ByVal BancaAppoggio As String, ByVal BancaCliente As String, ByVal CausaleCont As String, ByVal ChiaveEffetto As Integer, ByVal bancaAppForz As Boolean, ByVal LivelloSollecito As Integer) As Boolean
        Try
            Dim sSQL As String
            Dim DBCommand As OdbcCommand

            'Controllo del Tipo scadenza cliente
            Dim TipoScadClie As String = ""
            Dim SQL_TipoScadClie As String = ""
            If (CausaleCont & "").Trim <> "" Then
                SQL_TipoScadClie = "SELECT TIPO FROM an_causalicont WHERE " & _
                                             " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " & _
                                             " (STATO IS NULL OR STATO='')" & _
                                             " AND CODICE=?"
                Dim oDBCommand_SQL_TipoScadClie As OdbcCommand
                If DBdataTran Is Nothing Then
                    oDBCommand_SQL_TipoScadClie = New OdbcCommand(SQL_TipoScadClie, DBdata)
                Else
                    oDBCommand_SQL_TipoScadClie = New OdbcCommand(SQL_TipoScadClie, DBdata, DBdataTran)
                End If
                oDBCommand_SQL_TipoScadClie.Parameters.AddWithValue("?", (CausaleCont & "").Trim)
                TipoScadClie = oDBCommand_SQL_TipoScadClie.ExecuteScalar & ""
            End If
            If (TipoScadClie & "").Trim = "" Then
                Throw New Exception("ER_NoTipoScadClie_CausaleCont_" & CausaleCont)
            End If


            sSQL = "UPDATE dt_scad SET"
            sSQL = sSQL & " PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE='" & Login.Utente & "',"
            sSQL = sSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL = sSQL & " CHIAVEFATTURA=" & ChiaveFattura & ","
            sSQL = sSQL & " TIPOPAGAMENTO=?,"
            sSQL = sSQL & " VALUTA=?,"
            ' Importo and TotalePagato are rounded as in the insert, and Math.Round on Decimal
            ' rounds midpoints to even: 50.005 becomes 50.00 and 50.015 becomes 50.02.
            sSQL = sSQL & " IMPORTO=" & Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            sSQL = sSQL & " TOTALEPAGATO=" & Math.Round(TotalePagato, 2).ToString.Replace(",", ".") & ","
            sSQL = sSQL & " DATASCADENZA=" & DataScadenza & ","
            sSQL = sSQL & " TIPORATA=?,"
            sSQL = sSQL & " INTESTATARIO=?,"
            sSQL = sSQL & " NUMEROFATTURA=?,"
            sSQL = sSQL & " DATAFATTURA=?,"
            sSQL = sSQL & " ORDINE=" & Ordine & ","
            sSQL = sSQL & " NOTA=?,"
            sSQL = sSQL & " CAUSALE=?,"
            ' Here CAUSALECONT comes before SEGNO, the reverse of the INSERT column order, and the
            ' parameter list below follows this order.
            sSQL = sSQL & " CAUSALECONT=?,"
            sSQL = sSQL & " SEGNO=?,"
            sSQL = sSQL & " BANCAAPPOGGIO=?,"
            sSQL = sSQL & " BANCACLIENTE=?,"
            sSQL = sSQL & " TIPOSCAD=?,"
            sSQL = sSQL & " CHIAVEEFFETTO=" & ChiaveEffetto & ","
            sSQL = sSQL & " BANCAAPPFORZ=" & Utility.Convert_BooleanToInt(bancaAppForz) & ","
            sSQL = sSQL & " LIVELLO=" & LivelloSollecito
            sSQL = sSQL & " WHERE CHIAVE=" & Chiave

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' Bound by position, so this order must mirror the '?' placeholders in the SET list
            ' above; moving a SET line without moving its parameter puts values into the wrong
            ' columns.
            DBCommand.Parameters.AddWithValue("?", TipoPagamento & "")
            DBCommand.Parameters.AddWithValue("?", Valuta & "")
            DBCommand.Parameters.AddWithValue("?", TipoRata & "")
            DBCommand.Parameters.AddWithValue("?", Intestatario & "")
            DBCommand.Parameters.AddWithValue("?", NumeroFattura & "")
            DBCommand.Parameters.AddWithValue("?", DataFattura & "")
            DBCommand.Parameters.AddWithValue("?", Nota & "")
            DBCommand.Parameters.AddWithValue("?", Causale & "")
            DBCommand.Parameters.AddWithValue("?", CausaleCont & "")
            DBCommand.Parameters.AddWithValue("?", Segno & "")
            DBCommand.Parameters.AddWithValue("?", BancaAppoggio & "")
            DBCommand.Parameters.AddWithValue("?", BancaCliente & "")
            DBCommand.Parameters.AddWithValue("?", (TipoScadClie & "").Trim)

            ' Exactly one row must change. A Chiave that matches nothing yields 0 and is reported
            ' as failure, which the wrapper turns into a rollback.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaScadenziarioFatturaVendita_Dati_" & Chiave)
            End If

            Return True


        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only the note, in its own transaction, and returns True after commit or False after
    ''' rollback.
    ''' </summary>
    Public Function ModificaNotaScadenza(ByVal Chiave As Integer, ByVal Nota As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaNotaScadenza(DBdata, DBdataTran, Chiave, Nota) Then
                Throw New Exception("er_ModificaNotaScadenza_" & Chiave)
            End If

            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Sets NOTA and the audit columns on the row with key Chiave and leaves every other column as
    ''' it is. A Nothing note is stored as an empty string, and the call succeeds only when exactly
    ''' one row is updated.
    ''' </summary>
    Public Function ModificaNotaScadenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Nota As String) As Boolean
        Try
            Dim sSQL As String
            Dim DBCommand As OdbcCommand

            sSQL = "UPDATE dt_scad SET"
            sSQL = sSQL & " PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE='" & Login.Utente & "',"
            sSQL = sSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL = sSQL & " NOTA=?"
            sSQL = sSQL & " WHERE CHIAVE=" & Chiave

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("?", Nota & "")

            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaNotaScadenza_" & Chiave)
            End If

            Return True

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the approval state of one row, inside its own transaction, with the same commit
    ''' and rollback pattern as the other wrappers.
    ''' </summary>
    Public Function ModificaStatoApprDoc(ByVal Chiave As Integer, ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaStatoApprDoc(DBdata, DBdataTran, Chiave, StatoApprovazione) Then
                Throw New Exception("er_ModificaStatoApprDoc_" & Chiave)
            End If

            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes the integer value of StatoApprovazione plus the audit columns for key Chiave. No
    ''' placeholders are bound because every value comes from Login or is numeric. It fails unless
    ''' exactly one row changes.
    ''' </summary>
    Public Function ModificaStatoApprDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean
        Try
            Dim sSQL As String
            Dim DBCommand As OdbcCommand

            sSQL = "UPDATE dt_scad SET"
            sSQL = sSQL & " PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE='" & Login.Utente & "',"
            sSQL = sSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL = sSQL & " STATOAPPROVAZIONE=" & CInt(StatoApprovazione)
            sSQL = sSQL & " WHERE CHIAVE=" & Chiave

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaStatoApprDoc_" & Chiave)
            End If

            Return True

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets KREGCONT on one schedule row inside its own transaction and rolls back when the inner
    ''' overload reports failure.
    ''' </summary>
    Public Function LegaScadenzaAKRegContabile(ByVal KScad As Integer, ByVal KRegCont As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()
            If Not LegaScadenzaAKRegContabile(DBdata, DBdataTran, KScad, KRegCont) Then
                Throw New Exception("er_LegaScadenzaAKRegContabile_KScad_" & KScad)
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Delegates to Utility.SetFlag on the caller's connection and transaction, passing the table,
    ''' the value KRegCont, the column KREGCONT and the extra condition CHIAVE=KScad. Any result
    ''' other than 1 counts as failure.
    ''' </summary>
    Public Function LegaScadenzaAKRegContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KScad As Integer, ByVal KRegCont As Integer) As Boolean
        Try
            Dim AddFilter As New Collections.Specialized.StringCollection
            AddFilter.Add("CHIAVE=" & KScad)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_scad", KRegCont, "KREGCONT", AddFilter) <> 1 Then
                Throw New Exception("er_update_dt_scad_KREGCONT=" & KRegCont & "_Kscad_" & KScad)
            End If

            Return True
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns the amount paid on schedule KScad in
    ''' company currency. On an exception the Catch has no Return, so the function ends with the
    ''' Decimal default 0, the same value the inner overload returns on its own errors.
    ''' </summary>
    Public Function CalcolaImportoPagamentoScadValAz(ByVal KScad As Integer) As Decimal
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Return CalcolaImportoPagamentoScadValAz(DBdata, DBdataTran, KScad)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection but always passes a Nothing transaction to the inner overload.
    ''' On an exception it likewise falls through to the default 0.
    ''' </summary>
    Public Function CalcolaImportoPagamentoScadValAz(ByRef DBdata As OdbcConnection, ByVal KScad As Integer) As Decimal
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return CalcolaImportoPagamentoScadValAz(DBdata, DBdataTran, KScad)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
        End Try
    End Function
    Public Function CalcolaImportoPagamentoScadValAz(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KScad As Integer) As Decimal
        Try
            Dim ImporpPagatoValAz As Decimal = 0

            Dim DBCommand As OdbcCommand
            Dim sSQL As String
            ' Each payment in vl_scad_pag is divided by its own CAMBIO before summing, so payments
            ' of 100 at CAMBIO 1 and 220 at CAMBIO 1.1 give 100 + 200 = 300. Only rows with STATO
            ' null or empty count, for no company or for Login.Azienda.
            sSQL = "SELECT SUM(VALOREPAGATO /CAMBIO) AS VALOREVALAZ "
            sSQL = sSQL & " FROM vl_scad_pag WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            sSQL = sSQL & " AND CHIAVESCADENZA=" & KScad
            ' The WHERE fixes a single CHIAVESCADENZA, so grouping yields at most one row. With no
            ' payments there is no row at all, and ExecuteScalar returns Nothing.
            sSQL = sSQL & " GROUP BY CHIAVESCADENZA"

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            Dim myresult As Object = DBCommand.ExecuteScalar
            ' Nothing (no payments) and DBNull both leave the result at 0; any other value is
            ' converted through its string form with Decimal.Parse.
            If myresult IsNot Nothing AndAlso myresult IsNot DBNull.Value Then
                ImporpPagatoValAz = Decimal.Parse(CStr(myresult))
            End If

            Return ImporpPagatoValAz
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return 0
        End Try
    End Function

End Class
