Imports System.Data.Odbc
Imports TelnoVan
Imports Siberix
Imports OfficeOpenXml.Style
Partial Public Class FunzioniPremi

#Region "Calcolo"
    ''' <summary>
    ''' Recupera la testata della fattura di vendita e applica ad essa i filtri presenti e restituisce l'imponibile che concorre al calcolo del premio considerando anche gli sconti pagamento o meno
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="KPremio"></param>
    ''' <param name="KFatt"></param>
    ''' <param name="listaRighe"></param>
    ''' <param name="hashFiltri"></param>
    ''' <param name="ConsideraScontiPag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaDettaglioFatturaCalcolo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPremio As Integer, ByVal KFatt As Integer, ByRef listaRighe As ArrayList, ByVal hashFiltri As Hashtable, ByVal ConsideraScontiPag As Boolean) As FunzioniFattureVendita.TestataFatturaVendita
        'Procedura
        Try
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim mhashcache As New Hashtable
            Dim Premio As Premio = RecuperaPremio(DBData, DBDataTran, KPremio)
            If Premio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPremio_" & KPremio)
            End If
            Dim COmpetenza As CompetenzaPremio = RecuperaCompetenza(DBData, DBDataTran, KPremio)
            If COmpetenza.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCompetenza_" & KPremio)
            End If
            'Causali valide, cioè solo le non escluse dai premi
            Dim SQLCausaliValide As String = "SELECT CODICE FROM an_causaliven WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                             " AND (STATO IS NULL OR STATO = '')" & _
                                             " AND ESCLUDIDAPREMI = 0"
            Dim SQLVociDiSpesaValide As String = "SELECT DISTINCT CODICE FROM an_vocidispesa WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                                  " AND (STATO IS NULL OR STATO = '')" & _
                                                  " AND CONSIDERAINSTATISTICHE='true'"
            'Creazione Query
            Dim Sql As String = "SELECT * FROM vl_fatven_prod" 'Select Riga
            Sql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                    " AND (STATO IS NULL OR STATO = '')"
            ' If DataCalcolo is neither value, no date range is added, and every matching line of
            ' the invoice is counted regardless of date.
            Select Case COmpetenza.DataCalcolo
                Case DataCalcoloPremio.DataCompetenza
                    ' ValiditaDa and ValiditaA are appended without quotes, so the date columns
                    ' are compared as numbers against them.
                    Sql &= " AND DATACOMPETENZA >= " & Premio.ValiditaDa
                    Sql &= " AND DATACOMPETENZA <= " & Premio.ValiditaA
                Case DataCalcoloPremio.DataFattura
                    Sql &= " AND DATAFATTURA >= " & Premio.ValiditaDa
                    Sql &= " AND DATAFATTURA <= " & Premio.ValiditaA
            End Select
            Sql &= " AND OMAGGIO = 0" 'per non prendere le righe in omaggio
            ' Lines whose causale is flagged ESCLUDIDAPREMI, or belongs to another company, are
            ' dropped here. Every causale that survives must be found by RecuperaCausaleVendita
            ' below, or the whole invoice fails.
            Sql &= " AND CAUSALE IN (" & SQLCausaliValide & ")" ' per prendere solo causali valide per il premio
            Sql &= " AND ("
            Sql &= "    (TIPORIGA = '3')"
            ' Type 2 lines count only when their code is a voce di spesa marked for statistics.
            ' Types 1, 3 and 5 count unconditionally, and any other type is excluded.
            Sql &= " OR (TIPORIGA = '2' AND CODICEARTICOLO IN(" & SQLVociDiSpesaValide & "))"
            Sql &= " OR (TIPORIGA = '1')"
            Sql &= " OR (TIPORIGA = '5')"
            Sql &= ")"
            Sql &= " AND CHIAVEFATTURA = " & KFatt
            'Creazione della where per il filtro della query
            Dim StrSQLWhere As String = CreaSQLWhere(Premio, hashFiltri)
            If (StrSQLWhere Is Nothing OrElse StrSQLWhere.Trim = "") Then
                Throw New Exception("er_CreaSQLWhere")
            End If
            Sql &= StrSQLWhere
            Dim ObjOdbcCommand As OdbcCommand
            If DBDataTran IsNot Nothing Then
                ObjOdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            Else
                ObjOdbcCommand = New OdbcCommand(Sql, DBData)
            End If
            'Parametri della ditta nell'ordine in cui compaiono nella query
            ObjOdbcCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ObjOdbcCommand.Parameters.AddWithValue("DITTA_CAUSALI", Login.Azienda & "")
            ObjOdbcCommand.Parameters.AddWithValue("DITTA_VOCI", Login.Azienda & "")
            Dim ObjDataAdapter As New OdbcDataAdapter(ObjOdbcCommand)
            Dim ObjDataTable As New DataTable
            ObjDataAdapter.Fill(ObjDataTable)
            Dim EnumeratoreRighe As IEnumerator = ObjDataTable.Rows.GetEnumerator
            'Recupero delle righe e verifico se le causali sono di nota di credito
            Dim Causale As New FunzioniAnagrafiche.CausaleVendita
            Dim ObjRigaFattura As New FunzioniFattureVendita.RigaFattura
            While EnumeratoreRighe.MoveNext
                ObjRigaFattura = New FunzioniFattureVendita.RigaFattura
                ObjRigaFattura.ChiaveFattura = CType(EnumeratoreRighe.Current("CHIAVEFATTURA"), String)
                ObjRigaFattura.VaTot = CType(EnumeratoreRighe.Current("VATOT"), Decimal)
                If ConsideraScontiPag Then
                    ObjRigaFattura.VaScontoPag = CType(EnumeratoreRighe.Current("VASCONTOPAG"), Decimal)
                End If
                ObjRigaFattura.ClienteFatturazione = CType(EnumeratoreRighe.Current("CLIENTEFATTURAZIONE"), String)
                ObjRigaFattura.ClienteSpedizione = CType(EnumeratoreRighe.Current("CLIENTESPEDIZIONE"), String)
                ObjRigaFattura.NumeroFattura = CType(EnumeratoreRighe.Current("NUMEROFATTURA"), String)
                ObjRigaFattura.CausaleVendita = CType(EnumeratoreRighe.Current("CAUSALE"), String)
                ObjRigaFattura.CodiceIntestatario = CType(EnumeratoreRighe.Current("INTESTATARIO"), String)
                ObjRigaFattura.DataFattura = CType(EnumeratoreRighe.Current("DATAFATTURA"), Integer)
                'Recupero della causale di vendita per verificare se è di nota di credito e quindi invertire il segno del valore della riga
                If mhashcache.ContainsKey(EnumeratoreRighe.Current("CAUSALE")) Then
                    Causale = DirectCast(mhashcache.Item(EnumeratoreRighe.Current("CAUSALE")), FunzioniAnagrafiche.CausaleVendita)
                    If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        ' Credit notes reduce the bonus base. For example, a line of 250.00 under
                        ' a NotaAccredito causale is stored as -250.00.
                        ObjRigaFattura.VaTot *= -1
                        ObjRigaFattura.VaScontoPag *= -1
                    End If
                Else
                    Causale = ObjFunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, EnumeratoreRighe.Current("CAUSALE") & "")
                    If (Causale.Codice Is Nothing OrElse Causale.Codice.Trim = "") Then
                        Throw New Exception("er_RecuperaCausaleVendita_" & EnumeratoreRighe.Current("CAUSALE"))
                    End If
                    If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        ObjRigaFattura.VaTot *= -1
                        ObjRigaFattura.VaScontoPag *= -1
                    End If
                    mhashcache.Add(EnumeratoreRighe.Current("CAUSALE"), Causale)
                End If
                ' The list is only appended to, never cleared. The grouping below sums every row
                ' it holds, so anything already in it counts toward this invoice.
                listaRighe.Add(ObjRigaFattura)
            End While
            'Raggruppamento delle righe per determinare l'imponibile
            Dim ObjTestataFattura As FunzioniFattureVendita.TestataFatturaVendita = ObjFunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, KFatt)
            ' This header only confirms the invoice exists. The returned object is built from the
            ' filtered rows, not from it.
            If ObjTestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KFatt)
            End If
            Dim ImponibilePremio As New FunzioniFattureVendita.TestataFatturaVendita
            If (listaRighe IsNot Nothing AndAlso listaRighe.Count > 0) Then
                For Each ObjRiga As FunzioniFattureVendita.RigaFattura In listaRighe
                    ' The first row seeds the result, since Chiave is not positive until it is
                    ' set. Later rows only add their amounts and shipping customers. Header fields
                    ' such as the billing customer and number come from the first row alone.
                    If ImponibilePremio.Chiave > 0 Then
                        ' Each line is rounded to 2 decimals, away from zero, before summing. For
                        ' example, 10.005 becomes 10.01 and -10.005 becomes -10.01, so the total
                        ' is the sum of the rounded lines.
                        ImponibilePremio.Totale += Math.Round(ObjRiga.VaTot, 2, MidpointRounding.AwayFromZero)
                        If ConsideraScontiPag Then
                            ImponibilePremio.vaScontoPag += Math.Round(ObjRiga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
                        End If
                        'Concatenazione cliente di spedizione in testata
                        If ("," & ImponibilePremio.RifClieSped).IndexOf("," & ObjRiga.ClienteSpedizione & ",") = -1 Then
                            ImponibilePremio.RifClieSped &= ObjRiga.ClienteSpedizione & ","
                        End If
                    Else
                        ImponibilePremio = New FunzioniFattureVendita.TestataFatturaVendita
                        ImponibilePremio.Chiave = CType(ObjRiga.ChiaveFattura, Integer)
                        ImponibilePremio.Totale = Math.Round(ObjRiga.VaTot, 2, MidpointRounding.AwayFromZero)
                        If ConsideraScontiPag Then
                            ImponibilePremio.vaScontoPag = Math.Round(ObjRiga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
                        End If
                        ImponibilePremio.ClienteFatturazione = ObjRiga.ClienteFatturazione
                        ImponibilePremio.RifClieSped = ObjRiga.ClienteSpedizione & ","
                        ImponibilePremio.NumeroFattura = ObjRiga.NumeroFattura
                        ImponibilePremio.Causale = ObjRiga.CausaleVendita
                        ImponibilePremio.IntestatarioOriginale = ObjRiga.CodiceIntestatario
                        ImponibilePremio.DataFattura = ObjRiga.DataFattura
                    End If
                Next
            End If
            'Eliminazione eventuale virgola finale del riferimento cliente di spedizione della fattura
            If (ImponibilePremio.RifClieSped IsNot Nothing AndAlso ImponibilePremio.RifClieSped.Trim.EndsWith(",")) Then
                ' The string is kept as "C1,C2" without the trailing comma left by the
                ' concatenation.
                ImponibilePremio.RifClieSped = ImponibilePremio.RifClieSped.Trim.TrimEnd(","c)
            End If
            ' When no line passes the filters, this is an empty header whose Chiave was never set.
            ' A failure instead returns Nothing.
            Return ImponibilePremio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Effettua il calcolo del premio e lo salva a database e la suddivisione in base alla competenza del premio
    ''' </summary>
    ''' <param name="ObjPremio"></param>
    ''' <param name="HashFiltri"></param>
    ''' <param name="ArrayDettagli"></param>
    ''' <param name="Ricalcola"></param>
    ''' <param name="Forzato"></param>
    ''' <param name="DataLastJob"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaPremiDaFatture(ByVal ObjPremio As Premio, _
                                          ByVal HashFiltri As Hashtable, _
                                          ByVal ArrayDettagli As ArrayList, _
                                          ByVal Ricalcola As Boolean, _
                                          ByVal Forzato As Boolean, _
                                          ByVal ConsideraScontiPag As Boolean, _
                                          Optional ByVal DataLastJob As Date = Nothing) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The connection opened here is passed to the overload, and it is closed again in
            ' Finally if an exception skips the Close above.
            Dim Result As Boolean = CalcolaPremiDaFatture(DBData, ObjPremio, HashFiltri, ArrayDettagli, Ricalcola, Forzato, ConsideraScontiPag, DataLastJob)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Effettua il calcolo del premio e lo salva a database e la suddivisione in base alla competenza del premio
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ObjPremio"></param>
    ''' <param name="HashFiltri"></param>
    ''' <param name="ArrayDettagli"></param>
    ''' <param name="Ricalcola"></param>
    ''' <param name="Forzato"></param>
    ''' <param name="DataLastJob"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaPremiDaFatture(ByRef DBData As OdbcConnection, _
                                          ByVal ObjPremio As Premio, _
                                          ByVal HashFiltri As Hashtable, _
                                          ByVal ArrayDettagli As ArrayList, _
                                          ByVal Ricalcola As Boolean, _
                                          ByVal Forzato As Boolean, _
                                          ByVal ConsideraScontiPag As Boolean, _
                                          Optional ByVal DataLastJob As Date = Nothing) As Boolean
        Try
            ' No transaction is passed, so the steps below run on the bare connection.
            Return CalcolaPremiDaFatture(DBData, Nothing, ObjPremio, HashFiltri, ArrayDettagli, Ricalcola, Forzato, ConsideraScontiPag, DataLastJob)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Effettua il calcolo del premio e lo salva a database e la suddivisione in base alla competenza del premio
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ObjPremio"></param>
    ''' <param name="HashFiltri"></param>
    ''' <param name="ArrayDettagli"></param>
    ''' <param name="Ricalcola"></param>
    ''' <param name="Forzato"></param>
    ''' <param name="DataLastJob"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaPremiDaFatture(ByRef DBData As OdbcConnection, _
                                          ByRef DBDataTran As OdbcTransaction, _
                                          ByVal ObjPremio As Premio, _
                                          ByVal HashFiltri As Hashtable, _
                                          ByVal ArrayDettagli As ArrayList, _
                                          ByVal Ricalcola As Boolean, _
                                          ByVal Forzato As Boolean, _
                                          ByVal ConsideraScontiPag As Boolean, _
                                          Optional ByVal DataLastJob As Date = Nothing) As Boolean
        'Variabili per il calcolo
        Dim ImportoPremioTotale As Decimal
        Dim TotalePremioCalcolato As Decimal 'Viene usato per verificare che il totale dei premi calcolati non sia superiore al premio maturato
        Dim ValorePremioCalcolato As Decimal 'Viene usato per memorizzare il valore del premio per ogni scaglione del premio
        Dim ImponibileCalcolato As Decimal 'Viene usato per memorizzare il valore dell'imponibile per ogni premio applicato al premio principale
        Dim FlagRowDaSaltare As Boolean 'Se è vero indica che l'imponibile supera l'imponibile della riga di premio
        Dim TMPImportoPremioTotale As Decimal 'Viene usato per verificare di quanto è stato decrementato il premio principale ad ogni ciclo per il calcolo dei premi secondari
        Dim AddebbiatoImportoTotale As Boolean
        Dim SuddiviPercClieSped As Boolean
        'Controllo che non sia un ricalcolo altrimenti cancello i dati presenti
        Try
            'Dati specifici del kernel
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            ' The old results are deleted before any filter or amount is checked. A later failure
            ' leaves them deleted unless the caller's transaction is rolled back.
            If Ricalcola = True Then
                'Eliminazione dei risultati per ricalcolare il premio
                If Not EliminaRisultatiPremio(DBData, DBDataTran, ObjPremio.Chiave) Then
                    Throw New Exception("er_EliminaRisultatiPremio_" & ObjPremio.Chiave)
                End If
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''RECUPERO FILTRI/V40'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Recupero della hash dei filtri
            If HashFiltri Is Nothing Then
                Throw New Exception("er_RecuperaFiltriPremio_" & ObjPremio.Chiave)
            End If
            ' The filter refresh is skipped only when there is no job date, the run is not forced,
            ' and a KFATT invoice list is already stored. In that case the stored list is reused
            ' as is.
            If Not (DataLastJob = Nothing AndAlso Forzato = False AndAlso HashFiltri.ContainsKey("KFATT")) Then
                'Recupero dei filtri e verifico se quelli presenti sono più aggiornati
                If Forzato Then 'durante il salvataggio del premio
                    'Cancellazione dei filtri inseriti
                    If Not EliminaFiltriPremio(DBData, DBDataTran, ObjPremio.Chiave, "") Then
                        Throw New Exception("er_EliminaFiltriPremio_" & ObjPremio.Chiave)
                    End If
                    For Each Filtro As FiltroPremio In HashFiltri.Values
                        ' KFATT is left out of the saved filters because the invoice list is
                        ' rebuilt below.
                        If (Filtro.Campo & "").Trim <> "KFATT" Then
                            If Not InserisciFiltriPremio(DBData, DBDataTran, ObjPremio.Chiave, Filtro.Campo, Filtro.Valore1, Filtro.Valore2, Filtro.Modalita) Then
                                Throw New Exception("er_InserisciFiltriPremio_" & ObjPremio.Chiave)
                            End If
                        End If
                    Next
                    ' Removing KFATT keeps the old invoice list out of the invoice search that
                    ' follows.
                    HashFiltri.Remove("KFATT")
                End If
                'Recupero delle fatture da calcolare
                Dim KFattDaInserire As ArrayList = RecuperaFatturePerCalcolo(DBData, DBDataTran, ObjPremio.Chiave, HashFiltri, DataLastJob)
                If (KFattDaInserire IsNot Nothing) AndAlso (KFattDaInserire.Count > 0) Then
                    ' The invoice keys are joined into one filter value. For example, keys 101,
                    ' 102 and 105 give "101,102,105".
                    Dim StrFatture As String = String.Join(",", KFattDaInserire.ToArray)
                    'Verifica della presenza del filtro e aggiornamento o inserimento del filtro
                    If HashFiltri.ContainsKey("KFATT") Then
                        If Not EliminaFiltriPremio(DBData, DBDataTran, ObjPremio.Chiave, "KFATT") Then
                            Throw New Exception("er_EliminaFiltroPremio_" & ObjPremio.Chiave & "_KFATT")
                        End If
                    End If
                    If Not InserisciFiltriPremio(DBData, DBDataTran, ObjPremio.Chiave, "KFATT", StrFatture, "", "") Then
                        Throw New Exception("er_InserisciFiltriPremio_KFATT_" & StrFatture)
                    End If
                End If
                'Ricarico i filtri aggiornati
                HashFiltri = RecuperaFiltriPremio(DBData, DBDataTran, ObjPremio.Chiave, "")
                If HashFiltri Is Nothing Then
                    Throw New Exception("er_RecuperaFiltriPremio_" & ObjPremio.Chiave)
                End If
            End If
            'Recupero dell'importo totale per verificare se presente un minimale di spesa
            ImportoPremioTotale = CalcolaImportoTotalePremio(DBData, DBDataTran, ObjPremio.Chiave, HashFiltri, ConsideraScontiPag)
            ' Integer.MinValue is the failure value checked for the total.
            If ImportoPremioTotale = Integer.MinValue Then
                Throw New Exception("er_CalcolaImportoTotalePremio_" & ObjPremio.Chiave)
            End If
            'Aggiornamento del premio con l'importo
            If Not ModificaPremio(DBData, DBDataTran, ObjPremio.Chiave, ObjPremio.Descrizione, ObjPremio.Oggetto, ObjPremio.ValiditaDa, ObjPremio.ValiditaA, ObjPremio.StatoPremio, _
                                  ObjPremio.TipoEntitaRif, ObjPremio.EntitaRif, ObjPremio.Tipologia, ImportoPremioTotale) Then
                Throw New Exception("er_ModificaPremio_" & ObjPremio.Chiave)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''RECUPERO FILTRI/V40'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            TotalePremioCalcolato = Nothing
            ValorePremioCalcolato = Nothing
            FlagRowDaSaltare = False
            ' ImponibileCalcolato starts at the full total and is consumed by the percentage
            ' tiers. This makes the order of ArrayDettagli part of the result.
            ImponibileCalcolato = ImportoPremioTotale
            TMPImportoPremioTotale = Nothing
            'Iterazione di tutti gli scaglioni del premio
            For Each RowPremio As DettaglioPremio In ArrayDettagli
                FlagRowDaSaltare = False
                Select Case RowPremio.Tipologia
                    Case TipologiaPremio.ValoreFisso
                        'Controllo che se l'imponibile dello scaglione è minore dell'imponibile della fattura allora è un premio applicabile altrimenti va saltato
                        If RowPremio.Imponibile <= ImportoPremioTotale Then
                            ValorePremioCalcolato = RowPremio.Valore
                            TMPImportoPremioTotale = ImportoPremioTotale
                            FlagRowDaSaltare = True
                        End If
                    Case TipologiaPremio.PercentualeFissa
                        'Controllo che se l'imponibile dello scaglione è minore dell'imponibile calcolato (ovvero per calcolare i premi secondari che hanno una percentuale minore del premio principale) allora è un premio applicabile altrimenti va saltato
                        If RowPremio.Imponibile <= ImponibileCalcolato Then
                            ' For example, 12,000.00 at 3% gives 360.00, and the full 12,000.00 is
                            ' stored as the tier base.
                            ValorePremioCalcolato = Math.Round(ImponibileCalcolato / 100 * RowPremio.Valore, 2, MidpointRounding.AwayFromZero)
                            TMPImportoPremioTotale = ImponibileCalcolato
                            ' Nothing sets the remaining base to 0, so a later percentage tier
                            ' applies only if its threshold is 0 or less, and then it yields 0.
                            ImponibileCalcolato = Nothing
                            FlagRowDaSaltare = True
                        End If
                    Case TipologiaPremio.PercentualeScaglione
                        'Controllo che se l'imponibile dello scaglione è minore dell'imponibile calcolato (ovvero per calcolare i premi secondari che hanno una percentuale minore del premio principale) allora è un premio applicabile altrimenti va saltato
                        If RowPremio.Imponibile <= ImponibileCalcolato Then
                            ' Only the part above the threshold earns the percentage. For example,
                            ' 12,000 with a threshold of 10,000 at 5% gives 2,000 / 100 * 5 =
                            ' 100.00. The base drops to 10,000, so a following tier at 5,000 and
                            ' 3% adds 150.00. Tiers must come in descending threshold order for
                            ' this marginal scheme.
                            ValorePremioCalcolato = Math.Round((ImponibileCalcolato - RowPremio.Imponibile) / 100 * RowPremio.Valore, 2, MidpointRounding.AwayFromZero)
                            TMPImportoPremioTotale = ImponibileCalcolato - RowPremio.Imponibile
                            ImponibileCalcolato = ImponibileCalcolato - TMPImportoPremioTotale
                            FlagRowDaSaltare = True
                        End If
                    Case Else
                End Select
                ' True here means the tier applied and its result is stored.
                If FlagRowDaSaltare = True Then
                    'Inserimento del dettaglio dei risultati per la riga corrente solo se è applicabile, cioè l'imponibile della fattura è minore dell'imponibile dello scaglione di premio
                    If Not InserisciRisultatoPremio(DBData, DBDataTran, ObjPremio.Chiave, RowPremio.Chiave, TMPImportoPremioTotale, RowPremio.Valore, ValorePremioCalcolato, RowPremio.Tipologia) Then
                        Throw New Exception("er_InserisciRisultatoPremio_" & ObjPremio.Chiave & "_" & RowPremio.Valore)
                    End If
                    'Se il premio viene inserito allora sommo il valore premio alla variabile globale di verifica come non superare il premio maturato
                    TotalePremioCalcolato += ValorePremioCalcolato
                End If
            Next RowPremio
            'Inserisco risultati suddivisi in base al cliente o all'associazione ecc.
            'Suddivisione premio in base al cliente di fatturazione e cliente di spedizione
            AddebbiatoImportoTotale = True
            SuddiviPercClieSped = False
            Dim CompetenzaPremio As CompetenzaPremio = RecuperaCompetenza(DBData, DBDataTran, ObjPremio.Chiave)
            If CompetenzaPremio.Chiave > 0 Then
                If CompetenzaPremio.SuddivisoPremiClienti = True Then
                    AddebbiatoImportoTotale = True
                    SuddiviPercClieSped = False
                Else
                    ' Without split by customer, the first flag is true only for premi whose
                    ' reference entity is a customer, and the second flag is set.
                    AddebbiatoImportoTotale = (ObjPremio.TipoEntitaRif.ToUpper = "CLIENTE")
                    SuddiviPercClieSped = True
                End If
            End If
            ' The split is computed from the taxable total, not from the bonus amounts calculated
            ' above.
            Dim ArrayRisultatoSuddiviso As ArrayList = CalcolaImponibilePremiSuddivisi(DBData, DBDataTran, ObjPremio, CompetenzaPremio, HashFiltri, ImportoPremioTotale, ConsideraScontiPag)
            If (ArrayRisultatoSuddiviso Is Nothing) Then
                Throw New Exception("er_CalcolaImponibilePremiSuddivisi_" & ObjPremio.Chiave)
            End If
            ' When the split returns no rows, the association or consortium row below is not
            ' written either.
            If (ArrayRisultatoSuddiviso.Count > 0) Then
                For Each RisultatoSuddiviso As RisultatoSuddiviso In ArrayRisultatoSuddiviso
                    If Not InserisciRisultatoSuddiviso(DBData, DBDataTran, ObjPremio.Chiave, RisultatoSuddiviso.ClieFatt, RisultatoSuddiviso.ClieSped, _
                                                       RisultatoSuddiviso.Associazione, RisultatoSuddiviso.Consorzio, RisultatoSuddiviso.Agente, _
                                                       RisultatoSuddiviso.Capozona, RisultatoSuddiviso.Negozio, RisultatoSuddiviso.AreaManager, _
                                                       RisultatoSuddiviso.Importo, RisultatoSuddiviso.Risultato, AddebbiatoImportoTotale) Then
                        Throw New Exception("er_InserisciRisultatoSuddiviso")
                    End If
                Next
                ' Association and consortium premi get one more row, for the reference entity's
                ' billing customer, carrying the whole taxable total with result 1.
                If (ObjPremio.TipoEntitaRif.ToUpper = "ASSOCIAZIONE") OrElse ObjPremio.TipoEntitaRif.ToUpper = "CONSORZIO" Then
                    'Dopo aver suddiviso per cliente e cliente spedizione allora suddivido ulteriormente il premio per cliente di fatturazione in caso di associaizone/consorzio
                    'Osservo se scegliere l'associazione e recupero il suo cliente di fatturazione
                    Dim EntRif As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, ObjPremio.EntitaRif, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If (EntRif.Codice Is Nothing OrElse EntRif.Codice.Trim = "") Then
                        Throw New Exception("er_objEnti_" & ObjPremio.EntitaRif)
                    End If
                    Dim objClieFatt As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, EntRif.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If (objClieFatt.Codice Is Nothing OrElse objClieFatt.Codice.Trim = "") Then
                        Throw New Exception("er_ASSOCIAZIONE_CONSORZIO_ObjClieFatt_" & ObjPremio.EntitaRif)
                    End If
                    'Fatturazione centralizzata
                    Select Case objClieFatt.AttributiFinanziari.FattCentr
                        ' With centralised billing through a consortium, that consortium's billing
                        ' customer replaces the association's own billing customer.
                        Case FunzioniElementi.FattCentralizzata.Centralizzata
                            'Nel caso di fatturazione centralizzata verifico se il cliente di fcatturazione ha un consorzio e se cercare anche il cliente di fatturazione che serve per abbinare calcolo e consorzio
                            If (objClieFatt.Consorzio & "").Trim <> "" Then
                                Dim objcons As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, objClieFatt.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                If (objcons.Codice Is Nothing OrElse objcons.Codice.Trim = "") Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & objClieFatt.Consorzio)
                                End If
                                objClieFatt = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, objcons.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                                If (objClieFatt.Codice Is Nothing OrElse objClieFatt.Codice.Trim = "") Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & objcons.ClienteFatturazione)
                                End If
                            End If
                        Case FunzioniElementi.FattCentralizzata.NonCentralizzata
                            'non fare niente
                        Case FunzioniElementi.FattCentralizzata.Singola
                            'non fare niente
                    End Select
                    ' SuddiviPercClieSped is passed in the position where the split rows above
                    ' pass AddebbiatoImportoTotale.
                    If Not InserisciRisultatoSuddiviso(DBData, DBDataTran, ObjPremio.Chiave, objClieFatt.Codice, "", "", "", "", "", "", "", ImportoPremioTotale, 1, SuddiviPercClieSped) Then
                        Throw New Exception("er_InserisciRisultatoSuddiviso")
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Il metodo calcola il premio in base allo scaglione dei premi e al suo imponibile passati come parametri
    ''' </summary>
    ''' <param name="Imponibile"></param>
    ''' <param name="ArrayDettagli"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaRisultatiPremio(ByVal Imponibile As Decimal, ByVal ArrayDettagli As ArrayList) As Decimal
        Try
            'Variabili per il calcolo
            Dim TotaleValorePremio As Decimal
            Dim ValorePremioCalcolato As Decimal 'Viene usato per memorizzare il valore del premio per ogni scaglione del premio
            Dim ImponibileCalcolato As Decimal 'Viene usato per memorizzare il valore dell'imponibile per ogni premio applicato al premio principale
            Dim FlagRowDaSaltare As Boolean 'Se è vero indica che l'imponibile supera l'imponibile della riga di premio
            Dim TMPImportoPremioTotale As Decimal 'Viene usato per verificare di quanto è stato decrementato il premio principale ad ogni ciclo per il calcolo dei premi secondari
            TotaleValorePremio = Nothing
            ValorePremioCalcolato = Nothing
            FlagRowDaSaltare = False
            ImponibileCalcolato = Imponibile
            TMPImportoPremioTotale = Nothing
            'Iterazione di tutti gli scaglioni del premio
            For Each RowPremio As DettaglioPremio In ArrayDettagli
                FlagRowDaSaltare = False
                Select Case RowPremio.Tipologia
                    Case TipologiaPremio.ValoreFisso
                        'Controllo che se l'imponibile dello scaglione è minore dell'imponibile della fattura allora è un premio applicabile altrimenti va saltato
                        If RowPremio.Imponibile <= Imponibile Then
                            ValorePremioCalcolato = RowPremio.Valore
                            TMPImportoPremioTotale = Imponibile
                            FlagRowDaSaltare = True
                        End If
                    Case TipologiaPremio.PercentualeFissa
                        'Controllo che se l'imponibile dello scaglione è minore dell'imponibile calcolato (ovvero per calcolare i premi secondari che hanno una percentuale minore del premio principale) allora è un premio applicabile altrimenti va saltato
                        If RowPremio.Imponibile <= ImponibileCalcolato Then
                            ValorePremioCalcolato = Math.Round(ImponibileCalcolato / 100 * RowPremio.Valore, 2, MidpointRounding.AwayFromZero)
                            TMPImportoPremioTotale = ImponibileCalcolato
                            ImponibileCalcolato = Nothing
                            FlagRowDaSaltare = True
                        End If
                    Case TipologiaPremio.PercentualeScaglione
                        'Controllo che se l'imponibile dello scaglione è minore dell'imponibile calcolato (ovvero per calcolare i premi secondari che hanno una percentuale minore del premio principale) allora è un premio applicabile altrimenti va saltato
                        If RowPremio.Imponibile <= ImponibileCalcolato Then
                            ValorePremioCalcolato = Math.Round((ImponibileCalcolato - RowPremio.Imponibile) / 100 * RowPremio.Valore, 2, MidpointRounding.AwayFromZero)
                            TMPImportoPremioTotale = ImponibileCalcolato - RowPremio.Imponibile
                            ImponibileCalcolato = ImponibileCalcolato - TMPImportoPremioTotale
                            FlagRowDaSaltare = True
                        End If
                    Case Else
                End Select
                If FlagRowDaSaltare = True Then
                    TotaleValorePremio += ValorePremioCalcolato
                End If
            Next
            Return TotaleValorePremio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Decimal.MinValue
        End Try
    End Function
#End Region
End Class
