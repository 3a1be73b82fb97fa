Imports System.Xml.Serialization
Imports System.Drawing
Imports TelnoVan.TelnoVan

Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Text
Imports TelnoVan.ModuleNaming
Imports System.Runtime.CompilerServices
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports System.Web.HttpUtility
Imports TelnoVan.Enums
Imports TelnoVan.WordUtilities

Partial Public Class FunzioniTicket

    ''Variabili locali

#Region "Tempi"

    ''' <summary>
    ''' RecuperaDettaglioOreProject - recupera il dettaglio ore da db 
    ''' </summary>
    ''' <param name="ChiaveDettaglio">chiave del dettaglio ore </param>
    ''' <returns>DettaglioOre : se avvenuto con successo il dettaglio ore, altrimenti null </returns>
    ''' <remarks></remarks>
    Public Function RecuperaDettaglioOreProject(ByVal ChiaveDettaglio As Integer) As DettaglioOre
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            ' Passing Nothing as the transaction runs the query outside any transaction on
            ' this fresh connection.
            Dim result = RecuperaDettaglioOreProject(DbData, Nothing, ChiaveDettaglio)
            DbData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' This covers the case where an exception skipped the Close above, so the
            ' connection never stays open.
            If Not DbData.State = ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' RecuperaDettaglioOreProject - recupera il dettaglio ore da db 
    ''' </summary>
    ''' <param name="DBdata">riferimento ad una connessione odbc al DB</param>
    ''' <param name="ChiaveDettaglio">chiave del dettaglio ore </param>
    ''' <returns>DettaglioOre : se avvenuto con successo il dettaglio ore, altrimenti null </returns>
    ''' <remarks></remarks>
    Public Function RecuperaDettaglioOreProject(ByRef DBdata As OdbcConnection, ByVal ChiaveDettaglio As Integer) As DettaglioOre
        Try
            Return RecuperaDettaglioOreProject(DBdata, Nothing, ChiaveDettaglio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' RecuperaDettaglioOreProject - recupera il dettaglio ore da db 
    ''' </summary>
    ''' <param name="DBdata">riferimento ad una connessione odbc al DB</param>
    ''' <param name="DBdataTran">transazione al DB</param>
    ''' <param name="ChiaveDettaglio">chiave del dettaglio ore </param>
    ''' <returns>DettaglioOre : se avvenuto con successo il dettaglio ore, altrimenti null </returns>
    ''' <remarks></remarks>
    Public Function RecuperaDettaglioOreProject(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer) As DettaglioOre
        Try
            Dim SQLQuery As String = "SELECT * FROM dt_ticket_ore WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            SQLQuery &= " AND CHIAVE = " & ChiaveDettaglio

            Dim listaDettagli = Utility.GetIEnumerator(DBdata, DBdataTran, SQLQuery, Nothing)

            Dim DettaglioOre = New DettaglioOre

            ' Only the first matching row is read. With no row, an empty DettaglioOre is
            ' returned, and Nothing only on an exception.
            If listaDettagli.MoveNext Then
                DettaglioOre = RiempiStrutturaDettaglioOre(listaDettagli)
            End If

            Return DettaglioOre
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' RecuperaConfigurazioneDettagliOre - Recupera dal db le conf
    ''' </summary>
    ''' <param name="Chiave">chiave computo</param>
    ''' <returns>Eventuale configuraziobe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaConfigurazioneDettagliOre(ByVal Chiave As Integer) As ConfigurazioneDettaglioOre
        Dim Db_data As New OdbcConnection
        Try
            Db_data.ConnectionString = Login.DBAziendaString
            Db_data.Open()

            Dim result = RecuperaConfigurazioneDettagliOre(Db_data, Nothing, Chiave)
            Db_data.Close()

            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not Db_data.State = ConnectionState.Closed Then
                Db_data.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' RecuperaConfigurazioneDettagliOre - Recupera dal db le conf
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta  e valorizzata</param>
    ''' <param name="Chiave">chiave dipendenza di prj</param>
    ''' <returns>Eventuale configuraziobe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaConfigurazioneDettagliOre(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ConfigurazioneDettaglioOre
        Try
            Return RecuperaConfigurazioneDettagliOre(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' RecuperaConfigurazioneDettagliOre - Recupera dal db le conf
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta  e valorizzata</param>
    ''' <param name="DBdataTran">Transazione valida</param>
    ''' <param name="Chiave">chiave computo</param>
    ''' <returns>Eventuale configuraziobe</returns>
    ''' <remarks></remarks>
    Public Function RecuperaConfigurazioneDettagliOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ConfigurazioneDettaglioOre
        Try
            Dim SQLQuery As String = "SELECT * FROM pw_ticket_ore_conf WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            SQLQuery += " AND CHIAVE=" & Chiave

            Dim listaConf = Utility.GetIEnumerator(DBdata, DBdataTran, SQLQuery, Nothing)

            Dim Conf = New ConfigurazioneDettaglioOre
            ' Every row is read and the last one overwrites the earlier ones. With no rows, an
            ' empty configuration is returned.
            While listaConf.MoveNext
                Conf = RiempiStrutturaConfigurazioneDettaglioOre(listaConf)
            End While

            Return Conf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Commessa"

    ''' <summary>
    ''' RecuperaProject - Recupera un Project in base alla commessa
    ''' </summary>
    ''' <param name="CodiceCommessa">codice della commessa da cui recuperare il Project</param>
    ''' <returns>SUCCESSO o PROBLEMADB altrimenti Nothing</returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>caso1 : La funzione ha successo, in parametro viene restituito il Project ed il valore di ritorno è SUCCESSO.</item>
    ''' <item>caso2 : il parametro CODICECONFCOMMESSA non è configurato o non è associato ad un Project.</item>
    ''' <item>caso3 : Problemi tecnici la commessa non è recuperabile.</item>
    ''' </list>
    ''' </remarks>
    Public Function RecuperaProjectDaCommessa(ByVal CodiceCommessa As String, ByRef Project As Ticket) As stResult
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim result = RecuperaProjectDaCommessa(DbData, Nothing, CodiceCommessa, Project)

            DbData.Close()

            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbData.State = ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' RecuperaProject - Recupera un Project in base alla commessa
    ''' </summary>
    ''' <param name="DBData">connessione valida ed aperta al db aziendale</param>
    ''' <param name="DBDataTran">transazione aperta</param>
    ''' <param name="CodiceCommessa">codice della commessa da cui recuperare il Project</param>
    ''' <returns>SUCCESSO o PROBLEMADB altrimenti Nothing</returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>caso1 : La funzione ha successo, in parametro viene restituito il Project ed il valore di ritorno è SUCCESSO.</item>
    ''' <item>caso2 : il parametro CODICECONFCOMMESSA non è configurato o non è associato ad un Project.</item>
    ''' <item>caso3 : Problemi tecnici la commessa non è recuperabile.</item>
    ''' </list>
    ''' </remarks>
    Public Function RecuperaProjectDaCommessa(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByRef Project As Ticket) As stResult
        Try
            ' Project is reset first, so on the Vuoto paths the caller receives an empty
            ' Ticket and never a stale one.
            Project = New Ticket

            'Recupero parametro con il codice di conf documento associato alla commessa
            Dim ConfDittaPrj = Utility.GetParameters("GestioneTicket", "", True)
            Dim CodiceConfPrj As String = ConfDittaPrj.GetString(P_PAggCommessa, Nothing)

            ' An unset conf code means no job order can be linked, so the method returns
            ' before any query runs.
            If CodiceConfPrj.IsEmpty Then
                Return stResult.Vuoto
            End If

            Dim SQLQuery As String = "SELECT CHIAVETICKET FROM dt_ticket_pa_gen WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            SQLQuery += " AND CODICECONF = ?"
            SQLQuery += " AND VALORE = ?"

            Dim Cmd As New OdbcCommand(SQLQuery, DBData, DBDataTran)
            ' ODBC binds "?" placeholders by position, so these two parameters must stay in
            ' the same order as CODICECONF and VALORE in the query. Nothing is replaced by an
            ' empty string.
            Cmd.Parameters.AddWithValue("@CODICECONF", If(CodiceConfPrj, ""))
            Cmd.Parameters.AddWithValue("@VALORE", If(CodiceCommessa, ""))
            ' When no row matches, ExecuteScalar gives Nothing, which converts to 0 here and
            ' leads to Vuoto.
            Dim ChiavePrj As Integer = Cmd.ExecuteScalar()

            If ChiavePrj > 0 Then
                Project = RecuperaTicket(DBData, DBDataTran, ChiavePrj)
                ' A key was found but the ticket did not load, so this is reported as
                ' ProblemaDB rather than Vuoto.
                If Project.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiavePrj)

                Return stResult.Successo
            Else
                Return stResult.Vuoto
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ProblemaDB
        End Try
    End Function

#End Region

#Region "Generale"

    ''' <summary>
    ''' RecuperaConfCodiceTicket - carica la configurazione dei codici (il calcolo del numero ticket)
    ''' </summary>
    ''' <returns>Lista di confCodici</returns>
    ''' <remarks>Nothing se non ho successo, altrimenti la configurazione</remarks>
    Public Function RecuperaConfCodiceTicket(ByVal Argomento As String, ByVal Tipologia As String) As ArrayList
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim result = RecuperaConfCodiceTicket(DbData, Nothing, Argomento, Tipologia)

            DbData.Close()

            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbData.State = ConnectionState.Closed Then DbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' RecuperaConfCodiceTicket - carica la configurazione dei codici (il calcolo del numero ticket)
    ''' </summary>
    ''' <param name="DBData">Connessione valida ed aperta</param>
    ''' <param name="DBDataTran">Transazione aperta</param>
    ''' <param name="Tipologia">Tipologia del Ticket</param>
    ''' <param name="Argomento">Argomento del Ticket</param>
    ''' <returns>Lista di confCodici</returns>
    ''' <remarks>Nothing se non ho successo, altrimenti la configurazione</remarks>
    Public Function RecuperaConfCodiceTicket(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal Argomento As String, ByVal Tipologia As String) As ArrayList
        Try
            'Verifico eventuali parametri aggiuntivi relativi all'argomento/tipologia del ticket
            Dim conf As New FunzioniPegasoWeb(Login)
            ' Lookup order is topic first ("A_" plus Argomento), then type, then the generic
            ' scheme with an empty key. The first call that returns any entries wins, so a
            ' topic scheme hides the type scheme completely.
            Dim listConfNumDoc = conf.recuperaConfCodici(DBData, DBDataTran, CodContatoreTicket, "A_" & Argomento, Nothing)
            If listConfNumDoc.Count > 0 Then Return listConfNumDoc
            listConfNumDoc = conf.recuperaConfCodici(DBData, DBDataTran, CodContatoreTicket, Tipologia, Nothing)
            If listConfNumDoc.Count > 0 Then Return listConfNumDoc
            ' The generic scheme is returned even when it has no entries, so an empty list
            ' means no scheme is configured at all. Nothing means the lookup failed.
            listConfNumDoc = conf.recuperaConfCodici(DBData, DBDataTran, CodContatoreTicket, "", Nothing)
            Return listConfNumDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' CalcolaNumeroTicket - calcola il numero ticket in automatica (usando la funzione calcolaNumDoc_Contatore)
    ''' </summary>
    ''' <returns>Codice del ticket o  di numero ticket altrimenti null</returns>
    ''' <remarks></remarks>
    Public Function CalcolaNumeroTicket(ByVal listConfNumDoc As ArrayList, ByVal ParametriAgg As List(Of ParametroAggiuntivoTicketSave), ByVal HashValori As Dictionary(Of String, Object)) As String
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim result = CalcolaNumeroTicket(DbData, Nothing, listConfNumDoc, ParametriAgg, HashValori)

            DbData.Close()

            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbData.State = ConnectionState.Closed Then DbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' CalcolaNumeroTicket - calcola il numero ticket in automatica (usando la funzione calcolaNumDoc_Contatore)
    ''' </summary>
    ''' <param name="DBData">Connessione valida ed aperta</param>
    ''' <param name="DBDataTran">Transazione aperta</param>
    ''' <returns>Codice del ticket o  di numero ticket altrimenti null</returns>
    ''' <remarks></remarks>
    Public Function CalcolaNumeroTicket(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal listConfNumDoc As ArrayList, ByVal ParametriAgg As List(Of ParametroAggiuntivoTicketSave), ByVal HashValori As Dictionary(Of String, Object)) As String
        Try
            Dim conf As New FunzioniPegasoWeb(Login)

            'Verifico eventuali parametri aggiuntivi relativi all'argomento
            For c As Integer = 0 To listConfNumDoc.Count - 1
                Dim cc As FunzioniPegasoWeb.confCodici = listConfNumDoc(c)
                ' Entries of kind Altro with strTipo "PT" take their segment from an
                ' additional ticket parameter named by cc.valore. They are swapped for
                ' fixed-value entries before numbering.
                If cc.tipo = FunzioniPegasoWeb.tipoConfCodici.Altro AndAlso cc.strTipo = "PT" Then
                    'Arrivato qui ho un parametro aggiuntivo
                    Dim pTicket = ParametriAgg.FirstOrDefault(Function(x) x.Nome = cc.valore)

                    ' An absent or unkeyed parameter aborts numbering, and the caller gets
                    ' Nothing instead of a number.
                    If pTicket.Chiave <= 0 Then Throw New Exception("er no P.Agg per numero ticket " & cc.valore)

                    'Verifico che nella lista dei valori ci sia il valore del P.Agg
                    Dim val As Object = Nothing

                    ' Values are looked up by parameter name and conf code joined by an
                    ' underscore. For example, Nome "SEDE" and CodiceConf "X" read the key
                    ' "SEDE_X".
                    If HashValori.TryGetValue(pTicket.Nome & "_" & pTicket.CodiceConf, val) = False Then
                        Throw New Exception("er no VALORE P.Agg per numero ticket " & cc.valore)
                    End If

                    'Wow è andata in porto il P.Agg ora sostituiscio al tipoConfCodici il codice stabilito
                    Dim nvalore As String = val.ToString
                    ' This replaces the entry inside the caller's own ArrayList, so the list
                    ' passed in comes back changed. The length equals the value's own length:
                    ' for a value "MI" it is 2.
                    listConfNumDoc(c) = New FunzioniPegasoWeb.confCodici() With {.tipo = FunzioniPegasoWeb.tipoConfCodici.valoreFisso,
                                                                                 .valore = nvalore,
                                                                                 .lunghezza = nvalore.Length,
                                                                                 .lunghezzaFissa = True,
                                                                                 .strTipo = "V"}
                End If
            Next

            'Calcola il numero del ticket
            Dim numTicket As String = conf.calcolaNumDoc_Contatore(DBData, DBDataTran, listConfNumDoc, Date.Now.Year, True)
            ' Appending "" turns a Nothing result into an empty string, so both Nothing and
            ' blank count as a numbering failure.
            If (numTicket & "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_" & CodContatoreTicket)
            Return numTicket

        Catch ex As Exception
            ' Every failure, including a missing additional parameter, returns Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


    ''' <summary>
    ''' A ticket workflow state as stored in the database, with the base states it may be
    ''' entered from.
    ''' </summary>
    Public Structure StatoPrj
        Public Ditta As String
        Public Annullato As Boolean
        Public Descrizione As String
        Public Codice As String
        Public Colore As Color
        Public StatoBase As StatoBaseTicket
        Public StatiBaseProvenienza As List(Of StatoBaseTicket)
        Public ObbligoCommento As Boolean
        Public Ordine As Integer
        Public Esito As Esito

        Public Sub New(ByVal RigaDB As DataRow)
            Ditta = CType(RigaDB.Item("DITTA"), String)
            ' Any non-empty STATO marks the row as cancelled. A null STATO joined with ""
            ' gives "", so it counts as active.
            Annullato = (RigaDB.Item("STATO") & "") <> ""
            Descrizione = CType(RigaDB.Item("DESCRIZIONE"), String)
            Codice = CType(RigaDB.Item("CODICE"), String)
            ' COLORE must be an HTML colour such as "#FF0000" or a known colour name.
            Colore = ColorTranslator.FromHtml(CType(RigaDB.Item("COLORE"), String))
            StatoBase = CType(RigaDB.Item("STATOBASE"), StatoBaseTicket)
            ObbligoCommento = SQL_BooleanToInt(RigaDB.Item("OBBLIGOCOMMENTO")) <> 0
            Ordine = RigaDB.Item("ORDINE")
            Esito = CType(RigaDB.Item("ESITO"), Esito)
            If (RigaDB.Item("STATOBASEPROV") & "") <> "" Then
                Try
                    ' A value like "1,3," splits into "1", "3" and "", and the blank item is
                    ' dropped. A non-numeric item throws, and the default list below is used
                    ' instead.
                    StatiBaseProvenienza = (RigaDB.Item("STATOBASEPROV") & "").ToString.Split(",").Where(Function(V) Not String.IsNullOrWhiteSpace(V)).Select(Function(V) CType(CInt(V), StatoBaseTicket)).ToList
                Catch ex As Exception
                    StatiBaseProvenienza = New List(Of StatoBaseTicket) From {StatoBaseTicket.Bozza, StatoBaseTicket.Chiuso, StatoBaseTicket.InAttesa, StatoBaseTicket.InCorso} 'default
                End Try
            Else
                ' With no STATOBASEPROV, the state may be entered from all four listed base
                ' states. The DataRow constructor therefore never leaves this list as Nothing.
                StatiBaseProvenienza = New List(Of StatoBaseTicket) From {StatoBaseTicket.Bozza, StatoBaseTicket.Chiuso, StatoBaseTicket.InAttesa, StatoBaseTicket.InCorso} 'default
            End If
        End Sub

        ''' <summary>
        ''' This constructor leaves Descrizione, Esito and StatiBaseProvenienza at their
        ''' defaults, so StatiBaseProvenienza is Nothing here.
        ''' </summary>
        Public Sub New(ByVal Codice As String,
                       ByVal Ditta As String,
                       ByVal Annullato As Boolean,
                       ByVal Colore As Color,
                       ByVal StatoBase As StatoBaseTicket,
                       ByVal ObbligoCommento As Boolean,
                       ByVal Ordine As Integer)
            With Me
                .Ditta = Ditta
                .Annullato = Annullato
                .Codice = Codice
                .Colore = Colore
                .StatoBase = StatoBase
                .ObbligoCommento = ObbligoCommento
                .Ordine = Ordine
            End With
        End Sub

    End Structure

End Class
