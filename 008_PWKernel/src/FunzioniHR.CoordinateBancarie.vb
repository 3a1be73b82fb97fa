' Reads and maintains two per-employee HR records: bank coordinates in an_hr_dip_coordbanc and
' curriculum data in hr_dipendenti_cv. Both are limited to the current company from Login.Azienda
' or to rows whose DITTA is empty or null. Each operation has a public wrapper that opens its own
' ODBC connection from Login.DBAziendaString, plus an overload that takes a caller's connection
' and transaction so several writes can share one commit. Inner overloads never commit or close;
' they log through Utility.LogRecord and return False or Nothing, and write wrappers turn False
' into an exception so their catch block rolls back. Reads copy each DataRow into a result object
' through a private filler; bank records can also be updated, flagged cancelled or restored
' through STATO, or deleted.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web.HttpUtility

Partial Public Class FunzioniHR

#Region "> FunzioniTabellaDomanda"

  ''' <summary>
  ''' Reads the enumerator's Current row by column name, so MoveNext must already have returned
  ''' True. A missing column or a value that can't be assigned raises inside the initializer. That
  ''' error is logged and yields Nothing rather than a partial object.
  ''' </summary>
  Private Function RiempiStrutturaCoordinateBancarieDipendente(ByVal RigheDati As IEnumerator) As CoordinateBancarieDipendente
    Try
      Return New CoordinateBancarieDipendente With {
                 .CodiceDipendente = RigheDati.Current("CODICEDIPENDENTE"),
                 .Iban = RigheDati.Current("IBAN"),
                 .Banca = RigheDati.Current("BANCA")
                 }
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Self-contained lookup that reads with a Nothing transaction. Nothing comes back when the
  ''' connection fails or the inner lookup fails; a missing record still comes back as an empty
  ''' object.
  ''' </summary>
  Public Function PrelevaCoordinateBancarieDipendente(ByVal CodiceDipendente As String) As CoordinateBancarieDipendente
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim DBDataTran As OdbcTransaction = Nothing
      Dim CoordinateBanc As CoordinateBancarieDipendente = PrelevaCoordinateBancarieDipendente(DBdata, DBDataTran, CodiceDipendente)
      DBdata.Close()
      Return CoordinateBanc
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' State is converted to Boolean, so any state other than Closed (0) triggers the close. This
      ' covers paths where an exception skipped the explicit Close.
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function PrelevaCoordinateBancarieDipendente(ByRef DBdata As OdbcConnection, ByVal CodiceDipendente As String) As CoordinateBancarieDipendente
    Try
      Return PrelevaCoordinateBancarieDipendente(DBdata, Nothing, CodiceDipendente)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  Public Function PrelevaCoordinateBancarieDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String) As CoordinateBancarieDipendente
    Try
      ' Rows with empty or null DITTA are shared and match alongside the current company's rows.
      ' The employee code defaults from Nothing to an empty string and is trimmed (" 123 " becomes
      ' "123") before NUMBER validation. It is then concatenated into the text, while
      ' Login.Azienda is concatenated as it is.
      Dim SQLQuery As String = "SELECT * FROM an_hr_dip_coordbanc WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CODICEDIPENDENTE='" & Utility.ValidateString(If(CodiceDipendente, "").Trim, TelnoVan.TelnoVan.MatchType.NUMBER) & "'"
      Dim RigheDatiRec As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLQuery)
      ' GetIEnumerator signals failure with Nothing. Throwing puts the full query into the log and
      ' makes the method return Nothing, which callers can tell apart from a record that does not
      ' exist.
      If RigheDatiRec Is Nothing Then
        Throw New Exception("er_GetIEnumerator_" & SQLQuery)
      End If
      ' Starting from an empty instance means that no matching row yields an empty object instead
      ' of Nothing. When several rows match, such as a shared row and the company's own row, each
      ' one overwrites the previous one and the last enumerated wins. With no ORDER BY, the
      ' database decides which row that is.
      Dim CoordinateBanc As New CoordinateBancarieDipendente
      Do While RigheDatiRec.MoveNext
        CoordinateBanc = RiempiStrutturaCoordinateBancarieDipendente(RigheDatiRec)
      Loop
      Return CoordinateBanc
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The inner overload only returns False, so that is turned into an exception here, letting one
  ''' catch block roll back, log and return False. Commit must come before Close, because closing
  ''' with a pending transaction discards the insert.
  ''' </summary>
  Public Function InserisciCoordinateBancarieDipendente(ByVal CodiceDipendente As String, ByVal Iban As String, ByVal Banca As String) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not InserisciCoordinateBancarieDipendente(DBdata, DBdataTran, CodiceDipendente, Iban, Banca) Then
        Throw New Exception("er_InserisciCoordinateBancarieDipendente")
      End If
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      ' DBdataTran stays Nothing when Open or BeginTransaction fails, so rollback is attempted
      ' only once a transaction exists.
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Writes inside the caller's transaction without committing. INUSE, USERINUSE and PRGINUSE start
  ''' cleared, PWDATA takes the database clock, and STATO starts as an empty string, the same value
  ''' the restore method writes back.
  ''' </summary>
  Public Function InserisciCoordinateBancarieDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String, ByVal Iban As String, ByVal Banca As String) As Boolean
    Try
      Dim SQLCmd As String = "INSERT INTO an_hr_dip_coordbanc (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICEDIPENDENTE, IBAN, BANCA)"
      ' ODBC binds positional ? markers and ignores the "@" names, so the AddWithValue calls must
      ' follow the marker order: PWUTENTE, PWPROGRAMMA, DITTA, CODICEDIPENDENTE, IBAN, BANCA.
      SQLCmd &= "VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
      SQLCmd &= "?,"
      SQLCmd &= "?,"
      SQLCmd &= "?"
      SQLCmd &= ")"

      Dim OdbcComm As New OdbcCommand(SQLCmd, DBdata, DBdataTran)
      OdbcComm.Parameters.AddWithValue("@PWUTENTE", Convert.ToString(Login.Utente))
      OdbcComm.Parameters.AddWithValue("@PWPROGRAMMA", Convert.ToString(Login.ApplicazioneDelTab))
      OdbcComm.Parameters.AddWithValue("@DITTA", Convert.ToString(Login.Azienda))
      OdbcComm.Parameters.AddWithValue("@CODICEDIPENDENTE", Convert.ToString(Utility.ValidateString(CodiceDipendente, TelnoVan.TelnoVan.MatchType.NUMBER)))
      OdbcComm.Parameters.AddWithValue("@IBAN", Convert.ToString(Utility.ValidateString(Iban, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@BANCA", Convert.ToString(Utility.ValidateString(Banca, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      ' An insert that affects no row counts as failure so the wrapper rolls back; driver errors
      ' such as duplicate keys end in the same False.
      If OdbcComm.ExecuteNonQuery <= 0 Then
        Throw New Exception("er_InserisciCoordinateBancarieDipendente")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  Public Function ModificaCoordinateBancarieDipendente(ByVal CodiceDipendente As String, ByVal Iban As String, ByVal Banca As String) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not ModificaCoordinateBancarieDipendente(DBdata, DBdataTran, CodiceDipendente, Iban, Banca) Then
        Throw New Exception("er_ModificaCoordinateBancarieDipendente")
      End If
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Stamps PWUTENTE, PWDATA and PWPROGRAMMA but leaves STATO, so a cancelled record stays
  ''' cancelled after an edit. There is no insert fallback: an employee without a row gets 0 from
  ''' ExecuteNonQuery and a False result.
  ''' </summary>
  Public Function ModificaCoordinateBancarieDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String, ByVal Iban As String, ByVal Banca As String) As Boolean
    Try
      Dim SQLCmd As String = "UPDATE an_hr_dip_coordbanc"
      SQLCmd &= " SET PWUTENTE=?,"
      SQLCmd &= " PWDATA=CURRENT_TIMESTAMP,"
      SQLCmd &= " PWPROGRAMMA=?,"
      SQLCmd &= " IBAN=?,"
      SQLCmd &= " BANCA=?"
      ' The filter also matches shared rows, so one call can update a shared row and the company's
      ' row together; any count above zero is accepted.
      SQLCmd &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & " AND CODICEDIPENDENTE=?"

      Dim OdbcComm As New OdbcCommand(SQLCmd, DBdata, DBdataTran)
      ' Parameters follow the markers: the two SET stamps, IBAN, BANCA, then DITTA and
      ' CODICEDIPENDENTE for the WHERE clause. Reordering these lines silently swaps values.
      OdbcComm.Parameters.AddWithValue("@PWUTENTE", Convert.ToString(Login.Utente))
      OdbcComm.Parameters.AddWithValue("@PWPROGRAMMA", Convert.ToString(Login.ApplicazioneDelTab))
      OdbcComm.Parameters.AddWithValue("@IBAN", Convert.ToString(Utility.ValidateString(Iban, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@BANCA", Convert.ToString(Utility.ValidateString(Banca, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@DITTA", Convert.ToString(Login.Azienda))
      OdbcComm.Parameters.AddWithValue("@CODICEDIPENDENTE", Convert.ToString(Utility.ValidateString(CodiceDipendente, TelnoVan.TelnoVan.MatchType.NUMBER)))
      If OdbcComm.ExecuteNonQuery <= 0 Then
        Throw New Exception("er_ModificaCoordinateBancarieDipendente")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Appends the employee code to the exception message so the log shows which record failed.
  ''' </summary>
  Public Function AnnullaCoordinateBancarieDipendente(ByVal CodiceDipendente As String) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not AnnullaCoordinateBancarieDipendente(DBdata, DBdataTran, CodiceDipendente) Then
        Throw New Exception("er_AnnullaCoordinateBancarieDipendente_" & CodiceDipendente)
      End If
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Marks the record cancelled without deleting it, by asking Utility.SetFlag to write "A" into
  ''' STATO for rows matching the two conditions.
  ''' </summary>
  Public Function AnnullaCoordinateBancarieDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String) As Boolean
    Try
      Dim SQLWhere As New Specialized.StringCollection
      SQLWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
      SQLWhere.Add("CODICEDIPENDENTE = '" & Utility.ValidateString(If(CodiceDipendente, "").Trim, TelnoVan.TelnoVan.MatchType.NUMBER) & "'")
      Dim ret As Integer = Utility.SetFlag(DBdata, DBdataTran, "an_hr_dip_coordbanc", "A", "STATO", SQLWhere)
      ' Exactly one affected row is required. Zero rows fail, and so do two or more, such as a
      ' shared and a company row for the same code, so the wrapper rolls the change back.
      If ret <> 1 Then
        Throw New Exception("er_AnnullaCoordinateBancarieDipendente")
      Else
        Return True
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Restore counterpart of the cancellation; here the error is logged before the rollback rather
  ''' than after.
  ''' </summary>
  Public Function RipristinaCoordinateBancarieDipendente(ByVal CodiceDipendente As String) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not RipristinaCoordinateBancarieDipendente(DBdata, DBdataTran, CodiceDipendente) Then
        Throw New Exception("er_RipristinaCoordinateBancarieDipendente_" & CodiceDipendente)
      End If
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RipristinaCoordinateBancarieDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String) As Boolean
    Try
      Dim SQLWhere As New Specialized.StringCollection
      SQLWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
      SQLWhere.Add("CODICEDIPENDENTE = '" & Utility.ValidateString(If(CodiceDipendente, "").Trim, TelnoVan.TelnoVan.MatchType.NUMBER) & "'")
      ' Writing an empty string into STATO returns the record to the state a fresh insert gives
      ' it, under the same exactly-one-row rule.
      Dim ret As Integer = Utility.SetFlag(DBdata, DBdataTran, "an_hr_dip_coordbanc", "", "STATO", SQLWhere)
      If ret <> 1 Then
        Throw New Exception("er_RipristinaCoordinateBancarieDipendente")
      Else
        Return True
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  Public Function EliminaCoordinateBancarieDipendente(ByVal CodiceDipendente As String) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If Not EliminaCoordinateBancarieDipendente(DBdata, DBdataTran, CodiceDipendente) Then
        Throw New Exception("er_EliminaCoordinateBancarieDipendente")
      End If

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function EliminaCoordinateBancarieDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String) As Boolean
    Try
      Dim SQLWhere As New Specialized.StringCollection
      SQLWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
      ' Unlike the lookup and flag methods, the code reaches ValidateString without Trim or the
      ' Nothing-to-empty default.
      SQLWhere.Add("CODICEDIPENDENTE = '" & Utility.ValidateString(CodiceDipendente, TelnoVan.TelnoVan.MatchType.NUMBER) & "'")
      Dim ret As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_hr_dip_coordbanc", SQLWhere, True)
      ' Any positive count succeeds, so, unlike cancel and restore, removing a shared row along
      ' with the company row is accepted.
      If ret <= 0 Then
        Throw New Exception("er_EliminaCoordinateBancarieDipendente_" & CodiceDipendente)
      Else
        Return True
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region

