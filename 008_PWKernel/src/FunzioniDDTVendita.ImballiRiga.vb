' Reads and writes the packaging rows stored in dt_ddtven_rows_imb for sales DDT rows, as part of
' the FunzioniDDTVendita class. Each read comes in three overloads. One opens its own connection
' from Login.DBAziendaString, one takes an open connection and passes no transaction, and one runs
' the query, optionally inside a given transaction, turning each result row into an ImballoRigaDDT
' through RiempiStrutturaImballoRigaDDT. Write wrappers open a transactional connection plus a
' separate reading connection, call the inner overload, and commit only on a positive result,
' rolling back otherwise. A packaging group is stored as one header row plus one row per
' component, all sharing a CHIAVEIMBALLO taken as the current maximum plus one, and every method
' logs its own exceptions with Utility.LogRecord and signals failure through Nothing, False or -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

#Region "Variabili Private della Classe"

#End Region

#Region "Imballi Riga DDT"

#Region "Gestione Imballi"

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new ImballoRigaDDT, so the caller
    ''' must have advanced it with MoveNext first. Columns are read by name through the row's
    ''' default indexer and converted on assignment. A value that cannot be converted, such as a
    ''' NULL in a numeric column, ends in the Catch and yields Nothing instead of a partly filled
    ''' object.
    ''' </summary>
    Private Function RiempiStrutturaImballoRigaDDT(ByVal RigheDati As System.Collections.IEnumerator) As ImballoRigaDDT

        Try

            Dim RitornoImballoRigaDDT As New ImballoRigaDDT

            RitornoImballoRigaDDT.Chiave = RigheDati.Current("CHIAVE")
            RitornoImballoRigaDDT.ChiaveRigaDDT = RigheDati.Current("CHIAVERIGADDT")
            RitornoImballoRigaDDT.ChiaveDDT = RigheDati.Current("CHIAVEDDT")
            RitornoImballoRigaDDT.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
            RitornoImballoRigaDDT.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            RitornoImballoRigaDDT.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            RitornoImballoRigaDDT.Magazzino = RigheDati.Current("MAGAZZINO")
            RitornoImballoRigaDDT.UM = RigheDati.Current("UM")
            RitornoImballoRigaDDT.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            RitornoImballoRigaDDT.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            RitornoImballoRigaDDT.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")
            ' The code is concatenated with an empty string and trimmed so that NULL or
            ' space-padded values still match; anything other than V or S, including an empty
            ' code, maps to NonGestito.
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").Trim
                Case "V"
                    RitornoImballoRigaDDT.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    RitornoImballoRigaDDT.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    RitornoImballoRigaDDT.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    RitornoImballoRigaDDT.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            RitornoImballoRigaDDT.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").Trim
                Case "E"
                    RitornoImballoRigaDDT.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    RitornoImballoRigaDDT.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    RitornoImballoRigaDDT.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    RitornoImballoRigaDDT.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select
            RitornoImballoRigaDDT.ChiaveMovimentoCollegato = RigheDati.Current("CHIAVEMOVIMENTOCOLLEGATO")

            Return RitornoImballoRigaDDT

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Callers that add the result to a list add this Nothing as an element, so list
            ' results can contain Nothing entries.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens a dedicated connection, delegates to the full overload with no transaction and closes
    ''' the connection again; the Finally also closes it when an exception left it open.
    ''' </summary>
    Public Function RecuperaImballiRigaDDT(ByVal ChiaveRiga As Integer) As ArrayList

        Dim DBdata As New OdbcConnection

        Try

            'imposto la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro il database
            DBdata.Open()

            Dim Ritorno As ArrayList
            Dim DBDataTran As OdbcTransaction

            ' A Nothing transaction makes the full overload build its command without a
            ' transaction.
            DBDataTran = Nothing

            Ritorno = RecuperaImballiRigaDDT(DBdata, DBDataTran, ChiaveRiga)

            'Chiudo il database
            DBdata.Close()

            Return Ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure, while a row with no packaging yields an empty ArrayList, so
            ' callers can tell the two apart.
            Return Nothing

        Finally

            'Verifico se il database è aperto, nel caso lo chiudo
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection is left
    ''' open for the caller to close.
    ''' </summary>
    Public Function RecuperaImballiRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList

        Try

            Return (RecuperaImballiRigaDDT(DBdata, Nothing, ChiaveRiga))

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns every packaging row of one DDT row, header and component rows of every group, as
    ''' ImballoRigaDDT items. ChiaveRiga is an Integer, so concatenating it into the SQL text yields
    ''' a plain numeric filter.
    ''' </summary>
    Public Function RecuperaImballiRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList

        Try

            Dim Ritorno As New ArrayList
            Dim Condizione As String
            Dim Righe As DataTable
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim RigheDati As IEnumerator

            Condizione = "SELECT * FROM dt_ddtven_rows_imb WHERE CHIAVERIGADDT=" & ChiaveRiga
            ' Ordering by CHIAVEIMBALLO then CHIAVE keeps the rows of each group together, ordered
            ' by their own key.
            Condizione = Condizione & " ORDER BY CHIAVEIMBALLO,CHIAVE"

            ' ADO.NET requires a command run on a connection with a pending transaction to carry
            ' that transaction, so the command is enlisted whenever one is supplied.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Condizione, DBdata)
            Else
                Comando = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            Adattatore = New OdbcDataAdapter(Comando)
            Righe = New DataTable
            ' Fill uses the already open connection, leaves it open and loads the whole result
            ' before the loop walks it.
            Adattatore.Fill(Righe)

            RigheDati = Righe.Rows.GetEnumerator

            Do While RigheDati.MoveNext

                Ritorno.Add(RiempiStrutturaImballoRigaDDT(RigheDati))

            Loop

            Return Ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Loads the single packaging row whose own CHIAVE equals the given key, using a dedicated
    ''' connection that is always closed on exit.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaDDT(ByVal ChiaveImballo As Integer) As ImballoRigaDDT

        Dim DBdata As New OdbcConnection

        Try

            'imposto la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro il database
            DBdata.Open()

            Dim Ritorno As ImballoRigaDDT
            Dim DBDataTran As OdbcTransaction

            DBDataTran = Nothing

            Ritorno = RecuperaComponenteImballoRigaDDT(DBdata, DBDataTran, ChiaveImballo)

            'Chiudo il database
            DBdata.Close()

            Return Ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            'Verifico se il database è aperto, nel caso lo chiudo
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function

    ''' <summary>
    ''' For callers holding an open connection without a transaction.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As ImballoRigaDDT

        Try

            Return (RecuperaComponenteImballoRigaDDT(DBdata, Nothing, ChiaveImballo))


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Filters on the row key CHIAVE, not on the group key. If no row matches, the loop never runs
    ''' and the freshly created, unfilled ImballoRigaDDT is returned rather than Nothing; if several
    ''' rows matched, the last one read would be returned.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As ImballoRigaDDT

        Try

            Dim Ritorno As New ImballoRigaDDT
            Dim Condizione As String
            Dim Righe As DataTable
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim RigheDati As IEnumerator

            Condizione = "SELECT * FROM dt_ddtven_rows_imb WHERE CHIAVE=" & ChiaveImballo
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Condizione, DBdata)
            Else
                Comando = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            Adattatore = New OdbcDataAdapter(Comando)
            Righe = New DataTable
            Adattatore.Fill(Righe)

            RigheDati = Righe.Rows.GetEnumerator

            Do While RigheDati.MoveNext

                Ritorno = RiempiStrutturaImballoRigaDDT(RigheDati)

            Loop

            Return Ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Loads every row of one packaging group, identified by its shared CHIAVEIMBALLO, using a
    ''' dedicated connection.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaDDT(ByVal ChiaveImballo As Integer) As ArrayList

        Dim DBdata As New OdbcConnection

        Try

            'imposto la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro il database
            DBdata.Open()

            Dim Ritorno As ArrayList
            Dim DBDataTran As OdbcTransaction

            DBDataTran = Nothing

            Ritorno = RecuperaListaComponentiImballoRigaDDT(DBdata, DBDataTran, ChiaveImballo)

            'Chiudo il database
            DBdata.Close()

            Return Ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            'Verifico se il database è aperto, nel caso lo chiudo
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function

    ''' <summary>
    ''' For callers holding an open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As ArrayList

        Try

            Return (RecuperaListaComponentiImballoRigaDDT(DBdata, Nothing, ChiaveImballo))

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the header row and all component rows of one group, since they all carry the same
    ''' CHIAVEIMBALLO; the header is the row with an empty CodiceComponente, as written by
    ''' InserisciGruppoImballiRigaDDT.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As ArrayList

        Try

            Dim Ritorno As New ArrayList
            Dim Condizione As String
            Dim Righe As DataTable
            Dim Comando As OdbcCommand
            Dim Adattatore As OdbcDataAdapter
            Dim RigheDati As IEnumerator

            Condizione = "SELECT * FROM dt_ddtven_rows_imb WHERE CHIAVEIMBALLO=" & ChiaveImballo
            ' All rows share CHIAVEIMBALLO here, so the order is effectively by CHIAVE.
            Condizione = Condizione & " ORDER BY CHIAVEIMBALLO,CHIAVE"

            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Condizione, DBdata)
            Else
                Comando = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            Adattatore = New OdbcDataAdapter(Comando)
            Righe = New DataTable
            Adattatore.Fill(Righe)

            RigheDati = Righe.Rows.GetEnumerator

            Do While RigheDati.MoveNext

                Ritorno.Add(RiempiStrutturaImballoRigaDDT(RigheDati))

            Loop

            Return Ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

