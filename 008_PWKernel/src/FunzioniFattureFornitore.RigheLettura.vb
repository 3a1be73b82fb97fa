' Reads supplier invoice rows from the dt_fatfor_rows table over ODBC and turns each database row
' into a RigaFattura structure. Lookups are layered overloads: one opens and closes its own
' connection from Login.DBAziendaString, one takes an already open connection, and one also takes
' an optional transaction. The outer overloads forward to the innermost, which builds the query,
' fills a DataTable and, for each row, optionally loads the row notes before handing the
' enumerator to RiempiStrutturaRigaFattura. Every query admits rows of the current company plus
' rows with no company set. Errors are logged with Utility.LogRecord and returned to callers as
' Nothing rather than thrown.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Partial Public Class FunzioniFattureFornitore

#Region "Variabili"
#End Region


#Region "RigaFattura"

    ''' <summary>
    ''' Riempe una struttura di tipo RigaFattura
    ''' I dati si intendono posizionati sull'elemento corrente del Ienumerator
    ''' </summary>
    Private Function RiempiStrutturaRigaFattura(ByVal RigheDati As System.Collections.IEnumerator, ByVal ArrayNote As ArrayList) As RigaFattura
        ' Every column is read by name from the current DataRow, so the enumerator must already
        ' have been advanced with MoveNext. Any failure, such as a missing column or a value the
        ' property cannot take, is logged and Nothing is returned instead of a partly filled row.
        Try
            Dim Riga As New RigaFattura
            Riga.Chiave = RigheDati.Current("CHIAVE")
            Riga.Prodotto = RigheDati.Current("PRODOTTO")
            Riga.UnitaMisura = RigheDati.Current("UM")
            Riga.Quantita = RigheDati.Current("QUANTITA")
            Riga.PrezzoInValutaAzienda = RigheDati.Current("PREZZO")
            Riga.PrezzoInValutaFattura = RigheDati.Current("PREZZOINVALUTAFATTURA")
            Riga.DataCreazione = RigheDati.Current("DATACREAZIONE")
            Riga.TipoElemento = RigheDati.Current("TIPOELEMENTO")
            Riga.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            Riga.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            Riga.NumeroFattura = RigheDati.Current("NUMEROFATTURA")
            Riga.DataFattura = RigheDati.Current("DATAFATTURA")
            Riga.ChiaveDDT = RigheDati.Current("CHIAVEDDT")
            Riga.ChiaveRigaDDT = RigheDati.Current("CHIAVERIGADDT")
            Riga.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            ' Concatenating with an empty string turns a DBNull or Nothing order type into "", so
            ' a blank type maps to In_uso. For example, " a " becomes "A" after ToUpper and Trim
            ' and maps to Attivo. A code other than blank, A or C matches no case and leaves
            ' TipoOrdine as RigaFattura initialises it.
            Select Case (RigheDati.Current("TIPOORDINE") & "").ToString.ToUpper.Trim
                Case ""
                    Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.In_uso
                Case "A"
                    Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Attivo
                Case "C"
                    Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Cliente
            End Select
            Riga.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            Riga.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            Riga.Valuta = RigheDati.Current("VALUTA")
            Riga.Cambio = RigheDati.Current("CAMBIO")
            ' ArrayList.Clone makes a shallow copy, so the row gets its own list container while
            ' the note objects inside it are shared with the caller's list. When no notes were
            ' loaded, ListaNote is left untouched.
            If Not ArrayNote Is Nothing Then Riga.ListaNote = ArrayNote.Clone()
            Riga.CodiceIva = RigheDati.Current("CODICEIVA")
            Riga.DescProdotto = RigheDati.Current("DESCPRODOTTO")
            Riga.TipoRiga = RigheDati.Current("TIPORIGA")
            Riga.VaTot = RigheDati.Current("VATOT")
            Riga.VaTotVA = RigheDati.Current("VATOTVA")
            Riga.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            Riga.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            Riga.ContoStandard = RigheDati.Current("CONTOSTANDARD")
            'INTRA 2 INIZIO
            Riga.Omaggio = RigheDati.Current("OMAGGIO")
            Riga.Magazzino = RigheDati.Current("MAGAZZINO")
            Riga.Kkit = RigheDati.Current("KKIT")

            'INTRA 2 FINE
            Riga.CodRitenuta = RigheDati.Current("CODRITENUTA")
            Riga.DataCompetenzaRiga = RigheDati.Current("DATACOMPETENZARIGA")
            'INTRA3 INIZIO 
            Riga.TariffaDoganale = RigheDati.Current("TARIFFADOGANALE")
            Riga.Peso = RigheDati.Current("PESO")
            'INTRA3 FINE
            Riga.CodEnasarco = RigheDati.Current("CODENASARCO")
            ' 20130404 Aggiunto nuovo tipo origine preferenziale tariffaria
            Riga.MadeIn = RigheDati.Current("MADEIN")
            Riga.OriPrefEu = RigheDati.Current("ORIPREFEU")
            Return Riga
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Riduce il filtro sul tipo riga ai soli valori numerici
    ''' </summary>
    ''' <param name="FiltroTipoRiga">Elenco dei tipi riga separati da virgola</param>
    Private Function FiltroTipoRigaSicuro(ByVal FiltroTipoRiga As String) As String
        ' The filter is split on commas, each piece is trimmed, and only pieces that parse as
        ' Integer are kept, rewritten in invariant form. The text later placed in the IN clause
        ' therefore holds only digits, minus signs and commas. For example, "1, 2,x,03" keeps 1, 2
        ' and 3 and yields "1,2,3". If no piece parses, the result is an empty string.
        Dim Valori As New List(Of String)
        For Each Valore As String In FiltroTipoRiga.Split(","c)
            Dim Numero As Integer
            If Integer.TryParse(Valore.Trim(), Numero) Then Valori.Add(Numero.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Valori)
    End Function

    ''' <summary>
    ''' Versione statica che recupera una struttura riga fattura 
    ''' Viene creata e chiusa la connessione al database
    ''' Non utilizzata la transazione
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga</param>
    Public Function RecuperaRigaFatturaFornitore(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFattura
        ' The connection is created outside the Try so the Finally block can still reach it when
        ' opening or querying fails.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction-free overload is called; it in turn passes Nothing as the
            ' transaction to the full overload.
            Dim Ris As RigaFattura = RecuperaRigaFatturaFornitore(DBdata, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()
            Return Ris
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            ' State is a ConnectionState value, and Closed is 0. Any non-zero state, such as Open,
            ' counts as True here, so this closes the connection on the path where an exception
            ' skipped the explicit Close. After a successful run the state is already Closed and
            ' nothing happens.
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Versione di RecuperaRigaFatturaFornitore che non prevede la transazione
    ''' </summary>
    ''' <param name="DBdata">DB dati</param>
    ''' <param name="Chiave">Chiave della riga</param>
    Public Function RecuperaRigaFatturaFornitore(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFattura
        Try
            ' Passing Nothing as the transaction makes the full overload build its command without
            ' one.
            Return RecuperaRigaFatturaFornitore(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una struttura riga fattura 
    ''' </summary>
    Public Function RecuperaRigaFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, _
                                             ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFattura
        Try
            ' Stays Nothing when no row matches, which is then what the caller receives.
            Dim RisFatt As RigaFattura = Nothing

            Dim Commento As New FunzioniCommenti(Login)
            'INTRA2 INIZIO
            Dim sSQL As String = "SELECT * FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim Cmd As OdbcCommand = Nothing
            ' When the connection has a pending local transaction, ADO.NET requires each command
            ' to be enlisted in it. The transaction is therefore attached to the command whenever
            ' one is given.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(sSQL, DBdata)
            Else
                Cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC parameters are bound by position, so the name is only a label. Appending an
            ' empty string turns a Nothing company into "", which still matches rows whose DITTA
            ' is empty.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            'INTRA2 FINE
            Dim DA As New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable()
            ' Fill loads every row into memory before the loop starts, so the notes queries issued
            ' inside the loop can use the same connection without an open reader in the way.
            DA.Fill(DT)
            Dim Riga As System.Collections.IEnumerator = DT.Rows.GetEnumerator
            ' Each matching row overwrites RisFatt, so if several rows share the key, the last one
            ' read is returned.
            While Riga.MoveNext
                Dim ARNote As ArrayList = Nothing
                ' Notes are fetched with the same connection and transaction before the structure
                ' is built, because RiempiStrutturaRigaFattura only copies the list it is given.
                If RecuperaNote Then ARNote = PrelevaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"))
                RisFatt = RiempiStrutturaRigaFattura(Riga, ARNote)
            End While
            Return RisFatt

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Versione statica che prevede l'apertura del db dati
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura a cui appartengono le righe</param>
    ''' <param name="RecuperaNote">Definisce se recuperare o meno le note</param>
    Public Function RecuperaRigheFatturaFornitore(ByVal ChiaveFattura As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Nothing is passed for the transaction. The caller receives Nothing, not an empty
            ' list, when opening, querying or filling fails.
            Dim Ris As System.Collections.ArrayList = RecuperaRigheFatturaFornitore(DBdata, Nothing, ChiaveFattura, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBdata.Close()
            Return Ris
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Versione non statica che non prevede l'utilizzo della transazione
    ''' </summary>
    ''' <param name="DBdata">DB dati</param>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <param name="FiltroTipoRiga">Tipologia oggetto da ricercare nel DB</param>
    Public Function RecuperaRigheFatturaFornitore(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal RecuperaNote As Boolean, _
                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try
            ' Forwards with Nothing as the transaction, so the command runs outside any
            ' transaction on the given connection.
            Return RecuperaRigheFatturaFornitore(DBdata, Nothing, ChiaveFattura, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le RigaFattura di una data fattura
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <param name="FiltroTipoRiga">Tipologia dell'oggetto da ricercare (in forma (0,1,2,3,4,...)</param>
    Public Function RecuperaRigheFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal ChiaveFattura As Integer, ByVal RecuperaNote As Boolean, _
                                            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList

        Try

            Dim arFatture As New System.Collections.ArrayList

            ' Only rows with a null or empty STATO are listed. The company condition also admits
            ' rows with no DITTA, which every company sees.
            Dim sSQL As String = "SELECT * FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' In Visual Basic, a Nothing string compares equal to "", so both skip the TIPORIGA
            ' condition. Otherwise the list is reduced by FiltroTipoRigaSicuro first; for example,
            ' "0, 1" becomes TIPORIGA IN (0,1).
            If FiltroTipoRiga <> "" Then
                sSQL &= " AND TIPORIGA IN (" & FiltroTipoRigaSicuro(FiltroTipoRiga) & ")"
            End If
            ' The invoice key is an Integer, so concatenating it adds only a number to the
            ' statement.
            sSQL &= " AND CHIAVEFATTURA=" & ChiaveFattura
            sSQL &= " ORDER BY CHIAVEDDT,CHIAVEORDINE" 'ORDINAMENTO PER CHIAVEDDT (x ordinamento doc) e CHIAVEORDINE (x raggruppamento), dopo l'ordinamento alfabetico dell'ordine non prevede la gestione del raggruppamento
            Dim Comando As OdbcCommand = Nothing
            ' The transaction is attached whenever one is given, as ADO.NET requires for a
            ' connection with a pending local transaction.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBdata)
            Else
                Comando = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DA As New OdbcDataAdapter(Comando)
            Dim DT As New DataTable()
            DA.Fill(DT)
            Dim Riga As System.Collections.IEnumerator = DT.Rows.GetEnumerator
            While Riga.MoveNext
                Dim ARNote As ArrayList = Nothing
                ' Notes are loaded per row with the same connection and transaction, so each
                ' returned row carries its own note list only when RecuperaNote is True.
                If RecuperaNote Then ARNote = PrelevaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"))
                ' If filling a row fails, RiempiStrutturaRigaFattura returns Nothing, and that
                ' Nothing is still added. The list keeps one entry per database row in query
                ' order, so callers iterating it meet Nothing entries in that case.
                arFatture.Add(RiempiStrutturaRigaFattura(Riga, ARNote))
            End While

            ' An invoice with no matching rows yields an empty list; Nothing is returned only when
            ' an exception reaches the Catch.
            Return arFatture

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Versione statica di recupera righe fattura da ordine
    ''' Viene creata e chiusa la connessione al database
    ''' Non utilizzata la transazione
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine di cui si vogliono prelevare le righe</param>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveOrdine(ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passes Nothing as the transaction. The connection is closed explicitly on success
            ' and by the Finally block otherwise.
            Dim Ris As System.Collections.ArrayList = RecuperaRigheFatturaFornitoreDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBdata.Close()
            Return Ris
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Versione non statica che non prevede la transazione
    ''' </summary>
    ''' <param name="DBdata">DB Data</param>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, _
                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try
            ' Forwards with Nothing as the transaction, so the command runs directly on the given
            ' connection.
            Return RecuperaRigheFatturaFornitoreDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le RigaFattura di uno specifico ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <param name="FiltroTipoRiga">Tipologia oggetto da ricercare</param>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                            ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, _
                            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try

            Dim arFatture As New System.Collections.ArrayList

            ' Same STATO and company rules as the invoice query, but keyed on the order instead of
            ' the invoice.
            Dim sSQL As String = "SELECT * FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' A Nothing or empty filter skips the TIPORIGA condition. Any other text keeps only
            ' its integer entries before it enters the IN clause.
            If FiltroTipoRiga <> "" Then
                sSQL &= " AND TIPORIGA IN (" & FiltroTipoRigaSicuro(FiltroTipoRiga) & ")"
            End If
            sSQL &= " AND CHIAVEORDINE=" & ChiaveOrdine
            ' Sorting only by CHIAVEDDT keeps the rows that came from the same DDT next to each
            ' other.
            sSQL &= " ORDER BY CHIAVEDDT"
            Dim Comando As OdbcCommand = Nothing
            ' The command is enlisted in the transaction whenever one is given.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBdata)
            Else
                Comando = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DA As New OdbcDataAdapter(Comando)
            Dim DT As New DataTable()
            DA.Fill(DT)
            Dim Riga As System.Collections.IEnumerator = DT.Rows.GetEnumerator
            While Riga.MoveNext
                Dim ARNote As ArrayList = Nothing
                ' Each row's notes are read inside the same transaction as the rows themselves, so
                ' uncommitted changes made in it are visible to both reads.
                If RecuperaNote Then ARNote = PrelevaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"))
                ' A row that fails to convert is still added, as Nothing, so the list length
                ' always matches the number of rows read.
                arFatture.Add(RiempiStrutturaRigaFattura(Riga, ARNote))
            End While

            ' An order with no invoice rows gives an empty list rather than Nothing.
            Return arFatture

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Versione statica che prevede l'apertura del db dati
    ''' </summary>
    ''' <param name="ChiaveDDT">Chiave del DDT a cui appartengono le righe</param>
    ''' <param name="RecuperaNote">Definisce se recuperare o meno le note</param>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveDDT(ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Nothing is passed for the transaction. The Finally block closes the connection if an
            ' exception left it open.
            Dim Ris As System.Collections.ArrayList = RecuperaRigheFatturaFornitoreDaChiaveDDT(DBdata, Nothing, ChiaveDDT, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBdata.Close()
            Return Ris
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Versione non statica che non prevede la transazione
    ''' </summary>
    ''' <param name="DBdata">DB dati</param>
    ''' <param name="ChiaveDDT">Chiave del DDT di cui si vogliono prelevare le righe</param>
    ''' <param name="FiltroTipoRiga">Tipologia oggetto da ricercare nel DB</param>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, _
                 ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try
            ' Forwards with Nothing as the transaction.
            Return RecuperaRigheFatturaFornitoreDaChiaveDDT(DBdata, Nothing, ChiaveDDT, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le RigaFattura di uno specifico DDT
    ''' </summary>
    ''' <param name="ChiaveDDT">DDT di cui si vogliono prelevare le righe</param>
    ''' <param name="FiltroTipoRiga">Tipologia oggetto da ricercare</param>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                            ByVal ChiaveDDT As Integer, ByVal RecuperaNote As Boolean, _
                            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try

            Dim arFatture As New System.Collections.ArrayList

            ' Same STATO and company rules as the other list queries, but here the rows are
            ' selected by their CHIAVEDDT.
            Dim sSQL As String = "SELECT * FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Only integer entries of the filter reach the IN clause; a Nothing or empty filter
            ' adds no TIPORIGA condition.
            If FiltroTipoRiga <> "" Then
                sSQL &= " AND TIPORIGA IN (" & FiltroTipoRigaSicuro(FiltroTipoRiga) & ")"
            End If
            ' No ORDER BY follows, so the rows come back in whatever order the database returns
            ' them.
            sSQL &= " AND CHIAVEDDT=" & ChiaveDDT
            Dim Comando As OdbcCommand = Nothing
            ' The command is enlisted in the transaction whenever one is given, as with the other
            ' queries.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBdata)
            Else
                Comando = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DA As New OdbcDataAdapter(Comando)
            Dim DT As New DataTable()
            DA.Fill(DT)
            Dim Riga As System.Collections.IEnumerator = DT.Rows.GetEnumerator
            While Riga.MoveNext
                Dim ARNote As ArrayList = Nothing
                ' Notes use the same connection and transaction as the row query.
                If RecuperaNote Then ARNote = PrelevaNoteRigaFattura(DBdata, DBdataTran, Riga.Current("CHIAVE"))
                ' Rows that fail to convert are added as Nothing, keeping one list entry per row
                ' read.
                arFatture.Add(RiempiStrutturaRigaFattura(Riga, ARNote))
            End While

            ' A DDT with no matching rows returns an empty list; Nothing means an exception was
            ' logged.
            Return arFatture

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Versione statica di recupera righe fattura da righe ordine
    ''' Viene creata e chiusa la connessione al database
    ''' Non utilizzata la transazione
    ''' </summary>
    ''' <param name="ChiaveRigaOrdine">Chiave della riga ordine di cui si vogliono prelevare le righe fattura</param>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveRigaOrdine(ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Delegates with Nothing as the transaction. The connection is closed explicitly on
            ' success and by the Finally block otherwise, and any failure is logged and returned
            ' as Nothing.
            Dim Ris As System.Collections.ArrayList = RecuperaRigheFatturaFornitoreDaChiaveRigaOrdine(DBdata, Nothing, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBdata.Close()
            Return Ris
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

End Class
