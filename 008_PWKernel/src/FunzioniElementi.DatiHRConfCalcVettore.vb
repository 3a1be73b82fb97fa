' Stores, updates and deletes HR details for an element in an_enti_hr. It also finds the top
' consortium or customer association an element belongs to, and reads or checks carrier
' auto-calculation configuration rows in dt_selautovet. Most operations come as overloads: one
' opens its own ODBC connection from Login.DBAziendaString (and, for writes, its own transaction),
' one takes only a connection and passes Nothing as the transaction, and one takes connection plus
' transaction and builds and runs the SQL. Errors are logged with Utility.LogRecord under
' Login.Utente and turned into a return value (False, Nothing, "" or an stResult code) instead of
' being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.Report
Imports TelnoVan
Imports System.Collections.Specialized
Imports System.IO
Imports TelnoVan.ZipArchiver
Imports TelnoVan.ZipMsg

Partial Public Class FunzioniElementi

#Region "HR"

    ''' <summary>
    ''' Inserts one HR row using the caller's connection and transaction, so the caller must commit
    ''' or roll back; this method never does either. It returns True only when the insert reports at
    ''' least one affected row. Any exception, including the zero-row case raised below, is logged
    ''' and yields False.
    ''' </summary>
    Public Function InserisciDatiHR(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceElemento As String, _
                                             Cittadinanza As String, Patente As String, Automunito As Boolean, Lingue As String, TitoloStudio As String, _
                                             StudiEffettuati As String, EsperienzeLavorative As String, CapacitaRelazionali As String, _
                                             CapacitaOrganizzative As String, CapacitaLavorative As String, Hobby As String, _
                                                                   ValPer As Integer, ValTec As Integer, ValCom As Integer, Opinioni As String) As Boolean

        Try
            'inserisco dati
            Dim Sql As String
            ' The 24 names in the column list must stay in the same order as the values appended
            ' below, so adding or moving a column means editing both parts together.
            Sql = "INSERT INTO an_enti_hr (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,ELEMENTO,CITTADINANZA,PATENTE,AUTOMUNITO,LINGUE,TITOLOSTUDIO,STUDIEFF,ESPERIENZELAVORATIVE,CAPACITARELA,CAPACITAORG,CAPACITALAVO,HOBBY,VALPER,VALTEC,VALCOM,OPINIONI)"
            ' The first eight values fill the lock and audit columns: INUSE 0, empty PRGINUSE and
            ' USERINUSE, the server timestamp, the session user, program and company, and an empty
            ' STATO.
            Sql &= "VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "','',"
            ' Code-like fields (element, citizenship, licence) go through Utility.ValidateString
            ' with MatchType.Stringa, while the free-text fields further down use
            ' MatchType.StringaNote.
            Sql &= "'" & Utility.ValidateString(CodiceElemento, MatchType.Stringa) & "',"
            Sql &= "'" & Utility.ValidateString(Cittadinanza, MatchType.Stringa) & "',"
            Sql &= "'" & Utility.ValidateString(Patente, MatchType.Stringa) & "',"
            ' The boolean is written unquoted as the integer returned by
            ' Utility.Convert_BooleanToInt.
            Sql &= Utility.Convert_BooleanToInt(Automunito) & ","
            Sql &= "'" & Utility.ValidateString(Lingue, MatchType.StringaNote) & "',"
            Sql &= "'" & Utility.ValidateString(TitoloStudio, MatchType.StringaNote) & "',"
            Sql &= "'" & Utility.ValidateString(StudiEffettuati, MatchType.StringaNote) & "',"
            Sql &= "'" & Utility.ValidateString(EsperienzeLavorative, MatchType.StringaNote) & "',"
            Sql &= "'" & Utility.ValidateString(CapacitaRelazionali, MatchType.StringaNote) & "',"
            Sql &= "'" & Utility.ValidateString(CapacitaOrganizzative, MatchType.StringaNote) & "',"
            Sql &= "'" & Utility.ValidateString(CapacitaLavorative, MatchType.StringaNote) & "',"
            Sql &= "'" & Utility.ValidateString(Hobby, MatchType.StringaNote) & "',"
            ' The three ratings are Integers concatenated unquoted, so no decimal-separator
            ' formatting applies to them.
            Sql &= ValPer & ","
            Sql &= ValTec & ","
            Sql &= ValCom & ","
            Sql &= "'" & Utility.ValidateString(Opinioni, MatchType.StringaNote) & "'"
            Sql &= ")"

            Dim cm As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            ' A zero-row result is turned into an exception so that the single Catch handles both
            ' a failed command and an insert that wrote nothing.
            If cm.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciDatiHR")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained update: opens a company connection, starts a transaction, runs the
    ''' transactional overload and commits only if it returned True. A False result is converted
    ''' into an exception so control reaches the rollback in the Catch.
    ''' </summary>
    Public Function ModificaDatiHr(CodiceElemento As String, Cittadinanza As String, Patente As String, Automunito As Boolean, _
                                   Lingue As String, TitoloStudio As String, StudiEffettuati As String, EsperienzeLavorative As String, _
                                   CapacitaRelazionali As String, CapacitaOrganizzative As String, CapacitaLavorative As String, _
                                   Hobby As String, _
                                   ValPer As Integer, ValTec As Integer, ValCom As Integer, Opinioni As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaDatiHr(DBData, DBDataTran, CodiceElemento, Cittadinanza, Patente, Automunito, _
                                   Lingue, TitoloStudio, StudiEffettuati, EsperienzeLavorative, _
                                   CapacitaRelazionali, CapacitaOrganizzative, CapacitaLavorative, _
                                   Hobby, ValPer, ValTec, ValCom, Opinioni) Then Throw New Exception("er_ModificaDatiHR")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if opening the connection or starting the transaction
            ' failed, so a rollback is attempted only once a transaction really exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' ConnectionState.Closed is 0, so this closes the connection on every exit path that
            ' left it open. The success path has already closed it.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every HR column plus the audit columns for the given element inside the caller's
    ''' transaction. The WHERE clause filters on ELEMENTO only, and the element code is the one
    ''' value passed as a bound parameter instead of being concatenated.
    ''' </summary>
    Public Function ModificaDatiHr(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceElemento As String, Cittadinanza As String, Patente As String, Automunito As Boolean, _
                                   Lingue As String, TitoloStudio As String, StudiEffettuati As String, EsperienzeLavorative As String, _
                                   CapacitaRelazionali As String, CapacitaOrganizzative As String, CapacitaLavorative As String, _
                                   Hobby As String, _
                                   ValPer As Integer, ValTec As Integer, ValCom As Integer, Opinioni As String) As Boolean

        Try
            Dim Sql As String
            Sql = "UPDATE an_enti_hr"
            ' Appending "" turns a Nothing user into an empty string before validation.
            Sql &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "", MatchType.Stringa) & "',"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            Sql &= " CITTADINANZA='" & Utility.ValidateString(Cittadinanza, MatchType.Stringa) & "',"
            Sql &= " PATENTE='" & Utility.ValidateString(Patente, MatchType.Stringa) & "',"
            Sql &= " AUTOMUNITO=" & Utility.Convert_BooleanToInt(Automunito) & ","
            Sql &= " LINGUE='" & Utility.ValidateString(Lingue, MatchType.StringaNote) & "',"
            Sql &= " TITOLOSTUDIO='" & Utility.ValidateString(TitoloStudio, MatchType.StringaNote) & "',"
            Sql &= " STUDIEFF='" & Utility.ValidateString(StudiEffettuati, MatchType.StringaNote) & "',"
            Sql &= " ESPERIENZELAVORATIVE='" & Utility.ValidateString(EsperienzeLavorative, MatchType.StringaNote) & "',"
            Sql &= " CAPACITARELA='" & Utility.ValidateString(CapacitaRelazionali, MatchType.StringaNote) & "',"
            Sql &= " CAPACITAORG='" & Utility.ValidateString(CapacitaOrganizzative, MatchType.StringaNote) & "',"
            Sql &= " CAPACITALAVO='" & Utility.ValidateString(CapacitaLavorative, MatchType.StringaNote) & "',"
            Sql &= " HOBBY='" & Utility.ValidateString(Hobby, MatchType.StringaNote) & "',"
            Sql &= " VALPER=" & ValPer & ","
            Sql &= " VALTEC=" & ValTec & ","
            Sql &= " VALCOM=" & ValCom & ","
            Sql &= " OPINIONI='" & Utility.ValidateString(Opinioni, MatchType.StringaNote) & "'"
            ' ODBC matches "?" markers by position, so the single parameter added below fills this
            ' placeholder whatever name is given to AddWithValue.
            Sql &= " WHERE ELEMENTO=?"

            Dim cm As New Odbc.OdbcCommand(Sql, DBdata, DBDataTran)
            cm.Parameters.AddWithValue("ELEMENTO", CodiceElemento & "")

            ' Zero affected rows means no an_enti_hr row exists for the element. The method then
            ' returns False without inserting one; that needs InserisciDatiHR.
            If cm.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaDatiHr")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained delete with its own connection and transaction, following the same commit,
    ''' rollback and close pattern as the self-contained ModificaDatiHr.
    ''' </summary>
    Public Function EliminaDatiHr(CodiceElemento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaDatiHr(DBData, DBDataTran, CodiceElemento) Then Throw New Exception("er_EliminaDatiHr")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the element's HR row for the current company. The key is built as raw SQL conditions
    ''' in a StringCollection and handed to Utility.DeleteRecord with the table name. A result of
    ''' zero or less is treated as failure, so deleting a row that does not exist returns False.
    ''' </summary>
    Public Function EliminaDatiHr(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceElemento As String) As Boolean
        Try
            Dim aKey As New StringCollection
            aKey.Add("DITTA='" & Login.Azienda & "'")
            ' Single quotes in the element code are doubled before quoting, for example AB'1
            ' becomes 'AB''1'; Nothing becomes an empty string first.
            aKey.Add("ELEMENTO='" & (CodiceElemento & "").Replace("'", "''") & "'")
            If Utility.DeleteRecord(DBdata, DBDataTran, "an_enti_hr", aKey, True) <= 0 Then Throw New Exception("er_EliminaDatiHr")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Mega Gruppi"
    ''' <summary>
    ''' Restituisce il Consorzio a cui fa capo un Elemento
    ''' </summary>
    ''' <param name="objClie">oggetto del Cliente da cercare</param>
    Public Function RecuperaMegaConsorzio(objClie As AnagraficaElementi) As String
        ' Opens a connection without a transaction and delegates. Nothing is returned on error,
        ' which callers can tell apart from "" (element has no consortium).
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Return RecuperaMegaConsorzio(DBData, Nothing, objClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il Consorzio a cui fa capo un Elemento
    ''' </summary>
    ''' <param name="objClie">oggetto del Cliente da cercare</param>
    Public Function RecuperaMegaConsorzio(ByRef DBdata As OdbcConnection, objClie As AnagraficaElementi) As String
        Try
            ' Passes Nothing as the transaction, so the lookup runs outside any transaction on the
            ' given connection.
            Return RecuperaMegaConsorzio(DBdata, Nothing, objClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il Consorzio a cui fa capo un Elemento
    ''' </summary>
    ''' <param name="objClie">oggetto del Cliente da cercare</param>
    Public Function RecuperaMegaConsorzio(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, objClie As AnagraficaElementi) As String
        ' Walks at most two levels. An element with no Consorzio gives "". Otherwise the
        ' consortium record is loaded; if it has a Consorzio of its own, that code is returned,
        ' else the consortium's own code. Example: A points to B and B points to C, so the result
        ' is C, and a further link from C is not followed.
        Try
            If (objClie.Consorzio & "").Trim <> "" Then
                ' The consortium is loaded without addresses
                ' (ModalitaRecuperoindirizzi.NonRecuperare) and with all five boolean options
                ' False.
                Dim objConsorzio As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBDataTran, objClie.Consorzio, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                ' An empty Codice on the loaded record means the referenced consortium was not
                ' found. The thrown message carries the missing code, gets logged, and the method
                ' returns Nothing.
                If (objConsorzio.Codice & "").Trim = "" Then Throw New Exception("er_objConsorzio_" & objClie.Consorzio)

                If (objConsorzio.Consorzio & "").Trim <> "" Then Return objConsorzio.Consorzio

                Return objConsorzio.Codice
            Else
                Return ""
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'Associazione Clienti a cui fa capo un Elemento
    ''' </summary>
    ''' <param name="objClie">oggetto del Cliente da cercare</param>
    Public Function RecuperaMegaAssociazione(objClie As AnagraficaElementi) As String
        ' Connection-owning wrapper for the association lookup. It returns Nothing on error and ""
        ' when there is no association, like the consortium wrapper.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Return RecuperaMegaAssociazione(DBData, Nothing, objClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'Associazione Clienti a cui fa capo un Elemento
    ''' </summary>
    ''' <param name="objClie">oggetto del Cliente da cercare</param>
    Public Function RecuperaMegaAssociazione(ByRef DBdata As OdbcConnection, objClie As AnagraficaElementi) As String
        Try
            ' Delegates with no transaction on the caller's connection.
            Return RecuperaMegaAssociazione(DBdata, Nothing, objClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same two-level walk as the consortium lookup, applied to Associazione. Example: A points to
    ''' association B and B points to C, so C is returned; if B has no association, B is returned;
    ''' if A has none, "" is returned.
    ''' </summary>
    Public Function RecuperaMegaAssociazione(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, objClie As AnagraficaElementi) As String
        Try
            If (objClie.Associazione & "").Trim <> "" Then
                Dim objAssociazione As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBDataTran, objClie.Associazione, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                ' An empty Codice means the referenced association record was not found, which
                ' becomes an exception and a Nothing result.
                If (objAssociazione.Codice & "").Trim = "" Then Throw New Exception("er_ObjAssociazione_" & objClie.Associazione)

                If (objAssociazione.Associazione & "").Trim <> "" Then Return objAssociazione.Associazione

                Return objAssociazione.Codice
            Else
                Return ""
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Configurazione Calcolo Automatico Vettore"
    ''' <summary>
    ''' Funzione Privata di servizio per le funzioni che utilizzano la tabella dt_selautovet
    ''' Riempie una struttura ConfCalcVett con i dati della riga corrente
    ''' </summary>
    ''' <param name="RigheDati">dati da utilizzare</param>
    Private Function RiempiStrutturaConfCalcVett(RigheDati As IEnumerator) As ConfCalcVett
        Try
            Dim obj As New ConfCalcVett
            ' RigheDati.Current is an Object holding a DataRow, so each column is read by name
            ' through late binding. The caller must already have called MoveNext. Any failed read
            ' or conversion is logged and the method returns Nothing.
            obj.Chiave = RigheDati.Current("CHIAVE")
            obj.CodVettore = RigheDati.Current("CODVETTORE")

            obj.Adr = RigheDati.Current("ADR")
            obj.Prodotto = RigheDati.Current("PRODOTTO")
            obj.Famiglia = RigheDati.Current("FAMIGLIA")
            obj.Causale = RigheDati.Current("CAUSALE")
            obj.Nazione = RigheDati.Current("NAZIONE")
            obj.LocEstEU = RigheDati.Current("LOCESTEU")
            obj.PesoDa = RigheDati.Current("PESODA")
            obj.VolumeDa = RigheDati.Current("VOLUMEDA")
            obj.PesoVol = RigheDati.Current("PESOVOL")
            obj.Ordine = RigheDati.Current("ORDINE")

            Return obj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Data una Chiave di dt_selautvet recupera tutti lo struttura contenente tutti i dati della struttura
    ''' </summary>
    ''' <param name="Chiave">Chiave tabella dt_selautovet</param>
    Public Function RecuperaConfCalcVettore(Chiave As Integer) As ConfCalcVett
        ' Opens a connection without a transaction, delegates, and returns Nothing if the
        ' connection or the lookup throws.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RC As ConfCalcVett
            RC = RecuperaConfCalcVettore(DBData, Nothing, Chiave)

            DBData.Close()

            Return RC
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Data una Chiave di dt_selautvet recupera tutti lo struttura contenente tutti i dati della struttura
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="Chiave">Chiave tabella dt_selautovet</param>
    Public Function RecuperaConfCalcVettore(ByRef DBData As OdbcConnection, Chiave As Integer) As ConfCalcVett
        Try
            ' Delegates with no transaction on the caller's connection.
            Return RecuperaConfCalcVettore(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Data una Chiave di dt_selautvet recupera tutti lo struttura contenente tutti i dati della struttura
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Oggetto Transaction Eventuale</param>
    ''' <param name="Chiave">Chiave tabella dt_selautovet</param>
    Public Function RecuperaConfCalcVettore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As ConfCalcVett
        ' Selects rows whose DITTA is NULL, empty or the session company and whose STATO is NULL
        ' or empty, restricted to one CHIAVE. Shared rows without a company are returned as well
        ' as the company's own.
        Try
            Dim Sql As String
            Sql = "SELECT * FROM dt_selautovet" & _
                    " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                    " AND (STATO IS NULL OR STATO = '')" & _
                        " AND CHIAVE = " & Chiave

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' The transaction is attached to the command only when one was given, so the read
            ' joins the caller's transaction if there is one.
            If DBDataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(Sql, DBData)
            Else
                cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If

            Dim da As New OdbcDataAdapter(cmd)
            Dim tbProdotto As New DataTable
            da.Fill(tbProdotto)
            Dim righeDati As IEnumerator = tbProdotto.Rows.GetEnumerator

            ' RC starts as a new empty ConfCalcVett, so a key with no matching row returns a
            ' default object rather than Nothing. If several rows matched, the loop would keep the
            ' last one.
            Dim RC As New ConfCalcVett
            While righeDati.MoveNext
                RC = RiempiStrutturaConfCalcVett(righeDati)
            End While

            Return RC
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controlla la presenza di una Configurazione di Calcolo per il Vettore in base ai parametri passati
    ''' </summary>
    ''' <param name="Adr">Parametro</param>
    ''' <param name="Prodotto">Parametro</param>
    ''' <param name="Famiglia">Parametro</param>
    ''' <param name="Causale">Parametro</param>
    ''' <param name="Nazione">Parametro</param>
    ''' <param name="LocEstEu">Parametro</param>
    ''' <param name="Peso">Parametro</param>
    ''' <param name="Volume">Parametro</param>
    ''' <param name="PesoVol">Parametro</param>
    ''' <param name="ChiaveDaEscludere">Eventuale Chiave da escludere</param>
    Public Function ControllaPresenzaConfCalcVettoreDaParametri(Adr As FunzioniProdotti.UtilizzareAdr, Prodotto As String, Famiglia As String, Causale As String, Nazione As Integer, LocEstEu As FunzioniAnagrafiche.LocaEst, Peso As Decimal, Volume As Decimal, PesoVol As PesoVolume, Optional ChiaveDaEscludere As Integer = 0) As stResult
        ' Connection-owning wrapper. A failure to open the connection is reported as
        ' stResult.ErroreInConnessioneInDbDati, the same code the inner check uses for query
        ' errors.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RC As stResult
            RC = ControllaPresenzaConfCalcVettoreDaParametri(DBData, Nothing, Adr, Prodotto, Famiglia, Causale, Nazione, LocEstEu, Peso, Volume, PesoVol, ChiaveDaEscludere)

            DBData.Close()

            Return RC
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ErroreInConnessioneInDbDati
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla la presenza di una Configurazione di Calcolo per il Vettore in base ai parametri passati
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="Adr">Parametro</param>
    ''' <param name="Prodotto">Parametro</param>
    ''' <param name="Famiglia">Parametro</param>
    ''' <param name="Causale">Parametro</param>
    ''' <param name="Nazione">Parametro</param>
    ''' <param name="LocEstEu">Parametro</param>
    ''' <param name="Peso">Parametro</param>
    ''' <param name="Volume">Parametro</param>
    ''' <param name="PesoVol">Parametro</param>
    ''' <param name="ChiaveDaEscludere">Eventuale Chiave da escludere</param>
    Public Function ControllaPresenzaConfCalcVettoreDaParametri(ByRef DBData As OdbcConnection, Adr As FunzioniProdotti.UtilizzareAdr, Prodotto As String, Famiglia As String, Causale As String, Nazione As Integer, LocEstEu As FunzioniAnagrafiche.LocaEst, Peso As Decimal, Volume As Decimal, PesoVol As PesoVolume, Optional ChiaveDaEscludere As Integer = 0) As stResult
        Try
            ' Delegates with no transaction; ChiaveDaEscludere is passed through unchanged.
            Return ControllaPresenzaConfCalcVettoreDaParametri(DBData, Nothing, Adr, Prodotto, Famiglia, Causale, Nazione, LocEstEu, Peso, Volume, PesoVol, ChiaveDaEscludere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ErroreInConnessioneInDbDati
        End Try
    End Function


    ''' <summary>
    ''' Controlla la presenza di una Configurazione di Calcolo per il Vettore in base ai parametri passati
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Oggetto Transaction eventuale</param>
    ''' <param name="Adr">Parametro</param>
    ''' <param name="Prodotto">Parametro</param>
    ''' <param name="Famiglia">Parametro</param>
    ''' <param name="Causale">Parametro</param>
    ''' <param name="Nazione">Parametro</param>
    ''' <param name="LocEstEu">Parametro</param>
    ''' <param name="Peso">Parametro</param>
    ''' <param name="Volume">Parametro</param>
    ''' <param name="PesoVol">Parametro</param>
    ''' <param name="ChiaveDaEscludere">Eventuale Chiave da escludere</param>
    Public Function ControllaPresenzaConfCalcVettoreDaParametri(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Adr As FunzioniProdotti.UtilizzareAdr, _
                                                                Prodotto As String, Famiglia As String, Causale As String, Nazione As Integer, _
                                                                LocEstEu As FunzioniAnagrafiche.LocaEst, Peso As Decimal, Volume As Decimal, PesoVol As PesoVolume, _
                                                                Optional ChiaveDaEscludere As Integer = 0) As stResult
        ' Counts configuration rows whose full combination equals the given values, for DITTA
        ' NULL, empty or the current company. Unlike RecuperaConfCalcVettore, STATO is not
        ' filtered here. Any count above zero gives EsisteNegliArchivi, none gives NonTrovato, and
        ' any exception gives ErroreInConnessioneInDbDati.
        Try
            Dim Sql As String
            Sql = "SELECT COUNT(*) FROM dt_selautovet" & _
                    " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            ' A key above zero leaves that row out of the count, so re-saving row 12 with
            ' unchanged values does not find itself. The default 0 excludes nothing.
            If ChiaveDaEscludere > 0 Then
                Sql &= " AND CHIAVE <> " & ChiaveDaEscludere
            End If
            ' Adr, LocEstEu and PesoVol are enums, and concatenating them with & writes their
            ' numeric values unquoted.
            Sql &= " AND ADR = " & Adr
            ' Product, family and cause are trimmed before validation, so padded input still
            ' matches the stored values in these exact comparisons.
            Sql &= " AND PRODOTTO = '" & Utility.ValidateString((Prodotto & "").Trim, MatchType.Stringa) & "'"

            Sql &= " AND FAMIGLIA = '" & Utility.ValidateString((Famiglia & "").Trim, MatchType.Stringa) & "'"
            Sql &= " AND CAUSALE = '" & Utility.ValidateString((Causale & "").Trim, MatchType.Stringa) & "'"
            Sql &= " AND NAZIONE = " & Nazione
            Sql &= " AND LOCESTEU = " & LocEstEu
            Sql &= " AND PESOVOL = " & PesoVol
            ' The decimal is formatted with the current culture and then rewritten for SQL: a
            ' decimal "," becomes the decimal point, so 1234.5 shown as "1234,5" ends up as
            ' "1234.5". The match on PESODA is exact after rounding to 6 places.
            Sql &= " AND PESODA = " & Math.Round(Peso, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            ' Volume gets the same rounding to 6 places and comma-to-point rewrite as PESODA
            ' above.
            Sql &= " AND VOLUMEDA = " & Math.Round(Volume, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")

            Dim cmd As Odbc.OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(Sql, DBData)
            Else
                cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If

            ' ExecuteScalar returns an Object holding the count, and it is compared with 0 through
            ' late binding.
            If cmd.ExecuteScalar > 0 Then Return stResult.EsisteNegliArchivi

            Return stResult.NonTrovato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ErroreInConnessioneInDbDati
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a connection and
    ''' transaction, passing Nothing. An empty string is returned when opening or the calculation
    ''' throws.
    ''' </summary>
    Public Function CalcolaConfCalcVettore(Adr As FunzioniProdotti.UtilizzareAdr, Prodotto As String, Famiglia As String, Causale As String, Nazione As Integer, LocEstEu As FunzioniAnagrafiche.LocaEst, Peso As Decimal, Volume As Decimal, PesoVol As PesoVolume) As String
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RC As String
            RC = CalcolaConfCalcVettore(DBData, Nothing, Adr, Prodotto, Famiglia, Causale, Nazione, LocEstEu, Peso, Volume, PesoVol)

            DBData.Close()

            Return RC
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region


End Class
