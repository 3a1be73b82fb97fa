' Loads complaint records (Reclamo) from the company database through ODBC by reading the
' vl_reclami view, and RiempiStrutturaReclamo maps each row field by field. Most lookups come in
' three overloads: one opens and closes its own connection from Login.DBAziendaString, one borrows
' an open connection, and one also takes a transaction. The first two delegate to the third and
' pass Nothing for the transaction. The constructor decides, once per instance, whether queries
' add a DITTA filter, using either an explicit comma-separated list or the USADITTA parameter
' cached per company in a shared dictionary. The query methods log failures through
' Utility.LogRecord and return Nothing or stResult.ERRORE instead of throwing; only the row mapper
' rethrows.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniReclami
    ''' <summary>
    ''' Session data: gives the company code (Azienda) used as the filter value and cache key, the
    ''' connection string for the self-opening overloads, and the user name written with each logged
    ''' error.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Built from Login in the constructor; used here only to read the USADITTA parameter and to
    ''' log exceptions.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Restituisce True se si utilizza il nuovo schema che prevede la presenza del riferimento alla ditta negli elementi censibili
    ''' </summary>
    Public ReadOnly Property UsaDittaNuovo As Boolean
        Get
            ' True exactly when no company list was loaded, so an empty or missing USADITTA value
            ' turns on the DITTA filter in every query below. A non-empty list turns that filter
            ' off for all companies, whether they are listed or not.
            Return (ElencoUsaDitte.Count = 0)
        End Get
    End Property
    ''' <summary>
    ''' Elenco delle ditte per le quali è attivo lo schema con LE_ANAGRAFICHE
    ''' UsaDittaValue può contenere un comma separated values di valori, oppure se è Nothing caricherà il parametro da db.<br/>
    ''' N.B.: Nella gestione reclami all'avvio recupera il parametro dal db. Questa funzionalità, quindi, non viene inizializzata mai con UsaDittaValue = Nothing.
    ''' </summary>
    Public ReadOnly ElencoUsaDitte As List(Of String)
    ''' <summary>
    ''' Shared by all instances and keyed by Login.Azienda. The first instance built without an
    ''' explicit value reads the parameter once, and later instances for the same company reuse the
    ''' string. An empty result is cached too, so a company with no parameter is not queried again.
    ''' </summary>
    Private Shared ReadOnly ParamUSADITTA As New Dictionary(Of String, String)
    Public Sub New(ByVal LoginValue As StrutturaLogin, Optional ByVal UsaDittaValue As String = Nothing)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ElencoUsaDitte = New List(Of String)
        ' An explicit value wins over the database: Nothing means read the parameter, while ""
        ' leaves the list empty (UsaDittaNuovo True) and touches neither the database nor the
        ' cache.
        If (UsaDittaValue IsNot Nothing) Then
            If (UsaDittaValue.IsNotEmpty) Then
                ' Split does not trim, so "01, 02" gives "01" and " 02", and the Contains check in
                ' AbilitaAperturaDoc would then miss company "02".
                ElencoUsaDitte = New List(Of String)(UsaDittaValue.Split(","c))
            End If
        Else
            Dim s As String = ""
            If (Not ParamUSADITTA.TryGetValue(Login.Azienda, s)) Then
                ' The If operator turns a Nothing result into "", so s is never Nothing when
                ' IsNotEmpty and Split run below.
                s = If(Utility.GetParameter("USADITTA", Nothing, "GestioneReclami", True), "")
                ParamUSADITTA(Login.Azienda) = s
            End If

            If (s.IsNotEmpty) Then
                ElencoUsaDitte = New List(Of String)(s.Split(","c))
            End If
        End If
    End Sub

    Public ReadOnly Property AbilitaAperturaDoc As Boolean
        Get
            ' Example: with list {"01","02"}, Azienda "02" gives True and Azienda "03" gives
            ' False; with an empty list (new schema) it is True for every company.
            Return UsaDittaNuovo OrElse ElencoUsaDitte.Contains(Login.Azienda)
        End Get
    End Property

    ''' <summary>
    ''' Reads only the row the enumerator is currently on, so the caller must already have called
    ''' MoveNext and received True; this method never moves the enumerator. Each column name used
    ''' here must exist in the rows passed in, or the item lookup throws.
    ''' </summary>
    Public Function RiempiStrutturaReclamo(ByVal RigheDati As IEnumerator(Of DataRow)) As Reclamo
        Try
            Dim ReclamoLett As Reclamo = Nothing
            With ReclamoLett
                .Chiave = RigheDati.Current.Item("CHIAVE")
                .NumeroReclamo = RigheDati.Current.Item("NUMERORECLAMO")
                .DataReclamo = RigheDati.Current.Item("DATARECLAMO")
                .TipologiaReclamo = RigheDati.Current.Item("TIPOLOGIARECLAMO")
                .Elemento = RigheDati.Current.Item("ELEMENTO")
                .CodiceProdotto = RigheDati.Current.Item("CODICEPRODOTTO")
                .StatoReclamo = RigheDati.Current.Item("STATORECLAMO")
                .QuantitaReclamo = RigheDati.Current.Item("QUANTITARECLAMO")
                .SegnalazioneCliente = RigheDati.Current.Item("SEGNALAZIONECLIENTE")
                .ChiaveDDT = RigheDati.Current.Item("CHIAVEDDT")
                .ChiaveRigaDDT = RigheDati.Current.Item("CHIAVERIGADDT")
                .KFatturaOri = RigheDati.Current.Item("KFATTORI")
                .KRigaFattOri = RigheDati.Current.Item("KRIGAFATTORI")
                .ChiaveLotto = RigheDati.Current.Item("CHIAVELOTTO")
                .NumeroLotto = RigheDati.Current.Item("NUMEROLOTTO")
                .DataLotto = RigheDati.Current.Item("DATALOTTO")
                .DataCreazione = RigheDati.Current.Item("DATACREAZIONE")
                .UserCreazione = RigheDati.Current.Item("USERCREAZIONE")
                .InviatoAS400 = RigheDati.Current.Item("INVIATOAS400")
                .QtaRicevuta = RigheDati.Current.Item("QTARIC")
                .ColliRicevuti = RigheDati.Current.Item("COLLIRIC")
                .DataRicezione = RigheDati.Current.Item("DATARIC")
                .DescAnalisi = RigheDati.Current.Item("DESCANALISI")
                .DataAnalisi = RigheDati.Current.Item("DATAANALISI")
                .UserAnalisi = RigheDati.Current.Item("USERANALISI")
                .EsitoReclamo = RigheDati.Current.Item("ESITO")
                .CodiceCausa = RigheDati.Current.Item("CODICECAUSA")
                .DettaglioCausa = RigheDati.Current.Item("DETTAGLIOCAUSA")
                .Responsabilita = RigheDati.Current.Item("RESPONSABILITA")
                .Archiviato = RigheDati.Current.Item("ARCHIVIATO")
                .StatoChiusura = RigheDati.Current.Item("STATOCHIUSURA")
                .NotaChiusura = RigheDati.Current.Item("NOTACHIUSURA")
                .DataChiusura = RigheDati.Current.Item("DATACHIUSURA")
                .UserChiusura = RigheDati.Current.Item("USERCHIUSURA")
                .CategoriaDifetto = RigheDati.Current.Item("CATEGORIADIFETTO")
                .Motivo = RigheDati.Current.Item("MOTIVO")
                .QtaDifettosi = RigheDati.Current.Item("QTADIFETTOSI")
                .KOrdineSost = RigheDati.Current.Item("KORDINESOST")
                .KFattura = RigheDati.Current.Item("KFATTURA")
                .Garanzia = RigheDati.Current.Item("GARANZIA")
                .NumAzCorr = RigheDati.Current.Item("NUMAZCORR")
                .DataAzCorr = RigheDati.Current.Item("DATAAZCORR")
                .TipoRitiro = RigheDati.Current.Item("TIPORITIRO")
                .CodiceRitiro = RigheDati.Current.Item("CODICERITIRO")
                .DataRitiro = RigheDati.Current.Item("DATARITIRO")
                .DittaOrigine = RigheDati.Current.Item("DITTAORIGINE")
                .Casistica = RigheDati.Current.Item("CASISTICA")
                .TipoInstallazione = RigheDati.Current.Item("TIPOINSTALL")
                .KReclamoPadre = RigheDati.Current.Item("KRECLAMOPADRE")
                .TipoAnalisi = RigheDati.Current.Item("TIPOANALISI")
                .MagazzinoDestComponenti = RigheDati.Current.Item("MAGADESTCOMPONENTI")
                .UserAccettazione = RigheDati.Current.Item("USERACCETTAZ")
                ' DATAACCETTAZ is the only column checked for DBNull; when it is null,
                ' DataAccettazione is left at its default instead of being assigned.
                If (RigheDati.Current.Item("DATAACCETTAZ") IsNot DBNull.Value) Then
                    .DataAccettazione = RigheDati.Current.Item("DATAACCETTAZ")
                End If
                .OreAnalisi = RigheDati.Current.Item("OREANALISI")
                .RotazioneManuale = RigheDati.Current.Item("ROTAZIONEMANUALE")
                .CollegamentoOffline = RigheDati.Current.Item("COLLEGAMENTOOFFLINE")
                .Riprogrammazione = RigheDati.Current.Item("RIPROGRAMMAZIONE")
                .Allarme = RigheDati.Current.Item("ALLARME")
                .Funzionamento = RigheDati.Current.Item("FUNZIONAMENTO")
                .TestAnalisi = RigheDati.Current.Item("TESTANALISI")
                .Commento = RigheDati.Current.Item("COMMENTO")
                .NumeroReclamoCliente = RigheDati.Current.Item("NRECLAMOCLIE")
                .AbilitaStampaEtichettaACliente = RigheDati.Current.Item("VISETICHCLIE")
                .NotaMagazzino = RigheDati.Current.Item("NOTAMAGAZZINO")
                ' DDT collegato di Reso
                .NumDDTColl = RigheDati.Current.Item("NUMERODDT")
                .DataDDTColl = RigheDati.Current.Item("DATADDT")
                .QtaDDTColl = RigheDati.Current.Item("QTADDT")
                .KOrdineColl = RigheDati.Current.Item("CHIAVEORDINE")
                .KRigaOrdineColl = RigheDati.Current.Item("CHIAVERIGAORDINE")
                .NumOrdineColl = RigheDati.Current.Item("NUMEROORDINE")
                .DataOrdineColl = RigheDati.Current.Item("DATAORDINE")
                .DescOrdineColl = RigheDati.Current.Item("DESCORDINE")
                .IDEsternoOrdineColl = RigheDati.Current.Item("IDESTERNO")
                ' Fattura collegata (di un reclamo di Cliente)
                .NumeroFatturaOri = RigheDati.Current.Item("NUMEROFATTURA")
                .DataFatturaOri = RigheDati.Current.Item("DATAFATTURA")
            End With
            Return ReclamoLett
        Catch ex As Exception
            ' Any mapping failure is logged and then passed on to the caller, so a bad row is
            ' never returned as an empty record.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload: owns the connection from open to close, and returns Nothing either
    ''' on error or when no row matches.
    ''' </summary>
    Public Function RecuperaReclamo(ByVal Chiave As Integer) As Reclamo
        Dim AzDati As New OdbcConnection
        Try
            AzDati.ConnectionString = Me.Login.DBAziendaString
            AzDati.Open()
            ' Passing Nothing as the transaction makes the inner overload build the command
            ' without one.
            RecuperaReclamo = RecuperaReclamo(AzDati, Nothing, Chiave)
            AzDati.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaReclamo = Nothing
        Finally
            ' Covers the path where an exception skipped the Close in the Try; the state check
            ' avoids closing twice.
            If AzDati.State <> ConnectionState.Closed Then AzDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Borrowing overload: the caller must pass an open connection and remains responsible for
    ''' closing it.
    ''' </summary>
    Public Function RecuperaReclamo(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Reclamo
        Try
            RecuperaReclamo = RecuperaReclamo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaReclamo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core lookup by key. Both wrappers end here, and it may run inside the caller's transaction.
    ''' </summary>
    Public Function RecuperaReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Reclamo
        Try
            Dim Command As OdbcCommand = Nothing
            Dim Retrieve_Reclamo As Reclamo = Nothing

            ' Only rows whose STATO is null or empty are ever returned, in all the queries of this
            ' class.
            Dim Selezione As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='')"

            ' Under the new schema, a row is visible when it has no company (DITTA null or empty)
            ' or belongs to the logged-in company.
            If UsaDittaNuovo Then
                Selezione += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            ' Chiave is an Integer, so the concatenation yields only digits, for example " AND
            ' CHIAVE=125".
            Selezione += " AND CHIAVE=" & Chiave
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Selezione, DBdata)
            Else
                Command = New OdbcCommand(Selezione, DBdata, DBdataTran)
            End If
            ' The ? placeholder is bound to this parameter; a Nothing Azienda is sent as "", which
            ' matches only rows with an empty DITTA.
            If UsaDittaNuovo Then Command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim odbcDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim dsdati As DataTable = New DataTable()
            odbcDataAdapter.Fill(dsdati)

            Dim righe As IEnumerator = dsdati.Rows.GetEnumerator()
            ' Each row found overwrites the previous result, so with several matches the last row
            ' wins. With no match the result stays Nothing, the same value returned on error.
            While righe.MoveNext()
                Retrieve_Reclamo = RiempiStrutturaReclamo(CType(righe, IEnumerator(Of DataRow)))
            End While

            Return Retrieve_Reclamo

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Recupera un reclamo da db partendo dal NumeroReclamo
    ''' </summary>
    Public Function RecuperaReclamoDaNumero(ByVal NumeroReclamo As String) As Reclamo
        ' Same connection handling as RecuperaReclamo(Chiave), but the lookup is by complaint
        ' number.
        Dim AzDati As New OdbcConnection
        Try
            AzDati.ConnectionString = Me.Login.DBAziendaString
            AzDati.Open()
            RecuperaReclamoDaNumero = RecuperaReclamoDaNumero(AzDati, Nothing, NumeroReclamo)
            AzDati.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaReclamoDaNumero = Nothing
        Finally
            If AzDati.State <> ConnectionState.Closed Then AzDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera un reclamo da db partendo dal NumeroReclamo
    ''' </summary>
    Public Function RecuperaReclamoDaNumero(ByRef DBdata As OdbcConnection, ByVal NumeroReclamo As String) As Reclamo
        Try
            ' The caller's open connection is used as is and is not closed here.
            RecuperaReclamoDaNumero = RecuperaReclamoDaNumero(DBdata, Nothing, NumeroReclamo)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaReclamoDaNumero = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un reclamo da db partendo dal NumeroReclamo
    ''' </summary>
    Public Function RecuperaReclamoDaNumero(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroReclamo As String) As Reclamo
        Try
            Dim Command As OdbcCommand = Nothing
            Dim Retrieve_Reclamo As Reclamo = Nothing

            ' Same visibility rules as the lookup by key: STATO empty, plus the optional DITTA
            ' filter.
            Dim Selezione As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='') "

            If UsaDittaNuovo Then
                Selezione += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            ' The number is a string, so it is bound as a parameter instead of being concatenated
            ' into the text.
            Selezione += " AND NUMERORECLAMO=?"
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Selezione, DBdata)
            Else
                Command = New OdbcCommand(Selezione, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, so DITTA must be added before NUMERORECLAMO
            ' to match their order in the query text. When the DITTA filter is off, NUMERORECLAMO
            ' is the only parameter.
            If UsaDittaNuovo Then Command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Command.Parameters.AddWithValue("NUMERORECLAMO", If(NumeroReclamo, ""))
            Dim odbcDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim dsdati As DataTable = New DataTable()
            odbcDataAdapter.Fill(dsdati)

            Dim righe As IEnumerator = dsdati.Rows.GetEnumerator()
            While righe.MoveNext()
                Retrieve_Reclamo = RiempiStrutturaReclamo(CType(righe, IEnumerator(Of DataRow)))
            End While

            ' With duplicate numbers the last row read is returned, as in the lookup by key.
            Return Retrieve_Reclamo

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica se ci sono reclamisti figli per il reclamo selezionato
    ''' </summary>
    ''' <param name="Kreclamo"> Chiave del reclamo da cercare </param>
    ''' <param name="IncludiPadre">Se True verifica anche il reclamoPadre </param>
    Public Function VerificaPresenzaReclamiFigli(ByVal Kreclamo As Integer, Optional ByVal IncludiPadre As Boolean = False) As stResult
        ' There is no Close inside the Try here; the Finally alone releases the connection, and
        ' ERRORE is returned if opening or the count fails.
        Dim AzDati As New OdbcConnection
        Try
            AzDati.ConnectionString = Me.Login.DBAziendaString
            AzDati.Open()
            VerificaPresenzaReclamiFigli = VerificaPresenzaReclamiFigli(AzDati, Nothing, Kreclamo, IncludiPadre)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            VerificaPresenzaReclamiFigli = stResult.ERRORE
        Finally
            If AzDati.State <> ConnectionState.Closed Then AzDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Verifica se ci sono reclamisti figli per il reclamo selezionato
    ''' </summary>
    ''' <param name="Kreclamo"> Chiave del reclamo da cercare </param>
    ''' <param name="IncludiPadre"> Se True verifica anche il reclamoPadre </param>
    Public Function VerificaPresenzaReclamiFigli(ByRef DBdata As OdbcConnection, ByVal Kreclamo As Integer, Optional ByVal IncludiPadre As Boolean = False) As stResult
        Try
            ' The caller keeps ownership of the open connection.
            VerificaPresenzaReclamiFigli = VerificaPresenzaReclamiFigli(DBdata, Nothing, Kreclamo, IncludiPadre)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            VerificaPresenzaReclamiFigli = stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' Verifica se ci sono reclamisti figli per il reclamo selezionato
    ''' </summary>
    Public Function VerificaPresenzaReclamiFigli(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreclamo As Integer, Optional ByVal IncludiPadre As Boolean = False) As stResult
        Try
            '-- Costruisco select
            Dim Selezione As String = "SELECT COUNT(*) FROM vl_reclami WHERE (STATO IS NULL OR STATO='') "

            If UsaDittaNuovo Then
                Selezione += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            ' A child is any visible row whose KRECLAMOPADRE equals the given key.
            Selezione += " AND KRECLAMOPADRE=" & Kreclamo
            ' Example: parent 10 has KRECLAMOPADRE 10 and child 11 has KRECLAMOPADRE 10. With
            ' IncludiPadre False the count is 1 (TROVATO); if only the parent existed it would be
            ' 0 (NONTROVATO); with IncludiPadre True the parent alone is enough for TROVATO.
            If Not IncludiPadre Then Selezione += " AND CHIAVE<>" & Kreclamo

            ' Unlike the other queries, this one always uses the three-argument constructor and
            ' passes DBdataTran even when it is Nothing.
            Dim Command_ContaReclami As New OdbcCommand(Selezione, DBdata, DBdataTran)
            If UsaDittaNuovo Then Command_ContaReclami.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' ExecuteScalar returns the count as an Object, and the comparison with 0 is resolved
            ' at run time.
            If Command_ContaReclami.ExecuteScalar() > 0 Then
                Return stResult.TROVATO
            Else
                Return stResult.NONTROVATO
            End If

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' The result is set through the function name, so ERRORE is what the caller receives
            ' after the error is logged.
            VerificaPresenzaReclamiFigli = stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' restituisce la lista dei reclami figli del reclamo selezionato
    ''' </summary>
    Public Function RecuperaListaReclamiDaKPadre(ByVal Kreclamo As Integer, Optional ByVal IncludiPadre As Boolean = False) As ArrayList
        ' Returns Nothing on connection or query error, and an empty list when the parent has no
        ' visible children.
        Dim AzDati As New OdbcConnection
        Try
            AzDati.ConnectionString = Me.Login.DBAziendaString
            AzDati.Open()
            RecuperaListaReclamiDaKPadre = RecuperaListaReclamiDaKPadre(AzDati, Nothing, Kreclamo, IncludiPadre)
            AzDati.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaReclamiDaKPadre = Nothing
        Finally
            If AzDati.State <> ConnectionState.Closed Then AzDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' restituisce la lista dei reclami figli del reclamo selezionato
    ''' </summary>
    Public Function RecuperaListaReclamiDaKPadre(ByRef DBdata As OdbcConnection, ByVal Kreclamo As Integer, Optional ByVal IncludiPadre As Boolean = False) As ArrayList
        Try
            ' Connection ownership stays with the caller.
            RecuperaListaReclamiDaKPadre = RecuperaListaReclamiDaKPadre(DBdata, Nothing, Kreclamo, IncludiPadre)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaReclamiDaKPadre = Nothing
        End Try
    End Function

    ''' <summary>
    ''' restituisce la lista dei reclami figli del reclamo selezionato
    ''' </summary>
    Public Function RecuperaListaReclamiDaKPadre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreclamo As Integer, Optional ByVal IncludiPadre As Boolean = False) As ArrayList
        Try
            Dim Command As OdbcCommand = Nothing
            ' The list is created before the query runs, so zero rows yield an empty ArrayList
            ' rather than Nothing.
            RecuperaListaReclamiDaKPadre = New ArrayList

            Dim Selezione As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='') "

            If UsaDittaNuovo Then
                Selezione += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            Selezione += " AND KRECLAMOPADRE=" & Kreclamo
            ' Same self-exclusion rule as VerificaPresenzaReclamiFigli: without IncludiPadre, the
            ' row whose CHIAVE equals Kreclamo is left out.
            If Not IncludiPadre Then Selezione += " AND CHIAVE<>" & Kreclamo

            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Selezione, DBdata)
            Else
                Command = New OdbcCommand(Selezione, DBdata, DBdataTran)
            End If
            If UsaDittaNuovo Then Command.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim odbcDataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim dsdati As DataTable = New DataTable()
            ' The whole result is loaded into memory before mapping, and each element added below
            ' is a Reclamo.
            odbcDataAdapter.Fill(dsdati)

            Dim righe As IEnumerator = dsdati.Rows.GetEnumerator()
            While righe.MoveNext()
                ' When RiempiStrutturaReclamo fails on a row, the error reaches the Catch below
                ' and the whole list is Nothing, so its count equals the number of rows read.
                RecuperaListaReclamiDaKPadre.Add(RiempiStrutturaReclamo(CType(righe, IEnumerator(Of DataRow))))
            End While
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaReclamiDaKPadre = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco delle chiavi dei reclami legati al DDT Fornitore (da flussoRSA02)
    ''' </summary>
    ''' <param name="KReclamoEsclusa">Chiave reclamo da escludere dalla ricerca (IE reclamo aperto dalla quale parte la ricerca)</param>
    Public Function RecuperaListaChiaviReclamiDaDDTFor(ByVal ChiaveDDTFor As Integer, Optional KReclamoEsclusa As Integer = 0) As ArrayList
        ' Opens its own connection and delegates with a Nothing transaction; Nothing is returned
        ' on any error.
        Dim AzDati As New OdbcConnection
        Try
            AzDati.ConnectionString = Me.Login.DBAziendaString
            AzDati.Open()
            ' KReclamoEsclusa is passed through unchanged, so its default of 0 reaches the inner
            ' overload as is.
            RecuperaListaChiaviReclamiDaDDTFor = RecuperaListaChiaviReclamiDaDDTFor(AzDati, Nothing, ChiaveDDTFor, KReclamoEsclusa)
            AzDati.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaChiaviReclamiDaDDTFor = Nothing
        Finally
            If AzDati.State <> ConnectionState.Closed Then AzDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco delle chiavi dei reclami legati al DDT Fornitore (da flussoRSA02)
    ''' </summary>
    ''' <param name="KReclamoEsclusa">Chiave reclamo da escludere dalla ricerca (IE reclamo aperto dalla quale parte la ricerca)</param>
    Public Function RecuperaListaChiaviReclamiDaDDTFor(ByRef DBdata As OdbcConnection, ByVal ChiaveDDTFor As Integer, Optional KReclamoEsclusa As Integer = 0) As ArrayList
        Try
            ' Uses the caller's open connection without a transaction and leaves closing it to the
            ' caller.
            RecuperaListaChiaviReclamiDaDDTFor = RecuperaListaChiaviReclamiDaDDTFor(DBdata, Nothing, ChiaveDDTFor, KReclamoEsclusa)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaChiaviReclamiDaDDTFor = Nothing
        End Try
    End Function
End Class
