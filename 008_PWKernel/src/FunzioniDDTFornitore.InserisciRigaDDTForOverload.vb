' Reads supplier DDT rows linked to a return row, and inserts one supplier DDT row through a chain
' of InserisciRigaDDTFor overloads. The first insert overload opens two connections to the company
' database, starts a transaction on one of them, and calls the second overload, passing the
' untransacted connection as the read connection. The second overload loads the DDT header and its
' purchase causal, then hands everything to the overload that takes those objects. A non-positive
' row key is turned into an exception so the first overload rolls back; otherwise it commits.
' Failures are logged through Utility.LogRecord and reported as Nothing or -1 instead of being
' rethrown.
Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTFornitore

#Region "Variabili private"
#End Region

#Region "Lettura"

    '*******************************************
    ' Function RecuperaRigheDDTFornitoreDaChiaveRigaReso
    '*******************************************
    Public Function RecuperaRigheDDTFornitoreDaChiaveRigaReso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                              ByVal ChiaveRigaReso As Integer, ByVal ChiaveTestataLotto As Integer, _
                                                              ByVal RecuperaNote As Boolean, _
                                                              ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        ' Any failure is logged and returns Nothing, so callers must tell Nothing (error) apart
        ' from an empty list (no matching rows).
        Try
            Dim ListaRigheDDT As New ArrayList
            Dim ClsComm As New FunzioniCommenti(Login)
            ' Keeps rows whose DITTA is null, empty or equal to the current company, and whose
            ' STATO is null or empty; the single ? placeholder is bound by position to the one
            ' parameter added below.
            Dim StringaSql As String = "SELECT * FROM dt_ddtfor_rows " & _
                                       "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The integer is appended directly, with no check on its value, so passing 0 selects
            ' rows whose CHIAVERIGARESO is 0.
            StringaSql += " AND CHIAVERIGARESO = " & ChiaveRigaReso
            ' The lot header filter applies only for a positive key; 0 or a negative value returns
            ' rows of every lot.
            If ChiaveTestataLotto > 0 Then
                StringaSql += " AND CHIAVETESTATALOTTO = " & ChiaveTestataLotto
            End If
            Dim CmdSql As Odbc.OdbcCommand
            ' When the caller holds an open transaction on DBdata, the command must be enlisted in
            ' it, otherwise ADO.NET refuses to run it on that connection.
            If DBdataTran IsNot Nothing Then
                CmdSql = New Odbc.OdbcCommand(StringaSql, DBdata, DBdataTran)
            Else
                CmdSql = New Odbc.OdbcCommand(StringaSql, DBdata)
            End If
            ' ODBC binds parameters by position, not by name, so this value fills the only ? in
            ' the DITTA condition.
            CmdSql.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Dim DtaSql As New Odbc.OdbcDataAdapter(CmdSql)
            Dim DtsCiclo As New DataTable
            DtaSql.Fill(DtsCiclo)
            For Each Riga As DataRow In DtsCiclo.Rows
                ' Reset for each row, so when RecuperaNote is False every structure is filled with
                ' Nothing as its notes.
                Dim NoteStrutturate As ArrayList = Nothing
                If RecuperaNote Then
                    ' Runs one extra query per row, keyed by the row's CHIAVE column, on the same
                    ' connection and transaction as the main query.
                    NoteStrutturate = PrelevaNoteRigaDDT(DBdata, DBdataTran, CInt(Riga.Item("CHIAVE")), ModalitaRecuperaNote)
                End If
                ListaRigheDDT.Add(RiempiStrutturaRigaDDT(Riga, NoteStrutturate))
            Next

            Return ListaRigheDDT

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Inserimento/Aggiornamento"
    '************************************************************
    'Public Function InserisciRigaDDTFor
    '
    'Si inserisce la riga del DDT Fornitore.
    '************************************************************
    Public Function InserisciRigaDDTFor(ByVal ChiaveDDT As Integer, _
                               ByVal MagazzinoDestinazione As String, _
                               ByVal Prodotto As String, _
                               ByVal UnitaMisura As String, _
                               ByVal Quantita As Double, _
                               ByVal ChiaveOrdine As Integer, _
                               ByVal TipoOrdine As TipoOrdine, _
                               ByVal ChiaveRigaOrdine As Integer, _
                               ByVal SaldaRigaOrdine As Boolean, _
                               ByVal CodiceLotto As String, _
                               ByVal DataLotto As Integer, _
                               ByVal LottoFittizio As Boolean, _
                               ByVal DataScadenzaLotto As Integer, _
                               ByVal ChiaveLottoOrigine As Integer, _
                               ByVal TipoLottoForzato As FunzioniControlloQualita.TipoLotto, _
                               ByVal Nota As String, _
                               ByVal ListaPrelieviScaricoComponentiTerzista As ArrayList, _
                               ByVal ListaPrelieviDaTerzista As ArrayList, _
                               ByVal AggiornaTestataDDT As Boolean, _
                               ByVal AggiornaAvanzamentoTestataOrdine As Boolean, _
                               ByVal DescProdotto As String, _
                               ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                               ByVal CodiceCommessa As String, _
                               ByVal ChiaveRigaReso As Integer, _
                               ByVal VoceDiCosto As String, _
                               ByVal CentroDiCosto As String, _
                               ByVal Kkit As Integer, _
                               ByVal AzzeraPrezziMovMaga As Boolean, _
                               ByVal InserisciAttivitaPrj As Boolean, _
                               ByRef ListaKTicketLegatePerNotifica As ArrayList, _
                               ByVal LanguageProject As IDictionary(Of String, String), _
                               ByVal UsaDittaPerCespiti As Boolean, _
                               ByVal UsaDittaPerTicket As Boolean, _
                               ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale, _
                               ByVal CreaComponenteInCommessa As Boolean, _
                               ByVal ChiaveStazione As Integer, _
                               ByVal ChiavePrebolla As Integer, _
                               ByVal ChiaveRigaPrebolla As Integer, Optional ByVal NotaMovMaga As String = "") As Integer

        ' DBdata carries the transaction used for writes; DBdataIS is a second connection with no
        ' transaction, passed below as the read connection.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBdataIS As New Odbc.OdbcConnection
        Try
            Dim ChiaveRiga As Integer = 0

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts before any work, so every write made by the called overloads
            ' can be committed or rolled back together.
            DBdataTran = DBdata.BeginTransaction
            DBdataIS.ConnectionString = Login.DBAziendaString
            DBdataIS.Open()

            ' DBdataIS fills the DBdataRead slot, so reads done through it run outside the
            ' transaction.
            ChiaveRiga = InserisciRigaDDTFor(DBdataIS, DBdata, DBdataTran, ChiaveDDT, MagazzinoDestinazione, _
                                                Prodotto, UnitaMisura, Quantita, _
                                                ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, SaldaRigaOrdine, _
                                                CodiceLotto, DataLotto, LottoFittizio, DataScadenzaLotto, _
                                                ChiaveLottoOrigine, TipoLottoForzato, Nota, ListaPrelieviScaricoComponentiTerzista, _
                                                ListaPrelieviDaTerzista, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine, DescProdotto, TipoRiga, _
                                                CodiceCommessa, ChiaveRigaReso, VoceDiCosto, CentroDiCosto, Kkit, _
                                                AzzeraPrezziMovMaga, InserisciAttivitaPrj, _
                                                ListaKTicketLegatePerNotifica, LanguageProject, UsaDittaPerCespiti, UsaDittaPerTicket, _
                                                ComportamentoCausale, CreaComponenteInCommessa, _
                                                ChiaveStazione, ChiavePrebolla, ChiaveRigaPrebolla, NotaMovMaga)

            ' The called overload catches its own errors and returns -1; throwing here sends that
            ' case to the Catch block, which rolls back.
            If ChiaveRiga <= 0 Then
                Throw New Exception("er_InserisciRigaDDTFornitore")
            End If

            ' Commit happens only after a positive row key has come back.
            DBdataTran.Commit()

            ' The Finally block checks each connection's state first, so closing here does not
            ' cause a second close.
            DBdata.Close()
            DBdataIS.Close()

            Return ChiaveRiga
        Catch ex As Exception
            ' DBdataTran is still Nothing if the failure came before BeginTransaction, for example
            ' when opening DBdata fails; then there is nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value; callers compare the result with 0.
            Return -1
        Finally
            ' Runs on every path, closing whichever connection is still open after a success or a
            ' failure.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataIS.State <> ConnectionState.Closed Then DBdataIS.Close()
        End Try
    End Function

    '************************************************************
    'Public Function InserisciRigaDDTFor Overload
    '
    'Versione duplicata con DBdataIS dal secondo parametro
    ' e TRAMITE DBDATAREAD -> Solo lettura non transazionage
    '************************************************************
    Public Function InserisciRigaDDTFor(ByRef DBdataRead As Odbc.OdbcConnection, _
                                        ByRef DBdata As Odbc.OdbcConnection, _
                                        ByRef DBdataTran As Odbc.OdbcTransaction, _
                                        ByVal ChiaveDDT As Integer, _
                                        ByVal MagazzinoDestinazione As String, _
                                        ByVal Prodotto As String, _
                                        ByVal UnitaMisura As String, _
                                        ByVal Quantita As Double, _
                                        ByVal ChiaveOrdine As Integer, _
                                        ByVal TipoOrdine As TipoOrdine, _
                                        ByVal ChiaveRigaOrdine As Integer, _
                                        ByVal SaldaRigaOrdine As Boolean, _
                                        ByVal CodiceLotto As String, _
                                        ByVal DataLotto As Integer, _
                                        ByVal LottoFittizio As Boolean, _
                                        ByVal DataScadenzaLotto As Integer, _
                                        ByVal ChiaveLottoOrigine As Integer, _
                                        ByVal TipoLottoForzato As FunzioniControlloQualita.TipoLotto, _
                                        ByVal Nota As String, _
                                        ByVal ListaPrelieviScaricoComponentiTerzista As ArrayList, _
                                        ByVal ListaPrelieviDaTerzista As ArrayList, _
                                        ByVal AggiornaTestataDDT As Boolean, _
                                        ByVal AggiornaAvanzamentoTestataOrdine As Boolean, _
                                        ByVal DescProdotto As String, _
                                        ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                        ByVal CodiceCommessa As String, _
                                        ByVal ChiaveRigaReso As Integer, _
                                        ByVal VoceDiCosto As String, _
                                        ByVal CentroDiCosto As String, _
                                        ByVal kkit As Integer, _
                                        ByVal AzzeraPrezziMovMaga As Boolean, _
                                        ByVal InserisciAttivitaPrj As Boolean, _
                                        ByRef ListaKTicketLegatePerNotifica As ArrayList, _
                                        ByVal LanguageProject As IDictionary(Of String, String), _
                                        ByVal UsaDittaPerCespiti As Boolean, _
                                        ByVal UsaDittaPerTicket As Boolean, _
                                        ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale, _
                                        ByVal CreaComponenteInCommessa As Boolean, _
                                        ByVal ChiaveStazione As Integer, _
                                        ByVal ChiavePrebolla As Integer, _
                                        ByVal ChiaveRigaPrebolla As Integer, Optional ByVal NotaMovMaga As String = "") As Integer

        ' There is no commit or rollback here: the caller owns DBdata and DBdataTran and must end
        ' the transaction based on the returned key.
        Try
            Dim ChiaveRiga As Integer = 0
            ' The header is read inside the caller's transaction, so a header written earlier in
            ' that same uncommitted transaction is found.
            Dim TestataDDT As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT)
            ' A header key of 0 or less means the DDT was not found.
            If TestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTFornitore")
            End If
            Dim ClsAna As New PWKernel.FunzioniAnagrafiche(Login)
            ' The causal is read on the separate read connection, outside the transaction.
            Dim ItemCausale As FunzioniAnagrafiche.CausaleAcquisto = ClsAna.RecuperaCausaleAcquisto(DBdataRead, TestataDDT.Causale)
            ' A Nothing or blank causal code is treated as not found.
            If (ItemCausale.Codice Is Nothing OrElse ItemCausale.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaCausaleAcquisto")
            End If

            ' Neutral starting values (empty strings, zero amounts, a multiplier of 1, empty
            ' hashtables) for the detailed overload; this method never reads them after the call.
            Dim CausaleSalda As String = ""
            Dim ImportoOmaggio As Decimal = 0
            Dim ImportoAddebitato As Decimal = 0
            Dim Moltiplicatore As Decimal = 1
            Dim HstNoteOrdini As New Hashtable
            Dim HstChiaviRigheOrdini As New Hashtable
            Dim ChiaveMovimentoMagazzino As String = ""
            ' Triangulation flag and triangulation supplier come from the loaded header, so
            ' callers of this overload do not pass them.
            ChiaveRiga = InserisciRigaDDTFor(DBdataRead, DBdata, DBdataTran, TestataDDT, _
                                                        ItemCausale, MagazzinoDestinazione, _
                                                        Prodotto, UnitaMisura, Quantita, _
                                                        ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, SaldaRigaOrdine, _
                                                        CodiceLotto, DataLotto, LottoFittizio, DataScadenzaLotto, _
                                                        ChiaveLottoOrigine, TipoLottoForzato, Nota, ListaPrelieviScaricoComponentiTerzista, _
                                                        ListaPrelieviDaTerzista, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine, DescProdotto, TipoRiga, _
                                                        TestataDDT.Triangolazione, TestataDDT.CodiceFornitoreTriangolazione, CodiceCommessa, CausaleSalda, ImportoOmaggio, ImportoAddebitato, Moltiplicatore, _
                                                        ChiaveRigaReso, VoceDiCosto, CentroDiCosto, kkit, AzzeraPrezziMovMaga, InserisciAttivitaPrj, _
                                                        ListaKTicketLegatePerNotifica, LanguageProject, UsaDittaPerCespiti, UsaDittaPerTicket, _
                                                        HstNoteOrdini, HstChiaviRigheOrdini, ChiaveMovimentoMagazzino, _
                                                        ComportamentoCausale, _
                                                        CreaComponenteInCommessa, ChiaveStazione, _
                                                        ChiavePrebolla, ChiaveRigaPrebolla, NotaMovMaga)
            ' Same check as in the first overload: a key of 0 or less is a failed insert.
            If ChiaveRiga <= 0 Then
                Throw New Exception("er_InserisciRigaDDTFornitore")
            End If

            Return ChiaveRiga
        Catch ex As Exception
            ' Logs and returns -1; when called from the first overload, that value then leads to a
            ' rollback there.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region
End Class