#Region "Ricalcolo gruppo imballi"

    ''' <summary>
    ''' Runs the packaging recalculation for one DDT row as a single transaction. Writes go through
    ''' DBdata and DBdataTran, while dbDataRead is a second connection used for reads outside that
    ''' transaction.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaDDT(ByVal ChiaveRigaDDT As Integer, ByVal AggiornaRigaDDT As Boolean, ByVal AggiornaDDT As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try

            'imposto la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro il database
            DBdata.Open()

            ' The transaction starts before the inner call so that the key lookup and all inserts
            ' are committed or rolled back together.
            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' The inner overload never throws, it returns False, so the failure is turned into an
            ' exception here to reach the rollback in the Catch.
            If Not Me.RicalcolaGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT, AggiornaRigaDDT, AggiornaDDT) Then Throw New Exception("er_RicalcolaGruppoImballiRigaDDT")

            DBdataTran.Commit()

            'Chiudo il database
            DBdata.Close()
            dbDataRead.Close()

            'ritorno
            Return True

        Catch ex As Exception

            ' DBdataTran stays Nothing when Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Verifico se il database è aperto, nel caso lo chiudo
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()

        End Try

    End Function

    ''' <summary>
    ''' Picks a packaging group for a DDT row from the product's packaging list and inserts it for
    ''' the whole row quantity. Product packagings are read through dbDataRead, while the DDT row
    ''' and the inserts go through the transaction. Returns True also when no suitable packaging
    ''' exists, in which case nothing is written.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaDDT(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer, ByVal AggiornaRigaDDT As Boolean, Optional ByVal AggiornaDDT As Boolean = False) As Boolean

        Try

            Dim FunzioniP As New FunzioniProdotti(Login)
            Dim FunzioniA As New FunzioniAnagrafiche(Login)
            Dim FunzioniM As New FunzioniMagazzino(Login)
            Dim RigaDDT As RigaDDT
            Dim QuantitaRidistribuire As Decimal
            Dim ImballiProdotto As ArrayList
            Dim ImballoProdotto As FunzioniProdotti.ImballoProdotto
            Dim InseritoImballo As Boolean

            'recupero i dati della riga
            RigaDDT = Me.RecuperaRigaDDTVendita(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A non-positive Chiave means the DDT row was not found or could not be read.
            If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

            'recupero la quantità
            QuantitaRidistribuire = RigaDDT.Quantita
            InseritoImballo = False

            'recupero la lista degli imballi
            ImballiProdotto = FunzioniP.RecuperaImballiProdotto(dbDataRead, RigaDDT.Prodotto, RigaDDT.CodiceIntestatario, False)

            For Each ImballoProdotto In ImballiProdotto

                ' Only packagings usable for sales (PerVendita, PerVenditaProduz or PerAll) that
                ' reference a non-empty group code qualify; the first one in list order wins
                ' because of the Exit For.
                If (ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita OrElse ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz OrElse ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll) AndAlso (ImballoProdotto.GruppoImballo & "").Trim <> "" Then

                    'se trovo un gruppo imballi lo inserisco
                    Dim ChiaveImballoEsterno As Integer
                    ' The whole row quantity is assigned to the group, 0 means no forced package
                    ' count, and the last argument always passes True for aggFlagStampato.
                    ChiaveImballoEsterno = Me.InserisciGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, RigaDDT.Chiave, RigaDDT.ChiaveDDT, ImballoProdotto.GruppoImballo, QuantitaRidistribuire, 0, RigaDDT.NumeroDDT, RigaDDT.DataDDT, RigaDDT.CodiceIntestatario, AggiornaRigaDDT, AggiornaDDT, True)
                    If ChiaveImballoEsterno <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaDDT")
                    InseritoImballo = True
                    Exit For

                End If

            Next


            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "Inserimento imballi"

    ''' <summary>
    ''' Transactional wrapper around the full overload: returns the new group key, or -1 after
    ''' rolling back every insert and update if any step failed.
    ''' </summary>
    Public Function InserisciGruppoImballiRigaDDT(ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal CodiceIntestatario As String, ByVal AggiornaRigaDDT As Boolean, ByVal AggiornaDDT As Boolean, ByVal aggFlagStampato As Boolean) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try

            'imposto la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro il database
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim ChiaveImballoTestata As Integer
            ChiaveImballoTestata = Me.InserisciGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, NumeroDDT, DataDDT, CodiceIntestatario, AggiornaRigaDDT, AggiornaDDT, aggFlagStampato)
            ' The inner overload reports failure with -1 instead of throwing, so it is turned into
            ' an exception here to reach the rollback.
            If ChiaveImballoTestata <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaDDT")
            DBdataTran.Commit()

            'Chiudo il database
            DBdata.Close()
            dbDataRead.Close()

            'ritorno
            Return ChiaveImballoTestata

        Catch ex As Exception

            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally

            'Verifico se il database è aperto, nel caso lo chiudo
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()

        End Try

    End Function

    ''' <summary>
    ''' Writes one packaging group for a DDT row. It reserves a new group key, inserts a header row
    ''' describing the whole group, then one row per component defined for the group, and finally,
    ''' when requested, refreshes the package count of the DDT row and the DDT header. All writes
    ''' share DBdata and DBdataTran, so the caller can commit or discard them together.
    ''' </summary>
    Public Function InserisciGruppoImballiRigaDDT(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveDDT As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal CodiceIntestatario As String, ByVal AggiornaRigaDDT As Boolean, ByVal AggiornaDDT As Boolean, ByVal aggFlagStampato As Boolean) As Integer

        Try

            Dim FunzioniA As New FunzioniAnagrafiche(Login)
            Dim ChiaveImballoTestata As Integer
            Dim CondizioneSql As String
            Dim ComandoSql As OdbcCommand
            Dim sPrec As String
            Dim GruppoImballi As FunzioniAnagrafiche.GruppoImballi
            Dim QuantitaImballi, CapacitaResidua As Decimal
            Dim ComponentiGruppo As ArrayList

            'incremento gli imballi
            ChiaveImballoTestata = 1
            ' Group keys start at 1 on an empty table, otherwise they are the highest existing
            ' CHIAVEIMBALLO plus one, for example 41 becomes 42; the lookup runs inside the
            ' transaction.
            CondizioneSql = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ddtven_rows_imb"
            ComandoSql = New OdbcCommand(CondizioneSql, DBdata, DBdataTran)
            ' MAX on an empty table returns NULL, and concatenating it with an empty string gives
            ' an empty string, which the next line treats as no previous key.
            sPrec = ComandoSql.ExecuteScalar & ""
            If sPrec.Trim <> "" Then ChiaveImballoTestata = Integer.Parse(sPrec) + 1

            'recupero il gruppo imballi
            GruppoImballi = FunzioniA.RecuperaGruppoImballi(dbDataRead, CodiceGruppoImballi)
            ' An empty group code means the group was not found.
            If (GruppoImballi.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")

            'calcolo la quantità di imballi
            QuantitaImballi = Math.Ceiling(QuantitaAssegnata / GruppoImballi.Capacita)
            ' The ceiling above gives the package count: 25 units with group capacity 10 give 2.5,
            ' hence 3. A positive ForzaQuantitaGruppoImballi replaces it, while 0 keeps the
            ' computed value.
            If ForzaQuantitaGruppoImballi > 0 Then QuantitaImballi = ForzaQuantitaGruppoImballi

            'Inserisco la riga del gruppo imballi 
            Dim ChiaveDettaglioImballoTestata As Integer
            ' Header row: empty component code, the package count as quantity, the group capacity,
            ' and neutral unloading mode, rounding multiple and component type. Its own key is
            ' only checked, not returned.
            ChiaveDettaglioImballoTestata = Me.InserisciImballoRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, ChiaveImballoTestata, GruppoImballi.Codice, "", QuantitaImballi, GruppoImballi.Capacita, QuantitaAssegnata, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito, NumeroDDT, DataDDT, CodiceIntestatario)
            If ChiaveDettaglioImballoTestata <= 0 Then Throw New Exception("er_InserisciImballoRigaDDT_Dati")

            'recupero i componenti del gruppo imballi
            ComponentiGruppo = FunzioniA.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, GruppoImballi.Codice)

            For Each ComponenteGruppoImballi As FunzioniAnagrafiche.ComponenteGruppoImballi In ComponentiGruppo

                'calcolo la capacità del gruppo imballi
                CapacitaResidua = QuantitaAssegnata / ComponenteGruppoImballi.CapacitaComponente
                ' The component count is the assigned quantity divided by the component capacity,
                ' then raised to the next multiple when MultiploArrotondamento is positive. For 25
                ' units, capacity 10 and multiple 2: 2.5 Mod 2 is 0.5, so Truncate(2.5 / 2) * 2 +
                ' 2 gives 4. An exact multiple such as 4 stays 4, and without a multiple a
                ' fractional 2.5 is kept as is.
                If ComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                    If CapacitaResidua Mod ComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                        CapacitaResidua = (Math.Truncate(CapacitaResidua / ComponenteGruppoImballi.MultiploArrotondamento) * ComponenteGruppoImballi.MultiploArrotondamento) + ComponenteGruppoImballi.MultiploArrotondamento
                    Else
                        CapacitaResidua = (Math.Truncate(CapacitaResidua / ComponenteGruppoImballi.MultiploArrotondamento) * ComponenteGruppoImballi.MultiploArrotondamento)
                    End If
                End If

                ' With a forced package count, an outer component whose capacity equals the group
                ' capacity takes exactly that count: forced 5 with both capacities 10 gives 5
                ' instead of 2.5. Other components keep the computed quantity.
                If ForzaQuantitaGruppoImballi > 0 Then
                    If GruppoImballi.Capacita = ComponenteGruppoImballi.CapacitaComponente AndAlso ComponenteGruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
                        CapacitaResidua = QuantitaImballi
                    End If
                End If

                'inserisco il componente
                If Me.InserisciImballoRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, ChiaveImballoTestata, GruppoImballi.Codice, ComponenteGruppoImballi.Componente, CapacitaResidua, ComponenteGruppoImballi.CapacitaComponente, QuantitaAssegnata, ComponenteGruppoImballi.ScaricoComponente, ComponenteGruppoImballi.MultiploArrotondamento, ComponenteGruppoImballi.TipoComponente, NumeroDDT, DataDDT, CodiceIntestatario) <= 0 Then Throw New Exception("er_InserisciImballoRigaDDT_Dati")

            Next

            'aggiorno la riga dell'ordine
            If AggiornaRigaDDT Then If Not Me.AggiornaColliRigaDDTVendita(DBdata, DBdataTran, ChiaveRigaDDT) Then Throw New Exception("er_AggiornaColliRigaDDTVendita")

            'aggiorno la testata del documento
            If AggiornaDDT Then If Not Me.AggiornaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, True, aggFlagStampato) Then Throw New Exception("er_AggiornaTestataDDTVendita")

            ' The returned value is the shared group key, not the CHIAVE of the header row; the
            ' requested refreshes of the DDT row and header have already run in the same
            ' transaction.
            Return ChiaveImballoTestata

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' -1 tells the wrapper to roll back; inserts already made in the transaction are not
            ' undone here.
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Adds a single component row to the existing group identified by ChiaveGruppoImballi, in its
    ''' own transaction with a separate reading connection, returning the new key or -1.
    ''' </summary>
    Public Function InserisciComponenteImballoRigaDDT(ByVal ChiaveGruppoImballi As Integer, ByVal CodiceComponente As String, ByVal QuantitaComponenteImb As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try

            'imposto la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString

            'Apro il database
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim ChiaveComponenteImballo As Integer = Me.InserisciComponenteImballoRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveGruppoImballi, CodiceComponente, QuantitaComponenteImb, ScaricoComponente, TipoComponente)
            ' As in the other wrappers, a non-positive key from the inner overload becomes an
            ' exception so that the Catch rolls back.
            If ChiaveComponenteImballo <= 0 Then Throw New Exception("er_InserisciComponenteImballoRigaDDT")
            DBdataTran.Commit()

            'Chiudo il database
            DBdata.Close()
            dbDataRead.Close()

            'ritorno
            Return ChiaveComponenteImballo

        Catch ex As Exception

            ' The rollback discards whatever the inner overload had written before it failed.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally

            'Verifico se il database è aperto, nel caso lo chiudo
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()

        End Try

    End Function


#End Region

#End Region


End Class
