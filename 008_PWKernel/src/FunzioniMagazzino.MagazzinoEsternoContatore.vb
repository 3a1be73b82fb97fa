' Manages warehouse records in the an_magazzini table for the current company: creating an
' external warehouse tied to a dependent entity, finding warehouses linked through the MAGALE
' column, drawing and setting the warehouse code counter, and taking or releasing the record locks
' that decide whether a warehouse card opens for viewing or editing. Most operations come as a
' public overload that opens its own ODBC connection, usually with a transaction, plus an overload
' that takes the caller's connection and optional transaction, so several steps can share one unit
' of work. Inner overloads log and swallow exceptions and signal failure with an empty string,
' Nothing, -1 or False. The wrappers turn those values back into exceptions so the transaction
' rolls back.
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniMagazzino

#Region "Magazzini Esterni Dipendenti"

    ''' <summary>
    ''' Runs the creation in a fresh transaction. The inner overload logs its own exceptions and
    ''' returns an empty string instead of throwing, so the blank check on its result is what forces
    ''' the rollback; without it, partly done work could be committed.
    ''' </summary>
    Public Function CreaNuovoMagazzinoEsterno(ByVal CodiceElemento As String) As String
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDDTT As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            DBDDTT = DBdata.BeginTransaction
            Dim CodMag As String = CreaNuovoMagazzinoEsterno(DBdata, DBDDTT, CodiceElemento)
            If (CodMag & "").Trim = "" Then Throw New Exception("er_CreaNuovoMagazzinoEsterno")
            DBDDTT.Commit() : DBdata.Close() : Return CodMag
        Catch ex As Exception
            ' The transaction is still Nothing when opening the connection failed, so a rollback
            ' is attempted only after BeginTransaction has succeeded.
            If Not DBDDTT Is Nothing Then DBDDTT.Rollback()
            Utility.LogRecord(ex, Login.Utente) : Return ""
        Finally
            ' Closes the connection on every failure path; on success it was already closed before
            ' the Return.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the element's registry as an entity and reuses the warehouse already linked to it by
    ''' element type and code; only when none exists does it insert one. A new warehouse takes the
    ''' element's code as its own, so element C001 yields warehouse C001 described as "Magazzino "
    ''' plus the company name. An existing warehouse's code is returned unchanged.
    ''' </summary>
    Public Function CreaNuovoMagazzinoEsterno(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String) As String
        Try
            Dim Ele As New FunzioniElementi(Login)
            Dim ImpParam As FunzioniElementi.AnagraficaElementi = Ele.PrelevaAnagraficaElementiDipendenti(DBdata, DBdataTran, CodiceElemento, TipologiaElemento.Entita)
            ' A blank code means the registry lookup found nothing; the element code is added to
            ' the error text for the log.
            If (ImpParam.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementiDipendenti_" & CodiceElemento)
            Dim MagDip As Magazzino = RecuperaMazzinoDaElementoAssociato(DBdata, DBdataTran, ImpParam.Tipo, ImpParam.Codice, "", False, Nothing)
            If MagDip.Codice.IsEmpty Then
                Dim DescMag As String = "Magazzino " & ImpParam.RagioneSociale
                ' Inserts with type EST, passing the element code and type in the positions shown;
                ' a False from the insert becomes an exception, so the caller receives an empty
                ' result.
                If InserisciMagazzino(DBdata, DBdataTran, ImpParam.Codice, DescMag, "EST", ImpParam.Codice, False, ImpParam.Codice, ImpParam.Tipo, "", True, False, False, False, "", "", "", "", False, "", False, False, "", False, False, "", "", "", "", False, False, "", "", 0) = False Then Throw New Exception("er_InserisciMagazzino")
                Return ImpParam.Codice
            Else
                Return MagDip.Codice
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return ""
        End Try
    End Function

#End Region

#Region "Magazzini Leasing"

    ''' <summary>
    ''' Opens a connection with no transaction and delegates. Nothing means either no match or an
    ''' error, and callers cannot tell these apart.
    ''' </summary>
    Public Function RecuperaMagazzinoDaMagazzinoLE(ByVal CodiceMagazzino As String) As Magazzino
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString : DBData.Open()
            Dim Risposta As Magazzino = RecuperaMagazzinoDaMagazzinoLE(DBData, Nothing, CodiceMagazzino) : DBData.Close()
            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaMagazzinoDaMagazzinoLE(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceMagazzino As String) As Magazzino
        Try
            Return RecuperaMagazzinoDaMagazzinoLE(DBdata, Nothing, CodiceMagazzino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the warehouse whose MAGALE column holds the given code, limited to rows with a blank
    ''' company or the current company. Each row read overwrites the previous one, so when several
    ''' rows match, the last one returned wins; with no match the result stays Nothing.
    ''' </summary>
    Public Function RecuperaMagazzinoDaMagazzinoLE(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceMagazzino As String) As Magazzino
        Try
            Dim Appoggio As Magazzino = Nothing
            Dim Coman As String = "SELECT * FROM an_magazzini WHERE (DITTA='' OR DITTA=?)"
            Coman = Coman & " AND MAGALE=?"
            Dim cmd As Odbc.OdbcCommand = Nothing
            ' Enlists the command in the transaction when one is given, because ADO.NET rejects a
            ' command run without it on a connection that has a pending transaction.
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(Coman, DBdata) Else cmd = New Odbc.OdbcCommand(Coman, DBdata, DBdataTran)
            ' ODBC binds "?" markers by position, so parameters must be added in the same order as
            ' the markers in the query.
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("MAGALE", CodiceMagazzino & "")
            Dim Adattatore As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(cmd)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim indice As IEnumerator = Tabella.Rows.GetEnumerator
            While indice.MoveNext
                Appoggio = RiempiStrutturaMagazzino(indice)
            End While
            Return Appoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Draws the next number from the MAGAZZINO counter of the current company, with -1 as the
    ''' year. A zero or negative result counts as failure and is reported as -1.
    ''' </summary>
    Public Function PrelevaContatoreCodiceMagazzino() As Integer
        Try
            Dim CCodice As Integer = Utility.GetNextNumber("MAGAZZINO", Login.Azienda, True, True, -1, "", "Funzioni Magazzino")
            If CCodice <= 0 Then Throw New Exception("er_PrelevaContatoreCodiceMagazzino")
            Return CCodice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same draw on the caller's connection and transaction, so it commits or rolls back with the
    ''' rest of the work.
    ''' </summary>
    Public Function PrelevaContatoreCodiceMagazzino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Integer
        Try
            Dim CCodice As Integer = Utility.GetNextNumber(DBdata, DBdataTran, "MAGAZZINO", Login.Azienda, True, True, -1, "", "Funzioni Magazzino")
            If CCodice <= 0 Then Throw New Exception("er_PrelevaContatoreCodiceMagazzino")
            Return CCodice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return -1
        End Try
    End Function

    ''' <summary>
    ''' Settles the counter after a warehouse code is chosen. It reads the counter's current NUMERO
    ''' for this company and year -1. If the code equals that number plus one, padded to ten digits,
    ''' the code is stored as the new counter value; any other code only unlocks the counter.
    ''' Example: NUMERO 41 gives 0000000042, so code 0000000042 advances the counter, while a
    ''' hand-typed code such as MAG01 only releases it.
    ''' </summary>
    Public Function SettaContatoreCodiceMagazzino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceMagazzino As String) As Boolean
        Try
            Dim StrColl As New Specialized.StringCollection
            StrColl.Add("DITTA='" & Login.Azienda & "'")
            StrColl.Add("ANNO=-1")
            ' This read uses the connection string rather than the passed connection, so it runs
            ' outside the caller's transaction.
            Dim ContatoreCodice As Integer = Utility.GetCodeValue(Login.DBAziendaString, "pw_contatori", "MAGAZZINO", "CODICE", "NUMERO", True, StrColl)
            ' The comparison is exact text, so codes with other padding or spaces take the unlock
            ' branch.
            If CodiceMagazzino & "" = (ContatoreCodice + 1).ToString.PadLeft(10, "0"c) Then
                If Utility.SetNextNumber(DBdata, DBdataTran, "MAGAZZINO", CodiceMagazzino, Login.Azienda, -1) = False Then Throw New Exception("er_SettaContatoreCodiceMagazzino")
            Else
                If SbloccaContatoreCodiceMagazzino(DBdata, DBdataTran) = False Then Throw New Exception("er_SettaContatoreCodiceMagazzino")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return False
        End Try
    End Function
    ''' <summary>
    ''' Releases the MAGAZZINO counter in its own committed transaction; a False from the inner call
    ''' triggers the rollback.
    ''' </summary>
    Public Function SbloccaContatoreCodiceMagazzino() As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDDTT As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            DBDDTT = DBdata.BeginTransaction
            If SbloccaContatoreCodiceMagazzino(DBdata, DBDDTT) = False Then Throw New Exception("er_SbloccaContatoreCodiceMagazzino")
            DBDDTT.Commit() : DBdata.Close() : Return True
        Catch ex As Exception
            If Not DBDDTT Is Nothing Then DBDDTT.Rollback()
            Utility.LogRecord(ex, Login.Utente) : Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function SbloccaContatoreCodiceMagazzino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Boolean
        Try
            ' Only the counter name and year -1 are passed; the company is not part of this call.
            If Utility.UnlockCounter(DBdata, DBdataTran, "MAGAZZINO", -1) = False Then Throw New Exception("er_SbloccaContatoreCodiceMagazzino")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return False
        End Try
    End Function

    ''' <summary>
    ''' Locks one warehouse record in its own transaction, committed on success and rolled back on
    ''' any failure.
    ''' </summary>
    Public Function BloccaRecordMagazino(ByVal CodiceMagazzino As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDDTT As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            DBDDTT = DBdata.BeginTransaction
            If BloccaRecordMagazino(DBdata, DBDDTT, CodiceMagazzino) = False Then Throw New Exception("er_BloccaRecordMagazino")
            DBDDTT.Commit() : DBdata.Close() : Return True
        Catch ex As Exception
            If Not DBDDTT Is Nothing Then DBDDTT.Rollback()
            Utility.LogRecord(ex, Login.Utente) : Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Filters on CODICE after passing it through ValidateString, and checks for an existing lock
    ''' first. A record that is already locked, by this session or any other, is left as it is and
    ''' still reported as success; otherwise a lock tagged with the GestioneMagazzini program is
    ''' written.
    ''' </summary>
    Public Function BloccaRecordMagazino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceMagazzino As String) As Boolean
        Try
            Dim StrCollParam As New Specialized.StringCollection
            StrCollParam.Add("CODICE='" & Utility.ValidateString(CodiceMagazzino, TelnoVan.TelnoVan.MatchType.Full) & "'")
            Dim Occupato As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrCollParam, "an_magazzini")
            If Occupato.isLock = False Then
                ' True asks DBRecordLock to set the lock; SbloccaRecordMagazzino passes False with
                ' the same program name to clear it.
                If Utility.DBRecordLock(DBdata, DBdataTran, "an_magazzini", StrCollParam, True, , "GestioneMagazzini") = False Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases warehouse locks in its own transaction; the inner overload decides which lock
    ''' holders are released.
    ''' </summary>
    Public Function SbloccaRecordMagazzino(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDDTT As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            DBDDTT = DBdata.BeginTransaction
            If SbloccaRecordMagazzino(DBdata, DBDDTT, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordMagazzino")
            DBDDTT.Commit() : DBdata.Close() : Return True
        Catch ex As Exception
            If Not DBDDTT Is Nothing Then DBDDTT.Rollback()
            Utility.LogRecord(ex, Login.Utente) : Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Clears GestioneMagazzini locks on an_magazzini by holder, not by record. With
    ''' SbloccaInteroLogin, every lock whose USERINUSE starts with the login ID is released, which
    ''' covers all of that login's sessions; otherwise only one session's locks are released. The
    ''' literal default "SessionID" acts as a marker for the current login session, and any other
    ''' value names a session explicitly.
    ''' </summary>
    Public Function SbloccaRecordMagazzino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim StrCollParam As New Specialized.StringCollection
            If SbloccaInteroLogin = True Then
                StrCollParam.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    StrCollParam.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    StrCollParam.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' Limiting the filter to this program's tag leaves locks that other programs placed on
            ' the same table untouched.
            StrCollParam.Add("PRGINUSE='GestioneMagazzini'")
            If Utility.DBRecordLock(DBdata, DBdataTran, "an_magazzini", StrCollParam, False, , "GestioneMagazzini") = False Then Throw New Exception("er_BloccaRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the mode decision in one transaction, so any lock taken or released while choosing the
    ''' mode is committed; on error it returns Nothing.
    ''' </summary>
    Public Function ImpostaModalitaMagazzino(ByVal CodiceMagazzino As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDDTT As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            DBDDTT = DBdata.BeginTransaction
            Dim ModSch As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaMagazzino(DBdata, DBDDTT, CodiceMagazzino, RecordLock, ModalitaDaImpostare)
            DBDDTT.Commit() : DBdata.Close() : Return ModSch
        Catch ex As Exception
            If Not DBDDTT Is Nothing Then DBDDTT.Rollback()
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Chooses whether the warehouse card opens for viewing or editing, and takes or drops the lock
    ''' to match. RecordLock is returned holding the lock state as read before any change. If this
    ''' session holds the lock, a visualizza request releases it and gives Visualizza, or stays in
    ''' Modifica if the release fails; any other request keeps Modifica. If someone else holds the
    ''' lock, the result is Visualizza. If the record is unlocked, a modifica request gives Modifica
    ''' only when the lock is written; anything else gives Visualizza.
    ''' </summary>
    Public Function ImpostaModalitaMagazzino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceMagazzino As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim StrCollParam As New Specialized.StringCollection
            StrCollParam.Add("CODICE='" & Utility.ValidateString(CodiceMagazzino, TelnoVan.TelnoVan.MatchType.Full) & "'")
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrCollParam, "an_magazzini")
            If RecordLock.isLock = True Then
                If RecordLock.UserCode = Login.SessionID Then
                    ' The requested mode is compared ignoring case; an empty or unrecognised value
                    ' keeps this session's edit lock.
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' This release clears every GestioneMagazzini lock held by the current
                        ' session, not only the lock on this warehouse.
                        If SbloccaRecordMagazzino(DBdata, DBdataTran, False) = False Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        Else
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        End If
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' Edit mode is granted only if the lock is written; a failed lock falls back
                    ' to viewing.
                    If BloccaRecordMagazino(DBdata, DBdataTran, CodiceMagazzino) = True Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If

            End If
            Return ModalitaScheda
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with no transaction and returns the comma-separated codes, or an empty
    ''' string on error.
    ''' </summary>
    Public Function RecuperaCodiciMagazziniDelloStessoGruppo(ByVal CodiceMagaOrigine As String) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            Dim CodiciMag As String = RecuperaCodiciMagazziniDelloStessoGruppo(DBdata, Nothing, CodiceMagaOrigine) : DBdata.Close() : Return CodiciMag
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaCodiciMagazziniDelloStessoGruppo(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceMagaOrigine As String) As String
        Try
            Return RecuperaCodiciMagazziniDelloStessoGruppo(DBdata, Nothing, CodiceMagaOrigine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return ""
        End Try
    End Function
    ''' <summary>
    ''' Lists every warehouse that shares the origin's TIPOMAGAZZINO and CODICEGRUPPO, for a blank
    ''' or current company, as a comma-separated string. Example: rows A01 and A02 build "A01,A02,",
    ''' and removing the trailing comma gives "A01,A02"; no rows gives an empty string.
    ''' </summary>
    Public Function RecuperaCodiciMagazziniDelloStessoGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceMagaOrigine As String) As String
        Try
            Dim StrutturaMagazzino As Magazzino = RecuperaInformazioniMazzino(DBdata, DBdataTran, CodiceMagaOrigine)
            ' An origin that cannot be read stops the search with a logged error and an empty
            ' result.
            If (StrutturaMagazzino.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & CodiceMagaOrigine)
            Dim CodiciMagazzini As String = ""
            Dim Coman As String = "SELECT * FROM an_magazzini WHERE (DITTA='' OR DITTA=?)"
            Coman = Coman & " AND TIPOMAGAZZINO=?"
            Coman = Coman & " AND CODICEGRUPPO=?"
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(Coman, DBdata) Else cmd = New Odbc.OdbcCommand(Coman, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("TIPOMAGAZZINO", StrutturaMagazzino.TipoMagazzino & "")
            cmd.Parameters.AddWithValue("CODICEGRUPPO", StrutturaMagazzino.CodiceGruppo & "")
            Dim Adattatore As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(cmd)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim indice As IEnumerator = Tabella.Rows.GetEnumerator
            While indice.MoveNext
                CodiciMagazzini = CodiciMagazzini & (indice.Current("CODICE") & ",")
            End While
            If CodiciMagazzini.EndsWith(",") Then CodiciMagazzini = CodiciMagazzini.Remove(CodiciMagazzini.Length - 1, 1)
            Return CodiciMagazzini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return ""
        End Try
    End Function

    Public Function RecuperaCodiciMagazziniLE(ByVal CodiceMagaOrigine As String) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            Dim CodiciMag As String = RecuperaCodiciMagazziniLE(DBdata, Nothing, CodiceMagaOrigine) : DBdata.Close() : Return CodiciMag
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaCodiciMagazziniLE(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceMagaOrigine As String) As String
        Try
            Return RecuperaCodiciMagazziniLE(DBdata, Nothing, CodiceMagaOrigine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the codes of rows whose CODICE is the origin or whose MAGALE points at it, joined
    ''' like the group list. Example: origin L1 with linked warehouses M1 and M2 gives the three
    ''' codes comma-separated, in whatever order the database returns them, since the query sets no
    ''' order.
    ''' </summary>
    Public Function RecuperaCodiciMagazziniLE(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceMagaOrigine As String) As String
        Try
            Dim CodiciMagazzini As String = ""
            Dim Coman As String = "SELECT CODICE,MAGALE FROM an_magazzini WHERE (DITTA='' OR DITTA=?)"
            Coman = Coman & " AND (CODICE=? OR MAGALE=?)"
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(Coman, DBdata) Else cmd = New Odbc.OdbcCommand(Coman, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("CODICE", CodiceMagaOrigine & "")
            cmd.Parameters.AddWithValue("MAGALE", CodiceMagaOrigine & "")
            Dim Adattatore As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(cmd)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim indice As IEnumerator = Tabella.Rows.GetEnumerator
            While indice.MoveNext
                CodiciMagazzini = CodiciMagazzini & (indice.Current("CODICE") & ",")
            End While
            If CodiciMagazzini.EndsWith(",") Then CodiciMagazzini = CodiciMagazzini.Remove(CodiciMagazzini.Length - 1, 1)
            Return CodiciMagazzini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return ""
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and runs the check with no transaction. RisultatoMagazzino and
    ''' HashMagazzini are passed by reference so the inner overload's results reach the caller; any
    ''' exception gives stResult.Errore.
    ''' </summary>
    Public Function ControlloMagazzinoLE(ByVal CodiceMagazzinoAnalizzato As String, ByVal CodiceGruppoRiferimento As String, ByRef RisultatoMagazzino As String, ByRef HashMagazzini As Generic.Dictionary(Of String, Magazzino)) As TelnoVan.TelnoVan.stResult
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString : DBdata.Open()
            Dim Risposta As TelnoVan.TelnoVan.stResult = ControlloMagazzinoLE(DBdata, Nothing, CodiceMagazzinoAnalizzato, CodiceGruppoRiferimento, RisultatoMagazzino, HashMagazzini)
            DBdata.Close() : Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the check on the caller's connection with no transaction.
    ''' </summary>
    Public Function ControlloMagazzinoLE(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceMagazzinoAnalizzato As String, ByVal CodiceGruppoRiferimento As String, ByRef RisultatoMagazzino As String, ByRef HashMagazzini As Generic.Dictionary(Of String, Magazzino)) As TelnoVan.TelnoVan.stResult
        Try
            Return ControlloMagazzinoLE(DBData, Nothing, CodiceMagazzinoAnalizzato, CodiceGruppoRiferimento, RisultatoMagazzino, HashMagazzini)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

#End Region

End Class
