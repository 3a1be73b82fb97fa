' Loads supplier invoice headers from the dt_fatfor_head table and turns each result row into a
' TestataFatturaFornitore. Every public loader comes in three overloads: one opens and closes its
' own connection from Login.DBAziendaString, one uses a caller's open connection, and one also
' takes an optional transaction; the first two delegate to the third. The third builds the SQL,
' fills a DataTable and hands each row's enumerator to RiempiStrutturaTestataFatturaFornitore for
' mapping. Every query keeps only rows whose DITTA is null, empty or equal to Login.Azienda.
' Errors are logged through Utility.LogRecord and reported to the caller as Nothing.
Imports System.Drawing.Printing
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Partial Public Class FunzioniFattureFornitore
#Region "Procedure Pubbliche"
    ''' <summary>
    ''' Maps the row at RigheDati.Current onto a new header, column by column; the caller must
    ''' already have called MoveNext successfully, because this method never advances the
    ''' enumerator. Any failing column read or conversion sends the whole row to the Catch, so the
    ''' result is either fully filled or Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataFatturaFornitore(ByRef RigheDati As IEnumerator) As TestataFatturaFornitore
        Try
            Dim StrutturaTestataFatturaFornitore As New TestataFatturaFornitore
            ' Current is typed as Object, so each lookup by column name is resolved at run time,
            ' and a column name missing from the result set throws here or further down.
            StrutturaTestataFatturaFornitore.Chiave = RigheDati.Current("CHIAVE")
            StrutturaTestataFatturaFornitore.Numero = RigheDati.Current("NUMEROFATTURA")
            StrutturaTestataFatturaFornitore.Data = RigheDati.Current("DATAFATTURA")
            StrutturaTestataFatturaFornitore.Protocollo = RigheDati.Current("PROTOCOLLO")
            StrutturaTestataFatturaFornitore.UserCreazione = RigheDati.Current("USERCREAZIONE")
            StrutturaTestataFatturaFornitore.DataCreazione = RigheDati.Current("DATACREAZIONE")
            ' Appending "" turns a DBNull or Nothing into an empty string before Trim; codes other
            ' than "F" or "A" leave TipoFattura at its default value.
            Select Case (RigheDati.Current("TIPOFATTURA") & "").ToString.Trim
                Case "F"
                    StrutturaTestataFatturaFornitore.TipoFattura = TipoFatturaFornitore.FatturaFornitore
                Case "A"
                    StrutturaTestataFatturaFornitore.TipoFattura = TipoFatturaFornitore.FatturaAcconto
            End Select
            StrutturaTestataFatturaFornitore.TipoElemento = RigheDati.Current("TIPOELEMENTO")
            StrutturaTestataFatturaFornitore.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            StrutturaTestataFatturaFornitore.Valuta = RigheDati.Current("VALUTA")
            StrutturaTestataFatturaFornitore.Cambio = RigheDati.Current("CAMBIO")
            StrutturaTestataFatturaFornitore.DataRegistrazione = RigheDati.Current("DATAREGISTRAZIONE")
            StrutturaTestataFatturaFornitore.ValoreTotale = RigheDati.Current("VALORETOTALE")
            StrutturaTestataFatturaFornitore.TotaleValAzienda = RigheDati.Current("TOTALEVALAZIENDA")

            ' Boolean.Parse accepts "True" or "False" in any letter case, so "true" gives True,
            ' while text such as "1" or "S" throws FormatException and the whole row comes back as
            ' Nothing.
            If (RigheDati.Current("CREATAAUTOMATICAMENTE") & "").trim <> "" Then
                StrutturaTestataFatturaFornitore.CreataAutomaticamente = Boolean.Parse((RigheDati.Current("CREATAAUTOMATICAMENTE") & ""))
            Else
                StrutturaTestataFatturaFornitore.CreataAutomaticamente = False
            End If
            ' The stored code is one letter: "N" maps to NonIniziata, "P" to Parziale and "C" to
            ' Completata; an empty or unknown code leaves AccontoStornato at its default.
            Select Case (RigheDati.Current("ACCONTOSTORNATO") & "").ToString.Trim
                Case "N"
                    StrutturaTestataFatturaFornitore.AccontoStornato = AvanzamentoStornoFatturaAcconto.NonIniziata
                Case "P"
                    StrutturaTestataFatturaFornitore.AccontoStornato = AvanzamentoStornoFatturaAcconto.Parziale
                Case "C"
                    StrutturaTestataFatturaFornitore.AccontoStornato = AvanzamentoStornoFatturaAcconto.Completata
            End Select
            StrutturaTestataFatturaFornitore.ValoreAccontoStornato = RigheDati.Current("VALOREACCONTOSTORNATO")
            StrutturaTestataFatturaFornitore.TotaleAMagazzino = RigheDati.Current("TOTALEAMAGAZZINO")
            StrutturaTestataFatturaFornitore.TotaleAcconto = RigheDati.Current("TOTALEACCONTO")
            StrutturaTestataFatturaFornitore.RiferimentiCommesse = RigheDati.Current("RIFERIMENTICOMMESSE")
            StrutturaTestataFatturaFornitore.RiferimentiNumeroOrdiniContoLavoro = RigheDati.Current("RIFERIMENTINUMEROORDINICONTOLAVORO")
            StrutturaTestataFatturaFornitore.RiferimentiNumeroOrdiniAcquisto = RigheDati.Current("RIFERIMENTINUMEROORDINIACQUISTO")
            StrutturaTestataFatturaFornitore.RiferimentiNumeroDDTFornitore = RigheDati.Current("RIFERIMENTINUMERODDTFORNITORE")
            StrutturaTestataFatturaFornitore.ModalitaPagamento = RigheDati.Current("MODALITAPAGAMENTO")
            ' Same rule as CreataAutomaticamente: a blank value means False, and any non-blank
            ' text must parse as a Boolean.
            If (RigheDati.Current("STAMPATO") & "").trim <> "" Then
                StrutturaTestataFatturaFornitore.Stampato = Boolean.Parse((RigheDati.Current("STAMPATO") & ""))
            Else
                StrutturaTestataFatturaFornitore.Stampato = False
            End If
            StrutturaTestataFatturaFornitore.EsenzioneIva = RigheDati.Current("ESENZIONEIVA")
            StrutturaTestataFatturaFornitore.Causale = RigheDati.Current("CAUSALE")
            StrutturaTestataFatturaFornitore.AvanzamentoPagamento = RigheDati.Current("AVANZAMENTOPAGAMENTO")
            StrutturaTestataFatturaFornitore.Totaleimposte = RigheDati.Current("TOTALEIMPOSTE")
            StrutturaTestataFatturaFornitore.TotaleImpSplit = RigheDati.Current("TOTALEIMPSPLIT")
            StrutturaTestataFatturaFornitore.TotaleImpAcconto = RigheDati.Current("TOTALEIMPACCONTO")
            StrutturaTestataFatturaFornitore.TotaleImpSplitAcconto = RigheDati.Current("TOTALEIMPSPLITACCONTO")
            StrutturaTestataFatturaFornitore.SentContabilita = RigheDati.Current("SENTCONTABILITA")
            ' As with the other flags, a null or empty
            ' ALLINEAMENTOSCADENZE means False.
            If (RigheDati.Current("ALLINEAMENTOSCADENZE") & "").trim <> "" Then
                StrutturaTestataFatturaFornitore.AllineamentoScadenze = Boolean.Parse((RigheDati.Current("ALLINEAMENTOSCADENZE") & ""))
            Else
                StrutturaTestataFatturaFornitore.AllineamentoScadenze = False
            End If
            StrutturaTestataFatturaFornitore.PreFattura = RigheDati.Current("PREFATTURA")
            StrutturaTestataFatturaFornitore.BolloVirtuale = RigheDati.Current("BOLLOVIRTUALE")
            StrutturaTestataFatturaFornitore.ImportoBollo = RigheDati.Current("IMPORTOBOLLO")
            StrutturaTestataFatturaFornitore.Cig = RigheDati.Current("CIG")
            StrutturaTestataFatturaFornitore.Cup = RigheDati.Current("CUP")
            StrutturaTestataFatturaFornitore.TotaleOmaggi = RigheDati.Current("TOTALEOMAGGI")
            StrutturaTestataFatturaFornitore.ChiaveNotifica = RigheDati.Current("CHIAVENOTIFICA")
            StrutturaTestataFatturaFornitore.IdSdi = RigheDati.Current("IDSDI")
            StrutturaTestataFatturaFornitore.BancaAppPag = RigheDati.Current("BANCAAPPOGGIO")
            StrutturaTestataFatturaFornitore.BancaFornitore = RigheDati.Current("BANCAFORN")
            StrutturaTestataFatturaFornitore.DataCompetenza = RigheDati.Current("DATACOMPETENZA")
            StrutturaTestataFatturaFornitore.TotRitenuta = RigheDati.Current("TOTALERITENUTA")
            StrutturaTestataFatturaFornitore.TotEsenzione = RigheDati.Current("TOTESENZIONE")
            StrutturaTestataFatturaFornitore.CausCont = RigheDati.Current("CAUSCONT")
            StrutturaTestataFatturaFornitore.TotEnasarco = RigheDati.Current("TOTENASARCO")
            StrutturaTestataFatturaFornitore.FornitoreIntra = RigheDati.Current("FORNITOREINTRA")
            StrutturaTestataFatturaFornitore.BancaAppForz = RigheDati.Current("BANCAAPPFORZ")
            StrutturaTestataFatturaFornitore.CodContatoreProto = RigheDati.Current("CODICECONTPROTO")
            StrutturaTestataFatturaFornitore.FattDaRice = RigheDati.Current("FATTDARICE")
            StrutturaTestataFatturaFornitore.DataFattDaRice = RigheDati.Current("DATAFATTDARICE")
            StrutturaTestataFatturaFornitore.StrErContabili = RigheDati.Current("ERCONTABILI")

            ' The stored value is converted straight to the enum, and CType from a number does not
            ' check that the number is a defined member of StatoApprovazioneDoc.
            StrutturaTestataFatturaFornitore.StatoApprovazione = CType(RigheDati.Current("STATOAPPROVAZIONE"), TelnoVan.TelnoVan.StatoApprovazioneDoc)
            StrutturaTestataFatturaFornitore.KTicketCostAppr = RigheDati.Current("KTICKETCOSTAPP")
            StrutturaTestataFatturaFornitore.Riferimenti = RigheDati.Current("RIFERIMENTI")
            StrutturaTestataFatturaFornitore.IdDocumentoEsterno = RigheDati.Current("IDESTERNO")
            StrutturaTestataFatturaFornitore.TotaliForzati = RigheDati.Current("TOTALIFORZATI")
            StrutturaTestataFatturaFornitore.EseguitoSUddCoan = RigheDati.Current("ESEGUITOSUDDCOAN")
            StrutturaTestataFatturaFornitore.ControllaRatRis = RigheDati.Current("CONTROLLARATRIS")
            StrutturaTestataFatturaFornitore.DataUltimoPagamento = RigheDati.Current("DATAULTPAG")
            Return StrutturaTestataFatturaFornitore
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            ' Callers that add the result to a list without checking it will store Nothing for
            ' rows that failed to map.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns its connection for the lifetime of the call, so it must not be used when the read has
    ''' to take part in a caller's transaction.
    ''' </summary>
    Public Function RecuperaTestataFatturaFornitore(ByVal Chiave As Integer) As TestataFatturaFornitore
        Dim DBdata As New OdbcConnection
        Try
            'Carico la struttura dei rows
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passes Nothing as the transaction, so the command runs outside any transaction on
            ' this new connection.
            Dim ListaStrutture As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return ListaStrutture
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the case where Open succeeded but the query threw, so the connection is not
            ' left open after an error.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller keeps ownership of DBdata: it must already be open, and it is neither opened nor
    ''' closed here.
    ''' </summary>
    Public Function RecuperaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataFatturaFornitore
        Try
            'Carico la struttura dei rows
            Return RecuperaTestataFatturaFornitore(DBdata, Nothing, Chiave)
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataFatturaFornitore
        Try
            'Carico la struttura dei rows
            Dim StrutturaDaRitornare As New TestataFatturaFornitore
            ' Chiave is an Integer, so only digits (and possibly a minus sign) reach the SQL text;
            ' the DITTA test also accepts rows with no company, which counts them as shared by
            ' every company.
            Dim SQLString As String = "SELECT * FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE=" & Chiave
            Dim SQLCommand As OdbcCommand
            ' When a transaction is given it has to belong to DBdata, and the command is enlisted
            ' in it so that the read sees the transaction's uncommitted changes.
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so the parameter name is only a label;
            ' appending "" binds an empty string when Login.Azienda is Nothing.
            SQLCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim Tabella As New DataTable
            SQLDataAdapter.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator
            ' If more than one row matched, each mapping overwrites the previous one and the last
            ' row returned is kept.
            While RigheDati.MoveNext
                StrutturaDaRitornare = RiempiStrutturaTestataFatturaFornitore(RigheDati)
            End While
            Return StrutturaDaRitornare
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens and closes its own connection, like the single-key loader, and returns Nothing if
    ''' anything fails.
    ''' </summary>
    Public Function RecuperaListaTestataFatForDaListaChiavi(ByVal ListaChiavi As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            'Carico la struttura dei rows
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaStrutture As ArrayList = RecuperaListaTestataFatForDaListaChiavi(DBdata, Nothing, ListaChiavi)
            DBdata.Close()
            Return ListaStrutture
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction; the connection stays open
    ''' afterwards.
    ''' </summary>
    Public Function RecuperaListaTestataFatForDaListaChiavi(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String) As ArrayList
        Try
            'Carico la struttura dei rows
            Return RecuperaListaTestataFatForDaListaChiavi(DBdata, Nothing, ListaChiavi)
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaTestataFatForDaListaChiavi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String) As ArrayList
        Try
            'Carico la struttura dei rows
            Dim StrutturaDaRitornare As New ArrayList
            ' The key list is pasted into the SQL text, so only digits, whitespace, commas and
            ' hyphens are allowed: "12, 15,20" passes, while "12;x" throws ArgumentException,
            ' which is logged and returns Nothing. An empty string also matches the pattern.
            If Not Regex.IsMatch(ListaChiavi & "", "^[0-9\s,\-]*$") Then Throw New ArgumentException("Lista chiavi non valida")
            ' Results are ordered by NUMEROFATTURA, not by the order of the keys in ListaChiavi; a
            ' key that appears twice in the list still matches its row only once.
            Dim SQLString As String = "SELECT * FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE IN(" & ListaChiavi & ") ORDER BY NUMEROFATTURA"
            Dim SQLCommand As OdbcCommand
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            SQLCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim Tabella As New DataTable
            SQLDataAdapter.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' A row that fails to map is added as Nothing, so callers iterating this list may
                ' meet Nothing entries among the headers.
                StrutturaDaRitornare.Add(RiempiStrutturaTestataFatturaFornitore(RigheDati))
            End While
            Return StrutturaDaRitornare
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as the other self-contained loaders: open, delegate with no
    ''' transaction, close in Finally.
    ''' </summary>
    Public Function RecuperaListaTestataFattForDaChiaveDDT(ByVal ChiaveDDT As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            'Carico la struttura dei rows
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaStrutture As ArrayList = RecuperaListaTestataFattForDaChiaveDDT(DBdata, Nothing, ChiaveDDT)
            DBdata.Close()
            Return ListaStrutture
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction on a connection the caller has already opened and will close.
    ''' </summary>
    Public Function RecuperaListaTestataFattForDaChiaveDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer) As ArrayList
        Try
            'Carico la struttura dei rows
            Return RecuperaListaTestataFattForDaChiaveDDT(DBdata, Nothing, ChiaveDDT)
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the invoice headers that have at least one row linked to the given DDT key through
    ''' CHIAVEDDT in dt_fatfor_rows.
    ''' </summary>
    Public Function RecuperaListaTestataFattForDaChiaveDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As ArrayList
        Try
            'Carico la struttura dei rows
            Dim SQLString As String = "SELECT * FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE IN ("
            ' Because of the IN subquery, an invoice with several rows from the same DDT appears
            ' only once; the company filter is applied to both the header table and the rows
            ' table.
            SQLString &= " SELECT CHIAVEFATTURA FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVEDDT=" & ChiaveDDT
            SQLString &= ")"
            Dim SQLCommand As OdbcCommand
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' The two parameters fill the two "?" placeholders in order: the first is for the
            ' header table and the second for the subquery, and both carry the same company value.
            SQLCommand.Parameters.AddWithValue("DITTA1", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("DITTA2", Login.Azienda & "")
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim Tabella As New DataTable
            SQLDataAdapter.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator
            Dim StrutturaDaRitornare As New ArrayList
            ' There is no ORDER BY in this query, so the list follows whatever order the database
            ' returns; an empty list means no invoice matched.
            While RigheDati.MoveNext
                StrutturaDaRitornare.Add(RiempiStrutturaTestataFatturaFornitore(RigheDati))
            End While
            Return StrutturaDaRitornare
        Catch ex As Exception
            'In caso di errore ritorno una struttura vuota
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing here means an error occurred, which differs from the empty list returned
            ' when no invoice references the DDT.
            Return Nothing
        End Try
    End Function
#End Region
End Class
