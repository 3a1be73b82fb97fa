' Reads and writes equipment maintenance and control-plan records through ODBC. It updates and
' deletes rows of an_prod_attr_anpc, reads rows of dt_attr_coman into ContrManutenAttrezzatura
' objects, and inserts new ones. Most operations come as overloads. The shortest one opens its own
' connection from Login.DBAziendaString (and, for writes, a transaction that it commits or rolls
' back), then delegates to the overload that takes a connection and transaction, which does the
' real work. Every method catches its own exceptions, logs them with Utility.LogRecord and signals
' failure through its return value (False, Nothing or -1) instead of throwing. Login supplies the
' user and company that are written or filtered on.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniAttrezzature

#Region "Analisi piano controllo"
  ''' <summary>
  ''' Updates one control-plan analysis row, identified by Chiave, inside the caller's connection
  ''' and transaction. The caller owns the transaction and decides whether to commit or roll back
  ''' after a False result. Returns True only when exactly one row was changed.
  ''' </summary>
  Public Function ModificaAnalisiPianoControlloAttrezzatura(ByRef DBdata As OdbcConnection,
                                                            ByRef DBdataTran As OdbcTransaction,
                                                            Chiave As Integer,
                                                            Descrizione As String,
                                                            TipoAnalisi As String,
                                                            TipoRilevazione As FunzioniControlloQualita.TipoRilevazione,
                                                            TipoConfronto As FunzioniControlloQualita.TipoConfronto,
                                                            UM As String,
                                                            NumeroDecimali As Integer,
                                                            ValoriPredefiniti As String,
                                                            Laboratorio As String,
                                                            Strumento As String,
                                                            LivelloAnalisi As String,
                                                            Note As String,
                                                            ValoreBase As Decimal,
                                                            TolleranzaNegativa As Decimal,
                                                            TolleranzaPositiva As Decimal) As Boolean
    Try
      Dim Query As String = "UPDATE an_prod_attr_anpc"
      Query += " SET PWDATA=CURRENT_TIMESTAMP,"
      Query += " PWUTENTE=?,"
      Query += " PWPROGRAMMA=?,"
      Query += " DESCRIZIONE=?,"
      Query += " TIPOANALISI=?,"
      ' The enum values are written inline as single-letter codes rather than as parameters. A
      ' value outside the five cases adds no TIPORILEVAZIONE assignment, so the column keeps its
      ' stored value.
      Select Case TipoRilevazione
        Case FunzioniControlloQualita.TipoRilevazione.Descrittiva : Query += " TIPORILEVAZIONE='D',"
        Case FunzioniControlloQualita.TipoRilevazione.Booleana : Query += " TIPORILEVAZIONE='B',"
        Case FunzioniControlloQualita.TipoRilevazione.Selezione : Query += " TIPORILEVAZIONE='S',"
        Case FunzioniControlloQualita.TipoRilevazione.Numerica : Query += " TIPORILEVAZIONE='N',"
        Case FunzioniControlloQualita.TipoRilevazione.Temporale : Query += " TIPORILEVAZIONE='T',"
      End Select
      ' As above, an unmatched comparison type leaves TIPOCONFRONTO untouched. Each case ends with
      ' a comma because UM=? always follows.
      Select Case TipoConfronto
        Case FunzioniControlloQualita.TipoConfronto.Uguale : Query += " TIPOCONFRONTO='=',"
        Case FunzioniControlloQualita.TipoConfronto.Maggiore : Query += " TIPOCONFRONTO='>',"
        Case FunzioniControlloQualita.TipoConfronto.Minore : Query += " TIPOCONFRONTO='<',"
        Case FunzioniControlloQualita.TipoConfronto.CompresoTra : Query += " TIPOCONFRONTO='C',"
      End Select
      Query += " UM=?,"
      ' NumeroDecimali and Chiave are concatenated as Integer text, e.g. 3 gives NUMERODECIMALI=3,
      ' so they take no ? marker.
      Query += " NUMERODECIMALI=" & CStr(NumeroDecimali) & ","
      Query += " VALORIPREDEFINITI=?,"
      Query += " LABORATORIO=?,"
      Query += " STRUMENTO=?,"
      Query += " LIVELLOANALISI=?,"
      Query += " NOTE=?,"
      Query += " VALOREBASE=?,"
      Query += " TOLLERANZANEGATIVA=?,"
      Query += " TOLLERANZAPOSITIVA=?"
      Query += " WHERE CHIAVE=" & CStr(Chiave)
      ' ODBC binds ? markers by position, not by name, so the AddWithValue calls below must stay
      ' in the same order as the 13 ? markers in the SET list; the @names are only labels.
      Dim Comando As New OdbcCommand(Query, DBdata, DBdataTran)
      Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
      Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
      ' Nothing strings are stored as empty strings, e.g. a Nothing Note writes NOTE=''.
      Comando.Parameters.AddWithValue("@DESCRIZIONE", If(Descrizione, ""))
      Comando.Parameters.AddWithValue("@TIPOANALISI", If(TipoAnalisi, ""))
      Comando.Parameters.AddWithValue("@UM", If(UM, ""))
      Comando.Parameters.AddWithValue("@VALORIPREDEFINITI", If(ValoriPredefiniti, ""))
      Comando.Parameters.AddWithValue("@LABORATORIO", If(Laboratorio, ""))
      Comando.Parameters.AddWithValue("@STRUMENTO", If(Strumento, ""))
      Comando.Parameters.AddWithValue("@LIVELLOANALISI", If(LivelloAnalisi, ""))
      Comando.Parameters.AddWithValue("@NOTE", If(Note, ""))
      ' Decimals are rounded to six places before binding, e.g. 1.2345678 is written as 1.234568.
      Comando.Parameters.AddWithValue("@VALOREBASE", Math.Round(ValoreBase, 6))
      Comando.Parameters.AddWithValue("@TOLLERANZANEGATIVA", Math.Round(TolleranzaNegativa, 6))
      Comando.Parameters.AddWithValue("@TOLLERANZAPOSITIVA", Math.Round(TolleranzaPositiva, 6))
      ' A count of 0 (no row with that key) or of more than 1 is turned into an exception, so it
      ' is logged and reported as False.
      If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaAnalisiPianoControlloManutenAttrez")
      Return True
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Standalone delete: opens a connection, runs the transactional overload inside a new
  ''' transaction, and commits only if that succeeded. Any failure rolls back and returns False.
  ''' </summary>
  Public Function EliminaAnalisiPianoControlloAttrezzatura(Chiave As Integer) As Boolean
    Dim Cn As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      Cn.ConnectionString = Login.DBAziendaString
      Cn.Open()
      DBdataTran = Cn.BeginTransaction
      If Not EliminaAnalisiPianoControlloAttrezzatura(Cn, DBdataTran, Chiave) Then Throw New Exception("er_EliminaAnalisiPianoControlloAttrezzatura")
      DBdataTran.Commit()
      Cn.Close()
      Return True
    Catch ex As Exception
      ' DBdataTran is still Nothing if opening the connection or starting the transaction failed,
      ' so in that case there is nothing to roll back.
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Call Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      ' 0 is ConnectionState.Closed, so the connection is closed on every path that left it open.
      If Cn.State <> 0 Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' Deletes the row with the given key using the caller's connection and transaction; committing
  ''' is left to the caller.
  ''' </summary>
  Public Function EliminaAnalisiPianoControlloAttrezzatura(ByRef DBdata As OdbcConnection,
                                                           ByRef DBdataTran As OdbcTransaction,
                                                           Chiave As Integer) As Boolean
    Try
      Dim Condizioni As New Specialized.StringCollection
      Condizioni.Add("CHIAVE=" & CStr(Chiave))
      ' The WHERE conditions are passed to Utility.DeleteRecord as a collection, and any result
      ' other than exactly one deleted row counts as failure.
      If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_attr_anpc", Condizioni, True) <> 1 Then Throw New Exception("er_DeleteRecord")
      Return True
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
#End Region

#Region "Manutenzioni programmate"
  ''' <summary>
  ''' Maps the DataRow currently under the enumerator to a ContrManutenAttrezzatura, so the caller
  ''' must have called MoveNext first. If any column fails its conversion, e.g. a null in a CInt or
  ''' CDec field, the error is logged and Nothing is returned instead of a partly filled object.
  ''' </summary>
  Private Function RiempiStrutturaContrManutenAttrezzatura(RigheDati As IEnumerator) As ContrManutenAttrezzatura
    Try
      Return New ContrManutenAttrezzatura With {
          .Chiave = CInt(RigheDati.Current("CHIAVE")),
          .ChiavePianoContrManuten = CInt(RigheDati.Current("CHIAVEPIANOCONTRMANUTEN")),
          .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO"),
          .TipoControllo = CInt(RigheDati.Current("TIPOCONTRMANUTEN")),
          .Descrizione = RigheDati.Current("DESCRIZIONE"),
          .DataInizio = CInt(RigheDati.Current("DATAINIZIO")),
          .DipendenteInizio = RigheDati.Current("DIPENDENTEINIZIO"),
          .VariabileUtilizzo = CInt(RigheDati.Current("VARIABILEUTILIZZO")),
          .DataFine = CInt(RigheDati.Current("DATAFINE")),
          .DipendenteFine = RigheDati.Current("DIPENDENTEFINE"),
          .Esito = RigheDati.Current("ESITO"),
          .Fornitore = RigheDati.Current("FORNITORE"),
          .DataConsegnaRichiesta = CInt(RigheDati.Current("DATACONSEGNARICHIESTA")),
          .AvanzamentoLavEst = CInt(RigheDati.Current("AVANZAMENTOLAVEST")),
          .ChiaveOrdineLavEst = CInt(RigheDati.Current("CHIAVEORDINELAVEST")),
          .ChiaveRigaOrdineLavEst = CInt(RigheDati.Current("CHIAVERIGAORDINELAVEST")),
          .ChiaveTicket = CInt(RigheDati.Current("CHIAVETICKET")),
          .Costo = CDec(RigheDati.Current("COSTO"))
      }
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Recupera la struttura delle manutenzioni programmate
  ''' </summary>
  Public Function RecuperaContrManutenAttrezzatura(Chiave As Integer) As ContrManutenAttrezzatura
    ' Opens its own connection for the read and passes a Nothing transaction, so the command is
    ' built without one. Finally closes the connection after the result has been obtained.
    Dim Cn As New OdbcConnection
    Try
      Cn.ConnectionString = Login.DBAziendaString
      Cn.Open()
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaContrManutenAttrezzatura(Cn, DBdataTran, Chiave)
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Cn.State <> 0 Then Cn.Close()
    End Try
  End Function

  ''' <summary>
  ''' For callers that hold an open connection but no transaction.
  ''' </summary>
  Public Function RecuperaContrManutenAttrezzatura(ByRef DBdata As OdbcConnection,
                                                   Chiave As Integer) As ContrManutenAttrezzatura
    Try
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, Chiave)
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reads by primary key. The loop overwrites the result on each row, so if several rows matched,
  ''' the last one wins. If none match, the freshly created empty object is returned rather than
  ''' Nothing. Nothing means an error was logged or the row failed to map.
  ''' </summary>
  Public Function RecuperaContrManutenAttrezzatura(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   Chiave As Integer) As ContrManutenAttrezzatura
    Try
      Dim RecordStrutturaCauseCaratteristiche As New ContrManutenAttrezzatura
      Dim Query As String = "SELECT * FROM dt_attr_coman WHERE CHIAVE=" & Chiave
      Dim Comando As OdbcCommand = Nothing
      ' The transaction is attached only when one is given, so the same code serves both the
      ' transactional and the non-transactional callers.
      If DBdataTran Is Nothing Then
        Comando = New OdbcCommand(Query, DBdata)
      Else
        Comando = New OdbcCommand(Query, DBdata, DBdataTran)
      End If
      Dim Adattatore As New OdbcDataAdapter(Comando)
      Dim DataTable As New DataTable
      Adattatore.Fill(DataTable)
      Dim RigheDati As IEnumerator = DataTable.Rows.GetEnumerator
      While RigheDati.MoveNext
        RecordStrutturaCauseCaratteristiche = RiempiStrutturaContrManutenAttrezzatura(RigheDati)
      End While
      Return RecordStrutturaCauseCaratteristiche
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Recupera la struttura delle manutenzioni programmate
  ''' </summary>
  Public Function RecuperaListaContrManutenAttrezzatura(CodiceProdotto As String, Optional OrderBy As String = "") As List(Of ContrManutenAttrezzatura)
    ' Lists all maintenance rows of one product for the current company. Returns an empty list
    ' when nothing matches and Nothing on failure.
    Dim Cn As New OdbcConnection
    Try
      Cn.ConnectionString = Login.DBAziendaString
      Cn.Open()
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaListaContrManutenAttrezzatura(Cn, DBdataTran, CodiceProdotto, OrderBy)
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Cn.State <> 0 Then Cn.Close()
    End Try
  End Function

  Public Function RecuperaListaContrManutenAttrezzatura(ByRef DBdata As OdbcConnection,
                                                        CodiceProdotto As String,
                                                        Optional OrderBy As String = "") As List(Of ContrManutenAttrezzatura)
    Try
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaListaContrManutenAttrezzatura(DBdata, DBdataTran, CodiceProdotto, OrderBy)
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Each fetched row is mapped through RiempiStrutturaContrManutenAttrezzatura. A row that fails
  ''' to map is added as a Nothing entry, so consumers of the list can meet Nothing items.
  ''' </summary>
  Public Function RecuperaListaContrManutenAttrezzatura(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        CodiceProdotto As String,
                                                        Optional OrderBy As String = "") As List(Of ContrManutenAttrezzatura)
    Try
      Dim ListaContrManutenAttrezzature As New List(Of ContrManutenAttrezzatura)
      Dim Query As String = "SELECT * FROM dt_attr_coman WHERE DITTA=?" &
                            " AND  CODICEPRODOTTO=?"
      ' ORDER BY cannot be a parameter, so the text is concatenated only after OrdinamentoValido
      ' accepts it. Nothing, an empty or a blank OrderBy means no ordering. A rejected value
      ' throws ArgumentException, which the Catch logs and turns into a Nothing result.
      If If(OrderBy, "").Trim <> "" Then
        If Not OrdinamentoValido(OrderBy) Then Throw New ArgumentException("OrderBy")
        Query += " ORDER BY " & OrderBy
      End If
      Dim Comando As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        Comando = New OdbcCommand(Query, DBdata)
      Else
        Comando = New OdbcCommand(Query, DBdata, DBdataTran)
      End If
      ' Login.Azienda restricts the rows to the current company. The two values must be added in
      ' the order DITTA, CODICEPRODOTTO to match the ? markers.
      Comando.Parameters.AddWithValue("@DITTA", Login.Azienda)
      Comando.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
      Dim Adattatore As New OdbcDataAdapter(Comando)
      Dim DataTable As New DataTable
      Adattatore.Fill(DataTable)
      Dim RigheDati As IEnumerator = DataTable.Rows.GetEnumerator
      While RigheDati.MoveNext
        ListaContrManutenAttrezzature.Add(RiempiStrutturaContrManutenAttrezzatura(RigheDati))
      End While
      Return ListaContrManutenAttrezzature
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Accepts a comma-separated list of column names, each optionally followed by ASC or DESC in any
  ''' letter case. Names are made of letters, digits, underscores and dots and must not start with a
  ''' digit or dot. For example "DATAINIZIO desc, t.CHIAVE" matches, while "CHIAVE;X" or "CHIAVE)"
  ''' does not, since semicolons, parentheses and quotes are outside the allowed characters.
  ''' </summary>
  Private Shared Function OrdinamentoValido(OrderBy As String) As Boolean
    Return System.Text.RegularExpressions.Regex.IsMatch(OrderBy,
      "^\s*[A-Za-z_][A-Za-z0-9_.]*(\s+(ASC|DESC))?(\s*,\s*[A-Za-z_][A-Za-z0-9_.]*(\s+(ASC|DESC))?)*\s*$",
      System.Text.RegularExpressions.RegexOptions.IgnoreCase)
  End Function

  ''' <summary>
  ''' Aggiunge una contr. di manuten. di attrezzatura
  ''' </summary>
  Public Function InserisciContrManutenAttrezzatura(ChiavePianoControllo As Integer,
                                                    CodiceProdotto As String,
                                                    TipoContrManuten As TipoContrManutenAttrezzatura,
                                                    Descrizione As String,
                                                    DataInizio As Integer,
                                                    DipendenteInizio As String,
                                                    Fornitore As String,
                                                    DataConsegnaRichiesta As Integer,
                                                    NewStatoAttrezzatura As StatoAttrezzatura,
                                                    NewUtilizzoBloccato As Boolean,
                                                    ChiaveTicketOrigine As Integer,
                                                    Costo As Decimal) As Integer
    ' Opens a connection and a transaction, delegates the insert to the overload that takes them,
    ' and commits only when a positive key comes back. Returns the new key, or -1 after rollback
    ' and logging.
    Dim Cn As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      Cn.ConnectionString = Login.DBAziendaString
      Cn.Open()
      DBdataTran = Cn.BeginTransaction
      Dim Chiave As Integer = InserisciContrManutenAttrezzatura(Cn, DBdataTran, ChiavePianoControllo,
                                                                CodiceProdotto, TipoContrManuten, Descrizione,
                                                                DataInizio, DipendenteInizio, Fornitore,
                                                                DataConsegnaRichiesta, NewStatoAttrezzatura,
                                                                NewUtilizzoBloccato, ChiaveTicketOrigine, Costo)
      ' A key of 0 or below from the inner insert is treated as failure, so nothing is committed.
      If Chiave <= 0 Then Throw New Exception("er_InserisciContrManutenAttrezzatura")
      DBdataTran.Commit()
      Cn.Close()
      Return Chiave
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Call Utility.LogRecord(ex, Login.Utente)
      Return -1
    Finally
      If Cn.State <> 0 Then Cn.Close()
    End Try
  End Function
#End Region

End Class
