' Opens the invoice and search views, runs the row reordering and revision actions, and shows
' information and confirmation windows for pro-forma invoices. Every screen change adds a script
' block to the control that calls AjaxExecute with a query string, and GeneraUrl copies the
' current request's context into that query string. The revision flow has two steps:
' GeneraWindowRevisioneOrdine checks the record lock and asks for confirmation, and
' RevisioneFattura then archives the PDF and revises the header inside two database transactions.
' InizializzaValori fills the helper-class fields used by the other methods, so it must run before
' them. Errors are logged with Utility.LogRecord and are not rethrown.
Imports System.Data.Odbc
Imports System.IO
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.Globalization
Imports System.Data.SqlClient

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region " Codice generato da Progettazione Web Form "

    ''' <summary>
    ''' Fills the function and parameter lists and creates one helper object per document area, all
    ''' bound to the same Login. It then reads the decimal and autocomplete settings. A missing or
    ''' blank parameter keeps the default of 2 decimals or 4 autocomplete rows.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            'recupero le funzioni di sistema
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)

            'recupero i parametri
            ListaParametri = Utility.GetParameters(Request("app"), "", True)

            'recupero parametri PegasoWeb
            ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)

            'Istanzio la classe delle funzioni delle Fatture Proforma
            FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)

            'Istanzio la classe delle funzioni dei Prodotti
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)

            'Istanzio la classe delle funzioni degli Elementi
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)

            'Istanzio la classe delle funzioni dei Listini
            FunzioniListini = New PWKernel.FunzioniListini(Login)

            'Istanzio la classe delle funzioni delle Anagrafiche
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

            'Istanzio la classe delle funzioni Pegaso Web
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)

            'Istanzio la classe delle funzioni degli Allestimenti di vendita
            FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login)

            'Istanzio la classe delle funzioni degli Ordini di vendita
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)

            'Istanzio la classe delle funzioni delle Offerte di vendita
            FunzioniOfferteVendita = New PWKernel.FunzioniOfferteVendita(Login)

            'Istanzio la classe delle Modalita di pagamento
            FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)

            'Istanzio la classe delle funzioni dei Legami
            FunzioniLegami = New PWKernel.FunzioniLegami(Login)

            'Istanzio la classe delle funzioni degli Ddt Trasporto
            FunzioniDDTTrasporto = New PWKernel.FunzioniDDTTrasporto(Login)

            'recupero il formato dei decimali
            FormatoDecimali = New System.Globalization.NumberFormatInfo
            ' Only the currency separator is set to a comma. The other separators keep the
            ' defaults of a newly constructed NumberFormatInfo, so number formatting with this
            ' object still uses a dot.
            FormatoDecimali.CurrencyDecimalSeparator = ","

            'recupero il numero di decimali da utilizzare nel dettaglio delle righe
            NumeroDecimaliValori = 2
            ' Appending "" turns a missing value into an empty string, so Trim cannot fail on
            ' Nothing. A non-numeric value such as "x" makes Integer.Parse throw, and the catch
            ' then skips every later assignment, so the quantity, discount and autocomplete fields
            ' keep their earlier values.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
            End If

            'recupero il numero di decimali da utilizzare nella quantita
            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
            End If

            'recupero il numero di decimali da utilizzare negli sconti
            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
            End If

            'imposto il numero di decimali da utilizzare nei totali
            NumeroDecimaliTotali = 2

            'recupero il numero di righe da mostrare nelle autocomplete
            NumeroRigheAutocompletamento = 4
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso (ListaParametri.Item("RIGHEXAUTOCOMPLETAMENTO") & "").Trim <> "" Then
                ' CType converts the text to an Integer. Text that cannot be converted throws
                ' here, and the exception goes to the same catch as the Parse calls above.
                NumeroRigheAutocompletamento = CType(ListaParametri.Item("RIGHEXAUTOCOMPLETAMENTO"), Integer)
            End If

        Catch ex As Exception
            ' A failure part way through is only logged, so the fields set after the failing step
            ' stay unassigned.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes quotes, backslashes and control characters, so a request value can sit inside the
    ''' single-quoted JavaScript string that AjaxExecute receives. This is not URL encoding.
    ''' Appending "" makes a missing value encode as an empty string.
    ''' </summary>
    Private Function CodificaJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

    ''' <summary>
    ''' Appends parameters to the caller's Url in place (ByRef). The container, display mode, DDT,
    ''' origin and allocation, order and offer keys are always appended. UsaTipoRiga adds tiporiga.
    ''' ChiaveFattura or ChiaveFatturaInTransito adds findtiporiga. ChiaveFatturaInTransito adds the
    ''' holder, reason and currency. ChiaveFattura adds the invoice key, tab, paging, sort order and
    ''' every search filter. For example, the flags (True, False, False) add only the common values
    ''' plus tiporiga.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal UsaTipoRiga As Boolean, Optional ByVal ChiaveFatturaInTransito As Boolean = False, Optional ByVal ChiaveFattura As Boolean = True)

        Try

            Url &= "&container1=" & CodificaJs(Request("container1"))
            Url &= "&container2=" & CodificaJs(Request("container2"))
            Url &= "&container3=" & CodificaJs(Request("container3"))
            Url &= "&containerfooter=" & CodificaJs(Request("containerfooter"))

            Url &= "&modalitavisualizza=" & CodificaJs(Request("modalitavisualizza"))

            Url &= "&chiaveddt=" & CodificaJs(Request("chiaveddt"))
            Url &= "&provenienza=" & CodificaJs(Request("provenienza"))

            Url &= "&chiaveallestimento=" & CodificaJs(Request("chiaveallestimento"))
            Url &= "&chiaveordine=" & CodificaJs(Request("chiaveordine"))
            Url &= "&chiaveofferta=" & CodificaJs(Request("chiaveofferta"))

            If UsaTipoRiga Then
                Url &= "&tiporiga=" & CodificaJs(Request("tiporiga"))
            End If

            If ChiaveFattura OrElse ChiaveFatturaInTransito Then
                ' This fragment closes the JavaScript string that the caller opens with
                ' "AjaxExecute('", inserts an encodeURIComponent call, and reopens the string. The
                ' browser therefore URL-encodes the value when the script runs. The fragment only
                ' works because the finished Url is placed between single quotes. The value is
                ' first filtered with Utility.ValidateString using MatchType.SoloTestoNumeri.
                Url &= "&findtiporiga='+encodeURIComponent('" & Utility.ValidateString(Request("findtiporiga") & "", MatchType.SoloTestoNumeri) & "')+'"
            End If

            If ChiaveFatturaInTransito Then
                Url &= "&intestatario='+encodeURIComponent('" & Utility.ValidateString(Request("intestatario") & "", MatchType.SoloTestoNumeri) & "')+'"
                Url &= "&causale='+encodeURIComponent('" & Utility.ValidateString(Request("causale") & "", MatchType.SoloTestoNumeri) & "')+'"
                Url &= "&valuta='+encodeURIComponent('" & Utility.ValidateString(Request("valuta") & "", MatchType.SoloTestoNumeri) & "')+'"
            End If

            ' If an exception occurs here, the catch only logs it, so the caller goes on with a
            ' partly built Url.
            If ChiaveFattura Then
                Url &= "&chiavefattura=" & CodificaJs(Request("chiavefattura"))

                Url &= "&tab=" & CodificaJs(Request("tab"))
                Url &= "&actualpage=" & CodificaJs(Request("actualpage"))
                Url &= "&totalpage=" & CodificaJs(Request("totalpage"))
                Url &= "&orddettaglio=" & CodificaJs(Request("orddettaglio"))
                Url &= "&ordverso=" & CodificaJs(Request("ordverso"))

                Url &= "&findnumeroddt=" & CodificaJs(Request("findnumeroddt"))
                Url &= "&findcausale=" & CodificaJs(Request("findcausale"))
                Url &= "&findintestatario=" & CodificaJs(Request("findintestatario"))
                Url &= "&findclientefatturazione=" & CodificaJs(Request("findclientefatturazione"))
                Url &= "&finddatacreazioneinizio=" & CodificaJs(Request("finddatacreazioneinizio"))
                Url &= "&finddatacreazionefine=" & CodificaJs(Request("finddatacreazionefine"))
                Url &= "&findinviomail=" & CodificaJs(Request("findinviomail"))
                Url &= "&findstatopagamento=" & CodificaJs(Request("findstatopagamento"))
                Url &= "&findesitopagamento=" & CodificaJs(Request("findesitopagamento"))
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' A False result is turned into a named exception only so that the catch logs it. The caller
    ''' gets no signal that the unlock failed.
    ''' </summary>
    Private Sub SbloccaContatoreFatturaProforma()
        Try
            'sblocco la serie
            If FunzioniFattureProforma.SbloccaContatore(False, "SessionID") = False Then
                Throw New Exception("er_SbloccaContatoreProforma")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the text of the lock notice from three parts: the "element in use" phrase, the
    ''' description of the user holding the given session, and the security phrase, separated by
    ''' spaces. A missing dictionary key shows the key itself. An empty SessionID leaves out the
    ''' user name and leaves two spaces.
    ''' </summary>
    Private Sub GeneraWindowInformazioniRecordLock(ByVal SessionID As String)
        Try
            'window di informazioni
            Dim RecordLockWindow As New WebWindow.InfoWindow(Login, "WindowInformazioni")

            'Generazione della window di informazioni
            RecordLockWindow.Width = 300
            RecordLockWindow.Height = 120

            'recupero dal dictionary il titolo
            If Language.ContainsKey("attenzione") Then
                RecordLockWindow.Title = Language.Item("attenzione")
            Else
                RecordLockWindow.Title = "attenzione"
            End If

            'icona di informazione
            RecordLockWindow.Icon = WebWindow.InfoWindow.IconType.Information

            'recupero dal dictionary il messaggio
            If Language.ContainsKey("elementoinusodautente") Then
                RecordLockWindow.Message &= Language.Item("elementoinusodautente")
            Else
                RecordLockWindow.Message &= "elementoinusodautente"
            End If

            'aggiungo uno spazio
            RecordLockWindow.Message &= " "

            'utente che sta usando l'elemento
            If SessionID & "" <> "" Then
                RecordLockWindow.Message &= Utility.RecuperaInformazioniLogin(SessionID).DescrizioneUtente
            End If

            'aggiungo uno spazio
            RecordLockWindow.Message &= " "

            'recupero dal dictionary il messaggio
            If Language.ContainsKey("permotividisicurezza") Then
                RecordLockWindow.Message &= Language.Item("permotividisicurezza")
            Else
                RecordLockWindow.Message &= "permotividisicurezza"
            End If

            'aggiungo la window alla pagina
            Me.Controls.Add(RecordLockWindow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the row given by chiaveriga up. If chiaveriga is missing or not numeric, CInt throws.
    ''' On failure the catch reloads the invoice card with the "er_ordinarighe" message. On success
    ''' only the rows container (containerdatirighe) reloads, through page 9 with the
    ''' ordinarighefattura action. The flags (False, False, True) keep the invoice key and filters
    ''' but leave out tiporiga.
    ''' </summary>
    Private Sub OrdinaRigheSpostaInAlto()
        Try
            If Not FunzioniFattureProforma.OrdinaRigheSpostaInAltoProforma(CInt(Request("chiaveriga"))) Then
                Throw New Exception("er_OrdinaRigheSpostaInAlto")
            Else
                Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
                Dim Url As String

                Url = "app=" & CodificaJs(Request("app"))
                Url &= "&page=9"
                Url &= "&azione=ordinarighefattura"

                GeneraUrl(Url, False, False, True)

                ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("containerdatirighe")) & "','POST');"
                Me.Controls.Add(ScriptBlock)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_ordinarighe")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as OrdinaRigheSpostaInAlto, but moves the row down. The reload URL and the error
    ''' path are the same.
    ''' </summary>
    Private Sub OrdinaRigheSpostaInBasso()
        Try
            If Not FunzioniFattureProforma.OrdinaRigheSpostaInBassoProforma(CInt(Request("chiaveriga"))) Then
                Throw New Exception("er_OrdinaRigheSpostaInBasso")
            Else
                Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
                Dim Url As String

                Url = "app=" & CodificaJs(Request("app"))
                Url &= "&page=9"
                Url &= "&azione=ordinarighefattura"

                GeneraUrl(Url, False, False, True)

                ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("containerdatirighe")) & "','POST');"
                Me.Controls.Add(ScriptBlock)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_ordinarighe")
        End Try
    End Sub

    ''' <summary>
    ''' Opens page 3 of GestioneAllestimentiVendita in container1. It passes the common context and
    ''' tiporiga, but not the invoice key or filters, because the flags are (True, False, False).
    ''' </summary>
    Private Sub VaiSchedaAllestimento(ByVal Informazioni As String)
        Try
            Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String

            Url = "app=GestioneAllestimentiVendita"
            Url &= "&page=3"

            GeneraUrl(Url, True, False, False)

            ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptBlock)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens page 6 of GestioneOrdiniVendita in container1, with the same parameters as
    ''' VaiSchedaAllestimento.
    ''' </summary>
    Private Sub VaiSchedaOrdineVendita(ByVal Informazioni As String)
        Try
            Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String

            Url = "app=GestioneOrdiniVendita"
            Url &= "&page=6"

            GeneraUrl(Url, True, False, False)

            ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptBlock)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens page 6 of GestioneOfferteVendita in container1, with the same shared context and
    ''' tiporiga.
    ''' </summary>
    Private Sub VaiSchedaOffertaVendita(ByVal Informazioni As String)
        Try
            Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String

            Url = "app=GestioneOfferteVendita"
            Url &= "&page=6"

            GeneraUrl(Url, True, False, False)

            ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptBlock)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens page 6 of GestioneDDTTrasporto in container1, with the same shared context and
    ''' tiporiga.
    ''' </summary>
    Private Sub VaiSchedaDDTTrasporto(ByVal Informazioni As String)
        Try
            Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String

            Url = "app=GestioneDDTTrasporto"
            Url &= "&page=6"

            GeneraUrl(Url, True, False, False)

            ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptBlock)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the invoice card (page 9, caricatabella) in container1 and passes Informazioni as a
    ''' message code, for example "ok_revisionefattura" or "er_ordinarighe". If an explicit
    ''' ChiaveFattura is given, that key is appended and GeneraUrl runs without its invoice flag, so
    ''' the request's own key and filters are not added as well. Otherwise GeneraUrl adds the
    ''' request's key and filters.
    ''' </summary>
    Private Sub VaiSchedaFatturaProforma(ByVal Informazioni As String, Optional ByVal ChiaveFattura As String = "")
        Try
            Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String

            Url = "app=" & CodificaJs(Request("app"))
            Url &= "&page=9"
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & CodificaJs(Informazioni)

            If ChiaveFattura <> "" Then
                'parametri del chiamante
                Url &= "&chiavefattura=" & CodificaJs(ChiaveFattura)
                GeneraUrl(Url, True, False, False)
            Else
                'parametri del chiamante
                GeneraUrl(Url, True, False, True)
            End If

            'passo il parametro Tabs
            If (Request("tab") & "") = "allegati" Then
                Url &= "&tipodocumento=" & CodificaJs(Request("tipodocumento"))
                Url &= "&tipoimmagine=" & CodificaJs(Request("tipoimmagine"))
            ElseIf (Request("tab") & "") = "righe" OrElse (Request("tab") & "") = "vocidispesa" Then
                Url &= "&tiporiga=" & CodificaJs(Request("tiporiga"))
                ' Uses the same encodeURIComponent splice as GeneraUrl, so this Url must end up
                ' inside the single quotes of the AjaxExecute call below.
                Url &= "&dataconsegnarichiesta='+ encodeURIComponent('" & Utility.ValidateString(Request("dataconsegnarichiesta") & "", MatchType.SoloTestoNumeri) & "')+'"
                Url &= "&riferimenti='+ encodeURIComponent('" & Utility.ValidateString(Request("riferimenti") & "", MatchType.SoloTestoNumeri) & "')+'"
                Url &= "&datariferimenti='+ encodeURIComponent('" & Utility.ValidateString(Request("datariferimenti") & "", MatchType.SoloTestoNumeri) & "')+'"
            End If

            ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptBlock)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns to the search list (page 8) with a message code. The flags (True, False, False)
    ''' leave out the invoice key and the search filters.
    ''' </summary>
    Private Sub VaiRicercaFatturaProforma(ByVal Informazioni As String)
        Try
            Dim ScriptBlock As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String

            Url = "app=" & CodificaJs(Request("app"))
            Url &= "&page=8"
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & CodificaJs(Informazioni)

            'parametri del chiamante
            GeneraUrl(Url, True, False, False)

            ScriptBlock.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaJs(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptBlock)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Works on two databases, the company database and the archive, each with its own transaction.
    ''' The PDF is built after both transactions have started. It is archived only if the result is
    ''' not blank, and the archive step counts as failed when it returns 0 or less. The header is
    ''' then revised with the value 1. Every failure rolls back whatever is still open and shows the
    ''' card with "er_revisionefattura".
    ''' </summary>
    Private Sub RevisioneFattura()

        Dim Connessione As New Odbc.OdbcConnection
        Dim TransazioneSQL As OdbcTransaction = Nothing

        Dim ConnessioneArchivio As New OdbcConnection
        Dim TransazioneArchivioSQL As OdbcTransaction = Nothing

        Try

            'imposto le proprieta della connessione
            Connessione.ConnectionString = Login.DBAziendaString
            'apro la connessione
            Connessione.Open()
            'avvio una transazione
            TransazioneSQL = Connessione.BeginTransaction

            'imposto le proprieta della connessione
            ConnessioneArchivio.ConnectionString = Login.DBArchivioString
            'apro la connessione
            ConnessioneArchivio.Open()
            'avvio una transazione
            TransazioneArchivioSQL = ConnessioneArchivio.BeginTransaction

            'creo il pdf della fattura 
            Dim DocumentoPDF As String = GeneraPdfFattura()

            If (DocumentoPDF & "").Trim <> "" Then
                ' The PDF text is decrypted with Utility.DecryptData before it is archived. The
                ' archive write uses both connections, so it is committed or rolled back together
                ' with the header revision.
                If FunzioniFattureProforma.ArchiviaDocFatturaProforma(Connessione, TransazioneSQL, ConnessioneArchivio, TransazioneArchivioSQL, Request("chiavefattura"), Utility.DecryptData(DocumentoPDF), False, False, "") <= 0 Then
                    Throw New Exception("er_ArchiviaDocFatturaProforma")
                End If
            End If

            If FunzioniFattureProforma.RevisioneTestataFatturaProforma(Connessione, TransazioneSQL, Request("chiavefattura"), 1) = False Then
                Throw New Exception("Er_RevisioneTestataFatturaProforma_" & Request("chiavefattura"))
            End If

            'eseguo il commit della transazione:
            TransazioneSQL.Commit()
            ' Clearing the reference stops the catch block from calling Rollback on a transaction
            ' that has already committed. If the archive commit below throws, only the archive
            ' transaction is rolled back, and the company changes stay committed.
            TransazioneSQL = Nothing
            'eseguo la close della connessione:
            Connessione.Close()

            'se previsto eseguo il commit delle altre connessioni:
            TransazioneArchivioSQL.Commit()
            'se previsto eseguo la close delle altre connessioni:
            ConnessioneArchivio.Close()

            ' Reached only after both commits, so the success message follows a completed
            ' revision.
            VaiSchedaFatturaProforma("ok_revisionefattura")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'eseguo la rollback della transazione
            If Not TransazioneSQL Is Nothing Then
                TransazioneSQL.Rollback()
            End If

            'se previsto eseguo la rollback della transazioni delle altre connessioni:
            If Not TransazioneArchivioSQL Is Nothing Then
                TransazioneArchivioSQL.Rollback()
            End If
            VaiSchedaFatturaProforma("er_revisionefattura")
        Finally
            ' Closes any connection still open on every path, for example after a failure before
            ' the commits, where the catch rolled back but did not close.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If

            If ConnessioneArchivio.State <> ConnectionState.Closed Then
                ConnessioneArchivio.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' First step of the revision. ImpostaModalitaFattureProforma fills the RecordLock object
    ''' passed to it for the "modifica" mode. If another session holds the lock, the information
    ''' window is shown. If the current session holds the lock, or no lock exists, the user is asked
    ''' to confirm.
    ''' </summary>
    Private Sub GeneraWindowRevisioneOrdine()
        Try
            Dim RecordLock As New RecordLock
            Dim Modalita As ModalitaScheda

            'IMPOSTO LA MODALITA SCHEDA IN CUI VOGLIO VISUALIZZARE LA FINESTRA 
            Modalita = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request("chiavefattura"), RecordLock, "modifica")

            ' A lock held by the current session (UserCode equal to Login.SessionID) does not
            ' block the user, so a user can continue on an element they locked themselves.
            If RecordLock.isLock AndAlso Not (RecordLock.UserCode = Login.SessionID) Then
                'se l elemento e bloccato e l'utente corrente e diverso dall utente in uso esco 
                GeneraWindowInformazioniRecordLock(RecordLock.UserCode)
            Else
                'window di conferma
                Dim RevisioneOrdineWindow As New WebWindow.QuestionWindow(Login, "windowrevisioneordine")
                Dim Url As String

                'Generazione della window di conferma
                RevisioneOrdineWindow.Width = 300
                RevisioneOrdineWindow.Height = 100

                'recupero dal dictionary il titolo
                If Language.ContainsKey("crearevisione") Then
                    RevisioneOrdineWindow.Title = Language.Item("crearevisione")
                Else
                    RevisioneOrdineWindow.Title = "crearevisione"
                End If

                'recupero dal dictionary il messaggio
                If Language.ContainsKey("domandacrearevisione") Then
                    RevisioneOrdineWindow.Message &= Language.Item("domandacrearevisione")
                Else
                    RevisioneOrdineWindow.Message &= "domandacrearevisione"
                End If


                ' Rebuilds the current app, page and action, so that Yes repeats this same
                ' request. The flags (True, True, True) also carry the in-transit fields, the
                ' invoice key and the filters.
                Url = "app=" & CodificaJs(Request("app"))
                Url &= "&page=" & CodificaJs(Request("page"))
                Url &= "&azione=" & CodificaJs(Request("azione"))

                Call GeneraUrl(Url, True, True, True)

                ' The repeated request differs from the first only by confermato=true, and its
                ' response goes to container2. The encodeURIComponent fragments inside Url depend
                ' on the single quotes that wrap it here.
                RevisioneOrdineWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true" & "','" & CodificaJs(Request("container2")) & "','POST');"

                'aggiungo la window alla pagina
                Me.Controls.Add(RevisioneOrdineWindow)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
