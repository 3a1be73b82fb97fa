' Maintains two tables, a default maintenance/inspection plan table for equipment
' (an_prod_attr_pcm_def) and the analyses of an equipment control plan (an_prod_attr_anpc),
' through ODBC. Most operations come as a public overload that opens its own connection from
' Login.DBAziendaString, plus an overload that works on a caller's connection and optional
' transaction. The self-contained writers start a transaction, call the connection-taking
' overload, and commit only if it returns True. Otherwise they roll back. The inner overloads
' catch every exception, log it with Utility.LogRecord and return False or Nothing, so callers
' must check the return value instead of expecting an exception. Rows read back are turned into
' AnalisiPianoControlloAttrezzatura objects by one shared row mapper.
Imports PWKernel
Imports System.Data.Odbc

Namespace Global.PWKernel
Partial Public Class FunzioniAttrezzature


#Region "Piano controllo manutenzione Attrezzatura predefinito"

  ''' <summary>
  ''' Updates one default plan row identified by ChiavePiano inside the caller's transaction. It
  ''' refreshes the audit columns: the timestamp comes from the server, and the user and program
  ''' come from Login. Enum arguments are concatenated as their numeric values. The call succeeds
  ''' only when exactly one row changes, so a missing key (0 rows) or a duplicated key (2 or more
  ''' rows) ends in the Catch and returns False.
  ''' </summary>
  Function ModificaPianoContrManutenAttrezzaturaDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePiano As Integer, _
                                                 ByVal TipoContrManuten As TipoContrManutenAttrezzatura, ByVal Descrizione As String, _
                                                 ByVal TipoCiclo As TipoCicloContrManutenAttrezzatura, ByVal VariabileCiclo As Integer, _
                                                 ByVal DescrizioneCiclo As String, ByVal Avviso1 As Integer, ByVal Avviso2 As Integer, _
                                                 ByVal ImpostaStatoAttrezzatura As StatoAttrezzatura, ByVal ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean

    Try
      Dim SQLstring As String = "UPDATE an_prod_attr_pcm_def"

      ' The two ? markers are ODBC positional parameters, and ODBC ignores the "@" names. The
      ' AddWithValue calls below must therefore stay in the same order as these markers: user
      ' first, then program.
      SQLstring &= " SET PWDATA=CURRENT_TIMESTAMP,"
      SQLstring &= " PWUTENTE=?,"
      SQLstring &= " PWPROGRAMMA=?,"
      SQLstring &= " TIPOCONTRMANUTEN=" & TipoContrManuten & ","
      SQLstring &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= " TIPOCICLO=" & TipoCiclo & ","
      SQLstring &= " VARIABILECICLO=" & VariabileCiclo & ","
      ' Appending "" turns a Nothing DescrizioneCiclo into an empty string before it is passed to
      ' ValidateString and quoted.
      SQLstring &= " DESCRIZIONECICLO='" & Utility.ValidateString(DescrizioneCiclo & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= " AVVISO1=" & Avviso1 & ","
      SQLstring &= " AVVISO2=" & Avviso2 & ","
      SQLstring &= " IMPOSTASTATOATTREZZATURA=" & ImpostaStatoAttrezzatura & ","
      SQLstring &= " IMPOSTABLOCCOUTIL=" & ImpostaBloccoUtil

      SQLstring &= " WHERE CHIAVE=" & ChiavePiano

      Dim DBcommand As New OdbcCommand(SQLstring, DBdata, DBdataTran)
      DBcommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      DBcommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      ' Any count other than 1 is turned into an exception so that the single Catch handles
      ' logging and the False result.
      If DBcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPianoContrManutenAttrezzaturaDef")

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Opens a dedicated connection and transaction to delete one default plan row. The row is
  ''' committed away only if the transactional overload reports success. On any failure the
  ''' transaction, if it was started, is rolled back and False is returned.
  ''' </summary>
  Public Function EliminaPianoContrManutenAttrezzaturaDefault(ByVal ChiaveControllo As Integer) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' The inner overload returns False rather than throwing, so the result is rethrown here to
      ' reach the rollback in the Catch.
      If EliminaPianoContrManutenAttrezzaturaDefault(DBdata, DBdataTran, ChiaveControllo) = False Then Throw New Exception("er_EliminaPianoContrManutenAttrezzaturaDefault")

      DBdataTran.Commit()
      DBdata.Close()
      Return True

    Catch ex As Exception

      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      ' Covers the failure paths. On success the connection was already closed just before Return,
      ' so the state check prevents a second close.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try

  End Function

  ''' <summary>
  ''' Deletes the default plan row with key ChiaveControllo through Utility.DeleteRecord, using a
  ''' one-condition WHERE collection. It requires exactly one affected row; 0 rows (unknown key) is
  ''' reported as False.
  ''' </summary>
  Public Function EliminaPianoContrManutenAttrezzaturaDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveControllo As Integer) As Boolean
    Try
      Dim Where As New Specialized.StringCollection

      Where.Add("CHIAVE=" & ChiaveControllo)
      If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_attr_pcm_def", Where, True) <> 1 Then Throw New Exception("er_DeleteRecord")

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try
  End Function

#End Region


#Region "Piano controllo manutenzione Attrezzatura"

  ''' <summary>
  ''' Copies the row that the enumerator currently points at into a new
  ''' AnalisiPianoControlloAttrezzatura. The caller must already have called MoveNext and got True.
  ''' Any exception while reading a column is logged and yields Nothing, not a partly filled object.
  ''' </summary>
  Private Function RiempiStrutturaAnalisiPianoControlloAttrezzatura(ByVal RigheDati As System.Collections.IEnumerator) As AnalisiPianoControlloAttrezzatura

    Try
      Dim PianoControllo As New AnalisiPianoControlloAttrezzatura

      PianoControllo.Chiave = RigheDati.Current("CHIAVE")
      PianoControllo.ChiavePianoControllo = RigheDati.Current("CHIAVEPIANOCONTROLLO")
      PianoControllo.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
      PianoControllo.Codice = RigheDati.Current("CODICE")
      PianoControllo.Descrizione = RigheDati.Current("DESCRIZIONE")
      PianoControllo.TipoAnalisi = RigheDati.Current("TIPOANALISI")

      ' The stored one-letter codes D, B, S, N and T are mapped to the TipoRilevazione values. A
      ' code outside this set matches no Case and leaves the property at its default. The insert
      ' method writes these same letters.
      Select Case RigheDati.Current("TIPORILEVAZIONE")
        Case "D" : PianoControllo.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Descrittiva
        Case "B" : PianoControllo.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Booleana
        Case "S" : PianoControllo.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Selezione
        Case "N" : PianoControllo.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Numerica
        Case "T" : PianoControllo.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Temporale
      End Select

      ' The comparison is stored as a symbol: "=", ">", "<", or "C" for a between-range check. Any
      ' other value leaves TipoConfronto at its default.
      Select Case RigheDati.Current("TIPOCONFRONTO")
        Case "=" : PianoControllo.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Uguale
        Case ">" : PianoControllo.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Maggiore
        Case "<" : PianoControllo.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Minore
        Case "C" : PianoControllo.TipoConfronto = FunzioniControlloQualita.TipoConfronto.CompresoTra
      End Select

      PianoControllo.UM = RigheDati.Current("UM")
      PianoControllo.NumeroDecimali = RigheDati.Current("NUMERODECIMALI")
      PianoControllo.ValoriPredefiniti = RigheDati.Current("VALORIPREDEFINITI")
      PianoControllo.Laboratorio = RigheDati.Current("LABORATORIO")
      PianoControllo.Strumento = RigheDati.Current("STRUMENTO")
      PianoControllo.LivelloAnalisi = RigheDati.Current("LIVELLOANALISI")
      PianoControllo.Note = RigheDati.Current("NOTE")
      PianoControllo.ValoreBase = RigheDati.Current("VALOREBASE")
      PianoControllo.TolleranzaNegativa = RigheDati.Current("TOLLERANZANEGATIVA")
      PianoControllo.TolleranzaPositiva = RigheDati.Current("TOLLERANZAPOSITIVA")

      Return PianoControllo

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Reads one analysis by key on a connection it opens and always closes in Finally. No
  ''' transaction is used, so the shared overload builds its command without one.
  ''' </summary>
  Public Function RecuperaAnalisiPianoControlloAttrezzatura(ByVal Chiave As Integer) As AnalisiPianoControlloAttrezzatura

    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim DBdataTran As OdbcTransaction = Nothing

      Return RecuperaAnalisiPianoControlloAttrezzatura(DBdata, DBdataTran, Chiave)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally

      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

    End Try

  End Function

  ''' <summary>
  ''' Passes a Nothing transaction so the command runs outside any transaction on the caller's
  ''' already open connection.
  ''' </summary>
  Public Function RecuperaAnalisiPianoControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AnalisiPianoControlloAttrezzatura
    Try
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaAnalisiPianoControlloAttrezzatura(DBdata, DBdataTran, Chiave)

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Loads the analysis with key Chiave. The loop keeps only the last row mapped. If no row
  ''' matches, the freshly created empty object is returned, not Nothing. For example, a nonexistent
  ''' key 999 gives an object with default fields, while Nothing means an error occurred.
  ''' </summary>
  Public Function RecuperaAnalisiPianoControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AnalisiPianoControlloAttrezzatura
    Try
      Dim PianoControllo As New AnalisiPianoControlloAttrezzatura

      Dim SQLstring As String = "SELECT * FROM an_prod_attr_anpc WHERE CHIAVE=" & Chiave

      Dim DBcommand As OdbcCommand = Nothing
      ' OdbcCommand is built with or without the transaction so the same method serves both kinds
      ' of caller. On a connection with a pending transaction, the command must be enlisted in it.
      If DBdataTran Is Nothing Then
        DBcommand = New OdbcCommand(SQLstring, DBdata)
      Else
        DBcommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
      End If

      Dim DBDataAdapter As New OdbcDataAdapter(DBcommand)
      Dim DataTable As New DataTable

      DBDataAdapter.Fill(DataTable)

      Dim Righe As System.Collections.IEnumerator = DataTable.Rows.GetEnumerator

      While Righe.MoveNext
        PianoControllo = RiempiStrutturaAnalisiPianoControlloAttrezzatura(Righe)
      End While

      Return PianoControllo

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Returns every analysis of one control plan, using a connection opened and closed here. The
  ''' result is an empty ArrayList when the plan has none, and Nothing if an error was logged.
  ''' </summary>
  Public Function RecuperaListaAnalisiPianoControlloAttrezzatura(ByVal ChiavePianoControllo As Integer) As ArrayList

    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim DBdataTran As OdbcTransaction = Nothing

      Return RecuperaListaAnalisiPianoControlloAttrezzatura(DBdata, DBdataTran, ChiavePianoControllo)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

    End Try

  End Function

  ''' <summary>
  ''' Same query on the caller's open connection, outside any transaction.
  ''' </summary>
  Public Function RecuperaListaAnalisiPianoControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByVal ChiavePianoControllo As Integer) As ArrayList
    Try
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaListaAnalisiPianoControlloAttrezzatura(DBdata, DBdataTran, ChiavePianoControllo)

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try

  End Function


  ''' <summary>
  ''' Builds an ArrayList of AnalisiPianoControlloAttrezzatura for all rows whose
  ''' CHIAVEPIANOCONTROLLO matches.
  ''' </summary>
  Public Function RecuperaListaAnalisiPianoControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePianoControllo As Integer) As ArrayList
    Try
      'creo una array list
      Dim al As New ArrayList

      Dim SQLstring As String = "SELECT * FROM an_prod_attr_anpc WHERE CHIAVEPIANOCONTROLLO=" & ChiavePianoControllo
      ' The result is ordered by analysis level and then by code, so the list comes back grouped
      ' by level.
      SQLstring &= " ORDER BY LIVELLOANALISI,CODICE"

      Dim DBcommand As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBcommand = New OdbcCommand(SQLstring, DBdata)
      Else
        DBcommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
      End If

      Dim DBDataAdapter As New OdbcDataAdapter(DBcommand)
      Dim DataTable As New DataTable

      DBDataAdapter.Fill(DataTable)

      Dim Righe As System.Collections.IEnumerator = DataTable.Rows.GetEnumerator

      While Righe.MoveNext
        ' When mapping a row fails, the mapper returns Nothing, and that Nothing is still added as
        ' a list element.
        al.Add(RiempiStrutturaAnalisiPianoControlloAttrezzatura(Righe))
      End While

      Return al

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Inserts one analysis in its own transaction. Serializable isolation puts the MAX(CHIAVE) read
  ''' and the INSERT performed by the inner overload inside one serializable transaction.
  ''' </summary>
  Public Function InserisciAnalisiPianoControlloAttrezzatura(ByVal ChiavePianoControllo As Integer, ByVal CodiceProdotto As String, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String, ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction(IsolationLevel.Serializable)

      If InserisciAnalisiPianoControlloAttrezzatura(DBdata, DBdataTran, ChiavePianoControllo, CodiceProdotto, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note, ValoreBase, TolleranzaNegativa, TolleranzaPositiva) = False Then Throw New Exception("er_InserisciAnalisiPianoControlloAttrezzatura")

      DBdataTran.Commit()
      DBdata.Close()
      Return True

    Catch ex As Exception

      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

    End Try

  End Function

  ''' <summary>
  ''' Computes the next key as the current maximum CHIAVE plus one, then inserts the row with the
  ''' in-use columns cleared and the enums encoded as the letters and symbols that the row mapper
  ''' decodes. Exactly one inserted row counts as success. Any failure is logged and returns False,
  ''' leaving rollback to the caller's transaction.
  ''' </summary>
  Public Function InserisciAnalisiPianoControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePianoControllo As Integer, ByVal CodiceProdotto As String, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String, ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal) As Boolean

    Try
      Dim ChiaveIns As Integer = 1

      Dim SQLstring As String = "SELECT MAX(CHIAVE) FROM an_prod_attr_anpc"
      Dim DBcommand As New OdbcCommand(SQLstring, DBdata, DBdataTran)
      ' On an empty table MAX returns a database null. Concatenating "" turns it into an empty
      ' string, so ChiaveIns stays 1. With an existing maximum of 41, the new key is 42.
      Dim LastChiave As String = DBcommand.ExecuteScalar & ""

      If LastChiave <> "" Then ChiaveIns = Integer.Parse(LastChiave) + 1

      ' The column list order must match the VALUES order below. The first seven columns are the
      ' in-use and audit fields. PWUTENTE and DITTA are the only ones filled by ? parameters.
      SQLstring = "INSERT INTO an_prod_attr_anpc (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      SQLstring &= "CHIAVE,CHIAVEPIANOCONTROLLO,CODICEPRODOTTO,CODICE,DESCRIZIONE,TIPOANALISI,TIPORILEVAZIONE,TIPOCONFRONTO,UM,NUMERODECIMALI,"
      SQLstring &= "VALORIPREDEFINITI,LABORATORIO,STRUMENTO,LIVELLOANALISI,NOTE,VALOREBASE,TOLLERANZANEGATIVA,TOLLERANZAPOSITIVA)"

      'In Use 
      SQLstring &= " VALUES(0,'','',?,'',?,'',"

      SQLstring &= ChiaveIns & ","
      SQLstring &= ChiavePianoControllo & ","
      SQLstring &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "'" & Utility.ValidateString(TipoAnalisi, TelnoVan.TelnoVan.MatchType.SQL) & "',"

      ' An enum value without a Case appends nothing here. The VALUES list then has one value
      ' fewer than the columns, the statement fails, and the method returns False.
      Select Case TipoRilevazione
        Case FunzioniControlloQualita.TipoRilevazione.Descrittiva : SQLstring &= "'D',"
        Case FunzioniControlloQualita.TipoRilevazione.Booleana : SQLstring &= "'B',"
        Case FunzioniControlloQualita.TipoRilevazione.Selezione : SQLstring &= "'S',"
        Case FunzioniControlloQualita.TipoRilevazione.Numerica : SQLstring &= "'N',"
        Case FunzioniControlloQualita.TipoRilevazione.Temporale : SQLstring &= "'T',"
      End Select

      Select Case TipoConfronto
        Case FunzioniControlloQualita.TipoConfronto.Uguale : SQLstring &= "'=',"
        Case FunzioniControlloQualita.TipoConfronto.Maggiore : SQLstring &= "'>',"
        Case FunzioniControlloQualita.TipoConfronto.Minore : SQLstring &= "'<',"
        Case FunzioniControlloQualita.TipoConfronto.CompresoTra : SQLstring &= "'C',"
      End Select

      SQLstring &= "'" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "" & NumeroDecimali & ","

      SQLstring &= "'" & Utility.ValidateString(ValoriPredefiniti & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "'" & Utility.ValidateString(Laboratorio & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "'" & Utility.ValidateString(Strumento & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "'" & Utility.ValidateString(LivelloAnalisi & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
      SQLstring &= "'" & Utility.ValidateString(Note & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
      ' Values are rounded to 6 decimals, and the comma is replaced so that a culture using a
      ' decimal comma still produces SQL decimal syntax. For example, 3,14159265 under an Italian
      ' culture becomes 3.141593.
      SQLstring &= "" & Math.Round(ValoreBase, 6).ToString.Replace(",", ".") & ","
      SQLstring &= "" & Math.Round(TolleranzaNegativa, 6).ToString.Replace(",", ".") & ","
      SQLstring &= "" & Math.Round(TolleranzaPositiva, 6).ToString.Replace(",", ".") & ")"

      DBcommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
      ' These parameters are added in the same order as the two ? markers in VALUES: user first,
      ' then company.
      DBcommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      If DBcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAnalisiCapitolatoControllo")
      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Updates one analysis in its own transaction. It delegates to the overload that takes the
  ''' connection and transaction, commits when that overload returns True, and otherwise rolls back
  ''' and returns False.
  ''' </summary>
  Public Function ModificaAnalisiPianoControlloAttrezzatura(ByVal Chiave As Integer, ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String, ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If ModificaAnalisiPianoControlloAttrezzatura(DBdata, DBdataTran, Chiave, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note, ValoreBase, TolleranzaNegativa, TolleranzaPositiva) = False Then Throw New Exception("er_ModificaAnalisiPianoControlloAttrezzatura")

      DBdataTran.Commit()
      DBdata.Close()
      Return True

    Catch ex As Exception

      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      ' On success the connection is already closed, so only the failure paths close it here.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

    End Try

  End Function


#End Region


End Class
End Namespace
