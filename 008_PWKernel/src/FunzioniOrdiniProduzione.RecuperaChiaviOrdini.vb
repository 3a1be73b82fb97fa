' Reads production orders from dt_ordprz and its related dt_ordprz_ril and dt_ordprz_prog tables,
' checks that an order number is not already used, and inserts new production order rows. Most
' operations come as three overloads: one opens its own connection from Login.DBAziendaString, one
' takes an open connection, and one also takes a transaction that may be Nothing; the first two
' delegate to the third. Every method catches its exceptions, logs them through Utility.LogRecord
' with Login.Utente, and returns Nothing, False or -1 instead of rethrowing. Read queries on
' dt_ordprz and dt_ordprz_prog keep rows whose DITTA is null, empty or equal to Login.Azienda, so
' rows without a company are visible to every company. Inserts write through a connection that
' carries a transaction and read lookup data through a second, separate connection.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

#Region "Lettura ordini di produzione"

    Public Function RecuperaRigaOrdineDaProdottoCommessa(CodiceProdotto As String, CodiceCommessa As String, RecuperaNote As Boolean, ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        ' The connection is owned by this method. The Finally block closes it again if an
        ' exception left it open; the ConnectionState value is converted to Boolean, so any
        ' nonzero state, such as Open, counts as true.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Delegates to the connection overload, which runs the query without a transaction.
            Dim OrdProd As OrdineProduzione = RecuperaRigaOrdineDaProdottoCommessa(DBData, CodiceProdotto, CodiceCommessa, RecuperaNote, ModalitaRecuperaNote)
            DBData.Close()
            Return OrdProd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaRigaOrdineDaProdottoCommessa(ByRef DBdata As Odbc.OdbcConnection, CodiceProdotto As String, CodiceCommessa As String, RecuperaNote As Boolean, ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        Try
            ' Passing Nothing as the transaction makes the core overload build a command bound
            ' only to the connection.
            Return RecuperaRigaOrdineDaProdottoCommessa(DBdata, Nothing, CodiceProdotto, CodiceCommessa, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaOrdineDaProdottoCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceProdotto As String, CodiceCommessa As String, RecuperaNote As Boolean, ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        Try
            Dim RigaOrdineProduzione As New OrdineProduzione

            ' Product and job codes are turned from Nothing into "" by the & "" concatenation,
            ' trimmed and passed through Utility.ValidateString before being placed inside quoted
            ' SQL literals.
            Dim SQLString As String = "SELECT * FROM dt_ordprz WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "') "
            SQLString &= " AND CODICEPRODOTTO = '" & Utility.ValidateString((CodiceProdotto & "").Trim, MatchType.Testo_Intero) & "'"
            SQLString &= " AND CODICECOMMESSA = '" & Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.Testo_Intero) & "'"
            Dim SQLCommand As Odbc.OdbcCommand
            ' When a local transaction is active on the connection, ADO.NET requires the command
            ' to be enlisted in it, so the three-argument constructor is used whenever a
            ' transaction is supplied.
            If DBdataTran Is Nothing Then
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim OrdProduzAdapter As New Odbc.OdbcDataAdapter(SQLCommand)
            Dim TabellaOrdProduzRow As New DataTable
            OrdProduzAdapter.Fill(TabellaOrdProduzRow)
            ' Each matching row overwrites the previous result, so with several matches the last
            ' row read wins. With no match the empty OrdineProduzione created above is returned,
            ' not Nothing; Nothing signals only that an exception was logged.
            For Each OrdProduzDataRow As DataRow In TabellaOrdProduzRow.Rows
                Dim RigaNote As ArrayList = Nothing
                ' Notes are loaded per row, keyed by that row's CHIAVE, on the same connection and
                ' transaction. When RecuperaNote is False, Nothing is handed to the fill routine
                ' instead.
                If RecuperaNote Then
                    RigaNote = RecuperaNoteRigaOrdine(DBdata, DBdataTran, OrdProduzDataRow.Item("CHIAVE"), ModalitaRecuperaNote)
                End If
                RigaOrdineProduzione = RiempiStrutturaRigaOrdineProduzione(OrdProduzDataRow, RigaNote)
            Next
            Return RigaOrdineProduzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaChiaviOrdProduzioneInCorso() As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passes Nothing as the transaction straight to the core overload.
            Dim Result As ArrayList = RecuperaChiaviOrdProduzioneInCorso(DBdata, Nothing)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaChiaviOrdProduzioneInCorso(ByRef DBdata As Odbc.OdbcConnection) As ArrayList
        Try
            Return RecuperaChiaviOrdProduzioneInCorso(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaChiaviOrdProduzioneInCorso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim Chiavi As New ArrayList

            ' An order counts as in progress when it has a row in dt_ordprz_ril with no
            ' DATAORAFINE. There is no DITTA filter and no DISTINCT here, so an order with several
            ' open rows yields its key more than once.
            Dim SQLString As String = "SELECT CHIAVEORDINE FROM dt_ordprz_ril where DATAORAFINE IS NULL"
            Dim SQLCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim OrdieniAdapter As New Odbc.OdbcDataAdapter(SQLCommand)
            Dim OrdieniTable As New DataTable
            OrdieniAdapter.Fill(OrdieniTable)
            For Each Ordine As DataRow In OrdieniTable.Rows
                ' Each CHIAVEORDINE value is added exactly as read from the row, with no
                ' conversion to Integer.
                Chiavi.Add(Ordine.Item("CHIAVEORDINE"))
            Next

            Return Chiavi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaOrdiniDaKProgrammi(KProgramma As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Opens the connection and delegates with no transaction. A non-numeric KProgramma
            ' entry also ends up as Nothing.
            Dim Result As ArrayList = RecuperaOrdiniDaKProgrammi(DBdata, Nothing, KProgramma)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaOrdiniDaKProgrammi(ByRef DBdata As Odbc.OdbcConnection, KProgramma As String) As ArrayList
        Try
            Return RecuperaOrdiniDaKProgrammi(DBdata, Nothing, KProgramma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaOrdiniDaKProgrammi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, KProgramma As String) As ArrayList
        Try
            Dim Result As New ArrayList

            Dim OrdineProduzione As New OrdineProduzione
            ' The outer query keeps open orders (STATO null or empty) of the current company whose
            ' CHIAVE appears in the subquery. The subquery lists orders linked in dt_ordprz_prog
            ' to open, same-company program rows that are further restricted to the requested
            ' program keys.
            Dim SQLString As String = "SELECT * FROM dt_ordprz " &
                " WHERE (STATO IS NULL OR STATO='') AND " &
                " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLString &= " AND CHIAVE in ("
            SQLString &= "SELECT DISTINCT CHIAVEORDINE FROM dt_ordprz_prog" &
                " WHERE (STATO IS NULL OR STATO='') AND " &
                " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' The keys are parsed into Integers and sent as parameters, so the values themselves
            ' never become part of the SQL text.
            Dim ChiaviProgramma As New System.Collections.Generic.List(Of Integer)
            ' Blank entries are skipped. A non-numeric entry makes Integer.Parse throw, and the
            ' method then returns Nothing. A blank or empty KProgramma returns an empty list
            ' without running the query.
            For Each ValoreChiave As String In (KProgramma & "").Split(","c)
                If ValoreChiave.Trim <> "" Then ChiaviProgramma.Add(Integer.Parse(ValoreChiave.Trim))
            Next
            If ChiaviProgramma.Count = 0 Then Return Result
            ' The final "))" closes both the key list and the subquery. For example, KProgramma
            ' "3, ,7" parses to [3, 7], so this appends " AND CHIAVE IN (?,?))".
            SQLString &= " AND CHIAVE IN (" & String.Join(",", ChiaviProgramma.ConvertAll(Function(c) "?")) & "))"
            Dim SQLCommand As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC markers are positional, so parameters must be added in the same order as the
            ' "?" placeholders. The "?" name passed to AddWithValue is ignored for binding.
            For Each ChiaveProgramma As Integer In ChiaviProgramma
                SQLCommand.Parameters.AddWithValue("?", ChiaveProgramma)
            Next
            Dim OrdProduzAdapter As New Odbc.OdbcDataAdapter(SQLCommand)
            Dim TabellaOrdProduzRow As New DataTable
            OrdProduzAdapter.Fill(TabellaOrdProduzRow)
            For Each OrdProduzDataRow As DataRow In TabellaOrdProduzRow.Rows
                ' Notes are not loaded for these orders: Nothing is passed as the note list.
                OrdineProduzione = RiempiStrutturaRigaOrdineProduzione(OrdProduzDataRow, Nothing)
                Result.Add(OrdineProduzione)
            Next
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaChiaviOrdProduzioneDaStatoStampa(Stampato As FunzioniStampe.RicercaStampato) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Delegates with no transaction. A failure returns Nothing, while no matching order
            ' returns an empty list.
            Dim Chiavi As ArrayList = RecuperaChiaviOrdProduzioneDaStatoStampa(DBdata, Nothing, Stampato)
            DBdata.Close()
            Return Chiavi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaChiaviOrdProduzioneDaStatoStampa(ByRef DBdata As Odbc.OdbcConnection, Stampato As FunzioniStampe.RicercaStampato) As ArrayList
        Try
            Return RecuperaChiaviOrdProduzioneDaStatoStampa(DBdata, Nothing, Stampato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaChiaviOrdProduzioneDaStatoStampa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Stampato As FunzioniStampe.RicercaStampato) As ArrayList
        Try
            Dim Chiavi As New ArrayList

            ' Only open orders (STATO null or empty) of the current company are considered.
            Dim SQLString As String = "SELECT CHIAVE FROM dt_ordprz " &
                " where (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO='')"
            ' RicercaStampato.All drops the print-state filter. Any other value is concatenated
            ' into the SQL as the value compared with STAMPATO.
            If Stampato <> FunzioniStampe.RicercaStampato.All Then SQLString &= " AND STAMPATO=" & Stampato
            Dim SQLCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim OrdieniAdapter As New Odbc.OdbcDataAdapter(SQLCommand)
            Dim OrdieniTable As New DataTable
            OrdieniAdapter.Fill(OrdieniTable)
            For Each Ordine As DataRow In OrdieniTable.Rows
                ' Only the CHIAVE column is collected. Callers must load full orders separately.
                Chiavi.Add(Ordine.Item("CHIAVE"))
            Next

            Return Chiavi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Scrittura dati"

    Public Function ControllaNumeroOrdineProduzioneUnivoco(NumeroOrdine As String, ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Failure to open the connection or to run the check returns False, the same value as
            ' a duplicate number, so callers cannot tell the two cases apart.
            Dim TestNumeroOrdineOK As Boolean = ControllaNumeroOrdineProduzioneUnivoco(DBdata, NumeroOrdine, ChiaveOrdine)
            DBdata.Close()
            Return TestNumeroOrdineOK
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload has no transaction parameter, so it cannot be used on a connection that has an
    ''' active local transaction.
    ''' </summary>
    Public Function ControllaNumeroOrdineProduzioneUnivoco(ByRef DBdata As Odbc.OdbcConnection, NumeroOrdine As String, ChiaveOrdine As Integer) As Boolean
        Try
            Dim SQLString As String = "SELECT NUMEROORDINE FROM dt_ordprz"
            SQLString &= " WHERE NUMEROORDINE=?"
            ' A nonzero ChiaveOrdine excludes that order's own row, so an existing order being
            ' edited does not collide with its own number. Zero means a new order, where every row
            ' counts.
            If ChiaveOrdine <> 0 Then SQLString &= " AND CHIAVE<>" & ChiaveOrdine
            Dim SQLCommand As New Odbc.OdbcCommand(SQLString, DBdata)
            SQLCommand.Parameters.AddWithValue("?", NumeroOrdine & "")
            ' ExecuteScalar returns the first NUMEROORDINE found, or Nothing when none matches.
            ' Nothing & "" gives "", so the method returns True only when no other order uses the
            ' number.
            If (SQLCommand.ExecuteScalar & "").Trim = "" Then Return True Else Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una riga nella tabella dt_ordprz
    ''' </summary>
    ''' <param name="NumeroOrdine">Numero dell'ordine cliente da inserire</param>
    ''' <param name="DataOrdine">Data dell'ordine cliente (AnnoMeseGiorno)</param>
    ''' <param name="CodiceProdotto">Prodotto da caricare</param>
    ''' <param name="Magazzino">Magazzino da cui verranno prelevati i materiali usati nell'ordine di produzione</param>
    ''' <param name="Quantita">Quantità in ordine</param>
    ''' <param name="CodiceLineaProduzione">Linea di produzione che evase l'ordine</param>
    ''' <param name="DataConsegnaRichiesta">Data di consegna richiesta dal cliente</param>
    ''' <param name="CodiceCommessa">Codice univoco della commessa interna</param>
    ''' <param name="ChiaveComponente">Per le richieste di preventivo il prodotto ha una scansa e i vari componenti interni hanno delle chiavi specifiche che legano ordine e componente</param>
    ''' <param name="GeneraCiclo">se true genera impegni a magazzino e fornitore, ciclo di lavoro e distinta makert built</param>
    ''' <remarks>
    ''' Routine generica che assolve i seguenti compiti
    ''' 1) recuperare il reparto associato alla linea in ordine
    ''' 2) calcolare date di inizio e fine produzione effettive
    ''' 3) inserire il record
    ''' </remarks>
    Public Function InserisciRigaOrdineProduzione(NumeroOrdine As String, DataOrdine As Integer, CodiceProdotto As String, Magazzino As String, Quantita As Double, CodiceLineaProduzione As String, DataConsegnaRichiesta As Integer, CodiceCommessa As String, RicalcolaAutoImballiOrdine As Boolean, Optional ChiaveComponente As Integer = 0, Optional GeneraCiclo As Boolean = True) As Integer
        ' Two connections are used. DBdata carries the transaction for every write. DBdataR is
        ' opened separately and is used for the production-line lookup, so that lookup runs
        ' outside the transaction.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBdataR As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is started before any read or write. If Open throws first,
            ' DBdataTran stays Nothing and the Catch block skips the rollback.
            DBdataTran = DBdata.BeginTransaction()
            DBdataR.ConnectionString = Login.DBAziendaString
            DBdataR.Open()

            Dim FAnag As New FunzioniAnagrafiche(Login)
            Dim LineaProd As FunzioniAnagrafiche.LineaProduzione = FAnag.RecuperaLineaProduzione(DBdataR, CodiceLineaProduzione)
            ' An empty line code from the lookup means the line was not found. The exception
            ' message embeds the requested code, and the method returns -1 after rolling back.
            If (LineaProd.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaLineaProduzione_" & CodiceLineaProduzione)

            'Calcolo date di inizio e fine produzione effettive
            Dim DataPrevInizioProduz As Integer = 0
            Dim DataPrevFineProduz As Integer = 0
            ' Planned start and end dates start at 0. They are handed to
            ' CalcolaDataInizioFineApprovvigionamento together with the product, requested
            ' delivery date and quantity, then forwarded as the planned production dates. A False
            ' result aborts the insert.
            If Not CalcolaDataInizioFineApprovvigionamento(DBdata, DBdataTran, CodiceProdotto, DataConsegnaRichiesta, Quantita, DataPrevInizioProduz, DataPrevFineProduz, True) Then
                Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")
            End If

            ' Calls the overload that receives an explicit order number. Department and line code
            ' come from the looked-up line. The note is empty with type Utente and is not carried
            ' onto the order. AggiornaQuantitaInOrdine and GeneraImpegniXProduz are True, and
            ' GeneraOrdineConSingolaFase is False.
            Dim ChiaveOrdProd As Integer = InserisciRigaOrdineProduzione(DBdataR, DBdata, DBdataTran,
                                                                         NumeroOrdine, DataOrdine, CodiceProdotto, Magazzino, Quantita,
                                                                         LineaProd.Codice, LineaProd.Reparto, DataConsegnaRichiesta, DataPrevInizioProduz, DataPrevFineProduz,
                                                                         CodiceCommessa, "", FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Utente, False,
                                                                         True, True, False, RicalcolaAutoImballiOrdine, ChiaveComponente, GeneraCiclo)
            ' A key of zero or less from the inner insert is treated as failure, so everything
            ' written in the transaction is rolled back.
            If ChiaveOrdProd <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")

            ' The commit happens only after the inner insert returned a positive key. All writes
            ' made through DBdata become visible together.
            DBdataTran.Commit()
            DBdata.Close()
            DBdataR.Close()
            Return ChiaveOrdProd
        Catch ex As Exception
            ' The rollback undoes every write made through DBdata in this call. The caller
            ' receives -1 as the error marker.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State Then DBdata.Close()
            If DBdataR.State Then DBdataR.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una riga ordine di produzione da ordine o programma messo in lista
    ''' </summary>
    ''' <returns>Chiave dell'ordine di produzione inserito - -1 Errore in inserimento</returns>
    Public Function InserisciRigaOrdineProduzione(CodiceProdotto As String, DataOrdine As Integer, Magazzino As String, UnitaMisura As String, Quantita As Double, LineaProduzione As String, Reparto As String, DataConsegnaRichiesta As Integer, DataInizioProdPrevista As Integer, DataFineProdPrevista As Integer, CodiceCommessa As String, Nota As String, TipoNota As FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione, RiportaNotaSuOrdine As Boolean, AggiornaQuantitaInOrdine As Boolean, GeneraImpegniXProduz As Boolean, GeneraOrdineConSingolaFase As Boolean, RicalcolaAutoImballiOrdine As Boolean, Optional ChiaveComponente As Integer = 0, Optional GeneraCiclo As Boolean = True) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBdataR As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            DBdataR.ConnectionString = Login.DBAziendaString
            DBdataR.Open()

            ' Unlike the previous public overload, this one does no line lookup or date
            ' calculation. The department and planned dates are taken as given from the caller.
            Dim ChiaveOrdine As Integer = InserisciRigaOrdineProduzione(DBdataR, DBdata, DBdataTran, CodiceProdotto, DataOrdine, Magazzino,
                                                                        Quantita, LineaProduzione, Reparto, DataConsegnaRichiesta, DataInizioProdPrevista, DataFineProdPrevista,
                                                                        CodiceCommessa, Nota, TipoNota, RiportaNotaSuOrdine,
                                                                        AggiornaQuantitaInOrdine, GeneraImpegniXProduz, GeneraOrdineConSingolaFase, RicalcolaAutoImballiOrdine, ChiaveComponente, GeneraCiclo)
            ' Same rule as the other public overload: a key of zero or less triggers the rollback
            ' in the Catch block.
            If ChiaveOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")

            DBdataTran.Commit()
            DBdata.Close()
            DBdataR.Close()
            Return ChiaveOrdine
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State Then DBdata.Close()
            If DBdataR.State Then DBdataR.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un ordine di produzione nella tabella DT_ORDPRZ e genera il nuovo contatore ordine di produzione
    ''' </summary>
    ''' <param name="DataOrdine">Data dell'ordine cliente che ha generato questo ordine di produzione</param>
    ''' <param name="CodiceProdotto">Codice prodotto da inserire</param>
    ''' <param name="Magazzino">Magazzino di prelievo del prodotto se esistente</param>
    ''' <param name="Quantita">Quantità da produrre</param>
    ''' <param name="LineaProduzione">Codice della linea di produzione</param>
    ''' <param name="DataConsegnaRichiesta">Data di consegna richiesta o di approvvigionamento richiesto</param>
    ''' <param name="CodiceCommessa">Codice della commessa</param>
    ''' <param name="Nota">Nota inserita nel record</param>
    ''' <param name="TipoNota">Codice della tipologia nota</param>
    ''' <param name="RiportaNotaSuOrdine">Se vero la nota viene riportatata sui documenti stampati</param>
    ''' <param name="AggiornaQuantitaInOrdine">Se vero a chiusura della riga di produzione scrive la qta finale nell'ordine madre</param>
    ''' <param name="GeneraImpegniXProduz">Se vero genera l'impegno merce sulla tabella dt_imp</param>
    ''' <param name="GeneraOrdineConSingolaFase">Se vero genera un'ordine con una sol riga in input e una fase in output</param>
    ''' <param name="RicalcolaAutoImballiOrdine">Se vero ricalcola gli imballi automatici sui prodotti usati. Il flag ImballoAutomaticoOk non ha valore.</param>
    ''' <param name="ChiaveComponente">Per le richieste di preventivo il prodotto ha una scansa e i vari componenti interni hanno delle chiavi specifiche che legano ordine e componente</param>
    ''' <param name="GeneraCiclo">se true genera impegni a magazzino e fornitore, ciclo di lavoro e distinta makert built</param>
    Public Function InserisciRigaOrdineProduzione(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceProdotto As String, DataOrdine As Integer, Magazzino As String, Quantita As Double, LineaProduzione As String, Reparto As String, DataConsegnaRichiesta As Integer, DataInizioProdPrevista As Integer, DataFineProdPrevista As Integer, CodiceCommessa As String, Nota As String, TipoNota As FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione, RiportaNotaSuOrdine As Boolean, AggiornaQuantitaInOrdine As Boolean, GeneraImpegniXProduz As Boolean, GeneraOrdineConSingolaFase As Boolean, RicalcolaAutoImballiOrdine As Boolean, Optional ChiaveComponente As Integer = 0, Optional GeneraCiclo As Boolean = True) As Integer
        Try
            ' The next order number is requested for the current calendar year through the
            ' caller's connection and transaction. An empty result aborts before anything is
            ' inserted.
            Dim NumeroOrdineProduzione As String = RecuperaProssimoContatoreNumeroOrdineProduzione(DBdata, DBdataTran, Now.Year)
            If (NumeroOrdineProduzione & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoContatoreNumeroOrdineProduzione")

            ' Forwards every argument unchanged to the overload that takes the order number,
            ' putting the generated number first.
            Dim ChiaveOrdine As Integer = InserisciRigaOrdineProduzione(DBdataRead, DBdata, DBdataTran, NumeroOrdineProduzione, DataOrdine, CodiceProdotto, Magazzino, Quantita, LineaProduzione, Reparto, DataConsegnaRichiesta, DataInizioProdPrevista, DataFineProdPrevista, CodiceCommessa, Nota, TipoNota, RiportaNotaSuOrdine, AggiornaQuantitaInOrdine, GeneraImpegniXProduz, GeneraOrdineConSingolaFase, RicalcolaAutoImballiOrdine, ChiaveComponente, GeneraCiclo)
            If ChiaveOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")

            ' This overload neither commits nor rolls back. On error it logs and returns -1, and
            ' the caller that owns the transaction must roll it back, as both public overloads
            ' above do.
            Return ChiaveOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
