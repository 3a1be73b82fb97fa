' Reads the configuration of generic lookup tables from an_tabelle and their extra-field
' definitions from an_tabelle_conf, maps rows into TabellaGenerica and
' ConfigurazioneCampiAggiuntivoTabellaGenerica values, checks whether a code is already in use,
' proposes the next numeric code and wraps insertion in a transaction. Overloads that open their
' own connection from a connection string delegate to overloads taking an open OdbcConnection and
' an optional OdbcTransaction, so one query path serves both standalone and transactional callers.
' Login supplies the connection string, company and user, and Utility, built from the same Login,
' does logging and shared lookups. Every method catches its own errors, logs them and returns
' Nothing, False or -1 instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

  Private Login As StrutturaLogin
  Private Utility As TelnoVan.TelnoVan
  ''' <summary>
  ''' Maps each sale reason type to its one-letter code, with Nessuno as the empty string. Letters
  ''' are distinct within this table, but several of them (P, T, D, W and others) also appear in
  ''' TIPI_CAUSALI_ACQUISTO, so a letter alone does not say which family it belongs to.
  ''' </summary>
  Public Shared ReadOnly TIPI_CAUSALI_VENDITA As New Dictionary(Of TipoCausaleVendita, String) From {
    {TipoCausaleVendita.Nessuno, ""},
    {TipoCausaleVendita.Vendita, "V"},
    {TipoCausaleVendita.NotaAccredito, "N"},
    {TipoCausaleVendita.ProgrammaVendite, "P"},
    {TipoCausaleVendita.Omaggio, "O"},
    {TipoCausaleVendita.Trasporto, "T"},
    {TipoCausaleVendita.Reso, "R"},
    {TipoCausaleVendita.Acconto, "A"},
    {TipoCausaleVendita.NotaDebito, "D"},
    {TipoCausaleVendita.FattIntegrativa, "I"},
    {TipoCausaleVendita.RicevutaFiscale, "F"},
    {TipoCausaleVendita.AutoFattura, "W"}
  }
  ''' <summary>
  ''' Purchase reason types to one-letter codes. All values here are distinct, so a reverse lookup
  ''' from letter to type within this table is unambiguous.
  ''' </summary>
  Public Shared ReadOnly TIPI_CAUSALI_ACQUISTO As New Dictionary(Of TipoCausaleAcquisto, String) From {
    {TipoCausaleAcquisto.Nessuno, ""},
    {TipoCausaleAcquisto.ProgrammaAcquisti, "P"},
    {TipoCausaleAcquisto.RicezioneDaCliente, "C"},
    {TipoCausaleAcquisto.RicezioneDaFornitore, "A"},
    {TipoCausaleAcquisto.RicezioneMerceGratuita, "O"},
    {TipoCausaleAcquisto.RicezioneResoCliente, "R"},
    {TipoCausaleAcquisto.RicezioneResoFornitore, "N"},
    {TipoCausaleAcquisto.RicezioneResoForFatt, "Z"},
    {TipoCausaleAcquisto.NotaCreditoFornitore, "E"},
    {TipoCausaleAcquisto.NotaDebitoFornitore, "D"},
    {TipoCausaleAcquisto.FornitoreServizi, "S"},
    {TipoCausaleAcquisto.NotaCredFornitoreServizi, "U"},
    {TipoCausaleAcquisto.ResoContoVisione, "V"},
    {TipoCausaleAcquisto.Prebolla, "B"},
    {TipoCausaleAcquisto.AcquistoDiTrasferimento, "T"}, {TipoCausaleAcquisto.ResoDiTrasferimento, "W"}, {TipoCausaleAcquisto.ResiStraordinari, "X"},
    {TipoCausaleAcquisto.Finanziaria, "F"}, {TipoCausaleAcquisto.AccreditoSuSospeso, "K"}
  }

  Public Sub New(ByVal LoginValue As StrutturaLogin)

    Login = LoginValue
    ' Utility is built from the same Login, and every catch block in the class logs through it, so
    ' it must exist before any other method runs.
    Utility = New TelnoVan.TelnoVan(Login)

  End Sub

  ''' <summary>
  ''' Reads the row the enumerator currently points at, so the caller must already have called
  ''' MoveNext. Blank flag columns fall back to defaults: UsaLingue, UsaDitta and UsaDescAvanzata
  ''' False, UsaCodiceDescrizione True. Boolean.Parse accepts only text such as True or False, so a
  ''' value like 1 throws and the method returns Nothing.
  ''' </summary>
  Private Function RiempiStrutturaTabellaGenerica(ByVal RigheDati As IEnumerator, ByVal CampiAggiuntivi As ArrayList) As TabellaGenerica

    Try

      Dim TabellaConfig As TabellaGenerica = Nothing
      TabellaConfig.Codice = RigheDati.Current("CODICE")
      TabellaConfig.Database = RigheDati.Current("DB")
      TabellaConfig.UsaLingue = False
      If (RigheDati.Current("USALINGUE") & "").Trim <> "" Then TabellaConfig.UsaLingue = Boolean.Parse(RigheDati.Current("USALINGUE"))
      TabellaConfig.UsaDitta = False
      If (RigheDati.Current("USADITTA") & "").Trim <> "" Then TabellaConfig.UsaDitta = Boolean.Parse(RigheDati.Current("USADITTA"))
      TabellaConfig.UsaCodiceDescrizione = True
      If (RigheDati.Current("USACODICEDESCRIZIONE") & "").Trim <> "" Then TabellaConfig.UsaCodiceDescrizione = Boolean.Parse(RigheDati.Current("USACODICEDESCRIZIONE"))
      TabellaConfig.LunghezzaCampoCodice = 10
      ' Only a positive length replaces the default of 10. For example, 12 gives 12, while 0 or -3
      ' keeps 10; non-numeric text throws and the whole result is Nothing.
      If (RigheDati.Current("LUNGHEZZACAMPOCODICE") & "").Trim <> "" AndAlso Integer.Parse(RigheDati.Current("LUNGHEZZACAMPOCODICE")) > 0 Then TabellaConfig.LunghezzaCampoCodice = Integer.Parse(RigheDati.Current("LUNGHEZZACAMPOCODICE"))
      ' ArrayList.Clone makes a shallow copy, so adding or removing entries in the caller's list
      ' later does not change this table's list.
      TabellaConfig.CampiAggiuntivi = CampiAggiuntivi.Clone
      TabellaConfig.UsaDescAvanzata = False
      If (RigheDati.Current("USADESCAVANZATA") & "").Trim <> "" Then TabellaConfig.UsaDescAvanzata = Boolean.Parse(RigheDati.Current("USADESCAVANZATA"))


      Return TabellaConfig

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    End Try

  End Function

  Public Function RecuperaConfigurazioneTabellaGenerica(ByVal CodiceTabella As String, ByVal RecuperaCampiAggiuntivi As Boolean) As TabellaGenerica

    Dim DB As New OdbcConnection
    Try

      DB.ConnectionString = Login.DBString
      ' The connection is opened here and closed both on success and in Finally, so it never
      ' outlives the call.
      DB.Open()

      ' Passing Nothing as the transaction makes the worker build its command without one.
      Dim Ris As TabellaGenerica = RecuperaConfigurazioneTabellaGenerica(DB, Nothing, CodiceTabella, RecuperaCampiAggiuntivi)

      DB.Close()

      Return Ris

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    Finally

      If DB.State <> ConnectionState.Closed Then DB.Close()

    End Try

  End Function

  ''' <summary>
  ''' Uses the caller's already open connection and leaves it open.
  ''' </summary>
  Public Function RecuperaConfigurazioneTabellaGenerica(ByRef DB As OdbcConnection, ByVal CodiceTabella As String, ByVal RecuperaCampiAggiuntivi As Boolean) As TabellaGenerica

    Try

      Return RecuperaConfigurazioneTabellaGenerica(DB, Nothing, CodiceTabella, RecuperaCampiAggiuntivi)

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Returns Nothing when no an_tabelle row matches the code.
  ''' </summary>
  Public Function RecuperaConfigurazioneTabellaGenerica(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceTabella As String, ByVal RecuperaCampiAggiuntivi As Boolean) As TabellaGenerica

    Try

      Dim TabellaConfig As TabellaGenerica = Nothing

      Dim SQL As String = "SELECT * FROM an_tabelle WHERE CODICE=?"
      Dim DbCommand As OdbcCommand = Nothing
      If DBTran Is Nothing Then
        DbCommand = New OdbcCommand(SQL, DB)
      Else
        DbCommand = New OdbcCommand(SQL, DB, DBTran)
      End If
      ' A Nothing code is sent as an empty string, so the parameter is never null. ODBC binds by
      ' the position of ?, so the parameter name is only a label.
      DbCommand.Parameters.AddWithValue("@CODICE", If(CodiceTabella, ""))

      Dim DbDataAdapter As New OdbcDataAdapter(DbCommand)
      Dim DbTable As New DataTable()
      DbDataAdapter.Fill(DbTable)

      Dim CampiAggiuntivi As ArrayList
      Dim Platform As IEnumerator = DbTable.Rows.GetEnumerator
      ' If several rows share the code, each pass overwrites TabellaConfig and re-reads the extra
      ' fields, so the last row wins.
      Do While Platform.MoveNext
        CampiAggiuntivi = New ArrayList
        ' Extra fields are read on the same connection and transaction as the main row.
        If RecuperaCampiAggiuntivi Then CampiAggiuntivi = RecuperaConfigurazioneCampiAggiuntivi(DB, DBTran, CodiceTabella)
        TabellaConfig = Me.RiempiStrutturaTabellaGenerica(Platform, CampiAggiuntivi)
      Loop

      Return TabellaConfig

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Maps the enumerator's current an_tabelle_conf row. Concatenating with an empty string turns
  ''' database nulls into empty strings, so text fields are never Nothing.
  ''' </summary>
  Private Function RiempiStrutturaConfigurazioneCampiAggiuntivoTabellaGenerica(ByVal RigheDati As IEnumerator) As ConfigurazioneCampiAggiuntivoTabellaGenerica

    Try

      Dim CampiAggiuntivi As New ConfigurazioneCampiAggiuntivoTabellaGenerica
      CampiAggiuntivi.CodiceTabella = RigheDati.Current("CODICETABELLA") & ""
      CampiAggiuntivi.Campo = RigheDati.Current("CAMPO") & ""
      ' TIPO is trimmed and lowercased before lookup, so Text and text resolve to the same field
      ' type.
      CampiAggiuntivi.TipologiaCampo = Utility.RecuperaTipologiaCampoDaCodice(("" & RigheDati.Current("TIPO")).Trim.ToLower)
      CampiAggiuntivi.Valore = RigheDati.Current("VALORE") & ""
      CampiAggiuntivi.DataBase = RigheDati.Current("DB") & ""
      CampiAggiuntivi.CampoCodice = RigheDati.Current("CAMPOCODICE") & ""
      CampiAggiuntivi.CampoDescrizione = RigheDati.Current("CAMPODESCRIZIONE") & ""
      CampiAggiuntivi.CondizioneRicerca = RigheDati.Current("CONDIZIONE") & ""
      CampiAggiuntivi.Obbligatorio = RigheDati.Current("OBBLIGATORIO") & ""
      CampiAggiuntivi.Ordine = RigheDati.Current("ORDINE") & ""
      CampiAggiuntivi.UtilizzaComeFiltro = RigheDati.Current("USAFILTRO") & ""
      CampiAggiuntivi.Univoco = False
      ' UNIVOCO stays False when blank. Unparsable text makes the whole mapping return Nothing.
      If ("" & RigheDati.Current("UNIVOCO")).trim <> "" Then CampiAggiuntivi.Univoco = Boolean.Parse(RigheDati.Current("UNIVOCO") & "")
      CampiAggiuntivi.Nota = RigheDati.Current("NOTA") & ""
      Return CampiAggiuntivi

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    End Try

  End Function

  Public Function RecuperaConfigurazioneCampiAggiuntivi(ByVal Tabella As String) As ArrayList

    Dim DB As New OdbcConnection
    Try

      DB.ConnectionString = Login.DBString
      DB.Open()

      Dim Ris As ArrayList = RecuperaConfigurazioneCampiAggiuntivi(DB, Nothing, Tabella)

      DB.Close()

      Return Ris


    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    Finally

      If DB.State <> ConnectionState.Closed Then DB.Close()

    End Try

  End Function

  Public Function RecuperaConfigurazioneCampiAggiuntivi(ByRef DB As OdbcConnection, ByVal Tabella As String) As ArrayList

    Try

      Return RecuperaConfigurazioneCampiAggiuntivi(DB, Nothing, Tabella)

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Returns fields in ORDINE order, an empty list when the table has none, and Nothing on a query
  ''' error. A row whose mapping fails adds a Nothing entry rather than being skipped.
  ''' </summary>
  Public Function RecuperaConfigurazioneCampiAggiuntivi(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Tabella As String) As ArrayList

    Try

      Dim ArrayCampiAggiuntivi As New ArrayList

      Dim SQL As String = "SELECT * FROM an_tabelle_conf WHERE CODICETABELLA=? ORDER BY ORDINE"
      Dim DbCommand As OdbcCommand = Nothing
      If DBTran Is Nothing Then
        DbCommand = New OdbcCommand(SQL, DB)
      Else
        DbCommand = New OdbcCommand(SQL, DB, DBTran)
      End If
      DbCommand.Parameters.AddWithValue("@CODICETABELLA", If(Tabella, ""))
      Dim DbDataAdapter As New OdbcDataAdapter(DbCommand)
      Dim DbTable As New DataTable()
      DbDataAdapter.Fill(DbTable)

      Dim Platform As IEnumerator = DbTable.Rows.GetEnumerator
      Do While Platform.MoveNext
        ArrayCampiAggiuntivi.Add(RiempiStrutturaConfigurazioneCampiAggiuntivoTabellaGenerica(Platform))
      Loop

      Return ArrayCampiAggiuntivi

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Returns True when the code is free (the count is 0), and False when it already exists or the
  ''' check fails. With UsaDitta, rows of the current company and rows with no company both count as
  ''' taken. Without it, only rows with no company count.
  ''' </summary>
  Public Function ControllaCodice(ByVal DBConnString As String, ByVal Tabella As String, ByVal Codice As String, ByVal UsaDitta As Boolean) As Boolean

    Try

      Dim Condizioni As New System.Collections.Specialized.StringCollection

      If UsaDitta Then
        Condizioni.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
      Else
        Condizioni.Add("(DITTA IS NULL OR DITTA='')")
      End If


      If Utility.GetCodeValue(DBConnString, Tabella, Codice, "CODICE", "COUNT(*)", UsaDitta, Condizioni, "") > 0 Then Return False

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return False

    End Try

  End Function

  ''' <summary>
  ''' Same check on the caller's open connection. The extra -1 argument is passed through to
  ''' GetCodeValue.
  ''' </summary>
  Public Function ControllaCodice(ByVal DBdata As OdbcConnection, ByVal Tabella As String, ByVal Codice As String, ByVal UsaDitta As Boolean) As Boolean

    Try

      Dim Condizioni As New System.Collections.Specialized.StringCollection

      If UsaDitta Then
        Condizioni.Add("(DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL)")
      Else
        Condizioni.Add("(DITTA='' OR DITTA IS NULL)")
      End If


      If Utility.GetCodeValue(DBdata, Tabella, Codice, "CODICE", "COUNT(*)", UsaDitta, Condizioni, "", -1) > 0 Then Return False

      Return True

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return False

    End Try

  End Function

  ''' <summary>
  ''' Returns one more than the largest CODICE read as a number, or 1 for an empty table via
  ''' COALESCE. For example, codes 7 and 12 give 13, even though 7 sorts after 12 as text. Any code
  ''' that cannot be cast makes the query fail and the method return -1.
  ''' </summary>
  Public Function GeneraCodice(ByVal DBConnString As String, ByVal Tabella As String) As Integer

    Dim DB As New OdbcConnection
    Try

      DB.ConnectionString = DBConnString
      DB.Open()

      Dim Ris As Integer = 1

      Dim sql As String = "SELECT COALESCE(MAX(CAST(CODICE as DECIMAL))+1,1) FROM " & Tabella
      Dim dbCommand As New OdbcCommand(sql, DB)

      Dim MAX As String = dbCommand.ExecuteScalar & ""
      ' Ris keeps its starting value of 1 if the scalar comes back empty.
      If If(MAX, "").Trim <> "" Then Ris = Integer.Parse(MAX)

      DB.Close()

      Return Ris

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)

      Return -1

    Finally

      If DB.State <> ConnectionState.Closed Then DB.Close()

    End Try

  End Function

  ''' <summary>
  ''' Opens its own connection and transaction around the transactional Inserisci overload, so all
  ''' of the writes for one code either commit together or are rolled back together.
  ''' </summary>
  Public Function Inserisci(ByVal DBConnString As String, ByVal Tabella As String, ByVal Codice As String, ByVal Descrizione As String, _
                                  ByVal ArrayCampiAggiuntivi As ArrayList, ByVal MultiLingua As Boolean, ByVal ArrayDescrizioniInLingua As ArrayList, ByVal UsaDitta As Boolean, ByVal UsaCodiceDescrizione As Boolean) As Boolean

    '----------------------------------
    ' Questa funzione serve per inserire un codice in una qualunque tabella

    Dim DB As New Odbc.OdbcConnection
    Dim DBTR As OdbcTransaction = Nothing
    Try

      DB.ConnectionString = DBConnString
      DB.Open()
      DBTR = DB.BeginTransaction()

      ' A False result is turned into an exception so that the catch block rolls the transaction
      ' back.
      If Not Inserisci(DB, DBTR, Tabella, Codice, Descrizione, ArrayCampiAggiuntivi, MultiLingua, ArrayDescrizioniInLingua, UsaDitta, UsaCodiceDescrizione) Then

        Throw New Exception("er_Inserisci")

      End If

      DBTR.Commit()
      DB.Close()

      Return True

    Catch ex As Exception

      ' DBTR is still Nothing if Open or BeginTransaction failed, and then there is nothing to
      ' roll back.
      If DBTR IsNot Nothing Then DBTR.Rollback()

      Utility.LogRecord(ex, Login.Utente)

      Return False

    Finally

      If DB.State <> ConnectionState.Closed Then DB.Close()

    End Try

  End Function


End Class
