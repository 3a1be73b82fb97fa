' Turns one or more complaint records into export requests or into a new sales order, and takes or
' releases per-customer locks on orders in transit. Each public operation comes as a pair: a
' wrapper opens its own ODBC connection and transaction, and an overload does the work on a
' connection and transaction it is given. The overload logs any error and returns False or -1, so
' the wrapper commits only on success and rolls back otherwise. When both are written, the
' complaint-list string is a comma-separated list of extra complaint keys that are processed
' together with the main key.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter

Partial Public Class FunzioniOrdiniVendita

#Region "Ordini"

#Region "Metodi pubblici"
    ''' <summary>
    ''' Wrapper that owns the transaction: the overload below does the work on this connection, and
    ''' its False result is turned into an exception so the same catch both rolls back and logs.
    ''' </summary>
    Public Function EsportaPerCreazioneOrdineDaReclamo(ByVal KReclamo As Integer, ByVal ListaChiaviReclami As String) As Boolean
        Dim dbdata As New OdbcConnection()
        Dim dbDataTran As OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            ' The transaction must start before the overload runs because its insert and its flag
            ' update have to commit or roll back together.
            dbDataTran = dbdata.BeginTransaction
            If Not EsportaPerCreazioneOrdineDaReclamo(dbdata, dbDataTran, KReclamo, ListaChiaviReclami) Then
                ' The complaint key is added to the message so the log shows which complaint
                ' failed.
                Throw New Exception("er_EsportaPerCreazioneOrdineDaReclamo_" & KReclamo)
            End If
            ' Commit happens only after the overload has returned True, so a partial export is
            ' never kept.
            dbDataTran.Commit()
            dbdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing if opening the connection or starting the transaction
            ' failed, so rollback is attempted only when one exists.
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every path, including the rollback path, because the
            ' earlier Close runs only on success.
            If Not dbdata.State = ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Metodo per esportare il reclamo ai fini della creazione dell'ordine di vendita
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="KReclamo">Chiave reclamo</param>
    ''' <param name="ListaChiaviReclami">Lista chiave reclami</param>
    ''' <returns>
    ''' TRUE se l'operazione è andata a buon fine
    ''' FALSE se si sono verificati errori
    ''' </returns>
    Public Function EsportaPerCreazioneOrdineDaReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReclamo As Integer, ByVal ListaChiaviReclami As String) As Boolean
        ' Writes one request row into the trigger table named by the TABELLATRG parameter, then
        ' sets INVIATOAS400 on every complaint involved. Both steps use the caller's transaction
        ' and do not commit. Any failure is logged and returns False, and the caller must then
        ' roll back.
        Try
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objFunzioniReclami As New FunzioniReclami(Login, Nothing)
            'Recupero la tabella di trigger
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniVendita", "", True)
            Dim Trigger As String = ""
            ' The parameter counts only when it is present, not Nothing and not blank after
            ' trimming; otherwise Trigger stays empty.
            If Parametri.ContainsKey("TABELLATRG") AndAlso Not (Parametri("TABELLATRG") Is Nothing OrElse Parametri("TABELLATRG").Trim = "") Then
                Trigger = Parametri("TABELLATRG").Trim
            End If
            'Se non c'è tabella esco
            If (Trigger Is Nothing OrElse Trigger.Trim = "") Then Return True
            'Verifico che la lista reclami contenga solo chiavi numeriche
            If Not (ListaChiaviReclami Is Nothing OrElse ListaChiaviReclami.Trim = "") Then
                ' Each comma-separated entry must parse as an integer because the list is pasted
                ' straight into the SQL below. For example "7, 9" passes because surrounding
                ' spaces are accepted, while "7,,9" or a trailing comma yields an empty entry and
                ' throws.
                For Each ChiaveLista As String In ListaChiaviReclami.Trim.Split(CChar(","))
                    Dim tmpChiave As Integer
                    ' The parsed value is discarded; the loop only checks the entries.
                    If Not Integer.TryParse(ChiaveLista, tmpChiave) Then Throw New Exception("er_ListaChiaviReclami")
                Next
            End If
            'Inseriscein tabella di esportazione
            Dim strSQL As String = "INSERT INTO " & Trigger & "(PWDATA, TABELLA, PARAMETRO, DATAELAB)" &
                "VALUES(CURRENT_TIMESTAMP,'dt_reclami','" & KReclamo & If(ListaChiaviReclami Is Nothing OrElse ListaChiaviReclami.Trim = "", "", "," & ListaChiaviReclami.Trim) & "',null);"
            ' For KReclamo 5 and list "7,9" the statement stores '5,7,9' in PARAMETRO with table
            ' name 'dt_reclami', the current timestamp in PWDATA and a null DATAELAB.
            Dim cmdSQL As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Exactly one inserted row is required; any other count aborts so the caller rolls
            ' back.
            If Not cmdSQL.ExecuteNonQuery() = 1 Then Throw New Exception("er_inserisciintabexport")
            'Setto esportato
            Dim lstWhere As New Specialized.StringCollection
            ' Builds the same key set as the PARAMETRO value, for example CHIAVE in(5,7,9), so
            ' every complaint named in the request is flagged.
            lstWhere.Add("CHIAVE in(" & KReclamo & If(ListaChiaviReclami Is Nothing OrElse ListaChiaviReclami.Trim = "", "", "," & ListaChiaviReclami.Trim) & ")")
            ' When the company-column mode of the complaints functions is on, only rows with no
            ' company or the current company are updated.
            If objFunzioniReclami.UsaDittaNuovo Then lstWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            ' Sets INVIATOAS400 to True on the matching complaints. At least one updated row is
            ' required, otherwise the whole export is treated as failed.
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_reclami", True, "INVIATOAS400", lstWhere) > 0 Then _
                Throw New Exception("er_SetINVIATOAS400ORdineReclami_" & KReclamo & If(ListaChiaviReclami Is Nothing OrElse ListaChiaviReclami.Trim = "", "", "," & ListaChiaviReclami.Trim))
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metodo che consente di creare un ordine a partire da un reclamo
    ''' </summary>
    ''' <param name="KReclamo">Chiave reclamo da cui creare ordine</param>
    ''' <param name="NumeroOrdine">Numero ordine</param>
    ''' <param name="DataOrdine">Data ordine</param>
    ''' <param name="Intestatario">Intestatario</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="IndirizzoAlternativo">Indirizzo alternativo</param>
    ''' <param name="CausaleVendita">Causale di vendita</param>
    ''' <param name="ModalitaPagamento">Modalita pagamento</param>
    ''' <param name="ListaChiaviReclami">Lista di chiavi reclami separate da , da cui creare righe ordine</param>
    ''' <returns>
    ''' Chiave dell'ordine creato in caso di esito positivo altrimenti -1
    ''' </returns>
    Public Function CreaOrdineDaReclamo(ByVal KReclamo As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer,
                                        ByVal Intestatario As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String,
                                        ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String,
                                        ByVal Magazzino As String, ByVal Pagato As Boolean, ByVal Origine As Origine,
                                        ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String,
                                        ByVal IDTransazionePayPal As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer,
                                        ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer,
                                        ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String,
                                        ByVal ListaChiaviReclami As String, ByVal MemorizzaDistintaElos As Boolean, ByVal AbilitaApprovigionamento As Boolean,
                                        ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal DettagliRitiro As String, ByVal DataOraSpedizione As Date,
                                        ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal ChiaveListino As Integer, ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino,
                                        ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkOrdInDDT As TipoBloccoMov, ByVal BlkDDTInFat As TipoBloccoMov) As Integer
        ' Wrapper that opens a write connection with a transaction and a separate read connection
        ' without one, then passes both to the overload below. Only the write connection is
        ' committed or rolled back.
        Dim dbDataWrite As New OdbcConnection
        Dim dbDataTranWrite As OdbcTransaction = Nothing
        Dim objDBdataRead As New OdbcConnection()
        Try
            dbDataWrite.ConnectionString = Login.DBAziendaString
            dbDataWrite.Open()
            dbDataTranWrite = dbDataWrite.BeginTransaction
            objDBdataRead.ConnectionString = Login.DBAziendaString
            objDBdataRead.Open()
            ' Every parameter is passed on unchanged; the overload returns the new order key or
            ' -1.
            Dim ChiaveOrd As Integer = CreaOrdineDaReclamo(dbDataWrite, dbDataTranWrite, objDBdataRead, KReclamo, NumeroOrdine, DataOrdine, Intestatario, Valuta, IndirizzoAlternativo,
                                        CausaleVendita, Descrizione, ModalitaPagamento,
                                        Magazzino, Pagato, Origine,
                                        ModalitaConsegna, ModalitaSpedizione,
                                        IDTransazionePayPal, DataConsegnaRichiesta, DataConsegnaConfermata,
                                        Vettore, Vettore2, ContattoRifFatturazione,
                                        ContattoRifSpedizione, BancaAppoggio,
                                        OrigineMerce, ListaChiaviReclami, MemorizzaDistintaElos,
                                        AbilitaApprovigionamento, ScontoPagamento, BancaCliente, DettagliRitiro,
                                        DataOraSpedizione, AspettoBeni1, AspettoBeni2, ChiaveListino, TipoDataValiditaListino, CalcolaDefaultBlocchi, BlkOrdInDDT, BlkDDTInFat)
            ' A key of 0 or -1 means failure, so it is turned into an exception that rolls back
            ' everything the overload wrote.
            If Not ChiaveOrd > 0 Then Throw New Exception("er_CreaOrdineDaReclamo")
            dbDataTranWrite.Commit()
            dbDataWrite.Close()
            ' The read connection has no transaction, so it is simply closed after the write
            ' transaction commits.
            objDBdataRead.Close()
            Return ChiaveOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback undoes the header, the rows and the complaint updates written by the
            ' overload.
            If Not dbDataTranWrite Is Nothing Then dbDataTranWrite.Rollback()
            Return -1
        Finally
            ' Both connections are closed on every exit path, because the Close calls above run
            ' only on success.
            If Not dbDataWrite.State = ConnectionState.Closed Then dbDataWrite.Close()
            If Not objDBdataRead.State = ConnectionState.Closed Then objDBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Metodo che consente di creare un ordine a partire da un reclamo
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="dbDataRead">Connessione dati letture</param>
    ''' <param name="KReclamo">Chiave reclamo da cui creare ordine</param>
    ''' <param name="NumeroOrdine">Numero ordine</param>
    ''' <param name="DataOrdine">Data ordine</param>
    ''' <param name="Intestatario">Intestatario</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="IndirizzoAlternativo">Indirizzo alternativo</param>
    ''' <param name="CausaleVendita">Causale di vendita</param>
    ''' <param name="ModalitaPagamento">Modalita pagamento</param>
    ''' <param name="CalcolaDefaultBlocchi">TRUE se si vogliono calcolare i default dei blocchi per il tipo ordine dell'ordine creato</param>
    ''' <param name="ListaChiaviReclami">Lista di chiavi reclami separate da , da cui creare righe ordine</param>
    ''' <returns>
    ''' Chiave dell'ordine creato in caso di esito positivo altrimenti -1
    ''' </returns>
    Public Function CreaOrdineDaReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection,
                                        ByVal KReclamo As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer,
                                        ByVal Intestatario As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String,
                                        ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String,
                                        ByVal Magazzino As String, ByVal Pagato As Boolean, ByVal Origine As Origine,
                                        ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String,
                                        ByVal IDTransazionePayPal As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer,
                                        ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer,
                                        ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String,
                                        ByVal ListaChiaviReclami As String, ByVal MemorizzaDistintaElos As Boolean, ByVal AbilitaApprovigionamento As Boolean,
                                        ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal DettagliRitiro As String, ByVal DataOraSpedizione As Date,
                                        ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal ChiaveListino As Integer, ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino,
                                        ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkOrdInDDT As TipoBloccoMov, ByVal BlkDDTInFat As TipoBloccoMov) As Integer
        ' Creates the order header, reads it back, checks sale reason, customer and consortium,
        ' adds one order row per distinct complaint, writes the order key onto each complaint,
        ' then updates the order-number counter. It writes through the caller's transaction
        ' without committing. Master data is looked up through dbDataRead, while the new header
        ' and the complaints are read through DBdata and DBdataTran. It returns the header key, or
        ' -1 after logging any failure.
        Try
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim objFunzioniReclami As New FunzioniReclami(Login, Nothing)
            Dim objFunzioniListini As New FunzioniListini(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)

            ' The same GestioneOrdiniVendita parameter set read by the export method; here only
            ' UTILIZZALISTINO is consulted.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniVendita", "", True)
            'Calcolo se impostare per default l'ordine come approvato
            Dim Approvato As Approvazione = Approvazione.NonApprovato
            ' Only web-origin orders start as not approved; every other origin is created already
            ' approved.
            If Origine <> Origine.Web Then Approvato = Approvazione.Approvato
            'Inserisco nuova testata
            Dim Chiave As Integer = CreaTestataOrdineVendita(DBdata, DBdataTran, dbDataRead, NumeroOrdine, DataOrdine, Intestatario, IndirizzoAlternativo,
                                        Valuta, CausaleVendita, Descrizione, ModalitaPagamento,
                                        Magazzino, Pagato, Origine, ModalitaConsegna, ModalitaSpedizione,
                                        IDTransazionePayPal, DataConsegnaRichiesta, DataConsegnaConfermata,
                                        Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio,
                                        OrigineMerce, ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione, AspettoBeni1, AspettoBeni2, Approvato,
                                        ChiaveListino, CalcolaDefaultBlocchi, BlkOrdInDDT, BlkDDTInFat, 0)
            'Se si è verificato un errore esco
            If Not Chiave > 0 Then Throw New Exception("er_CreaNuovaOrdineDaRigheInTransito")
            ' The header is reread through the write transaction that just inserted it, so the
            ' rows below use the values stored by CreaTestataOrdineVendita rather than the raw
            ' arguments.
            Dim objTestata As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, Chiave)
            If Not objTestata.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & Chiave)
            ' A blank code on the returned sale reason, customer or billing customer means it was
            ' not found; each case throws its own error code naming the missing key.
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, objTestata.Causale)
            If Not (objCausale.Codice Is Nothing OrElse objCausale.Codice.Trim = "") Then
                ' Loaded from the header's original holder with no addresses, and used for
                ' descriptions, price lists and commissions.
                Dim objCliente As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, objTestata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If Not (objCliente.Codice Is Nothing OrElse objCliente.Codice.Trim = "") Then
                    ' The billing customer defaults to the customer itself and is replaced only in
                    ' the branch below.
                    Dim objClienteFatt As FunzioniElementi.AnagraficaElementi = objCliente
                    'Verifico se utilizzare il cliente a progetto o cliente di fatturazione
                    If objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                        If objCliente.Codice <> objCliente.ClienteFatturazione Then
                            objClienteFatt = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, objCliente.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                            If (objClienteFatt.Codice Is Nothing OrElse objClienteFatt.Codice.Trim = "") Then
                                Throw New Exception("er_Clientefatt_" & objCliente.ClienteFatturazione)
                            End If
                        End If
                    End If
                    ' The consortium is looked up on the billing customer. Only Nothing blocks the
                    ' order; an empty string still lets it proceed.
                    Dim CodiceConsorzio As String = objFunzioniElementi.RecuperaMegaConsorzio(dbDataRead, objClienteFatt)
                    If Not CodiceConsorzio Is Nothing Then
                        'Posso procedere
                        'Recupero tutti gli id dei reclami da inserire in ordine
                        Dim Reclami As New Dictionary(Of Integer, FunzioniReclami.Reclamo)
                        ' The main complaint is loaded first and must exist, otherwise the whole
                        ' order is abandoned.
                        Dim objReclamo As FunzioniReclami.Reclamo = objFunzioniReclami.RecuperaReclamo(DBdata, DBdataTran, KReclamo)
                        If Not objReclamo.Chiave > 0 Then Throw New Exception("er_RecuperaReclamo_" & KReclamo)
                        Reclami.Add(objReclamo.Chiave, objReclamo)
                        If Not (ListaChiaviReclami Is Nothing OrElse ListaChiaviReclami.Trim = "") Then
                            Dim arrChiaviReclami() As String = ListaChiaviReclami.Split(CChar(","))
                            For i As Integer = 0 To arrChiaviReclami.Length - 1
                                ' Implicit conversion from string to Integer: unlike the export
                                ' method there is no TryParse check here, so a non-numeric entry
                                ' throws and the method returns -1.
                                Dim tmpKReclamo As Integer = arrChiaviReclami(i)
                                If Not Reclami.ContainsKey(tmpKReclamo) Then
                                    objReclamo = objFunzioniReclami.RecuperaReclamo(DBdata, DBdataTran, tmpKReclamo)
                                    If Not objReclamo.Chiave > 0 Then Throw New Exception("er_RecuperaReclamo_" & tmpKReclamo)
                                    Reclami.Add(objReclamo.Chiave, objReclamo)
                                End If
                            Next
                        End If
                        'A questo punto inserisco le righe partendo proprio dalle righe reclamo
                        For Each R As FunzioniReclami.Reclamo In Reclami.Values
                            Dim QuantitaRiga As Decimal = 0
                            ' The received quantity takes priority when positive; otherwise the
                            ' claimed quantity is used. For example a received quantity of 0 and a
                            ' claimed quantity of 3 give a row quantity of 3.
                            If R.QtaRicevuta > 0 Then QuantitaRiga = R.QtaRicevuta Else QuantitaRiga = R.QuantitaReclamo
                            ' Second quantity and unit start equal to the base quantity with no
                            ' unit, and change only when sales units are enabled below.
                            Dim Qta2 As Decimal = QuantitaRiga
                            Dim Um2 As String = ""
                            'Recupero i dati del prodotto
                            Dim UMProdotto As New FunzioniProdotti.UMProdotto()
                            Dim Prodotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(dbDataRead, R.CodiceProdotto, True, True)
                            ' A product with an empty code aborts the order, naming the
                            ' complaint's product code.
                            If Prodotto.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & R.CodiceProdotto)
                            Dim Descrizione1 As String = objFunzioniProdotti.RecuperaDescrizioneProdotto(dbDataRead, Prodotto, objCliente, FunzioniProdotti.TipoDesc.CicloAttivo)
                            ' The description lookup returns the marker "er_description" on
                            ' failure; it is turned into an exception naming product, customer and
                            ' description kind.
                            If Descrizione1 = "er_description" Then Throw New Exception("er_RecuperaDescrizioneProdotto_" & Prodotto.Codice & "_" & objCliente.Codice & "_Attivo_Generica")
                            ' The company parameter UTILIZZAUMVENDITA must be present, non-blank
                            ' and parse as a Boolean. A value other than True or False makes
                            ' Boolean.Parse throw, and the order fails.
                            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA"))) Then
                                'Recupero i dati relativi alla UM ed alla quantità relativa da passare al ciclo_attivo
                                If Not (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then
                                    'Il prodotto è codificato posso proseguire con la ricerca dell'UM
                                    UMProdotto = objFunzioniProdotti.RecuperaUMProdottoDaProdUM(dbDataRead, Prodotto.Codice, Prodotto.UnitaMisura, False, 0)
                                    'Se ha prodotto full ed UM valorizzata esco
                                    'Questo vuol dire che sto cercando nella tabella degli pseudonimi solo di programma vendite
                                    If (UMProdotto.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & Prodotto.Codice & "_" & Prodotto.UnitaMisura)
                                End If
                                ' Converts into the sales unit. For example a row quantity of 4
                                ' with a factor of 2.5 gives Qta2 = 10 in unit Um2.
                                Qta2 = QuantitaRiga * UMProdotto.Valore
                                Um2 = UMProdotto.UM
                            End If
                            'Recupero i dati della riga di configurazione in funzione della presenza o meno di un ordine a partire dal quale inserire
                            Dim Omaggio As Boolean = False
                            Dim Prezzo As Decimal = 0
                            Dim PrezzoVendita As Decimal = 0
                            Dim Sconto1 As Decimal = 0
                            Dim Sconto2 As Decimal = 0
                            Dim Sconto3 As Decimal = 0
                            Dim Sconto4 As Decimal = 0
                            Dim Sconto5 As Decimal = 0
                            Dim Sconto6 As Decimal = 0
                            Dim Sconto7 As Decimal = 0
                            Dim Sconto8 As Decimal = 0
                            Dim Sconto9 As Decimal = 0
                            Dim Sconto10 As Decimal = 0
                            Dim PrezzoNettoListino As Decimal = 0
                            Dim Assoggettamento As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
                            Dim ChiaveCapozona As String = ""
                            Dim ProvvCapozona As Decimal = 0
                            Dim ChiaveAgente As String = ""
                            Dim ProvvAgente As Decimal = 0
                            Dim ChiaveNegozio As String = ""
                            Dim ProvvNegozio As Decimal = 0
                            Dim ChiaveConsorzio As String = ""
                            Dim ChiaveAssociazione As String = ""
                            Dim CodiceAreaManager As String = ""
                            ' A complaint linked to an existing order row reuses all of that row's
                            ' commercial data, so the replacement row matches the original sale.
                            If R.KRigaOrdineColl > 0 Then
                                'In caso occorre recuperare tutti i dati dall'ordine di origine (Ciclo passivo)
                                Dim objRigaOrdine As FunzioniOrdiniVendita.RigaOrdine = RecuperaRigaOrdineVendita(dbDataRead, R.KRigaOrdineColl, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                ' The linked row must still exist; otherwise the order fails
                                ' naming the linked row key.
                                If Not objRigaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & R.KRigaOrdineColl)
                                Omaggio = objRigaOrdine.Omaggio
                                Prezzo = objRigaOrdine.Prezzo
                                PrezzoVendita = objRigaOrdine.PrezzoVendita
                                Sconto1 = objRigaOrdine.Sconto1
                                Sconto2 = objRigaOrdine.Sconto2
                                Sconto3 = objRigaOrdine.Sconto3
                                Sconto4 = objRigaOrdine.Sconto4
                                Sconto5 = objRigaOrdine.Sconto5
                                Sconto6 = objRigaOrdine.Sconto6
                                Sconto7 = objRigaOrdine.Sconto7
                                Sconto8 = objRigaOrdine.Sconto8
                                Sconto9 = objRigaOrdine.Sconto9
                                ' The tenth discount slot takes the row's ScontoNC value, matching
                                ' how the price-list branch fills it.
                                Sconto10 = objRigaOrdine.ScontoNC
                                PrezzoNettoListino = objRigaOrdine.PrezzoNettoListino
                                ' The VAT treatment is looked up from the linked row's VAT code
                                ' and must exist.
                                Assoggettamento = objFunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(dbDataRead, objRigaOrdine.CodiceIva)
                                If (Assoggettamento.Codice Is Nothing OrElse Assoggettamento.Codice.Trim = "") Then Throw New Exception("er_RecuperaAssoggettamentoIva_" & objRigaOrdine.CodiceIva)
                                ChiaveCapozona = objRigaOrdine.Capozona
                                ProvvCapozona = objRigaOrdine.ProvvigioneCapozona
                                ChiaveAgente = objRigaOrdine.Agente
                                ProvvAgente = objRigaOrdine.ProvvigioneAgente
                                ChiaveNegozio = objRigaOrdine.Negozio
                                ProvvNegozio = objRigaOrdine.ProvvigioneNegozio
                                ChiaveConsorzio = objRigaOrdine.Consorzio
                                ChiaveAssociazione = objRigaOrdine.Associazione
                                CodiceAreaManager = objRigaOrdine.AreaManager
                            Else
                                'Calcolo prezzo e sconti
                                'Nessuna riga collegata, preprendo da listino
                                Dim DataValidita As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, TipoDataValiditaListino, objTestata.DataOrdine, objTestata.DataConsegnaRichiesta)
                                Dim CodiceListinoMaster As String = ""
                                ' A master price list is passed only when the customer's financial
                                ' attributes are present (positive code) and name a non-blank
                                ' sales price list.
                                If (objCliente.AttributiFinanziari.Codice > 0 AndAlso _
                                Not (objCliente.AttributiFinanziari.ListinoVendita Is Nothing OrElse _
                                    objCliente.AttributiFinanziari.ListinoVendita.Trim = "")) Then CodiceListinoMaster = objCliente.AttributiFinanziari.ListinoVendita
                                Dim ScaglioneListino As New FunzioniListini.Scaglione()
                                If R.CodiceProdotto <> "" Then
                                    ' Price-list lookup runs only if UTILIZZALISTINO is present
                                    ' and true. Otherwise, or if no bracket with a positive key is
                                    ' found, price and discounts stay 0.
                                    If Parametri.ContainsKey("UTILIZZALISTINO") AndAlso Boolean.Parse(Parametri("UTILIZZALISTINO")) Then
                                        ' The bracket is searched through the write transaction
                                        ' using product, date, quantity, company currency,
                                        ' customer data, the master list and the requested
                                        ' price-list key.
                                        ScaglioneListino = objFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, R.CodiceProdotto, DataValidita, QuantitaRiga, Login.ValutaAzienda, objCliente.Tipo, TipoOrdine.Vendita, objCliente.Codice,
                                                                                                          objCliente.ClienteFatturazione, objCliente.CategoriaAppartenenza, objCliente.Consorzio,
                                                                                                          objCliente.Associazione, "", False, CodiceListinoMaster,
                                                                                                          "", "", ChiaveListino)
                                    End If
                                End If
                                Dim ListinoDettaglio As New FunzioniListini.ListinoDettagliato
                                ' The price and discount fields are copied only when a bracket
                                ' with a positive key was found; the repeated key checks all guard
                                ' that same case.
                                If ScaglioneListino.Chiave > 0 Then ListinoDettaglio = objFunzioniListini.CalcolaListinoDettagliato(ScaglioneListino)
                                If ScaglioneListino.Chiave > 0 Then PrezzoVendita = ListinoDettaglio.Prezzo
                                If ScaglioneListino.Chiave > 0 Then Sconto1 = ListinoDettaglio.Sconto1
                                If ScaglioneListino.Chiave > 0 Then Sconto2 = ListinoDettaglio.Sconto2
                                If ScaglioneListino.Chiave > 0 Then Sconto3 = ListinoDettaglio.Sconto3
                                If ScaglioneListino.Chiave > 0 Then
                                    Sconto4 = ListinoDettaglio.Sconto4
                                    Sconto5 = ListinoDettaglio.Sconto5
                                    Sconto6 = ListinoDettaglio.Sconto6
                                    Sconto7 = ListinoDettaglio.Sconto7
                                    Sconto8 = ListinoDettaglio.Sconto8
                                    Sconto9 = ListinoDettaglio.Sconto9
                                    Sconto10 = ListinoDettaglio.ScontoNC
                                End If
                                Prezzo = PrezzoVendita
                                ' When a sales unit applies, the price is scaled to the base unit.
                                ' For example Qta2 10, QuantitaRiga 4 and PrezzoVendita 3 give
                                ' Prezzo = 30 / 4 = 7.5. A zero row quantity would raise a
                                ' division error, which ends in -1.
                                If Not UMProdotto.UM & "" = "" Then Prezzo = (Qta2 * PrezzoVendita) / QuantitaRiga
                                ' Taken from the detailed price list even when no bracket was
                                ' found, in which case it is the value of a freshly created
                                ' instance.
                                PrezzoNettoListino = ListinoDettaglio.ValoreFinaleReale
                                'Recupero le provvigioni
                                ChiaveCapozona = objCliente.Capozona
                                ChiaveAgente = objCliente.Agente
                                ChiaveNegozio = objCliente.Negozio
                                If Not objFunzioniListini.CalcolaProvvigioni(DBdata, DBdataTran, ScaglioneListino, objCliente, objCliente.AttributiFinanziari,
                                                                                    ChiaveCapozona, ProvvCapozona, ChiaveAgente, ProvvAgente, ChiaveNegozio, ProvvNegozio) Then
                                    Throw New Exception("er_CalcolaProvvigioni")
                                End If
                                Omaggio = False
                                ' Without a linked row the VAT treatment comes from the billing
                                ' customer and the product, and the row is never a free item.
                                Assoggettamento = objFunzioniListini.RecuperaAssoggettamentoIva(dbDataRead, objClienteFatt.Codice, R.CodiceProdotto, "", 0, False, FunzioniAnagrafiche.TipoCausale.Vendita)
                                If (Assoggettamento.Codice Is Nothing OrElse Assoggettamento.Codice.Trim = "") Then Throw New Exception("er_RecuperaAssoggettamentoIva")
                            End If
                            'A questo punto procedo all'inserimento della riga
                            Dim KRiga As Integer = InserisciRigaOrdineVendita(DBdata, DBdataTran, objTestata.Chiave, objTestata.NumeroOrdine, objTestata.DataOrdine,
                                                                              objTestata.IntestatarioOriginale, objTestata.ClienteFatturazione,
                                                                              DataConsegnaRichiesta, DataConsegnaConfermata, 0, 0, objTestata.Causale, objTestata.Magazzino,
                                                                              objTestata.Valuta, Prodotto.TipoProdotto,
                                                                              TipoRigaCicloAttivo.BeneServizio, Prodotto.Codice, Prodotto.UnitaMisura,
                                                                              QuantitaRiga, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5,
                                                                              Sconto6, Sconto7, Sconto8, Sconto9, Sconto10, "NC" & R.NumeroReclamo, Integer.Parse(Date.Now.ToString("yyyyMMdd")),
                                                                              "", False, Assoggettamento.Codice.Trim, "",
                                                                              ChiaveCapozona, ProvvCapozona, ChiaveAgente, ProvvAgente,
                                                                              ChiaveNegozio, ProvvNegozio, 0, "", 0, "", Omaggio, MemorizzaDistintaElos, False,
                                                                              AbilitaApprovigionamento, "", False, True, 0, 0, Descrizione1, objClienteFatt.Consorzio,
                                                                              objClienteFatt.Associazione, objCliente.AreaManager, 0, CodiceConsorzio,
                                                                              Um2, Qta2, PrezzoVendita, False, 0, False, PrezzoNettoListino, 0)
                            ' The row was inserted with the base-unit quantity and the computed
                            ' price, plus the second quantity and unit. Its reference is "NC" plus
                            ' the complaint number, with today's date as a yyyyMMdd integer; a
                            ' non-positive row key aborts everything.
                            If Not KRiga > 0 Then Throw New Exception("er_InserisciRigheOrdine")
                            'Setto la chiave ordine nella riga reclamo
                            Dim lstWhere As New Specialized.StringCollection
                            ' Only this complaint is updated, with the same company filter used
                            ' elsewhere when the company-column mode is on.
                            lstWhere.Add("CHIAVE=" & R.Chiave)
                            If objFunzioniReclami.UsaDittaNuovo Then lstWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                            ' Stores the new order key in KORDINESOST of the complaint. At least
                            ' one updated row is required so that each complaint is linked to the
                            ' order.
                            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_reclami", Chiave, "KORDINESOST", lstWhere) > 0 Then
                                Throw New Exception("er_SetChiaveRigaORdineReclami_" & R.Chiave)
                            End If
                        Next
                        ' Runs once after all rows are inserted, for the new order key.
                        If Not AggiungiFasciRitiroAOrdine(dbDataRead, DBdata, DBdataTran, Chiave, 0) Then Throw New Exception("er_AggiungiFasciRitiroAOrdine_" & Chiave)
                    Else
                        'Manca consorzio 
                        Throw New Exception("er_RecuperaMegaConsorzio_" & objClienteFatt.Codice)
                    End If 'Fine controlli Consorzio
                Else
                    'Manca il cliente dell'ordine
                    Throw New Exception("er_objCliente_" & objTestata.IntestatarioOriginale)
                End If 'Fine controlli cliente
            Else
                'Manca la causale
                Throw New Exception("er_objCausaleVen_" & objTestata.Causale)
            End If
            'Memorizzo il progressivo dell'ordine
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            ' Gets the numbering series for ORDVEN from the sale reason's type and code, taking
            ' the first value of the returned collection as an ArrayList; an empty series aborts.
            Dim Serie As ArrayList = DirectCast(FunzionePegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, objCausale.TipoCausale, objCausale.Codice).Values(0), ArrayList)
            If Not Serie.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDVEN")
            ' The year is the first four digits of DataOrdine as text, for example 12345678 gives
            ' 1234. The counter is set from the order number given by the caller, inside the same
            ' transaction as the order.
            If Not SettaContatoreNumeroOrdineVendita(DBdata, DBdataTran, NumeroOrdine, CInt(DataOrdine.ToString.Substring(0, 4)), Serie) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Metodo per eseguire blocchi in transito degli ordini
    ''' </summary>
    ''' <param name="CodiceCliente">Codice cliente con cui si stanno aggiornando le destinazioni origine merce</param>
    Public Function BloccaRecordOrdineInTransito(ByVal CodiceCliente As String) As Boolean
        'Apro connessione e transazione
        Dim dbDataWrite As New OdbcConnection()
        ' Wrapper that runs the lock overload below in its own transaction. A False result,
        ' including "already locked", becomes an exception, so the wrapper rolls back and returns
        ' False.
        Dim dbDataTranWrite As OdbcTransaction = Nothing
        'Inizio elaborazione
        Try
            dbDataWrite.ConnectionString = Login.DBAziendaString
            dbDataWrite.Open()
            dbDataTranWrite = dbDataWrite.BeginTransaction

            ' The overload returns False both when the customer is already locked and when an
            ' error occurs, so callers cannot tell these apart from the result.
            If Not BloccaRecordOrdineInTransito(dbDataWrite, dbDataTranWrite, CodiceCliente) Then Throw New Exception("er_BloccaRecordOrdineInTransito")

            'Termino la transazione
            dbDataTranWrite.Commit()
            dbDataWrite.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback is guarded because the transaction is Nothing when the connection
            ' failed to open.
            If Not dbDataTranWrite Is Nothing Then dbDataTranWrite.Rollback()
            Return False
        Finally
            ' Closes the connection on failure paths, where the Close above is skipped.
            If Not dbDataWrite.State = ConnectionState.Closed Then dbDataWrite.Close()
        End Try
    End Function

    ''' <summary>
    ''' Metodo per eseguire blocchi in transito degli ordini
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta</param>
    ''' <param name="DBdataTran">Transazione aperta</param>
    ''' <param name="CodiceCliente">Codice cliente con cui si stanno aggiornando le destinazioni origine merce</param>
    Public Function BloccaRecordOrdineInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCliente As String) As Boolean
        ' Takes a per-customer lock by inserting a row into dt_ordven_blkt inside the caller's
        ' transaction; the lock becomes visible to others only when the caller commits.
        Try
            'Verifico se esiste già un record di blocco per il cliente in questione
            Dim strSQL As String

            strSQL = "SELECT * FROM dt_ordven_blkt"
            ' The customer code is passed through Utility.ValidateString with exact matching
            ' before being placed in the query, and a Nothing code becomes an empty string.
            strSQL &= " WHERE CODICECLIENTE='" & Utility.ValidateString(CodiceCliente & "", MatchType.Exact) & "'"
            Dim cmdTmp As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ExecuteScalar reads the first column of the first matching row. A value greater than
            ' zero means a lock already exists, and the method returns False without inserting.
            If cmdTmp.ExecuteScalar > 0 Then Return False
            'già bloccato esco

            'Inserisco nuovo record dichiarando che sto bloccando questo cliente
            strSQL = "INSERT INTO dt_ordven_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICECLIENTE)"
            ' INUSE is set to 1, USERINUSE records the current session ID, and PRGINUSE and
            ' PWPROGRAMMA both store the application tab of the login.
            strSQL &= " VALUES(1,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
            strSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA stores the current company and STATO is left empty.
            strSQL &= "'" & Login.Azienda & "','',"
            strSQL &= "'" & Utility.ValidateString(CodiceCliente, MatchType.Exact) & "')"
            cmdTmp = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Exactly one inserted row is required; otherwise the lock counts as failed and the
            ' caller rolls back.
            If Not cmdTmp.ExecuteNonQuery = 1 Then Throw New Exception("er_BloccaRecordOrdineInTransito")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metodo per eseguire sblocchi in transito degli ordini
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">True per sbloccare tutti i record per il corrente login di lavoro</param>
    ''' <param name="SessionID">False se true per cui occorre passare sessioneid, modalità di sblocco</param>
    Public Function SbloccaRecordOrdineInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        'Apro connessione e transazione
        Dim dbDataWrite As New OdbcConnection()
        ' Wrapper that runs the unlock overload in its own transaction. SbloccaInteroLogin and
        ' SessionID are passed through unchanged, and SessionID defaults to the literal text
        ' "SessionID" when omitted.
        Dim dbDataTranWrite As OdbcTransaction = Nothing
        'Inizio elaborazione
        Try
            dbDataWrite.ConnectionString = Login.DBAziendaString
            dbDataWrite.Open()
            dbDataTranWrite = dbDataWrite.BeginTransaction

            ' A False result from the overload becomes an exception so the transaction is rolled
            ' back and the method returns False.
            If Not SbloccaRecordOrdineInTransito(dbDataWrite, dbDataTranWrite, SbloccaInteroLogin, SessionID) Then _
                Throw New Exception("er_SbloccaRecordOrdineInTransito")

            'Termino la transazione
            dbDataTranWrite.Commit()
            dbDataWrite.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback runs only if a transaction was started before the failure.
            If Not dbDataTranWrite Is Nothing Then dbDataTranWrite.Rollback()
            Return False
        Finally
            ' Closes the connection on failure paths, where the Close above is skipped.
            If Not dbDataWrite.State = ConnectionState.Closed Then dbDataWrite.Close()
        End Try
    End Function

#End Region

#End Region

End Class
