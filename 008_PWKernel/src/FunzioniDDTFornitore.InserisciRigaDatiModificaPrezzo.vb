' Writes and updates supplier delivery-note lines in `dt_ddtfor_rows` through ODBC commands, and
' links received goods to a job (`commessa`). The methods that take a connection and transaction
' run inside the caller's transaction and return -1 or False on failure. The public overloads
' without a connection open one themselves, begin a transaction, delegate to the transactional
' overload, and commit or roll back. `InserisciRigaDDTFor_Dati` builds the raw insert and then
' reads back the new key. `InserisciRiferimentiCommessa` finds or creates the job component before
' recording a purchase request against it. `CalcolaCOQUFreePassRiceMerce` decides whether quality
' inspection can be skipped.
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Data.Odbc

Partial Public Class FunzioniDDTFornitore

    'GESTIONE DDT MAGAZZINO
    Private Function InserisciRiferimentiCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                  ChiaveRigaDDT As Integer, ObjProdotto As FunzioniProdotti.Prodotto,
                                                  CodiceCommessa As String, ChiaveStazione As Integer,
                                                  CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa,
                                                  Quantita As Decimal, UnitaMisura As String,
                                                  ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer,
                                                  TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ObjDDT As TestataDDTFornitore) As Boolean
        ' Every command runs on `DBdata` inside `DBdataTran`, so rows inserted earlier in the same
        ' transaction are visible here. Any failure is logged and returns False, leaving the
        ' rollback to the caller.
        Try
            Dim ObjCommessa As New FunzioniCommessa(Login)
            Dim ObjRichieste As New FunzioniRichieste(Login)

            ' Nothing is done when component creation is disabled or the job code is empty or
            ' blank; the method then returns True without touching the job.
            If CreaComponenteInCommessa <> FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare AndAlso
                (CodiceCommessa & "").Trim <> "" Then
                Dim LineaAcquisto As String = ""
                ' `LineaAcquisto` stays empty unless the company parameter exists and is not
                ' blank; it is passed on to the request-order link below.
                If Login.ParametriAziendali.ContainsKey("LINEAACQUISTODEFAULT") Then
                    If (Login.ParametriAziendali("LINEAACQUISTODEFAULT") & "").trim <> "" Then
                        LineaAcquisto = Login.ParametriAziendali("LINEAACQUISTODEFAULT")
                    End If
                End If

                Dim ChiaveRigaComponente As Integer = 0
                Dim ChiaveStazionePadre As String = ""

                Dim CMD As OdbcCommand = Nothing
                Dim Query As String = ""

                ' `ChiaveStazionePadre` is a string so that an empty value can match root-level
                ' rows, whose `CHIAVEPADRE` is an empty string.
                If CreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaComponente Then
                    ' A positive station becomes its number as text (15 gives "15"); zero or less
                    ' gives "", so the component hangs directly under the job root.
                    ChiaveStazionePadre = IIf(ChiaveStazione > 0, ChiaveStazione, "")
                Else
                    ' For the other creation modes the parent is an existing node of the job under
                    ' the station, or at the root when there is no station. `CreaAggiuntivo`
                    ' restricts it to the `AGGIUNTIVI` node and `CreaAnticipi` to the `ANTICIPI`
                    ' node; any other value adds no product filter.
                    Query = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICECOMMESSA=?"
                    If ChiaveStazione > 0 Then
                        Query = Query & " AND CHIAVEPADRE=?"
                    Else
                        Query = Query & " AND CHIAVEPADRE=''"
                    End If
                    Select Case CreaComponenteInCommessa
                        Case FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAggiuntivo
                            Query = Query & " AND CODICEPRODOTTO='AGGIUNTIVI'"
                        Case FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAnticipi
                            Query = Query & " AND CODICEPRODOTTO='ANTICIPI'"
                    End Select
                    CMD = New OdbcCommand(Query, DBdata, DBdataTran)
                    CMD.Parameters.AddWithValue("?", CodiceCommessa & "")
                    ' ODBC binds `?` by position, and the second placeholder exists only when a
                    ' station was given, so its value is added under the same condition.
                    If ChiaveStazione > 0 Then CMD.Parameters.AddWithValue("?", ChiaveStazione & "")
                    Dim result As Object = CMD.ExecuteScalar()
                    ' A missing parent node aborts the whole operation; the message carries the
                    ' job code and the station key.
                    If result Is Nothing OrElse result Is DBNull.Value Then Throw New Exception("er_ChiaveStazioneXInserimento_Commessa_" & CodiceCommessa & "_ChiavePadre_" & ChiaveStazione)
                    ChiaveStazionePadre = Integer.Parse(result)
                End If

                'cerco se c'è già il componente da ordinare...
                Query = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICECOMMESSA=?"
                Query = Query & " AND CHIAVEPADRE=?"
                Query = Query & " AND CODICEPRODOTTO=?"
                CMD = New OdbcCommand(Query, DBdata, DBdataTran)
                CMD.Parameters.AddWithValue("?", CodiceCommessa & "")
                CMD.Parameters.AddWithValue("?", ChiaveStazionePadre & "")
                CMD.Parameters.AddWithValue("?", ObjProdotto.Codice & "")
                Dim result1 As Object = CMD.ExecuteScalar
                ' `ChiaveRigaComponente` stays 0 when no such component exists, which selects the
                ' insert branch below.
                If Not result1 Is Nothing AndAlso result1 IsNot DBNull.Value Then ChiaveRigaComponente = Integer.Parse(result1)

                ' An existing component has the received quantity added to it: 4 already on the
                ' job plus 3 received gives 7. Its `Recupero` value is passed back unchanged.
                If ChiaveRigaComponente > 0 Then
                    'c'è già come componente, aggiorno/aggiungo la qtà
                    Dim ObjDettaglioCommessa As FunzioniCommessa.DettaglioRigaCommessa =
                        ObjCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveRigaComponente)
                    If Not ObjDettaglioCommessa.Chiave > 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_Key_" & ChiaveRigaComponente)

                    If Not ObjCommessa.ModificaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveRigaComponente,
                                                                     ObjProdotto.Codice, ObjDettaglioCommessa.Quantita + Quantita, ObjDettaglioCommessa.Recupero) Then Throw New Exception("er_ModificaDettaglioRigaCommessa_KeyDettaglio_" & ChiaveRigaComponente)
                Else
                    'non c'è come componente, lo aggiungo inserendo prima la riga prodotto da ordinare, recuperando la chiave della riga prodotto della commessa capostipite
                    Query = "SELECT CHIAVE FROM dt_commes_rows WHERE CODICECOMMESSA=? AND CODICEPRODOTTO<>'PROGETTAZIONE'"
                    CMD = New OdbcCommand(Query, DBdata, DBdataTran)
                    CMD.Parameters.AddWithValue("?", CodiceCommessa & "")
                    ' When no row matches, `ExecuteScalar` returns Nothing, which becomes 0 here
                    ' and is rejected by the next check.
                    Dim ChiavePadre As Integer = CMD.ExecuteScalar()
                    If Not ChiavePadre > 0 Then Throw New Exception("er_recuperorigacommessa_" & CodiceCommessa & "_CODICEPRODOTTO<>'PROGETTAZIONE'")

                    ChiaveRigaComponente = ObjCommessa.InserisciDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa,
                                                                                      ChiavePadre, ChiaveStazionePadre, ObjProdotto.Codice, Quantita, False, False, "")
                    If Not ChiaveRigaComponente > 0 Then Throw New Exception("er_InserisciDettaglioRigaCommessa_Commessa_" & CodiceCommessa)
                End If

                'ho già la commessa cosi in questo modo non ricalcolo tutte le quantita da commessa capostipite... ma è un olee..
                Dim ChiaveRichiesta As Integer = ObjRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, ObjProdotto.Codice,
                                                                                           UnitaMisura, Quantita, ChiaveRigaComponente, CodiceCommessa, "Creata Aut. Da DDT fornitore")
                If Not ChiaveRichiesta > 0 Then Throw New Exception("er_InserisciRichiesta_Prodotto_" & ObjProdotto.Codice)
                ' Links the request to the order line and to this delivery-note line and header,
                ' with the header date. The invoice fields are zero and `TipoFattura.Nessuno`
                ' because no invoice exists yet.
                If Not ObjRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ChiaveRichiesta, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, Quantita,
                                                                        LineaAcquisto, ObjDDT.DataDDT, ObjDDT.Chiave, TipoDDT.Acquisto, ChiaveRigaDDT,
                                                                        0, TipoFattura.Nessuno, 0) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_KeyRichiesta_" & ChiaveRichiesta)

                ' Re-reads the component after the request is recorded; only a missing row, key
                ' zero or less, is treated as an error.
                Dim ObjDettaglioCommessa1 As FunzioniCommessa.DettaglioRigaCommessa =
                        ObjCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveRigaComponente)
                If Not ObjDettaglioCommessa1.Chiave > 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveRigaComponente)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when a received line can skip quality inspection. Only `Normale` lines qualify.
    ''' Subcontract orders check the subcontract-receipt plan and purchase orders the
    ''' purchase-receipt plan, in the same order for both. A product plan of `FreePass` comes first,
    ''' then a header whose triangulation is `SenzaOrdine`, then, for a product plan of `asDefault`,
    ''' the control specification assigned by family, product and supplier.
    ''' </summary>
    Public Function CalcolaCOQUFreePassRiceMerce(ByRef DBdataRead As OdbcConnection, TipoRiga As TipoRigaCicloAttivo,
                                                 TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, objProdotto As FunzioniProdotti.Prodotto,
                                                 objDDTFor As TestataDDTFornitore,
                                                 objProdCOQU As FunzioniProdotti.ParametriControlloQualita) As Boolean
        Try
            ' Kit, under-stock and every other non-normal line type always return False.
            If TipoRiga <> TipoRigaCicloAttivo.Normale Then Return False
            Dim objControlloQualita As New FunzioniControlloQualita(Login)
            If TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Conto_Lavoro Then
                If objProdCOQU.ControlloQualita_RicezioneContoLavoro = FunzioniControlloQualita.PianoIspezione.FreePass Then
                    Return True
                ElseIf objDDTFor.Triangolazione = FunzioniDDTFornitore.Triangolazione.SenzaOrdine Then
                    Return True
                ElseIf objProdCOQU.ControlloQualita_RicezioneContoLavoro = FunzioniControlloQualita.PianoIspezione.asDefault Then
                    ' Falls back to the specification assigned for subcontractor receipt; it
                    ' grants a pass only if one is found (key above zero) and its own plan is
                    ' `FreePass`.
                    Dim objCAP As FunzioniControlloQualita.CapitolatoControllo =
                        objControlloQualita.RecuperaCapitolatoControlloAssegnato(DBdataRead, objProdotto.Famiglia,
                                                                                 objProdotto.Codice, objDDTFor.Fornitore, "", FunzioniControlloQualita.TipoControllo.RiceTerzista)
                    If objCAP.Chiave > 0 AndAlso objCAP.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then Return True
                End If
            Else
                If objProdCOQU.ControlloQualita_RicezioneAcquisto = FunzioniControlloQualita.PianoIspezione.FreePass Then
                    Return True
                ElseIf objDDTFor.Triangolazione = FunzioniDDTFornitore.Triangolazione.SenzaOrdine Then
                    Return True
                ElseIf objProdCOQU.ControlloQualita_RicezioneAcquisto = FunzioniControlloQualita.PianoIspezione.asDefault Then
                    ' Same fallback as the subcontract branch, using the supplier-receipt control
                    ' type.
                    Dim objCAP As FunzioniControlloQualita.CapitolatoControllo =
                        objControlloQualita.RecuperaCapitolatoControlloAssegnato(DBdataRead, objProdotto.Famiglia,
                                                                                 objProdotto.Codice, objDDTFor.Fornitore, "", FunzioniControlloQualita.TipoControllo.RiceFornitore)
                    If objCAP.Chiave > 0 AndAlso objCAP.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then Return True
                End If
            End If
            ' Any other product plan, or a specification that is missing or not `FreePass`, means
            ' inspection is required.
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An error also returns False, which means inspection is required.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row into `dt_ddtfor_rows` inside the caller's transaction and returns its new
    ''' `CHIAVE`, or -1 on failure. Strings go through `?` parameters, while numbers, keys and enum
    ''' codes are written directly into the SQL text.
    ''' </summary>
    Public Function InserisciRigaDDTFor_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                             Fornitore As String, Causale As String, MagazzinoOrigine As String,
                                             MagazzinoDestinazione As String, Prodotto As String, UnitaMisura As String,
                                             Quantita As Double, Prezzo As Double,
                                             ChiaveOrdine As Integer, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ChiaveRigaOrdine As Integer, SaldaRigaOrdine As Boolean,
                                             ChiaveDDT As Integer, NumeroDDT As String, DataDDT As Integer,
                                             AvanzamentoFatturazione As AvanzamentoDDTFornitore, ValoreFatturato As Double, QuantitaEvasa As Double,
                                             CodiceCommessa As String, ChiaveLotto As Integer, ChiaveTestataLotto As Integer,
                                             Valuta As String, Cambio As Decimal, PrezzoInValuta As Decimal, DescProdotto As String,
                                             ByRef TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, VoceDiCosto As String, ChiaveRigaReso As Integer,
                                             CentroDiCosto As String, kkit As Integer, ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale,
                                             ChiavePrebolla As Integer, ChiaveRigaPrebolla As Integer) As Integer
        Try
            ' Kit and under-stock lines are always stored with quantity 1, whatever was passed.
            If TipoRiga = TipoRigaCicloAttivo.Kit OrElse TipoRiga = TipoRigaCicloAttivo.Sottoscorta Then Quantita = 1
            Dim Query As String = "INSERT INTO dt_ddtfor_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEFORNITORE,CAUSALE,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,"
            Query = Query & "PRODOTTO,UM,QUANTITA,PREZZO,DATACREAZIONE,TIPORIGA,NUMERORIGA,CHIAVEORDINE,TIPOORDINE,CHIAVERIGAORDINE,SALDARIGAORDINE,CHIAVEDDT,NUMERODDT,DATADDT,AVANZAMETOFATTURAZIONE,VALOREFATTURATO,"
            Query = Query & "QUANTITAEVASA,CODICECOMMESSA,CHIAVELOTTO,CHIAVETESTATALOTTO,VALUTA,CAMBIO,PREZZOINVALUTA,DESCPRODOTTO,VOCEDICOSTO,ETICHNASCOSTA,ETICHETTESTAMPATE,CHIAVERIGARESO,CENTRODICOSTO,KKIT,"
            Query = Query & "COMPORTAMENTOCAUSALE,CHIAVEPREBOLLA,CHIAVERIGAPREBOLLA)"
            ' `INUSE` is 0 and `PRGINUSE` empty; `USERINUSE` receives the session ID, which the
            ' key lookup after the insert relies on.
            Query = Query & " VALUES(0,?,'',"
            Query = Query & "CURRENT_TIMESTAMP,?,?,"
            Query = Query & "?,'',"
            ' The new key is the highest existing `CHIAVE` plus one, or 1 on an empty table.
            Query = Query & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtfor_rows AS NEWK),"
            Query = Query & "?,"
            Query = Query & "?,"
            Query = Query & "?,"
            Query = Query & "?,"
            Query = Query & "?,"
            Query = Query & "?,"
            ' Numbers are rounded to 6 decimals and any comma is turned into a dot, because
            ' `ToString` follows the current culture. Under an Italian culture, 2.5 prints as
            ' "2,5" and would split into two SQL values.
            Query = Query & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Query = Query & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            ' `DATACREAZIONE` is stored as an eight-digit year-month-day number taken from the
            ' server clock.
            Query = Query & DateTime.Now.ToString("yyyyMMdd") & ","
            ' The line type enum is written as its integer value.
            Query = Query & TipoRiga & ","
            ' Line numbers are counted per delivery note: the first line of note 120 gets 1, and
            ' the next one gets the previous maximum plus one.
            Query = Query & "(SELECT COALESCE(MAX(NUMERORIGA)+1,1) FROM dt_ddtfor_rows AS NEWORD WHERE CHIAVEDDT=" & ChiaveDDT & "),"
            Query = Query & ChiaveOrdine & ","
            ' The order type is stored as a letter code: `A` purchase, `C` subcontract, `P`
            ' production, and an empty string for none.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Nessuno : Query = Query & "'',"
                Case TelnoVan.TelnoVan.TipoOrdine.Ordine_Acquisto : Query = Query & "'A',"
                Case TelnoVan.TelnoVan.TipoOrdine.Conto_Lavoro : Query = Query & "'C',"
                Case TelnoVan.TelnoVan.TipoOrdine.Ordine_Produzione : Query = Query & "'P',"
            End Select
            Query = Query & ChiaveRigaOrdine & ","
            ' The balance flag is stored as the text 'true' or 'false'.
            Query = Query & "'" & SaldaRigaOrdine.ToString.ToLower & "',"
            Query = Query & ChiaveDDT & ","
            Query = Query & "?,"
            Query = Query & DataDDT & ","
            ' Invoicing progress is stored as `N` not started, `P` partial or `C` completed.
            Select Case AvanzamentoFatturazione
                Case AvanzamentoDDTFornitore.NonIniziata : Query = Query & "'N',"
                Case AvanzamentoDDTFornitore.Parziale : Query = Query & "'P',"
                Case AvanzamentoDDTFornitore.Completata : Query = Query & "'C',"
            End Select
            Query = Query & Math.Round(ValoreFatturato, 6).ToString.Replace(",", ".") & ","
            Query = Query & Math.Round(QuantitaEvasa, 6).ToString.Replace(",", ".") & ","
            Query = Query & "?,"
            Query = Query & ChiaveLotto & ","
            Query = Query & ChiaveTestataLotto & ","
            Query = Query & "?,"
            Query = Query & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            Query = Query & Math.Round(PrezzoInValuta, 6).ToString.Replace(",", ".") & ","
            Query = Query & "?,"
            Query = Query & "?,"
            ' `ETICHNASCOSTA` and `ETICHETTESTAMPATE` always start at 0 on a new line.
            Query = Query & "0,0,"
            Query = Query & ChiaveRigaReso & ","
            Query = Query & "?," & kkit & ","
            Query = Query & CInt(ComportamentoCausale) & ","
            Query = Query & ChiavePrebolla & ","
            Query = Query & ChiaveRigaPrebolla
            Query = Query & ")"

            Dim CMD As New OdbcCommand(Query, DBdata, DBdataTran)
            ' The 16 values below must stay in the order of the `?` marks in the text:
            ' `USERINUSE`, `PWUTENTE`, `PWPROGRAMMA`, `DITTA`, the six supplier, warehouse,
            ' product and unit fields, then `NUMERODDT`, `CODICECOMMESSA`, `VALUTA`,
            ' `DESCPRODOTTO`, `VOCEDICOSTO` and `CENTRODICOSTO`.
            CMD.Parameters.AddWithValue("?", Login.SessionID & "")
            CMD.Parameters.AddWithValue("?", Login.Utente & "")
            CMD.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("?", Login.Azienda & "")
            CMD.Parameters.AddWithValue("?", Fornitore & "")
            CMD.Parameters.AddWithValue("?", Causale & "")
            CMD.Parameters.AddWithValue("?", MagazzinoOrigine & "")
            CMD.Parameters.AddWithValue("?", MagazzinoDestinazione & "")
            CMD.Parameters.AddWithValue("?", Prodotto & "")
            CMD.Parameters.AddWithValue("?", UnitaMisura & "")
            CMD.Parameters.AddWithValue("?", NumeroDDT & "")
            CMD.Parameters.AddWithValue("?", CodiceCommessa & "")
            CMD.Parameters.AddWithValue("?", Valuta & "")
            CMD.Parameters.AddWithValue("?", DescProdotto & "")
            ' Cost item and cost centre are trimmed before storing; the other strings are stored
            ' as given, with Nothing turned into "".
            CMD.Parameters.AddWithValue("?", (VoceDiCosto & "").Trim)
            CMD.Parameters.AddWithValue("?", (CentroDiCosto & "").Trim)
            ' Exactly one inserted row is required; anything else aborts with -1.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaDDTFornitore_Dati")

            'RECUPERO CHIAVE INSERITA
            Dim ChiaveRiga As Integer = 1
            ' The new key is read back as the highest `CHIAVE` whose `USERINUSE` holds this
            ' session's ID, the value the insert just wrote.
            Query = "SELECT MAX(CHIAVE) FROM dt_ddtfor_rows WHERE USERINUSE = ?"
            CMD = New OdbcCommand(Query, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("?", Login.SessionID & "")
            Dim Risultato As String = CMD.ExecuteScalar & ""
            ' An empty result leaves the starting value of 1.
            If Risultato <> "" Then ChiaveRiga = Integer.Parse(Risultato)

            Return ChiaveRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Self-contained price change: opens its own connection and transaction, delegates to the
    ''' transactional overload, and commits only when it returns True.
    ''' </summary>
    Public Function ModificaPrezzoRigaDDTFornitore(ByVal Chiave As Integer, ByVal Valuta As String, ByVal Cambio As Decimal,
                                                   ByVal PrezzoInValutaDDT As Decimal, ByVal PrezzoInValutaAzienda As Decimal,
                                                   ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaPrezzoRigaDDTFornitore(DBData, DBDataTran, Chiave, Valuta, Cambio, PrezzoInValutaDDT, PrezzoInValutaAzienda,
                                                  AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine) Then Throw New Exception("er_ModificaPrezzoRigaDDTFornitore")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing when opening or beginning failed, and then there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The state check avoids closing the connection a second time after the success path
            ' has closed it.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Changes a line's price inside the caller's transaction. It then updates the billed value on
    ''' the linked purchase or subcontract order line, and optionally the order header and note
    ''' header, returning False on any failure.
    ''' </summary>
    Public Function ModificaPrezzoRigaDDTFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                   ByVal Chiave As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal PrezzoInValutaDDT As Decimal,
                                                   ByVal PrezzoInValutaAzienda As Decimal, ByVal AggiornaTestataDDT As Boolean,
                                                   ByVal AggiornaAvanzamentoBollettazioneTestataOrdine As Boolean) As Boolean
        Try
            ' The line is read before the update so that its old document-currency price is still
            ' available for the order adjustment below.
            Dim ObjRigaDDT As RigaDDT = RecuperaRigaDDTFornitore(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not ObjRigaDDT.Chiave > 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")

            ' The company-currency price goes into `PREZZO` and the document-currency price into
            ' `PREZZOINVALUTA`.
            If Not ModificaPrezzoRigaDDTFornitore_Dati(DBdata, DBdataTran, Chiave, Valuta, Cambio, PrezzoInValutaDDT, PrezzoInValutaAzienda) Then
                Throw New Exception("er_ModificaPrezzoRigaDDTFornitore_Dati")
            End If

            ' Only lines linked to an order line are adjusted. The order method receives the line
            ' quantity, the new price and the old price, so it can replace the line's previous
            ' value with the new one.
            If ObjRigaDDT.ChiaveRigaOrdine > 0 AndAlso ObjRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Ordine_Acquisto Then
                Dim objOrdAcq As New FunzioniOrdiniAcquisto(Login)
                If Not objOrdAcq.AggiornaValoreBollettatoRigaOrdineAcquisto(DBdata, DBdataTran, ObjRigaDDT.ChiaveRigaOrdine, ObjRigaDDT.Quantita,
                                                                  PrezzoInValutaDDT, ObjRigaDDT.PrezzoInValutaDDT) Then Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineAcquisto")
                ' Refreshing the order header's progress is optional, so a caller changing several
                ' lines can run it once at the end.
                If AggiornaAvanzamentoBollettazioneTestataOrdine Then
                    If Not objOrdAcq.AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBdata, DBdataTran, ObjRigaDDT.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto")
                End If
            ElseIf ObjRigaDDT.ChiaveRigaOrdine > 0 AndAlso ObjRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Conto_Lavoro Then
                Dim objOrdCV As New FunzioniOrdiniContoLavoro(Login)
                If Not objOrdCV.AggiornaValoreBollettatoRigaOrdineContoLavoro(DBdata, DBdataTran, ObjRigaDDT.ChiaveRigaOrdine, ObjRigaDDT.Quantita,
                                                                              PrezzoInValutaDDT, ObjRigaDDT.PrezzoInValutaDDT) Then Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineContoLavoro")
                If AggiornaAvanzamentoBollettazioneTestataOrdine Then
                    If Not objOrdCV.AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ObjRigaDDT.ChiaveOrdine) Then Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineContoLavoro")
                End If
            End If

            'la modifica del valore bolletato è senza storico sull'evento... potrei backuppare il ddt con un fixed
            If AggiornaTestataDDT Then
                ' The note header is refreshed from the lines only on request, after every
                ' line-level change above has succeeded.
                If Not AggiornaTestataDDTFornitore(DBdata, DBdataTran, ObjRigaDDT.ChiaveDDT) Then
                    Throw New Exception("er_AggiornaTestataDDTFornitore")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the new currency, exchange rate and prices onto one line and stamps it with the
    ''' current user and program.
    ''' </summary>
    Private Function ModificaPrezzoRigaDDTFornitore_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRiga As Integer,
                                                         Valuta As String, Cambio As Decimal, PrezzoInValuta As Decimal, Prezzo As Decimal) As Boolean
        Try
            Dim Query As String = "UPDATE dt_ddtfor_rows"
            Query = Query & " SET PWDATA=CURRENT_TIMESTAMP,"
            Query = Query & " PWUTENTE=?,"
            Query = Query & " PWPROGRAMMA=?,"
            ' `PREZZO` receives the company-currency price, which the caller passes as `Prezzo`.
            ' Values are rounded to 6 decimals with a dot as the separator.
            Query = Query & " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            Query = Query & " VALUTA=?,"
            Query = Query & " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            Query = Query & " PREZZOINVALUTA=" & Math.Round(PrezzoInValuta, 6).ToString.Replace(",", ".")
            ' The key is written into the text, so only `PWUTENTE`, `PWPROGRAMMA` and `VALUTA` are
            ' bound, in that order.
            Query = Query & " WHERE CHIAVE=" & ChiaveRiga
            Dim CMD As OdbcCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("?", Login.Utente & "")
            CMD.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("?", Valuta & "")
            ' A missing key updates 0 rows and is reported as a failure.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPrezzoRigaDDTFornitore_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    'GESTIONE DDT FORNITORE
    Public Function ModificaQuantitaRigaDDTFornitore(ByVal ChiaveRiga As Integer, ByVal Quantita As Decimal, ByVal AggiornaTestataDDT As Boolean) As Boolean
        ' Self-contained quantity change: opens its own connection and transaction and delegates
        ' to the transactional overload with the same name.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' A False result is turned into an exception so the catch rolls back instead of
            ' committing.
            If Not ModificaQuantitaRigaDDTFornitore(DBData, DBDataTran, ChiaveRiga, Quantita, AggiornaTestataDDT) Then
                Throw New Exception("er_ModificaQuantitaRigaDDTFornitore")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' Rollback runs only when the transaction was begun; a failure in `Open` leaves it
            ' Nothing.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path; after a successful commit it is already
            ' closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
