' Reads, inserts, edits and deletes notes for sales invoice rows, for rows in a transit table and
' for invoice headers, passing each request to FunzioniCommenti with a table name and a key
' filter. Most actions come in pairs: an overload without a connection opens its own connection
' and transaction through FvInTransazione, then calls the overload that takes the caller's
' connection and transaction. This lets several steps commit or roll back together. The inner
' overloads log exceptions and return False or Nothing instead of throwing, and FvInTransazione
' relies on that result to decide whether to roll back. When a change touches what the invoice
' prints, SettaFlagStampatoTestataFatturaVendita is called with False for the invoice key, inside
' the same transaction.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Returns an already opened connection that the caller owns and must close; FvInTransazione
    ''' closes it in its Finally block.
    ''' </summary>
    Private Function FvConnessione() As OdbcConnection
        Dim Cn As New OdbcConnection(Login.DBAziendaString)
        Cn.Open()
        Return Cn
    End Function

    ' Runs Azione on a new company connection and transaction, committing on True.
    Private Function FvInTransazione(ByVal Azione As Func(Of OdbcConnection, OdbcTransaction, Boolean)) As Boolean
        Dim Cn As OdbcConnection = Nothing
        Dim Tr As OdbcTransaction = Nothing
        Try
            Cn = FvConnessione()
            Tr = Cn.BeginTransaction
            ' A False result is turned into an exception so that the single Catch path rolls back
            ' and logs. The inner overloads catch their own exceptions and only return False, so
            ' this is how their failures reach the rollback.
            If Not Azione(Cn, Tr) Then Throw New Exception("er_FvInTransazione")
            Tr.Commit()
            Return True
        Catch ex As Exception
            ' Tr stays Nothing when opening the connection or BeginTransaction failed, and then
            ' there is nothing to roll back.
            If Tr IsNot Nothing Then Tr.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs after both a commit and a failure, so the connection this method opened is
            ' always closed.
            If Cn IsNot Nothing Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Wraps a single SQL condition in the StringCollection form that FunzioniCommenti takes.
    ''' Callers build it by joining text to an Integer, so ChiaveRiga 42 gives "CHIAVERIGA=42".
    ''' </summary>
    Private Shared Function FvCondizione(ByVal Condizione As String) As StringCollection
        Dim C As New StringCollection
        C.Add(Condizione)
        Return C
    End Function

    ''' <summary>
    ''' Builds a new collection on each call. CHIAVEFATTURA is part of it, so a note read with these
    ''' fields carries its invoice key in CampiCodice.
    ''' </summary>
    Private Shared Function FvCampiNotaRiga() As StringCollection
        Dim C As New StringCollection
        C.AddRange({"CHIAVERIGA", "CHIAVEFATTURA", "TIPONOTA", "RIPORTASUFATTURA"})
        Return C
    End Function

    ' Notes of an invoice row (dt_fatven_rows_note), by type then key.
    Public Function RecuperaNoteRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Passes Nothing as the transaction, so the read runs on the bare connection.
        Return RecuperaNoteRigaFattura(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
    End Function

    Public Function RecuperaNoteRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            ' Results are sorted by TIPONOTA and then CHIAVE. If an exception occurs, the result
            ' is Nothing.
            Return New FunzioniCommenti(Login).PrelevaNote(DBdata, DBdataTran, "dt_fatven_rows_note", ModalitaRestituzione, FvCondizione("CHIAVERIGA=" & ChiaveRiga), FvCampiNotaRiga(), True, "", "TIPONOTA,CHIAVE")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function InserisciNotaRigaFattura(ByVal ChiaveRiga As Integer, ByVal ChiaveFattura As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaSuFattura As Boolean) As Boolean
        ' The whole insert, together with the header update, commits or rolls back as one unit.
        Return FvInTransazione(Function(Cn, Tr) InserisciNotaRigaFattura(Cn, Tr, ChiaveRiga, ChiaveFattura, Nota, TipoNota, RiportaSuFattura))
    End Function

    ' A note shown on the invoice clears the header's printed flag.
    Public Function InserisciNotaRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveFattura As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaSuFattura As Boolean) As Boolean
        Try
            ' RIPORTASUFATTURA is stored as the text "true" or "false", from the lowercased
            ' Boolean. TIPONOTA is stored as the enum's integer value.
            Dim Campi As New Hashtable From {{"CHIAVERIGA", ChiaveRiga}, {"CHIAVEFATTURA", ChiaveFattura}, {"TIPONOTA", CInt(TipoNota)}, {"RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower}}
            ' Any result not greater than zero counts as a failed insert.
            If New FunzioniCommenti(Login).InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatven_rows_note", Campi, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
            ' The flag update runs after the insert, so a failure here returns False and the
            ' enclosing transaction also discards the inserted note. When RiportaSuFattura is
            ' False, the header is not touched.
            If RiportaSuFattura AndAlso Not SettaFlagStampatoTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, False) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaVendita_" & ChiaveFattura)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaNotaRigaFattura(ByVal ChiaveNota As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Return FvInTransazione(Function(Cn, Tr)
                                   ' Reads the note before deleting it so that its CHIAVEFATTURA
                                   ' code field is available afterwards for the header update.
                                   Dim N As FunzioniCommenti.Nota = New FunzioniCommenti(Login).PrelevaNota(Cn, Tr, "dt_fatven_rows_note", FunzioniCommenti.ModalitaRestituzioneNota.Html, FvCondizione("CHIAVE=" & ChiaveNota), FvCampiNotaRiga(), True, Nothing)
                                   ' A Chiave of zero or less is treated as no note found. AndAlso
                                   ' then skips the delete, and the False result rolls the
                                   ' transaction back.
                                   Return N.Chiave > 0 AndAlso EliminaNotaRigaFattura(Cn, Tr, N, AggiornaTestata)
                               End Function)
    End Function

    Public Function EliminaNotaRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Nota As FunzioniCommenti.Nota, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            If Not New FunzioniCommenti(Login).EliminaCommento(DBdata, DBdataTran, "dt_fatven_rows_note", FvCondizione("CHIAVE=" & Nota.Chiave)) Then Throw New Exception("er_EliminaCommento")
            ' The header is updated only when the caller asks for it and the note carries a
            ' numeric CHIAVEFATTURA. In every other case, a successful delete alone returns True.
            If AggiornaTestata AndAlso Nota.CampiCodice IsNot Nothing AndAlso IsNumeric(Nota.CampiCodice("CHIAVEFATTURA")) Then
                If Not SettaFlagStampatoTestataFatturaVendita(DBdata, DBdataTran, CInt(Nota.CampiCodice("CHIAVEFATTURA")), False) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaVendita")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Notes of a row in the transit area (dt_fatven_tran_note).
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Passes Nothing as the transaction, so the read runs on the bare connection.
        Return PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
    End Function

    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim C As New StringCollection
            ' Transit notes are read without CHIAVEFATTURA, so this field list is built here
            ' instead of using FvCampiNotaRiga.
            C.AddRange({"CHIAVERIGA", "TIPONOTA", "RIPORTASUFATTURA"})
            Return New FunzioniCommenti(Login).PrelevaNote(DBdata, DBdataTran, "dt_fatven_tran_note", ModalitaRestituzione, FvCondizione("CHIAVERIGA=" & ChiaveRiga), C, True, "", "TIPONOTA,CHIAVE")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function EliminaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Try
            ' Returns EliminaCommento's result directly, with no header update. The caller
            ' supplies and commits the transaction.
            Return New FunzioniCommenti(Login).EliminaCommento(DBdata, DBdataTran, "dt_fatven_tran_note", FvCondizione("CHIAVE=" & ChiaveNota))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaNotaTestataFatturaVendita(ByVal ChiaveNota As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Return FvInTransazione(Function(Cn, Tr) EliminaNotaTestataFatturaVendita(Cn, Tr, ChiaveNota, AggiornaTestata))
    End Function

    Public Function EliminaNotaTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            ' Fetched before the delete, because its CHIAVEFATTURA is needed afterwards.
            Dim N As FunzioniCommenti.Nota = RecuperaNotaTestataFatturaVendita(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A missing note raises here, before anything is deleted.
            If N.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataFatturaVendita_" & ChiaveNota)
            If Not New FunzioniCommenti(Login).EliminaCommento(DBdata, DBdataTran, "dt_fatven_head_note", FvCondizione("CHIAVE=" & ChiaveNota)) Then Throw New Exception("er_EliminaCommento")
            ' The header flag is changed only when AggiornaTestata is True.
            If AggiornaTestata AndAlso Not SettaFlagStampatoTestataFatturaVendita(DBdata, DBdataTran, CInt(N.CampiCodice("CHIAVEFATTURA")), False) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaVendita")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaNotaTestataFatturaVendita(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuFattura As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, Optional ByVal Stato As FunzioniCommenti.StatoNota = FunzioniCommenti.StatoNota.Aperta) As Boolean
        Return FvInTransazione(Function(Cn, Tr) ModificaNotaTestataFatturaVendita(Cn, Tr, ChiaveNota, Nota, Posizione, RiportaNotaSuFattura, ArgomentoNota, DataScadenza))
    End Function

    Public Function ModificaNotaTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuFattura As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        Try
            Dim N As FunzioniCommenti.Nota = RecuperaNotaTestataFatturaVendita(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If N.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataFatturaVendita_" & ChiaveNota)
            Dim Info As New StringCollection
            ' Text values have single quotes doubled, and Nothing becomes an empty string through
            ' & "", so Posizione "l'area" gives POSIZIONE='l''area'. FATTURA holds 'true' or
            ' 'false', and DATASCADENZA is an unquoted integer.
            Info.AddRange({"POSIZIONE='" & (Posizione & "").Replace("'", "''") & "'", "FATTURA='" & RiportaNotaSuFattura.ToString.ToLower & "'", "ARGOMENTONOTA='" & (ArgomentoNota & "").Replace("'", "''") & "'", "DATASCADENZA=" & DataScadenza})
            If Not New FunzioniCommenti(Login).ModificaCommento(DBdata, DBdataTran, "dt_fatven_head_note", ChiaveNota, Nota, Info, False, True) Then Throw New Exception("er_ModificaCommento")
            ' The header flag is cleared only when the edited note is set to appear on the
            ' invoice.
            If RiportaNotaSuFattura AndAlso Not SettaFlagStampatoTestataFatturaVendita(DBdata, DBdataTran, CInt(N.CampiCodice("CHIAVEFATTURA")), False) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaVendita")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
