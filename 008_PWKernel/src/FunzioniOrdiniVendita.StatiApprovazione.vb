' Keeps one approval-tracking row per sales order in dt_ordven_statapprov, recording who entered,
' requested approval for, approved and confirmed the order, and when. Most operations come as
' public overloads that open a connection to the current company's database from
' Login.DBAziendaString, start a transaction, call the overload that takes an open connection and
' transaction, and commit only if that returns success. Otherwise they roll back and report
' failure with -1 or False. A row is expected to be created with InserisciStatiApprovazioneOrdine
' before any ImpostaDatiUtente* call, because those updates fail when no row matches the order
' key. The file also maps order-queue rows into CodaOrdini and checks whether an order is already
' queued.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Math
Imports System.Web
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports TelnoVan.ArchiveFile
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWConvalidate
Imports Siberix.ReportWriter
Imports System.Net.Mime.MediaTypeNames
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Drawing.Imaging
Imports TelnoVan.Tracing

Partial Public Class FunzioniOrdiniVendita

#Region "Dichiarazione di variabili e costanti per il modulo"

#End Region

#Region "Funzioni di utilità"

  ''' <summary>
  ''' Returns the approval states of an order, read on the caller's connection and transaction. Only
  ''' rows whose DITTA is empty, null or the current company and whose STATO is empty or null are
  ''' considered. New rows get STATO '' from the insert below, so they match this filter.
  ''' </summary>
  Public Function PrelevaStatiApprovazioneOrdineDaKOrdine(ByRef DBdata As OdbcConnection,
                                                          ByRef DBdataTran As OdbcTransaction,
                                                          ChiaveOrdine As Integer) As StatiApprovazioneOrdine
    Try

      Dim RigheDati As IEnumerator(Of DataRow)
      Dim Tmp As StatiApprovazioneOrdine
      Dim Sql As String

      ' Starts from an empty structure, so an order with no matching row gives a blank
      ' StatiApprovazioneOrdine rather than Nothing. Callers must tell "no row" apart by its field
      ' values.
      Tmp = New StatiApprovazioneOrdine

      Sql = "SELECT * FROM dt_ordven_statapprov " &
       "WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') " &
       "AND (STATO IS NULL OR STATO='') "
      Sql &= " AND CHIAVEORDINE=" & ChiaveOrdine

      ' Utility.GetIEnumerator returns Nothing when the query cannot be run; that is turned into
      ' an exception so the caller gets Nothing.
      RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
      If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator " & Sql)

      ' Each matching row overwrites Tmp, so if several rows share the same CHIAVEORDINE the last
      ' one enumerated is returned.
      While RigheDati.MoveNext
        ' RiempiStrutturaStatiApprovazioneOrdine reads the row the enumerator currently points to,
        ' so it must be called only after a successful MoveNext.
        Tmp = RiempiStrutturaStatiApprovazioneOrdine(RigheDati)
      End While

      Return Tmp

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' Nothing here means a query or mapping error, which is distinct from the empty structure
      ' returned when no row exists.
      Return Nothing
    End Try
  End Function

#End Region

#Region "Funzioni di gestione"

  ''' <summary>
  ''' Self-contained insert: it owns the connection and transaction and returns the new CHIAVE, or
  ''' -1 on any failure after rolling back.
  ''' </summary>
  Public Function InserisciStatiApprovazioneOrdine(ChiaveOrdine As Integer) As Integer
    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      'Ottengo i dati dell'Azienda corrente
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'Inserisco i dati in un unica transazione
      DBdataTran = DBdata.BeginTransaction

      Dim NuovaChiave As Integer
      NuovaChiave = InserisciStatiApprovazioneOrdine(DBdata, DBdataTran, ChiaveOrdine)
      ' The inner call returns 0 when the key could not be read back and -1 on error, so both are
      ' treated as failure and trigger the rollback.
      If NuovaChiave <= 0 Then Throw New Exception("er_InserisciStatiApprovazioneOrdine_" & ChiaveOrdine)

      ' The insert and the key read-back run in one transaction, so nothing is written unless both
      ' succeed.
      DBdataTran.Commit()
      DBdata.Close()

      Return NuovaChiave
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return -1
    Finally
      ' Closes the connection on every error path. On success it has already been closed after
      ' Commit, so this check avoids closing it twice.
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Overload for callers that already hold a connection and transaction. It never commits or rolls
  ''' back; that stays with the caller.
  ''' </summary>
  Public Function InserisciStatiApprovazioneOrdine(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ChiaveOrdine As Integer) _
    As Integer

    Try
      Return InserisciStatiApprovazioneOrdine_Dati(DBdata, DBdataTran, ChiaveOrdine)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Inserts the row and returns its new CHIAVE, 0 if the key could not be read back, or -1 on
  ''' error. Login.validLicense is checked first, so an invalid license writes nothing.
  ''' </summary>
  Private Function InserisciStatiApprovazioneOrdine_Dati(ByRef DBdata As OdbcConnection,
                                                         ByRef DBdataTran As OdbcTransaction,
                                                         ChiaveOrdine As Integer) _
    As Integer
    Dim Sql As String
    Dim NuovaChiave As Integer

    Try
      'Lo utilizzo per controllare la licenza.
      If Not Login.validLicense Then Throw New Exception("er_validLicence")

      ' All four approval stages start empty. Only entry user and time are filled, with the
      ' current user and database time.
      Sql = "INSERT INTO dt_ordven_statapprov" &
            "(INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE," &
            "USRIMMISSIONE,DTIMMISSIONE," &
            "USRRICHAPPROV,DTRICHAPPROV," &
            "USRAPPROVV,DTAPPROVV," &
            "USRCONFERMA,DTCONFERMA)"
      ' USERINUSE is set to the session ID, and the read-back query below relies on it to find the
      ' row this session just wrote.
      Sql &= " VALUES(0,'','" & Login.SessionID & "',"
      Sql &= "'" & Utility.ValidateString(Login.Utente & "") & "',"	'UTENTE
      Sql &= "CURRENT_TIMESTAMP,"	'DATA
      Sql &= "'" & Utility.ValidateString(Login.ApplicazioneDelTab & "") & "',"	'PROGRAMMA
      Sql &= "'" & Utility.ValidateString(Login.Azienda & "") & "','',"	'DITTA
      ' The key is computed inside the INSERT as the table's highest CHIAVE plus one, or 1 when
      ' the table is empty. For example, with an existing maximum of 41 the new row gets 42.
      Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_statapprov AS NEWK),"	'Chiave
      Sql &= ChiaveOrdine & ","

      Sql &= "'" & Utility.ValidateString(Login.Utente) & "'," 'UTENTE IMMISSIONE
      Sql &= "CURRENT_TIMESTAMP,"	'DATA IMMISSIONE
      ' Each unstarted stage stores an empty user string with a NULL date.
      Sql &= "'',NULL," 'UTENTE RICHIESTA APPROVAZIONE - DATA RICHIESTA APPROVAZIONE
      Sql &= "'',NULL," 'UTENTE APPROVAZIONE - DATA APPROVAZIONE
      Sql &= "'',NULL)" 'UTENTE CONFERMA APPROVAZIONE - DATA CONFERMA APPROVAZIONE

      Dim DBCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)

      If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_InserisciStatiApprovazioneOrdine_Dati")

      NuovaChiave = 0
      ' Reads back the highest CHIAVE written under this session ID within the same transaction.
      ' Because keys only grow, this is the row just inserted.
      Sql = "SELECT MAX(CHIAVE) FROM dt_ordven_statapprov WHERE USERINUSE='" & Login.SessionID & "'"
      DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
      Dim tmp As String
      ' Appending "" turns a DBNull or Nothing scalar into an empty string, which leaves
      ' NuovaChiave at 0 instead of failing in Integer.Parse.
      tmp = DBCommand.ExecuteScalar() & ""
      If tmp <> "" Then NuovaChiave = Integer.Parse(tmp)

      Return NuovaChiave
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Records the entry user and time for an order in its own transaction, with commit, rollback and
  ''' close handled as in the insert wrapper.
  ''' </summary>
  Public Function ImpostaDatiUtenteImmissione(ChiaveOrdine As Integer) As Boolean
    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      'Ottengo i dati dell'Azienda corrente
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'Inserisco i dati in un unica transazione
      DBdataTran = DBdata.BeginTransaction

      If Not ImpostaDatiUtenteImmissione(DBdata, DBdataTran, ChiaveOrdine) _
          Then Throw New Exception("er_ImpostaDatiUtenteImmissione_" & ChiaveOrdine)

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Uses the logged-in user and the local clock as entry data. The explicit overload below lets
  ''' callers supply other values.
  ''' </summary>
  Public Function ImpostaDatiUtenteImmissione(ByRef DBdata As OdbcConnection,
                                              ByRef DBDataTran As OdbcTransaction,
                                              ChiaveOrdine As Integer) As Boolean

    Try
      Return ImpostaDatiUtenteImmissione(DBdata, DBDataTran, ChiaveOrdine,
                                         Login.Utente, DateTime.Now)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Updates the entry stage of the order's approval row and refreshes the PWUTENTE, PWDATA and
  ''' PWPROGRAMMA audit columns. Failures are logged and reported as False without raising.
  ''' </summary>
  Public Function ImpostaDatiUtenteImmissione(ByRef DBdata As OdbcConnection,
                                                    ByRef DBDataTran As OdbcTransaction,
                                                    ChiaveOrdine As Integer,
                                                    UtenteImmissione As String,
                                                    DataImmissione As DateTime) _
   As Boolean
    Dim Sql As String

    Try
      If Not Login.validLicense Then Throw New Exception("er_validLicence")

      Sql = "UPDATE dt_ordven_statapprov"
      Sql &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "") & "',"
      Sql &= " PWDATA=CURRENT_TIMESTAMP,"
      Sql &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "") & "',"

      Sql &= " USRIMMISSIONE='" & Utility.ValidateString(UtenteImmissione & "") & "',"
      ' A DataImmissione equal to Nothing (DateTime's default value) is written as SQL NULL, so
      ' passing Nothing clears the entry date. Any other value goes through
      ' Utility.SQL_InsDateTime.
      Sql &= " DTIMMISSIONE= " & If(DataImmissione = Nothing, "NULL", Utility.SQL_InsDateTime(DataImmissione))

      ' Filters on CHIAVEORDINE, not CHIAVE, so every approval row of that order is updated.
      Sql &= " WHERE CHIAVEORDINE=" & ChiaveOrdine

      Dim DBCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBDataTran)
      ' Zero affected rows means the order has no approval row yet, and that is treated as
      ' failure, so the wrappers roll back.
      If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ImpostaDatiUtenteDataRichiestaApprovazione")

      Return True
    Catch ex As Exception
      'Scrive su LOG ma non blocca l'elaborazione
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Transactional wrapper for the approval-request stage; it follows the same pattern as the
  ''' entry-stage wrapper.
  ''' </summary>
  Public Function ImpostaDatiUtenteRichiestaApprovazione(ChiaveOrdine As Integer) As Boolean
    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      'Ottengo i dati dell'Azienda corrente
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'Inserisco i dati in un unica transazione
      DBdataTran = DBdata.BeginTransaction

      If Not ImpostaDatiUtenteRichiestaApprovazione(DBdata, DBdataTran, ChiaveOrdine) _
          Then Throw New Exception("er_ImpostaDatiUtenteDataRichiestaApprovazione_" & ChiaveOrdine)

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Fills the approval request with the logged-in user and the current local time.
  ''' </summary>
  Public Function ImpostaDatiUtenteRichiestaApprovazione(ByRef DBdata As OdbcConnection,
                                                         ByRef DBDataTran As OdbcTransaction,
                                                         ChiaveOrdine As Integer) As Boolean

    Try
      Return ImpostaDatiUtenteRichiestaApprovazione(DBdata, DBDataTran, ChiaveOrdine,
                                                    Login.Utente, DateTime.Now)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Sets USRRICHAPPROV and DTRICHAPPROV on all rows of the order. A DataRichiesta of Nothing
  ''' stores NULL, and an order with no row yields False.
  ''' </summary>
  Public Function ImpostaDatiUtenteRichiestaApprovazione(ByRef DBdata As OdbcConnection,
                                                         ByRef DBDataTran As OdbcTransaction,
                                                         ChiaveOrdine As Integer,
                                                         UtenteRichiesta As String,
                                                         DataRichiesta As DateTime) _
    As Boolean
    Dim Sql As String

    Try
      If Not Login.validLicense Then Throw New Exception("er_validLicence")

      Sql = "UPDATE dt_ordven_statapprov"
      Sql &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "") & "',"
      Sql &= " PWDATA=CURRENT_TIMESTAMP,"
      Sql &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "") & "',"

      Sql &= " USRRICHAPPROV='" & Utility.ValidateString(UtenteRichiesta & "") & "',"
      Sql &= " DTRICHAPPROV= " & If(DataRichiesta = Nothing, "NULL", Utility.SQL_InsDateTime(DataRichiesta))

      Sql &= " WHERE CHIAVEORDINE=" & ChiaveOrdine

      Dim DBCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBDataTran)
      If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ImpostaDatiUtenteDataRichiestaApprovazione")

      Return True
    Catch ex As Exception
      'Scrive su LOG ma non blocca l'elaborazione
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Transactional wrapper for the approval stage; it follows the same pattern as the other stage
  ''' wrappers.
  ''' </summary>
  Public Function ImpostaDatiUtenteApprovazione(ChiaveOrdine As Integer) As Boolean
    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      'Ottengo i dati dell'Azienda corrente
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'Inserisco i dati in un unica transazione
      DBdataTran = DBdata.BeginTransaction

      If Not ImpostaDatiUtenteApprovazione(DBdata, DBdataTran, ChiaveOrdine) _
          Then Throw New Exception("er_ImpostaDatiUtenteApprovazione_" & ChiaveOrdine)

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Fills the approval with the logged-in user and the current local time.
  ''' </summary>
  Public Function ImpostaDatiUtenteApprovazione(ByRef DBdata As OdbcConnection,
                                                ByRef DBDataTran As OdbcTransaction,
                                                ChiaveOrdine As Integer) As Boolean

    Try
      Return ImpostaDatiUtenteApprovazione(DBdata, DBDataTran, ChiaveOrdine,
                                           Login.Utente, DateTime.Now)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Sets USRAPPROVV and DTAPPROVV on all rows of the order. A DataApprovazione of Nothing stores
  ''' NULL, and zero updated rows returns False.
  ''' </summary>
  Public Function ImpostaDatiUtenteApprovazione(ByRef DBdata As OdbcConnection,
                                                    ByRef DBDataTran As OdbcTransaction,
                                                    ChiaveOrdine As Integer,
                                                    UtenteApprovazione As String,
                                                    DataApprovazione As DateTime) _
   As Boolean
    Dim Sql As String

    Try
      If Not Login.validLicense Then Throw New Exception("er_validLicence")

      Sql = "UPDATE dt_ordven_statapprov"
      Sql &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "") & "',"
      Sql &= " PWDATA=CURRENT_TIMESTAMP,"
      Sql &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "") & "',"

      Sql &= " USRAPPROVV='" & Utility.ValidateString(UtenteApprovazione & "") & "',"
      Sql &= " DTAPPROVV= " & If(DataApprovazione = Nothing, "NULL", Utility.SQL_InsDateTime(DataApprovazione))

      Sql &= " WHERE CHIAVEORDINE=" & ChiaveOrdine

      Dim DBCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBDataTran)
      If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ImpostaDatiUtenteApprovazione")

      Return True
    Catch ex As Exception
      'Scrive su LOG ma non blocca l'elaborazione
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Transactional wrapper for the confirmation stage, the last of the four recorded stages.
  ''' </summary>
  Public Function ImpostaDatiUtenteConferma(ChiaveOrdine As Integer) As Boolean
    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      'Ottengo i dati dell'Azienda corrente
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'Inserisco i dati in un unica transazione
      DBdataTran = DBdata.BeginTransaction

      If Not ImpostaDatiUtenteConferma(DBdata, DBdataTran, ChiaveOrdine) _
          Then Throw New Exception("er_ImpostaDatiUtenteConferma_" & ChiaveOrdine)

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Fills the confirmation with the logged-in user and the current local time.
  ''' </summary>
  Public Function ImpostaDatiUtenteConferma(ByRef DBdata As OdbcConnection,
                                            ByRef DBDataTran As OdbcTransaction,
                                            ChiaveOrdine As Integer) As Boolean

    Try
      Return ImpostaDatiUtenteConferma(DBdata, DBDataTran, ChiaveOrdine,
                                       Login.Utente, DateTime.Now)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Sets USRCONFERMA and DTCONFERMA on all rows of the order. A DataConferma of Nothing stores
  ''' NULL, and zero updated rows returns False.
  ''' </summary>
  Public Function ImpostaDatiUtenteConferma(ByRef DBdata As OdbcConnection,
                                                    ByRef DBDataTran As OdbcTransaction,
                                                    ChiaveOrdine As Integer,
                                                    UtenteConferma As String,
                                                    DataConferma As DateTime) _
   As Boolean
    Dim Sql As String

    Try
      If Not Login.validLicense Then Throw New Exception("er_validLicence")

      Sql = "UPDATE dt_ordven_statapprov"
      Sql &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "") & "',"
      Sql &= " PWDATA=CURRENT_TIMESTAMP,"
      Sql &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "") & "',"

      Sql &= " USRCONFERMA='" & Utility.ValidateString(UtenteConferma & "") & "',"
      Sql &= " DTCONFERMA= " & If(DataConferma = Nothing, "NULL", Utility.SQL_InsDateTime(DataConferma))

      Sql &= " WHERE CHIAVEORDINE=" & ChiaveOrdine

      Dim DBCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBDataTran)
      If DBCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ImpostaDatiUtenteConferma")

      Return True
    Catch ex As Exception
      'Scrive su LOG ma non blocca l'elaborazione
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes a single approval row by its own CHIAVE in a dedicated transaction.
  ''' </summary>
  Public Function EliminaStatiApprovazioneOrdine(Chiave As Integer) As Boolean

    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      'Ottengo i dati dell'Azienda corrente
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'Inserisco i dati in un unica transazione
      DBdataTran = DBdata.BeginTransaction

      If Not EliminaStatiApprovazioneOrdine(DBdata, DBdataTran, Chiave) _
      Then Throw New Exception("er_EliminaStatiApprovazioneOrdine_" & Chiave)

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Deletes by the row key CHIAVE. The overload below deletes by order key instead.
  ''' </summary>
  Public Function EliminaStatiApprovazioneOrdine(ByRef DBdata As OdbcConnection,
                                                 ByRef DBTrann As OdbcTransaction,
                                                 Chiave As Integer) As Boolean
    Dim NKRow As StringCollection

    Try
      NKRow = New StringCollection
      ' Each entry in the collection is a column=value condition handed to Utility.DeleteRecord.
      NKRow.Add("CHIAVE=" & Chiave)

      ' Only a negative result counts as failure, so a call that matches no row still returns
      ' True.
      If Utility.DeleteRecord(DBdata, DBTrann, "dt_ordven_statapprov", NKRow, True) < 0 _
     Then Throw New Exception("er_EliminaStatiApprovazioneOrdine_" & Chiave)

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Removes every approval row of an order in its own transaction, for example when the order
  ''' itself is removed.
  ''' </summary>
  Public Function EliminaStatiApprovazioneOrdineDaKOrdine(ChiaveOrdine As Integer) As Boolean

    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      'Ottengo i dati dell'Azienda corrente
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      'Inserisco i dati in un unica transazione
      DBdataTran = DBdata.BeginTransaction

      If Not EliminaStatiApprovazioneOrdineDaKOrdine(DBdata, DBdataTran, ChiaveOrdine) _
      Then Throw New Exception("er_EliminaStatiApprovazioneOrdine_" & ChiaveOrdine)

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Same deletion as above, but the condition is CHIAVEORDINE, so all rows tied to the order are
  ''' removed. A result of zero is not treated as failure.
  ''' </summary>
  Public Function EliminaStatiApprovazioneOrdineDaKOrdine(ByRef DBdata As OdbcConnection,
                                                 ByRef DBDataTran As OdbcTransaction,
                                                 ChiaveOrdine As Integer) As Boolean
    Dim NKRow As StringCollection

    Try
      NKRow = New StringCollection
      NKRow.Add("CHIAVEORDINE=" & ChiaveOrdine)

      If Utility.DeleteRecord(DBdata, DBDataTran, "dt_ordven_statapprov", NKRow, True) < 0 _
     Then Throw New Exception("er_EliminaStatiApprovazioneOrdineDaKOrdine_" & ChiaveOrdine)

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Maps the current row of a queue query into a CodaOrdini. Every column is converted with CInt,
  ''' CDate or CStr, which raise an exception on DBNull, so each of these columns must hold a value.
  ''' DATAORDINE is read as an integer while DATARIC is read as a date.
  ''' </summary>
  Private Function RiempiStrutturaCodaOrdini(RigheDati As IEnumerator(Of DataRow)) As CodaOrdini

    Return New CodaOrdini With {
              .Chiave = CInt(RigheDati.Current.Item("CHIAVE")),
              .DataRicezione = CDate(RigheDati.Current.Item("DATARIC")),
              .Origine = CInt(RigheDati.Current.Item("ORIGINE")),
              .Metodo = CInt(RigheDati.Current.Item("METODO")),
              .IdOrdine = CStr(RigheDati.Current.Item("ID")),
              .NumeroOrdine = CStr(RigheDati.Current.Item("NUMEROORDINE")),
              .DataOrdine = CInt(RigheDati.Current.Item("DATAORDINE")),
              .ModPagamento = CStr(RigheDati.Current.Item("MODPAGAMENTO")),
              .Intestatario = CStr(RigheDati.Current.Item("INTESTATARIO")),
              .KIndFatt = CStr(RigheDati.Current.Item("KINDFATT")),
              .KIndSped = CStr(RigheDati.Current.Item("KINDSPED")),
              .Json = CStr(RigheDati.Current.Item("JSON")),
              .JsonOrigine = CStr(RigheDati.Current.Item("JSONORIGINE")),
              .Elaborato = CInt(RigheDati.Current.Item("ELABORATO")),
              .NumeroConfermaOrdine = CStr(RigheDati.Current.Item("NUMEROCONFERMAORDINE"))
          }
  End Function

  ''' <summary>
  ''' Checks whether an order with the given external ID and origin is in the queue. It opens its
  ''' own connection with no transaction, because the check only reads.
  ''' </summary>
  Public Function ControllaPresenzaOrdineInCodaDaID(Origine As FunzioniOrdiniVendita.OrigineDatoApi,
                                                    IDOrdine As String) As TelnoVan.TelnoVan.stResult

    Dim DBdata As OdbcConnection = New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      ' DBdataTran is still Nothing here, so the inner overload runs without a transaction.
      Dim Resulta As TelnoVan.TelnoVan.stResult = ControllaPresenzaOrdineInCodaDaID(DBdata, DBdataTran,
                                                                                      Origine, IDOrdine)
      ' An Errore result is rethrown only so that it gets logged together with the origin and ID.
      ' Origine is concatenated as its numeric enum value. The caller still receives Errore from
      ' the Catch block.
      If Resulta = TelnoVan.TelnoVan.stResult.Errore _
      Then Throw New Exception("er_ControllaPresenzaOrdineInCodaDaID_" & Origine & " " & IDOrdine)

      DBdata.Close()

      Return Resulta
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return TelnoVan.TelnoVan.stResult.Errore
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function
  ''' <summary>
  ''' Lets callers reuse an open connection without a transaction by passing Nothing for the
  ''' transaction argument.
  ''' </summary>
  Public Function ControllaPresenzaOrdineInCodaDaID(ByRef DBData As OdbcConnection,
                                                    Origine As FunzioniOrdiniVendita.OrigineDatoApi,
                                                    IDOrdine As String) As TelnoVan.TelnoVan.stResult

    Try
      Return ControllaPresenzaOrdineInCodaDaID(DBData, Nothing, Origine, IDOrdine)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return TelnoVan.TelnoVan.stResult.Errore
    End Try
  End Function

#End Region

End Class
