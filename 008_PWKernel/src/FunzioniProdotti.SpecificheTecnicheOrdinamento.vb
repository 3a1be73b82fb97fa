' Reads, copies and reorders the technical specification rows of a product. The public entry
' points that take no connection open their own ODBC connection from Login.DBAziendaString, plus a
' transaction for writes. They call the overload that takes a connection and transaction, then
' commit or roll back. The inner overloads only log and return Nothing or False, so the caller
' decides what to do with the transaction. Copying loads the model's specifications inside the
' same transaction, keyed by specification code, and writes them as one wide row into
' velvoro_an_prod_spetec. Moving a row up swaps its ORDINAMENTO value with the row just before it.
Imports System.Data.Odbc
Imports System.Globalization
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

  '-------------------------------------------------------------------------------
  ' Recupera le specifiche tecniche di un prodotto
  ' effetua overload
  '-------------------------------------------------------------------------------
  Public Function RecuperaSpecificheTecniche_DaProdotto(ByVal CodiceProdotto As String) As Hashtable
    'routine di apertura database
    Dim DBdata As OdbcConnection = New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      ' Delegates to the overload that takes an open connection; a Nothing result from it is
      ' passed through unchanged to the caller.
      Dim hshReturn As Hashtable = RecuperaSpecificheTecniche_DaProdotto(DBdata, CodiceProdotto)
      DBdata.Close()
      Return hshReturn

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' Runs on every exit path; the state check avoids a second Close after the normal path has
      ' already closed the connection.
      If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
    End Try
  End Function

  Public Function RecuperaSpecificheTecniche_DaProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As Hashtable
    Try
      ' Passes Nothing as the transaction, for callers that hold an open connection but no
      ' transaction.
      Return Me.RecuperaSpecificheTecniche_DaProdotto(DBdata, Nothing, CodiceProdotto)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  '------------------------------------------------------------------------------
  ' Recupera le specifiche del modello prodotto
  '---------------------------------------------------------------------------
  Public Function RecuperaSpecificheTecniche_DaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Hashtable
    Try
      'preparo il datareader per la ricerca delle righe specifiche tecniche
      Dim sql As String
      ' Filters by the logged-in company and the product code, doubling single quotes so the
      ' values stay inside their SQL literals.
      sql = "SELECT * FROM an_prod_spetec" _
        & " WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "'" _
        & " AND CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'" _
        & " ORDER BY ORDINAMENTO"
      ' A Nothing enumerator is turned into an exception so the method returns Nothing rather than
      ' an empty table; callers read Nothing as a failed lookup and an empty table as a product
      ' with no specifications.
      Dim drMyDataReader As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sql, Nothing)
      If drMyDataReader Is Nothing Then
        Throw New Exception("er_GetIEnumerator_" & sql)
      End If

      Dim hshElements As New Hashtable

      While drMyDataReader.MoveNext
        ' Keys are the numeric CODICESPECIFICA, so later code finds a specification by its code
        ' and not by position; a non-numeric code, or a code repeated for the same product, throws
        ' in Parse or Add and the whole lookup returns Nothing.
        hshElements.Add(Integer.Parse(drMyDataReader.Current.Item("CODICESPECIFICA")),
                        RiempiStrutturaProdotto_SpecificaTecnica(drMyDataReader))
      End While

      Return hshElements

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  '----------------------------------------------------------------------------------
  ' Inserisce le specifiche tecniche del tipo di prodotto nel prodotto
  ' effetua Overload
  '----------------------------------------------------------------------------------
  Public Function InserisciSpecificheTecniche(ByVal CodiceProdotto As String, ByVal CodiceModello As String) As Boolean
    'routine di apertura database
    Dim DBdata As OdbcConnection = New OdbcConnection
    ' Declared before Try so the Catch rolls back only when BeginTransaction was reached.
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      ' The inner overload reports failure with False instead of throwing, so it is turned into an
      ' exception here to reach the rollback.
      If Not Me.InserisciSpecificheTecniche(DBdata, DBdataTran, CodiceProdotto, CodiceModello) Then
        Throw New Exception("er_InserisciSpecificheTecniche")
      End If

      DBdataTran.Commit()
      DBdata.Close()
      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If (Not DBdataTran Is Nothing) Then DBdataTran.Rollback()
      Return False
    Finally
      If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Never commits or rolls back; on False the caller must roll back the transaction it passed in.
  ''' </summary>
  Public Function InserisciSpecificheTecniche(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceModello As String) As Boolean
    Try
      'ricavo la chiave da usare
      Dim CheyInUse As Integer = 1
      Dim sql As String
      ' The new key is one above the current maximum of the whole table, or 1 when the table is
      ' empty, because ExecuteScalar then gives DBNull, which concatenated with an empty string
      ' becomes empty. Example: a maximum of 41 gives key 42.
      sql = "SELECT MAX(CHIAVE) FROM velvoro_an_prod_spetec"
      Dim cmm As New OdbcCommand(sql, DBdata, DBdataTran)
      Dim rs As String = cmm.ExecuteScalar & ""
      If rs <> "" Then CheyInUse = Int32.Parse(rs) + 1

      ' If the model lookup fails this is Nothing and the insert is stopped. A model with no rows
      ' gives an empty table, and every column gets the default value from the Else branch.
      Dim hshElements As Hashtable = RecuperaSpecificheTecniche_DaProdotto(DBdata, DBdataTran, CodiceModello)
      If hshElements Is Nothing Then Throw New Exception("er_RecuperaSpecificheTecniche_DaProdotto")

      '----------------------------------------------------------
      ' Preparo la query di inserimento 
      '----------------------------------------------------------
      sql = "INSERT INTO velvoro_an_prod_spetec"
      ' After the ten fixed columns, the 49 columns from NUMERO to TIPOPRODOTTO follow the order
      ' of specification codes 1 to 49, so code i fills the i-th of them; the loop below must emit
      ' exactly one value per code in that order.
      sql = sql & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CODICEPRODOTTO,NUMERO,TESTTYPE,TESTNUMBER,NBLOWERS,DIAMBLOWERS,LBLOWERS,BLOWERSTYPE,HOUSETYPE,"
      sql = sql & "NFANBLADE,FANBLADEDIAM,FANBLADEPITCH,FANBLADETYPE,RINGTYPE,LAMINATION,POLES,LENGHT,NWINDING,ELCOFORM,M3HFREE,WINFREE,RPMFREE,DBAFREE,MMH2OFREE,M3HMAX,MMH2OMAX,RPMMAX,WINMAX,"
      sql = sql & "SPECRATIO,EFFCAT,MEASCAT,VARSPEED,MAXH,H2013,H2015,GH,GH2013,GH2015,VENTILATORTYPE,PHASE,SPEED,NOMVOLT,VMIN,VMAX,HZ,WNOM,AUTOTRANSFORMER,MICROF,ERP,TIPOPRODOTTO)"
      ' Fixed values: in-use flag 0, the current timestamp, the logged-in user and application, an
      ' empty STATO, the company through ValidateString, the new key and the target product.
      sql = sql & " VALUES(0,'','',"
      sql = sql & "CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
      sql = sql & "'','" & Utility.ValidateString(Login.Azienda, MatchType.UCase) & "',"
      sql = sql & CheyInUse & ","
      sql = sql & "'" & Replace(CodiceProdotto, "'", "''") & "',"
      Dim tmp As Decimal = 0
      ' Walks codes 1 to 49 in column order, looking up each code in the model's table.
      For i As Integer = 1 To 49
        If hshElements IsNot Nothing AndAlso Not hshElements Is DBNull.Value AndAlso hshElements.ContainsKey(i) Then

          ' The three groups together hold all 49 codes, so every present code adds one value;
          ' codicespecifica is read late-bound and matched against string literals.
          Select Case hshElements.Item(i).codicespecifica
            '-------------------------------------
            ' Pescaggio valori stringhe salvo chiave da decodifica su nome campo
            ' nelle proprietà
            '-------------------------------------
            'non aggiungo il nome della proprietà perchè è già in tabella
            Case "1", "4", "5", "6", "9", "10", "11", "15", "16", "19", "20", "21", "23", "24", "25", "26", "27", "28", "39", "41", "42", "43", "45"
              ' These codes are read from the text value, trimmed and parsed with the invariant
              ' culture, so " 12.5 " is written as 12.5; an empty or non-numeric text throws and
              ' stops the whole insert, with the column and new key in the message.
              Dim valoreChiave As String = (hshElements.Item(i).valoretestuale & "").Trim
              If Decimal.TryParse(valoreChiave, NumberStyles.Float, CultureInfo.InvariantCulture, tmp) Then
                sql = sql & tmp.ToString(CultureInfo.InvariantCulture) & ","
              Else
                Throw New Exception("ErroreAllaColonna_" & i & "_EAllaRiga_" & CheyInUse)
              End If
              '-------------------------------------
              ' Pescaggio valori stringhe me le faccio dare dal repository
              '-------------------------------------
            Case "2", "3", "7", "8", "12", "13", "14", "17", "18", "29", "30", "31", "38", "40", "44", "46", "48", "49"
              ' Text codes are passed through Utility.ValidateString with MatchType.UCase and
              ' written as quoted literals.
              sql = sql & "'" & Utility.ValidateString(hshElements.Item(i).valoretestuale, MatchType.UCase) & "',"
              '--------------------------------------------------------------
              ' Pescaggio valori numerici 
              '--------------------------------------------------------------
            Case "22", "32", "33", "34", "35", "36", "37", "47"
              ' Unlike the first group, an empty text here is written as 0 instead of failing.
              If (hshElements.Item(i).valoretestuale & "").Trim <> "" Then
                '---------------------------------------------------------------
                ' valori numerici salvati in un campo valoretsting
                ' faccio il cast per salvare in sql
                '---------------------------------------------------------------
                If Decimal.TryParse(hshElements.Item(i).valoretestuale, tmp) Then
                  ' Parsing uses the current culture, then the value is rounded to six decimals
                  ' and any comma becomes a dot so SQL gets a decimal point. With a comma-decimal
                  ' culture, "3,1415926" becomes 3.141593.
                  sql = sql & Math.Round(tmp, 6).ToString.Replace(",", ".") & ","
                Else
                  Throw New Exception("ErroreAllaColonna_" & i & "_EAllaRiga_" & CheyInUse)
                End If
              Else
                'se la stringa è vuota echo 0 (es ufficio tecnico salva nome prodotto utilizzando solo i valori nella tabella dei composizione o alti vanno valorizzati)
                sql = sql & "0,"
              End If

          End Select
        Else '--------------------------------------------------------------------
          ' A code missing from the model still gets a placeholder, 0 or an empty string chosen by
          ' code, so the value count keeps matching the column list.
          Select Case i
            Case "1", "4", "5", "6", "9", "10", "11", "15", "16", "19", "20", "21", "23", "24", "25", "26", "27", "28", "39", "41", "42", "43", "45"
              sql = sql & "0,"
            Case "2", "3", "7", "8", "12", "13", "14", "17", "18", "29", "30", "38", "40", "44", "46", "48", "49"
              sql = sql & "'',"
            Case "22", "31", "32", "33", "34", "35", "36", "37", "47"
              sql = sql & "0,"
          End Select
        End If
      Next

      ' Every value above ends with a comma, so the last one is trimmed before the closing
      ' parenthesis.
      If sql.EndsWith(",") Then
        sql = sql.TrimEnd(","c)
      End If

      sql = sql & ")"
      cmm = New OdbcCommand(sql, DBdata, DBdataTran)
      ' Only exactly one inserted row counts as success; anything else returns False to the
      ' caller.
      If Not (cmm.ExecuteNonQuery = 1) Then
        Throw New Exception("er_InserisciSpecificheTecniche")
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' No return type is declared, so callers get an Object holding the Boolean. It commits only when
  ''' the move reports success and otherwise rolls back.
  ''' </summary>
  Public Function OrdinaSpecificheSpostaInAlto(ByVal ChiaveSpecifica As Integer)
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      ' CBool converts the Object returned by the inner overload, which also has no declared
      ' return type.
      Dim retval As Boolean = CBool(OrdinaSpecificheSpostaInAlto(DBdata, DBdataTran, ChiaveSpecifica))
      If Not retval Then Throw New Exception("er_OrdinaSpecificheSpostaInAlto")
      DBdataTran.Commit()
      DBdata.Close()
      Return retval
    Catch ex As Exception
      If (Not DBdataTran Is Nothing) Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Works inside the caller's transaction and leaves commit or rollback to it; it returns True
  ''' also when the row is already first and nothing moves.
  ''' </summary>
  Public Function OrdinaSpecificheSpostaInAlto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSpecifica As Integer)
    Try
      Dim sql As String
      Dim rs As Object
      Dim cmm As OdbcCommand

      Dim Objcurrent As FunzioniProdotti.Prodotto_SpecificaTecnica = RecuperaProdotto_SpecificaTecnica(DBdata, DBdataTran, ChiaveSpecifica)
      ' A key of 0 or less means the row was not found.
      If Objcurrent.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaSpecifica")
      Dim OrdinamentoCurrent As Integer = Objcurrent.Ordinamento

      'recupero  la chiave della riga precedente
      Dim ChiaveRigaPrecedente As Integer = 0
      ' Finds the nearest preceding row of the same product and company: ORDINAMENTO strictly
      ' below the current one, sorted descending, and ExecuteScalar keeps only the first row's
      ' CHIAVE. Example: with orders 10, 20 and 30 and the current row at 30, this picks the row
      ' at 20.
      sql = "SELECT CHIAVE FROM an_prod_spetec WHERE CODICEPRODOTTO='" & Utility.ValidateString(Objcurrent.CodiceProdotto, MatchType.UCase) & "'"
      sql = sql & " AND DITTA='" & Replace(Login.Azienda, "'", "''") & "'"
      sql = sql & " AND ORDINAMENTO<" & Objcurrent.Ordinamento
      sql = sql & " ORDER BY ORDINAMENTO DESC"
      cmm = New OdbcCommand(sql, DBdata, DBdataTran)
      rs = cmm.ExecuteScalar()
      ' With no row found, because the current row is first, the key stays 0 and the swap is
      ' skipped.
      If rs IsNot Nothing AndAlso Not rs Is DBNull.Value Then ChiaveRigaPrecedente = Integer.Parse(rs)

      'se la trovo eseguo lo spostamento
      If ChiaveRigaPrecedente > 0 Then

        'recupero l'ordinamento
        Dim ObjPrecedente As FunzioniProdotti.Prodotto_SpecificaTecnica = RecuperaProdotto_SpecificaTecnica(DBdata, DBdataTran, ChiaveRigaPrecedente)
        If ObjPrecedente.Chiave <= 0 Then Throw New Exception("er_er_RecuperaRigaSpecifica")
        Dim OrdinamentoPrecedente As Integer = ObjPrecedente.Ordinamento

        Dim sqlw As New Specialized.StringCollection
        ' Swaps the two ORDINAMENTO values, each update restricted by CHIAVE and required to touch
        ' exactly one row: with current 30 and previous 20, the current row becomes 20 and the
        ' previous one 30. OrdinamentoCurrent was saved beforehand, so the second update writes
        ' the original value.
        sqlw.Add("CHIAVE=" & Objcurrent.Chiave)
        If Not Utility.SetFlag(DBdata, DBdataTran, "an_prod_spetec", OrdinamentoPrecedente, "ORDINAMENTO", sqlw) = 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

        sqlw.Clear()
        sqlw.Add("CHIAVE=" & ObjPrecedente.Chiave)
        If Not Utility.SetFlag(DBdata, DBdataTran, "an_prod_spetec", OrdinamentoCurrent, "ORDINAMENTO", sqlw) = 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same wrapper shape as the move up, calling the transactional move-down overload; it returns an
  ''' Object holding the Boolean, and False after a rollback on any failure.
  ''' </summary>
  Public Function OrdinaSpecificheSpostaInBasso(ByVal ChiaveSpecifica As Integer)
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      Dim retval As Boolean = CBool(OrdinaSpecificheSpostaInBasso(DBdata, DBdataTran, ChiaveSpecifica))
      If Not retval Then Throw New Exception("er_OrdinaSpecificheSpostaInBasso")
      DBdataTran.Commit()
      DBdata.Close()
      Return retval
    Catch ex As Exception
      If (Not DBdataTran Is Nothing) Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

End Class
