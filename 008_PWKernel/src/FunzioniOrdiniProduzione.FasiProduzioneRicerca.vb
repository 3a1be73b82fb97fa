' Reads production-order phases from dt_ordprz_fasi and inserts new ones, turning each selected
' row into a FasediProduzione through RiempiStrutturaFasediProduzione. Most operations come in
' layers. The outer overload opens its own connection from Login.DBAziendaString and closes it in
' Finally. The middle one takes an open connection and passes a Nothing transaction. The innermost
' builds the SQL and runs it, inside the caller's transaction when one is given. Failures are
' logged with Utility.LogRecord and reported through the return value (Nothing, -1 or
' stResult.Errore) instead of being thrown. Insertion places the new phase 10 after the order's
' highest sequence and recalculates the planned load in the same transaction.
Imports System.Data.Odbc
Imports System.Data
Imports System.IO
Imports Ionic.Zip

Partial Public Class FunzioniOrdiniProduzione

  ''' <summary>
  ''' Returns every phase of the order that has exactly this phase code, in SEQUENZA order, as an
  ''' ArrayList of FasediProduzione. It returns an empty list when nothing matches and Nothing on
  ''' error. Only rows whose DITTA equals the current company are read; a row with a NULL or empty
  ''' DITTA is left out, whereas several queries below accept those.
  ''' </summary>
  Public Function RecuperaFasidiProduzioneDaOrdineECodiceFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceFase As String) As ArrayList

    Dim sSQL As String
    Dim myCommand As OdbcCommand

    Try

      sSQL = "SELECT * FROM dt_ordprz_fasi WHERE DITTA='" & Login.Azienda & "'"
      sSQL = sSQL & " AND CHIAVEORDINE=" & ChiaveOrdine
      ' ChiaveOrdine is an Integer, so it is concatenated without quotes. CodiceFase is a string
      ' and is passed through Utility.ValidateString with the SQL match type before being placed
      ' between quotes.
      sSQL = sSQL & " AND CODICEFASE='" & Utility.ValidateString(CodiceFase, TelnoVan.TelnoVan.MatchType.SQL) & "'"
      sSQL = sSQL & " ORDER BY SEQUENZA"

      ' When the connection has a pending local transaction, an ODBC command must be enlisted in
      ' it or it fails. Passing the caller's transaction also lets the read see that transaction's
      ' uncommitted rows.
      If DBdataTran IsNot Nothing Then
        myCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
      Else
        myCommand = New OdbcCommand(sSQL, DBdata)
      End If

      Dim myDataAdapter As New OdbcDataAdapter(myCommand)
      Dim dtb As New System.Data.DataTable
      myDataAdapter.Fill(dtb)
      ' RiempiStrutturaFasediProduzione is handed the enumerator itself, not a row, so it must
      ' read the row the enumerator is currently positioned on.
      Dim Enumer As IEnumerator(Of System.Data.DataRow) = dtb.Rows.GetEnumerator
      Dim ListaFase As New ArrayList
      While Enumer.MoveNext()
        ListaFase.Add(RiempiStrutturaFasediProduzione(Enumer))
      End While

      Return ListaFase


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' Nothing here means an error, which is different from an empty list meaning no matching
      ' phases.
      Return Nothing
    End Try

  End Function

  Public Function RecuperaPrimaFasediProdSoggettaARilevazioni(ByVal ChiaveOrdine As Integer) As FasediProduzione
    Dim DBdata As New OdbcConnection()
    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      ' The Finally block closes the connection only on the error path; on success it has already
      ' been closed here.
      Dim Fase As FasediProduzione = RecuperaPrimaFasediProdSoggettaARilevazioni(DBdata, ChiaveOrdine)
      DBdata.Close()
      Return Fase

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RecuperaPrimaFasediProdSoggettaARilevazioni(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As FasediProduzione
    Try
      Return RecuperaPrimaFasediProdSoggettaARilevazioni(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Picks the lowest-SEQUENZA phase that has no STATO and that is either subject to recording or
  ''' has a deposit warehouse. When no row matches, the result is the freshly created empty
  ''' FasediProduzione, not Nothing. Nothing is returned only after an exception.
  ''' </summary>
  Public Function RecuperaPrimaFasediProdSoggettaARilevazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As FasediProduzione

    Dim sSQL As String
    Dim myCommand As OdbcCommand

    Try

      Dim Fasi As New FasediProduzione

      sSQL = "SELECT * FROM dt_ordprz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CHIAVEORDINE=" & ChiaveOrdine
      ' SOGGETTARILEVAZIONE is compared with the text 'true'. Under SQL NULL logic, a row with a
      ' NULL MAGAZZINOVERSAMENTO fails the <>'' test, so it qualifies only through the recording
      ' flag.
      sSQL = sSQL & " AND (SOGGETTARILEVAZIONE='true' OR MAGAZZINOVERSAMENTO<>'')"
      sSQL = sSQL & " ORDER BY SEQUENZA"

      If DBdataTran IsNot Nothing Then
        myCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
      Else
        myCommand = New OdbcCommand(sSQL, DBdata)
      End If

      Dim myDataAdapter As New OdbcDataAdapter(myCommand)
      Dim dtb As New System.Data.DataTable
      myDataAdapter.Fill(dtb)
      Dim Enumer As IEnumerator(Of System.Data.DataRow) = dtb.Rows.GetEnumerator
      ' The loop runs at most once: the first row in SEQUENZA order replaces the empty default,
      ' and Exit While drops the rest.
      While Enumer.MoveNext()
        Fasi = RiempiStrutturaFasediProduzione(Enumer)
        Exit While
      End While
      Return Fasi

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  Public Function ControllaPresenzaFaseMovimentazioneMagazzino(ByVal ChiaveOrdine As Integer) As TelnoVan.TelnoVan.stResult
    Dim DBdata As New OdbcConnection()
    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Res As TelnoVan.TelnoVan.stResult = ControllaPresenzaFaseMovimentazioneMagazzino(DBdata, ChiaveOrdine)
      ' An Errore from the inner call is turned into an exception carrying the order key, so it is
      ' logged a second time with that context and still returns Errore.
      If Res = TelnoVan.TelnoVan.stResult.Errore Then Throw New Exception("er_ControllaPresenzaFaseMovimentazioneMagazzino_" & ChiaveOrdine)
      DBdata.Close()
      Return Res

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return TelnoVan.TelnoVan.stResult.Errore
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function ControllaPresenzaFaseMovimentazioneMagazzino(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As TelnoVan.TelnoVan.stResult
    Try
      Return ControllaPresenzaFaseMovimentazioneMagazzino(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return TelnoVan.TelnoVan.stResult.Errore
    End Try
  End Function

  ''' <summary>
  ''' Counts the order's phases that have a non-empty code and whose master row in an_prz_fasi has
  ''' NOMOVMAGA = 0. A phase code with no master row gets a NULL NOMOVMAGA from the left join, and
  ''' NULL = 0 is not true, so that phase is not counted.
  ''' </summary>
  Public Function ControllaPresenzaFaseMovimentazioneMagazzino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As TelnoVan.TelnoVan.stResult
    Try

      Dim sSQL As String = "SELECT COUNT(*) FROM dt_ordprz_fasi dof"
      sSQL += " LEFT JOIN an_prz_fasi apf ON dof.CODICEFASE = apf.CODICE"
      sSQL &= " WHERE (dof.DITTA IS NULL OR dof.DITTA = '' OR dof.DITTA='" & Login.Azienda & "')"
      sSQL &= " AND CHIAVEORDINE=" & ChiaveOrdine
      sSQL &= " AND CODICEFASE<>'' AND NOMOVMAGA = 0"

      Dim Comando As OdbcCommand
      If DBDataTran Is Nothing Then
        Comando = New OdbcCommand(sSQL, DBData)
      Else
        Comando = New OdbcCommand(sSQL, DBData, DBDataTran)
      End If

      ' ExecuteScalar returns an Object holding the count, which is compared late-bound with 0.
      ' For example, two qualifying phases give 2 > 0 and the result is Trovato; zero gives
      ' NonTrovato.
      If Comando.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.Trovato
      Return TelnoVan.TelnoVan.stResult.NonTrovato

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return TelnoVan.TelnoVan.stResult.Errore
    End Try
  End Function

  Public Function RecuperaFasidiProduzioneSuccessiva(ByVal ChiaveOrdine As Integer, ByVal Sequenza As Integer) As FasediProduzione
    Dim DBdata As New OdbcConnection()
    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim Fase As FasediProduzione
      ' This overload calls the transaction-taking version directly rather than going through the
      ' two-argument overload.
      Fase = RecuperaFasidiProduzioneSuccessiva(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine, Sequenza)
      DBdata.Close()
      Return Fase

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RecuperaFasidiProduzioneSuccessiva(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal Sequenza As Integer) As FasediProduzione
    Try
      Return RecuperaFasidiProduzioneSuccessiva(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine, Sequenza)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns the first coded phase whose SEQUENZA is strictly greater than the given one. For
  ''' example, with sequences 10, 20 and 30 and Sequenza = 20, it returns the phase at 30; with
  ''' Sequenza = 30, it returns an empty FasediProduzione. Nothing is returned only on error.
  ''' </summary>
  Public Function RecuperaFasidiProduzioneSuccessiva(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Sequenza As Integer) As FasediProduzione

    Dim sSQL As String
    Dim myCommand As OdbcCommand

    Try

      Dim Fase As New FasediProduzione

      sSQL = "SELECT * FROM dt_ordprz_fasi WHERE DITTA='" & Login.Azienda & "'"
      sSQL = sSQL & " AND CHIAVEORDINE=" & ChiaveOrdine
      ' Rows with an empty phase code are skipped. A NULL code also fails <>'', so those rows
      ' never count as the next phase.
      sSQL = sSQL & " AND CODICEFASE<>''"
      sSQL = sSQL & " AND SEQUENZA > " & Sequenza
      sSQL = sSQL & " ORDER BY SEQUENZA"

      If DBdataTran IsNot Nothing Then
        myCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
      Else
        myCommand = New OdbcCommand(sSQL, DBdata)
      End If

      Dim myDataAdapter As New OdbcDataAdapter(myCommand)
      Dim dtb As New System.Data.DataTable
      myDataAdapter.Fill(dtb)
      Dim Enumer As IEnumerator(Of System.Data.DataRow) = dtb.Rows.GetEnumerator
      While Enumer.MoveNext()
        Fase = RiempiStrutturaFasediProduzione(Enumer)
        ' Only the first row is kept, which is the nearest following sequence because the query is
        ' ordered by SEQUENZA.
        Exit While
      End While
      Return Fase

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  Public Function RecuperaFasidiProduzioneStoccaggioDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As List(Of FasediProduzione)

    Dim DBdata As New OdbcConnection()
    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim ListaFasi As List(Of FasediProduzione) = RecuperaFasidiProduzioneStoccaggioDaChiaveOrdine(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine)
      DBdata.Close()
      Return ListaFasi

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RecuperaFasidiProduzioneStoccaggioDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As List(Of FasediProduzione)
    Try
      Dim ret As List(Of FasediProduzione)
      ret = RecuperaFasidiProduzioneStoccaggioDaChiaveOrdine(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine)
      Return ret
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Lists, in SEQUENZA order, the order's phases whose code belongs to an active master phase
  ''' (STATO NULL or empty) of this company, or of no company, that is flagged STOCCAGGIO=1. The
  ''' result is an empty list when there are none and Nothing on error.
  ''' </summary>
  Public Function RecuperaFasidiProduzioneStoccaggioDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As List(Of FasediProduzione)

    Try

      Dim sSQL As String
      sSQL = "SELECT * FROM dt_ordprz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      sSQL &= " AND CHIAVEORDINE=" & ChiaveOrdine
      sSQL &= " AND CODICEFASE<>'' "
      sSQL &= " AND CODICEFASE IN (SELECT CODICE FROM an_prz_fasi WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND STOCCAGGIO=1)"
      sSQL &= " ORDER BY SEQUENZA"

      Dim Enumer As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)
      ' A Nothing enumerator from Utility.GetIEnumerator is turned into an exception that includes
      ' the SQL text. The method then logs it and returns Nothing instead of an empty list.
      If Enumer Is Nothing Then Throw New Exception("er_GetIEnumerator " & sSQL)

      Dim ListaFasi As New List(Of FasediProduzione)
      While Enumer.MoveNext()
        ListaFasi.Add(RiempiStrutturaFasediProduzione(Enumer))
      End While
      Return ListaFasi

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  Public Function RecuperaFasediProduzioneStampaggioDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As FasediProduzione

    Dim DBdata As New OdbcConnection()
    Try

      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim Fase As FasediProduzione = RecuperaFasediProduzioneStampaggioDaChiaveOrdine(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine)
      DBdata.Close()
      Return Fase

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  Public Function RecuperaFasediProduzioneStampaggioDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As FasediProduzione
    Try
      Return RecuperaFasediProduzioneStampaggioDaChiaveOrdine(DBdata, CType(Nothing, OdbcTransaction), ChiaveOrdine)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Uses the same filter as the storage query, but with STAMPAGGIO=1, and returns a single phase.
  ''' </summary>
  Public Function RecuperaFasediProduzioneStampaggioDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As FasediProduzione

    Try

      Dim sSQL As String = "SELECT * FROM dt_ordprz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      sSQL &= " AND CHIAVEORDINE=" & ChiaveOrdine
      sSQL &= " AND CODICEFASE<>'' "
      sSQL &= " AND CODICEFASE IN (SELECT CODICE FROM an_prz_fasi WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND STAMPAGGIO=1)"
      sSQL &= " ORDER BY SEQUENZA"

      Dim Enumer As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)
      If Enumer Is Nothing Then Throw New Exception("er_GetIEnumerator " & sSQL)

      Dim Fase As New FasediProduzione
      ' There is no Exit While, so every row overwrites Fase and the last one, the highest
      ' SEQUENZA, is returned. For example, printing phases at 20 and 50 give the phase at 50.
      ' With no rows, the empty default is returned.
      While Enumer.MoveNext()
        Fase = RiempiStrutturaFasediProduzione(Enumer)
      End While

      Return Fase

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Runs the insertion in its own transaction. The commit happens only after the sequence lookup,
  ''' the row insert and the load recalculation have all succeeded. Any failure, including a
  ''' non-positive key, rolls everything back and returns -1.
  ''' </summary>
  Public Function InserisciFaseDiProduzione(ByVal ChiaveOrdine As String, ByVal CodiceFase As String, ByVal CodiceProdotto As String, ByVal UM As String, _
                                        ByVal Quantita As Double, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal VoceDiCosto As String, _
                                        ByVal CentroDiLavoroPrevisto As String, ByVal Attrezzatura As String, ByVal NumeroOperai As Decimal, ByVal NumeroMacchine As Decimal, _
                                        ByVal OperazioneEsterna As Boolean, ByVal LineaProduzione As String, ByVal Reparto As String, ByVal DataInizioPrevista As Integer, ByVal DataFinePrevista As Integer, _
                                        ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, ByVal SoggettaRilevazione As Boolean, _
                                        ByVal TempoAttrezzaggioPrev As Decimal, ByVal TempoMacchinaPrev As Decimal, ByVal TempoManodoperaPrev As Decimal, ByVal TempoSovrapposizionePrev As Decimal, _
                                        ByVal Istruzioni As String) As Integer

    Dim DBData As New OdbcConnection()
    Dim DBDataTran As OdbcTransaction = Nothing

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()

      Dim Risultato As Integer = InserisciFaseDiProduzione(DBData, DBDataTran, ChiaveOrdine, CodiceFase, CodiceProdotto, UM, _
                                        Quantita, CodiceCommessa, ChiaveComponente, VoceDiCosto, _
                                        CentroDiLavoroPrevisto, Attrezzatura, NumeroOperai, NumeroMacchine, _
                                        OperazioneEsterna, LineaProduzione, Reparto, DataInizioPrevista, DataFinePrevista, _
                                        MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, _
                                        TempoAttrezzaggioPrev, TempoMacchinaPrev, TempoManodoperaPrev, TempoSovrapposizionePrev, _
                                        Istruzioni)
      ' The inner overload reports failure as -1 instead of throwing. That value is converted into
      ' an exception here so that the Catch block rolls the transaction back.
      If Risultato <= 0 Then Throw New Exception("er_InserisciFaseDiProduzione")

      DBDataTran.Commit()
      DBData.Close()
      Return Risultato

    Catch ex As Exception
      ' The rollback undoes the inserted phase and any load rows written for it together, because
      ' the inner call used this same transaction.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    Finally
      If DBData.State <> ConnectionState.Closed Then
        DBData.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' The caller must supply an open connection and owns the transaction. This overload never
  ''' commits or rolls back; on failure it only logs and returns -1, so the caller must roll back.
  ''' ChiaveOrdine is a String here, unlike in the read methods.
  ''' </summary>
  Public Function InserisciFaseDiProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As String, ByVal CodiceFase As String, ByVal CodiceProdotto As String, ByVal UM As String, _
                                        ByVal Quantita As Double, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal VoceDiCosto As String, _
                                        ByVal CentroDiLavoroPrevisto As String, ByVal Attrezzatura As String, ByVal NumeroOperai As Decimal, ByVal NumeroMacchine As Decimal, _
                                        ByVal OperazioneEsterna As Boolean, ByVal LineaProduzione As String, ByVal Reparto As String, ByVal DataInizioPrevista As Integer, ByVal DataFinePrevista As Integer, _
                                        ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String, ByVal SoggettaRilevazione As Boolean, _
                                          Optional ByVal TempoAttrezzaggioPrev As Decimal = 0, Optional ByVal TempoMacchinaPrev As Decimal = 0, Optional ByVal TempoManodoperaPrev As Decimal = 0, Optional ByVal TempoSovrapposizionePrev As Decimal = 0, _
                                        Optional ByVal Istruzioni As String = "") As Integer

    Dim NuovaSequenza As Integer
    Dim sSQL As String
    Dim myCommand As OdbcCommand

    Try

      ' A value of 1 is used when the order has no phases yet.
      NuovaSequenza = 1  'in alternativa la sequenza della fase dovrebbe essere trovata all'interno dell'ordine

      ' The maximum is taken over CHIAVEORDINE alone, without a DITTA filter. ODBC binds
      ' parameters by position to the ? placeholder, so the name given to AddWithValue has no
      ' effect; only the order of the parameters matters.
      sSQL = "SELECT MAX(SEQUENZA) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?"
      myCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
      myCommand.Parameters.AddWithValue("@CHIAVEORDINE", ChiaveOrdine & "")
      ' With no rows, MAX returns NULL and ExecuteScalar yields DBNull. The VB & operator treats
      ' DBNull as empty, so Sequenza becomes "" and the value stays 1. For example, an existing
      ' maximum of 30 gives a new sequence of 40.
      Dim Sequenza As String = myCommand.ExecuteScalar & ""
      If Sequenza <> "" Then NuovaSequenza = Integer.Parse(Sequenza) + 10

      ' The seven numeric arguments after Quantita are passed as 0 and two text arguments as "".
      ' DataInizioPrevista and DataFinePrevista are passed twice: once after Reparto and again at
      ' the end of the argument list.
      Dim NewKey As Integer = InserisciFaseDiProduzione_Dati(DBdata, DBdataTran, _
                                           ChiaveOrdine, CodiceFase, CodiceProdotto, UM, Quantita, _
                                           0, 0, 0, 0, 0, 0, 0, NuovaSequenza, _
                                           CodiceCommessa, ChiaveComponente, VoceDiCosto, _
                                           CentroDiLavoroPrevisto, "", Attrezzatura, Istruzioni, _
                                           NumeroOperai, NumeroMacchine, "", _
                                           OperazioneEsterna, LineaProduzione, Reparto, DataInizioPrevista, DataFinePrevista, _
                                           MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, _
                                           TempoAttrezzaggioPrev, TempoMacchinaPrev, TempoManodoperaPrev, TempoSovrapposizionePrev, _
                                           DataInizioPrevista, DataFinePrevista)

      ' A key of zero or less means the data insert failed. The exception raises no rollback here;
      ' it only leads to the -1 return.
      If NewKey <= 0 Then Throw New Exception("er_InserisciFaseDiProduzione_Dati")

      ' The planned production load is recalculated only for internal operations. It uses the new
      ' row's key, the quantity and the planned dates, and a failed recalculation turns the whole
      ' insertion into a -1 result.
      If OperazioneEsterna = False Then
        If Not RicalcolaCaricoProduzionePrevistoFase(DBdata, DBdataTran, NewKey, Quantita, _
                                               DataInizioPrevista, DataFinePrevista) Then _
          Throw New Exception("er_RicalcolaCaricoProduzionePrevistoFase")
      End If

      Return NewKey

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

End Class
