' Loads complaint-notification templates and complaint outcomes from ODBC tables, and builds
' per-user system notifications for complaint workflow actions. The public overloads open any
' connection the caller did not supply and then delegate to a full overload that takes a
' connection and an optional transaction. CostruisciNotifica works out which users to notify from
' the action and the complaint type. For each user who passes the authorization check, it fetches
' the best-matching template through RecuperaConfigurazioneNotifica, fills the placeholders and
' writes the notification through FunzioniPegasoWeb.InserisciNotifica on the caller's data
' connection and transaction. Failures are logged with Utility.LogRecord and reported as Nothing
' or False instead of being rethrown.
Imports System.Globalization
Imports TelnoVan
Imports TelnoVan.Extensions
Imports Ionic.Zip
Imports FileManager
Imports System.Data.common
Imports System.Data
Imports System.Collections.Specialized


Partial Public Class FunzioniReclami


#Region "Gestione delle Configurazioni di notifica"

    ''' <summary>
    ''' Riempie la struttura con i dati della tabella di configurazione
    ''' </summary>
    Private Function RiempiStrutturaConfigurazioneNotifica(ByVal RigheDati As IEnumerator) As ConfigurazioneNotifica
        ' Maps the row the enumerator is positioned on, so the caller must already have called
        ' MoveNext successfully. A missing column or a failed implicit conversion is logged and
        ' gives Nothing instead of a partial structure.
        Try
            Return New ConfigurazioneNotifica With {.Azione = RigheDati.Current("AZIONE"),
                                                    .TipoUtente = RigheDati.Current("TIPOUTENTE"),
                                                    .Lingua = RigheDati.Current("LINGUA"),
                                                    .Oggetto = RigheDati.Current("OGGETTO"),
                                                    .Corpo = RigheDati.Current("CORPO")
                                                   }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che recupera una configurazione per una specifica azione, tipologia, lingua e ditta.
    ''' Se non viene trovata nessuna configurazione, ne restituisce al NOTHING 
    ''' La configurazione IN FASE DI RECUPERO viene ricercata in base a priorità
    ''' 1 - DITTA corrispondente alla DITTA ln.Azienda
    ''' 2 - DITTA = Vuoto O NULL
    ''' 1 - TIPOUTENTE Corrispondente a TipoUtente
    ''' 2 - TIPOUTENTE = Vuoto o NULL
    ''' 1 - LINGUA corrispondente a Lingua
    ''' 2 - LINGUA CORRISPONDENTE A LinguaDef
    ''' </summary>
    Public Function RecuperaConfigurazioneNotifica(ByVal Azione As String, ByVal TipoUtente As String, ByVal Lingua As String, Optional ByVal LinguaDef As String = "EN") As ConfigurazioneNotifica
        ' This overload owns the connection to the system database (Login.DBString) and closes it
        ' on every path.
        Dim DBSys As New Odbc.OdbcConnection

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim wStruttura As ConfigurazioneNotifica
            ' Nothing is passed as the transaction, so the query runs outside any transaction.
            wStruttura = RecuperaConfigurazioneNotifica(DBSys, Nothing, Azione, TipoUtente, Lingua, LinguaDef)
            DBSys.Close()
            Return wStruttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A State other than 0 (ConnectionState.Closed) means the connection is still open
            ' after an exception. On the success path it was already closed above.
            If DBSys.State <> 0 Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che recupera una configurazione per una specifica azione, tipologia, lingua e ditta.
    ''' Se non viene trovata nessuna configurazione, ne restituisce al NOTHING 
    ''' La configurazione IN FASE DI RECUPERO viene ricercata in base a priorità
    ''' 1 - DITTA corrispondente alla DITTA ln.Azienda
    ''' 2 - DITTA = Vuoto O NULL
    ''' 1 - TIPOUTENTE Corrispondente a TipoUtente
    ''' 2 - TIPOUTENTE = Vuoto o NULL
    ''' 1 - LINGUA corrispondente a Lingua
    ''' 2 - LINGUA CORRISPONDENTE A LinguaDef
    ''' </summary>
    Public Function RecuperaConfigurazioneNotifica(ByRef DBSys As Odbc.OdbcConnection, ByVal Azione As String, ByVal TipoUtente As TelnoVan.TelnoVan.TipologiaUtente, ByVal Lingua As String, Optional ByVal LinguaDef As String = "EN") As ConfigurazioneNotifica
        Try
            ' Convenience overload for callers that already hold an open system connection but no
            ' transaction.
            Return RecuperaConfigurazioneNotifica(DBSys, Nothing, Azione, TipoUtente, Lingua, LinguaDef)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che recupera una configurazione per una specifica azione, tipologia, lingua e ditta.
    ''' Se non viene trovata nessuna configurazione, ne restituisce al NOTHING 
    ''' La configurazione IN FASE DI RECUPERO viene ricercata in base a priorità
    ''' 1 - DITTA corrispondente alla DITTA ln.Azienda
    ''' 2 - DITTA = Vuoto O NULL
    ''' 1 - TIPOUTENTE Corrispondente a TipoUtente
    ''' 2 - TIPOUTENTE = Vuoto o NULL
    ''' 1 - LINGUA corrispondente a Lingua
    ''' 2 - LINGUA CORRISPONDENTE A LinguaDef
    ''' </summary>
    Public Function RecuperaConfigurazioneNotifica(ByRef DBSys As Odbc.OdbcConnection, ByRef DBSysTran As Odbc.OdbcTransaction, ByVal Azione As String, ByVal TipoUtente As TelnoVan.TelnoVan.TipologiaUtente, ByVal Lingua As String, Optional ByVal LinguaDef As String = "EN") As ConfigurazioneNotifica
        Try
            Dim wStruttura As ConfigurazioneNotifica
            wStruttura = Nothing

            Dim wSQL As String
            ' Single quotes in the company code are doubled so the value stays inside its SQL
            ' literal. Rows with no company, or with an empty company, stay eligible as fallbacks.
            wSQL = "SELECT * FROM pw_confrecl_notif WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            wSQL = wSQL & " AND AZIONE='" & Utility.ValidateString(Azione) & "'"
            ' The user type is compared through its ToStrValue text form. Rows with an empty or
            ' NULL type are kept as generic templates.
            wSQL = wSQL & " AND (TIPOUTENTE IS NULL OR TIPOUTENTE='' OR TIPOUTENTE='" & TipoUtente.ToStrValue() & "')"
            ' The sort keys are applied strictly in this order, so company outranks user type and
            ' user type outranks language. For example, with Lingua "IT" and LinguaDef "EN", a row
            ' with the current company, an empty type and language "EN" sorts ahead of a row with
            ' an empty company, the matching type and language "IT".
            wSQL = wSQL & " ORDER BY DITTA DESC,TIPOUTENTE DESC,"
            ' Rank 1 is the requested language, rank 2 is the fallback language and 99 is any
            ' other language. A template in any language can therefore still be chosen when
            ' neither preferred one exists.
            wSQL = wSQL & " CASE LINGUA WHEN '" & Replace(Lingua, "'", "''") & "' THEN 1 WHEN '" & Replace(LinguaDef, "'", "''") & "' THEN 2 ELSE 99 END"
            ' The paging clause from Utility.SQL_Paginate with arguments 0 and 1 is appended after
            ' ORDER BY, so it applies to the already sorted rows.
            wSQL = wSQL & Utility.SQL_Paginate(0, 1)

            Dim wDBCommand As Odbc.OdbcCommand
            wDBCommand = Nothing
            ' A command on a connection with a pending transaction must be enlisted in that
            ' transaction, or ADO.NET refuses to execute it. That is why the transaction is
            ' attached only when one was passed in.
            If DBSysTran IsNot Nothing Then
                wDBCommand = New Odbc.OdbcCommand(wSQL, DBSys, DBSysTran)
            Else
                wDBCommand = New Odbc.OdbcCommand(wSQL, DBSys)
            End If
            Dim wDbAdapter As New Odbc.OdbcDataAdapter(wDBCommand)
            Dim wDataTable As New DataTable
            wDbAdapter.Fill(wDataTable)
            Dim wDataRow As IEnumerator = wDataTable.Rows.GetEnumerator

            ' Each row read overwrites the result, so if several rows come back the last one read
            ' is returned. With no rows the result stays Nothing.
            While wDataRow.MoveNext = True
                wStruttura = RiempiStrutturaConfigurazioneNotifica(wDataRow)
            End While

            Return wStruttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Costruzione della notifica di sistema"

    ''' <summary>
    ''' Opens both the company read connection and the system connection itself. Writes still go
    ''' through the caller's Dbdata and DBdataTran, so whether inserted notifications are committed
    ''' is up to the caller.
    ''' </summary>
    Public Function CostruisciNotifica(ByRef Dbdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Azione As String, ByVal ObjReclamo As Reclamo, ByVal ObjTipologia As TipologiaReclamo) As Boolean
        Dim DBcomm As New Odbc.OdbcConnection
        Dim DBSys As New Odbc.OdbcConnection

        Try
            DBcomm.ConnectionString = Login.DBAziendaString
            DBcomm.Open()

            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            Return CostruisciNotifica(DBcomm, Dbdata, DBdataTran, DBSys, Azione, ObjReclamo, ObjTipologia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Only the two connections opened here are closed. The caller's Dbdata connection is
            ' left untouched.
            If DBSys.State <> 0 Then
                DBSys.Close()
            End If
            If DBcomm.State <> 0 Then
                DBcomm.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Variant for callers that already have a company read connection; only the system connection
    ''' is opened and closed here.
    ''' </summary>
    Public Function CostruisciNotifica(ByRef DbdataRead As Odbc.OdbcConnection, ByRef Dbdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Azione As String, ByVal ObjReclamo As Reclamo, ByVal ObjTipologia As TipologiaReclamo) As Boolean
        Dim DBSys As New Odbc.OdbcConnection

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            Return CostruisciNotifica(DbdataRead, Dbdata, DBdataTran, DBSys, Azione, ObjReclamo, ObjTipologia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBSys.State <> 0 Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Full implementation that resolves the recipients, checks each recipient's access to
    ''' GestioneReclami for the complaint's origin company, then inserts one filled-in notification
    ''' per authorized user. It returns True when it finishes, including when nobody is notified.
    ''' Any exception returns False.
    ''' </summary>
    Public Function CostruisciNotifica(ByRef DbdataRead As Odbc.OdbcConnection, ByRef Dbdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBsys As Odbc.OdbcConnection, ByVal Azione As String, ByVal ObjReclamo As Reclamo, ByVal ObjTipologia As TipologiaReclamo) As Boolean
        Try
            Dim ObjFunzioniWeb As New FunzioniPegasoWeb(Login)
            Dim ParGestioneReclami As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", , True)
            Dim Colonne As New Specialized.StringCollection

            ' When UsaDittaNuovo is False, the lookups below are filtered to rows with no company
            ' or with the complaint's origin company. Otherwise an empty collection is passed.
            If UsaDittaNuovo = False Then
                'Aggiunge la condizione per cui le ditte devono essere vuote oppure uguali a quelle del contesto
                Colonne = New Specialized.StringCollection
                Colonne.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Trim(ObjReclamo.DittaOrigine), "'", "''") & "')")
            End If

            ' The default of 2 decimals applies when the parameter is absent or blank. A
            ' non-numeric value fails the implicit conversion, and the whole method returns False.
            Dim NumeroDecimaliQuantita As Integer = 2
            If ParGestioneReclami.ContainsKey("NUMERODECIMALIQUANTITA") = True AndAlso ParGestioneReclami("NUMERODECIMALIQUANTITA").Trim <> "" Then
                NumeroDecimaliQuantita = ParGestioneReclami("NUMERODECIMALIQUANTITA")
            End If

            ' Resolves the account holder's RAGIONE from its CODICE for the %INTESTATARIO%
            ' placeholder. The same lookup on vl_prod_global yields "code - description" for
            ' %PRODOTTO%.
            Dim IntestatarioReclamo As String = Utility.GetCodeValue(DbdataRead, "vl_enti_global",
                                                               ObjReclamo.Elemento,
                                                               "CODICE",
                                                               "RAGIONE",
                                                               UsaDittaNuovo,
                                                               Colonne)
            Dim ProdottoReclamo As String = ObjReclamo.CodiceProdotto & " - " & Utility.GetCodeValue(DbdataRead, "vl_prod_global",
                                                               ObjReclamo.CodiceProdotto,
                                                               "CODICE",
                                                               "DESCRIZIONE",
                                                               UsaDittaNuovo,
                                                               Colonne)

            'Costruisce l'elenco degli utenti interessati alla notifica
            Dim ElencoUtenti As String = ""
            ' The complaint creator is added first only when the parameter parses as a Boolean
            ' true. Text such as "1" makes Boolean.Parse throw, which aborts the method with
            ' False.
            If ParGestioneReclami.ContainsKey("ABILITANOTIFURSCREAZ") = True AndAlso Trim(ParGestioneReclami("ABILITANOTIFURSCREAZ")) <> "" AndAlso Boolean.Parse(ParGestioneReclami("ABILITANOTIFURSCREAZ")) = True Then
                ElencoUtenti = ElencoUtenti & ObjReclamo.UserCreazione & ","
            End If
            ' Most actions append the type's user list after the creator. "creazionereclamo"
            ' assigns instead, replacing anything added above. Actions not listed, such as
            ' "prendiincarico", keep only the creator, if added.
            Select Case Azione.ToLower
                Case "creazionereclamo"
                    ElencoUtenti = ObjTipologia.UserNotificaComm
                Case "inviaamagazzino", "ritornaamagazzino"
                    ElencoUtenti = ElencoUtenti & ObjTipologia.UserNotificaMaga
                Case "inviaaqualita", "ritornaaqualita"
                    ElencoUtenti = ElencoUtenti & ObjTipologia.UserNotificaQual
                Case "completaanalisi", "ritornaacommerciale", "mandaacommerciale", "riaprireclamo"
                    ElencoUtenti = ElencoUtenti & ObjTipologia.UserNotificaComm
                Case "darimborsare"
                    ElencoUtenti = ElencoUtenti & ObjTipologia.UserNotificaAmmi
                Case "rifiutareclamo", "chiudireclamo"
                    ElencoUtenti = ElencoUtenti & ObjTipologia.UserNotificaClose
            End Select
            Dim ObjFunzioniWS As New FunzioniWS(Login)
            Dim StrutturaAppPortale As FunzioniWS.PWApplication = Nothing
            ' Only er_generico aborts the run. For any other result a missing application leaves
            ' the URL empty, and %LINKPORTALE% is then not replaced.
            If ObjFunzioniWS.RecuperaApplicazione(DBsys, Nothing, "PORTALECLIENTI", StrutturaAppPortale) = TelnoVan.TelnoVan.stResult.er_generico Then
                Throw New Exception("er_RecuperaApplicazione_PORTALECLIENTI")
            End If
            Dim UrlServizio As String = If(StrutturaAppPortale Is Nothing, "", StrutturaAppPortale.Link)

            'Effettua alcune padronanze sulla lista utenti
            If Trim(ElencoUtenti).EndsWith(",") Then
                ElencoUtenti = Trim(ElencoUtenti).TrimEnd(",")
            End If
            If Trim(ElencoUtenti) <> "" Then
                Dim ArrUtenti As New ArrayList
                Dim StrutturaUtente As FunzioniPegasoWeb.StrutturaUtente
                Dim StrutturaNotifica As ConfigurazioneNotifica

                'Autorizzazioni sull'utente
                StrutturaUtente = Nothing
                StrutturaNotifica = Nothing

                Dim UtenteAutorizzato As Boolean
                Dim UtenteCorrente As String
                Dim TipoNotificaMail As FunzioniPegasoWeb.SendMail
                TipoNotificaMail = FunzioniPegasoWeb.SendMail.NonInviare

                ' Each comma-separated code is processed independently, and the authorization flag
                ' is reset for every user.
                For Each UtenteCorrente In Trim(ElencoUtenti).Split(",")
                    UtenteAutorizzato = False
                    'Carica la struttura dell'utente
                    StrutturaUtente = ObjFunzioniWeb.RecuperaUtente(DBsys, UtenteCorrente)

                    ' An unknown user code aborts the whole run with False. Notifications already
                    ' inserted for earlier users stay in the caller's transaction.
                    If Trim(StrutturaUtente.Codice) = "" Then
                        Throw New Exception("er_RecuperaUtente_" & UtenteCorrente)
                    End If

                    ' Administrators skip the group check entirely.
                    If StrutturaUtente.Tipo = TelnoVan.TelnoVan.TipologiaUtente.Admin Then
                        UtenteAutorizzato = True
                    Else
                        'Se l'utente non è ADMIN verifica le sue autoizzazioni sul dato corrente
                        'Carica i gruppi a disposizione dell'utente
                        Dim GruppiDisponibili As Dictionary(Of String, String)
                        Dim Gruppo As KeyValuePair(Of String, String)

                        ' A non-admin user is authorized as soon as one of their groups for the
                        ' origin company grants access to GestioneReclami. Without groups, the
                        ' user is skipped.
                        GruppiDisponibili = ObjFunzioniWeb.CaricaListaGruppiDisponibili(DBsys, StrutturaUtente.Codice, ObjReclamo.DittaOrigine)
                        For Each Gruppo In GruppiDisponibili
                            If Utility.ControlloAutorizzazioneApplicazione(DBsys, "GestioneReclami", StrutturaUtente.Codice, Gruppo.Key, ObjReclamo.DittaOrigine) = True Then
                                UtenteAutorizzato = True
                                Exit For
                            End If
                        Next
                    End If

                    ' ArrUtenti deduplicates by trimmed code, so a user who is both the creator
                    ' and in the type's list receives one notification.
                    If ArrUtenti.Contains(Trim(StrutturaUtente.Codice)) = False AndAlso UtenteAutorizzato = True Then
                        ArrUtenti.Add(Trim(StrutturaUtente.Codice))

                        ' Template lookup uses the user's own type and language, with "EN" as the
                        ' second-choice language.
                        StrutturaNotifica = RecuperaConfigurazioneNotifica(DBsys, Azione, StrutturaUtente.Tipo, StrutturaUtente.Lingua, "EN")

                        ' A template with an empty Azione means nothing usable was found, and this
                        ' user is skipped without an error.
                        If Trim(StrutturaNotifica.Azione) <> "" Then
                            'Costruisce l'oggetto della notifica
                            Dim OggettoTemp As String

                            OggettoTemp = StrutturaNotifica.Oggetto
                            ' Placeholders are literal, case-sensitive tokens, and Replace
                            ' substitutes every occurrence.
                            OggettoTemp = OggettoTemp.Replace("%RECLAMO%", ObjReclamo.NumeroReclamo)
                            OggettoTemp = OggettoTemp.Replace("%CODINTESTATARIO%", ObjReclamo.Elemento)
                            OggettoTemp = OggettoTemp.Replace("%INTESTATARIO%", IntestatarioReclamo)
                            ' DataReclamo must be 8-digit yyyyMMdd text, or ParseExact throws and
                            ' the method returns False. The date is rewritten as dd/MM/yyyy.
                            OggettoTemp = OggettoTemp.Replace("%DATARECLAMO%", DateTime.ParseExact(ObjReclamo.DataReclamo, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                            ' The "N" format with the configured decimals uses the current
                            ' culture's group and decimal separators. For example, N2 always shows
                            ' two decimals.
                            OggettoTemp = OggettoTemp.Replace("%QTA%", ObjReclamo.QuantitaReclamo.ToString("N" & NumeroDecimaliQuantita))
                            OggettoTemp = OggettoTemp.Replace("%PRODOTTO%", ProdottoReclamo)

                            'Costruisce il corpo della notifica
                            Dim CorpoTemp As String

                            CorpoTemp = StrutturaNotifica.Corpo
                            CorpoTemp = CorpoTemp.Replace("%RECLAMO%", ObjReclamo.NumeroReclamo)
                            CorpoTemp = CorpoTemp.Replace("%CODINTESTATARIO%", ObjReclamo.Elemento)
                            CorpoTemp = CorpoTemp.Replace("%INTESTATARIO%", IntestatarioReclamo)
                            CorpoTemp = CorpoTemp.Replace("%DATARECLAMO%", DateTime.ParseExact(ObjReclamo.DataReclamo, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                            CorpoTemp = CorpoTemp.Replace("%QTA%", ObjReclamo.QuantitaReclamo.ToString("N" & NumeroDecimaliQuantita))
                            ' %QTARIC% is filled only in the body, so the token stays literal in a
                            ' subject.
                            CorpoTemp = CorpoTemp.Replace("%QTARIC%", ObjReclamo.QtaRicevuta.ToString("N" & NumeroDecimaliQuantita))
                            CorpoTemp = CorpoTemp.Replace("%PRODOTTO%", ProdottoReclamo)

                            ' IsNotEmpty comes from TelnoVan.Extensions; when it is false the
                            ' %LINKPORTALE% token is left unreplaced in both texts.
                            If UrlServizio.IsNotEmpty Then
                                OggettoTemp = OggettoTemp.Replace("%LINKPORTALE%", UrlServizio)
                                CorpoTemp = CorpoTemp.Replace("%LINKPORTALE%", UrlServizio)
                            End If

                            'Stabilisce se deve inviare la notifica mail
                            Select Case Azione.ToLower
                                Case "creazionereclamo"
                                    TipoNotificaMail = ObjTipologia.SendMailComm
                                Case "inviaamagazzino", "ritornaamagazzino"
                                    TipoNotificaMail = ObjTipologia.SendMailMaga
                                Case "inviaaqualita", "ritornaaqualita"
                                    TipoNotificaMail = ObjTipologia.SendMailQual
                                Case "completaanalisi", "ritornaacommerciale", "mandaacommerciale", "riaprireclamo"
                                    TipoNotificaMail = ObjTipologia.SendMailComm
                                Case "darimborsare"
                                    TipoNotificaMail = ObjTipologia.SendMailAmmi
                                Case "rifiutareclamo", "chiudireclamo"
                                    TipoNotificaMail = ObjTipologia.SendMailClose
                                ' "prendiincarico" always requests a mail, whatever the type's
                                ' settings.
                                Case "prendiincarico"
                                    TipoNotificaMail = FunzioniPegasoWeb.SendMail.DaInviare
                            End Select

                            ' The notification is addressed to the code as it appeared in the
                            ' list, not to the trimmed Codice. The link parameters reopen the
                            ' complaint by key on page 2 of GestioneReclami. A result of zero or
                            ' less is treated as a failed insert.
                            If ObjFunzioniWeb.InserisciNotifica(Dbdata,
                                                                   DBdataTran,
                                                                   OggettoTemp,
                                                                   CorpoTemp,
                                                                   UtenteCorrente,
                                                                   DateTime.Now,
                                                                   ObjReclamo.Chiave,
                                                                   "GestioneReclami",
                                                                   "app=GestioneReclami&page=2&kreclamo=" & ObjReclamo.Chiave,
                                                                   TipoNotificaMail,
                                                                   FunzioniPegasoWeb.TipoNotifica.Generica,
                                                                   False,
                                                                   False) <= 0 Then
                                Throw New Exception("er_InserisciNotifica")
                            End If
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Classe gestione Esiti dei reclami"

    ''' <summary>
    ''' Maps the current row of an an_esiti_reclami result. MAILNOTIFICA feeds UsrMailNotifica, and
    ''' conversion failures are logged and give Nothing.
    ''' </summary>
    Private Function RiempiStrutturaEsitoReclamo(ByVal RigheDati As IEnumerator) As EsitoReclamo
        Try
            Return New EsitoReclamo With {.Codice = RigheDati.Current("CODICE"),
                                          .Descrizione = RigheDati.Current("DESCRIZIONE"),
                                          .UsrMailNotifica = RigheDati.Current("MAILNOTIFICA"),
                                          .Riparazione = RigheDati.Current("RIPARAZIONE")
                                         }
        Catch gen_exc As Exception
            Utility.LogRecord(gen_exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection (Login.DBAziendaString), reads without a transaction, and
    ''' closes the connection on both the success and error paths.
    ''' </summary>
    Public Function RecuperaEsitoReclamo(ByVal Codice As String) As EsitoReclamo
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim wStruttura As EsitoReclamo
            wStruttura = RecuperaEsitoReclamo(DBdata, Nothing, Codice)

            DBdata.Close()

            Return wStruttura
        Catch gen_exc As Exception
            Utility.LogRecord(gen_exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open company connection with no transaction.
    ''' </summary>
    Public Function RecuperaEsitoReclamo(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As EsitoReclamo
        Try
            Return RecuperaEsitoReclamo(DBdata, Nothing, Codice)
        Catch gen_exc As Exception
            Utility.LogRecord(gen_exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaEsitoReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal Codice As String) As EsitoReclamo
        Try
            Dim wStruttura As EsitoReclamo
            wStruttura = Nothing

            Dim wSQL As String
            ' The outcome code passes through Utility.ValidateString before being placed in the
            ' SQL literal.
            wSQL = "SELECT * FROM an_esiti_reclami WHERE CODICE='" & Utility.ValidateString(Codice) & "'"

            Dim wDBCommand As Odbc.OdbcCommand
            wDBCommand = Nothing
            ' The command is enlisted in the transaction only when one is given, as the
            ' pending-transaction rule requires.
            If DBTran IsNot Nothing Then
                wDBCommand = New Odbc.OdbcCommand(wSQL, DBdata, DBTran)
            Else
                wDBCommand = New Odbc.OdbcCommand(wSQL, DBdata)
            End If
            Dim wDbAdapter As New Odbc.OdbcDataAdapter(wDBCommand)
            Dim wDataTable As New DataTable
            wDbAdapter.Fill(wDataTable)
            Dim wDataRow As IEnumerator = wDataTable.Rows.GetEnumerator

            ' If several rows share the code, the last row read wins. An unknown code gives
            ' Nothing.
            While wDataRow.MoveNext = True
                wStruttura = RiempiStrutturaEsitoReclamo(wDataRow)
            End While

            Return wStruttura
        Catch gen_exc As Exception
            Utility.LogRecord(gen_exc, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera tutti gli esiti
    ''' </summary>
    Public Overloads Function RecuperaListaEsitiReclami() As Dictionary(Of Integer, EsitoReclamo)
        ' Owns the company connection for the lifetime of the call and delegates the read to the
        ' connection-based overload without a transaction.
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim wStruttura As Dictionary(Of Integer, EsitoReclamo)
            wStruttura = RecuperaListaEsitiReclami(DBdata, Nothing)

            DBdata.Close()

            Return wStruttura
        Catch gen_exc As Exception
            Utility.LogRecord(gen_exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

End Class
