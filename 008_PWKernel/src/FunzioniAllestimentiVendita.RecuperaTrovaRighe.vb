' Reads rows of dt_allven_rows and elrelin_allven_tran through ODBC and builds RigaAllestimento,
' RigaAllestimentoInTransito, ArrayList or Hashtable results from them. Most lookups come in three
' overloads: one opens and closes its own connection from Login.DBAziendaString, one takes an open
' connection, and one also takes an optional transaction and holds the real query. The SQL text is
' built by concatenation: string values have their apostrophes doubled, decimals are rounded to
' six places with a dot separator, and type-row filters are checked by ListaValoriSql. Every
' public method catches its exceptions, logs them with Utility.LogRecord and Login.Utente, and
' returns Nothing, so for the single-row finders Nothing means either no match or a failure.
#Region "Imports"

Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

#End Region

Partial Public Class FunzioniAllestimentiVendita


#Region "Riga Allestimento"
    ''' <summary>
    ''' Uses the caller's already open connection and forwards with a Nothing transaction, so the
    ''' command is created without one.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoVenditaDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveAllestimento As Integer, _
                                                                      ByVal RecuperaNote As Boolean, _
                                                                      ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaAllestimento
        Try
            Return RecuperaRigaAllestimentoVenditaDaChiaveRigaOrdine(DBdata, Nothing, ChiaveRigaOrdine, ChiaveAllestimento, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the row of allestimento ChiaveAllestimento that is linked to order row
    ''' ChiaveRigaOrdine. Unlike the list queries, the filter requires DITTA to equal Login.Azienda
    ''' exactly and does not check STATO. If several rows match, each one is built in turn and only
    ''' the last one read is returned. With no match the result stays Nothing.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoVenditaDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                                          ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveAllestimento As Integer, _
                                                                          ByVal RecuperaNote As Boolean, _
                                                                          ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaAllestimento
        Try

            Dim RigaAllestimento As RigaAllestimento = Nothing

            Dim SqlCmd As String = ""
            'Apro il DB delle tabelle di dettaglio degli allestimenti
            Dim DSql As OdbcCommand = Nothing

            Dim Dar As OdbcDataAdapter

            'Apro la tabella delle righe
            SqlCmd = "SELECT * FROM dt_allven_rows" _
                                & " WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "'" _
                                & " AND CHIAVEALLESTIMENTO =" & ChiaveAllestimento _
                                & " AND CHIAVERIGAORDINE = " & ChiaveRigaOrdine

            ' Binding the command to DBdataTran lets the query run inside the caller's
            ' transaction; with Nothing it runs on the bare connection.
            If DBdataTran Is Nothing Then
                DSql = New OdbcCommand(SqlCmd, DBdata)
            Else
                DSql = New OdbcCommand(SqlCmd, DBdata, DBdataTran)
            End If
            Dar = New OdbcDataAdapter(DSql)
            Dim DtTable As New DataTable
            ' Fill loads every matching row into memory before the loop, so no reader is left open
            ' while PrelevaNoteRigaAllestimento is given the same connection and transaction.
            Dar.Fill(DtTable)
            Dim daRecuperare As IEnumerator = DtTable.Rows.GetEnumerator
            While daRecuperare.MoveNext
                Dim note As ArrayList = Nothing
                ' Notes are fetched for each row by its CHIAVE only when RecuperaNote is True;
                ' otherwise Nothing is passed on to RiempiStrutturaRigaAllestimento.
                If RecuperaNote = True Then
                    note = PrelevaNoteRigaAllestimento(DBdata, DBdataTran, daRecuperare.Current("CHIAVE"), ModalitaRecuperaNote)
                End If

                ' The enumerator itself is handed over, so RiempiStrutturaRigaAllestimento reads
                ' its Current row. Each pass overwrites the previous result.
                RigaAllestimento = RiempiStrutturaRigaAllestimento(daRecuperare, note)
            End While

            Return RigaAllestimento

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe di allestimento di un determinato allestimento
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVendita(ByVal ChiaveAllestimento As Integer, _
                                                     ByVal RecuperaNote As Boolean, _
                                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                        Optional ByVal DataConsegna As Integer = 0, _
                        Optional ByVal FiltroTipoRiga As String = "", _
                        Optional ByVal OrdinamentoRighePerOrdineRiga As Boolean = False) As ArrayList

        ' Owns its connection: it opens a new one from Login.DBAziendaString and closes it after
        ' the query. The Finally block closes it again if an exception left it open.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Every filter passes through unchanged to the overload that takes a connection, which
            ' in turn adds a Nothing transaction.
            Dim result As ArrayList = RecuperaRigheAllestimentoVendita(DBdata, ChiaveAllestimento, RecuperaNote, _
                                                                       ModalitaRecuperaNote, DataConsegna, _
                                                                       FiltroTipoRiga, OrdinamentoRighePerOrdineRiga)

            ' The explicit Close releases the connection on success; the Finally check then finds
            ' it closed, so the second Close runs only when a failure happened before this line.
            DBdata.Close()

            Return result
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection and adds a Nothing transaction; all filters are forwarded
    ''' as received.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveAllestimento As Integer, _
                                                     ByVal RecuperaNote As Boolean, _
                                                     ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                        Optional ByVal DataConsegna As Integer = 0, _
                        Optional ByVal FiltroTipoRiga As String = "", _
                        Optional ByVal OrdinamentoRighePerOrdineRiga As Boolean = False) As ArrayList
        Try

            Return RecuperaRigheAllestimentoVendita(DBdata, Nothing, ChiaveAllestimento, _
                                                    RecuperaNote, ModalitaRecuperaNote, _
                                                    DataConsegna, FiltroTipoRiga, OrdinamentoRighePerOrdineRiga)
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the list of rows of one allestimento. DITTA may be NULL, empty or Login.Azienda, so
    ''' rows stored without a company are included. Only rows whose STATO is NULL or empty are read.
    ''' The optional defaults let transactional callers pass just the key, with notes off and the
    ''' TextBox mode.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, _
                                                     Optional ByVal RecuperaNote As Boolean = False, _
                                                     Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox, _
                        Optional ByVal DataConsegna As Integer = 0, _
                        Optional ByVal FiltroTipoRiga As String = "", _
                        Optional ByVal OrdinamentoRighePerOrdineRiga As Boolean = False) As ArrayList
        Try
            Dim RigheAllestimento As New ArrayList

            Dim SqlCmd As String = ""
            'Apro il DB delle tabelle di dettaglio degli allestimenti
            Dim DSql As OdbcCommand = Nothing
            Dim Dar As OdbcDataAdapter

            'Apro la tabella delle righe
            SqlCmd = "SELECT * FROM dt_allven_rows" _
                              & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA= '" & Replace(Login.Azienda, "'", "''") & "')" _
                              & " AND (STATO IS NULL OR STATO='')"
            ' ChiaveAllestimento is an Integer, so it is appended as plain digits with no quoting.
            SqlCmd = SqlCmd & " AND CHIAVEALLESTIMENTO=" & ChiaveAllestimento


            ' A DataConsegna of zero or below turns the delivery filter off. A positive value
            ' keeps rows whose DATACONSEGNARICHIESTA is less than or equal to it; for example, 5
            ' keeps rows with 3 and 5 but not 6.
            If DataConsegna > 0 Then
                SqlCmd = SqlCmd & " AND DATACONSEGNARICHIESTA<=" & DataConsegna
            End If

            ' After ListaValoriSql has checked its shape, FiltroTipoRiga is placed into the IN
            ' list exactly as written; for example, 'A','B' gives TIPORIGA IN ('A','B'). A
            ' malformed list throws ArgumentException, which the catch below logs before returning
            ' Nothing.
            If FiltroTipoRiga <> "" Then
                SqlCmd = SqlCmd & " AND TIPORIGA IN (" & ListaValoriSql(FiltroTipoRiga) & ")"
            End If
            ' The two orders differ only in their leading keys. With
            ' OrdinamentoRighePerOrdineRiga, ORDINAMENTO ascending comes first; otherwise PWDATA
            ' descending comes first, then ORDINAMENTO descending. PROMOZIONE, DISTINTABASE and
            ' CODICEARTICOLO break ties in both.
            If OrdinamentoRighePerOrdineRiga Then
                SqlCmd = SqlCmd & " ORDER BY ORDINAMENTO ASC,PWDATA DESC,PROMOZIONE DESC,DISTINTABASE DESC,CODICEARTICOLO"
            Else
                SqlCmd = SqlCmd & " ORDER BY PWDATA DESC,ORDINAMENTO DESC,PROMOZIONE DESC,DISTINTABASE DESC,CODICEARTICOLO"
            End If
            If DBdataTran IsNot Nothing Then
                DSql = New OdbcCommand(SqlCmd, DBdata, DBdataTran)
            Else
                DSql = New OdbcCommand(SqlCmd, DBdata)
            End If
            Dar = New OdbcDataAdapter(DSql)
            Dim DtTable As New DataTable
            Dar.Fill(DtTable)
            Dim daRecuperare As IEnumerator = DtTable.Rows.GetEnumerator
            While daRecuperare.MoveNext
                Dim note As ArrayList = Nothing
                If RecuperaNote = True Then
                    note = PrelevaNoteRigaAllestimento(DBdata, DBdataTran, daRecuperare.Current("CHIAVE"), ModalitaRecuperaNote)
                End If

                ' Rows are added in the ORDER BY sequence, so the list keeps the order the query
                ' returned.
                RigheAllestimento.Add(RiempiStrutturaRigaAllestimento(daRecuperare, note))
            End While

            ' An empty table gives an empty list rather than Nothing, so callers can tell "no
            ' rows" apart from an error.
            Return RigheAllestimento

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and forwards straight to the transactional overload with a Nothing
    ''' transaction, skipping the connection-only overload.
    ''' </summary>
    Public Function TrovaRigaAllestimentoVenditaDaProdottoPrezzoTipoConf(ByVal KAllestimento As Integer, _
                                                            ByVal Prodotto As String, ByVal Prezzo As Decimal, _
                                                            ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                            ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                            ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                            ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As RigaAllestimento
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim result As RigaAllestimento = TrovaRigaAllestimentoVenditaDaProdottoPrezzoTipoConf(DBdata, Nothing, KAllestimento, _
                                                           Prodotto, Prezzo, _
                                                           Sconto1, Sconto2, Sconto3, _
                                                           Sconto4, Sconto5, Sconto6, _
                                                           Sconto7, Sconto8, Sconto9, _
                                                           ScontoNc, TipoConfezione)




            DBdata.Close()

            Return result
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection and adds a Nothing transaction before forwarding every match
    ''' value.
    ''' </summary>
    Public Function TrovaRigaAllestimentoVenditaDaProdottoPrezzoTipoConf(ByRef DBdata As OdbcConnection, ByVal KAllestimento As Integer, _
                                                        ByVal Prodotto As String, ByVal Prezzo As Decimal, _
                                                        ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                        ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                        ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                        ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As RigaAllestimento
        Try

            Return TrovaRigaAllestimentoVenditaDaProdottoPrezzoTipoConf(DBdata, Nothing, KAllestimento, _
                                                             Prodotto, Prezzo, _
                                                             Sconto1, Sconto2, Sconto3, _
                                                             Sconto4, Sconto5, Sconto6, _
                                                             Sconto7, Sconto8, Sconto9, _
                                                             ScontoNc, TipoConfezione)

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the row of allestimento KAllestimento that matches an article, price, all ten
    ''' discounts and TipoConfezione exactly. The company and status condition comes from
    ''' Utility.SQL_DittaStato(True, True). If more than one row matches, each is built and the last
    ''' one read is returned; no match returns Nothing. Notes are never loaded here.
    ''' </summary>
    Public Function TrovaRigaAllestimentoVenditaDaProdottoPrezzoTipoConf(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KAllestimento As Integer, _
                                                           ByVal Prodotto As String, ByVal Prezzo As Decimal, _
                                                           ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                           ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                           ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                           ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As RigaAllestimento
        Try
            Dim sql As String = "SELECT * FROM  dt_allven_rows"

            sql = sql & " WHERE " & Utility.SQL_DittaStato(True, True)

            ' Apostrophes in the product code are doubled, so a value such as O'B becomes 'O''B'
            ' inside the literal.
            sql = sql & " AND CODICEARTICOLO='" & Replace(Prodotto, "'", "''") & "'"
            ' Each decimal is rounded to six places and any comma is turned into a dot, so the
            ' literal reads the same whatever the current culture. For example, 12.3456789 becomes
            ' 12.345679, prints as 12,345679 under a comma culture, and is sent as 12.345679. The
            ' comparison is exact, so the stored column must equal the rounded value.
            sql = sql & " AND PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTONC=" & Math.Round(ScontoNc, 6).ToString.Replace(",", ".")
            sql = sql & " AND TIPOCONFEZIONE=" & TipoConfezione
            sql = sql & " AND CHIAVEALLESTIMENTO=" & KAllestimento

            Dim RigaAllestimento As RigaAllestimento = Nothing
            ' Utility.GetIEnumerator receives the connection, transaction and SQL. A Nothing
            ' result is turned into an exception carrying the SQL text, which the catch below
            ' logs.
            Dim daRecuperare As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sql)
            If daRecuperare Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sql)

            Else

                While daRecuperare.MoveNext
                    ' Nothing is passed for notes, so rows found this way carry none.
                    RigaAllestimento = RiempiStrutturaRigaAllestimento(daRecuperare, Nothing)
                End While

            End If

            Return RigaAllestimento


        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Riga Allestimento In Transito"

    ''' <summary>
    ''' Opens its own connection and forwards to the transactional overload with a Nothing
    ''' transaction.
    ''' </summary>
    Public Function TrovaRigaAllestimentoVenditaTransitoDaProdottoPrezzoTipoConf(ByVal CodClie As String, ByVal Causale As String, ByVal Magazzino As String, _
                                                                         ByVal Valuta As String, ByVal Prodotto As String, _
                                                                         ByVal Prezzo As Decimal, _
                                                                         ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                                         ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                                         ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                                         ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As RigaAllestimentoInTransito
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim result As RigaAllestimentoInTransito = TrovaRigaAllestimentoVenditaTransitoDaProdottoPrezzoTipoConf(DBdata, Nothing, CodClie, Causale, Magazzino, _
                                                     Valuta, Prodotto, Prezzo, Sconto1, _
                                                     Sconto2, Sconto3, Sconto4, Sconto5, _
                                                     Sconto6, Sconto7, Sconto8, Sconto9, _
                                                     ScontoNc, TipoConfezione)

            DBdata.Close()

            Return result
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection and adds a Nothing transaction before forwarding every match
    ''' value.
    ''' </summary>
    Public Function TrovaRigaAllestimentoVenditaTransitoDaProdottoPrezzoTipoConf(ByRef DBdata As OdbcConnection, ByVal CodClie As String, ByVal Causale As String, ByVal Magazzino As String, _
                                                                        ByVal Valuta As String, ByVal Prodotto As String, _
                                                                        ByVal Prezzo As Decimal, _
                                                                        ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                                        ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                                        ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                                        ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As RigaAllestimentoInTransito
        Try

            Return TrovaRigaAllestimentoVenditaTransitoDaProdottoPrezzoTipoConf(DBdata, Nothing, CodClie, Causale, Magazzino, _
                                                                       Valuta, Prodotto, Prezzo, Sconto1, _
                                                                       Sconto2, Sconto3, Sconto4, Sconto5, _
                                                                       Sconto6, Sconto7, Sconto8, Sconto9, _
                                                                       ScontoNc, TipoConfezione)


        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks in elrelin_allven_tran by article, price, discounts and TipoConfezione, as the
    ''' allestimento finder does. Instead of an allestimento key, it also requires ELEMENTO equal to
    ''' CodClie plus exact VALUTA, CAUSALE and MAGAZZINO. Only the first row returned is used. The
    ''' query has no ORDER BY, so which row comes first among several matches is left to the
    ''' database.
    ''' </summary>
    Public Function TrovaRigaAllestimentoVenditaTransitoDaProdottoPrezzoTipoConf(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodClie As String, ByVal Causale As String, ByVal Magazzino As String, _
                                                                        ByVal Valuta As String, ByVal Prodotto As String, _
                                                                        ByVal Prezzo As Decimal, _
                                                                        ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                                        ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                                        ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                                        ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As RigaAllestimentoInTransito
        Try
            Dim sql As String = "SELECT * FROM elrelin_allven_tran"

            sql = sql & " WHERE " & Utility.SQL_DittaStato(True, True)

            sql = sql & " AND CODICEARTICOLO='" & Replace(Prodotto, "'", "''") & "'"
            ' Uses the same six-place rounding and dot conversion as the allestimento finder, so
            ' both lookups compare numbers the same way.
            sql = sql & " AND PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".")
            sql = sql & " AND SCONTONC=" & Math.Round(ScontoNc, 6).ToString.Replace(",", ".")
            sql = sql & " AND TIPOCONFEZIONE=" & TipoConfezione

            ' CodClie is compared with the ELEMENTO column. These four text filters are exact
            ' comparisons with apostrophes doubled.
            sql = sql & " AND ELEMENTO='" & Replace(CodClie, "'", "''") & "'"
            sql = sql & " AND VALUTA='" & Replace(Valuta, "'", "''") & "'"

            sql = sql & " AND CAUSALE='" & Replace(Causale, "'", "''") & "'"
            sql = sql & " AND MAGAZZINO='" & Replace(Magazzino, "'", "''") & "'"

            Dim RigaAllestimento As RigaAllestimentoInTransito = Nothing
            Dim daRecuperare As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sql)

            If daRecuperare Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sql)

            Else

                ' A single MoveNext reads at most one row; any further matches are ignored.
                If daRecuperare.MoveNext Then
                    RigaAllestimento = RiempiStrutturaRigaAllestimentoInTranisto(daRecuperare)
                End If


            End If

            Return RigaAllestimento

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
#Region "Hash"
    ''' <summary>
    ''' Opens its own connection. DataConsegna and FiltroTipoRiga are the only optional filters
    ''' here; this family has no ordering switch.
    ''' </summary>
    Public Function RecuperaHashRigheAllestimentoVendita(ByVal ChiaveAllestimento As Integer, _
                                                         ByVal RecuperaNote As Boolean, _
                                                         ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                            Optional ByVal DataConsegna As Integer = 0, _
                                            Optional ByVal FiltroTipoRiga As String = "") As System.Collections.Hashtable

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim result As System.Collections.Hashtable = RecuperaHashRigheAllestimentoVendita(DBdata, ChiaveAllestimento, RecuperaNote, _
                                                                                              ModalitaRecuperaNote, DataConsegna, _
                                                                                              FiltroTipoRiga)
            DBdata.Close()

            Return result
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection and adds a Nothing transaction.
    ''' </summary>
    Public Function RecuperaHashRigheAllestimentoVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveAllestimento As Integer, _
                                                         ByVal RecuperaNote As Boolean, _
                                                         ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                            Optional ByVal DataConsegna As Integer = 0, _
                                            Optional ByVal FiltroTipoRiga As String = "") As System.Collections.Hashtable

        Try

            Return RecuperaHashRigheAllestimentoVendita(DBdata, Nothing, ChiaveAllestimento, RecuperaNote, _
                                                         ModalitaRecuperaNote, DataConsegna, FiltroTipoRiga)
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a Hashtable of the allestimento's rows keyed by each row's CHIAVE value, for lookup
    ''' by key rather than by position. Its default notes mode is Html, unlike TextBox in
    ''' RecuperaRigheAllestimentoVendita. A Hashtable keeps no order, so the ORDER BY only decides
    ''' which row is added first.
    ''' </summary>
    Public Function RecuperaHashRigheAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, _
                                                         Optional ByVal RecuperaNote As Boolean = False, _
                                                         Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, _
                                            Optional ByVal DataConsegna As Integer = 0, _
                                            Optional ByVal FiltroTipoRiga As String = "") As System.Collections.Hashtable
        Try

            Dim SqlCmd As String = "SELECT * FROM dt_allven_rows" _
                                & " WHERE " & Utility.SQL_DittaStato(True, True) _
                                & " AND CHIAVEALLESTIMENTO=" & ChiaveAllestimento

            If DataConsegna > 0 Then
                SqlCmd = SqlCmd & " AND DATACONSEGNARICHIESTA<=" & DataConsegna
            End If

            If FiltroTipoRiga <> "" Then
                SqlCmd = SqlCmd & " AND TIPORIGA IN (" & ListaValoriSql(FiltroTipoRiga) & ")"
            End If
            SqlCmd = SqlCmd & " ORDER BY ORDINAMENTO,PROMOZIONE DESC,DISTINTABASE DESC,CODICEARTICOLO"


            Dim daRecuperare As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SqlCmd)

            ' The check runs before the table is created, so a failed query returns Nothing rather
            ' than an empty Hashtable.
            If daRecuperare Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SqlCmd)
            End If

            Dim RigheAllestimento As New System.Collections.Hashtable

            While daRecuperare.MoveNext

                Dim note As ArrayList = Nothing
                If RecuperaNote = True Then
                    note = PrelevaNoteRigaAllestimento(DBdata, DBdataTran, daRecuperare.Current("CHIAVE"), ModalitaRecuperaNote)
                End If

                ' Hashtable.Add throws on a duplicate CHIAVE. A single repeated key therefore
                ' makes the whole call log the error and return Nothing instead of a partial
                ' table.
                RigheAllestimento.Add(daRecuperare.Current("CHIAVE"), RiempiStrutturaRigaAllestimento(daRecuperare, note))


            End While

            Return RigheAllestimento

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Opens its own connection and passes a Nothing transaction. ListaChiavi and FiltroTipoRiga
    ''' are forwarded as given.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVenditaDaChiaviRighe(ByVal ListaChiavi As String, _
                                                                  ByVal RecuperaNote As Boolean, _
                                                                  ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                             Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim result As ArrayList = RecuperaRigheAllestimentoVenditaDaChiaviRighe(DBData, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
            DBData.Close()

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and forwards with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVenditaDaChiaviRighe(ByRef DBdata As OdbcConnection, _
                                                                     ByVal ListaChiavi As String, _
                                                                     ByVal RecuperaNote As Boolean, _
                                                                     ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try
            Return RecuperaRigheAllestimentoVenditaDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica che la lista sia composta solo da valori numerici o stringhe tra apici separati da virgola
    ''' </summary>
    Private Shared Function ListaValoriSql(ByVal Lista As String) As String
        ' Scans the list as a small state machine: attesoValore is True while a value is expected
        ' and False while a comma is expected. Whitespace is skipped outside quotes. A value is
        ' either a quoted string or an optionally signed run of digits and dots containing at
        ' least one digit. The input is returned unchanged when valid; any other shape throws
        ' ArgumentException named FiltroTipoRiga.
        Dim i As Integer = 0
        Dim n As Integer = Lista.Length
        Dim attesoValore As Boolean = True
        While i < n
            Dim c As Char = Lista(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            End If
            If attesoValore Then
                ' Inside quotes, a doubled apostrophe is an escaped quote and stays inside the
                ' string, so 'O''B' is one value. A backslash anywhere inside throws.
                If c = "'"c Then
                    i += 1
                    Dim chiuso As Boolean = False
                    While i < n
                        If Lista(i) = "\"c Then
                            Throw New ArgumentException("FiltroTipoRiga")
                        End If
                        If Lista(i) = "'"c Then
                            If i + 1 < n AndAlso Lista(i + 1) = "'"c Then
                                i += 2
                                Continue While
                            End If
                            chiuso = True
                            i += 1
                            Exit While
                        End If
                        i += 1
                    End While
                    ' A string still open at the end of the input, such as 'AB, is rejected.
                    If Not chiuso Then Throw New ArgumentException("FiltroTipoRiga")
                Else
                    ' One leading sign is allowed, and dots are accepted in any number. So 1.2.3
                    ' passes, while a lone - or a lone . has no digit and throws.
                    If c = "-"c OrElse c = "+"c Then i += 1
                    Dim cifre As Integer = 0
                    While i < n AndAlso ((Lista(i) >= "0"c AndAlso Lista(i) <= "9"c) OrElse Lista(i) = "."c)
                        If Lista(i) <> "."c Then cifre += 1
                        i += 1
                    End While
                    If cifre = 0 Then Throw New ArgumentException("FiltroTipoRiga")
                End If
                attesoValore = False
            Else
                ' Between values only a comma may appear, so 'A' 'B' or 1;2 throws.
                If c <> ","c Then Throw New ArgumentException("FiltroTipoRiga")
                attesoValore = True
                i += 1
            End If
        End While
        ' Ending while a value is still expected rejects an empty or blank list and a trailing
        ' comma. For example, 1,2, throws while 1,2 is accepted.
        If attesoValore Then Throw New ArgumentException("FiltroTipoRiga")
        ' Returns the same string rather than a rebuilt one, so spacing and quoting reach the SQL
        ' exactly as supplied.
        Return Lista
    End Function

End Class
