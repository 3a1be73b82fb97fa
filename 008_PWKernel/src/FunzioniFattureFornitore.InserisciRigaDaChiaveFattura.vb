' Reads and inserts rows of the dt_fatfor_rows table for an invoice. Lookups select the open rows
' (empty or null STATO) of the current company, or of no company, that point at a given order row.
' They can be narrowed by a comma-separated list of row types, which a small parser turns into one
' ODBC placeholder per value, and they attach notes when asked. Inserts run as a chain of
' overloads: the outermost opens a transactional write connection plus a separate read connection,
' the next loads the invoice header and its purchase causal and passes both on. Every public
' method logs failures and returns Nothing or -1 instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Form without a transaction: it delegates with Nothing, so the query runs directly on DBdata,
    ''' and any failure yields Nothing.
    ''' </summary>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Return RecuperaRigheFatturaFornitoreDaChiaveRigaOrdine(DBdata, Nothing, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one structure per matching row, built by RiempiStrutturaRigaFattura, in CHIAVEDDT
    ''' order. Callers must tell two results apart: an empty ArrayList means nothing matched, while
    ''' Nothing means the query, the filter parsing or the note loading threw.
    ''' </summary>
    Public Function RecuperaRigheFatturaFornitoreDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim ListaRighe As New ArrayList

            ' Rows with no DITTA value match for every company, and only rows whose STATO is empty
            ' or null are returned.
            Dim SQLString As String = "SELECT * FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Dim ValoriTipoRiga As New System.Collections.Generic.List(Of String)
            If FiltroTipoRiga <> "" Then
                ' The filter text is split into values so that each one is bound as a parameter
                ' rather than written into the SQL; e.g. "A, 'B,C'" gives the two values A and B,C
                ' and the clause TIPORIGA IN (?,?).
                ValoriTipoRiga = ScomponiListaValori(FiltroTipoRiga)
                Dim Segnaposti As New System.Text.StringBuilder
                For i As Integer = 0 To ValoriTipoRiga.Count - 1
                    If i > 0 Then Segnaposti.Append(",")
                    Segnaposti.Append("?")
                Next
                SQLString += " AND TIPORIGA IN (" & Segnaposti.ToString() & ")"
            End If
            ' ChiaveRigaOrdine is an Integer, so it is concatenated directly and stays out of the
            ' positional parameter list, which then holds only DITTA and the row types.
            SQLString += " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            SQLString += " ORDER BY CHIAVEDDT"

            Dim myOdbcCommand As OdbcCommand = Nothing
            ' When a transaction is given, the command is enlisted in it so that it runs inside
            ' that transaction.
            If DBdataTran Is Nothing Then
                myOdbcCommand = New OdbcCommand(SQLString, DBdata)
            Else
                myOdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC binds each "?" by position, not by name, so DITTA must be added first and the
            ' row types after it, in the same order as their placeholders; the parameter names are
            ' only labels. A Nothing company is bound as "", which then matches only rows with an
            ' empty or null DITTA.
            myOdbcCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            For i As Integer = 0 To ValoriTipoRiga.Count - 1
                myOdbcCommand.Parameters.AddWithValue("@TIPORIGA" & i, ValoriTipoRiga(i))
            Next
            Dim myOdbcDA As New OdbcDataAdapter(myOdbcCommand)
            Dim MyDataTable As New DataTable
            myOdbcDA.Fill(MyDataTable)

            For Each myOdbcDR As Object In MyDataTable.Rows
                Dim ListaNote As ArrayList = Nothing
                ' Notes are read once per row on the same connection and transaction, and only
                ' when RecuperaNote is set; otherwise the row gets Nothing as its note list.
                If RecuperaNote Then ListaNote = PrelevaNoteRigaFattura(DBdata, DBdataTran, myOdbcDR("CHIAVE"))
                ListaRighe.Add(RiempiStrutturaRigaFattura(myOdbcDR, ListaNote))
            Next

            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses a comma-separated list in which each item is either bare text, which is trimmed, or
    ''' text in single quotes, where '' stands for one quote. It always returns at least one value:
    ''' whitespace-only input gives one empty string, and a trailing comma adds an empty value. An
    ''' unterminated quote, or text after a closing quote, throws ArgumentException, which the
    ''' caller turns into a Nothing result.
    ''' </summary>
    Private Function ScomponiListaValori(ByVal Lista As String) As System.Collections.Generic.List(Of String)
        Dim Valori As New System.Collections.Generic.List(Of String)
        Dim i As Integer = 0
        Do
            While i < Lista.Length AndAlso Char.IsWhiteSpace(Lista(i))
                i += 1
            End While
            Dim Valore As New System.Text.StringBuilder
            ' Inside quotes, whitespace is kept as part of the value, unlike with bare items.
            If i < Lista.Length AndAlso Lista(i) = "'"c Then
                i += 1
                Do
                    If i >= Lista.Length Then Throw New ArgumentException("FiltroTipoRiga")
                    If Lista(i) = "'"c Then
                        ' A doubled quote is an escaped quote, so 'O''K' yields O'K; a single
                        ' quote closes the item.
                        If i + 1 < Lista.Length AndAlso Lista(i + 1) = "'"c Then
                            Valore.Append("'"c)
                            i += 2
                        Else
                            i += 1
                            Exit Do
                        End If
                    Else
                        Valore.Append(Lista(i))
                        i += 1
                    End If
                Loop
                Valori.Add(Valore.ToString())
            Else
                ' A bare item runs up to the next comma or the end of the text, and a quote in the
                ' middle, as in A'B, is kept as an ordinary character.
                While i < Lista.Length AndAlso Lista(i) <> ","c
                    Valore.Append(Lista(i))
                    i += 1
                End While
                Valori.Add(Valore.ToString().Trim())
            End If
            While i < Lista.Length AndAlso Char.IsWhiteSpace(Lista(i))
                i += 1
            End While
            ' After an item only the end of the text or a comma may follow; the comma is consumed
            ' and the loop starts the next item.
            If i >= Lista.Length Then Exit Do
            If Lista(i) <> ","c Then Throw New ArgumentException("FiltroTipoRiga")
            i += 1
        Loop
        Return Valori
    End Function

    ''' <summary>
    ''' Self-contained form: it owns both connections, commits only when the inner insert returns a
    ''' positive key, and returns that key or -1. ListaKTicketLegatiPerNotifiche is passed by
    ''' reference to the inner overload.
    ''' </summary>
    Public Function InserisciRigaFatturaFornitore(ByVal TipoElemento As String, _
                                                   ByVal CodiceElemento As String, _
                                                   ByVal Prodotto As String, _
                                                   ByVal UnitaMisura As String, _
                                                   ByVal Quantita As Double, _
                                                   ByVal PrezzoInValutaFattura As Double, _
                                                   ByVal ChiaveFattura As Integer, _
                                                   ByVal ChiaveDDT As Integer, _
                                                   ByVal ChiaveRigaDDT As Integer, _
                                                   ByVal ChiaveOrdine As Integer, _
                                                   ByVal TipoOrdine As TipoOrdine, _
                                                   ByVal ChiaveRigaOrdine As Integer, _
                                                   ByVal AggiornaTestataFattura As Boolean, _
                                                   ByVal AggiornaAvanzamentoTestataDDT As Boolean, _
                                                   ByVal AggiornaAvanzamentoTestataOrdine As Boolean, _
                                                   ByVal DescProdotto As String, _
                                                   ByVal TipoRiga As TipoRigaCicloAttivo,
                                                   ByVal CodiceCommessa As String, _
                                                   ByVal CodiceIva As String, _
                                                   ByVal CentroDiCosto As String, _
                                                   ByVal VoceDiCosto As String,
                                                   ByVal ContoStandard As String,
                                                   ByVal Omaggio As Boolean,
                                                   ByVal Magazzino As String,
                                                   ByVal kkit As Integer,
                                                   ByRef ListaKTicketLegatiPerNotifiche As ArrayList,
                                                   ByVal MadeIn As String,
                                                   ByVal OriPrefEU As FunzioniProdotti.OriginePreferenziale,
                                                   ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa,
                                                   ByVal ChiaveStazione As Integer,
                                                   Optional ByVal EscludiRitenutaEnasarco As Boolean = False,
                                                   Optional ByVal DataCompetenzaForzata As Integer = 0) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        ' A second connection to the same database, opened separately and not enlisted in the
        ' transaction, is handed down as DBdataRead.
        Dim DBdataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            Dim ChiaveNuovaRiga As Integer = InserisciRigaFatturaFornitore(DBdata, DBdataTran, DBdataRead, TipoElemento, CodiceElemento, Prodotto, UnitaMisura, _
                                       Quantita, PrezzoInValutaFattura, ChiaveFattura, ChiaveDDT, ChiaveRigaDDT, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, AggiornaTestataFattura, _
                                       AggiornaAvanzamentoTestataDDT, AggiornaAvanzamentoTestataOrdine, DescProdotto, TipoRiga, CodiceCommessa, CodiceIva, _
                                       CentroDiCosto, VoceDiCosto, ContoStandard, Omaggio, Magazzino, kkit, ListaKTicketLegatiPerNotifiche, MadeIn,
                                       OriPrefEU, CreaComponenteInCommessa, ChiaveStazione, EscludiRitenutaEnasarco, DataCompetenzaForzata)
            ' The inner overload reports failure as -1 rather than throwing, so a non-positive key
            ' is turned into an exception here to reach the rollback.
            If ChiaveNuovaRiga <= 0 Then Throw New Exception("er_InserisciRigaFatturaFornitore")

            DBdataTran.Commit()
            DBdata.Close()
            DBdataRead.Close()

            Return ChiaveNuovaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if opening the write connection or starting the
            ' transaction failed, and then there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            ' Runs on both success and failure and closes whichever connection is still open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works within a transaction owned by the caller and never commits or rolls back, so when it
    ''' returns -1 the caller must roll back itself. It loads the header and its causal, then passes
    ''' both to the overload that takes the loaded header in place of ChiaveFattura.
    ''' </summary>
    Public Function InserisciRigaFatturaFornitore(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByRef DBdataRead As OdbcConnection,
                                                  ByVal TipoElemento As String,
                                                  ByVal CodiceElemento As String,
                                                  ByVal Prodotto As String,
                                                  ByVal UnitaMisura As String,
                                                  ByVal Quantita As Double,
                                                  ByVal PrezzoInValutaFattura As Double,
                                                  ByVal ChiaveFattura As Integer,
                                                  ByVal ChiaveDDT As Integer,
                                                  ByVal ChiaveRigaDDT As Integer,
                                                  ByVal ChiaveOrdine As Integer,
                                                  ByVal TipoOrdine As TipoOrdine,
                                                  ByVal ChiaveRigaOrdine As Integer,
                                                  ByVal AggiornaTestataFattura As Boolean,
                                                  ByVal AggiornaAvanzamentoTestataDDT As Boolean,
                                                  ByVal AggiornaAvanzamentoTestataOrdine As Boolean,
                                                  ByVal DescProdotto As String,
                                                  ByVal TipoRiga As TipoRigaCicloAttivo,
                                                  ByVal CodiceCommessa As String,
                                                  ByVal CodiceIva As String,
                                                  ByVal CentroDiCosto As String,
                                                  ByVal VoceDiCosto As String,
                                                  ByVal ContoStandard As String,
                                                  ByVal Omaggio As Boolean,
                                                  ByVal Magazzino As String,
                                                  ByVal kkit As Integer,
                                                  ByRef ListaKTicketLegatiPerNotifiche As ArrayList,
                                                  ByVal MadeIn As String,
                                                  ByVal OriPrefEU As FunzioniProdotti.OriginePreferenziale,
                                                  ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa,
                                                  ByVal ChiaveStazione As Integer,
                                                  Optional ByVal EscludiRitenutaEnasarco As Boolean = False,
                                                  Optional ByVal DataCompetenzaForzata As Integer = 0) As Integer
        Try
            Dim RecuperoDatiTestata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' A header with a key of zero or below means the invoice could not be loaded, so the
            ' insert stops before touching any row.
            If RecuperoDatiTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore")

            Dim RecuperoDatiAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim RecuperoDatiCausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = RecuperoDatiAnagrafiche.RecuperaCausaleAcquisto(DBdata, DBdataTran, RecuperoDatiTestata.Causale)
            ' The causal named in the header must resolve to a record with a non-blank code; the
            ' causal code is appended to the error text so the log shows which one failed.
            If Trim(RecuperoDatiCausaleAcquisto.Codice) = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & RecuperoDatiTestata.Causale)

            Dim ChiaveNuovaRiga As Integer = InserisciRigaFatturaFornitore(DBdata, DBdataTran, DBdataRead, TipoElemento, CodiceElemento, Prodotto, UnitaMisura, _
                                       Quantita, PrezzoInValutaFattura, RecuperoDatiTestata, ChiaveDDT, ChiaveRigaDDT, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, AggiornaTestataFattura, _
                                       AggiornaAvanzamentoTestataDDT, AggiornaAvanzamentoTestataOrdine, DescProdotto, TipoRiga, CodiceCommessa, CodiceIva, _
                                       CentroDiCosto, VoceDiCosto, ContoStandard, Omaggio, Magazzino, RecuperoDatiCausaleAcquisto, kkit, ListaKTicketLegatiPerNotifiche, MadeIn,
                                       OriPrefEU, CreaComponenteInCommessa, ChiaveStazione, EscludiRitenutaEnasarco, DataCompetenzaForzata)
            ' A non-positive key from the next overload is turned into an exception so that it is
            ' logged here and reported to the caller as -1.
            If ChiaveNuovaRiga <= 0 Then Throw New Exception("er_InserisciRigaFatturaFornitore")

            Return ChiaveNuovaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
