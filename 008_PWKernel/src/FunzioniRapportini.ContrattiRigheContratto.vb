' Reads and writes contract records (dt_contrass) for the current company, together with their
' product rows (dt_contrass_rows) and the product- and family-level forecasts. Most operations
' come in overloads. The short overload opens its own connection from Login.DBAziendaString. Write
' operations also start a transaction, commit when the inner call succeeds and roll back
' otherwise. The overload that takes a connection and a transaction does the SQL work, logs any
' error and reports failure through its return value (Nothing, 0 or False) instead of throwing, so
' a caller can chain several calls in one transaction and decide whether to commit. New keys are
' computed as MAX(CHIAVE)+1 inside the caller's transaction. Deleting a contract also removes its
' rows and forecasts and detaches the offer headers that reference it.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniRapportini

#Region " Preventivi - Previste per Famiglia"

    ''' <summary>
    ''' Opens a dedicated connection and returns the family forecasts of contract Chiave. A contract
    ''' with no forecasts gives an empty list, while any error is logged and gives Nothing, so
    ''' callers must test for Nothing separately from Count = 0.
    ''' </summary>
    Public Function RecuperaPrevistiFamigliaContratto(ByVal Chiave As Integer) As List(Of RigaContrattoPrevistaFamiglia)
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            ' The result is assigned to the function name so that the explicit Close can run
            ' before returning; the Finally block closes the connection only if an exception left
            ' it open.
            RecuperaPrevistiFamigliaContratto = RecuperaPrevistiFamigliaContratto(DB, Nothing, Chiave)
            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for a caller-owned connection without a transaction; it forwards Nothing as the
    ''' transaction and does not open or close the connection.
    ''' </summary>
    Public Function RecuperaPrevistiFamigliaContratto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As List(Of RigaContrattoPrevistaFamiglia)
        Try
            Return RecuperaPrevistiFamigliaContratto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ritorna delle le ENTRY delle previsioni indicate per far funzionare la quadratura dei rappporti.
    ''' </summary>
    Public Function RecuperaPrevistiFamigliaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As List(Of RigaContrattoPrevistaFamiglia)

        Try
            Dim Sql As String
            ' Chiave is an Integer, so it is concatenated as a plain numeric literal; all columns
            ' are read and mapped to the structure by
            ' RiempiStrutturaRigaContrattoPrevistaFamiglia.
            Sql = "SELECT * FROM dt_contrass_prev_fam WHERE CHIAVECONTR = " & Chiave
            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            Dim ret As New List(Of RigaContrattoPrevistaFamiglia)

            ' MoveNext is called before each read, so the first row is positioned correctly and an
            ' empty result never calls the mapping function.
            Do While Righe.MoveNext()
                ret.Add(RiempiStrutturaRigaContrattoPrevistaFamiglia(Righe))
            Loop

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region " Preventivi - Previste per Prodotto"

    ''' <summary>
    ''' Same open/query/close pattern as the family version, but it returns the product-level
    ''' forecasts from dt_contrass_prev for contract Chiave.
    ''' </summary>
    Public Function RecuperaPrevistiContratto(ByVal Chiave As Integer) As List(Of RigaContrattoPrevista)
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            RecuperaPrevistiContratto = RecuperaPrevistiContratto(DB, Nothing, Chiave)
            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function
    Public Function RecuperaPrevistiContratto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As List(Of RigaContrattoPrevista)
        Try
            Return RecuperaPrevistiContratto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ritorna delle le ENTRY delle previsioni indicate per far funzionare la quadratura dei rappporti.
    ''' </summary>
    Public Function RecuperaPrevistiContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As List(Of RigaContrattoPrevista)

        Try
            Dim Sql As String
            ' One entry is built per row matching the contract key, in the order the database
            ' returns them; no sorting is applied.
            Sql = "SELECT * FROM dt_contrass_prev WHERE CHIAVECONTR = " & Chiave
            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            Dim ret As New List(Of RigaContrattoPrevista)

            Do While Righe.MoveNext()
                ret.Add(RiempiStrutturaRigaContrattoPrevista(Righe))
            Loop

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region " Gestione Contratto Rapportino "

    ''' <summary>
    ''' Looks for another contract of the same customer and type whose validity period overlaps the
    ''' range DataInizio–DataFine, using a dedicated connection; returns Nothing when none is found
    ''' or on error.
    ''' </summary>
    Public Function RecuperaContrattoRapportinoPerDate(ByVal ChiaveContrattoAttuale As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Cliente As String, ByVal Tipo As TipoRapportino) As ContrattoRapportino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaContrattoRapportinoPerDate = RecuperaContrattoRapportinoPerDate(DBdata, Nothing, ChiaveContrattoAttuale, DataInizio, DataFine, Cliente, Tipo)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaContrattoRapportinoPerDate(ByRef DBdata As OdbcConnection, ByVal ChiaveContrattoAttuale As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Cliente As String, ByVal Tipo As TipoRapportino) As ContrattoRapportino
        Try
            Return RecuperaContrattoRapportinoPerDate(DBdata, Nothing, ChiaveContrattoAttuale, DataInizio, DataFine, Cliente, Tipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaContrattoRapportinoPerDate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContrattoAttuale As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Cliente As String, ByVal Tipo As TipoContratto) As ContrattoRapportino
        Dim Sql As String
        Dim Ret As ContrattoRapportino
        Try

            ' Only rows with no company or with the current Login.Azienda are considered, and only
            ' those whose STATO is null or empty.
            Sql = "SELECT * FROM dt_contrass WHERE (DITTA IS NULL OR DITTA ='' OR DITTA ='" & Login.Azienda & "') AND (STATO IS NULL OR STATO ='')"

            ' Overlap test. A contract matches if its start or its end falls inside the range, or
            ' if it strictly encloses the range. With a range of 100–200: 50–150 matches through
            ' DATAFINE, 150–250 matches through DATAINIZIO, 50–250 matches through the third
            ' clause, and 210–300 does not match. Equal boundaries are caught by BETWEEN, which is
            ' inclusive.
            Sql &= " AND((DATAINIZIO BETWEEN " & DataInizio & " AND " & DataFine & " OR DATAFINE BETWEEN " & DataInizio & " AND " & DataFine & ")"
            Sql &= " OR (DATAINIZIO < " & DataInizio & " AND DATAFINE > " & DataFine & "))"

            Sql &= " AND CLIENTE = '" & Utility.ValidateString(Cliente) & "'"

            ' An Integer in an If is true when it is non-zero, so a positive key excludes that
            ' contract from the search, and a key of 0 excludes nothing.
            If ChiaveContrattoAttuale Then
                Sql &= " AND CHIAVE <> " & ChiaveContrattoAttuale
            End If
            ' The enum value is concatenated as its underlying number, so TIPOCONTR is compared
            ' numerically.
            Sql &= " AND (TIPOCONTR = " & Tipo & " )"

            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            Ret = Nothing
            ' Each matching row overwrites Ret, so when several contracts overlap, the one
            ' returned is the last one the reader produced; Ret stays Nothing when there is no
            ' match.
            Do While Righe.MoveNext()
                Ret = RiempiStrutturaContrattoRapportino(Righe)
            Loop
            RecuperaContrattoRapportinoPerDate = Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a contract in its own transaction. It returns the new key on success and -1 on any
    ''' failure, after rolling back.
    ''' </summary>
    Public Function InserisciContrattoRapportino(ByVal Numero As String, ByVal DataContratto As Integer, ByVal DataInizio As Integer, _
                 ByVal DataFine As Integer, ByVal Cliente As String, ByVal Descrizione As String, ByVal Tipo As FunzioniRapportini.TipoContratto) As Integer


        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Chiave As Integer = InserisciContrattoRapportino(DBdata, DBdataTran, Numero, DataContratto, DataInizio, DataFine, Cliente, Descrizione, Tipo)

            ' The inner overload returns 0 on failure, so any non-positive key is turned into an
            ' exception to reach the rollback path.
            If Chiave > 0 Then
                DBdataTran.Commit()
                DBdata.Close()
                Return Chiave
            Else
                Throw New Exception("Er_InserisciContrattoRapportino")
            End If

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts the contract header inside the caller's transaction. It returns the new key, or 0
    ''' after logging if anything fails; the caller is responsible for rolling back.
    ''' </summary>
    Public Function InserisciContrattoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Numero As String, ByVal DataContratto As Integer, ByVal DataInizio As Integer, _
               ByVal DataFine As Integer, ByVal Cliente As String, ByVal Descrizione As String, ByVal Tipo As FunzioniRapportini.TipoContratto) As Integer
        Try

            ' The key is taken as MAX(CHIAVE)+1 within the same transaction. COALESCE makes it 1
            ' when the table is empty.
            Dim Chiave As Integer
            Dim p As OdbcCommand
            Dim Sql As String

            ' INSERT del contratto
            Chiave = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_contrass", DBdata, DBdataTran).ExecuteScalar())

            ' The lock columns INUSE/USERINUSE/PRGINUSE start cleared, the PW* columns stamp the
            ' current time, user and program, DITTA is the current company and STATO is empty.
            ' STATOCONTR and DATACHIUSURA start at 0. Only Cliente, Numero and Descrizione pass
            ' through ValidateString.
            Sql = "INSERT INTO dt_contrass (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE," & _
                  "CLIENTE,TIPOCONTR,NUMEROCONTR,DATACONTR,DATAINIZIO,DATAFINE,DESCRIZIONE,STATOCONTR,DATACHIUSURA) " & _
                  "VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & Chiave & ",'" & Utility.ValidateString(Cliente) & "'," & _
                  Tipo & ",'" & Utility.ValidateString(Numero) & "'," & DataContratto & "," & DataInizio & "," & DataFine & ",'" & Utility.ValidateString(Descrizione) & "',0,0);"

            p = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Exactly one row must be inserted; any other count throws, and the Catch block
            ' converts it into a 0 result.
            If p.ExecuteNonQuery <> 1 Then Throw New Exception

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Updates a contract in its own transaction. It returns True only when the inner update
    ''' succeeded and the commit completed; otherwise it rolls back and returns False.
    ''' </summary>
    Public Function ModificaContrattoRapportino(ByVal Chiave As Integer, ByVal Numero As String, ByVal DataContratto As Integer, ByVal DataInizio As Integer, _
                        ByVal DataFine As Integer, ByVal Cliente As String, ByVal Descrizione As String, ByVal Tipo As TipoContratto) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()



            If Not ModificaContrattoRapportino(DBdata, DBdataTran, Chiave, Numero, DataContratto, DataInizio, DataFine, Cliente, Descrizione, Tipo) Then
                Throw New Exception("er_ModificaContrattoRapportino_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Rewrites number, description, customer, dates and type, and refreshes the PW* audit stamp.
    ''' DITTA, STATO, STATOCONTR and DATACHIUSURA are left unchanged.
    ''' </summary>
    Public Function ModificaContrattoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Numero As String, ByVal DataContratto As Integer, ByVal DataInizio As Integer, _
            ByVal DataFine As Integer, ByVal Cliente As String, ByVal Descrizione As String, ByVal Tipo As TipoContratto) As Boolean


        Try
            Dim p As OdbcCommand
            Dim Sql As String

            Sql = "UPDATE dt_contrass SET"
            Sql += " PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE='" & Login.Utente & "',"
            Sql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            Sql += " NUMEROCONTR = '" & Utility.ValidateString(Numero) & "',"
            Sql += " DESCRIZIONE='" & Utility.ValidateString(Descrizione) & "',"
            Sql += " CLIENTE='" & Utility.ValidateString(Cliente) & "',"
            Sql += " DATACONTR=" & DataContratto & ","
            Sql += " DATAINIZIO=" & DataInizio & ","
            Sql += " DATAFINE=" & DataFine & ","
            Sql += " TIPOCONTR=" & Tipo

            Sql += " WHERE CHIAVE=" & Chiave
            p = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Exactly one row must be affected. A non-existent key updates 0 rows and therefore
            ' yields False.
            If p.ExecuteNonQuery <> 1 Then Throw New Exception

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False


        End Try
    End Function

    ''' <summary>
    ''' Deletes a contract and everything attached to it in a single transaction, so a failure in
    ''' any step leaves the database unchanged after the rollback.
    ''' </summary>
    Public Function EliminaContrattoRapportino(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaContrattoRapportino(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("Er_EliminaContrattoRapportino_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Performs the cascading delete inside the caller's transaction. Chiave is passed ByRef but
    ''' never modified. A False result means some statements may already have run, so the caller
    ''' must roll back.
    ''' </summary>
    Public Function EliminaContrattoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try

            Dim Condizioni As Specialized.StringCollection

            ' Cancellazione del contratto
            Condizioni = New Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & Chiave)

            ' The header must delete exactly one row. If the key is missing, the method fails
            ' before any child table is touched.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_contrass", Condizioni, True) = 1 Then
                Throw New Exception("Er_EliminaContrattoRapportino_" & Chiave)
            End If

            ' Cancellazione delle righe e delle previsioni del contratto
            Condizioni = New Specialized.StringCollection
            Condizioni.Add("CHIAVECONTR=" & Chiave)

            ' Child deletes accept zero rows, because a contract may have no rows or forecasts;
            ' only a negative result from DeleteRecord is treated as an error.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_contrass_rows", Condizioni, True) < 0 Then
                Throw New Exception("Er_EliminaContrattoRapportinoRighe_" & Chiave)
            End If

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_contrass_prev", Condizioni, True) < 0 Then
                Throw New Exception("Er_EliminaContrattoRapportinoPreviste_" & Chiave)
            End If

            ' The family forecasts are removed with the same CHIAVECONTR condition used for the
            ' rows and the product forecasts.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_contrass_prev_fam", Condizioni, True) < 0 Then
                Throw New Exception("Er_EliminaContrattoRapportinoPreviste_" & Chiave)
            End If

            Condizioni = New Specialized.StringCollection
            Condizioni.Add("CHIAVECONTRATTO = " & Chiave)

            ' SetFlag is asked to write 0 into CHIAVECONTRATTO on the dt_offven_head rows that
            ' reference this contract, so those headers are kept but no longer point to the
            ' deleted key. Only a negative result counts as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_offven_head", 0, "CHIAVECONTRATTO", Condizioni) < 0 Then
                Throw New Exception("er_UPDATE_dt_offven_head_CHIAVECONTRATTO")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Righe del Contratto Rapportino "

    ''' <summary>
    ''' Adds a product row to contract kContratto in its own transaction. It returns the new row
    ''' key, or -1 after rolling back.
    ''' </summary>
    Public Function InserisciRigaContratto(ByVal kContratto As Integer, ByVal codProdotto As String, _
                                           ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                           ByVal QtaEffettiva As Decimal) As Integer


        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Chiave As Integer = InserisciRigaContratto(DBdata, DBdataTran, kContratto, codProdotto, DataInizio, DataFine, QtaEffettiva)

            ' As with the contract insert, the inner call returns 0 on failure, so only a positive
            ' key is committed.
            If Chiave > 0 Then
                DBdataTran.Commit()
                DBdata.Close()
                Return Chiave
            Else
                Throw New Exception("Er_InserisciRigaContratto")
            End If

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row into dt_contrass_rows inside the caller's transaction and returns its key,
    ''' or 0 after logging an error. kContratto is written as given, without checking that the
    ''' contract exists.
    ''' </summary>
    Public Function InserisciRigaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kContratto As Integer, ByVal codProdotto As String, _
                                           ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                           ByVal QtaEffettiva As Decimal) As Integer
        Try

            Dim Chiave As Integer

            ' ExecuteScalar returns an object that is implicitly converted to Integer; MAX+1 with
            ' COALESCE gives 1 for an empty table, so the <= 0 check only trips on an unexpected
            ' value.
            Chiave = New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1, 1) FROM dt_contrass_rows", DBdata, DBdataTran).ExecuteScalar()
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRigaContratto_CalcoloChiave")
            End If

            Dim Sql As String

            Sql = "INSERT INTO dt_contrass_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVECONTR,CODPRODOTTO,DATAINIZIO,DATAFINE,QTAEFFETTIVA)"
            ' Unlike the contract insert, USERINUSE is filled with Login.SessionID rather than an
            ' empty string.
            Sql += " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            Sql += Chiave & ","
            Sql += kContratto & ","
            Sql += "'" & Utility.ValidateString(codProdotto) & "',"
            Sql += DataInizio & ","
            Sql += DataFine & ","
            ' The quantity is rounded to 6 decimals and any comma is replaced with a dot, so that
            ' a culture using a decimal comma still produces a valid SQL number. For example,
            ' 2.1234567 becomes "2,123457" under such a culture and is written as 2.123457.
            Sql += Math.Round(QtaEffettiva, 6).ToString.Replace(",", ".") & ")"
            Dim p = New OdbcCommand(Sql, DBdata, DBdataTran)
            If p.ExecuteNonQuery <> 1 Then Throw New Exception
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Changes only the actual quantity of one row in its own transaction, and returns False after
    ''' a rollback on failure.
    ''' </summary>
    Public Function ModificaQtaEffRigaContratto(ByVal Chiave As Integer, ByVal qtaEffettiva As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaQtaEffRigaContratto(DBdata, DBdataTran, Chiave, qtaEffettiva) Then
                Throw New Exception("Er_ModificaQtaEffRigaContratto_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates QTAEFFETTIVA and the audit stamp of one row inside the caller's transaction; the
    ''' other columns are left unchanged.
    ''' </summary>
    Public Function ModificaQtaEffRigaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal qtaEffettiva As Decimal) As Boolean


        Try
            Dim p As OdbcCommand
            Dim Sql As String

            Sql = "UPDATE dt_contrass_rows SET"
            Sql += " PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE='" & Login.Utente & "',"
            Sql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The same rounding and decimal-separator handling as the insert, so stored values
            ' keep at most 6 decimals.
            Sql += " QTAEFFETTIVA=" & Math.Round(qtaEffettiva, 6).ToString.Replace(",", ".")
            Sql += " WHERE CHIAVE=" & Chiave
            p = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' A key that matches no row affects 0 rows; that throws and is returned as False.
            If p.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_dt_contrass_rows_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a single contract row in its own transaction. The parent contract and its forecasts
    ''' are not touched.
    ''' </summary>
    Public Function EliminaRigaContratto(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaRigaContratto(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaRigaContratto_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one row by key inside the caller's transaction. Chiave is ByRef but not modified.
    ''' </summary>
    Public Function EliminaRigaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try

            Dim Condizioni As New Specialized.StringCollection

            Condizioni.Add("CHIAVE=" & Chiave)
            ' Exactly one row must be deleted; 0 rows (unknown key) or any other count is reported
            ' as False.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_contrass_rows", Condizioni, True) = 1 Then
                Throw New Exception("er_delete_dt_contrass_rows_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


End Class
