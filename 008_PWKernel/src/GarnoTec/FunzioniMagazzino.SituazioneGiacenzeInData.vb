' Stores and reads "stock situation on a date" elaborations: a header table st_sitgiadt holds one
' row per elaboration, and a detail table st_sitgiadt_rows holds rows that point back to the
' header through CHIAVESITUAZIONE. Most operations come in pairs. A public wrapper opens a
' connection from Login.DBAziendaString, starts a transaction, calls the overload that takes
' connection and transaction, then commits on success or rolls back otherwise. The overload does
' the actual SQL, so callers can chain several steps inside one transaction of their own. Errors
' are logged with Utility.LogRecord and reported through the return value (Nothing, False or -1)
' instead of being thrown. Deleting a header first deletes its detail rows in the same
' transaction.
Option Explicit On
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan
Imports Ionic.Zip
Imports System.IO
Imports System.Web.UI.WebControls
Namespace Global.PWKernel
    Partial Public Class FunzioniMagazzino

#Region "Inseriemnto Dati Lotto"

#Region "Situazione Delle Giacenze In Data"

#Region "Eleborazione Delle Giacenze In Data"

        ''' <summary>
        ''' Reads the header rows of one user. If several rows match, the loop overwrites
        ''' Elaborazione each time, so the last row read wins. With no match the caller gets the
        ''' fresh, empty object created below, not Nothing; Nothing comes back only after an
        ''' exception.
        ''' </summary>
        Public Function RecuperaElaborazioneSituazioneGiacenzeInDataDaUtente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceUtente As String) As ElaborazioneSituazioneGiacenzeInData
            Try

                Dim Elaborazione As New ElaborazioneSituazioneGiacenzeInData

                Dim strSQL As String = "SELECT * FROM st_sitgiadt" & " WHERE UTENTEELABORAZIONE=?"

                Dim Comando As OdbcCommand = Nothing
                ' ADO.NET requires a command run on a connection with a pending transaction to
                ' carry that transaction, so the command is enlisted only when one is passed in.
                If DBdataTran Is Nothing Then
                    Comando = New OdbcCommand(strSQL, DBdata)
                Else
                    Comando = New OdbcCommand(strSQL, DBdata, DBdataTran)
                End If
                ' ODBC binds the ? placeholders by position, so the parameter name is only a
                ' label. A Nothing user code is sent as an empty string.
                Comando.Parameters.AddWithValue("@UTENTEELABORAZIONE", If(CodiceUtente, ""))

                Dim Adattatore As New OdbcDataAdapter(Comando)
                Dim tblDati As New DataTable()
                Adattatore.Fill(tblDati)

                ' Each MoveNext makes Current the next DataRow, and the filler reads its columns
                ' by name.
                Dim RigheDati As IEnumerator = tblDati.Rows.GetEnumerator

                While RigheDati.MoveNext
                    Elaborazione = RiempiStrutturaElaborazioneSituazioneGiacenzeInData(RigheDati)
                End While

                Return Elaborazione

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Standalone insert of a header. The inner overload reports failure as -1, and any key
        ''' &lt;= 0 is turned into an exception here so the catch rolls the transaction back.
        ''' Returns the new CHIAVE or -1.
        ''' </summary>
        Public Function InserisciElaborazioneSituazioneGiacenzeInData(ByVal DataGiacenze As Integer, ByVal FiltraMagazzino As String, ByVal FiltraProdotto As String,
         ByVal DataElaborazione As Integer, ByVal UtenteElaborazione As String, ByVal StatoEleborazione As StatoElaborazioneGiacenzeInData,
         ByVal ChiaveInvantario As Integer) As Integer

            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction

                Dim Chiave As Integer = InserisciElaborazioneSituazioneGiacenzeInData(DBdata, DBdataTran, DataGiacenze, FiltraMagazzino, FiltraProdotto, DataElaborazione, UtenteElaborazione,
                                                         StatoEleborazione, ChiaveInvantario)

                If Chiave <= 0 Then Throw New Exception("er_InserisciElaborazioneSituazioneGiacenzeInData")

                DBdataTran.Commit()
                DBdata.Close()

                Return Chiave

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
                ' attempted only once a transaction exists.
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Return -1
            Finally
                ' On success the connection is already closed; this closes it on the error path.
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Inserts one header row inside the caller's transaction and returns its CHIAVE, or -1 on
        ''' any failure. The key is the current maximum plus one, read on the same connection and
        ''' transaction just before the insert.
        ''' </summary>
        Public Function InserisciElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal DataGiacenze As Integer, ByVal FiltraMagazzino As String, ByVal FiltraProdotto As String,
         ByVal DataElaborazione As Integer, ByVal UtenteElaborazione As String, ByVal StatoEleborazione As StatoElaborazioneGiacenzeInData,
         ByVal ChiaveInvantario As Integer) As Integer

            Try
                Dim kTesta As Integer = 1

                Dim strSQL As String = "SELECT MAX(CHIAVE) FROM st_sitgiadt"
                Dim Comando As New OdbcCommand(strSQL, DBdata, DBdataTran)
                ' Appending "" turns the DBNull that MAX returns on an empty table into "", so
                ' kTesta stays 1. For example, an existing maximum of 41 gives a new key of 42.
                Dim maxChiave As String = Comando.ExecuteScalar() & ""
                If maxChiave <> "" Then
                    kTesta = Integer.Parse(maxChiave) + 1
                End If

                ' The VALUES list follows the column list by position: INUSE 0, USERINUSE and
                ' PRGINUSE empty, PWDATA from the server clock, PWUTENTE, PWPROGRAMMA and DITTA as
                ' parameters, STATO empty, then CHIAVE as a literal.
                strSQL = "INSERT INTO st_sitgiadt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
                strSQL = strSQL & "DATAGIACENZE,FILTRAMAGAZZINO,FILTRAPRODOTTO,DATAELABORAZIONE,UTENTEELABORAZIONE,STATOELABORAZIONE,CHIAVEINVENTARIO)"
                strSQL = strSQL & " VALUES(0,'','',"
                strSQL = strSQL & "CURRENT_TIMESTAMP,?,?,"
                strSQL = strSQL & "?,'',"
                strSQL = strSQL & kTesta & ","

                ' The integer dates and the key are written straight into the SQL text. Only the
                ' string values go through placeholders.
                strSQL = strSQL & DataGiacenze & ","
                strSQL = strSQL & "?,"
                strSQL = strSQL & "?,"

                strSQL = strSQL & DataElaborazione & ","
                strSQL = strSQL & "?,"

                Select Case StatoEleborazione
                    Case StatoElaborazioneGiacenzeInData.NonElaborato
                        strSQL = strSQL & "'N',"
                    Case StatoElaborazioneGiacenzeInData.CalcoloInCorso
                        strSQL = strSQL & "'I',"
                    Case StatoElaborazioneGiacenzeInData.Elaborato
                        strSQL = strSQL & "'E',"
                End Select

                strSQL = strSQL & ChiaveInvantario & ")"

                ' The parameters must be added in the same order as the ? placeholders above:
                ' PWUTENTE, PWPROGRAMMA, DITTA, FILTRAMAGAZZINO, FILTRAPRODOTTO,
                ' UTENTEELABORAZIONE.
                Comando = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Comando.Parameters.AddWithValue("@FILTRAMAGAZZINO", If(FiltraMagazzino, ""))
                Comando.Parameters.AddWithValue("@FILTRAPRODOTTO", If(FiltraProdotto, ""))
                Comando.Parameters.AddWithValue("@UTENTEELABORAZIONE", If(UtenteElaborazione, ""))
                Dim righeInserite As Integer = Comando.ExecuteNonQuery()

                ' Exactly one inserted row counts as success. Any other count goes to the catch
                ' and yields -1.
                If righeInserite <> 1 Then Throw New Exception("er_InserisciSituazioneGiacenzeInData")

                Return kTesta

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Standalone state change in its own transaction. Returns True only after the inner update
        ''' succeeded and the commit went through.
        ''' </summary>
        Public Function ModificaStataoElaborazioneSituazioneGiacenzeInData(ByVal ChiaveSituazione As Integer, ByVal StatoElaborazione As StatoElaborazioneGiacenzeInData) As Boolean
            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction

                If ModificaStataoElaborazioneSituazioneGiacenzeInData(DBdata, DBdataTran, ChiaveSituazione, StatoElaborazione) = False Then Throw New Exception("er_ModificaStataoElaborazioneSituazioneGiacenzeInData")

                DBdataTran.Commit()
                DBdata.Close()

                Return True

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Return False
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Updates the audit columns and the state of the header whose CHIAVE equals
        ''' ChiaveSituazione. It returns False unless exactly one row changes, so an unknown key is
        ''' reported as a failure.
        ''' </summary>
        Public Function ModificaStataoElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveSituazione As Integer, ByVal StatoElaborazione As StatoElaborazioneGiacenzeInData) As Boolean
            Try

                Dim strSQL As String = "UPDATE st_sitgiadt"

                strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
                strSQL = strSQL & " PWUTENTE=?,"
                strSQL = strSQL & " PWPROGRAMMA=?,"

                ' Same enum-to-letter mapping as the insert. An unmapped value leaves a trailing
                ' comma before WHERE, the statement fails, and the method returns False.
                Select Case StatoElaborazione
                    Case StatoElaborazioneGiacenzeInData.NonElaborato
                        strSQL = strSQL & " STATOELABORAZIONE='N'"
                    Case StatoElaborazioneGiacenzeInData.CalcoloInCorso
                        strSQL = strSQL & " STATOELABORAZIONE='I'"
                    Case StatoElaborazioneGiacenzeInData.Elaborato
                        strSQL = strSQL & " STATOELABORAZIONE='E'"
                End Select

                strSQL = strSQL & " WHERE CHIAVE=" & ChiaveSituazione

                Dim Comando As New OdbcCommand(strSQL, DBdata, DBdataTran)
                ' The two parameters fill the ? placeholders for PWUTENTE and PWPROGRAMMA, in that
                ' order.
                Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Dim righeInserite As Integer = Comando.ExecuteNonQuery()

                If righeInserite <> 1 Then Throw New Exception("er_InserisciMagazzino")

                Return True

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Standalone delete of one elaboration. The detail rows and the header are removed under
        ''' one transaction, so either both go or neither does.
        ''' </summary>
        Public Function EliminaElaborazioneSituazioneGiacenzeInData(ByVal ChiaveSituazione As Integer) As Boolean

            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction

                If EliminaElaborazioneSituazioneGiacenzeInData(DBdata, DBdataTran, ChiaveSituazione) = False Then Throw New Exception("EliminaElaborazioneSituazioneGiacenzeInData_" & ChiaveSituazione)

                DBdataTran.Commit()
                DBdata.Close()

                Return True

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Return False
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Deletes the detail rows first, then the header, all with the caller's transaction. If
        ''' the header delete fails, the caller's rollback also restores the detail rows.
        ''' </summary>
        Public Function EliminaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveSituazione As Integer) As Boolean

            Try
                If EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione(DBdata, DBdataTran, ChiaveSituazione, "") = False Then Throw New Exception("er_EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione_" & ChiaveSituazione)

                Dim Where As New Collections.Specialized.StringCollection
                ' The WHERE conditions are passed to Utility.DeleteRecord as strings, here a
                ' single CHIAVE equality.
                Where.Add("CHIAVE=" & ChiaveSituazione)

                Dim righeAffette As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "st_sitgiadt", Where, True)
                ' Exactly one header row must be deleted. A missing key gives 0 and is reported as
                ' a failure.
                If righeAffette <> 1 Then Throw New Exception("er_EliminaRigaSituazioneGiacenzeInData")

                Return True
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the DataRow under the enumerator's Current into a
        ''' RigaElaborazioneSituazioneGiacenzeInData. Any conversion error, for example a column
        ''' that cannot be assigned to its field, makes it return Nothing. The list method adds that
        ''' Nothing as an element.
        ''' </summary>
        Private Function RiempiStrutturaRigaElaborazioneSituazioneGiacenzeInData(ByVal RigheDati As IEnumerator) As RigaElaborazioneSituazioneGiacenzeInData
            Try
                Dim Riga As New RigaElaborazioneSituazioneGiacenzeInData

                Riga.Chiave = RigheDati.Current("CHIAVE")
                Riga.ChiaveSituazione = RigheDati.Current("CHIAVESITUAZIONE")
                Riga.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                Riga.CodiceMagazzino = RigheDati.Current("CODICEMAGAZZINO")
                Riga.ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
                ' FITTIZIO is stored as the text "true" or "false", written by the insert through
                ' ToString.ToLower. Boolean.Parse ignores case, so it reads that text back; any
                ' other content throws.
                Riga.Fittizio = Boolean.Parse(RigheDati.Current("FITTIZIO"))
                Riga.TipoLotto = RigheDati.Current("TIPOLOTTO")
                Riga.CodiceLottoInterno = RigheDati.Current("CODICELOTTOINTERNO")
                Riga.CodiceLottoEsterno = RigheDati.Current("CODICELOTTOESTERNO")
                Riga.DataLotto = RigheDati.Current("DATALOTTO")
                Riga.DataScadenzaLotto = RigheDati.Current("DATASCADENZALOTTO")
                Riga.Fornitore = RigheDati.Current("FORNITORE")

                Riga.UM = RigheDati.Current("UM")
                Riga.Quantita = RigheDati.Current("QUANTITA")

                Return Riga

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads a single detail row by its own CHIAVE on a connection opened just for this call,
        ''' without a transaction.
        ''' </summary>
        Public Function RecuperaRigaElaborazioneSituazioneGiacenzeInData(ByVal Chiave As Integer) As RigaElaborazioneSituazioneGiacenzeInData
            Dim DBdata As New System.Data.Odbc.OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim Riga As RigaElaborazioneSituazioneGiacenzeInData = RecuperaRigaElaborazioneSituazioneGiacenzeInData(DBdata, Chiave)
                DBdata.Close()
                Return Riga
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Passes Nothing as the transaction, so the three-argument overload builds its command
        ''' without one.
        ''' </summary>
        Public Function RecuperaRigaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RigaElaborazioneSituazioneGiacenzeInData
            Try
                Return RecuperaRigaElaborazioneSituazioneGiacenzeInData(DBdata, Nothing, Chiave)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Looks up the detail row with this CHIAVE. With no match the caller gets an empty new
        ''' object, not Nothing. If several rows matched, the last one read would be returned.
        ''' </summary>
        Public Function RecuperaRigaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As RigaElaborazioneSituazioneGiacenzeInData
            Try
                Dim Riga As New RigaElaborazioneSituazioneGiacenzeInData

                Dim strSQL As String = "SELECT * FROM st_sitgiadt_rows WHERE CHIAVE=" & Chiave

                Dim Comando As OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    Comando = New OdbcCommand(strSQL, DBdata)
                Else
                    Comando = New OdbcCommand(strSQL, DBdata, DBdataTran)
                End If

                Dim Adattatore As New OdbcDataAdapter(Comando)
                Dim tblDati As New DataTable()
                Adattatore.Fill(tblDati)

                Dim RigheDati As IEnumerator = tblDati.Rows.GetEnumerator

                While RigheDati.MoveNext
                    Riga = RiempiStrutturaRigaElaborazioneSituazioneGiacenzeInData(RigheDati)
                End While

                Return Riga

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns all detail rows of one elaboration through a connection opened and closed for
        ''' this call only.
        ''' </summary>
        Public Function RecuperaRigheElaborazioneSituazioneGiacenzeInData(ByVal ChiaveSituazione As Integer) As ArrayList

            Dim DBdata As New System.Data.Odbc.OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim listaRighe As ArrayList = RecuperaRigheElaborazioneSituazioneGiacenzeInData(DBdata, ChiaveSituazione)
                DBdata.Close()

                Return listaRighe
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        Public Function RecuperaRigheElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveSituazione As Integer) As ArrayList
            Try
                Return RecuperaRigheElaborazioneSituazioneGiacenzeInData(DBdata, Nothing, ChiaveSituazione)

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the detail rows of one header, sorted by product, then warehouse, then lot key.
        ''' An empty ArrayList means no rows; Nothing means the read failed.
        ''' </summary>
        Public Function RecuperaRigheElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveSituazione As Integer) As ArrayList
            Try
                Dim ListaRighe As New ArrayList

                Dim strSQL As String = "SELECT * FROM st_sitgiadt_rows WHERE CHIAVESITUAZIONE=" & ChiaveSituazione
                strSQL = strSQL & " ORDER BY CODICEPRODOTTO,CODICEMAGAZZINO,CHIAVELOTTO"

                Dim Comando As OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    Comando = New OdbcCommand(strSQL, DBdata)
                Else
                    Comando = New OdbcCommand(strSQL, DBdata, DBdataTran)
                End If

                Dim Adattatore As New OdbcDataAdapter(Comando)
                Dim tblDati As New DataTable()
                Adattatore.Fill(tblDati)

                Dim RigheDati As IEnumerator = tblDati.Rows.GetEnumerator

                While RigheDati.MoveNext
                    ListaRighe.Add(RiempiStrutturaRigaElaborazioneSituazioneGiacenzeInData(RigheDati))
                End While

                Return ListaRighe

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Standalone insert of one detail row in its own transaction. A key &lt;= 0 from the inner
        ''' overload is treated as a failure and rolled back. Returns the new key or -1.
        ''' </summary>
        Public Function InserisciRigaElaborazioneSituazioneGiacenzeInData(ByVal ChiaveSituazione As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer,
         ByVal LottoFittizio As Boolean, ByVal TipoLotto As String, ByVal CodiceLottoInterno As String, ByVal CodiceLottoEsterno As String, ByVal DataLotto As Integer,
         ByVal DataScadenzaLotto As Integer, ByVal Fornitore As String, ByVal UM As String, ByVal Quantita As Decimal) As Integer

            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction

                Dim Chiave As Integer = InserisciRigaElaborazioneSituazioneGiacenzeInData(DBdata, DBdataTran, ChiaveSituazione, CodiceProdotto, CodiceMagazzino, ChiaveLotto, ChiaveTestataLotto,
                                                         LottoFittizio, TipoLotto, CodiceLottoInterno, CodiceLottoEsterno, DataLotto, DataScadenzaLotto, Fornitore, UM, Quantita)

                If Chiave <= 0 Then Throw New Exception("er_InserisciRigaElaborazioneSituazioneGiacenzeInData")

                DBdataTran.Commit()
                DBdata.Close()

                Return Chiave

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Return -1
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Inserts one detail row inside the caller's transaction and returns its CHIAVE, or -1 on
        ''' error. The key is computed by the database inside the INSERT. USERINUSE is filled with
        ''' the session ID so the new key can be found again afterwards.
        ''' </summary>
        Public Function InserisciRigaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveSituazione As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String,
         ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal LottoFittizio As Boolean, ByVal TipoLotto As String, ByVal CodiceLottoInterno As String,
         ByVal CodiceLottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenzaLotto As Integer, ByVal Fornitore As String, ByVal UM As String, ByVal Quantita As Decimal) As Integer

            Try
                Dim strSQL As String = "INSERT INTO st_sitgiadt_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVESITUAZIONE,"
                strSQL = strSQL & "CODICEPRODOTTO,CODICEMAGAZZINO,CHIAVELOTTO,CHIAVETESTATALOTTO,FITTIZIO,TIPOLOTTO,CODICELOTTOINTERNO,CODICELOTTOESTERNO,DATALOTTO,DATASCADENZALOTTO,FORNITORE,UM,QUANTITA)"
                strSQL = strSQL & " VALUES(0,?,'',"
                strSQL = strSQL & "CURRENT_TIMESTAMP,?,?,"
                strSQL = strSQL & "?,'',"
                ' The subquery uses its own alias on the same table. COALESCE turns the NULL that
                ' MAX gives on an empty table into 1. For example, a current maximum of 7 gives a
                ' new key of 8.
                strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM st_sitgiadt_rows AS NEWK),"
                strSQL = strSQL & ChiaveSituazione & ","

                ' Thirteen placeholders cover CODICEPRODOTTO through QUANTITA in column order.
                ' Together with the four earlier ones, the parameter list below must have
                ' seventeen entries in exactly this order.
                strSQL = strSQL & "?,?,?,?,?,?,?,?,?,?,?,?,?)"

                Dim Comando As New OdbcCommand(strSQL, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
                Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Comando.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
                Comando.Parameters.AddWithValue("@CODICEMAGAZZINO", If(CodiceMagazzino, ""))
                ' The integer keys and dates are sent as strings via CStr, and FITTIZIO as
                ' lowercase "true" or "false", which the row filler later parses back.
                Comando.Parameters.AddWithValue("@CHIAVELOTTO", CStr(ChiaveLotto))
                Comando.Parameters.AddWithValue("@CHIAVETESTATALOTTO", CStr(ChiaveTestataLotto))
                Comando.Parameters.AddWithValue("@FITTIZIO", LottoFittizio.ToString.ToLower)
                Comando.Parameters.AddWithValue("@TIPOLOTTO", If(TipoLotto, ""))
                Comando.Parameters.AddWithValue("@CODICELOTTOINTERNO", If(CodiceLottoInterno, ""))
                Comando.Parameters.AddWithValue("@CODICELOTTOESTERNO", If(CodiceLottoEsterno, ""))
                Comando.Parameters.AddWithValue("@DATALOTTO", CStr(DataLotto))
                Comando.Parameters.AddWithValue("@DATASCADENZALOTTO", CStr(DataScadenzaLotto))
                Comando.Parameters.AddWithValue("@FORNITORE", If(Fornitore, ""))
                Comando.Parameters.AddWithValue("@UM", If(UM, ""))
                ' The quantity is rounded to six decimals before storage. For example, 1.23456789
                ' becomes 1.234568.
                Comando.Parameters.AddWithValue("@QUANTITA", Math.Round(Quantita, 6))
                If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaSituazioneGiacenzeInData")

                Dim Chiave As Integer = 0
                ' Reads the new key back as the highest CHIAVE stamped with this session ID. The
                ' query runs in the same transaction as the insert, so that insert is visible to
                ' it. If nothing is found, the result stays 0, which the wrapper treats as a
                ' failure.
                strSQL = "SELECT MAX(CHIAVE) FROM st_sitgiadt_rows WHERE USERINUSE=?"
                Comando = New OdbcCommand(strSQL, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
                Dim maxChiave As String = Comando.ExecuteScalar() & ""
                If maxChiave <> "" Then Chiave = Integer.Parse(maxChiave)

                Return Chiave

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Standalone variant that adds a detail row from only the product, warehouse, lot keys and
        ''' quantity. It uses the same open, commit and rollback pattern and returns the new key or
        ''' -1.
        ''' </summary>
        Public Function AggiungiRigaElaborazioneSituazioneGiacenzeInData(ByVal kSituazione As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer,
         ByVal Quantita As Decimal) As Integer

            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction

                Dim Chiave As Integer = AggiungiRigaElaborazioneSituazioneGiacenzeInData(DBdata, DBdataTran, kSituazione, CodiceProdotto, CodiceMagazzino, ChiaveLotto, ChiaveTestataLotto, Quantita)

                ' A key <= 0 from the overload becomes an exception, so the catch below rolls back
                ' everything done in this transaction.
                If Chiave <= 0 Then Throw New Exception("er_AggiungiRigaElaborazioneSituazioneGiacenzeInData")

                DBdataTran.Commit()
                DBdata.Close()

                Return Chiave

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Return -1
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

#End Region

#End Region

#End Region

    End Class
End Namespace
