' Reads product stock from warehouse views and tables and maps each row into GiacenzaUbicazione or
' GiacenzaProdottoAMagazzino values through the RiempiStruttura helpers. Each family of methods
' comes in overloads: one opens its own connection from Login.DBAziendaString, one takes an open
' connection, and a worker also takes an optional transaction, which the outer overloads set to
' Nothing. Every query builds its SQL text from the optional filters and keeps only rows of the
' current company or rows with no company. On any exception the methods log with Login.Utente and
' return Nothing; the Decimal variants therefore return 0.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Partial Public Class FunzioniMagazzino

#Region "Giacenze di prodotti in ubicazioni"
  '*** tabella vl_movimenti_ubicazioni_magazzino

  Public Function RecuperaGiacenzeProdottoUbicazione(ByRef DBdata As Odbc.OdbcConnection, ListaProdotti As String, FiltroMagazzino As String, FiltroChiaveTestataLotto As Integer, Optional FiltroChiaveLotto As Integer = 0, Optional FiltroUbicazione As String = "", Optional FiltroPresenzaUbicazione As TelnoVan.TelnoVan.BooleanFilter = TelnoVan.TelnoVan.BooleanFilter.Tutti, Optional soloDisponibili As Boolean = False, Optional Tracciabilita As Boolean = True, Optional FiltroGruppoMagazzino As String = "") As Hashtable
    Try
      ' Passes Nothing as the transaction, so the command runs on the connection alone; the worker
      ' already catches its own errors, so this Catch only sees failures in the call itself.
      Return RecuperaGiacenzeProdottoUbicazione(DBdata, Nothing, ListaProdotti, FiltroMagazzino, FiltroChiaveTestataLotto, FiltroChiaveLotto, FiltroUbicazione, FiltroPresenzaUbicazione, soloDisponibili, Tracciabilita, FiltroGruppoMagazzino)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Groups stock by product: the Hashtable key is each row's PRODOTTO value, and the value is an
  ''' ArrayList of GiacenzaUbicazione in the query's FIFO order. Products without matching rows are
  ''' absent from the table rather than mapped to an empty list.
  ''' </summary>
  Public Function RecuperaGiacenzeProdottoUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ListaProdotti As String, FiltroMagazzino As String, FiltroChiaveTestataLotto As Integer, FiltroChiaveLotto As Integer, FiltroUbicazione As String, FiltroPresenzaUbicazione As TelnoVan.TelnoVan.BooleanFilter, soloDisponibili As Boolean, Optional Tracciabilita As Boolean = True, Optional FiltroGruppoMagazzino As String = "") As Hashtable
    Dim strQuery As String = ""
    Try
      Dim Risultato As New Hashtable
      ' Rows with a null or empty DITTA are shared by all companies, so they are kept alongside
      ' the logged-in company's rows.
      Dim FiltroComune As String = " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      ' ListaProdotti is comma-separated: quotes are doubled, then each comma becomes ',' so "A,B"
      ' yields IN ('A','B'). Spaces are not trimmed, so "A, B" looks for the code " B".
      FiltroComune &= " AND PRODOTTO IN ('" & ListaProdotti.Replace("'", "''").Replace(",", "','") & "')"
      ' Zero-quantity rows are dropped in both halves of the union, since FiltroComune is appended
      ' to each SELECT.
      FiltroComune &= " AND QUANTITA<>0"

      ' If(…, "") lets a Nothing group pass; the group filter is ANDed with FiltroMagazzino, so
      ' both must hold when both are given.
      If If(FiltroGruppoMagazzino, "").Trim <> "" Then
        FiltroComune &= " AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE CODICEGRUPPO = '" & FiltroGruppoMagazzino.Replace("'", "''") & "')"
      End If

      ' In VB a Nothing string equals "", so a Nothing warehouse or location also skips the
      ' filter.
      If FiltroMagazzino <> "" Then FiltroComune &= " AND MAGAZZINO='" & Utility.ValidateString(FiltroMagazzino, MatchType.FullString) & "'"
      ' Key filters apply only when greater than zero; 0 or a negative key means no lot filter.
      If FiltroChiaveTestataLotto > 0 Then FiltroComune &= " AND CHIAVETESTATALOTTO=" & FiltroChiaveTestataLotto
      If FiltroChiaveLotto > 0 Then FiltroComune &= " AND CHIAVELOTTO=" & FiltroChiaveLotto
      If FiltroUbicazione <> "" Then FiltroComune &= " AND UBICAZIONE='" & Utility.ValidateString(FiltroUbicazione, MatchType.FullString) & "'"

      'switch su FiltroPresenzaUbicazione
      Select Case FiltroPresenzaUbicazione
        ' BooleanFilter.Tutti matches neither case and adds no location condition.
        Case BooleanFilter.FiltroPositivo
          FiltroComune &= " AND UBICAZIONE<>''"
        Case BooleanFilter.FiltroNegativo
          FiltroComune &= " AND UBICAZIONE=''"
      End Select

      'campi da selezionare (con le eventuali funzioni di aggregazione)
      Dim Aggregazione As String = ""
      ' Without traceability, rows are collapsed per product, location and warehouse, so each
      ' non-grouped column is wrapped in MAX and given back its own name; e.g. STATO becomes "
      ' MAX(STATO) AS  STATO,". The aliases keep the column names
      ' RiempiStrutturaGiacenzaUbicazione reads.
      If Not Tracciabilita Then Aggregazione &= " MAX(STATO) AS "
      Aggregazione &= " STATO,"
      If Not Tracciabilita Then Aggregazione &= " MAX(CHIAVE) AS "
      Aggregazione &= " CHIAVE,MAGAZZINO,UBICAZIONE,PRODOTTO,"
      If Not Tracciabilita Then Aggregazione &= " MAX(CHIAVELOTTO) AS "
      Aggregazione &= " CHIAVELOTTO,"
      If Not Tracciabilita Then Aggregazione &= " MAX(CHIAVETESTATALOTTO) AS "
      Aggregazione &= " CHIAVETESTATALOTTO,"
      If Not Tracciabilita Then
        ' A missing FIFO date counts as 0 before taking the maximum, while the last movement dates
        ' keep the earliest value of the group.
        Aggregazione &= " MAX(COALESCE(DATAFIFO, 0)) AS DATAFIFO, "
        Aggregazione &= " MIN(DATAULTIMAMOVIMENTAZIONEINGRESSO) AS DATAULTIMAMOVIMENTAZIONEINGRESSO,"
        Aggregazione &= " MIN(DATAULTIMAMOVIMENTAZIONEUSCITA) AS DATAULTIMAMOVIMENTAZIONEUSCITA,"
      Else
        Aggregazione &= " COALESCE(DATAFIFO, 0) AS DATAFIFO,"
        Aggregazione &= " DATAULTIMAMOVIMENTAZIONEINGRESSO,"
        Aggregazione &= " DATAULTIMAMOVIMENTAZIONEUSCITA,"
      End If
      ' Quantities are summed per group, and COALESCE turns an all-null sum into 0.
      If Not Tracciabilita Then : Aggregazione &= "COALESCE(SUM(QUANTITA),0) AS QUANTITA"
      Else : Aggregazione &= "QUANTITA"
      End If

      'query primo lotto
      strQuery = "SELECT " & Aggregazione & " FROM"
      ' Both halves use the same select list and filter, so the two SELECTs of the UNION have
      ' matching columns; soloDisponibili only switches between the lottip and lotti views.
      If soloDisponibili Then
        strQuery &= " vl_maga_ubi_gia_lottip_no"
      Else
        strQuery &= " vl_maga_ubi_gia_lotti_no"
      End If
      strQuery &= FiltroComune

      ' The GROUP BY must be repeated in each half because each SELECT aggregates on its own; a
      ' product location present in both views still gives one row per view.
      If Not Tracciabilita Then strQuery &= " GROUP BY PRODOTTO,UBICAZIONE,MAGAZZINO"

      ' UNION without ALL drops rows that are identical in both halves.
      strQuery &= " UNION "

      'query successivi
      strQuery &= " SELECT " & Aggregazione & " FROM"
      If soloDisponibili Then
        strQuery &= " vl_maga_ubi_gia_lottip_si"
      Else
        strQuery &= " vl_maga_ubi_gia_lotti_si"
      End If
      strQuery &= FiltroComune

      If Not Tracciabilita Then strQuery &= " GROUP BY PRODOTTO,UBICAZIONE,MAGAZZINO"

      'ordinamento FIFO
      strQuery &= " ORDER BY DATAFIFO, QUANTITA ASC "

      Dim DBCommand As Odbc.OdbcCommand = Nothing
      ' When the connection has a pending transaction the command must be enlisted in it, so the
      ' worker takes the transaction explicitly.
      If DBdataTran Is Nothing Then
        DBCommand = New Odbc.OdbcCommand(strQuery, DBdata)
      Else
        DBCommand = New Odbc.OdbcCommand(strQuery, DBdata, DBdataTran)
      End If
      Dim DBAdapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBCommand)
      Dim Tabella As New DataTable
      DBAdapter.Fill(Tabella)
      For Each row In Tabella.Rows
        'cerco se prodotto già inserito nella hashtable
        If Risultato.ContainsKey(row("PRODOTTO")) Then
          Risultato(row("PRODOTTO")).add(RiempiStrutturaGiacenzaUbicazione(row))
        Else
          Dim Ris As New ArrayList
          Ris.Add(RiempiStrutturaGiacenzaUbicazione(row))
          Risultato.Add(row("PRODOTTO"), Ris)
        End If
      Next
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Utility.LogRecord("RecuperaGiacenzeProdottoUbicazione", strQuery, LogLevel.LogMinimo, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Owns its connection: it closes it after the call, and Finally closes it again if an exception
  ''' left it open.
  ''' </summary>
  Public Function RecuperaGiacenzaProdottoUbicazione(ListaProdotti As String, FiltroMagazzino As String, FiltroChiaveTestataLotto As Integer, FiltroChiaveLotto As Integer, FiltroUbicazione As String, FiltroPresenzaUbicazione As TelnoVan.TelnoVan.BooleanFilter, soloDisponibili As Boolean) As GiacenzaUbicazione
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ris = RecuperaGiacenzaProdottoUbicazione(DBdata, Nothing, ListaProdotti, FiltroMagazzino, FiltroChiaveTestataLotto, FiltroChiaveLotto, FiltroUbicazione, FiltroPresenzaUbicazione, soloDisponibili)
      DBdata.Close()
      Return Ris
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function
  Public Function RecuperaGiacenzaProdottoUbicazione(ByRef DBdata As Odbc.OdbcConnection, ListaProdotti As String, FiltroMagazzino As String, FiltroChiaveTestataLotto As Integer, FiltroChiaveLotto As Integer, FiltroUbicazione As String, FiltroPresenzaUbicazione As TelnoVan.TelnoVan.BooleanFilter, soloDisponibili As Boolean) As GiacenzaUbicazione
    Try
      ' Forwards with no transaction on the caller's open connection.
      Return RecuperaGiacenzaProdottoUbicazione(DBdata, Nothing, ListaProdotti, FiltroMagazzino, FiltroChiaveTestataLotto, FiltroChiaveLotto, FiltroUbicazione, FiltroPresenzaUbicazione, soloDisponibili)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Returns a single stock entry, using the same filters as RecuperaGiacenzeProdottoUbicazione
  ''' except the warehouse group, with no aggregation. SELECT * is used on both sides of the UNION,
  ''' so the two views must expose the same columns in the same order.
  ''' </summary>
  Public Function RecuperaGiacenzaProdottoUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ListaProdotti As String, FiltroMagazzino As String, FiltroChiaveTestataLotto As Integer, FiltroChiaveLotto As Integer, FiltroUbicazione As String, FiltroPresenzaUbicazione As TelnoVan.TelnoVan.BooleanFilter, soloDisponibili As Boolean) As GiacenzaUbicazione
    Dim strQuery As String = ""
    Try
      ' If no row matches, this empty structure is returned, so Nothing means a failure and not an
      ' absence of stock.
      Dim Risultato As New GiacenzaUbicazione
      Dim FiltroComune As String = " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      FiltroComune &= " AND PRODOTTO IN ('" & ListaProdotti.Replace("'", "''").Replace(",", "','") & "')"
      FiltroComune &= " AND QUANTITA<>0"
      If FiltroMagazzino <> "" Then FiltroComune &= " AND MAGAZZINO='" & Utility.ValidateString(FiltroMagazzino, MatchType.FullString) & "'"
      If FiltroChiaveTestataLotto > 0 Then FiltroComune &= " AND CHIAVETESTATALOTTO=" & FiltroChiaveTestataLotto
      If FiltroChiaveLotto > 0 Then FiltroComune &= " AND CHIAVELOTTO=" & FiltroChiaveLotto
      If FiltroUbicazione <> "" Then FiltroComune &= " AND UBICAZIONE='" & Utility.ValidateString(FiltroUbicazione, MatchType.FullString) & "'"
      If FiltroPresenzaUbicazione = BooleanFilter.FiltroPositivo Then
        FiltroComune &= " AND UBICAZIONE<>''"
      ElseIf FiltroPresenzaUbicazione = BooleanFilter.FiltroNegativo Then
        FiltroComune &= " AND UBICAZIONE=''"
      End If

      'query primo lotto
      strQuery = "SELECT * FROM"
      If soloDisponibili Then
        strQuery &= " vl_maga_ubi_gia_lottip_no"
      Else
        strQuery &= " vl_maga_ubi_gia_lotti_no"
      End If
      strQuery &= FiltroComune
      strQuery &= " UNION "
      'query successivi
      strQuery &= " SELECT * FROM"
      If soloDisponibili Then
        strQuery &= " vl_maga_ubi_gia_lottip_si"
      Else
        strQuery &= " vl_maga_ubi_gia_lotti_si"
      End If
      strQuery &= FiltroComune

      'ordinamento FIFO
      strQuery &= " ORDER BY DATAFIFO, QUANTITA ASC "

      Dim DBCommand As Odbc.OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBCommand = New Odbc.OdbcCommand(strQuery, DBdata)
      Else
        DBCommand = New Odbc.OdbcCommand(strQuery, DBdata, DBdataTran)
      End If
      Dim DBAdapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBCommand)
      Dim Tabella As New DataTable
      DBAdapter.Fill(Tabella)
      ' Only the first row is kept, which after the FIFO ordering is the one with the oldest
      ' DATAFIFO and, on equal dates, the smallest quantity.
      For Each row In Tabella.Rows
        Risultato = RiempiStrutturaGiacenzaUbicazione(row)
        Exit For
      Next
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Utility.LogRecord("RecuperaGiacenzaProdottoUbicazione", strQuery, LogLevel.LogMinimo, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Owns its connection, opening it from Login.DBAziendaString and closing it in Finally on any
  ''' path.
  ''' </summary>
  Public Function RecuperaListaGiacenzeDaUbicazione(ChiaveTestataLotto As String, Ubicazione As String, CodiceProdotto As String, Magazzino As String, QuantitaPositiva As Boolean, Optional ConsideraLotto As BooleanFilter = BooleanFilter.Tutti) As ArrayList
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ris = RecuperaListaGiacenzeDaUbicazione(DBdata, Nothing, ChiaveTestataLotto, Ubicazione, CodiceProdotto, Magazzino, QuantitaPositiva, ConsideraLotto)
      DBdata.Close()
      Return Ris
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  Public Function RecuperaListaGiacenzeDaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ChiaveTestataLotto As String, Ubicazione As String, CodiceProdotto As String, Magazzino As String, Optional QuantitaPositiva As Boolean = False, Optional ConsideraLotto As BooleanFilter = BooleanFilter.Tutti) As ArrayList
    Try
      Return RecuperaListaGiacenzeDaUbicazione(DBdata, Nothing, ChiaveTestataLotto, Ubicazione, CodiceProdotto, Magazzino, QuantitaPositiva, ConsideraLotto)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Reads dt_maga_ubi_gia directly for one location, returning one GiacenzaUbicazione per row.
  ''' There is no ORDER BY, so the order of the list is not defined.
  ''' </summary>
  Public Function RecuperaListaGiacenzeDaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveTestataLotto As String, Ubicazione As String, CodiceProdotto As String, Magazzino As String, QuantitaPositiva As Boolean, Optional ConsideraLotto As BooleanFilter = BooleanFilter.Tutti) As ArrayList
    Try
      Dim Risultato As New ArrayList
      ' Only rows with a null or empty STATO are returned.
      Dim Condizioni As String = "Select * FROM dt_maga_ubi_gia WHERE (STATO Is NULL Or STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      ' The location is always filtered; Nothing becomes '', which selects rows without a
      ' location.
      Condizioni &= " AND UBICAZIONE='" & If(Ubicazione, "").Replace("'", "''") & "'"
      ' With FiltroPositivo the lot condition is always added, so "0" filters on
      ' CHIAVETESTATALOTTO=0; otherwise "0" or blank skip it. Text that CLng cannot convert
      ' throws, and the Catch returns Nothing.
      If ConsideraLotto = BooleanFilter.FiltroPositivo Then
        Condizioni &= " AND CHIAVETESTATALOTTO=" & CLng(ChiaveTestataLotto)
      ElseIf If(ChiaveTestataLotto, "").Trim <> "" AndAlso ChiaveTestataLotto <> "0" Then
        Condizioni &= " AND CHIAVETESTATALOTTO=" & CLng(ChiaveTestataLotto)
      End If
      If If(Magazzino, "").Trim <> "" Then Condizioni &= " AND MAGAZZINO = '" & Magazzino.Replace("'", "''") & "'"
      If If(CodiceProdotto, "").Trim <> "" Then Condizioni &= " AND PRODOTTO = '" & CodiceProdotto.Replace("'", "''") & "'"
      ' When false, rows with zero or negative quantity are also returned.
      If QuantitaPositiva Then Condizioni &= " AND QUANTITA > 0"

      Dim DBCommand As Odbc.OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBCommand = New Odbc.OdbcCommand(Condizioni, DBdata)
      Else
        DBCommand = New Odbc.OdbcCommand(Condizioni, DBdata, DBdataTran)
      End If
      Dim DBAdapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBCommand)
      Dim Tabella As New DataTable
      DBAdapter.Fill(Tabella)

      For Each Riga In Tabella.Rows
        Dim Giacenza As GiacenzaUbicazione = RiempiStrutturaGiacenzaUbicazione(Riga)
        Risultato.Add(Giacenza)
      Next
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

