' Reads, creates and releases records of sampling requests over ODBC. The release method builds
' conditions that pick the counter row in pw_contatori held by the current login or session, then
' passes them to Utility.DBRecordLock. On the read path, the RecuperaRichiesta overloads narrow
' down to one that selects a dt_camp_rich row by CHIAVE and maps it into a Richiesta through
' RiempiStrutturaRichiesta. On the write path, the outer InserisciRichiesta opens its own
' connection and transaction, and the inner overload inserts the row and reads back its key. Every
' method catches its own exceptions, logs them through Utility.LogRecord, and signals failure with
' False, Nothing or -1.
Imports System.Data.Odbc
Imports System.Data.Common
Imports TelnoVan
Imports System.IO
Imports PWKernel.FunzioniComuni
Imports ConvalidateKeyValue

Partial Public Class FunzioniCampionature

#Region "Gestione Contatori"

    ''' <summary>
    ''' Builds a list of WHERE conditions and hands it to Utility.DBRecordLock with its last flag
    ''' set. When SbloccaInteroLogin is True, USERINUSE is matched with LIKE on the login id
    ''' followed by anything, so every session of that login matches; for a login id ABC the
    ''' condition is USERINUSE LIKE'ABC%'. Otherwise USERINUSE must equal one session id exactly.
    ''' Returns True on success; any exception, including a False result from DBRecordLock, is
    ''' logged and turned into False.
    ''' </summary>
    Public Function SbloccaContatoreNumeroOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Condizione As New Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                Condizione.Add("USERINUSE LIKE'" + Login.IDLogin + "%'")
            Else
                ' The default value "SessionID" acts as a marker. Omitting the argument, or
                ' passing that exact text, selects Login.SessionID; any other value is used as the
                ' session id.
                If SessionID = "SessionID" Then
                    Condizione.Add("USERINUSE='" + Login.SessionID + "'")
                Else
                    Condizione.Add("USERINUSE='" + SessionID + "'")
                End If
            End If
            ' These two conditions narrow the match to the counter row coded CMPNOP and held by
            ' GETNEXTNUMBER, so counter rows held by other programs are not touched.
            Condizione.Add("PRGINUSE='" + "GETNEXTNUMBER" + "'")
            Condizione.Add("CODICE='" + "CMPNOP" + "'")
            ' Throwing here sends a False result from DBRecordLock to the same catch as a real
            ' exception, so the caller sees one False in both cases.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", Condizione, , , , True) Then Throw New Exception("er_BloccaRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Richieste Di campionatura"

    ''' <summary>
    ''' Copies the row at the enumerator's current position into a new Richiesta. The enumerator is
    ''' never advanced here, so the caller must already have called MoveNext and got True. Date
    ''' columns are checked for DBNull and left at the Richiesta default when null; all other
    ''' columns are assigned directly. Any exception, such as a column missing from the row, is
    ''' logged and returns Nothing instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaRichiesta(ByVal RigheDati As IEnumerator(Of DataRow)) As Richiesta
        Try
            Dim Output As New Richiesta
            Output.Chiave = RigheDati.Current("CHIAVE")
            Output.Utente = RigheDati.Current("UTENTE")
            Output.Responsabile = RigheDati.Current("RESPONSABILE")
            Output.UtenteCreazione = RigheDati.Current("UTENTECREAZIONE")
            If RigheDati.Current("DATACREAZIONE") IsNot DBNull.Value Then Output.DataCreazione = RigheDati.Current("DATACREAZIONE")
            Output.NumRich = RigheDati.Current("NUMRICH")
            If RigheDati.Current("DATARICH") IsNot DBNull.Value Then Output.DataRich = RigheDati.Current("DATARICH")
            Output.StatoRich = RigheDati.Current("STATORICH")
            Output.Revisione = RigheDati.Current("REVISIONE")
            Output.UnitaProd = RigheDati.Current("UNITAPROD")
            Output.Ufficio = RigheDati.Current("UFFICIO")
            Output.Applicazione = RigheDati.Current("APPLICAZIONE")
            Output.Prodotto = RigheDati.Current("PRODOTTO")
            If RigheDati.Current("DATAINIPREV") IsNot DBNull.Value Then Output.DataIniPrev = RigheDati.Current("DATAINIPREV")
            If RigheDati.Current("DATAFINPREV") IsNot DBNull.Value Then Output.DataFinPrev = RigheDati.Current("DATAFINPREV")
            If RigheDati.Current("DATAINIEFF") IsNot DBNull.Value Then Output.DataIniEff = RigheDati.Current("DATAINIEFF")
            If RigheDati.Current("DATAFINEFF") IsNot DBNull.Value Then Output.DataFinEff = RigheDati.Current("DATAFINEFF")
            Output.Esito = RigheDati.Current("ESITO")
            If RigheDati.Current("DATAESITO") IsNot DBNull.Value Then Output.DataEsito = RigheDati.Current("DATAESITO")
            If RigheDati.Current("DATAEVAS") IsNot DBNull.Value Then Output.DataEvasione = RigheDati.Current("DATAEVAS")
            Output.ClienteRich = RigheDati.Current("CLIENTERICH")
            Output.ClienteFin = RigheDati.Current("CLIENTEFIN")
            ' Several column names differ from the property names: CONTATTORICH/ContattiRich,
            ' RIFPRODESIST/RifProdotto, NOTEPROD/NoteProdotto, COMPMERCATO/ComportamentoMercato,
            ' CONSPREVTEC/ConsegnaPrevistaTec, DATAEVAS/DataEvasione. The INSERT below uses the
            ' same column names, so a rename must change both places.
            Output.ContattiRich = RigheDati.Current("CONTATTORICH")
            Output.ContattiFin = RigheDati.Current("CONTATTOFIN")
            Output.ConsegnaPrevista = RigheDati.Current("CONSEGNAPREVISTA")
            Output.NoteCliente = RigheDati.Current("NOTECLIENTE")
            Output.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            Output.RifProdotto = RigheDati.Current("RIFPRODESIST")
            Output.RifOpportunita = RigheDati.Current("RIFOPPORTUNITA")
            Output.NoteProdotto = RigheDati.Current("NOTEPROD")
            Output.QtaPrevPrimoOrd = RigheDati.Current("QTAPREVPRIMOORD")
            Output.QtaPrevAnnua = RigheDati.Current("QTAPREVANNUA")
            Output.CadConsegne = RigheDati.Current("CADCONSEGNE")
            Output.PrezzoTarget = RigheDati.Current("PREZZOTARGET")
            Output.AttConcorrenza = RigheDati.Current("ATTCONCORRENZA")
            Output.MacchinariClie = RigheDati.Current("MACCHINARICLIE")
            Output.ComportamentoMercato = RigheDati.Current("COMPMERCATO")
            Output.NoteMercato = RigheDati.Current("NOTEMERCATO")
            Output.DescProdTec = RigheDati.Current("DESCPRODTEC")
            Output.DescProgetto = RigheDati.Current("DESCPROGETTO")
            Output.CostoTotale = RigheDati.Current("COSTOTOTALE")
            Output.Pmv = RigheDati.Current("PMV")
            Output.Roi = RigheDati.Current("ROI")
            Output.Fattibilita = RigheDati.Current("FATTIBILITA")
            Output.MotivoFatt = RigheDati.Current("MOTIVOFATT")
            Output.ConsegnaPrevistaTec = RigheDati.Current("CONSPREVTEC")
            If RigheDati.Current("DATAFINALE") IsNot DBNull.Value Then Output.DataFinale = RigheDati.Current("DATAFINALE")
            Output.DirTecnico = RigheDati.Current("DIRTECNICO")
            Output.NPezzi = RigheDati.Current("NPEZZI")
            Output.Resa = RigheDati.Current("RESA")
            Output.PrezzoCamp = RigheDati.Current("PREZZOCAMP")
            Output.NotaCamp = RigheDati.Current("NOTACAMP")
            Output.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
            Output.NumOfferta = RigheDati.Current("NUMOFFERTA")
            If RigheDati.Current("DATAOFFERTA") IsNot DBNull.Value Then Output.DataOfferta = RigheDati.Current("DATAOFFERTA")
            Output.NotaOfferta = RigheDati.Current("NOTAOFFERTA")
            Output.NotaRepCamp = RigheDati.Current("NOTAREPCAMP")
            If RigheDati.Current("DATAREPCAMP") IsNot DBNull.Value Then Output.DataRepCamp = RigheDati.Current("DATAREPCAMP")
            Output.FirmaRepCamp = RigheDati.Current("FIRMAREPCAMP")
            Output.NotaLab = RigheDati.Current("NOTALAB")
            If RigheDati.Current("DATALAB") IsNot DBNull.Value Then Output.DataLab = RigheDati.Current("DATALAB")
            Output.FirmaLab = RigheDati.Current("FIRMALAB")
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a new connection from Login.DBAziendaString for this one read and runs it without a
    ''' transaction. The inner overload catches its own errors, so a Nothing result usually comes
    ''' from there and not from this catch. The Finally block closes the connection on every path.
    ''' </summary>
    Public Function RecuperaRichiesta(ByVal Chiave As Integer) As Richiesta
        Dim DBDatatmp As New OdbcConnection
        Try
            DBDatatmp.ConnectionString = Login.DBAziendaString
            DBDatatmp.Open()

            Dim Output As Richiesta
            Output = RecuperaRichiesta(DBDatatmp, Nothing, Chiave)

            ' Closed explicitly before returning; the state check in Finally then skips a second
            ' Close.
            DBDatatmp.Close()
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBDatatmp.State = ConnectionState.Closed Then DBDatatmp.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection; passes Nothing as the transaction, so the
    ''' read runs outside any transaction.
    ''' </summary>
    Public Function RecuperaRichiesta(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Richiesta
        Try
            Return RecuperaRichiesta(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chiave is an Integer, so the concatenated SQL contains only digits and a sign; for example,
    ''' 42 gives SELECT * FROM dt_camp_rich WHERE CHIAVE=42. If no row matches, the result is the
    ''' empty Richiesta created below, not Nothing, so Nothing means an error. If several rows
    ''' matched, the last one read would win.
    ''' </summary>
    Public Function RecuperaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Richiesta
        Try
            Dim SQL As String = "SELECT * FROM dt_camp_rich WHERE CHIAVE=" & Chiave
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            ' A Nothing enumerator is treated as a failure, and the SQL text goes into the logged
            ' message to identify the query.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" + SQL)

            Dim Output As New Richiesta
            Do While RigheDati.MoveNext
                ' If the mapping fails, Output becomes Nothing and stays Nothing unless a later
                ' row maps successfully.
                Output = RiempiStrutturaRichiesta(RigheDati)
            Loop
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that owns the whole unit of work. It opens a connection, starts a
    ''' transaction, forwards every argument in signature order to the overload below, and commits
    ''' only when a positive key comes back. Otherwise it rolls back and returns -1.
    ''' </summary>
    Public Function InserisciRichiesta(ByVal Utente As String,
                                       ByVal Responsabile As String,
                                   ByVal UtenteCreazione As String,
                                   ByVal DataCreazione As Integer,
                                   ByVal NumRich As Integer,
                                   ByVal DataRich As Integer,
                                   ByVal Revisione As Integer,
                                   ByVal UnitaProd As String,
                                   ByVal Ufficio As String,
                                   ByVal Applicazione As String,
                                   ByVal Prodotto As String,
                                   ByVal ClienteRich As String,
                                   ByVal ClienteFin As String,
                                   ByVal ContattiRich As Integer,
                                   ByVal ContattiFin As Integer,
                                   ByVal ConsegnaPrevista As String,
                                   ByVal NoteCliente As String,
                                   ByVal TipoProdotto As String,
                                   ByVal RIfProdEsist As String,
                                   ByVal RifOpportunita As String,
                                   ByVal NoteProdotto As String,
                                   ByVal QtaPrevPrimoOrd As Decimal,
                                   ByVal QtaPrevAnnua As Decimal,
                                   ByVal CadConsegne As String,
                                   ByVal PrezzoTarget As Decimal,
                                   ByVal AttConcorrenza As String,
                                   ByVal MacchinariClie As MacchinariClie,
                                   ByVal ComportamentoMercato As ComportamentoMercato,
                                   ByVal NoteMercato As String,
                                   ByVal DescProdTec As String,
                                   ByVal DescProgetto As String,
                                   ByVal CostoTotale As Decimal,
                                   ByVal Pmv As Decimal,
                                   ByVal Roi As Decimal,
                                   ByVal Fattibilita As Boolean,
                                   ByVal MotivoFatt As String,
                                   ByVal ConsegnaPrevistaTec As String,
                                   ByVal DataFinale As Integer,
                                   ByVal DirTecnico As String,
                                   ByVal NPezzi As Integer,
                                   ByVal Resa As String,
                                   ByVal PrezzoCamp As Decimal,
                                   ByVal NotaCamp As String,
                                   ByVal ChiaveOfferta As Integer,
                                   ByVal NumOfferta As String,
                                   ByVal DataOfferta As Integer,
                                   ByVal NotaOfferta As String,
                                   ByVal NotaRepCamp As String,
                                   ByVal DataRepCamp As Integer,
                                   ByVal FirmaRepCamp As String,
                                   ByVal NotaLab As String,
                                   ByVal DataLab As Integer,
                                   ByVal FirmaLab As String,
                                   ByVal DataIniPrev As Integer,
                                   ByVal DataFinPrev As Integer,
                                   ByVal DataIniEff As Integer,
                                   ByVal DataFinEff As Integer,
                                   ByVal Esito As StatoEsito,
                                   ByVal DataEsito As Integer,
                                   ByVal DataEvas As Integer
                                   ) As Integer
        Dim DBDatatmp As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBDatatmp.ConnectionString = Login.DBAziendaString
            DBDatatmp.Open()
            ' The transaction spans both the INSERT and the key read-back in the inner overload,
            ' so the read-back sees the row before it is committed.
            DBdataTran = DBDatatmp.BeginTransaction
            Dim IdRec As Integer = InserisciRichiesta(DBDatatmp, DBdataTran, Utente, Responsabile, UtenteCreazione, DataCreazione, NumRich, DataRich, Revisione, UnitaProd, Ufficio, Applicazione, Prodotto, ClienteRich, ClienteFin, ContattiRich, ContattiFin, ConsegnaPrevista, NoteCliente, TipoProdotto, RIfProdEsist, RifOpportunita, NoteProdotto, QtaPrevPrimoOrd, QtaPrevAnnua, CadConsegne, PrezzoTarget, AttConcorrenza, MacchinariClie, ComportamentoMercato, NoteMercato, DescProdTec, DescProgetto, CostoTotale, Pmv, Roi, Fattibilita, MotivoFatt, ConsegnaPrevistaTec, DataFinale, DirTecnico, NPezzi, Resa, PrezzoCamp, NotaCamp, ChiaveOfferta, NumOfferta, DataOfferta, NotaOfferta, NotaRepCamp, DataRepCamp, FirmaRepCamp, NotaLab, DataLab, FirmaLab, DataIniPrev, DataFinPrev, DataIniEff, DataFinEff, Esito, DataEsito, DataEvas)
            ' Covers both failure results of the inner overload: -1 from its catch, and 0 when the
            ' read-back finds no row.
            If IdRec <= 0 Then Throw New Exception("er_InserisciRichiesta")
            DBdataTran.Commit()
            DBDatatmp.Close()
            Return IdRec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBDatatmp.State <> ConnectionState.Closed Then DBDatatmp.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one request inside the caller's connection and transaction and never commits or
    ''' rolls back; the caller owns that. Returns the new CHIAVE, -1 after any logged exception, or
    ''' 0 if the read-back yields no value.
    ''' </summary>
    Public Function InserisciRichiesta(ByRef DBdata As OdbcConnection,
                                   ByRef DBdataTran As OdbcTransaction,
                                   ByVal Utente As String,
                                   ByVal Responsabile As String,
                                   ByVal UtenteCreazione As String,
                                   ByVal DataCreazione As Integer,
                                   ByVal NumRich As Integer,
                                   ByVal DataRich As Integer,
                                   ByVal Revisione As Integer,
                                   ByVal UnitaProd As String,
                                   ByVal Ufficio As String,
                                   ByVal Applicazione As String,
                                   ByVal Prodotto As String,
                                   ByVal ClienteRich As String,
                                   ByVal ClienteFin As String,
                                   ByVal ContattiRich As Integer,
                                   ByVal ContattiFin As Integer,
                                   ByVal ConsegnaPrevista As String,
                                   ByVal NoteCliente As String,
                                   ByVal TipoProdotto As String,
                                   ByVal RIfProdEsist As String,
                                   ByVal RifOpportunita As String,
                                   ByVal NoteProdotto As String,
                                   ByVal QtaPrevPrimoOrd As Decimal,
                                   ByVal QtaPrevAnnua As Decimal,
                                   ByVal CadConsegne As String,
                                   ByVal PrezzoTarget As Decimal,
                                   ByVal AttConcorrenza As String,
                                   ByVal MacchinariClie As MacchinariClie,
                                   ByVal ComportamentoMercato As ComportamentoMercato,
                                   ByVal NoteMercato As String,
                                   ByVal DescProdTec As String,
                                   ByVal DescProgetto As String,
                                   ByVal CostoTotale As Decimal,
                                   ByVal Pmv As Decimal,
                                   ByVal Roi As Decimal,
                                   ByVal Fattibilita As Boolean,
                                   ByVal MotivoFatt As String,
                                   ByVal ConsegnaPrevistaTec As String,
                                   ByVal DataFinale As Integer,
                                   ByVal DirTecnico As String,
                                   ByVal NPezzi As Integer,
                                   ByVal Resa As String,
                                   ByVal PrezzoCamp As Decimal,
                                   ByVal NotaCamp As String,
                                   ByVal ChiaveOfferta As Integer,
                                   ByVal NumOfferta As String,
                                   ByVal DataOfferta As Integer,
                                   ByVal NotaOfferta As String,
                                   ByVal NotaRepCamp As String,
                                   ByVal DataRepCamp As Integer,
                                   ByVal FirmaRepCamp As String,
                                   ByVal NotaLab As String,
                                   ByVal DataLab As Integer,
                                   ByVal FirmaLab As String,
                                   ByVal DataIniPrev As Integer,
                                   ByVal DataFinPrev As Integer,
                                   ByVal DataIniEff As Integer,
                                   ByVal DataFinEff As Integer,
                                   ByVal Esito As StatoEsito,
                                   ByVal DataEsito As Integer,
                                   ByVal DataEvas As Integer
                                   ) As Integer
        Try
            ' ODBC binds ? markers by position, and the "?" names given to AddWithValue play no
            ' part. The column list, the placeholders in VALUES and the AddWithValue calls must
            ' therefore stay in the same order. That order follows the column list, not the method
            ' signature; for example, the dates and Esito are bound right after Prodotto.
            Dim SQL As String =
                "INSERT INTO dt_camp_rich (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,UTENTE,RESPONSABILE,UTENTECREAZIONE,DATACREAZIONE,NUMRICH," +
                "DATARICH,STATORICH,REVISIONE,UNITAPROD,UFFICIO,APPLICAZIONE,PRODOTTO,DATAINIPREV,DATAFINPREV,DATAINIEFF,DATAFINEFF,ESITO,DATAESITO,DATAEVAS,"
            SQL = SQL + "CLIENTERICH,CLIENTEFIN,CONTATTORICH,CONTATTOFIN,CONSEGNAPREVISTA,NOTECLIENTE,"
            SQL = SQL + "TIPOPRODOTTO,RIFPRODESIST,RIFOPPORTUNITA,NOTEPROD,"
            SQL = SQL + "QTAPREVPRIMOORD,QTAPREVANNUA,CADCONSEGNE,PREZZOTARGET,ATTCONCORRENZA,MACCHINARICLIE,COMPMERCATO,NOTEMERCATO,"
            SQL = SQL + "DESCPRODTEC,DESCPROGETTO,COSTOTOTALE,PMV,ROI,FATTIBILITA,MOTIVOFATT,CONSPREVTEC,DATAFINALE,DIRTECNICO,"
            SQL = SQL + "NPEZZI,RESA,PREZZOCAMP,NOTACAMP,CHIAVEOFFERTA,NUMOFFERTA,DATAOFFERTA,NOTAOFFERTA,"
            SQL = SQL + "NOTAREPCAMP,DATAREPCAMP,FIRMAREPCAMP,"
            SQL = SQL + "NOTALAB,DATALAB,FIRMALAB)"
            ' The first nine values fill the bookkeeping columns and the key: INUSE 0, USERINUSE
            ' from the session, PRGINUSE empty, PWDATA the server timestamp, then PWUTENTE,
            ' PWPROGRAMMA and DITTA from parameters, and STATO empty. CHIAVE is computed by a
            ' subquery on the same table, aliased NEWK. COALESCE makes the first key 1 on an empty
            ' table; with a current maximum of 41, the new key is 42.
            SQL = SQL + " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,''," +
                "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_camp_rich AS NEWK)," +
                "?,?,?,?,?,?," +
                CStr(0) + "," +
                "?,?,?,?,?," +
                "?,?,?,?,?,?,?," +
                "?,?,?,?,?,?," +
                "?,?,?,?," +
                "?,?,?,?,?,?,?,?," +
                "?,?,?,?,?,?,?,?,?,?," +
                "?,?,?,?,?,?,?,?," +
                "?,?,?," +
                "?,?,?"
            SQL = SQL + ")"
            Dim Comando As New OdbcCommand(SQL, DBdata, DBdataTran)
            ' These four values fill USERINUSE, PWUTENTE, PWPROGRAMMA and DITTA. USERINUSE is set
            ' to the session id here, and the key read-back further down filters on that column.
            Comando.Parameters.AddWithValue("?", Login.SessionID)
            Comando.Parameters.AddWithValue("?", Login.Utente)
            Comando.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            Comando.Parameters.AddWithValue("?", Login.Azienda)
            ' If(x, "") replaces a Nothing string with an empty string, so text columns receive an
            ' empty value rather than NULL.
            Comando.Parameters.AddWithValue("?", If(Utente, ""))
            Comando.Parameters.AddWithValue("?", If(Responsabile, ""))
            Comando.Parameters.AddWithValue("?", If(UtenteCreazione, ""))
            Comando.Parameters.AddWithValue("?", DataCreazione)
            Comando.Parameters.AddWithValue("?", NumRich)
            Comando.Parameters.AddWithValue("?", DataRich)
            Comando.Parameters.AddWithValue("?", Revisione)
            Comando.Parameters.AddWithValue("?", If(UnitaProd, ""))
            Comando.Parameters.AddWithValue("?", If(Ufficio, ""))
            Comando.Parameters.AddWithValue("?", If(Applicazione, ""))
            Comando.Parameters.AddWithValue("?", If(Prodotto, ""))
            Comando.Parameters.AddWithValue("?", DataIniPrev)
            Comando.Parameters.AddWithValue("?", DataFinPrev)
            Comando.Parameters.AddWithValue("?", DataIniEff)
            Comando.Parameters.AddWithValue("?", DataFinEff)
            ' Enum arguments (Esito, MacchinariClie, ComportamentoMercato) are stored as their
            ' underlying integer values.
            Comando.Parameters.AddWithValue("?", CInt(Esito))
            Comando.Parameters.AddWithValue("?", DataEsito)
            Comando.Parameters.AddWithValue("?", DataEvas)
            Comando.Parameters.AddWithValue("?", If(ClienteRich, ""))
            Comando.Parameters.AddWithValue("?", If(ClienteFin, ""))
            Comando.Parameters.AddWithValue("?", ContattiRich)
            Comando.Parameters.AddWithValue("?", ContattiFin)
            Comando.Parameters.AddWithValue("?", If(ConsegnaPrevista, ""))
            Comando.Parameters.AddWithValue("?", If(NoteCliente, ""))
            Comando.Parameters.AddWithValue("?", If(TipoProdotto, ""))
            Comando.Parameters.AddWithValue("?", If(RIfProdEsist, ""))
            Comando.Parameters.AddWithValue("?", If(RifOpportunita, ""))
            Comando.Parameters.AddWithValue("?", If(NoteProdotto, ""))
            ' Decimal amounts are rounded to six places before binding. Math.Round with no mode
            ' uses round-half-to-even, so 1.0000015 becomes 1.000002 while 1.0000005 becomes
            ' 1.000000.
            Comando.Parameters.AddWithValue("?", Math.Round(QtaPrevPrimoOrd, 6))
            Comando.Parameters.AddWithValue("?", Math.Round(QtaPrevAnnua, 6))
            Comando.Parameters.AddWithValue("?", If(CadConsegne, ""))
            Comando.Parameters.AddWithValue("?", Math.Round(PrezzoTarget, 6))
            Comando.Parameters.AddWithValue("?", If(AttConcorrenza, ""))
            Comando.Parameters.AddWithValue("?", CInt(MacchinariClie))
            Comando.Parameters.AddWithValue("?", CInt(ComportamentoMercato))
            Comando.Parameters.AddWithValue("?", If(NoteMercato, ""))
            Comando.Parameters.AddWithValue("?", If(DescProdTec, ""))
            Comando.Parameters.AddWithValue("?", If(DescProgetto, ""))
            Comando.Parameters.AddWithValue("?", Math.Round(CostoTotale, 6))
            Comando.Parameters.AddWithValue("?", Math.Round(Pmv, 6))
            Comando.Parameters.AddWithValue("?", Math.Round(Roi, 6))
            ' The Boolean is stored as the integer returned by Utility.Convert_BooleanToInt.
            Comando.Parameters.AddWithValue("?", Utility.Convert_BooleanToInt(Fattibilita))
            Comando.Parameters.AddWithValue("?", If(MotivoFatt, ""))
            Comando.Parameters.AddWithValue("?", If(ConsegnaPrevistaTec, ""))
            Comando.Parameters.AddWithValue("?", DataFinale)
            Comando.Parameters.AddWithValue("?", If(DirTecnico, ""))
            Comando.Parameters.AddWithValue("?", NPezzi)
            Comando.Parameters.AddWithValue("?", If(Resa, ""))
            Comando.Parameters.AddWithValue("?", Math.Round(PrezzoCamp, 6))
            Comando.Parameters.AddWithValue("?", If(NotaCamp, ""))
            Comando.Parameters.AddWithValue("?", ChiaveOfferta)
            Comando.Parameters.AddWithValue("?", If(NumOfferta, ""))
            Comando.Parameters.AddWithValue("?", DataOfferta)
            Comando.Parameters.AddWithValue("?", If(NotaOfferta, ""))
            Comando.Parameters.AddWithValue("?", If(NotaRepCamp, ""))
            Comando.Parameters.AddWithValue("?", DataRepCamp)
            Comando.Parameters.AddWithValue("?", If(FirmaRepCamp, ""))
            Comando.Parameters.AddWithValue("?", If(NotaLab, ""))
            Comando.Parameters.AddWithValue("?", DataLab)
            Comando.Parameters.AddWithValue("?", If(FirmaLab, ""))
            ' Exactly one affected row counts as success; any other count is thrown into the catch
            ' and returns -1.
            If Not Comando.ExecuteNonQuery = 1 Then Throw New Exception("Er_InserisciRichiesta")
            Dim NewChiave As Integer = 0
            ' The new key is found again as the highest CHIAVE among rows whose USERINUSE equals
            ' this session id. It is read through the same transaction, so the uncommitted row is
            ' visible.
            SQL = "SELECT MAX(CHIAVE) FROM dt_camp_rich WHERE USERINUSE = ?"
            Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("?", Login.SessionID)
            ' Concatenating with "" turns a Nothing or DBNull scalar (MAX over no rows) into an
            ' empty string, which leaves NewChiave at 0.
            Dim DatoLetto As String = Comando.ExecuteScalar & ""
            ' A non-blank result is parsed as the key; text that is not an integer would throw and
            ' be reported as -1.
            If DatoLetto.Trim <> "" Then NewChiave = Integer.Parse(DatoLetto)
            Return NewChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region


End Class
