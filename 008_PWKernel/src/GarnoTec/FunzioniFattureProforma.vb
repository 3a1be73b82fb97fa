' Reads and inserts proforma invoice rows in the dt_fatpro_rows table over ODBC. Each reader comes
' in three overloads: one opens its own connection from Login.DBAziendaString, one takes an open
' connection, and one also takes a transaction; the first two pass through to the third. Every row
' query keeps only rows whose STATO is empty or null and whose DITTA is empty, null or equal to
' Login.Azienda, and turns each DataRow into a structure through
' RiempiStrutturaRigaFatturaProforma. Readers log any exception and return Nothing, while inserts
' return -1. Inserts run inside a transaction that is committed only when a positive row key comes
' back and rolled back otherwise.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports ConvalidateSerialKey
Imports PWKernel.FunzioniCommenti

Namespace Global.PWKernel
Partial Public Class FunzioniFattureProforma
    '*******************************************************************
    ' Classe per la gestione delle funzioni della Fattura Proforma
    '*******************************************************************


    Public Function RecuperaRigheFattureProformaDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        ' The connection is created outside the Try so the Finally block can still test its State
        ' and close it when Open or the query throws.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' A null transaction makes the worker overload build its command on the bare
            ' connection, so the query runs outside any transaction.
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaRigheFattureProformaDaChiaviRighe = RecuperaRigheFattureProformaDaChiaviRighe(DBdata, DBdataTran, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)

            ' On success the connection is closed here and again guarded in Finally; the Finally
            ' check only closes it if an exception left it open.
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure, while a query that matches no rows returns an empty
            ' ArrayList, so callers must tell the two apart.
            RecuperaRigheFattureProformaDaChiaviRighe = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection is left
    ''' open for the caller to manage.
    ''' </summary>
    Public Function RecuperaRigheFattureProformaDaChiaviRighe(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            RecuperaRigheFattureProformaDaChiaviRighe = RecuperaRigheFattureProformaDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFattureProformaDaChiaviRighe = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Worker overload used by the other two. ListaChiavi and FiltroTipoRiga are comma-separated
    ''' lists in the form SegnapostiLista accepts, and each value is bound as a parameter instead of
    ''' being pasted into the SQL.
    ''' </summary>
    Public Function RecuperaRigheFattureProformaDaChiaviRighe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim RigheFatture As New ArrayList
            ' Rows with any non-empty STATO are excluded, and rows with no DITTA are shared by
            ' every company, so they match whatever Login.Azienda holds.
            Dim SQLString As String = "SELECT * FROM dt_fatpro_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim ValoriTipoRiga As New ArrayList
            Dim ValoriChiavi As New ArrayList
            ' An empty FiltroTipoRiga leaves out the TIPORIGA condition entirely, so rows of every
            ' type are returned.
            If FiltroTipoRiga <> "" Then
                SQLString = SQLString & " AND TIPORIGA IN (" & SegnapostiLista(FiltroTipoRiga, ValoriTipoRiga) & ")"
            End If
            ' Rows come back sorted by CHIAVE, not in the order the keys were listed. An empty
            ' ListaChiavi makes SegnapostiLista throw, so the method returns Nothing rather than
            ' an empty list.
            SQLString = SQLString & " AND CHIAVE IN (" & SegnapostiLista(ListaChiavi, ValoriChiavi) & ") ORDER BY CHIAVE"
            Dim cmd As OdbcCommand = Nothing
            ' A transaction must be attached to the command when one is open on the connection,
            ' otherwise the ODBC command cannot run on it.
            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(SQLString, DBdata)
            End If
            ' ODBC binds parameters by position, not by name, so they must be added in the order
            ' the question marks appear: DITTA first, then every TIPORIGA value, then every CHIAVE
            ' value. Appending an empty string turns a Nothing company into "", which matches the
            ' DITTA='' condition.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For i As Integer = 0 To ValoriTipoRiga.Count - 1
                cmd.Parameters.AddWithValue("@TIPORIGA" & i, ValoriTipoRiga(i))
            Next
            For i As Integer = 0 To ValoriChiavi.Count - 1
                cmd.Parameters.AddWithValue("@CHIAVE" & i, ValoriChiavi(i))
            Next
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim myDatatable As DataTable = New DataTable
            ' The adapter opens and closes the connection only when it is closed; here it is
            ' already open, so it stays open for the note lookups in the loop.
            da.Fill(myDatatable)
            Dim index As IEnumerator = myDatatable.Rows.GetEnumerator
            While index.MoveNext
                Dim ListaNote As ArrayList = Nothing
                ' Notes are fetched with one extra query per row, on the same connection and
                ' transaction, using the row's CHIAVE converted to Integer; when RecuperaNote is
                ' False the row is built with a Nothing note list.
                If RecuperaNote Then
                    ListaNote = RecuperaNoteRigaFatturaProforma(DBdata, DBdataTran, CType(index.Current("CHIAVE"), Integer), ModalitaRestituzioneNote)
                End If
                RigheFatture.Add(RiempiStrutturaRigaFatturaProforma(index, ListaNote))
            End While
            RecuperaRigheFattureProformaDaChiaviRighe = RigheFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFattureProformaDaChiaviRighe = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Turns a comma-separated list into one "?" per element and appends each parsed value to
    ''' Valori. Quoted elements become strings, with doubled quotes reduced to one; all other
    ''' elements must parse as Integer. For example "'A', 12 ,'O''Neil'" adds "A", 12 and "O'Neil"
    ''' and returns "?,?,?".
    ''' </summary>
    Private Function SegnapostiLista(ByVal Lista As String, ByVal Valori As ArrayList) As String
        Dim Segnaposti As String = ""
        For Each Elemento As String In Lista.Split(","c)
            Dim Valore As String = Elemento.Trim
            ' An empty element, as in "1,,2" or a trailing comma, throws; the caller's Catch then
            ' logs it and returns Nothing.
            If Valore = "" Then Throw New ArgumentException("SegnapostiLista")
            ' The length check keeps a lone "'" from being treated as a quoted empty string; it
            ' falls through to TryParse, fails and throws.
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Valori.Add(Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            Else
                Dim Numero As Integer
                ' Any text that is not quoted and not a whole Integer, such as 1.5 or abc, is
                ' rejected, so only quoted strings or integers reach the parameter list.
                If Not Integer.TryParse(Valore, Numero) Then Throw New ArgumentException("SegnapostiLista")
                Valori.Add(Numero)
            End If
            If Segnaposti <> "" Then Segnaposti = Segnaposti & ","
            Segnaposti = Segnaposti & "?"
        Next
        Return Segnaposti
    End Function
    ''' <summary>
    ''' Gets the rows linked to a sales order key, with no notes, on a connection it opens and
    ''' closes itself.
    ''' </summary>
    Public Function RecuperaRigheFatturaProformaDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheFatturaProformaDaChiaveOrdine = RecuperaRigheFatturaProformaDaChiaveOrdine(DBdata, ChiaveOrdine)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFatturaProformaDaChiaveOrdine = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for an already open connection; it passes a null transaction so the query runs
    ''' outside any transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaProformaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            RecuperaRigheFatturaProformaDaChiaveOrdine = RecuperaRigheFatturaProformaDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFatturaProformaDaChiaveOrdine = Nothing
        End Try
    End Function
    Public Function RecuperaRigheFatturaProformaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim RigheFatture As New ArrayList
            Dim objFunzioniCommenti As New FunzioniCommenti(Login)

            ' ChiaveOrdine is an Integer, so appending it straight into the SQL can only add
            ' digits and a sign. DITTA is still bound as the single positional parameter.
            Dim SQLString As String = "SELECT * FROM dt_fatpro_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEORDINE=" & ChiaveOrdine
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(SQLString, DBdata)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim myDatatable As DataTable = New DataTable
            da.Fill(myDatatable)
            Dim index As IEnumerator = myDatatable.Rows.GetEnumerator
            ' Every row is built with a Nothing note list, because this lookup never fetches
            ' notes.
            While index.MoveNext
                RigheFatture.Add(RiempiStrutturaRigaFatturaProforma(index, Nothing))
            End While
            RecuperaRigheFatturaProformaDaChiaveOrdine = RigheFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFatturaProformaDaChiaveOrdine = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gets the rows linked to a sales offer key, with no notes, on a connection it opens and
    ''' closes itself.
    ''' </summary>
    Public Function RecuperaRigheFatturaProformaDaChiaveOfferta(ByVal ChiaveOfferta As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheFatturaProformaDaChiaveOfferta = RecuperaRigheFatturaProformaDaChiaveOfferta(DBdata, ChiaveOfferta)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFatturaProformaDaChiaveOfferta = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for an already open connection; it passes a null transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaProformaDaChiaveOfferta(ByRef DBdata As OdbcConnection, ByVal ChiaveOfferta As Integer) As ArrayList
        Try
            RecuperaRigheFatturaProformaDaChiaveOfferta = RecuperaRigheFatturaProformaDaChiaveOfferta(DBdata, Nothing, ChiaveOfferta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFatturaProformaDaChiaveOfferta = Nothing
        End Try
    End Function
    Public Function RecuperaRigheFatturaProformaDaChiaveOfferta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer) As ArrayList
        Try
            Dim RigheFatture As New ArrayList
            Dim objFunzioniCommenti As New FunzioniCommenti(Login)

            ' Same filters as the order lookup, but the match is on CHIAVEOFFERTA; the Integer key
            ' goes straight into the SQL and DITTA is the only bound parameter.
            Dim SQLString As String = "SELECT * FROM dt_fatpro_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEOFFERTA=" & ChiaveOfferta
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(SQLString, DBdata)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim myDatatable As DataTable = New DataTable
            da.Fill(myDatatable)
            Dim index As IEnumerator = myDatatable.Rows.GetEnumerator
            ' Rows are added in the order the database returns them, since this query has no ORDER
            ' BY.
            While index.MoveNext
                RigheFatture.Add(RiempiStrutturaRigaFatturaProforma(index, Nothing))
            End While
            RecuperaRigheFatturaProformaDaChiaveOfferta = RigheFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheFatturaProformaDaChiaveOfferta = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies one sales order line into an existing proforma invoice as a single unit of work and
    ''' returns the new row key, or -1 on any failure.
    ''' </summary>
    Public Function InserisciRigaFatturaProformaDaOrdine(ByVal ChiaveFattura As Integer, ByVal ChiaveRigaOrdine As Integer) As Integer
        Dim DBdata As New OdbcConnection
        ' Two connections are opened: the transaction runs on DBdataRead, and DBdata is used for
        ' lookups outside that transaction.
        Dim DBdataRead As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            DBdataTran = DBdataRead.BeginTransaction()

            ' The argument order swaps the names: the connection holding the transaction goes into
            ' the callee's DBdata slot, and this method's DBdata goes into its DBdataRead slot.
            Dim ChiaveRigaInserita As Integer = InserisciRigaFatturaProformaDaOrdine(DBdataRead, DBdataTran, DBdata, ChiaveFattura, ChiaveRigaOrdine)
            ' A non-positive key is turned into an exception so that it reaches the rollback in
            ' the Catch block instead of being committed.
            If ChiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRigaFatturaProformaDaOrdine")

            DBdataTran.Commit()

            DBdataRead.Close()
            DBdata.Close()

            InserisciRigaFatturaProformaDaOrdine = ChiaveRigaInserita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' The transaction is null if an Open or BeginTransaction call failed, so only a
            ' transaction that was actually started is rolled back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            InserisciRigaFatturaProformaDaOrdine = -1
            Exit Function
        Finally
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Worker overload: DBdata and DBdataTran carry the writes and the invoice and order reads,
    ''' while DBdataRead serves product, weight, origin and client lookups outside the transaction.
    ''' Any failing step throws, which is logged, and the method returns -1 so the caller can roll
    ''' back.
    ''' </summary>
    Public Function InserisciRigaFatturaProformaDaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaOrdine As Integer) As Integer
        Try
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            ' The invoice header provides the number, date, causale, customers, currency, exchange
            ' rate and payment discount copied onto the new row; a non-positive Chiave means it
            ' was not found.
            Dim TestataFattura As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma")

            Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)

            ' The order line is loaded with its notes in Html form, because its user notes are
            ' copied further down.
            Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine = objFunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, True, ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")
            ' The order header is loaded only to confirm it exists; none of its data is used.
            If objFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine).Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")

            Dim objFunzioniProdotti As New FunzioniProdotti(Login)

            Dim Prodotto As New FunzioniProdotti.Prodotto
            Dim ChiaveRigaInserita As Integer = 0
            Dim MadeIn As String = ""
            ' These defaults are what non-product lines pass on, since only product lines look up
            ' origin data.
            Dim OriPrefEu As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato

            ' Only product lines get a computed weight and origin; every other line type takes the
            ' Else branch, with weight 0.
            If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdataRead, RigaOrdine.Prodotto, False, False)
                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                ' The product's unit weight is converted through its weight unit, and -1 is the
                ' failure marker. For example, with Quantita 10 and a converted weight of 0.25,
                ' PesoTotale is 2.5.
                Dim ConvPeso As Decimal = Utility.ConversionePesoProdotti(DBdataRead, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                If ConvPeso = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                Dim PesoTotale As Decimal = RigaOrdine.Quantita * ConvPeso

                ' MadeIn and OriPrefEu are filled by reference from the product code and are then
                ' passed into the insert.
                If Not objFunzioniAnagrafiche.RecuperaMadeInOriPrefEU(DBdataRead, (RigaOrdine.Prodotto & "").Trim, MadeIn, OriPrefEu) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & (RigaOrdine.Prodotto & "").Trim)

                ' Besides the copied fields, the literal arguments, in the order the public
                ' InserisciRigaFatturaProforma declares them, give Colli 1, an empty Nota,
                ' RiportaSuFattura False, AggiornaTestataFattura True, InserisciImballoProdotto
                ' True, CalcolaReferenza False and zero offer line and offer keys.
                ChiaveRigaInserita = InserisciRigaFatturaProforma(DBdata, DBdataTran, DBdataRead, ChiaveFattura, _
                                                         TestataFattura.NumeroFattura, _
                                                         TestataFattura.DataFattura, _
                                                         RigaOrdine.Chiave, _
                                                         RigaOrdine.ChiaveOrdine, _
                                                         TestataFattura.Causale, _
                                                         TestataFattura.IntestatarioOriginale, _
                                                         TestataFattura.ClienteFatturazione, _
                                                         TestataFattura.Valuta, _
                                                         TestataFattura.Cambio, _
                                                         RigaOrdine.DataConsegnaRichiesta, _
                                                         RigaOrdine.TipoProdotto, _
                                                         RigaOrdine.TipoRiga, _
                                                         RigaOrdine.Prodotto, _
                                                         RigaOrdine.UnitaMisura, _
                                                         RigaOrdine.Quantita, _
                                                         RigaOrdine.Prezzo, _
                                                         RigaOrdine.Sconto1, _
                                                         RigaOrdine.Sconto2, _
                                                         RigaOrdine.Sconto3, _
                                                         RigaOrdine.Sconto4, _
                                                         RigaOrdine.Sconto5, _
                                                         RigaOrdine.Sconto6, _
                                                         RigaOrdine.Sconto7, _
                                                         RigaOrdine.Sconto8, _
                                                         RigaOrdine.Sconto9, _
                                                         RigaOrdine.ScontoNC, _
                                                         RigaOrdine.Riferimenti, _
                                                         RigaOrdine.DataRiferimenti, _
                                                         RigaOrdine.CodiceIva, _
                                                         PesoTotale, _
                                                         1, _
                                                         "", _
                                                         False, _
                                                         RigaOrdine.Omaggio, _
                                                         True, _
                                                         True, _
                                                         RigaOrdine.DescrizioneProdotto, _
                                                         RigaOrdine.Consorzio, _
                                                         RigaOrdine.Associazione, _
                                                         RigaOrdine.AreaManager, _
                                                             False, _
                                                             RigaOrdine.UMVendita, _
                                                             RigaOrdine.QuantitaVendita, _
                                                             RigaOrdine.PrezzoVendita, 0, 0, _
                                                             TestataFattura.ScontoPagamento, MadeIn, OriPrefEu)
                If ChiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRigaDDT_Dati")
            Else
                ' Same argument list as the product branch, except that Peso is 0 and MadeIn and
                ' OriPrefEu keep their defaults.
                ChiaveRigaInserita = InserisciRigaFatturaProforma(DBdata, DBdataTran, DBdataRead, ChiaveFattura, _
                                                         TestataFattura.NumeroFattura, _
                                                         TestataFattura.DataFattura, _
                                                         RigaOrdine.Chiave, _
                                                         RigaOrdine.ChiaveOrdine, _
                                                         TestataFattura.Causale, _
                                                         TestataFattura.IntestatarioOriginale, _
                                                         TestataFattura.ClienteFatturazione, _
                                                         TestataFattura.Valuta, _
                                                         TestataFattura.Cambio, _
                                                         RigaOrdine.DataConsegnaRichiesta, _
                                                         RigaOrdine.TipoProdotto, _
                                                         RigaOrdine.TipoRiga, _
                                                         RigaOrdine.Prodotto, _
                                                         RigaOrdine.UnitaMisura, _
                                                         RigaOrdine.Quantita, _
                                                         RigaOrdine.Prezzo, _
                                                         RigaOrdine.Sconto1, _
                                                         RigaOrdine.Sconto2, _
                                                         RigaOrdine.Sconto3, _
                                                         RigaOrdine.Sconto4, _
                                                         RigaOrdine.Sconto5, _
                                                         RigaOrdine.Sconto6, _
                                                         RigaOrdine.Sconto7, _
                                                         RigaOrdine.Sconto8, _
                                                         RigaOrdine.Sconto9, _
                                                         RigaOrdine.ScontoNC, _
                                                         RigaOrdine.Riferimenti, _
                                                         RigaOrdine.DataRiferimenti, _
                                                         RigaOrdine.CodiceIva, _
                                                         0, _
                                                         1, _
                                                         "", _
                                                         False, _
                                                         RigaOrdine.Omaggio, _
                                                         True, _
                                                         True, _
                                                         RigaOrdine.DescrizioneProdotto, _
                                                         RigaOrdine.Consorzio, _
                                                         RigaOrdine.Associazione, _
                                                         RigaOrdine.AreaManager, _
                                                             False, _
                                                             RigaOrdine.UMVendita, _
                                                             RigaOrdine.QuantitaVendita, _
                                                             RigaOrdine.PrezzoVendita, 0, 0, _
                                                             TestataFattura.ScontoPagamento, MadeIn, OriPrefEu)
                If ChiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRigaDDT_Dati")
            End If

            ' The order line's referenza is looked up with no connection or transaction passed; a
            ' positive Chiave means one exists and must be copied to the new invoice row.
            Dim ReferenzaRiga As FunzioniOrdiniVendita.ReferenzaRiga = objFunzioniOrdiniVendita.RecuperaReferenzaRiga(RigaOrdine.Chiave)
            If ReferenzaRiga.Chiave > 0 Then
                If Not InserisciReferenzaRigaProforma(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaInserita, ReferenzaRiga.CodiceReferenza, ReferenzaRiga.DescrizioneReferenza, ReferenzaRiga.Etichette, ReferenzaRiga.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & RigaOrdine.Chiave)
            End If

            For Each nota As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                'Scrive sul dettaglio fattura pro-forma le note di utente che devono essere riportate sulla fattura
                If (nota.CampiCodice.Item("TIPONOTA") = TipoNota.Utente AndAlso CBool(nota.CampiCodice.Item("RIPORTASUFATTURA"))) Then
                    If Not InserisciNotaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaInserita, TestataFattura.Chiave, nota.pa, CType(nota.CampiCodice.Item("TIPONOTA"), TipoNota), False) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                End If
            Next


            Dim FunzioneElementi As New FunzioniElementi(Login)
            ' The original account holder of the invoice is loaded without addresses, because only
            ' the record itself is needed to work out the client referenza.
            Dim cliente As FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBdataRead, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (cliente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)


            ' Client referenze for the product are worked out as of the invoice date, inside the
            ' transaction.
            Dim ReferenzeCliente As ArrayList = objFunzioniProdotti.CalcolaReferenza(DBdata, DBdataTran, RigaOrdine.Prodotto, cliente, FunzioniProdotti.TipoReferenza.Cliente, TestataFattura.DataFattura)
            For Each Riferimento As FunzioniProdotti.ReferenzaProdotto In ReferenzeCliente
                Dim NoteProdotto As ArrayList = objFunzioniProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, Riferimento.Chiave)
                ' A Nothing note list means the lookup failed, unlike an empty list, so it aborts
                ' the whole insert.
                If NoteProdotto Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Riferimento.Chiave)

                For Each Nota As FunzioniProdotti.NoteReferenzaProdotto In NoteProdotto
                    'Inserisce nelle righe fattura pro-forma le note della referenza prodotto contrassegnate come riporta su fattura pro-forma
                    If Nota.RiportaSuFattureProVendita AndAlso Not Nota.RiportaSuOffertaVendita AndAlso Not Nota.RiportaSuOrdineVendita Then
                        If Not InserisciNotaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaInserita, ChiaveFattura, Nota.Nota, Nota.TipoNota, False) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma_" & Nota.Chiave)
                    End If
                Next

                ' The loop exits after the first referenza, so at most one referenza's notes are
                ' copied; the order of the list decides which one.
                Exit For
            Next


            InserisciRigaFatturaProformaDaOrdine = ChiaveRigaInserita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciRigaFatturaProformaDaOrdine = -1
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Public entry point for inserting one proforma row from explicit values. It opens two
    ''' connections, starts the transaction on the second, and returns the new row key or -1,
    ''' rolling back on any failure.
    ''' </summary>
    Public Function InserisciRigaFatturaProforma(ByVal ChiaveFattura As Integer, _
                                  ByVal NumeroFattura As String, _
                                  ByVal DataFattura As Integer, _
                                  ByVal ChiaveRigaOrdine As Integer, _
                                  ByVal ChiaveOrdine As Integer, _
                                  ByVal CausaleVendita As String, _
                                  ByVal Intestatario As String, _
                                  ByVal ClienteFatturazione As String, _
                                  ByVal Valuta As String, _
                                  ByVal Cambio As Decimal, _
                                  ByVal DataConsegnaRichiesta As Integer, _
                                  ByVal TipoProdotto As String, _
                                  ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                  ByVal Prodotto As String, _
                                  ByVal UnitaMisura As String, _
                                  ByVal Quantita As Decimal, _
                                  ByVal Prezzo As Decimal, _
                                  ByVal Sconto1 As Decimal, _
                                  ByVal Sconto2 As Decimal, _
                                  ByVal Sconto3 As Decimal, _
                                  ByVal Sconto4 As Decimal, _
                                  ByVal Sconto5 As Decimal, _
                                  ByVal Sconto6 As Decimal, _
                                  ByVal Sconto7 As Decimal, _
                                  ByVal Sconto8 As Decimal, _
                                  ByVal Sconto9 As Decimal, _
                                  ByVal ScontoNC As Decimal, _
                                  ByVal Riferimenti As String, _
                                  ByVal DataRiferimenti As Integer, _
                                  ByVal CodiceIva As String, _
                                  ByVal Peso As Decimal, _
                                  ByVal Colli As Decimal, _
                                  ByVal Nota As String, _
                                  ByVal RiportaSuFattura As Boolean, _
                                  ByVal Omaggio As Boolean, _
                                  ByVal AggiornaTestataFattura As Boolean, _
                                  ByVal InserisciImballoProdotto As Boolean, _
                                  ByVal DescProdotto As String, _
                                  ByVal Consorzio As String, _
                                  ByVal Associazione As String, _
                                  ByVal AreaManager As String, _
                                  ByVal CalcolaReferenza As Boolean, _
                                  ByVal UMVendita As String, _
                                  ByVal QuantitaVendita As Decimal, _
                                  ByVal PrezzoVendita As Decimal, _
                                  ByVal ChiaveRigaOfferta As Integer, _
                                  ByVal ChiaveOfferta As Integer, _
                                  ByVal ScontoPag As Decimal, _
                                  ByVal MadeIn As String, _
                                  ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataRead As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' The transaction belongs to DBdataRead, which is passed first as the worker's
            ' transactional connection, while DBdata is passed in the worker's read-only slot.
            DBdataTran = DBdataRead.BeginTransaction()

            Dim ChiaveRigaInserita As Integer = InserisciRigaFatturaProforma(DBdataRead, DBdataTran, DBdata, ChiaveFattura, NumeroFattura, DataFattura, ChiaveRigaOrdine, _
                                                                   ChiaveOrdine, CausaleVendita, Intestatario, _
                                                                   ClienteFatturazione, Valuta, Cambio, DataConsegnaRichiesta, _
                                                                   TipoProdotto, TipoRiga, Prodotto, UnitaMisura, Quantita, _
                                                                   Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, _
                                                                   CodiceIva, Peso, Colli, Nota, RiportaSuFattura, Omaggio, AggiornaTestataFattura, InserisciImballoProdotto, DescProdotto, Consorzio, Associazione, AreaManager, CalcolaReferenza, UMVendita, QuantitaVendita, PrezzoVendita, ChiaveRigaOfferta, ChiaveOfferta, ScontoPag, MadeIn, OriPrefEu)

            ' The worker reports failure as a non-positive key, so the throw sends control to the
            ' rollback instead of the commit.
            If ChiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRigaFatturaProforma")

            DBdataTran.Commit()

            DBdataRead.Close()
            DBdata.Close()

            InserisciRigaFatturaProforma = ChiaveRigaInserita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Rollback runs only when BeginTransaction has succeeded; an earlier Open failure
            ' leaves the transaction null.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            InserisciRigaFatturaProforma = -1
            Exit Function
        Finally
            ' Both connections are closed here on every path, including the early Exit Function
            ' from the Catch block.
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
End Class
End Namespace