#Region "Metodi di recupero della giacenza libera del prodotto"
  '*** tabella vl_maga_gia
  Public Function RecuperaGiacenzaLibereProdotto(TipoMagazzino As FunzioniMagazzino.tipoMagazzino, Prodotto As String, Optional valDisp1 As String = Nothing, Optional FiltraMagazziniMRP As Boolean = False) As Decimal
    ' Nothing returned on failure becomes 0 for a Decimal, so an error cannot be told apart from
    ' zero free stock.
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ris = RecuperaGiacenzaLibereProdotto(DBdata, Nothing, TipoMagazzino, Prodotto, valDisp1, FiltraMagazziniMRP)
      DBdata.Close()
      Return Ris
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function
  Public Function RecuperaGiacenzaLibereProdotto(ByRef DBdata As Odbc.OdbcConnection, TipoMagazzino As FunzioniMagazzino.tipoMagazzino, Prodotto As String, Optional valDisp1 As String = Nothing, Optional FiltraMagazziniMRP As Boolean = False) As Decimal
    Try
      ' Forwards with no transaction on the caller's open connection.
      Return RecuperaGiacenzaLibereProdotto(DBdata, Nothing, TipoMagazzino, Prodotto, valDisp1, FiltraMagazziniMRP)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Sums free stock for one product; valDisp1 is inserted as raw SQL inside SUM(…), so it must be
  ''' a column or expression valid on vl_maga_gia. Unlike the Hashtable variant, this query does not
  ''' filter on STATO.
  ''' </summary>
  Public Function RecuperaGiacenzaLibereProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, TipoMagazzino As FunzioniMagazzino.tipoMagazzino, Prodotto As String, Optional valDisp1 As String = Nothing, Optional FiltraMagazziniMRP As Boolean = False) As Decimal
    Try
      Dim Risultato As Decimal = 0
      Dim Condizioni As String = "SELECT SUM(" & valDisp1 & ") AS DISP1"
      Condizioni &= "  FROM vl_maga_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      ' interno and esterno restrict to warehouses of type INT or EST of the same company; any
      ' other type adds no warehouse filter.
      Select Case TipoMagazzino
        Case FunzioniMagazzino.tipoMagazzino.interno
          Condizioni &= " AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR  DITTA='" & Login.Azienda & "') AND  TIPOMAGAZZINO='INT'"
          ' The MRP condition sits inside the subquery, and both branches close its parenthesis.
          If FiltraMagazziniMRP Then Condizioni &= " AND CONSIDERAINCALCOLOMRP=1)" Else Condizioni &= ")"
        Case FunzioniMagazzino.tipoMagazzino.esterno
          Condizioni &= " AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR  DITTA='" & Login.Azienda & "') AND  TIPOMAGAZZINO='EST'"
          If FiltraMagazziniMRP Then Condizioni &= " AND CONSIDERAINCALCOLOMRP=1)" Else Condizioni &= ")"
      End Select
      Condizioni &= " AND PRODOTTO='" & Utility.ValidateString(Prodotto, MatchType.FullString) & "'"

      Dim DBCommand As Odbc.OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBCommand = New Odbc.OdbcCommand(Condizioni, DBdata)
      Else
        DBCommand = New Odbc.OdbcCommand(Condizioni, DBdata, DBdataTran)
      End If
      ' SUM over no rows yields NULL, which arrives as DBNull and leaves the result at 0.
      Dim Rec As Object = DBCommand.ExecuteScalar()
      If Not Rec Is Nothing AndAlso Not Rec Is System.DBNull.Value Then
        ' Rec is converted to text and parsed back using the current culture.
        Risultato = Decimal.Parse(Rec)
      End If
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Owns its connection, opening it from Login.DBAziendaString and closing it in Finally on any
  ''' path.
  ''' </summary>
  Public Function RecuperaGiacenzeLibereProdotto(TipoMagazzino As FunzioniMagazzino.tipoMagazzino, Prodotto As String, Optional valDisp1 As String = Nothing) As Hashtable
    Dim DBdata As New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim Ris = RecuperaGiacenzeLibereProdotto(DBdata, Nothing, TipoMagazzino, Prodotto, valDisp1)
      DBdata.Close()
      Return Ris
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function
  Public Function RecuperaGiacenzeLibereProdotto(ByRef DBdata As Odbc.OdbcConnection, TipoMagazzino As FunzioniMagazzino.tipoMagazzino, Prodotto As String, Optional valDisp1 As String = Nothing) As Hashtable
    Try
      ' Forwards with no transaction on the caller's open connection.
      Return RecuperaGiacenzeLibereProdotto(DBdata, Nothing, TipoMagazzino, Prodotto, valDisp1)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns free stock per warehouse: one GiacenzaProdottoAMagazzino per row, keyed by the trimmed
  ''' MAGAZZINO code.
  ''' </summary>
  Public Function RecuperaGiacenzeLibereProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, TipoMagazzino As FunzioniMagazzino.tipoMagazzino, Prodotto As String, Optional valDisp1 As String = Nothing) As Hashtable
    Try
      Dim Risultato As New Hashtable
      Dim Condizioni As String = "SELECT *"
      ' The DISP1 column exists only when valDisp1 is given, so readers of the row must not expect
      ' it otherwise.
      If valDisp1 IsNot Nothing AndAlso valDisp1 <> "" Then
        Condizioni &= ",(" & valDisp1 & ") AS DISP1"
      End If
      ' Only rows with a null or empty STATO are returned.
      Condizioni &= "  FROM vl_maga_gia WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
      Select Case TipoMagazzino
        Case FunzioniMagazzino.tipoMagazzino.interno
          Condizioni &= " AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR  DITTA='" & Login.Azienda & "') AND  TIPOMAGAZZINO='INT')"
        Case FunzioniMagazzino.tipoMagazzino.esterno
          Condizioni &= " AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR  DITTA='" & Login.Azienda & "') AND  TIPOMAGAZZINO='EST')"
      End Select
      Condizioni &= " AND PRODOTTO='" & Utility.ValidateString(Prodotto, MatchType.FullString) & "'"

      Dim DBCommand As Odbc.OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBCommand = New Odbc.OdbcCommand(Condizioni, DBdata)
      Else
        DBCommand = New Odbc.OdbcCommand(Condizioni, DBdata, DBdataTran)
      End If
      Dim DBAdapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBCommand)
      Dim Tabella As New DataTable
      DBAdapter.Fill(Tabella)

      For Each riga In Tabella.Rows
        Dim Magazzino As FunzioniMagazzino.GiacenzaProdottoAMagazzino = RiempiStrutturaGiacenzaProdottoAMagazzino(riga)
        ' & "" turns DBNull into an empty string before Trim; Hashtable.Add throws on a repeated
        ' warehouse code, which makes the whole call log and return Nothing.
        Risultato.Add((riga("MAGAZZINO") & "").trim(), Magazzino)
      Next
      Return Risultato
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function
#End Region

End Class
