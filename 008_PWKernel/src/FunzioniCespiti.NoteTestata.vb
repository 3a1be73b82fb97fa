Imports System.Data.Odbc
Imports System.Data
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniCespiti


#Region "Commenti"

#Region "Note Generiche"

#End Region ' Note Generiche

#Region "Note Testata Nuova Richiesta"

    ''' <summary>
    ''' Recupera la nota della testata della nuova richiesta 
    ''' </summary>
    ''' <param name="ChiaveNota"></param>
    ''' <returns>La nota in formato Testo o Html</returns>
    ''' <remarks></remarks>

    Public Function RecuperaNotaTestataNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Returns Nothing on any error. Callers that read .Chiave on the result get an exception
        ' inside their own Try.
        Try
            'Istanzio nuova classe per la gestione delle note tramite FunzioniCommenti
            Dim classeNota As New FunzioniCommenti(Me.Login)
            'Creo collection con la parte che mi interessa della query
            Dim WherePart As New Specialized.StringCollection
            ' ChiaveNota is an Integer, so concatenating it cannot put anything but a number into
            ' the filter.
            WherePart.Add("CHIAVE=" & ChiaveNota)
            'Creo collection dei campi da leggere
            Dim CampiDaLeggere As New Specialized.StringCollection
            CampiDaLeggere.Add("CHIAVERICHIESTA")
            CampiDaLeggere.Add("RIPORTASUPDF")
            Return classeNota.PrelevaNota(DBdata, DBdataTran, "dt_cespiti_ric_note", ModalitaRestituzione, WherePart, CampiDaLeggere, UsaDitta, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This opens its own connection and transaction on the company database, so the insert is
    ''' committed or rolled back as a whole. False means the error was logged and nothing was saved.
    ''' </summary>
    Function InserisciNotaTestataNuovaRichiesta(ByVal ChiaveRicerca As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean) As Boolean
        Dim DBaziendale As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            DBDataTran = DBaziendale.BeginTransaction
            ' The inner overload logs its own error and returns False instead of throwing.
            ' Throwing here sends control to the Catch so the transaction is rolled back, and the
            ' error is logged a second time.
            If InserisciNotaTestataNuovaRichiesta(DBaziendale, DBDataTran, ChiaveRicerca, Nota, RiportaSuPDF, UsaDitta) = False Then _
                Throw New Exception("er_InserisciNotaTestataNuovaRichiesta")
            ' The commit happens only after the inner call reports success. Any earlier failure
            ' leaves the transaction uncommitted for the Catch to roll back.
            DBDataTran.Commit()
            'libero le variabili
            DBaziendale.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed. In that case there
            ' is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closing only if still open covers every failure path. On success the connection was
            ' already closed after the commit.
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' This uses the caller's connection and transaction and never commits or rolls back; the
    ''' caller decides the outcome. On failure it returns False, having already logged the error.
    ''' </summary>
    Function InserisciNotaTestataNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim classeNota As New FunzioniCommenti(Me.Login)
            Dim ElementiNuovaNota As New Hashtable
            ElementiNuovaNota.Add("CHIAVERICHIESTA", ChiaveRichiesta)
            ElementiNuovaNota.Add("RIPORTASUPDF", RiportaSuPDF)
            ' A result of zero or less from InserisciNuovoCommento counts as a failed insert.
            If classeNota.InserisciNuovoCommento(DBdata, DBdataTran, "dt_cespiti_ric_note", ElementiNuovaNota, Nota, UsaDitta, "", False, "", False) <= 0 Then _
                Throw New Exception("er_InserisciNuovoCommento")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica la nota della testata della richiesta.
    ''' </summary>
    ''' <param name="ChiaveNota"></param>
    ''' <returns>Il result della modifica</returns>
    ''' <remarks></remarks>

    Function ModificaNotaTestataNuovaRichiesta(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean) As Boolean
        ' This owns the connection and transaction. The edit is committed only when the inner
        ' overload, including its existence check, returns True.
        Dim DBaziendale As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            DBDataTran = DBaziendale.BeginTransaction
            If Not ModificaNotaTestataNuovaRichiesta(DBaziendale, DBDataTran, ChiaveNota, Nota, RiportaSuPDF, UsaDitta) Then _
                Throw New Exception("er_ModificaNotaTestataNuovaRichiesta")
            DBDataTran.Commit()
            'libero le variabili
            DBaziendale.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' This is declared without a return type, so it returns Object holding a Boolean. The public
    ''' overload tests it with Not. It does no commit or rollback; the caller owns the transaction.
    ''' </summary>
    Private Function ModificaNotaTestataNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean)
        Try
            'Istsncio nuova classe per la gestione delle note tramite FunzioniCommenti 
            Dim classeNota As New FunzioniCommenti(Me.Login)
            'Verifico che la nota sulla quale stò lavorando ($'é quella della nuova richiesta della richiesta che viene passata come parametro .
            'Posso evitarlo solo lavorando con il professionista, peerchè uno sprovveduto potrebbe passare la chiave della nota di una richiesta già lavorata come parametro.
            If RecuperaNotaTestataNuovaRichiesta(DBdata, DBdataTran, ChiaveNota, UsaDitta).Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataNuovaRichiesta")
            ' This is reached only if the note key was found in dt_cespiti_ric_note by the lookup
            ' above. If that lookup failed and returned Nothing, reading .Chiave throws, and the
            ' Catch turns it into False.
            Dim ElementiNuovaNota As New Specialized.StringCollection
            ' The flag is written as an integer because this string becomes part of the SQL SET
            ' list. In the insert path the Boolean is passed as is, in a Hashtable.
            ElementiNuovaNota.Add("RIPORTASUPDF=" & Utility.Convert_BooleanToInt(RiportaSuPDF))
            If classeNota.ModificaCommento(DBdata, DBdataTran, "dt_cespiti_ric_note", ChiaveNota, Nota, ElementiNuovaNota, False, True) = False Then _
                Throw New Exception("er_ModificaCommento")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina la nota della testata della richiesta 
    ''' </summary>
    ''' <param name="ChiaveNota"></param>
    ''' <returns>Il result dell'Eliminazione</returns>
    ''' <remarks></remarks>

    Function EliminaNotaTestataNuovaRichiesta(ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean) As Boolean
        ' This owns the connection and transaction. A failed existence check or delete leads to a
        ' rollback and False.
        Dim DBaziendale As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            DBDataTran = DBaziendale.BeginTransaction
            If Not EliminaNotaTestataNuovaRichiesta(DBaziendale, DBDataTran, ChiaveNota, UsaDitta) Then _
                Throw New Exception("er_EliminaNotaTestataNuovaRichiesta")
            DBDataTran.Commit()
            'libero le variabili
            DBaziendale.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' This is declared without a return type and returns a Boolean inside an Object. The note must
    ''' exist before the delete is attempted. The transaction belongs to the caller.
    ''' </summary>
    Private Function EliminaNotaTestataNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean)
        Try
            'Istsncio nuova classe per la gestione delle note tramite FunzioniCommenti 
            Dim classeNota As New FunzioniCommenti(Me.Login)
            'Verifico che la nota sulla quale stò lavorando ($'é quella della nuova richiesta della richiesta che viene passata come parametro .
            'Posso evitarlo solo lavorando con il professionista, peerchè uno sprovveduto potrebbe passare la chiave della nota di una richiesta già lavorata come parametro.
            If RecuperaNotaTestataNuovaRichiesta(DBdata, DBDataTran, ChiaveNota, UsaDitta).Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataNuovaRichiesta")
            'Creo Collection per eliminare la nota
            Dim elementinota As New Specialized.StringCollection
            'Creo collection che mi identifica la nota
            elementinota.Add("CHIAVE=" & "'" & ChiaveNota & "'")
            ' DITTA matches when it is NULL, empty or equal to the logged-in company, so notes
            ' with no company stay visible to every company. Single quotes in the company name are
            ' doubled so the name stays inside its SQL literal.
            If UsaDitta = True Then elementinota.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Me.Login.Azienda, "'", "''") & "') ")
            '  chiamo la funzione per l'eliminazione della nota.
            If classeNota.EliminaCommento(DBdata, DBDataTran, "dt_cespiti_ric_note", elementinota) = False Then Throw New Exception("er_eliminanota")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region ' Note Testata Nuova Richiesta