#Region "> FunzioniAnagraficaDatiCV"

  ''' <summary>
  ''' Maps every column of hr_dipendenti_cv, including the bookkeeping columns the bank filler
  ''' skips. Some names differ: STUDIEFF fills StudiEffettuati and CAPACITARELA fills
  ''' CapacitaRelazionali. Any read or assignment failure is logged and yields Nothing.
  ''' </summary>
  Private Function RiempiStrutturaAnagraficaDatiCV(ByVal RigheDati As IEnumerator) As DatiCVDipendente
    Try
      Return New DatiCVDipendente With {
                 .Inuse = RigheDati.Current("INUSE"),
                 .UserInuse = RigheDati.Current("USERINUSE"),
                 .PrgInuse = RigheDati.Current("PRGINUSE"),
                 .PWData = RigheDati.Current("PWDATA"),
                 .PWUtente = RigheDati.Current("PWUTENTE"),
                 .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                 .Stato = RigheDati.Current("STATO"),
                 .Ditta = RigheDati.Current("DITTA"),
                 .Codice = RigheDati.Current("CODICE"),
                 .Tipo = RigheDati.Current("TIPO"),
                 .Patente = RigheDati.Current("PATENTE"),
                 .Automunito = RigheDati.Current("AUTOMUNITO"),
                 .Lingue = RigheDati.Current("LINGUE"),
                 .TitoloStudio = RigheDati.Current("TITOLOSTUDIO"),
                 .StudiEffettuati = RigheDati.Current("STUDIEFF"),
                 .AltreEsperienzeLavorative = RigheDati.Current("ALTREESPERIENZELAVORATIVE"),
                 .CapacitaRelazionali = RigheDati.Current("CAPACITARELA"),
                 .CapacitaOrganizzative = RigheDati.Current("CAPACITAORG"),
                 .CapacitaLavorative = RigheDati.Current("CAPACITALAVO"),
                 .Hobby = RigheDati.Current("HOBBY"),
                 .KDocCV = RigheDati.Current("KDOCCV")
                 }
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Same pattern as the bank lookup: opens a connection, reads with no transaction, closes, and
  ''' returns Nothing on failure.
  ''' </summary>
  Public Function PrelevaAnagraficaDatiCV(ByVal Codice As String) As DatiCVDipendente
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim DBDataTran As OdbcTransaction = Nothing
      Dim DatiCV As DatiCVDipendente = PrelevaAnagraficaDatiCV(DBdata, DBDataTran, Codice)
      DBdata.Close()
      Return DatiCV
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function PrelevaAnagraficaDatiCV(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As DatiCVDipendente
    Try
      Return PrelevaAnagraficaDatiCV(DBdata, Nothing, Codice)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  Public Function PrelevaAnagraficaDatiCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As DatiCVDipendente
    Try
      ' The CV row is keyed by CODICE instead of CODICEDIPENDENTE, with the same company filter,
      ' trimming and NUMBER validation. As with bank data, no row gives an empty object, and the
      ' last matching row wins.
      Dim SQLQuery As String = "SELECT * FROM hr_dipendenti_cv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CODICE='" & Utility.ValidateString(If(Codice, "").Trim, TelnoVan.TelnoVan.MatchType.NUMBER) & "'"
      Dim RigheDatiRec As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLQuery)
      If RigheDatiRec Is Nothing Then
        Throw New Exception("er_GetIEnumerator_" & SQLQuery)
      End If

      Dim AnagraficaDatiCVVar As New DatiCVDipendente
      Do While RigheDatiRec.MoveNext
        AnagraficaDatiCVVar = RiempiStrutturaAnagraficaDatiCV(RigheDatiRec)
      Loop
      Return AnagraficaDatiCVVar
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Forwards every argument in declaration order to the inner overload within its own transaction;
  ''' a False result becomes an exception so the catch rolls back.
  ''' </summary>
  Public Function InserisciDatiCV(CodiceElemento As String,
                                 Tipo As String,
                                 Patente As String,
                                 Automunito As Boolean,
                                 Lingue As String,
                                 TitoloStudio As String,
                                 StudiEffettuati As String,
                                 EsperienzeLavorative As String,
                                 CapacitaRelazionali As String,
                                 CapacitaOrganizzative As String,
                                 CapacitaLavorative As String,
                                 Hobby As String,
                                 AziendaEspLav As String,
                                 DataInzioEspLav As Integer,
                                 DataFineEspLav As Integer) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not InserisciDatiCV(DBdata, DBdataTran, CodiceElemento, Tipo, Patente, Automunito, Lingue, TitoloStudio, StudiEffettuati, EsperienzeLavorative, CapacitaRelazionali, CapacitaOrganizzative, CapacitaLavorative, Hobby, AziendaEspLav,
                             DataInzioEspLav, DataFineEspLav) Then
        Throw New Exception("er_InserisciDatiCV")
      End If
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBdata.State Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Inserts in the caller's transaction without committing; bookkeeping columns start as for bank
  ''' records, and KDOCCV is the literal 0.
  ''' </summary>
  Public Function InserisciDatiCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceElemento As String, Tipo As String, Patente As String, Automunito As Boolean, Lingue As String,
                                  TitoloStudio As String, StudiEffettuati As String, AltreEsperienzeLavorative As String, CapacitaRelazionali As String, CapacitaOrganizzative As String,
                                  CapacitaLavorative As String, Hobby As String, AziendaEspLav As String, DataInzioEspLav As Integer, DataFineEspLav As Integer) As Boolean
    Try
      Dim SQLCmd As String = "INSERT INTO hr_dipendenti_cv (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,TIPO,PATENTE,AUTOMUNITO,LINGUE,TITOLOSTUDIO,STUDIEFF,ALTREESPERIENZELAVORATIVE,CAPACITARELA,CAPACITAORG,CAPACITALAVO,HOBBY,KDOCCV)"
      SQLCmd &= "VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
      ' Twelve markers cover CODICE through HOBBY. With the three before STATO that makes fifteen,
      ' matching the fifteen AddWithValue calls, whose order must follow the column list.
      SQLCmd &= "?,?,?,?,?,?,?,?,?,?,?,?,"
      SQLCmd &= "0"
      SQLCmd &= ")"

      Dim OdbcComm As New OdbcCommand(SQLCmd, DBdata, DBdataTran)
      OdbcComm.Parameters.AddWithValue("@PWUTENTE", Convert.ToString(Login.Utente))
      OdbcComm.Parameters.AddWithValue("@PWPROGRAMMA", Convert.ToString(Login.ApplicazioneDelTab))
      OdbcComm.Parameters.AddWithValue("@DITTA", Convert.ToString(Login.Azienda))
      OdbcComm.Parameters.AddWithValue("@CODICE", Convert.ToString(Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.NUMBER)))
      ' TIPO and PATENTE are validated as NUMBER like the code; the free-text fields below use
      ' ALPHANUMERIC.
      OdbcComm.Parameters.AddWithValue("@TIPO", Convert.ToString(Utility.ValidateString(Tipo, TelnoVan.TelnoVan.MatchType.NUMBER)))
      OdbcComm.Parameters.AddWithValue("@PATENTE", Convert.ToString(Utility.ValidateString(Patente, TelnoVan.TelnoVan.MatchType.NUMBER)))
      ' The Boolean is stored as an integer through Utility.Convert_BooleanToInt instead of being
      ' bound as a Boolean.
      OdbcComm.Parameters.AddWithValue("@AUTOMUNITO", Utility.Convert_BooleanToInt(Automunito))
      OdbcComm.Parameters.AddWithValue("@LINGUE", Convert.ToString(Utility.ValidateString(Lingue, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@TITOLOSTUDIO", Convert.ToString(Utility.ValidateString(TitoloStudio, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@STUDIEFF", Convert.ToString(Utility.ValidateString(StudiEffettuati, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@ALTREESPERIENZELAVORATIVE", Convert.ToString(Utility.ValidateString(AltreEsperienzeLavorative, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@CAPACITARELA", Convert.ToString(Utility.ValidateString(CapacitaRelazionali, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@CAPACITAORG", Convert.ToString(Utility.ValidateString(CapacitaOrganizzative, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@CAPACITALAVO", Convert.ToString(Utility.ValidateString(CapacitaLavorative, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      OdbcComm.Parameters.AddWithValue("@HOBBY", Convert.ToString(Utility.ValidateString(Hobby, TelnoVan.TelnoVan.MatchType.ALPHANUMERIC)))
      If OdbcComm.ExecuteNonQuery <= 0 Then
        Throw New Exception("er_InserisciDatiCV")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region


End Class
