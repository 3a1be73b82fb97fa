' Loads sales-offer headers from the dt_offven_head table over ODBC, and checks whether an offer
' number is already in use. Each query comes in overloads: one opens its own connection from
' Login.DBAziendaString, one takes the caller's open connection, and one also takes a transaction.
' The outer overloads delegate inward. Rows are mapped to TestataOffertaVendita by
' RiempiStrutturaTestataOffertaVendita. Failures are logged with Login.Utente through
' Utility.LogRecord and returned as Nothing or False, never rethrown.
Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Session data shared by every method: DBAziendaString opens connections, Azienda fills the
    ''' DITTA filters, and Utente tags logged errors.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Login must be assigned before Utility, because Utility is built from it; LoginValue is
    ''' converted from Object to StrutturaLogin at run time.
    ''' </summary>
    Sub New(ByVal LoginValue As Object)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext. Any conversion error (unparsable boolean, bad cast) is logged and the whole header
    ''' comes back as Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataOffertaVendita(ByVal RigheDati As IEnumerator) As TestataOffertaVendita
        Try
            Dim TestataOffertaVenditaRecuperata As New TestataOffertaVendita

            TestataOffertaVenditaRecuperata.Chiave = RigheDati.Current("CHIAVE")
            TestataOffertaVenditaRecuperata.NumeroProgetto = RigheDati.Current("NUMEROPROGETTO")
            TestataOffertaVenditaRecuperata.NumeroOfferta = RigheDati.Current("NUMEROOFFERTA")
            TestataOffertaVenditaRecuperata.RevisioneOfferta = RigheDati.Current("REVISIONE")
            TestataOffertaVenditaRecuperata.DataOfferta = RigheDati.Current("DATAOFFERTA")
            TestataOffertaVenditaRecuperata.IntestatarioOriginale = RigheDati.Current("INTESTATARIO")
            TestataOffertaVenditaRecuperata.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            TestataOffertaVenditaRecuperata.Valuta = RigheDati.Current("VALUTA")

            TestataOffertaVenditaRecuperata.UserCreazione = RigheDati.Current("USERCREAZIONE")
            TestataOffertaVenditaRecuperata.DataCreazione = RigheDati.Current("DATACREAZIONE")

            TestataOffertaVenditaRecuperata.Stampato = False
            ' Concatenating with "" turns DBNull into an empty string so the blank test works;
            ' non-blank text must be "True" or "False" (any case) or Boolean.Parse throws.
            If (RigheDati.Current("STAMPATO") & "").trim <> "" Then
                TestataOffertaVenditaRecuperata.Stampato = Boolean.Parse(RigheDati.Current("STAMPATO") & "")
            End If

            ' The send-state code is trimmed and upper-cased before conversion, so " s " and "S"
            ' map the same way.
            TestataOffertaVenditaRecuperata.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (RigheDati.Current("INVIATO") & "").ToString.Trim.ToUpper)
            TestataOffertaVenditaRecuperata.TotaleOfferta = RigheDati.Current("TOTALEOFFERTA")
            TestataOffertaVenditaRecuperata.TotaleOffertaVA = RigheDati.Current("TOTALEOFFERTAVA")

            TestataOffertaVenditaRecuperata.Descrizione = RigheDati.Current("DESCRIZIONE")
            TestataOffertaVenditaRecuperata.Causale = RigheDati.Current("CAUSALE")
            TestataOffertaVenditaRecuperata.IndirizzoAlternativo = RigheDati.Current("INDIRIZZOALTERNATIVO")
            TestataOffertaVenditaRecuperata.ModalitaPagamento = RigheDati.Current("MODALITAPAGAMENTO")
            TestataOffertaVenditaRecuperata.Magazzino = RigheDati.Current("MAGAZZINO")
            TestataOffertaVenditaRecuperata.ModalitaConsegna = RigheDati.Current("MODALITACONSEGNA")
            TestataOffertaVenditaRecuperata.ModalitaSpedizione = RigheDati.Current("MODALITASPEDIZIONE")
            TestataOffertaVenditaRecuperata.TempiConsegna = RigheDati.Current("TEMPICONSEGNA")
            TestataOffertaVenditaRecuperata.Imballo = RigheDati.Current("IMBALLO")
            TestataOffertaVenditaRecuperata.PercentualeScarto = RigheDati.Current("PERCENTUALESCARTO")
            TestataOffertaVenditaRecuperata.Vettore = RigheDati.Current("VETTORE")
            TestataOffertaVenditaRecuperata.Vettore2 = RigheDati.Current("VETTORE2")

            'Esito
            Select Case (RigheDati.Current("ESITO") & "").ToString.Trim.ToUpper
                ' ESITO is a one-letter code compared after trim and upper-casing, so " a "
                ' becomes Accettata.
                Case "I"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.InAttesa
                Case "E"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.InElaborazione
                Case "A"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.Accettata
                Case "N"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.NonAccettata
                Case "P"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.Parziale
                Case "O"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.CreatoOrdine
                Case "R"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.CreataRevisione
                Case "S"
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.Scaduta
                ' Blank, NULL or unknown codes fall back to InAttesa, the same as "I".
                Case Else
                    TestataOffertaVenditaRecuperata.Esito = EsitoOffertaVendita.InAttesa
            End Select

            TestataOffertaVenditaRecuperata.TotaleOffertaForzato = False
            If (RigheDati.Current("TOTALEOFFERTAFORZATO") & "").trim <> "" Then
                ' The blank check above keeps DBNull away from Boolean.Parse; an unset column
                ' leaves the flag False.
                TestataOffertaVenditaRecuperata.TotaleOffertaForzato = Boolean.Parse(RigheDati.Current("TOTALEOFFERTAFORZATO"))
            End If

            TestataOffertaVenditaRecuperata.ContattoRifFatturazione = RigheDati.Current("CONTATTORIFFATTURAZIONE")
            TestataOffertaVenditaRecuperata.ContattoRiFSpedizione = RigheDati.Current("CONTATTORIFSPEDIZIONE")
            TestataOffertaVenditaRecuperata.BancaAppoggio = RigheDati.Current("BANCAAPPOGGIO")
            TestataOffertaVenditaRecuperata.OrigineMerce = RigheDati.Current("ORIGINEMERCE")
            TestataOffertaVenditaRecuperata.Consorzio = RigheDati.Current("CONSORZIO")
            TestataOffertaVenditaRecuperata.Associazione = RigheDati.Current("ASSOCIAZIONE")
            TestataOffertaVenditaRecuperata.Capozona = RigheDati.Current("CAPOZONA")
            TestataOffertaVenditaRecuperata.Agente = RigheDati.Current("AGENTE")
            TestataOffertaVenditaRecuperata.Negozio = RigheDati.Current("NEGOZIO")
            TestataOffertaVenditaRecuperata.AspettoEsterioreBeni = RigheDati.Current("ASPETTOESTERIOREBENI")

            TestataOffertaVenditaRecuperata.PesoNetto = RigheDati.Current("PESONETTO")
            TestataOffertaVenditaRecuperata.PesoLordo = RigheDati.Current("PESOLORDO")
            TestataOffertaVenditaRecuperata.Colli = RigheDati.Current("COLLI")
            TestataOffertaVenditaRecuperata.Pallet = RigheDati.Current("PALLET")
            TestataOffertaVenditaRecuperata.PesoPallet = RigheDati.Current("PESOPALLET")

            TestataOffertaVenditaRecuperata.DataEsito = RigheDati.Current("DATAESITO")
            ' RICORSIVA is cast straight to the Ricorsiva enum, so a NULL value throws and the
            ' header becomes Nothing.
            TestataOffertaVenditaRecuperata.Ricorsiva = CType(RigheDati.Current("RICORSIVA"), Ricorsiva)
            TestataOffertaVenditaRecuperata.PreparatoUser = RigheDati.Current("PREPARATOUSER")
            TestataOffertaVenditaRecuperata.PreparatoData = RigheDati.Current("PREPARATODATA")
            TestataOffertaVenditaRecuperata.ApprovatoUser = RigheDati.Current("APPROVATOUSER")
            TestataOffertaVenditaRecuperata.ApprovatoData = RigheDati.Current("APPROVATODATA")
            TestataOffertaVenditaRecuperata.Validita = RigheDati.Current("VALIDITA")
            TestataOffertaVenditaRecuperata.ScontoPagamento = RigheDati.Current("SCONTOPAGAMENTO")
            TestataOffertaVenditaRecuperata.Caparra = RigheDati.Current("CAPARRA")

            ' Column names differ from property names here: CHIAVECONTRATTO feeds Contratto, and
            ' MSPATH feeds PercorsoSharepoint.
            TestataOffertaVenditaRecuperata.Contratto = RigheDati.Current("CHIAVECONTRATTO")
            TestataOffertaVenditaRecuperata.ChiaveListino = RigheDati.Current("CHIAVELISTINO")
            TestataOffertaVenditaRecuperata.PercorsoSharepoint = RigheDati.Current("MSPATH")

            Return TestataOffertaVenditaRecuperata
        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection for the call only, and closes it before returning.
    ''' </summary>
    Function RecuperaChiaviRevisioniOfferta(ByVal Chiave As Integer) As List(Of Integer)
        Dim DBData = New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ListaChiavi = RecuperaChiaviRevisioniOfferta(DBData, Chiave)

            DBData.Close()

            Return ListaChiavi

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            ' State is a ConnectionState whose Closed value is 0, so any other state reads as True
            ' and the connection is closed.
            If DBData.State Then DBData.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the read in a transaction on the caller's connection. The inner overload catches its
    ''' own errors and returns Nothing, so that Nothing is still committed and passed on rather than
    ''' rolled back.
    ''' </summary>
    Function RecuperaChiaviRevisioniOfferta(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As List(Of Integer)
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBDataTran = DBData.BeginTransaction

            Dim ListaChiavi = RecuperaChiaviRevisioniOfferta(DBData, DBDataTran, Chiave)
            DBDataTran.Commit()

            Return ListaChiavi

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the keys of every revision that shares the offer number of header Chiave, in
    ''' ascending key order, Chiave itself included. Example: if key 120 has number N and keys 100,
    ''' 120 and 135 carry N, the result is [100, 120, 135]. Only rows with blank STATO and a DITTA
    ''' that is blank or equal to Login.Azienda count. An unknown Chiave makes the subquery NULL, so
    ''' the list is empty.
    ''' </summary>
    Function RecuperaChiaviRevisioniOfferta(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As List(Of Integer)
        Try
            Dim ListaChiavi = New List(Of Integer)
            Dim SQLQuery As String
            Dim Command As System.Data.Odbc.OdbcCommand
            Dim Adapter As System.Data.Odbc.OdbcDataAdapter
            Dim Data As DataTable

            ' Chiave is an Integer, so it is concatenated directly; the inner lookup by CHIAVE has
            ' no DITTA filter.
            SQLQuery = "SELECT CHIAVE FROM dt_offven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND NUMEROOFFERTA = (SELECT NUMEROOFFERTA FROM dt_offven_head WHERE CHIAVE = " & Chiave & ") ORDER BY CHIAVE"
            Command = New System.Data.Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)
            ' ODBC binds by the position of each ? marker, not by name; & "" sends an empty string
            ' when Azienda is Nothing.
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Adapter = New System.Data.Odbc.OdbcDataAdapter(Command)
            Data = New DataTable
            Adapter.Fill(Data)

            For Each Riga As DataRow In Data.Rows
                ' The CHIAVE value arrives as Object and is converted implicitly to Integer when
                ' added.
                ListaChiavi.Add(Riga("CHIAVE"))
            Next

            Return ListaChiavi

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes a Nothing transaction, so the inner query runs without one; Finally closes the
    ''' connection if the early Close was skipped by an exception.
    ''' </summary>
    Function RecuperaTestataOffertaVendita(ByVal Chiave As Integer) As TestataOffertaVendita
        Dim DBData = New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim TestataTrovata As TestataOffertaVendita
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            TestataTrovata = RecuperaTestataOffertaVendita(DBData, DBDataTran, Chiave)
            DBData.Close()

            Return TestataTrovata

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction.
    ''' </summary>
    Function RecuperaTestataOffertaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As TestataOffertaVendita
        Try
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Return RecuperaTestataOffertaVendita(DBdata, DBdataTran, Chiave)

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the revision-key query, DITTA must equal Login.Azienda exactly, so headers with a
    ''' NULL or blank DITTA are not found. No matching row returns Nothing; if several rows match,
    ''' each one overwrites the previous and the last row wins.
    ''' </summary>
    Function RecuperaTestataOffertaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As TestataOffertaVendita
        Try
            Dim OffertaTrovata As TestataOffertaVendita = Nothing

            Dim SQLQuery As String
            Dim Command As System.Data.Odbc.OdbcCommand
            Dim Adapter As System.Data.Odbc.OdbcDataAdapter
            Dim Data As DataTable

            SQLQuery = "SELECT * FROM dt_offven_head WHERE DITTA=? AND CHIAVE=" & Chiave
            Command = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata)
            ' The command is rebuilt with the transaction only when one is given, since ADO.NET
            ' rejects a command that omits the transaction pending on its connection.
            If DBdataTran IsNot Nothing Then Command = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Adapter = New System.Data.Odbc.OdbcDataAdapter(Command)
            Data = New DataTable
            Adapter.Fill(Data)

            Dim RigheDati As IEnumerator = Data.Rows.GetEnumerator
            While RigheDati.MoveNext
                OffertaTrovata = RiempiStrutturaTestataOffertaVendita(RigheDati)
            End While

            Return OffertaTrovata

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Any error yields False, so callers see a failed check the same as a duplicate number.
    ''' </summary>
    Function ControllaNumeroOffertaVenditaUnivoco(ByVal NumeroOfferta As String, ByVal ChiaveOfferta As Integer, ByVal Revisione As Integer) As Boolean
        Dim DBData = New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Boolean
            Risultato = ControllaNumeroOffertaVenditaUnivoco(DBData, NumeroOfferta, ChiaveOfferta, Revisione)
            DBData.Close()

            Return Risultato

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' True means no other header uses NumeroOfferta under the filters below. ChiaveOfferta 0
    ''' excludes no key, for offers not yet saved. A negative Revisione disables the revision
    ''' filter; otherwise only higher revisions conflict. Example: number N, key 50, revision 2 —
    ''' rows with revision 0 to 2 are ignored, while another key with revision 3 returns False.
    ''' </summary>
    Function ControllaNumeroOffertaVenditaUnivoco(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal NumeroOfferta As String, ByVal ChiaveOfferta As Integer, ByVal Revisione As Integer) As Boolean
        Try
            Dim SQLQuery As String

            SQLQuery = "SELECT NUMEROOFFERTA FROM dt_offven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            SQLQuery &= " AND NUMEROOFFERTA = ?"

            If ChiaveOfferta <> 0 Then
                SQLQuery &= " AND CHIAVE <>" & ChiaveOfferta
            End If

            If Revisione >= 0 Then
                SQLQuery &= " AND REVISIONE > " & Revisione
            End If

            ' This command is built without a transaction, so it relies on DBdata having none
            ' pending.
            Dim Command As New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata)
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Parameters must be added in the same order as the ? markers: DITTA first, then
            ' NUMEROOFFERTA.
            Command.Parameters.AddWithValue("@NUMEROOFFERTA", NumeroOfferta & "")
            ' ExecuteScalar returns Nothing when no row matches, and & "" turns that (or DBNull)
            ' into "", which counts as unique.
            If (Command.ExecuteScalar & "").Trim = "" Then Return True

            Return False

        Catch err As Exception
            Utility.LogRecord(err, Login.Utente)
            Return False
        End Try
    End Function

End Class
