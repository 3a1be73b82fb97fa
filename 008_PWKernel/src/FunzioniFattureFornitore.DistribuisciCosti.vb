' Keeps a supplier invoice header in a value type, and moves distributed costs between supplier
' invoice rows through the table dt_fatfor_redcost. Each public operation comes as a pair of
' overloads. One opens its own ODBC connection from Login.DBAziendaString, starts a transaction,
' calls the overload that takes a connection and transaction, and commits only on success;
' otherwise it rolls back. The inner overloads never commit or roll back, so a caller that chains
' several steps must pass the same connection and transaction, and they all succeed or fail
' together. DistribuisciCosti splits each origin row's value among destination rows by the share
' each row has of a chosen measure, and stores every part under one new distribution key.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.IO
Imports Siberix.ReportWriter
Imports OfficeOpenXml

Partial Public Class FunzioniFattureFornitore

    #Region "CLASSI, STRUTTURE E ENUM"

    ''' <summary>
    ''' Header of one supplier invoice; the two read-only properties derive net amounts from the
    ''' stored totals, and the accounting-error properties keep a comma-separated string and a typed
    ''' list of the same errors.
    ''' </summary>
    Public Structure TestataFatturaFornitore
        Public Chiave As Integer
        Public Numero As String
        Public Data As Integer
        Public Protocollo As String
        Public TipoFattura As TipoFatturaFornitore
        Public TipoElemento As String
        Public CodiceElemento As String
        Public Valuta As String
        Public Cambio As Double
        Public DataRegistrazione As Integer
        Public ValoreTotale As Double
        Public TotaleValAzienda As Decimal
        Public TotaleAMagazzino As Double
        Public TotaleAcconto As Double
        Public CreataAutomaticamente As Boolean
        Public AccontoStornato As AvanzamentoStornoFatturaAcconto
        Public ValoreAccontoStornato As Double
        Public RiferimentiCommesse As String
        Public RiferimentiNumeroOrdiniAcquisto As String
        Public RiferimentiNumeroOrdiniContoLavoro As String
        Public RiferimentiNumeroDDTFornitore As String
        Public ModalitaPagamento As String
        Public Stampato As Boolean
        Public EsenzioneIva As Integer
        Public AvanzamentoPagamento As Decimal
        Public Totaleimposte As Decimal
        Public TotaleImpSplit As Decimal
        Public TotaleImpAcconto As Decimal
        Public TotaleImpSplitAcconto As Decimal
        Public SentContabilita As Boolean
        Public AllineamentoScadenze As Boolean
        Public PreFattura As Boolean
        Public Causale As String
        Public BolloVirtuale As Boolean
        Public ImportoBollo As Decimal
        Public Cig As String
        Public Cup As String
        Public TotaleOmaggi As Decimal
        Public ChiaveNotifica As Integer
        Public IdSdi As String
        Public BancaAppPag As String
        Public BancaFornitore As String
        Public DataCompetenza As Integer
        Public TotRitenuta As Decimal
        Public UserCreazione As String
        Public DataCreazione As Integer
        Public TotEsenzione As Decimal
        Public CausCont As String
        Public TotEnasarco As Decimal
        Public FornitoreIntra As String
        Public BancaAppForz As Boolean
        Public CodContatoreProto As String
        Public FattDaRice As Boolean
        Public DataFattDaRice As Integer

        ''' <summary>
        ''' Imponibile della fattura (Calcolato)
        ''' </summary>
        Public ReadOnly Property ImponibileTotale As Decimal
            Get
                ' Mixes Double and Decimal fields, so the arithmetic runs in Double and is
                ' converted back to Decimal on return; e.g. ValoreTotale 1000, TotaleAcconto 200,
                ' TotRitenuta 50, TotEnasarco 0 gives 750.
                Dim Imponibile As Decimal = ValoreTotale - TotaleAcconto - TotRitenuta - TotEnasarco
                Return Imponibile
            End Get
        End Property

        ''' <summary>
        ''' Impostetotali della fattura (Calcolato)
        ''' </summary>
        Public ReadOnly Property ImpostaTotale As Decimal
            Get
                ' The advance's tax counts only net of its own split part; e.g. Totaleimposte 220,
                ' TotaleImpSplit 20, TotaleImpAcconto 44, TotaleImpSplitAcconto 4 gives 220 - 20 -
                ' 40 = 160.
                Return Totaleimposte - TotaleImpSplit - (TotaleImpAcconto - TotaleImpSplitAcconto)
            End Get
        End Property

#Region "Controllo errore generazione contabile"
        'In queste due proprieta sono contenuti gli errori...
        Private _ErContabili As String
        ''' <summary>
        ''' The setter trims leading and trailing commas, then rebuilds the list from only those
        ''' parts that parse as integers and are defined ErContabilità values. The stored string
        ''' keeps every part, so string and list can differ; assigning Nothing fails at the Trim
        ''' call.
        ''' </summary>
        Public Property StrErContabili As String
            Get
                Return _ErContabili
            End Get
            Set(ByVal value As String)
                'I valori vengono ricevuti come nel DB, quindi come lista seprarati da ','...
                _ErContabili = value.Trim(","c)
                'E li metto anche nella collection
                _ListErContabili = If(Not String.IsNullOrWhiteSpace(_ErContabili), New List(Of ErContabilità)(
                    _ErContabili.Split(","c).Where(Function(s) Integer.TryParse(s, 0) AndAlso [Enum].IsDefined(GetType(ErContabilità), Integer.Parse(s))).[Select](Function(s) CType(s, ErContabilità))), New List(Of ErContabilità)())
            End Set
        End Property
        'Proprieta che contiene gli elementi.
        Private _ListErContabili As List(Of ErContabilità)
        ''' <summary>
        ''' The getter creates an empty list on first read because a new structure starts with the
        ''' field unset. The setter rebuilds the string from the integer values, but it stores the
        ''' list itself, so items added to it later do not reach the string.
        ''' </summary>
        Public Property ErContabili As List(Of ErContabilità)
            Get
                'Se qualcuno la consulta e non e` istanziata allora lo faccio io.
                If _ListErContabili Is Nothing Then
                    _ListErContabili = New List(Of ErContabilità)()
                End If
                Return _ListErContabili
            End Get
            Set(ByVal value As List(Of ErContabilità))
                'Qui aggiorno entrambi per sicurezza.
                _ErContabili = String.Join(",", value.Select(Function(e) CInt(e)))
                _ListErContabili = value
            End Set
        End Property
