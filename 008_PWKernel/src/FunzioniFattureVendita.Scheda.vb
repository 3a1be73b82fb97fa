' Smaller operations on sales invoices and proforma invoices: reading, editing, adding and
' deleting row notes, listing attachments, removing a cost-analysis record, reading an e-invoice
' state, advancing the proforma counter, attaching files, bulk updates of invoice rows, deleting
' rows taken from a delivery note and reordering rows. Writes run through FvInTransazione, whose
' lambdas receive a connection and a transaction and return a Boolean, or take a caller's
' connection and transaction. SQL goes through FvCmd and FvTabella with ? placeholders whose
' values follow in the same order. Failures are logged with the current user and returned as False
' or Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ' One note of an invoice row (Tabella dt_fatven_rows_note) or of a transit row (dt_fatven_tran_note), by its key.
    Private Function FvNota(ByVal Tabella As String, ByVal ChiaveNota As Integer, ByVal Modalita As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        ' Starts as Nothing so Finally closes it only when FvConnessione actually returned a
        ' connection.
        Dim Cn As OdbcConnection = Nothing
        Try
            Cn = FvConnessione()
            ' The Integer key is written into the condition text; the read runs without a
            ' transaction.
            Return New FunzioniCommenti(Login).PrelevaNota(Cn, Nothing, Tabella, Modalita, FvCondizione("CHIAVE=" & ChiaveNota), FvCampiNotaRiga(), True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Cn IsNot Nothing Then Cn.Close()
        End Try
    End Function

    Public Function RecuperaNotaRigaFattura(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Reads from the notes of invoice rows.
        Return FvNota("dt_fatven_rows_note", ChiaveNota, ModalitaRestituzione)
    End Function

    Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Reads from the notes of staged (transit) rows.
        Return FvNota("dt_fatven_tran_note", ChiaveNota, ModalitaRestituzione)
    End Function

    ' New text and RIPORTASUFATTURA of a row note; a note shown on the invoice clears the header's printed flag.
    Public Function ModificaNotaRigaFattura(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean) As Boolean
        Return FvInTransazione(Function(Cn, Tr)
                                   ' The note is read first, inside the same transaction, to learn
                                   ' whether it exists and which invoice it belongs to.
                                   Dim N As FunzioniCommenti.Nota = New FunzioniCommenti(Login).PrelevaNota(Cn, Tr, "dt_fatven_rows_note", FunzioniCommenti.ModalitaRestituzioneNota.Html, FvCondizione("CHIAVE=" & ChiaveNota), FvCampiNotaRiga(), True, Nothing)
                                   ' A key of zero or less means no note was found, so False is
                                   ' returned before any write. RIPORTASUFATTURA is stored as
                                   ' lowercase text, "true" or "false".
                                   If N.Chiave <= 0 OrElse Not New FunzioniCommenti(Login).ModificaCommento(Cn, Tr, "dt_fatven_rows_note", ChiaveNota, Nota, FvCondizione("RIPORTASUFATTURA='" & RiportaSuFattura.ToString.ToLower & "'"), False, True) Then Return False
                                   ' With RiportaSuFattura False, OrElse skips the header update.
                                   ' Otherwise CInt("0" & ...) turns an empty CHIAVEFATTURA into 0
                                   ' and "12" into "012", which is 12.
                                   Return Not RiportaSuFattura OrElse SettaFlagStampatoTestataFatturaVendita(Cn, Tr, CInt("0" & N.CampiCodice("CHIAVEFATTURA")), False)
                               End Function)
    End Function

    Public Function InserisciNotaRigaInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaSuFattura As Boolean) As Boolean
        ' Wraps the connection-and-transaction overload in FvInTransazione.
        Return FvInTransazione(Function(Cn, Tr) InserisciNotaRigaInTransito(Cn, Tr, ChiaveRiga, Nota, TipoNota, RiportaSuFattura))
    End Function

    Public Function InserisciNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaSuFattura As Boolean) As Boolean
        Try
            ' TipoNota is stored as its integer value and the flag as the same lowercase text that
            ' the edit methods write.
            Dim Campi As New Hashtable From {{"CHIAVERIGA", ChiaveRiga}, {"TIPONOTA", CInt(TipoNota)}, {"RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower}}
            ' Success is a positive value returned by InserisciNuovoCommento.
            Return New FunzioniCommenti(Login).InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatven_tran_note", Campi, Nota, True, "", False, "", False) > 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean) As Boolean
        ' Changes only the text and the flag; unlike ModificaNotaRigaFattura it leaves every
        ' invoice header untouched.
        Return FvInTransazione(Function(Cn, Tr) New FunzioniCommenti(Login).ModificaCommento(Cn, Tr, "dt_fatven_tran_note", ChiaveNota, Nota, FvCondizione("RIPORTASUFATTURA='" & RiportaSuFattura.ToString.ToLower & "'"), False, True))
    End Function

    Public Function EliminaNotaRigaInTransito(ByVal ChiaveNota As Integer) As Boolean
        ' Wraps the connection-and-transaction overload in FvInTransazione.
        Return FvInTransazione(Function(Cn, Tr) EliminaNotaRigaInTransito(Cn, Tr, ChiaveNota))
    End Function

    ' The attachments of an invoice (dt_fatven_all), oldest first.
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList
            ' The invoice key is a parameter and no transaction is used.
            For Each R As DataRow In FvTabella(DBdata, Nothing, "SELECT * FROM dt_fatven_all WHERE CHIAVEFATTURA=? ORDER BY CHIAVE", ChiaveFattura).Rows
                Lista.Add(New AllegatoFattura With {.Chiave = FvD(R, "CHIAVE"), .ChiaveFattura = FvD(R, "CHIAVEFATTURA"), .CodiceDocumento = FvD(R, "CODICEDOCUMENTO"), .Descrizione = FvS(R, "DESCRIZIONE"), .TipoDocumento = FvS(R, "TIPODOCUMENTO")})
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function EliminaCoAnFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' True only when exactly one row was deleted; an absent key gives 0 and so False.
            Return FvCmd(DBdata, DBdataTran, "DELETE FROM dt_fatven_coan WHERE CHIAVE=?", Chiave).ExecuteNonQuery = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' One dt_fattele_state row by its key; an empty structure when none matches.
    Public Function RecuperaStatoFattElettronicaDaChiave(ByRef DBData As OdbcConnection, ByVal ChiaveStato As Integer) As StatoFattElettronica
        Try
            ' ExecuteScalar gives Nothing when no state has this key; & "" makes it empty and "0"
            ' & "" gives 0.
            Dim KFatt As Integer = CInt("0" & FvCmd(DBData, Nothing, "SELECT CHIAVEFATT FROM dt_fattele_state WHERE CHIAVE=?", ChiaveStato).ExecuteScalar & "")
            ' The state is found by loading every state of its invoice and matching the key; a
            ' KFatt of 0 ends in the empty structure below.
            For Each S As StatoFattElettronica In RecuperaStatoFattElettronicaDaChiaveFattura(DBData, Nothing, KFatt)
                If S.Chiave = ChiaveStato Then Return S
            Next
            Return New StatoFattElettronica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class

Partial Public Class FunzioniFattureProforma

    ' Moves the proforma number counter past NumeroFattura for the year, as the configured numbering says.
    Public Function SettaContatoreNumeroFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroFattura As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Try
            ' A failed counter update is turned into an exception so it shares the log-and-False
            ' path.
            If Not New FunzioniPegasoWeb(Login).SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroFattura, AnnoContatore, listConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroDoc")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class

Partial Public Class FunzioniFattureVendita

    ' Attaches an uploaded file to the invoice with its own company and archive transactions.
    Public Function InserisciAllegato(ByVal ChiaveFattura As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        ' The archive connection and its transaction are owned here, while the company side gets
        ' its own through FvInTransazione.
        Dim Ar As New OdbcConnection(Login.DBArchivioString)
        Dim TrA As OdbcTransaction = Nothing
        Try
            Ar.Open() : TrA = Ar.BeginTransaction
            ' Slashes and dashes are removed and Val reads the leading digits, so "12/34" gives
            ' 1234 and an empty string gives 0.
            Dim Data As Integer = CInt(Val((DataDocumento & "").Replace("/", "").Replace("-", "")))
            If Not FvInTransazione(Function(Cn, Tr) InserisciAllegato(Cn, Tr, Ar, TrA, ChiaveFattura, DescrizioneAllegato, NumeroDocumento, Data, TipoDocumento, OriginalUploadedFile, FileTemporaneo)) Then Throw New Exception("er_InserisciAllegato")
            ' The archive transaction is committed only after the company side has returned True;
            ' otherwise the exception path rolls it back.
            TrA.Commit()
            Return True
        Catch ex As Exception
            If TrA IsNot Nothing Then TrA.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path, after commit or rollback.
            Ar.Close()
        End Try
    End Function

End Class

Partial Public Class FunzioniFattureVendita

    ' Sets SetSql (its values in Valori) on the invoice rows of a comma list of keys, stamping date and user.
    Private Function FvAggiornaRighe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviRighe As String, ByVal SetSql As String, ByVal ParamArray Valori() As Object) As Boolean
        Try
            ' The user goes first because PWUTENTE=? is the first placeholder; the SET values
            ' follow.
            Dim V As New List(Of Object) From {Login.Utente & ""}
            V.AddRange(Valori)
            ' VB evaluates left to right, so FvSegnaposti receives V before V.ToArray is taken and
            ' any values it adds for the keys come last. The number of updated rows is not
            ' checked, so keys that match nothing still return True.
            FvCmd(DBdata, DBdataTran, "UPDATE dt_fatven_rows SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?," & SetSql & " WHERE CHIAVE IN (" & FvSegnaposti(ListaChiaviRighe, V) & ")", V.ToArray).ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AssociaCommessaARigheFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviRighe As String, ByVal Commessa As String) As Boolean
        ' A Nothing commessa is stored as an empty string.
        Return FvAggiornaRighe(DBdata, DBdataTran, ListaChiaviRighe, "COMMESSA=?", (Commessa & "").Trim)
    End Function

    Public Function DissociaCommessaDaRigheFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviRighe As String) As Boolean
        Return FvAggiornaRighe(DBdata, DBdataTran, ListaChiaviRighe, "COMMESSA=''")
    End Function

    Public Function ModificaEsenzioneConaiDaListaChiavi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviRighe As String, ByVal EsenteConai As Boolean) As Boolean
        ' This flag is stored as 1 or 0, not as text.
        Return FvAggiornaRighe(DBdata, DBdataTran, ListaChiaviRighe, "ESENTECONAI=?", If(EsenteConai, 1, 0))
    End Function

    Public Function ImpostaRitenutaSuRigaFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Riga As RigaFattura, ByVal CodRitenuta As String) As Boolean
        ' A single key is a valid one-item list.
        Return FvAggiornaRighe(DBdata, DBdataTran, CStr(Riga.Chiave), "CODRITENUTA=?", (CodRitenuta & "").Trim)
    End Function

    ' Packages, weight, customs tariff and origin of one row; optionally recalculates the header (tariff table included).
    Public Function ModificaPesiColliRigaFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveRiga As Integer, ByVal Colli As Decimal, ByVal Peso As Decimal,
                                                        ByVal TariffaDoganale As String, ByVal MadeIn As String, ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale, ByVal AggiornaTestata As Boolean) As Boolean
        ' The values are passed in the same order as the five placeholders; the origin goes in as
        ' its integer value.
        If Not FvAggiornaRighe(DBdata, DBdataTran, CStr(ChiaveRiga), "COLLI=?,PESO=?,TARIFFADOGANALE=?,MADEIN=?,ORIPREFEU=?", Colli, Peso, TariffaDoganale & "", MadeIn & "", CInt(OriPrefEu)) Then Return False
        ' With AggiornaTestata False, OrElse skips the header recalculation and the row update
        ' alone decides the result.
        Return Not AggiornaTestata OrElse AggiornaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, True, "modificapesicolli", True, False, False, False)
    End Function

    ' Removes from the invoice the rows taken from one delivery note (the note's invoicing progress follows), then recalculates the header.
    Public Function EliminaRigheFatturaVenditaDaChiaveDDT(ByVal ChiaveFattura As Integer, ByVal ChiaveDDT As Integer) As Boolean
        ' A second connection, Lettura, is passed to the row deletion and the header update
        ' alongside the transactional pair.
        Dim Lettura As OdbcConnection = Nothing
        Try
            Lettura = FvConnessione()
            Return FvInTransazione(Function(Cn, Tr)
                                       ' The rows are read inside the transaction and compared
                                       ' with ChiaveDDT one by one.
                                       For Each R As RigaFattura In RecuperaRigheFatturaVendita(Cn, Tr, ChiaveFattura, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                           ' The first failed deletion returns False at once, and
                                           ' the header is then not recalculated.
                                           If R.ChiaveDDT = ChiaveDDT AndAlso Not EliminaRigaFatturaVendita(Lettura, Cn, Tr, R, False, True, True, True) Then Return False
                                       Next
                                       Return AggiornaTestataFatturaVendita(Cn, Tr, Lettura, ChiaveFattura, True, "eliminarighedaddt", True, True, True, True)
                                   End Function)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Lettura is closed on every path once FvInTransazione has finished.
            If Lettura IsNot Nothing Then Lettura.Close()
        End Try
    End Function

    ' Transit rows taken from one delivery note.
    Public Function RecuperaRigheFattureVenditaInTransitoDaChiaveDDt(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            ' Company first, delivery note second and optional product third, matching the order
            ' of the placeholders.
            Dim Valori As New List(Of Object) From {Login.Azienda & "", ChiaveDDT}
            Dim Sql As String = "SELECT CHIAVE FROM dt_fatven_tran WHERE DITTA=? AND CHIAVEDDT=?"
            ' In a one-line If, both statements after Then run only when the product filter is not
            ' blank.
            If (FiltroProdotto & "").Trim <> "" Then Sql &= " AND CODICEARTICOLO=?" : Valori.Add(FiltroProdotto.Trim)
            Dim Chiavi As New List(Of String)
            For Each R As DataRow In FvTabella(DBdata, Nothing, Sql, Valori.ToArray).Rows
                Chiavi.Add(R("CHIAVE").ToString)
            Next
            ' With no matching keys an empty list is returned without a second query; otherwise
            ' the keys go on joined, such as "5,9".
            Return If(Chiavi.Count = 0, New ArrayList, RecuperaRigheFattureVenditaInTransitoDaChiaviRighe(DBdata, Nothing, String.Join(",", Chiavi), RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' Swaps the display order of a row with the one before (Su) or after it in the same invoice.
    Private Function FvSpostaRiga(ByVal ChiaveRiga As Integer, ByVal Su As Boolean) As Boolean
        Return FvInTransazione(Function(Cn, Tr)
                                   Dim Dt As DataTable = FvTabella(Cn, Tr, "SELECT CHIAVEFATTURA,ORDINAMENTO FROM dt_fatven_rows WHERE CHIAVE=?", ChiaveRiga)
                                   If Dt.Rows.Count = 0 Then Return False
                                   ' A null or empty ORDINAMENTO becomes 0 through "0" & text.
                                   Dim KF As Integer = CInt(Dt.Rows(0)(0)), Ord As Integer = CInt("0" & Dt.Rows(0)(1).ToString)
                                   ' Moving up picks the highest order below the row, moving down
                                   ' the lowest above it. With orders 10, 20 and 30, moving the 20
                                   ' up picks the 10.
                                   Dim Altra As DataTable = FvTabella(Cn, Tr, "SELECT CHIAVE,ORDINAMENTO FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND ORDINAMENTO" & If(Su, "<? ORDER BY ORDINAMENTO DESC", ">? ORDER BY ORDINAMENTO"), KF, Ord)
                                   ' With no neighbour, at the top or bottom, nothing changes and
                                   ' True is returned.
                                   If Altra.Rows.Count = 0 Then Return True
                                   ' The two values are swapped by key, so the 20 and 10 of the
                                   ' example trade places; each update sets a fixed value, so
                                   ' their order does not matter.
                                   FvCmd(Cn, Tr, "UPDATE dt_fatven_rows SET ORDINAMENTO=? WHERE CHIAVE=?", Altra.Rows(0)(1), ChiaveRiga).ExecuteNonQuery()
                                   FvCmd(Cn, Tr, "UPDATE dt_fatven_rows SET ORDINAMENTO=? WHERE CHIAVE=?", Ord, Altra.Rows(0)(0)).ExecuteNonQuery()
                                   Return True
                               End Function)
    End Function

    Public Function OrdinaRigheSpostaInAlto(ByVal ChiaveRiga As Integer) As Boolean
        Return FvSpostaRiga(ChiaveRiga, True)
    End Function

    Public Function OrdinaRigheSpostaInBasso(ByVal ChiaveRiga As Integer) As Boolean
        Return FvSpostaRiga(ChiaveRiga, False)
    End Function

End Class
