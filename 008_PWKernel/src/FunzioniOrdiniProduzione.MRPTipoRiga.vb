' Keeps production-order packaging in step with stock and with the sales requests behind the
' order, and maps MRP row types for the dt_mrp_fabapp table. One path reopens a packaging
' component: leftover quantity goes back to stock committed for production, and the row's SALDATO
' flag is cleared. Another reads the sales requests linked to a production order, settles their
' packaging components and attaches the first packaging group found to the order. Row types are
' converted to sort ranks and two-letter codes so table rows can be loaded into
' MRPFabbisogniApprovvigionamenti. Errors are logged and returned as False or Nothing instead of
' being rethrown, so every caller must check the result.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Runs inside the caller's connection and transaction. It changes stock first and then the
    ''' packaging row, so on False the caller has to roll back to undo a stock change that already
    ''' went through.
    ''' </summary>
    Public Function RiapriComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ComponenteImballo As ImballoOrdine) As Boolean
        Try

            ' A Nothing or blank component code skips the stock step entirely, but the packaging
            ' row below is still reopened.
            If (If(ComponenteImballo.CodiceComponente, "").Trim <> "") Then

                ' Stock is touched only for components unloaded by Versamento that still have
                ' unused packages. When QuantitaImballi is less than or equal to
                ' QuantitaUtilizzata, no quantity is returned.
                If ComponenteImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento AndAlso ComponenteImballo.QuantitaImballi > ComponenteImballo.QuantitaUtilizzata Then
                    Dim FunzioniMagazzino As New FunzioniMagazzino(Me.Login)
                    ' With 100 packages and 60 used, this gives 40, which is added back to the
                    ' component's stock committed for production in the row's warehouse.
                    Dim QtaDaPortareAInOrdine As Decimal = ComponenteImballo.QuantitaImballi - ComponenteImballo.QuantitaUtilizzata
                    ' A False result becomes an exception, so the catch block logs it and the
                    ' method returns False before the row update runs.
                    If Not FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteImballo.Magazzino, ComponenteImballo.CodiceComponente, QtaDaPortareAInOrdine, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

            End If

            ' Clears the settled flag and stamps the update time, user and program on the
            ' packaging row identified by its key.
            Dim strSQL As String
            strSQL = "UPDATE dt_ordprz_imb"
            strSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " PWUTENTE=?,"
            strSQL += " PWPROGRAMMA=?,"
            strSQL += " SALDATO='false'"
            strSQL += " WHERE CHIAVE=" & ComponenteImballo.Chiave
            Dim cmdDocTestata As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' The ODBC placeholders are positional, so these two parameters must be added in the
            ' same order as the question marks in the SQL.
            cmdDocTestata.Parameters.AddWithValue("@PWUTENTE", If(Me.Login.Utente, ""))
            cmdDocTestata.Parameters.AddWithValue("@PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change. A key that matches no row raises an error and gives
            ' False, even though the stock update above has already been done.
            If cmdDocTestata.ExecuteNonQuery <> 1 Then Throw New Exception("er_SaldaComponenteImballoOrdine")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola gli imballi dell'ordine di produzione in base alla richiesta cliente di vendita
    ''' </summary>
    Public Function RicalcolaImballiDaRichiestaVendita(ChiaveOrdine As Integer) As Boolean
        ' Wrapper that owns its connection and transaction, so every change made by the inner
        ' overload commits or rolls back as one unit.
        Dim DBdata As New OdbcConnection
        Dim DBdataTrans As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTrans = DBdata.BeginTransaction
            ' A False from the inner overload is turned into an exception here, so its partial
            ' writes are rolled back instead of committed.
            If Not RicalcolaImballiDaRichiestaVendita(DBdata, DBdataTrans, ChiaveOrdine) Then Throw New Exception("er_RicalcolaImballiDaRichiestaVendita")

            DBdataTrans.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing if Open or BeginTransaction failed, so Rollback is
            ' attempted only when one was started.
            If DBdataTrans IsNot Nothing Then DBdataTrans.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths; on success it was already closed after
            ' Commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola gli imballi dell'ordine di produzione in base alla richiesta cliente di vendita
    ''' </summary>
    Public Function RicalcolaImballiDaRichiestaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer) As Boolean
        ' Works inside the caller's transaction and returns False on any error, leaving the
        ' rollback to the caller.
        Try
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Me.Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)

            'carico la riga ordine di produzione
            Dim RigaOrdProd As FunzioniOrdiniProduzione.OrdineProduzione = Me.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the production row was not found, and the whole
            ' recalculation stops.
            If RigaOrdProd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            ' Holds the first packaging group found across all linked sales rows; it stays blank
            ' if none has a group.
            Dim GruppoImballoOrdineProd As String = ""

            'recupero la richiesta cliente
            Dim FunzioniRichieste As New FunzioniRichieste(Me.Login)
            ' Reads the request links attached to this production order; the order's own packaging
            ' is updated only through these links.
            Dim ElencoRichieste As ArrayList = FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, ChiaveOrdine, TipoOrdine.Produzione)
            For Each RichiestaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ElencoRichieste
                ' Links without a request key are skipped; a request that cannot be loaded aborts
                ' everything.
                If RichiestaLegame.ChiaveRichiesta > 0 Then
                    'carico la richiesta
                    Dim Richiesta As FunzioniRichieste.Richiesta = FunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, RichiestaLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Richiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                    ' Only requests of the sales type add packaging; any other request type is
                    ' ignored.
                    If Richiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
                        'recupero gli imballi della riga dell'ordine richiesta da cui è stata originata
                        Dim ElencoImballi As ArrayList = FunzioniOrdiniVendita.RecuperaImballiRigaOrdine(DBdata, DBdataTran, Richiesta.ChiaveRigaOrdine)
                        If ElencoImballi.Count > 0 Then
                            ' Only packaging whose use mode is for sales-and-production or for all
                            ' is considered; other use modes are skipped.
                            For Each Imballo As FunzioniOrdiniVendita.ImballoRigaOrdine In ElencoImballi
                                'recupero gli imballi per produzione
                                If Imballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz OrElse _
                                   Imballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll Then
                                    ' The first non-blank group wins. Later rows with a different
                                    ' group do not replace it, so the order of the links decides
                                    ' which group is used.
                                    If (If(Imballo.CodiceGruppoImballi, "").Trim <> "") AndAlso (If(GruppoImballoOrdineProd, "").Trim = "") Then
                                        'Ho trovato gruppo imballi su un'ordine legato:
                                        'valorizzo codice gruppo imballo e outer da fornire in produzione
                                        GruppoImballoOrdineProd = Imballo.CodiceGruppoImballi
                                    End If
                                    ' Every matching Versamento component is settled on its sales
                                    ' row, whether or not its group is the one chosen above.
                                    If Imballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                                        If Not FunzioniOrdiniVendita.SaldaComponenteImballoRigaOrdine(DBdata, DBdataTran, Imballo) Then Throw New Exception("er_SaldaComponenteImballoRigaOrdine")
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

            Next

            If (If(GruppoImballoOrdineProd, "").Trim <> "") Then
                ' Inserts the chosen group for the full quantity of the production row, at its
                ' planned start date and on its production line. With no group found, nothing is
                ' inserted and the method still returns True.
                If Not InserisciGruppoImballiOrdine(DBdata, DBdataTran, ChiaveOrdine, GruppoImballoOrdineProd, RigaOrdProd.Quantita, 0D, RigaOrdProd.DataInizioProdPrevista, RigaOrdProd.LineaProduzione) Then Throw New Exception("er_InserisciGruppoImballiOrdine")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#Region " MRP e tabella mrp "

#Region "Enum, funzioni generiche"
    ''' <summary>
    ''' Gives each MRP row type a rank for sorting: stock 1, extra/transit/commessa stock 2,
    ''' safety-stock needs 3, supplies 4, proposals 5, all other needs 6. Types not listed get 0 and
    ''' sort before stock.
    ''' </summary>
    Private Function CalcolaOrdineTipoMRP(TipoRiga As MRPTipoRiga) As Integer
        Dim Ret As Integer = 0

        Select Case TipoRiga
            Case MRPTipoRiga.Giacenza
                Ret = 1
            Case MRPTipoRiga.GiacenzaExtra, MRPTipoRiga.GiacenzaTransito, MRPTipoRiga.GiacenzaCommessa
                Ret = 2
            Case MRPTipoRiga.FabbisognoPerScorta, MRPTipoRiga.FabbScortaExtra
                Ret = 3
            Case MRPTipoRiga.ApprovvigionamentoProduzione, MRPTipoRiga.ApprovvigionamentoContoLavoro, MRPTipoRiga.ApprovvigionamentoAcquisto
                Ret = 4
            Case MRPTipoRiga.PropostaAppProduzione, MRPTipoRiga.PropostaAppContoLavoro, MRPTipoRiga.PropostaAppAcquisto
                Ret = 5
            Case MRPTipoRiga.FabbisognoPerVendita, MRPTipoRiga.FabbisognoPerProduzione, MRPTipoRiga.FabbisognoPerContoLavoro, MRPTipoRiga.FabbPuntoRiordino, MRPTipoRiga.FabbisognoPerCommessa
                Ret = 6
        End Select

        Return Ret
    End Function
    ''' <summary>
    ''' Produces the two-letter code stored in the TIPORIGA column; a type not listed gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function MRPTipoRiga_EnumToString(TipoRiga As MRPTipoRiga) As String
        Dim Ret As String = ""
        Select Case TipoRiga
            Case MRPTipoRiga.Giacenza
                Ret = "G"
            Case MRPTipoRiga.GiacenzaExtra
                Ret = "GE"
            Case MRPTipoRiga.GiacenzaTransito
                Ret = "GT"
            Case MRPTipoRiga.GiacenzaCommessa
                Ret = "GC"
            Case MRPTipoRiga.FabbisognoPerScorta
                Ret = "FS"
            Case MRPTipoRiga.FabbScortaExtra
                Ret = "FX"
            Case MRPTipoRiga.FabbisognoPerVendita
                Ret = "FV"
            Case MRPTipoRiga.FabbisognoPerProduzione
                Ret = "FP"
            Case MRPTipoRiga.FabbisognoPerContoLavoro
                Ret = "FT"
            Case MRPTipoRiga.FabbPuntoRiordino
                Ret = "FR"
            Case MRPTipoRiga.FabbisognoPerCommessa
                Ret = "FC"
            Case MRPTipoRiga.ApprovvigionamentoProduzione
                Ret = "AP"
            Case MRPTipoRiga.ApprovvigionamentoContoLavoro
                Ret = "AT"
            Case MRPTipoRiga.ApprovvigionamentoAcquisto
                Ret = "AA"
            Case MRPTipoRiga.PropostaAppProduzione
                Ret = "PP"
            Case MRPTipoRiga.PropostaAppContoLavoro
                Ret = "PT"
            Case MRPTipoRiga.PropostaAppAcquisto
                Ret = "PA"
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' Inverse of MRPTipoRiga_EnumToString, and the match is case-sensitive. "FV" gives
    ''' FabbisognoPerVendita, while "fv", " FV" or an empty string give -1, which is no member of
    ''' the enum; callers therefore trim the value first.
    ''' </summary>
    Public Shared Function MRPTipoRiga_StringToEnum(TipoRiga As String) As MRPTipoRiga
        Dim Ret As MRPTipoRiga = -1
        Select Case TipoRiga
            Case "G"
                Ret = MRPTipoRiga.Giacenza
            Case "GE"
                Ret = MRPTipoRiga.GiacenzaExtra
            Case "GT"
                Ret = MRPTipoRiga.GiacenzaTransito
            Case "GC"
                Ret = MRPTipoRiga.GiacenzaCommessa
            Case "FS"
                Ret = MRPTipoRiga.FabbisognoPerScorta
            Case "FX"
                Ret = MRPTipoRiga.FabbScortaExtra
            Case "FV"
                Ret = MRPTipoRiga.FabbisognoPerVendita
            Case "FP"
                Ret = MRPTipoRiga.FabbisognoPerProduzione
            Case "FT"
                Ret = MRPTipoRiga.FabbisognoPerContoLavoro
            Case "FR"
                Ret = MRPTipoRiga.FabbPuntoRiordino
            Case "FC"
                Ret = MRPTipoRiga.FabbisognoPerCommessa
            Case "AP"
                Ret = MRPTipoRiga.ApprovvigionamentoProduzione
            Case "AT"
                Ret = MRPTipoRiga.ApprovvigionamentoContoLavoro
            Case "AA"
                Ret = MRPTipoRiga.ApprovvigionamentoAcquisto
            Case "PP"
                Ret = MRPTipoRiga.PropostaAppProduzione
            Case "PT"
                Ret = MRPTipoRiga.PropostaAppContoLavoro
            Case "PA"
                Ret = MRPTipoRiga.PropostaAppAcquisto
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' True only for the three confirmed supply types; proposals are excluded.
    ''' </summary>
    Public Shared Function MRPTipoRiga_IsApprovvigionamento(TipoRiga As MRPTipoRiga) As Boolean
        Return {MRPTipoRiga.ApprovvigionamentoProduzione,
                MRPTipoRiga.ApprovvigionamentoContoLavoro,
                MRPTipoRiga.ApprovvigionamentoAcquisto}.Contains(TipoRiga)
    End Function
    ''' <summary>
    ''' True only for the three proposal types, for production, contract work and purchase.
    ''' </summary>
    Public Shared Function MRPTipoRiga_IsProposta(TipoRiga As MRPTipoRiga) As Boolean
        Return {MRPTipoRiga.PropostaAppProduzione,
                MRPTipoRiga.PropostaAppContoLavoro,
                MRPTipoRiga.PropostaAppAcquisto}.Contains(TipoRiga)
    End Function
    ''' <summary>
    ''' Counts both safety-stock types as needs, even though CalcolaOrdineTipoMRP ranks them 3 and
    ''' the other needs 6.
    ''' </summary>
    Public Shared Function MRPTipoRiga_IsFabbisogno(TipoRiga As MRPTipoRiga) As Boolean
        Return {MRPTipoRiga.FabbisognoPerScorta,
                MRPTipoRiga.FabbScortaExtra,
                MRPTipoRiga.FabbisognoPerVendita,
                MRPTipoRiga.FabbisognoPerProduzione,
                MRPTipoRiga.FabbisognoPerContoLavoro,
                MRPTipoRiga.FabbPuntoRiordino,
                MRPTipoRiga.FabbisognoPerCommessa}.Contains(TipoRiga)
    End Function


#End Region

#Region "Dettaglio"

    ''' <summary>
    ''' Reads the row the enumerator currently points at, so MoveNext must already have returned
    ''' True. Columns are assigned without a DBNull check, so a null in any of them fails the
    ''' conversion and the method returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaMRPFabbisogniApprovvigionamenti(RigheDati As IEnumerator(Of DataRow)) As MRPFabbisogniApprovvigionamenti
        Try
            Dim StrutturaMRPFabbisogniApprovvigionamenti As New MRPFabbisogniApprovvigionamenti
            StrutturaMRPFabbisogniApprovvigionamenti.Chiave = RigheDati.Current("CHIAVE")
            'originali
            StrutturaMRPFabbisogniApprovvigionamenti.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            ' Appending an empty string turns a null TIPORIGA into "", which maps to -1 instead of
            ' throwing.
            StrutturaMRPFabbisogniApprovvigionamenti.TipoRiga = MRPTipoRiga_StringToEnum((RigheDati.Current("TIPORIGA") & "").Trim)
            StrutturaMRPFabbisogniApprovvigionamenti.CodiceProdottoOrigine = RigheDati.Current("CODICEPRODOTTOORIGINE")
            StrutturaMRPFabbisogniApprovvigionamenti.Magazzino = RigheDati.Current("MAGAZZINO")
            StrutturaMRPFabbisogniApprovvigionamenti.UM = RigheDati.Current("UM")
            StrutturaMRPFabbisogniApprovvigionamenti.Quantita = RigheDati.Current("QUANTITA")
            StrutturaMRPFabbisogniApprovvigionamenti.QuantitaFabbisogno = RigheDati.Current("QUANTITAFABBISOGNO")
            'dati calcolati
            StrutturaMRPFabbisogniApprovvigionamenti.Data = RigheDati.Current("DATA")
            StrutturaMRPFabbisogniApprovvigionamenti.Anno = RigheDati.Current("ANNO")
            StrutturaMRPFabbisogniApprovvigionamenti.Settimana = RigheDati.Current("SETTIMANA")
            StrutturaMRPFabbisogniApprovvigionamenti.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            StrutturaMRPFabbisogniApprovvigionamenti.LineaProduzioneOrigine = RigheDati.Current("LINEAPRODUZIONEORIGINE")
            'dati legame con ordine
            StrutturaMRPFabbisogniApprovvigionamenti.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            StrutturaMRPFabbisogniApprovvigionamenti.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            StrutturaMRPFabbisogniApprovvigionamenti.IntestatarioOrdine = RigheDati.Current("INTESTATARIOORDINE")
            StrutturaMRPFabbisogniApprovvigionamenti.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            StrutturaMRPFabbisogniApprovvigionamenti.DataOrdine = RigheDati.Current("DATAORDINE")
            StrutturaMRPFabbisogniApprovvigionamenti.DataInizioProduzione = RigheDati.Current("DATAINIZIOPRODUZIONE")
            StrutturaMRPFabbisogniApprovvigionamenti.DataFineProduzione = RigheDati.Current("DATAFINEPRODUZIONE")
            'proposte
            StrutturaMRPFabbisogniApprovvigionamenti.DataIniziosuggerita = RigheDati.Current("DATAINIZIOSUGGERITA")
            StrutturaMRPFabbisogniApprovvigionamenti.DataFineSuggerita = RigheDati.Current("DATAFINESUGGERITA")
            StrutturaMRPFabbisogniApprovvigionamenti.QuantitaSuggerita = RigheDati.Current("QUANTITASUGGERITA")
            StrutturaMRPFabbisogniApprovvigionamenti.Analizzato = RigheDati.Current("ANALIZZATO")
            StrutturaMRPFabbisogniApprovvigionamenti.Ordinamento = RigheDati.Current("ORDINAMENTO")
            StrutturaMRPFabbisogniApprovvigionamenti.ChiaveFabbOrigine = RigheDati.Current("CHIAVEFABBORIGINE")
            Return StrutturaMRPFabbisogniApprovvigionamenti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction. The connection is closed both on
    ''' success and in Finally.
    ''' </summary>
    Function RecuperaRigaMRPFabbisogniApprovvigionamenti(ChiaveRiga As Integer) As MRPFabbisogniApprovvigionamenti
        'apro il db Azienda
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim StrutturaMRPFabbisogniApprovvigionamenti As MRPFabbisogniApprovvigionamenti = RecuperaRigaMRPFabbisogniApprovvigionamenti(DBdata, DBdataTran, ChiaveRiga)
            DBdata.Close()
            Return StrutturaMRPFabbisogniApprovvigionamenti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction; passing Nothing makes the core
    ''' overload build a command without one.
    ''' </summary>
    Function RecuperaRigaMRPFabbisogniApprovvigionamenti(ByRef DBdata As OdbcConnection, ChiaveRiga As Integer) As MRPFabbisogniApprovvigionamenti
        Try

            Dim StrutturaMRPFabbisogniApprovvigionamenti As MRPFabbisogniApprovvigionamenti = RecuperaRigaMRPFabbisogniApprovvigionamenti(DBdata, Nothing, ChiaveRiga)

            Return StrutturaMRPFabbisogniApprovvigionamenti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core loader that the other two overloads call.
    ''' </summary>
    Function RecuperaRigaMRPFabbisogniApprovvigionamenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRiga As Integer) As MRPFabbisogniApprovvigionamenti
        Try

            Dim StrutturaMRPFabbisogniApprovvigionamenti As New MRPFabbisogniApprovvigionamenti

            ' The integer key is inserted directly into the SQL text, which is safe from quoting
            ' problems because it can only be a number.
            Dim strsql As String = "SELECT * FROM dt_mrp_fabapp WHERE CHIAVE=" & ChiaveRiga
            Dim cmdMRPFabbisogniApprovvigionamenti As OdbcCommand = Nothing
            ' An OdbcCommand cannot be bound to a Nothing transaction in the constructor used
            ' below, so the command is built with or without one.
            If DBdataTran Is Nothing Then
                cmdMRPFabbisogniApprovvigionamenti = New OdbcCommand(strsql, DBdata)
            Else
                cmdMRPFabbisogniApprovvigionamenti = New OdbcCommand(strsql, DBdata, DBdataTran)
            End If
            Dim MRPFabbisogniApprovvigionamentiReader As New OdbcDataAdapter(cmdMRPFabbisogniApprovvigionamenti)
            Dim MRPFabbisogniApprovvigionamentiDataTable As New DataTable
            MRPFabbisogniApprovvigionamentiReader.Fill(MRPFabbisogniApprovvigionamentiDataTable)
            Dim MRPFabbisogniApprovvigionamentiCurrRow As IEnumerator(Of DataRow) = MRPFabbisogniApprovvigionamentiDataTable.Rows.GetEnumerator
            ' If several rows were returned, the last one would overwrite the earlier ones. If
            ' none is found, the structure created with New is returned rather than Nothing, so
            ' Nothing means only that an error occurred.
            Do While MRPFabbisogniApprovvigionamentiCurrRow.MoveNext
                StrutturaMRPFabbisogniApprovvigionamenti = RiempiStrutturaMRPFabbisogniApprovvigionamenti(MRPFabbisogniApprovvigionamentiCurrRow)
            Loop

            Return StrutturaMRPFabbisogniApprovvigionamenti
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region


End Class
