Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.DateTime
Imports TelnoVan

''' <summary>
''' Questa classe contiene tutto quello che serve per le amministrazioni del personale
''' </summary>
Partial Public Class FunzioniHR

    ''' <summary>
    ''' Recupera la lista degli avvisi senza aprire e chiudere la connessione.
    ''' </summary>
    ''' <param name="DBdata">La connessione.</param>
    ''' <param name="DBdataTran">La transazione.</param>
    ''' <param name="Corso">Indica la chiave del corso dipendente.</param>
    ''' <param name="Personalizzati">True per gli avvisi personalizzati, False per quelli derivati dai default.</param>
    ''' <returns>La lista degli avvisi.</returns>
    ''' <remarks>TESTATA</remarks>
    Public Function RecuperaListaAvvisiCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Corso As Integer, ByVal Personalizzati As Boolean) As List(Of AvvisoCorsoDipendente)
        Try
            'preparo la query
            Dim SQL As String = "SELECT * FROM dt_hr_dip_corsi_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVECORSO = '" & Corso & "'"
            ' Custom reminders carry CHIAVEAVVISODEF = 0. Reminders copied from course
            ' defaults carry the default's nonzero key.
            SQL &= If(Personalizzati, " AND CHIAVEAVVISODEF = 0", " AND CHIAVEAVVISODEF <> 0")

            'ricerco
            Dim [Enum] As IEnumerator(Of DataRow)
            [Enum] = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            ' A missing enumerator is turned into an exception so that the caller receives
            ' Nothing. An empty list means the query ran and matched no rows.
            If [Enum] Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            'carico
            Dim lista As List(Of AvvisoCorsoDipendente) = New List(Of AvvisoCorsoDipendente)
            While [Enum].MoveNext
                'riempio la struttura
                Dim myC As AvvisoCorsoDipendente = RiempiStrutturaAvvisoCorsoDipendente([Enum])
                lista.Add(myC)
            End While
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must check for Nothing, which signals an error, as distinct from an
            ' empty list.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ritorna l'ultima chiave inserita. Inserisce solo in memoria
    ''' </summary>
    ''' <param name="DBData">Connessione Aperta</param>
    ''' <param name="DBDataTran"> Transazione Aperta</param>
    ''' <param name="ChiaveCorso">Chiave del corso dipendente</param>
    ''' <param name="TipoAvviso">Tipo di avviso da mandare</param>
    ''' <param name="Periodo">Intero per il periodo prima dell'evento</param>
    ''' <param name="TipoPeriodo">Tipo di Periodo</param>
    ''' <param name="Messaggio">Testo del messaggio</param>
    ''' <param name="ChiaveAvvisoDefault">Chiave degli Avvisi di default</param>
    ''' <returns>Ritorna la chiave inserita. 0 se 0 in caso di inserimento senza ritorno chiave. -1 per errore o Nel caso in cui la chiave non Ã¨ stata recuperata.</returns>
    Public Function InserisciAvvisoCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveCorso As Integer, ByVal TipoAvviso As TipoAvvisoCorso, _
                                           ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String, ByVal ChiaveAvvisoDefault As Integer) As Integer
        Try
            'compongo la stringa
            Dim SQL As String = "INSERT INTO dt_hr_dip_corsi_avv (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVECORSO, TIPOAVVISO, PERIODO, TIPOPERIODO, MESSAGGIO, CHIAVEAVVISODEF) VALUES "
            ' New rows start with INUSE 0, an empty PRGINUSE and an empty STATO, meaning
            ' active. The session ID goes into USERINUSE for the key read-back below.
            SQL += " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"

            ' The new key is computed inside the INSERT as the table's highest CHIAVE plus
            ' one, taken across all companies. COALESCE gives 1 when the table is empty, so
            ' keys 1 to 41 yield 42 and an empty table yields 1.
            SQL += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_dip_corsi_avv AS NEWK),"

            SQL += " " & ChiaveCorso & ","
            SQL += " " & TipoAvviso & ","
            SQL += " " & Periodo & ","
            SQL += " " & TipoPeriodo & ","
            ' A Nothing message is stored as empty, and surrounding spaces are trimmed before
            ' validation.
            SQL += " '" & Utility.ValidateString((If(Messaggio, "")).Trim, TelnoVan.TelnoVan.MatchType.MatchString) & "',"
            SQL += " " & ChiaveAvvisoDefault
            SQL += ");"

            'comando
            Dim Com = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' The INSERT must affect exactly one row, or the function returns -1 without
            ' reading a key.
            If Com.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAvvisoCorsoDipendente_" & ChiaveCorso)

            'recupero la chiave inserita
            Dim OutputKey As Integer = 0
            SQL = "SELECT MAX(CHIAVE) FROM dt_hr_dip_corsi_avv WHERE USERINUSE = '" & Login.SessionID & "'"
            Com = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' ExecuteScalar returns an Object that is converted to Integer here. If no row
            ' matches, MAX yields NULL, the conversion throws, and the function returns -1.
            OutputKey = Com.ExecuteScalar
            Return OutputKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Funzione che aggiorna l'avviso del corso dipendente
    ''' </summary>
    ''' <param name="DBData">dati del db</param>
    ''' <param name="ChiaveAvviso">Chiave dell'avviso</param>
    ''' <param name="TipoAvviso">Tipo Avviso</param>
    ''' <param name="Periodo">Il periodo</param>
    ''' <param name="TipoPeriodo">Tipo di Periodo</param>
    ''' <param name="Messaggio">Il Testo del messaggio</param>
    ''' <returns>True se Ã¨ andata a buon fine, False in caso di Errore</returns>
    Public Function ModificaAvvisoCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer, ByVal TipoAvviso As TipoAvvisoCorso, _
                                            ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
        Try
            'Preparo la stringa
            Dim SQL As String = "UPDATE dt_hr_dip_corsi_avv SET"
            SQL += " PWDATA = CURRENT_TIMESTAMP,"
            ' Editing always resets STATO to empty, which also reactivates a reminder that was
            ' cancelled (A) or in state P.
            SQL += " STATO='',"
            SQL += " TIPOAVVISO = " & TipoAvviso & ","
            SQL += " PERIODO = " & Periodo & ","
            SQL += " TIPOPERIODO =" & TipoPeriodo & ","
            SQL += " MESSAGGIO = '" & Utility.ValidateString((If(Messaggio, "")).Trim, TelnoVan.TelnoVan.MatchType.MatchString) & "'"
            SQL += " WHERE CHIAVE = " & ChiaveAvviso

            'comando
            Dim Com = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Exactly one row must change. A key that matches nothing makes the function
            ' return False.
            If Com.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaAvvisoCorsoDipendente_" & ChiaveAvviso)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica la chiave corso in ogni avviso di un corso dipendente
    ''' </summary>
    ''' <param name="DBData">Connessione aperta</param>
    ''' <param name="DBDataTran">Transazione Aperta</param>
    ''' <param name="ChiaveOld">Vecchia chiave</param>
    ''' <param name="ChiaveNew">Nuova chiave</param>
    Public Function ModificaChiaveCorsoAvvisoCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveOld As Integer, ByVal ChiaveNew As Integer) As Boolean
        Try
            Dim SQL As String = "UPDATE dt_hr_dip_corsi_avv SET"
            SQL += " PWDATA = CURRENT_TIMESTAMP,"
            SQL += " CHIAVECORSO = " & ChiaveNew
            SQL += " WHERE CHIAVECORSO = " & ChiaveOld
            Dim Com As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Zero rows is accepted, so moving a course that has no reminders still returns
            ' True.
            If Com.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaChiaveCorsoAvvisoCorsoDipendente_" & ChiaveOld)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna gli avvisi dall'avviso di default
    ''' </summary>
    ''' <param name="DBData">Connessione</param>
    ''' <param name="DBDataTran">Transizione</param>
    ''' <param name="ChiaveAvvisoDef">Chiave dell'avviso di default</param>
    ''' <param name="TipoAvviso">Tipo Avviso</param>
    ''' <param name="Periodo">Il periodo</param>
    ''' <param name="TipoPeriodo">Tipo di Periodo</param>
    ''' <param name="Messaggio">Il Testo del messaggio</param>
    ''' <returns>True se Ã¨ andata a buon fine, False in caso di Errore</returns>
    Public Function ModificaAvvisiCorsoDipendenteDaDefault(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvvisoDef As Integer, ByVal TipoAvviso As TipoAvvisoCorso, _
                                            ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
        Try
            'Preparo la stringa
            Dim SQL As String = "UPDATE dt_hr_dip_corsi_avv SET"
            SQL += " PWDATA = CURRENT_TIMESTAMP,"
            ' Every reminder copied from this default is overwritten, including ones edited
            ' individually, and their STATO is cleared as well.
            SQL += " STATO='',"
            SQL += " TIPOAVVISO = " & TipoAvviso & ","
            SQL += " PERIODO = " & Periodo & ","
            SQL += " TIPOPERIODO =" & TipoPeriodo & ","
            SQL += " MESSAGGIO = '" & Utility.ValidateString((If(Messaggio, "")).Trim, TelnoVan.TelnoVan.MatchType.MatchString) & "'"
            SQL += " WHERE CHIAVEAVVISODEF = " & ChiaveAvvisoDef

            'comando
            Dim Com = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Zero updated rows is accepted, since a default may not have been copied to any
            ' course yet.
            If Com.ExecuteNonQuery = -1 Then Throw New Exception("er_ModificaAvvisoCorsoDipendente_" & ChiaveAvvisoDef)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un avviso del corso dipendente
    ''' </summary>
    ''' <param name="ChiaveAvviso">Chiave dell'avviso</param>
    ''' <returns>Il risultato dell'operazione</returns>
    Public Function EliminaAvvisoCorsoDipendente(ByVal ChiaveAvviso As Integer) As Boolean
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            'Connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'inizio la transazione
            DBDataTran = DBData.BeginTransaction
            ' The inner overload logs its own error. Throwing here moves control to the
            ' rollback below.
            If Not EliminaAvvisoCorsoDipendente(DBData, DBDataTran, ChiaveAvviso) Then Throw New Exception("er_EliminaAvvisoCorsoDipendente_" & ChiaveAvviso)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' ConnectionState.Closed is 0, so this closes the connection on any error path
            ' where it was left open.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un avviso del corso dipendente
    ''' </summary>
    ''' <param name="ChiaveAvviso">Chiave dell'avviso</param>
    ''' <param name="DBData">un database gia' aperto</param>
    ''' <param name="DBDataTran">Transizione gia' aperta</param>
    ''' <returns>Il risultato dell'operazione</returns>
    Public Function EliminaAvvisoCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer) As Boolean
        Try
            Dim myCriteria As StringCollection = New StringCollection From {"CHIAVE = " & ChiaveAvviso}
            ' A count above one and the error value -1 are rejected. Zero, for a key already
            ' gone, is treated as success.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_corsi_avv", myCriteria, True)
            If Righe > 1 OrElse Righe = -1 Then Throw New Exception("er_EliminaAvvisoCorsoDipendente_" & ChiaveAvviso)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti gli avvisi  di un avviso di default dato un dataBase gia aperto
    ''' </summary>
    ''' <param name="ChiaveAvvisoDef">Chiave dell'avviso di default</param>
    ''' <param name="DBData">Connessione aperta</param>
    ''' <param name="DBDataTran">Connessione aperta</param>
    ''' <returns>Il risultato dell'operazione</returns>
    Public Function EliminaAvvisiCorsoDipendenteDaDefault(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvvisoDef As Integer) As Boolean
        Try
            Dim myCriteria As StringCollection = New StringCollection From {"CHIAVEAVVISODEF = " & ChiaveAvvisoDef}
            ' Only -1 is treated as failure. Deleting zero rows succeeds.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_corsi_avv", myCriteria, True) = -1 Then Throw New Exception("er_EliminaAvvisiCorsoDipendenteDaDefault_" & ChiaveAvvisoDef)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla se ci sono avvisi inseriti per il corso dipendente selezionato. Non lo controlla per l'azienda
    ''' </summary>
    Public Function PresentiAvvisiCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveCorso As Integer, ByVal AvvisiDefault As Boolean) As Boolean
        Try
            'costruisco il comando
            Dim SQL As String = "SELECT COUNT(*) FROM dt_hr_dip_corsi_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVECORSO=" & ChiaveCorso
            ' The flag's sense is the opposite of RecuperaListaAvvisiCorsoDipendente. Here
            ' True selects default-derived reminders (CHIAVEAVVISODEF <> 0), while there True
            ' selects custom ones.
            SQL &= " AND CHIAVEAVVISODEF " & If(AvvisiDefault, "<>", "=") & " 0"
            Dim myCommand = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)

            'recupero lo stato
            Dim Stato As Integer = myCommand.ExecuteScalar

            ' False is returned both when no reminders exist and when the query fails.
            Return (Stato > 0)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copia gli avvisi da un corso dipendente di default a questo appena inserito.
    ''' </summary>
    ''' <remarks>Richiede il recupero dal db</remarks>
    Public Function CopiaAvvisiDefaultCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveCorso As Integer) As Boolean
        Try
            'recupero dati del corso per risalire al suo DB
            Dim myCorso As CorsoDipendente = RecuperaCorsoDipendente(DBData, DBDataTran, ChiaveCorso)
            ' A key of zero or less is treated as course not found. Without the course, its
            ' registry key for the defaults cannot be reached.
            If myCorso.Chiave <= 0 Then Throw New Exception("er_RecuperaCorsoDipendente_" & ChiaveCorso)

            ' cerco tutti gli avvisi di default del corso
            Dim myLista As List(Of AvvisoAnagraficaCorso) = RecuperaListaAvvisiAnagraficaCorso(DBData, DBDataTran, myCorso.ChiaveAnagrafica, False)

            'per ognuna li copio
            For Each myAvviso As AvvisoAnagraficaCorso In myLista
                ' Each copy stores the default reminder's key as CHIAVEAVVISODEF. That link is
                ' what later edits and deletes by default key follow. A result of 0 or -1 both
                ' count as failure.
                If InserisciAvvisoCorsoDipendente(DBData, DBDataTran, myCorso.Chiave, myAvviso.TipoAvviso, myAvviso.Periodo, myAvviso.TipoPeriodo, myAvviso.Messaggio, myAvviso.Chiave) <= 0 Then Throw New Exception("er_InserisciAvvisoCorsoDipendente_" & myAvviso.Chiave)
            Next
            ' The transaction is left open, so copies already inserted stay pending. On False
            ' the caller must roll back to avoid keeping a partial set.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Setta lo stato
    ''' </summary>
    ''' <param name="ChiaveAvviso">La chiave dell'avviso</param>
    ''' <param name="Stato">Lo stato da impostare</param>
    ''' <returns>True se Ã¨ andata a buon fine, False in caso di Errore</returns>
    Public Function SettaStatoAvvisoCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer, ByVal Stato As String) As Boolean
        Try
            Dim myCriteria As StringCollection = New StringCollection From {"CHIAVE=" & ChiaveAvviso}
            ' Exactly one row must change state, or the call returns False.
            If Utility.SetFlag(DBData, DBDataTran, "dt_hr_dip_corsi_avv", Stato, "STATO", myCriteria) <> 1 Then Throw New Exception("er_RipristinaAvvisoDefaultCorsoDip")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Annulla un avviso
    ''' </summary>
    Public Function AnnullaAvvisoCorsoDipendente(ByVal Chiave As Integer) As Boolean
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AnnullaAvvisoCorsoDipendente(DBData, DBDataTran, Chiave) Then Throw New Exception("er_AnnullaAvvisoCorsoDipendente_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            ' The rollback comes before logging here, the reverse of the other wrappers.
            ' Either order leaves the database unchanged.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Annulla un avviso corso dipendente
    ''' </summary>
    Public Function AnnullaAvvisoCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim myCriteria As StringCollection = New StringCollection From {"CHIAVE = " & Chiave}
            ' STATO "A" marks a cancelled reminder. Restoring sets it back to empty.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_hr_dip_corsi_avv", "A", "STATO", myCriteria) <> 1 Then Throw New Exception("er_AnnullaAvvisoCorsoDipendente_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ripristina un avviso
    ''' </summary>
    ''' <param name="Chiave">la chiave da ripristinare</param>
    Public Function RipristinaAvvisoCorsoDipendente(ByVal Chiave As Integer) As Boolean
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not RipristinaAvvisoCorsoDipendente(DBData, DBDataTran, Chiave) Then Throw New Exception("er_RipristinaAvvisoCorsoDipendente_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Funzione di ripristino con connessione gia' aperta
    ''' </summary>
    Public Function RipristinaAvvisoCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim myCriteria As StringCollection = New StringCollection From {"CHIAVE=" & Chiave}
            ' An empty STATO is the active state, the same value that insert and edit write.
            If Utility.SetFlag(DBData, DBDataTran, "dt_hr_dip_corsi_avv", "", "STATO", myCriteria) <> 1 Then Throw New Exception("er_RipristinaAvvisoCorsoDipendente_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ripristina gli avvisi passati di un corso dipendente con connessione gia' aperta
    ''' </summary>
    ''' <param name="DBData">connessione</param>
    ''' <param name="DBDataTran">transazione</param>
    ''' <param name="ChiaveCorso">Chiave del corso dipendente</param>
    ''' <returns>True o False</returns>
    Public Function RipristinaAvvisiPassatiCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveCorso As Integer) As Boolean
        Try
            'Recupero la lista degli avvisi
            Dim ListaAvvisi As List(Of AvvisoCorsoDipendente) = RecuperaListaAvvisiCorsoDipendente(DBData, DBDataTran, ChiaveCorso, False)
            'Scorro
            If Not ListaAvvisi Is Nothing AndAlso ListaAvvisi.Count > 0 Then
                For Each myAvviso As AvvisoCorsoDipendente In ListaAvvisi
                    'Se lo stato e' P ripristino 
                    If myAvviso.Stato = "P" Then
                        If Not RipristinaAvvisoCorsoDipendente(DBData, DBDataTran, myAvviso.Chiave) Then Throw New Exception("er_RipristinaAvvisoCorsoDipendente_" & myAvviso.Chiave)
                    End If
                Next
            End If

            'Recupero la lista degli avvisi
            ListaAvvisi = RecuperaListaAvvisiCorsoDipendente(DBData, DBDataTran, ChiaveCorso, True)
            'Scorro
            If Not ListaAvvisi Is Nothing AndAlso ListaAvvisi.Count > 0 Then
                For Each myAvviso As AvvisoCorsoDipendente In ListaAvvisi
                    'Se lo stato e' P ripristino 
                    If myAvviso.Stato = "P" Then
                        If Not RipristinaAvvisoCorsoDipendente(DBData, DBDataTran, myAvviso.Chiave) Then Throw New Exception("er_RipristinaAvvisoCorsoDipendente_" & myAvviso.Chiave)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che genera il corpo del messaggio dell'avviso da inviare via mail per una lista di chiavi degli avvisi passati
    ''' </summary>
    ''' <param name="ListaChiaviAvvisi">tale lista contiene le chiavi degli avvisi da nofificare</param>
    Public Function GeneraCorpoNotificaCorsi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ListaChiaviAvvisi As List(Of OggettoListaAvvisi), ByVal HashAnagCorsi As Dictionary(Of Integer, AnagraficaCorso), ByVal HashCorsiDip As Dictionary(Of Integer, CorsoDipendente),
                                             ByVal HashAvvisiAnag As Dictionary(Of Integer, AvvisoAnagraficaCorso), ByVal HashAvvisiDip As Dictionary(Of Integer, AvvisoCorsoDipendente), ByVal HashOfferte As Dictionary(Of Integer, OffertaCorso)) As String
        Try
            'prelevo un eventuale traduttore
            Dim myDict As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")
            'corpo del messaggio
            Dim Corpo As String = ""
            For Each AvvisoDaMandare In ListaChiaviAvvisi
                ' ChiaveOfferta is tested as a Boolean, so any nonzero key takes the offer
                ' branch. In that branch ChiaveAvv is looked up among course registry
                ' reminders; otherwise it is looked up among employee course reminders.
                If AvvisoDaMandare.ChiaveOfferta Then
                    ' Every dictionary lookup in this loop throws if the key is absent. The
                    ' catch then returns an empty body for the whole list, not just for that
                    ' entry.
                    Dim myEnte As EnteErogatore = Me.RecuperaEnteErogatore(DBData, DBDataTran, HashOfferte(AvvisoDaMandare.ChiaveOfferta).EnteErogatore)
                    ' Appending "" turns a Nothing result into an empty string, so the
                    ' concatenation below still works.
                    Dim ModalitaErogazione = Utility.GetCodeValue(DBData, "an_hr_corsi_mod", HashOfferte(AvvisoDaMandare.ChiaveOfferta).ModalitaErogazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                    Dim ModalitaFinanziamento = Utility.GetCodeValue(DBData, "an_hr_corsi_fin", HashOfferte(AvvisoDaMandare.ChiaveOfferta).ModalitaFinanziamento, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                    ' DataFineOfferta must be exactly yyyyMMdd text. It is reformatted as
                    ' dd/MM/yyyy, and any other shape throws.
                    Dim DataScadenza As String = DateTime.ParseExact(HashOfferte(AvvisoDaMandare.ChiaveOfferta).DataFineOfferta, "yyyyMMdd", Nothing).ToString("dd/MM/yyyy")

                    ' se e' tra gli avvisi dell anagrafica
                    Corpo &= If(myDict.ContainsKey("corso"), myDict("corso"), "corso") & ": "
                    Corpo &= HashAnagCorsi(HashAvvisiAnag(AvvisoDaMandare.ChiaveAvv).ChiaveAnagrafica).Oggetto
                    Corpo &= " (" & myEnte.RagioneSociale & " " & ModalitaErogazione & " " & ModalitaFinanziamento & " " & DataScadenza & ")" & Environment.NewLine
                    Corpo &= If(myDict.ContainsKey("messaggio"), myDict("messaggio"), "messaggio") & ": " & HashAvvisiAnag(AvvisoDaMandare.ChiaveAvv).Messaggio
                    ' A blank line separates one reminder from the next in the mail body.
                    Corpo &= System.Environment.NewLine & System.Environment.NewLine
                Else
                    ' se e' tra gli avvisi del corso 
                    Dim myDatiHrDip As DatiHrDipendente = PrelevaAnagraficaDatiHR(HashCorsiDip(HashAvvisiDip(AvvisoDaMandare.ChiaveAvv).ChiaveCorso).CodiceDipendente)
                    Corpo &= If(myDict.ContainsKey("corsodip"), myDict("corsodip"), "corsodip") & ": "
                    Corpo &= HashCorsiDip(HashAvvisiDip(AvvisoDaMandare.ChiaveAvv).ChiaveCorso).OggettoCorso
                    Corpo &= " (" & myDatiHrDip.Nome & " " & myDatiHrDip.Cognome & ")" & Environment.NewLine
                    Corpo &= If(myDict.ContainsKey("messaggio"), myDict("messaggio"), "messaggio") & ": " & HashAvvisiDip(AvvisoDaMandare.ChiaveAvv).Messaggio
                    Corpo &= System.Environment.NewLine & System.Environment.NewLine
                End If
            Next
            Return Corpo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An empty string means failure, but it is also what an empty ListaChiaviAvvisi
            ' produces.
            Return ""
        End Try
    End Function
End Class
