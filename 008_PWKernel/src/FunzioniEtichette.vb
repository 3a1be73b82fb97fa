''' <summary>
''' Reads, writes and deletes label rows in dt_label and in the pending table dt_label_sos, reads
''' label master data and pallet labels, and builds barcode strings for carrier, return,
''' packing-list and SSCC labels. Most operations come in up to three overloads. One opens its own
''' ODBC connection from Login.DBAziendaString, and for writes also its own transaction that it
''' commits or rolls back. One takes a caller's open connection. The last also takes the caller's
''' transaction and does the real work. Failures are caught, logged through the shared Utility with
''' Login.Utente, and reported only by return value: a default all-zero structure, Nothing for
''' lists, -1 for inserted keys, False, or an empty string. The innermost overloads never rethrow,
''' so a caller using its own transaction must check that value and roll back itself.
''' </summary>
Public Class FunzioniEtichette

    ''' <summary>
    ''' Session data read by every method. It supplies the connection string, the company filter
    ''' (Azienda), the audit values (Utente, ApplicazioneDelTab) and the SessionID that is written
    ''' into USERINUSE so inserts can find their new key.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper used throughout for error logging, ValidateString on text placed into SQL, the
    ''' GetNextNumber/SetNextNumber counters and GetParameters.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Both fields come from the same login here, so the helper and this class always act for the
    ''' same session; every method depends on them being set.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)

    End Sub

#Region " Funzioni e Strutture per la gestione dei dati "

#Region " Etichette "

    ''' <summary>
    ''' Stored as its integer value in the TIPORIFERIMENTO column. Members without an explicit value
    ''' take the previous value plus one, so AllestimentiVendita through OrdineAcquisto are 2 to 11.
    ''' Inserting or reordering a member in that run would shift values already saved in the
    ''' database. The later names are aliases that share a value, so for example Prelievo,
    ''' VersamentoProduzione and ProduzioneInterna all compare equal as 6.
    ''' </summary>
    Enum TipoRiferimento
        Nessuno = 0
        DDTFornitore = 1
        AllestimentiVendita   'il riferimento e' CHIAVERITRATTO di dt_ritratti    
        DDTVendita    'il riferimento e' CHIAVE di td_ddtven
        PackingList 'il riferimento e' CHIAVE di td_ddtven
        FatturaVendita
        ProduzioneInterna
        Inventario 'Le etichette sono collegate ad una riga di un Inventario
        MovimentiMagazzino 'Le etichette sono collegate ad una riga di un Movimento
        OrdineTerzista
        ResoComm 'il riferimento e' CHIAVE di dt_reso
        OrdineAcquisto
        ''' <summary>
        ''' This is an alias, not a new value: it equals ProduzioneInterna (6). The next line
        ''' restarts with explicit numbers, so the automatic sequence is not disturbed.
        ''' </summary>
        VERSAMENTO_PRODUZIONE = ProduzioneInterna
        ''' <summary>
        ''' Explicit values resume at 12, after OrdineAcquisto (11). RigaPreventivoCliente and
        ''' RigaOrdineVendita reuse 13 and 14, and NessunRiferimento is 0.
        ''' </summary>
        FattureAcquisto = 12 : Preventivo = 13 : Ordini = 14 : BuonoCommessa = 15 : DDTTrasferimento = 16 : RigaPreventivoCliente = Preventivo : RigaOrdineVendita = Ordini : NessunRiferimento = Nessuno
        ''' <summary>
        ''' These lines hold only aliases, each mapping to an existing value. Code may use whichever
        ''' name fits the document, while the database still sees a single number per kind.
        ''' </summary>
        Acquisto = DDTFornitore : RigaDDTFornitore = DDTFornitore : RigaDDTAcquisto = DDTFornitore : DettaglioDDTFornitore = DDTFornitore : RigaRipartizioneDDTFornitore = DDTFornitore : CaricoMagazzino = DDTFornitore
        Allestimento = AllestimentiVendita : AllestimentoVendita = AllestimentiVendita : RigaAllestimentoVendita = AllestimentiVendita : RigaAllestimento = AllestimentiVendita : RigoAllestimento = AllestimentiVendita : Allestimenti = AllestimentiVendita : tr_RigaAllestimento = AllestimentiVendita
        RigaDDTVendita = DDTVendita : DDT = DDTVendita : RigaDDT = DDTVendita : tr_RigaDDT = DDTVendita : DocumentoMagazzinoVendita = DDTVendita : RigaPackingList = PackingList
        RigaFatturaVendita = FatturaVendita : FattureVendita = FatturaVendita : Fattura = FatturaVendita : RigaFattura = FatturaVendita : tr_RigaFattura = FatturaVendita : FatturaDifferita = FatturaVendita
        VersamentoProduzione = ProduzioneInterna : RigaVersamentoOrdineProduzione = ProduzioneInterna : DichiarazioneDiProduzione = ProduzioneInterna : OrdineProduzione = ProduzioneInterna : RigaOrdineProduzione = ProduzioneInterna : OrdiniProduzione = ProduzioneInterna
        MovimentoInventario = Inventario : RigaInventario = Inventario : InventarioMagazzino = Inventario : MovimentiDiInventario = Inventario : InventarioEsterno = Inventario
        MovimentoMagazzino = MovimentiMagazzino : MovimentiDiMagazzino = MovimentiMagazzino : MovimentiInterni = MovimentiMagazzino : VariaMagazzino = MovimentiMagazzino
        Prelievo = ProduzioneInterna
    End Enum

    ''' <summary>
    ''' The label layout kind, stored as an integer in TIPOETICHETTA and used as a filter by the
    ''' lookups. Values 0 to 37 are explicit. The names after them are aliases: PF and PRODOTTO both
    ''' equal 0, and EtichOrdProd equals Produzione (28). A new kind therefore needs a number not
    ''' yet used, such as 38.
    ''' </summary>
    Enum TipoEtichetta
        GALDANEX_GENERICA = 0
        GALDANEX_NEUTRA = 1
        GALDANEX_RICEZ_MERCE = 2
        GALDANEX_RICEZ_MESCOLE = 3
        GALDANEX_VENDITA_ITA_INT = 4
        GALDANEX_VENDITA_ITA_EST = 5
        GALDANEX_VENDITA_EST_INT = 6
        GALDANEX_VENDITA_EST_EST = 7
        GALDANEX_LAVEL_INTERNA = 8
        GALDANEX_LAVEL_ESTERNA = 9
        GALDANEX_TSAZIS_INTERNA = 10
        GALDANEX_TSAZIS_ESTERNA = 11
        GALDANEX_TSAZIS_INDESTER = 12
        GALDANEX_TSAZIS_PESIESTER = 13
        GALDANEX_CARTELLO = 14
        GALDANEX_CARTELLOLAVORAZ = 15
        MELLALIA_GENERICA = 16
        PELSAVIA_GENERICA = 17
        DALLEVAN_GENERICA = 18
        GALDANEX_WATTS_ESTERNA = 19
        DALLEVAN_ANAGRAFICAP = 20
        GALDANEX_DORSANOR_INT = 21
        GALDANEX_DORSANOR_EST = 22
        GALDANEX_UL_OBMEREN_INT = 23
        VELVORO_QRCODE = 24
        GALDANEX_INDIRIZZO = 25
        Lorrenix_DDTVEN = 26
        Tracciabilita = 27
        Produzione = 28
        TORDELIX_DDTVen = 29
        RitiroMerceReso = 30
        GIT_PKLIST = 31
        PackingList = 32
        GALDANEX_KIT_INTERNA = 33
        GALDANEX_SAGOM_INT = 34
        GALDANEX_SAGOM_EST = 35
        ''' <summary>
        ''' Two members on one line: ETICHETTA_LOTTO is 36 and IngressoProduzione is 37.
        ''' </summary>
        ETICHETTA_LOTTO = 36 : IngressoProduzione = 37
        PRODOTTO = GALDANEX_GENERICA
        ''' <summary>
        ''' These four names alias the values 10 to 13, one for one.
        ''' </summary>
        GALDANEX_JALBEREL_INTERNA = GALDANEX_TSAZIS_INTERNA : GALDANEX_JALBEREL_ESTERNA = GALDANEX_TSAZIS_ESTERNA : GALDANEX_JALBEREL_INDESTER = GALDANEX_TSAZIS_INDESTER : GALDANEX_JALBEREL_PESIESTER = GALDANEX_TSAZIS_PESIESTER
        ''' <summary>
        ''' These names alias 8, 9, 34 and 35.
        ''' </summary>
        GALDANEX_GALRENIX_INTERNA = GALDANEX_LAVEL_INTERNA : GALDANEX_GALRENIX_ESTERNA = GALDANEX_LAVEL_ESTERNA : GALDANEX_SAGOM_INTERNA = GALDANEX_SAGOM_INT : GALDANEX_SAGOM_ESTERNA = GALDANEX_SAGOM_EST
        TORDELIX_EST_DDTVEN = TORDELIX_DDTVen : TORDELIX_RitiroReso = RitiroMerceReso : EtichettaOrdineProd = Produzione : PF = PRODOTTO
        EtichOrdProd = Produzione : LottoPerProdottoPerEtichetteDa1 = ETICHETTA_LOTTO
    End Enum

    ''' <summary>
    ''' In-memory copy of one dt_label or dt_label_sos row, filled only by RiempiStrutturaEtichetta.
    ''' A Chiave of 0 marks the default instance, which the lookups return both when nothing matched
    ''' and when an error occurred. EliminaEtichetta and AggiornaQuantitaDisponibileEtichetta test
    ''' Chiave &lt;= 0 to detect it.
    ''' </summary>
    Structure Etichetta
        Dim Chiave As Integer
        Dim TipoEtichetta As TipoEtichetta
        Dim CodiceProdotto As String
        Dim ChiaveTestataLotto As Integer
        Dim UM As String
        Dim Quantita As Decimal
        ''' <summary>
        ''' Starts equal to Quantita on insert. AggiornaQuantitaDisponibileEtichetta moves it by a
        ''' delta, and ModificaEtichetta resets it to the new Quantita.
        ''' </summary>
        Dim QuantitaDisponibile As Decimal
        Dim TipoRiferimento As TipoRiferimento
        Dim ChiaveRigaRiferimento As Integer
        Dim ChiaveTestataRiferimento As Integer
        Dim Elemento As String
        Dim Periodo As String
        ''' <summary>
        ''' Set to true by StampaEtichetta and SettaEtichetteStampate, and back to false whenever a
        ''' quantity is changed through ModificaEtichetta or ModificaEtichetta_InSospeso.
        ''' </summary>
        Dim Stampato As Boolean
        ''' <summary>
        ''' Both insert methods write 0 here, and no update in this class changes it afterwards.
        ''' </summary>
        Dim QtaVisual As Integer
        Dim ChiaveQr As String 'fatta solo x VELVORO serve ad associare una copia d'etichetta al QR
        ''' <summary>
        ''' Print counter in dt_label. It starts at 0, grows by one per StampaEtichetta call and by
        ''' NumeroEtichette per SettaEtichetteStampate call. The lot-and-product lookup sorts on it
        ''' in descending order.
        ''' </summary>
        Dim Progressivo As Integer
    End Structure

    ''' <summary>
    ''' Takes an enumerator already positioned on a DataRow (the caller has called MoveNext) and
    ''' reads every column by name through late binding, so the query must return all of these
    ''' columns. Any failed conversion, such as CInt or CStr on a NULL column, or a missing column,
    ''' lands in the catch. The error is logged and a default Etichetta with Chiave 0 is returned
    ''' instead of a partly filled one.
    ''' </summary>
    Private Function RiempiStrutturaEtichetta(ByVal RigheDati As System.Collections.IEnumerator) As Etichetta
        Try

            Dim CurrentKey As New Etichetta

            CurrentKey.Chiave = CInt(RigheDati.Current("CHIAVE"))
            ' The integer columns go into enum fields by implicit conversion. A number with no
            ' matching member is kept as is, not rejected.
            CurrentKey.TipoEtichetta = CInt(RigheDati.Current("TIPOETICHETTA"))
            CurrentKey.CodiceProdotto = CStr(RigheDati.Current("CODICEPRODOTTO"))
            CurrentKey.ChiaveTestataLotto = CInt(RigheDati.Current("CHIAVETESTATALOTTO"))
            CurrentKey.UM = CStr(RigheDati.Current("UM"))
            CurrentKey.Quantita = CDec(RigheDati.Current("QUANTITA"))
            CurrentKey.QuantitaDisponibile = CDec(RigheDati.Current("QUANTITADISPONIBILE"))
            CurrentKey.TipoRiferimento = CInt(RigheDati.Current("TIPORIFERIMENTO"))
            CurrentKey.ChiaveRigaRiferimento = CInt(RigheDati.Current("CHIAVERIGARIFERIMENTO"))
            CurrentKey.ChiaveTestataRiferimento = CInt(RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
            CurrentKey.Elemento = CStr(RigheDati.Current("ELEMENTO"))
            CurrentKey.Periodo = CStr(RigheDati.Current("PERIODO"))

            ' STAMPATO is stored as text. An empty value means not printed. Any other value must
            ' parse as true or false, ignoring case; otherwise the whole row falls back to the
            ' default structure.
            CurrentKey.Stampato = False
            If RigheDati.Current("STAMPATO") <> "" Then CurrentKey.Stampato = Boolean.Parse(RigheDati.Current("STAMPATO"))
            CurrentKey.QtaVisual = CInt(RigheDati.Current("QTAVISUAL"))
            CurrentKey.ChiaveQr = CStr(RigheDati.Current("CHIAVEQR"))

            CurrentKey.Progressivo = CInt(RigheDati.Current("PROGRESSIVO"))

            Return CurrentKey

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Entry point for callers without a connection. It opens a fresh connection, delegates to the
    ''' two-argument overload and closes it. The result is a default Etichetta with Chiave 0 both
    ''' when the key does not exist and when something failed, so the return value alone does not
    ''' tell the two apart.
    ''' </summary>
    Public Function RecuperaEtichetta(ByVal Chiave As String) As Etichetta
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentKey As Etichetta = RecuperaEtichetta(ObjDatabaseAziendale, Chiave)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on a connection the caller has already opened and will close. It passes Nothing
    ''' as the transaction, so the command is built without one.
    ''' </summary>
    Public Function RecuperaEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As String) As Etichetta
        Try

            Return RecuperaEtichetta(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Performs the primary-key lookup. The key arrives as text so raw input can be passed; a null,
    ''' blank or non-numeric value returns a default Etichetta without querying. Example: " 42 " is
    ''' trimmed and parsed to 42, and the query then compares CHIAVE with '42'.
    ''' </summary>
    Public Function RecuperaEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As String) As Etichetta
        Try

            Dim CurrentKey As New Etichetta

            Dim ChiaveNumerica As Integer
            ' Concatenating with "" turns Nothing into an empty string before Trim, so a null key
            ' does not throw here.
            If Not Integer.TryParse((Chiave & "").Trim, ChiaveNumerica) Then Return CurrentKey

            ' Only the parsed integer is placed into the SQL text, never the caller's original
            ' string.
            Dim Sql As String = "SELECT * FROM dt_label WHERE CHIAVE='" & ChiaveNumerica & "'"

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must carry that
            ' transaction, hence the two constructors. The same pattern repeats in every lookup
            ' below.
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)


            ' Fill leaves an already open connection open, so the caller keeps ownership of it.
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            ' CHIAVE is expected to be unique. If several rows matched, only the last one mapped
            ' would be kept. With no rows, the default instance created above is returned.
            While Righe.MoveNext
                CurrentKey = RiempiStrutturaEtichetta(Righe)
            End While

            'Ritorno il risultato.                
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Same as RecuperaEtichetta but reads the pending table dt_label_sos. That table has its own
    ''' key sequence (see InserisciEtichetta_InSospeso), so a dt_label key does not identify a row
    ''' here.
    ''' </summary>
    Public Function RecuperaEtichetta_InSospeso(ByVal Chiave As String) As Etichetta
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentKey As Etichetta = RecuperaEtichetta_InSospeso(ObjDatabaseAziendale, Chiave)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            'Ritorno il risultato.
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant, run without a transaction.
    ''' </summary>
    Public Function RecuperaEtichetta_InSospeso(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As String) As Etichetta
        Try

            Return RecuperaEtichetta_InSospeso(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the dt_label lookup: a non-numeric key returns a default structure, and rows go
    ''' through the same RiempiStrutturaEtichetta. dt_label_sos therefore has to expose the same
    ''' columns, PROGRESSIVO included, or the mapping yields the default structure.
    ''' </summary>
    Public Function RecuperaEtichetta_InSospeso(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As String) As Etichetta

        Try
            Dim CurrentKey As New Etichetta

            Dim ChiaveNumerica As Integer
            If Not Integer.TryParse((Chiave & "").Trim, ChiaveNumerica) Then Return CurrentKey

            Dim Sql As String = "SELECT * FROM dt_label_sos WHERE CHIAVE='" & ChiaveNumerica & "'"

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                CurrentKey = RiempiStrutturaEtichetta(Righe)
            End While

            'Ritorno il risultato.                
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Lists the pending labels of one document row for a given reference and label kind, using its
    ''' own connection. It returns Nothing on failure, while an empty list simply means there were
    ''' no matches.
    ''' </summary>
    Public Function RecuperaEtichette_InSospeso_DaRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, ByVal TipoEtichetta As TipoEtichetta) As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaEtichette_InSospeso_DaRiferimento(ObjDatabaseAziendale, Nothing, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichette_InSospeso_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, ByVal TipoEtichetta As TipoEtichetta) As System.Collections.ArrayList
        Try

            Return RecuperaEtichette_InSospeso_DaRiferimento(DBdata, Nothing, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' The filter is built step by step: row key, reference kind and label kind are always applied,
    ''' and the header key only when it is positive. Example: header 0, row 55, reference DDTVendita
    ''' and kind PackingList give CHIAVERIGARIFERIMENTO='55' AND TIPORIFERIMENTO=3 AND
    ''' TIPOETICHETTA=32, which matches row 55 under any header.
    ''' </summary>
    Public Function RecuperaEtichette_InSospeso_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, ByVal TipoEtichetta As TipoEtichetta) As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT * FROM dt_label_sos WHERE CHIAVERIGARIFERIMENTO='" & ChiaveRigaRiferimento & "' "
            ' Zero or a negative header key disables this filter, so rows with that row key match
            ' whatever header they belong to.
            If ChiaveTestataRiferimento > 0 Then Sql &= " AND CHIAVETESTATARIFERIMENTO='" & ChiaveTestataRiferimento & "'"
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)
            Sql &= " AND TIPOETICHETTA=" & CInt(TipoEtichetta)

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            ' Each row is mapped on its own. A row that fails to map is still added, as a default
            ' Etichetta, so the list can contain entries with Chiave 0.
            While Righe.MoveNext
                Lista.Add(RiempiStrutturaEtichetta(Righe))
            End While

            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning entry for the lot lookup below.
    ''' </summary>
    Public Function RecuperaEtichette_DaChiaveTestataLotto(ByVal ChiaveTestataLotto As Integer, ByVal TipoRiferimento As TipoRiferimento, ByVal TipoEtichetta As TipoEtichetta) As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaEtichette_DaChiaveTestataLotto(ObjDatabaseAziendale, Nothing, ChiaveTestataLotto, TipoRiferimento, TipoEtichetta)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichette_DaChiaveTestataLotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveTestataLotto As Integer, ByVal TipoRiferimento As TipoRiferimento, ByVal TipoEtichetta As TipoEtichetta) As System.Collections.ArrayList
        Try

            Return RecuperaEtichette_DaChiaveTestataLotto(DBdata, Nothing, ChiaveTestataLotto, TipoRiferimento, TipoEtichetta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Returns the labels of one lot header for a given reference and label kind. Rows whose DITTA
    ''' is NULL, empty or equal to Login.Azienda all qualify, so labels saved without a company are
    ''' visible to every company.
    ''' </summary>
    Public Function RecuperaEtichette_DaChiaveTestataLotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal TipoRiferimento As TipoRiferimento, ByVal TipoEtichetta As TipoEtichetta) As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT * FROM dt_label WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVETESTATALOTTO=" & ChiaveTestataLotto
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)
            Sql &= " AND TIPOETICHETTA=" & CInt(TipoEtichetta)

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                Lista.Add(RiempiStrutturaEtichetta(Righe))
            End While

            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning entry for the lot-and-product lookup.
    ''' </summary>
    Public Function RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(ByVal ChiaveTestataLotto As Integer, ByVal CodiceProdotto As String) As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(ObjDatabaseAziendale, Nothing, ChiaveTestataLotto, CodiceProdotto)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveTestataLotto As Integer, ByVal CodiceProdotto As String) As System.Collections.ArrayList
        Try

            Return RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(DBdata, Nothing, ChiaveTestataLotto, CodiceProdotto)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Lists every label of one lot for one product, whatever its reference kind or label kind. The
    ''' product code is trimmed and bound as an ODBC parameter to the single ?, matched by position
    ''' rather than by the @ name, so " ABC " matches ABC. The DITTA filter is the same as in the
    ''' lot lookup above.
    ''' </summary>
    Public Function RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal CodiceProdotto As String) As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT * FROM dt_label WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVETESTATALOTTO=" & ChiaveTestataLotto
            Sql &= " AND CODICEPRODOTTO=?"
            ' PROGRESSIVO DESC puts the label with the highest print counter first. Ties come in
            ' whatever order the database returns.
            Sql &= "  ORDER BY PROGRESSIVO DESC"

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ObjCommand.Parameters.AddWithValue("@CodiceProdotto", (CodiceProdotto & "").Trim)

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                Lista.Add(RiempiStrutturaEtichetta(Righe))
            End While

            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning entry for the row-reference lookup.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer) As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaEtichette_DaRiferimento(ObjDatabaseAziendale, Nothing, TipoRiferimento, ChiaveRigaRiferimento)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer) As System.Collections.ArrayList
        Try

            Return RecuperaEtichette_DaRiferimento(DBdata, Nothing, TipoRiferimento, ChiaveRigaRiferimento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Lists all dt_label rows attached to one document row of the given reference kind, whatever
    ''' their label kind or header. The row key is quoted as text; the reference kind is numeric.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer) As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT * FROM dt_label WHERE CHIAVERIGARIFERIMENTO='" & ChiaveRigaRiferimento & "' "
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                Lista.Add(RiempiStrutturaEtichetta(Righe))
            End While


            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning entry for the header-reference lookup.
    ''' </summary>
    Public Function RecuperaEtichette_DaTestataRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer) As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaEtichette_DaTestataRiferimento(ObjDatabaseAziendale, Nothing, TipoRiferimento, ChiaveTestataRiferimento)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichette_DaTestataRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer) As System.Collections.ArrayList
        Try

            Return RecuperaEtichette_DaTestataRiferimento(DBdata, Nothing, TipoRiferimento, ChiaveTestataRiferimento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Same as the row lookup but keyed on the document header, so it returns the labels of every
    ''' row of that document.
    ''' </summary>
    Public Function RecuperaEtichette_DaTestataRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
        ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer) As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT * FROM dt_label WHERE CHIAVETESTATARIFERIMENTO='" & ChiaveTestataRiferimento & "' "
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                Lista.Add(RiempiStrutturaEtichetta(Righe))
            End While


            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning entry for the distinct row-key lookup.
    ''' </summary>
    Public Function RecuperaKeyRowRefEtichette_DaTestataRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer) As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaKeyRowRefEtichette_DaTestataRiferimento(ObjDatabaseAziendale, Nothing, TipoRiferimento, ChiaveTestataRiferimento)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaKeyRowRefEtichette_DaTestataRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer) As System.Collections.ArrayList

        Try

            Return RecuperaKeyRowRefEtichette_DaTestataRiferimento(DBdata, Nothing, TipoRiferimento, ChiaveTestataRiferimento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Returns only the distinct row keys that carry labels under one header, not the labels
    ''' themselves. The list holds the raw column values as the provider returns them, so callers
    ''' may need to convert them before comparing with integers.
    ''' </summary>
    Public Function RecuperaKeyRowRefEtichette_DaTestataRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                    ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer) As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT DISTINCT CHIAVERIGARIFERIMENTO FROM dt_label WHERE CHIAVETESTATARIFERIMENTO='" & ChiaveTestataRiferimento & "' "
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                Lista.Add(Righe.Current("CHIAVERIGARIFERIMENTO"))
            End While


            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning variant. Prodotto defaults to empty, which means no product filter.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento_ConTipoEtichetta(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, _
    ByVal TipoEtichetta As TipoEtichetta, Optional ByVal Prodotto As String = "") As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaEtichette_DaRiferimento_ConTipoEtichetta(ObjDatabaseAziendale, Nothing, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, _
                                                                                                                    TipoEtichetta, Prodotto)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction and forwards Prodotto unchanged.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento_ConTipoEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, _
                                                    ByVal TipoEtichetta As TipoEtichetta, Optional ByVal Prodotto As String = "") As System.Collections.ArrayList
        Try

            Return RecuperaEtichette_DaRiferimento_ConTipoEtichetta(DBdata, Nothing, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, _
                                                                    TipoEtichetta, Prodotto)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' The most specific reference lookup. Row key, reference kind and label kind are always
    ''' filtered; the header key only when positive, and the product code only when not empty. The
    ''' product is passed through Utility.ValidateString with CommandExactString before being quoted
    ''' into the text.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento_ConTipoEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                             ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, _
                                                             ByVal TipoEtichetta As TipoEtichetta, Optional ByVal Prodotto As String = "") As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT * FROM dt_label WHERE CHIAVERIGARIFERIMENTO='" & ChiaveRigaRiferimento & "' "
            If ChiaveTestataRiferimento > 0 Then Sql &= " AND CHIAVETESTATARIFERIMENTO='" & ChiaveTestataRiferimento & "'"
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)
            Sql &= " AND TIPOETICHETTA=" & CInt(TipoEtichetta)
            If Prodotto <> "" Then Sql &= " AND CODICEPRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'"

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                Lista.Add(RiempiStrutturaEtichetta(Righe))
            End While


            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning variant of the lot-filtered reference lookup.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento_ConTipoEtichetta_ConChiaveLotto(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, _
    ByVal TipoEtichetta As TipoEtichetta, ByVal ChiaveTestataLotto As Integer, Optional ByVal Prodotto As String = "") As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentMatricola As System.Collections.ArrayList = RecuperaEtichette_DaRiferimento_ConTipoEtichetta_ConChiaveLotto(ObjDatabaseAziendale, Nothing, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, _
                                                                                                                    TipoEtichetta, ChiaveTestataLotto, Prodotto)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentMatricola

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento_ConTipoEtichetta_ConChiaveLotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, _
                                                    ByVal TipoEtichetta As TipoEtichetta, ByVal ChiaveTestataLotto As Integer, Optional ByVal Prodotto As String = "") As System.Collections.ArrayList
        Try

            Return RecuperaEtichette_DaRiferimento_ConTipoEtichetta_ConChiaveLotto(DBdata, Nothing, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, _
                                                                    TipoEtichetta, ChiaveTestataLotto, Prodotto)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Same as the previous lookup plus a lot-header filter that is always applied. A
    ''' ChiaveTestataLotto of 0 therefore matches only labels stored with lot 0, not labels of any
    ''' lot.
    ''' </summary>
    Public Function RecuperaEtichette_DaRiferimento_ConTipoEtichetta_ConChiaveLotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                             ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, _
                                                             ByVal TipoEtichetta As TipoEtichetta, ByVal ChiaveTestataLotto As Integer, Optional ByVal Prodotto As String = "") As System.Collections.ArrayList
        Try

            Dim Lista As New System.Collections.ArrayList

            'Esegue la query.            
            Dim Sql As String = "SELECT * FROM dt_label WHERE CHIAVERIGARIFERIMENTO='" & ChiaveRigaRiferimento & "' "
            If ChiaveTestataRiferimento > 0 Then Sql &= " AND CHIAVETESTATARIFERIMENTO='" & ChiaveTestataRiferimento & "'"
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)
            Sql &= " AND TIPOETICHETTA=" & CInt(TipoEtichetta)
            Sql &= " AND CHIAVETESTATALOTTO=" & ChiaveTestataLotto
            If Prodotto <> "" Then Sql &= " AND CODICEPRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'"

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                Lista.Add(RiempiStrutturaEtichetta(Righe))
            End While


            'Ritorno il risultato.                
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning QR lookup. It returns a default Etichetta on error or when no label
    ''' matches.
    ''' </summary>
    Public Function RecuperaEtichettaQr(ByVal ChiaveQr As String) As Etichetta
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentKey As Etichetta = RecuperaEtichettaQr(ObjDatabaseAziendale, ChiaveQr)
            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            'Ritorno il risultato.
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichettaQr(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveQr As String) As Etichetta
        Try

            Return RecuperaEtichettaQr(DBdata, Nothing, ChiaveQr)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Finds the label bound to a QR key. The key is passed as a parameter, so the text goes in
    ''' unchanged apart from Nothing becoming an empty string. If several rows share the key, the
    ''' last one the database returns is kept; with none, a default structure comes back.
    ''' </summary>
    Public Function RecuperaEtichettaQr(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveQr As String) As Etichetta
        Try

            Dim CurrentKey As New Etichetta

            Dim Sql As String = "SELECT * FROM dt_label WHERE CHIAVEQR=?"

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ObjCommand.Parameters.AddWithValue("@ChiaveQr", ChiaveQr & "")

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                CurrentKey = RiempiStrutturaEtichetta(Righe)
            End While

            'Ritorno il risultato.                
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning variant of the mail lookup. It also closes the connection in Finally, so
    ''' the connection is released even after an error.
    ''' </summary>
    Public Function RecuperaEtichetteQr_DaMail(ByVal Mail As String) As System.Collections.Hashtable
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim Hash As System.Collections.Hashtable = RecuperaEtichetteQr_DaMail(ObjDatabaseAziendale, Nothing, Mail)


            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return Hash

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore

        Finally

            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaEtichetteQr_DaMail(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Mail As String) As System.Collections.Hashtable
        Try

            Return RecuperaEtichetteQr_DaMail(DBdata, Nothing, Mail)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Reads registrations in dt_label_reg by mail address and returns a Hashtable from each
    ''' CHIAVEETICH value to the label it names. Each label is fetched through the one-argument
    ''' RecuperaEtichetta, which opens a separate connection per entry, so the labels are not read
    ''' within DBdataTran. Two registrations for the same label make Hashtable.Add throw on the
    ''' duplicate key, and the whole result becomes Nothing.
    ''' </summary>
    Public Function RecuperaEtichetteQr_DaMail(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Mail As String) As System.Collections.Hashtable
        Try

            Dim Sql As String = "SELECT * FROM dt_label_reg WHERE MAIL=?"

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ObjCommand.Parameters.AddWithValue("@Mail", Mail & "")

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            ' One entry per registration row; an empty table is returned when the mail has no
            ' registrations.
            Dim H As New System.Collections.Hashtable
            While Righe.MoveNext
                ' The key is the raw column value, while the lookup receives its text form. A
                ' registration pointing to a missing label still adds an entry, whose value has
                ' Chiave 0.
                H.Add(Righe.Current("CHIAVEETICH"), RecuperaEtichetta(CStr(Righe.Current("CHIAVEETICH"))))
            End While
            Return H

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Self-contained insert: opens a connection, starts a transaction, runs the worker insert and
    ''' commits only when it returned a positive key. Otherwise it rolls back and the caller gets
    ''' -1.
    ''' </summary>
    Public Function InserisciEtichetta(ByVal TipoEtichetta As TipoEtichetta, ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, ByVal UM As String, ByVal Quantita As Decimal, _
        ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, ByVal ChiaveTestataRiferimento As Integer, ByVal Elemento As String, ByVal Periodo As String, ByVal ChiaveQR As String) As Integer

        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio Transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim ChiaveInserita As Integer = InserisciEtichetta(ObjDatabaseAziendale, Transazione, _
                                           TipoEtichetta, CodiceProdotto, ChiaveTestataLotto, UM, Quantita, TipoRiferimento, ChiaveRigaRiferimento, ChiaveTestataRiferimento, _
                                           Elemento, Periodo, ChiaveQR)

            ' The worker reports failure by value, not by exception, so this check is what
            ' triggers the rollback.
            If ChiaveInserita <= 0 Then Throw New Exception("er_InserisciEtichetta")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return ChiaveInserita

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1 'segnala errore
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one dt_label row and returns its new CHIAVE, or -1 on failure. The key is computed
    ''' inside the INSERT as MAX(CHIAVE)+1. The row is stamped with Login.SessionID in USERINUSE, so
    ''' the follow-up SELECT MAX(CHIAVE) for that session finds it. QUANTITA and QUANTITADISPONIBILE
    ''' both start at the given quantity; STAMPATO starts as 'false', QTAVISUAL and PROGRESSIVO at
    ''' 0. Omitted optional text arguments become empty strings and numbers become 0.
    ''' </summary>
    Public Function InserisciEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                       ByVal TipoEtichetta As TipoEtichetta, ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, Optional ByVal UM As String = "", Optional ByVal Quantita As Decimal = 0, _
        Optional ByVal TipoRiferimento As TipoRiferimento = TipoRiferimento.Nessuno, Optional ByVal ChiaveRigaRiferimento As Integer = 0, Optional ByVal ChiaveTestataRiferimento As Integer = 0, Optional ByVal Elemento As String = "", Optional ByVal Periodo As String = "", Optional ByVal ChiaveQR As String = "") As Integer

        Try

            Dim Sql As String = "INSERT INTO dt_label (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Sql &= "TIPOETICHETTA,CODICEPRODOTTO,CHIAVETESTATALOTTO,UM,QUANTITA,QUANTITADISPONIBILE,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,ELEMENTO,PERIODO,STAMPATO,QTAVISUAL,CHIAVEQR,PROGRESSIVO)"
            ' USERINUSE receives the session id, which the key read-back below relies on. INUSE is
            ' set to 0 and PRGINUSE to empty.
            Sql &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA receives the current company, which is what the DITTA filters in the lot
            ' lookups match.
            Sql &= "'" & Login.Azienda & "','',"
            ' MAX over no rows is NULL, so COALESCE makes the first key 1 when the table is empty.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_label AS NEWK)," & CInt(TipoEtichetta) & ","
            Sql &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= ChiaveTestataLotto & ","
            ' UM is the only value bound as a parameter. It is the first and only ? in the text,
            ' so the single AddWithValue below lines up with it by position.
            Sql &= "?,"
            ' Rounded to 6 decimals and written with a dot. Under a culture with a decimal comma,
            ' 12.3456789 rounds to 12.345679, prints as "12,345679", and becomes 12.345679 in the
            ' SQL literal. The same value is written to both quantity columns.
            Sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= CInt(TipoRiferimento) & ","
            ' The integer reference keys are converted to text for ValidateString and quoted, so
            ' these columns receive string literals.
            Sql &= "'" & Utility.ValidateString(ChiaveRigaRiferimento, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "'" & Utility.ValidateString(ChiaveTestataRiferimento, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "'" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "'" & Utility.ValidateString(Periodo, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            ' The QR key is trimmed before it is stored. STAMPATO is written as the text 'false',
            ' which RiempiStrutturaEtichetta reads back with Boolean.Parse.
            Sql &= "'false',0,'" & Utility.ValidateString((ChiaveQR & "").Trim, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "0)"
            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ObjCommand.Parameters.AddWithValue("@UM", UM & "")
            ' Exactly one affected row is expected; anything else counts as failure and ends in
            ' the -1 return.
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            If Risultato <> 1 Then Throw New Exception("er_InserisciEtichetta")

            Dim ChiaveInserita As Integer = 0

            'Recupero Chiave automatica inserita.
            Sql = "SELECT MAX(CHIAVE) FROM dt_label WHERE USERINUSE='" & Login.SessionID & "'"
            ' Filters by this session's USERINUSE and takes the maximum key, which is the row just
            ' inserted as long as the session has no higher key stamped on another row.
            ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' ExecuteScalar gives Nothing or DBNull when nothing matched. Concatenating with ""
            ' turns either into an empty string, which leaves ChiaveInserita at 0, and the
            ' self-contained overload treats that as failure.
            Dim Chiave As String = ObjCommand.ExecuteScalar & ""
            If Chiave <> "" Then ChiaveInserita = Integer.Parse(Chiave)

            Return ChiaveInserita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Pending-table counterpart of InserisciEtichetta, with the same open, transaction and
    ''' commit-on-positive-key pattern. There is no QR argument, and the worker stores CHIAVEQR as
    ''' an empty string.
    ''' </summary>
    Public Function InserisciEtichetta_InSospeso(ByVal TipoEtichetta As TipoEtichetta, ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, ByVal UM As String, ByVal Quantita As Decimal, _
      ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, ByVal ChiaveTestataRiferimento As Integer, ByVal Elemento As String, ByVal Periodo As String) As Integer

        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio Transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim ChiaveInserita As Integer = InserisciEtichetta_InSospeso(ObjDatabaseAziendale, Transazione, _
                                           TipoEtichetta, CodiceProdotto, ChiaveTestataLotto, UM, Quantita, TipoRiferimento, ChiaveRigaRiferimento, ChiaveTestataRiferimento, _
                                           Elemento, Periodo)

            ' A 0 or -1 from the worker becomes an exception so the transaction is rolled back.
            If ChiaveInserita <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return ChiaveInserita

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1 'segnala errore
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts into dt_label_sos and returns the new key. Unlike the dt_label insert, it reads the
    ''' key first with a separate SELECT MAX(CHIAVE), adds one in code and inserts it quoted.
    ''' USERINUSE stays empty and PROGRESSIVO is not written, so the key is returned from the local
    ''' variable instead of being read back. Example: if the highest pending key is 41, the new row
    ''' gets CHIAVE 42 and 42 is returned.
    ''' </summary>
    Public Function InserisciEtichetta_InSospeso(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                 ByVal TipoEtichetta As TipoEtichetta, ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, ByVal UM As String, ByVal Quantita As Decimal, _
            ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, ByVal ChiaveTestataRiferimento As Integer, ByVal Elemento As String, ByVal Periodo As String) As Integer

        Try

            'Codice dell'etichetta.
            Dim Chiave As Integer = 1
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_label_sos"
            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Codice As String = ObjCommand.ExecuteScalar & ""
            ' No rows or a NULL maximum gives an empty string, which keeps the initial key of 1.
            If Codice <> "" Then Chiave = Integer.Parse(Codice) + 1

            'Costruisce l'espressione Sql.
            Sql = "INSERT INTO dt_label_sos (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            ' The column list has no PROGRESSIVO, so its value in the new row depends on the table
            ' definition.
            Sql &= "TIPOETICHETTA,CODICEPRODOTTO,CHIAVETESTATALOTTO,UM,QUANTITA,QUANTITADISPONIBILE,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,ELEMENTO,PERIODO,STAMPATO,QTAVISUAL,CHIAVEQR) "
            Sql &= "VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Login.Azienda & "','',"
            Sql &= "'" & Utility.ValidateString(Chiave, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= CInt(TipoEtichetta) & ","
            Sql &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= ChiaveTestataLotto & ","
            ' The single ? receives UM from the one positional parameter added below.
            Sql &= "?,"
            Sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= CInt(TipoRiferimento) & ","
            Sql &= "'" & Utility.ValidateString(ChiaveRigaRiferimento, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "'" & Utility.ValidateString(ChiaveTestataRiferimento, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "'" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "'" & Utility.ValidateString(Periodo, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= "'false',0,''"
            Sql &= ")"

            'Esegue la query.
            ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' The only parameter on this command, so it fills the only placeholder.
            ObjCommand.Parameters.AddWithValue("@UM", UM & "")
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            ' Anything other than one inserted row ends in the catch and a -1 return.
            If Risultato <> 1 Then Throw New Exception("er_InserisciEtichetta")

            'Ritorno il risultato.                
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Deletes, in one transaction, all pending labels of a document row for one reference kind,
    ''' whatever their label kind. It returns False after a rollback, and only when the worker
    ''' failed.
    ''' </summary>
    Public Function EliminaEtichette_InSospeso_DaRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer) As Boolean
        'Prepara le connessioni ai database.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()
            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            If EliminaEtichette_InSospeso_DaRiferimento(ObjDatabaseAziendale, Transazione, TipoRiferimento, ChiaveRigaRiferimento) = False Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            'ritorna Vero se va tutto bene
            Return True

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deleting zero rows is not an error: the affected count is ignored and True is returned
    ''' whenever the statement ran. The row key is compared unquoted here; the typed variant below
    ''' quotes it.
    ''' </summary>
    Public Function EliminaEtichette_InSospeso_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer) As Boolean
        Try
            'Elimino la riga dalla tabella temporanea.
            Dim Sql As String = "DELETE FROM dt_label_sos WHERE CHIAVERIGARIFERIMENTO=" & ChiaveRigaRiferimento & " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)
            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transaction-owning variant limited to one label kind; a False from the worker becomes an
    ''' exception and a rollback.
    ''' </summary>
    Public Function EliminaEtichetteTipo_InSospeso_DaRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, ByVal TipoEtichetta As TipoEtichetta) As Boolean
        'Prepara le connessioni ai database.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()
            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim Result As Boolean = EliminaEtichetteTipo_InSospeso_DaRiferimento(ObjDatabaseAziendale, Transazione, TipoRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

            If Result = False Then Throw New Exception("er_EliminaEtichetteTipo_InSospeso_DaRiferimento")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            'ritorna Vero se va tutto bene
            Return Result

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same as the previous delete but limited to one label kind, so labels of other kinds on the
    ''' same row remain. Zero deleted rows still returns True.
    ''' </summary>
    Public Function EliminaEtichetteTipo_InSospeso_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, ByVal TipoEtichetta As TipoEtichetta) As Boolean
        Try
            'Elimino la riga dalla tabella temporanea.
            Dim Sql As String = "DELETE FROM dt_label_sos WHERE CHIAVERIGARIFERIMENTO='" & ChiaveRigaRiferimento & "' AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)
            Sql &= " AND TIPOETICHETTA=" & CInt(TipoEtichetta)
            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one pending label by key on a fresh connection. The worker is given Nothing, so its
    ''' command runs outside any explicit transaction.
    ''' </summary>
    Public Function EliminaEtichetta_InSospeso(ByVal Chiave As Integer) As Boolean
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim Risultato As Boolean = EliminaEtichetta_InSospeso(ObjDatabaseAziendale, Nothing, Chiave)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function EliminaEtichetta_InSospeso(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As Boolean
        Try

            Return EliminaEtichetta_InSospeso(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when no row had that key, so calling it for an already removed label still
    ''' reports success. Only a database error gives False.
    ''' </summary>
    Public Function EliminaEtichetta_InSospeso(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            'cancella l'articolo dalla tabella dt_label_sos
            Dim Sql As String = "DELETE  FROM dt_label_sos WHERE CHIAVE='" & Chiave & "' "
            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ObjCommand.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Changes the quantity of one pending label inside a transaction opened here and returns the
    ''' worker's Boolean.
    ''' </summary>
    Public Function ModificaEtichetta_InSospeso(ByVal Chiave As Integer, ByVal NuovaQuantita As Decimal) As Boolean
        'Prepara le connessioni ai database.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Dim OK As Boolean = False
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            OK = ModificaEtichetta_InSospeso(ObjDatabaseAziendale, Transazione, Chiave, NuovaQuantita)

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return OK

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the new QUANTITA, rounded to 6 decimals with a dot separator, and clears STAMPATO so
    ''' the label counts as not printed. QUANTITADISPONIBILE is left untouched here, unlike
    ''' ModificaEtichetta on dt_label. Exactly one row must match CHIAVE, or False is returned.
    ''' </summary>
    Public Function ModificaEtichetta_InSospeso(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal NuovaQuantita As Decimal) As Boolean
        'modifica la riga nella tabella dt_label_sos
        Try
            Dim Sql As String = "UPDATE dt_label_sos "
            Sql &= " SET STAMPATO='false',"
            Sql &= " QUANTITA = " & Math.Round(NuovaQuantita, 6).ToString.Replace(",", ".")
            Sql &= " WHERE CHIAVE=" & Chiave

            'Esegue la query.
            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            If Risultato <> 1 Then Throw New Exception("er_ModificaEtichetta_InSospeso")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Deletes one label together with everything the worker ties to it, all in one transaction, so
    ''' a failure in any step rolls back the others.
    ''' </summary>
    Public Function EliminaEtichetta(ByVal Chiave As Integer) As Boolean
        'Prepara le connessioni ai database.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            If EliminaEtichetta(ObjDatabaseAziendale, Transazione, Chiave) = False Then Throw New Exception("er_EliminaEtichetta")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return True

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Worker delete with cascade, and the order matters. The label is read first and must exist.
    ''' Then the production-order print flags are cleared, then the queued print documents for the
    ''' label are removed, and only then is the dt_label row deleted, which must be exactly one row.
    ''' Every step runs on DBdata/DBdataTran, so the caller's rollback undoes all of them.
    ''' </summary>
    Public Function EliminaEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' Both helper classes are built from the same login as this instance.
            Dim _FunzioniStampe As New FunzioniStampe(Login)
            Dim _FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
            'Recupera l'etichetta indicata
            Dim ObjEtichetta As Etichetta = RecuperaEtichetta(DBdata, DBdataTran, CStr(Chiave))

            ' A missing label comes back as a default structure with Chiave 0; that is turned into
            ' an error carrying the requested key.
            If ObjEtichetta.Chiave <= 0 Then Throw New Exception("er_RecuperaEtichetta_" & Chiave)
            ' Only production labels with a production-internal reference affect the order.
            ' Deleting one marks both the order's versamenti and the order itself as not printed,
            ' through the False argument; either call failing aborts the whole delete.
            If ObjEtichetta.TipoRiferimento = TipoRiferimento.ProduzioneInterna AndAlso _
                             ObjEtichetta.TipoEtichetta = TipoEtichetta.Produzione Then
                ' A header key of 0 means there is no order to update, so the flags are left
                ' alone.
                If ObjEtichetta.ChiaveTestataRiferimento > 0 Then
                    If Not _FunzioniOrdiniProduzione.ImpostaStatoStampatoVersamentiOrdPrz_DaOrd(DBdata, DBdataTran, ObjEtichetta.ChiaveTestataRiferimento, False) Then Throw New Exception("er_ImpostaStatoStampatoVersamentiOrdPrz_DaOrd_" & ObjEtichetta.ChiaveTestataRiferimento)
                    If Not _FunzioniOrdiniProduzione.ImpostaStatoStampatoOrdPrz(DBdata, DBdataTran, ObjEtichetta.ChiaveTestataRiferimento, False) Then Throw New Exception("er_ImpostaStatoStampatoOrdPrz_" & ObjEtichetta.ChiaveTestataRiferimento)
                End If
            End If

            Dim Esito As Boolean
            ' Print documents queued for this label key. Nothing or an empty list means there is
            ' nothing to remove.
            Dim DocumentiStampa As ArrayList = _FunzioniStampe.RecuperaDocumentiDaStampareDaKEtich(DBdata, DBdataTran, Chiave)
            If (Not DocumentiStampa Is Nothing AndAlso DocumentiStampa.Count > 0) Then
                ' Each removal must succeed; the first failure aborts the loop with an error
                ' naming that document.
                For Each DocDaStampare As FunzioniStampe.DocumentoDaStampare In DocumentiStampa
                    Esito = _FunzioniStampe.EliminaDocumentoDaStampare(DBdata, DBdataTran, DocDaStampare.Chiave)
                    If Not Esito Then Throw New Exception("er_EliminaDocumentoDaStampare_" & DocDaStampare.Chiave)
                Next
            End If
            'Esecuzione query per eliminare l'etichetta
            Dim Sql As String = "DELETE FROM dt_label WHERE CHIAVE=" & Chiave
            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            ' Zero rows or more than one both make the call fail, and the caller rolls back the
            ' earlier steps.
            If Risultato <> 1 Then Throw New Exception("er_EliminaEtichetta")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Updates the quantity and QR key of one label inside a transaction opened here. A False from
    ''' the worker becomes an exception, so the update is rolled back.
    ''' </summary>
    Public Function ModificaEtichetta(ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal ChiaveQR As String) As Boolean
        'Prepara le connessioni ai database.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()
            Dim Ok As Boolean = ModificaEtichetta(ObjDatabaseAziendale, Transazione, Chiave, Quantita, ChiaveQR)
            If Not Ok Then Throw New Exception("er_ModificaEtichetta_" & Chiave)

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return Ok

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For a caller with an open connection but no transaction: it starts and commits its own
    ''' transaction on DBData. The connection must therefore be open and have no transaction already
    ''' pending.
    ''' </summary>
    Public Function ModificaEtichetta(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal ChiaveQR As String) As Boolean
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            Transazione = DBData.BeginTransaction
            Dim Ok As Boolean = ModificaEtichetta(DBData, Transazione, Chiave, Quantita, ChiaveQR)
            If Not Ok Then Throw New Exception("er_ModificaEtichetta_" & Chiave)

            'Commit della transazione.
            Transazione.Commit()

            Return Ok
        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the label's quantity: QUANTITA and QUANTITADISPONIBILE both get the new value, so
    ''' any consumption recorded through AggiornaQuantitaDisponibileEtichetta is reset. It also
    ''' clears STAMPATO, stores the trimmed QR key and stamps PWDATA, PWUTENTE and PWPROGRAMMA.
    ''' Works with or without a transaction; exactly one row must be updated.
    ''' </summary>
    Public Function ModificaEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal ChiaveQR As String) As Boolean
        'Memorizza la data e l'ora corrente.
        Try
            'Esegue la query.
            Dim Sql As String = "UPDATE dt_label"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " STAMPATO='false',"
            Sql &= " CHIAVEQR='" & Utility.ValidateString((ChiaveQR & "").Trim, TelnoVan.TelnoVan.MatchType.CommandExactString) & "',"
            Sql &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= " QUANTITADISPONIBILE=" & Math.Round(Quantita, 6).ToString.Replace(",", ".")
            Sql &= " WHERE CHIAVE=" & Chiave

            Dim ObjComand As System.Data.Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                ObjComand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                ObjComand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            End If

            Dim Esito As Integer = ObjComand.ExecuteNonQuery

            If Esito <> 1 Then Throw New Exception("er_ModificaEtichetta")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks one label as printed in its own transaction; a False from the worker becomes an
    ''' exception and a rollback.
    ''' </summary>
    Public Function StampaEtichetta(ByVal Chiave As Integer) As Boolean
        'Prepara le connessioni ai database.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim Ok As Boolean = StampaEtichetta(ObjDatabaseAziendale, Transazione, Chiave)

            If Not Ok Then Throw New Exception("er_StampaEtichetta")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return Ok

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets STAMPATO to 'true' and adds one to PROGRESSIVO in a single UPDATE, so a counter of 2
    ''' becomes 3. Exactly one row must be updated, otherwise False is returned.
    ''' </summary>
    Public Function StampaEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            'Esegue la query.
            Dim Sql As String = "UPDATE dt_label SET STAMPATO='true',PROGRESSIVO=PROGRESSIVO+1 WHERE CHIAVE=" & Chiave
            Dim ObjComand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim esito As Integer = ObjComand.ExecuteNonQuery

            If esito <> 1 Then Throw New Exception("er_StampaEtichetta")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes all dt_label rows of one document row and reference kind in a transaction opened
    ''' here, and returns the worker's result.
    ''' </summary>
    Public Function EliminaEtichette_DaRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer) As Boolean
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim Ok As Boolean = EliminaEtichette_DaRiferimento(ObjDatabaseAziendale, Transazione, TipoRiferimento, ChiaveRigaRiferimento)


            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return Ok

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unlike EliminaEtichetta, this bulk delete does not clear production flags or queued print
    ''' documents; it only runs the DELETE. Zero matching rows still returns True.
    ''' </summary>
    Public Function EliminaEtichette_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
        ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer) As Boolean
        Try

            'Prepara la stringa SQL.
            Dim Sql As String = "DELETE FROM dt_label WHERE CHIAVERIGARIFERIMENTO=" & ChiaveRigaRiferimento
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)

            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transaction-owning variant limited to one label kind; a False from the worker becomes an
    ''' exception and a rollback.
    ''' </summary>
    Public Function EliminaEtichetteTipo_DaRiferimento(ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, ByVal TipoEtichetta As TipoEtichetta) As Boolean
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim Ok As Boolean = EliminaEtichetteTipo_DaRiferimento(ObjDatabaseAziendale, Transazione, TipoRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

            If Not Ok Then Throw New Exception("er_EliminaEtichetteTipo_DaRiferimento")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return Ok

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same bulk delete limited to one label kind, again with no cascade; deleting no rows still
    ''' counts as success.
    ''' </summary>
    Public Function EliminaEtichetteTipo_DaRiferimento(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, ByVal TipoEtichetta As TipoEtichetta) As Boolean
        Try

            'Prepara la stringa SQL.
            Dim Sql As String = "DELETE  FROM dt_label WHERE CHIAVERIGARIFERIMENTO=" & ChiaveRigaRiferimento
            Sql &= " AND TIPORIFERIMENTO=" & CInt(TipoRiferimento)
            Sql &= " AND TIPOETICHETTA=" & CInt(TipoEtichetta)

            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves one label to another document reference inside a transaction opened here; a False from
    ''' the worker triggers the rollback.
    ''' </summary>
    Public Function ModificaRiferimentiEtichetta(ByVal ChiaveEtichetta As Integer, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, _
        ByVal ChiaveTestataRiferimento As Integer) As Boolean
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim Ok As Boolean = ModificaRiferimentiEtichetta(ObjDatabaseAziendale, Transazione, ChiaveEtichetta, TipoRiferimento, ChiaveRigaRiferimento, ChiaveTestataRiferimento)

            If Not Ok Then Throw New Exception("er_ModificaEtichetta")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return Ok

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the reference kind, row key and header key of a single label and refreshes the
    ''' audit columns. Exactly one row must be updated, otherwise False is returned.
    ''' </summary>
    Public Function ModificaRiferimentiEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                 ByVal ChiaveEtichetta As Integer, ByVal TipoRiferimento As TipoRiferimento, ByVal ChiaveRigaRiferimento As Integer, _
                                                 ByVal ChiaveTestataRiferimento As Integer) As Boolean
        'Memorizza la data e l'ora corrente.
        Try

            'Esegue la query.
            Dim Sql As String = "UPDATE dt_label"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " TIPORIFERIMENTO=" & CInt(TipoRiferimento) & ","
            Sql &= " CHIAVERIGARIFERIMENTO=" & ChiaveRigaRiferimento & ","
            Sql &= " CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
            Sql &= " WHERE CHIAVE=" & ChiaveEtichetta
            Dim ObjComand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim esito As Integer = ObjComand.ExecuteNonQuery

            If esito <> 1 Then Throw New Exception("er_ModificaEtichetta")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Gestione operatori etichette"
    ''' <summary>
    ''' Adds a signed amount to a label's available quantity in its own transaction. It is declared
    ''' without a return type, so it returns an Object holding True or False.
    ''' </summary>
    Public Function AggiornaQuantitaDisponibileEtichetta(ByVal ChiaveEtichetta As Integer, ByVal QuantitaDisponibile As Decimal)
        'Prepara le connessioni ai database.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim OK As Boolean = AggiornaQuantitaDisponibileEtichetta(ObjDatabaseAziendale, Transazione, ChiaveEtichetta, QuantitaDisponibile)

            If OK = False Then Throw New Exception("er_AggiornaQuantitaDisponibileEtichetta")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return True

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Read-modify-write of QUANTITADISPONIBILE. The label is read in the same transaction, the
    ''' argument is added as a delta (negative to consume), and the result is written back rounded
    ''' to 6 decimals. Example: 10 available and an argument of -2.5 give 7.5. There is no lower
    ''' bound, so the value can drop below zero.
    ''' </summary>
    Public Function AggiornaQuantitaDisponibileEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                 ByVal ChiaveEtichetta As Integer, ByVal QuantitaDisponibile As Decimal)
        'Memorizza la data e l'ora corrente.
        Try
            ' The integer key is converted implicitly to the String parameter. The read uses
            ' DBdataTran, so it sees changes already made earlier in this transaction.
            Dim EtichettaOrig As Etichetta = RecuperaEtichetta(DBdata, DBdataTran, ChiaveEtichetta)
            If EtichettaOrig.Chiave <= 0 Then Throw New Exception("er_RecuperaEtichetta")
            Dim DisponibilitaNow As Decimal = EtichettaOrig.QuantitaDisponibile + QuantitaDisponibile
            'Esegue la query.
            Dim Sql As String = "UPDATE dt_label"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " QUANTITADISPONIBILE=" & Math.Round(DisponibilitaNow, 6).ToString.Replace(",", ".")
            Sql &= " WHERE CHIAVE=" & ChiaveEtichetta
            Dim ObjComand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim esito As Integer = ObjComand.ExecuteNonQuery

            If esito <> 1 Then Throw New Exception("er_ModificaEtichetta")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a label as printed after a batch of NumeroEtichette copies: PROGRESSIVO grows by that
    ''' number (4 plus 3 gives 7), and the audit columns are refreshed. It exists only as a
    ''' caller-connection overload. Any positive affected count is accepted, instead of exactly one
    ''' row.
    ''' </summary>
    Public Function SettaEtichetteStampate(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                 ByVal ChiaveEtichetta As Integer, ByVal NumeroEtichette As Integer) As Boolean
        'Memorizza la data e l'ora corrente.
        Try
            'Esegue la query.
            Dim Sql As String = "UPDATE dt_label SET"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " PROGRESSIVO = PROGRESSIVO + " & NumeroEtichette & ","
            Sql &= " STAMPATO='true'"
            Sql &= " WHERE CHIAVE=" & ChiaveEtichetta
            Dim ObjComand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Esito As Integer = ObjComand.ExecuteNonQuery

            If Esito <= 0 Then Throw New Exception("er_SettaEtichetteStampate_" & ChiaveEtichetta)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#End Region

#Region " Anagrafica Etichette "

    ''' <summary>
    ''' One row of the an_etichette master table, describing what a label kind requires.
    ''' </summary>
    Structure AnagraficaEtichetta
        Dim Codice As Integer
        Dim Descrizione As String
        Dim NecessitaProdotto As Boolean
        Dim SoggettoALotto As Boolean
        ''' <summary>
        ''' This field and NecessitaPeriodo are Strings filled from Booleans, so they hold the text
        ''' "True" or "False".
        ''' </summary>
        Dim NecessitaIntestatario As String
        Dim NecessitaPeriodo As String
        Dim Multipla As Boolean
    End Structure

    ''' <summary>
    ''' Maps an an_etichette row. The four flag columns are optional: NULL or blank counts as False,
    ''' and any other text must parse as a Boolean. MULTIPLA has no such guard, so a NULL there
    ''' makes CBool throw and the whole result becomes a default AnagraficaEtichetta with Codice 0.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaEtichetta(ByVal RigheDati As System.Collections.IEnumerator) As AnagraficaEtichetta
        Try

            Dim CurrentKey As New AnagraficaEtichetta

            CurrentKey.Codice = CInt(RigheDati.Current("CODICE"))
            CurrentKey.Descrizione = CStr(RigheDati.Current("DESCRIZIONE"))

            CurrentKey.NecessitaProdotto = False
            ' Appending "" turns a DBNull column into an empty string before Trim.
            If (RigheDati.Current("NECESSITAPRODOTTO") & "").trim <> "" Then CurrentKey.NecessitaProdotto = Boolean.Parse(RigheDati.Current("NECESSITAPRODOTTO"))

            CurrentKey.SoggettoALotto = False
            If (RigheDati.Current("SOGGETTOALOTTO") & "").trim <> "" Then CurrentKey.SoggettoALotto = Boolean.Parse(RigheDati.Current("SOGGETTOALOTTO"))

            ' Assigning False to this String field stores the text "False".
            CurrentKey.NecessitaIntestatario = False
            If (RigheDati.Current("NECESSITAINTESTATARIO") & "").trim <> "" Then CurrentKey.NecessitaIntestatario = Boolean.Parse(RigheDati.Current("NECESSITAINTESTATARIO"))

            CurrentKey.NecessitaPeriodo = False
            If (RigheDati.Current("NECESSITAPERIODO") & "").trim <> "" Then CurrentKey.NecessitaPeriodo = Boolean.Parse(RigheDati.Current("NECESSITAPERIODO"))

            CurrentKey.Multipla = CBool(RigheDati.Current("MULTIPLA"))

            Return CurrentKey

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Connection-owning lookup of a label kind's master data.
    ''' </summary>
    Public Function RecuperaAnagraficaEtichetta(ByVal Codice As Integer) As AnagraficaEtichetta
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim CurrentKey As AnagraficaEtichetta = RecuperaAnagraficaEtichetta(ObjDatabaseAziendale, Codice)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()


            'Ritorno il risultato.
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaAnagraficaEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Codice As Integer) As AnagraficaEtichetta
        Try

            Return RecuperaAnagraficaEtichetta(DBdata, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Reads a label kind by its integer code. No row gives a default structure with Codice 0; a
    ''' duplicated code would return the last row read.
    ''' </summary>
    Public Function RecuperaAnagraficaEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As Integer) As AnagraficaEtichetta
        Try

            Dim CurrentKey As New AnagraficaEtichetta

            Dim Sql As String = "SELECT * FROM an_etichette WHERE CODICE=" & Codice

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                CurrentKey = RiempiStrutturaAnagraficaEtichetta(Righe)
            End While

            'Ritorno il risultato.                
            Return CurrentKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

#End Region

#Region "Funzioni e Strutture per la creazione dello stringa delle etichette"

#Region "Funzioni e strutture per creare la stringa delle etichette del Vettore nel DDT di vendita"
    ''' <summary>
    ''' Builds the carrier barcode for a sales DDT inside a transaction opened here, because the
    ''' worker advances a numbering counter. An empty string from the worker becomes an error, so
    ''' the counter change is rolled back.
    ''' </summary>
    Public Function Etichetta_DDTVEN(ByVal ObjDDTVen As FunzioniDDTVendita.TestataDDTVendita, ByVal HashPAElemento As System.Collections.Hashtable) As String
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim [String] As String = Etichetta_DDTVEN(ObjDatabaseAziendale, Transazione, ObjDDTVen, HashPAElemento)
            If [String] = "" Then Throw New Exception("er_Etichetta_DDTVEN_" & ObjDDTVen.Chiave)

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return [String]

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return "" 'segnala errore
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads its settings from HashPAElemento, takes the next number from the ETICH_DDTVE_VETTORE
    ''' counter, builds the barcode in one of three formats, and then stores the number back with
    ''' SetNextNumber. BARCODEPERSONAL true gives issuer code, two date characters and a 7-digit
    ''' number. Otherwise, one specific company code gets a numeric code with a computed check
    ''' digit. Every other company gets prefix, four date characters, DDT number and a 6-digit
    ''' counter. Any error returns an empty string.
    ''' </summary>
    Public Function Etichetta_DDTVEN(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                     ByVal ObjDDTVen As FunzioniDDTVendita.TestataDDTVendita, ByVal HashPAElemento As System.Collections.Hashtable) As String
        Try
            Dim Prefisso As String = ""
            Dim FilialePartenza As String = ""
            Dim BarCodePErsonalizzato As Boolean = False
            Dim CodCliEmittente As String = ""
            Dim RecEtich As System.Collections.IEnumerator

            ' A Nothing table leaves every setting at its default: empty texts and personalised
            ' barcode off.
            If HashPAElemento IsNot Nothing Then
                RecEtich = HashPAElemento.GetEnumerator

                While RecEtich.MoveNext
                    ' Each recognised key sets one setting; other keys are ignored.
                    Select Case (RecEtich.Current.key & "").trim
                        Case "FILIALEPARTENZA"
                            FilialePartenza = (RecEtich.Current.value & "").Trim
                        Case "CODINIBARCODEVETT"
                            Prefisso = (RecEtich.Current.value & "").Trim
                        Case "BARCODEPERSONAL"
                            ' Assigned without an explicit conversion, so the stored value must be
                            ' a Boolean or text convertible to one. Anything else throws, and the
                            ' call returns an empty string.
                            BarCodePErsonalizzato = RecEtich.Current.value
                        Case "CODCLIEMITTENTE"
                            CodCliEmittente = (RecEtich.Current.value & "").Trim
                    End Select
                End While
            End If

            ' The number is taken before the string is built and saved only afterwards, all within
            ' DBDataTran. A failure in between leaves the counter unchanged once the caller rolls
            ' back.
            Dim Numero As Integer = Utility.GetNextNumber(DBData, DBDataTran, "ETICH_DDTVE_VETTORE", Login.Azienda, True, True, -1, "", "Funzioni Etichette")
            Dim StringaSSCC As String = ""
            Dim CifraControllo As String = ""


            If BarCodePErsonalizzato = True Then
                ' Example: issuer code "1234" is right-padded to "123400", followed by characters
                ' 3 and 4 of the DDT date's text form, then counter 56 as "0000056". PadRight and
                ' PadLeft never truncate, so longer inputs produce a longer code.
                StringaSSCC = CodCliEmittente.PadRight(6, "0") & ObjDDTVen.DataDDT.ToString.Substring(2, 2) & Numero.ToString.PadLeft(7, "0")
            Else
                ' Company-specific format, chosen by an exact comparison with Login.Azienda.
                If Login.Azienda = "TORDELIX" Then
                    ' The branch padded to 3 digits, five zeros, the counter in 7 digits and two
                    ' zeros: 17 characters when both fit. For example, branch "12" and counter 5
                    ' give "012" + "00000" + "0000005" + "00".
                    StringaSSCC = FilialePartenza.ToString.PadLeft(3, "0") & "00000" & Numero.ToString.PadLeft(7, "0") & "00"
                    Dim bit1 As Integer = 0
                    Dim Somma1 As Integer = 0
                    Dim PariSomma1 As Integer = 0
                    Dim CifraControllo1 As Integer = 0

                    'Calcoliamo la prima cifra di controllo del Barcode SSCC
                    For i As Integer = StringaSSCC.Length To 1 Step -1
                        ' Positions are counted from the left starting at 1. Even positions are
                        ' added as they are; odd ones are doubled and reduced by 9 when above 9 (1
                        ' + bit - 10). In the example, the even digit 1 gives 1, and the odd
                        ' digits 2 and 5 give 4 and 1, for a total of 6. Every character must be a
                        ' digit, or the implicit conversion throws.
                        If i Mod 2 = 0 Then
                            PariSomma1 += StringaSSCC.Substring(i - 1, 1)
                        Else
                            bit1 = StringaSSCC.Substring(i - 1, 1) * 2
                            If bit1 > 9 Then bit1 = 1 + bit1 - 10
                            Somma1 += bit1
                        End If
                    Next

                    Somma1 += PariSomma1

                    ' Finds the distance from the sum to the next multiple of 10, which is 0 when
                    ' the sum already is one. A sum of 6 gives check digit 4, which is appended to
                    ' the 17 characters of the example.
                    For c1 As Integer = Somma1 To Somma1 + 10
                        If c1 Mod 10 = 0 Then
                            CifraControllo1 = (c1 - Somma1)
                            Exit For
                        End If
                    Next

                    CifraControllo = CifraControllo1

                    StringaSSCC &= CifraControllo

                Else
                    ' For one specific company code, an empty prefix defaults to "LB"; other
                    ' companies keep whatever prefix was configured.
                    If (Login.Azienda & "").Trim = "0000000001" AndAlso (Prefisso & "").Trim = "" Then
                        Prefisso = "LB"
                    End If

                    ' This format has no check digit: prefix, the first four characters of the DDT
                    ' date text, the DDT number as it is, and the counter padded to 6 digits.
                    StringaSSCC = Prefisso & ObjDDTVen.DataDDT.ToString.Substring(0, 4) & ObjDDTVen.NumeroDDT & Numero.ToString.PadLeft(6, "0")
                End If

            End If

            'Successivamente agg. data e numeratore
            If Not Utility.SetNextNumber(DBData, DBDataTran, "ETICH_DDTVE_VETTORE", Numero, Login.Azienda, -1, "") Then Throw New Exception("er_Utility.SetNextNumber_INVIOCONTA")

            Return StringaSSCC

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "" 'segnala errore
        End Try
    End Function

#End Region

#Region "Funzioni e strutture per creare la stringa delle etichette del Ritiro merce reso"
    ''' <summary>
    ''' Return-pickup barcode built in a transaction opened here, rolled back when the worker
    ''' returns an empty string.
    ''' </summary>
    Public Function Etichetta_RitiroReso(ByVal HashPAElemento As System.Collections.Hashtable) As String
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim [String] As String = Etichetta_RitiroReso(ObjDatabaseAziendale, Transazione, HashPAElemento)
            If [String] = "" Then Throw New Exception("er_Etichetta_RitiroReso")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return [String]

        Catch ex As Exception
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return "" 'segnala errore
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Always uses the branch-based numeric format with a check digit, whatever the company. It
    ''' takes numbers from the same ETICH_DDTVE_VETTORE counter as Etichetta_DDTVEN, so carrier and
    ''' return labels share one sequence. The check digit is computed exactly as in
    ''' Etichetta_DDTVEN.
    ''' </summary>
    Public Function Etichetta_RitiroReso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                         ByVal HashPAElemento As System.Collections.Hashtable) As String
        Try
            Dim Prefisso As String = ""
            Dim FilialePartenza As String = ""

            ' Without a table the branch stays empty and is padded to "000".
            If HashPAElemento IsNot Nothing Then
                Dim RecEtich As System.Collections.IEnumerator = HashPAElemento.GetEnumerator

                While RecEtich.MoveNext
                    Select Case (RecEtich.Current.key & "").trim
                        Case "FILIALEPARTENZA"
                            FilialePartenza = (RecEtich.Current.value & "").Trim
                        Case "CODINIBARCODEVETT"
                            Prefisso = (RecEtich.Current.value & "").Trim
                    End Select
                End While
            End If

            Dim Numero As Integer = Utility.GetNextNumber(DBData, DBDataTran, "ETICH_DDTVE_VETTORE", Login.Azienda, True, True, -1, "", "Funzioni Etichette")
            Dim StringaSSCC As String = ""
            Dim CifraControllo As String = ""

            ' Same 17-character layout as the branch format for DDT labels: a 3-digit branch, five
            ' zeros, a 7-digit counter and two zeros.
            StringaSSCC = FilialePartenza.ToString.PadLeft(3, "0") & "00000" & Numero.ToString.PadLeft(7, "0") & "00"
            Dim bit1 As Integer = 0
            Dim Somma1 As Integer = 0
            Dim PariSomma1 As Integer = 0
            Dim CifraControllo1 As Integer = 0

            'Calcoliamo la prima cifra di controllo del Barcode SSCC
            For i As Integer = StringaSSCC.Length To 1 Step -1
                ' Even positions from the left are added as they are; odd ones are doubled and
                ' reduced by 9 above 9.
                If i Mod 2 = 0 Then
                    PariSomma1 += StringaSSCC.Substring(i - 1, 1)
                Else
                    bit1 = StringaSSCC.Substring(i - 1, 1) * 2
                    If bit1 > 9 Then bit1 = 1 + bit1 - 10
                    Somma1 += bit1
                End If
            Next

            Somma1 += PariSomma1

            ' The check digit is the distance to the next multiple of 10.
            For c1 As Integer = Somma1 To Somma1 + 10
                If c1 Mod 10 = 0 Then
                    CifraControllo1 = (c1 - Somma1)
                    Exit For
                End If
            Next

            CifraControllo = CifraControllo1

            StringaSSCC &= CifraControllo
            'Successivamente agg. data e numeratore
            If Not Utility.SetNextNumber(DBData, DBDataTran, "ETICH_DDTVE_VETTORE", Numero, Login.Azienda, -1, "") Then Throw New Exception("er_Utility.SetNextNumber_INVIOCONTA")

            Return StringaSSCC

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "" 'segnala errore
        End Try
    End Function

#End Region

#Region "Funzioni e strutture per creare la stringa della GIT del pall-list"
    ''' <summary>
    ''' Builds a pallet barcode for a packing list without touching the database: a fixed four-digit
    ''' lead, the packing-list number, the pallet number unpadded and then again padded to two
    ''' digits, plus a check digit. Example: list 15, pallet 3 gives "227215303". The even positions
    ''' 2, 2, 5, 0 sum to 9; the odd positions 2, 7, 1, 3, 3, doubled and reduced, give 23. The
    ''' total is 32, so the check is 8 and the result is "2272153038".
    ''' </summary>
    Public Function Etichetta_GIT_PKLIST(ByVal ObjPackingList As FunzioniPackingList.TestataPackingList, ByVal NumeroPallet As Integer) As String

        Try
            Dim [String] As String = ""
            Dim CifraControllo As String = ""
            [String] = "2272" & ObjPackingList.Numero & NumeroPallet & NumeroPallet.ToString.PadLeft(2, "0")

            Dim bit As Integer = 0
            Dim Somma As Integer = 0
            Dim PariSomma As Integer = 0
            Dim CifraControllo2 As Integer = 0

            'Calcoliamo la seconda cifra di controllo del Barcode SSCC
            For i As Integer = [String].Length To 1 Step -1
                ' Parity is counted from the left, so which digits are doubled depends on the
                ' total length of the string.
                If i Mod 2 = 0 Then
                    PariSomma += [String].Substring(i - 1, 1)
                Else
                    bit = [String].Substring(i - 1, 1) * 2
                    If bit > 9 Then bit = 1 + bit - 10
                    Somma += bit
                End If
            Next

            Somma += PariSomma

            ' The check is 0 when the sum is already a multiple of 10.
            For c2 As Integer = Somma To Somma + 10
                If c2 Mod 10 = 0 Then
                    CifraControllo2 = (c2 - Somma)
                    Exit For
                End If
            Next


            CifraControllo = CifraControllo2

            [String] &= CifraControllo

            Return [String]

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "" 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Chooses the serial layout in CostruisciSSCC: Colli uses a 3-digit progressive, Pallet a 9
    ''' followed by a 2-digit progressive.
    ''' </summary>
    Enum TipoSSCC
        Colli = 0
        Pallet = 1
    End Enum

    ''' <summary>
    ''' Builds an SSCC-style code from configuration and numbers only. The prefix comes from
    ''' PREFISSOSSCC in the GestioneEtichette parameters, with a built-in default when it is missing
    ''' or blank. Next come the packing-list number padded to 4 digits, the serial part chosen by
    ''' TipoSSCC, and a check digit using weights 3 and 1 alternating from the left; "(00)" goes in
    ''' front. Any error, such as a non-digit character, returns an empty string.
    ''' </summary>
    Public Function CostruisciSSCC(ByVal NumPkList As String, ByVal NumProgressivo As Integer, ByVal TipoSSCC As TipoSSCC) As String
        Try
            Dim Parameters As Dictionary(Of String, String) = Utility.GetParameters("GestioneEtichette", "", True)

            Dim PrefissoAzienda As String = ""
            ' ContainsKey is checked first because indexing a Dictionary with a missing key
            ' throws.
            If Parameters.ContainsKey("PREFISSOSSCC") AndAlso Parameters("PREFISSOSSCC") <> "" Then PrefissoAzienda = Parameters("PREFISSOSSCC")

            Dim Sscc As String = ""

            If (PrefissoAzienda & "").Trim <> "" Then
                Sscc = PrefissoAzienda
            Else
                Sscc = "1802772800" 'Codice per EAN SC-1 (SI=836,ES=38565,Nessuno=Prefisso italiano)
            End If

            If TipoSSCC = TipoSSCC.Colli Then
                ' Colli example: list "7" and progressive 5 append "0007005". Padding never
                ' truncates, so list numbers above 9999 or progressives above 999 lengthen the
                ' code.
                Sscc &= NumPkList.ToString.PadLeft(4, "0") & NumProgressivo.ToString.PadLeft(3, "0")
            Else
                ' Pallet example: list "7" and progressive 4 append "0007" + "9" + "04".
                Sscc &= NumPkList.ToString.PadLeft(4, "0") & "9" & NumProgressivo.ToString.PadLeft(2, "0")
            End If
            Dim CriValida As Integer = 0
            Dim Contatore As Integer = 1

            ' Positions 1, 3, 5 and so on count three times; positions 2, 4, 6 and so on count
            ' once. With prefix "12" and "0007005", the digits 1,2,0,0,0,7,0,0,5 give 3+0+0+0+15 =
            ' 18 on odd positions and 2+0+7+0 = 9 on even ones, a total of 27.
            For Each Carattere As String In Sscc
                If Contatore Mod 2 = 0 Then
                    CriValida += (Integer.Parse(Carattere) * 1)
                Else
                    CriValida += (Integer.Parse(Carattere) * 3)
                End If
                Contatore += 1
            Next

            Dim Check As Integer = 0
            ' Finds the smallest non-negative check that brings the sum to a multiple of 10. A sum
            ' of 27 needs 3, giving "(00)1200070053".
            While (CriValida + Check) Mod 10 <> 0
                Check += 1
            End While

            Sscc = "(00)" & Sscc & Check
            Return Sscc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "" 'segnala errore
        End Try

    End Function

#End Region

#End Region

#Region "Funzioni e strutture per gestione delle etichette pallet"
    ''' <summary>
    ''' Action recorded with a pallet label in AZPID. Inserisci and Usa are 1 and 2,
    ''' StampaSenzaInserimento is the only extra value (3), and the other names are aliases of 0, 1
    ''' or 2.
    ''' </summary>
    Enum AzionePalletID
        Nessuna = 0
        Inserisci = 1
        Usa = 2
        Inserimento = Inserisci : NonDefinito = Nessuna : StampaConInserimento = Inserisci : StampaConUtilizzoOggettoEsistente = Usa : StampaSenzaInserimento = 3
        Carica = Inserisci
    End Enum
    ''' <summary>
    ''' In-memory copy of one dt_label_pallet row, filled by RiempiStrutturaLabelPallet. A Chiave of
    ''' 0 marks the default returned when nothing matched or an error occurred.
    ''' </summary>
    Structure LabelPallet
        Dim Chiave As Integer
        Dim Prodotto As String
        ''' <summary>
        ''' Set to 0 on insert when the product is not traced; see InserisciLabelPallet.
        ''' </summary>
        Dim KTestataLotto As Integer
        Dim KRiferimento As Integer
        Dim Seriale As Integer
        Dim Qta As Decimal
        Dim PalletID As String
        Dim MadeIn As String
        Dim Elemento As String
        Dim RagioneSociale As String
        Dim Indirizzo As String
        Dim Localita As String
        Dim Cap As String
        Dim Nazione As String
        Dim PwInUser As String
        ''' <summary>
        ''' The insertion day as an integer in yyyyMMdd form, taken from Date.Now on insert.
        ''' </summary>
        Dim PwInDate As Integer
        Dim ProgrammaOri As String
        Dim AzPID As AzionePalletID
    End Structure

    ''' <summary>
    ''' Maps a dt_label_pallet row by column name; some field names differ from their columns, for
    ''' example RagioneSociale comes from RAGIONE. A NULL or failed conversion logs the error and
    ''' returns a default LabelPallet.
    ''' </summary>
    Private Function RiempiStrutturaLabelPallet(ByVal RigheDati As System.Collections.IEnumerator) As LabelPallet
        Try
            Dim ObjLabelPallet As New LabelPallet
            ObjLabelPallet.Chiave = CInt(RigheDati.Current("CHIAVE"))
            ObjLabelPallet.Prodotto = CStr(RigheDati.Current("CODICEPRODOTTO"))
            ObjLabelPallet.KTestataLotto = CInt(RigheDati.Current("KTESTATALOTTO"))
            ObjLabelPallet.KRiferimento = CInt(RigheDati.Current("KRIFERIMENTO"))
            ObjLabelPallet.Seriale = CInt(RigheDati.Current("SERIALE"))
            ObjLabelPallet.Qta = CDec(RigheDati.Current("QTA"))
            ObjLabelPallet.PalletID = CStr(RigheDati.Current("PALLETID"))
            ObjLabelPallet.MadeIn = CStr(RigheDati.Current("MADEIN"))
            ObjLabelPallet.Elemento = CStr(RigheDati.Current("ELEMENTO"))
            ObjLabelPallet.RagioneSociale = CStr(RigheDati.Current("RAGIONE"))
            ObjLabelPallet.Indirizzo = CStr(RigheDati.Current("INDIRIZZO"))
            ObjLabelPallet.Localita = CStr(RigheDati.Current("LOCALITA"))
            ObjLabelPallet.Cap = CStr(RigheDati.Current("CAP"))
            ObjLabelPallet.Nazione = CStr(RigheDati.Current("NAZIONE"))
            ObjLabelPallet.PwInUser = CStr(RigheDati.Current("PWINUSER"))
            ObjLabelPallet.PwInDate = CInt(RigheDati.Current("PWINDATE"))
            ObjLabelPallet.ProgrammaOri = CStr(RigheDati.Current("PROGRAMMAORI"))
            ObjLabelPallet.AzPID = CInt(RigheDati.Current("AZPID"))

            Return ObjLabelPallet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning pallet-label lookup by key.
    ''' </summary>
    Public Function RecuperaLabelPallet(ByVal Chiave As String) As LabelPallet
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try
            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()
            Dim ObjLabelPallet As LabelPallet = RecuperaLabelPallet(ObjDatabaseAziendale, Chiave)
            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()
            'Ritorno il risultato.
            Return ObjLabelPallet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaLabelPallet(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As String) As LabelPallet
        Try
            Return RecuperaLabelPallet(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Key lookup on dt_label_pallet. A blank or non-numeric key returns a default structure
    ''' without querying, and the parsed integer is placed in the SQL unquoted.
    ''' </summary>
    Public Function RecuperaLabelPallet(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As String) As LabelPallet
        Try
            Dim ObjLabelPallet As New LabelPallet

            Dim ChiaveNumerica As Integer
            If Not Integer.TryParse((Chiave & "").Trim, ChiaveNumerica) Then Return ObjLabelPallet

            Dim Sql As String = "SELECT * FROM dt_label_pallet WHERE CHIAVE=" & ChiaveNumerica

            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)
            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            While Righe.MoveNext
                ObjLabelPallet = RiempiStrutturaLabelPallet(Righe)
            End While

            'Ritorno il risultato.                
            Return ObjLabelPallet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning variant; it returns Nothing on failure and an empty list when the lot has
    ''' no pallet labels.
    ''' </summary>
    Public Function RecuperaLabelPallet_DaChiaveTestataLotto(ByVal ChiaveTestataLotto As Integer) As System.Collections.ArrayList
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Try
            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()
            Dim LabelPallet As System.Collections.ArrayList = RecuperaLabelPallet_DaChiaveTestataLotto(ObjDatabaseAziendale, Nothing, ChiaveTestataLotto)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            'Ritorno il risultato.
            Return LabelPallet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try


    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaLabelPallet_DaChiaveTestataLotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveTestataLotto As Integer) As System.Collections.ArrayList
        Try
            Return RecuperaLabelPallet_DaChiaveTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every pallet label of one lot visible to the current company (DITTA NULL, empty or equal to
    ''' Login.Azienda), in database order. STATO is not checked here, unlike in the serial lookup
    ''' below.
    ''' </summary>
    Public Function RecuperaLabelPallet_DaChiaveTestataLotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveTestataLotto As Integer) As System.Collections.ArrayList
        Try
            Dim ListaLabelPAllet As New System.Collections.ArrayList
            Dim Sql As String = "SELECT * FROM dt_label_pallet WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND KTESTATALOTTO=" & ChiaveTestataLotto
            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim ObjTable As New System.Data.DataTable
            Dim ObjDataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)

            ObjDataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator
            Dim ObjLabelPallet As LabelPallet
            While Righe.MoveNext
                ObjLabelPallet = RiempiStrutturaLabelPallet(Righe)
                ListaLabelPAllet.Add(ObjLabelPallet)
            End While

            'Ritorno il risultato.                
            Return ListaLabelPAllet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning variant of the product, lot and serial lookup.
    ''' </summary>
    Public Function RecuperaLabelPallet_DaLottoSerialeEtichetta(ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, ByVal SerialeEtichetta As Integer) As LabelPallet
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection

        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            Dim objLabelPallet As LabelPallet = RecuperaLabelPallet_DaLottoSerialeEtichetta(ObjDatabaseAziendale, Nothing, CodiceProdotto, ChiaveTestataLotto, SerialeEtichetta)

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            'Ritorno il risultato.
            Return objLabelPallet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant that passes no transaction.
    ''' </summary>
    Public Function RecuperaLabelPallet_DaLottoSerialeEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodiceProdotto As String, _
                                                                ByVal ChiaveTestataLotto As Integer, ByVal SerialeEtichetta As Integer) As LabelPallet
        Try

            Return RecuperaLabelPallet_DaLottoSerialeEtichetta(DBdata, Nothing, CodiceProdotto, ChiaveTestataLotto, SerialeEtichetta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Finds the pallet label for one product, lot and serial. Only rows with an empty or NULL
    ''' STATO and a matching or empty company qualify, and the product is bound to the single ? by
    ''' position. No match returns a default LabelPallet with Chiave 0; if several match, the last
    ''' one read is kept.
    ''' </summary>
    Public Function RecuperaLabelPallet_DaLottoSerialeEtichetta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                ByVal CodiceProdotto As String, ByVal ChiaveTestataLotto As Integer, ByVal SerialeEtichetta As Integer) As LabelPallet
        Try
            Dim ObjLabelPallet As New LabelPallet

            Dim Sql As String = "SELECT * FROM dt_label_pallet WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND KTESTATALOTTO=" & ChiaveTestataLotto
            Sql &= " AND CODICEPRODOTTO=? AND SERIALE=" & SerialeEtichetta & ";"
            Dim ObjCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ObjCommand.Parameters.AddWithValue("@CodiceProdotto", CodiceProdotto & "")

            Dim ObjTable As New System.Data.DataTable
            Dim ObjdataAdapter As New System.Data.Odbc.OdbcDataAdapter(ObjCommand)

            ObjdataAdapter.Fill(ObjTable)

            Dim Righe As System.Collections.IEnumerator = ObjTable.Rows.GetEnumerator

            While Righe.MoveNext
                ObjLabelPallet = RiempiStrutturaLabelPallet(Righe)
            End While

            'Ritorno il risultato.                
            Return ObjLabelPallet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing 'segnala errore
        End Try
    End Function

    ''' <summary>
    ''' Self-contained pallet-label insert: opens a connection and a transaction, commits only for a
    ''' positive key, and otherwise rolls back and returns -1.
    ''' </summary>
    Public Function InserisciLabelPallet(ByVal CodiceProdotto As String, ByVal KTestataLotto As Integer, ByVal KRiferimento As Integer, ByVal Seriale As Integer, ByVal Quantita As Decimal, ByVal PalletId As String, ByVal MadeIn As String, ByVal Elemento As String, ByVal Ragione As String, ByVal Indirizzo As String, ByVal Localita As String, ByVal Cap As String, ByVal Nazione As String, ByVal AzionePID As AzionePalletID, ByVal ProgrammaOrigine As String, ByVal PWUsrIns As String) As Integer
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()
            Dim ChiaveInserita As Integer = InserisciLabelPallet(ObjDatabaseAziendale, Transazione, _
                                           CodiceProdotto, KTestataLotto, KRiferimento, Seriale, Quantita, PalletId, MadeIn, Elemento, Ragione, Indirizzo, Localita, Cap, Nazione, AzionePID, ProgrammaOrigine, PWUsrIns)
            If ChiaveInserita <= 0 Then Throw New Exception("er_InserisciLabelPallet")

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return ChiaveInserita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Return -1 'segnala errore
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one dt_label_pallet row and returns its key. It first asks FunzioniProdotti for the
    ''' product's quality parameters; when Tracciabilita is False the lot key is replaced by 0, so
    ''' untraced products never store a lot. The key is MAX(CHIAVE)+1, computed inside the INSERT (1
    ''' for an empty table), and is read back through this session's USERINUSE, as in
    ''' InserisciEtichetta.
    ''' </summary>
    Public Function InserisciLabelPallet(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal KTestataLotto As Integer, ByVal KRiferimento As Integer, ByVal Seriale As Integer, ByVal Quantita As Decimal, ByVal PalletId As String, ByVal MadeIn As String, ByVal Elemento As String, ByVal Ragione As String, ByVal Indirizzo As String, ByVal Localita As String, ByVal Cap As String, ByVal Nazione As String, ByVal AzionePID As AzionePalletID, ByVal ProgrammaOrigine As String, ByVal PWUsrIns As String) As Integer
        Try
            Dim FunzioniProd As New FunzioniProdotti(Login)
            ' This lookup is called without the caller's connection or transaction.
            If FunzioniProd.RecuperaParametriControlloQualitaDaCodiceProdotto(CodiceProdotto).Tracciabilita = False Then KTestataLotto = 0

            'Prepara la stringa SQL.
            Dim Sql As String = "INSERT INTO dt_label_pallet (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Sql &= "CODICEPRODOTTO,KTESTATALOTTO,KRIFERIMENTO,SERIALE,QTA,PALLETID,MADEIN,ELEMENTO,RAGIONE,INDIRIZZO,LOCALITA,CAP,NAZIONE,PWINUSER,PWINDATE,PROGRAMMAORI,AZPID)"
            Sql &= " VALUES(0,'" & Login.SessionID & "',''," 'Inuse
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "'," 'Pwdata,Pwutente,Pwprogramma
            Sql &= "'" & Login.Azienda & "','',"   'Ditta,Stato
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_label_pallet AS NEWK),"   'Chiave
            Sql &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'Codice Prodotto
            Sql &= KTestataLotto & ","  'Chiave testata Lotto
            Sql &= KRiferimento & "," 'Chiave Riferimento
            Sql &= Seriale & "," 'Seriale
            ' Uses the same 6-decimal rounding and comma-to-dot conversion as the label inserts.
            Sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & "," 'Qta
            Sql &= "'" & Utility.ValidateString(PalletId, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'PALLETID
            Sql &= "'" & Utility.ValidateString(MadeIn, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'MADEIN
            Sql &= "'" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'ELEMENTO
            Sql &= "'" & Utility.ValidateString(Ragione, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'RAGIONE
            Sql &= "'" & Utility.ValidateString(Indirizzo, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'INDIRIZZO
            Sql &= "'" & Utility.ValidateString(Localita, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'LOCALITA
            Sql &= "'" & Utility.ValidateString(Cap, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'CAP
            Sql &= "'" & Utility.ValidateString(Nazione, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'NAZIONE
            Sql &= "'" & Utility.ValidateString(PWUsrIns, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'," 'PWUSERINS
            ' PWINDATE is the current date in yyyyMMdd form, taken from the clock of the machine
            ' running this code.
            Sql &= Date.Now.ToString("yyyyMMdd") & ",'" & Utility.ValidateString(ProgrammaOrigine, TelnoVan.TelnoVan.MatchType.CommandExactString) & "'" & "," 'PWINDATE - PROGRAMMAORI
            ' The enum is appended directly to the text and read back with CInt in
            ' RiempiStrutturaLabelPallet.
            Sql &= AzionePID & ")" 'AZIONEPID
            Dim ObjCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Risultato As Integer = ObjCommand.ExecuteNonQuery

            If Risultato <> 1 Then Throw New Exception("er_InserisciLabelPallet")

            Dim ChiaveInserita As Integer = 0

            'Recupero Chiave automatica inserita.
            Sql = "SELECT MAX(CHIAVE) FROM dt_label_pallet WHERE USERINUSE='" & Login.SessionID & "'"
            ' Reads back the highest key stamped with this session's USERINUSE, which is the row
            ' just inserted as long as the session owns no higher key.
            ObjCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' No matching row gives an empty string and a ChiaveInserita of 0, which the outer
            ' overload treats as failure.
            Dim Chiave As String = ObjCommand.ExecuteScalar & ""
            If Chiave <> "" Then ChiaveInserita = Integer.Parse(Chiave)

            Return ChiaveInserita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1 'segnala errore
        End Try
    End Function
#End Region

#Region "Funzioni per la Gestione dei PalletID Generati dal modulo"

    ''' <summary>
    ''' Computes the next pallet ID for a warehouse in a transaction opened here. An empty string
    ''' from the worker is committed and returned as is; only an exception triggers the rollback.
    ''' </summary>
    Public Function CalcolaContatorePalletID(ByVal Magazzino As String) As String
        'Prepara la connessione al database aziendale.
        Dim ObjDatabaseAziendale As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            'Apertura connessione database aziendale.
            ObjDatabaseAziendale.ConnectionString = Login.DBAziendaString
            ObjDatabaseAziendale.Open()

            'Inizio transazione.
            Transazione = ObjDatabaseAziendale.BeginTransaction()

            Dim StringaRitorno As String = CalcolaContatorePalletID(ObjDatabaseAziendale, Transazione, Magazzino)

            'Commit della transazione.
            Transazione.Commit()

            'Chiusura connessione database aziendale.
            ObjDatabaseAziendale.Close()

            Return StringaRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then
                'Rollback della transazione.
                Transazione.Rollback()
            End If
            Return "" 'segnala errore
        Finally
            If ObjDatabaseAziendale.State <> ConnectionState.Closed Then
                'Chiusura connessione database aziendale.
                ObjDatabaseAziendale.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks for a counter configuration under DOC and PALLETID_&lt;warehouse&gt; first, and falls
    ''' back to the generic DOC and PALLETID when none is found or the list is empty. For example,
    ''' warehouse "M1" is searched as PALLETID_M1. The chosen configuration then produces the ID
    ''' through calcolaNumDoc_Contatore on the same connection and transaction. Any error returns an
    ''' empty string.
    ''' </summary>
    Public Function CalcolaContatorePalletID(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Magazzino As String) As String
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim StringaRitorno As String = ""
            Dim ArrayCodici As System.Collections.ArrayList = Nothing

            'array di codici compilato dalla funzione
            'Cerco se Magazzino ha un suo contatore PactCod Authorization=DOC PactPro=PALLETID_<codice mag>
            ArrayCodici = FunzioniPW.recuperaConfCodici(DBdata, DBdataTran, "DOC", "PALLETID_" & Magazzino, Nothing)
            'Se non lo trovo prendo il generico
            If ArrayCodici Is Nothing OrElse (ArrayCodici IsNot Nothing AndAlso ArrayCodici.Count = 0) Then ArrayCodici = FunzioniPW.recuperaConfCodici(DBdata, DBdataTran, "DOC", "PALLETID", Nothing)

            'se ho trovato un match faccio calcolo
            StringaRitorno = FunzioniPW.calcolaNumDoc_Contatore(DBdata, DBdataTran, ArrayCodici, 0, False)
            Return StringaRitorno
        Catch ex As Exception
            'Ignora
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

#End Region

End Class
