' These FunzioniTicket members handle ticket templates. They update and delete the
' additional-parameter rows stored in an_ticket_save_pa_disp. They read the templates derived from
' a parent, either one level down or as the whole subtree. They also collect descendant keys
' through a recursive SQL expression and walk upward to the root project template or back to a
' template's first version. Overloads that take no connection open their own OdbcConnection from
' Login.DBAziendaString and close it in Finally, then delegate to the overload that takes a
' connection and transaction, so callers can run several steps in one transaction. Failures are
' logged through Utility.LogRecord and turned into sentinel results (-1, False or Nothing) rather
' than propagated. When UsaDittaNuovo is set, every query is also limited to rows of Login.Azienda
' or rows with an empty company.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan.StringaConnessioneDB
Imports System.IO
Imports System.Web
Imports System.Collections.Specialized
Imports System.Windows
Imports TelnoVan.TelnoVan.UnitaMisuraDurata

Partial Public Class FunzioniTicket

#Region " PARAMETRI AGGIUNTIVI CONFIGURAZIONI "
#Region " MODIFICA PARAMETRO AGGIUNTIVO CONFIGURAZIONE DISPONIBILE "
    ''' <summary>
    ''' Rewrites every editable column of one an_ticket_save_pa_disp row and returns ChiaveConf on
    ''' success or -1 on any failure. It runs inside the caller's connection and transaction and
    ''' never commits or rolls back, so a caller that gets -1 must roll back its own transaction.
    ''' </summary>
    Public Function ModificaParametroAggModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveConf As Integer, ByVal CodiceConf As String,
                     ByVal Obbligatorio As Boolean, ByVal Descrizione As String, ByVal Prompt As String, ByVal Mantieni As Boolean, ByVal Ordine As Integer, ByVal ValoreCustom As String, ByVal Annullato As Boolean, EreditatoDa As List(Of Integer)) As Integer
        Try
            ' Before touching the row, this checks that a generic additional-parameter
            ' configuration exists for CodiceConf. An empty or blank Campo means the lookup
            ' failed, and the thrown message carries the code into the log.
            Dim FunzPA As New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)
            If String.IsNullOrWhiteSpace(FunzPA.RecuperaConfigurazioneParametroAgg("", CodiceConf, True).Campo) Then
                Throw New Exception("er_RecuperaConfigurazioneParametroAgg_dt_ticket_pa_" & CodiceConf)
            End If

            ' The statement also stamps the audit columns with the current time, user and
            ' application. Free text is either escaped by doubling single quotes or passed through
            ' Utility.ValidateString before being concatenated.
            Dim SQLString As String = "UPDATE an_ticket_save_pa_disp SET"
            SQLString &= " PWDATA = CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE = '" & Replace(Login.Utente, "'", "''") & "',"
            SQLString &= " PWPROGRAMMA = '" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            SQLString &= " ORDINE = " & Ordine & ","
            SQLString &= " CODICECONF = '" & Utility.ValidateString(CodiceConf, TelnoVan.TelnoVan.MatchType.LikeCaseSensitive) & "',"
            SQLString &= " OBBLIGATORIO = " & Utility.Convert_BooleanToInt(Obbligatorio) & ","
            SQLString &= " DESCRIZIONE = '" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.LikeCaseSensitive) & "',"
            SQLString &= " TXTRICHIESTA = '" & Utility.ValidateString(Prompt, TelnoVan.TelnoVan.MatchType.LikeCaseSensitive) & "',"
            SQLString &= " VALORECUSTOM = '" & Utility.ValidateString(ValoreCustom, TelnoVan.TelnoVan.MatchType.LikeCaseSensitive) & "',"
            ' 'A' marks the parameter as annulled and an empty STATO means active, which matches
            ' the STATO='' OR STATO IS NULL filters used by the retrieval methods below.
            SQLString &= " STATO = '" & If(Annullato, "A", "") & "',"
            ' Inherited keys are stored as one comma-separated string, so a list of 4 and 17
            ' becomes '4,17' and an empty list becomes ''. A Nothing list makes String.Join throw,
            ' which ends in the Catch and returns -1.
            SQLString &= " EREDITATODA = '" & String.Join(",", EreditatoDa) & "',"
            SQLString &= " MANTIENI = " & Utility.Convert_BooleanToInt(Mantieni)
            SQLString &= " WHERE CHIAVE = " & ChiaveConf

            ' With the company scheme active, only a row of the current company or a shared row
            ' with empty DITTA can be updated.
            If UsaDittaNuovo Then
                SQLString &= " AND (DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')"
            End If

            Dim NuovoComando As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one row must change. Zero rows (key missing or owned by another company) or
            ' more than one row raise an exception, so the method returns -1.
            If NuovoComando.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If

            Return ChiaveConf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region
#Region " ELIMINA PARAMETRO AGGIUNTIVI MODELLO "
    ''' <summary>
    ''' Standalone entry point that owns its connection and transaction: it commits only when the
    ''' inner delete reports success and rolls back otherwise.
    ''' </summary>
    Public Function EliminaParametroAggModello(ByVal Chiave As Integer) As String
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Dim t As OdbcTransaction = Nothing
        Try
            cn.Open()
            t = cn.BeginTransaction
            ' The inner overload logs its own error and returns False instead of throwing, so this
            ' throw is what routes control to the rollback in Catch.
            If Not EliminaParametroAggModello(cn, t, Chiave) Then
                Throw New Exception("er_EliminaParametroAggModello_" & Chiave)
            Else
                t.Commit()
                cn.Close()
                Return True
            End If
        Catch ex As Exception
            ' t is still Nothing when Open or BeginTransaction failed, and in that case there is
            ' no transaction to roll back.
            If t IsNot Nothing Then
                t.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' A State value of 0 is ConnectionState.Closed, so this closes only a connection still
            ' open after an error; on success it was already closed before returning.
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes one parameter row by its key inside the caller's transaction. The key is taken ByRef
    ''' but never changed.
    ''' </summary>
    Public Function EliminaParametroAggModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim ctrParameter As New Collections.Specialized.StringCollection
            ctrParameter.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then
                ' Unlike the update above, the delete condition also accepts rows whose DITTA is
                ' NULL.
                ctrParameter.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")
            End If
            ' Success requires exactly one deleted row. Deleting zero rows (already gone or
            ' another company's row) counts as a failure and returns False.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_ticket_save_pa_disp", ctrParameter, True) <> 1 Then
                Throw New Exception("er_EliminaParametriAggModello_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region " ELIMINA TUTTI I PARAMETRI AGGIUNTIVI DEL MODELLO "
    ''' <summary>
    ''' Removes every parameter row of a template by CHIAVEMODELLO inside the caller's transaction.
    ''' </summary>
    Public Function EliminaTuttiParametriAggModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef ChiaveModello As Integer) As Boolean
        Try
            Dim ctrParameter As New Collections.Specialized.StringCollection
            ctrParameter.Add("CHIAVEMODELLO=" & ChiaveModello)
            If UsaDittaNuovo Then
                ctrParameter.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")
            End If
            ' Any non-negative count is accepted, including zero for a template with no
            ' parameters, so only a negative result from DeleteRecord counts as a failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_ticket_save_pa_disp", ctrParameter, True) < 0 Then
                Throw New Exception("er_EliminaTuttiParametriAggModello_" & ChiaveModello)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#End Region
