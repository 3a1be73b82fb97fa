' Reads purchase order rows from the dt_ordacq_rows table and turns each data row into a
' RigaOrdineAcquisto value. Both lookups come in three overloads. The first looks up by row key.
' The second looks up by order, product, job code, price, nine discounts and price-confirmation
' state. In each lookup, one overload opens its own connection from Login.DBAziendaString, one
' takes an existing connection, and one also takes an optional transaction and runs the query.
' Each query result is walked with an enumerator and every row goes through
' RiempiStrutturaRigaOrdineAcquisto, so the last matching row is the one returned. Every method
' logs exceptions with Utility.LogRecord and returns Nothing instead of throwing.
Imports System.Data.Odbc


Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Riempie la struttura della riga ordine con i dati della riga corrente
    ''' </summary>
    ''' <param name="RigheDati">L'enumeratore posizionato sulla riga da leggere</param>
    ''' <param name="ArrayNote">Le note della riga, oppure Nothing</param>
    ''' <returns>La riga ordine</returns>
    Public Function RiempiStrutturaRigaOrdineAcquisto(ByVal RigheDati As System.Collections.IEnumerator, ByVal ArrayNote As System.Collections.ArrayList) As RigaOrdineAcquisto
        ' Columns are read by name from RigheDati.Current, so the caller must already have
        ' advanced the enumerator with MoveNext. A column read directly with CInt, CStr, CDec,
        ' CDbl or CBool that holds NULL or unconvertible text throws. The Catch then logs it and
        ' returns Nothing, so one bad column discards the whole row.
        Try
            Dim RigaOrd As RigaOrdineAcquisto = Nothing
            RigaOrd.Chiave = CInt(RigheDati.Current("CHIAVE"))
            RigaOrd.ChiaveOrdine = CInt(RigheDati.Current("CHIAVEORDINE"))
            RigaOrd.NumeroOrdine = CStr(RigheDati.Current("NUMEROORDINE"))
            RigaOrd.DataOrdine = CInt(RigheDati.Current("DATAORDINE"))
            RigaOrd.RigaOrdine = CInt(RigheDati.Current("RIGAORDINE"))
            RigaOrd.Fornitore = CStr(RigheDati.Current("CODICEFORNITORE"))
            RigaOrd.Causale = CStr(RigheDati.Current("CAUSALE"))
            RigaOrd.DataConsegnaRichiesta = CInt(RigheDati.Current("DATACONSEGNARICHIESTA"))
            RigaOrd.DataConsegnaConfermata = CInt(RigheDati.Current("DATACONSEGNACONFERMATA"))
            RigaOrd.DataCreazioneRiga = CInt(RigheDati.Current("DATACREAZIONERIGA"))
            ' The stored number is cast to the enumeration without any range check, as are
            ' PREZZODADEFINIRE and PRIORITA below, so an unknown number yields an enum value with
            ' no named member.
            RigaOrd.TipoRiga = CType(CInt(RigheDati.Current("TIPORIGA")), TelnoVan.TelnoVan.TipoRigaCicloAttivo)
            RigaOrd.Prodotto = CStr(RigheDati.Current("CODICEPRODOTTO"))
            RigaOrd.Magazzino = CStr(RigheDati.Current("MAGAZZINO"))
            RigaOrd.UnitaMisura = CStr(RigheDati.Current("UM"))
            RigaOrd.Quantita = CDec(RigheDati.Current("QUANTITA"))
            RigaOrd.Valuta = CStr(RigheDati.Current("VALUTA"))
            RigaOrd.Prezzo = CDec(RigheDati.Current("PREZZO"))
            RigaOrd.Sconto1 = CDec(RigheDati.Current("SCONTO1"))
            RigaOrd.Sconto2 = CDec(RigheDati.Current("SCONTO2"))
            RigaOrd.Sconto3 = CDec(RigheDati.Current("SCONTO3"))
            RigaOrd.Sconto4 = CDec(RigheDati.Current("SCONTO4"))
            RigaOrd.Sconto5 = CDec(RigheDati.Current("SCONTO5"))
            RigaOrd.Sconto6 = CDec(RigheDati.Current("SCONTO6"))
            RigaOrd.Sconto7 = CDec(RigheDati.Current("SCONTO7"))
            RigaOrd.Sconto8 = CDec(RigheDati.Current("SCONTO8"))
            RigaOrd.Sconto9 = CDec(RigheDati.Current("SCONTO9"))
            RigaOrd.ConfermaPrz = CType(CInt(RigheDati.Current("PREZZODADEFINIRE")), TelnoVan.TelnoVan.StatoConfermaPrezzo)
            RigaOrd.Riferimenti = CStr(RigheDati.Current("RIFERIMENTI"))
            RigaOrd.DataRiferimenti = CInt(RigheDati.Current("DATARIFERIMENTI"))
            ' Concatenating with an empty string turns a NULL column into text, and trimming plus
            ' upper-casing makes the match tolerant. For example " p " becomes "P" and maps to
            ' Parziale, while NULL, blank or any unknown code falls back to NonIniziata.
            Select Case (RigheDati.Current("AVANZAMETOBOLLETTAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaOrd.AvanzamentoBollettazione = AvanzamentoOrdineAcquisto.NonIniziata
                Case "P"
                    RigaOrd.AvanzamentoBollettazione = AvanzamentoOrdineAcquisto.Parziale
                Case "C"
                    RigaOrd.AvanzamentoBollettazione = AvanzamentoOrdineAcquisto.Completata
                Case Else
                    RigaOrd.AvanzamentoBollettazione = AvanzamentoOrdineAcquisto.NonIniziata
            End Select
            ' Billed value, received quantity, invoiced value and fulfilled quantity are converted
            ' to Double, while prices, discounts and the ordered quantity are Decimal.
            RigaOrd.ValoreBollettato = CDbl(RigheDati.Current("VALOREBOLLETTATO"))
            RigaOrd.DataArrivoEffettivo = CInt(RigheDati.Current("DATAARRIVOEFFETTIVO"))
            RigaOrd.QuantitaRicevuta = CDbl(RigheDati.Current("QUANTITARICEVUTA"))
            ' Same mapping as the billing-progress column above, applied to invoicing progress;
            ' missing or unknown codes also mean NonIniziata.
            Select Case (RigheDati.Current("AVANZAMETOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaOrd.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.NonIniziata
                Case "P"
                    RigaOrd.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Parziale
                Case "C"
                    RigaOrd.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Completata
                Case Else
                    RigaOrd.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.NonIniziata
            End Select
            RigaOrd.ValoreFatturato = CDbl(RigheDati.Current("VALOREFATTURATO"))
            RigaOrd.QuantitaEvasa = CDbl(RigheDati.Current("QUANTITAEVASA"))
            RigaOrd.CodiceCommessa = CStr(RigheDati.Current("CODICECOMMESSA"))
            ' Only blank, A, B and C are mapped and there is no Case Else, so any other code
            ' leaves CreaComponenteInCommessa with whatever value RigaOrd already held.
            Select Case (RigheDati.Current("CREACOMPONENTEINCOMMESSA") & "").ToString.Trim.ToUpper
                Case ""
                    RigaOrd.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.NonCreare
                Case "A"
                    RigaOrd.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaAggiuntivo
                Case "B"
                    RigaOrd.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaAnticipi
                Case "C"
                    RigaOrd.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaComponente
            End Select
            RigaOrd.VoceDiCosto = CStr(RigheDati.Current("VOCEDICOSTO"))
            RigaOrd.LineaProduzione = CStr(RigheDati.Current("LINEAPRODUZIONE"))
            ' Starts at False so that a NULL or blank column is never parsed. Otherwise
            ' Boolean.Parse accepts True or False in any letter case with surrounding spaces, and
            ' any other text throws, making the whole function return Nothing.
            RigaOrd.SaldaRigaOrdine = False
            If (RigheDati.Current("SALDARIGAORDINE") & "").ToString.Trim <> "" Then RigaOrd.SaldaRigaOrdine = Boolean.Parse(CStr(RigheDati.Current("SALDARIGAORDINE")))
            ' ArrayList.Clone makes a shallow copy, so later changes to the caller's list do not
            ' alter this row's list, though the note objects themselves are shared. When ArrayNote
            ' is Nothing, ListaNote is not assigned here.
            If ArrayNote IsNot Nothing Then RigaOrd.ListaNote = CType(ArrayNote.Clone(), System.Collections.ArrayList)
            RigaOrd.ChiaveOrdPrgOri = CInt(RigheDati.Current("CHIAVEORDPRGORI"))
            RigaOrd.ChiaveRigaPrgOri = CInt(RigheDati.Current("CHIAVERIGAPRGORI"))
            RigaOrd.AvanQtaConfPrg = CDec(RigheDati.Current("AVANQTACONFPRG"))
            RigaOrd.DataAppr = CInt(RigheDati.Current("DATAAPPR"))
            RigaOrd.DescProdotto = CStr(RigheDati.Current("DESCPRODOTTO"))
            RigaOrd.CodiceIVA = CStr(RigheDati.Current("CODICEIVA"))
            RigaOrd.Priorita = CType(CInt(RigheDati.Current("PRIORITA")), FunzioniAnagrafiche.Priorita)
            RigaOrd.CentroDiCosto = CStr(RigheDati.Current("CENTRODICOSTO"))
            RigaOrd.KKit = CInt(RigheDati.Current("KKIT"))
            RigaOrd.EtichetteStampate = CBool(RigheDati.Current("ETICHETTESTAMPATE"))
            RigaOrd.PrezzoScontato = CDec(RigheDati.Current("PREZZOSCONTATO"))
            RigaOrd.PrezzoScontatoVa = CDec(RigheDati.Current("PREZZOSCONTATOVA"))
            RiempiStrutturaRigaOrdineAcquisto = RigaOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The lookup loops assign this result like any other, so a last row that fails to
            ' convert makes the whole lookup return Nothing.
            RiempiStrutturaRigaOrdineAcquisto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la riga di un ordine a partire dalla sua chiave
    ''' </summary>
    ''' <param name="Chiave">La chiave della riga ordine</param>
    ''' <returns>La riga ordine</returns>
    Public Function RecuperaRigaOrdineAcquisto(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineAcquisto
        ' Owns its connection: sets the company connection string, opens it, delegates to the
        ' connection-based overload and closes it.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RigaOrd As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBdata.Close()
            RecuperaRigaOrdineAcquisto = RigaOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaOrdineAcquisto = Nothing
        Finally
            ' Runs on both paths, so the connection is closed even when Open or the lookup throws
            ' before the explicit Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la riga di un ordine a partire dalla sua chiave
    ''' </summary>
    ''' <param name="DBdata">La connessione al database</param>
    ''' <param name="Chiave">La chiave della riga ordine</param>
    ''' <returns>La riga ordine</returns>
    Public Function RecuperaRigaOrdineAcquisto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineAcquisto
        Try
            Dim RigaOrd As RigaOrdineAcquisto
            ' Passes Nothing as the transaction, so the query runs outside any transaction on the
            ' given connection.
            RigaOrd = RecuperaRigaOrdineAcquisto(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            RecuperaRigaOrdineAcquisto = RigaOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaOrdineAcquisto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la riga di un ordine a partire dalla sua chiave
    ''' </summary>
    ''' <param name="DBdata">La connessione al database</param>
    ''' <param name="DBdataTran">La tansazione nel cui contesto dovrà essere chiamata la funzione</param>
    ''' <param name="Chiave">La chiave della riga ordine</param>
    ''' <returns>La riga ordine</returns>
    Public Function RecuperaRigaOrdineAcquisto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdineAcquisto
        Try
            Dim RigaOrd As RigaOrdineAcquisto = Nothing
            ' The company filter accepts rows whose DITTA is NULL, empty or equal to the current
            ' company, so shared rows are found too. Chiave is an Integer, so appending it yields
            ' a plain number in the SQL text.
            Dim MySql As String = "SELECT * FROM dt_ordacq_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim MyCmd As System.Data.Odbc.OdbcCommand = Nothing
            ' With a transaction, the command is created inside it so that it runs in that
            ' transaction's context on the same connection.
            If DBdataTran IsNot Nothing Then
                MyCmd = New System.Data.Odbc.OdbcCommand(MySql, DBdata, DBdataTran)
            Else
                MyCmd = New System.Data.Odbc.OdbcCommand(MySql, DBdata)
            End If
            ' ODBC binds ? markers by position rather than by the name given here. A Nothing
            ' company is sent as an empty string.
            MyCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim MyDataAdapt As New System.Data.Odbc.OdbcDataAdapter(MyCmd)
            Dim MyRs As New System.Data.DataTable()
            MyDataAdapt.Fill(MyRs)
            Dim MyRighe As System.Collections.IEnumerator = MyRs.Rows.GetEnumerator()
            ' If several rows match, each is filled in turn and only the last is returned; with no
            ' match the result stays Nothing.
            While MyRighe.MoveNext()
                Dim ArrNote As System.Collections.ArrayList = Nothing
                ' Notes are loaded through the same connection and transaction, keyed by the row's
                ' own CHIAVE, before the row is built so they can be cloned into it.
                If RecuperaNote Then ArrNote = RecuperaNoteRigaOrdine(DBdata, DBdataTran, CInt(MyRighe.Current("CHIAVE")), ModalitaRecuperaNote)
                RigaOrd = RiempiStrutturaRigaOrdineAcquisto(MyRighe, ArrNote)
            End While
            RecuperaRigaOrdineAcquisto = RigaOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaOrdineAcquisto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la riga di un ordine utilizzando gli altri campi
    ''' </summary>
    ''' <param name="ChiaveOrdine">La chiave dell'ordine</param>
    ''' <returns>La riga ordine</returns>
    Public Function RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo(ByVal ChiaveOrdine As Integer, ByVal CodiceProdotto As String, ByVal CodiceCommessa As String, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo) As RigaOrdineAcquisto
        ' Owns its connection like the key-based overload above, and its Finally closes it on
        ' every path.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RigaOrd As RigaOrdineAcquisto = RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo(DBdata, ChiaveOrdine, CodiceProdotto, CodiceCommessa, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz)
            DBdata.Close()
            RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo = RigaOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la riga di un ordine utilizzando gli altri campi
    ''' </summary>
    ''' <param name="DBdata">La connessione al database</param>
    ''' <param name="ChiaveOrdine">La chiave dell'ordine</param>
    ''' <returns>La riga ordine</returns>
    Public Function RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal CodiceProdotto As String, ByVal CodiceCommessa As String, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo) As RigaOrdineAcquisto
        Try
            ' Runs the search outside any transaction on the given connection.
            RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo = RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo(DBdata, Nothing, ChiaveOrdine, CodiceProdotto, CodiceCommessa, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la riga di un ordine utilizzando gli altri campi
    ''' </summary>
    ''' <param name="DBdata">La connessione al database</param>
    ''' <param name="DBdataTran">La tansazione nel cui contesto dovrà essere chiamata la funzione</param>
    ''' <param name="ChiaveOrdine">La chiave dell'ordine</param>
    ''' <returns>La riga ordine</returns>
    Public Function RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceProdotto As String, ByVal CodiceCommessa As String, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo) As RigaOrdineAcquisto
        Try
            Dim RigaOrd As RigaOrdineAcquisto = Nothing
            Dim MyRs As System.Data.DataTable
            Dim MyDataAdapt As System.Data.Odbc.OdbcDataAdapter
            Dim MyRighe As System.Collections.IEnumerator
            Dim MyCmd As System.Data.Odbc.OdbcCommand
            Dim MySql As String
            ' Unlike the key lookup, DITTA must equal the current company exactly, so rows with
            ' NULL or blank DITTA are not found unless the company is itself blank. ChiaveOrdine
            ' is appended as a plain integer.
            MySql = "SELECT * FROM dt_ordacq_rows WHERE DITTA=? AND CHIAVEORDINE=" & ChiaveOrdine
            MySql &= " AND CODICEPRODOTTO=?"
            MySql &= " AND CODICECOMMESSA=?"
            ' Decimal.ToString follows the current culture, so a comma separator is replaced with
            ' a dot for the SQL literal; for example 12,50 becomes 12.50. The price and all nine
            ' discounts are compared by equality, so each must match the stored value.
            MySql &= " AND PREZZO=" & Prezzo.ToString.Replace(",", ".")
            MySql &= " AND SCONTO1=" & Sconto1.ToString.Replace(",", ".")
            MySql &= " AND SCONTO2=" & Sconto2.ToString.Replace(",", ".")
            MySql &= " AND SCONTO3=" & Sconto3.ToString.Replace(",", ".")
            MySql &= " AND SCONTO4=" & Sconto4.ToString.Replace(",", ".")
            MySql &= " AND SCONTO5=" & Sconto5.ToString.Replace(",", ".")
            MySql &= " AND SCONTO6=" & Sconto6.ToString.Replace(",", ".")
            MySql &= " AND SCONTO7=" & Sconto7.ToString.Replace(",", ".")
            MySql &= " AND SCONTO8=" & Sconto8.ToString.Replace(",", ".")
            MySql &= " AND SCONTO9=" & Sconto9.ToString.Replace(",", ".")
            ' The price-confirmation state is appended directly to the SQL text and compared with
            ' PREZZODADEFINIRE, the same column that is read back into ConfermaPrz.
            MySql &= " AND PREZZODADEFINIRE=" & ConfermaPrz
            If DBdataTran IsNot Nothing Then
                MyCmd = New System.Data.Odbc.OdbcCommand(MySql, DBdata, DBdataTran)
            Else
                MyCmd = New System.Data.Odbc.OdbcCommand(MySql, DBdata)
            End If
            ' These three values fill the ? markers in the order they appear in the text: company,
            ' product, then job code. Adding or moving a ? therefore requires the same change in
            ' parameter order. Nothing codes are sent as empty strings, so they match blank
            ' columns but not NULL ones.
            MyCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            MyCmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
            MyCmd.Parameters.AddWithValue("@CODICECOMMESSA", If(CodiceCommessa, ""))
            MyDataAdapt = New System.Data.Odbc.OdbcDataAdapter(MyCmd)
            MyRs = New System.Data.DataTable()
            MyDataAdapt.Fill(MyRs)
            MyRighe = MyRs.Rows.GetEnumerator()
            ' Notes are never loaded here. When several rows share all compared values, only the
            ' last one read is returned; with none the result is Nothing.
            While MyRighe.MoveNext()
                RigaOrd = RiempiStrutturaRigaOrdineAcquisto(MyRighe, Nothing)
            End While
            RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo = RigaOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaOrdineAcquistoDaOrdineProdottoCommessaPrezzo = Nothing
        End Try
    End Function

End Class
