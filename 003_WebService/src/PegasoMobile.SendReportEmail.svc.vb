' Sends an activity report (rapportino) by email and loads lookup data for the complaints portal.
' SendReportEmail validates the request and checks that the user may send the report. It then
' builds the recipients from stored customer contacts and free addresses and picks the mail
' template from the operator's configuration. If the report is unsigned and not yet archived, it
' generates and archives the PDF first. It then queues the mail with the archived document
' attached, marks the report as sent and commits the company and archive transactions together at
' the end. The complaints helpers read the user's linked entities and the localized category,
' reason, type, cause and installation lists, and they share the class fields Login and Utility
' with SendReportEmail.
Imports System.Data.Odbc
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime
Imports System.Runtime.Caching
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports PWKernel
Imports PWPasswordManager
Imports PWReport
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVanWS

Partial Public Class PegasoMobile
    Implements TelnoVanWS.PegasoMobile.IPegasoMobile
    Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI
    Implements TelnoVanWS.HumanResources.IHumanResourcesAPI
    Implements TelnoVanWS.ActivityReport.IActivityReport


#Region "Activity Report"
    ''' <summary>
    ''' Invia una mail
    ''' </summary>
    ''' <param name="StrReportKey"></param>
    ''' <param name="Info"></param>
    ''' <returns>I contatti che hanno ricevuto la mail</returns>
    ''' <remarks></remarks>
    Public Function SendReportEmail(ByVal StrReportKey As String, ByVal Info As ActivityReport.SendMailInfo) As GetResult(Of List(Of String)) Implements TelnoVanWS.ActivityReport.IActivityReport.SendReportEmail
        ' Four connections are used. DBSYS holds system and login data, DBAzienda and DBMessaggio
        ' both open the company database, and DBArchivio opens the archive. Only DBAzienda and
        ' DBArchivio get transactions, and the Finally block closes every connection whatever the
        ' outcome.
        Dim DBSYS As New OdbcConnection
        Dim DBAzienda As New OdbcConnection
        Dim DBMessaggio As New OdbcConnection
        Dim TRAzienda As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim TRArchivio As OdbcTransaction = Nothing
        Try
            ' Runs before any input check, so every call is intercepted, including calls that are
            ' rejected.
            FunzioniWS.InterceptRequest(ctx)
            'verifiche preliminari
            Dim ivRpt As Integer = 0
            ' The key must parse as a positive integer. For example "0", "-3" or "abc" all end
            ' with a 400 response before any database is opened.
            If Not Integer.TryParse(StrReportKey, ivRpt) OrElse ivRpt <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Report id not provided", StrReportKey)
            End If

            ' At least one of Contacts or Extra must hold an entry. A list holding only empty
            ' strings passes this check, and those entries are skipped below, so Destinatari
            ' is checked again once it has been built.
            If Info Is Nothing OrElse ((Info.Contacts Is Nothing OrElse Info.Contacts.Count = 0) AndAlso (Info.Extra Is Nothing OrElse Info.Extra.Count = 0)) Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Select at least one email address", ivRpt)
            End If

            ' ValidaRequest needs DBSYS open, so the connection string is set and opened before
            ' the request is validated.
            DBSYS.ConnectionString = Login.DBString
            DBSYS.Open()
            Dim Accesso As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBSYS, ctx, Login)

            ' Utility is a class field shared with RecuperaEntitaCollegate and
            ' RecuperaConfigurazione, and it is rebuilt from Login on each call.
            Utility = New TelnoVan.TelnoVan(Login)

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBMessaggio.ConnectionString = Login.DBAziendaString
            DBMessaggio.Open()

            ' All reads and writes on the company database go through TRAzienda and are committed
            ' only after the mail is queued and the report is marked as sent.
            TRAzienda = DBAzienda.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()

            TRArchivio = DBArchivio.BeginTransaction

            Dim FR As New FunzioniRapportini(Login)
            Dim FPW As New FunzioniPegasoWeb(Login)
            Dim FHR As New FunzioniHR(Login)
            Dim FE As New FunzioniElementi(Login)
            Dim FD As New FunzioniDocumentale(Login)
            Dim FPS As New FunzioniPagineSito(Login)
            Dim FID As New FunzioniInvioDocumenti(Login)

            'definisce le funzioni abilitate per l'utente
            Dim FunzioniAbilitate As Dictionary(Of String, String) = Utility.GetFunctions(DBSYS, "GestioneRapportini", "", True, False)
            Dim ParametriLogin As Dictionary(Of String, String) = Utility.GetParameters(DBSYS, "GestioneRapportini", "", True)

            ' MultiAzienda defaults to False when the function flag is absent. ProjectPrincipale
            ' is true only when PARAMETROPRINC, trimmed and upper-cased, equals "PROJECT", so "
            ' project " also counts.
            Dim MultiAzienda As Boolean = FunzioniAbilitate.GetFlag("UTENTEPRIVILEGI", False)
            Dim ProjectPrincipale As Boolean = ParametriLogin.ContainsKey("PARAMETROPRINC") AndAlso ParametriLogin("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            ' The report header read here supplies the customer, the operators, the signed and
            ' archived flags and the number that the rest of the method relies on.
            Dim Controllo As FunzioniRapportini.TestataRapportino = FR.RecuperaTestataRapportino(DBAzienda, TRAzienda, ivRpt, False)

            Dim Autorizzazioni As FunzioniRapportini.AzioniRapportino = FR.RecuperaAzioniRapportino(DBSYS, DBMessaggio, FHR, FPW, Controllo, Login.Utente, Login.DipendenteHR, Nothing, MultiAzienda, ProjectPrincipale)
            ' AzioniRapportino is treated as a flag set, and only the Invio flag allows sending;
            ' without it the call ends with 403.
            If Not Autorizzazioni.HasFlag(FunzioniRapportini.AzioniRapportino.Invio) Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Non autorizzato a modificare il rapportino")
            End If

            Dim ContattiInviato As New List(Of String)

            Dim Destinatari As New List(Of FunzioniInvioDocumenti.DestinatarioMailInTransito)
            If Info.Contacts IsNot Nothing Then
                ' Blank contact codes are skipped rather than rejected, which is why Destinatari
                ' is counted again later.
                For Each StrModContact As String In Info.Contacts
                    If StrModContact.IsEmpty Then Continue For

                    Dim C As FunzioniElementi.AnagraficaContatti = FE.PrelevaContatto(DBAzienda, TRAzienda, StrModContact)
                    ' An empty Codice means the contact was not found, which ends the call with an
                    ' internal error naming the requested code.
                    If C.Codice.IsEmpty Then Throw New Exception($"er_PrelevaContatto_{StrModContact}")

                    ' A contact must belong to the report's customer. A contact that belongs to
                    ' another element is refused with 400, and the message shows its email.
                    If C.Elemento <> Controllo.Cliente Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "{0} is not a contact for {1}", C.Email, Controllo.Cliente)

                    Destinatari.Add(New FunzioniInvioDocumenti.DestinatarioMailInTransito() With {
                        .Chiave = 0,
                        .ChiaveMail = 0,
                        .TipoDestinatario = "",
                        .CodiceDestinatario = Controllo.Cliente,
                        .CodiceContattoDest = CInt(C.Codice),
                        .IndirizzoDestinatario = C.Email,
                        .DimensioniMassimeMail = If(C.DimensioniMassimeMail > 0, C.DimensioniMassimeMail, 15728640)
                    })

                Next
            End If
            If Info.Extra IsNot Nothing Then
                ' Extra addresses are taken as given and are not matched to a contact.
                ' CodiceContattoDest 0 marks them as free addresses, and they always get the
                ' default size limit.
                For Each e As String In Info.Extra
                    If e.IsEmpty Then Continue For

                    Destinatari.Add(New FunzioniInvioDocumenti.DestinatarioMailInTransito() With {
                        .Chiave = 0,
                        .ChiaveMail = 0,
                        .TipoDestinatario = "",
                        .CodiceDestinatario = Controllo.Cliente,
                        .CodiceContattoDest = 0,
                        .IndirizzoDestinatario = e,
                        .DimensioniMassimeMail = 15728640
                    })
                Next
            End If

            ' Catches lists that held only blank entries, for example Contacts = {""} with no
            ' Extra.
            If Destinatari.Count = 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Select at least one email address", ivRpt)
            End If

            'determina il modello
            Dim ModMail As String = "RAPP"
            ' The template configuration comes from the operator on the report's first hours row,
            ' and a non-positive Chiave means no configuration was found. If Ore is empty, First
            ' throws and the Catch block handles it.
            Dim Conf As FunzioniRapportini.Orario = FR.RecuperaConfRappOperatore(DBAzienda, TRAzienda, Controllo.Ore.First.Operatore)
            If Conf.Chiave <= 0 Then Throw New Exception($"er_RecuperaConfRappOperatore_{Controllo.Ore.First.Operatore}")

            ' A null or blank ModMail keeps the default template code "RAPP".
            If (If(Conf.ModMail, "")).Trim <> "" Then
                ModMail = Conf.ModMail
            End If

            ' The template is always read in Italian, whatever the customer's language.
            Dim Modello As FunzioniPagineSito.ModelloMail = FPS.RecuperaModelloMail(DBAzienda, TRAzienda, ModMail, "IT", FunzioniPagineSito.Att_Temp.Nessuno)

            'controllo archiviazione
            If Controllo.Firmato Then
                If Not Controllo.Archiviato Then
                    'rapportino firmato ma non archiviato
                    Throw New Exception($"Rapportino {Controllo.Chiave} ({Controllo.Numero}) firmato ma non archiviato!")
                End If
            ElseIf Not Controllo.Archiviato Then
                'rapportino non firmato e non archiviato
                Dim RPT As New PWReport.PWReport(Login,
                                        FunzioniAbilitate,
                                        ParametriLogin)

                Dim Ele As FunzioniElementi.AnagraficaElementi = FE.PrelevaAnagraficaElementi(Controllo.Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuna, False, False, False, False, False)
                ' The PDF uses the customer's language and country. Its name is "Rapportino_"
                ' followed by the report number with everything except letters, digits and spaces
                ' removed.
                Dim Report As String = RPT.GeneraPDF(PWReport.PWReport.TipoStampa.StampaRappFirmato, "Rapportino", Ele.Lingua, Ele.Nazione, Controllo.Chiave, "Rapportino_" & Utility.ValidateString(Controllo.Numero, TelnoVan.TelnoVan.MatchType.SoloAlfanumericiSpazio), False, Nothing, "", "")
                If (Report Is Nothing OrElse Report.Trim = "") Then
                    Throw New Exception("er_GeneraPDF_Rapportino_" & Controllo.Chiave)
                ElseIf Report.Trim() = "" Then
                    Throw New Exception("er_Report_Rapportino")
                End If

                ' Archiving writes to both the company and the archive transactions, so it is
                ' saved only if both commits at the end run.
                Dim ChiaveDocumento As Integer = FR.ArchiviaDocRapportino(DBAzienda, TRAzienda, DBArchivio, TRArchivio, Controllo.Chiave, Report)
                If ChiaveDocumento <= 0 Then Throw New Exception($"er_ArchiviaDocRapportino_{Controllo.Chiave}")
            End If

            ' On every path the document is then looked up by the report key and the type "RAPP",
            ' and a Codice greater than zero is required before anything is queued.
            Dim Doc As FunzioniDocumentale.DocumentProperty = FD.PrelevaDocumentoDaChiaveDoc(DBAzienda, TRAzienda, Controllo.Chiave, "RAPP")
            If Doc.Codice <= 0 Then
                Throw New Exception($"Rapportino {Controllo.Chiave} ({Controllo.Numero}) non archiviato!") 'mai dovrebbe accadere
            End If

            'produce il messaggio
            FID.AccodaMailNoTransito(DBAzienda,
                                     TRAzienda,
                                     DBMessaggio,
                                     Controllo.Cliente,
                                     Modello,
                                     0,
                                     Destinatari,
                                     New List(Of Integer) From {Doc.Codice},
                                     "Rapportino")

            'setta il rapportino come inviato
            If Not FR.SettaInviatoRapportino(DBAzienda, TRAzienda, Controllo.Chiave) Then Throw New Exception($"er_SettaInviatoRapportino_{Controllo.Chiave}")

            ' This runs after the mail has been queued with the single archived document attached
            ' and the report has been flagged as sent. The addresses returned are exactly those in
            ' Destinatari, in order, contacts first and then extras.
            ContattiInviato.AddRange(From D As FunzioniInvioDocumenti.DestinatarioMailInTransito In Destinatari Select D.IndirizzoDestinatario)

            ' DBSYS has no transaction, so it is closed before the two commits.
            DBSYS.Close()

            ' The company transaction is committed first and the archive transaction second.
            TRAzienda.Commit()
            TRArchivio.Commit()

            DBArchivio.Close()
            DBAzienda.Close()
            DBMessaggio.Close()


            ' On success the result carries the address list and an empty message.
            Return New GetResult(Of List(Of String))(ContattiInviato, "")

        Catch ex As Exception
            ' Any failure is logged, its status code is copied to the HTTP response and the result
            ' returns Nothing with the exception's description. Neither transaction is committed
            ' on this path.
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of List(Of String))(Nothing, ex.Description)
        Finally
            ' Each connection still open, for example after an early throw, is closed here.
            ' Connections that were already closed are left alone.
            If DBSYS.State <> ConnectionState.Closed Then DBSYS.Close()
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBMessaggio.State <> ConnectionState.Closed Then DBMessaggio.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

#End Region

#Region "Complaints Portal"

    ''' <summary>
    ''' Maps each company code (DITTA) to the element codes linked to the logged-in user, using only
    ''' rows with TIPOELEMENTO 1 that pass the company and status filter from SQL_DittaStato.
    ''' </summary>
    Private Function RecuperaEntitaCollegate(ByVal DBSys As OdbcConnection) As Dictionary(Of String, List(Of String))

        Dim res As New Dictionary(Of String, List(Of String))

        Dim Sql As String = $"SELECT * FROM an_utenti_leel WHERE{Utility.SQL_DittaStato(False, True, "DITTA", "")}"
        Sql &= " AND TIPOELEMENTO = 1"
        Sql &= $" AND CODICEUTENTE = '{Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.SQL)}'"

        Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBSys, Sql, Nothing)
        While Righe.MoveNext
            Dim R As DataRow = Righe.Current
            Dim L As List(Of String) = Nothing
            ' A company's list is created the first time that company appears. For example, the
            ' rows (A,X), (A,Y) and (B,Z) produce {A:[X,Y], B:[Z]}.
            If Not res.TryGetValue(CStr(R("DITTA")), L) Then
                L = New List(Of String)
                res(CStr(R("DITTA"))) = L
            End If
            L.Add(CStr(R("CODICEELEMENTO")))
        End While

        Return res
    End Function

    ''' <summary>
    ''' Builds the complaints portal configuration from the company database through five localized
    ''' lookups, each sorted by description after loading.
    ''' </summary>
    Private Function RecuperaConfigurazione(ByVal DBSys As OdbcConnection, ByVal DBData As OdbcConnection) As TelnoVanWS.ComplaintPortal.ComplaintConfiguration
        Dim FR As New FunzioniReclami(Login, Nothing)

        Dim Conf As New TelnoVanWS.ComplaintPortal.ComplaintConfiguration
        ' ConnectedEntities starts as an empty dictionary and is not filled in this method.
        Conf.ConnectedEntities = New Dictionary(Of String, String)

        Dim Sql As String
        ' The description is taken from the user's language, then English, then the base
        ' description, then the code. Only rows with an empty STATO are read, and when
        ' UsaDittaNuovo is set, only rows with no company or the current company.
        Sql = $"SELECT D.CODICE,COALESCE(lut.VALORE,len.VALORE,D.DESCRIZIONE ,D.CODICE) AS DESCRIZIONE " &
                    $"FROM an_reclami_catdifetti D " &
                    $"LEFT JOIN an_reclami_catdifetti_desc len ON len.CODICE = D.CODICE AND len.LINGUA = 'EN' " &
                    $"LEFT JOIN an_reclami_catdifetti_desc lut ON lut.CODICE = D.CODICE AND lut.LINGUA = '{Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.SQL)}' " &
                    $"WHERE (D.STATO IS NULL OR D.STATO = '') " & If(FR.UsaDittaNuovo, $" AND (D.DITTA IS NULL OR D.DITTA = '' OR D.DITTA = '{Login.Azienda}')", "")

        Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, Sql, Nothing)
        While Righe.MoveNext
            Dim R As DataRow = Righe.Current
            Conf.Categories.Add(New TelnoVanWS.ComplaintPortal.ComplaintCategory() With {
                .Code = CStr(R("CODICE")),
                .Description = CStr(R("DESCRIZIONE"))
            })
        End While

        ' The list is reordered by the localized description, so the order of the SQL result does
        ' not matter.
        Conf.Categories = (From C As TelnoVanWS.ComplaintPortal.ComplaintCategory In Conf.Categories Order By C.Description).ToList()

        Sql = $"SELECT D.CODICE,COALESCE(lut.VALORE,len.VALORE,D.DESCRIZIONE ,D.CODICE) AS DESCRIZIONE, D.CODCATEGORIA,D.STATICHIUSURA,D.INCLUDIVOCISPESA,D.CASISTICAOBB " &
                    $"FROM an_reclami_motivi D " &
                    $"LEFT JOIN an_reclami_motivi_desc len ON len.CODICE = D.CODICE AND len.LINGUA = 'EN' " &
                    $"LEFT JOIN an_reclami_motivi_desc lut ON lut.CODICE = D.CODICE AND lut.LINGUA = '{Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.SQL)}' " &
                    $" WHERE (D.STATO IS NULL OR D.STATO = '') " & If(FR.UsaDittaNuovo, $" AND (D.DITTA IS NULL OR D.DITTA = '' OR D.DITTA = '{Login.Azienda}')", "")

        Righe = Utility.GetIEnumerator(DBData, Sql, Nothing)
        While Righe.MoveNext
            Dim R As DataRow = Righe.Current
            Dim re As New TelnoVanWS.ComplaintPortal.ComplaintReason
            re.Code = CStr(R("CODICE"))
            re.Description = CStr(R("DESCRIZIONE"))
            ' The category and closing-state columns hold comma-separated codes. An empty or NULL
            ' value becomes a list with one empty string, not an empty list.
            re.Categories = R("CODCATEGORIA").ToString.Split(","c).ToList
            re.ClosingStates = R("STATICHIUSURA").ToString.Split(","c).ToList
            ' These two columns must hold values that CBool can convert. A NULL there makes the
            ' conversion throw and ends the whole load.
            re.IncludeExpenseItems = CBool(R("INCLUDIVOCISPESA"))
            re.SubReasonMandatory = CBool(R("CASISTICAOBB"))
            Conf.Reasons.Add(re)
        End While

        Conf.Reasons = (From R As TelnoVanWS.ComplaintPortal.ComplaintReason In Conf.Reasons Order By R.Description).ToList()

        ' Complaint types are keyed by CHIAVE, and their description falls back to an empty string
        ' instead of the code.
        Sql = $"SELECT D.CHIAVE,COALESCE(lut.VALORE,len.VALORE,D.DESCRIZIONE,'') AS DESCRIZIONE, D.MOTIVI " &
            $"FROM an_reclami_tipo D " &
            $"LEFT JOIN an_reclami_tipo_desc len ON len.CODICE = D.CHIAVE AND len.LINGUA = 'EN' " &
            $"LEFT JOIN an_reclami_tipo_desc lut ON lut.CODICE = D.CHIAVE AND lut.LINGUA = '{Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.SQL)}' " &
            $"WHERE (D.STATO IS NULL OR D.STATO = '') " & If(FR.UsaDittaNuovo, $" AND (D.DITTA IS NULL OR D.DITTA = '' OR D.DITTA = '{Login.Azienda}')", "")

        Righe = Utility.GetIEnumerator(DBData, Sql, Nothing)
        While Righe.MoveNext
            Dim R As DataRow = Righe.Current
            Dim re As New TelnoVanWS.ComplaintPortal.ComplaintType
            re.Code = CStr(R("CHIAVE"))
            re.Description = CStr(R("DESCRIZIONE"))
            ' MOTIVI links a type to the reason codes it allows, split on commas like the reason
            ' columns.
            re.Reasons = R("MOTIVI").ToString.Split(","c).ToList
            Conf.Types.Add(re)
        End While
        Conf.Types = (From T As TelnoVanWS.ComplaintPortal.ComplaintType In Conf.Types Order By T.Description).ToList()

        ' Causes fall back only as far as the base description, so each row needs a description in
        ' at least one source for CStr to succeed.
        Sql = $"SELECT D.CODICE,COALESCE(lut.VALORE,len.VALORE,D.DESCRIZIONE) AS DESCRIZIONE, D.CODMOTIVO " &
            $"FROM an_reclami_casist D " &
            $"LEFT JOIN an_reclami_casist_desc len ON len.CODICE = D.CODICE AND len.LINGUA = 'EN' " &
            $"LEFT JOIN an_reclami_casist_desc lut ON lut.CODICE = D.CODICE AND lut.LINGUA = '{Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.SQL)}' " &
            $"WHERE (D.STATO IS NULL OR D.STATO = '') " & If(FR.UsaDittaNuovo, $" AND (D.DITTA IS NULL OR D.DITTA = '' OR D.DITTA = '{Login.Azienda}')", "")
        Righe = Utility.GetIEnumerator(DBData, Sql, Nothing)
        While Righe.MoveNext
            Dim R As DataRow = Righe.Current
            Dim re As New TelnoVanWS.ComplaintPortal.ComplaintReasonCause
            re.Code = CStr(R("CODICE"))
            re.Description = CStr(R("DESCRIZIONE"))
            ' CODMOTIVO links a cause to one or more reason codes, in comma-separated form.
            re.Reasons = R("CODMOTIVO").ToString.Split(","c).ToList
            Conf.ReasonCauses.Add(re)
        End While
        Conf.ReasonCauses = (From C As TelnoVanWS.ComplaintPortal.ComplaintReasonCause In Conf.ReasonCauses Order By C.Description).ToList()

        ' Installation types follow the same pattern as categories: language fallback to the code,
        ' filtered on STATO and company.
        Sql = $"SELECT D.CODICE,COALESCE(lut.VALORE,len.VALORE,D.DESCRIZIONE) AS DESCRIZIONE " &
                    $"FROM an_reclami_tipoinstall D " &
                    $"LEFT JOIN an_reclami_tipoinstall_desc len ON len.CODICE = D.CODICE AND len.LINGUA = 'EN' " &
                    $"LEFT JOIN an_reclami_tipoinstall_desc lut ON lut.CODICE = D.CODICE AND lut.LINGUA = '{Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.SQL)}' " &
                    $" WHERE (D.STATO IS NULL OR D.STATO = '') " & If(FR.UsaDittaNuovo, $" AND (D.DITTA IS NULL OR D.DITTA = '' OR D.DITTA = '{Login.Azienda}')", "")

        Righe = Utility.GetIEnumerator(DBData, Sql, Nothing)
        While Righe.MoveNext
            Dim R As DataRow = Righe.Current
            Conf.Installations.Add(New TelnoVanWS.ComplaintPortal.ComplaintInstallation() With {
                .Code = CStr(R("CODICE")),
                .Description = CStr(R("DESCRIZIONE"))
            })
        End While

        Conf.Installations = (From I As TelnoVanWS.ComplaintPortal.ComplaintInstallation In Conf.Installations Order By I.Description).ToList()

        ' Each of the five lists in the returned configuration is sorted by description.
        Return Conf
    End Function

#End Region


End Class
