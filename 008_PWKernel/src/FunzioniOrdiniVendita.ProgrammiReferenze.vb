' Handles sales programmes, meaning order rows whose causal is of the programme type, and the
' reference data attached to single order rows. ControllaPresenzaProgrammiDaCollegare first
' collects the still-open article codes of an order, then counts matching programme rows through
' the query built by GeneraSqlProgrammiDaCollegare. Most public methods come in overloads: the
' ones without a connection open their own from Login.DBAziendaString, delegate to the
' connection-and-transaction overload, and close it in Finally. The insert and modify wrappers
' also open a transaction, commit on success and roll back on failure. Errors are logged with
' Utility.LogRecord and reported as -1, False or Nothing rather than rethrown.
Imports TelnoVan.TelnoVan

Imports System.Data.Odbc
Imports Siberix.ReportWriter

Partial Public Class FunzioniOrdiniVendita

#Region "Funzioni per programmi vendita"
    ''' <summary>
    ''' Restituisce il numero di programmi da collegare trovati
    ''' </summary>
    ''' <param name="DBData">La connessione da utilizzare</param>
    ''' <param name="DBDataTran">La transazione da utilizzare</param>
    ''' <param name="ChiaveOrdine">L'ordine a cui collegarsi</param>
    ''' <param name="ObjElemento">L'elemento di cui recuperare i programmi</param>
    Public Function ControllaPresenzaProgrammiDaCollegare(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As Integer
        ' The result is the number of programme rows found. It is 0 when no programme causal
        ' exists or the order has no open rows, and -1 on any exception, so callers must tell -1
        ' apart from a genuine zero.
        Try
            Dim NumProgrammi As Integer = 0

            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            ' The causals come back as a comma-separated string. A blank or Nothing value skips
            ' both queries and leaves the result at 0.
            Dim ListaCausaliVendita As String = ObjFunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBData, DBDataTran, FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite)
            If If(ListaCausaliVendita, "").Trim <> "" Then
                ' Selects the order's type-1 rows that are not yet linked to a programme
                ' (CHIAVEORDPRGORI=0), not closed in billing ('C'), and still have quantity left
                ' to bill. Rows with an empty or null company are accepted as well as the current
                ' one.
                Dim Sql As String = "SELECT CODICEARTICOLO FROM dt_ordven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                Sql &= " AND CHIAVEORDINE=" & ChiaveOrdine
                Sql &= " AND TIPORIGA=" & 1
                Sql &= " AND CHIAVEORDPRGORI=0"
                Sql &= " AND AVANZAMENTOBOLLETTAZIONE<>'C' AND QUANTITA>QUANTITABOLLETTAZIONE "
                Dim CommLista As OdbcCommand = Nothing
                ' When a transaction is passed the command is bound to it, so it runs inside the
                ' caller's pending work on the same connection.
                If Not DBDataTran Is Nothing Then
                    CommLista = New OdbcCommand(Sql, DBData, DBDataTran)
                Else
                    CommLista = New OdbcCommand(Sql, DBData)
                End If

                Dim ListaCodiciProdotto As String = ""

                Dim drLista As OdbcDataReader = CommLista.ExecuteReader
                While drLista.Read
                    ' Codes pile up with a trailing comma, for example "A1,B2,". Duplicates from
                    ' several rows of the same article are kept.
                    ListaCodiciProdotto &= drLista("CODICEARTICOLO") & ","
                End While
                drLista.Close()

                ' With no open rows the programme query is never run and the method returns 0.
                If ListaCodiciProdotto.Length > 0 Then
                    'Se contiene la virgola finale, la elimino
                    If ListaCodiciProdotto.EndsWith(",") Then ListaCodiciProdotto = ListaCodiciProdotto.TrimEnd(",")

                    ' Count=True makes the builder select COUNT(*). A Nothing result means the
                    ' builder itself failed and logged, and it is turned into an exception here so
                    ' the method returns -1.
                    Sql = GeneraSqlProgrammiDaCollegare(True, ObjElemento, ListaCausaliVendita)
                    If If(Sql, "").Trim = "" Then Throw New Exception("er_GeneraSqlProgrammiDaCollegare_" & ObjElemento.Codice & "_" & ChiaveOrdine)

                    ' Restricts the count to the order's articles, turning "A1,B2" into
                    ' CODICEARTICOLO IN ('A1','B2').
                    Sql &= " AND CODICEARTICOLO IN ('" & Utility.ValidateString(ListaCodiciProdotto, MatchType.NoSQLInjenction).Replace(",", "','") & "')"

                    Dim Comm As OdbcCommand = Nothing
                    If Not DBDataTran Is Nothing Then
                        Comm = New OdbcCommand(Sql, DBData, DBDataTran)
                    Else
                        Comm = New OdbcCommand(Sql, DBData)
                    End If

                    ' ExecuteScalar returns the count as an Object. TryParse converts it and
                    ' leaves NumProgrammi at 0 if the value cannot be parsed.
                    Dim Num As Object = Comm.ExecuteScalar

                    Integer.TryParse(Num, NumProgrammi)
                End If


            End If
            Return NumProgrammi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il programma può essere intestato al nuovo intestatario
    ''' </summary>
    Public Function ControllaValiditaProgrammaConNewIntestatario(ByVal ChiaveOrdine As Integer, ByVal NewIntestatario As String) As Boolean
        ' Opens its own connection without a transaction. A False from the core check is raised as
        ' an exception, so a legitimate "not valid" answer is also logged before False is
        ' returned.
        Dim DB As New OdbcConnection
        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            If ControllaValiditaProgrammaConNewIntestatario(DB, Nothing, ChiaveOrdine, NewIntestatario) = False Then Throw New Exception("er_ControllaValiditaProgrammaConNewIntestatario")

            DB.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Only matters when an exception skipped the explicit Close above.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il programma può essere intestato al nuovo intestatario
    ''' </summary>
    Public Function ControllaValiditaProgrammaConNewIntestatario(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal NewIntestatario As String) As Boolean
        ' Same conversion of a False result into a logged exception, but on the caller's
        ' connection and without a transaction.
        Try

            If ControllaValiditaProgrammaConNewIntestatario(DBData, Nothing, ChiaveOrdine, NewIntestatario) = False Then Throw New Exception("er_ControllaValiditaProgrammaConNewIntestatario")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restituisce TRUE se il programma può essere intestato al nuovo intestatario
    ''' </summary>
    Public Function ControllaValiditaProgrammaConNewIntestatario(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal NewIntestatario As String) As Boolean
        ' Returns False both when the change is refused and when any lookup fails, so callers
        ' cannot tell the two cases apart.
        Try
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)

            ' A header whose Chiave is not positive is treated as not found and ends in False.
            Dim CurrentProgramma As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveOrdine)
            If Not (CurrentProgramma.Chiave > 0) Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)

            ' Only the new holder is trimmed. If it equals the current original holder, nothing is
            ' checked and the method returns True.
            If If(NewIntestatario, "").Trim <> CurrentProgramma.IntestatarioOriginale Then
                ' Loads the new holder's registry with the address mode NonRecuperare and all five
                ' trailing flags False. An empty Codice means the holder does not exist.
                Dim ObjNewElemento As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, NewIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If If(ObjNewElemento.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & NewIntestatario)

                ' Headers of the programmes already linked to rows of this order, as returned by
                ' RecuperaProgrammiDaKOrdine.
                Dim RigheOrdineIntestato As ArrayList = RecuperaProgrammiDaKOrdine(DBData, DBDataTran, CurrentProgramma.Chiave)
                If Not RigheOrdineIntestato Is Nothing AndAlso RigheOrdineIntestato.Count > 0 Then
                    For Each RiferimentoRiga In RigheOrdineIntestato
                        ' Each entry is cast to TestataOrdineVendita, the type
                        ' RecuperaProgrammiDaKOrdine stores in the list.
                        Dim objRigaOrdine As TestataOrdineVendita = RiferimentoRiga
                        'Faccio questi controlli perche se la testata è cambiata puo essere stato cambiato anche l'intestatario
                        If objRigaOrdine.IntestatarioOriginale <> ObjNewElemento.Codice AndAlso
                           objRigaOrdine.IntestatarioOriginale <> ObjNewElemento.ClienteFatturazione AndAlso
                           objRigaOrdine.IntestatarioOriginale <> ObjNewElemento.Consorzio AndAlso
                           objRigaOrdine.IntestatarioOriginale <> ObjNewElemento.Associazione AndAlso
                           objRigaOrdine.IntestatarioOriginale <> ObjNewElemento.Agente Then
                            Return False
                        End If
                    Next
                End If
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds, without running it, the filter for programme rows reachable by an element. It
    ''' matches company, empty status, causal in the list, element or any related code, not closed,
    ''' and order date not after today. It ends without ORDER BY so callers can append further AND
    ''' conditions, and it returns Nothing after logging any failure.
    ''' </summary>
    Private Function GeneraSqlProgrammiDaCollegare(ByVal Count As Boolean, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi, ByVal ListaCausaliProg As String) As String
        Try
            Dim Sql As String = "SELECT " & If(Count, "COUNT(*)", "CHIAVE")
            Sql &= " FROM dt_ordven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The causal list "P1,P2" becomes CAUSALE IN ('P1','P2').
            Sql &= " AND CAUSALE IN ('" & ListaCausaliProg.Replace(",", "','") & "')"
            Dim StrInElem As String = "ELEMENTO='" & Utility.ValidateString(ObjElemento.Codice, MatchType.NoSQLInjenction) & "'"
            ' Empty related codes are skipped, so the OR group always holds at least the element's
            ' own code.
            If ObjElemento.ClienteFatturazione <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.ClienteFatturazione, MatchType.NoSQLInjenction) & "'"
            If ObjElemento.Consorzio <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.Consorzio, MatchType.NoSQLInjenction) & "'"
            If ObjElemento.Associazione <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.Associazione, MatchType.NoSQLInjenction) & "'"
            If ObjElemento.Agente <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.Agente, MatchType.NoSQLInjenction) & "'"
            Sql &= " AND (" & StrInElem & ")"

            Sql &= " AND AVANZAMENTOBOLLETTAZIONE<>'C'"
            ' DATAORDINE is compared as an eight-digit yyyyMMdd number, which leaves out
            ' programmes dated after today.
            Sql &= " AND DATAORDINE<=" & Date.Now.ToString("yyyyMMdd")

            Return Sql
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restituisce la lista dei programmi che possono essere inseriti in ordini. I programmi restituiti vengono trovati con il confronto delle intestazioni in comune dell'ordine. In caso di programmi con gruppi articoli, vengono restituiti tutti i programmi, poiche potrebbero avere più di un gruppo articoli corrispondente
    ''' </summary>
    Public Function RecuperaRigheOrdiniProgrammaVendite(ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As ArrayList
        ' Opens and closes its own connection around the connection overload. It returns Nothing
        ' on any failure.
        Dim DB As New OdbcConnection
        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim Lista As ArrayList = RecuperaRigheOrdiniProgrammaVendite(DB, ObjElemento)


            DB.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restituisce la lista dei programmi che possono essere inseriti in ordini. I programmi restituiti vengono trovati con il confronto delle intestazioni in comune dell'ordine. In caso di programmi con gruppi articoli, vengono restituiti tutti i programmi, poiche potrebbero avere più di un gruppo articoli corrispondente
    ''' </summary>
    Public Function RecuperaRigheOrdiniProgrammaVendite(ByRef DBdata As OdbcConnection, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As ArrayList
        ' Applies the same conditions as GeneraSqlProgrammiDaCollegare, written out again inline,
        ' with no article filter. Distinct row keys are ordered by requested delivery date
        ' ascending, and each key is loaded as a full order row.
        Try

            Dim Lista As New ArrayList
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            ' Uses the causal lookup overload that takes only a connection, so no transaction is
            ' involved anywhere in this method.
            Dim ListaCausaliVendita As String = ObjFunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBdata, FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite)
            Dim Sql As String = "SELECT DISTINCT CHIAVE "
            Sql = Sql & " FROM dt_ordven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Sql = Sql & " AND CAUSALE IN ('" & ListaCausaliVendita.Replace(",", "','") & "')"
            Dim StrInElem As String = "ELEMENTO='" & Utility.ValidateString(ObjElemento.Codice, MatchType.NoSQLInjenction) & "'"
            If ObjElemento.ClienteFatturazione <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.ClienteFatturazione, MatchType.NoSQLInjenction) & "'"
            If ObjElemento.Consorzio <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.Consorzio, MatchType.NoSQLInjenction) & "'"
            If ObjElemento.Associazione <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.Associazione, MatchType.NoSQLInjenction) & "'"
            If ObjElemento.Agente <> "" Then StrInElem &= " OR ELEMENTO='" & Utility.ValidateString(ObjElemento.Agente, MatchType.NoSQLInjenction) & "'"
            Sql = Sql & " AND (" & StrInElem & ")"
            Sql &= " AND AVANZAMENTOBOLLETTAZIONE<>'C'"
            Sql = Sql & " AND DATAORDINE<=" & Date.Now.ToString("yyyyMMdd")
            ' The delivery-date order sets the order of the returned list.
            Sql &= " ORDER BY DATACONSEGNARICHIESTA ASC"

            Dim AdRows As New OdbcDataAdapter(Sql, DBdata)
            Dim DtRows As New DataTable
            AdRows.Fill(DtRows)
            For Each RigaDati In DtRows.Rows
                ' Each row is loaded with HTML notes. A key that is not numeric throws, and the
                ' whole list is then lost as Nothing.
                Lista.Add(RecuperaRigaOrdineVendita(DBdata, CInt((RigaDati("CHIAVE") & "").trim), False, FunzioniCommenti.ModalitaRestituzioneNota.Html))
            Next

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista dei programmi che sono stati collegati alla chiave ordine specificata
    ''' </summary>
    Public Function RecuperaProgrammiDaKOrdine(ByVal KOrdine As Integer) As ArrayList
        ' Opens and closes its own connection around the connection overload. It returns Nothing
        ' on failure.
        Dim DB As New OdbcConnection
        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim Lista As ArrayList = RecuperaProgrammiDaKOrdine(DB, KOrdine)


            DB.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista dei programmi che sono stati collegati alla chiave ordine specificata
    ''' </summary>
    Public Function RecuperaProgrammiDaKOrdine(ByRef DBdata As OdbcConnection, ByVal KOrdine As Integer) As ArrayList
        ' Delegates with no transaction.
        Try

            Return RecuperaProgrammiDaKOrdine(DBdata, Nothing, KOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista dei programmi che sono stati collegati alla chiave ordine specificata
    ''' </summary>
    Public Function RecuperaProgrammiDaKOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdine As Integer) As ArrayList
        ' Collects the distinct positive CHIAVEORDPRGORI values on the order's rows and loads each
        ' as a header. The result holds one header per linked programme, or an empty list when
        ' none is linked.
        Try
            Dim ListaProgrammi As New ArrayList

            ' DISTINCT keeps a programme referenced by several rows from appearing more than once.
            Dim Sql As String = "SELECT DISTINCT CHIAVEORDPRGORI "
            Sql = Sql & " FROM dt_ordven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Sql = Sql & " AND CHIAVEORDINE=" & KOrdine
            Sql &= " AND CHIAVEORDPRGORI>0"

            Dim Comm As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                Comm = New OdbcCommand(Sql, DBData, DBDataTran)
            Else
                Comm = New OdbcCommand(Sql, DBData)
            End If
            Dim AdRows As New OdbcDataAdapter(Comm)
            Dim DtRows As New DataTable
            AdRows.Fill(DtRows)
            For Each RigaDati In DtRows.Rows
                ' The header is read on the same connection and transaction as the key query.
                ListaProgrammi.Add(RecuperaTestataOrdineVendita(DBData, DBDataTran, CInt((RigaDati("CHIAVEORDPRGORI") & "").trim)))
            Next

            Return ListaProgrammi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Funzioni per referenze riga ordine"

    ''' <summary>
    ''' Reads the DataRow under the enumerator's Current, so the caller must already have called
    ''' MoveNext. A DBNull in any of the string columns makes CStr throw, and the method then
    ''' returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As IEnumerator) As ReferenzaRiga
        Try
            Return New ReferenzaRiga With {.Chiave = CInt(RigheDati.Current("CHIAVE")),
                                           .ChiaveOrdine = CInt(RigheDati.Current("CHIAVEORDINE")),
                                           .ChiaveRigaOrdine = CInt(RigheDati.Current("CHIAVERIGAORDINE")),
                                           .CodiceReferenza = CStr(RigheDati.Current("CODEREFPROD")),
                                           .DescrizioneReferenza = CStr(RigheDati.Current("DESCREFPROD")),
                                           .Etichette = CStr(RigheDati.Current("ETICHETTE")),
                                           .DescrizioneAggiuntiva = CStr(RigheDati.Current("DESCRIZIONEAGGIUNTIVA"))}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim Riferimento As ReferenzaRiga = RecuperaReferenzaRiga(DB, Nothing, ChiaveRigaOrdine)

            DB.Close()

            Return Riferimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Try

            Return RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' If several reference rows exist for the order row, each overwrites the previous, so the last
    ''' one read wins. With no rows a default ReferenzaRiga comes back, not Nothing.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Try
            Dim objRiferimento As New ReferenzaRiga

            Dim Sql As String = "SELECT * FROM dt_ordven_rows_ref WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            ' The command is first created without a transaction and replaced by a
            ' transaction-bound one only when a transaction is given.
            Dim Comm As New OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim AdRows As New OdbcDataAdapter(Comm)
            Dim DtRows As New DataTable
            AdRows.Fill(DtRows)
            Dim RigheDati As IEnumerator = DtRows.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' If mapping any row fails, the result becomes Nothing for that row.
                objRiferimento = RiempiStrutturaReferenzaRiga(RigheDati)
            End While

            Return objRiferimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs the insert inside a transaction of its own. It commits only when the inner call returns
    ''' True, and rolls back otherwise.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DB As New OdbcConnection
        Dim DbT As OdbcTransaction = Nothing
        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DbT = DB.BeginTransaction()

            If Not InserisciReferenzaRiga(DB, DbT, ChiaveOrdine, ChiaveRigaOrdine, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_InserisciReferenzaRiga")

            DbT.Commit()

            DB.Close()

            Return True
        Catch ex As Exception
            ' DbT is still Nothing if opening the connection failed, so there is nothing to roll
            ' back then.
            If Not DbT Is Nothing Then DbT.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Expects the caller to own the transaction and to commit or roll it back. The method only
    ''' reports success as True or False.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try

            ' The first six columns are audit and lock fields. They are filled with zero and empty
            ' strings, the server timestamp, and the user and application taken from Login.
            Dim SqlRef As String = "INSERT INTO dt_ordven_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CHIAVERIGAORDINE,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            SqlRef &= " VALUES(0,'','',"
            SqlRef &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SqlRef &= "'" & Login.Azienda & "','',"
            ' The new key is the current maximum plus one, or 1 when the table is empty. For
            ' example, existing keys 1 to 7 give 8. The subquery covers all companies.
            SqlRef &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_rows_ref AS NEWK),"
            SqlRef &= ChiaveOrdine & ","
            SqlRef &= ChiaveRigaOrdine & ","
            SqlRef &= "'" & Utility.ValidateString(Codice, MatchType.NoSQLInjenction) & "',"
            SqlRef &= "'" & Utility.ValidateString(Descrizione, MatchType.NoSQLInjenction) & "',"
            SqlRef &= "'" & Utility.ValidateString(Etichette, MatchType.NoSQLInjenction) & "',"
            SqlRef &= "'" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.NoSQLInjenction) & "'"
            SqlRef &= ")"
            Dim CommRef As New OdbcCommand(SqlRef, DBdata, DBdataTran)
            ' An insert that affects no rows is treated as a failure and ends in False.
            If Not CommRef.ExecuteNonQuery() > 0 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as InserisciReferenzaRiga. It opens a connection and transaction,
    ''' delegates to the connection-and-transaction overload, commits only on True, and rolls back
    ''' and logs otherwise.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DB As New OdbcConnection
        Dim DbT As OdbcTransaction = Nothing
        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DbT = DB.BeginTransaction()

            If Not ModificaReferenzaRiga(DB, DbT, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_ModificaReferenzaRiga")

            DbT.Commit()

            DB.Close()

            Return True
        Catch ex As Exception
            ' The rollback runs only if the transaction was actually started before the failure.
            If Not DbT Is Nothing Then DbT.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

#End Region


End Class