#Region "Note Testata Pratiche"

    ''' <summary>
    ''' Carica tutte le note sulla testata della pratica
    ''' </summary>
    ''' <param name="ChiavePratica">Riferimento alla pratica</param>
    ''' <returns>ArrayList contenente le note</returns>
    ''' <remarks></remarks>

    Function RecuperaNoteTestataPratica(ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        ' This is a read only, so no transaction is opened and Nothing is passed in its place. A
        ' result of Nothing means the read failed and was logged.
        Dim DBaziendale As New OdbcConnection
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            ' Nothing in the transaction slot means the query runs on the bare connection.
            Dim ArListaNote As ArrayList = RecuperaNoteTestataPratica(DBaziendale, Nothing, ChiavePratica, UsaDitta, ModalitaRestituzione)
            DBaziendale.Close()
            Return ArListaNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Carica tutte le note sulla pratica con le informazioni specificate
    ''' </summary>
    ''' <param name="ChiavePratica">Riferimento alla pratica</param>
    ''' <returns>ArrayList contenente le note</returns>
    ''' <remarks></remarks>

    Function RecuperaNoteTestataPratica(ByRef DBdata As OdbcConnection, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            ' This forwards with no transaction, for callers that hold an open connection but no
            ' transaction.
            Return RecuperaNoteTestataPratica(DBdata, Nothing, ChiavePratica, UsaDitta, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica tutte le note sulla pratica con le informazioni specificate
    ''' </summary>
    ''' <param name="ChiavePratica">Riferimento alla pratica</param>
    ''' <returns>ArrayList contenente le note</returns>
    ''' <remarks></remarks>

    Function RecuperaNoteTestataPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim classeNota As New FunzioniCommenti(Me.Login)
            Dim WherePart As New Specialized.StringCollection
            ' Selects all notes of the case by CHIAVEPRATICA, not a single note by CHIAVE.
            WherePart.Add("CHIAVEPRATICA=" & ChiavePratica)
            Dim ElencoCampiDaLeggere As New Specialized.StringCollection
            ElencoCampiDaLeggere.Add("CHIAVEPRATICA")
            ElencoCampiDaLeggere.Add("RIPORTASUPDF")
            Return classeNota.PrelevaNote(DBdata, DBdataTran, "dt_cespiti_prat_note", ModalitaRestituzione, WherePart, ElencoCampiDaLeggere, UsaDitta, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica la nota della testata della pratica con le informazioni specificate
    ''' </summary>
    ''' <param name="ChiaveNota">Riferimento alla nota</param>
    ''' <returns>Nota</returns>
    ''' <remarks></remarks>

    Function RecuperaNotaTestataPratica(ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' This opens a connection only for the read, with no transaction. Nothing means failure,
        ' and the connection is closed in every case.
        Dim DBaziendale As New OdbcConnection
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            Dim Nota As FunzioniCommenti.Nota = RecuperaNotaTestataPratica(DBaziendale, Nothing, ChiaveNota, UsaDitta, ModalitaRestituzione)
            DBaziendale.Close()
            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Carica la nota della testata della pratica con le informazioni specificate
    ''' </summary>
    ''' <param name="ChiaveNota">Riferimento alla nota</param>
    ''' <returns>Nota</returns>
    ''' <remarks></remarks>

    Function RecuperaNotaTestataPratica(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            ' This forwards with no transaction, for callers that already have an open connection.
            Return RecuperaNotaTestataPratica(DBdata, Nothing, ChiaveNota, UsaDitta, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Carica la nota della testata della pratica con le informazioni specificate
    ''' </summary>
    ''' <param name="ChiaveNota">Riferimento alla nota</param>
    ''' <returns>Nota</returns>
    ''' <remarks></remarks>

    Function RecuperaNotaTestataPratica(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim classeNota As New FunzioniCommenti(Me.Login)
            Dim WherePart As New Specialized.StringCollection
            ' Filters by the note key. The lookup is limited to dt_cespiti_prat_note, so a
            ' request-note key is not found here.
            WherePart.Add("CHIAVE=" & ChiaveNota)
            Dim ElencoCampiDaLeggere As New Specialized.StringCollection
            ElencoCampiDaLeggere.Add("CHIAVEPRATICA")
            ElencoCampiDaLeggere.Add("RIPORTASUPDF")
            Return classeNota.PrelevaNota(DBdata, DBDataTran, "dt_cespiti_prat_note", ModalitaRestituzione, WherePart, ElencoCampiDaLeggere, UsaDitta, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Crea una nota da agganciare alla pratica
    ''' </summary>
    ''' <param name="ChiaveRicerca">Riferimento alla pratica</param>
    ''' <param name="Nota">Nota da inserire</param>
    ''' <returns>True se l'inserimento ha successo, False in caso contrario</returns>
    ''' <remarks></remarks>

    Function InserisciNotaTestataPratica(ByVal ChiaveRicerca As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean) As Boolean
        ' This opens its own connection and transaction, so the case note is either fully saved
        ' and committed or rolled back.
        Dim DBaziendale As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            DBDataTran = DBaziendale.BeginTransaction
            If InserisciNotaTestataPratica(DBaziendale, DBDataTran, ChiaveRicerca, Nota, RiportaSuPDF, UsaDitta) = False Then _
                Throw New Exception("er_InserisciNotaTestataPratica")
            DBDataTran.Commit()
            'libero le variabili
            DBaziendale.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Crea una nota da agganciare alla pratica
    ''' </summary>
    ''' <param name="ChiavePratica">Riferimento alla pratica</param>
    ''' <param name="Nota">Nota da inserire</param>
    ''' <returns>True se l'inserimento ha successo, False in caso contrario</returns>
    ''' <remarks></remarks>

    Function InserisciNotaTestataPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim classeNota As New FunzioniCommenti(Me.Login)
            Dim ElementiNuovaNota As New Hashtable
            ElementiNuovaNota.Add("CHIAVEPRATICA", ChiavePratica)
            ElementiNuovaNota.Add("RIPORTASUPDF", RiportaSuPDF)
            ' A result of zero or less is treated as a failed insert, which ends in a rollback in
            ' the wrapper.
            If classeNota.InserisciNuovoCommento(DBdata, DBdataTran, "dt_cespiti_prat_note", ElementiNuovaNota, Nota, UsaDitta, "", False, "", False) <= 0 Then _
                Throw New Exception("er_InserisciNuovoCommento")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera la nota specificata e ne effettua la modifica
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota da modificare</param>
    ''' <param name="Nota">Testo della nota</param>
    ''' <param name="RiportaSuPDF">Flag per indicare se la nota dovrebbe essere riportata in PDF</param>
    ''' <returns>True se la modifica ha avuto successo, False in caso contrario</returns>
    ''' <remarks></remarks>

    Function ModificaNotaTestataPratica(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean) As Boolean
        ' This owns the connection and transaction. The commit happens only after the existence
        ' check and the update both succeed.
        Dim DBaziendale As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            DBDataTran = DBaziendale.BeginTransaction
            If Not ModificaNotaTestataPratica(DBaziendale, DBDataTran, ChiaveNota, Nota, RiportaSuPDF, UsaDitta) Then _
                Throw New Exception("er_ModificaNotaTestataPratica")
            DBDataTran.Commit()
            'libero le variabili
            DBaziendale.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la nota specificata e ne effettua la modifica
    ''' </summary>
    ''' <param name="DBdata">Connessione già instauratasul database aziendale</param>
    ''' <param name="DBdataTran">Transazione in corso sul database aziendale</param>
    ''' <param name="ChiaveNota">Chiave della nota da modificare</param>
    ''' <param name="Nota">Testo della nota</param>
    ''' <param name="RiportaSuPDF">Flag per indicare se la nota dovrebbe essere riportata in PDF</param>
    ''' <returns>True se la modifica ha avuto successo, False in caso contrario</returns>
    ''' <remarks></remarks>

    Private Function ModificaNotaTestataPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuPDF As Boolean, ByVal UsaDitta As Boolean)
        Try
            'Istsncio nuova classe per la gestione delle note tramite FunzioniCommenti 
            Dim classeNota As New FunzioniCommenti(Me.Login)
            'Verifico che la nota sulla quale stò lavorando ($'é quella della nuova richiesta della richiesta che viene passata come parametro .
            'Posso evitarlo solo lavorando con il professionista, peerchè uno sprovveduto potrebbe passare la chiave della nota di una richiesta già lavorata come parametro.
            If RecuperaNotaTestataPratica(DBdata, DBdataTran, ChiaveNota, UsaDitta).Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataPratica")
            ' This is reached only if the note key was found in dt_cespiti_prat_note by the lookup
            ' above. If that lookup returned Nothing, reading .Chiave throws and the method
            ' returns False.
            Dim ElementiNota As New Specialized.StringCollection
            ' The flag is converted to an integer because the text is placed directly into the
            ' update statement.
            ElementiNota.Add("RIPORTASUPDF=" & Utility.Convert_BooleanToInt(RiportaSuPDF))
            ' Unlike the request-note edit, UsaDitta is forwarded here as well as to the lookup
            ' above.
            If classeNota.ModificaCommento(DBdata, DBdataTran, "dt_cespiti_prat_note", ChiaveNota, Nota, ElementiNota, UsaDitta, True) = False Then _
                Throw New Exception("er_ModificaCommento")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota relativa alla testata assegnata ad una pratica
    ''' </summary>
    ''' <param name="ChiaveNota">Riferimento alla nota</param>
    ''' <returns>True se l'eliminazione ha successo, False in caso contrario</returns>
    ''' <remarks></remarks>

    Function EliminaNotaTestataPratica(ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean) As Boolean
        ' This owns the connection and transaction. Any failure in the check or delete rolls back
        ' and returns False.
        Dim DBaziendale As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBaziendale.ConnectionString = Me.Login.DBAziendaString
            DBaziendale.Open()
            DBDataTran = DBaziendale.BeginTransaction
            If Not EliminaNotaTestataPratica(DBaziendale, DBDataTran, ChiaveNota, UsaDitta) Then _
                Throw New Exception("er_EliminaNotaTestataPratica")
            DBDataTran.Commit()
            'libero le variabili
            DBaziendale.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina una nota relativa alla testata assegnata ad una pratica
    ''' </summary>
    ''' <param name="DBdata">Connessione già aperta con il database aziendale</param>
    ''' <param name="DBDataTran">Transazione in progress sul database aziendale</param>
    ''' <param name="ChiaveNota">Riferimento alla nota</param>
    ''' <returns>True se l'eliminazione ha successo, False in caso contrario</returns>
    ''' <remarks></remarks>

    Private Function EliminaNotaTestataPratica(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean)
        Try
            'Istsncio nuova classe per la gestione delle note tramite FunzioniCommenti 
            Dim classeNota As New FunzioniCommenti(Me.Login)
            'Verifico che la nota sulla quale stò lavorando ($'é quella della nuova richiesta della richiesta che viene passata come parametro .
            'Posso evitare il controllo solo lavorando con il professionista, peerchè uno sprovveduto potrebbe passare la chiave della nota di una richiesta già lavorata come parametro.
            If RecuperaNotaTestataPratica(DBdata, DBDataTran, ChiaveNota, UsaDitta).Chiave <= 0 Then Throw New Exception("er_RecuperaNotaTestataPratica")
            'Creo Collection per eliminare la nota
            Dim ElementiNotaPratica As New Specialized.StringCollection
            ' ChiaveNota is an Integer, so the quoted literal holds only digits and an optional
            ' minus sign. Reads compare CHIAVE without quotes.
            ElementiNotaPratica.Add("CHIAVE=" & "'" & ChiaveNota & "'")
            ' DITTA matches when it is NULL, empty or equal to the logged-in company, so notes
            ' with no company match any company. Quotes in the company name are doubled to keep
            ' the literal intact.
            If UsaDitta = True Then ElementiNotaPratica.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Me.Login.Azienda, "'", "''") & "') ")
            'chiamo la funzione per l'eliminazione della nota.
            If classeNota.EliminaCommento(DBdata, DBDataTran, "dt_cespiti_prat_note", ElementiNotaPratica) = False Then Throw New Exception("er_eliminanota")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region ' Note Testata Pratiche

#End Region ' Commenti

End Class
