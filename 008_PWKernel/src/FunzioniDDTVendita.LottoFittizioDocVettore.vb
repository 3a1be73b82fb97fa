' Handles sales delivery notes (DDT) in two ways: it fills in missing stock withdrawals with a
' placeholder lot for traceable products, and it keeps carrier document records that collect
' document numbers and notes for one carrier reference. Each withdrawal operation has a
' parameterless entry overload that opens its own connections and transaction, a key-based
' overload that loads the row, and a worker overload that does the arithmetic. The worker
' overloads share the caller's DBdata transaction and a separate dbDataRead connection. The
' carrier functions also run inside a caller-supplied transaction. A record is created by
' InserisciDocVettore, extended by AggiungiDocVettore or ModificaDocVettore, and closed by
' SetInviatoDocVettore.
Imports System.Data.Odbc
Partial Public Class FunzioniDDTVendita

#Region "Lotti fittizzi"
    ''' <summary>
    ''' Updates the DDT header inside the caller's transaction and clears STAMPATO. Audit user
    ''' PWUTENTE comes from Login, while PREPARATOUSER comes from the Utente argument, with Nothing
    ''' stored as an empty string. Exactly one row must change: a missing key or duplicate keys
    ''' raise an error, which is logged and returned as False. The transaction is left for the
    ''' caller to roll back.
    ''' </summary>
    Public Function ModificaPreparazioneDDtVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDdt As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Try
            Dim SQLstring As String = "UPDATE dt_ddtven_head SET"
            SQLstring = SQLstring & " PWDATA=CURRENT_TIMESTAMP,"
            SQLstring = SQLstring & " PWUTENTE='" & Login.Utente & "',"
            SQLstring = SQLstring & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLstring = SQLstring & " STAMPATO='false',"
            SQLstring = SQLstring & " PREPARATOUSER=?,"
            SQLstring = SQLstring & " PREPARATODATA=" & Data
            SQLstring = SQLstring & " WHERE CHIAVE=" & KDdt
            Dim Comando As New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@PREPARATOUSER", If(Utente, ""))
            Dim RigheAggiornate As Integer = Comando.ExecuteNonQuery()
            If RigheAggiornate <> 1 Then Throw New Exception("er_ModificaPreparazioneDDtVendita_" & KDdt)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Entry point for one DDT row, owning its own resources. DBdata carries the transaction for
    ''' every write. dbDataRead is a second, non-transactional connection used only for the product
    ''' parameter reads.
    ''' </summary>
    Public Function CompletaPrelieviRigaDDTConLottoFittizio(ByVal ChiaveRigaDDT As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()
            ' The inner overload reports failure as False rather than throwing, so it is turned
            ' into an exception here to reach the rollback.
            If Not CompletaPrelieviRigaDDTConLottoFittizio(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT) Then Throw New Exception("er_CompletaPrelieviRigaDDTConLottoFittizio_" & ChiaveRigaDDT)
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so nothing is rolled
            ' back in that case.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' After a successful run both connections are already closed and these checks skip.
            ' After an exception they release whatever was opened.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the row within the same transaction. A returned key of zero or less is treated as "row
    ''' not found".
    ''' </summary>
    Public Function CompletaPrelieviRigaDDTConLottoFittizio(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As Boolean
        Try
            Dim ObjRiga As RigaDDT = RecuperaRigaDDTVendita(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRigaDDT)
            If Not CompletaPrelieviRigaDDTConLottoFittizio(dbDataRead, DBdata, DBdataTran, ObjRiga) Then Throw New Exception("er_CompletaPrelieviRigaDDTConLottoFittizio_" & ChiaveRigaDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only products whose quality-control parameters have Tracciabilita set are processed; any
    ''' other row returns True with no writes. The method adds up every existing withdrawal for this
    ''' row and warehouse, then inserts one withdrawal for the shortfall. Example: row quantity 10
    ''' with withdrawals of 4 and 3 gives DaPrelevare 3, and a single withdrawal of 3 is inserted.
    ''' Because of this, a second call finds the full quantity covered and inserts nothing.
    ''' </summary>
    Public Function CompletaPrelieviRigaDDTConLottoFittizio(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRiga As RigaDDT) As Boolean
        Try
            Dim ObjControlloQualita As New FunzioniControlloQualita(Login)
            Dim ObjProdotti As New FunzioniProdotti(Login)
            ' Product parameters are read through dbDataRead, outside the transaction. These reads
            ' do not see changes that are still uncommitted on DBdata.
            If ObjProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, ObjRiga.Prodotto).Tracciabilita Then
                Dim Prelevato As Decimal = 0
                Dim LstPrelievi As ArrayList = ObjControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ObjRiga.Chiave, ObjRiga.Magazzino, 0)
                For Each Prelievo As FunzioniControlloQualita.Prelievo In LstPrelievi
                    Prelevato += Prelievo.Quantita
                Next
                ' An over-withdrawn row makes the difference negative, for example quantity 10
                ' against 12 already withdrawn gives -2. Nothing is inserted then, and the excess
                ' is left as it is.
                Dim DaPrelevare As Decimal = ObjRiga.Quantita - Prelevato
                If DaPrelevare > 0 Then
                    ' The withdrawal date is today as an eight-digit yyyyMMdd integer. A returned
                    ' key of zero or less counts as a failed insert.
                    If ObjControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ObjRiga.Chiave, True, 0, ObjRiga.Prodotto, DaPrelevare, CInt(DateTime.Now.ToString("yyyyMMdd")), ObjRiga.Magazzino, 0, 0, 0) <= 0 Then Throw New Exception("er_InserisciPrelievo_DaRigaDDTVen_" & ObjRiga.Chiave)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Whole-DDT entry point. Every row is processed in one transaction, so a failure on any row
    ''' also undoes the withdrawals already inserted for earlier rows.
    ''' </summary>
    Public Function CompletaPrelieviConLottoFittizio(ByVal ChiaveDDT As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()
            If Not CompletaPrelieviConLottoFittizio(dbDataRead, DBdata, DBdataTran, ChiaveDDT) Then Throw New Exception("er_CompletaPrelieviConLottoFittizio_" & ChiaveDDT)
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' A Nothing list means the row query failed, while an empty list succeeds with no work. The
    ''' loop stops at the first row that fails. When called directly, the caller must roll back,
    ''' because this overload does not.
    ''' </summary>
    Public Function CompletaPrelieviConLottoFittizio(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim LstRighe As ArrayList = RecuperaRigheDDTVendita(DBdata, DBdataTran, ChiaveDDT, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1, 0, "")
            If LstRighe Is Nothing Then Throw New Exception("er_RecuperaRigheDDTVendita_" & ChiaveDDT)
            For Each ObjRiga As RigaDDT In LstRighe
                If Not CompletaPrelieviRigaDDTConLottoFittizio(dbDataRead, DBdata, DBdataTran, ObjRiga) Then Throw New Exception("er_CompletaPrelieviRigaAllestimentoConLottoFittizio_" & ObjRiga.Chiave)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same entry pattern as the single-row variant, but for in-transit rows. Their withdrawals are
    ''' recorded under the RigaDDTVenditaInTransito destination type, so they are counted apart from
    ''' ordinary DDT rows.
    ''' </summary>
    Public Function CompletaPrelieviRigaDDTConLottoFittizio_InTransito(ByVal ChiaveRigaDDT As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()
            If Not CompletaPrelieviRigaDDTConLottoFittizio_InTransito(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT) Then Throw New Exception("er_CompletaPrelieviRigaDDTConLottoFittizio_InTransito_" & ChiaveRigaDDT)
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the in-transit row inside the transaction. A key of zero or less is treated as "not
    ''' found".
    ''' </summary>
    Public Function CompletaPrelieviRigaDDTConLottoFittizio_InTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As Boolean
        Try
            Dim ObjRiga As RigaDDTInTransito = RecuperaRigaDDTVendita_InTransito(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If ObjRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_InTransito_" & ChiaveRigaDDT)
            If Not CompletaPrelieviRigaDDTConLottoFittizio_InTransito(dbDataRead, DBdata, DBdataTran, ObjRiga) Then Throw New Exception("er_CompletaPrelieviRigaDDTConLottoFittizio_InTransito_" & ChiaveRigaDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same shortfall calculation as the ordinary row. Only withdrawals of the in-transit
    ''' destination type for this row and warehouse are summed, so ordinary-row withdrawals never
    ''' offset it.
    ''' </summary>
    Public Function CompletaPrelieviRigaDDTConLottoFittizio_InTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRiga As RigaDDTInTransito) As Boolean
        Try
            Dim ObjControlloQualita As New FunzioniControlloQualita(Login)
            Dim ObjProdotti As New FunzioniProdotti(Login)
            If ObjProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, ObjRiga.Prodotto).Tracciabilita Then
                Dim Prelevato As Decimal = 0
                Dim LstPrelievi As ArrayList = ObjControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVenditaInTransito, ObjRiga.Chiave, ObjRiga.Magazzino, 0)
                For Each Prelievo As FunzioniControlloQualita.Prelievo In LstPrelievi
                    Prelevato += Prelievo.Quantita
                Next
                ' For example, a quantity of 5 with nothing withdrawn yet inserts a single
                ' withdrawal of 5.
                Dim DaPrelevare As Decimal = ObjRiga.Quantita - Prelevato
                If DaPrelevare > 0 Then
                    If ObjControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVenditaInTransito, ObjRiga.Chiave, True, 0, ObjRiga.Prodotto, DaPrelevare, CInt(DateTime.Now.ToString("yyyyMMdd")), ObjRiga.Magazzino, 0, 0, 0) <= 0 Then Throw New Exception("er_InserisciPrelievo_DaRigaDDTVenTran_" & ObjRiga.Chiave)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Selects in-transit rows by holder, causal code, warehouse and currency rather than by a DDT
    ''' key. The error text therefore carries the holder.
    ''' </summary>
    Public Function CompletaPrelieviConLottoFittizio_InTransito(ByVal Intestatario As String, ByVal Causale As String, ByVal Magazzino As String, ByVal Valuta As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()
            If Not CompletaPrelieviConLottoFittizio_InTransito(dbDataRead, DBdata, DBdataTran, Intestatario, Causale, Magazzino, Valuta) Then Throw New Exception("er_CompletaPrelieviConLottoFittizio_InTransito_" & Intestatario)
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' The final argument 1 is passed to the row query unchanged. A Nothing result aborts the run,
    ''' and each row is completed in turn until one fails.
    ''' </summary>
    Public Function CompletaPrelieviConLottoFittizio_InTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Intestatario As String, ByVal Causale As String, ByVal Magazzino As String, ByVal Valuta As String) As Boolean
        Try
            Dim LstRighe As ArrayList = RecuperaRigheDDTVenditaInTransito(DBdata, DBdataTran, Intestatario, Causale, Magazzino, Valuta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
            If LstRighe Is Nothing Then Throw New Exception("er_RecuperaRigheDDTVenditaInTransito_" & Intestatario)
            For Each ObjRiga As RigaDDTInTransito In LstRighe
                If Not CompletaPrelieviRigaDDTConLottoFittizio_InTransito(dbDataRead, DBdata, DBdataTran, ObjRiga) Then Throw New Exception("er_CompletaPrelieviConLottoFittizio_InTransito_" & ObjRiga.Chiave)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "DOCCUMENTI VETTORE"

    ''' <summary>
    ''' Merges a document number and a note into the pending record of a carrier reference. Pending
    ''' means not sent, with empty STATO, and DITTA either empty or the current company. When
    ''' several records match, the loop keeps the values of the last one read.
    ''' </summary>
    Public Function AggiungiDocVettore(ByRef DBData As OdbcConnection, DBDataTran As OdbcTransaction, NumeroDoc As String, Note As String, Azione As String, VettoreRif As String) As Boolean
        Try
            '--- Se l'utente concatenatore cerca di aggiungere un documento di bolle ancora non inviato che ha lo stesso vettore di riferimento
            '--- allora sovrascrive i dati del bordero in corso
            Dim SQLSTRING As String = "select LISTADOC,NOTABORDERO from dt_bartoliniddt where (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND"
            SQLSTRING &= " INVIATO=0 AND VETTORERIF='" & Utility.ValidateString(VettoreRif.Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            '--- Inizializzo le variabili 
            Dim ListaDocCaricati As String = ""
            Dim NoteDocCaricati As String = ""
            '--- Recupero note e docume se presenti
            Dim Comando As New OdbcCommand(SQLSTRING, DBData, DBDataTran)
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            For Each Riga As DataRow In Tabella.Rows
                ListaDocCaricati = Riga("LISTADOC")
                NoteDocCaricati = Riga("NOTABORDERO")
            Next
            ' The UPDATE's WHERE clause matches every unsent record with this carrier reference.
            ' Its SET list is built piece by piece, with a comma after each piece.
            SQLSTRING = "UPDATE dt_bartoliniddt SET"
            SQLSTRING = SQLSTRING & " PWDATA=CURRENT_TIMESTAMP,"
            SQLSTRING = SQLSTRING & " PWUTENTE='" & Login.Utente & "',"
            SQLSTRING = SQLSTRING & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Clearing STATO on every call brings back a record whose state had been set, so
            ' documents added again become visible to the pending query.
            SQLSTRING = SQLSTRING & " STATO=''," ' azzero lo stato del record eliminato quando riaggiungiamo la bolla al documento
            ' An empty document number leaves LISTADOC unchanged. A first number is stored on its
            ' own, without a leading comma.
            If (NumeroDoc Is Nothing OrElse NumeroDoc.Trim = "") = False Then
                If (ListaDocCaricati Is Nothing OrElse ListaDocCaricati.Trim = "") = False Then
                    ' The comma-separated text is split and each entry is compared whole. A number
                    ' contained in one already listed (e.g. "12" inside "112") is still appended.
                    If Array.IndexOf(ListaDocCaricati.Split(","c), NumeroDoc) < 0 Then
                        ' Example: list "10,11" plus number "12" becomes "10,11,12". Adding "11"
                        ' again adds no clause at all.
                        SQLSTRING = SQLSTRING & " LISTADOC='" & Utility.ValidateString(ListaDocCaricati & "," & NumeroDoc, TelnoVan.TelnoVan.MatchType.Sql) & "',"
                    End If
                Else
                    SQLSTRING = SQLSTRING & " LISTADOC='" & Utility.ValidateString(NumeroDoc, TelnoVan.TelnoVan.MatchType.Sql) & "',"
                End If
            End If
            ' With the "stampabordero" action the new note replaces the stored one. Any other
            ' action appends it on a new line, so stored "A" plus note "B" becomes "A", newline,
            ' "B". An empty note never touches NOTABORDERO.
            If If(Azione, "").Trim = "stampabordero" Then
                'salvo la nuova nota altrimenti verrebbero accodarte note sempre simili dopo ogni stampa.
                If (Note Is Nothing OrElse Note.Trim = "") = False Then
                    SQLSTRING = SQLSTRING & " NOTABORDERO='" & Utility.ValidateString(Note, TelnoVan.TelnoVan.MatchType.Sql) & "'"
                End If
            Else
                If (Note Is Nothing OrElse Note.Trim = "") = False Then
                    If (NoteDocCaricati Is Nothing OrElse NoteDocCaricati.Trim = "") = False Then
                        SQLSTRING = SQLSTRING & " NOTABORDERO='" & Utility.ValidateString(NoteDocCaricati & Environment.NewLine & Note, TelnoVan.TelnoVan.MatchType.Sql) & "'"
                    Else
                        SQLSTRING = SQLSTRING & " NOTABORDERO='" & Utility.ValidateString(Note, TelnoVan.TelnoVan.MatchType.Sql) & "'"
                    End If
                End If
            End If
            ' When no NOTABORDERO clause was added, the SET list ends with a comma. It is removed
            ' here so the statement stays valid.
            If SQLSTRING.EndsWith(",") Then SQLSTRING = SQLSTRING.Remove(SQLSTRING.Length - 1, 1)
            SQLSTRING = SQLSTRING & " WHERE INVIATO=0 AND VETTORERIF='" & Utility.ValidateString(VettoreRif.Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            Comando = New OdbcCommand(SQLSTRING, DBData, DBDataTran)
            ' Zero updated rows means no unsent record exists for the carrier reference, so one
            ' must first be created with InserisciDocVettore.
            If Comando.ExecuteNonQuery() <= 0 Then Throw New Exception("Er_AggiungiDoc_" & NumeroDoc)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller's transaction is rolled back here. The caller must not commit
            ' or roll it back again.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a new unsent carrier record and returns its key, or -1 on any failure, including an
    ''' invalid license. On failure the transaction is left untouched. USERINUSE is filled with the
    ''' session ID so that the new key can be found again afterwards.
    ''' </summary>
    Public Function InserisciDocVettore(ByRef DBData As OdbcConnection, DBDataTran As OdbcTransaction, ListaBolle As String, ListaDoc As String, VettoreRif As String) As Integer
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim SQLstring As String = "INSERT INTO dt_bartoliniddt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,LISTADDT,LISTADOC,INVIATO,DATAORAINVIO,UTENTEINVIO,NOTABORDERO,VETTORERIF)"
            SQLstring &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            ' The key is the current maximum plus one, and 1 when the table is empty.
            SQLstring &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_bartoliniddt AS NEWK ),"
            ' LISTADDT is sent as a parameter and filled below. The other values are fixed: sent
            ' flag 0, send time 0, empty send user and empty note.
            SQLstring &= "?,"
            SQLstring &= "'" & Utility.ValidateString(ListaDoc.Trim, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            SQLstring &= "0,"
            SQLstring &= "0,"
            SQLstring &= "'',"
            SQLstring &= "'',"
            SQLstring &= "'" & Utility.ValidateString(VettoreRif.Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            SQLstring &= ")"
            Dim Comando As New OdbcCommand
            ' Without a transaction the insert runs on the connection alone.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLstring, DBData)
            Else
                Comando = New OdbcCommand(SQLstring, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("@LISTADDT", ListaBolle.Trim)
            If Comando.ExecuteNonQuery() <= 0 Then Throw New Exception("Er_InserisciBartoliniddt")
            ' Reads back the highest key written by this session. It relies on that key being the
            ' row inserted just above.
            SQLstring = "SELECT MAX(CHIAVE) FROM dt_bartoliniddt WHERE USERINUSE = '" & Login.SessionID & "'"
            Comando = New OdbcCommand(SQLstring, DBData, DBDataTran)
            ' If the query finds no row, the null result makes CInt throw, and -1 is returned.
            Dim ChiaveInitDdt As Integer = CInt(Comando.ExecuteScalar())
            If ChiaveInitDdt <= 0 Then Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_bartoliniddt")
            Return ChiaveInitDdt
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole LISTADDT of one record, storing Nothing as an empty string. A non-numeric
    ''' key makes Integer.Parse throw, and the method returns False. No rows matching also returns
    ''' False.
    ''' </summary>
    Public Function ModificaDocVettore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As String, ListaDDT As String) As Boolean
        Try
            Dim SQLstring As String = "UPDATE dt_bartoliniddt SET"
            SQLstring &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLstring &= " PWUTENTE='" & Login.Utente & "',"
            SQLstring &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLstring &= " LISTADDT=?"
            SQLstring &= " WHERE CHIAVE=" & Integer.Parse(Chiave)
            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLstring, DBData)
            Else
                Comando = New OdbcCommand(SQLstring, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("@LISTADDT", If(ListaDDT, ""))
            If Comando.ExecuteNonQuery() <= 0 Then Throw New Exception("Er_ModBartoliniddt")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a record as sent and stores the send time as invariant "yyyy-MM-dd HH:mm" text along
    ''' with the sending user. After this, AggiungiDocVettore no longer matches the record, because
    ''' it filters on INVIATO=0.
    ''' </summary>
    Public Function SetInviatoDocVettore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveRiga As String) As Boolean
        Try
            Dim SQLstring As String = "UPDATE dt_bartoliniddt SET"
            SQLstring &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLstring &= " PWUTENTE='" & Login.Utente & "',"
            SQLstring &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLstring &= " INVIATO=1,"
            SQLstring &= " DATAORAINVIO='" & DateTime.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLstring &= " UTENTEINVIO='" & Login.Utente & "'"
            ' A non-numeric key throws here, which also rolls back the caller's transaction.
            SQLstring &= " WHERE CHIAVE=" & Integer.Parse(ChiaveRiga)
            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLstring, DBData)
            Else
                Comando = New OdbcCommand(SQLstring, DBData, DBDataTran)
            End If
            ' A missing key updates nothing. It is reported as failure, and the caller's
            ' transaction is rolled back below.
            If Comando.ExecuteNonQuery() <= 0 Then Throw New Exception("Er_SetInviato_" & ChiaveRiga)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        End Try
    End Function

#End Region

End Class
