' Reads print configurations from the company database and checks that company default formats in
' an_stampanti are not reused. The lookups by key, the key-for-printing lookup and the list lookup
' each come in three overloads: one opens and closes its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes an optional transaction,
' with the first two delegating to the last. Rows from pw_config_xstampa are turned into
' ConfigurazioneStampa objects by a shared private mapper and then enriched. A missing print queue
' is filled from an_stampanti using the configured printer as the key, and, for configurations
' with no user, the printer is swapped for the user's mapping in pw_config_xstampa_prt. Errors are
' logged and turned into Nothing, False or an empty string instead of being thrown.
Imports TelnoVan

Partial Public Class FunzioniStampe

  ''' <summary>
  ''' Returns True when no entry of the comma-separated Aziendale already appears in the AZIENDALE
  ''' column of an an_stampanti row of the current company. Passing the row's own key in
  ''' ChiaveDaNonControllare keeps an edited row from clashing with itself. A blank Aziendale
  ''' returns True without querying. The method returns False on the first clash and also on any
  ''' error, so a False result alone does not tell a duplicate from a failure.
  ''' </summary>
  Public Function ControllaFormatoAziendalePredefinitoUnivoco(ByRef DBdata As Odbc.OdbcConnection, ByVal Aziendale As String, ByVal ChiaveDaNonControllare As String) As Boolean
    Try
      If Trim(Aziendale) <> "" Then
        Dim Aziendali() As String = Aziendale.Split(","c)
        For Each az As String In Aziendali
          ' Blank entries, such as the empty item in "A1,,B2", are skipped without a query.
          If Trim(az) <> "" Then
            Dim cmd1 As String = "SELECT COUNT(*) FROM an_stampanti WHERE DITTA='" & Login.Azienda & "'"
            cmd1 = cmd1 & " AND (AZIENDALE=? OR AZIENDALE LIKE ? OR AZIENDALE LIKE ? OR AZIENDALE LIKE ?)"
            ' ODBC binds "?" placeholders by position, so this condition must match the one that
            ' adds the CHIAVE parameter, and the parameters must be added in placeholder order.
            If ChiaveDaNonControllare <> "" Then cmd1 = cmd1 & " AND CHIAVE<>?"
            Dim cmdCheck As New Odbc.OdbcCommand(cmd1, DBdata)
            ' The entry is matched as a whole item of the comma-separated AZIENDALE list, so "A1" does
            ' not count as present in a row holding "A10".
            cmdCheck.Parameters.AddWithValue("@AZIENDALE", az)
            ' For az = "A1", the four parameters "A1", "A1,%", "%,A1" and "%,A1,%" match rows
            ' holding "A1", "A1,B2", "B2,A1" and "B2,A1,C3" respectively.
            cmdCheck.Parameters.AddWithValue("@AZIENDALE_INIZIO", az & ",%")
            cmdCheck.Parameters.AddWithValue("@AZIENDALE_FINE", "%," & az)
            cmdCheck.Parameters.AddWithValue("@AZIENDALE_MEZZO", "%," & az & ",%")
            If ChiaveDaNonControllare <> "" Then cmdCheck.Parameters.AddWithValue("@CHIAVE", ChiaveDaNonControllare)
            ' Any non-zero count ends the check at once with False; the remaining entries are not
            ' queried.
            If cmdCheck.ExecuteScalar > 0 Then Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "PWNET")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies the row the enumerator currently points at into a new ConfigurazioneStampa, so the
  ''' caller must already have called MoveNext. Columns are read by name. Any failing read or
  ''' assignment, such as a missing column, is logged and yields Nothing instead of a partly filled
  ''' object.
  ''' </summary>
  Private Function RiempiStrutturaConfigurazioneEtichetta(ByVal RigheDati As IEnumerator) As ConfigurazioneStampa
    Try
      Dim Config As ConfigurazioneStampa
      Config = New ConfigurazioneStampa
      Config.Chiave = RigheDati.Current("CHIAVE")
      Config.Causale = RigheDati.Current("CAUSALE")
      Config.Tipologia = RigheDati.Current("TIPOLOGIA")
      Config.Prodotto = RigheDati.Current("PRODOTTO")
      Config.Formato = RigheDati.Current("FORMATO")
      Config.Stampante = RigheDati.Current("STAMPANTE")
      Config.Loghi = RigheDati.Current("LOGHI")
      Config.Nazione = RigheDati.Current("NAZIONE")
      Config.Elemento = RigheDati.Current("ELEMENTO")
      Config.modCopie = RigheDati.Current("MODCOPIE")
      Config.Copie = RigheDati.Current("COPIE")
      Config.utente = RigheDati.Current("UTENTE")
      Config.Sovrascrivi = RigheDati.Current("SOVRASCRIVI")
      Config.AutoStampa = RigheDati.Current("AUTOSTAMPA")
      Config.CodaStampa = RigheDati.Current("CODASTAMPA")
      Config.IncrementaEtich = RigheDati.Current("INCREMENTAETICH")
      Config.UtilizzaPalletID = RigheDati.Current("UTILIZZAPALLETID")
      Config.RichiediElemento = RigheDati.Current("RICHIEDIELEMENTO")
      Return Config
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Builds a ConfigurazioneStampante from the current row of the enumerator, reading the CHIAVE,
  ''' UTENTE, STAMPANTEORI and STAMPANTE columns. Like the label mapper, it needs MoveNext to have
  ''' been called first and returns Nothing after logging on failure.
  ''' </summary>
  Private Function RiempiStrutturaConfigurazioneStampante(ByVal RigheDati As IEnumerator) As ConfigurazioneStampante
    Try
      Dim Config As ConfigurazioneStampante
      Config = New ConfigurazioneStampante
      Config.Chiave = RigheDati.Current("CHIAVE")
      Config.Utente = RigheDati.Current("UTENTE")
      Config.StampanteOri = RigheDati.Current("STAMPANTEORI")
      Config.Stampante = RigheDati.Current("STAMPANTE")
      Return Config
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Uses a private connection for a single lookup and delegates with no transaction.
  ''' </summary>
  Public Function RecuperaConfigurazioneDaChiave(ByVal Chiave As Integer) As ConfigurazioneStampa
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OutConfig As ConfigurazioneStampa
      OutConfig = RecuperaConfigurazioneDaChiave(DBdata, Nothing, Chiave)
      DBdata.Close()
      Return OutConfig
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' The Close in the Try block is skipped when Open or the lookup throws, so this one releases
      ' the connection on that path.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function
  ''' <summary>
  ''' Lets a caller reuse an already open connection when no transaction is involved.
  ''' </summary>
  Public Function RecuperaConfigurazioneDaChiave(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As ConfigurazioneStampa
    Try
      Return RecuperaConfigurazioneDaChiave(DBdata, Nothing, Chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Returns the pw_config_xstampa row whose CHIAVE equals the given integer. When no row matches,
  ''' the freshly created empty ConfigurazioneStampa is returned rather than Nothing. When several
  ''' rows match, the last one read wins.
  ''' </summary>
  Public Function RecuperaConfigurazioneDaChiave(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As ConfigurazioneStampa
    Try
      Dim OutConfig As New ConfigurazioneStampa

      Dim cmd As String = "SELECT * FROM pw_config_xstampa WHERE  CHIAVE=" & Chiave

      Dim dbTabella As Odbc.OdbcCommand = New Odbc.OdbcCommand(cmd, DBdata)
      ' A command must be enlisted in a transaction pending on its connection, otherwise the ODBC
      ' provider refuses to run it.
      If Not DBdataTran Is Nothing Then dbTabella = New Odbc.OdbcCommand(cmd, DBdata, DBdataTran)
      Dim dbT_adapter As New Odbc.OdbcDataAdapter(dbTabella)
      Dim dbT_data As New DataTable
      dbT_adapter.Fill(dbT_data)
      Dim dbT_row As IEnumerator = dbT_data.Rows.GetEnumerator

      While dbT_row.MoveNext
        OutConfig = RiempiStrutturaConfigurazioneEtichetta(dbT_row)
      End While
      Return OutConfig
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Same key lookup as RecuperaConfigurazioneDaChiave, but the result is then completed for
  ''' printing with the queue and the user's printer.
  ''' </summary>
  Public Function RecuperaConfigurazioneDaChiaveToPrint(ByVal Chiave As Integer, ByVal Utente As String) As ConfigurazioneStampa
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OutConfig As ConfigurazioneStampa
      OutConfig = RecuperaConfigurazioneDaChiaveToPrint(DBdata, Nothing, Chiave, Utente)
      DBdata.Close()
      Return OutConfig
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function
  Public Function RecuperaConfigurazioneDaChiaveToPrint(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal Utente As String) As ConfigurazioneStampa
    Try
      Return RecuperaConfigurazioneDaChiaveToPrint(DBdata, Nothing, Chiave, Utente)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' First reads the row by key, then fills an empty CodaStampa from an_stampanti, then swaps the
  ''' printer via pw_config_xstampa_prt. The queue step runs first, so the queue comes from the
  ''' originally configured printer even when the printer is later replaced.
  ''' </summary>
  Public Function RecuperaConfigurazioneDaChiaveToPrint(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Utente As String) As ConfigurazioneStampa
    Try
      Dim OutConfig As New ConfigurazioneStampa

      Dim cmd As String = "SELECT * FROM pw_config_xstampa WHERE  CHIAVE=" & Chiave

      Dim dbTabella As Odbc.OdbcCommand = New Odbc.OdbcCommand(cmd, DBdata)
      If Not DBdataTran Is Nothing Then dbTabella = New Odbc.OdbcCommand(cmd, DBdata, DBdataTran)
      Dim dbT_adapter As New Odbc.OdbcDataAdapter(dbTabella)
      Dim dbT_data As New DataTable
      dbT_adapter.Fill(dbT_data)
      Dim dbT_row As IEnumerator = dbT_data.Rows.GetEnumerator

      While dbT_row.MoveNext
        OutConfig = RiempiStrutturaConfigurazioneEtichetta(dbT_row)
      End While
      ' RECUPERA LA CODASTAMPA DA an_stampanti SE IN config_xstampa NON È VALORIZZATA
      If OutConfig.CodaStampa = "" Then
        ' Accepts printer rows of the current company or with no company, and only active rows,
        ' meaning those with STATO empty or NULL.
        cmd = "SELECT CODASTAMPA FROM an_stampanti WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
        cmd = cmd & " AND (STATO IS NULL OR STATO='') AND CHIAVE=? "
        If DBdataTran Is Nothing Then
          dbTabella = New Odbc.OdbcCommand(cmd, DBdata)
        Else
          dbTabella = New Odbc.OdbcCommand(cmd, DBdata, DBdataTran)
        End If
        ' If(…, "") turns a Nothing printer into an empty string, so the parameter always carries
        ' a string.
        dbTabella.Parameters.AddWithValue("@CHIAVE", If(OutConfig.Stampante, ""))
        dbT_adapter = New Odbc.OdbcDataAdapter(dbTabella)
        dbT_data = New DataTable
        dbT_adapter.Fill(dbT_data)
        dbT_row = dbT_data.Rows.GetEnumerator

        While dbT_row.MoveNext
          OutConfig.CodaStampa = dbT_row.Current("CODASTAMPA")
          ' Only the first matching printer row is used.
          Exit While
        End While
      End If

      ' The swap happens only when the configuration has no user of its own and a caller user is
      ' given. In that case the mapping for this user and original printer replaces Stampante,
      ' provided its target printer is non-empty.
      If OutConfig.utente = "" AndAlso Trim(Utente) <> "" Then
        cmd = "SELECT * FROM pw_config_xstampa_prt WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND  UTENTE=? AND STAMPANTEORI=? AND STAMPANTE<>''"
        If DBdataTran Is Nothing Then
          dbTabella = New Odbc.OdbcCommand(cmd, DBdata)
        Else
          dbTabella = New Odbc.OdbcCommand(cmd, DBdata, DBdataTran)
        End If
        dbTabella.Parameters.AddWithValue("@UTENTE", Utente)
        dbTabella.Parameters.AddWithValue("@STAMPANTEORI", If(OutConfig.Stampante, ""))
        dbT_adapter = New Odbc.OdbcDataAdapter(dbTabella)
        dbT_data = New DataTable
        dbT_adapter.Fill(dbT_data)
        dbT_row = dbT_data.Rows.GetEnumerator

        While dbT_row.MoveNext
          OutConfig.Stampante = dbT_row.Current("STAMPANTE")
          ' As with the queue, only the first mapping row is taken.
          Exit While
        End While
      End If

      Return OutConfig
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Opens its own connection for the list lookup and closes it in every case.
  ''' </summary>
  Public Function RecuperaConfigurazioni(ByVal TipologiaDoc As Tipologia, ByVal Causale As String, ByVal Prodotto As String, ByVal Nazione As Integer, ByVal Elemento As String, ByVal Utente As String, Optional ByVal FindFormato As String = "", Optional ByVal FindStampante As String = "") As ArrayList
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OutConfig As ArrayList
      OutConfig = RecuperaConfigurazioni(DBdata, Nothing, TipologiaDoc, Causale, Prodotto, Nazione, Elemento, Utente, FindFormato, FindStampante)
      DBdata.Close()
      Return OutConfig
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function
  Public Function RecuperaConfigurazioni(ByRef DBdata As Odbc.OdbcConnection, ByVal TipologiaDoc As Tipologia, ByVal Causale As String, ByVal Prodotto As String, ByVal Nazione As Integer, ByVal Elemento As String, ByVal Utente As String, Optional ByVal FindFormato As String = "", Optional ByVal FindStampante As String = "") As ArrayList
    Try
      Return RecuperaConfigurazioni(DBdata, Nothing, TipologiaDoc, Causale, Prodotto, Nazione, Elemento, Utente, FindFormato, FindStampante)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Builds a filter in which each criterion matches either a generic row (NULL, empty or 0) or the
  ''' given value. Each further step then narrows or completes the rows read. The result is Nothing
  ''' only on error and an empty list when nothing matches.
  ''' </summary>
  Public Function RecuperaConfigurazioni(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipologiaDoc As Tipologia, ByVal Causale As String, ByVal Prodotto As String, ByVal Nazione As Integer, ByVal Elemento As String, ByVal Utente As String, Optional ByVal FindFormato As String = "", Optional ByVal FindStampante As String = "") As ArrayList
    Try
      Dim ArrayConfig As New ArrayList
      Dim ArrayOutConfig As ArrayList = Nothing
      Dim cmd As String = "SELECT * FROM pw_config_xstampa  WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
      Select Case TipologiaDoc
        ' For these document types only rows with exactly this TIPOLOGIA qualify; generic rows are
        ' not accepted.
        Case Tipologia.EtichVettore, Tipologia.Cespite, Tipologia.Ubicazioni, Tipologia.PrelDDTVen, Tipologia.EtichettaReclamo, Tipologia.TavolaProdotto,
              Tipologia.DistintaOrdineProduzione
          cmd = cmd & " AND  TIPOLOGIA=" & TipologiaDoc
        Case Else
          cmd = cmd & " AND (TIPOLOGIA IS NULL OR TIPOLOGIA=" & Tipologia.Vuoto
          ' With Tipologia.Vuoto only generic rows qualify; any other type also accepts rows of
          ' that exact type.
          If TipologiaDoc <> Tipologia.Vuoto Then cmd = cmd & " OR TIPOLOGIA=" & TipologiaDoc
          cmd = cmd & ")"
      End Select
      'CAUSALE
      cmd = cmd & " AND (CAUSALE IS NULL OR CAUSALE=''"
      ' A blank Causale adds no alternative, leaving only rows without a causale.
      If Trim(Causale) <> "" Then cmd = cmd & " OR CAUSALE='" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.Intero) & "'"
      cmd = cmd & ")"
      'PRODOTTO
      cmd = cmd & " AND (PRODOTTO IS NULL OR PRODOTTO=''"
      If Trim(Prodotto) <> "" Then cmd = cmd & " OR PRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Intero) & "'"
      cmd = cmd & ")"
      'NAZIONE
      cmd = cmd & " AND (NAZIONE IS NULL OR NAZIONE=0"
      ' Nazione 0 means "no country", both as input and as the generic value stored in rows.
      If Nazione <> 0 Then cmd = cmd & " OR NAZIONE=" & Nazione
      cmd = cmd & ")"
      'ELEMENTO
      cmd = cmd & " AND (ELEMENTO IS NULL OR ELEMENTO=''"
      If Trim(Elemento) <> "" Then cmd = cmd & " OR ELEMENTO='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Intero) & "'"
      cmd = cmd & ")"
      'UTENTE
      cmd = cmd & " AND (UTENTE IS NULL OR UTENTE=''"
      If Trim(Utente) <> "" Then cmd = cmd & " OR UTENTE='" & Utility.ValidateString(Utente, TelnoVan.TelnoVan.MatchType.Intero) & "'"
      cmd = cmd & ")"
      ' FindFormato and FindStampante are strict filters: unlike the criteria above, they admit no
      ' generic rows.
      If Trim(FindFormato) <> "" Then cmd = cmd & " AND FORMATO='" & Utility.ValidateString(FindFormato, TelnoVan.TelnoVan.MatchType.Intero) & "'"
      If Trim(FindStampante) <> "" Then cmd = cmd & " AND STAMPANTE='" & Utility.ValidateString(FindStampante, TelnoVan.TelnoVan.MatchType.Intero) & "'"
      ' With descending order, non-empty values sort ahead of empty strings and 0, so rows with
      ' more specific company and causale values come first.
      cmd = cmd & " ORDER BY DITTA DESC, CAUSALE DESC, TIPOLOGIA DESC,PRODOTTO DESC,NAZIONE DESC,ELEMENTO DESC,UTENTE DESC"

      Dim dbTabella As Odbc.OdbcCommand = Nothing
      If Not DBdataTran Is Nothing Then
        dbTabella = New Odbc.OdbcCommand(cmd, DBdata, DBdataTran)
      Else
        dbTabella = New Odbc.OdbcCommand(cmd, DBdata)
      End If
      Dim dbT_adapter As New Odbc.OdbcDataAdapter(dbTabella)
      Dim dbT_data As New DataTable
      dbT_adapter.Fill(dbT_data)
      Dim dbT_row As IEnumerator = dbT_data.Rows.GetEnumerator

      While dbT_row.MoveNext
        ArrayConfig.Add(RiempiStrutturaConfigurazioneEtichetta(dbT_row))
      End While

      '*************CONFIGURAZIONI Sovrascritte   (derivazione configurazioni formati dal piu generico al piu specifico)
      Dim ArrayOutAppoggio1 As New ArrayList
      Dim ConfigSovrascrivi As Boolean = False
      ' Both branches keep exactly the rows whose Sovrascrivi equals
      ' SovrascriviDefault.Sovrascrivi, in query order.
      For Each Config As ConfigurazioneStampa In ArrayConfig
        If ConfigSovrascrivi = False Then
          If Config.Sovrascrivi = SovrascriviDefault.Sovrascrivi Then
            ConfigSovrascrivi = True
            ArrayOutAppoggio1.Add(Config)
          End If
        Else
          If Config.Sovrascrivi = SovrascriviDefault.Sovrascrivi Then
            ArrayOutAppoggio1.Add(Config)
          End If
        End If
      Next
      ' If at least one row carries the Sovrascrivi flag, only the flagged rows are returned. For
      ' example, a generic row and a flagged specific row give just the specific row, while two
      ' unflagged rows are both kept.
      If ArrayOutAppoggio1.Count > 0 Then
        ArrayOutConfig = ArrayOutAppoggio1
      Else
        ArrayOutConfig = ArrayConfig
      End If

      'RECUPERA LA CODASTAMPA DA an_stampanti SE IN config_xstampa NON È VALORIZZATA-------------------
      Dim ArrayOutAppoggio2 As New ArrayList
      For Each Config As ConfigurazioneStampa In ArrayOutConfig
        ' Only configurations without their own queue are looked up, with the same company and
        ' STATO rules as the single-key path.
        If Config.CodaStampa = "" Then
          cmd = "SELECT CODASTAMPA FROM an_stampanti WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
          cmd = cmd & " AND (STATO IS NULL OR STATO='') AND CHIAVE=? "
          If DBdataTran Is Nothing Then
            dbTabella = New Odbc.OdbcCommand(cmd, DBdata)
          Else
            dbTabella = New Odbc.OdbcCommand(cmd, DBdata, DBdataTran)
          End If
          dbTabella.Parameters.AddWithValue("@CHIAVE", If(Config.Stampante, ""))
          dbT_adapter = New Odbc.OdbcDataAdapter(dbTabella)
          dbT_data = New DataTable
          dbT_adapter.Fill(dbT_data)
          dbT_row = dbT_data.Rows.GetEnumerator

          While dbT_row.MoveNext
            ' Unlike the single-key version, every matching row is applied here, so when several
            ' match the last one's CODASTAMPA remains.
            Config.CodaStampa = dbT_row.Current("CODASTAMPA")
          End While
        End If
        ArrayOutAppoggio2.Add(Config)
      Next

      'SOSTITUISCE LA STAMPANTE CON QUELLA ASSOCIATA ALL'UTENTE IN pw_config_xstampa_prt
      Dim ArrayOutAppoggio3 As New ArrayList
      For Each Config As ConfigurazioneStampa In ArrayOutAppoggio2
        ' Same user printer swap as in RecuperaConfigurazioneDaChiaveToPrint, applied to each
        ' configuration after its queue has been resolved.
        If Config.utente = "" AndAlso Trim(Utente) <> "" Then
          cmd = "SELECT * FROM pw_config_xstampa_prt WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND  UTENTE=? AND STAMPANTEORI=? AND STAMPANTE<>''"
          If DBdataTran Is Nothing Then
            dbTabella = New Odbc.OdbcCommand(cmd, DBdata)
          Else
            dbTabella = New Odbc.OdbcCommand(cmd, DBdata, DBdataTran)
          End If
          dbTabella.Parameters.AddWithValue("@UTENTE", Utente)
          dbTabella.Parameters.AddWithValue("@STAMPANTEORI", If(Config.Stampante, ""))
          dbT_adapter = New Odbc.OdbcDataAdapter(dbTabella)
          dbT_data = New DataTable
          dbT_adapter.Fill(dbT_data)
          dbT_row = dbT_data.Rows.GetEnumerator

          While dbT_row.MoveNext
            ' Every mapping row is applied, so the last match read decides the printer.
            Config.Stampante = dbT_row.Current("STAMPANTE")
          End While
        End If
        ArrayOutAppoggio3.Add(Config)
      Next

      Return ArrayOutAppoggio3
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Opens its own connection, delegates to the overload taking a connection and transaction with
  ''' no transaction, and returns an empty string if anything fails.
  ''' </summary>
  Public Function RecuperaStampanteOri(ByVal Utente As String, ByVal Stampante As String) As String
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim OutStampante As String
      OutStampante = RecuperaStampanteOri(DBdata, Nothing, Utente, Stampante)
      DBdata.Close()
      Return OutStampante
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

End Class