#Region " TICKET TEMPLATE PADRE "

#Region " RECUPERO LISTA TICKET TEMPLATE DERIVATI "
    ''' <summary>
    ''' Opens a dedicated connection and returns only the direct children of the given template. It
    ''' gives Nothing if the connection or the query fails.
    ''' </summary>
    Public Function RecuperaListaModelliTicketDerivati(ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Try
            cn.Open()
            ' The transaction stays Nothing, so the query runs outside any transaction on this
            ' private connection.
            Dim t As OdbcTransaction = Nothing
            Return RecuperaListaModelliTicketDerivati(cn, t, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction; the caller still owns and closes
    ''' it.
    ''' </summary>
    Public Function RecuperaListaModelliTicketDerivati(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            Return RecuperaListaModelliTicketDerivati(DBdata, Nothing, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the templates whose TICKETORIGINE equals the parent key, one level deep only. An
    ''' empty list means no children, while Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaListaModelliTicketDerivati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            Dim vettore As New ArrayList

            Dim SQLString As String = "SELECT * FROM vl_ticket_save WHERE TICKETORIGINE=" & ChiaveTicketPadre
            If UsaDittaNuovo Then
                SQLString &= " AND (DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')"
            End If
            ' Unless obsolete rows are requested, any row with a non-empty STATO (such as 'A') is
            ' excluded.
            If Not RecuperaObsoleti Then
                SQLString &= " AND (STATO='' OR STATO IS NULL)"
            End If
            If SoloAperti Then
                ' SoloAperti drops children whose base state equals the Chiuso value of
                ' StatoBaseTicket.
                SQLString &= " AND STATOBASE <> " & PWKernel.FunzioniTicket.StatoBaseTicket.Chiuso
            End If
            ' Siblings come back by completion order, then planned start, then planned end, with
            ' the highest priority first among ties. The recursive tree builder relies on the same
            ' order.
            SQLString &= " ORDER BY ORDINECOMPLETAMENTO ASC, DATAINIZIOPREVISTA ASC, DATAFINEPREVISTA ASC, PRIORITA DESC "

            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)
            While Righe.MoveNext
                ' Each row is mapped to a TicketSave by RiempiStrutturaTicketSave; the ArrayList
                ' holds these objects untyped.
                vettore.Add(RiempiStrutturaTicketSave(Righe))
            End While
            Return vettore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#End Region
#Region " ALBERO DEI TICKET TEMPLATE DERIVATI "
#Region " ALBERO TICKET TEMPLATE POSSIBILI DA MODELLO PROJECT "
    ''' <summary>
    ''' Returns the whole subtree below a template as one flat list, using its own connection; it
    ''' gives Nothing on any failure.
    ''' </summary>
    Public Function RecuperaAlberoTaskDerivatiDaModelloProject(ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of TicketSave)
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Try
            cn.Open()
            Return RecuperaAlberoTaskDerivatiDaModelloProject(cn, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAlberoTaskDerivatiDaModelloProject(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of TicketSave)
        Try
            Dim ListaTicket As New List(Of TicketSave)
            ' Passes no transaction; the list is filled in place by the recursive helper.
            RecuperaAlberoModelliTicketDerivati(DBdata, Nothing, ListaTicket, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
            Return ListaTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the other tree overloads but runs within the caller's transaction, so rows not yet
    ''' committed in it are visible.
    ''' </summary>
    Public Function RecuperaAlberoTaskDerivatiDaModelloProject(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of TicketSave)
        Try
            Dim ListaTicket As New List(Of TicketSave)
            RecuperaAlberoModelliTicketDerivati(DBdata, DBdataTran, ListaTicket, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
            Return ListaTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Depth-first, pre-order fill: each child is appended and its own descendants follow at once,
    ''' before the next sibling. For example, parent P with children A and B, where A has child A1,
    ''' yields A, A1, B. The same filters apply at every level, so a child filtered out also hides
    ''' all of its descendants.
    ''' </summary>
    Private Sub RecuperaAlberoModelliTicketDerivati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef ListaTicket As List(Of TicketSave), ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False)
        Try
            Dim SQLString As String = "SELECT * FROM vl_ticket_save WHERE TICKETORIGINE=" & ChiaveTicketPadre
            If UsaDittaNuovo Then
                SQLString &= " AND (DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')"
            End If
            If Not RecuperaObsoleti Then
                SQLString &= " AND (STATO='' OR STATO IS NULL)"
            End If
            If SoloAperti Then
                SQLString &= " AND STATOBASE <> " & PWKernel.FunzioniTicket.StatoBaseTicket.Chiuso
            End If
            SQLString &= " ORDER BY ORDINECOMPLETAMENTO ASC, DATAINIZIOPREVISTA ASC, DATAFINEPREVISTA ASC, PRIORITA DESC "
            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)
            While Righe.MoveNext
                ListaTicket.Add(RiempiStrutturaTicketSave(Righe))
                ' The recursion keys on the CHIAVE of the row just added, so that row's children
                ' are placed right after it.
                RecuperaAlberoModelliTicketDerivati(DBdata, DBdataTran, ListaTicket, CInt(Righe.Current("CHIAVE")), SoloAperti, RecuperaObsoleti)
            End While

        Catch ex As Exception
            ' A failure in a subtree is logged and passed up, so the public callers return Nothing
            ' instead of a partial list.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
#End Region
#Region " RECUPERO CHIAVI ALBERO DI TICKET MODELLO. USATO PER IL CLONAGGIO DEL MODELLO "
    ''' <summary>
    ''' Opens a connection and returns the keys of the template tree under a template. A Nothing
    ''' result from the inner overload is turned into an exception so that it is logged here, and
    ''' Nothing is returned.
    ''' </summary>
    Public Function RecuperaChiaviAlberoModelloTicket(ByVal ChiaveTicketPadre As Integer, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of Integer)
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Try
            Dim VettoreModelliTicket As New List(Of Integer)
            cn.Open()
            Dim t As OdbcTransaction = Nothing
            VettoreModelliTicket = RecuperaChiaviAlberoModelloTicket(cn, t, ChiaveTicketPadre, RecuperaObsoleti)
            If VettoreModelliTicket Is Nothing Then
                Throw New Exception("er_RecuperaChiaviAlberoModelloTicket_" & ChiaveTicketPadre)
            End If
            cn.Close()
            Return VettoreModelliTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without a transaction and returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaChiaviAlberoModelloTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPadre As Integer, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of Integer)
        Try
            Return RecuperaChiaviAlberoModelloTicket(DBdata, Nothing, ChiaveTicketPadre, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gets the keys in one round trip instead of recursing in code:
    ''' CreaSQL_CTE_AlberoTicketDiscendente builds a common table expression named T over
    ''' dt_ticket_save, and only its keys are read. No ORDER BY is added, so the order of the keys
    ''' is whatever the database returns.
    ''' </summary>
    Public Function RecuperaChiaviAlberoModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicketPadre As Integer, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of Integer)
        Try
            Dim Chiavi As New List(Of Integer)

            Dim StringSQL As String = CreaSQL_CTE_AlberoTicketDiscendente(ChiaveTicketPadre, "dt_ticket_save", RecuperaObsoleti, "T")
            StringSQL &= " SELECT CHIAVE FROM T"

            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, StringSQL, Nothing)
            While Righe.MoveNext
                Chiavi.Add(CInt(Righe.Current("CHIAVE")))
            End While
            Return Chiavi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region " RECUPERO CHIAVI ALBERO DI TICKET "
    ''' <summary>
    ''' Same pattern as the template key tree but over the live ticket table, with its own
    ''' connection and Nothing on failure.
    ''' </summary>
    Public Function RecuperaChiaviAlberoTicket(ByVal ChiaveTicketPadre As Integer, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of Integer)
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Try
            Dim VettoreTicket As New List(Of Integer)
            cn.Open()
            Dim t As OdbcTransaction = Nothing
            VettoreTicket = RecuperaChiaviAlberoTicket(cn, t, ChiaveTicketPadre, RecuperaObsoleti)
            If VettoreTicket Is Nothing Then
                Throw New Exception("er_RecuperaChiaviAlberoTicket_" & ChiaveTicketPadre)
            End If
            cn.Close()
            Return VettoreTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Caller's connection, no transaction; Nothing signals failure.
    ''' </summary>
    Public Function RecuperaChiaviAlberoTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPadre As Integer, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of Integer)
        Try
            Return RecuperaChiaviAlberoTicket(DBdata, Nothing, ChiaveTicketPadre, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the descendant expression over dt_ticket rather than dt_ticket_save, so it walks real
    ''' tickets instead of templates.
    ''' </summary>
    Public Function RecuperaChiaviAlberoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicketPadre As Integer, Optional ByVal RecuperaObsoleti As Boolean = False) As List(Of Integer)
        Try
            Dim Chiavi As New List(Of Integer)

            Dim StringSQL As String = CreaSQL_CTE_AlberoTicketDiscendente(ChiaveTicketPadre, "dt_ticket", RecuperaObsoleti, "T")
            StringSQL &= " SELECT CHIAVE FROM T"

            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, StringSQL, Nothing)
            While Righe.MoveNext
                Chiavi.Add(CInt(Righe.Current("CHIAVE")))
            End While
            Return Chiavi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#End Region

#Region " TICKET TEMPLATE DERIVATO "

#Region " RECUPERO TICKET TEMPLATE PADRE DEL MODELLO DI ORIGINE "
    ''' <summary>
    ''' Opens a connection and finds the root template above the given one, returning Nothing if any
    ''' step fails.
    ''' </summary>
    Public Function RecuperaModelloTicketPadreOrigine(ByVal Chiave As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Try
            cn.Open()
            Dim t As OdbcTransaction = Nothing
            Dim Modello As TicketSave = RecuperaModelloTicketPadreOrigine(cn, t, Chiave, RecuperaPA)
            cn.Close()

            Return Modello
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Caller's connection, no transaction.
    ''' </summary>
    Public Function RecuperaModelloTicketPadreOrigine(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Try
            Return RecuperaModelloTicketPadreOrigine(DBdata, Nothing, Chiave, RecuperaPA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary> Scende, ricorsivamente nel modello, seguendo la riga TicketOrigine, finchè non trova il modello Project da cui deriva a monte </summary>
    Public Function RecuperaModelloTicketPadreOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        ' Climbs the TicketOrigine chain recursively until it reaches a template with no origin.
        ' For example, template 30 with origin 20, 20 with origin 10, and 10 with origin 0 returns
        ' template 10.
        Try
            Dim TicketPadre As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, False)
            ' A key of zero or less on the loaded template means it was not found, and the whole
            ' lookup fails.
            If TicketPadre.Chiave <= 0 Then
                Throw New Exception("er_RecuperaModelloTicket_" & Chiave)
            End If

            '' Il template project padre non ha ticket origine, quindi, se ne ha allora non è un project...
            If TicketPadre.TicketOrigine > 0 Then
                TicketPadre = RecuperaModelloTicketPadreOrigine(DBdata, DBdataTran, TicketPadre.TicketOrigine, RecuperaPA)
            End If

            ' The parameters loaded belong to the template being returned (the root), not to the
            ' starting one. Nothing from the parameter list is treated as an error.
            If RecuperaPA Then
                TicketPadre.ParametriAgg = RecuperaListaParametriAggModello(DBdata, DBdataTran, TicketPadre.Chiave, False)
                If TicketPadre.ParametriAgg Is Nothing Then
                    Throw New Exception("er_RecuperaListaParametriAggModello_" & TicketPadre.Chiave)
                End If
            End If

            Return TicketPadre
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region " RECUPERO PRIMA VERSIONE DEL MODELLO DI TICKET "
    ''' <summary> Scende, seguendo la riga COPIADA e restituisce la copia originale (prima versione del modello) </summary>
    Public Function RecuperaPrimaVersioneModelloTicket(ByVal Chiave As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Try
            cn.Open()
            Dim t As OdbcTransaction = Nothing
            Dim Modello As TicketSave = RecuperaPrimaVersioneModelloTicket(cn, t, Chiave, RecuperaPA)
            cn.Close()

            Return Modello
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Caller's connection, no transaction.
    ''' </summary>
    Public Function RecuperaPrimaVersioneModelloTicket(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Try
            Return RecuperaPrimaVersioneModelloTicket(DBdata, Nothing, Chiave, RecuperaPA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary> Scende, seguendo la riga COPIADA e restituisce la copia originale (prima versione del modello) </summary>
    Public Function RecuperaPrimaVersioneModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        ' Follows KTicketOrigineCopia back until a template has no copy source. For example, key
        ' 57 copied from 41, which was copied from 12 with no source, returns 12.
        Try
            Dim ModelloTicket As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, False)
            If ModelloTicket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaModelloTicket_" & Chiave)
            End If

            ' The new instance is always replaced by one of the two branches below.
            Dim ModelloOrigine As New TicketSave
            If ModelloTicket.KTicketOrigineCopia > 0 Then
                ModelloOrigine = RecuperaPrimaVersioneModelloTicket(DBdata, DBdataTran, ModelloTicket.KTicketOrigineCopia, RecuperaPA)
            Else
                ModelloOrigine = ModelloTicket
            End If

            ' Parameters are attached to the first version being returned, and a missing list is
            ' treated as an error.
            If RecuperaPA Then
                ModelloOrigine.ParametriAgg = RecuperaListaParametriAggModello(DBdata, DBdataTran, ModelloOrigine.Chiave, False)
                If ModelloOrigine.ParametriAgg Is Nothing Then
                    Throw New Exception("er_RecuperaListaParametriAggModello_" & ModelloOrigine.Chiave)
                End If
            End If

            Return ModelloOrigine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region " RECUPERO PROSSIMA VERSIONE DEL MODELLO DI TICKET "
    ''' <summary> Scende, seguendo la riga TicketCopiaDa e restituisce la copia del ticket </summary>
    Public Function RecuperaProssimaVersioneModelloTicket(ByVal ChiaveTicketPartenza As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        Dim cn As New OdbcConnection(Login.DBAziendaString)
        Try
            cn.Open()
            Dim t As OdbcTransaction = Nothing
            Dim Modello As TicketSave = RecuperaProssimaVersioneModelloTicket(cn, t, ChiaveTicketPartenza, RecuperaPA)
            cn.Close()

            Return Modello
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> 0 Then
                cn.Close()
            End If
        End Try
    End Function
    ''' <summary> Scende, seguendo la riga TicketCopiaDa e restituisce la copia del ticket </summary>
    Public Function RecuperaProssimaVersioneModelloTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPartenza As Integer, ByVal RecuperaPA As Boolean) As TicketSave
        ' Runs on the caller's connection, passing Nothing as the transaction to the overload that
        ' does the lookup.
        Try
            Return RecuperaProssimaVersioneModelloTicket(DBdata, Nothing, ChiaveTicketPartenza, RecuperaPA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#End Region

End Class
