' Groups sales delivery notes (rows of dt_ddtven_head keyed by CHIAVE) into routes, checks that
' notes on one route agree on carrier, delivery mode and shipping mode, and reads or inserts
' pickup time-window rows in dt_ddtven_fascerit. Several operations come as an outer form that
' opens its own connection (and a transaction for the route and insert work) and an inner form
' that takes the caller's connection and transaction. Each method logs its own exceptions and
' reports failure as False, "", -1 or Nothing. New route numbers come from the private
' CalcolaRotta, and UnisciRotte and SeparaRotte then write each number to the ROTTA counter in the
' same transaction.
Imports System.Data.Odbc
Partial Public Class FunzioniDDTVendita

  ''' <summary>
  ''' Puts every listed note (comma-separated CHIAVE values) on one route, in the caller's
  ''' transaction. With NuovaRotta given, that route is used as is; otherwise the route is taken
  ''' from the notes or newly drawn.
  ''' </summary>
  Public Function UnisciRotte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviDDT As String, Optional ByVal NuovaRotta As String = "") As Boolean
    UnisciRotte = False
    Try
      ' With no route passed in, the notes themselves supply the route, so a group that already
      ' has one keeps it.
      If If(NuovaRotta, "").Trim = "" Then
        Dim ChiaviDDT() As String = ListaChiaviDDT.Split(","c)
        ' ODBC binds "?" placeholders by position and ignores parameter names, so there is one
        ' placeholder per key. MIN skips NULL and empty routes, and COALESCE turns "no route at
        ' all" into ''.
        Dim strSQL As String = "SELECT COALESCE(MIN(NULLIF(ROTTA,'')),'') AS ROTTA FROM dt_ddtven_head WHERE CHIAVE IN (" & String.Join(",", Enumerable.Repeat("?", ChiaviDDT.Length)) & ")"
        Dim cmd As OdbcCommand = Nothing
        If DBdataTran Is Nothing Then
          cmd = New OdbcCommand(strSQL, DBdata)
        Else
          cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
        End If
        For Each ChiaveParametro As String In ChiaviDDT
          cmd.Parameters.AddWithValue("@CHIAVE", ChiaveParametro)
        Next
        ' Example: keys "12,15,20" with routes '', 'R5' and 'R3' give 'R3', because MIN compares
        ' text and skips the empty one.
        NuovaRotta = (cmd.ExecuteScalar & "").trim

        ' A fresh number is drawn only when none of the listed notes carries a route.
        If If(NuovaRotta, "").Trim = "" Then
          Dim F As New FunzioniPegasoWeb(Login)
          Dim CodiciNumDocRotta As ArrayList
          CodiciNumDocRotta = F.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA", Nothing)
          ' The draw uses the ROTTA counter keyed by the current four-digit year and skips numbers
          ' that notes or setups already use. The counter is then set with the drawn number in the
          ' caller's transaction.
          NuovaRotta = CalcolaRotta(DBdata, DBdataTran)
          If If(NuovaRotta, "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_ROTTA")
          F.SettaContatoreNumeroDoc(DBdata, DBdataTran, NuovaRotta, Date.Now.ToString("yyyy"), CodiciNumDocRotta)
        End If
      End If

      ' Int32.Parse checks each key before it is written into the condition text, so a non-numeric
      ' key raises and ends the method. SetFlag must report exactly one updated row; zero (unknown
      ' key) or more aborts with er_SetFlag. Notes updated before the failure stay changed in the
      ' caller's transaction until the caller rolls back.
      For Each ChiaveDDT In ListaChiaviDDT.Split(",")
        Dim CondizioneDDT As New System.Collections.Specialized.StringCollection
        CondizioneDDT.Add("CHIAVE=" & Int32.Parse(ChiaveDDT, System.Globalization.CultureInfo.InvariantCulture))
        If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_head", NuovaRotta, "ROTTA", CondizioneDDT) <> 1 Then Throw New Exception("er_SetFlag")
      Next
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      UnisciRotte = False
    End Try
  End Function

  ''' <summary>
  ''' Runs the key-list consistency check on a private connection and transaction, committing on
  ''' success and rolling back on failure or mismatch.
  ''' </summary>
  Public Function ControllaDatiRotteDaListaChiavi(ByVal ListaChiaviDDT As String) As Boolean
    ControllaDatiRotteDaListaChiavi = False

    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      ' A mismatch (False) is turned into an exception so that it takes the rollback path.
      If ControllaDatiRotteDaListaChiavi(DBdata, DBdataTran, ListaChiaviDDT) = False Then Throw New Exception("er_UnisciRotte")

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      ControllaDatiRotteDaListaChiavi = False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Returns True only when every listed note has the same carrier, delivery mode and shipping
  ''' mode. A NULL in one of those columns compares as unknown, so it does not count as a
  ''' difference.
  ''' </summary>
  Public Function ControllaDatiRotteDaListaChiavi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviDDT As String) As Boolean
    ControllaDatiRotteDaListaChiavi = False
    Try
      Dim strTarga As String = ""
      Dim strRimorchio As String = ""
      Dim strSedeTrasp As String = ""
      Dim bcontrollo As Boolean = True
      Dim ChiaviDDT() As String = ListaChiaviDDT.Split(","c)
      ' The same placeholder list feeds both the outer and the EXISTS IN clause, so the keys must
      ' be bound twice.
      Dim SegnapostiChiavi As String = String.Join(",", Enumerable.Repeat("?", ChiaviDDT.Length))
      Dim strSQL As String = "SELECT COUNT(*) FROM dt_ddtven_head AS D1 WHERE CHIAVE IN (" & SegnapostiChiavi & ") AND "
      strSQL += " EXISTS (SELECT 1 FROM dt_ddtven_head AS D2 WHERE CHIAVE IN (" & SegnapostiChiavi & ") AND "
      strSQL += " (D1.VETTORE<>D2.VETTORE OR D1.MODALITACONSEGNA <> D2.MODALITACONSEGNA OR D1.MODALITASPEDIZIONE <> D2.MODALITASPEDIZIONE))"

      Dim cmd As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        cmd = New OdbcCommand(strSQL, DBdata)
      Else
        cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      ' ODBC binds by position: this first pass fills the outer IN list and the next loop fills
      ' the inner one, so the two loops must stay in this order.
      For Each ChiaveParametro As String In ChiaviDDT
        cmd.Parameters.AddWithValue("@CHIAVE1", ChiaveParametro)
      Next
      For Each ChiaveParametro As String In ChiaviDDT
        cmd.Parameters.AddWithValue("@CHIAVE2", ChiaveParametro)
      Next
      ' Example: keys 1 and 2 with carriers 'A' and 'B' each find a differing partner, COUNT is 2
      ' and the check fails.
      If cmd.ExecuteScalar > 0 Then
        Return False
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ControllaDatiRotteDaListaChiavi = False
    End Try
  End Function

  ''' <summary>
  ''' Runs the route consistency check on a private connection and transaction, committing on
  ''' success and rolling back on failure or mismatch.
  ''' </summary>
  Public Function ControllaDatiRotte(ByVal Rotta As String) As Boolean
    ControllaDatiRotte = False

    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If ControllaDatiRotte(DBdata, DBdataTran, Rotta) = False Then Throw New Exception("er_controlladatirotte")

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      ControllaDatiRotte = False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Same test as the key-list check, but the group is every note already carrying the given route.
  ''' </summary>
  Public Function ControllaDatiRotte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Rotta As String) As Boolean
    ControllaDatiRotte = False
    Try
      Dim strTarga As String = ""
      Dim strRimorchio As String = ""
      Dim strSedeTrasp As String = ""
      Dim bcontrollo As Boolean = True
      Dim strSQL As String = "SELECT COUNT(*) FROM dt_ddtven_head AS D1 WHERE ROTTA = ? AND EXISTS "
      strSQL += " (SELECT CHIAVE FROM dt_ddtven_head AS D2 WHERE ROTTA = ? AND "
      strSQL += " (D1.VETTORE<>D2.VETTORE OR D1.MODALITACONSEGNA <> D2.MODALITACONSEGNA OR D1.MODALITASPEDIZIONE <> D2.MODALITASPEDIZIONE))"

      Dim cmd As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        cmd = New OdbcCommand(strSQL, DBdata)
      Else
        cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      ' Both placeholders get the same route; a null route is bound as '' and so checks the notes
      ' with an empty route.
      cmd.Parameters.AddWithValue("@ROTTA1", If(Rotta, ""))
      cmd.Parameters.AddWithValue("@ROTTA2", If(Rotta, ""))
      If cmd.ExecuteScalar > 0 Then
        Return False
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ControllaDatiRotte = False
    End Try
  End Function

  ''' <summary>
  ''' Tells whether a note with the given carrier and modes can sit on Rotta, by counting notes on
  ''' that route whose values differ; any such note means False.
  ''' </summary>
  Public Function ControllaCongruenzaRotte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Int32, ByVal Rotta As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String) As Boolean
    ControllaCongruenzaRotte = False
    Try
      Dim strSQL As String = "SELECT COUNT(*) FROM dt_ddtven_head WHERE  ROTTA = ? AND (VETTORE <> ? OR MODALITACONSEGNA <> ? OR MODALITASPEDIZIONE <> ?)"
      ' A positive ChiaveDDT leaves that note out, so a note already on the route is not compared
      ' with its own stored values; zero or less compares against every note on the route. Being
      ' an Int32, the key adds only digits to the SQL.
      If ChiaveDDT > 0 Then strSQL += " AND CHIAVE <> " & ChiaveDDT
      Dim cmd As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        cmd = New OdbcCommand(strSQL, DBdata)
      Else
        cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      cmd.Parameters.AddWithValue("@ROTTA", If(Rotta, ""))
      cmd.Parameters.AddWithValue("@VETTORE", If(Vettore, ""))
      cmd.Parameters.AddWithValue("@MODALITACONSEGNA", If(ModalitaConsegna, ""))
      cmd.Parameters.AddWithValue("@MODALITASPEDIZIONE", If(ModalitaSpedizione, ""))

      ' Example: route 'R3' holds one note with carrier 'A'; checking carrier 'B' counts 1 and
      ' returns False.
      If cmd.ExecuteScalar > 0 Then
        Return False
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ControllaCongruenzaRotte = False
    End Try
  End Function

  ''' <summary>
  ''' Splits the listed notes onto separate routes in a private transaction; any failure in the
  ''' inner form rolls back every change.
  ''' </summary>
  Public Function SeparaRotte(ByVal ListaChiaviDDT As String) As Boolean
    SeparaRotte = False

    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not SeparaRotte(DBdata, DBdataTran, ListaChiaviDDT) Then Throw New Exception("er_UnisciRotte")

      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      SeparaRotte = False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

    ''' <summary>
    ''' Gives each listed note its own newly drawn route, in the caller's transaction.
    ''' </summary>
    Public Function SeparaRotte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviDDT As String) As Boolean
        SeparaRotte = False
        Try
            Dim F As New FunzioniPegasoWeb(Login)

            Dim CodiciNumDocRotta As ArrayList
            CodiciNumDocRotta = F.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA", Nothing)
            For Each ChiaveDDT In ListaChiaviDDT.Split(",")
                ' Each draw comes after the previous note's counter update, so every note gets a
                ' different number.
                Dim NuovaRotta As String = CalcolaRotta(DBdata, DBdataTran)
                If If(NuovaRotta, "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_ROTTA")

                Dim CondizioneDDT As New System.Collections.Specialized.StringCollection
                CondizioneDDT.Add("CHIAVE=" & Int32.Parse(ChiaveDDT, System.Globalization.CultureInfo.InvariantCulture))
                If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_head", NuovaRotta, "ROTTA", CondizioneDDT) <> 1 Then Throw New Exception("er_SetFlag")

                ' The counter is set only after the note holds the number; if the update fails the
                ' whole loop aborts with the number in the message.
                If Not F.SettaContatoreNumeroDoc(DBdata, DBdataTran, NuovaRotta, Date.Now.ToString("yyyy"), CodiciNumDocRotta) Then Throw New Exception("er_SettaContatoreNumeroDoc_" & NuovaRotta)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SeparaRotte = False
        End Try
    End Function

  ''' <summary>
  ''' Draws a route number in a short private transaction and returns "" on any failure. This form
  ''' does not write the drawn number to the counter.
  ''' </summary>
  Public Function CalcolaRotta() As String
    CalcolaRotta = ""

    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      CalcolaRotta = CalcolaRotta(DBdata, DBdataTran)

      DBdataTran.Commit()
      DBdata.Close()
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      CalcolaRotta = ""
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Draws the next free route number for the current year, skipping numbers that any delivery note
  ''' or setup already uses.
  ''' </summary>
  Private Function CalcolaRotta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As String
    CalcolaRotta = ""
    Try
      Dim F As New FunzioniPegasoWeb(Login)
      Dim FA As New FunzioniAllestimentiVendita(Login)

      Dim CodiciNumDocRotta As ArrayList
      CodiciNumDocRotta = F.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA", Nothing)
      ' The counter is keyed by the four-digit current year, so draws in a new year use that
      ' year's sequence.
      Dim NumeroDocRotta As String = F.calcolaNumDoc_Contatore(DBdata, DBdataTran, CodiciNumDocRotta, Date.Now.ToString("yyyy"), True)
      If If(NumeroDocRotta, "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_ROTTA")

      Dim ListaDDTdaRotta As ArrayList = RecuperaListaDDTDaRotta(DBdata, DBdataTran, NumeroDocRotta)
      Dim ListaAllestimentidaRotta As ArrayList = FA.RecuperaListaAllestimentiDaRotta(DBdata, DBdataTran, NumeroDocRotta, True)
      ' When the number is taken, the counter is set to it before drawing again, so the next draw
      ' moves past it. Example: a drawn 41 already held by a note is stored, and the repeat draws
      ' from there.
      If ListaDDTdaRotta.Count > 0 OrElse ListaAllestimentidaRotta.Count > 0 Then
        If Not F.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroDocRotta, Date.Now.ToString("yyyy"), CodiciNumDocRotta) Then Throw New Exception("er_SettaContatoreNumeroDoc_" & NumeroDocRotta)
        ' The recursion goes one level deeper for each taken number in a row; an empty result from
        ' a deeper level comes back as "".
        NumeroDocRotta = CalcolaRotta(DBdata, DBdataTran)
      End If
      ' A free number is returned without touching the counter; callers store it themselves.
      CalcolaRotta = NumeroDocRotta
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      CalcolaRotta = ""
    End Try
  End Function

  ''' <summary>
  ''' Copies the enumerator's current row into the returned value, column by column, so the caller
  ''' must already have called MoveNext. Any failure reading or converting a column is logged and
  ''' Nothing is returned.
  ''' </summary>
  Private Function RiempiStrutturaFasciaOrariaRitiro(RigheDati As IEnumerator) As FasciaOrariaRitiro
    Try
      RiempiStrutturaFasciaOrariaRitiro.Chiave = RigheDati.Current.Item("CHIAVE")
      RiempiStrutturaFasciaOrariaRitiro.ChiaveDDT = RigheDati.Current.Item("CHIAVEDDT")
      RiempiStrutturaFasciaOrariaRitiro.Lunedi = RigheDati.Current.Item("LUNEDI")
      RiempiStrutturaFasciaOrariaRitiro.Martedi = RigheDati.Current.Item("MARTEDI")
      RiempiStrutturaFasciaOrariaRitiro.Mercoledi = RigheDati.Current.Item("MERCOLEDI")
      RiempiStrutturaFasciaOrariaRitiro.Giovedi = RigheDati.Current.Item("GIOVEDI")
      RiempiStrutturaFasciaOrariaRitiro.Venerdi = RigheDati.Current.Item("VENERDI")
      RiempiStrutturaFasciaOrariaRitiro.Sabato = RigheDati.Current.Item("SABATO")
      RiempiStrutturaFasciaOrariaRitiro.Domenica = RigheDati.Current.Item("DOMENICA")
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      RiempiStrutturaFasciaOrariaRitiro = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection, reads without a transaction and closes the connection even when the
  ''' read fails.
  ''' </summary>
  Public Function PrelevaFasciaOrariaRitiro(ByVal Chiave As Int32) As FasciaOrariaRitiro
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      PrelevaFasciaOrariaRitiro = PrelevaFasciaOrariaRitiro(DBdata, Nothing, Chiave)
      DBdata.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaFasciaOrariaRitiro = Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Uses the caller's open connection with no transaction.
  ''' </summary>
  Public Function PrelevaFasciaOrariaRitiro(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Int32) As FasciaOrariaRitiro
    Try
      Return PrelevaFasciaOrariaRitiro(DBdata, Nothing, Chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaFasciaOrariaRitiro = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reads the active pickup window (STATO NULL or empty) with the given CHIAVE for the current
  ''' company, or with no company set.
  ''' </summary>
  Public Function PrelevaFasciaOrariaRitiro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Int32) As FasciaOrariaRitiro
    Try
      PrelevaFasciaOrariaRitiro = Nothing
      Dim StrSQL As String = "SELECT * FROM dt_ddtven_fascerit WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO IS NULL OR STATO='') "
      ' Chiave is an Int32, so only digits are added to the SQL text.
      StrSQL += " AND CHIAVE=" & Chiave

      Dim cmd As OdbcCommand
      If DBdataTran Is Nothing Then
        cmd = New OdbcCommand(StrSQL, DBdata)
      Else
        cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
      End If
      cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
      Dim datireader As New OdbcDataAdapter(cmd)
      Dim oDs As New DataTable
      Dim Modalita As FasciaOrariaRitiro
      datireader.Fill(oDs)
      Dim RigheDati As IEnumerator = oDs.Rows.GetEnumerator
      ' When several rows match, each one overwrites the last and the final row is returned; with
      ' no rows the result is Nothing.
      While RigheDati.MoveNext
        Modalita = RiempiStrutturaFasciaOrariaRitiro(RigheDati)
      End While
      Return Modalita
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaFasciaOrariaRitiro = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection, reads by delivery-note key without a transaction and closes the
  ''' connection even when the read fails.
  ''' </summary>
  Public Function PrelevaFasciaOrariaRitiroDaKDDT(ByVal ChiaveDDT As Int32) As FasciaOrariaRitiro
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      PrelevaFasciaOrariaRitiroDaKDDT = PrelevaFasciaOrariaRitiroDaKDDT(DBdata, Nothing, ChiaveDDT)
      DBdata.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaFasciaOrariaRitiroDaKDDT = Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Uses the caller's open connection with no transaction.
  ''' </summary>
  Public Function PrelevaFasciaOrariaRitiroDaKDDT(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDDT As Int32) As FasciaOrariaRitiro
    Try
      Return PrelevaFasciaOrariaRitiroDaKDDT(DBdata, Nothing, ChiaveDDT)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaFasciaOrariaRitiroDaKDDT = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Same read as by CHIAVE, but matched on CHIAVEDDT, the key of the note the window belongs to.
  ''' </summary>
  Public Function PrelevaFasciaOrariaRitiroDaKDDT(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Int32) As FasciaOrariaRitiro
    Try
      PrelevaFasciaOrariaRitiroDaKDDT = Nothing
      Dim StrSQL As String = "SELECT * FROM dt_ddtven_fascerit WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO IS NULL OR STATO='') "
      StrSQL += " AND CHIAVEDDT=" & ChiaveDDT

      Dim cmd As OdbcCommand
      If DBdataTran Is Nothing Then
        cmd = New OdbcCommand(StrSQL, DBdata)
      Else
        cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
      End If
      cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
      Dim datireader As New OdbcDataAdapter(cmd)
      Dim oDs As New DataTable
      Dim FasciaOraria As FasciaOrariaRitiro
      datireader.Fill(oDs)
      Dim RigheDati As IEnumerator = oDs.Rows.GetEnumerator
      ' With more than one window for the note, the last row read is returned.
      While RigheDati.MoveNext
        FasciaOraria = RiempiStrutturaFasciaOrariaRitiro(RigheDati)
      End While
      Return FasciaOraria
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaFasciaOrariaRitiroDaKDDT = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Inserts a pickup window for a delivery note in a private transaction and returns -1 on
  ''' failure.
  ''' </summary>
  Public Function InserisciFasciaOrariaRitiro(ByVal ChiaveDDT As Int32, ByVal Lunedi As String, ByVal Martedi As String,
                                     ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Integer
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      InserisciFasciaOrariaRitiro = InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ChiaveDDT, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
      ' A -1 result skips the commit; closing the connection in Finally then discards the open
      ' transaction.
      If InserisciFasciaOrariaRitiro <> -1 Then DBdataTran.Commit()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      InserisciFasciaOrariaRitiro = -1
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Forwards to InserisciFasciaOrariaRitiro_Dati in the caller's transaction and maps an exception
  ''' to -1 without rolling back.
  ''' </summary>
  Public Function InserisciFasciaOrariaRitiro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Int32,
                                     ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Integer
    Try
      InserisciFasciaOrariaRitiro = InserisciFasciaOrariaRitiro_Dati(DBdata, DBdataTran, ChiaveDDT, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      InserisciFasciaOrariaRitiro = -1
    End Try
  End Function

End Class
