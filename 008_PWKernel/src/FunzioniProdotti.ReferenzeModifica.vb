' Looks up, checks, inserts, updates and deletes product reference rows in an_prod_ref, and reads
' the notes tied to them from an_prod_ref_note. Several operations come in pairs. One overload
' opens its own connection from Login.DBAziendaString; for writes it also opens a transaction,
' which it commits or rolls back. The other overload takes the caller's connection and optional
' transaction, so several steps can share one unit of work. Errors are logged with
' Utility.LogRecord and returned as False, Nothing or a code string instead of being rethrown.
' Deleting a reference also deletes its notes in the same transaction, and the reference lookup
' falls back through a fixed order of searches.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports PWKernel.PWLocalization
Imports Ionic.Zip
Partial Public Class FunzioniProdotti

#Region "Gestione Referenze"
    ''' <summary>
    ''' Returns the reference list for a product and an entity by trying searches in a fixed order
    ''' and keeping the first non-empty result. For a customer C1 billed to C2, with C2 in
    ''' association A1, the order is: C1, then C2, then A1 as Associazione, then an empty entity
    ''' code as Cliente, then an empty entity code as Associazione. Every search passes DataValidita
    ''' and an empty last argument.
    ''' </summary>
    Public Function CalcolaReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal objEntita As FunzioniElementi.AnagraficaElementi, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim ListaReferenzeTmp As ArrayList = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, objEntita.Codice, TipoRef, DataValidita, "")
            ' Only a customer search that found nothing goes through the long chain below.
            ' Fornitore and Associazione use the short ElseIf fallbacks. Any other type returns
            ' the first result unchanged.
            If ListaReferenzeTmp.Count = 0 AndAlso TipoRef = TipoReferenza.Cliente Then
                'se ho una referenza non trovata per il cliente, cerco per cliente fatturazione per i clienti
                If objEntita.Codice <> objEntita.ClienteFatturazione Then
                    ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, objEntita.ClienteFatturazione, TipoRef, DataValidita, "")
                End If

                'se ancora non ho una referenza tra i clienti, cerco tra le associazioni
                If ListaReferenzeTmp.Count = 0 Then
                    ' A customer billed to another code needs the billing customer's own record to
                    ' learn its association. A customer billed to itself uses the Associazione
                    ' already on objEntita.
                    If objEntita.Codice <> objEntita.ClienteFatturazione Then
                        'allora proseguo con il cliente di Fatturazione cerco se associato a associazione
                        Dim FunzElem As New FunzioniElementi(Login)
                        ' Of the record loaded here, only Codice and Associazione are read
                        ' afterwards.
                        Dim ClienteFat As FunzioniElementi.AnagraficaElementi = FunzElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, objEntita.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        ' A blank code on the loaded record counts as not found and aborts the
                        ' whole lookup. The exception is caught below, logged, and the method
                        ' returns Nothing instead of a list.
                        If (ClienteFat.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & objEntita.ClienteFatturazione)
                        ' The search switches to TipoReferenza.Associazione, so association rows
                        ' are matched under their own type and not under the requested TipoRef.
                        If (ClienteFat.Associazione & "").Trim <> "" Then ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, ClienteFat.Associazione, TipoReferenza.Associazione, DataValidita, "")
                    Else
                        'se sono un'associazione cerco tra le referenze dell'associazione
                        If (objEntita.Tipo & "").Trim = "ASSOCIAZIONE" Then
                            ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, objEntita.Codice, TipoReferenza.Associazione, DataValidita, "")
                            'se itemcodeforn non trovato cevo il corrispondente per l'ass.
                            If ListaReferenzeTmp.Count = 0 Then ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, objEntita.Associazione, TipoReferenza.Associazione, DataValidita, "")
                        Else
                            'se sono un cliente cerco tra le referenze dell'associazione
                            If (objEntita.Associazione & "").Trim <> "" Then ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, objEntita.Associazione, TipoReferenza.Associazione, DataValidita, "")
                        End If
                    End If
                End If

                'se non ho nma univoca allora cerco una referenza generica
                If ListaReferenzeTmp.Count = 0 Then ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, "", TipoRef, DataValidita, "")
                'se non trovo internalItemCode per gli clienti puoil cerco tra le referenze generiche associazione
                If ListaReferenzeTmp.Count = 0 Then ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, "", TipoReferenza.Associazione, DataValidita, "")
            ElseIf ListaReferenzeTmp.Count = 0 AndAlso TipoRef = TipoReferenza.Fornitore Then
                ' A supplier search has a single fallback, the same type with an empty entity
                ' code. No billing or association step applies.
                ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, "", TipoRef, DataValidita, "")
            ElseIf ListaReferenzeTmp.Count = 0 AndAlso TipoRef = TipoReferenza.Associazione Then
                ' An association search likewise falls back only to an empty entity code under the
                ' same type.
                ListaReferenzeTmp = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, DBdataTran, CodiceProdotto, "", TipoRef, DataValidita, "")
            End If
            'restituisco lista di referenze
            Return ListaReferenzeTmp
        Catch ex As Exception
            ' Any failure in the chain returns Nothing after logging. Callers must tell Nothing
            ' apart from an empty list, which means no reference was found.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and runs the check without a transaction. It returns the same codes
    ''' as the core overload, and returns er_controllovaliditareferenza also when the connection
    ''' cannot be opened.
    ''' </summary>
    Public Function ControllaValiditaReferenza(ByVal Prodotto As String, ByVal CodiceElemento As String, ByVal TipoReferenza As TipoReferenza, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, Optional ByVal KReferenza As Integer = 0) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ControllaValiditaReferenza = ControllaValiditaReferenza(DBData, Nothing, Prodotto, CodiceElemento, TipoReferenza, ValiditaDa, ValiditaA, KReferenza)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovaliditareferenza"
        Finally
            ' Closes the connection when Open or the check threw before the explicit Close was
            ' reached.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same check on the caller's already open connection, always without a transaction.
    ''' </summary>
    Public Function ControllaValidita(ByRef DBData As OdbcConnection, ByVal Prodotto As String, ByVal CodiceElemento As String, ByVal TipoReferenza As TipoReferenza, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, Optional ByVal KReferenza As Integer = 0) As String
        Try
            ControllaValidita = ControllaValiditaReferenza(DBData, Nothing, Prodotto, CodiceElemento, TipoReferenza, ValiditaDa, ValiditaA, KReferenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovaliditareferenza"
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when the period ValiditaDa..ValiditaA overlaps no other row with the
    ''' same product, element and type, counting rows of the current company and rows with no
    ''' company. Otherwise it returns a code: at_validitaerrata for an inverted period,
    ''' at_sovvrapposizionevalidita for an overlap, er_RecuperaReferenza_ plus the key when
    ''' KReferenza cannot be loaded, and er_controllovaliditareferenza on any exception.
    ''' </summary>
    Public Function ControllaValiditaReferenza(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Prodotto As String, ByVal CodiceElemento As String, ByVal TipoReferenza As TipoReferenza, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, Optional ByVal KReferenza As Integer = 0) As String
        Try
            ' Equal bounds pass, so a single-value period such as 150..150 is allowed. A period of
            ' 200..150 is rejected before any database access.
            If ValiditaDa > ValiditaA Then Return "at_validitaerrata"
            'se il KREF è valorizzato
            Dim ReferenzaOriginale As New ReferenzaProdotto()
            ' A positive KReferenza means an existing row is being edited. The default of zero, or
            ' any negative value, means a new row.
            If KReferenza > 0 Then
                'prelevo la referenza 
                ReferenzaOriginale = Me.RecuperaReferenza(DBdata, DBDataTran, KReferenza)
                ' The loaded record is not used later. This step only confirms that the key exists
                ' before that row is excluded from the count.
                If ReferenzaOriginale.Chiave <= 0 Then Return "er_RecuperaReferenza_" & KReferenza
            End If

            'Controllo che non ci sia un'overvapping della prevalenza
            Dim strSQL As String = "SELECT count(*) FROM an_prod_ref"
            ' Rows with a NULL or empty DITTA count for every company, so they can also block an
            ' overlapping period.
            strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQL &= " AND CODICEPRODOTTO='" & Utility.ValidateString(Prodotto, MatchType.Sql) & "'"
            strSQL &= " AND CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento, MatchType.Sql) & "'"
            ' The enum is concatenated as its numeric value.
            strSQL &= " AND TIPOREFERENZA=" & TipoReferenza
            ' The overlap test asks whether either end of the new period falls inside an existing
            ' period, or the new period encloses one, bounds included. With a row valid 100..200, a new 150..300 matches
            ' because 150 lies inside it. A new 200..300 also matches, since VALIDITAA is
            ' inclusive.
            strSQL &= " AND ( (VALIDITADA<=" & ValiditaDa & " AND VALIDITAA>=" & ValiditaDa & ")"
            strSQL &= " OR (VALIDITADA<=" & ValiditaA & " AND VALIDITAA>=" & ValiditaA & ")"
            ' This test catches a new period that encloses an old one. For example, a new 50..300
            ' against an old 100..200 matches here, although neither new end lies inside the old
            ' row.
            strSQL &= " OR (VALIDITADA>=" & ValiditaDa & " AND VALIDITAA<=" & ValiditaA & ") )"
            ' When editing, the row being edited is left out so that it does not collide with its
            ' own previous period.
            If KReferenza > 0 Then strSQL &= " AND CHIAVE <>" & KReferenza

            Dim cmdMyCommand As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be enlisted in it, so the
            ' transaction is passed only when one exists.
            If DBDataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(strSQL, DBdata)
            Else
                cmdMyCommand = New OdbcCommand(strSQL, DBdata, DBDataTran)
            End If

            ' Any matching row at all, even a single one, makes the period invalid.
            Dim NumRecordOvervap As Integer = CInt(cmdMyCommand.ExecuteScalar)
            If NumRecordOvervap > 0 Then Return "at_sovvrapposizionevalidita"
            'tutto ok
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovaliditareferenza"
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, inserts one reference through the overload below, and
    ''' commits. Any failure rolls back and returns False. This method does not call
    ''' ControllaValiditaReferenza, so the overlap check is left to the caller.
    ''' </summary>
    Public Function InserisciReferenza(ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal CodiceReferenzaProdotto As String, ByVal UMReferenza As String, ByVal RapportoUm As Decimal, ByVal DescrizioneReferenzaProdotto As String, ByVal LottoMinimo As Decimal, ByVal UtilizzaMultipliLottoMin As Boolean, ByVal TariffaDoganale As String, ByVal Etichette As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal Tiporeferenza As TipoReferenza, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The inner overload reports failure as False, not as an exception, so it is turned
            ' into one here to reach the rollback.
            If Not InserisciReferenza(DBData, DBDataTran, CodiceProdotto, CodiceElemento, CodiceReferenzaProdotto, UMReferenza, RapportoUm, DescrizioneReferenzaProdotto, LottoMinimo, UtilizzaMultipliLottoMin, TariffaDoganale, Etichette, ValiditaDa, ValiditaA, Tiporeferenza, DescrizioneAggiuntiva) Then Throw New Exception("er_inseriscireferenza")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, and in that case
            ' no rollback is attempted.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row within the caller's connection and transaction. It returns True only when
    ''' the driver reports at least one inserted row; any exception is logged and gives False.
    ''' </summary>
    Public Function InserisciReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal CodiceReferenzaProdotto As String, ByVal UMReferenza As String, ByVal RapportoUm As Decimal, ByVal DescrizioneReferenzaProdotto As String, ByVal LottoMinimo As Decimal, ByVal UtilizzaMultipliLottoMin As Boolean, ByVal TariffaDoganale As String, ByVal Etichette As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal Tiporeferenza As TipoReferenza, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim strSQL As String = ""

            strSQL = "INSERT INTO an_prod_ref"
            strSQL &= " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEPRODOTTO,CODICEELEMENTO,CODICEREFERENZAPRODOTTO,UMREFERENZA,RAPPORTOUM,DESCRIZIONEREFERENZAPRODOTTO,LOTTOMINIMO,UTILIZZAMULTIPLILOTTOMIN,TARIFFADOGANALE,ETICHETTE,VALIDITADA,VALIDITAA,TIPOREFERENZA,"
            strSQL &= "DESCRIZIONEAGGIUNTIVA)"
            ' The audit columns are filled from Login: INUSE is 0, USERINUSE is the session ID,
            ' PRGINUSE is empty, PWDATA is the server timestamp, then the user and the
            ' application. STATO is written empty.
            strSQL &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            'valore di chiave 
            strSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_prod_ref AS NEWK),"
            strSQL &= "'" & Utility.ValidateString(CodiceProdotto & "", MatchType.Sql) & "',"
            strSQL &= "'" & Utility.ValidateString(CodiceElemento & "", MatchType.Sql) & "',"
            strSQL &= "'" & Utility.ValidateString(CodiceReferenzaProdotto & "", MatchType.Sql) & "',"
            strSQL &= "'" & Utility.ValidateString(UMReferenza & "", MatchType.Sql) & "',"
            ' Decimal.ToString follows the current culture, so a comma decimal separator is
            ' swapped for a dot to form a SQL number. For example, 2,5 becomes 2.5.
            strSQL &= RapportoUm.ToString.Replace(",", ".") & ","
            strSQL &= "'" & Utility.ValidateString(DescrizioneReferenzaProdotto & "", MatchType.Sql) & "',"
            strSQL &= LottoMinimo.ToString.Replace(",", ".") & ","
            ' The Boolean is stored as the text 'true' or 'false'.
            strSQL &= "'" & UtilizzaMultipliLottoMin.ToString.ToLower & "',"
            strSQL &= "'" & Utility.ValidateString(TariffaDoganale & "", MatchType.Sql) & "',"
            strSQL &= "'" & Utility.ValidateString(Etichette & "", MatchType.Sql) & "',"
            ' The validity bounds and the reference type are written as plain integers.
            strSQL &= ValiditaDa & ","
            strSQL &= ValiditaA & ","
            strSQL &= Tiporeferenza & ","
            strSQL &= "'" & Utility.ValidateString(DescrizioneAggiuntiva & "", MatchType.Sql) & "'"
            strSQL &= ")"

            Dim cmdMyCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim righeInserite As Integer = cmdMyCommand.ExecuteNonQuery
            ' Zero affected rows is turned into an exception, so the method still returns False
            ' through the handler.
            If righeInserite <= 0 Then Throw New Exception("er_InserisciReferenza")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the update, built like the insert wrapper: it commits on success,
    ''' and on any failure it rolls back and returns False.
    ''' </summary>
    Public Function ModificaReferenza(ByVal Chiave As Integer, ByVal CodiceElemento As String, ByVal CodiceReferenzaProdotto As String, ByVal UMReferenza As String, ByVal RapportoUM As Decimal, ByVal DescrizioneReferenzaProdotto As String, ByVal LottoMinimo As Decimal, ByVal UtilizzaMultipliLottoMin As Boolean, ByVal TariffaDoganale As String, ByVal Etichette As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoReferenza As TipoReferenza, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaReferenza(DBData, DBDataTran, Chiave, CodiceElemento, CodiceReferenzaProdotto, UMReferenza, RapportoUM, DescrizioneReferenzaProdotto, LottoMinimo, UtilizzaMultipliLottoMin, TariffaDoganale, Etichette, ValiditaDa, ValiditaA, TipoReferenza, DescrizioneAggiuntiva) Then Throw New Exception("er_ModificaReferenza")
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
    ''' <summary>
    ''' Overwrites every editable column of the row with key Chiave and stamps PWUTENTE and PWDATA.
    ''' CODICEPRODOTTO, DITTA, STATO and the in-use columns are not changed.
    ''' </summary>
    Public Function ModificaReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal CodiceElemento As String, ByVal CodiceReferenzaProdotto As String, ByVal UMReferenza As String, ByVal RapportoUM As Decimal, ByVal DescrizioneReferenzaProdotto As String, ByVal LottoMinimo As Decimal, ByVal UtilizzaMultipliLottoMin As Boolean, ByVal TariffaDoganale As String, ByVal Etichette As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoReferenza As TipoReferenza, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim strSQL As String = "UPDATE an_prod_ref"
            strSQL &= " SET PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", MatchType.Sql) & "',"
            strSQL &= " CODICEREFERENZAPRODOTTO='" & Utility.ValidateString(CodiceReferenzaProdotto & "", MatchType.Sql) & "',"
            strSQL &= " UMREFERENZA='" & Utility.ValidateString(UMReferenza & "", MatchType.Sql) & "',"
            strSQL &= " DESCRIZIONEREFERENZAPRODOTTO='" & Utility.ValidateString(DescrizioneReferenzaProdotto & "", MatchType.Sql) & "',"
            strSQL &= " RAPPORTOUM=" & RapportoUM.ToString.Replace(",", ".") & ","
            strSQL &= " LOTTOMINIMO=" & LottoMinimo.ToString.Replace(",", ".") & ","
            strSQL &= " UTILIZZAMULTIPLILOTTOMIN='" & UtilizzaMultipliLottoMin.ToString.ToLower & "',"
            strSQL &= " TARIFFADOGANALE='" & Utility.ValidateString(TariffaDoganale & "", MatchType.Sql) & "',"
            strSQL &= " ETICHETTE='" & Utility.ValidateString(Etichette & "", MatchType.Sql) & "',"
            strSQL &= " VALIDITADA=" & ValiditaDa & ","
            strSQL &= " VALIDITAA=" & ValiditaA & ","
            strSQL &= " TIPOREFERENZA=" & TipoReferenza & ","
            strSQL &= " DESCRIZIONEAGGIUNTIVA='" & Utility.ValidateString(DescrizioneAggiuntiva & "", MatchType.Sql) & "'"
            ' The row is selected by key alone, with no DITTA condition.
            strSQL &= " WHERE CHIAVE=" & Chiave

            Dim cmdMyCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim righeInserite As Integer = cmdMyCommand.ExecuteNonQuery
            ' Exactly one row must change. Zero rows (an unknown key) and more than one row both
            ' count as failure, which makes the wrapper roll back.
            If righeInserite <> 1 Then Throw New Exception("er_ModificaReferenza")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the delete: it commits only when the row and all its notes have
    ''' been removed.
    ''' </summary>
    Public Function EliminaReferenza(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaReferenza(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaReferenza")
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
    ''' <summary>
    ''' Deletes the reference row and then each of its notes within the caller's transaction. If any
    ''' note fails, the wrapper's rollback also restores the reference row.
    ''' </summary>
    Public Function EliminaReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Radq As New Specialized.StringCollection
            ' The condition is handed to Utility.DeleteRecord as a column=value string.
            Radq.Add("CHIAVE=" & Chiave)
            ' As in the update, exactly one deleted row is required.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_ref", Radq, True) <> 1 Then Throw New Exception("er_EliminaReferenza")

            'elimino note collegate
            Dim ListaNote As ArrayList = RecuperaListaNoteReferenza(DBdata, DBdataTran, Chiave)
            ' Nothing signals a failed read and aborts the delete. An empty list simply skips the
            ' loop.
            If ListaNote Is Nothing Then Throw New Exception("er_ListaNote_" & Chiave)
            ' Each note is removed by its own key. The first failure stops the loop, and the whole
            ' delete returns False.
            For Each NotaReferenza As NoteReferenzaProdotto In ListaNote
                'elimino sempre la relazione tra la nota e faldone
                If Not EliminaNotaReferenza(DBdata, DBdataTran, NotaReferenza.Chiave) Then Throw New Exception("er_EliminaNotaReferenza_" & NotaReferenza.Chiave)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Gestione Note Referenze"
    ''' <summary>
    ''' Maps the current reader row to a NoteReferenzaProdotto, casting each RIPORTASU integer
    ''' column to TipoRiportoNota. A DBNull in any mapped column makes its conversion throw, so the
    ''' method logs the error and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaNoteReferenzaProdotto(ByRef DBRead As IDataReader) As NoteReferenzaProdotto
        Try
            Dim strutturaTmp As New NoteReferenzaProdotto With {
                .Chiave = CInt(DBRead("CHIAVE")),
                .ChiaveReferenza = CInt(DBRead("CHIAVEREFERENZA")),
                .Nota = CStr(DBRead("NOTA")),
                .TipoNota = CStr(DBRead("TIPONOTA")),
                .DataCreazione = CDate(DBRead("DATACREAZIONE")),
                .UtenteCreazione = CStr(DBRead("UTENTECREAZIONE")),
                .RiportaSuOffertaVendita = CType(CInt(DBRead("RIPORTASUOFFERTAVENDITA")), TipoRiportoNota),
                .RiportaSuOrdineVendita = CType(CInt(DBRead("RIPORTASUORDINEVENDITA")), TipoRiportoNota),
                .RiportaSuDDTVendita = CType(CInt(DBRead("RIPORTASUDDTVENDITA")), TipoRiportoNota),
                .RiportaSuFattureVendita = CType(CInt(DBRead("RIPORTASUFATTUREVENDITA")), TipoRiportoNota),
                .RiportaSuFattureProVendita = CType(CInt(DBRead("RIPORTASUFATTUREPROVENDITA")), TipoRiportoNota),
                .RiportaSuOrdineAcquisto = CType(CInt(DBRead("RIPORTASUORDINEACQUISTO")), TipoRiportoNota),
                .RiportaSuOrdineContoLavoro = CType(CInt(DBRead("RIPORTASUORDINECONTOLAVORO")), TipoRiportoNota),
                .RiportaSuDDTTrasporto = CType(CInt(DBRead("RIPORTASUDDTTRASPORTO")), TipoRiportoNota),
                .RiportaSuOrdineProduzione = CType(CInt(DBRead("RIPORTASUORDINEPRODUZIONE")), TipoRiportoNota)
            }
            Return strutturaTmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads one note without a transaction.
    ''' </summary>
    Public Function RecuperaNotaReferenza(ByVal Chiave As Integer) As NoteReferenzaProdotto
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim strutturaTmp As NoteReferenzaProdotto = RecuperaNotaReferenza(DBData, Nothing, Chiave)
            DBData.Close()
            Return strutturaTmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only forwards to RecuperaNotaReferenza on the caller's connection, without a transaction.
    ''' </summary>
    Public Function RecuperaRecuperaNotaReferenzaReferenza(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As NoteReferenzaProdotto
        Try
            Return RecuperaNotaReferenza(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the note with key Chiave when it belongs to the current company or to no company and
    ''' its STATO is NULL or empty. When no row matches, it returns a new, unfilled
    ''' NoteReferenzaProdotto rather than Nothing. Nothing means an exception occurred.
    ''' </summary>
    Public Function RecuperaNotaReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As NoteReferenzaProdotto
        Try
            Dim NotaTmp As New NoteReferenzaProdotto
            Dim strSQL As String = "SELECT * FROM an_prod_ref_note WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CHIAVE=" & Chiave
            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdMyCommand = New OdbcCommand(strSQL, DBdata)
            Else
                cmdMyCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' The rows are first loaded into a DataTable and then read through its own reader, so
            ' the ODBC command has finished before the mapping runs.
            Dim MyDA As New OdbcDataAdapter(cmdMyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            Dim DBRead As IDataReader = MyDT.CreateDataReader
            ' If several rows match, the last one read wins. A row that fails to map leaves
            ' NotaTmp as Nothing.
            While DBRead.Read()
                NotaTmp = RiempiStrutturaNoteReferenzaProdotto(DBRead)
            End While
            DBRead.Close()
            Return NotaTmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the notes of one reference through the connection
    ''' overload. Nothing signals a failure.
    ''' </summary>
    Public Function RecuperaListaNoteReferenza(ByVal ChiaveReferenza As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaNote As ArrayList = RecuperaListaNoteReferenza(DBData, Nothing, ChiaveReferenza)
            DBData.Close()
            Return ListaNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
