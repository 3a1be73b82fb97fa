' Reads and writes conversation headers in dt_reclami_note_head and the notes in dt_reclami_note
' that point to a header through KTESTATA, all keyed by CHIAVERECLAMO. Most operations come in
' overload sets. One overload opens its own connection from Login.DBAziendaString, opens a
' transaction when it writes, and commits or rolls back. Another takes an open connection and
' transaction and does the work, so callers can chain several steps in one transaction. Note rows
' go through a FunzioniCommenti instance, while header SQL is built here; when UsaDittaNuovo is
' set, most filters built here also require DITTA to be null, empty or Login.Azienda. Failures are
' logged with Utility.LogRecord and reported as -1, False or Nothing instead of being rethrown.
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports System.Web
Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports Ionic.Zip
Imports TelnoVan.DataExchange
Imports System.Drawing.Printing


Partial Public Class FunzioniReclami


    ''' <summary>
    ''' Inserts one header for ObjReclamo inside the caller's transaction and returns its key, 0 if
    ''' the key read back is empty, or -1 on any failure; committing or rolling back is left to the
    ''' caller.
    ''' </summary>
    Public Function InserisciTestataCommenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjReclamo As Reclamo, Oggetto As String, UtentiCoinvolti As String, TipoConversazione As TipologiaConversazione, IsInserimentoReclamo As Boolean) As Integer
        Try
            '------------------
            ' RIEMPIMENTO UTENTI COINVOLTI
            '------------------
            Dim UtentiDaUtilizzare As String = ""
            ' When the record is being created, the comma-separated UtentiCoinvolti is filtered
            ' against the users enabled for GestioneReclami in the record's DittaOrigine and
            ' deduplicated; otherwise it is stored as passed. Example: input "a,b,a,x" with
            ' enabled "a,b,c" gives "a,b": a and b are added, the second a is already present and
            ' x is not enabled.
            If IsInserimentoReclamo Then
                Dim objPW As New FunzioniPegasoWeb(Login)
                Dim ListaUtentByApp As String = objPW.RecuperaListaUtentiAbilitatiAApplicazione("GestioneReclami", ObjReclamo.DittaOrigine)
                For Each UtenteDaAggiungere As String In UtentiCoinvolti.Split(","c)
                    ' Both lists are wrapped in commas so IndexOf matches whole names only, for
                    ' example ",ab," does not contain ",a,".
                    If ("," & ListaUtentByApp & ",").IndexOf("," & UtenteDaAggiungere & ",") <> -1 _
                        AndAlso ("," & UtentiDaUtilizzare & ",").IndexOf("," & UtenteDaAggiungere & ",") = -1 Then
                        UtentiDaUtilizzare &= UtenteDaAggiungere & ","
                    End If
                Next
                ' Each accepted name is appended with a trailing comma, which is removed here; if
                ' no user qualified, the value stays empty.
                If (UtentiDaUtilizzare & "").Trim.EndsWith(",") Then
                    UtentiDaUtilizzare = (UtentiDaUtilizzare & "").Trim.TrimEnd(","c)
                End If
            Else
                UtentiDaUtilizzare = UtentiCoinvolti
            End If
            '------------------
            ' Inserimento testata
            '------------------
            Dim Testo As String = "INSERT INTO dt_reclami_note_head "
            Testo &= "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            Testo &= " CHIAVERECLAMO,OGGETTO,UTENTICOINVOLTI,DATACREAZIONE,UTENTECREAZIONE,DATAULTMOD,TIPOCONV,DITTAORIGINE)"
            ' INUSE starts at 0 and USERINUSE receives the session ID, which the key lookup below
            ' relies on to find this row.
            Testo &= " VALUES(0,'" & Login.SessionID & "','',"
            Testo &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Testo &= "'',"
            ' DITTA is filled only when UsaDittaNuovo is set, while DITTAORIGINE always receives
            ' Login.Azienda.
            If UsaDittaNuovo Then
                Testo &= "'" & Login.Azienda & "',"
            Else
                Testo &= "'',"
            End If
            ' The key and TipoConversazione are concatenated unquoted as numbers, while Oggetto
            ' and the user list pass through Utility.ValidateString before being quoted.
            Testo &= ObjReclamo.Chiave & ","
            Testo &= "'" & Utility.ValidateString(Oggetto, MatchType.GeneralText) & "',"
            Testo &= "'" & Utility.ValidateString(UtentiDaUtilizzare, MatchType.GeneralText) & "',"
            Testo &= "CURRENT_TIMESTAMP,"
            Testo &= "'" & Login.Utente & "',"
            Testo &= "CURRENT_TIMESTAMP,"
            Testo &= TipoConversazione & ","
            Testo &= "'" & Login.Azienda & "')"

            Dim objcmd As New OdbcCommand(Testo, DBdata, DBdataTran)
            ' Any count other than exactly one inserted row is treated as failure and ends in the
            ' -1 return.
            If objcmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciTestataCommenti")

            Dim KTestata = 0
            ' The new key is read back as the highest CHIAVE among rows carrying this session ID;
            ' the query runs in the same transaction so the uncommitted row is visible.
            Testo = "SELECT MAX(CHIAVE) FROM dt_reclami_note_head WHERE USERINUSE='" & Login.SessionID & "'"
            objcmd = New OdbcCommand(Testo, DBdata, DBdataTran)
            Dim DatoLetto As String = objcmd.ExecuteScalar & ""
            ' A null or empty result leaves KTestata at 0, which callers must also treat as no
            ' key.
            If DatoLetto <> "" Then KTestata = Integer.Parse(DatoLetto)
            Return KTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, delegates to the transactional overload and
    ''' commits only when it returns True; a False result or any exception rolls back and returns
    ''' False.
    ''' </summary>
    Public Function ModificaTestataCommento(ChiaveTestata As String, Oggetto As String, UtentiCoinvolti As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If ModificaTestataCommento(DBdata, DBdataTran, ChiaveTestata, Oggetto, UtentiCoinvolti) = False Then
                Throw New Exception("er_ModificaTestataCommento")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on both paths, so the connection is closed even when an exception skipped the
            ' explicit Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites OGGETTO and UTENTICOINVOLTI of one header and stamps PWDATA, PWUTENTE and
    ''' PWPROGRAMMA, leaving DATAULTMOD unchanged. A non-numeric ChiaveTestata makes Long.Parse
    ''' throw, which is caught and gives False.
    ''' </summary>
    Public Function ModificaTestataCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTestata As String, Oggetto As String, UtentiCoinvolti As String) As Boolean
        Try
            Dim Testo As String = "UPDATE dt_reclami_note_head SET"
            Testo &= " PWDATA=CURRENT_TIMESTAMP,"
            Testo &= " PWUTENTE='" & Login.Utente & "',"
            Testo &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Appending "" turns a Nothing argument into an empty string before validation.
            Testo &= " OGGETTO='" & Utility.ValidateString((Oggetto & ""), MatchType.GeneralText) & "',"
            Testo &= " UTENTICOINVOLTI='" & Utility.ValidateString((UtentiCoinvolti & ""), MatchType.GeneralText) & "'"
            Testo &= " WHERE CHIAVE = " & Long.Parse(ChiaveTestata)
            If UsaDittaNuovo Then
                Testo &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim objCmd As New OdbcCommand(Testo, DBdata, DBdataTran)
            ' Both cases fail the update: zero matched rows (wrong key or a DITTA mismatch) and
            ' more than one updated row.
            If objCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_modificaallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Called when a record's type changes from CodTipologiaOld to CodTipologiaNew. It loads both
    ''' TipologiaReclamo rows, finds the header of the Principale conversation and rewrites that
    ''' header's involved-users list, all inside the caller's transaction.
    ''' </summary>
    Private Function ModificaTestataCommentiCambioTipologia(ByRef Dbdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjReclamo As Reclamo, CodTipologiaOld As Integer, CodTipologiaNew As Integer) As Boolean
        Try
            Dim tipoReclamoOld As TipologiaReclamo = RecuperaTipologiaReclamo(Dbdata, DBDataTran, CodTipologiaOld, False)
            ' A Chiave of 0 or less from RecuperaTipologiaReclamo is taken as not found.
            If tipoReclamoOld.Chiave <= 0 Then Throw New Exception("er_RecuperaTIpoReclamo_" & CodTipologiaOld)
            Dim tipoReclamoNew As TipologiaReclamo = RecuperaTipologiaReclamo(Dbdata, DBDataTran, CodTipologiaNew, False)
            If tipoReclamoNew.Chiave <= 0 Then Throw New Exception("er_RecuperaTIpoReclamo_" & CodTipologiaNew)
            ' Lettura testata commenti base (Quella relativa alla conversazione principale)
            Dim testataBase As TestataCommento = CType(RecuperaTestateCommenti(Dbdata, DBDataTran, ObjReclamo.Chiave, "", TipologiaConversazione.Principale)(0), TestataCommento)
            ' Only the first header returned for the Principale conversation is used. An empty
            ' result throws on the index and a key of 0 or less is rejected, and both end in
            ' False.
            If testataBase.Chiave <= 0 Then Throw New Exception("er_RecuperaTestateCommentiBase_Kreclamo_" & ObjReclamo.Chiave)
            '------
            ' Rimozione degli utenti che erano coinvolti in notificazione dalla tipologia del reclamo precedente
            ' e inserimento degli utenti del nuovo tipo reclamo.
            ' L'utente collegato (commentatore) deve essere sempre abilitato alla ricezione dei commenti
            Dim nuoviUtentiCoinvolti = (testataBase.UtentiCoinvolti & "").Trim.Split(","c).Except((tipoReclamoOld.UserNotificaComm & "," & tipoReclamoOld.UserNotificaQual & "," & tipoReclamoOld.UserNotificaMaga & "," & tipoReclamoOld.UserNotificaAmmi & "," & tipoReclamoOld.UserNotificaClose).Split(","c)) _
                .Union((Login.Utente & "," & tipoReclamoNew.UserNotificaComm & "," & tipoReclamoNew.UserNotificaQual & "," & tipoReclamoNew.UserNotificaMaga & "," & tipoReclamoNew.UserNotificaAmmi & "," & tipoReclamoNew.UserNotificaClose).Split(","c)) _
                .WhereNotEmpty()
            ' Aggiornamento testata comunicazione
            If ModificaTestataCommento(Dbdata, DBDataTran,
                                       testataBase.Chiave, testataBase.Oggetto, String.Join(",", nuoviUtentiCoinvolti)) = False Then
                ' The list written above is the current users minus the five notification lists of
                ' the old type, united with the logged user and the five lists of the new type,
                ' then passed through WhereNotEmpty. Except and Union also drop duplicates.
                ' Example: current "a,b,c", old lists holding only "b", new lists holding only
                ' "d", logged user "a": Except leaves a,c and Union adds d, giving a,c,d.
                Throw New Exception("er_ModificaTestataCommento_" & testataBase.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns the transactional overload's result for
    ''' KReclamo, or Nothing on failure.
    ''' </summary>
    Public Function RecuperaCommenti(KReclamo As Integer,
                                     Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox,
                                     Optional NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte,
                                     Optional ChiaveTestata As Integer = 0) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ArrayNote As ArrayList = RecuperaCommenti(DBdata, Nothing, KReclamo, ModalitaRestituzione, NoteDaRecuperare, ChiaveTestata)
            DBdata.Close()
            Return ArrayNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Entry point for a connection the caller already opened, with no transaction.
    ''' </summary>
    Public Function RecuperaCommenti(ByRef DBdata As OdbcConnection,
                                     KReclamo As Integer,
                                     Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox,
                                     Optional NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte,
                                     Optional ChiaveTestata As Integer = 0) As ArrayList
        Try
            Return RecuperaCommenti(DBdata, Nothing, KReclamo, ModalitaRestituzione, NoteDaRecuperare, ChiaveTestata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE conditions and the field list, then lets FunzioniCommenti.PrelevaNote read
    ''' dt_reclami_note in the ModalitaRestituzione format, passing DATACREAZIONE as its last
    ''' argument.
    ''' </summary>
    Public Function RecuperaCommenti(ByRef DBdata As OdbcConnection,
                                     ByRef DBdataTran As OdbcTransaction,
                                     KReclamo As Integer,
                                     Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox,
                                     Optional NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte,
                                     Optional ChiaveTestata As Integer = 0) As ArrayList
        Try
            Dim objPW As New FunzioniCommenti(Login)
            ' 
            Dim Condizioni As New Specialized.StringCollection
            ' Here KReclamo is compared as quoted text after ValidateString; the date query below
            ' compares CHIAVERECLAMO as an unquoted number.
            Condizioni.Add("CHIAVERECLAMO='" & Utility.ValidateString(KReclamo & "", MatchType.GeneralText) & "'")
            If UsaDittaNuovo Then Condizioni.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            ' Normali excludes Check notes. Commerciali keeps only Check notes, and only those of
            ' ChiaveTestata when it is above 0. Tutte, or any other value, adds no type filter, so
            ' ChiaveTestata is ignored outside Commerciali.
            Select Case NoteDaRecuperare
                Case FunzioniCommenti.NoteDaRecuperare.Normali
                    Condizioni.Add("TIPONOTA<>" & FunzioniCommenti.TipoNota.Check)
                Case FunzioniCommenti.NoteDaRecuperare.Commerciali
                    Condizioni.Add("TIPONOTA=" & FunzioniCommenti.TipoNota.Check)
                    If ChiaveTestata > 0 Then
                        Condizioni.Add("KTESTATA=" & ChiaveTestata)
                    End If
            End Select

            ' CHIAVE is requested here, while the single-note read below omits it because it
            ' filters on that key.
            Dim Campi As New Specialized.StringCollection From {"CHIAVE", "DATACREAZIONE", "UTENTECREAZIONE", "TIPONOTA", "KTESTATA"}
            Dim ArrayNote As ArrayList = objPW.PrelevaNote(DBdata, DBdataTran, "dt_reclami_note", ModalitaRestituzione, Condizioni, Campi,
                                                           UsaDittaNuovo, "", "DATACREAZIONE")
            Return ArrayNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns the transactional overload's result, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function RecuperaCommento(ChiaveCommento As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ArrayNote As ArrayList = RecuperaCommento(DBdata, Nothing, ChiaveCommento)
            DBdata.Close()
            Return ArrayNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaCommento(ByRef DBdata As OdbcConnection, ChiaveCommento As Integer) As ArrayList
        Try
            Return RecuperaCommento(DBdata, Nothing, ChiaveCommento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one note by key, always in TextBox format, with the same optional DITTA condition and
    ''' an empty last argument to PrelevaNote.
    ''' </summary>
    Public Function RecuperaCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCommento As Integer) As ArrayList
        Try
            Dim objPW As New FunzioniCommenti(Login)
            ' 
            Dim Condizioni As New Specialized.StringCollection From {
                "CHIAVE=" & ChiaveCommento
            }
            If UsaDittaNuovo Then Condizioni.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            Dim Campi As New Specialized.StringCollection From {
                "DATACREAZIONE", "UTENTECREAZIONE", "TIPONOTA", "KTESTATA"
            }
            Dim ArrayNote As ArrayList = objPW.PrelevaNote(DBdata, DBdataTran, "dt_reclami_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Condizioni, Campi,
                                                           UsaDittaNuovo, "", "")
            Return ArrayNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest DATACREAZIONE among the record's notes. When there are none, or on
    ''' failure, it returns Nothing, which for DateTime is DateTime.MinValue, so both cases give the
    ''' same value.
    ''' </summary>
    Public Function RecuperadataUltCreazCommentoDaKReclamo(Kreclamo As Integer) As DateTime
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DataUltCreazioneComm As Date = RecuperadataUltCreazCommentoDaKReclamo(DBdata, Nothing, Kreclamo)
            DBdata.Close()
            Return DataUltCreazioneComm
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperadataUltCreazCommentoDaKReclamo(ByRef DBdata As OdbcConnection, Kreclamo As Integer) As DateTime
        Try
            Return RecuperadataUltCreazCommentoDaKReclamo(DBdata, Nothing, Kreclamo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperadataUltCreazCommentoDaKReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Kreclamo As Integer) As DateTime
        Try
            Dim DataUltCreazioneComm As Date = Nothing
            Dim Testo As String = "SELECT MAX(DATACREAZIONE) from dt_reclami_note WHERE CHIAVERECLAMO=" & Kreclamo
            If UsaDittaNuovo Then
                Testo &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If
            Dim objcmd As New OdbcCommand(Testo, DBdata, DBdataTran)
            Dim DatoLetto = objcmd.ExecuteScalar()
            ' MAX over no rows yields DBNull, which is mapped here to DateTime.MinValue.
            If DatoLetto IsNot Nothing AndAlso DatoLetto IsNot DBNull.Value Then
                DataUltCreazioneComm = CDate(DatoLetto)
            Else
                DataUltCreazioneComm = Nothing
            End If
            Return DataUltCreazioneComm
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a note in its own transaction and returns the new key; a key of 0 or less, or any
    ''' exception, rolls back and returns -1.
    ''' </summary>
    Public Function InserisciCommento(KReclamo As Integer, Commento As String, TipoNota As FunzioniCommenti.TipoNota, KTestataConversazione As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim KCommento As Integer = InserisciCommento(DBdata, DBdataTran, KReclamo, Commento, TipoNota, KTestataConversazione)
            If KCommento <= 0 Then Throw New Exception("er_InserisciCommento")

            DBdataTran.Commit()
            DBdata.Close()
            Return KCommento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts the note, refreshes DATAULTMOD on its header, then records the user's access to the
    ''' conversation. All three steps share the caller's transaction, so a failure in a later step
    ''' undoes the note once the caller rolls back.
    ''' </summary>
    Public Function InserisciCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KReclamo As Integer, Commento As String, TipoNota As FunzioniCommenti.TipoNota, KTestataConversazione As Integer) As Integer
        Try
            Dim objPW As New FunzioniCommenti(Login)
            ' Scrittura della commento nuovo commento
            Dim CampiChiave As New Hashtable From {
                    {"CHIAVERECLAMO", KReclamo},
                    {"UTENTECREAZIONE", Login.Utente},
                    {"DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)},
                    {"DITTAORIGINE", Login.Azienda},
                    {"TIPONOTA", Integer.Parse(CStr(TipoNota))},
                    {"KTESTATA", KTestataConversazione}
                }
            ' DATACREAZIONE is written as invariant yyyy-MM-dd HH:mm:ss text from the
            ' application's clock, while header timestamps come from the database's
            ' CURRENT_TIMESTAMP.
            Dim KCommento As Integer = objPW.InserisciNuovoCommento(DBdata, DBdataTran, "dt_reclami_note", CampiChiave, Commento, UsaDittaNuovo, "", True, "", True)
            If KCommento <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
            ' Modifica data/ora ultima modifica testata conv.
            If KTestataConversazione > 0 Then
                ' Only notes tied to a header (KTestataConversazione above 0) refresh its
                ' DATAULTMOD. The CHIAVERECLAMO condition keeps a header of another record from
                ' being touched.
                Dim Testo As String = "UPDATE dt_reclami_note_head SET"
                Testo &= " PWDATA=CURRENT_TIMESTAMP,"
                Testo &= " PWUTENTE='" & Login.Utente & "',"
                Testo &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                Testo &= " DATAULTMOD=CURRENT_TIMESTAMP"
                Testo &= " WHERE CHIAVE=" & KTestataConversazione
                Testo &= " AND CHIAVERECLAMO=" & KReclamo
                If UsaDittaNuovo Then
                    Testo &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                End If

                Dim objCmd As New OdbcCommand(Testo, DBdata, DBdataTran)
                ' The header must match exactly one row, so a mismatched key, record or DITTA
                ' aborts the whole insert with -1.
                If objCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaCostiReclamo_" & KCommento)
            End If

            ' Aggiornamento data di ultimo accesso alla conversazione
            If AggiornaAccessoConversazione(DBdata, DBdataTran, KTestataConversazione, KReclamo) = False Then Throw New Exception("er_AggiornaAccessoConversazione_" & KReclamo & "_" & KTestataConversazione)

            ' Reached only after AggiornaAccessoConversazione has succeeded; it runs even when
            ' KTestataConversazione is 0.
            Return KCommento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Runs the edit in its own transaction, committing on True and rolling back with False on any
    ''' failure.
    ''' </summary>
    Public Function ModificaCommento(Chiave As Integer, KReclamo As Integer, Commento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If ModificaCommento(DBdata, DBdataTran, Chiave, KReclamo, Commento) = False Then
                Throw New Exception("er_ModificaCommento")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function ModificaCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, KReclamo As Integer, Commento As String) As Boolean

        Try
            Dim objPW As New FunzioniCommenti(Login)
            ' Replaces the text of note Chiave in dt_reclami_note through
            ' FunzioniCommenti.ModificaCommento, passing UsaDittaNuovo along; a False result is
            ' turned into an exception so the catch logs it.
            If objPW.ModificaCommento(DBdata, DBdataTran, "dt_reclami_note", Chiave, Commento, Nothing, True, UsaDittaNuovo) = False Then
                Throw New Exception("er_ModificaCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the note in its own transaction, committing on True and rolling back with False on
    ''' any failure.
    ''' </summary>
    Public Function EliminaCommento(ChiaveCommento As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If EliminaCommento(DBdata, DBdataTran, ChiaveCommento) = False Then
                Throw New Exception("er_EliminaCommento")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes through FunzioniCommenti.EliminaCommento with the same CHIAVE and optional DITTA
    ''' conditions used to read a single note.
    ''' </summary>
    Public Function EliminaCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCommento As Integer) As Boolean
        Try
            Dim objPW As New FunzioniCommenti(Login)
            Dim Condizioni As New Specialized.StringCollection() From {
                    "CHIAVE=" & ChiaveCommento
                }
            If UsaDittaNuovo Then Condizioni.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            If objPW.EliminaCommento(DBdata, DBdataTran, "dt_reclami_note", Condizioni) = False Then
                Throw New Exception("er_EliminaCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a ComunicazioneReclamo from the enumerator's current row, so the caller must already
    ''' have moved it onto a row with MoveNext.
    ''' </summary>
    Private Function RiempiStrutturaComunicazioneReclamo(RigheDati As IEnumerator(Of DataRow)) As ComunicazioneReclamo
        Try
            ' A DBNull or missing value in any of these columns makes its conversion throw, and
            ' the whole result becomes Nothing after logging.
            Dim objComunicazioneReclamo As New ComunicazioneReclamo With
            {
                .Chiave = CInt(RigheDati.Current("CHIAVE")),
                .KReclamo = CInt(RigheDati.Current("CHIAVERECLAMO")),
                .CorpoMail = CStr(RigheDati.Current("CORPOMAIL")),
                .Destinatario = CStr(RigheDati.Current("DESTINATARIO")),
                .DataOraInvio = CDate(RigheDati.Current("DATAORAINVIO")),
                .Tipologia = CType(CInt(RigheDati.Current("TIPOLOGIA")), Tipologia),
                .UtenteCreazione = CStr(RigheDati.Current("UTENTECREAZIONE")),
                .CC = CStr(RigheDati.Current("CC"))
            }
            Return objComunicazioneReclamo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
