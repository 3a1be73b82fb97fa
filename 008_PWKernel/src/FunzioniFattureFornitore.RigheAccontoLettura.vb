' Reads supplier advance-invoice rows from table dt_fatfor_racc and inserts new ones. Rows can be
' read by row key, by invoice key, or by order key and order type. Each lookup comes in three
' overloads: one opens its own connection from Login.DBAziendaString, one takes an open
' connection, and the last also takes an optional transaction and runs the query. Each row found
' is mapped by RiempiStrutturaRigaFatturaAcconto, with its notes from
' PrelevaNoteRigaFatturaAcconto when asked. Insertion wraps the header-based insert in a
' transaction committed only on a positive key; failures are logged through Utility.LogRecord and
' surface as Nothing or -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.TipoInvioEmail
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports TelnoVan.TelnoVan.TipoParametro
Imports TelnoVan.TelnoVan.TipoCertificato
Imports PWReports
Imports TelnoVan
Imports System.Web
Imports System.Net.Mail
Partial Public Class FunzioniFattureFornitore


#Region "Recupero Fatture Acconto"

    ''' <summary>
    ''' Maps the row the enumerator is currently on, so the caller must already have called MoveNext
    ''' successfully. The one-letter codes have "" appended, then are trimmed and upper-cased, so a
    ''' DBNull or " c" still maps (" c" becomes Conto_lavorazione). An unrecognised TIPORIGA or
    ''' AVANZAMENTOSTORNO leaves that property at its default. Any failed conversion is logged and
    ''' the method returns Nothing, which the list readers add to their result as is.
    ''' </summary>
    Private Function RiempiStrutturaRigaFatturaAcconto(ByVal RigheDati As System.Collections.IEnumerator, ByVal ArrayNote As ArrayList) As RigaFatturaAcconto
        Try
            Dim R As New RigaFatturaAcconto
            R.Chiave = RigheDati.Current("CHIAVE")
            R.TipoElemento = RigheDati.Current("TIPOELEMENTO")
            R.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            R.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            Select Case (RigheDati.Current("TIPOORDINE") & "").Trim.Toupper
                Case "A" : R.TipoOrdine = TipoOrdine.Acquisto
                Case "C" : R.TipoOrdine = TipoOrdine.Conto_lavorazione
                Case Else : R.TipoOrdine = TipoOrdine.Nessuno
            End Select
            R.Valore = RigheDati.Current("VALORE")
            Select Case (RigheDati.Current("TIPORIGA") & "").Trim.Toupper
                Case "A" : R.TipoRiga = TipoRigaFatturaAcconto.ValoreAssoluto
                Case "P" : R.TipoRiga = TipoRigaFatturaAcconto.PercentualeSulTotale
            End Select
            R.ValoreAssoluto = RigheDati.Current("VALOREASSOLUTO")
            R.DataCreazione = RigheDati.Current("DATACREAZIONE")
            R.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            R.NumeroFattura = RigheDati.Current("NUMEROFATTURA")
            R.DataFattura = RigheDati.Current("DATAFATTURA")
            Select Case (RigheDati.Current("AVANZAMENTOSTORNO") & "").Trim.Toupper
                Case "N" : R.AvanzamentoStorno = AvanzamentoStornoFatturaAcconto.NonIniziata
                Case "P" : R.AvanzamentoStorno = AvanzamentoStornoFatturaAcconto.Parziale
                Case "C" : R.AvanzamentoStorno = AvanzamentoStornoFatturaAcconto.Completata
            End Select
            R.ValoreStornato = RigheDati.Current("VALORESTORNATO")
            R.RiferimentiCommesse = RigheDati.Current("RIFERIMENTICOMMESSE")
            ' ArrayList.Clone is a shallow copy, so the row gets its own list, but the note
            ' objects inside it are shared with the caller's list.
            If ArrayNote IsNot Nothing Then R.ListaNote = ArrayNote.Clone
            R.CodiceIva = RigheDati.Current("CODICEIVA")
            R.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            R.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            R.ContoStandard = RigheDati.Current("CONTOSTANDARD")
            R.Valuta = RigheDati.Current("VALUTA")
            R.Cambio = RigheDati.Current("CAMBIO")
            R.ValoreAssolutoVA = RigheDati.Current("VALOREASSOLUTOVA")
            R.ValoreStornatoVA = RigheDati.Current("VALORESTORNATOVA")
            Return R
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection for a single lookup. The Finally block closes it on any exit,
    ''' because a nonzero State means the connection is not Closed.
    ''' </summary>
    Public Function RecuperaRigaFatturaAcconto(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAcconto
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim R As RigaFatturaAcconto = RecuperaRigaFatturaAcconto(Conn, Chiave, RecuperaNote, ModalitaRecuperaNote)
            Conn.Close()
            Return R
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Conn.State Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers with an open connection but no transaction; it passes
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigaFatturaAcconto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAcconto
        Try
            Return RecuperaRigaFatturaAcconto(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a freshly constructed RigaFatturaAcconto, not Nothing, when no row matches. Callers
    ''' therefore have to check the returned fields to tell "not found" from "found"; Nothing means
    ''' only that an exception occurred. If several rows matched, the loop would keep the last one.
    ''' </summary>
    Public Function RecuperaRigaFatturaAcconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaAcconto
        Try
            Dim RigaFatturaAcconto As New RigaFatturaAcconto
            ' Chiave is an Integer, so concatenating it cannot inject text. The company filter
            ' uses the positional ODBC placeholder, and rows with a NULL or empty DITTA match
            ' every company.
            Dim strSQL As String = "SELECT * FROM dt_fatfor_racc WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim CmdPrelevaRigheFatture As OdbcCommand = Nothing
            ' The command must join the caller's transaction when one is given, so that the read
            ' sees rows written earlier in that same transaction.
            If DBdataTran IsNot Nothing Then
                CmdPrelevaRigheFatture = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Else
                CmdPrelevaRigheFatture = New OdbcCommand(strSQL, DBdata)
            End If
            ' ODBC binds parameters by position, so the "@DITTA" name is only a label. A missing
            ' company is bound as an empty string, which still matches only rows whose DITTA is
            ' NULL or empty.
            CmdPrelevaRigheFatture.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim AdpPrelevaRigheFatture As New OdbcDataAdapter(CmdPrelevaRigheFatture)
            Dim dtbPrelevaRigheFatture As New DataTable
            AdpPrelevaRigheFatture.Fill(dtbPrelevaRigheFatture)
            Dim riga As System.Collections.IEnumerator = dtbPrelevaRigheFatture.Rows.GetEnumerator()
            While riga.MoveNext()
                Dim ArrayDiNote As ArrayList = Nothing
                ' Notes are read through the same connection and transaction, one extra query per
                ' row, and only when RecuperaNote is True; otherwise ListaNote is left untouched.
                If RecuperaNote Then ArrayDiNote = PrelevaNoteRigaFatturaAcconto(DBdata, DBdataTran, riga.Current("CHIAVE"))
                RigaFatturaAcconto = RiempiStrutturaRigaFatturaAcconto(riga, ArrayDiNote)
            End While
            Return RigaFatturaAcconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and returns every active advance row of one invoice. The result is
    ''' Nothing on error, and an empty list when nothing matches.
    ''' </summary>
    Public Function RecuperaRigheFatturaAcconto(ByVal ChiaveFattura As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim Ritorno As ArrayList = RecuperaRigheFatturaAcconto(Conn, Nothing, ChiaveFattura, RecuperaNote, ModalitaRecuperaNote)
            Conn.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Conn.State Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same as the connection-less overload, but reuses the caller's open connection without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaAcconto(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaRigheFatturaAcconto(DBdata, Nothing, ChiaveFattura, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only rows whose STATO is NULL or empty are returned, so any row carrying a state value is
    ''' excluded. An element of the result can be Nothing if mapping that row failed.
    ''' </summary>
    Public Function RecuperaRigheFatturaAcconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim Ritorno As New ArrayList
            Dim strSQL As String = "SELECT * FROM dt_fatfor_racc " & _
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) " & _
                "AND (STATO IS NULL OR STATO='') AND CHIAVEFATTURA = " & ChiaveFattura
            Dim CmdPrelevaRigheFatture As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CmdPrelevaRigheFatture = New OdbcCommand(strSQL, DBdata)
            Else
                CmdPrelevaRigheFatture = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            CmdPrelevaRigheFatture.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim AdpPrelevaRigheFatture As New OdbcDataAdapter(CmdPrelevaRigheFatture)
            Dim dtbPrelevaRigheFatture As New DataTable
            AdpPrelevaRigheFatture.Fill(dtbPrelevaRigheFatture)
            Dim riga As System.Collections.IEnumerator = dtbPrelevaRigheFatture.Rows.GetEnumerator()
            While riga.MoveNext
                Dim ArrayDiNote As ArrayList = Nothing
                If RecuperaNote Then ArrayDiNote = PrelevaNoteRigaFatturaAcconto(DBdata, DBdataTran, riga.Current("CHIAVE"))
                Ritorno.Add(RiempiStrutturaRigaFatturaAcconto(riga, ArrayDiNote))
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection to list active advance rows tied to one order key of a given order
    ''' type.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoDaChiaveOrdine(ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim Ritorno As ArrayList = RecuperaRigheFatturaAccontoDaChiaveOrdine(Conn, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRecuperaNote, TipoOrdine)
            Conn.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Conn.State Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's connection and passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Try
            Return RecuperaRigheFatturaAccontoDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRecuperaNote, TipoOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The order type is written back as the same one-letter code the mapper reads: Acquisto gives
    ''' 'A' and Conto_lavorazione gives 'C'. Any other type gives '', which with = matches only rows
    ''' whose TIPOORDINE is an empty string, not NULL.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Try
            Dim Ritorno As New ArrayList
            Dim strSQL As String = "SELECT * FROM dt_fatfor_racc " & _
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) " & _
                "AND (STATO IS NULL OR STATO='') AND CHIAVEORDINE=" & ChiaveOrdine
            ' This condition must be appended after the CHIAVEORDINE clause so that it joins the
            ' WHERE clause with AND.
            strSQL += " AND TIPOORDINE="
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto : strSQL += "'A'"
                Case TelnoVan.TelnoVan.TipoOrdine.Conto_lavorazione : strSQL += "'C'"
                Case Else : strSQL += "''"
            End Select
            Dim CmdPrelevaRigheFatture As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CmdPrelevaRigheFatture = New OdbcCommand(strSQL, DBdata)
            Else
                CmdPrelevaRigheFatture = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            CmdPrelevaRigheFatture.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim AdpPrelevaRigheFatture As New OdbcDataAdapter(CmdPrelevaRigheFatture)
            Dim dtbPrelevaRigheFatture As New DataTable
            AdpPrelevaRigheFatture.Fill(dtbPrelevaRigheFatture)
            Dim riga As System.Collections.IEnumerator = dtbPrelevaRigheFatture.Rows.GetEnumerator()
            While riga.MoveNext
                Dim ArrayDiNote As ArrayList = Nothing
                If RecuperaNote Then ArrayDiNote = PrelevaNoteRigaFatturaAcconto(DBdata, DBdataTran, riga.Current("CHIAVE"))
                Ritorno.Add(RiempiStrutturaRigaFatturaAcconto(riga, ArrayDiNote))
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the whole insert in one new transaction. A key of zero or less is turned into an
    ''' exception, so the catch block rolls back and the caller gets -1. The connection is closed in
    ''' Finally whatever the outcome.
    ''' </summary>
    Public Function InserisciRigaFatturaAcconto(ByVal ChiaveFattura As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal Valore As Double, ByVal TipoRiga As TipoRigaFatturaAcconto, ByVal Nota As String, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto As Boolean, ByVal CodiceIva As String, ByVal ContoStd As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String) As Integer
        Dim Conn As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Trans = Conn.BeginTransaction
            Dim ChiaveRigaFatturaAcconto As Integer = InserisciRigaFatturaAcconto(Conn, Trans, ChiaveFattura, ChiaveOrdine, TipoOrdine, Valore, TipoRiga, Nota, AggiornaTestataFattura, AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto, CodiceIva, ContoStd, CentroDiCosto, VoceDiCosto)
            ' The inner overloads report failure as -1 rather than throwing, so this check is what
            ' triggers the rollback of any partial writes.
            If ChiaveRigaFatturaAcconto <= 0 Then Throw New Exception("er_InserisciRigaFatturaAcconto")
            Trans.Commit()
            Conn.Close()
            Return ChiaveRigaFatturaAcconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Trans IsNot Nothing Then Trans.Rollback()
            Return -1
        Finally
            If Conn.State Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Does not commit or roll back; the caller owns the transaction and must undo it when this
    ''' returns -1. It loads the invoice header first so that its number, date, element type and
    ''' element code are copied onto the new row.
    ''' </summary>
    Public Function InserisciRigaFatturaAcconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal Valore As Double, ByVal TipoRiga As TipoRigaFatturaAcconto, ByVal Nota As String, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto As Boolean, ByVal CodiceIva As String, ByVal ContoStd As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String) As Integer
        Try
            'leggo la tesatta fattura
            Dim TestataFattura As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' A header whose key is zero or less is treated as not found. A Nothing header would
            ' throw on .Chiave, which lands in the same catch and returns -1.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
            ' Passes both the header object and its individual fields to the overload that
            ' performs the write; the update flags only forward the caller's choice on refreshing
            ' the invoice header and the order's invoicing progress.
            Dim ChiaveRigaFatturaAcconto As Integer = InserisciRigaFatturaAcconto(DBdata, DBdataTran, TestataFattura, ChiaveOrdine, TipoOrdine, Valore, TipoRiga, TestataFattura.Numero, TestataFattura.Data, TestataFattura.TipoElemento, TestataFattura.CodiceElemento, Nota, AggiornaTestataFattura, AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto, CodiceIva, ContoStd, CentroDiCosto, VoceDiCosto)
            If ChiaveRigaFatturaAcconto <= 0 Then Throw New Exception("er_InserisciRigaFatturaAcconto")
            Return ChiaveRigaFatturaAcconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function



#End Region


End Class
