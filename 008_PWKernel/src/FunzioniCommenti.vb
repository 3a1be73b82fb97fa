' Reads, inserts, updates and deletes note rows in a table named by the caller, over ODBC. Each
' operation has overloads that take either a connection string or an already open connection with
' an optional transaction. The connection-string overloads open their own connection and, for
' writes, start a transaction. They delegate to the transaction overload, commit when it reports
' success and roll back otherwise. The transaction overloads check their arguments, build the SQL
' and run it without committing, so several calls can share one unit of work. Failures are logged
' through Utility and returned as -1, False or Nothing rather than thrown.
Imports System.Collections.Specialized

''' <summary>
''' Keeps the login it was built with and one TelnoVan helper made from it. Methods read Azienda,
''' Utente and ApplicazioneDelTab from that login to fill or filter the DITTA, PWUTENTE and
''' PWPROGRAMMA columns.
''' </summary>
Public Class FunzioniCommenti
    '--- ENUM
    Public Enum NoteDaRecuperare
        Tutte = 0
        Normali = 1
        Commerciali = 2
        ''' <summary>
        ''' Only three distinct values exist: 0, 1 and 2. Every later member is an alias of one of
        ''' them, so for example NoteInterne, Secondarie and Utente compare equal to Normali, and
        ''' NoteCommerciali compares equal to Commerciali.
        ''' </summary>
        Attive = Tutte : Fattura = Tutte : Generica = Normali : Inizio = Tutte : Intestazione = Tutte : Nessuno = Tutte
        Note = Tutte : NoteCommerciali = Commerciali : NoteDivise = Tutte : NoteFattura = Tutte : NoteFatturaProforma = Tutte : NoteInFattura = Tutte
        NoteInterne = Normali : NoteMovimento = Tutte : NoteTestata = Tutte : SOLOUNIVOCHE = Tutte : Secondarie = Normali : SoloDaFatturare = Tutte
        SoloNoteTestata = Tutte : SoloStampa = Tutte : SoloTestata = Tutte : TestataDocumento = Tutte : TestataFattura = Tutte : TutteIlmenoLette = Tutte
        TutteLeNote = Tutte : Utente = Normali
        CommentiAltezzaRiga = Tutte
    End Enum
    ''' <summary>
    ''' Codes 1 to 55 are distinct, but several names reuse an existing code. NotaOperatore,
    ''' NotaCommerciale, CommercialeFatturaFornitore and AngolareRientrata all equal Commerciale
    ''' (4), and FinoAlQuinto equals RiportataDaCausale (8), so a comparison or Select Case cannot
    ''' tell those names apart.
    ''' </summary>
    Public Enum TipoNota
        Utente = 1
        RiportataDaProdotto = 2
        RiportataDaElemento = 3
        Commerciale = 4
        AutoCommessa = 5
        AutoProdotto = 6
        AutoRichieste = 7
        RiportataDaCausale = 8
        TariffaDoganale = 9
        Referenza = 10
        CONAI = 11
        BolloVirtuale = 12
        BancaAzienda = 13 : bano_nota_tariffa_doganale = TariffaDoganale : Certificazione = 14 : [Check] = 15 : Commento = 16 : CommercialeFatturaFornitore = Commerciale
        Costante = 17 : Fattura = 18 : FunzioneNonRipetibile = 19 : Interna = 20 : Istruzioni_Impegni_Graziella = 21 : LuogoUtilizzo = 22
        Nota_riferimenti_ddt_ftvend = 23 : NotaAllestimento = 24 : NotaApprovvigionamento = 25 : NotaCommerciale = Commerciale : NotaCommesse = 26 : NotaCommista = 27
        NotaFattura = 28 : NotaInterna = 29 : NotaLibera = 30 : NotaNonPrevista = 31 : NotaOperatore = Commerciale : NotaPartitario = 32
        NotaSpedizione = 33 : NotaStampaTermini = 34 : NotaTestaFattura = 35 : NotaUtente = Utente : Note = 36 : NoteCondizioniFattura = 37
        NoteTestataProforma = 38 : Progressiva = 39 : rago = 40 : Remark = 41 : Rifeimento_tecnico = 42 : Riferimento_ordine = 43
        RigaCarta = 44 : RigaCarta_Rif = 45 : RigaParlante = 46 : RigaPartitario = 47 : RiportaDDT = 48 : SchedaTecnica = 49
        SOTTOCORPO = 50 : STAMPADISTINTAPRELIEVOORDINIPRODUZIONE = 51
        AngolareRientrata = Commerciale : FinoAlQuinto = RiportataDaCausale
        NotaDiCommessa = NotaCommesse : NotaDiRiga = 52 : NotaRigaFissa = 53 : NotaDiDettaglio = 54 : Sconto = 55
    End Enum
    ''' <summary>
    ''' Only Html (0), TextBox (1) and Nessuna (2) exist as values, and the read methods test just
    ''' Html and TextBox. Formattata, RichText, NotaAsHTML and NotaHtmlDaLingua therefore take the
    ''' Html path, and the many TextBox aliases take the TextBox path. Nessuna and its aliases (No,
    ''' Sconosciuta, VAUOTA and the rest) leave the note text unset.
    ''' </summary>
    Public Enum ModalitaRestituzioneNota
        Html = 0
        TextBox = 1
        Nessuna = 2 : AggiornaTotaleRiga = TextBox : AllaFine = TextBox : Any = TextBox : ArrayListNote = TextBox : AsArray = TextBox
        CODICI = TextBox : COMPLETA = TextBox : COMPLETO = TextBox : CodiceCommento = TextBox : Codice_Testo = TextBox : CollassataStringaContenutoNota = TextBox
        Comproprieta = TextBox : ConRicerca = TextBox : Contenitore = TextBox : ConvertiANota = TextBox : CostruisceRigaConTestoLibero0252 = TextBox : CreaNota = TextBox
        DaFatturaNonStampaNeiDocumenti = TextBox : DataTable = TextBox : DatiTestNoteForm = TextBox : ElencoClassi = TextBox : Entita = TextBox : FacsiqualeVioVariabili = TextBox
        Formattata = Html : ImportaGliArticoli = TextBox : InLingua = TextBox : L = TextBox : Lista = TextBox : Matrice = TextBox
        ModalitaA = TextBox : NODEFAULT = TextBox : NONE = TextBox : NON_TRADURRE = TextBox : NecessitaLeggenda = TextBox : NessunaModifica = TextBox
        NessunaNota = Nessuna : NessuncaModifica = Nessuna : Nessuno = Nessuna : No = Nessuna : NoNote = TextBox : NonDefinita = Nessuna
        Normale = TextBox : NotaAsHTML = Html : NotaCompleta = TextBox : NotaConCodice = TextBox : NotaCorrente = TextBox : NotaEDatiEstesi = TextBox
        NotaGenerica = TextBox : NotaHtmlDaLingua = Html : NotaOriginale = TextBox : NotaTestoDaLingua = TextBox : Note = TextBox : NoteComplete = TextBox
        NoteInterneEPubbliche = TextBox : Oggetto = TextBox : OnlyText = TextBox : Originale = TextBox : PWNet = TextBox : Persistente = TextBox
        PiuRecente = TextBox : Raw = TextBox : RichText = Html : RtfFromClob = TextBox : Sanitizzata = TextBox : Sconosciuta = Nessuna
        Semplice = TextBox : SenzaRicerca = TextBox : SingolaSenzaVerificaCautelativa = TextBox : SoloDati = TextBox : SoloDescrizioneNota = TextBox : SoloLeRiportabiliSuFattura = TextBox
        SoloNota = TextBox : SoloNotaEsterna = TextBox : SoloNote = TextBox : SoloPostNote = TextBox : SoloPresentiDB = TextBox : SoloPrimaNota = TextBox
        SoloTesto = TextBox : SoloTestoBase = TextBox : SoloTestoConverti = TextBox : Standard = TextBox : Stringa = TextBox : StringaNote = TextBox
        TESTO = TextBox : Testata = TextBox : TestoAsJson = TextBox : TestoCompleto = TextBox : TestoCriptato = TextBox : TestoOriginale = TextBox
        TestoSemplice = TextBox : TipoCommento = TextBox : Tutte = TextBox : Tutti = TextBox : Tutto = TextBox : UnaRigaPerOgniCampo = TextBox
        UnaRigaPerOgniNota = TextBox : UsaCampi = TextBox : VAUOTA = Nessuna : Visualizzazione = TextBox : mrn_Nessuna = Nessuna : soloindice = TextBox
        Fattura = TextBox : LimitatoAllUltima = TextBox
    End Enum
    Public Enum StatoNota
        Aperta = 0
    End Enum

    '--- SRUCTURES
    Public Structure Nota
        ''' <summary>
        ''' The read methods fill these from the columns PWDATA, PWUTENTE, CHIAVE and STATO, and
        ''' fill pa from NOTA. The single-note readers return a default Nota, with Chiave Nothing,
        ''' both on error and when no row matches.
        ''' </summary>
        Public PWData As Date
        Public PWUtente As String
        Public Stato As String
        Public Chiave As String
        ''' <summary>
        ''' Set only when a reader is given a CampiCodice list. The keys are the requested column
        ''' names and the values are the raw reader values, which may be DBNull.Value.
        ''' </summary>
        Public CampiCodice As Hashtable
        ''' <summary>
        ''' Backing text for the Nota property and for every read-only alias below. The readers
        ''' write it directly, and it stays Nothing when the return mode is neither Html nor
        ''' TextBox.
        ''' </summary>
        Public pa As String
        Public Property Nota As String
            Get
                Return pa
            End Get
            Set(value As String)
                pa = value
            End Set
        End Property
        ' Other names callers use for the note text.
        Public ReadOnly Property Testo As String
            Get
                Return pa
            End Get
        End Property
        Public ReadOnly Property TestoFormattato As String
            Get
                Return pa
            End Get
        End Property
        Public ReadOnly Property Notes As String
            Get
                Return pa
            End Get
        End Property
        Public ReadOnly Property ParolaChiave As String
            Get
                Return pa
            End Get
        End Property
        Public ReadOnly Property pathAllegato As String
            Get
                Return pa
            End Get
        End Property
        Public ReadOnly Property PosizionamentoNota As String
            Get
                Return pa
            End Get
        End Property
        Public ReadOnly Property CCForm As String
            Get
                Return pa
            End Get
        End Property
    End Structure

    '--- GLOBAL VARIABLES
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Created once in the constructor from the same login; used here for logging, string
    ''' validation, boolean conversion and deletes.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    '////////////////////////////////////////////////////////////////////
    '--- COSTRUTTORE
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        ' Login must be assigned before Utility is built, since the helper is created from it and
        ' every method relies on both.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    '////////////////////////////////////////////////////////////////////

    '************************************************************************************************
    'Inserisce un commento/nota nella tabella comune specificata con i relativi campi codici
    'Ritorna l'id del commento inserito o -1
    '************************************************************************************************
    Public Function InserisciNuovoCommento(ByVal DBConnString As String,
                                           ByVal Tabella As String,
                                           ByVal Codici As Hashtable,
                                           ByVal Nota As String,
                                           Optional ByVal Ditta As Boolean = True,
                                           Optional ByVal Stato As String = "",
                                           Optional ByVal NotaAvanzata As Boolean = False,
                                           Optional ByVal UtenteScrittura As String = "",
                                           Optional ByVal AutoIncrement As Boolean = False) As Integer
        Dim IdNota As Integer = Nothing

        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            '--- open connection
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            '--- start transaction
            DBdataTran = DBdata.BeginTransaction
            '--- execute override method
            IdNota = InserisciNuovoCommento(DBdata, DBdataTran, Tabella, Codici,
                                            Nota, Ditta, Stato, NotaAvanzata, UtenteScrittura, AutoIncrement)
            ' The inner overload returns -1 for any failure. That includes an AutoIncrement insert
            ' whose follow-up MAX(CHIAVE) read comes back empty, so only a different value commits
            ' the new row.
            If IdNota <> -1 Then '--- commit transaction
                DBdataTran.Commit()
            Else '--- rollback transaction
                DBdataTran.Rollback()
            End If
            '--- close connection
            DBdata.Close()
            Return IdNota
        Catch ex As Exception
            '--- rollback transaction
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback is attempted only if BeginTransaction had succeeded. The Finally block
            ' closes the connection on every path, including this one.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            '--- close connection
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's open connection and transaction and never commits or rolls back. On
    ''' failure it logs and returns -1, and the caller decides what happens to the transaction.
    ''' </summary>
    Public Function InserisciNuovoCommento(ByRef DBdata As Data.Odbc.OdbcConnection,
                                           ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                           ByVal Tabella As String,
                                           ByVal Codici As Hashtable,
                                           ByVal Nota As String,
                                           Optional ByVal Ditta As Boolean = True,
                                           Optional ByVal Stato As String = "",
                                           Optional ByVal NotaAvanzata As Boolean = False,
                                           Optional ByVal UtenteScrittura As String = "",
                                           Optional ByVal AutoIncrement As Boolean = False) As Integer
        Dim IdNota As Integer
        Try
            ' Stato may be an empty string; only Nothing is rejected. Codici needs at least one
            ' entry because its keys supply the code columns appended after NOTA.
            If Tabella Is Nothing OrElse Tabella.Trim = "" Then Throw New Exception("Parameter TABELLA cannot be empty or nothing.")
            If DBdata Is Nothing OrElse DBdata.State <> ConnectionState.Open Then Throw New Exception("Database connection must to be open.")
            If Codici Is Nothing OrElse Codici.Count <= 0 Then Throw New Exception("Parameter CODICI cannot be empty or nothing.")
            If Nota Is Nothing Then Throw New Exception("Parameter NOTA cannot be empty or nothing.")
            If Stato Is Nothing Then Throw New Exception("Parameter STATO cannot be nothing.")

            '--- avanzamento sequenza
            If Not AutoIncrement Then
                ' The key is MAX(CHIAVE)+1 read within the same transaction: a maximum of 41 gives
                ' 42, and an empty table gives 1. A result of 0 or -1 (the error value) aborts the
                ' insert.
                IdNota = ProssimoNumeroNota(DBdata, DBdataTran, Tabella)
                If IdNota <= 0 Then Throw New Exception("Error retrieving CHIAVE number.")
            End If

            '--- comporre la stringa di sql
            Dim FieldStrDaInserire As String = "STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA"
            ' The field and value lists are built in lockstep: STATO, DITTA, INUSE, USERINUSE,
            ' PRGINUSE, PWUTENTE, PWPROGRAMMA, then CHIAVE only when the key is computed here,
            ' then NOTA. Any reordering here must be mirrored in the value string below.
            If Not AutoIncrement Then FieldStrDaInserire &= ",CHIAVE"
            FieldStrDaInserire &= ",NOTA"
            Dim ValueStrDaInserire As String = "'" & Stato.Replace("'", "''") & "',"
            ' With Ditta False the DITTA column gets an empty string, not NULL, which
            ' ModificaCommento's DITTA='' test still matches.
            If Ditta Then ValueStrDaInserire &= "'" & Login.Azienda & "'," Else ValueStrDaInserire &= "'',"
            ' Every new note gets INUSE 0 and empty strings for USERINUSE and PRGINUSE.
            ValueStrDaInserire &= "0,'','',"
            ' A blank or Nothing UtenteScrittura falls back to the login's user for PWUTENTE; a
            ' supplied one has its apostrophes doubled.
            If (UtenteScrittura Is Nothing OrElse UtenteScrittura.Trim = "") Then
                ValueStrDaInserire &= "'" & Login.Utente & "',"
            Else
                ValueStrDaInserire &= "'" & UtenteScrittura.Replace("'", "''") & "',"
            End If
            ValueStrDaInserire &= "'" & Login.ApplicazioneDelTab & "'"
            ' The computed key is written as a quoted literal, for example '42'.
            If Not AutoIncrement Then ValueStrDaInserire &= ",'" & IdNota & "'"
            ' NotaAvanzata picks the ValidateString mode for the note text: SqlInjection when
            ' True, Totale when False. ModificaCommento makes the same choice.
            ValueStrDaInserire &= ",'" & Utility.ValidateString(Nota, If(NotaAvanzata,
                                                                         TelnoVan.TelnoVan.MatchType.SqlInjection,
                                                                         TelnoVan.TelnoVan.MatchType.Totale)) & "'"

            '--- scorro la tabella hash dei codici (i valori da settare nei campi codici dell'anagrafica)
            Dim ParametriCodice As New ArrayList
            ' Each Hashtable entry adds its key as a column name and its value to the VALUES list
            ' in the same pass. That keeps each column paired with its value even though Hashtable
            ' order is unspecified. A Nothing value fails on GetType, and the whole insert returns
            ' -1.
            For Each ValoreCampoCodice As Object In Codici
                FieldStrDaInserire &= "," & ValoreCampoCodice.key
                ' Type tests are exact GetType matches, so a Long, Short or Single value is not
                ' treated as a number here and falls through to the placeholder branch.
                If ValoreCampoCodice.value.GetType Is GetType(String) Then
                    ValueStrDaInserire &= ",'" & Utility.ValidateString(ValoreCampoCodice.value, TelnoVan.TelnoVan.MatchType.SqlInjection) & "'"
                ElseIf ValoreCampoCodice.value.GetType Is GetType(Integer) OrElse ValoreCampoCodice.value.GetType Is GetType(Decimal) _
                OrElse ValoreCampoCodice.value.GetType Is GetType(Double) Then
                    ' Numbers are written unquoted with commas turned into dots. A Decimal 3.5
                    ' rendered as "3,5" under an Italian culture becomes 3.5 in the SQL.
                    ValueStrDaInserire &= "," & ValoreCampoCodice.value.ToString.Replace(",", ".")
                ElseIf ValoreCampoCodice.value.GetType Is GetType(Boolean) Then
                    ' Booleans are written unquoted as whatever Utility.Convert_BooleanToInt
                    ' returns for them.
                    ValueStrDaInserire &= "," & Utility.Convert_BooleanToInt(ValoreCampoCodice.value)
                Else
                    ' Any other type, such as Date, becomes an ODBC ? placeholder and its value is
                    ' queued. ODBC binds placeholders by position, so queue order must follow
                    ' placeholder order.
                    ValueStrDaInserire &= ",?"
                    ParametriCodice.Add(ValoreCampoCodice.value)
                End If
            Next
            ' Null characters are stripped only from the value list, after every value, including
            ' the note, has been appended.
            Dim SQLQuery As String = "INSERT INTO " & Tabella & "(" & FieldStrDaInserire & ") VALUES (" & ValueStrDaInserire.Replace(vbNullChar, "") & ")"

            '--- preparo e lancio la query
            Dim SQLCmd As New Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            For Each ParametroCodice As Object In ParametriCodice
                ' The names P0, P1 and so on come from the running parameter count; only their
                ' order matters for ? binding.
                SQLCmd.Parameters.AddWithValue("P" & SQLCmd.Parameters.Count, ParametroCodice)
            Next
            Dim RowCont As Integer = SQLCmd.ExecuteNonQuery

            ' Anything other than exactly one inserted row is treated as failure, and the method
            ' returns -1.
            If RowCont <> 1 Then Throw New Exception("impossibile inserire commento")
            If AutoIncrement Then
                ' With AutoIncrement the database assigns CHIAVE, so the new key is read back as
                ' MAX(CHIAVE) within the same transaction. If that read yields nothing, -1 is
                ' returned.
                IdNota = -1
                SQLQuery = "SELECT MAX(CHIAVE) FROM " & Tabella
                SQLCmd = New Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
                ' Appending an empty string turns a Nothing or DBNull result into "", so an empty
                ' read falls through and leaves IdNota at -1.
                Dim risultato As String = SQLCmd.ExecuteScalar & ""
                If risultato <> "" Then
                    IdNota = Integer.Parse(risultato)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)
        End Try
        Return IdNota
    End Function

    '************************************************************************************************
    'Ritorna il prossimo numero chiave per l'inserimento di una nota
    '************************************************************************************************
    Private Function ProssimoNumeroNota(ByVal Tabella As String, ByVal DBConnString As String) As Long
        ' Takes the table before the connection string, the reverse of the other connection-string
        ' overloads. It opens its own connection and transaction but writes nothing, so the number
        ' it returns only reflects MAX(CHIAVE) at the moment of the read.
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            '--- open connection
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            '--- start transaction
            DBdataTran = DBdata.BeginTransaction
            ' Assigning to the function name sets the result but still lets the commit and close
            ' run before the method returns.
            ProssimoNumeroNota = ProssimoNumeroNota(DBdata, DBdataTran, Tabella)
            '--- commit transaction
            DBdataTran.Commit()
            '--- close connection
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            '--- rollback transaction
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            ' Any failure gives -1, the same error value as the inner overload.
            Return (-1)
        Finally
            '--- close connection
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads MAX(CHIAVE) on the caller's connection and transaction and returns it plus one. The
    ''' addition is late bound on the Object result. Errors are logged and give -1, which
    ''' InserisciNuovoCommento rejects through its &lt;= 0 check.
    ''' </summary>
    Private Function ProssimoNumeroNota(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Tabella As String) As Long
        Try
            If (Tabella Is Nothing) OrElse (Tabella.Trim = "") Then Throw New Exception("Parameter TABELLA cannot be empty or nothing.")
            If DBdata Is Nothing OrElse DBdata.State <> ConnectionState.Open Then Throw New Exception("Database connection must to be open.")

            Dim SQLQuery As String = "SELECT MAX(CHIAVE) FROM " & Tabella
            Dim SQLCmd As New Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)

            Dim ChiaveMassima As Object = SQLCmd.ExecuteScalar
            ' An empty table yields DBNull, which is replaced by 0 so that the first key handed
            ' out is 1.
            If ChiaveMassima Is DBNull.Value Then ChiaveMassima = 0

            Return ChiaveMassima + 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)
        End Try
    End Function

    '************************************************************************************************
    'Preleva le note di una determinata tabella
    'Ritorna null in caso di errore o un arraylist di Nota
    '************************************************************************************************
    Public Function PrelevaNote(ByVal DBConnString As String,
                                ByVal Tabella As String,
                                ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                ByVal WhereConditions As StringCollection,
                                Optional ByVal CampiCodice As StringCollection = Nothing,
                                Optional ByVal Ditta As Boolean = True,
                                Optional ByVal Stato As String = "",
                                Optional ByVal OrderBy As String = "") As ArrayList

        ' Reads without a transaction: DBdataTran stays Nothing, so the core overload builds a
        ' command on the connection alone. Returns Nothing on any error, and Finally closes the
        ' connection on every path.
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
            PrelevaNote = PrelevaNote(DBdata, DBdataTran, Tabella, ModalitaRestituzioneNota,
                                      WhereConditions, CampiCodice, Ditta, Stato, OrderBy)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function PrelevaNote(ByRef DBdata As Data.Odbc.OdbcConnection,
                                ByVal Tabella As String,
                                ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                ByVal WhereConditions As StringCollection,
                                Optional ByVal CampiCodice As StringCollection = Nothing,
                                Optional ByVal Ditta As Boolean = True,
                                Optional ByVal Stato As String = "",
                                Optional ByVal OrderBy As String = "") As ArrayList
        ' Passes a Nothing transaction, so the core overload creates a plain command on the
        ' caller's open connection.
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            Return PrelevaNote(DBdata, DBdataTran, Tabella, ModalitaRestituzioneNota,
                               WhereConditions, CampiCodice, Ditta, Stato, OrderBy)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new ArrayList of boxed Nota values, one per row in reader order, or Nothing on any
    ''' error. An empty list therefore means the query ran and matched no row.
    ''' </summary>
    Public Function PrelevaNote(ByRef DBdata As Data.Odbc.OdbcConnection,
                                ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                ByVal Tabella As String,
                                ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                ByVal WhereConditions As StringCollection,
                                Optional ByVal CampiCodice As StringCollection = Nothing,
                                Optional ByVal Ditta As Boolean = True,
                                Optional ByVal Stato As String = "",
                                Optional ByVal OrderBy As String = "") As ArrayList
        Try
            ' WhereConditions may be empty but not Nothing. Tabella is checked only for Nothing,
            ' not for blanks.
            If WhereConditions Is Nothing Then Throw New Exception("WHERECONDITIONS parameter is need!")
            If Tabella Is Nothing Then Throw New Exception("TABELLA parameter is need!")
            If DBdata Is Nothing OrElse DBdata.State <> ConnectionState.Open Then Throw New Exception("Database connection must to be open.")

            PrelevaNote = New ArrayList

            ' The STATO filter is always applied, and the default Stato of "" matches only rows
            ' whose STATO is an empty string. Example: Stato "", Ditta True and one condition
            ' "CODART='A'" give SELECT * FROM T WHERE STATO = '' AND DITTA = '<Azienda>' AND
            ' CODART='A'.
            Dim SQLQuery As String = "SELECT * FROM " & Tabella & " WHERE STATO = '" & Replace(Stato, "'", "''") & "'"
            If Ditta Then SQLQuery &= " AND DITTA = '" & Login.Azienda & "'"

            If WhereConditions IsNot Nothing Then
                For Each Where As String In WhereConditions
                    ' Conditions are inserted verbatim and joined by AND, so each must be a
                    ' complete SQL predicate with any literals already quoted.
                    SQLQuery &= " AND " & Where
                Next
            End If

            If Not (OrderBy Is Nothing) AndAlso OrderBy.Trim <> "" Then SQLQuery &= " ORDER BY " & OrderBy

            Dim SQLCmd As System.Data.Odbc.OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is supplied.
            If DBdataTran IsNot Nothing Then SQLCmd = New Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran) _
            Else SQLCmd = New Data.Odbc.OdbcCommand(SQLQuery, DBdata)

            Using DBReader As System.Data.Odbc.OdbcDataReader = SQLCmd.ExecuteReader

            Do While DBReader.Read
                Dim DBRow As Nota
                ' A Dim inside a loop keeps its value across iterations in VB. Resetting the
                ' structure to Nothing stops CampiCodice and pa from a previous row carrying over
                ' into a row that doesn't set them.
                DBRow = Nothing
                ' These direct assignments convert the column values, so a DBNull in PWDATA,
                ' PWUTENTE, CHIAVE or STATO raises an exception and the whole call returns
                ' Nothing.
                DBRow.PWData = DBReader("PWDATA")
                DBRow.PWUtente = DBReader("PWUTENTE")
                DBRow.Chiave = DBReader("CHIAVE")
                ' Only Html and TextBox (and their aliases) fill pa. NOTA is concatenated with ""
                ' first, so a NULL column reaches ValidateString as an empty string, and the
                ' trailing & "" makes pa a string rather than Nothing.
                If ModalitaRestituzioneNota = ModalitaRestituzioneNota.TextBox Then
                    DBRow.pa = Utility.ValidateString(DBReader("NOTA") & "", TelnoVan.TelnoVan.MatchType.TextBoxComments) & ""
                ElseIf ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html Then
                    DBRow.pa = Utility.ValidateString(DBReader("NOTA") & "", TelnoVan.TelnoVan.MatchType.Html) & ""
                End If

                DBRow.Stato = DBReader("STATO")

                If CampiCodice IsNot Nothing Then
                    Dim ColName As String
                    ' A fresh Hashtable is built per row. A column name listed twice in
                    ' CampiCodice makes Add throw, and the call returns Nothing.
                    Dim HashCampiCodice As New Hashtable
                    For Each ColName In CampiCodice
                        HashCampiCodice.Add(ColName, DBReader(ColName))
                    Next
                    DBRow.CampiCodice = HashCampiCodice
                End If

                ' Nota is a structure, so Add stores a boxed copy of this row's values.
                PrelevaNote.Add(DBRow)
            Loop

            DBReader.Close()
            End Using
        Catch ex As Exception
            Utility.LogRecord(ex, Login.ApplicazioneDelTab)
            Return Nothing
        End Try
    End Function

    '************************************************************************************************
    'Preleva le note di una determinata tabella
    'Ritorna null in caso di errore o uno structure di Nota contenente la prima nota trovata se ve ne 
    '   sono di piú
    '************************************************************************************************
    Public Function PrelevaNota(ByVal DBConnString As String,
                                      ByVal Tabella As String,
                                      ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                      ByVal WhereConditions As StringCollection,
                                      Optional ByVal CampiCodice As StringCollection = Nothing,
                                      Optional ByVal Ditta As Boolean = True,
                                      Optional ByVal Stato As String = Nothing) As Nota
        ' Opens a connection just for this read and delegates. On error or when nothing matches,
        ' the result is a default Nota with Chiave Nothing.
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            ' Assigning to the function name rather than returning lets the connection be closed
            ' before the method exits.
            PrelevaNota = PrelevaNota(DBdata, Tabella, ModalitaRestituzioneNota,
                                      WhereConditions, CampiCodice, Ditta, Stato)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function PrelevaNota(ByRef DBdata As Data.Odbc.OdbcConnection,
                                ByVal Tabella As String,
                                ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                ByVal WhereConditions As StringCollection,
                                Optional ByVal CampiCodice As StringCollection = Nothing,
                                Optional ByVal Ditta As Boolean = True,
                                Optional ByVal Stato As String = Nothing) As Nota
        ' As in the PrelevaNote wrapper, no transaction is passed, so the read runs on the bare
        ' connection.
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            Return PrelevaNota(DBdata, DBdataTran, Tabella, ModalitaRestituzioneNota,
                               WhereConditions, CampiCodice, Ditta, Stato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike PrelevaNote, Stato defaults to Nothing, which drops the STATO filter entirely. The
    ''' WHERE clause is assembled with trailing ANDs that are trimmed afterwards.
    ''' </summary>
    Public Function PrelevaNota(ByRef DBdata As Data.Odbc.OdbcConnection,
                                ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                ByVal Tabella As String,
                                ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                ByVal WhereConditions As StringCollection,
                                Optional ByVal CampiCodice As StringCollection = Nothing,
                                Optional ByVal Ditta As Boolean = True,
                                Optional ByVal Stato As String = Nothing) As Nota
        Try
            If WhereConditions Is Nothing Then Throw New Exception("WHERECONDITIONS parameter is need!")
            If Tabella Is Nothing Then Throw New Exception("TABELLA parameter is need!")
            If DBdata Is Nothing OrElse DBdata.State <> ConnectionState.Open Then Throw New Exception("Database connection must to be open.")

            PrelevaNota = Nothing

            ' Example: Stato "A", Ditta True and conditions {"X=1"} build WHERE STATO = 'A' AND
            ' DITTA = '<Azienda>' AND X=1 AND, and then the final AND is cut. With Stato Nothing,
            ' Ditta False and no conditions, the text ends in WHERE, which is removed, so every
            ' row of the table is read.
            Dim SQLQuery As String = "SELECT * FROM " & Tabella & " WHERE"
            If Stato IsNot Nothing Then SQLQuery &= " STATO = '" & Stato.Replace("'", "''") & "'"
            If (Stato IsNot Nothing AndAlso Ditta) Then SQLQuery &= " AND "
            If Ditta Then SQLQuery &= " DITTA = '" & Login.Azienda & "'"
            If (Stato IsNot Nothing OrElse Ditta) Then SQLQuery &= " AND"

            If WhereConditions IsNot Nothing Then
                For Each Where As String In WhereConditions
                    SQLQuery &= " " & Where & " AND"
                Next
            End If
            If SQLQuery.EndsWith("WHERE") Then SQLQuery = SQLQuery.Replace("WHERE", "")
            ' Drops the last three characters, the final AND; the space before it remains at the
            ' end of the query.
            If SQLQuery.EndsWith("AND") Then SQLQuery = SQLQuery.Substring(0, SQLQuery.Length - 3)

            Dim SQLCmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then SQLCmd = New Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran) _
            Else SQLCmd = New Data.Odbc.OdbcCommand(SQLQuery, DBdata)

            Using DBReader As System.Data.Odbc.OdbcDataReader = SQLCmd.ExecuteReader

            ' Only the first row is read before Exit Do. No ORDER BY is added, so which row comes
            ' first is up to the database.
            Do While DBReader.Read
                PrelevaNota.Chiave = DBReader("CHIAVE")
                PrelevaNota.PWData = DBReader("PWDATA")
                PrelevaNota.PWUtente = DBReader("PWUTENTE")
                If ModalitaRestituzioneNota = ModalitaRestituzioneNota.TextBox Then
                    PrelevaNota.pa = Utility.ValidateString(DBReader("NOTA") & "", TelnoVan.TelnoVan.MatchType.TextBoxComments) & ""
                ElseIf ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html Then
                    PrelevaNota.pa = Utility.ValidateString(DBReader("NOTA") & "", TelnoVan.TelnoVan.MatchType.Html) & ""
                End If
                PrelevaNota.Stato = DBReader("STATO")

                If CampiCodice IsNot Nothing Then
                    Dim ColName As String
                    Dim HashCampiCodice As New Hashtable
                    For Each ColName In CampiCodice
                        HashCampiCodice.Add(ColName, DBReader(ColName))
                    Next
                    PrelevaNota.CampiCodice = HashCampiCodice
                End If
                Exit Do
            Loop

            DBReader.Close()
            End Using
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '************************************************************************************************
    'Preleva la nota specificata + OPTIONAL tutti i CampiCodice
    'Ritorna null in caso di errore 
    'Pert: 
    '   - DBConnString: stringa di connessione al db
    '   - Tabella: nome delle tabella delle note
    '   - Chiave: chiave della nota da prelevare
    '   - ModalitaRestituzioneNota: indica il criterio di validazione da applicare al campo note
    '   - CampiCodice: OPTIONAL collection contenente il codice dei campi codice da ritornare
    '************************************************************************************************
    Public Function PrelevaNota(ByVal DBConnString As String,
                                     ByVal Tabella As String,
                                     ByVal Chiave As String,
                                     ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                     Optional ByVal CampiCodice As StringCollection = Nothing) As Nota
        ' Same open, delegate and close pattern as the other readers; no transaction is started
        ' for this read.
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            '--- open connection
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            '--- pass control
            PrelevaNota = PrelevaNota(DBdata, Tabella, Chiave, ModalitaRestituzioneNota, CampiCodice)
            '--- close connection
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            '--- close connection 
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function PrelevaNota(ByRef DBdata As Data.Odbc.OdbcConnection,
                                ByVal Tabella As String,
                                ByVal Chiave As String,
                                ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                Optional ByVal CampiCodice As StringCollection = Nothing) As Nota
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            Return PrelevaNota(DBdata, DBdataTran, Tabella, Chiave, ModalitaRestituzioneNota, CampiCodice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters only on CHIAVE, bound as an ODBC parameter. No DITTA or STATO filter is applied, so
    ''' the key is looked up across every company and state.
    ''' </summary>
    Public Function PrelevaNota(ByRef DBdata As Data.Odbc.OdbcConnection,
                                ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                ByVal Tabella As String,
                                ByVal Chiave As String,
                                ByVal ModalitaRestituzioneNota As ModalitaRestituzioneNota,
                                Optional ByVal CampiCodice As StringCollection = Nothing) As Nota
        Try
            '--- check input parameters
            If Tabella Is Nothing Then Throw New Exception("TABELLA parameter is need!")
            If DBdata Is Nothing OrElse DBdata.State <> ConnectionState.Open Then Throw New Exception("Database connection must to be open.")
            If Chiave Is Nothing Then Throw New Exception("CHIAVE parameter is need!")

            '--- initalize return value
            PrelevaNota = Nothing

            '--- preparo ed eseguo la query
            Dim SQLQuery As String = "SELECT * FROM " & Tabella & " WHERE CHIAVE = ?"
            Dim SQLCmd As New Data.Odbc.OdbcCommand(SQLQuery, DBdata)
            If DBdataTran IsNot Nothing Then SQLCmd = New Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran) _
            Else SQLCmd = New Data.Odbc.OdbcCommand(SQLQuery, DBdata)
            ' ODBC binds by position, so the name CHIAVE is only a label for the single ?
            ' placeholder.
            SQLCmd.Parameters.AddWithValue("CHIAVE", Chiave)
            Using DBReader As Data.Odbc.OdbcDataReader = SQLCmd.ExecuteReader

            '--- read data
            Do While DBReader.Read
                ' Unlike the condition-based overload there is no Exit Do. If several rows share
                ' the key, every row is read and the last row's values are returned.
                PrelevaNota.Chiave = DBReader("CHIAVE")
                PrelevaNota.PWData = DBReader("PWDATA")
                PrelevaNota.PWUtente = DBReader("PWUTENTE")
                If ModalitaRestituzioneNota = ModalitaRestituzioneNota.TextBox Then
                    PrelevaNota.pa = Utility.ValidateString(DBReader("NOTA") & "", TelnoVan.TelnoVan.MatchType.TextBoxComments) & ""
                ElseIf ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html Then
                    PrelevaNota.pa = Utility.ValidateString(DBReader("NOTA") & "", TelnoVan.TelnoVan.MatchType.Html) & ""
                End If
                PrelevaNota.Stato = DBReader("STATO")

                If CampiCodice IsNot Nothing Then
                    Dim ColName As String
                    Dim HashCampiCodice As New Hashtable
                    For Each ColName In CampiCodice
                        HashCampiCodice.Add(ColName, DBReader(ColName))
                    Next
                    PrelevaNota.CampiCodice = HashCampiCodice
                End If
            Loop

            DBReader.Close()
            End Using
        Catch ex As Exception
            Utility.LogRecord(ex, Login.ApplicazioneDelTab)
            Return Nothing
        End Try
    End Function

    '************************************************************************************************
    'Elimina un commento/nota specificato da una tabella 
    'Il parametro "WhereConditions" (filtro) contiene le condizioni che definiscono il commento da eliminare
    'Ritorna TRUE o FALSE
    '************************************************************************************************
    Public Function EliminaCommento(ByVal DBConnString As String,
                                    ByVal Tabella As String,
                                    ByVal WhereConditions As StringCollection) As Boolean
        ' Starts a transaction and commits only when the core overload returns True. Any exception
        ' rolls back, and Finally closes the connection.
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing

        Try
            '--- open connection
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            '--- start transaction
            DBdataTran = DBdata.BeginTransaction
            '--- override functionality method
            EliminaCommento = EliminaCommento(DBdata, DBdataTran, Tabella, WhereConditions)
            '--- transaction rule
            If EliminaCommento Then '--- commit
                DBdataTran.Commit()
            Else '--- rollback
                DBdataTran.Rollback()
            End If
            '--- close connection
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            '--- rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False
        Finally
            '--- close connection
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever Utility.DeleteRecord reports zero or more, so a filter that matches no
    ''' row still counts as success. Only a negative result or an exception gives False. Does not
    ''' commit.
    ''' </summary>
    Public Function EliminaCommento(ByRef DBdata As Data.Odbc.OdbcConnection,
                                    ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                    ByVal Tabella As String,
                                    ByVal WhereConditions As StringCollection) As Boolean
        Try
            '--- check input parameters
            If Tabella Is Nothing OrElse Tabella.Trim = "" Then _
                Throw New Exception("Parameter TABELLA cannot be empty or nothing.")
            If DBdata Is Nothing OrElse DBdata.State <> ConnectionState.Open Then _
                Throw New Exception("Database connection must to be open.")
            ' An empty condition list is rejected here, so a call without conditions never reaches
            ' DeleteRecord.
            If WhereConditions Is Nothing OrElse WhereConditions.Count <= 0 Then _
                Throw New Exception("Parameter WHERECONDITIONS cannot be empty or nothing.")

            '--- esegue la cancellazione
            If Utility.DeleteRecord(DBdata, DBdataTran, Tabella, WhereConditions, True) < 0 _
            Then Throw New Exception("er_eliminazionecommenti")

            '--- codice completato senza problemi
            EliminaCommento = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '************************************************************************************************
    'Modifica il valore nella tabella specificata dei campi e modifica il relativo commento
    'Ritorna TRUE in caso di nessun errore o FALSE in caso di errore
    '************************************************************************************************
    Public Function ModificaCommento(ByVal DBConnString As String,
                                     ByVal Tabella As String,
                                     ByVal Chiave As String,
                                     ByVal Nota As String,
                                     Optional ByVal CampiCodice As StringCollection = Nothing,
                                     Optional ByVal NotaAvanzata As Boolean = False,
                                     Optional ByVal Ditta As Boolean = True) As Boolean
        ' Same commit-on-True, rollback-otherwise pattern as EliminaCommento. The Catch assigns
        ' False rather than returning, and Finally closes the connection either way.
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            '--- open connection
            DBdata.ConnectionString = DBConnString
            DBdata.Open()
            '--- start transaction
            DBdataTran = DBdata.BeginTransaction
            '--- override functionality
            ModificaCommento = ModificaCommento(DBdata, DBdataTran, Tabella, Chiave, Nota, CampiCodice, NotaAvanzata, Ditta)
            '--- transaction rule
            If ModificaCommento Then DBdataTran.Commit() Else DBdataTran.Rollback()
            '--- close connection
            DBdata.Close()
        Catch ex As Exception
            '--- trap error
            Utility.LogRecord(ex, Login.Utente)
            '--- rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            '--- esce con codice di errore
            ModificaCommento = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets PWDATA, PWUTENTE, PWPROGRAMMA and NOTA, plus any extra assignments in CampiCodice, on
    ''' the row with the given key. Returns True when at least one row changed and leaves the commit
    ''' to the caller.
    ''' </summary>
    Public Function ModificaCommento(ByRef DBdata As Data.Odbc.OdbcConnection,
                                     ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                     ByVal Tabella As String,
                                     ByVal Chiave As String,
                                     ByVal Nota As String,
                                     Optional ByVal CampiCodice As StringCollection = Nothing,
                                     Optional ByVal NotaAvanzata As Boolean = False,
                                     Optional ByVal Ditta As Boolean = True) As Boolean
        ' Starts as False, the Boolean value of Nothing, until the update succeeds.
        ModificaCommento = Nothing
        Try
            '--- check input parameters
            If Tabella Is Nothing OrElse Tabella.Trim = "" Then Throw New Exception("Parameter TABELLA cannot be empty or nothing.")
            If DBdata Is Nothing OrElse DBdata.State <> ConnectionState.Open Then Throw New Exception("Database connection must to be open.")
            ' A blank key is rejected here, whereas the key-based PrelevaNota refuses only
            ' Nothing.
            If Chiave Is Nothing OrElse Chiave.Trim = "" Then Throw New Exception("Parameter CHIAVE cannot be empty or nothing.")
            If Nota Is Nothing Then Throw New Exception("Parameter NOTA cannot be empty or nothing.")

            '--- compone la query di aggiornamento
            Dim SQLQuery As String = "UPDATE " & Tabella & " SET "
            If CampiCodice IsNot Nothing Then
                Dim CampoCodice As String
                ' Each entry is pasted as a complete assignment followed by a comma. For example,
                ' {"CODART='A'"} yields UPDATE T SET CODART='A' , PWDATA=CURRENT_TIMESTAMP,..., so
                ' each entry must carry its own column, equals sign and quoted value.
                For Each CampoCodice In CampiCodice
                    SQLQuery &= CampoCodice & " , "
                Next
            End If
            ' PWDATA comes from the database clock through CURRENT_TIMESTAMP, while PWUTENTE and
            ' PWPROGRAMMA come from the login.
            SQLQuery &= "PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery &= "PWUTENTE='" & Login.Utente & "',"
            SQLQuery &= "PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Same ValidateString choice as the insert: SqlInjection when NotaAvanzata is True,
            ' Totale otherwise.
            If NotaAvanzata Then
                SQLQuery &= "NOTA='" & Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.SqlInjection) & "'"
            Else
                SQLQuery &= "NOTA='" & Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.Totale) & "'"
            End If
            SQLQuery &= " WHERE CHIAVE = ?"
            ' With Ditta True the update reaches rows of the login's company and also rows whose
            ' DITTA is NULL or empty, such as notes inserted with Ditta False.
            If Ditta Then SQLQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            '--- esegue UPDATE FOR RECORD
            Dim SQLCmd As New Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            SQLCmd.Parameters.AddWithValue("CHIAVE", Chiave)
            Dim RecordAffected As Integer = SQLCmd.ExecuteNonQuery
            ' Zero affected rows, meaning no such key or a key belonging to another company, is
            ' reported as False. More than one affected row still counts as success.
            If RecordAffected <= 0 Then Throw New Exception("Cannot update note.")

            '--- codice completato senza problemi
            ModificaCommento = True
        Catch ex As Exception
            '--- trap error
            Utility.LogRecord(ex, Login.Utente)
            '--- esce con codice di errore
            Return False
        End Try
        Return ModificaCommento
    End Function
End Class
