' Stores and maintains rows of the dt_maga_list_preset table, which hold presets for movement
' lists: it inserts a preset, rewrites one by code, flags one as cancelled, and restores one. Each
' operation is a pair of overloads. The public wrapper obtains a connection, begins a transaction,
' calls the overload that takes the connection and transaction, and then commits or rolls back
' based on that call's Boolean result. The insert, cancel and restore wrappers open their own
' connection from Login.DBAziendaString, while the update wrapper uses an open connection supplied
' by the caller. The inner overloads run one statement inside the given transaction, log any
' exception through Utility.LogRecord and return False instead of throwing, leaving commit and
' rollback to whoever owns the transaction.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports GestioneDatePWNet
Imports Ionic.Zip
Imports Siberix.ReportWriter
Imports Siberix.Rws.PublishRws
Imports System.Web.UI
Imports System.Web
Imports FileManager
Imports System.Collections.Specialized

Partial Public Class FunzioniMagazzino

#Region "Anagrafica configurazione liste movimentazione"

    ''' <summary>
    ''' Insert wrapper: opens a dedicated connection to the company database, runs the insert in its
    ''' own transaction and returns True only after the commit succeeds. Any failure (open, license
    ''' check, SQL, row count) ends in rollback and False; nothing is thrown to the caller.
    ''' ListaUbiOrigine and ListaUbiDestinazione arrive in the inner overload as EscludiUbiOrigine
    ''' and EscludiUbiDestinazione, which fill the LISTAUBIORIGINE and LISTAUBIDESTINAZIONE columns.
    ''' </summary>
    Public Function InserisciConfigurazioneListeMovimentazione(ByVal Codice As String, ByVal Descrizione As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal CodiceElemento As String, _
                                                               ByVal TipoLista As Integer, ByVal DescrizioneLista As String, ByVal UbicazioneOrigineDefault As String, ByVal UbicazioneDestinazioneDefault As String, _
                                                               ByVal LimitaQtaPrelievo As Boolean, ByVal UsaUbiMobilePerSuggerimento As Boolean, ByVal SuggerisciLotto As Boolean, ByVal SuggerisciUbicazione As Boolean, _
                                                               ByVal AggiuntaProdotti As Boolean, ByVal UtilizzoUbiOri As UtilizzoListaUbicazione, _
                                                               ByVal ListaUbiOrigine As String, _
                                                               ByVal UtilizzoUbiDest As UtilizzoListaUbicazione, ByVal ListaUbiDestinazione As String, ByVal BloccaUbiUguali As Boolean, _
                                                               ByVal CreazioneListeLocali As Boolean, ByVal ConfermaEccesso As ConfermaEccesso, ByVal BloccaFittizio As Boolean, ByVal UsaPasswordPrelivo As Boolean, _
                                                               ByVal UtilizzoPeso As Boolean, ByVal AbilitaFunzioniPacking As Boolean, ByVal MovimentiMagazzino As Boolean, ByVal UsaGruppoMagazzino As Boolean, _
                                                               ByVal CausaleDDTTra As String, ByVal CodiceListaAssociata As String, ByVal CodiceContatore As String, ByVal GeneraListeDerivate As Boolean, _
                                                               ByVal CodiceListaDerivata As String, ByVal RiportaRigheListeFiglie As Boolean, ByVal EsportaListaMagaVert As Boolean, ByVal IgnoraStatoAttesa As Boolean, _
                                                               ByVal RiaperturaAutomatica As Boolean, ByVal AreePerListeParziali As String, ByVal TipoRiaperturaListeDerivate As TipoRiaperturaLista, _
                                                               ByVal ControllaDiscrepanze As Boolean, _
                                                               ByVal VisualizzaDescrizioneProdotto As Boolean, ByVal VisualizzaMagazzinoOrigine As Boolean, ByVal VisualizzaMagazzinoDestinazione As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the Catch can tell whether a transaction exists: if Open throws, no
        ' rollback is attempted.
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction begins immediately after the open, so a failed insert leaves nothing
            ' behind.
            DBTran = DBData.BeginTransaction()

            If Not InserisciConfigurazioneListeMovimentazione(DBData, DBTran, Codice, Descrizione, MagazzinoOrigine, MagazzinoDestinazione, CodiceElemento, TipoLista, DescrizioneLista, UbicazioneOrigineDefault, UbicazioneDestinazioneDefault, LimitaQtaPrelievo, UsaUbiMobilePerSuggerimento, SuggerisciLotto, SuggerisciUbicazione, AggiuntaProdotti, UtilizzoUbiOri, ListaUbiOrigine, UtilizzoUbiDest, ListaUbiDestinazione, BloccaUbiUguali, CreazioneListeLocali, ConfermaEccesso, BloccaFittizio, UsaPasswordPrelivo, UtilizzoPeso, AbilitaFunzioniPacking, MovimentiMagazzino, UsaGruppoMagazzino, CausaleDDTTra, CodiceListaAssociata, CodiceContatore, GeneraListeDerivate, CodiceListaDerivata, RiportaRigheListeFiglie, EsportaListaMagaVert, IgnoraStatoAttesa, RiaperturaAutomatica, AreePerListeParziali, TipoRiaperturaListeDerivate, ControllaDiscrepanze, VisualizzaDescrizioneProdotto, VisualizzaMagazzinoOrigine, VisualizzaMagazzinoDestinazione) Then
                ' The inner overload has already logged its own reason and returned False;
                ' throwing here sends control to the Catch for the rollback, so the failure is
                ' logged twice. The key and the code are joined with no separator, e.g. code L01
                ' gives er_InserisciAnagraficaListeMovimentazioniL01.
                Throw New Exception("er_InserisciAnagraficaListeMovimentazioni" + Codice)
            End If

            DBTran.Commit()
            ' Closed right after the commit; the Finally checks State, so the connection is not
            ' closed a second time.
            DBData.Close()

            InserisciConfigurazioneListeMovimentazione = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Rolls back only if BeginTransaction was reached.
            If Not DBTran Is Nothing Then DBTran.Rollback()

            InserisciConfigurazioneListeMovimentazione = False
        Finally
            ' Closes the connection on every path where it is still open, e.g. when the failure
            ' happened between Open and Commit.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner insert: works on the caller's connection and transaction and neither commits nor rolls
    ''' back, so a caller that gets False must roll back itself. Without a valid license it fails
    ''' before any SQL is built.
    ''' </summary>
    Public Function InserisciConfigurazioneListeMovimentazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal CodiceElemento As String, _
                                                               ByVal TipoLista As Integer, ByVal DescrizioneLista As String, ByVal UbicazioneOrigineDefault As String, ByVal UbicazioneDestinazioneDefault As String, _
                                                               ByVal LimitaQtaPrelievo As Boolean, ByVal UsaUbiMobilePerSuggerimento As Boolean, ByVal SuggerisciLotto As Boolean, ByVal SuggerisciUbicazione As Boolean, _
                                                               ByVal AggiuntaProdotti As Boolean, ByVal UtilizzoUbiOri As UtilizzoListaUbicazione, ByVal EscludiUbiOrigine As String, _
                                                                ByVal UtilizzoUbiDest As UtilizzoListaUbicazione, ByVal EscludiUbiDestinazione As String, ByVal BloccaUbiUguali As Boolean, _
                                                                ByVal CreazioneListeLocali As Boolean, ByVal ConfermaEccesso As ConfermaEccesso, ByVal BloccaFittizio As Boolean, ByVal UsaPasswordPrelivo As Boolean, _
                                                                ByVal UtilizzoPeso As Boolean, ByVal AbilitaFunzioniPacking As Boolean, ByVal MovimentiMagazzino As Boolean, ByVal UsaGruppoMagazzino As Boolean, _
                                                                ByVal CausaleDDTTra As String, ByVal CodiceListaAssociata As String, ByVal CodiceContatore As String, ByVal GeneraListeDerivate As Boolean, _
                                                                ByVal CodiceListaDerivata As String, ByVal RiportaRigheListeFiglie As Boolean, ByVal EsportaListaMagaVert As Boolean, ByVal IgnoraStatoAttesa As Boolean, _
                                                                ByVal RiaperturaAutomatica As Boolean, ByVal AreePerListeParziali As String, ByVal TipoRiaperturaListeDerivate As TipoRiaperturaLista, _
                                                                ByVal ControllaDiscrepanze As Boolean, _
                                                                ByVal VisualizzaDescrizioneProdotto As Boolean, ByVal VisualizzaMagazzinoOrigine As Boolean, ByVal VisualizzaMagazzinoDestinazione As Boolean) As Boolean
        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If


            ' VALUES is positional, so this column list is the contract for the appends below.
            ' There are 50 columns: 8 fixed audit and lock values followed by 42 taken from the
            ' parameters, though not in parameter order. Adding or moving a column means putting
            ' its value at the same position further down.
            Dim SQLString As String = "INSERT INTO dt_maga_list_preset (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,CODICEELEMENTO,TIPOLISTA,DESCRIZIONELISTA,UBICAZIONEORIGINEDEFAULT,UBICAZIONEDESTINAZIONEDEFAULT,LIMITAQTAPRELIEVO,USAUBIMOBILEPERSUGGERIMENTO,SUGGERISCILOTTO,SUGGERISCIUBICAZIONE,AGGIUNTAPRODOTTI,LISTAUBIORIGINE,LISTAUBIDESTINAZIONE,BLOCCAUBIUGUALI,"
            SQLString = SQLString & "CREAZIONELISTELOCALI,CONFERMAECCESSO,BLOCCAFITTIZIO,UTILIZZOUBIORI,USAPASSWORDPRELIEVO,UTILIZZOUBIDEST,UTILIZZAPESO,ABILITAFUNZIONIPACKING,USAGRUPPOMAGAZZINO,MAGAMOV,"
            SQLString = SQLString & "CAUSALEDDTTRA,CODICELISTAASSOCIATA,CODICECONTATORE,GENERALISTEDERIVATE,CODICELISTADERIVATA,RIPORTARIGHELISTEFIGLIE,RIAPRIAUTOMATICO,ESPORTALISTAMAGAZZINOVERTICALE,IGNORASTATOATTESA,AREEPERLISTEPARZIALI,TIPORIAPERTURALISTEDERIVATE,CONTROLLADISCREPANZE,"
            SQLString = SQLString & "VISUALIZZADESCRIZIONEPROD,VISUALIZZAMAGAZZINOORIGINE,VISUALIZZAMAGAZZINODESTINAZIONE) VALUES"
            ' Fixed values: INUSE 0 with empty USERINUSE and PRGINUSE, PWDATA from the database
            ' clock, user, program and company from Login, and STATO empty. The cancel path later
            ' sets STATO to A.
            SQLString = SQLString & " (0,'','', CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' Each text value goes through Utility.ValidateString with MatchType.Sql before being
            ' placed between single quotes.
            SQLString = SQLString & " '" & Utility.ValidateString(Codice, MatchType.Sql) & "', "
            SQLString = SQLString & " '" & Utility.ValidateString(Descrizione, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(MagazzinoOrigine, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(MagazzinoDestinazione, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(CodiceElemento, MatchType.Sql) & "',"
            ' TipoLista is an Integer but is written as a quoted literal, e.g. 2 becomes '2', so
            ' the conversion is left to the database.
            SQLString = SQLString & " '" & TipoLista & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(DescrizioneLista, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(UbicazioneOrigineDefault, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(UbicazioneDestinazioneDefault, MatchType.Sql) & "',"
            ' Booleans are written unquoted as the integer returned by
            ' Utility.Convert_BooleanToInt.
            SQLString = SQLString & Utility.Convert_BooleanToInt(LimitaQtaPrelievo) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(UsaUbiMobilePerSuggerimento) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(SuggerisciLotto) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(SuggerisciUbicazione) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(AggiuntaProdotti) & ","
            ' The parameter named EscludiUbiOrigine fills the LISTAUBIORIGINE column, and the next
            ' line fills LISTAUBIDESTINAZIONE in the same way.
            SQLString = SQLString & " '" & Utility.ValidateString(EscludiUbiOrigine, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(EscludiUbiDestinazione, MatchType.Sql) & "',"
            SQLString = SQLString & Utility.Convert_BooleanToInt(BloccaUbiUguali) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(CreazioneListeLocali) & ","
            ' Concatenating an Enum in VB writes its underlying number, unquoted, so the table
            ' stores enum numbers; renumbering the members of ConfermaEccesso,
            ' UtilizzoListaUbicazione or TipoRiaperturaLista changes the meaning of existing rows.
            SQLString = SQLString & ConfermaEccesso & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(BloccaFittizio) & ","
            ' UtilizzoUbiOri appears here, after BloccaFittizio and before UsaPasswordPrelivo, to
            ' match its slot in the column list rather than its position among the parameters.
            SQLString = SQLString & UtilizzoUbiOri & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(UsaPasswordPrelivo) & ","
            SQLString = SQLString & UtilizzoUbiDest & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(UtilizzoPeso) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(AbilitaFunzioniPacking) & ","
            ' UsaGruppoMagazzino precedes MovimentiMagazzino because USAGRUPPOMAGAZZINO comes
            ' before MAGAMOV in the column list.
            SQLString = SQLString & Utility.Convert_BooleanToInt(UsaGruppoMagazzino) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(MovimentiMagazzino) & ","
            SQLString = SQLString & " '" & Utility.ValidateString(CausaleDDTTra, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(CodiceListaAssociata, MatchType.Sql) & "',"
            SQLString = SQLString & " '" & Utility.ValidateString(CodiceContatore, MatchType.Sql) & "',"
            SQLString = SQLString & Utility.Convert_BooleanToInt(GeneraListeDerivate) & ","
            SQLString = SQLString & "'" & Utility.ValidateString(CodiceListaDerivata, MatchType.Sql) & "',"
            SQLString = SQLString & Utility.Convert_BooleanToInt(RiportaRigheListeFiglie) & ","
            ' RiaperturaAutomatica fills RIAPRIAUTOMATICO, which in the column list sits before
            ' ESPORTALISTAMAGAZZINOVERTICALE, so it precedes EsportaListaMagaVert here.
            SQLString = SQLString & Utility.Convert_BooleanToInt(RiaperturaAutomatica) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(EsportaListaMagaVert) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(IgnoraStatoAttesa) & ","
            SQLString = SQLString & " '" & Utility.ValidateString(AreePerListeParziali, MatchType.Sql) & "',"
            SQLString = SQLString & TipoRiaperturaListeDerivate & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(ControllaDiscrepanze) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(VisualizzaDescrizioneProdotto) & ","
            SQLString = SQLString & Utility.Convert_BooleanToInt(VisualizzaMagazzinoOrigine) & ","
            ' Last value, so no trailing comma; a new column added after it needs a comma here.
            SQLString = SQLString & Utility.Convert_BooleanToInt(VisualizzaMagazzinoDestinazione)
            SQLString = SQLString & ")"

            ' The command is bound to the caller's transaction, so the insert is committed or
            ' rolled back together with whatever else that transaction holds.
            Dim myCMD As New OdbcCommand(SQLString, DBData, DBDataTran)

            ' Exactly one affected row counts as success; any other count raises the exception
            ' below.
            If myCMD.ExecuteNonQuery = 1 Then
                InserisciConfigurazioneListeMovimentazione = True
            Else
                ' The message carries both code and description to identify the rejected preset in
                ' the log.
                Throw New Exception("er_InserisciAnagraficaListeMovimentazioni_" & Codice & "_" & Descrizione)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Returns False instead of rethrowing; callers decide from the result whether to roll
            ' back.
            InserisciConfigurazioneListeMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Update wrapper: unlike the other wrappers, it uses the caller's connection, which must
    ''' already be open and which it never closes. It wraps the update in a transaction of its own,
    ''' committing on success and rolling back on failure.
    ''' </summary>
    Public Function ModificaConfigurazioneListeMovimentazione(ByRef DBData As OdbcConnection, ByVal Codice As String, ByVal Descrizione As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal CodiceElemento As String, _
                                                              ByVal TipoLista As Integer, ByVal DescrizioneLista As String, ByVal UbicazioneOrigineDefault As String, _
                                                              ByVal UbicazioneDestinazioneDefault As String, ByVal LimitaQtaPrelievo As Boolean, ByVal UsaUbiMobilePerSuggerimento As Boolean, _
                                                              ByVal SuggerisciLotto As Boolean, ByVal SuggerisciUbicazione As Boolean, ByVal AggiuntaProdotti As Boolean, ByVal UtilizzoUbiOri As UtilizzoListaUbicazione, ByVal ListaUbiOrigine As String, _
                                                              ByVal UtilizzoUbiDest As UtilizzoListaUbicazione, ByVal ListaUbiDestinazione As String, ByVal BloccaUbiUguali As Boolean, _
                                                              ByVal CreaListeLocali As Boolean, ByVal ConfermaEccesso As ConfermaEccesso, ByVal BloccaFittizio As Boolean, _
                                                              ByVal UsaPasswordPrelivo As Boolean, ByVal UtilizzoPeso As Boolean, ByVal AbilitaPacking As Boolean, ByVal MovimentiMagazzino As Boolean, ByVal UsaGruppoMagazzino As Boolean, _
                                                              ByVal CausaleDDTTra As String, ByVal CodiceListaAssociata As String, ByVal CodiceContatore As String, ByVal GeneraListeDerivate As Boolean, _
                                                              ByVal CodiceListaDerivata As String, ByVal RiportaRigheListeFiglie As Boolean, ByVal EsportaListaMagaVert As Boolean, ByVal IgnoraStatoAttesa As Boolean, _
                                                              ByVal RiaperturaAutomatica As Boolean, ByVal AreePerListeParziali As String, ByVal TipoRiaperturaListeDerivate As TipoRiaperturaLista, ByVal ControllaDiscrepanze As Boolean, _
                                                              ByVal VisualizzaDescrizioneProdotto As Boolean, ByVal VisualizzaMagazzinoOrigine As Boolean, ByVal VisualizzaMagazzinoDestinazione As Boolean) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' On a closed connection BeginTransaction throws; the Catch then returns False with
            ' DBDataTran still Nothing, so no rollback is attempted.
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaConfigurazioneListeMovimentazione(DBData, DBDataTran, Codice, Descrizione, MagazzinoOrigine, MagazzinoDestinazione, CodiceElemento, TipoLista, DescrizioneLista, UbicazioneOrigineDefault, UbicazioneDestinazioneDefault, LimitaQtaPrelievo, UsaUbiMobilePerSuggerimento, SuggerisciLotto, SuggerisciUbicazione, AggiuntaProdotti, UtilizzoUbiOri, ListaUbiOrigine, UtilizzoUbiDest, ListaUbiDestinazione, BloccaUbiUguali, CreaListeLocali, ConfermaEccesso, BloccaFittizio, UsaPasswordPrelivo, UtilizzoPeso, AbilitaPacking, MovimentiMagazzino, UsaGruppoMagazzino, CausaleDDTTra, CodiceListaAssociata, CodiceContatore, GeneraListeDerivate, CodiceListaDerivata, RiportaRigheListeFiglie, EsportaListaMagaVert, IgnoraStatoAttesa, RiaperturaAutomatica, AreePerListeParziali, TipoRiaperturaListeDerivate, ControllaDiscrepanze, VisualizzaDescrizioneProdotto, VisualizzaMagazzinoOrigine, VisualizzaMagazzinoDestinazione) Then
                Throw New Exception("er_ModificaAnagraficaListeMovimentazioni_" & Codice & "_")
            End If

            ' Commits only after the inner overload reports exactly one updated row.
            DBDataTran.Commit()

            ModificaConfigurazioneListeMovimentazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Also undoes an update that matched more than one row, because the inner overload has
            ' already run the statement before it rejects the count.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            ModificaConfigurazioneListeMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Inner update: rewrites every configurable column of the row whose CODICE equals Codice and
    ''' restamps PWDATA, PWUTENTE and PWPROGRAMMA. Codice appears only in the WHERE clause, so a
    ''' preset cannot be renamed here, and DITTA, STATO and the lock columns are left unchanged. The
    ''' caller's transaction owns commit and rollback.
    ''' </summary>
    Public Function ModificaConfigurazioneListeMovimentazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal CodiceElemento As String, _
                                                              ByVal TipoLista As Integer, ByVal DescrizioneLista As String, ByVal UbicazioneOrigineDefault As String, ByVal UbicazioneDestinazioneDefault As String, ByVal LimitaQtaPrelievo As Boolean, ByVal UsaUbiMobilePerSuggerimento As Boolean, ByVal SuggerisciLotto As Boolean, ByVal SuggerisciUbicazione As Boolean, ByVal AggiuntaProdotti As Boolean, ByVal UtilizzoUbiOri As UtilizzoListaUbicazione, ByVal ListaUbiOrigine As String, _
                                                              ByVal UtilizzoUbiDest As UtilizzoListaUbicazione, ByVal ListaUbiDestinazione As String, ByVal BloccaUbiUguali As Boolean, _
                                                              ByVal CreaListeLocali As Boolean, ByVal ConfermaEccesso As ConfermaEccesso, ByVal BloccaFittizio As Boolean, _
                                                              ByVal UsaPasswordPrelievo As Boolean, ByVal UtilizzoPeso As Boolean, ByVal AbilitaPacking As Boolean, ByVal MovimentiMagazzino As Boolean, ByVal UsaGruppoMagazzino As Boolean, _
                                                              ByVal CausaleDDTTra As String, ByVal CodiceListaAssociata As String, ByVal CodiceContatore As String, ByVal GeneraListeDerivate As Boolean, _
                                                              ByVal CodiceListaDerivata As String, ByVal RiportaRigheListeFiglie As Boolean, ByVal EsportaListaMagaVert As Boolean, ByVal IgnoraStatoAttesa As Boolean, _
                                                              ByVal RiaperturaAutomatica As Boolean, ByVal AreePerListeParziali As String, ByVal TipoRiaperturaListeDerivate As TipoRiaperturaLista, ByVal ControllaDiscrepanze As Boolean, _
                                                              ByVal VisualizzaDescrizioneProdotto As Boolean, ByVal VisualizzaMagazzinoOrigine As Boolean, ByVal VisualizzaMagazzinoDestinazione As Boolean) As Boolean
        Try
            ' Same license precondition as the insert; without a valid license the row is not
            ' touched.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            ' The audit columns are refreshed on every update, recording who last changed the
            ' preset and from which program.
            Dim SQLString As String = "UPDATE dt_maga_list_preset SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE='" & Login.Utente & "', PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & " DESCRIZIONE= '" & Utility.ValidateString(Descrizione, MatchType.Sql) & "',"
            SQLString = SQLString & " MAGAZZINOORIGINE= '" & Utility.ValidateString(MagazzinoOrigine, MatchType.Sql) & "',"
            SQLString = SQLString & " MAGAZZINODESTINAZIONE= '" & Utility.ValidateString(MagazzinoDestinazione, MatchType.Sql) & "',"
            SQLString = SQLString & " CODICEELEMENTO= '" & Utility.ValidateString(CodiceElemento, MatchType.Sql) & "',"
            ' Quoted in the same way as in the insert, e.g. 2 becomes '2'.
            SQLString = SQLString & " TIPOLISTA= '" & TipoLista & "',"
            SQLString = SQLString & " DESCRIZIONELISTA= '" & Utility.ValidateString(DescrizioneLista, MatchType.Sql) & "',"
            SQLString = SQLString & " UBICAZIONEORIGINEDEFAULT= '" & Utility.ValidateString(UbicazioneOrigineDefault, MatchType.Sql) & "',"
            SQLString = SQLString & " UBICAZIONEDESTINAZIONEDEFAULT= '" & Utility.ValidateString(UbicazioneDestinazioneDefault, MatchType.Sql) & "',"
            SQLString = SQLString & " LIMITAQTAPRELIEVO= " & Utility.Convert_BooleanToInt(LimitaQtaPrelievo) & ","
            SQLString = SQLString & " USAUBIMOBILEPERSUGGERIMENTO= " & Utility.Convert_BooleanToInt(UsaUbiMobilePerSuggerimento) & ","
            SQLString = SQLString & " SUGGERISCILOTTO= " & Utility.Convert_BooleanToInt(SuggerisciLotto) & ","
            SQLString = SQLString & " SUGGERISCIUBICAZIONE= " & Utility.Convert_BooleanToInt(SuggerisciUbicazione) & ","
            SQLString = SQLString & " AGGIUNTAPRODOTTI= " & Utility.Convert_BooleanToInt(AggiuntaProdotti) & ","
            ' As in the insert, the text lists are escaped by ValidateString and stored in
            ' LISTAUBIORIGINE and LISTAUBIDESTINAZIONE.
            SQLString = SQLString & " LISTAUBIORIGINE= '" & Utility.ValidateString(ListaUbiOrigine, MatchType.Sql) & "',"
            SQLString = SQLString & " LISTAUBIDESTINAZIONE= '" & Utility.ValidateString(ListaUbiDestinazione, MatchType.Sql) & "',"
            SQLString = SQLString & " BLOCCAUBIUGUALI= " & Utility.Convert_BooleanToInt(BloccaUbiUguali) & ","
            SQLString = SQLString & " CREAZIONELISTELOCALI= " & Utility.Convert_BooleanToInt(CreaListeLocali) & ","
            ' Enums are written as their numbers here too, e.g. CONFERMAECCESSO, UTILIZZOUBIORI,
            ' UTILIZZOUBIDEST and TIPORIAPERTURALISTEDERIVATE.
            SQLString = SQLString & " CONFERMAECCESSO= " & ConfermaEccesso & ","
            SQLString = SQLString & " BLOCCAFITTIZIO= " & Utility.Convert_BooleanToInt(BloccaFittizio) & ","
            ' The SET clause names each column, so the order of these lines does not matter,
            ' unlike the positional VALUES of the insert.
            SQLString = SQLString & " UTILIZZOUBIORI= " & UtilizzoUbiOri & ","
            SQLString = SQLString & " UTILIZZOUBIDEST= " & UtilizzoUbiDest & ","
            SQLString = SQLString & " USAPASSWORDPRELIEVO= " & Utility.Convert_BooleanToInt(UsaPasswordPrelievo) & ","
            SQLString = SQLString & " UTILIZZAPESO= " & Utility.Convert_BooleanToInt(UtilizzoPeso) & ","
            SQLString = SQLString & " ABILITAFUNZIONIPACKING= " & Utility.Convert_BooleanToInt(AbilitaPacking) & ","
            SQLString = SQLString & " MAGAMOV= " & Utility.Convert_BooleanToInt(MovimentiMagazzino) & ","
            SQLString = SQLString & " USAGRUPPOMAGAZZINO= " & Utility.Convert_BooleanToInt(UsaGruppoMagazzino) & ","
            SQLString = SQLString & " CAUSALEDDTTRA= '" & Utility.ValidateString(CausaleDDTTra, MatchType.Sql) & "',"
            SQLString = SQLString & " CODICELISTAASSOCIATA= '" & Utility.ValidateString(CodiceListaAssociata, MatchType.Sql) & "',"
            SQLString = SQLString & " CODICECONTATORE= '" & Utility.ValidateString(CodiceContatore, MatchType.Sql) & "',"
            SQLString = SQLString & " GENERALISTEDERIVATE= " & Utility.Convert_BooleanToInt(GeneraListeDerivate) & ","
            SQLString = SQLString & " CODICELISTADERIVATA = '" & Utility.ValidateString(CodiceListaDerivata, MatchType.Sql) & "',"
            SQLString = SQLString & " RIPORTARIGHELISTEFIGLIE= " & Utility.Convert_BooleanToInt(RiportaRigheListeFiglie) & ","
            SQLString = SQLString & " RIAPRIAUTOMATICO=" & Utility.Convert_BooleanToInt(RiaperturaAutomatica) & ","
            SQLString = SQLString & " ESPORTALISTAMAGAZZINOVERTICALE=" & Utility.Convert_BooleanToInt(EsportaListaMagaVert) & ","
            SQLString = SQLString & " IGNORASTATOATTESA=" & Utility.Convert_BooleanToInt(IgnoraStatoAttesa) & ","
            SQLString = SQLString & " AREEPERLISTEPARZIALI='" & Utility.ValidateString(AreePerListeParziali, MatchType.Sql) & "',"
            SQLString = SQLString & " TIPORIAPERTURALISTEDERIVATE=" & TipoRiaperturaListeDerivate & ","
            SQLString = SQLString & " CONTROLLADISCREPANZE=" & Utility.Convert_BooleanToInt(ControllaDiscrepanze) & ","
            SQLString = SQLString & " VISUALIZZADESCRIZIONEPROD=" & Utility.Convert_BooleanToInt(VisualizzaDescrizioneProdotto) & ","
            SQLString = SQLString & " VISUALIZZAMAGAZZINOORIGINE=" & Utility.Convert_BooleanToInt(VisualizzaMagazzinoOrigine) & ","
            ' The last assignment has no trailing comma because the WHERE clause follows directly.
            SQLString = SQLString & " VISUALIZZAMAGAZZINODESTINAZIONE=" & Utility.Convert_BooleanToInt(VisualizzaMagazzinoDestinazione)

            ' The row is selected by CODICE alone.
            SQLString = SQLString & " WHERE CODICE= '" & Utility.ValidateString(Codice, MatchType.Sql) & "'"

            Dim myCMD As New OdbcCommand(SQLString, DBData, DBDataTran)

            ' A code that does not exist gives 0 rows and fails; a code matching several rows also
            ' fails, after the statement has already run, which is why the caller's rollback
            ' matters.
            If myCMD.ExecuteNonQuery = 1 Then
                ModificaConfigurazioneListeMovimentazione = True
            Else
                Throw New Exception("er_ModificaAnagraficaListeMovimentazioni_" & Codice)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ModificaConfigurazioneListeMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Cancel wrapper: opens its own connection and transaction, like the insert wrapper, and
    ''' commits only if the inner overload reports success.
    ''' </summary>
    Public Function AnnullaConfiugrazioneListeMovimentazione(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction begins before the flag is written, so a failed cancel is rolled
            ' back.
            DBTran = DBData.BeginTransaction

            If Not AnnullaConfiugrazioneListeMovimentazione(DBData, DBTran, Codice) Then
                ' The inner overload has already logged its reason; this exception only routes
                ' control to the rollback in the Catch.
                Throw New Exception("er_AnnullaAnagraficaListeMovimentazioni_" & Codice)
            End If

            DBTran.Commit()
            DBData.Close()

            AnnullaConfiugrazioneListeMovimentazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Skipped when Open failed and no transaction exists.
            If Not DBTran Is Nothing Then DBTran.Rollback()

            AnnullaConfiugrazioneListeMovimentazione = False
        Finally
            ' Closes the connection on any failure path that left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner cancel: passes the preset's CODICE condition to Utility.SetFlag along with the table
    ''' dt_maga_list_preset, the value A and the column STATO. It runs in the caller's transaction
    ''' and does not commit.
    ''' </summary>
    Public Function AnnullaConfiugrazioneListeMovimentazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            ' Holds the condition text handed to SetFlag; only the code is added.
            Dim Campi As New StringCollection

            ' Escapes the code by doubling single quotes, e.g. O'K becomes 'O''K', instead of
            ' using ValidateString as the insert and update do.
            Campi.Add("CODICE='" & Replace(Codice, "'", "''") & "'")

            ' Any result other than 1 is treated as failure, including a code that matches no row.
            If Utility.SetFlag(DBData, DBDataTran, "dt_maga_list_preset", "A", "STATO", Campi) <> 1 Then
                Throw New Exception("er_AnnullaAnagraficaListeMovimentazioni_" & Codice)
            End If

            AnnullaConfiugrazioneListeMovimentazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            AnnullaConfiugrazioneListeMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Restore wrapper, shaped like the cancel wrapper: its own connection and transaction, with a
    ''' delegation to the connection-and-transaction overload of the same name and a commit only
    ''' when that overload returns True.
    ''' </summary>
    Public Function RipristinaConfigurazioneListeMovimentazioni(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction

            ' A False result becomes an exception so that the Catch logs it with this key and
            ' rolls back.
            If Not RipristinaConfigurazioneListeMovimentazioni(DBData, DBTran, Codice) Then
                Throw New Exception("er_RipristinaAnagraficaListeMovimentazioni_" & Codice)
            End If

            DBTran.Commit()
            DBData.Close()

            RipristinaConfigurazioneListeMovimentazioni = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Rolls back only if BeginTransaction was reached.
            If Not DBTran Is Nothing Then DBTran.Rollback()

            RipristinaConfigurazioneListeMovimentazioni = False

        Finally
            ' Closes the connection on every path where it is still open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region
End Class
