' Manages the references attached to transport DDT rows and runs the movement-block checks that
' DDT actions need. CalcolaReferenzeRiga works out references for a product from the element's
' registry type. It writes them onto a row, together with the notes flagged for the DDT. The
' EliminaReferenz* overloads remove rows from dt_ddttra_rows_ref in three layers: an outer one
' opens a connection from Login.DBAziendaString, a middle one starts a transaction on the caller's
' connection, and the innermost deletes inside the given transaction. ControllaBlocchi builds a
' Hashtable of per-level sub-tables keyed by TipoBloccoMov, which ControllaBlocchi_Elemento fills
' in place, and every failure is logged and reported as False or as an Errore entry.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTTrasporto

    ''' <summary>
    ''' Runs inside the caller's connection and transaction and commits nothing itself. Any failing
    ''' step throws into the catch, which logs and returns False, so rolling back is left to the
    ''' caller. The registry record is loaded with address retrieval set to NonRecuperare and every
    ''' extra flag False, because only Codice and Tipo are used here.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Try
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi
            Dim Tipo As FunzioniProdotti.TipoReferenza
            Dim ListaReferenze As ArrayList
            'inserisce le referenze (sottocontatti) del prodotto in questione
            AnagraficaElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An empty or missing Codice means the element was not found; for CodiceElemento "C01"
            ' the message becomes "er_PrelevaAnagraficaElementi_C01".
            If (AnagraficaElemento.Codice Is Nothing OrElse AnagraficaElemento.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)
            ' Maps the element's registry type text onto the reference kind that CalcolaReferenza
            ' expects.
            Select Case AnagraficaElemento.Tipo
                Case "CLIENTE"
                    Tipo = (FunzioniProdotti.TipoReferenza.Cliente)
                Case "FORNITORE"
                    Tipo = (FunzioniProdotti.TipoReferenza.Fornitore)
                Case "ASSOCIAZIONE"
                    Tipo = (FunzioniProdotti.TipoReferenza.Associazione)
            End Select
            ' References are calculated for the product against this element and kind, as valid at
            ' DataValidita.
            ListaReferenze = FunzioniProdotti.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, AnagraficaElemento, Tipo, DataValidita)
            Dim Referenza As FunzioniProdotti.ReferenzaProdotto
            For Each Referenza In ListaReferenze
                ' Writes the reference code, description, labels and extra description onto the
                ' DDT row; a False result aborts with the row key in the message.
                If Not (InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveDDT, ChiaveRigaDDT, Referenza.CodiceReferenzaProdotto, Referenza.DescrizioneReferenzaProdotto, Referenza.Etichette, Referenza.DescrizioneAggiuntiva)) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaDDT)
                Dim ListaNote As ArrayList
                Dim Nota As FunzioniProdotti.NoteReferenzaProdotto
                ' Nothing signals a failed lookup and aborts the whole calculation, while an empty
                ' list simply adds no notes.
                ListaNote = FunzioniProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, Referenza.Chiave)
                If (ListaNote Is Nothing) Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)
                For Each Nota In ListaNote
                    If (Nota.RiportaSuDDTTrasporto) Then
                        'inserisco la nota associata a livello di referenza, solo se è specificato il riporto su DDT
                        If Not (InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, Nota.Nota, (Nota.TipoNota), False, False)) Then Throw New Exception("er_InserisciNotaRigaDDT_" & Nota.Chiave)
                    End If
                Next
                Exit For
            Next
            Return True
        Catch Err As Exception
            ' The logged error carries the current user from Login, and its text embeds the key
            ' that failed.
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone entry point: opens its own connection and wraps the delete in a new transaction,
    ''' committing only when the innermost overload reports success.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByVal ChiaveRigaDDT As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If Not (EliminaReferenzeRiga(DBAzienda, DBAziendaTran, ChiaveRigaDDT)) Then Throw New Exception("er_EliminaReferenzeRiga")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch Err As Exception
            ' The transaction is still Nothing when Open or BeginTransaction failed, so a rollback
            ' is attempted only once a transaction exists.
            If Not (DBAziendaTran Is Nothing) Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path too, since only the success path closed it
            ' already.
            If (DBAzienda.State <> ConnectionState.Closed) Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that hold an open connection but no transaction: one is started and committed
    ''' here, and the connection is left open.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaDDT As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not (EliminaReferenzeRiga(DBdata, DBdataTran, ChiaveRigaDDT)) Then Throw New Exception("er_EliminaReferenzeRiga")
            DBdataTran.Commit()
            Return True
        Catch Err As Exception
            If Not (DBdataTran Is Nothing) Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every reference row of one DDT row by filtering on CHIAVERIGADDT; for row key 15 the
    ''' condition is "CHIAVERIGADDT=15". Only a negative count from DeleteRecord counts as failure,
    ''' so a row with no references still returns True.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As Boolean
        Try
            Dim ListaCampi As New Specialized.StringCollection
            ListaCampi.Add("CHIAVERIGADDT=" & ChiaveRigaDDT)
            If (Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddttra_rows_ref", ListaCampi) < 0) Then Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaDDT)
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same three-layer structure as EliminaReferenzeRiga, but removes a single reference through
    ''' its own key.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If Not (EliminaReferenzaRiga(DBAzienda, DBAziendaTran, ChiaveReferenza)) Then Throw New Exception("er_EliminaReferenzaRiga")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch Err As Exception
            If Not (DBAziendaTran Is Nothing) Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If (DBAzienda.State <> ConnectionState.Closed) Then DBAzienda.Close()
        End Try
    End Function
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not (EliminaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza)) Then Throw New Exception("er_EliminaReferenzaRiga")
            DBdataTran.Commit()
            Return True
        Catch Err As Exception
            If Not (DBdataTran Is Nothing) Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters on CHIAVE, so ChiaveReferenza 7 becomes "CHIAVE=7" and targets one reference row;
    ''' deleting zero rows still counts as success.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            Dim ListaCampi As New Specialized.StringCollection
            ListaCampi.Add("CHIAVE=" & ChiaveReferenza)
            If (Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddttra_rows_ref", ListaCampi) < 0) Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and runs the checks with no transaction. If the connection cannot be
    ''' opened, the empty Hashtable created up front is returned, holding none of the TipoBloccoMov
    ''' keys.
    ''' </summary>
    Public Function ControllaBlocchi(ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveRiga As String, ByVal ListaChiaviRighe As String, ByVal ChiaveTestataDDT As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim DBAzienda As New OdbcConnection
        Dim hashControlli As New Hashtable
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBAziendaTran As OdbcTransaction = Nothing
            hashControlli = ControllaBlocchi(DBAzienda, DBAziendaTran, Azione, Elemento, Prodotto, ChiaveRiga, ListaChiaviRighe, ChiaveTestataDDT, ReqTipoRiga)
            DBAzienda.Close()
            Return hashControlli
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return hashControlli
        Finally
            If (DBAzienda.State <> ConnectionState.Closed) Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveRiga As String, ByVal ListaChiaviRighe As String, ByVal ChiaveTestataDDT As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim hashControlli As New Hashtable
        Try
            hashControlli = ControllaBlocchi(DBData, Nothing, Azione, Elemento, Prodotto, ChiaveRiga, ListaChiaviRighe, ChiaveTestataDDT, ReqTipoRiga)
            Return hashControlli
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return hashControlli
        End Try
    End Function
    ''' <summary>
    ''' Dispatches on the lowercase action name, and an action not listed returns four empty
    ''' sub-tables, meaning no blocks. Each TipoBloccoMov level gets its own inner Hashtable before
    ''' any check runs, because ControllaBlocchi_Elemento reads those entries and fills them in
    ''' place.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveRiga As String, ByVal ListaChiaviRighe As String, ByVal ChiaveTestataDDT As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim hashControlli As New Hashtable
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            'inserimento nella tabella hash della gerarchia degli errori
            hashControlli.Add(TipoBloccoMov.BloccoWarning, New Hashtable)
            hashControlli.Add(TipoBloccoMov.BloccoBack, New Hashtable)
            hashControlli.Add(TipoBloccoMov.BloccoMov, New Hashtable)
            hashControlli.Add(TipoBloccoMov.Errore, New Hashtable)
            Select Case Azione
                Case "nuoverigheddtintransito"
                    'controllo sull'elemento passato come parametro
                    ControllaBlocchi_Elemento(DBData, DBDataTran, hashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra, PosizioneRiga.Transito, Elemento, 0, 0)
                Case "trasformarigheddtintransito", "aggiungirigheintransitoaddt"
                    'controllo sull'elemento passato come parametro
                    ControllaBlocchi_Elemento(DBData, DBDataTran, hashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra, PosizioneRiga.Transito, Elemento, 0, 0)
                    ' The product check runs only when the element produced no BloccoMov entry and
                    ' no Errore entry, so a hard block on the element stops further checks.
                    If (hashControlli(TipoBloccoMov.BloccoMov).Count = 0 AndAlso hashControlli(TipoBloccoMov.Errore).Count = 0) Then
                        'controllo sui prodotti delle righe passate come parametro
                        ControllaBlocchi_ProdottoRigheDDTTrasporto(DBData, DBDataTran, hashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra, PosizioneRiga.Transito, "", 0, ListaChiaviRighe, 0)
                    End If
                Case "inseriscirigaddtintransito"
                    Dim TipoRiga As TipoRigaCicloAttivo
                    ' ReqTipoRiga carries the numeric value of the row type: "1" becomes the
                    ' TipoRigaCicloAttivo member whose value is 1. A non-numeric string throws and
                    ' ends in the error result. When blank, TipoRiga keeps the enum's zero value.
                    If (Trim(ReqTipoRiga) <> "") Then TipoRiga = CType(ReqTipoRiga, TipoRigaCicloAttivo)
                    'controllo sul prodotto, se il tipo è articolo
                    If (TipoRiga = TipoRigaCicloAttivo.Articolo) Then ControllaBlocchi_ProdottoRigheDDTTrasporto(DBData, DBDataTran, hashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra, PosizioneRiga.Transito, Prodotto, 0, "", 0)
                ' For rows added to an existing DDT the element comes from the header: Elemento is
                ' passed empty and ChiaveTestataDDT selects the header to read.
                Case "inseriscirigaddt"
                    'controllo sull'elemento ottenuto dalla testata associata
                    ControllaBlocchi_Elemento(DBData, DBDataTran, hashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT)
                    If (hashControlli(TipoBloccoMov.BloccoMov).Count = 0 AndAlso hashControlli(TipoBloccoMov.Errore).Count = 0) Then
                        Dim TipoRiga As TipoRigaCicloAttivo
                        ' Unlike the in-transit case, the value is compared to "" without trimming
                        ' first.
                        If (ReqTipoRiga <> "") Then TipoRiga = CType(ReqTipoRiga, TipoRigaCicloAttivo)
                        'controllo sul prodotto, se il tipo è articolo
                        If (TipoRiga = TipoRigaCicloAttivo.Articolo) Then ControllaBlocchi_ProdottoRigheDDTTrasporto(DBData, DBDataTran, hashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.DDTTra, PosizioneRiga.Testata, Prodotto, 0, "", 0)
                    End If
            End Select
            Return hashControlli
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' On failure the whole result is replaced by a table holding only an Errore entry: an
            ' ArrayList with one ResultBlk whose message is "er_controllablocchi". The other
            ' levels are absent from it.
            hashControlli = New Hashtable
            Dim DatiRiservati As New ResultBlk
            DatiRiservati.Messaggi = "er_controllablocchi"
            Dim ListaErrori As New ArrayList
            ListaErrori.Add(DatiRiservati)
            hashControlli.Add(TipoBloccoMov.Errore, ListaErrori)
            Return hashControlli
        End Try
    End Function

    ''' <summary>
    ''' Finds the element code to check from the first source that yields one, in this order:
    ''' Elemento, then the DDT row at ChiaveRiga, then the DDT header at ChiaveTestata.
    ''' PosizioneRighe decides whether the row is read from the in-transit or the header table.
    ''' ControllaBloccoMov is then asked about that element for FunzioneDaControllare. The answer is
    ''' filed into HashControlli, which must already hold the BloccoWarning, BloccoBack and
    ''' BloccoMov entries.
    ''' </summary>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Elemento As String, Optional ByVal ChiaveRiga As Integer = 0, Optional ByVal ChiaveTestata As Integer = 0)
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim hash As Hashtable
            Dim hashWarning As Hashtable
            Dim hashErrori As Hashtable
            ' The local names do not follow the levels: hash holds BloccoWarning, hashErrori holds
            ' BloccoMov and hashWarning holds BloccoBack.
            hash = CType(HashControlli.Item(TipoBloccoMov.BloccoWarning), Hashtable)
            hashErrori = CType(HashControlli.Item(TipoBloccoMov.BloccoMov), Hashtable)
            hashWarning = CType(HashControlli.Item(TipoBloccoMov.BloccoBack), Hashtable)
            Dim DatiRiservati As New ResultBlk
            ' A Nothing Elemento compares equal to "" in VB, so it falls through to the key-based
            ' branches.
            If (Elemento <> "") Then
                DatiRiservati.Parametri = Elemento
                ' Parametri2 is a display suffix: " - " followed by the RAGIONE of the an_enti row
                ' whose CODICE matches. It is read through Login.DBAziendaString rather than
                ' through the passed connection.
                If (Elemento.Trim <> "") Then DatiRiservati.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Elemento.Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
            ElseIf (ChiaveRiga > 0) Then
                If (PosizioneRighe = PosizioneRiga.Transito) Then
                    Dim RigaDDT As RigaDDTInTransito
                    RigaDDT = RecuperaRigaDDTTrasportoInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If (RigaDDT.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaDDTTrasportoInTransito_" & ChiaveRiga)
                    ' Only article rows yield an element; for other row types Parametri stays
                    ' unset and no block check is made.
                    If (RigaDDT.TipoRiga = TipoRigaCicloAttivo.Articolo) Then
                        DatiRiservati.Parametri = RigaDDT.CodiceElemento
                        If (Trim(RigaDDT.CodiceElemento) <> "") Then DatiRiservati.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", RigaDDT.CodiceElemento.Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                    End If
                ElseIf (PosizioneRighe = PosizioneRiga.Testata) Then
                    Dim RigaDDT As RigaDDT
                    RigaDDT = RecuperaRigaDDTTrasporto(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If (RigaDDT.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaDDTTrasporto_" & ChiaveRiga)
                    If (RigaDDT.TipoRiga = TipoRigaCicloAttivo.Articolo) Then
                        DatiRiservati.Parametri = RigaDDT.CodiceElemento
                        If (Trim(RigaDDT.CodiceElemento) <> "") Then DatiRiservati.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", RigaDDT.CodiceElemento.Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                    End If
                End If
            ElseIf (ChiaveTestata > 0) Then
                Dim TestataDDTTrasporto As TestataDDTTrasporto
                TestataDDTTrasporto = RecuperaTestataDDTTrasporto(DBData, DBDataTran, ChiaveTestata)
                ' A header key of zero or less means the header was not found.
                If (TestataDDTTrasporto.Chiave <= 0) Then Throw New Exception("Er_RecuperaTestataDDTTrasporto_" & ChiaveTestata)
                DatiRiservati.Parametri = TestataDDTTrasporto.CodiceElemento
                If (Trim(TestataDDTTrasporto.CodiceElemento) <> "") Then DatiRiservati.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", TestataDDTTrasporto.CodiceElemento.Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
            End If
            If (DatiRiservati.Parametri <> "") Then
                ' Each element is checked at most once per result table. The key "EL_" plus the
                ' code, for example "EL_C001", is looked up in all three levels, so a repeat call
                ' for the same element adds nothing.
                If Not (hash.ContainsKey("EL_" & DatiRiservati.Parametri)) AndAlso Not (hashWarning.ContainsKey("EL_" & DatiRiservati.Parametri)) AndAlso Not (hashErrori.ContainsKey("EL_" & DatiRiservati.Parametri)) Then
                    DatiRiservati.Nota = ""
                    DatiRiservati.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, DatiRiservati.Parametri, DatiRiservati.Nota)
                    ' A message containing "be_" goes to BloccoMov, one containing "ba_" goes to
                    ' BloccoBack, and anything else, an empty message included, goes to
                    ' BloccoWarning. The entry stored is the Clone result rather than
                    ' DatiRiservati itself.
                    If (DatiRiservati.Messaggi.Contains("be_")) Then 'errori
                        hashErrori.Add("EL_" & DatiRiservati.Parametri, DatiRiservati.Clone)
                    ElseIf (DatiRiservati.Messaggi.Contains("ba_")) Then 'bloccoBackground
                        hashWarning.Add("EL_" & DatiRiservati.Parametri, DatiRiservati.Clone)
                    Else
                        hash.Add("EL_" & DatiRiservati.Parametri, DatiRiservati.Clone)
                    End If
                End If
            End If
            ' Writes the sub-tables back under their level keys; they are the same objects fetched
            ' above.
            HashControlli.Item(TipoBloccoMov.BloccoWarning) = hash
            HashControlli.Item(TipoBloccoMov.BloccoBack) = hashWarning
            HashControlli.Item(TipoBloccoMov.BloccoMov) = hashErrori
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' HashControlli is ByRef, so the caller's table is replaced by one holding only an
            ' Errore ArrayList with the "er_controllablocchi" message. Earlier results and the
            ' other levels are dropped.
            HashControlli = New Hashtable
            Dim DatiRiservati As New ResultBlk
            DatiRiservati.Messaggi = "er_controllablocchi"
            Dim ListaErrori As New ArrayList
            ListaErrori.Add(DatiRiservati)
            HashControlli.Item(TipoBloccoMov.Errore) = ListaErrori
        End Try
    End Sub

End Class
