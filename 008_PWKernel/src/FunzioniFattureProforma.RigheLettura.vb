' Reads pro-forma invoice rows and edits or deletes the notes attached to a pro-forma invoice
' header, all over ODBC against the company database named by Login. Most operations come in
' layers: a public entry point opens its own connection (and, for writes, a transaction), then
' delegates to an overload that takes a caller-supplied connection and optional transaction, so
' several steps can share one unit of work. The row readers run a SELECT on dt_fatpro_rows,
' optionally fetch each row's notes, and convert every DataRow through
' RiempiStrutturaRigaFatturaProforma. Inner methods never commit or roll back; they log the
' exception and return False or Nothing, and only the outermost wrapper ends the transaction.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Accepts only a comma-separated list whose items are single-quoted strings (no backslash
    ''' inside; an embedded quote must be doubled) or optionally negative decimal numbers, with
    ''' optional spaces around commas. For example "'A','B'" and "1, -2.5" match, while "'A' OR 1=1"
    ''' does not, because after a quoted item only a comma or the end may follow.
    ''' </summary>
    Private Shared ReadOnly RegexListaValoriSql As New Regex("^\s*(?:'(?:[^'\\]|'')*'|-?\d+(?:\.\d+)?)(?:\s*,\s*(?:'(?:[^'\\]|'')*'|-?\d+(?:\.\d+)?))*\s*$")

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string, and doubling each quote keeps the value
    ''' inside a SQL string literal, e.g. l'anno becomes l''anno.
    ''' </summary>
    Private Shared Function TestoSql(ByVal Valore As String) As String
        Return (Valore & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, so the note update and any header flag change are
    ''' committed together or not at all.
    ''' </summary>
    Public Function ModificaNotaTestataFatturaProforma(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuFattura As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' A False result is turned into an exception so control reaches the Catch block and
            ' the transaction is rolled back.
            If Not ModificaNotaTestataFatturaProforma(DBData, DBDataTran, ChiaveNota, Nota, Posizione, RiportaNotaSuFattura, ArgomentoNota, DataScadenza) Then Throw New Exception("er_ModificaNotaTestataFatturaProforma")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On the success path the connection is already closed; this only covers exits through
            ' the Catch block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's connection and transaction and neither commits nor rolls back; on
    ''' any failure it logs and returns False so the caller decides what to undo.
    ''' </summary>
    Public Function ModificaNotaTestataFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuFattura As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer)
        Try
            Dim FunzCommenti As New FunzioniCommenti(Login)
            ' The existing note is read first because its code fields carry the invoice key needed
            ' for the header update below.
            Dim NotaPresente As FunzioniCommenti.Nota = RecuperaNotaTestataFatturaProforma(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of zero or less is taken as "no such note", which aborts before anything is
            ' written.
            If NotaPresente.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataFatturaProforma")

            Dim MieInfo As New System.Collections.Specialized.StringCollection()
            ' Text values go through TestoSql because each entry is a literal column assignment
            ' rather than a bound parameter.
            MieInfo.Add("POSIZIONE='" & TestoSql(Posizione) & "'")
            ' Boolean.ToString gives "True"/"False", lowered here to "true"/"false" and stored as
            ' quoted text.
            MieInfo.Add("FATTURA='" & RiportaNotaSuFattura.ToString.ToLower & "'")
            MieInfo.Add("ARGOMENTONOTA='" & TestoSql(ArgomentoNota) & "'")
            ' DataScadenza is an Integer, so it is appended unquoted and can only contribute
            ' digits and a sign.
            MieInfo.Add("DATASCADENZA=" & DataScadenza)

            If Not FunzCommenti.ModificaCommento(DBdata, DBdataTran, "dt_fatpro_head_note", ChiaveNota, Nota, MieInfo, False, True) Then Throw New Exception("er_ModificaCommento")

            ' The header flag is touched only when the note is to be carried onto the invoice; if
            ' that call fails, the note edit already made is undone by the outer transaction.
            If RiportaNotaSuFattura Then
                If Not SettaFlagStampatoTestataFatturaProforma(DBdata, DBdataTran, NotaPresente.CampiCodice("CHIAVEFATTURA"), False) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaProforma_" & NotaPresente.CampiCodice("CHIAVEFATTURA"))
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same open-transaction-commit pattern as the edit wrapper; ifAggiornaTestataFatturaProforma
    ''' decides whether the invoice header is also refreshed.
    ''' </summary>
    Public Function EliminaNotaTestataFatturaProforma(ByVal ChiaveNota As Integer, ByVal ifAggiornaTestataFatturaProforma As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaNotaTestataFatturaProforma(DBData, DBDataTran, ChiaveNota, ifAggiornaTestataFatturaProforma) Then Throw New Exception("er_EliminaNotaTestataFatturaProforma")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Private Function EliminaNotaTestataFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ifAggiornaTestataFatturaProforma As Boolean)
        Try
            Dim FunzCommenti As New FunzioniCommenti(Login)
            ' The note is fetched before deletion since its CHIAVEFATTURA code field is
            ' unreachable once the row is gone.
            Dim NotaPresente As FunzioniCommenti.Nota = RecuperaNotaTestataFatturaProforma(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If NotaPresente.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataFatturaProforma")

            Dim MieInfo As New System.Collections.Specialized.StringCollection()
            ' The delete is filtered by the note key, written as a quoted literal.
            MieInfo.Add("CHIAVE='" & ChiaveNota & "'")

            If Not FunzCommenti.EliminaCommento(DBdata, DBdataTran, "dt_fatpro_head_note", MieInfo) Then Throw New Exception("er_EliminaNotaTestataFatturaProforma_" & ChiaveNota)

            If ifAggiornaTestataFatturaProforma Then
                ' Uses the invoice key saved from the note read above; failure here throws so the
                ' outer wrapper rolls back the deletion too.
                If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, NotaPresente.CampiCodice("CHIAVEFATTURA"), True, False) Then Throw New Exception("er_AggiornaTestataFatturaProforma_" & NotaPresente.CampiCodice("CHIAVEFATTURA"))
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the enumerator's current DataRow into a new RigaFatturaProforma, so the caller must
    ''' already have called MoveNext and received True. Each assignment relies on implicit
    ''' conversion from the column value; a missing column or a value that cannot be converted lands
    ''' in the Catch block, is logged, and the whole row comes back as Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaFatturaProforma(ByVal RigheDati As IEnumerator, ByVal ArrayNote As System.Collections.ArrayList) As RigaFatturaProforma
        Try
            Dim RigaRisultante As New RigaFatturaProforma
            RigaRisultante.Chiave = RigheDati.Current("CHIAVE")
            RigaRisultante.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            RigaRisultante.NumeroFattura = RigheDati.Current("NUMEROFATTURA")
            RigaRisultante.DataFattura = RigheDati.Current("DATAFATTURA")
            RigaRisultante.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            RigaRisultante.CodiceIntestatario = RigheDati.Current("ELEMENTO")
            RigaRisultante.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            RigaRisultante.Valuta = RigheDati.Current("VALUTA")
            RigaRisultante.CausaleVendita = RigheDati.Current("CAUSALE")
            RigaRisultante.TipoRiga = RigheDati.Current("TIPORIGA")
            RigaRisultante.Prodotto = RigheDati.Current("CODICEARTICOLO")
            RigaRisultante.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")
            RigaRisultante.UnitaMisura = RigheDati.Current("UM")
            RigaRisultante.Quantita = RigheDati.Current("QUANTITA")
            RigaRisultante.Prezzo = RigheDati.Current("PREZZO")
            RigaRisultante.Sconto1 = RigheDati.Current("SCONTO1")
            RigaRisultante.Sconto2 = RigheDati.Current("SCONTO2")
            RigaRisultante.Sconto3 = RigheDati.Current("SCONTO3")
            RigaRisultante.Sconto4 = RigheDati.Current("SCONTO4")
            RigaRisultante.Sconto5 = RigheDati.Current("SCONTO5")
            RigaRisultante.Sconto6 = RigheDati.Current("SCONTO6")
            RigaRisultante.Sconto7 = RigheDati.Current("SCONTO7")
            RigaRisultante.Sconto8 = RigheDati.Current("SCONTO8")
            RigaRisultante.Sconto9 = RigheDati.Current("SCONTO9")
            RigaRisultante.ScontoNC = RigheDati.Current("SCONTONC")
            RigaRisultante.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            RigaRisultante.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")
            RigaRisultante.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            RigaRisultante.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            RigaRisultante.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            RigaRisultante.DataCreazione = RigheDati.Current("DATACREAZIONERIGA")
            RigaRisultante.CodiceIva = RigheDati.Current("CODICEIVA")
            ' PESO is parsed as text with the current culture's number format rather than assigned
            ' directly like the other columns.
            RigaRisultante.Peso = Decimal.Parse(RigheDati.Current("PESO"))
            RigaRisultante.Colli = RigheDati.Current("COLLI")
            RigaRisultante.Omaggio = RigheDati.Current("OMAGGIO")
            If ArrayNote IsNot Nothing Then
                ' ArrayList.Clone is a shallow copy: the row gets its own list, but the note
                ' objects inside are shared with the caller's list.
                RigaRisultante.ListaNote = ArrayNote.Clone
            End If
            RigaRisultante.Cambio = RigheDati.Current("CAMBIO")
            RigaRisultante.PrezzoValAzienda = RigheDati.Current("PREZZOVALAZIENDA")
            RigaRisultante.TariffaDoganale = RigheDati.Current("TARIFFADOGANALE")
            RigaRisultante.Consorzio = RigheDati.Current("CONSORZIO")
            RigaRisultante.Associazione = RigheDati.Current("ASSOCIAZIONE")
            RigaRisultante.AreaManager = RigheDati.Current("AREAMANAGER")
            RigaRisultante.VaTot = RigheDati.Current("VATOT")
            RigaRisultante.VaTotVa = RigheDati.Current("VATOTVA")
            RigaRisultante.Ordinamento = RigheDati.Current("ORDINAMENTO")
            RigaRisultante.UMVendita = RigheDati.Current("UMVEN")
            RigaRisultante.QuantitaVendita = RigheDati.Current("QTAVEN")
            RigaRisultante.PrezzoVendita = RigheDati.Current("PRZVEN")
            RigaRisultante.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
            RigaRisultante.ChiaveRigaOfferta = RigheDati.Current("CHIAVERIGAOFFERTA")
            RigaRisultante.VaScontoPag = RigheDati.Current("VASCONTOPAG")
            RigaRisultante.VaScontoPagVa = RigheDati.Current("VASCONTOPAGVA")
            RigaRisultante.MadeIn = RigheDati.Current("MADEIN")
            RigaRisultante.OriPrefEu = RigheDati.Current("ORIPREFEU")
            Return RigaRisultante
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and reads without a transaction, closing the connection whether
    ''' or not the read succeeds.
    ''' </summary>
    Public Function RecuperaRigaFatturaProforma(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFatturaProforma
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim FatturaProforma As RigaFatturaProforma = RecuperaRigaFatturaProforma(DBData, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

            DBData.Close()

            Return FatturaProforma
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaRigaFatturaProforma(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFatturaProforma
        Try
            Return RecuperaRigaFatturaProforma(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core single-row reader; with DBdataTran set, the query runs in the caller's transaction and
    ''' so sees changes made there that are not yet committed.
    ''' </summary>
    Public Function RecuperaRigaFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaFatturaProforma
        Try
            ' If no row matches, this empty instance is what gets returned, not Nothing; Nothing
            ' means an error occurred.
            Dim RigaRisultante As New RigaFatturaProforma

            ' Chiave is an Integer, so only digits reach the SQL text; the company code is bound
            ' to the ? placeholder instead.
            Dim SqlString As String = "SELECT * FROM dt_fatpro_rows WHERE DITTA=? AND CHIAVE=" & Chiave
            Dim Mycmd As OdbcCommand
            If DBdataTran Is Nothing Then
                Mycmd = New OdbcCommand(SqlString, DBdata)
            Else
                Mycmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            End If
            ' ODBC placeholders are positional, so the parameter name is not used for matching;
            ' only the order of additions matters.
            Mycmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim MyAdapter As New OdbcDataAdapter(Mycmd)
            Dim MyData As New DataTable
            MyAdapter.Fill(MyData)

            Dim RigheDati As IEnumerator = MyData.Rows.GetEnumerator

            ' Should more than one row share the key, each pass overwrites the result and the last
            ' row read wins.
            While RigheDati.MoveNext
                Dim ArrayNote As System.Collections.ArrayList = Nothing

                If RecuperaNote Then
                    ' Notes are looked up with the key read from the row itself, one extra query
                    ' per row when RecuperaNote is True.
                    ArrayNote = RecuperaNoteRigaFatturaProforma(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), ModalitaRecuperaNote)
                End If

                RigaRisultante = RiempiStrutturaRigaFatturaProforma(RigheDati, ArrayNote)
            End While

            ' Assigning to the function name sets the return value that is handed back when the
            ' Try block ends.
            RecuperaRigaFatturaProforma = RigaRisultante
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection; FiltroTipoRiga must be an empty string or a list that
    ''' passes RegexListaValoriSql.
    ''' </summary>
    Public Function RecuperaRigheFatturaProforma(ByVal ChiaveFattura As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim FatturaProforma As ArrayList = RecuperaRigheFatturaProforma(DBData, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

            DBData.Close()

            Return FatturaProforma
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for an already open connection with no transaction, forwarding every filter
    ''' unchanged.
    ''' </summary>
    Public Function RecuperaRigheFatturaProforma(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try
            Return RecuperaRigheFatturaProforma(DBdata, Nothing, ChiaveFattura, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core list reader: returns an empty ArrayList when nothing matches and Nothing on any error,
    ''' so callers can tell the two apart.
    ''' </summary>
    Public Function RecuperaRigheFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = True, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "") As System.Collections.ArrayList
        Try
            Dim ListaRigheRisultanti As New ArrayList
            Dim funzCommenti As New FunzioniCommenti(Login)

            ' Only rows with an empty or null STATO are read, and rows whose DITTA is empty or
            ' null are included alongside the current company's rows.
            Dim SqlString As String = "SELECT * FROM dt_fatpro_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEFATTURA=" & ChiaveFattura
            If FiltroTipoRiga <> "" Then
                ' The type list is concatenated into the SQL rather than bound, so it is checked
                ' against the regex first; a rejected list throws, is logged, and the method
                ' returns Nothing.
                If Not RegexListaValoriSql.IsMatch(FiltroTipoRiga) Then Throw New ArgumentException("FiltroTipoRiga")
                SqlString &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            End If

            If FiltroProdotto <> "" Then
                ' This placeholder always follows the DITTA placeholder in the text, matching the
                ' order in which the two parameters are added below.
                SqlString &= " AND CODICEARTICOLO=?"
            End If
            ' Rows come back ordered by ORDINAMENTO, with the article code breaking ties.
            SqlString &= " ORDER BY ORDINAMENTO,CODICEARTICOLO "
            Dim Mycmd As OdbcCommand
            If DBdataTran IsNot Nothing Then
                Mycmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            Else
                Mycmd = New OdbcCommand(SqlString, DBdata)
            End If
            Mycmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Added only when the matching placeholder was appended, keeping the parameter count
            ' equal to the number of ? marks.
            If FiltroProdotto <> "" Then
                Mycmd.Parameters.AddWithValue("CODICEARTICOLO", FiltroProdotto)
            End If

            Dim MyAdapter As New OdbcDataAdapter(Mycmd)
            Dim MyData As New DataTable
            MyAdapter.Fill(MyData)

            Dim RigheDati As IEnumerator = MyData.Rows.GetEnumerator

            While RigheDati.MoveNext
                Dim ArrayNote As System.Collections.ArrayList = Nothing

                If RecuperaNote Then
                    ArrayNote = RecuperaNoteRigaFatturaProforma(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                ' A row that fails conversion is still added, as a Nothing element, so the list
                ' length equals the number of rows read and callers must check each item.
                ListaRigheRisultanti.Add(RiempiStrutturaRigaFatturaProforma(RigheDati, ArrayNote))
            End While

            Return ListaRigheRisultanti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
