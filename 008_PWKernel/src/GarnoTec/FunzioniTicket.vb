' Creates, updates and deletes ticket types (table an_ticket_tipologia) and creates, reads and
' updates ticket topics (table an_ticket_argo) through ODBC SQL. Most operations come in pairs: a
' public wrapper opens its own connection and transaction, calls the overload that takes a
' caller's connection and transaction, commits when that returns True and rolls back otherwise.
' The inner overloads never commit, so a caller can run several of them inside one transaction.
' When UsaDittaNuovo is set, rows are tied to the current company (Login.Azienda) on insert, and
' lookups also match rows with a null or empty DITTA. Errors are logged through Utility.LogRecord
' and reported as False or Nothing instead of being rethrown.
Option Strict Off
Option Explicit On

Imports PWKernel
Imports System.Web
Imports System.IO
Imports System.Xml.Serialization
Imports Ionic.Zip

Namespace Global.PWKernel
Partial Public Class FunzioniTicket
#Region " Funzioni Tipologie "

    ''' <summary>
    ''' Inserts one ticket type on the caller's connection and transaction and never commits. It
    ''' returns True only when the database reports exactly one inserted row; any exception is
    ''' logged and gives False, leaving rollback to whoever owns the transaction.
    ''' </summary>
    Public Function InserisciTipologia(ByRef DBdata As ODBC.ODBCConnection,
                                       ByRef DBdataTran As ODBC.ODBCTransaction,
                                       Codice As String,
                                       Descrizione As String,
                                       DaApprovare As Boolean,
                                       Categoria As Categoria,
                                       AssegnaAppr As AssegnazioneApprovazione,
                                       Icona As Integer,
                                       PrevistoOrdineAcq As Boolean,
                                       IsTipoGlobale As Boolean,
                                       TipoDocAllegatoDefault As String,
                                       UtenzeGestioneEsclusiva As String,
                                       UtenzeVisualizzaAll As String,
                                       ModUtilizzoEventualiPA As FunzioniParametriAggiuntivi.ModalitaGestione,
                                       NomeEventualiPA As String,
                                       ListaLingueDettagli As String,
                                       FocusAutoParamAgg As Boolean,
                                       InsDirettoParamAgg As Boolean,
                                       GestisciOrari As Boolean,
                                       EscludiDaRapp As Boolean,
                                       TipoAvanz As TipoAvanzamento,
                                       CaricoGiornaliero As Integer) As Boolean
        Try

            Dim sSQL As String
            ' The column list has 28 entries and must stay aligned, position by position, with the
            ' values appended below: 8 bookkeeping columns first, then the type's own fields.
            sSQL = "INSERT INTO an_ticket_tipologia (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            sSQL &= "CODICE,DESCRIZIONE,DAPPROVARE,CATEGORIA,ASSEGNAAPPROVAZIONE,ICONA,PREVISTOORDINEACQ,ISTIPOGLOBALE,"
            sSQL &= "TIPODOCDEFAULT,UTENZEGESTIONEESCLUSIVA,UTENZEVISUALIZZAALL,MODUTILIZZOEVENTUALIPA,NOMEEVENTUALIPA,"
            sSQL &= "LISTALINGUEDETTAGLI,FOCUSAUTOPARAMAGG,INSPARAMAGGDIRETTAMENTE,GESTISCIORARI,ESCLUDIDARAPPORTINI,TIPOAVANZAMENTO,CARICOGIORNALIERO)"
            ' The row starts unlocked (INUSE 0, empty lock user and program), with
            ' CURRENT_TIMESTAMP taken from the database server and the current user and
            ' application as the last writer; STATO starts empty.
            sSQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "'," &
                "'" & Login.ApplicazioneDelTab & "','',"
            ' With per-company data on, the new type belongs to the current company; otherwise
            ' DITTA is empty, which the lookups in this class treat as shared across companies.
            If UsaDittaNuovo = True Then
                sSQL &= "'" & Login.Azienda & "',"
            Else
                sSQL &= "'',"
            End If
            ' Codice and Descrizione are written as quoted literals after Utility.ValidateString;
            ' appending "" first turns a Nothing argument into an empty string.
            sSQL &= "'" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.JollyStart) & "',"
            sSQL &= "'" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.JollyStart) & "',"
            ' Booleans are stored as the integer returned by Utility.Convert_BooleanToInt, so the
            ' columns hold numbers rather than True/False text.
            sSQL &= Utility.Convert_BooleanToInt(DaApprovare) & ","
            ' Concatenating an enum with & writes its underlying numeric value, so CATEGORIA and
            ' ASSEGNAAPPROVAZIONE hold integers (an enum member worth 2 is stored as 2).
            sSQL &= Categoria & ","
            sSQL &= AssegnaAppr & ","
            sSQL &= Icona & ","
            sSQL &= Utility.Convert_BooleanToInt(PrevistoOrdineAcq) & ","
            sSQL &= Utility.Convert_BooleanToInt(IsTipoGlobale) & ","
            ' The five free-text fields go through ? markers instead of literals. They are
            ' TIPODOCDEFAULT, UTENZEGESTIONEESCLUSIVA, UTENZEVISUALIZZAALL, then NOMEEVENTUALIPA
            ' and LISTALINGUEDETTAGLI after the literal MODUTILIZZOEVENTUALIPA.
            sSQL &= "?,"
            sSQL &= "?,"
            sSQL &= "?,"
            sSQL &= ModUtilizzoEventualiPA & ","
            sSQL &= "?,"
            sSQL &= "?,"
            sSQL &= Utility.Convert_BooleanToInt(FocusAutoParamAgg) & ","
            sSQL &= Utility.Convert_BooleanToInt(InsDirettoParamAgg) & ","
            sSQL &= Utility.Convert_BooleanToInt(GestisciOrari) & ","
            sSQL &= Utility.Convert_BooleanToInt(EscludiDaRapp) & ","
            sSQL &= TipoAvanz & ","
            ' CaricoGiornaliero is the last value and is followed directly by the closing
            ' parenthesis, so no trailing comma is added.
            sSQL &= CaricoGiornaliero
            sSQL &= ")"

            ' The command joins the caller's transaction, so the insert only becomes permanent
            ' when that transaction is committed.
            Dim Comm As New ODBC.ODBCCommand(sSQL, DBdata, DBdataTran)
            ' ODBC fills ? markers by position, not by the @ names. These AddWithValue calls must
            ' keep the same order as the markers in the SQL, and & "" stores Nothing as an empty
            ' string.
            Comm.Parameters.AddWithValue("@TIPODOCDEFAULT", TipoDocAllegatoDefault & "")
            Comm.Parameters.AddWithValue("@UTENZEGESTIONEESCLUSIVA", UtenzeGestioneEsclusiva & "")
            Comm.Parameters.AddWithValue("@UTENZEVISUALIZZAALL", UtenzeVisualizzaAll & "")
            Comm.Parameters.AddWithValue("@NOMEEVENTUALIPA", NomeEventualiPA & "")
            Comm.Parameters.AddWithValue("@LISTALINGUEDETTAGLI", ListaLingueDettagli & "")
            ' Any affected-row count other than 1 is treated as failure; the bare exception only
            ' redirects control to the catch block, which logs it and returns False.
            If Comm.ExecuteNonQuery() <> 1 Then
                Throw New System.Exception()
            End If

            Return True
        Catch Err As Exception
            ' The exception is logged here and swallowed; callers only see the False return value.
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates a ticket type in its own transaction by calling the overload below. If that returns
    ''' False, throwing here sends control to the rollback path, so a partial update never commits.
    ''' Returns True only after the commit.
    ''' </summary>
    Public Function ModificaTipologia(Codice As String,
                                      Descrizione As String,
                                      DaApprovare As Boolean,
                                      Categoria As Categoria,
                                      AssegnaAppr As AssegnazioneApprovazione,
                                      Icona As Integer,
                                      PrevistoOrdineAcq As Boolean,
                                      IsTipoGlobale As Boolean,
                                      TipoDocAllegatoDefault As String,
                                      UtenzeGestioneEsclusiva As String,
                                      UtenzeVisualizzaAll As String,
                                      ModUtilizzoEventualiPA As FunzioniParametriAggiuntivi.ModalitaGestione,
                                      NomeEventualiPA As String,
                                      ListaLingueDettagli As String,
                                      FocusAutoParamAgg As Boolean,
                                      InsDirettoParamAgg As Boolean,
                                      GestisciOrari As Boolean,
                                      EscludiDaRapp As Boolean,
                                      TipoAvanz As TipoAvanzamento,
                                      CaricoGiornaliero As Integer) As Boolean

        ' The connection string comes from Login.DBAziendaString, the same source the other
        ' self-contained wrappers in this class use.
        Dim DBdata As New ODBC.ODBCConnection(Login.DBAziendaString)
        Dim DBdataTran As ODBC.ODBCTransaction = Nothing
        Try
            DBdata.Open()

            ' The transaction is assigned only after Open succeeds, so if opening fails it is
            ' still Nothing and the rollback guard below skips it.
            DBdataTran = DBdata.BeginTransaction()

            ' A False result from the inner update (type not found, not exactly one row changed,
            ' or any logged error) becomes an exception carrying the code, so the catch block
            ' rolls back.
            If ModificaTipologia(DBdata,
                                  DBdataTran,
                                  Codice,
                                  Descrizione,
                                  DaApprovare,
                                  Categoria,
                                  AssegnaAppr,
                                  Icona,
                                  PrevistoOrdineAcq,
                                  IsTipoGlobale,
                                  TipoDocAllegatoDefault,
                                  UtenzeGestioneEsclusiva,
                                  UtenzeVisualizzaAll,
                                  ModUtilizzoEventualiPA,
                                  NomeEventualiPA,
                                  ListaLingueDettagli,
                                      FocusAutoParamAgg,
                                      InsDirettoParamAgg,
                                      GestisciOrari,
                                      EscludiDaRapp,
                                      TipoAvanz,
                                      CaricoGiornaliero) = False Then Throw New Exception("er_ModificaTipologia_" & Codice)


            ' Commit comes before Close; closing first would end the connection with the
            ' transaction still open.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Err As Exception
            ' The rollback runs only when BeginTransaction was reached, which covers failures in
            ' both the inner update and the commit.
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection only if an early
            ' exit left it open and never closes it twice.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing ticket type on the caller's connection and transaction without
    ''' committing. Every editable field is rewritten from the arguments, and the key is matched
    ''' through a parameter. It returns True only when exactly one row changed; otherwise it logs
    ''' the error and returns False.
    ''' </summary>
    Public Function ModificaTipologia(ByRef DBdata As ODBC.ODBCConnection,
                                      ByRef DBdataTran As ODBC.ODBCTransaction,
                                      Codice As String,
                                      Descrizione As String,
                                      DaApprovare As Boolean,
                                      Categoria As Categoria,
                                      AssegnaAppr As AssegnazioneApprovazione,
                                      Icona As Integer,
                                      PrevistoOrdineAcq As Boolean,
                                      IsTipoGlobale As Boolean,
                                      TipoDocAllegatoDefault As String,
                                      UtenzeGestioneEsclusiva As String,
                                      UtenzeVisualizzaAll As String,
                                      ModUtilizzoEventualiPA As FunzioniParametriAggiuntivi.ModalitaGestione,
                                      NomeEventualiPA As String,
                                      ListaLingueDettagli As String,
                                      FocusAutoParamAgg As Boolean,
                                      InsDirettoParamAgg As Boolean,
                                      GestisciOrari As Boolean,
                                      EscludiDaRapp As Boolean,
                                      TipoAvanz As TipoAvanzamento,
                                      CaricoGiornaliero As Integer) As Boolean

        Try
            ' The existing row is read first within the same transaction so that a missing type
            ' stops the method before any UPDATE is sent.
            Dim TmpTip As Tipologia = RecuperaTipologia(DBdata, DBdataTran, Codice)
            ' An empty Codice on the returned Tipologia is treated as not found and aborts with an
            ' error naming the requested code.
            If TmpTip.Codice = "" Then Throw New Exception("er_RecuperaTipolgia_" & Codice)

            ' CODICE itself is not in the SET list; it serves only as the key in the WHERE clause,
            ' so this method cannot rename a type.
            Dim sSQL As String = "UPDATE an_ticket_tipologia SET"
            sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            ' The audit columns are refreshed on every edit with the server timestamp, the current
            ' user and the current application.
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.JollyStart) & "',"
            sSQL &= " DAPPROVARE=" & Utility.Convert_BooleanToInt(DaApprovare) & ","
            sSQL &= " CATEGORIA=" & Categoria & ","
            sSQL &= " ASSEGNAAPPROVAZIONE=" & AssegnaAppr & ","
            sSQL &= " ICONA=" & Icona & ","
            sSQL &= " PREVISTOORDINEACQ=" & Utility.Convert_BooleanToInt(PrevistoOrdineAcq) & ","
            sSQL &= " ISTIPOGLOBALE=" & Utility.Convert_BooleanToInt(IsTipoGlobale) & ","
            ' The ? markers here, in order TIPODOCDEFAULT, UTENZEGESTIONEESCLUSIVA,
            ' UTENZEVISUALIZZAALL, NOMEEVENTUALIPA and LISTALINGUEDETTAGLI, are followed by the
            ' CODICE marker in the WHERE clause, six positional parameters in all.
            sSQL &= " TIPODOCDEFAULT=?,"
            sSQL &= " UTENZEGESTIONEESCLUSIVA=?,"
            sSQL &= " UTENZEVISUALIZZAALL=?,"
            sSQL &= " MODUTILIZZOEVENTUALIPA=" & ModUtilizzoEventualiPA & ","
            sSQL &= " NOMEEVENTUALIPA=?,"
            sSQL &= " LISTALINGUEDETTAGLI=?,"
            sSQL &= " FOCUSAUTOPARAMAGG=" & Utility.Convert_BooleanToInt(FocusAutoParamAgg) & ","
            sSQL &= " INSPARAMAGGDIRETTAMENTE=" & Utility.Convert_BooleanToInt(InsDirettoParamAgg) & ","
            sSQL &= " GESTISCIORARI=" & Utility.Convert_BooleanToInt(GestisciOrari) & ","
            sSQL &= " ESCLUDIDARAPPORTINI=" & Utility.Convert_BooleanToInt(EscludiDaRapp) & ","
            sSQL &= " TIPOAVANZAMENTO=" & TipoAvanz & ","
            sSQL &= " CARICOGIORNALIERO=" & CaricoGiornaliero
            ' The key is the last marker, so its parameter must be the last one added.
            sSQL &= " WHERE CODICE=?"
            ' With per-company data on, the update can reach the current company's row or a shared
            ' row with null or empty DITTA. For example, if both exist for code "HW", two rows
            ' match, the count check below fails and the change is rolled back by the caller.
            If UsaDittaNuovo = True Then
                sSQL &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If

            Dim Comm As New ODBC.ODBCCommand(sSQL, DBdata, DBdataTran)
            Comm.Parameters.AddWithValue("@TIPODOCDEFAULT", TipoDocAllegatoDefault & "")
            Comm.Parameters.AddWithValue("@UTENZEGESTIONEESCLUSIVA", UtenzeGestioneEsclusiva & "")
            Comm.Parameters.AddWithValue("@UTENZEVISUALIZZAALL", UtenzeVisualizzaAll & "")
            Comm.Parameters.AddWithValue("@NOMEEVENTUALIPA", NomeEventualiPA & "")
            Comm.Parameters.AddWithValue("@LISTALINGUEDETTAGLI", ListaLingueDettagli & "")
            ' Added last to fill the WHERE CODICE marker; moving it earlier would bind the code to
            ' a SET column.
            Comm.Parameters.AddWithValue("@CODICE", Codice & "")
            ' Zero rows (no match under the company filter) or more than one row both count as
            ' failure, and the message names the code read back from the database.
            If Comm.ExecuteNonQuery() <> 1 Then Throw New Exception("er_EditTipologia_" & TmpTip.Codice)

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a ticket type in its own transaction, committing only when the inner overload
    ''' confirms exactly one deleted row; otherwise it rolls back and returns False.
    ''' </summary>
    Public Function EliminaTipologia(Codice As String) As Boolean
        Dim DBData As New ODBC.ODBCConnection(Login.DBAziendaString)
        Dim DBDataTran As ODBC.ODBCTransaction = Nothing
        Try
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()
            ' A False result is turned into an exception so that the single catch block handles
            ' rollback and logging.
            If EliminaTipologia(DBData, DBDataTran, Codice) = False Then Throw New Exception("er_EliminaTipologia_" & Codice)
            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            ' The rollback is guarded because an exception from Open leaves the transaction as
            ' Nothing.
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one ticket type on the caller's connection and transaction without committing. It
    ''' builds the filter conditions and requires Utility.DeleteRecord to report exactly one row;
    ''' otherwise it logs and returns False.
    ''' </summary>
    Public Function EliminaTipologia(ByRef DBdata As ODBC.ODBCConnection,
                                     ByRef DBdataTran As ODBC.ODBCTransaction,
                                     ByRef Codice As String) As Boolean
        Try

            ' Each string in Filtro is one SQL condition handed to Utility.DeleteRecord.
            Dim Filtro As New Collections.Specialized.StringCollection
            Filtro = New Collections.Specialized.StringCollection
            ' The code is embedded as a literal, so TestoSQL doubles any quote in it to keep the
            ' string closed correctly.
            Filtro.Add("CODICE='" & TestoSQL(Codice) & "'")
            ' The same company rule as in the lookups applies: the current company's row or a
            ' shared row with null or empty DITTA. If both match the code, the count is 2 and the
            ' delete is reported as failed.
            If UsaDittaNuovo = True Then
                Filtro.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            End If

            ' Any result other than one deleted row is treated as failure; a return of 0 means
            ' nothing matched under the filter.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_ticket_tipologia", Filtro) <> 1 Then Throw New Exception("ErrDeleteTipologia")

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Funzioni Argomenti "

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal by doubling every apostrophe; for example
    ''' "L'Aquila" becomes "L''Aquila", and Nothing becomes an empty string.
    ''' </summary>
    Private Function TestoSQL(Valore As String) As String
        Return (Valore & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Copies the current row of an already-advanced enumerator into a new Argomento by column
    ''' name. It relies on Option Strict Off for late-bound conversion of each value. Any failure,
    ''' such as a missing column or a value that cannot be converted, is logged and returns Nothing
    ''' instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaArgomento(ByVal RigheDati As System.Collections.IEnumerator) As Argomento
        Try
            Dim Ritorno As New Argomento
            ' RigheDati.Current must refer to a valid row, which means the caller has to call
            ' MoveNext and get True before calling this method.
            Ritorno.Codice = RigheDati.Current("CODICE")
            Ritorno.Descrizione = RigheDati.Current("DESCRIZIONE")
            Ritorno.Colore = RigheDati.Current("COLORE")
            Ritorno.Icona = RigheDati.Current("ICONA")
            Ritorno.GGAlert1InizioDefault = RigheDati.Current("GGALERT1INIZIODEFAULT")
            Ritorno.GGAlert2InizioDefault = RigheDati.Current("GGALERT2INIZIODEFAULT")
            Ritorno.GGAlert1FineDefault = RigheDati.Current("GGALERT1FINEDEFAULT")
            Ritorno.GGAlert2FineDefault = RigheDati.Current("GGALERT2FINEDEFAULT")
            Ritorno.DtPrevObbligatorie = RigheDati.Current("DATEPREVISTEOBBLIGATORIE")
            Ritorno.IsArgoGlobale = RigheDati.Current("ISARGOGLOBALE")
            Ritorno.UtenzeGestioneEsclusiva = RigheDati.Current("UTENZEGESTIONEESCLUSIVA")
            Ritorno.UtenzeVisualizzaAll = RigheDati.Current("UTENZEVISUALIZZAALL")
            Ritorno.EscludiDaRapp = RigheDati.Current("ESCLUDIDARAPPORTINI")

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a topic by code using a connection it opens and closes itself, with no transaction. It
    ''' returns Nothing when no row matches or an error occurs.
    ''' </summary>
    Public Function RecuperaArgomento(Codice As String) As Argomento
        Dim DBdata As New ODBC.ODBCConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            ' Assigning to the function name sets the return value, so the result of the
            ' three-argument overload is returned after the connection is closed.
            RecuperaArgomento = RecuperaArgomento(DBdata, Nothing, Codice)
            DBdata.Close()
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            ' The Finally block closes the connection if an exception left it open; state 0 means
            ' it is already closed.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads a topic on a connection the caller has already opened, outside any transaction, and
    ''' leaves the connection open for the caller to close.
    ''' </summary>
    Public Function RecuperaArgomento(ByRef DBdata As ODBC.ODBCConnection, Codice As String) As Argomento
        Try
            RecuperaArgomento = RecuperaArgomento(DBdata, Nothing, Codice)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the topic lookup with an optional transaction; Nothing is passed when there is none. It
    ''' returns Nothing if no row matches, and otherwise the Argomento built from the last row read.
    ''' </summary>
    Public Function RecuperaArgomento(ByRef DBdata As ODBC.ODBCConnection, ByRef DBdataTran As ODBC.ODBCTransaction, Codice As String) As Argomento
        Try
            ' The code is escaped with TestoSQL because it is embedded as a quoted literal, not
            ' passed as a parameter.
            Dim sSQL As String = "SELECT * FROM an_ticket_argo WHERE CODICE='" & TestoSQL(Codice) & "'"
            If UsaDittaNuovo = True Then
                sSQL &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If
            ' Utility.GetIEnumerator returns the result rows, which are consumed with MoveNext and
            ' Current below.
            Dim RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)

            ' The result is cleared first so that an empty result set returns Nothing.
            RecuperaArgomento = Nothing
            ' Each row overwrites the previous result, so when a shared row and a company row both
            ' match the code, the one read last wins; the query has no ORDER BY, so the database
            ' decides which that is.
            Do While RigheDati.MoveNext()
                RecuperaArgomento = RiempiStrutturaArgomento(RigheDati)
            Loop
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a topic in its own transaction by delegating to the overload below. It commits only
    ''' when that reports success; otherwise it rolls back, logs and returns False.
    ''' </summary>
    Public Function InserisciArgomento(Codice As String,
                                        Descrizione As String,
                                        Icona As Integer,
                                        Colore As Integer,
                                        GrupUtentiAss As String,
                                        GGAlert1InizioDefault As Integer,
                                        GGAlert2InizioDefault As Integer,
                                        GGAlert1FineDefault As Integer,
                                        GGAlert2FineDefault As Integer,
                                        DtPrevObbligatorie As Boolean,
                                        IsArgoGlobale As Boolean,
                                        UtenzeGestioneEsclusiva As String,
                                        UtenzeVisualizzaAll As String,
                                        EscludiDaRapp As Boolean) As Boolean
        Dim DBdata As New ODBC.ODBCConnection(Login.DBAziendaString)
        Dim DBdataTran As ODBC.ODBCTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The arguments are passed in the same order as the inner overload's parameters;
            ' because most of them are Integer or Boolean, a swapped pair would still compile and
            ' silently write the wrong columns.
            If Not InserisciArgomento(DBdata, DBdataTran, Codice, Descrizione, Icona, Colore, GrupUtentiAss, GGAlert1InizioDefault, GGAlert2InizioDefault, GGAlert1FineDefault, GGAlert2FineDefault, DtPrevObbligatorie, IsArgoGlobale, UtenzeGestioneEsclusiva, UtenzeVisualizzaAll, EscludiDaRapp) Then
                Throw New Exception("er_InserisciArgomento")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch Err As Exception
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one topic on the caller's connection and transaction without committing. It requires
    ''' exactly one inserted row and otherwise logs the error and returns False.
    ''' </summary>
    Public Function InserisciArgomento(ByRef DBdata As ODBC.ODBCConnection,
                                        ByRef DBdataTran As ODBC.ODBCTransaction,
                                        Codice As String,
                                        Descrizione As String,
                                        Icona As Integer,
                                        Colore As Integer,
                                        GrupUtentiAss As String,
                                        GGAlert1InizioDefault As Integer,
                                        GGAlert2InizioDefault As Integer,
                                        GGAlert1FineDefault As Integer,
                                        GGAlert2FineDefault As Integer,
                                        DtPrevObbligatorie As Boolean,
                                        IsArgoGlobale As Boolean,
                                        UtenzeGestioneEsclusiva As String,
                                        UtenzeVisualizzaAll As String,
                                        EscludiDaRapp As Boolean) As Boolean
        Try
            Dim sSQL As String
            ' The column list has 22 entries: 8 bookkeeping columns followed by the topic's
            ' fields. The values appended below must follow this order exactly.
            sSQL = "INSERT INTO an_ticket_argo (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            sSQL &= "CODICE,DESCRIZIONE,GRUPUTENTIASS,ICONA,COLORE,"
            sSQL &= "GGALERT1INIZIODEFAULT,GGALERT2INIZIODEFAULT,"
            sSQL &= "GGALERT1FINEDEFAULT,GGALERT2FINEDEFAULT,"
            sSQL &= "DATEPREVISTEOBBLIGATORIE,ISARGOGLOBALE,"
            sSQL &= "UTENZEGESTIONEESCLUSIVA,UTENZEVISUALIZZAALL,"
            sSQL &= "ESCLUDIDARAPPORTINI)"
            ' As for ticket types, the row starts unlocked, stamped with the server time and the
            ' current user and application, with an empty STATO; DITTA follows UsaDittaNuovo.
            sSQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "'," &
                "'" & Login.ApplicazioneDelTab & "','',"
            If UsaDittaNuovo = True Then
                sSQL &= "'" & Login.Azienda & "',"
            Else
                sSQL &= "'',"
            End If
            sSQL &= "'" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.JollyStart) & "',"
            sSQL &= "'" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.JollyStart) & "',"
            ' GrupUtentiAss goes in as a quoted literal after Utility.ValidateString, like Codice
            ' and Descrizione, rather than through a parameter.
            sSQL &= "'" & Utility.ValidateString(GrupUtentiAss & "", TelnoVan.TelnoVan.MatchType.JollyStart) & "',"
            sSQL &= Icona & ","
            sSQL &= Colore & ","
            ' The four alert-day defaults are written as plain integers in the order
            ' GGALERT1INIZIO, GGALERT2INIZIO, GGALERT1FINE, GGALERT2FINE, matching the column
            ' list.
            sSQL &= GGAlert1InizioDefault & ","
            sSQL &= GGAlert2InizioDefault & ","
            sSQL &= GGAlert1FineDefault & ","
            sSQL &= GGAlert2FineDefault & ","
            sSQL &= Utility.Convert_BooleanToInt(DtPrevObbligatorie) & ","
            sSQL &= Utility.Convert_BooleanToInt(IsArgoGlobale) & ","
            ' Only the two user-list fields use ? markers. Their parameters are added below in the
            ' same order, UTENZEGESTIONEESCLUSIVA then UTENZEVISUALIZZAALL.
            sSQL &= "?,"
            sSQL &= "?,"
            sSQL &= Utility.Convert_BooleanToInt(EscludiDaRapp)
            sSQL &= ")"

            ' The command runs inside the caller's transaction; nothing is committed here.
            Dim Comm As New ODBC.ODBCCommand(sSQL, DBdata, DBdataTran)
            Comm.Parameters.AddWithValue("@UTENZEGESTIONEESCLUSIVA", UtenzeGestioneEsclusiva & "")
            Comm.Parameters.AddWithValue("@UTENZEVISUALIZZAALL", UtenzeVisualizzaAll & "")
            ' Any count other than one inserted row leads to the catch block, which logs the error
            ' and returns False.
            If Comm.ExecuteNonQuery() <> 1 Then
                Throw New System.Exception()
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates a topic in its own transaction through the overload that takes a connection and
    ''' transaction. It commits only on success, and otherwise rolls back, logs and returns False.
    ''' </summary>
    Public Function ModificaArgomento(Codice As String,
                                      Descrizione As String,
                                      Icona As Integer,
                                      Colore As Integer,
                                      GrupUtentiAss As String,
                                      GGAlert1InizioDefault As Integer,
                                      GGAlert2InizioDefault As Integer,
                                      GGAlert1FineDefault As Integer,
                                      GGAlert2FineDefault As Integer,
                                      DtPrevObbligatorie As Boolean,
                                      IsArgoGlobale As Boolean,
                                      ListaLingueDettagli As String,
                                      UtenzeGestioneEsclusiva As String,
                                      UtenzeVisualizzaAll As String,
                                      EscludiDaRapp As Boolean) As Boolean

        Dim DBdata As New ODBC.ODBCConnection(Login.DBAziendaString)
        Dim DBdataTran As ODBC.ODBCTransaction = Nothing
        Try
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' An update that reports False is turned into an exception carrying the topic code, so
            ' the catch block rolls back whatever the inner call has already done.
            If ModificaArgomento(DBdata, DBdataTran, Codice, Descrizione,
                                  Icona, Colore, GrupUtentiAss,
                                  GGAlert1InizioDefault, GGAlert2InizioDefault,
                                  GGAlert1FineDefault, GGAlert2FineDefault,
                                  DtPrevObbligatorie, IsArgoGlobale, UtenzeGestioneEsclusiva, UtenzeVisualizzaAll,
                                  EscludiDaRapp) = False Then Throw New Exception("er_ModificaArgomento_" & Codice)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Err As Exception
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            ' The connection is closed here only when an exception skipped the Close after Commit.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
End Namespace
