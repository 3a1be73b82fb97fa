Imports System.Data.Odbc
Partial Public Class FunzioniOrdiniVendita


  ''' <summary>
  ''' Metodo che ritorna le righe di ordine in vendita apertue, sia che partano da una richiesta o siano totalmente libere con i filtri passati
  ''' </summary>
  ''' <param name="DBdata">Connessione al database</param>
  ''' <param name="ClieFatt">Cliente per cui si effettua la ricerca</param>
  ''' <param name="CausaleVendita">Causale vendita per la quale cercare gli ordini, per ogni causale passare ogni proprio ordine sarà piu preciso</param>
  ''' <param name="ModalitaPagamento">Modalità di pagamento per lq Quale vercare gli ordini, più è preciso il filtro, più è preciso risulta il risultato</param>
  ''' <param name="RecuperaNote">Indica se recuperare le note della riga o meno</param>
  ''' <param name="ModalitaRecuperaNote">Indica il formato delle note da recuoperare</param>
  ''' <param name="FiltroTipoRiga">Indica quali tipologie di righe recuperare</param>
  ''' <param name="DataConsegna">Indica la data massima entro  la quale recuperare le righe, se maggiore o uguale alla data di consegnarichiesta della riga</param>
  ''' <param name="FiltroIntestatario">Ditta intestatario delle righe</param>
  ''' <param name="FiltroModSped">Indica la modalità di spedizione del documento</param>
  ''' <param name="FiltroModCons">Indica la modalità di consegna del documento</param>
  ''' <returns>Un arraylist contenente tutte le righe dell'ordine</returns>
  ''' <remarks></remarks>
  Public Function RecuperaRigheOrdiniVenditaNonEvaseCompletamente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, _
                                                ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                    Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, _
                                                    Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, _
                                                    Optional ByVal FiltroIntestatario As String = "", _
                                                    Optional ByVal FiltroModSped As String = Nothing, Optional ByVal FiltroModCons As String = Nothing, _
                                                    Optional ByVal ListaChiaviTestateOrdini As String = "", _
                                                  Optional ByVal ApplicaFiltroScPag As Boolean = False, Optional ByVal FiltroScPag As Decimal = 0D, _
                                                  Optional ByVal FiltroBancaApp As String = Nothing, Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList
    ' Any failure, including a bad list or a parameter that won't parse, is logged and returns
    ' Nothing, not an empty list. Callers must tell the two apart.
    Try
      Dim ArRighe As New ArrayList, FunzioniCom As New FunzioniCommenti(Login)
      ' The DIS_ flags read from the "GestioneFattureVendita" parameters can switch off the
      ' matching caller filters below.
      Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
      Dim ValoriParametri As New Generic.List(Of String)
      ' Only open rows are read, with STATO empty or NULL. Rows with no DITTA are returned for
      ' every company. The first "?" is always the company, so Login.Azienda is added first.
      Dim SQL As String = "SELECT * FROM vl_ordven WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
      ValoriParametri.Add(Login.Azienda & "")
      ' ODBC binds "?" by position only. ParametriListaIn appends its values to ValoriParametri at
      ' the point its placeholders appear, so every Add must run in the same order as the "?" it
      ' fills. In VB, Nothing <> "" is False, so a Nothing list skips this filter just like an
      ' empty one.
      If ListaChiaviTestateOrdini <> "" Then SQL &= " AND CHIAVEORDINE IN (" & ParametriListaIn(ListaChiaviTestateOrdini, ValoriParametri) & ")"
      If FiltroTipoRiga <> "" Then SQL &= " AND TIPORIGA IN (" & ParametriListaIn(FiltroTipoRiga, ValoriParametri) & ")"
      ' DataConsegna is an Integer, so it is written straight into the SQL. 0 or a negative value
      ' disables the bound.
      If DataConsegna > 0 Then SQL &= " AND DATACONSEGNARICHIESTA<=" & DataConsegna
      SQL &= " AND CLIENTEFATTURAZIONE=?"
      ValoriParametri.Add(ClieFatt & "")
      ' The parentheses scope the OR. Row types 1 and 5 must also have AVANZAMENTOBOLLETTAZIONE
      ' other than 'N', while types 2 and 3 pass on type alone. In SQL a NULL
      ' AVANZAMENTOBOLLETTAZIONE fails <>'N', so such type 1 or 5 rows are excluded.
      SQL &= " AND ((TIPORIGA IN (1,5) " & _
              " AND AVANZAMENTOBOLLETTAZIONE<>'N')"
      SQL &= " OR TIPORIGA IN (2,3) ) "
      ' This applies to every row type. NULL values fail this test too.
      SQL &= " AND AVANZAMENTOFATTURAZIONE<>'C'"
      If CausaleVendita <> "" Then
        SQL &= " AND CAUSALE=?"
        ValoriParametri.Add(CausaleVendita)
      End If
      If FiltroIntestatario <> "" Then
        SQL &= " AND INTESTATARIO=?"
        ValoriParametri.Add(FiltroIntestatario)
      End If
      ' When the DIS_MODPAG parameter reads "True", the empty Then branch drops the payment-mode
      ' filter even if ModalitaPagamento was passed. An empty or missing parameter keeps the
      ' filter. Text that Boolean.Parse rejects, such as "1", throws and makes the whole method
      ' log and return Nothing. The same rule holds for the five DIS_ checks below.
      If Parametri.ContainsKey("DIS_MODPAG") AndAlso (Parametri("DIS_MODPAG") & "").Trim <> "" AndAlso Boolean.Parse(Parametri("DIS_MODPAG")) Then
      ElseIf ModalitaPagamento <> "" Then
        SQL &= " AND MODALITAPAGAMENTO=?"
        ValoriParametri.Add(ModalitaPagamento)
      End If
      If Parametri.ContainsKey("DIS_MODSPED") AndAlso (Parametri("DIS_MODSPED") & "").Trim <> "" AndAlso Boolean.Parse(Parametri("DIS_MODSPED")) Then
      ElseIf FiltroModSped IsNot Nothing Then
        SQL &= " AND MODALITASPEDIZIONE=?"
        ValoriParametri.Add(FiltroModSped)
      End If
      If Parametri.ContainsKey("DIS_MODCONS") AndAlso (Parametri("DIS_MODCONS") & "").Trim <> "" AndAlso Boolean.Parse(Parametri("DIS_MODCONS")) Then
      ElseIf FiltroModCons IsNot Nothing Then
        SQL &= " AND MODALITACONSEGNA=?"
        ValoriParametri.Add(FiltroModCons)
      End If
      If Parametri.ContainsKey("DIS_SCONTOPAG") AndAlso (Parametri("DIS_SCONTOPAG") & "").Trim <> "" AndAlso Boolean.Parse(Parametri("DIS_SCONTOPAG")) Then
      ElseIf ApplicaFiltroScPag Then
        ' This value is written into the SQL as a literal, not as a parameter. ToString follows
        ' the current culture, so a comma decimal separator is turned into a point. For example,
        ' 1.2345678 rounds to 1.234568, an Italian culture gives "1,234568", and the SQL gets
        ' 1.234568. ApplicaFiltroScPag is needed because 0 is a valid filter value.
        SQL &= " AND SCONTOPAGAMENTO=" & Math.Round(FiltroScPag, 6).ToString.Replace(",", ".")
      End If
      If Parametri.ContainsKey("DIS_BANCAAPP") AndAlso (Parametri("DIS_BANCAAPP") & "").Trim <> "" AndAlso Boolean.Parse(Parametri("DIS_BANCAAPP")) Then
      ElseIf FiltroBancaApp IsNot Nothing Then
        SQL &= " AND BANCAAPPOGGIO=?"
        ValoriParametri.Add(FiltroBancaApp)
      End If
      If Parametri.ContainsKey("DIS_BANCACLIE") AndAlso (Parametri("DIS_BANCACLIE") & "").Trim <> "" AndAlso Boolean.Parse(Parametri("DIS_BANCACLIE")) Then
      ElseIf FiltroBancaClie IsNot Nothing Then
        SQL &= " AND BANCACLIENTE=?"
        ValoriParametri.Add(FiltroBancaClie)
      End If

      ' The rows keep this order in the returned list.
      SQL &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "

      Dim DBCmd As OdbcCommand
      ' A command on a connection with an open transaction must carry that transaction, or ODBC
      ' refuses to run it.
      If Not DBdataTran Is Nothing Then
        DBCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
      Else
        DBCmd = New OdbcCommand(SQL, DBdata)
      End If
      For Each Valore As String In ValoriParametri
        ' The "@P" names are only labels. ODBC matches parameters by position, so what matters is
        ' the order of ValoriParametri.
        DBCmd.Parameters.AddWithValue("@P" & DBCmd.Parameters.Count, Valore)
      Next
      Dim DBadp = New OdbcDataAdapter(DBCmd)
      Dim DTgenerico As New DataTable
      ' Fill reads every row and closes its reader before the loop. The per-row note queries can
      ' therefore run on the same connection and transaction.
      DBadp.Fill(DTgenerico)
      Dim AdrReader As IEnumerator = DTgenerico.Rows.GetEnumerator
      While AdrReader.MoveNext
        Dim Note As ArrayList = Nothing
        If RecuperaNote Then Note = RecuperaNoteRigaOrdineVendita(DBdata, DBdataTran, AdrReader.Current("CHIAVE"), ModalitaRecuperaNote)
        ' RiempiStrutturaRigaOrdine receives the enumerator and reads its Current row.
        Dim RigaCorrente As RigaOrdine = RiempiStrutturaRigaOrdine(AdrReader, Note)
        ArRighe.Add(RigaCorrente)
      End While
      Return ArRighe
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
#Region "Ordini"
#Region "RigheOrdiniVendita"
  ''' <summary>
  ''' Recupera una lista di righe ordine in vendita partendo da una lista di chiavi in join con dt_ordven_rows
  ''' </summary>
  ''' <param name="ListaChiavi">Una lista di chiavi racchiuse tra ' e separate da una virgola</param>
  ''' <param name="RecuperaNote">Specifica se recuperare le note</param>
  ''' <param name="FiltroTipoRiga">Tipo riga per il quale filtrare le righe, se vuoto nbon filtra</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaRigheOrdineVenditaDaChiaviRighe(ByVal ListaChiavi As String, RecuperaNote As Boolean, ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
    ' This opens its own connection from Login.DBAziendaString and closes it on every path. The
    ' work itself is delegated to the overload that takes a transaction, with none passed.
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim Lista As ArrayList = RecuperaRigheOrdineVenditaDaChiaviRighe(DBData, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
      DBData.Close()
      Return Lista
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' This runs when an exception skipped the Close in the Try block.
      If DBData.State <> ConnectionState.Closed Then
        DBData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Recupera un ordine in vendita partendo da una lista di chiavi allineate in dt_ordven_rows
  ''' </summary>
  ''' <param name="DBData"></param>
  ''' <param name="ListaChiavi"></param>
  ''' <param name="RecuperaNote"></param>
  ''' <param name="FiltroTipoRiga">Filtro sul tipo di riga da recuperare, vuoto senza filtro</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaRigheOrdineVenditaDaChiaviRighe(ByRef DBdata As OdbcConnection, _
           ByVal ListaChiavi As String, RecuperaNote As Boolean, ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
    Try
      Return RecuperaRigheOrdineVenditaDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function


  ''' <summary>
  ''' Recupera un ordine in vendita partendo da una lista di chiavi allineate in dt_ordven_rows
  ''' </summary>
  ''' <param name="DBData"></param>
  ''' <param name="DBDataTran"></param>
  ''' <param name="ListaChiavi"></param>
  ''' <param name="RecuperaNote"></param>
  ''' <param name="FiltroTipoRiga">Filtro sul tipo di riga da recuperare, vuoto senza filtro</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaRigheOrdineVenditaDaChiaviRighe(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
     ByVal ListaChiavi As String, RecuperaNote As Boolean, ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
    Try
      Dim ArRighe As New ArrayList
      'Apro la query di selezione della maschera
      Dim SQL As String = "SELECT * FROM dt_ordven_rows WHERE DITTA=?"
      Dim ValoriParametri As New Generic.List(Of String)
      ValoriParametri.Add(Login.Azienda & "")
      If FiltroTipoRiga <> "" Then SQL &= " AND TIPORIGA IN (" & ParametriListaIn(FiltroTipoRiga, ValoriParametri) & ")"
      ' There is no guard for an empty ListaChiavi. An empty list makes ParametriListaIn throw,
      ' and the caller receives Nothing.
      SQL &= " AND CHIAVE IN (" & ParametriListaIn(ListaChiavi, ValoriParametri) & ") ORDER BY CHIAVE"

      Dim DBCmd As OdbcCommand
      If Not DBDataTran Is Nothing Then
        DBCmd = New OdbcCommand(SQL, DBdata, DBDataTran)
      Else
        DBCmd = New OdbcCommand(SQL, DBdata)
      End If
      For Each Valore As String In ValoriParametri
        DBCmd.Parameters.AddWithValue("@P" & DBCmd.Parameters.Count, Valore)
      Next
      Dim DBadp = New OdbcDataAdapter(DBCmd)
      Dim DTgenerico As New DataTable
      DBadp.Fill(DTgenerico)
      Dim AdrReader As IEnumerator = DTgenerico.Rows.GetEnumerator
      While AdrReader.MoveNext
        Dim Note As ArrayList = Nothing
        ' In this reader the notes come from PrelevaNoteRigaInTransito. The other readers use
        ' RecuperaNoteRigaOrdineVendita.
        If RecuperaNote Then Note = PrelevaNoteRigaInTransito(DBdata, DBDataTran, _
                                                         AdrReader.Current("CHIAVE"), ModalitaRestituzioneNote)
        Dim RigaCorrente As RigaOrdine = RiempiStrutturaRigaOrdine(AdrReader, Note)
        ArRighe.Add(RigaCorrente)
      End While
      Return ArRighe
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Converte un elenco di valori separati da virgola (numeri o testi racchiusi tra ') in segnaposti per la clausola IN
  ''' </summary>
  Private Function ParametriListaIn(ByVal Lista As String, ByVal Valori As Generic.List(Of String)) As String
    Dim Segnaposti As New Generic.List(Of String)
    Dim i As Integer = 0
    Do
      While i < Lista.Length AndAlso Char.IsWhiteSpace(Lista(i))
        i += 1
      End While
      If i < Lista.Length AndAlso Lista(i) = "'"c Then
        Dim Testo As New System.Text.StringBuilder
        Dim Chiuso As Boolean = False
        i += 1
        While i < Lista.Length
          If Lista(i) = "'"c Then
            If i + 1 < Lista.Length AndAlso Lista(i + 1) = "'"c Then
              Testo.Append("'"c)
              i += 2
            Else
              i += 1
              Chiuso = True
              Exit While
            End If
          Else
            Testo.Append(Lista(i))
            i += 1
          End If
        End While
        If Not Chiuso Then Throw New ArgumentException("Elenco valori non valido")
        Segnaposti.Add("?")
        Valori.Add(Testo.ToString)
      Else
        ' An unquoted item runs to the next comma. A comma inside it therefore can't be kept; only
        ' a quoted item can hold one.
        Dim Fine As Integer = Lista.IndexOf(","c, i)
        If Fine < 0 Then Fine = Lista.Length
        Dim Valore As String = Lista.Substring(i, Fine - i).Trim
        Dim Numero As Decimal
        If Not Decimal.TryParse(Valore, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, _
                                System.Globalization.CultureInfo.InvariantCulture, Numero) Then
          Throw New ArgumentException("Elenco valori non valido")
        End If
        Segnaposti.Add(Valore)
        i = Fine
      End If
      While i < Lista.Length AndAlso Char.IsWhiteSpace(Lista(i))
        i += 1
      End While
      If i >= Lista.Length Then Exit Do
      If Lista(i) <> ","c Then Throw New ArgumentException("Elenco valori non valido")
      i += 1
    Loop
    Return String.Join(",", Segnaposti)
  End Function

  Public Function RecuperaRigheOrdineVenditaDaProgramma(ByVal ChiaveOrdPrgOri As Integer, ByVal ChiaveRigaPrgOri As Integer, _
                  ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim Lista As ArrayList = RecuperaRigheOrdineVenditaDaProgramma(DBData, ChiaveOrdPrgOri, ChiaveRigaPrgOri, RecuperaNote, ModalitaRecuperaNote)
      DBData.Close()
      Return Lista
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBData.State <> ConnectionState.Closed Then
        DBData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Recupera le righe di un ordine di vendita creato da un ordine di produzione
  ''' </summary>
  ''' <param name="DBData"></param>
  ''' <param name="ChiaveOrdPrgOri"></param>
  ''' <param name="ChiaveRigaPrgOri"></param>
  ''' <param name="RecuperaNote"></param>
  ''' <param name="ModalitaRecuperaNote"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaRigheOrdineVenditaDaProgramma(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdPrgOri As Integer, ByVal ChiaveRigaPrgOri As Integer, _
                  ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Try
      Return RecuperaRigheOrdineVenditaDaProgramma(DBdata, Nothing, ChiaveOrdPrgOri, ChiaveRigaPrgOri, RecuperaNote, ModalitaRecuperaNote)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Recupera le righe di un ordine di vendita creato da un ordine di produzione
  ''' </summary>
  ''' <param name="DBData"></param>
  ''' <param name="DBDataTran"></param>
  ''' <param name="ChiaveOrdPrgOri"></param>
  ''' <param name="ChiaveRigaPrgOri"></param>
  ''' <param name="RecuperaNote"></param>
  ''' <param name="ModalitaRecuperaNote"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaRigheOrdineVenditaDaProgramma(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdPrgOri As Integer, ByVal ChiaveRigaPrgOri As Integer, _
                  ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Try
      Dim ArRighe As New ArrayList
      'Apro la query di selezione della maschera
      Dim SQL As String = "SELECT * FROM dt_ordven_rows" _
                             & " WHERE CHIAVERIGAPRGORI=" & ChiaveRigaPrgOri & " AND CHIAVEORDPRGORI=" & ChiaveOrdPrgOri
      Dim DBCmd As OdbcCommand
      If Not DBDataTran Is Nothing Then
        DBCmd = New OdbcCommand(SQL, DBdata, DBDataTran)
      Else
        DBCmd = New OdbcCommand(SQL, DBdata)
      End If
      Dim DBadp = New OdbcDataAdapter(DBCmd)
      Dim DTgenerico As New DataTable
      DBadp.Fill(DTgenerico)
      Dim AdrReader As IEnumerator = DTgenerico.Rows.GetEnumerator
      While AdrReader.MoveNext
        Dim Note As ArrayList = Nothing
        If RecuperaNote Then Note = RecuperaNoteRigaOrdineVendita(DBdata, DBDataTran, AdrReader.Current("CHIAVE"), ModalitaRecuperaNote)
        Dim RigaCorrente As RigaOrdine = RiempiStrutturaRigaOrdine(AdrReader, Note)
        ArRighe.Add(RigaCorrente)
      End While
      Return ArRighe
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function


  ''' <summary>
  ''' Metodo per recuperare la riga di ordine di vendita generata da un ordine di produzione
  ''' </summary>
  ''' <param name="ChiaveOrdineProduzione">Chiave dell'ordine di produzione sul quale cercare</param>
  ''' <returns>Una struttura RigaOrdine contenente tutti i dati dell'ordine di vendita cercato</returns>
  ''' <remarks>I legami tra gli ordini li generano sempre i legami incrociati fra la dt_rich fra ordine e richiesta
  ''' dt_rich_leg e la dt_rich fra richiesta e ordine 
  '''</remarks>
  Public Function RecuperaRigaOrdineVenditaDaOrdineProduzione(ByVal ChiaveOrdineProduzione As Integer, ByVal RecuperaNote As Boolean) As RigaOrdine
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim Ordine As RigaOrdine = RecuperaRigaOrdineVenditaDaOrdineProduzione(DBData, Nothing, ChiaveOrdineProduzione, RecuperaNote)
      DBData.Close()
      Return Ordine
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBData.State <> ConnectionState.Closed Then
        DBData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Metodo per recuperare la riga di ordine di vendita generata da un ordine di produzione
  ''' </summary>
  ''' <param name="DBData">Connessione al database di lavoro attivo</param>
  ''' <param name="ChiaveOrdineProduzione">Chiave dell'ordine di produzione sul quale cercare</param>
  ''' <returns>Una struttura RigaOrdine contenente tutti i dati dell'ordine di vendita cercato</returns>
  ''' <remarks>I legami tra gli ordini li generano sempre i legami incrociati fra la dt_rich fra ordine e richiesta
  ''' dt_rich_leg e la dt_rich fra richiesta e ordine 
  '''</remarks>
  Public Function RecuperaRigaOrdineVenditaDaOrdineProduzione(ByRef DBdata As OdbcConnection, _
                                                         ByVal ChiaveOrdineProduzione As Integer, Optional ByVal RecuperaNote As Boolean = False) As RigaOrdine
    Try
      Return RecuperaRigaOrdineVenditaDaOrdineProduzione(DBdata, Nothing, ChiaveOrdineProduzione, RecuperaNote)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Metodo per recuperare la riga di ordine di vendita generata da un ordine di produzione
  ''' </summary>
  ''' <param name="DBData">Connessione al database di lavoro attivo</param>
  ''' <param name="DBDataTran">Eventuale transazione attiva</param>
  ''' <param name="ChiaveOrdineProduzione">Chiave dell'ordine di produzione sul quale cercare</param>
  ''' <returns>Una struttura RigaOrdine contenente tutti i dati dell'ordine di vendita cercato</returns>
  ''' <remarks>I legami tra gli ordini li generano sempre i legami incrociati fra la dt_rich fra ordine e richiesta
  ''' dt_rich_leg e la dt_rich fra richiesta e ordine 
  '''</remarks>
  Public Function RecuperaRigaOrdineVenditaDaOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                         ByVal ChiaveOrdineProduzione As Integer, ByVal RecuperaNote As Boolean) As RigaOrdine
    Try
      Dim Ordine As New RigaOrdine
      ' The join runs from link to sale request ('V') to sales order row, starting from a
      ' production-order link ('P'). Left joins keep link rows that have no request or order row.
      Dim SQL As String = "SELECT COALESCE(RIGAORDINEVENDITA.CHIAVE,0) AS CHIAVE FROM "
      SQL &= " dt_rich_leg AS LEGAME"
      SQL &= " LEFT JOIN dt_rich as RICHIESTA ON RICHIESTA.TIPORICHIESTA = 'V' AND RICHIESTA.CHIAVE = LEGAME.CHIAVERICHIESTA"
      SQL &= " LEFT JOIN dt_ordven_rows AS RIGAORDINEVENDITA ON RIGAORDINEVENDITA.CHIAVE = RICHIESTA.CHIAVERIGAORDINE"
      SQL &= " WHERE LEGAME.TIPOORDINE = 'P' AND LEGAME.CHIAVEORDINE = " & ChiaveOrdineProduzione
      Dim DBcmd As OdbcCommand = Nothing
      If Not DBDataTran Is Nothing Then
        DBcmd = New OdbcCommand(SQL, DBdata, DBDataTran)
      Else
        DBcmd = New OdbcCommand(SQL, DBdata)
      End If
      Dim CHIAVERIGAORDINEVENDITA As Integer = 0
      ' ExecuteScalar reads only the first column of the first row. With no rows it returns
      ' Nothing, TryParse fails, and the key stays 0. COALESCE also yields 0 when the link has no
      ' 'V' request or order row.
      Integer.TryParse(DBcmd.ExecuteScalar, CHIAVERIGAORDINEVENDITA)
      ' When no key is found, the result is an empty RigaOrdine, not Nothing. Nothing is returned
      ' only on an exception. Notes are always fetched in Html mode here.
      If CHIAVERIGAORDINEVENDITA > 0 Then Ordine = RecuperaRigaOrdineVendita(DBdata, DBDataTran, CHIAVERIGAORDINEVENDITA, RecuperaNote, FunzioniCommenti.ModalitaRestituzioneNota.Html)
      Return Ordine
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Metodo per recuperare tutte le righe di ordine di vendita generate da un ordine di produzione
  ''' </summary>
  ''' <param name="ChiaveOrdineProduzione">Chiave dell'ordine di produzione sul quale cercare</param>
  ''' <returns>Una collection contenente tutti i dati delle righe di ordine di vendita cercato</returns>
  ''' <remarks>I legami tra gli ordini li generano sempre i legami incrociati fra la dt_rich fra ordine e richiesta
  ''' dt_rich_leg e la dt_rich fra richiesta e ordine 
  '''</remarks>
  Public Overloads Function RecuperaRigheOrdineVenditaDaOrdineProduzione(ByVal ChiaveOrdineProduzione As Integer, ByVal RecuperaNote As Boolean) As Generic.List(Of RigaOrdine)
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim Collection As Generic.List(Of RigaOrdine) = RecuperaRigheOrdineVenditaDaOrdineProduzione(DBData, Nothing, ChiaveOrdineProduzione, RecuperaNote)
      DBData.Close()
      Return Collection
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBData.State <> ConnectionState.Closed Then
        DBData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Metodo per recuperare tutte le righe di ordine di vendita generate da un ordine di produzione
  ''' </summary>
  ''' <param name="DBData">Connessione al database</param>
  ''' <param name="ChiaveOrdineProduzione">Chiave dell'ordine di produzione sul quale cercare</param>
  ''' <returns>Una collection contenente tutti i dati delle righe di ordine di vendita cercato</returns>
  ''' <remarks>I legami tra gli ordini li generano sempre i legami incrociati fra la dt_rich fra ordine e richiesta
  ''' dt_rich_leg e la dt_rich fra richiesta e ordine 
  '''</remarks>
  Public Overloads Function RecuperaRigheOrdineVenditaDaOrdineProduzione(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdineProduzione As Integer, ByVal RecuperaNote As Boolean) As Generic.List(Of RigaOrdine)
    Try
      Return RecuperaRigheOrdineVenditaDaOrdineProduzione(DBdata, Nothing, ChiaveOrdineProduzione, RecuperaNote)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Metodo per recuperare tutte le righe di ordine di vendita generate da un ordine di produzione
  ''' </summary>
  ''' <param name="DBData">Connessione al database</param>
  ''' <param name="DBDataTran">Eventuale transazione attiva</param>
  ''' <param name="ChiaveOrdineProduzione">Chiave dell'ordine di produzione sul quale cercare</param>
  ''' <returns>Una collection contenente tutti i dati delle righe di ordine di vendita cercato</returns>
  ''' <remarks>I legami tra gli ordini li generano sempre i legami incrociati fra la dt_rich fra ordine e richiesta
  ''' dt_rich_leg e la dt_rich fra richiesta e ordine 
  '''</remarks>
  Public Overloads Function RecuperaRigheOrdineVenditaDaOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdineProduzione As Integer, ByVal RecuperaNote As Boolean) As Generic.List(Of RigaOrdine)
    Try
      Dim Collection As New Generic.List(Of RigaOrdine)
      Dim SQL As String = "SELECT COALESCE(RIGAORDINEVENDITA.CHIAVE,0) AS CHIAVE FROM "
      SQL &= " dt_rich_leg AS LEGAME"
      SQL &= " LEFT JOIN dt_rich as RICHIESTA ON RICHIESTA.TIPORICHIESTA = 'V' AND RICHIESTA.CHIAVE = LEGAME.CHIAVERICHIESTA"
      SQL &= " LEFT JOIN dt_ordven_rows AS RIGAORDINEVENDITA ON RIGAORDINEVENDITA.CHIAVE = RICHIESTA.CHIAVERIGAORDINE"
      SQL &= " WHERE LEGAME.TIPOORDINE = 'P' AND LEGAME.CHIAVEORDINE = " & ChiaveOrdineProduzione
      Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBDataTran, SQL, Nothing)
      While Righe.MoveNext
        ' One entry is made per link row, in the order returned. A key that COALESCE turned into 0
        ' is skipped, and duplicate keys are not merged.
        If CInt(Righe.Current("CHIAVE")) > 0 Then Collection.Add(RecuperaRigaOrdineVendita(DBdata, DBDataTran, Righe.Current("CHIAVE"), RecuperaNote, FunzioniCommenti.ModalitaRestituzioneNota.Html))
      End While
      Return Collection
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
#Region "RigheOrdine associato"
  ''' <summary>
  ''' Metodo per recuperare la riga di ordine di vendita generata da una chiave offerta
  ''' </summary>
  ''' <param name="ChiaveOfferta">Chiave dell'offerta</param>
  ''' <returns>Una collection contenente tutti i dati delle righe di ordine di vendita cercato</returns>
  ''' <remarks>
  '''</remarks>
  Public Overloads Function RecuperaRigheOrdineVenditaDaChiaveOfferta(ByVal ChiaveOfferta As Integer) As ArrayList
    Dim DBData As New OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim ArrayRighe As ArrayList = RecuperaRigheOrdineVenditaDaChiaveOfferta(DBData, ChiaveOfferta)
      DBData.Close()
      Return ArrayRighe
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBData.State <> ConnectionState.Closed Then
        DBData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Metodo per recuperare tutte le righe di ordine di vendita generate da una chiave offerta
  ''' </summary>
  ''' <param name="DBData">Connessione al database</param>
  ''' <param name="ChiaveOfferta">Chiave dell'offerta</param>
  ''' <returns>Una collection contenente tutti i dati delle righe di ordine di vendita cercato</returns>
  ''' <remarks>
  '''</remarks>
  Public Overloads Function RecuperaRigheOrdineVenditaDaChiaveOfferta(ByRef DBdata As OdbcConnection, ByVal ChiaveOfferta As Integer) As ArrayList
    Try
      Return RecuperaRigheOrdineVenditaDaChiaveOfferta(DBdata, Nothing, ChiaveOfferta)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Metodo per recuperare tutte le righe di ordine di vendita generate da una chiave offerta
  ''' </summary>
  ''' <param name="DBData">Connessione al database</param>
  ''' <param name="DBDataTran">Eventuale transazione attiva</param>
  ''' <param name="ChiaveOfferta">Chiave dell'offerta</param>
  ''' <returns>Una collection contenente tutti i dati delle righe di ordine di vendita cercato</returns>
  ''' <remarks>
  '''</remarks>
  Public Overloads Function RecuperaRigheOrdineVenditaDaChiaveOfferta(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer) As ArrayList
    Try
      Dim ArrayRighe As New ArrayList
      ' Only rows with STATO exactly '' are returned, so NULL does not match here, unlike the
      ' open-line query. There is no company filter, and notes are never attached.
      Dim SQL As String = "SELECT * FROM dt_ordven_rows WHERE STATO='' AND CHIAVEOFFERTA=" & ChiaveOfferta
      ' CODICEARTICOLO breaks ties that remain after the usual ordering.
      SQL &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC,CODICEARTICOLO "

      Dim DBCmd As OdbcCommand
      If Not DBDataTran Is Nothing Then
        DBCmd = New OdbcCommand(SQL, DBdata, DBDataTran)
      Else
        DBCmd = New OdbcCommand(SQL, DBdata)
      End If
      Dim DBadp = New OdbcDataAdapter(DBCmd)
      Dim DTgenerico As New DataTable
      DBadp.Fill(DTgenerico)
      Dim AdrReader As IEnumerator = DTgenerico.Rows.GetEnumerator
      While AdrReader.MoveNext
        Dim RigaCorrente As RigaOrdine = RiempiStrutturaRigaOrdine(AdrReader, Nothing)
        ArrayRighe.Add(RigaCorrente)
      End While
      Return ArrayRighe
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Metodo per recuperare il prezzo scontato di una riga dando in iInput la chiave della riga di ordine
  ''' </summary>
  ''' <param name="ChiaveRigaOrdine">Chiave della riga di ordine di cui ricavere il prezzo scontato</param>
  ''' <returns>Il prezzo scontato della riga di ordine</returns>
  Public Overloads Function CalcolaPrezzoScontatoRigaOrdine(ByVal ChiaveRigaOrdine As Integer) As Decimal
    Dim DBData As New Odbc.OdbcConnection
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      Dim Risultato As Decimal = CalcolaPrezzoScontatoRigaOrdine(DBData, Nothing, ChiaveRigaOrdine)
      DBData.Close()
      Return Risultato
    Catch ex As Exception
      ' After the log, the function ends without a Return, so a failure comes back as 0D. This
      ' can't be told apart from a real price of 0.
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If DBData.State <> ConnectionState.Closed Then
        DBData.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Metodo per recuperare il prezzo scontato di una riga dando in iInput la chiave della riga di ordine
  ''' </summary>
  ''' <param name="DBData">Connessione al database</param>
  ''' <param name="ChiaveRigaOrdine">Chiave della riga di ordine di cui ricavere il prezzo scontato</param>
  ''' <returns>Il prezzo scontato della riga di ordine</returns>
  Public Overloads Function CalcolaPrezzoScontatoRigaOrdine(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As Decimal
    Try
      Return CalcolaPrezzoScontatoRigaOrdine(DBData, Nothing, ChiaveRigaOrdine)
    Catch ex As Exception
      ' A failure here also returns 0D after logging.
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Function
#End Region
#End Region
#End Region
End Class
