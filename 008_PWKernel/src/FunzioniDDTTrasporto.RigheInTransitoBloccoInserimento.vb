' Manages transport delivery-note rows that are in transit (table dt_ddttra_tran) and the lock
' rows (dt_ddttra_blkt) that guard editing of an element, which is identified by element type,
' code and origin and destination warehouse. Most operations come in pairs. A public overload
' opens its own ODBC connection and transaction, calls the overload that takes an existing
' connection and transaction, then commits or rolls back and closes. The inner overloads log
' exceptions through Utility.LogRecord and report failure by return value (False, -1 or Nothing)
' instead of throwing. ImpostaModalitaDDTInTransito chooses view or edit mode from the lock table,
' creating a lock through BloccaRecordDDTInTransito or releasing the session's locks through
' SbloccaRecordDDTInTransito.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniDDTTrasporto

#Region "RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro"

    ''' <summary>
    ''' Overload without a transaction: it passes Nothing, so the worker builds a command bound only
    ''' to the connection. The worker already logs its own failures and returns Nothing, so this Try
    ''' only guards the delegation.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList

        Try
            Return RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro(DBdata, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the open in-transit rows (empty STATO) of the current company that belong to one
    ''' contract-work order, each built by RiempiStrutturaRigaDDTInTransito, optionally with its
    ''' notes. An order with no matching rows gives an empty list, while any error is logged and
    ''' gives Nothing, so callers must tell the two apart.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList

        Try
            Dim ar As New System.Collections.ArrayList
            Dim Cmd As OdbcCommand
            Dim DR As Object
            Dim da As OdbcDataAdapter
            Dim dt As DataTable
            Dim sql As String
            Dim NL As ArrayList


            ' Values for the ODBC positional placeholders of the TIPORIGA filter, kept in the same
            ' order as the "?" marks they fill.
            Dim ParametriTipoRiga As New System.Collections.Generic.List(Of String)

            sql = "SELECT * FROM dt_ddttra_tran WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            ' FiltroTipoRiga is a comma-separated list whose items may be wrapped in single
            ' quotes; for example "'1', 3" becomes TIPORIGA IN (?,?) with the string parameters
            ' "1" and "3". An empty filter adds no clause and reads every row type.
            If FiltroTipoRiga <> "" Then
                Dim Segnaposti As New System.Collections.Generic.List(Of String)
                For Each Elemento As String In FiltroTipoRiga.Split(","c)
                    Dim Valore As String = Elemento.Trim
                    ' Only a matching pair of outer quotes is stripped, and only when the item has
                    ' at least two characters. An empty item, as in "1,,2", is bound as an empty
                    ' string.
                    If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                        Valore = Valore.Substring(1, Valore.Length - 2)
                    End If
                    Segnaposti.Add("?")
                    ParametriTipoRiga.Add(Valore)
                Next
                sql &= " AND TIPORIGA IN (" & String.Join(",", Segnaposti) & ")"
            End If
            ' ChiaveOrdine is an Integer, so it is appended as a bare number without quotes.
            sql &= " AND CHIAVEORDINECONTOLAVORO=" & ChiaveOrdine

            Cmd = Nothing
            ' When a transaction is active on the connection, ODBC requires it to be attached to
            ' the command. Nothing means the caller works without a transaction.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(sql, DBdata)
            Else
                Cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name; these are the only "?" marks in the
            ' statement, so adding them in list order fills the IN clause correctly.
            For Each Valore As String In ParametriTipoRiga
                Cmd.Parameters.AddWithValue("?", Valore)
            Next
            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)

            For Each DR In dt.Rows
                NL = Nothing
                ' Notes are read through the same connection and transaction, so notes written
                ' earlier in that transaction are visible. When notes are not requested, NL stays
                ' Nothing and the row is built without notes.
                If RecuperaNote = True Then
                    NL = PrelevaNoteRigaInTransito(DBdata, DBdataTran, DR("CHIAVE"), ModalitaRecuperaNote)
                End If
                ar.Add(RiempiStrutturaRigaDDTInTransito(DR, NL))
            Next

            Return ar

        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "BloccaRecordDDTInTransito"
    ''' <summary>
    ''' Locks an element in its own transaction and commits only if the lock row was inserted. A
    ''' False from the worker is turned into an exception so that the catch rolls back, and the
    ''' Finally closes the connection on every path.
    ''' </summary>
    Public Function BloccaRecordDDTInTransito(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'Eseguo il blocco
            If BloccaRecordDDTInTransito(DBdata, DBdataTran, TipoElemento, CodiceElemento, MagazzinoOrigine, MagazzinoDestinazione) = False Then Throw New Exception("er_BloccaRecordDDTInTransito")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch EX As Exception

            ' DBdataTran is still Nothing when opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(EX, Login.Utente)
            Return False

        Finally

            ' After a successful commit the connection is already closed and this check skips; it
            ' only acts when the catch ran.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Creates a lock row owned by the current session, inside the caller's transaction. It returns
    ''' False without inserting when a matching lock already exists, and also when the insert fails;
    ''' the caller decides whether to roll back.
    ''' </summary>
    Public Function BloccaRecordDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String) As Boolean

        Try

            '**** Controllo la non presenza, inserisco il record nella tabella dei blocchi
            Dim sql As String
            Dim Cmd As OdbcCommand

            sql = "SELECT * FROM dt_ddttra_blkt"
            ' The & "" turns a Nothing argument into an empty string before validation, so a
            ' missing value is compared as an empty column.
            sql &= " WHERE TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", MatchType.Full) & "'"
            sql &= " AND CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", MatchType.Full) & "'"
            sql &= " AND MAGAZZINOORIGINE='" & Utility.ValidateString(MagazzinoOrigine & "", MatchType.Full) & "'"
            sql &= " AND MAGAZZINODESTINAZIONE='" & Utility.ValidateString(MagazzinoDestinazione & "", MatchType.Full) & "'"
            Cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            ' ExecuteScalar gives the first column of the first matching row. A value above zero
            ' is treated as an existing lock, and the method stops before inserting.
            If Cmd.ExecuteScalar > 0 Then Return False

            '**** Blocco il documento
            sql = "INSERT INTO dt_ddttra_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,TIPOELEMENTO,CODICEELEMENTO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE)"
            ' INUSE 1 marks the lock, and USERINUSE stores the session ID that
            ' SbloccaRecordDDTInTransito deletes by and that ImpostaModalitaDDTInTransito compares
            ' to find the owner. PRGINUSE and PWPROGRAMMA both take the current tab's program.
            sql &= " VALUES(1,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
            sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sql &= "'" & Login.Azienda & "','',"
            sql &= "'" & Utility.ValidateString(TipoElemento, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(CodiceElemento, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(MagazzinoOrigine, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(MagazzinoDestinazione, MatchType.Full) & "')"
            Cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Exactly one inserted row is required; any other count is raised, caught below, and
            ' returned as False.
            If Cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_BloccaRecordDDTInTransito")
            End If


            Return True

        Catch EX As Exception

            Utility.LogRecord(EX, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "SbloccaRecordDDTInTransito"
    ''' <summary>
    ''' Releases locks in its own connection and transaction; SbloccaInteroLogin and SessionID have
    ''' the meaning described on the worker overload.
    ''' </summary>
    Public Function SbloccaRecordDDTInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'Eseguo il Blocco
            If SbloccaRecordDDTInTransito(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordDDTInTransito")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch EX As Exception

            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(EX, Login.Utente)
            Return False

        Finally

            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Deletes lock rows by owner, not by element, so every lock held by the chosen session or
    ''' login is released at once. It returns True even when no row was deleted, and False only when
    ''' the statement fails.
    ''' </summary>
    Public Function SbloccaRecordDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try

            '**** Rimuovo i blocchi per sessione
            Dim sql As String
            Dim Cmd As OdbcCommand

            sql = "DELETE FROM dt_ddttra_blkt WHERE"
            ' This is a prefix match, so it removes the locks of every session ID that begins with
            ' Login.IDLogin.
            If SbloccaInteroLogin Then
                sql &= " USERINUSE LIKE'" & Login.IDLogin & "%'"
            Else
                ' The literal "SessionID" is the default and stands for the current session; any
                ' other value is validated and used as the owner whose locks are released.
                If SessionID = "SessionID" Then
                    sql &= " USERINUSE='" & Login.SessionID & "'"
                Else
                    sql &= " USERINUSE='" & Utility.ValidateString(SessionID & "", MatchType.Full) & "'"
                End If
            End If
            Cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            Dim ris As Integer
            ris = Cmd.ExecuteNonQuery()

            Return True

        Catch EX As Exception

            Utility.LogRecord(EX, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "ImpostaModalitaDDTInTransito"

    ''' <summary>
    ''' Runs the mode decision in its own transaction, so a lock created or removed there is
    ''' committed. The worker reports problems only through its return value, so the commit runs
    ''' whenever no exception escapes, and a Nothing from the worker is passed on unchanged.
    ''' </summary>
    Public Function ImpostaModalitaDDTInTransito(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim ris As TelnoVan.TelnoVan.ModalitaScheda
            ris = ImpostaModalitaDDTInTransito(DBdata, DBdataTran, TipoElemento, CodiceElemento, MagazzinoOrigine, MagazzinoDestinazione, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()
            DBdata.Close()

            Return ris

        Catch EX As Exception

            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(EX, Login.Utente)
            Return Nothing

        Finally

            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Decides between edit (Modifica) and view (Visualizza) mode and changes the lock table to
    ''' match. RecordLock returns ByRef the lock state read by Utility.IsDBRecordLock.
    ''' ModalitaDaImpostare is compared case-insensitively with "visualizza" and "modifica"; any
    ''' other value, including the empty default, gives view mode unless this session already owns
    ''' the lock.
    ''' </summary>
    Public Function ImpostaModalitaDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Try

            Dim Ris As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            ' These four conditions use the same columns that BloccaRecordDDTInTransito writes, so
            ' the check and the insert refer to the same lock row.
            Dim Condizione As New System.Collections.Specialized.StringCollection

            'Preparo la condizione
            Condizione.Add("TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", MatchType.Full) & "'")
            Condizione.Add("CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", MatchType.Full) & "'")
            Condizione.Add("MAGAZZINOORIGINE='" & Utility.ValidateString(MagazzinoOrigine & "", MatchType.Full) & "'")
            Condizione.Add("MAGAZZINODESTINAZIONE='" & Utility.ValidateString(MagazzinoDestinazione & "", MatchType.Full) & "'")

            'Controllo se il record è bloccato
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Condizione, "dt_ddttra_blkt", True)
            ' There are three cases: locked by this session (UserCode equals Login.SessionID),
            ' locked by another session, or not locked.
            If RecordLock.isLock = True Then

                'Se sono il proprietario del blocco:
                'in visualizzazione rimuovo il blocco, altrimenti resto in modifica
                If RecordLock.UserCode = Login.SessionID Then

                    ' The release deletes every lock of the current session, not only this
                    ' element's. If the release fails, the lock remains and the mode stays
                    ' Modifica.
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        If SbloccaRecordDDTInTransito(DBdata, DBdataTran, False) = True Then
                            Ris = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            Ris = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        Ris = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If

                Else
                    ' Another session holds the lock, so edit mode is refused whatever mode was
                    ' requested.
                    Ris = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If

            Else

                'Se Voglio modificare il record
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    'Provo a bloccare il record
                    If BloccaRecordDDTInTransito(DBdata, DBdataTran, TipoElemento, CodiceElemento, MagazzinoOrigine, MagazzinoDestinazione) = True Then
                        Ris = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ' BloccaRecordDDTInTransito returns False both when a lock already exists
                        ' and when the insert fails; in either case the element opens in view
                        ' mode.
                        Ris = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    Ris = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If

            End If

            Return Ris

        Catch EX As Exception

            Utility.LogRecord(EX, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

#Region "InserisciRigaDDTTrasportoInTransito"
    ''' <summary>
    ''' Inserts in its own transaction, so the row and its optional note are committed or rolled
    ''' back together. It returns the new key, or -1 on any failure.
    ''' </summary>
    Public Function InserisciRigaDDTTrasportoInTransito(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal ChiaveOrdineContoLavoro As Integer, ByVal ChiaveRigaOrdineContoLavoro As Integer, ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer, ByVal CodiceCommessa As String, ByVal Causale As String, ByVal Nota As String, ByVal RiportaNotaSuDDT As Boolean, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal DescProdotto As String, ByVal Temporanea As Boolean) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim ris As Integer
            ris = InserisciRigaDDTTrasportoInTransito(DBdata, DBdataTran, TipoElemento, CodiceElemento, MagazzinoOrigine, MagazzinoDestinazione, Prodotto, UnitaMisura, Quantita, ChiaveOrdineContoLavoro, ChiaveRigaOrdineContoLavoro, ChiaveDistintaRigaOrdineContoLavoro, CodiceCommessa, Causale, Nota, RiportaNotaSuDDT, TipoRiga, DescProdotto, Temporanea)
            ' The worker signals failure with -1 instead of an exception, so a non-positive key is
            ' raised here to reach the rollback.
            If ris <= 0 Then Throw New Exception("er_InserisciRigaDDTTrasportoInTransito")

            DBdataTran.Commit()
            DBdata.Close()

            Return ris

        Catch EX As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(EX, Login.Utente)
            Return -1

        Finally

            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Inserts one in-transit row inside the caller's transaction and, when Nota is not blank,
    ''' attaches it as a user note carrying the RiportaNotaSuDDT flag. Only Prodotto rows get a
    ''' computed weight; every other row type is stored with weight 0. If a step after the row
    ''' insert fails, the row remains in the caller's transaction, which the caller must roll back.
    ''' </summary>
    Public Function InserisciRigaDDTTrasportoInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal CodiceProdotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal ChiaveOrdineContoLavoro As Integer, ByVal ChiaveRigaOrdineContoLavoro As Integer, ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer, ByVal CodiceCommessa As String, ByVal Causale As String, ByVal Nota As String, ByVal RiportaNotaSuDDT As Boolean, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal DescProdotto As String, ByVal Temporanea As Boolean) As Integer

        Try

            Dim Quantita_Peso As Decimal = 0
            Dim Chiave As Integer

            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then

                Dim FunzProd As New FunzioniProdotti(Me.Login)
                Dim Prodotto As FunzioniProdotti.Prodotto = FunzProd.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
                ' An empty code on the returned product means the product was not found.
                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                ' Converts the product's unit weight from its own weight unit; -1 marks a failed
                ' conversion.
                Dim appPeso As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                If appPeso = -1 Then Throw New Exception("er_ ConversionePesoProdotti")

                ' Row weight is quantity times the converted unit weight; for example, 10 units at
                ' 0.5 give 5.
                Quantita_Peso = Quantita * appPeso

            End If

            Chiave = InserisciRigaDDTTrasportoInTransito_Dati(DBdata, DBdataTran, TipoElemento, CodiceElemento, MagazzinoOrigine, MagazzinoDestinazione, CodiceProdotto, UnitaMisura, Quantita, ChiaveOrdineContoLavoro, ChiaveRigaOrdineContoLavoro, ChiaveDistintaRigaOrdineContoLavoro, CodiceCommessa, Quantita_Peso, Causale, TipoRiga, DescProdotto, Temporanea)
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaDDTTrasportoInTransito_Dati")

            'Se c'è una nota la inserisco
            If Nota.Trim <> "" Then
                ' The note is linked to the new row through Chiave, so it can only be written
                ' after the row insert.
                If InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Nota, TipoNota.Utente, RiportaNotaSuDDT) = False Then
                    Throw New Exception("er_InserisciNotaRigaInTransito")
                End If
            End If

            Return Chiave

        Catch EX As Exception

            Utility.LogRecord(EX, Login.Utente)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' inserisce una riga in transito nel DDT di trasporto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="TipoElemento">documento di origine</param>
    ''' <param name="CodiceElemento">codice o id del documento</param>
    ''' <param name="MagazzinoOrigine">magazzino di origine</param>
    ''' <param name="MagazzinoDestinazione">magazzino di destinazione</param>
    ''' <param name="Prodotto">codice prodotto</param>
    ''' <param name="UnitaMisura">unita di misura prodotto</param>
    ''' <param name="Quantita">quantita da trasferire</param>
    ''' <param name="ChiaveOrdineContoLavoro">chiave ordine conto lavoro di origine</param>
    ''' <param name="ChiaveRigaOrdineContoLavoro">chiave riga dell'ordine conto lavoro di origine</param>
    ''' <param name="ChiaveDistintaRigaOrdineContoLavoro">chiave della distinta della riga dell'ordine conto lavoro di origine</param>
    ''' <param name="CodiceCommessa">codice commessa</param>
    ''' <param name="Peso">peso della riga</param>
    ''' <param name="Causale">causale del trasferimento, utile alla categorizzazione dei trasferimenti</param>
    ''' <returns>La chiave record inserita se completata con successo, -1 altrimenti</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function InserisciRigaDDTTrasportoInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal ChiaveOrdineContoLavoro As Integer, ByVal ChiaveRigaOrdineContoLavoro As Integer, ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer, ByVal CodiceCommessa As String, ByVal Peso As Decimal, ByVal Causale As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal DescProdotto As String, ByVal Temporanea As Boolean) As Integer

        Try

            ' The new key is the current maximum CHIAVE plus one, taken over the whole table and
            ' not only the current company; for example, a maximum of 41 gives 42. On an empty
            ' table the scalar is null, & "" turns it into an empty string, and the key stays 1.
            Dim Chiave As Integer = 1
            Dim sql As String = "SELECT MAX(CHIAVE) FROM dt_ddttra_tran"
            Dim Cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            Dim appS As String = Cmd.ExecuteScalar & ""
            If appS <> "" Then Chiave = Integer.Parse(appS) + 1

            ' Descriptive and resource rows always store quantity 1, whatever the caller passed.
            If TipoRiga = TipoRigaCicloAttivo.Descrittiva OrElse TipoRiga = TipoRigaCicloAttivo.Risorsa Then
                Quantita = 1
            End If

            sql = "INSERT INTO dt_ddttra_tran (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sql &= "CHIAVE,TIPOELEMENTO,CODICEELEMENTO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,PRODOTTO,UM,QUANTITA,"
            sql &= "DATACREAZIONE,CHIAVEORDINECONTOLAVORO,CHIAVERIGAORDINECONTOLAVORO,CHIAVEDISTINTARIGAORDINECONTOLAVORO,"
            sql &= "CODICECOMMESSA,PESO,CAUSALE,TIPORIGA,DESCPRODOTTO,TEMPORANEA)"
            ' The row is created unlocked (INUSE 0, empty USERINUSE and PRGINUSE), and its empty
            ' STATO is what RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro treats as open.
            sql &= " VALUES(0,'','',"
            sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sql &= "'" & Utility.ValidateString(Login.Azienda, MatchType.Full) & "','',"
            sql &= Chiave & ","
            sql &= "'" & Utility.ValidateString(TipoElemento, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(CodiceElemento, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(MagazzinoOrigine, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(MagazzinoDestinazione, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(Prodotto, MatchType.Full) & "',"
            sql &= "'" & Utility.ValidateString(UnitaMisura, MatchType.Full) & "',"
            ' The value is rounded to six decimals, and a comma from the current culture's decimal
            ' separator is replaced by a dot so the literal parses in SQL; for example, 2,5 under
            ' an Italian culture is written as 2.5.
            sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' DATACREAZIONE is an unquoted eight-digit number in year, month, day order, taken
            ' from the application's clock, whereas PWDATA uses the database's CURRENT_TIMESTAMP.
            sql &= DateTime.Now.ToString("yyyyMMdd") & ","
            sql &= ChiaveOrdineContoLavoro & ","
            sql &= ChiaveRigaOrdineContoLavoro & ","
            sql &= ChiaveDistintaRigaOrdineContoLavoro & ","
            sql &= "'" & Utility.ValidateString(CodiceCommessa, MatchType.Full) & "',"
            sql &= Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            sql &= "'" & Utility.ValidateString(Causale & "", MatchType.Full) & "',"
            ' The enum's integer value is stored as quoted text, the same form in which the
            ' TIPORIGA filter binds its values.
            sql &= "'" & CInt(TipoRiga) & "',"
            sql &= "'" & Utility.ValidateString(DescProdotto, MatchType.Full) & "',"
            sql &= Utility.Convert_BooleanToInt(Temporanea)
            sql &= ")"

            Cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Any count other than one is raised, logged and returned as -1.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaDDTTrasportoInTransito_Dati")

            Return Chiave

        Catch EX As Exception

            Utility.LogRecord(EX, Login.Utente)
            Return -1

        End Try

    End Function
#End Region

#Region "ModificaRigaDDTTrasportoInTransito"
    ''' <summary>
    ''' Updates a row in its own transaction. Here CodiceCommessa comes before MagazzinoOrigine,
    ''' while the worker overloads take them the other way round; the call below passes them in the
    ''' worker's order.
    ''' </summary>
    Public Function ModificaRigaDDTTrasportoInTransito(ByVal Chiave As Integer, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal CodiceCommessa As String, ByVal MagazzinoOrigine As String, ByVal DescProdotto As String, ByVal Temporanea As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If ModificaRigaDDTTrasportoInTransito(DBdata, DBdataTran, Chiave, UnitaMisura, Quantita, MagazzinoOrigine, CodiceCommessa, DescProdotto, Temporanea) = False Then Throw New Exception("er_ModificaRigaDDTTrasportoInTransito")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch EX As Exception

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(EX, Login.Utente)
            Return False

        Finally

            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Loads the row by key, together with its notes, and applies the update through the overload
    ''' that takes the row, so the weight can be rescaled from the stored values. A key that finds
    ''' no row (Chiave &lt;= 0 on the returned structure) makes the method return False.
    ''' </summary>
    Public Function ModificaRigaDDTTrasportoInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal MagazzinoOrigine As String, ByVal CodiceCommessa As String, ByVal DescProdotto As String, ByVal Temporanea As Boolean) As Boolean

        Try
            ' Of the loaded row, the update uses only the key, weight, quantity and row type.
            Dim RigaOrigine As RigaDDTInTransito = RecuperaRigaDDTTrasportoInTransito(DBdata, DBdataTran, Chiave, True, ModalitaRestituzioneNota.Html)
            If RigaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTTrasportoInTransito")

            If ModificaRigaDDTTrasportoInTransito(DBdata, DBdataTran, RigaOrigine, UnitaMisura, Quantita, MagazzinoOrigine, CodiceCommessa, DescProdotto, Temporanea) = False Then Throw New Exception("er_ModificaRigaDDTTrasportoInTransito")

            Return True
        Catch EX As Exception

            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica riga in transito DDT trasporto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="RigaOrigine">riga in transito originale</param>
    ''' <param name="UnitaMisura">unita di misura</param>
    ''' <param name="Quantita">quantita</param>
    ''' <param name="MagazzinoOrigine">magazino di origine</param>
    ''' <param name="CodiceCommessa">codice commessa</param>
    ''' <returns>true se completata con successo, false altrimenti</returns>
    ''' <remarks>Nel caso di modifica di una riga non più presente viene fatto un rollback</remarks>
    Public Function ModificaRigaDDTTrasportoInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As RigaDDTInTransito, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal MagazzinoOrigine As String, ByVal CodiceCommessa As String, ByVal DescProdotto As String, ByVal Temporanea As Boolean) As Boolean

        Try
            Dim Peso As Decimal = 0

            'Calcolo il peso
            If RigaOrigine.Peso > 0 AndAlso RigaOrigine.Quantita > 0 Then
                ' Weight scales with quantity through the stored unit weight: a row of quantity 4
                ' and weight 12 changed to quantity 6 gets 12 / 4 * 6 = 18. If the stored weight
                ' or quantity is zero, the new weight is 0.
                Peso = (RigaOrigine.Peso / RigaOrigine.Quantita) * Quantita
            End If

            ' The weight above is computed from the caller's quantity before descriptive and
            ' resource rows are forced to quantity 1.
            If RigaOrigine.TipoRiga = TipoRigaCicloAttivo.Descrittiva OrElse RigaOrigine.TipoRiga = TipoRigaCicloAttivo.Risorsa Then
                Quantita = 1
            End If

            Dim sql As String
            ' Only the listed columns change; key, product, destination warehouse, order
            ' references, row type and STATO keep their stored values.
            sql = "UPDATE dt_ddttra_tran"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE='" & Login.Utente & "',"
            sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sql &= " MAGAZZINOORIGINE='" & Utility.ValidateString(MagazzinoOrigine, MatchType.Full) & "',"
            sql &= " UM='" & Utility.ValidateString(UnitaMisura, MatchType.Full) & "',"
            ' Quantity and weight are rounded to four decimals here, against six on insert, and
            ' written with a dot as the decimal separator.
            sql &= " QUANTITA=" & Math.Round(Quantita, 4).ToString.Replace(",", ".") & ","
            sql &= " PESO=" & Math.Round(Peso, 4).ToString.Replace(",", ".") & ","
            sql &= " CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa, MatchType.Full) & "',"
            sql &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto, MatchType.Full) & "',"
            sql &= " TEMPORANEA=" & Utility.Convert_BooleanToInt(Temporanea)
            sql &= " WHERE CHIAVE=" & RigaOrigine.Chiave
            Dim Cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            ' A count other than one, for example zero when the row no longer exists, raises and
            ' returns False, which makes the standalone overload roll back.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRigaDDTTrasportoInTransito")

            Return True

        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
