' Manages the per-warehouse stock-level rows of table an_prod_scmag for the current company, where
' rows whose DITTA is NULL or empty also count as the company's own. Each operation has an
' overload that opens its own connection and passes it, with a transaction for writes, to an
' overload that takes the caller's connection and optional transaction, so several calls can share
' one unit of work. Rows read from the table are mapped into Scorta objects by
' RiempiStrutturaScorta. Insert, update and delete then pass the effective stock quantity and
' reorder point to FunzioniMagazzino.AggiornaGiacenzaProdotto on the same connection and
' transaction, so the table row and the stock figures commit or roll back together. Errors are
' logged through Utility.LogRecord and returned as Nothing or False instead of being rethrown.
Imports System.Text
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniProdotti

#Region "Variabili Private"
#End Region

#Region "Scorte"
  ''' <summary>
  ''' Maps the row the enumerator currently points at onto a new Scorta, so the caller must already
  ''' have called MoveNext and got True. Each column is read by name, and a missing column or a
  ''' value that can't be converted to the property's type raises an exception.
  ''' </summary>
  Public Function RiempiStrutturaScorta(ByRef RigheDati As IEnumerator(Of DataRow)) As Scorta
    Try
      Return New Scorta With {
        .Magazzino = RigheDati.Current("MAGAZZINO"),
        .Prodotto = RigheDati.Current("PRODOTTO"),
        .ScortaCalcolata = RigheDati.Current("SCORTACALCOLATA"),
        .ScortaCalcolataNoOrdEscl = RigheDati.Current("SCORTACALCOLATANOORDESCL"),
        .ScortaManuale = RigheDati.Current("SCORTAMANUALE"),
        .ScortaForzata = RigheDati.Current("SCORTAFORZATA"),
        .ScortaTrend = RigheDati.Current("SCORTATREND"),
        .PercTrend = RigheDati.Current("PERCTREND"),
        .DataPartenzaConsumi = RigheDati.Current("DATAPARTENZACONSUMI"),
        .PeriodoScorta = RigheDati.Current("PERIODOSCORTA"),
        .ReorderPointCalc = RigheDati.Current("REORDERPOINTCALC"),
        .ReorderPoint = RigheDati.Current("REORDERPOINT"),
        .ReorderPointMan = RigheDati.Current("REORDERPOINTMAN"),
        .ReorderPointFor = RigheDati.Current("REORDERPOINTFOR"),
        .LottoMinimo = RigheDati.Current("LOTTOMINIMO"),
        .UtilizzaMultipliLotto = RigheDati.Current("UTILIZMULTIPLOLOTTO")
      }
    Catch ex As Exception
      ' On a mapping error the caller gets Nothing. RecuperaScorte adds whatever is returned to
      ' its list, so a row that fails to map shows up there as a Nothing entry.
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection from Login.DBAziendaString and reads without a transaction. The
  ''' connection is closed on success, and the Finally block closes it again if an exception left it
  ''' open.
  ''' </summary>
  Public Function RecuperaScorta(ByVal Magazzino As String, ByVal Prodotto As String) As Scorta
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim TMP_Struttura As Scorta = Me.RecuperaScorta(DBdata, Nothing, Magazzino, Prodotto)
      DBdata.Close()
      Return TMP_Struttura
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' This runs on every path. The state check avoids closing a connection that the success path
      ' has already closed.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads on a connection the caller has opened, with no transaction.
  ''' </summary>
  Public Function RecuperaScorta(ByRef DBdata As OdbcConnection, ByVal Magazzino As String, ByVal Prodotto As String) As Scorta
    Try
      Return Me.RecuperaScorta(DBdata, Nothing, Magazzino, Prodotto)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Builds a SELECT filtered by company, warehouse and product. Warehouse and product go through
  ''' Utility.ValidateString with MatchEqual before being placed inside quotes. If no row matches,
  ''' the empty Scorta created at the start is returned, not Nothing, so Nothing signals only an
  ''' error. If more than one row matches, for example one with blank DITTA and one with the company
  ''' code, the last row enumerated is the one returned.
  ''' </summary>
  Public Function RecuperaScorta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String) As Scorta
    Try
      Dim TMP_Struttura As New Scorta
      Dim Condizione As String = "SELECT * FROM an_prod_scmag WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      Condizione &= " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.MatchEqual) & "'"
      Condizione &= " AND PRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.MatchEqual) & "'"
      Dim TMP_Dati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Condizione)
      ' Utility.GetIEnumerator returning Nothing is treated as a failure. The query text is put
      ' into the message so that it appears in the log.
      If TMP_Dati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Condizione)
      While TMP_Dati.MoveNext
        TMP_Struttura = RiempiStrutturaScorta(TMP_Dati)
      End While
      Return TMP_Struttura
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Lists stock rows on a connection of its own, with no transaction. It returns Nothing on error,
  ''' which is distinct from an empty list when nothing matches.
  ''' </summary>
  Public Function RecuperaScorte(ByVal SoloConPeriodo As TelnoVan.TelnoVan.BooleanFilter) As ArrayList
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim TMP_Array As ArrayList = Me.RecuperaScorte(DBdata, Nothing, SoloConPeriodo)
      DBdata.Close()
      Return TMP_Array
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Lists stock rows on the caller's connection, with no transaction.
  ''' </summary>
  Public Function RecuperaScorte(ByRef DBdata As OdbcConnection, ByVal SoloConPeriodo As TelnoVan.TelnoVan.BooleanFilter) As ArrayList
    Try
      Return Me.RecuperaScorte(DBdata, Nothing, SoloConPeriodo)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Only rows of the current company whose STATO is NULL or empty are read. The BooleanFilter
  ''' narrows them by PERIODOSCORTA: Falso keeps values of zero or less and Vero keeps values above
  ''' zero. Any other value adds no condition, so every row passing the company and STATO filter is
  ''' returned.
  ''' </summary>
  Public Function RecuperaScorte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SoloConPeriodo As TelnoVan.TelnoVan.BooleanFilter) As ArrayList
    Try
      Dim TMP_Array As New ArrayList
      Dim Condizione As String = "SELECT * FROM an_prod_scmag WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
      Select Case SoloConPeriodo
        Case TelnoVan.TelnoVan.BooleanFilter.Falso
          Condizione &= " AND PERIODOSCORTA<=0"
        Case TelnoVan.TelnoVan.BooleanFilter.Vero
          Condizione &= " AND PERIODOSCORTA>0"
      End Select
      Dim TMP_Command As OdbcCommand = Nothing
      ' The transaction is attached only when one is supplied. ADO.NET refuses to run a command on
      ' a connection with a pending local transaction unless that transaction is set on the
      ' command.
      If DBdataTran Is Nothing Then
        TMP_Command = New OdbcCommand(Condizione, DBdata)
      Else
        TMP_Command = New OdbcCommand(Condizione, DBdata, DBdataTran)
      End If
      Dim TMP_Adapter As New OdbcDataAdapter(TMP_Command)
      Dim TMP_Table As New DataTable
      ' The data adapter loads the whole result set into memory before any row is mapped.
      TMP_Adapter.Fill(TMP_Table)
      Dim TMP_Dati As IEnumerator(Of DataRow) = TMP_Table.Rows.GetEnumerator
      While TMP_Dati.MoveNext
        TMP_Array.Add(RiempiStrutturaScorta(TMP_Dati))
      End While
      Return TMP_Array
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection and transaction around the insert overload. The transaction is
  ''' committed only when that overload returns True. A False result is turned into an exception so
  ''' that the Catch block rolls back both the table row and any stock-figure updates.
  ''' </summary>
  Public Function InserisciScorta(ByVal Magazzino As String, ByVal Prodotto As String, ByVal ScortaCalcolata As Decimal, ByVal ScortaCalcolataNoOrdEscl As Decimal,
                             ByVal ScortaManuale As Decimal, ByVal ScortaForzata As ScortaForzata, ByVal ScortaTrend As Decimal, ByVal PercTrend As Decimal,
                             ByVal DataPartenzaConsumi As Integer, ByVal PeriodoScorta As Integer, ByVal reorderPointCalc As CalcPuntoRiordino,
                             ByVal reorderPoint As Decimal, ByVal reorderPoinMan As Decimal, ByVal reorderPointFor As Boolean, ByVal LottoMinimo As Integer, ByVal UtilizzaMultipliLotto As Boolean) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not Me.InserisciScorta(DBdata, DBdataTran, Magazzino, Prodotto, ScortaCalcolata, ScortaCalcolataNoOrdEscl, ScortaManuale, ScortaForzata,
                           ScortaTrend, PercTrend, DataPartenzaConsumi, PeriodoScorta, reorderPointCalc, reorderPoint, reorderPoinMan, reorderPointFor, LottoMinimo, UtilizzaMultipliLotto) Then Throw New Exception("er_InserisciScorta")
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' Rollback happens only if BeginTransaction had succeeded. If opening the connection failed,
      ' DBdataTran is still Nothing.
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Inserts one row with the housekeeping columns set: INUSE 0, empty in-use user and program, the
  ''' current timestamp, the logged user, the application and an empty STATO. It then records the
  ''' effective quantities in the warehouse stock figures within the same transaction.
  ''' </summary>
  Public Function InserisciScorta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal ScortaCalcolata As Decimal, ByVal ScortaCalcolataNoOrdEscl As Decimal,
                             ByVal ScortaManuale As Decimal, ByVal ScortaForzata As ScortaForzata, ByVal ScortaTrend As Decimal, ByVal PercTrend As Decimal,
                             ByVal DataPartenzaConsumi As Integer, ByVal PeriodoScorta As Integer, ByVal reorderPointCalc As CalcPuntoRiordino,
                             ByVal reorderPoint As Decimal, ByVal reorderPoinMan As Decimal, ByVal reorderPointFor As Boolean, ByVal LottoMinimo As Integer, ByVal UtilizzaMultipliLotto As Boolean) As Boolean
    Try
      Dim Insert As String = "INSERT INTO an_prod_scmag (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      Insert &= "MAGAZZINO,PRODOTTO,SCORTACALCOLATA,SCORTACALCOLATANOORDESCL,SCORTAMANUALE,SCORTAFORZATA,SCORTATREND,PERCTREND,DATAPARTENZACONSUMI,PERIODOSCORTA,"
      Insert &= "REORDERPOINTCALC,REORDERPOINT,REORDERPOINTMAN,REORDERPOINTFOR,LOTTOMINIMO,UTILIZMULTIPLOLOTTO)"
      Insert &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
      Insert &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.MatchEqual) & "','',"
      Insert &= "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.MatchEqual) & "',"
      Insert &= "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.MatchEqual) & "',"
      ' Decimals are rounded to 6 places and formatted with the current culture, then any comma is
      ' replaced with a dot so that SQL gets a dot decimal separator. For example, 12.3456789
      ' becomes 12.345679, an Italian culture renders it as "12,345679", and the statement
      ' receives 12.345679.
      Insert &= Math.Round(ScortaCalcolata, 6).ToString.Replace(",", ".") & ","
      Insert &= Math.Round(ScortaCalcolataNoOrdEscl, 6).ToString.Replace(",", ".") & ","
      Insert &= Math.Round(ScortaManuale, 6).ToString.Replace(",", ".") & ","
      ' Enum and Integer values are concatenated as their numeric values. Booleans become integers
      ' through Utility.Convert_BooleanToInt.
      Insert &= ScortaForzata & ","
      Insert &= Math.Round(ScortaTrend, 6).ToString.Replace(",", ".") & ","
      Insert &= Math.Round(PercTrend, 6).ToString.Replace(",", ".") & ","
      Insert &= DataPartenzaConsumi & ","
      Insert &= PeriodoScorta & ","
      Insert &= reorderPointCalc & ","
      Insert &= Math.Round(reorderPoint, 6).ToString.Replace(",", ".") & ","
      Insert &= Math.Round(reorderPoinMan, 6).ToString.Replace(",", ".") & ","
      Insert &= Utility.Convert_BooleanToInt(reorderPointFor) & ","
      Insert &= LottoMinimo & ","
      Insert &= Utility.Convert_BooleanToInt(UtilizzaMultipliLotto) & ")"
      Dim DbCmd As New OdbcCommand(Insert, DBdata, DBdataTran)
      Dim Righe As Integer = DbCmd.ExecuteNonQuery
      ' Exactly one inserted row counts as success. Any other count raises an exception so that
      ' the caller's transaction can be rolled back.
      If Righe <> 1 Then Throw New Exception("er_InserisciScorta_" & Prodotto & "_" & Magazzino)
      ' Picks the effective stock quantity according to the ScortaForzata mode. For example, with
      ' manual 10, calculated 14.5 and trend 12, MaxManualeCalcolataCalcolataTREND gives 14.5,
      ' MinManualeCalcolata gives 10 and MinCalcolataCalcolataTREND gives 12. A mode not listed
      ' here leaves the quantity at zero.
      Dim TMP_qtaScorta As Decimal = Decimal.Zero
      Select Case ScortaForzata
        Case FunzioniProdotti.ScortaForzata.NessunaScorta
          TMP_qtaScorta = Decimal.Zero
        Case FunzioniProdotti.ScortaForzata.ScortaManuale
          TMP_qtaScorta = ScortaManuale
        Case FunzioniProdotti.ScortaForzata.ScortaCalcolata
          TMP_qtaScorta = ScortaCalcolata
        Case FunzioniProdotti.ScortaForzata.ScortaCalcolataTREND
          TMP_qtaScorta = ScortaTrend
        Case FunzioniProdotti.ScortaForzata.MaxManualeCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Max(Math.Max(ScortaManuale, ScortaCalcolata), ScortaTrend)
        Case FunzioniProdotti.ScortaForzata.MaxManualeCalcolata
          TMP_qtaScorta = Math.Max(ScortaManuale, ScortaCalcolata)
        Case FunzioniProdotti.ScortaForzata.MaxCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Max(ScortaCalcolata, ScortaTrend)
        Case FunzioniProdotti.ScortaForzata.MinManualeCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Min(Math.Min(ScortaManuale, ScortaCalcolata), ScortaTrend)
        Case FunzioniProdotti.ScortaForzata.MinManualeCalcolata
          TMP_qtaScorta = Math.Min(ScortaManuale, ScortaCalcolata)
        Case FunzioniProdotti.ScortaForzata.MinCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Min(ScortaCalcolata, ScortaTrend)
      End Select
      ' When the reorder point is forced, the manual value is used as given. Otherwise the stored
      ' reorder point is used only when it is positive and is left at zero when it is not.
      Dim TMP_qtaReorderPoint As Decimal = Decimal.Zero
      If reorderPointFor Then
        TMP_qtaReorderPoint = reorderPoinMan
      Else
        If reorderPoint > Decimal.Zero Then TMP_qtaReorderPoint = reorderPoint
      End If

      ' On insert, a stock figure is written only when its quantity is above zero, and the value
      ' is passed without rounding, so 14.5 stays 14.5. ModificaScorta instead rounds up and
      ' writes both figures every time.
      If TMP_qtaScorta > Decimal.Zero OrElse TMP_qtaReorderPoint > Decimal.Zero Then
        Dim fm As New FunzioniMagazzino(Login)
        If TMP_qtaScorta > Decimal.Zero Then
          ' AggiornaGiacenzaProdotto takes a Double, so the Decimal quantity is converted. A False
          ' result raises an exception so that the whole insert is rolled back.
          If Not fm.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, Prodotto,
                                           System.Convert.ToDouble(TMP_qtaScorta),
                                           FunzioniMagazzino.TipologiaGiacenza.Scorta, False, 0) Then Throw New Exception("er_Aggiorna_qtaScortaxMag_" & Prodotto & "_" & Magazzino)
        End If
        If TMP_qtaReorderPoint > Decimal.Zero Then
          If Not fm.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, Prodotto,
                                           System.Convert.ToDouble(TMP_qtaReorderPoint),
                                           FunzioniMagazzino.TipologiaGiacenza.reorderPoint, False, 0) Then Throw New Exception("er_Aggiorna_puntoRiordinixMaga _" & Prodotto & "_" & Magazzino)
        End If
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection and transaction around the update overload, commits on success and
  ''' rolls back on any failure before logging it.
  ''' </summary>
  Public Function ModificaScorta(ByVal Magazzino As String, ByVal Prodotto As String, ByVal ScortaCalcolata As Decimal, ByVal ScortaCalcolataNoOrdEscl As Decimal,
                                 ByVal ScortaManuale As Decimal, ByVal ScortaForzata As ScortaForzata, ByVal ScortaTrend As Decimal, ByVal PercTrend As Decimal,
                                 ByVal DataPartenzaConsumi As Integer, ByVal PeriodoScorta As Integer, ByVal reorderPointCalc As CalcPuntoRiordino, ByVal reorderPoint As Decimal,
                                 ByVal reorderPoinMan As Decimal, ByVal reorderPointFor As Boolean, ByVal LottoMinimo As Integer,
                                 ByVal UtilizzaMultipliLotto As Boolean) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not Me.ModificaScorta(DBdata, DBdataTran,
                               Magazzino, Prodotto, ScortaCalcolata, ScortaCalcolataNoOrdEscl,
                               ScortaManuale, ScortaForzata, ScortaTrend, PercTrend,
                               DataPartenzaConsumi, PeriodoScorta, reorderPointCalc, reorderPoint,
                               reorderPoinMan, reorderPointFor, LottoMinimo, UtilizzaMultipliLotto) Then Throw New Exception("er_ModificaScorta_" & Magazzino & "_" & Prodotto)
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
  ''' Overwrites every stock field of the company's row for this warehouse and product, stamping
  ''' PWDATA, PWUTENTE and PWPROGRAMMA. Numbers are formatted exactly as in InserisciScorta. It then
  ''' rewrites both stock figures inside the caller's transaction.
  ''' </summary>
  Public Function ModificaScorta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal ScortaCalcolata As Decimal, ByVal ScortaCalcolataNoOrdEscl As Decimal,
                                 ByVal ScortaManuale As Decimal, ByVal ScortaForzata As ScortaForzata, ByVal ScortaTrend As Decimal, ByVal PercTrend As Decimal,
                                 ByVal DataPartenzaConsumi As Integer, ByVal PeriodoScorta As Integer, ByVal reorderPointCalc As CalcPuntoRiordino, ByVal reorderPoint As Decimal,
                                 ByVal reorderPoinMan As Decimal, ByVal reorderPointFor As Boolean, ByVal LottoMinimo As Integer,
                                 ByVal UtilizzaMultipliLotto As Boolean) As Boolean
    Try
      Dim Update As String = "UPDATE an_prod_scmag"
      Update &= " SET PWDATA=CURRENT_TIMESTAMP,"
      Update &= " PWUTENTE='" & Login.Utente & "',"
      Update &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
      Update &= " SCORTACALCOLATA=" & Math.Round(ScortaCalcolata, 6).ToString.Replace(",", ".") & ","
      Update &= " SCORTACALCOLATANOORDESCL=" & Math.Round(ScortaCalcolataNoOrdEscl, 6).ToString.Replace(",", ".") & ","
      Update &= " SCORTAMANUALE=" & Math.Round(ScortaManuale, 6).ToString.Replace(",", ".") & ","
      Update &= " SCORTAFORZATA=" & ScortaForzata & ","
      Update &= " SCORTATREND=" & Math.Round(ScortaTrend, 6).ToString.Replace(",", ".") & ","
      Update &= " PERCTREND=" & Math.Round(PercTrend, 6).ToString.Replace(",", ".") & ","
      Update &= " DATAPARTENZACONSUMI=" & DataPartenzaConsumi & ","
      Update &= " PERIODOSCORTA=" & PeriodoScorta & ","
      Update &= " REORDERPOINTCALC=" & reorderPointCalc & ","
      Update &= " REORDERPOINT=" & Math.Round(reorderPoint, 6).ToString.Replace(",", ".") & ","
      Update &= " REORDERPOINTMAN=" & Math.Round(reorderPoinMan, 6).ToString.Replace(",", ".") & ","
      Update &= " REORDERPOINTFOR=" & Utility.Convert_BooleanToInt(reorderPointFor) & ","
      Update &= " LOTTOMINIMO=" & LottoMinimo & ","
      Update &= " UTILIZMULTIPLOLOTTO=" & Utility.Convert_BooleanToInt(UtilizzaMultipliLotto)
      Update &= " WHERE (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "')"
      Update &= " AND MAGAZZINO=" & "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.MatchEqual) & "'"
      Update &= " AND PRODOTTO=" & "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.MatchEqual) & "'"
      Dim DbCmd As New OdbcCommand(Update, DBdata, DBdataTran)
      Dim Righe As Integer = DbCmd.ExecuteNonQuery
      ' The update must touch exactly one row. Zero rows means the row is missing, and two rows
      ' means both a blank-DITTA row and a company row exist. Either case fails, and the wrapper
      ' rolls back.
      If Righe <> 1 Then Throw New Exception("er_ModificaScorta_" & Prodotto & "_" & Magazzino)

      'AGGIORNAMENTO GIACENZE NEL CASO DI SCORTA FORZATA DISABILITATA/MODIFICATA
      Dim TMP_qtaScorta As Decimal = Decimal.Zero
      ' NessunaScorta deliberately assigns nothing, so the quantity stays zero and a previously
      ' written stock figure is reset by the call below. The other modes choose a value the same
      ' way as in InserisciScorta.
      Select Case ScortaForzata
        Case FunzioniProdotti.ScortaForzata.NessunaScorta
        Case FunzioniProdotti.ScortaForzata.ScortaManuale
          TMP_qtaScorta = ScortaManuale
        Case FunzioniProdotti.ScortaForzata.ScortaCalcolata
          TMP_qtaScorta = ScortaCalcolata
        Case FunzioniProdotti.ScortaForzata.ScortaCalcolataTREND
          TMP_qtaScorta = ScortaTrend
        Case FunzioniProdotti.ScortaForzata.MaxManualeCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Max(Math.Max(ScortaManuale, ScortaCalcolata), ScortaTrend)
        Case FunzioniProdotti.ScortaForzata.MaxManualeCalcolata
          TMP_qtaScorta = Math.Max(ScortaManuale, ScortaCalcolata)
        Case FunzioniProdotti.ScortaForzata.MaxCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Max(ScortaCalcolata, ScortaTrend)
        Case FunzioniProdotti.ScortaForzata.MinManualeCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Min(Math.Min(ScortaManuale, ScortaCalcolata), ScortaTrend)
        Case FunzioniProdotti.ScortaForzata.MinManualeCalcolata
          TMP_qtaScorta = Math.Min(ScortaManuale, ScortaCalcolata)
        Case FunzioniProdotti.ScortaForzata.MinCalcolataCalcolataTREND
          TMP_qtaScorta = Math.Min(ScortaCalcolata, ScortaTrend)
      End Select
      ' Rounds up to a whole unit: 14.2 becomes 15, while -2.5 becomes -2 because Ceiling moves
      ' toward positive infinity.
      TMP_qtaScorta = Math.Ceiling(TMP_qtaScorta)

      Dim TMP_qtaReorderPoint As Decimal = Decimal.Zero
      If reorderPointFor Then
        TMP_qtaReorderPoint = reorderPoinMan
      Else
        If reorderPoint > Decimal.Zero Then TMP_qtaReorderPoint = reorderPoint
      End If
      ' The reorder point is rounded up the same way, for example 7.01 becomes 8.
      TMP_qtaReorderPoint = Math.Ceiling(TMP_qtaReorderPoint)

      ' Both figures are written unconditionally, including zeros, so that turning off a forced
      ' reorder point also clears the previously stored quantity.
      Dim fm As New FunzioniMagazzino(Login)
      If Not fm.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, Prodotto,
                                         System.Convert.ToDouble(TMP_qtaScorta),
                                         FunzioniMagazzino.TipologiaGiacenza.Scorta, False, 0) Then Throw New Exception("er_Aggiorna_qtaScortaxMag_" & Prodotto & "_" & Magazzino)
      If Not fm.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, Prodotto,
                                         System.Convert.ToDouble(TMP_qtaReorderPoint),
                                         FunzioniMagazzino.TipologiaGiacenza.reorderPoint, False, 0) Then Throw New Exception("er_Aggiorna_puntoRiordinixMaga_" & Prodotto & "_" & Magazzino)
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection and transaction around the delete overload, commits when it succeeds
  ''' and rolls back otherwise, so the row deletion and the zeroing of the stock figures stay
  ''' together.
  ''' </summary>
  Public Function EliminaScorta(ByVal Magazzino As String, ByVal Prodotto As String,
                                ByVal ScortaCalcolata As Decimal, ByVal ScortaManuale As Decimal, ByVal ScortaForzata As Boolean) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not Me.EliminaScorta(DBdata, DBdataTran, Magazzino, Prodotto,
                              ScortaCalcolata, ScortaManuale, ScortaForzata) Then Throw New Exception("er_EliminaScorta")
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
  ''' Deletes the company's row for this warehouse and product, then sets both the stock quantity
  ''' and the reorder-point figures to zero in the same transaction.
  ''' </summary>
  Public Function EliminaScorta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String,
                                ByVal ScortaCalcolata As Decimal, ByVal ScortaManuale As Decimal, ByVal ScortaForzata As Boolean) As Boolean
    Try
      ' The conditions are collected as separate strings in a StringCollection and handed to
      ' Utility.DeleteRecord together with the table name.
      Dim Where As New System.Collections.Specialized.StringCollection
      Where.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
      Where.Add("MAGAZZINO='" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.MatchEqual) & "'")
      Where.Add("PRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.MatchEqual) & "'")
      ' A deleted-row count of zero or less means no matching row existed. This raises an
      ' exception, so the stock figures are not touched and the wrapper rolls back.
      If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_scmag", Where) <= 0 Then Throw New Exception("er_EliminaScorta_" & Prodotto & "_" & Magazzino)
      Dim fm As New FunzioniMagazzino(Login)
      ' Passing 0 with TipologiaGiacenza.Scorta clears the stock quantity that a forced stock
      ' setting had written through the insert or update paths.
      If Not fm.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, Prodotto,
                                         0,
                                         FunzioniMagazzino.TipologiaGiacenza.Scorta, False, 0) Then Throw New [Exception]("er_Aggiorna_Scorta_" & Prodotto & "_" & Magazzino)
      ' The reorder-point figure is cleared the same way. Its failure also aborts the delete,
      ' because the exception makes the wrapper roll back.
      If Not fm.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, Prodotto,
                                         0,
                                         FunzioniMagazzino.TipologiaGiacenza.reorderPoint, False, 0) Then Throw New [Exception]("er_Aggiorna_reorderPoint_" & Prodotto & "_" & Magazzino)
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region

End Class
