' Manages production-order attachments, record locks on orders and plants, archived order
' documents, and the actual production start and end days read from an order's recorded rows.
' Apart from EliminaAllegato, each operation comes as a wrapper plus an overload that takes a
' connection and transaction. The wrapper opens its own connection from Login.DBAziendaString,
' begins a transaction (except for the date calculations), calls the overload, and then commits or
' rolls back and closes. The overloads log any exception through Utility.LogRecord and return
' False, zero or ModalitaScheda.None instead of throwing, so every caller must test the return
' value. Order locks go through Utility.DBRecordLock and Utility.IsDBRecordLock, a plant lock is a
' row inserted into dt_impianti_blks, and the ImpostaModalita methods use these locks to choose
' between view and modify mode.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Web
Imports System.Collections.Specialized
Imports System.IO
Imports PWKernel.FunzioniProdotto
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Works only inside the caller's two transactions and never commits or rolls back itself, so
    ''' on False the caller must roll back both connections to undo a row deletion whose file
    ''' removal failed. A non-numeric Chiave makes CInt throw, which also ends in False.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim Allegato As FunzioniOrdiniProduzione.AllegatoOrdine
            Dim CollUpdate As StringCollection
            Dim FunzDoc As FunzioniDocumentale

            ' The attachment is read before anything is deleted because its CodiceDocumento is
            ' needed for the file removal below, and the row is gone once DeleteRecord runs. A key
            ' of zero or less means no attachment was found.
            Allegato = RecuperaAllegato(DBdata, DBdataTran, CInt(Chiave))
            If Allegato.Chiave <= 0 Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_RecuperaAllegato_" & Chiave)

            'CANCELLO l'allegato
            CollUpdate = New StringCollection
            ' Unlike ModificaDescrizioneAllegato, the delete is restricted to the logged-in
            ' company as well as the key.
            CollUpdate.Add("DITTA='" & Login.Azienda & "'")
            CollUpdate.Add("CHIAVE='" & Chiave & "'")
            ' A result of zero or less is treated as nothing deleted and aborts before the archive
            ' file is touched.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_all", CollUpdate) <= 0 Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_delte_dt_ordprz_all_" & Chiave)

            'CANCELLO il codicefile in pwDocumentale
            FunzDoc = New FunzioniDocumentale(Login)
            ' Runs after the row deletion in the same transactions, so a failure here leaves the
            ' row deletion pending for the caller to roll back.
            If FunzDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) = False Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_EliminaFile")

            EliminaAllegato = True
        Catch ex As Exception
            ' The exception is logged here and turned into False. Callers only ever see the
            ' boolean.
            Utility.LogRecord(ex, Login.Utente)
            EliminaAllegato = False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna una descrizione di un allegato all'ordine di produzione con una nuova descrizione
    ''' </summary>
    Public Function ModificaDescrizioneAllegato(ByVal ChiaveAllegato As Integer, ByVal Descrizione As String) As Boolean
        ' The transaction starts as Nothing so that the Catch block can tell whether
        ' BeginTransaction was reached before it tries a rollback.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload logs its own errors and returns False. Throwing here is what
            ' routes that failure into the rollback in the Catch block.
            If ModificaDescrizioneAllegato(DBdata, DBdataTran, ChiaveAllegato, Descrizione) = False Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_ModificaDescrizioneAllegato")

            ' Commit comes before Close. The Finally block closes the connection again only if an
            ' exception left it open.
            DBdataTran.Commit()
            DBdata.Close()
            ModificaDescrizioneAllegato = True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaDescrizioneAllegato = False
        Finally
            ' Runs on both success and failure, so an early exception after Open never leaves the
            ' connection open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates the DESCRIZIONE column of dt_ordprz_all inside the caller's transaction and leaves
    ''' commit or rollback to the caller.
    ''' </summary>
    Public Function ModificaDescrizioneAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Descrizione As String) As Boolean
        Try
            Dim MyIdUpd As StringCollection

            MyIdUpd = New StringCollection
            ' The filter is on CHIAVE alone, with no company condition, so the key must identify
            ' the attachment by itself.
            MyIdUpd.Add("CHIAVE=" & ChiaveAllegato)
            ' Exactly one affected row counts as success. Zero (no such key) or more than one
            ' makes the method return False.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_all", Descrizione, "DESCRIZIONE", MyIdUpd) <> 1 Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_modificadescrizioneallegato")

            ModificaDescrizioneAllegato = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaDescrizioneAllegato = False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper with the same open, transaction, commit or rollback and close sequence as
    ''' ModificaDescrizioneAllegato, around the order-locking overload.
    ''' </summary>
    Public Function BloccaRecordOrdineProduzione(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' GetCurrentMethod.Name puts this method's own name into the error key, so the logged
            ' message identifies the wrapper that failed.
            If BloccaRecordOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine) = False Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            DBdataTran.Commit()
            DBdata.Close()
            BloccaRecordOrdineProduzione = True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecordOrdineProduzione = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the record was already locked, whether by this session or by another,
    ''' because the lock is only written when IsDBRecordLock reports none. Callers that need
    ''' ownership must compare RecordLock.UserCode themselves, as ImpostaModalitaOrdineProduzione
    ''' does.
    ''' </summary>
    Public Function BloccaRecordOrdineProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim Collwhere As StringCollection
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock

            Collwhere = New StringCollection
            Collwhere.Add("CHIAVE=" & ChiaveOrdine)
            ' The check and the lock run on the same connection and transaction, so the lock is
            ' written only after this read has found none.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Collwhere, "dt_ordprz")
            If RecordLock.isLock = False Then
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ordprz", Collwhere, True, "SessionID") = False Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_BloccaRecord")
            End If

            BloccaRecordOrdineProduzione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecordOrdineProduzione = False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper around the unlocking overload. The default "SessionID" text is a marker that makes
    ''' the overload use Login.SessionID instead of a supplied session.
    ''' </summary>
    Public Function SbloccaRecordOrdineProduzione(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If SbloccaRecordOrdineProduzione(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            DBdataTran.Commit()
            DBdata.Close()
            SbloccaRecordOrdineProduzione = True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecordOrdineProduzione = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Clears the lock on every dt_ordprz row matching the filter, not on one order. With
    ''' SbloccaInteroLogin False this releases all orders held by the chosen session in the current
    ''' application.
    ''' </summary>
    Public Function SbloccaRecordOrdineProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ColleWhere As StringCollection

            ' Reimposto i dati relativi alla tabella
            ColleWhere = New StringCollection
            ' LIKE with a trailing % matches every USERINUSE that begins with Login.IDLogin, so
            ' all sessions of the same login are released together.
            If SbloccaInteroLogin = True Then
                ColleWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is compared rather than an empty string, so callers that
                ' omit the argument unlock their own session's records.
                If SessionID = "SessionID" Then
                    ColleWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ColleWhere.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' Every branch also filters on PRGINUSE, so locks taken by the same user from another
            ' application are left untouched.
            ColleWhere.Add("PRGINUSE='" & Login.ApplicazioneDelTab & "'")
            ' False as the fourth argument selects release instead of lock, mirroring the True
            ' passed in BloccaRecordOrdineProduzione.
            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ordprz", ColleWhere, False) = False Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_DBRecordLock")

            SbloccaRecordOrdineProduzione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecordOrdineProduzione = False
        End Try
    End Function

    ''' <summary>
    ''' RecordLock is filled by the inner overload with the lock state read before any change, so
    ''' callers can show who holds the order when the result is View.
    ''' </summary>
    Public Function ImpostaModalitaOrdineProduzione(ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()
            With DBdataTran
                Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda

                Modalita = TelnoVan.TelnoVan.ModalitaScheda.None
                ' The result is not checked before the commit, so a None returned by the inner
                ' overload still commits whatever lock changes it made before failing.
                Modalita = ImpostaModalitaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, RecordLock, ModalitaDaImpostare)
                DBdataTran.Commit()
                DBdata.Close()

                ImpostaModalitaOrdineProduzione = Modalita
            End With
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaOrdineProduzione = TelnoVan.TelnoVan.ModalitaScheda.None
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Decides the form mode from the current lock and the requested mode, compared
    ''' case-insensitively. If the order is locked by this session, "visualizza" releases the lock
    ''' and gives View, and anything else keeps it and gives Modify. If it is locked by another
    ''' session, the result is View. If it is unlocked, "modifica" locks it and gives Modify, or
    ''' View if locking fails, and anything else gives View. Passing Nothing for the mode makes
    ''' ToLower throw, so the result is None.
    ''' </summary>
    Public Function ImpostaModalitaOrdineProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            With DBdataTran

                Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda
                Dim CollWhere As StringCollection

                Modalita = TelnoVan.TelnoVan.ModalitaScheda.None

                ' Verifico se è lockato 
                CollWhere = New StringCollection
                CollWhere.Add("CHIAVE=" & ChiaveOrdine)
                ' RecordLock is assigned here and not updated after a later lock or unlock, so on
                ' return it shows the state before this call changed anything.
                RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, CollWhere, "dt_ordprz")
                If RecordLock.isLock = True Then
                    ' Ownership is judged by session, not user, so the same user in a second
                    ' session is treated as someone else and gets View.
                    If RecordLock.UserCode = Login.SessionID Then
                        ' The unlock releases every order this session holds in the current
                        ' application, because SbloccaRecordOrdineProduzione filters by session
                        ' and program, not by ChiaveOrdine. View is returned whether or not the
                        ' release succeeds.
                        If ModalitaDaImpostare.ToLower = "visualizza" Then
                            'Lock già fatto da me, lo tolgli (siamo in Visualizza)
                            If SbloccaRecordOrdineProduzione(DBdata, DBdataTran, False) Then
                                'Sbloccato con successo. Potrei attivare la modalita View
                                Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                            Else
                                'non sono riuscito a sbloccare. 
                                Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                            End If
                        Else
                            'Lock gia fatto da me. lo lascio (sono in modifica)
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modify
                        End If
                    Else
                        'Fa un lock qualcun altro
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                    End If
                Else
                    'Non c'è nessun lock
                    If ModalitaDaImpostare.ToLower = "modifica" Then
                        ' A failed lock falls back to View, so a request for "modifica" never
                        ' yields Modify without a lock held by this session.
                        If BloccaRecordOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine) Then
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modify
                        Else
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                        End If
                    Else
                        'visualizza
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                    End If
                End If

                ImpostaModalitaOrdineProduzione = Modalita

            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaOrdineProduzione = TelnoVan.TelnoVan.ModalitaScheda.None
        End Try
    End Function


    ''' <summary>
    ''' Plant counterpart of ImpostaModalitaOrdineProduzione, with the same wrapper sequence. Here
    ''' too, a None result is committed without a check.
    ''' </summary>
    Public Function ImpostaModalitaImpiantoProduzione(ByVal Impianto As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()
            With DBdataTran
                Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda

                Modalita = TelnoVan.TelnoVan.ModalitaScheda.None
                Modalita = ImpostaModalitaImpiantoProduzione(DBdata, DBdataTran, Impianto, RecordLock, ModalitaDaImpostare)
                DBdataTran.Commit()
                DBdata.Close()

                ImpostaModalitaImpiantoProduzione = Modalita
            End With
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaImpiantoProduzione = TelnoVan.TelnoVan.ModalitaScheda.None
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Applies the same decision rules as the order version to the dt_impianti_blks row for
    ''' Impianto. The difference is that a new lock overwrites RecordLock with the lock just taken,
    ''' while the order version leaves the pre-call state in it.
    ''' </summary>
    Public Function ImpostaModalitaImpiantoProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Impianto As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            With DBdataTran

                Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda
                Dim CollWhere As StringCollection

                Modalita = TelnoVan.TelnoVan.ModalitaScheda.None

                ' Verifico se è lockato 
                CollWhere = New StringCollection
                ' If(Impianto, "") turns a Nothing plant code into an empty string before it is
                ' passed to ValidateString and placed in the filter.
                CollWhere.Add("IMPIANTO='" & Utility.ValidateString(If(Impianto, ""), MatchType.AnyLetter) & "'")
                RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, CollWhere, "dt_impianti_blks")
                ' Same ownership test as for orders: a lock whose UserCode differs from
                ' Login.SessionID is treated as belonging to someone else.
                If RecordLock.isLock = True Then
                    If RecordLock.UserCode = Login.SessionID Then
                        If ModalitaDaImpostare.ToLower = "visualizza" Then
                            'Lock già fatto da me, lo tolgli (siamo in Visualizza)
                            If SbloccaRecordImpiantoProduzione(DBdata, DBdataTran, False) Then
                                'Sbloccato con successo. Potrei attivare la modalita View
                                Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                            Else
                                'non sono riuscito a sbloccare. 
                                Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                            End If
                        Else
                            'Lock gia fatto da me. lo lascio (sono in modifica)
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modify
                        End If
                    Else
                        'Fa un lock qualcun altro
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                    End If
                Else
                    'Non c'è nessun lock
                    If ModalitaDaImpostare.ToLower = "modifica" Then
                        ' RecordLock is passed ByRef, so a successful lock replaces the state read
                        ' above with one showing this session as holder.
                        If BloccaRecordImpiantoProduzione(DBdata, DBdataTran, Impianto, RecordLock) Then
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modify
                        Else
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                        End If
                    Else
                        'visualizza
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.View
                    End If
                End If

                ImpostaModalitaImpiantoProduzione = Modalita

            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaImpiantoProduzione = TelnoVan.TelnoVan.ModalitaScheda.None
        End Try
    End Function

    ''' <summary>
    ''' Permette di archiviare un documento nell'archivio di pwDocumentale
    ''' </summary>
    ''' <param name="ChiaveOrdine">Permette di individuare l'ordine da collegare al documentale</param>
    ''' <param name="IndirizzoFileTemporaneo">Identifica il documento da archiviare</param>
    ''' <param name="TipoDocumento">Identifica la tipologia di documento o di scheda che si sta stampando</param>
    ''' <returns>Restituisce il codice file univoco nell'archivio</returns>
    Public Function ArchiviaDocOrdineProduzione(ByVal ChiaveOrdine As String, ByVal IndirizzoFileTemporaneo As String, ByVal TipoDocumento As String) As Integer
        ' Two connections, each with its own transaction. The document row goes to the company
        ' database and the file goes to the archive database, and the two commits are not atomic
        ' together.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            Dim CodFile As Integer

            CodFile = ArchiviaDocOrdineProduzione(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, ChiaveOrdine, IndirizzoFileTemporaneo, TipoDocumento)
            ' The inner overload returns 0 on any failure, and this throw routes that into the
            ' rollback of both transactions.
            If CodFile <= 0 Then Throw New Exception("er_ArchiviaDocOrdineProduzione")

            'COMMITTO LE MODIFICHE
            DBAziendaTran.Commit()
            ' Clearing the reference after the first commit keeps the Catch block from rolling
            ' back an already committed transaction if the archive commit then fails. In that case
            ' the company changes stay and only the archive changes roll back.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()

            DBAzienda.Close()
            DBArchivio.Close()

            ArchiviaDocOrdineProduzione = CodFile

        Catch ex As Exception
            'ROLLBACK MODIFICHE
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            'LOGGO IL RECORD
            Utility.LogRecord(ex, Login.Utente)
            ArchiviaDocOrdineProduzione = 0
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the archive file code, or 0 on failure. It reuses the existing document when the
    ''' order already has one of this TipoDocumento, and otherwise creates a new one.
    ''' </summary>
    Public Function ArchiviaDocOrdineProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As String, ByVal IndirizzoFileTemporaneo As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim FunzDocumentale As FunzioniDocumentale
            Dim Titolo As String
            Dim Id As String
            Dim CodFile As Integer
            Dim OrdineProd As FunzioniOrdiniProduzione.OrdineProduzione
            Dim NomeFile As String

            FunzDocumentale = New FunzioniDocumentale(Login)

            ' The order is loaded to get its Chiave, NumeroOrdine and DataOrdine. A Chiave of zero
            ' or less means the order was not found and ends the method with 0.
            OrdineProd = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, CInt(ChiaveOrdine), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If OrdineProd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            CodFile = 0
            ' For example, NumeroOrdine 125 gives the file name "OP_125.pdf". The same name is
            ' used whether the file is overwritten or newly saved.
            NomeFile = "OP_" & OrdineProd.NumeroOrdine & ".pdf"

            'VERIFICO SE E' MODIFICA GESTO UNA MODIFICA DELLO STESSO DOCUMENTO PRESENTE IN PROSPETTO OPERATIVO
            Dim MyDoc As FunzioniDocumentale.DocumentProperty = FunzDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, OrdineProd.Chiave, TipoDocumento)
            ' Documents are looked up by order key and TipoDocumento, so each order keeps at most
            ' one current file per document type, and printing again replaces its content.
            If MyDoc.Codice > 0 Then
                'SOVRASCRIVO IL FILE PRESENTE NELL'ARCHIVIO
                CodFile = FunzDocumentale.SovraScriviFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, MyDoc.Codice, IndirizzoFileTemporaneo, Nothing, Nothing, Nothing, NomeFile, FunzioniDocumentale.TipoPercorso.PWArchivio)
                ' A non-positive code from SovraScriviFile means the overwrite failed.
                If CodFile <= 0 Then Throw New Exception("er_SovraScriviFile")
            Else
                'SCRIVO IL FILE DENTRO L'ARCHIVIO
                Titolo = ""
                ' The Id is the file name without its extension, for example "OP_125".
                Id = "OP_" & OrdineProd.NumeroOrdine

                ' Only the five listed document types get a title. Any other TipoDocumento is
                ' still saved, but with an empty title.
                Select Case TipoDocumento
                    Case "HTPSCHPRODUZIONE" : Titolo = "Scheda di Produzione " & OrdineProd.NumeroOrdine
                    Case "HTPSCHEDACICLOPROD" : Titolo = "Scheda Ciclo di Produzione " & OrdineProd.NumeroOrdine
                    Case "HTPCARTELLOPROD" : Titolo = "Cartello Produzione " & OrdineProd.NumeroOrdine
                    Case "HTPMODPARMACCHINA" : Titolo = "Modulo Parametri Macchina " & OrdineProd.NumeroOrdine
                    Case "FOGLIODILAVORO" : Titolo = "Foglio di lavoro " & OrdineProd.NumeroOrdine
                End Select

                ' The document is linked to the order through its key, both as the owning key and
                ' as a string with the "ORDINEPRODUZIONE" type, and is dated with the order date
                ' rather than the current day.
                CodFile = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFile, IndirizzoFileTemporaneo, OrdineProd.Chiave, Titolo, TipoDocumento, Id, "ORDINEPRODUZIONE", CStr(OrdineProd.Chiave), Login.Utente, 0, "pdf", OrdineProd.DataOrdine, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
                If CodFile <= 0 Then Throw New Exception("er_SalvaFile")
            End If

            ArchiviaDocOrdineProduzione = CodFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ArchiviaDocOrdineProduzione = 0
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection but no transaction, then passes Nothing so the inner overload builds its
    ''' command without one. A missing order or one with no recorded rows gives 0.
    ''' </summary>
    Public Function CalcolaDataInizioProdEffettiva(ByVal ChiaveOrdine As Integer) As Integer
        Dim Data As Integer

        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            ' The connection is closed here on success. The Finally block covers the paths where
            ' an exception skips this line.
            Data = CalcolaDataInizioProdEffettiva(DBdata, DBdataTran, ChiaveOrdine)
            DBdata.Close()

            CalcolaDataInizioProdEffettiva = Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaDataInizioProdEffettiva = 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller holding an open connection without a transaction reuse it. This overload
    ''' passes Nothing as the transaction.
    ''' </summary>
    Public Function CalcolaDataInizioProdEffettiva(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer) As Integer

        Try
            Return CalcolaDataInizioProdEffettiva(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaDataInizioProdEffettiva = 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the earliest DATAORAINIZIO of the order's rows in dt_ordprz_ril as an eight-digit
    ''' yyyyMMdd integer, so later days compare as larger numbers. Rows of other orders are never
    ''' read.
    ''' </summary>
    Public Function CalcolaDataInizioProdEffettiva(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Integer

        Try
            Dim Data As Integer
            Dim SQL As String
            Dim DBdataCmd As Odbc.OdbcCommand
            Dim Temp As Object
            Data = 0

            ' MIN over no matching rows still returns one row holding NULL, which the DBNull check
            ' below turns into 0.
            SQL = "SELECT MIN(DATAORAINIZIO) FROM dt_ordprz_ril WHERE CHIAVEORDINE=" & ChiaveOrdine

            DBdataCmd = Nothing
            ' A command bound to a connection with an open transaction must also be given that
            ' transaction, so both constructors are needed.
            If DBdataTran Is Nothing Then
                DBdataCmd = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                DBdataCmd = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' ExecuteScalar gives Nothing when no row comes back and DBNull.Value when the
            ' aggregate is NULL. Both cases leave Data at 0.
            Temp = DBdataCmd.ExecuteScalar()
            If Temp IsNot Nothing Then
                If Temp IsNot DBNull.Value Then
                    ' The value is converted to text, parsed as a date and reformatted, so the
                    ' time of day is dropped and only year, month and day remain. A value that
                    ' does not parse throws and the method returns 0.
                    Data = CType(DateTime.Parse(CType(Temp, String)).ToString("yyyyMMdd"), Integer)
                End If
            End If
            Return Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaDataInizioProdEffettiva = 0
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as CalcolaDataInizioProdEffettiva, around the overload that takes
    ''' the latest start time.
    ''' </summary>
    Public Function CalcolaDataFineProdEffettiva(ByVal ChiaveOrdine As Integer) As Integer
        Dim Data As Integer

        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Data = CalcolaDataFineProdEffettiva(DBdata, DBdataTran, ChiaveOrdine)
            DBdata.Close()

            CalcolaDataFineProdEffettiva = Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaDataFineProdEffettiva = 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function CalcolaDataFineProdEffettiva(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer) As Integer

        Try
            Return CalcolaDataFineProdEffettiva(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaDataFineProdEffettiva = 0
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the start-date overload but takes MAX of DATAORAINIZIO. The end day is therefore the
    ''' day of the latest recorded start, in the same yyyyMMdd form, and 0 when nothing is found.
    ''' </summary>
    Public Function CalcolaDataFineProdEffettiva(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Integer

        Try
            Dim Data As Integer
            Dim SQL As String
            Dim DBdataCmd As Odbc.OdbcCommand
            Dim Temp As Object
            Data = 0

            SQL = "SELECT MAX(DATAORAINIZIO) FROM dt_ordprz_ril WHERE CHIAVEORDINE=" & ChiaveOrdine

            DBdataCmd = Nothing
            If DBdataTran Is Nothing Then
                DBdataCmd = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                DBdataCmd = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Temp = DBdataCmd.ExecuteScalar()
            If Temp IsNot Nothing Then
                If Temp IsNot DBNull.Value Then
                    Data = CType(DateTime.Parse(CType(Temp, String)).ToString("yyyyMMdd"), Integer)
                End If
            End If
            Return Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaDataFineProdEffettiva = 0
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that turns a False from the inner overload into an exception, so a plant held by
    ''' another session rolls back and returns False.
    ''' </summary>
    Public Function BloccaRecordImpiantoProduzione(ByVal Impianto As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' RecordLock is passed through ByRef, so after this call it holds the lock that was
            ' found or the one just created.
            Dim Risultato As Boolean = BloccaRecordImpiantoProduzione(DBdata, DBdataTran, Impianto, RecordLock)

            If Risultato = False Then Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_BloccaRecordImpiantoProduzione")

            DBdataTran.Commit()
            DBdata.Close()
            Return Risultato

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecordImpiantoProduzione = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The lock is the existence of a dt_impianti_blks row for the plant. This overload inserts
    ''' that row when none exists, returns True when the current session already holds it, and
    ''' returns False when another session does.
    ''' </summary>
    Public Function BloccaRecordImpiantoProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Impianto As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock) As Boolean
        Try
            Dim Collwhere As StringCollection
            Dim DBDataCmd As OdbcCommand
            Dim SQL As String
            Dim Result As Integer

            ' -------------------------------------------------------
            ' Preventivo se il record è inuse
            ' -------------------------------------------------------
            Collwhere = New StringCollection
            ' The plant code appears both in this filter and in the inserted row, each passed
            ' through Utility.ValidateString, so the existence check and the insert use the same
            ' value.
            Collwhere.Add("IMPIANTO='" & Utility.ValidateString(Impianto, MatchType.AnyLetter) & "'")
            ' This check and the insert below share the caller's transaction, so the row is
            ' written only after this read has found no lock.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Collwhere, "dt_impianti_blks")
            If RecordLock.isLock = True Then
                ' A lock held by the same session falls through to return True without inserting a
                ' second row.
                If RecordLock.UserCode <> Login.SessionID Then Return False
            Else

                ' The row records session, application, user, company and the current timestamp.
                ' INUSE is set to 1 and STATO is left empty.
                SQL = "INSERT INTO dt_impianti_blks (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,IMPIANTO)"
                SQL = SQL & " VALUES(1,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
                SQL = SQL & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
                SQL = SQL & "'" & Login.Azienda & "','',"
                SQL = SQL & "'" & Utility.ValidateString(Impianto, MatchType.AnyLetter) & "')"

                DBDataCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
                Result = DBDataCmd.ExecuteNonQuery()

                ' Exactly one inserted row is expected. Any other count is raised as an error and
                ' ends in False.
                If Result <> 1 Then
                    Throw New Exception(Utility.TranslateKey("Errore", Login.Lingua, FnTraduzioni) & ": er_BloccaRecordImpiantoProduzione")
                End If
                'ritorno la recordlock
                RecordLock = New TelnoVan.TelnoVan.RecordLock() With {.isLock = True, .ApplicationCode = Login.ApplicazioneDelTab, .UserCode = Login.SessionID, .result = TelnoVan.TelnoVan.stResult.OK}
            End If

            ' Reached both when a new lock was inserted and when this session already held the
            ' plant.
            BloccaRecordImpiantoProduzione = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecordImpiantoProduzione = False
        End Try
    End Function


End Class
