' Builds quality-control records for goods receipts and reads the lookup tables and non-conformity
' reports used by quality control. InserisciControlloRiceMerce walks a comma-separated list of
' warehouse movement keys and requires them all to share one lot. It then loads the product,
' control specification, delivery note and lot header, sizes the sample through the AQL
' calculation, inserts the control, copies the specification's analyses under it and stamps each
' movement with the new control key. The read sections follow one pattern: an overload without a
' connection opens its own from Login.DBAziendaString, an overload with only a connection passes
' Nothing as transaction, and the full overload runs a parameterised query and hands the row
' enumerator to a private RiempiStruttura function. Errors are logged through Utility.LogRecord
' and turned into Nothing or -1 rather than rethrown.
Imports System.Data.Odbc
Imports System.Collections
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Inserisce un ricevimento merce lotto associato a capitolato di controlli per la tipologia: 
    ''' riceionemerce fisso o riceivimento merce per terzisti
    ''' </summary>
    ''' <param name="dbData">Connessione da utilizzare alla quale e' obbligatorio siano assegnati i parametri di esecuzione della query</param>
    ''' <param name="dbDataTran">Transazione da utilizzare o Nothing se non utilizzata la transazione</param>
    ''' <param name="listaKMov">Elenco chiavi movimenti di magazzino separati dalla virgola da utilizzare per il ricevimento merce</param>
    ''' <param name="infoErrore">Restituisce la chiave dell'informazione di errore</param>
    ''' <returns>Return Chiave del ricevimento merce inserito. In caso di errore Return -1, altrimenti Return 0</returns>
    ''' <remarks>
    ''' Chiamante: Documento di ingresso per la generazione del ricevimento merce per terzisti
    ''' Chiamate:
    ''' </remarks>
    Public Function InserisciControlloRiceMerce(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal listaKMov As String, ByRef infoErrore As String) As Integer
        ' Three outcomes reach the caller: a positive control key on success; 0 with an infoErrore
        ' key such as at_movimentiselezionati or at_capitolatonontrovato when the input does not
        ' qualify; and -1 with infoErrore emptied when any step throws. Nothing here commits or
        ' rolls back, so undoing partial inserts after -1 is left to whoever owns dbDataTran.
        Try
            Dim KeyControlloQ As Integer = 0
            ' Concatenating with an empty string turns Nothing into "", so null, empty and
            ' whitespace-only lists all return 0 without touching the database.
            If (listaKMov & "").Trim() = "" Then
                infoErrore = "at_movimentiselezionati"
                Return 0
            End If

            '---------------------------------------------------------------------------------------------------
            ' ciclo sui movimenti selezionati per il ricevimento merce al fine di prelevare le informazioni
            '---------------------------------------------------------------------------------------------------
            Dim objFunzioniMagazzino As FunzioniMagazzino = New FunzioniMagazzino(Login)
            Dim objMovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino
            ' These accumulate across the movement loop. Lot, product, delivery note and note row
            ' keep the first non-empty value seen, and quantity is summed. The lot header key is
            ' overwritten on each pass, so it comes from the last movement.
            Dim KLotto As Integer = 0
            Dim KMastroLotto As Integer = 0
            Dim Prodotto As String = ""
            Dim Quantita As Decimal = 0
            Dim KDdt As Integer = 0
            Dim KRigaDdt As Integer = 0
            ' Both flags can end up True for a mixed list, and both stay False when no movement
            ' has a positive order row key.
            Dim flagCapitolatoFornitore As Boolean = False
            Dim flagCapitolatoTerzista As Boolean = False
            Dim elemento As String = ""
            ' Splitting "12, ,15" yields "12", " " and "15"; the blank entry is skipped by the
            ' check below, and the others are passed on as they stand.
            For Each KMov As String In (listaKMov & "").Trim().Split(",")
                If (KMov & "").Trim() <> "" Then
                    ' recupero movimento di magazzino
                    objMovimentoMagazzino = objFunzioniMagazzino.RecuperaMovimentoMagazzino(dbData, dbDataTran, KMov)
                    ' A key of zero or less means the movement was not loaded; throwing sends
                    ' control to the catch, so the method returns -1 rather than 0.
                    If objMovimentoMagazzino.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaMovimentoMagazzino")
                    End If

                    If (objMovimentoMagazzino.TipoOrdine = 1 AndAlso objMovimentoMagazzino.ChiaveRigaOrdine > 0) Then
                        flagCapitolatoTerzista = True
                    ElseIf (objMovimentoMagazzino.TipoOrdine = 2 AndAlso objMovimentoMagazzino.ChiaveRigaOrdine > 0) Then
                        flagCapitolatoFornitore = True
                    End If

                    'recupero chiave lotto
                    If (objMovimentoMagazzino.ChiaveLotto <= 0) Then
                        ' A movement without a lot aborts the whole call with -1, even if other
                        ' movements carry one.
                        Throw New Exception("er_Lotto_RecuperaMovimentoMagazzino")
                    End If
                    ' Overwritten on every pass, so the specification lookup later uses the last
                    ' movement's element code.
                    elemento = objMovimentoMagazzino.CodiceElemento

                    ' recupero prodotto
                    If ((Prodotto & "").Trim() = "") Then
                        Prodotto = objMovimentoMagazzino.Prodotto
                    End If

                    ' recupero lotto
                    If (KLotto = 0) Then
                        KLotto = objMovimentoMagazzino.ChiaveLotto
                    End If
                    ' Every movement must belong to the same lot. With lot 7 on the first movement
                    ' and 9 on the second, the method returns 0 with at_movimentiselezionati,
                    ' before any insert has happened.
                    If (KLotto <> objMovimentoMagazzino.ChiaveLotto) Then
                        infoErrore = "at_movimentiselezionati"
                        Return 0
                    End If

                    'recupero testata lotto
                    KMastroLotto = objMovimentoMagazzino.ChiaveTestataLotto

                    ' recupero quantità
                    Quantita += objMovimentoMagazzino.Quantita

                    ' recupero ddt
                    If (KDdt = 0) Then
                        ' The delivery note key and the note row key are each taken from the first
                        ' movement where they are non-zero, so they can come from different
                        ' movements.
                        KDdt = objMovimentoMagazzino.ChiaveDDT
                    End If
                    If (KRigaDdt = 0) Then
                        KRigaDdt = objMovimentoMagazzino.ChiaveRigaDDT
                    End If
                End If
            Next

            ' verifica che il lotto associato ai movimenti sia presente, altrimenti errore
            If (KLotto = 0) Then
                ' Reached only when every entry in the list was blank, as in ",,". Any real
                ' movement without a lot would already have thrown inside the loop.
                infoErrore = "at_movimentiselezionati"
                Return 0
            End If


            '---------------------------------------------------------------------------------------------------------------------------
            ' recupero informazioni necessarie 
            '---------------------------------------------------------------------------------------------------------------------------
            ' recupero informazioni prodotto
            Dim objFunzioniProdotti As FunzioniProdotti = New FunzioniProdotti(Login)
            ' Only the first non-empty product code is used. An empty Codice in the result means
            ' the product was not found, and the call ends with -1.
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(dbData, dbDataTran, Prodotto, False, False)
            If (objProdotto.Codice & "").Trim() = "" Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            ' recupero capitolato controllo lotto selezionato
            Dim TipoControllo As FunzioniControlloQualita.TipoControllo = FunzioniControlloQualita.TipoControllo.RiceFornitore
            ' The type starts as RiceFornitore and switches to RiceTerzista only when some
            ' movement set flagCapitolatoFornitore and none set flagCapitolatoTerzista. A mixed
            ' list, or one with neither flag, keeps RiceFornitore.
            If flagCapitolatoFornitore AndAlso Not flagCapitolatoTerzista Then
                TipoControllo = FunzioniControlloQualita.TipoControllo.RiceTerzista
            End If
            ' The specification is chosen from the product family, the product code, the last
            ' movement's element code and the control type. A missing specification is reported as
            ' 0 with at_capitolatonontrovato instead of as an exception.
            Dim objCapitolatoControllo As FunzioniControlloQualita.CapitolatoControllo = RecuperaCapitolatoControlloAssegnato(dbData, dbDataTran, objProdotto.Famiglia & "", Prodotto, elemento, "", TipoControllo)
            If objCapitolatoControllo.Chiave <= 0 Then
                infoErrore = "at_capitolatonontrovato"
                Return 0
            End If

            ' recupero informazioni ddt
            ' recupero testata ddt
            Dim objFunzioniDDTFornitore As FunzioniDDTFornitore = New FunzioniDDTFornitore(Login)
            ' The delivery note header must exist even though only the row is used further on. The
            ' row supplies the destination warehouse stored on the control.
            Dim objTestataDDT As FunzioniDDTFornitore.TestataDDTFornitore = objFunzioniDDTFornitore.RecuperaTestataDDTFornitore(dbData, dbDataTran, KDdt)

            If objTestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTFornitore")
            End If
            ' recupero riga ddt
            Dim objRigaDdt As FunzioniDDTFornitore.RigaDDT = objFunzioniDDTFornitore.RecuperaRigaDDTFornitore(dbData, dbDataTran, KRigaDdt, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaDdt.Chiave <= 0 Then
                ' The row key is appended to the error key, so the log shows which row could not
                ' be read.
                Throw New Exception("er_RecuperaRigaDDTFornitore_" & KRigaDdt)
            End If

            ' recupero testata lotto
            Dim objTestataLotto As FunzioniControlloQualita.TestataLotto = RecuperaTestataLotto(dbData, dbDataTran, KMastroLotto)
            ' KMastroLotto holds the last movement's lot header key, so the internal lot number in
            ' the description comes from that header.
            If objTestataLotto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataLotto")
            End If

            ' effettuo calcolo informazioni AQL e verifica proposta controllo
            Dim objAQLLimit As FunzioniControlloQualita.AQLLimit = CalcolaQtaLimiteAQL(dbData, dbDataTran, Quantita, objCapitolatoControllo.LivelloIspezione, objCapitolatoControllo.pianoIspezione, objCapitolatoControllo.AQL)
            ' Quantita is the total of all movements: movements of 10 and 5 give 15. That total
            ' feeds the sample-size calculation and is also the quantity stored on the control.
            If objAQLLimit.result = False Then
                Throw New Exception("er_objAQLLimit")
            End If

            '---------------------------------------------------------------------------------------------------------------------------
            ' Inserisco il controllo lotto associato al capitolato controllo previsto + le righe di analisi previste dal capitolato
            '---------------------------------------------------------------------------------------------------------------------------
            ' preparo descrizione da inserire in testata al controllo lotto
            Dim Oggetto As String = "Controllo ricezione merce prodotto: " & objProdotto.Codice & " - " & objProdotto.Descrizione & " lotto n° " & objTestataLotto.LottoInterno
            ' inserimento controllo associato al lotto
            KeyControlloQ = InserisciControlloQualitaLotti(dbData, dbDataTran, KMastroLotto, KLotto, CInt(DateTime.Now.ToString("yyyyMMdd")), Oggetto, _
                                                    objCapitolatoControllo.FaseControllo, objCapitolatoControllo.LivelloIspezione, objCapitolatoControllo.AQL, _
                                                    Quantita, objAQLLimit.qtaCampione, objRigaDdt.MagazzinoDestinazione, TipoControllo, objAQLLimit.pianoIspezione, objCapitolatoControllo.Nota)
            ' The date argument is today as an eight-digit yyyyMMdd integer. The sample quantity
            ' and inspection plan passed in come from the AQL result, not from the specification.
            If KeyControlloQ <= 0 Then
                Throw New Exception("er_InserisciControlloQualitaLotti")
            End If

            ' inserisco le analisi previste dal capitolato
            Dim listaAnalisi As ArrayList = RecuperaListaAnalisiCapitolatoControllo(dbData, dbDataTran, objCapitolatoControllo.Chiave)
            Dim analisiCapitolato As AnalisiCapitolatoControllo
            Dim esito As Integer
            ' Each analysis of the specification is copied field by field under the new control.
            ' The first failed insert throws, and rows inserted before it stay in place unless the
            ' caller rolls back the transaction.
            For Each analisiCapitolato In listaAnalisi
                ' inserisco analisi capitolato sotto al controllo prelevato
                esito = InserisciAnalisiControlloQualitaLotti(dbData, dbDataTran, KeyControlloQ, analisiCapitolato.Chiave, analisiCapitolato.ChiaveCapitolato, _
                                                         analisiCapitolato.Codice, analisiCapitolato.Descrizione, analisiCapitolato.TipoAnalisi, analisiCapitolato.TipoRilevazione, analisiCapitolato.TipoConfronto, _
                                                         analisiCapitolato.UM, analisiCapitolato.NumeroDecimali, analisiCapitolato.ValoriPredefiniti, analisiCapitolato.Laboratorio, _
                                                         analisiCapitolato.Strumento, analisiCapitolato.LivelloAnalisi, analisiCapitolato.Note, analisiCapitolato.ValoreBase, analisiCapitolato.TolleranzaNegativa, analisiCapitolato.TolleranzaPositiva, _
                                                         analisiCapitolato.QuoteCritiche, analisiCapitolato.Frequenza, analisiCapitolato.DescrizioneFrequenza, analisiCapitolato.PezziPzH, analisiCapitolato.OrePzH)
                If esito <= 0 Then
                    Throw New Exception("er_InserisciAnalisiControlloQualitaLotti")
                End If
            Next

            ' assegno ai movimenti il riferimento al controllo qualita
            For Each KMov As String In (listaKMov & "").Trim().Split(",")
                ' The list is split again, so the same non-blank entries receive the new key. The
                ' key is written into CHIAVECONTROLLOQ of dt_maga_mov, on the row selected by
                ' CHIAVE.
                If (KMov & "").Trim() <> "" Then
                    Dim listaSet As New StringCollection()
                    listaSet.Add("CHIAVE=" & KMov)
                    ' Any result other than 1 from SetFlag aborts the call, and the error key
                    ' names the movement that failed.
                    If Utility.SetFlag(dbData, dbDataTran, "dt_maga_mov", KeyControlloQ, "CHIAVECONTROLLOQ", listaSet) <> 1 Then
                        Throw New Exception("er_CHIAVECONTROLLOQ_" & KMov)
                    End If
                End If
            Next

            ' effettuo il return finale
            Return KeyControlloQ

        Catch ex As Exception
            ' infoErrore is emptied, so after -1 it carries no key, not even one the caller set
            ' beforehand.
            Utility.LogRecord(ex, Login.Utente)
            infoErrore = ""
            Return -1
        End Try
    End Function

#Region " Tabella esito controllo qualità"

    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext. A null CODICE, DESCRIZIONE or OSSERVAZIONIACCETTATE makes CStr throw, and the row
    ''' then yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaEsitoControlloQualita(ByVal RigheDati As IEnumerator) As EsitoControlloQualita
        Try
            Dim objEsito As EsitoControlloQualita = New EsitoControlloQualita
            objEsito.Codice = CStr(RigheDati.Current("CODICE"))
            objEsito.Descrizione = CStr(RigheDati.Current("DESCRIZIONE"))
            objEsito.OsservazioniAccettate = CStr(RigheDati.Current("OSSERVAZIONIACCETTATE"))
            ' Only a TIPOESITO equal to "P" after trimming counts as Positivo. Any other value,
            ' including empty or null, becomes Negativo.
            If (RigheDati.Current("TIPOESITO") & "").trim() = "P" Then
                objEsito.TipoEsito = TipoEsitoControlloQualita.Positivo
            Else
                objEsito.TipoEsito = TipoEsitoControlloQualita.Negativo
            End If

            Return objEsito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection of its own, delegates to the transaction overload and closes the
    ''' connection in Finally. A failure to open is logged and returns Nothing.
    ''' </summary>
    Public Function RecuperaEsitoControlloQualita(ByVal Codice As String) As EsitoControlloQualita
        Dim dbData As OdbcConnection = New OdbcConnection()
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            Return RecuperaEsitoControlloQualita(dbData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The ConnectionState value is read as a Boolean, so any state other than Closed
            ' triggers Close.
            If dbData.State Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as transaction, so the command is built on the connection alone.
    ''' </summary>
    Public Function RecuperaEsitoControlloQualita(ByRef DBdata As OdbcConnection, ByVal Codice As String) As EsitoControlloQualita
        Try
            Return RecuperaEsitoControlloQualita(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaEsitoControlloQualita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As EsitoControlloQualita
        Try
            ' Starts from an empty structure, so an unknown code returns an object with default
            ' fields rather than Nothing. Nothing comes back only when the query or the row
            ' mapping fails.
            Dim objEsito As New EsitoControlloQualita

            ' preparo la query
            Dim sSQL As String = "SELECT * FROM an_coq_esiti WHERE CODICE=?"
            Dim objCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCommand = New OdbcCommand(sSQL, DBdata)
            Else
                objCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' Codice & "" binds an empty string instead of null when Codice is Nothing.
            objCommand.Parameters.AddWithValue("?", Codice & "")
            ' Dichiaro l'adapter
            Dim da As New OdbcDataAdapter(objCommand)
            Dim dt As New DataTable
            ' estraggo i dati
            da.Fill(dt)

            ' ciclo sulle righe recuperate
            Dim rwEnum As IEnumerator = dt.Rows.GetEnumerator()
            ' If several rows share the code, each one overwrites the previous, and the last row
            ' read is returned.
            While rwEnum.MoveNext()
                objEsito = RiempiStrutturaEsitoControlloQualita(rwEnum)
            End While

            Return objEsito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Tabella livelli di analisi controllo qualita"
    ''' <summary>
    ''' Maps only CODICE and DESCRIZIONE; a null in either makes this row Nothing.
    ''' </summary>
    Private Function RiempiStrutturaLivelloAnalisi(ByVal RigheDati As IEnumerator) As LivelloAnalisi
        Try
            Dim objEsito As New LivelloAnalisi
            objEsito.Codice = CStr(RigheDati.Current("CODICE"))
            objEsito.Descrizione = CStr(RigheDati.Current("DESCRIZIONE"))
            Return objEsito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaLivelliAnalisi() As ArrayList
        Dim dbData As OdbcConnection = New OdbcConnection()
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            Dim lista As ArrayList = RecuperaLivelliAnalisi(dbData, Nothing)
            ' The connection is closed here on success. The Finally check then finds it closed and
            ' does nothing, while on failure it closes whatever was left open.
            dbData.Close()
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State Then dbData.Close()
        End Try
    End Function

    Public Function RecuperaLivelliAnalisi(ByRef DBdata As OdbcConnection) As ArrayList
        Try
            Return RecuperaLivelliAnalisi(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaLivelliAnalisi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As ArrayList
        Try
            Dim listaDati As New ArrayList

            ' preparo la query
            Dim sSQL As String = "SELECT * FROM an_coq_lvana WHERE (DITTA='' OR DITTA=? OR DITTA IS NULL)"
            Dim objCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCommand = New OdbcCommand(sSQL, DBdata)
            Else
                objCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            objCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Dichiaro l'adapter
            Dim da As New OdbcDataAdapter(objCommand)
            Dim dt As New DataTable
            ' estraggo i dati
            da.Fill(dt)

            ' ciclo sulle righe recuperate
            Dim rwEnum As IEnumerator = dt.Rows.GetEnumerator()
            While rwEnum.MoveNext()
                ' A row that fails mapping is added as Nothing, so callers can meet null entries.
                ' A query failure returns Nothing for the whole list.
                listaDati.Add(RiempiStrutturaLivelloAnalisi(rwEnum))
            End While
            Return listaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Rapporto di non conformità"

    ''' <summary>
    ''' Nearly every column goes through CInt, CDec, CStr or CBool, so a null in any of them throws
    ''' and the whole report comes back as Nothing. Only STAMPATO and INVIATO are concatenated with
    ''' an empty string before use.
    ''' </summary>
    Private Function RiempiStrutturaRapportoNonConformita(ByVal RigheDati As IEnumerator) As RapportoNonConformita
        Try
            Dim objR As RapportoNonConformita = New RapportoNonConformita
            objR.Chiave = CInt(RigheDati.Current("CHIAVE"))
            objR.ChiaveTestataLotto = CInt(RigheDati.Current("CHIAVETESTATALOTTO"))
            objR.ChiaveTicket = CInt(RigheDati.Current("CHIAVETICKET"))
            objR.ChiaveControllo = CInt(RigheDati.Current("CHIAVECONTROLLO"))
            objR.ChiaveDdt = CInt(RigheDati.Current("CHIAVEDDT"))
            objR.ChiaveRigaDdt = CInt(RigheDati.Current("CHIAVERIGADDT"))
            objR.NumeroRapporto = CStr(RigheDati.Current("NUMERORAPPORTO"))
            objR.DataRapporto = CInt(RigheDati.Current("DATARAPPORTO"))
            objR.TipoRapporto = CInt(RigheDati.Current("TIPO"))
            objR.Elemento = CStr(RigheDati.Current("ELEMENTO"))
            objR.Quantita = CDec(RigheDati.Current("QUANTITA"))
            objR.QuantitaControllata = CDec(RigheDati.Current("QUANTITACONTROLLATA"))
            objR.QuantitaDiffettosa = CDec(RigheDati.Current("QUANTITADIFETTOSA"))
            objR.QuantitaRespinta = CDec(RigheDati.Current("QUANTITARESPINTA"))
            objR.Prodotto = CStr(RigheDati.Current("PRODOTTO"))
            objR.DifettositaRilevate = CStr(RigheDati.Current("DIFETTOSITARILEVATE"))
            objR.CopiaConoscenza = CStr(RigheDati.Current("COPIACONOSCENZA"))
            objR.MessaggioFornitore = CStr(RigheDati.Current("MESSAGGIOFORNITORE"))
            objR.MagazzinoDestMerce = CStr(RigheDati.Current("MAGAZZINODESTMERCE"))
            objR.AzioneControllo = CStr(RigheDati.Current("AZIONECONTROLLO"))
            objR.CausaleMagazzino = CStr(RigheDati.Current("CAUSALEMAGAZZINO"))
            objR.CodiceOpeRecupero = CStr(RigheDati.Current("CODICEOPERECUPERO"))
            ' The payment operator code is read from the CODICEPAGARECUPERO column.
            objR.CodiceOpePagamento = CStr(RigheDati.Current("CODICEPAGARECUPERO"))
            objR.QuantitaRimborso = CDec(RigheDati.Current("QUANTITARIMBORSO"))
            objR.OreRecupero = CDec(RigheDati.Current("ORERECUPERO"))
            objR.TimbroAddebito = CBool(RigheDati.Current("TIMBROADDEBITO"))

            objR.Provvedimenti = CStr(RigheDati.Current("PROVVEDIMENTI"))
            objR.Responsabile = CStr(RigheDati.Current("RESPONSABILE"))
            objR.DataResponsabile = CInt(RigheDati.Current("DATARESPONSABILE"))
            objR.Collaudatore = CStr(RigheDati.Current("COLLAUDATORE"))
            objR.DataCollaudo = CInt(RigheDati.Current("DATACOLLAUDO"))
            objR.Laboratorio = CStr(RigheDati.Current("LABORATORIO"))
            objR.LivelloAnalisi = CStr(RigheDati.Current("LIVELLOANALISI"))
            objR.Aql = CDec(RigheDati.Current("AQL"))
            objR.Stampato = False
            ' A blank STAMPATO leaves False. Otherwise Boolean.Parse accepts only true or false
            ' text, in any letter case. Anything else throws and discards the whole report.
            If ((RigheDati.Current("STAMPATO") & "").trim() <> "") Then
                objR.Stampato = Boolean.Parse(CStr(RigheDati.Current("STAMPATO") & ""))
            End If
            ' The send-status code is trimmed and upper-cased before being converted to the
            ' enumeration value.
            objR.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (RigheDati.Current("INVIATO") & "").ToString().Trim().ToUpper())

            objR.Esito = CInt(RigheDati.Current("ESITO"))
            objR.DataEsito = CInt(RigheDati.Current("DATAESITO"))
            objR.UtenteEsito = CStr(RigheDati.Current("UTENTEESITO"))
            objR.VerificaRisultati = CStr(RigheDati.Current("VERIFICARISULTATI"))

            Return objR
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates to the overload taking a connection, and closes it in
    ''' Finally. Open failures are logged and return Nothing.
    ''' </summary>
    Public Function RecuperaRapporto(ByVal ChiaveRapporto As Integer) As RapportoNonConformita
        Dim dbData As OdbcConnection = New OdbcConnection()
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            Return RecuperaRapporto(dbData, ChiaveRapporto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State Then dbData.Close()
        End Try
    End Function

#End Region

End Class
