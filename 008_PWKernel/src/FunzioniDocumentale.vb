' Reads and maintains the document-type rows of table an_tipidoc for the company and user held in
' the login passed to the constructor. Most operations come as up to three overloads: one opens
' and closes its own ODBC connection from Login.DBAziendaString, one takes an already open
' connection, and the last also takes an optional transaction and does the real work, so the outer
' ones only delegate inward. Lookups keep rows whose DITTA is null, empty or equal to
' Login.Azienda, and, except where a caller opts out, whose STATO is null or empty. Rows are
' turned into TipoGruppoDoc by one private mapper. Errors are logged through Utility.LogRecord and
' returned as "", Nothing or False instead of being thrown, so callers must check the returned
' value.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.ExtensionMethods
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' Session data read throughout: the connection string, the company code that filters DITTA and
    ''' the user passed to every log call.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login; used here for error logging and for the STATO update and
    ''' the row deletion.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan


    ''' <summary>
    ''' Both fields are set here, so every method depends on a login being supplied at construction.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        'sviluppo il costruttore
        Login = LoginValue

        Utility = New TelnoVan.TelnoVan(Login)

    End Sub

    ''' <summary>
    ''' Opens a private connection, delegates to the transaction-aware overload with no transaction,
    ''' and closes the connection again; on error returns "" after logging.
    ''' </summary>
    Public Function RecuperaListaTipiDocAutorizzati(ByVal TipoAutorizzazioneDoc As TipoAutorizzazioneDoc) As String

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaTipiDocAutorizzati = RecuperaListaTipiDocAutorizzati(DBData, Nothing, TipoAutorizzazioneDoc)
            DBData.Close()
            ' The result is already assigned, so leaving here returns it; the Finally block still
            ' runs but finds the connection closed.
            Exit Function
        Catch ex As Exception
            'ostruisco la struttura dei parametri per chiamare LogRecord
            Call Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection only when an
            ' exception left it open.
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' The caller's connection is used as is and left open; no transaction is enlisted.
    ''' </summary>
    Public Function RecuperaListaTipiDocAutorizzati(ByRef DBdata As OdbcConnection, ByVal TipoAutorizzazioneDoc As TipoAutorizzazioneDoc) As String
        Try
            'sviluppo la function

            RecuperaListaTipiDocAutorizzati = RecuperaListaTipiDocAutorizzati(DBdata, Nothing, TipoAutorizzazioneDoc)

        Catch ex As Exception

            'costruisco la struttura dei parametri per chiamare LogRecord
            Call Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Merges the type codes a user may use. Each authorization returned for Login.Utente is read:
    ''' Gestione looks at GestAll and DocGest, Visualizzazione at VisualAll and DocVisual, Tutto at
    ''' both. If any entry grants "all" for the requested kind, the full active list replaces
    ''' whatever was collected and the loop stops; otherwise the comma-separated codes are unioned
    ''' without duplicates. Example: DocGest "A,B" then "B,C" builds "A,B,C," and returns "A,B,C".
    ''' </summary>
    Public Function RecuperaListaTipiDocAutorizzati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoAutorizzazioneDoc As TipoAutorizzazioneDoc) As String

        Try
            ' Holds the full type list; it is filled at most once because the loop is left right
            ' after filling it.
            Dim Lista As String = ""
            Dim ListaLocaleTipi As String = ""

            ' Authorizations of the user and of the groups the user belongs to, with the caller's
            ' transaction passed on.
            Dim ListAutorizzazioni As ArrayList = RecuperaAutorizzazioniUtenteEGruppiAppartenenza(DBdata, DBdataTran, Login.Utente)

            For Each Autorizzazione As AutorizzazioneDoc In ListAutorizzazioni
                ' With Tutto both blocks run for the same entry, so a GestAll grant ends the loop
                ' before that entry's visual settings are read.
                If TipoAutorizzazioneDoc = TipoAutorizzazioneDoc.Tutto Or TipoAutorizzazioneDoc = TipoAutorizzazioneDoc.Gestione Then
                    If Autorizzazione.GestAll Then
                        If Lista = "" Then
                            Lista = RecuperaListaTipiDoc(DBdata, DBdataTran)
                        End If
                        ListaLocaleTipi = Lista
                        ' Leaving the loop discards the codes gathered from earlier entries, which
                        ' the full list already covers.
                        Exit For
                    Else
                        For Each Tipo As String In Autorizzazione.DocGest.Split(",")
                            ' The list always ends in a comma after an add, so prefixing one lets
                            ' every code, the first included, be matched as ",code,". Example:
                            ' list "A,B," becomes ",A,B," which contains ",B,", so B is skipped.
                            If Not ("," & ListaLocaleTipi).Contains("," & Tipo & ",") Then
                                ListaLocaleTipi = ListaLocaleTipi & Tipo & ","
                            End If
                        Next
                    End If
                End If

                ' Same union as above, driven by the visualization grants.
                If TipoAutorizzazioneDoc = TipoAutorizzazioneDoc.Tutto Or TipoAutorizzazioneDoc = TipoAutorizzazioneDoc.Visualizzazione Then
                    If Autorizzazione.VisualAll Then
                        If Lista = "" Then
                            Lista = RecuperaListaTipiDoc(DBdata, DBdataTran)
                        End If
                        ListaLocaleTipi = Lista
                        Exit For
                    Else
                        For Each Tipo As String In Autorizzazione.DocVisual.Split(",")
                            If Not ("," & ListaLocaleTipi).Contains("," & Tipo & ",") Then
                                ListaLocaleTipi = ListaLocaleTipi & Tipo & ","
                            End If
                        Next
                    End If
                End If

            Next

            ' An empty segment from Split adds a lone comma; TrimStart and TrimEnd remove every
            ' repeated comma at either end, so "," or "A,," end up as "" and "A".
            If ListaLocaleTipi.StartsWith(",") Then ListaLocaleTipi = ListaLocaleTipi.TrimStart(",")
            If ListaLocaleTipi.EndsWith(",") Then ListaLocaleTipi = ListaLocaleTipi.TrimEnd(",")

            ' An empty string here means no type is authorized, and it is also what every failure
            ' returns.
            Return ListaLocaleTipi


        Catch ex As Exception

            'costruisco la struttura dei parametri per chiamare LogRecord
            Call Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try

    End Function


    ''' <summary>
    ''' Opens its own connection around the transaction-aware overload and closes it; returns "" on
    ''' failure.
    ''' </summary>
    Public Function RecuperaListaTipiDoc() As String

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaTipiDoc = RecuperaListaTipiDoc(DBData, Nothing)
            DBData.Close()
            Exit Function
        Catch ex As Exception
            'ostruisco la struttura dei parametri per chiamare LogRecord
            Call Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Uses the caller's open connection, leaving it open, with no transaction.
    ''' </summary>
    Public Function RecuperaListaTipiDoc(ByRef DBdata As OdbcConnection) As String

        Try
            'sviluppo la function

            RecuperaListaTipiDoc = RecuperaListaTipiDoc(DBdata, Nothing)

        Catch ex As Exception

            'costruisco la struttura dei parametri per chiamare LogRecord
            Call Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try



    End Function

    Public Function RecuperaListaTipiDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As String

        Try
            ' Like the lookups below, only active codes of the logged company and shared codes
            ' are returned.
            Dim strSql As String = "SELECT DISTINCT CODICE FROM an_tipidoc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' When a transaction is pending on the connection, the command must be enlisted in it,
            ' otherwise ADO.NET refuses to execute it.
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(strSql, DBdata)
            Else
                Comando = New OdbcCommand(strSql, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" markers by position, so parameters must be added in marker order;
            ' appending "" turns a Nothing company into an empty string.
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim Reader As OdbcDataReader = Comando.ExecuteReader
            Dim Lista As String = ""
            Do While Reader.Read
                ' Codes are joined with a trailing comma that is trimmed after the loop; rows X
                ' and Y give "X,Y," and then "X,Y".
                Lista = Lista & Reader("CODICE") & ","
            Loop
            Reader.Close()
            If Lista.EndsWith(",") Then Lista = Lista.TrimEnd(",")

            Return Lista

        Catch ex As Exception

            'costruisco la struttura dei parametri per chiamare LogRecord
            Call Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Crea la Struttura TipoGruppoDoc partendo da un DataRow di tipidoc
    ''' </summary>
    ''' <param name="RigheDati"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaTipoGruppoDoc(ByVal RigheDati As IEnumerator(Of DataRow)) As TipoGruppoDoc
        ' The caller must already have advanced the enumerator so Current points at a row. Every
        ' listed column must exist in that row; a missing column or a failing conversion lands in
        ' the Catch, which logs and returns Nothing.
        Try
            Dim Struttura As New TipoGruppoDoc
            With Struttura
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .ModelloMail = RigheDati.Current("MODELLOMAIL")
                .Comunicazione = RigheDati.Current("COMUNICAZIONE")
                .AssociazioneInPegaso = RigheDati.Current("ASSOCIAZIONEINPEGASO")
                .AliasDoc = RigheDati.Current("ALIAS")
                .GestioneEsclusiva = RigheDati.Current("GESTIONEESCLUSIVA")
                .UtentiAmministrativi = RigheDati.Current("UTENTIAMMINISTRATIVI")
                .RichiestaApprovazione = RigheDati.Current("RICHIESTAAPPROVAZIONE")
                .UtenteApprovazione = RigheDati.Current("USERAPPROVAZIONE")
                .UtentiCoinvolti = RigheDati.Current("UTENTICOINVOLTI")
                .UsaCdC = RigheDati.Current("USACENTRODICOSTO")
                .ArgomentoDefault = RigheDati.Current("ARGOMENTODEFAULT")
                .TipoApprovazione = RigheDati.Current("TIPOAPPROVAZIONE")
                .TipoArchSost = RigheDati.Current("TIPOARCHSOST")
                .TipoDocAllegatoArchSost = RigheDati.Current("TIPODOCALLEGATO")
                .Cripta = RigheDati.Current("CRIPTA")
                .CfgNumero = RigheDati.Current("CFGNUMERO")
                .CfgDescrizione = RigheDati.Current("CFGDESCRIZIONE")
                .CfgProtocollo = RigheDati.Current("CFGPROTOCOLLO")
                .CfgIntestatario = RigheDati.Current("CFGINTESTATARIO")
                .CfgProdotto = RigheDati.Current("CFGPRODOTTO")
                .CfgDocLegato = RigheDati.Current("CFGDOCLEGATO")
                .CfgFascicolo = RigheDati.Current("CFGFASCICOLO")
                .Pubblicazione = RigheDati.Current("PUBBLICAZIONE")
            End With
            RiempiStrutturaTipoGruppoDoc = Struttura
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single-code lookup; FiltraStato is passed through unchanged.
    ''' </summary>
    Public Function RecuperaTipoGruppoDoc(ByVal Codice As String, Optional ByVal FiltraStato As Boolean = True) As TipoGruppoDoc
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaTipoGruppoDoc = RecuperaTipoGruppoDoc(DBData, Nothing, Codice, FiltraStato)
            DBData.Close()
            Exit Function
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaTipoGruppoDoc(ByRef DBdata As OdbcConnection, ByVal Codice As String, Optional ByVal FiltraStato As Boolean = True) As TipoGruppoDoc
        Try
            RecuperaTipoGruppoDoc = RecuperaTipoGruppoDoc(DBdata, Nothing, Codice, FiltraStato)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Looks up one type by code within the company filter. With FiltraStato False rows of any
    ''' STATO are found, for example a type whose STATO has been set to "A".
    ''' </summary>
    Public Function RecuperaTipoGruppoDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, Optional ByVal FiltraStato As Boolean = True) As TipoGruppoDoc
        Try
            Dim strSql As String = "SELECT * FROM an_tipidoc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' Leading and trailing spaces keep the concatenated clauses separated.
            If FiltraStato Then strSql = strSql & " AND (STATO IS NULL OR STATO='') "
            strSql = strSql & " AND CODICE=?"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(strSql, DBdata)
            Else
                Comando = New OdbcCommand(strSql, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Markers appear as DITTA then CODICE, which is the order the parameters are added.
            Comando.Parameters.AddWithValue("CODICE", Codice & "")
            Dim DTA As New Odbc.OdbcDataAdapter(Comando)
            Dim DTB As New DataTable
            DTA.Fill(DTB)
            Dim ADRRigheDati As IEnumerator(Of DataRow) = DTB.Rows.GetEnumerator
            ' When no row matches, this default-constructed value is returned, so a miss gives a
            ' non-Nothing result while an error gives Nothing.
            Dim TipoGruppoDoc As New TipoGruppoDoc
            ' If several rows match, for example a shared row with empty DITTA and a company row
            ' with the same CODICE, the last one read wins; the query sets no order.
            While ADRRigheDati.MoveNext
                ' A mapping failure returns Nothing and overwrites any earlier row.
                TipoGruppoDoc = RiempiStrutturaTipoGruppoDoc(ADRRigheDati)
            End While
            Return TipoGruppoDoc
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to build the table of active types keyed by code.
    ''' </summary>
    Public Function RecuperaHashTipoGruppoDoc() As Hashtable

        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaHashTipoGruppoDoc = RecuperaHashTipoGruppoDoc(DBData, Nothing)
            DBData.Close()
            Exit Function
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaHashTipoGruppoDoc(ByRef DBdata As OdbcConnection) As Hashtable

        Try
            RecuperaHashTipoGruppoDoc = RecuperaHashTipoGruppoDoc(DBdata, Nothing)
            Exit Function
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable from CODICE to TipoGruppoDoc for every active type of the company or
    ''' shared.
    ''' </summary>
    Public Function RecuperaHashTipoGruppoDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Hashtable

        Try
            Dim HashTipoGruppoDoc As New Hashtable
            Dim strSql As String = "SELECT * FROM an_tipidoc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='' )"

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(strSql, DBdata)
            Else
                Comando = New OdbcCommand(strSql, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DTA As New Odbc.OdbcDataAdapter(Comando)
            Dim DTB As New DataTable
            DTA.Fill(DTB)
            Dim ADRRigheDati As IEnumerator(Of DataRow) = DTB.Rows.GetEnumerator
            While ADRRigheDati.MoveNext
                ' Hashtable.Add throws on a repeated key, so two rows with the same CODICE (shared
                ' and company) make the whole call log and return Nothing.
                HashTipoGruppoDoc.Add(ADRRigheDati.Current("CODICE"), RiempiStrutturaTipoGruppoDoc(ADRRigheDati))
            End While

            Return HashTipoGruppoDoc

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection to build the table of active types keyed by alias.
    ''' </summary>
    Public Function RecuperaHashTipoDocDaAlias() As Hashtable

        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaHashTipoDocDaAlias = RecuperaHashTipoDocDaAlias(DBData, Nothing)
            DBData.Close()
            Exit Function
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaHashTipoDocDaAlias(ByRef DBdata As OdbcConnection) As Hashtable

        Try
            RecuperaHashTipoDocDaAlias = RecuperaHashTipoDocDaAlias(DBdata, Nothing)
            Exit Function
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same rows as the code table, keyed by ALIAS instead.
    ''' </summary>
    Public Function RecuperaHashTipoDocDaAlias(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Hashtable

        Try
            Dim HashTipoGruppoDoc As New Hashtable
            Dim strSql As String = "SELECT * FROM an_tipidoc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Rows with an empty alias are excluded, and so are rows with a null one, since
            ' NULL<>'' is not true in SQL.
            strSql &= " AND ALIAS<>''"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(strSql, DBdata)
            Else
                Comando = New OdbcCommand(strSql, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DTA As New Odbc.OdbcDataAdapter(Comando)
            Dim DTB As New DataTable
            DTA.Fill(DTB)
            Dim ADRRigheDati As IEnumerator(Of DataRow) = DTB.Rows.GetEnumerator
            While ADRRigheDati.MoveNext
                ' Repeated aliases are skipped rather than rejected, so the first row read for
                ' each alias is the one kept.
                If Not HashTipoGruppoDoc.ContainsKey(ADRRigheDati.Current("ALIAS")) Then HashTipoGruppoDoc.Add(ADRRigheDati.Current("ALIAS"), RiempiStrutturaTipoGruppoDoc(ADRRigheDati))
            End While

            Return HashTipoGruppoDoc

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object holding True or False.
    ''' </summary>
    Public Function AnnullaTipoDoc(ByVal Codice As String)

        'annullo il record
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The flag change runs inside a transaction owned by this method.
            DBDataTran = DBData.BeginTransaction()

            ' The inner overload reports failure by returning False, so it is turned into an
            ' exception here to reach the rollback.
            If Not AnnullaTipoDoc(DBData, DBDataTran, Codice) Then Throw New Exception("er_AnnullaTipoDoc" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False ' Restituisco False se la cancellazione non va a buon fine
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the connection and transaction; nothing is committed or rolled back here.
    ''' </summary>
    Public Function AnnullaTipoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String)

        'annullo il record
        Try

            Dim WHR As New StringCollection
            ' The condition is passed as text, so single quotes are doubled to stay inside the
            ' literal: O'X becomes CODICE='O''X'.
            WHR.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            ' Writes "A" into STATO; the lookups above that keep only null or empty STATO no
            ' longer return the type. A result of zero or less counts as failure, such as a code
            ' that does not exist.
            If Utility.SetFlag(DBData, DBDataTran, "an_tipidoc", "A", "STATO", WHR) <= 0 Then Throw New Exception("er_AnnullaTipoDoc" & Codice) ' Restituisco False se la cancellazione non va a buon fine

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False ' Restituisco False se la cancellazione non va a buon fine
        End Try
    End Function
    ''' <summary>
    ''' Transaction wrapper around the restore, committed on success and rolled back on any failure.
    ''' </summary>
    Public Function RipristinaTipoDoc(ByVal Codice As String)

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' A False result from the inner overload is turned into an exception to reach the
            ' rollback.
            If Not RipristinaTipoDoc(DBData, DBDataTran, Codice) Then Throw New Exception("er_RipristinaTipoDoc_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False ' Restituisco False se la cancellazione non va a buon fine
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and leaves commit or rollback to the caller.
    ''' </summary>
    Public Function RipristinaTipoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String)

        'Ripristino il record
        Try

            Dim WHR As New StringCollection
            WHR.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            ' Writing an empty STATO makes the type pass the active filters again.
            If Utility.SetFlag(DBData, DBDataTran, "an_tipidoc", "", "STATO", WHR) <= 0 Then Throw New Exception("er_RipristinaTipoDoc_" & Codice) ' Restituisco False se la cancellazione non va a buon fine

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False ' Restituisco False se la cancellazione non va a buon fine
        End Try
    End Function

    ''' <summary>
    ''' Unlike the two methods above, this one declares a Boolean result.
    ''' </summary>
    Public Function EliminaTipoDoc(ByVal Codice As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' A False result from the inner overload is turned into an exception to reach the
            ' rollback.
            If Not EliminaTipoDoc(DBData, DBDataTran, Codice) Then Throw New Exception("er_EliminaTipoDoc_" & Codice)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False ' Restituisco False se la cancellazione non va a buon fine
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works inside the caller's transaction; a result of zero or less from the delete counts as
    ''' failure, such as an unknown code.
    ''' </summary>
    Public Function EliminaTipoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            Dim WHR As New StringCollection
            ' Quotes are doubled as in the other write methods, because the condition is passed as
            ' text.
            WHR.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            If Utility.DeleteRecord(DBData, DBDataTran, "an_tipidoc", WHR, True) <= 0 Then Throw New Exception("er_EliminaTipoDoc_" & Codice)
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


End Class
