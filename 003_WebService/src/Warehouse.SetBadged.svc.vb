' Records a guest's badge swipe in the guest access register as either an entry or an exit, inside
' one transaction. setBadged first resolves the web user, so Login gets the user's code, language
' and group. It then loads the localized messages and looks up the badge, the optional
' registration site and the guest. Today's register row decides the action: an open row gets its
' exit time; otherwise a new entry row is inserted and a guest label may be printed. Every write,
' label printing included, goes through MyConnInsert and MyTrans and is committed only at the end,
' while any exception rolls back and returns the error result.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports PWReport
Imports TelnoVanWS.Warehouse
Imports GestioneOrdiniProduzione

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse

    Public Function setBadged(ByVal Badge As TelnoVanWS.Warehouse.Badge) As TelnoVanWS.Warehouse.BadgeResult Implements TelnoVanWS.Warehouse.IWarehouse.setBadged
        Dim MyConn As New OdbcConnection
        Dim MyConnAzienda As New OdbcConnection
        ' Reads use MyConn (main database) and MyConnAzienda (company database); MyConnInsert
        ' opens a second company connection only to carry the transaction.
        Dim MyConnInsert As New OdbcConnection
        Dim MyTrans As OdbcTransaction = Nothing

        Dim _Result As New BadgeResult
        Dim _ResultError As New BadgeResult
        ' _ResultError is what every failure returns. Its Message is filled only once the
        ' dictionary is loaded, so an earlier failure returns it without that text.
        _ResultError.Success = False

        Try
            Dim _FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)

            MyConn.ConnectionString = Login.DBString
            MyConn.Open()

            MyConnAzienda.ConnectionString = Login.DBAziendaString
            MyConnAzienda.Open()

            MyConnInsert.ConnectionString = Login.DBAziendaString
            MyConnInsert.Open()

            ' The transaction starts before any lookup so all later writes share it. A failure
            ' before this point leaves MyTrans Nothing, and the catch skips the rollback.
            MyTrans = MyConnInsert.BeginTransaction

            Dim ParametriBadge As Dictionary(Of String, String)

            ' ParametriBadge is read with the Utility instance that exists before Login is
            ' updated. It later decides label printing.
            ParametriBadge = Utility.GetParameters(MyConn, "GestioneAccessiHR", "", True)

            Dim UtenteLogin As PWKernel.FunzioniPegasoWeb.StrutturaUtente
            UtenteLogin = _FunzioniPegasoWeb.RecuperaUtenteDaUserName(MyConn, Badge.UserName)

            Dim Aziende As Hashtable = _FunzioniPegasoWeb.RecuperaAccessiUtente(MyConn, UtenteLogin.Codice)
            ' The group is the first comma-separated entry for the current company, e.g. "G1,G2"
            ' gives "G1". Without access to Login.Azienda, Login.Gruppo keeps its earlier value.
            If Aziende.ContainsKey(Login.Azienda) Then
                Login.Gruppo = Aziende(Login.Azienda).split(",")(0)
            End If

            Login.Utente = UtenteLogin.Codice
            Login.Lingua = UtenteLogin.Lingua

            ' Utility is rebuilt only after Login carries the user's code, language and group, and
            ' every later Utility call uses this new instance.
            Utility = New TelnoVan.TelnoVan(Login)

            Dim Dictionary As Dictionary(Of String, String)
            Dictionary = Utility.GetDictionary(Login.Lingua, Login.RootPath & "/PWNET/Applications/GestioneAccessiHR/Dictionary", "application")

            ' A missing translation falls back to the key itself; all result messages follow this
            ' pattern.
            _ResultError.Message = If(Dictionary.ContainsKey("erroreregistrazionedatirilevazione"), Dictionary("erroreregistrazionedatirilevazione"), "erroreregistrazionedatirilevazione")

            Dim AnagraficaBadgeOspite As PWKernel.FunzioniGestioneAccessiHR.AnagraficaBadgeOspite = FunzioniGestioneAccessiHR.PrelevaAnagraficaBadgeOspite(MyConnAzienda, Badge.Badge)
            ' A blank badge code means the badge is not registered; a badge with no guest attached
            ' is rejected too.
            If Trim(AnagraficaBadgeOspite.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaBadgeOspite_" & Badge.Badge)
            If Trim(AnagraficaBadgeOspite.CodiceOspite) = "" Then Throw New Exception("er_CodiceOspite_vuoto_" & Badge.Badge)

            'verificare se la sede è uguale a quella camprecontrollo
            Dim ParametriFunzioniGestioneAccessiHR As Dictionary(Of String, String)
            ParametriFunzioniGestioneAccessiHR = Utility.GetFunctions(MyConn, "GestioneAccessiHR", "", True, False)

            Dim SedeAccesso As New PWKernel.FunzioniGestioneAccessiHR.SedeAccesso
            ' SEDE_REGISTRAZIONE is optional. When it is missing or blank, register rows get a
            ' blank site code. A configured site that cannot be found fails the call.
            If ParametriFunzioniGestioneAccessiHR.ContainsKey("SEDE_REGISTRAZIONE") AndAlso Trim(ParametriFunzioniGestioneAccessiHR("SEDE_REGISTRAZIONE")) <> "" Then
                SedeAccesso = FunzioniGestioneAccessiHR.RecuperaSedeAccesso(MyConnAzienda, ParametriFunzioniGestioneAccessiHR("SEDE_REGISTRAZIONE"))
                If Trim(SedeAccesso.Codice) = "" Then
                    Throw New Exception("er_RecuperaSedeAccesso_" & ParametriFunzioniGestioneAccessiHR("SEDE_REGISTRAZIONE"))
                End If
            End If

            'recuperare codice ospite
            Dim AnagraficaOspite As PWKernel.FunzioniGestioneAccessiHR.AnagraficaOspite = FunzioniGestioneAccessiHR.PrelevaAnagraficaOspite(MyConnAzienda, AnagraficaBadgeOspite.CodiceOspite)
            If Trim(AnagraficaOspite.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaOspite_" & AnagraficaBadgeOspite.CodiceOspite)

            'verificare accesso per far uscire o far entrare
            'verificare se esiste registro in data di oggi
            'se esiste e non c'è data uscita, modificare il registro con data uscita
            'se esiste e c'è data uscita, aggiungere nuovo registro ingresso
            'se non esiste, aggiungere nuovo registro

            Dim RegistroAccessiOspiti As PWKernel.FunzioniGestioneAccessiHR.RegistroAccessiOspiti = FunzioniGestioneAccessiHR.RecuperaRegOspitiDaCodiceDataIngresso(MyConnAzienda, AnagraficaBadgeOspite.CodiceOspite, DateTime.Now)

            ' A key above zero means a register row already exists for this guest today.
            If RegistroAccessiOspiti.Chiave > 0 Then
                ' An open row with no exit yet is closed now. A row that is already closed leads
                ' to a fresh entry in the Else branch.
                If RegistroAccessiOspiti.DataUscita = Nothing Then
                    ' An entry time later than now would put the exit before the entry, so the
                    ' swipe is refused.
                    If RegistroAccessiOspiti.DataIngresso > DateTime.Now Then
                        Throw New Exception("er_DataUscita_NonValida")
                    End If
                    'modifica registro con data uscita e ore
                    If Not FunzioniGestioneAccessiHR.ModificaAccessoRegistroOspiti(MyConnInsert, MyTrans, RegistroAccessiOspiti.Chiave, RegistroAccessiOspiti.CodiceBadge, RegistroAccessiOspiti.CodiceOspite, RegistroAccessiOspiti.CodiceDispositivoIngresso, RegistroAccessiOspiti.CodiceDispositivoUscita, RegistroAccessiOspiti.DataIngresso, DateTime.Now, Trim(SedeAccesso.Codice)) Then
                        'errore durante la registrazione dei dati
                        Throw New Exception("er_ModificaAccessoRegistroOspiti_" & RegistroAccessiOspiti.Chiave)
                    End If
                    'uscita effettuata
                    _Result.Message = If(Dictionary.ContainsKey("uscitaeffettuata"), Dictionary("uscitaeffettuata"), "uscitaeffettuata")
                    Dim valido As DateTime
                    Dim validoLetto As Boolean = DateTime.TryParseExact(AnagraficaOspite.ValiditaA, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo(), System.Globalization.DateTimeStyles.None, valido)

                    ' The return-badge notice appears only when the guest has a personal badge
                    ' code and its validity end, parsed as yyyyMMdd text, has passed. Blank or
                    ' unparsable validity never triggers it.
                    If (Trim(AnagraficaOspite.CodiceBadge) <> "" AndAlso validoLetto AndAlso valido <= DateTime.Now) Then
                        _Result.MessageReturnBadge = If(Dictionary.ContainsKey("riconsegnabadge"), Dictionary("riconsegnabadge"), "riconsegnabadge")
                    End If

                Else
                    ' Entry rows leave both device codes blank and the exit time Nothing; a key of
                    ' zero or less is a failed insert.
                    Dim Chiave As Integer = FunzioniGestioneAccessiHR.InserisciAccessoRegistroOspiti(MyConnInsert, MyTrans, AnagraficaBadgeOspite.Codice, AnagraficaBadgeOspite.CodiceOspite, "", "", DateTime.Now, Nothing, Trim(SedeAccesso.Codice))
                    If Chiave <= 0 Then
                        'errore durante la registrazione dei dati
                        Throw New Exception("er_InserisciAccessoRegistroOspiti_" & AnagraficaBadgeOspite.Codice & "_" & AnagraficaBadgeOspite.CodiceOspite)
                    End If
                    'ingresso effettuato
                    _Result.Message = If(Dictionary.ContainsKey("ingressoeffettuato"), Dictionary("ingressoeffettuato"), "ingressoeffettuato")

                    Dim StampaEtichetteOspite As Boolean
                    StampaEtichetteOspite = False

                    ' Labels print only for guests without a personal badge code and only when
                    ' STAMPAETICHETTAOSPITE is set. Boolean.Parse accepts only True or False text;
                    ' anything else throws and undoes the entry.
                    If (Trim(AnagraficaOspite.CodiceBadge) = "" AndAlso ParametriBadge.ContainsKey("STAMPAETICHETTAOSPITE") AndAlso Trim(ParametriBadge("STAMPAETICHETTAOSPITE")) <> "") Then
                        StampaEtichetteOspite = Boolean.Parse(ParametriBadge("STAMPAETICHETTAOSPITE"))
                    End If

                    If (StampaEtichetteOspite = True) Then

                        Dim _FunzioniPegasoReport As New PWReport.PWReport(Login, New Dictionary(Of String, String), ParametriBadge)
                        ' Printing uses the same transaction, so a failed print also rolls back
                        ' the register insert.
                        If Not _FunzioniPegasoReport.StampaEtichettaOspite(MyConnAzienda, MyConnInsert, MyTrans, AnagraficaOspite, ParametriBadge, Badge.UserName) Then
                            'errore durante la stampa 
                            Throw New Exception("er_StampaEtichettaOspite_" & AnagraficaOspite.Codice)
                        End If
                    End If
                End If
            Else
                ' With no row today, the same entry and label steps as for a closed row apply.
                Dim Chiave As Integer = FunzioniGestioneAccessiHR.InserisciAccessoRegistroOspiti(MyConnInsert, MyTrans, AnagraficaBadgeOspite.Codice, AnagraficaBadgeOspite.CodiceOspite, "", "", DateTime.Now, Nothing, Trim(SedeAccesso.Codice))
                If Chiave <= 0 Then
                    'errore durante la registrazione dei dati
                    Throw New Exception("er_InserisciAccessoRegistroOspiti_" & AnagraficaBadgeOspite.Codice & "_" & AnagraficaBadgeOspite.CodiceOspite)
                End If
                'ingresso effettuato
                _Result.Message = If(Dictionary.ContainsKey("ingressoeffettuato"), Dictionary("ingressoeffettuato"), "ingressoeffettuato")

                Dim StampaEtichetteOspite As Boolean
                StampaEtichetteOspite = False

                If (Trim(AnagraficaOspite.CodiceBadge) = "" AndAlso ParametriBadge.ContainsKey("STAMPAETICHETTAOSPITE") AndAlso Trim(ParametriBadge("STAMPAETICHETTAOSPITE")) <> "") Then
                    StampaEtichetteOspite = Boolean.Parse(ParametriBadge("STAMPAETICHETTAOSPITE"))
                End If

                If (StampaEtichetteOspite = True) Then

                    Dim _FunzioniPegasoReport As New PWReport.PWReport(Login, New Dictionary(Of String, String), ParametriBadge)
                    If Not _FunzioniPegasoReport.StampaEtichettaOspite(MyConnAzienda, MyConnInsert, MyTrans, AnagraficaOspite, ParametriBadge, Badge.UserName) Then
                        'errore durante la stampa 
                        Throw New Exception("er_StampaEtichettaOspite_" & AnagraficaOspite.Codice)
                    End If
                End If
            End If


            _Result.Success = True

            ' Code, name and surname are HTML-encoded before the markup is added, so the caller
            ' can render VisitorData as HTML.
            _Result.VisitorData = System.Net.WebUtility.HtmlEncode(AnagraficaOspite.Codice) & " - <b>" & System.Net.WebUtility.HtmlEncode(AnagraficaOspite.Nome) & " " & System.Net.WebUtility.HtmlEncode(AnagraficaOspite.Cognome) & "</b>"
            _Result.DateBadge = DateTime.Now.ToString("dd/MM/yyyy HH:mm")

            ' Commit happens only after every write has succeeded and the result is filled in.
            MyTrans.Commit()

            MyConnInsert.Close()

            MyConnAzienda.Close()

            MyConn.Close()

            Return _Result

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")

            If MyTrans IsNot Nothing Then
                MyTrans.Rollback()
            End If

            Return _ResultError
        Finally
            ' These checks close whatever is still open, covering failures that skipped the close
            ' calls above.
            If MyConnInsert.State <> ConnectionState.Closed Then MyConnInsert.Close()
            If MyConnAzienda.State <> ConnectionState.Closed Then MyConnAzienda.Close()
            If MyConn.State <> ConnectionState.Closed Then MyConn.Close()
        End Try
    End Function

End Class