#End Region

        'Nuove Feature
        Public StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc
        Public KTicketCostAppr As Integer
        Public Riferimenti As String
        Public IdDocumentoEsterno As String
        Public TotaliForzati As Boolean
        Public EseguitoSUddCoan As Boolean
        Public ControllaRatRis As Boolean
        Public DataUltimoPagamento As Integer
    End Structure

#End Region

    #Region "DISTRIBUISCI COSTI"

    ''' <summary>
    ''' Own-transaction wrapper. A False from the inner overload is turned into an exception, so the
    ''' catch logs it and rolls back every deletion done so far; True is returned only after the
    ''' commit.
    ''' </summary>
    Public Function EliminaDistribuzioneCosti(ByVal KFattOri As Integer, _
                                              ByVal KRigaOri As Integer, _
                                              ByVal KFattDest As Integer, _
                                              ByVal KRigaDest As Integer, _
                                              Optional ByVal FiltraStato As Boolean = False, _
                                              Optional ByVal Stato As String = "") As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction is assigned only after Open succeeds, which is why the rollback
            ' below checks for Nothing first.
            DBDataTran = DBData.BeginTransaction

            If Not EliminaDistribuzioneCosti(DBData, DBDataTran, KFattOri, KRigaOri, KFattDest, KRigaDest, FiltraStato, Stato) Then
                Throw New Exception("er_EliminaDistribuzioneCosti_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            ' Runs on every path, so the connection is closed even when the rollback itself
            ' throws.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction. It fetches the matching distributions, passing the
    ''' optional state filter through, then deletes each one by its four keys. An empty list returns
    ''' True with nothing deleted. The loop stops at the first failed deletion, and earlier
    ''' deletions stay pending until the caller rolls back.
    ''' </summary>
    Public Function EliminaDistribuzioneCosti(ByRef DBData As Odbc.OdbcConnection, _
                                              ByRef DBDataTran As OdbcTransaction, _
                                              ByVal KFattOri As Integer, _
                                              ByVal KRigaOri As Integer, _
                                              ByVal KFattDest As Integer, _
                                              ByVal KRigaDest As Integer, _
                                              Optional ByVal FiltraStato As Boolean = False, _
                                              Optional ByVal Stato As String = "") As Boolean

        Try
            Dim FunMag As New FunzioniMagazzino(Login)

            Dim ListaDistribuzioni As List(Of CostoDistribuito) = RecuperaListaDistribuzioni(DBData, DBDataTran, KFattOri, KRigaOri, KFattDest, KRigaDest, FiltraStato, Stato)
            ' A Nothing list means the lookup failed, which is different from finding no rows, so
            ' it aborts the whole operation.
            If ListaDistribuzioni Is Nothing Then Throw New Exception("er_RecuperaListaDistribuzioni_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            For Each CostoDist As CostoDistribuito In ListaDistribuzioni

                ' The single-row delete matches only records with STATO 'A', so a listed
                ' distribution in another state is left in place without counting as a failure.
                If Not EliminaDistribuzioneCosto(DBData, DBDataTran, CostoDist.KFattOri, CostoDist.KRigaOri, _
                                                 CostoDist.KFattDest, CostoDist.KRigaDest) Then
                    Throw New Exception("er_EliminaDistribuzioneCosto_" & CostoDist.KFattOri & "_" & CostoDist.KRigaOri & _
                                        "_" & CostoDist.KFattDest & "_" & CostoDist.KRigaDest)
                End If

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper for deleting one origin-destination pair, with the same
    ''' commit-or-rollback handling as the list version above.
    ''' </summary>
    Public Function EliminaDistribuzioneCosto(ByVal KFattOri As Integer, _
                                              ByVal KRigaOri As Integer, _
                                              ByVal KFattDest As Integer, _
                                              ByVal KRigaDest As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaDistribuzioneCosto(DBData, DBDataTran, KFattOri, KRigaOri, KFattDest, KRigaDest) Then
                Throw New Exception("er_EliminaDistribuzioneCosto_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the one dt_fatfor_redcost record that links the given origin row to the given
    ''' destination row, using the caller's connection and transaction.
    ''' </summary>
    Public Function EliminaDistribuzioneCosto(ByRef DBData As Odbc.OdbcConnection, _
                                              ByRef DBDataTran As OdbcTransaction, _
                                              ByVal KFattOri As Integer, _
                                              ByVal KRigaOri As Integer, _
                                              ByVal KFattDest As Integer, _
                                              ByVal KRigaDest As Integer) As Boolean

        Try
            Dim filtri As New Collections.Specialized.StringCollection
            ' The keys are Integers, so concatenating them puts only digits and signs into the
            ' filter text.
            filtri.Add("KFATTORI = " & KFattOri & " AND KRIGAORI = " & KRigaOri & " AND KFATTDEST = " & KFattDest & " AND KRIGADEST = " & KRigaDest & " AND STATO = 'A'")

            ' Only a negative result from DeleteRecord counts as failure; any other result,
            ' including one for a filter that matched nothing, returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_fatfor_redcost", filtri, True) < 0 Then
                Throw New Exception("er_EliminaDistribuzioneCosto_" & KFattOri & "_" & KRigaOri & _
                                    "_" & KFattDest & "_" & KRigaDest)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper. Any key of zero or below is treated as failure, and -1 is returned
    ''' after logging and rollback.
    ''' </summary>
    Public Function CalcolaChiaveDistribuzione() As Integer
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim chiave As Integer = CalcolaChiaveDistribuzione(DBData, DBDataTran)
            If chiave <= 0 Then
                Throw New Exception("er_CalcolaChiaveDistribuzione")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the next distribution key for the current company, or -1 on any error. Unlike the
    ''' other inner methods it does not log the error, so the caller must check for a value of zero
    ''' or below.
    ''' </summary>
    Public Function CalcolaChiaveDistribuzione(ByRef DBData As Odbc.OdbcConnection, _
                                               ByRef DBDataTran As OdbcTransaction) As Integer
        Try
            ' COALESCE gives 1 when no matching rows exist; otherwise it gives the current maximum
            ' plus one, e.g. 41 becomes 42. Only rows whose DITTA is blank or the current company,
            ' and whose STATO is blank, are counted.
            Dim condizione As String = "SELECT COALESCE(MAX(KDISTRIBUZIONE)+1,1) FROM dt_fatfor_redcost "
            condizione += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            Dim dbComm As OdbcCommand = New OdbcCommand(condizione, DBData, DBDataTran)
            ' ODBC binds parameters by the position of each ?, not by name. A missing company is
            ' sent as an empty string, so the blank-DITTA rows still match.
            dbComm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' ExecuteScalar returns an Object, which is implicitly converted to the Integer
            ' result.
            Return dbComm.ExecuteScalar

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Funzione che consente di distribuire costi tra fatture diverse
    ''' </summary>
    ''' <param name="ListaChiaviRigheOrigine">Lista delle chiavi delle righe di origine</param>
    ''' <param name="ListaChiaviRigheDestinazione">Lista delle chiavi delle righe di destinazione</param>
    Public Function DistribuisciCosti(ByVal ListaChiaviRigheOrigine As String, ByVal ListaChiaviRigheDestinazione As String, _
                                      ByVal ModRedistr As MetodoDistCosti, ByVal Colonna As ColonnaCostiAgg, _
                                      Optional ByVal AnnullaDistibuzione As Boolean = True) As Boolean

        ' Own-transaction wrapper for the distribution. Every cancellation and insert made by the
        ' inner overload is committed together, or all are rolled back if it returns False.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not DistribuisciCosti(DBData, DBDataTran, ListaChiaviRigheOrigine, _
                                     ListaChiaviRigheDestinazione, ModRedistr, Colonna, AnnullaDistibuzione) Then
                Throw New Exception("er_CalcolaChiaveDistribuzione_" & ListaChiaviRigheOrigine & "_" & _
                                    ListaChiaviRigheDestinazione)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che consente di distribuire costi tra fatture diverse
    ''' </summary>
    ''' <param name="ListaChiaviRigheOrigine">Lista delle chiavi delle righe di origine</param>
    ''' <param name="ListaChiaviRigheDestinazione">Lista delle chiavi delle righe di destinazione</param>
    Public Function DistribuisciCosti(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                      ByVal ListaChiaviRigheOrigine As String, ByVal ListaChiaviRigheDestinazione As String, _
                                      ByVal ModRedistr As MetodoDistCosti, ByVal Colonna As ColonnaCostiAgg, _
                                      Optional ByVal AnnullaDistibuzione As Boolean = True) As Boolean

        ' First computes each destination row's share of the chosen measure. Then, for each origin
        ' row, it optionally cancels that row's earlier distributions, splits the row's VATOTVA
        ' among the destinations, pushes any leftover onto the last destination, and inserts one
        ' record per destination.
        Try
            Dim FunMag As New FunzioniMagazzino(Login)
            Dim FunAnag As New FunzioniAnagrafiche(Login)

            Dim condizione As String = ""
            Dim dbComm As OdbcCommand = Nothing
            Dim DdbDatAdap As OdbcDataAdapter = Nothing
            Dim DBRis As IEnumerator(Of DataRow) = Nothing

            ' TotaleQtaSped holds the sum of the chosen measure over all destinations. dicQtaSper
            ' maps "invoice key_row key" of each destination to its fraction of that sum.
            Dim TotaleQtaSped As Decimal = 0D
            Dim dicQtaSper As New Generic.Dictionary(Of String, Decimal)
            Dim QtaSped As Decimal = 0D
            Dim TotSped As Decimal = 0D
            Dim TotPeso As Decimal = 0D
            Dim Volume As Decimal = 0D
            Dim TotQta As Decimal = 0D
            Dim TotVal As Decimal = 0D
            Dim TotDaz As Decimal = 0D

            'Determino il totale della qta spedita che mi servirà per fare il calcolo della quantità spedita
            'per ogni riga di origine
            If If(ListaChiaviRigheDestinazione, "").Trim <> "" Then
                ' %CAMPO% is replaced by the column for the chosen method; only the five listed
                ' methods replace it.
                condizione = "SELECT COALESCE(SUM(%CAMPO%), 0) FROM vl_fatfor_redist "
                condizione += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
                ' The key lists are placed inside IN (...) after passing through
                ' Utility.ValidateString.
                condizione += " AND CHIAVE IN (" & Utility.ValidateString(If(ListaChiaviRigheDestinazione, "").Trim, TelnoVan.TelnoVan.MatchType.NoChar) & ") "
                ' Rows that are also origins are left out, so a row never receives a share of its
                ' own cost. A row listed in both lists gets nothing.
                condizione += " AND CHIAVE NOT IN (" & Utility.ValidateString(If(ListaChiaviRigheOrigine, "").Trim, TelnoVan.TelnoVan.MatchType.NoChar) & ") "

                Select Case ModRedistr
                    Case MetodoDistCosti.Peso
                        condizione = condizione.Replace("%CAMPO%", "PESOTOT")
                    Case MetodoDistCosti.Volume
                        condizione = condizione.Replace("%CAMPO%", "VOLUMETOT")
                    Case MetodoDistCosti.Quantita
                        condizione = condizione.Replace("%CAMPO%", "QTATOT")
                    Case MetodoDistCosti.ValoreTotale
                        condizione = condizione.Replace("%CAMPO%", "VATOTVA")
                    Case MetodoDistCosti.Dazio
                        condizione = condizione.Replace("%CAMPO%", "VADAZIO")
                End Select

                dbComm = New OdbcCommand(condizione, DBData, DBDataTran)
                dbComm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                ' COALESCE makes the total 0 when no destination row matches.
                TotaleQtaSped = dbComm.ExecuteScalar

                'Recupero le informazioni delle righe...
                condizione = "SELECT * FROM vl_fatfor_redist "
                condizione += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
                condizione += " AND CHIAVE IN (" & Utility.ValidateString(If(ListaChiaviRigheDestinazione, "").Trim, TelnoVan.TelnoVan.MatchType.NoChar) & ") "
                condizione += " AND CHIAVE NOT IN (" & Utility.ValidateString(If(ListaChiaviRigheOrigine, "").Trim, TelnoVan.TelnoVan.MatchType.NoChar) & ") "
                ' The row order matters: the last row enumerated, the one with the oldest
                ' DATAFATTURA, is the one that absorbs the leftover further down.
                condizione += " ORDER BY DATAFATTURA DESC"

                dbComm = New OdbcCommand(condizione, DBData, DBDataTran)
                dbComm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                DdbDatAdap = New OdbcDataAdapter(dbComm)

                Dim dt As New DataTable

                DdbDatAdap.Fill(dt)

                ' The same enumerator is reset and walked again for every origin row, so the
                ' destination order stays fixed for all of them.
                DBRis = dt.Rows.GetEnumerator
                While DBRis.MoveNext()
                    QtaSped = 0D
                    TotSped = 0D

                    ' All five measures are parsed from their text form whatever the method. A
                    ' null in any column becomes an empty string, Parse throws, and the whole
                    ' distribution returns False.
                    TotPeso = Decimal.Parse((DBRis.Current("PESOTOT") & "").Trim)
                    Volume = Decimal.Parse((DBRis.Current("VOLUMETOT") & "").Trim)
                    TotQta = Decimal.Parse((DBRis.Current("QTATOT") & "").Trim)
                    TotVal = Decimal.Parse((DBRis.Current("VATOTVA") & "").Trim)
                    TotDaz = Decimal.Parse((DBRis.Current("VADAZIO") & "").Trim)

                    Select Case ModRedistr
                        Case MetodoDistCosti.Peso
                            TotSped = TotPeso
                        Case MetodoDistCosti.Volume
                            TotSped = Volume
                        Case MetodoDistCosti.Quantita
                            TotSped = TotQta
                        Case MetodoDistCosti.ValoreTotale
                            TotSped = TotVal
                        Case MetodoDistCosti.Dazio
                            TotSped = TotDaz
                    End Select

                    ' Fraction of the total, e.g. weights 30 and 70 give 0.3 and 0.7. With a zero
                    ' total every fraction stays 0, and the leftover step then gives the whole
                    ' origin value to the last row.
                    If TotaleQtaSped > 0D Then
                        QtaSped = TotSped / TotaleQtaSped
                    End If

                    ' Add throws if the same invoice and row pair appears twice, which aborts the
                    ' distribution.
                    dicQtaSper.Add(DBRis.Current("CHIAVEFATTURA") & "_" & DBRis.Current("CHIAVE"), QtaSped)
                End While
            End If

            ' Origin rows are read with their invoice key, their purchase reason code for the sign
            ' rule, and VATOTVA, the amount to distribute.
            condizione = "SELECT CHIAVE, CHIAVEFATTURA, CAUSALE, VATOTVA FROM vl_fatfor "
            condizione += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            condizione += " AND CHIAVE IN (" & Utility.ValidateString(If(ListaChiaviRigheOrigine, "").Trim, TelnoVan.TelnoVan.MatchType.NoChar) & ") "

            dbComm = New OdbcCommand(condizione, DBData, DBDataTran)
            dbComm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            DdbDatAdap = New OdbcDataAdapter(dbComm)

            Dim dtOrigine As New DataTable

            DdbDatAdap.Fill(dtOrigine)

            Dim DBRisOrigine As IEnumerator(Of DataRow) = dtOrigine.Rows.GetEnumerator

            Dim CurrKey As String = ""
            Dim ServaDist As Decimal = 0D
            Dim ServaDistOrig As Decimal = 0D
            Dim ServaDistRig As Decimal = 0D
            Dim dicServaDistr As New Generic.Dictionary(Of String, Decimal)

            ' A single key is taken before any insert and shared by every record this call
            ' creates, for all origin rows.
            Dim chiaveDist As Integer = CalcolaChiaveDistribuzione(DBData, DBDataTran)
            If chiaveDist <= 0 Then
                Throw New Exception("er_CalcolaChiaveDistribuzione")
            End If

            ' Reason codes are cached so that each code is read from the registry only once per
            ' call. A blank Codice from the lookup is treated as not found.
            Dim DicCausAcqst As New Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleAcquisto)
            Dim CausAcqst As New FunzioniAnagrafiche.CausaleAcquisto
            Dim KFattDest As Integer = 0
            Dim KRigaDest As Integer = 0

            While DBRisOrigine.MoveNext()

                If DicCausAcqst.ContainsKey(DBRisOrigine.Current("CAUSALE")) Then
                    CausAcqst = DicCausAcqst(DBRisOrigine.Current("CAUSALE"))
                Else
                    CausAcqst = FunAnag.RecuperaCausaleAcquisto(DBData, DBDataTran, DBRisOrigine.Current("CAUSALE"))

                    If If(CausAcqst.Codice, "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleAcquisto_" & DBRisOrigine.Current("CAUSALE"))
                    End If

                    DicCausAcqst.Add(DBRisOrigine.Current("CAUSALE"), CausAcqst)
                End If


                ' With the default True, earlier distributions of this origin row are cancelled,
                ' passing 0 for both destination keys, before its new parts are inserted in the
                ' same transaction.
                If AnnullaDistibuzione Then
                    If Not AnnullaDistribuzioneCosti(DBData, DBDataTran, DBRisOrigine.Current("CHIAVEFATTURA"), _
                                                     DBRisOrigine.Current("CHIAVE"), 0, 0) Then
                        Throw New Exception("er_AnnullaDistribuzioneCosti_" & DBRisOrigine.Current("CHIAVEFATTURA") & "_" & DBRisOrigine.Current("CHIAVE"))
                    End If
                End If

                CurrKey = ""
                ' ServaDist starts at the full origin value and is reduced by each destination's
                ' part, so whatever it holds afterwards is the undistributed remainder.
                ServaDistOrig = Decimal.Parse(DBRisOrigine.Current("VATOTVA"))
                ServaDist = ServaDistOrig

                dicServaDistr.Clear()

                If If(ListaChiaviRigheDestinazione, "").Trim <> "" Then
                    DBRis.Reset()

                    While DBRis.MoveNext()
                        CurrKey = DBRis.Current("CHIAVEFATTURA") & "_" & DBRis.Current("CHIAVE")
                        QtaSped = 0D
                        ServaDistRig = 0D

                        If dicQtaSper.ContainsKey(CurrKey) Then
                            QtaSped = dicQtaSper(CurrKey)
                        End If

                        ' Each part is the origin value times the row's fraction, e.g. 100 × 0.3 =
                        ' 30 and 100 × 0.7 = 70, leaving 0. Decimal division can leave a tiny
                        ' residue when fractions such as 1/3 are involved.
                        ServaDistRig = ServaDistOrig * QtaSped
                        ServaDist = ServaDist - ServaDistRig

                        dicServaDistr.Add(CurrKey, ServaDistRig)
                    End While

                    ' The residue is added to the last destination so the parts add up exactly to
                    ' the origin value. With no destinations CurrKey stays empty, the dictionary
                    ' stays empty and nothing is inserted.
                    If If(CurrKey, "").Trim <> "" AndAlso ServaDist <> 0 Then
                        dicServaDistr(CurrKey) += ServaDist
                    End If
                End If

                ' One record is inserted for every destination, including those whose part is 0.
                For Each kvp As Generic.KeyValuePair(Of String, Decimal) In dicServaDistr
                    ' Splits the dictionary key back into invoice and row keys, which are
                    ' implicitly converted from text to Integer.
                    KFattDest = kvp.Key.ToString.Split("_")(0)
                    KRigaDest = kvp.Key.ToString.Split("_")(1)

                    Dim ServaDistRig2 As Decimal = kvp.Value

                    ' For supplier credit-note reason codes the amount is negated, e.g. a part of
                    ' 50 is stored as -50.
                    If CausAcqst.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi OrElse _
                        CausAcqst.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore Then
                        ServaDistRig2 *= -1
                    End If

                    ' Each record links origin and destination and also stores the shared key, the
                    ' signed amount, the method and the target cost column.
                    If Not InserisciDistibuzioneCosto(DBData, DBDataTran, chiaveDist, DBRisOrigine.Current("CHIAVEFATTURA"), _
                                       DBRisOrigine.Current("CHIAVE"), KFattDest, KRigaDest, ServaDistRig2, ModRedistr, Colonna) Then
                        Throw New Exception("er_InserisciDistibuzioneCosto_" & DBRisOrigine.Current("CHIAVEFATTURA") & "_" & _
                                            DBRisOrigine.Current("CHIAVE") & "_" & KFattDest & "_" & KRigaDest)
                    End If

                Next

            End While


            ' Reached only after every origin row has been processed; nothing is committed here,
            ' because the caller owns the transaction.
            Return True
        Catch ex As Exception
            ' Any failure is logged and reported as False. Cancellations and inserts already made
            ' stay pending until the caller rolls back.
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function


    #End Region

End Class
