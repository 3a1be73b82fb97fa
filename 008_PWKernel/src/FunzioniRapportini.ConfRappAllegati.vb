' Decides whether a contract record in dt_contrass opens for viewing or editing, keeps per-client
' and per-operator report configuration rows in an_rapp_conf, and reads and adds report
' attachments in dt_rapportini_all. Most public operations come as overload pairs or triples. The
' outermost overload opens its own connection from Login, starts a transaction when it writes,
' delegates to the innermost one, then commits or rolls back. The innermost overload takes an open
' connection and an optional transaction, so several calls can share one unit of work. Failures
' are logged through Utility.LogRecord and returned as False, -1 or Nothing instead of being
' rethrown.
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports ConvalidateSerialKey
Imports System.Data.Odbc

Partial Public Class FunzioniRapportini

#Region " Blocca Record Contratto "


    ''' <summary>
    ''' Runs the lock decision inside a transaction of its own, so any lock or unlock done by the
    ''' inner overload is committed together. On any exception it rolls back and returns Nothing,
    ''' which for this enum type means its default value, not one of the named modes chosen below.
    ''' </summary>
    Public Function ImpostaModalitaContratto(ByVal ChiaveContratto As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            ' RecordLock is passed ByRef so the caller receives the lock information read by the
            ' inner overload.
            Dim valor As TelnoVan.TelnoVan.ModalitaScheda = Me.ImpostaModalitaContratto(DBAzienda, DBAziendaTran, ChiaveContratto, RecordLock, ModalitaDaImpostare)
            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return valor
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBAziendaTran Is Nothing Then
                DBAziendaTran.Rollback()
            End If
            Return Nothing
        Finally
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decision table, compared case-insensitively. If the record is locked by this session and
    ''' "visualizza" was asked, it tries to unlock: success gives Visualizzazione, failure keeps
    ''' Modifica. If it is locked by this session with any other request, it stays Modifica. If it
    ''' is locked by another session, the result is always Visualizzazione. If it is not locked and
    ''' "modifica" was asked, it gets Modifica only if BloccaRecordContratto succeeds. Any other
    ''' case gives Visualizzazione. A Nothing mode string throws on ToLower and ends in the Catch.
    ''' </summary>
    Public Function ImpostaModalitaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContratto As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim ModalitaScheda As New TelnoVan.TelnoVan.ModalitaScheda
            Dim wCondizioni As New Specialized.StringCollection()


            wCondizioni.Add("CHIAVE=" & ChiaveContratto)

            ' The lock state is looked up by the CHIAVE condition on dt_contrass. The result is
            ' stored in the ByRef argument before any branch, so the caller sees it even when the
            ' mode comes back as Visualizzazione.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, wCondizioni, "dt_contrass", True)

            If RecordLock.isLock Then
                ' The lock owner is compared with Login.SessionID, not with the user name. The
                ' same user in another session therefore counts as a different owner and only gets
                ' Visualizzazione.
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        If SbloccaRecordContratto(DBdata, DBdataTran, False, Nothing) Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                        Else
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If

            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRecordContratto(DBdata, DBdataTran, ChiaveContratto) Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            End If

            Return ModalitaScheda
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

#Region " CONFIGURAZIONE RAPPORTINI "
    ''' <summary>
    ''' Holds one an_rapp_conf row in memory, keyed in the table by CLIENTE and OPERATORE.
    ''' </summary>
    Public Structure ConfRapportiniProject
        Public Id As Integer
        Public Cliente As String
        Public Operatore As String
        Public Argomento As String
        Public Tipologia As String

    End Structure

    ''' <summary>
    ''' Reads the current row of an enumerator that the caller has already advanced with MoveNext.
    ''' Id is never filled and stays 0. A NULL in any of the four columns cannot be converted to
    ''' String, so the Catch returns Nothing, a structure with every field empty.
    ''' </summary>
    Public Function RiempiStrutturaConfRapp(ByVal Riga As IEnumerator(Of DataRow)) As ConfRapportiniProject
        Try
            Dim ret As New ConfRapportiniProject

            With ret
                .Cliente = Riga.Current("CLIENTE")
                .Operatore = Riga.Current("OPERATORE")
                .Argomento = Riga.Current("ARGOMENTO")
                .Tipologia = Riga.Current("TIPOLOGIA")
            End With

            Return ret
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction, because this is a read only. A False from the
    ''' inner overload is turned into an exception so that it is logged here with the client and
    ''' operator in the message.
    ''' </summary>
    Public Function RecuperaConfRappPrj(ByVal Cliente As String, ByVal Operatore As String, ByRef Ret As ConfRapportiniProject) As Boolean
        Dim DbAzienda As New OdbcConnection
        Try
            DbAzienda.ConnectionString = Login.DBAziendaString
            DbAzienda.Open()

            If Not Me.RecuperaConfRappPrj(DbAzienda, Cliente, Operatore, Ret) Then Throw New Exception("er_RecuperaConfRappPrj_" & Cliente & "_" & Operatore)

            DbAzienda.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbAzienda.State <> 0 Then DbAzienda.Close()
        End Try
    End Function


    Public Function RecuperaConfRappPrj(ByRef DBdata As OdbcConnection, ByVal Cliente As String, ByVal Operatore As String, ByRef Ret As ConfRapportiniProject) As Boolean
        Try
            ' Passing Nothing as the transaction makes the innermost overload build its command
            ' without one.
            If Not Me.RecuperaConfRappPrj(DBdata, Nothing, Cliente, Operatore, Ret) Then Throw New Exception("er_RecuperaConfRappPrj_" & Cliente & "_" & Operatore)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The WHERE accepts both the row for this exact client and a fallback row whose CLIENTE is
    ''' empty, but only for this operator and for rows with no DITTA or with Login.Azienda. The
    ''' descending ORDER BY on an expression over CLIENTE, followed by the one-row paging clause,
    ''' decides which of the two is read.
    ''' </summary>
    Public Function RecuperaConfRappPrj(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Cliente As String, ByVal Operatore As String, ByRef Ret As ConfRapportiniProject) As Boolean
        Try
            Dim SQLString As String
            SQLString = "SELECT * FROM an_rapp_conf WHERE (CLIENTE='" & Utility.ValidateString(Cliente, MatchType.AlphaNumeric) & "' OR CLIENTE = '')"
            SQLString = SQLString & " AND OPERATORE = '" & Utility.ValidateString(Operatore, MatchType.AlphaNumeric) & "'"

            SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLString = SQLString & " ORDER BY " & Utility.SQL_StrLength("CLIENTE", LengthVal.Clear) & " DESC"

            SQLString = SQLString & Utility.SQL_Paginate(0, 1)

            Dim DbCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(SQLString, DBdata)
            Else
                DbCommand = New OdbcCommand(SQLString, DBdata, DBDataTran)
            End If
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)
            Dim DbTable As New DataTable

            DbAdapter.Fill(DbTable)

            Dim RigaRet As IEnumerator(Of DataRow)
            RigaRet = DbTable.Rows.GetEnumerator

            ' Each row read overwrites Ret, so the last row wins. With no rows, Ret keeps whatever
            ' value the caller passed in and the method still returns True, so True does not mean
            ' a row was found.
            While RigaRet.MoveNext
                Ret = RiempiStrutturaConfRapp(RigaRet)
            End While

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in a transaction that is committed only if exactly one row was inserted.
    ''' Otherwise it is rolled back and False is returned.
    ''' </summary>
    Public Function InserisciConfRapp(ByVal Cliente As String, ByVal Operatore As String, ByVal Argomento As String, ByVal Tipologia As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim CodiceConfRapp As Integer = 0
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            If Not Me.InserisciConfRapp(DBAzienda, DBAziendaTran, Cliente, Operatore, Argomento, Tipologia) Then Throw New Exception("er_InserisciConfRapp")

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function

    Public Function InserisciConfRapp(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal Cliente As String, ByVal Operatore As String, ByVal Argomento As String, ByVal Tipologia As String) As Boolean
        Try
            Dim SQLString As String

            ' The INUSE, USERINUSE and PRGINUSE columns start cleared, and the PW columns record
            ' the timestamp, user and application of the write.
            SQLString = "INSERT INTO an_rapp_conf (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CLIENTE,OPERATORE,ARGOMENTO,TIPOLOGIA)"
            ' DITTA is written as an empty string. The reads, updates and deletes here all accept
            ' DITTA='', so a new configuration is visible under every Login.Azienda.
            SQLString = SQLString & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','',"

            SQLString = SQLString & "'" & Utility.ValidateString(Cliente & "", MatchType.AlphaNumeric) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Operatore & "", MatchType.AlphaNumeric) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Argomento & "", MatchType.AlphaNumeric) & "',"
            SQLString = SQLString & "'" & Utility.ValidateString(Tipologia & "", MatchType.AlphaNumeric) & "')"

            Dim ODBCCm As New OdbcCommand(SQLString, DBData, DBDataTran)

            ' Any count other than 1 is treated as failure. The Catch logs it and returns False,
            ' which makes the wrapper roll back.
            If ODBCCm.ExecuteNonQuery <> 1 Then Throw New Exception

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transactional wrapper as the insert. The update is committed only when the inner
    ''' overload reports exactly one affected row.
    ''' </summary>
    Public Function ModificaConfRapp(ByVal Cliente As String, ByVal Operatore As String, ByVal Argomento As String, ByVal Tipologia As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            If Not Me.ModificaConfRapp(DBAzienda, DBAziendaTran, Cliente, Operatore, Argomento, Tipologia) Then Throw New Exception("er_ModificaConfRapp_" & Cliente & "_" & Operatore)

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function


    ''' <summary>
    ''' Only ARGOMENTO, TIPOLOGIA and the audit columns change. CLIENTE and OPERATORE act purely as
    ''' the key.
    ''' </summary>
    Public Function ModificaConfRapp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Cliente As String, ByVal Operatore As String, ByVal Argomento As String, ByVal Tipologia As String) As Boolean
        Try
            Dim SQLString As String = "UPDATE an_rapp_conf SET"

            SQLString = SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE='" & Login.Utente & "',"
            SQLString = SQLString & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            SQLString = SQLString & " ARGOMENTO='" & Utility.ValidateString(Argomento & "", MatchType.AlphaNumeric) & "',"
            SQLString = SQLString & " TIPOLOGIA='" & Utility.ValidateString(Tipologia & "", MatchType.AlphaNumeric) & "'"

            SQLString = SQLString & " WHERE CLIENTE='" & Utility.ValidateString(Cliente & "", MatchType.AlphaNumeric) & "'"
            SQLString = SQLString & " AND OPERATORE='" & Utility.ValidateString(Operatore & "", MatchType.AlphaNumeric) & "'"
            ' If both a company-specific row and a row with empty DITTA match the same client and
            ' operator, two rows are updated. The count check below then throws, and the wrapper
            ' undoes both changes.
            SQLString = SQLString & " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"


            Dim ODBCCm As New OdbcCommand(SQLString, DBdata, DBdataTran)

            If ODBCCm.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaConfRapp_" & Cliente & "_" & Operatore)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The delete runs in its own transaction and is kept only if exactly one row was removed. Zero
    ''' matches or more than one match roll back and return False.
    ''' </summary>
    Public Function EliminaConfRapp(ByVal Cliente As String, ByVal Operatore As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            If Not Me.EliminaConfRapp(DBAzienda, DBAziendaTran, Cliente, Operatore) Then Throw New Exception("er_EliminaConfRapp_" & Cliente & "_" & Operatore)

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function
    Public Function EliminaConfRapp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Cliente As String, ByVal Operatore As String) As Boolean
        Try
            Dim wCondizioni As New Specialized.StringCollection

            wCondizioni = New Specialized.StringCollection()
            ' Here the values are not passed through ValidateString. Single quotes are doubled
            ' instead, so a name such as O'Neil stays a literal inside the condition.
            wCondizioni.Add("CLIENTE='" & (Cliente & "").Replace("'", "''") & "'")
            wCondizioni.Add("OPERATORE='" & (Operatore & "").Replace("'", "''") & "'")

            wCondizioni.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")

            ' Utility.DeleteRecord receives the three conditions, and its return value is compared
            ' with 1, so deleting nothing counts as failure just as deleting several rows does.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "an_rapp_conf", wCondizioni, True) = 1 Then Throw New Exception("er_EliminaConfRapp")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens a plain connection for a single read and returns False both when the row is absent and
    ''' when anything fails, so the two cases cannot be told apart.
    ''' </summary>
    Public Function ControllaEsistenzaConf(ByRef Cliente As String, ByVal Operatore As String) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            Dim Ret As Boolean = Me.ControllaEsistenzaConf(DBdata, Cliente, Operatore)

            DBdata.Close()

            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' True only when COUNT(*) equals exactly 1. Zero rows, or two rows for the same client and
    ''' operator, give False. Unlike the other configuration queries, this count does not filter on
    ''' DITTA.
    ''' </summary>
    Public Function ControllaEsistenzaConf(ByRef DBdata As OdbcConnection, ByRef Cliente As String, ByVal Operatore As String) As Boolean
        Try
            Dim SQLString As String = "SELECT COUNT(*) FROM an_rapp_conf WHERE CLIENTE = '" & Utility.ValidateString(Cliente, MatchType.AlphaNumeric) & "' AND OPERATORE = '" & Utility.ValidateString(Operatore, MatchType.AlphaNumeric) & "'"

            Return New OdbcCommand(SQLString, DBdata).ExecuteScalar = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " ALLEGATI RAPPORTINO "

    ''' <summary>
    ''' Holds one dt_rapportini_all row. CodiceDocumento holds the key returned by
    ''' FunzioniDocumentale.SalvaFile when the attachment was stored.
    ''' </summary>
    Public Structure AllegatoRapportino
        Public Chiave As Integer
        Public ChiaveRapportino As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String

        Public UtenteCreazione As String
        Public DataCreazione As Date
    End Structure


    ''' <summary>
    ''' Maps the current row of an open reader. A NULL in DESCRIZIONE, TIPODOCUMENTO,
    ''' UTENTECREAZIONE or DATACREAZIONE throws on conversion, so the row comes back as an empty
    ''' structure with Chiave 0 after being logged.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoRapportino(ByRef DBRead As OdbcDataReader) As AllegatoRapportino
        Try
            Dim ret As New AllegatoRapportino

            With ret
                .Chiave = CInt(DBRead("CHIAVE"))
                .ChiaveRapportino = CInt(DBRead("CHIAVERAPPORTINO"))

                .CodiceDocumento = CInt(DBRead("CODICEDOCUMENTO"))

                .Descrizione = DBRead("DESCRIZIONE")

                .TipoDocumento = DBRead("TIPODOCUMENTO")
                .UtenteCreazione = DBRead("UTENTECREAZIONE")

                .DataCreazione = DBRead("DATACREAZIONE")
            End With


            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Convenience overload that opens and closes its own connection without a transaction.
    ''' </summary>
    Public Function RecuperaAllegatoRapportino(ByVal Chiave As Integer) As AllegatoRapportino
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim valor As AllegatoRapportino = RecuperaAllegatoRapportino(DBAzienda, Nothing, Chiave)

            DBAzienda.Close()
            Return valor
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaAllegatoRapportino(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoRapportino
        Try
            Return RecuperaAllegatoRapportino(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ret starts as a fresh structure with Chiave 0, so a missing attachment returns Chiave 0
    ''' rather than Nothing. Callers can test Chiave &lt;= 0, the same way TestataRapportino is
    ''' checked further down. If several rows matched, the last one read would be returned.
    ''' </summary>
    Public Function RecuperaAllegatoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoRapportino
        Try
            Dim ret As New AllegatoRapportino

            ' Utility.SQL_DittaStato supplies the company and state filter, so the CHIAVE lookup
            ' alone does not reach rows outside that filter.
            Dim SQLString As String = "SELECT * FROM dt_rapportini_all WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CHIAVE=" & Chiave


            Dim DBRead As OdbcDataReader = Utility.GetOdbcDataReader(DBdata, DBdataTran, SQLString)

            While DBRead.Read
                ret = RiempiStrutturaAllegatoRapportino(DBRead)

            End While

            DBRead.Close()

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing on failure and an empty ArrayList when the report has no attachments, so
    ''' callers must handle both.
    ''' </summary>
    Public Function RecuperaAllegatiRapportino(ByVal ChiaveRapportino As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
        Try
            DBAzienda.Open()

            Dim valor As ArrayList = RecuperaAllegatiRapportino(DBAzienda, Nothing, ChiaveRapportino, TipoDocumento)

            DBAzienda.Close()

            Return valor
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> 0 Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaAllegatiRapportino(ByRef DBdata As OdbcConnection, ByVal ChiaveRapportino As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegatiRapportino(DBdata, Nothing, ChiaveRapportino, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAllegatiRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapportino As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim ret As New ArrayList

            Dim SQLString As String = "SELECT * FROM dt_rapportini_all WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CHIAVERAPPORTINO=" & ChiaveRapportino
            ' Appending "" turns a Nothing argument into an empty string, so both the default and
            ' "" skip the type filter and return every attachment of the report.
            If TipoDocumento & "" <> "" Then
                SQLString = SQLString & " AND TIPODOCUMENTO='" & TipoDocumento.Replace("'", "''") & "'"
            End If

            Dim DBRead As OdbcDataReader = Utility.GetOdbcDataReader(DBdata, DBdataTran, SQLString)
            While DBRead.Read
                ' Each element is a boxed AllegatoRapportino. A row that fails to map is still
                ' added, as an empty structure.
                ret.Add(RiempiStrutturaAllegatoRapportino(DBRead))
            End While

            DBRead.Close()

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Needs two databases: the company database for the report rows and the archive database for
    ''' the stored file. Each gets its own transaction, and both are committed only when a positive
    ''' attachment key comes back. On failure it returns -1.
    ''' </summary>
    Public Function InserisciAllegatoRapportino(ByVal ChiaveRapportino As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, _
                                           ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Integer
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()


            Dim ChiaveAllegato As Integer = Me.InserisciAllegatoRapportino(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, _
                                                                             ChiaveRapportino, DescrizioneAllegato, _
                                                                             NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, _
                                                                              FileTemporaneo)

            If ChiaveAllegato <= 0 Then Throw New Exception("er_InserisciAllegatoRapportino")

            DBAziendaTran.Commit()
            ' Clearing the reference after the company commit stops the Catch from trying to roll
            ' back an already committed transaction if the archive commit throws.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()

            Return ChiaveAllegato
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then
                DBAziendaTran.Rollback()
            End If

            If Not DBArchivioTran Is Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBAzienda.State <> 0 Then DBAzienda.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function


    ''' <summary>
    ''' Order of steps: confirm that the report header exists, derive the file name and extension
    ''' from the uploaded path, store the file through FunzioniDocumentale.SalvaFile using both
    ''' connections, and only then insert the attachment row pointing to the stored file key. Any
    ''' failing step throws, and the method returns -1 so the caller rolls back.
    ''' </summary>
    Public Function InserisciAllegatoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal ChiaveRapportino As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, _
                                           ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Integer
        Try
            ' A header with Chiave <= 0 means the report was not found. Stopping here avoids
            ' storing a file for a report that does not exist.
            Dim DatiRapp As TestataRapportino = RecuperaTestataRapportino(DBdata, DBdataTran, ChiaveRapportino, True)
            If DatiRapp.Chiave <= 0 Then Throw New Exception("er_RecuperaRapportino_" & ChiaveRapportino)

            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            ' Appending "" guards the string operations below against a Nothing file name.
            Dim DescrizioneFilesolotitolo As String = OriginalUploadedFile & ""
            ' Extension taken from the last dot to the end. For example, "C:\dati\foto.jpg" gives
            ' ".jpg", and SalvaFile later receives "jpg". A name without a dot after the last
            ' backslash gets an empty extension.
            Dim DescrizioneFile As String = If(DescrizioneFilesolotitolo.LastIndexOf(".") > DescrizioneFilesolotitolo.LastIndexOf("\"), DescrizioneFilesolotitolo.Substring(DescrizioneFilesolotitolo.LastIndexOf("."), DescrizioneFilesolotitolo.Length - DescrizioneFilesolotitolo.LastIndexOf(".")), "")

            ' Keeps only the text after the last backslash: "C:\dati\foto.jpg" gives "foto.jpg".
            ' With no backslash, LastIndexOf returns -1, the start becomes 0 and the whole string
            ' is kept.
            Dim NomeFileReale As String = DescrizioneFilesolotitolo.ToString.Substring(DescrizioneFilesolotitolo.LastIndexOf("\") + 1)

            ' FileTemporaneo arrives in the form Utility.DecryptData expects, and its decrypted
            ' value is what goes to SalvaFile.
            Dim FileCriptato As String = Utility.DecryptData(FileTemporaneo)

            Dim DescrizioneAll As String = "Allegato Project"
            ' The default text applies only to the archived file. InserisciRigaAllegatoRapportino
            ' below still receives the caller's original description, even when it is blank.
            If (DescrizioneAllegato & "").Trim <> "" Then DescrizioneAll = DescrizioneAllegato

            ' DataDocumento must be a numeric string for CInt. Anything else throws and the whole
            ' insert fails with -1.
            Dim ChiaveFile As Long = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArch, DBArchTran, NomeFileReale, FileCriptato, 0, DescrizioneAll, TipoDocumento & "", NumeroDocumento, "RAPPORTINO", DatiRapp.Numero, Login.Utente, 0, DescrizioneFile.Replace(".", ""), CInt(DataDocumento), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)


            ' A file key of 0 from SalvaFile is treated as failure.
            If ChiaveFile = 0 Then Throw New Exception("er_SalvaFile")

            ' The Long file key is narrowed with CInt. A key above the Integer range would throw
            ' here and roll back both databases.
            Dim ChiaveAllegato As Integer = Me.InserisciRigaAllegatoRapportino(DBdata, DBdataTran, ChiaveRapportino, CInt(ChiaveFile), DescrizioneAllegato, TipoDocumento)

            If ChiaveAllegato <= 0 Then Throw New Exception("er_inserisciallegato")


            Return ChiaveAllegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


#End Region

End Class
