Imports System.Data.Odbc
Imports TelnoVan
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class FunzioniMagazzino

   
    ''' <summary>
    ''' notifica agli utenti in elenco nel parametro UTENTINOTIFICAPARZIALI il set di quantità prelevata parzialmente in fase d ipreparazione dell'allestimento
    ''' </summary>
    ''' <param name="DBdata">DB</param>
    ''' <param name="DBdataTran">transazine per i dati</param>
    ''' <param name="HashParziali">Hashtable con i dati da segnalare; legge array: chiave HashTable=riga; codicearticolo;gestioneseriale, valore=;qta;quantita prelevata precedentemente</param>
    ''' <param name="ChiaveAllestimento">chiave allestimento</param>
    ''' <param name="ListaParametri">Parametri per notifiche</param>
    ''' <remarks>PARZIALIALL_INVIAMAIL/UTENTINOTIFICAPARZIALI</remarks>
    Private Function InviaNotificaParzialiAllestiemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal HashParziali As Hashtable, ByVal ChiaveAllestimento As Integer, ByVal ListaParametri As Generic.Dictionary(Of String, String)) As Boolean
        Try
            Dim FunzioniVendite As New FunzioniAllestimentiVendita(Login)
            Dim FunzioniPegaso As New FunzioniPegasoWeb(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim DirectoryLingua As String = Login.Lingua
            Dim RootPath As String = Login.RootPath + "\PWNET\Applications\GestioneMagazzino\Dictionary"
            Dim DictApplicazione As New Generic.Dictionary(Of String, String)
            DictApplicazione = Utility.GetDictionary(DirectoryLingua, RootPath, "application")

            Dim Testata As FunzioniAllestimentiVendita.TestataAllestimentoVendita = FunzioniVendite.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)
            ' A key of zero or less means no header was read. Throwing here logs the error and
            ' returns False before any notification is inserted.
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)
            Dim CodiceArticolo As String = "", Titolo As String = "", Intestazione As String = ""
            Dim QtaPre As Decimal = 0, QtaDaPre As Decimal = 0
            Dim DefInvia As FunzioniPegasoWeb.SendMail = FunzioniPegasoWeb.SendMail.NonInviare
            ' Mail is sent only when the parameter exists and parses as True. Text other than True
            ' or False makes Boolean.Parse throw, and the function returns False.
            If ListaParametri.ContainsKey("PARZIALIALL_INVIAMAIL") AndAlso Boolean.Parse(ListaParametri.Item("PARZIALIALL_INVIAMAIL")) Then
                DefInvia = FunzioniPegasoWeb.SendMail.DaInviare
            End If

            If DictApplicazione.ContainsKey("titolonotificaparziali") Then
                Titolo = DictApplicazione.Item("titolonotificaparziali")
            Else
                Titolo = "titolonotificaparziali"
            End If

            If DictApplicazione.ContainsKey("intestatazioninotificaparziali") Then
                Intestazione = DictApplicazione.Item("intestatazioninotificaparziali").Replace("%NUMEROALLESTIMENTO%", Testata.NumeroAllestimento)
            Else
                Intestazione = Testata.NumeroAllestimento
            End If
            ' The text is HTML. The header ends with two line breaks, and each row ends with one.
            Intestazione += "<BR><BR>"

            'legge array di dati.... chiave HashTable=riga; codicearticolo, valore=qta;quantita prelevata precedentemente
            For Each Dichiarazione As DictionaryEntry In HashParziali
                CodiceArticolo = Dichiarazione.Key
                ' The value is "first;second", for example "5;3", which gives QtaPre 5 and
                ' QtaDaPre 3. A value without ";" makes index (1) throw, so the function logs and
                ' returns False.
                QtaPre = CDec(Dichiarazione.Value.Split(";")(0))
                QtaDaPre = CDec(Dichiarazione.Value.Split(";")(1))
                If DictApplicazione.ContainsKey("rigasegnalazioneparzialiallestimento") Then
                    Intestazione += DictApplicazione.Item("rigasegnalazioneparzialiallestimento").Replace("%CODICEPRODOTTO%", CodiceArticolo).Replace("%QTA%", Math.Round(QtaPre, 2)).Replace("%QTAPRE%", Math.Round(QtaDaPre, 2))
                Else
                    ' This fallback prints the second value over the first. For "5;3" on item ART1
                    ' it gives "ART1 3/5".
                    Intestazione += CodiceArticolo & " " & QtaDaPre & "/" & QtaPre
                End If
                Intestazione += "<BR>"
            Next

            'inserisco notifica per gli utenti in elenco di segnalazione...
            If ListaParametri.ContainsKey("UTENTINOTIFICAPARZIALI") AndAlso (ListaParametri.Item("UTENTINOTIFICAPARZIALI") & "").Trim <> "" Then
                Dim DestMittente As String() = ListaParametri.Item("UTENTINOTIFICAPARZIALI").Split(",")
                For Each MittenteNotifica As String In DestMittente
                    ' The first insert that returns zero or less throws. The remaining users are
                    ' skipped and the function returns False.
                    If FunzioniPegaso.InserisciNotifica(Titolo, Intestazione, MittenteNotifica, Date.Now, CStr(Testata.Chiave), Login.ApplicazioneDelTab, "", DefInvia, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_parziale")
                Next
            End If

            ' An empty HashParziali still notifies the users with the header text only.
            Return True
        Catch ex As Exception
            ' Errors never propagate, so callers must check the returned Boolean. The transaction
            ' is not rolled back here.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' conferma lista di movimentazione dell'ordine di prelevamento allestimento... imposta lo Stato Lista=InApertura e Sospesa=N
    ''' </summary>
    ''' <param name="DBdataRead">db per letture</param>
    ''' <param name="DBdata">db</param>
    ''' <param name="DBdataTran">transazione per scrittura</param>
    ''' <param name="ObjLista">Lista di prelievo da Chiudere</param>
    ''' <param name="ListaRighe">Se presente, solo queste righe saranno evase</param>
    Public Function ConfermaListaMovimentazione_OrdPrz(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjLista As ListaMovimentazione, ByVal ListaRighe As ArrayList) As Boolean
        Try
            ' A failure is logged and returned as False, not rethrown.
            If Not SettaAvanzPrelievo_OrdPrz(DBdataRead, DBdata, DBdataTran, ObjLista, ListaRighe, AvanzPrelievo.ListaConfermata, StatoListaMovimentazione.InApertura) Then Throw New Exception("er_SettaAvanzPrelievo_OrdPrz_" & ObjLista.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
