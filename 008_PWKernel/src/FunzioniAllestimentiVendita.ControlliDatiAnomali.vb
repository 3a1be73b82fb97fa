' Checks and repair routines for TestataAllestimentoVendita headers, all reading the database over
' ODBC. Two checks compare a fixed set of header fields: one between a sales order and an
' allestimento, one across the distinct sales orders behind an intestatario's in-transit rows.
' Both return the first mismatch as an "at_diff_…" code, or an empty string when nothing differs.
' Another routine finds open allestimenti whose linked order rows are all at billing progress 'C'
' and refreshes their billing progress inside one transaction. Each entry point has overloads that
' open their own connection or reuse the caller's connection and transaction; on failure they log
' through Utility.LogRecord and return an error code, Nothing, False or an empty Hashtable.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Compares the order header with the allestimento header, field by field, in a fixed order and
    ''' stops at the first difference, so when both Causale and Valuta differ only "at_diff_causale"
    ''' is returned. The order's IntestatarioOriginale is matched against the allestimento's
    ''' Intestatario. Any exception, such as a Nothing argument, is logged and reported as
    ''' "er_ControllaDatiInsRigaOrdInAll".
    ''' </summary>
    Public Function ControllaDatiInsRigaOrdInAll(ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ObjAllVen As TestataAllestimentoVendita) As String

        Dim result As String = String.Empty

        Try
            ' Each side is turned to "" when Nothing and then trimmed, so Nothing, "" and "  " all
            ' match each other, and "M1 " matches "M1".
            If (If(ObjOrdVen.IntestatarioOriginale, "").Trim() <> If(ObjAllVen.Intestatario, "").Trim()) Then
                Return "at_diff_intestatario"
            End If

            If (If(ObjOrdVen.Causale, "").Trim() <> If(ObjAllVen.Causale, "").Trim()) Then
                Return "at_diff_causale"
            End If

            If (If(ObjOrdVen.ClienteFatturazione, "").Trim() <> If(ObjAllVen.ClienteFatturazione, "").Trim()) Then
                Return "at_diff_clientefatturazione"
            End If

            If (If(ObjOrdVen.IndirizzoAlternativo, "").Trim() <> If(ObjAllVen.IndirizzoAlternativo, "").Trim()) Then
                Return "at_diff_indirizzo"
            End If

            If (If(ObjOrdVen.Magazzino, "").Trim() <> If(ObjAllVen.Magazzino, "").Trim()) Then
                Return "at_diff_magazzino"
            End If

            If (If(ObjOrdVen.Valuta, "").Trim() <> If(ObjAllVen.Valuta, "").Trim()) Then
                Return "at_diff_valuta"
            End If

            If (If(ObjOrdVen.ModalitaPagamento, "").Trim() <> If(ObjAllVen.ModalitaPagamento, "").Trim()) Then
                Return "at_diff_modpag"
            End If

            If (If(ObjOrdVen.Vettore, "").Trim() <> If(ObjAllVen.Vettore, "").Trim()) Then
                Return "at_diff_vettore"
            End If

            If (If(ObjOrdVen.ModalitaConsegna, "").Trim() <> If(ObjAllVen.ModalitaConsegna, "").Trim()) Then
                Return "at_diff_modcons"
            End If

            If (If(ObjOrdVen.ModalitaSpedizione, "").Trim() <> If(ObjAllVen.ModalitaSpedizione, "").Trim()) Then
                Return "at_diff_modsped"
            End If

            ' ScontoPagamento is a numeric comparison with no trimming or tolerance: 0.5 and 0.50
            ' match, but 0.5 and 0.51 do not.
            If ObjOrdVen.ScontoPagamento <> ObjAllVen.ScontoPagamento Then
                Return "at_diff_scontopag"
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return "er_ControllaDatiInsRigaOrdInAll"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Checks that the distinct sales orders behind an intestatario's in-transit allestimento rows
    ''' share the same header values. It uses the same fields, order and return codes as
    ''' ControllaDatiInsRigaOrdInAll, but compares each order against the first order met rather
    ''' than against an allestimento.
    ''' </summary>
    Public Function ControllaDatiConfermaTransitoAll(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Intestatario As String) As String

        Dim result As String = String.Empty

        Try
            ' If this lookup returns Nothing, the Count access below throws, and the Catch turns
            ' that into "er_ControllaDatiConfermaTransitoAll".
            Dim ListaRigheAllestimentoInTransito As ArrayList = RecuperaRigheAllestimentoInTransitoConOrd(DBData, DBDataTran, Intestatario, 0)

            If ListaRigheAllestimentoInTransito.Count = 0 Then Return ""

            ' With one row there is only one order and nothing to compare, so the result stays
            ' empty. Several rows that all belong to one order also end with an empty result,
            ' because the duplicates are skipped below.
            If ListaRigheAllestimentoInTransito.Count > 1 Then

                Dim ObjFunOrd As New FunzioniOrdiniVendita(Login)
                Dim PrimoIntestatarioOriginale As String = ""
                Dim PrimaCausale As String = ""
                Dim PrimoClienteFatturazione As String = ""
                Dim PrimoIndirizzoAlternativo As String = ""
                Dim PrimoMagazzino As String = ""
                Dim PrimaValuta As String = ""
                Dim PrimaModalitaPagamento As String = ""
                Dim PrimoVettore As String = ""
                Dim PrimaModalitaConsegna As String = ""
                Dim PrimaModalitaSpedizione As String = ""
                Dim PrimoScontoPagamento As Decimal = 0
                Dim ListaChiaviOrdiniVendita As New ArrayList
                Dim ObjTestOrdVen As New FunzioniOrdiniVendita.TestataOrdineVendita
                Dim Primo As Boolean = True

                For Each RigaAllestimentoInTransito As RigaAllestimentoInTransito In ListaRigheAllestimentoInTransito
                    ' Each order header is loaded only once. For rows with order keys 5, 5, 7:
                    ' order 5 is loaded and becomes the reference, the second 5 is skipped, and
                    ' order 7 is loaded and compared against 5.
                    If ListaChiaviOrdiniVendita.Contains(RigaAllestimentoInTransito.ChiaveOrdine) Then Continue For

                    ObjTestOrdVen = ObjFunOrd.RecuperaTestataOrdineVendita(DBData, DBDataTran, RigaAllestimentoInTransito.ChiaveOrdine)
                    ' A header with Chiave <= 0 is treated as not found. The throw is caught
                    ' below, so the caller only ever sees "er_ControllaDatiConfermaTransitoAll",
                    ' not the key carried in this message.
                    If ObjTestOrdVen.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataOrdineVendita_" & RigaAllestimentoInTransito.ChiaveOrdine)
                    End If

                    ' The first order loaded sets the reference values, already null-coalesced and
                    ' trimmed. Every later order is compared against these values, not against the
                    ' order just before it.
                    If Primo Then
                        PrimoIntestatarioOriginale = If(ObjTestOrdVen.IntestatarioOriginale, "").Trim()
                        PrimaCausale = If(ObjTestOrdVen.Causale, "").Trim()
                        PrimoClienteFatturazione = If(ObjTestOrdVen.ClienteFatturazione, "").Trim()
                        PrimoIndirizzoAlternativo = If(ObjTestOrdVen.IndirizzoAlternativo, "").Trim()
                        PrimoMagazzino = If(ObjTestOrdVen.Magazzino, "").Trim()
                        PrimaValuta = If(ObjTestOrdVen.Valuta, "").Trim()
                        PrimaModalitaPagamento = If(ObjTestOrdVen.ModalitaPagamento, "").Trim()
                        PrimoVettore = If(ObjTestOrdVen.Vettore, "").Trim()
                        PrimaModalitaConsegna = If(ObjTestOrdVen.ModalitaConsegna, "").Trim()
                        PrimaModalitaSpedizione = If(ObjTestOrdVen.ModalitaSpedizione, "").Trim()
                        PrimoScontoPagamento = ObjTestOrdVen.ScontoPagamento
                        Primo = False
                    Else
                        If (If(ObjTestOrdVen.IntestatarioOriginale, "").Trim() <> If(PrimoIntestatarioOriginale, "").Trim()) Then
                            Return "at_diff_intestatario"
                        End If

                        If (If(ObjTestOrdVen.Causale, "").Trim() <> If(PrimaCausale, "").Trim()) Then
                            Return "at_diff_causale"
                        End If

                        If (If(ObjTestOrdVen.ClienteFatturazione, "").Trim() <> If(PrimoClienteFatturazione, "").Trim()) Then
                            Return "at_diff_clientefatturazione"
                        End If

                        If (If(ObjTestOrdVen.IndirizzoAlternativo, "").Trim() <> If(PrimoIndirizzoAlternativo, "").Trim()) Then
                            Return "at_diff_indirizzo"
                        End If

                        If (If(ObjTestOrdVen.Magazzino, "").Trim() <> If(PrimoMagazzino, "").Trim()) Then
                            Return "at_diff_magazzino"
                        End If

                        If (If(ObjTestOrdVen.Valuta, "").Trim() <> If(PrimaValuta, "").Trim()) Then
                            Return "at_diff_valuta"
                        End If

                        If (If(ObjTestOrdVen.ModalitaPagamento, "").Trim() <> If(PrimaModalitaPagamento, "").Trim()) Then
                            Return "at_diff_modpag"
                        End If

                        If (If(ObjTestOrdVen.Vettore, "").Trim() <> If(PrimoVettore, "").Trim()) Then
                            Return "at_diff_vettore"
                        End If

                        If (If(ObjTestOrdVen.ModalitaConsegna, "").Trim() <> If(PrimaModalitaConsegna, "").Trim()) Then
                            Return "at_diff_modcons"
                        End If

                        If (If(ObjTestOrdVen.ModalitaSpedizione, "").Trim() <> If(PrimaModalitaSpedizione, "").Trim()) Then
                            Return "at_diff_modsped"
                        End If

                        If ObjTestOrdVen.ScontoPagamento <> PrimoScontoPagamento Then
                            Return "at_diff_scontopag"
                        End If
                    End If

                    ' The key is recorded only after the order has matched or become the
                    ' reference; a mismatch has already returned before this line.
                    ListaChiaviOrdiniVendita.Add(RigaAllestimentoInTransito.ChiaveOrdine)
                Next
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return "er_ControllaDatiConfermaTransitoAll"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Opens its own connection on Login.DBAziendaString and delegates to the transaction overload
    ''' with no transaction. The result is Nothing when opening fails, and also when the inner query
    ''' fails, because that overload logs the error and returns Nothing instead of throwing.
    ''' </summary>
    Public Function RecuperaListaAllestimentiDaRotta(CodiceRotta As String, Optional EscludiBollettati As Boolean = True) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Lista As ArrayList = RecuperaListaAllestimentiDaRotta(DBData, Nothing, CodiceRotta, EscludiBollettati)
            DBData.Close()
            Return Lista

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection here when the Try ended early, whether through an exception or
            ' through a return taken before the explicit Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses an already open connection from the caller, without a transaction. The caller keeps
    ''' responsibility for closing it.
    ''' </summary>
    Public Function RecuperaListaAllestimentiDaRotta(ByRef DBdata As OdbcConnection, CodiceRotta As String, Optional EscludiBollettati As Boolean = True) As ArrayList
        Try
            Return RecuperaListaAllestimentiDaRotta(DBdata, Nothing, CodiceRotta, EscludiBollettati)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the headers whose DITTA is null, empty or equal to Login.Azienda, whose STATO is
    ''' null or empty, and whose ROTTA equals CodiceRotta. Each result row becomes a
    ''' TestataAllestimentoVendita through RiempiStrutturaTestataAllestimentoVendita.
    ''' </summary>
    Public Function RecuperaListaAllestimentiDaRotta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceRotta As String, Optional EscludiBollettati As Boolean = True) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim Sql As String = "SELECT * FROM dt_allven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Sql = Sql & " AND ROTTA = ?"
            ' Under SQL comparison rules, "<> 'C'" also drops headers whose
            ' AVANZAMENTOBOLLETTAZIONE is NULL, not only the ones equal to 'C'.
            If EscludiBollettati Then Sql &= " AND AVANZAMENTOBOLLETTAZIONE <> 'C'"

            Dim Cmd As OdbcCommand = Nothing
            ' When the caller passes a transaction, the command is enlisted in it, so the read
            ' runs inside that transaction.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" markers by position and ignores the parameter names, so these values
            ' must be added in the same order as the markers appear in the SQL: DITTA first, then
            ' ROTTA. A CodiceRotta of Nothing is sent as "", which matches only headers whose
            ' ROTTA is an empty string.
            Cmd.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@Rotta", If(CodiceRotta, ""))

            Dim Adapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)

            ' Each record is read by passing the enumerator, positioned on the current row, to
            ' RiempiStrutturaTestataAllestimentoVendita.
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator()
            While Righe.MoveNext()
                Lista.Add(RiempiStrutturaTestataAllestimentoVendita(Righe))
            End While

            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections on the same connection string. The first carries the transaction used
    ''' for the lookups and updates. The second is opened without a transaction and is passed as
    ''' dbDataRead to AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita. The transaction is
    ''' committed only when the inner overload returns True.
    ''' </summary>
    Public Function ControllaAllestimentiApertiAnomali() As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataRead As New OdbcConnection

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBDataRead.ConnectionString = Me.Login.DBAziendaString
            DBDataRead.Open()

            ' The inner overload reports failure as False rather than by throwing. Throwing here
            ' sends that failure to the rollback path below.
            If Not ControllaAllestimentiApertiAnomali(DBData, DBDataTran, DBDataRead) Then
                Throw New Exception("er_ControllaAllestimentiApertiAnomali")
            End If

            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Rolls back only when BeginTransaction succeeded; a failure while opening the
            ' connection leaves DBDataTran as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' The first query picks allestimenti that have at least one type-1 row linked to a type-1
    ''' order row at progress 'C', and whose own header progress is not 'C'. For each one, it counts
    ''' the type-1 rows that are not linked to such a completed order row, and a count of zero
    ''' triggers the header update. Example: allestimento 12 has rows on order rows 100 ('C') and
    ''' 101 (not 'C'), so the count is 1 and it is skipped; once 101 also becomes 'C', the count is
    ''' 0 and 12 is updated.
    ''' </summary>
    Public Function ControllaAllestimentiApertiAnomali(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection) As Boolean
        Dim Reader As OdbcDataReader = Nothing
        Try
            Dim ObjFunDDT As New FunzioniDDTVendita(Login)
            Dim Sql As String = "SELECT DISTINCT CHIAVEALLESTIMENTO FROM dt_allven_rows "
            Sql = Sql & " WHERE DITTA=? AND TIPORIGA=" & CStr(1)
            ' A missing header, or one whose AVANZAMENTOBOLLETTAZIONE is NULL, makes this subquery
            ' compare as unknown, so that allestimento is not selected.
            Sql = Sql & " AND (SELECT AVANZAMENTOBOLLETTAZIONE FROM dt_allven_head WHERE DITTA=? AND dt_allven_rows.CHIAVEALLESTIMENTO=dt_allven_head.CHIAVE) <>'C'"
            Sql = Sql & " And CHIAVERIGAORDINE in (select CHIAVE from dt_ordven_rows  WHERE DITTA=? AND TIPORIGA=" & CStr(1) & " AND dt_ordven_rows.AVANZAMENTOBOLLETTAZIONE='C')"

            Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@Ditta1", If(Me.Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@Ditta2", If(Me.Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@Ditta3", If(Me.Login.Azienda, ""))
            Reader = Cmd.ExecuteReader()

            While Reader.Read()
                Sql = "SELECT COUNT(*) FROM dt_allven_rows WHERE DITTA=? AND TIPORIGA=" & CStr(1) & " AND CHIAVEALLESTIMENTO =?"
                ' Under NOT IN semantics, a row whose CHIAVERIGAORDINE is NULL is not counted, so
                ' it does not prevent the update.
                Sql = Sql & " AND CHIAVERIGAORDINE NOT IN (SELECT CHIAVE from dt_ordven_rows WHERE DITTA=? AND TIPORIGA=" & CStr(1) & " And dt_ordven_rows.AVANZAMENTOBOLLETTAZIONE='C')"

                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@Ditta1", If(Me.Login.Azienda, ""))
                Cmd.Parameters.AddWithValue("@ChiaveAllestimento", Reader("CHIAVEALLESTIMENTO"))
                Cmd.Parameters.AddWithValue("@Ditta2", If(Me.Login.Azienda, ""))
                ' The second DITTA parameter is added after @ChiaveAllestimento because the "?"
                ' markers are bound by position.
                Dim Conteggio As Object = Cmd.ExecuteScalar()

                If Conteggio IsNot DBNull.Value AndAlso Conteggio IsNot Nothing AndAlso Conteggio = 0 Then
                    Dim ObjTestAll As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, CInt(Reader("CHIAVEALLESTIMENTO")))
                    If ObjTestAll.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & Reader("CHIAVEALLESTIMENTO"))
                    End If

                    Dim ChiaveDDT As Integer = 0
                    Dim DataDDT As Integer = 0
                    Dim ObjTestDDT As FunzioniDDTVendita.TestataDDTVendita
                    ' When the header has no DDT, or the DDT lookup finds nothing, the update
                    ' receives 0 for both the DDT key and the DDT date.
                    If ObjTestAll.ChiaveDDT > 0 Then
                        ObjTestDDT = ObjFunDDT.RecuperaTestataDDTVendita(ObjTestAll.ChiaveDDT)
                        If ObjTestDDT.Chiave > 0 Then
                            ChiaveDDT = ObjTestDDT.Chiave
                            DataDDT = ObjTestDDT.DataDDT
                        End If
                    End If

                    ' A failed update is thrown, caught, and turned into False. That makes the
                    ' parameterless wrapper roll back every update made earlier in the same run.
                    If Not AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(dbDataRead, DBdata, DBdataTran, Reader("CHIAVEALLESTIMENTO"), ChiaveDDT, DataDDT, False) Then
                        Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita_" & Reader("CHIAVEALLESTIMENTO"))
                    End If
                End If
            End While

            Reader.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Closes the reader on exit paths that left it open, such as an exception raised
            ' during the loop.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a transaction, passing
    ''' Nothing. When that call throws, Risultato is still the empty Hashtable created above, so
    ''' callers get an empty table instead of Nothing.
    ''' </summary>
    Public Function ControllaBlocchi(Azione As String, Elemento As String, Prodotto As String, ChiaveRigaOrdine As String, ChiaviRigheOrdini As String, ChiaveRigaAllestimento As Integer, ChiaveTestataAllestimento As Integer, ReqTipoRiga As String, Quantita As Decimal, ValoreDaAggiungere As Decimal, HashElementiValore As Dictionary(Of String, Decimal), ListaChiaviTestateAllestimenti As String) As Hashtable
        Dim DBData As New OdbcConnection
        Dim Risultato As New Hashtable

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Risultato = ControllaBlocchi(DBData, Nothing, Azione, Elemento, Prodotto, ChiaveRigaOrdine, ChiaviRigheOrdini, ChiaveRigaAllestimento, ChiaveTestataAllestimento, ReqTipoRiga, Quantita, ValoreDaAggiungere, HashElementiValore, ListaChiaviTestateAllestimenti)
            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Risultato
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same delegation as the overload above, but on a connection the caller has already opened. On
    ''' an exception it also returns the empty Hashtable.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, Azione As String, Elemento As String, Prodotto As String, ChiaveRigaOrdine As String, ChiaviRigheOrdini As String, ChiaveRigaAllestimento As Integer, ChiaveTestataAllestimento As Integer, ReqTipoRiga As String, Quantita As Decimal, ValoreDaAggiungere As Decimal, HashElementiValore As Dictionary(Of String, Decimal), ListaChiaviTestateAllestimenti As String) As Hashtable
        Dim Risultato As New Hashtable

        Try
            Risultato = ControllaBlocchi(DBData, Nothing, Azione, Elemento, Prodotto, ChiaveRigaOrdine, ChiaviRigheOrdini, ChiaveRigaAllestimento, ChiaveTestataAllestimento, ReqTipoRiga, Quantita, ValoreDaAggiungere, HashElementiValore, ListaChiaviTestateAllestimenti)
            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Risultato
        End Try
    End Function

End Class
