' Looks up business entities in the company database by business name, general-ledger account,
' production order, nation or type. It returns either full AnagraficaElementi records, loaded
' through PrelevaAnagraficaElementi, or comma-separated lists of codes. Most lookups come in three
' overloads: one opens its own connection from Login.DBAziendaString and closes it in Finally; one
' takes an open connection and passes Nothing as the transaction; the last takes both and does the
' work. Each SELECT here keeps only rows whose DITTA is null, empty or equal to Login.Azienda.
' Errors are logged through Utility.LogRecord and turned into Nothing or an empty string instead
' of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi

#Region "Variabili e oggetti locali"

#End Region

#Region "Restituzione degli elementi"

  ''' <summary>
  ''' Finds the first active entity (blank STATO) whose RAGIONE contains the given name, optionally
  ''' limited to one TIPO, then loads its full record with the requested parts. No match gives an
  ''' empty AnagraficaElementi, while an error gives Nothing, so callers can tell "not found" from
  ''' "failed".
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaRagioneSociale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RagioneSociale As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal TipoElemento As String = "", Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi

    Dim AnagraficaDati As AnagraficaElementi
    Try

      AnagraficaDati = New AnagraficaElementi

      Dim CodiceElemento As String

      Dim strsql As String
      strsql = "SELECT CODICE FROM an_enti " &
               "WHERE (DITTA IS NULL OR DITTA= '' OR DITTA=?) AND (STATO IS NULL OR STATO = '')"
      ' The TIPO clause is added only for a non-blank TipoElemento, and its parameter is added
      ' under the same test further down. ODBC binds "?" placeholders by position, not by the
      ' names given to AddWithValue, so the order DITTA, TIPO, RAGIONE must match between the SQL
      ' and the parameter list.
      If If(TipoElemento, "").Trim() <> "" Then strsql &= " AND TIPO = ?"
      strsql &= " AND RAGIONE LIKE ?"

      Dim DbCommand As New OdbcCommand(strsql, DBdata, DBdataTran)
      If DBdataTran IsNot Nothing Then DbCommand = New OdbcCommand(strsql, DBdata, DBdataTran)
      ' Concatenating with "" turns a Nothing company code into an empty string, so the parameter
      ' is never null.
      DbCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      If If(TipoElemento, "").Trim() <> "" Then DbCommand.Parameters.AddWithValue("@TIPO", Utility.ValidateString(If(TipoElemento, "").Trim, MatchType.NumericExtended))
      ' The cleaned name is wrapped in wildcards for a substring match: "Rossi" becomes "%Rossi%",
      ' which matches a RAGIONE such as "Mario Rossi Srl".
      DbCommand.Parameters.AddWithValue("@RAGIONE", "%" & Utility.ValidateString(If(RagioneSociale, "").Trim, MatchType.NumericExtended) & "%")
      Dim DbAdapter As New OdbcDataAdapter(DbCommand)

      Dim DbTable As New DataTable
      DbAdapter.Fill(DbTable)

      Dim DbTableEnumerator As IEnumerator

      'Verifico il codice dato, usato se ci sono più risultati
      DbTableEnumerator = DbTable.Rows.GetEnumerator
      ' The query has no ORDER BY, so when several entities match, the one picked is whichever
      ' non-blank CODICE the database returns first.
      CodiceElemento = ""
      While DbTableEnumerator.MoveNext
        If (DbTableEnumerator.Current("CODICE") & "").Trim <> "" Then
          CodiceElemento = DbTableEnumerator.Current("CODICE")
          Exit While
        End If
      End While

      ' When no usable code was found, AnagraficaDati keeps the empty instance created above
      ' rather than becoming Nothing.
      If If(CodiceElemento, "").Trim <> "" Then AnagraficaDati = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)

      Return AnagraficaDati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' A second log entry tags the failure with the routine name and the current application tab
      ' at error level.
      Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, TelnoVan.TelnoVan.LogLevel.Errori, "PWNET")
      ' Nothing here means the query or load failed; an empty record means only that nothing
      ' matched.
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Opens a dedicated connection, runs the transaction-aware lookup without a transaction and
  ''' closes the connection again. The inner overload handles its own errors, so this catch mostly
  ''' covers failures in opening the connection.
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaContoCoge(ByVal ContoCoge As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As AnagraficaElementi

    Dim DBdata As New OdbcConnection

    Try

      'Apre la connessione
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim AnagraficaDati As AnagraficaElementi
      AnagraficaDati = PrelevaAnagraficaElementiDaContoCoge(DBdata, Nothing, ContoCoge, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI, VediContiAnnullati)

      'Chiude la connessione
      DBdata.Close()

      Return AnagraficaDati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' Runs on every exit path, including an exception after Open, so the connection is never
      ' left open. The state check skips a second Close after the normal path has already closed
      ' it.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try

  End Function

  ''' <summary>
  ''' The caller owns DBdata and must pass it already open; this overload neither opens nor closes
  ''' it.
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaContoCoge(ByRef DBdata As OdbcConnection, ByVal ContoCoge As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As AnagraficaElementi
    Try
      Return PrelevaAnagraficaElementiDaContoCoge(DBdata, Nothing, ContoCoge, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI, VediContiAnnullati)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Matches CONTOSTANDARD exactly in the vl_enti_pfin view and loads the first entity with a
  ''' non-blank CODICE. The result follows the same rules as the name lookup: empty record when
  ''' nothing matches, Nothing on error.
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaContoCoge(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ContoCoge As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As AnagraficaElementi

    Try

      Dim AnagraficaDati As AnagraficaElementi
      AnagraficaDati = New AnagraficaElementi

      Dim CodiceElemento As String

      Dim strsql As String
      strsql = "SELECT CODICE FROM vl_enti_pfin " &
               "WHERE (DITTA IS NULL OR DITTA= '' OR DITTA=?)"
      ' Passing VediContiAnnullati = True drops the STATO filter, so entities with a non-empty
      ' STATO are included too. The clause has no placeholder, so the parameter order stays DITTA,
      ' CONTOSTANDARD either way.
      If VediContiAnnullati = False Then strsql &= " AND (STATO IS NULL OR STATO = '') "
      strsql &= " AND CONTOSTANDARD=?"

      ' A command run on a connection with a pending transaction must be given that transaction,
      ' or ADO.NET rejects it. So the command is rebuilt with DBdataTran whenever one is supplied.
      Dim DbCommand As New OdbcCommand(strsql, DBdata)
      If DBdataTran IsNot Nothing Then DbCommand = New OdbcCommand(strsql, DBdata, DBdataTran)
      DbCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      DbCommand.Parameters.AddWithValue("@CONTOSTANDARD", Utility.ValidateString(If(ContoCoge, "").Trim, MatchType.NumericExtended))
      Dim DbAdapter As New OdbcDataAdapter(DbCommand)

      Dim DbTable As New DataTable
      DbAdapter.Fill(DbTable)

      Dim DbTableEnumerator As IEnumerator

      'Verifico il codice dato, usato se ci sono più risultati
      DbTableEnumerator = DbTable.Rows.GetEnumerator
      CodiceElemento = ""
      While DbTableEnumerator.MoveNext
        If (DbTableEnumerator.Current("CODICE") & "").Trim <> "" Then
          CodiceElemento = DbTableEnumerator.Current("CODICE")
          Exit While
        End If
      End While

      ' The same connection and transaction are passed on, so the detail reads see any uncommitted
      ' changes made by the caller's transaction.
      If If(CodiceElemento, "").Trim <> "" Then AnagraficaDati = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)

      Return AnagraficaDati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, TelnoVan.TelnoVan.LogLevel.Errori, "PWNET")
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Opens and owns its own connection for the list lookup. The Finally closes it whether the inner
  ''' call returns a dictionary or Nothing.
  ''' </summary>
  Public Function PrelevaListaElementiDaContoCoge(ByVal ContoCoge As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As Dictionary(Of String, AnagraficaElementi)

    Dim DBdata As New OdbcConnection

    Try

      'Apre la connessione
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Return PrelevaListaElementiDaContoCoge(DBdata, Nothing, ContoCoge, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI, VediContiAnnullati)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try

  End Function

  ''' <summary>
  ''' Uses the caller's open connection with no transaction.
  ''' </summary>
  Public Function PrelevaListaElementiDaContoCoge(ByRef DBdata As OdbcConnection, ByVal ContoCoge As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As Dictionary(Of String, AnagraficaElementi)

    Try

      Return PrelevaListaElementiDaContoCoge(DBdata, Nothing, ContoCoge, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI, VediContiAnnullati)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Returns every entity tied to the account, not just the first, keyed by trimmed CODICE. No
  ''' matching rows gives an empty dictionary, and any error gives Nothing for the whole list.
  ''' </summary>
  Public Function PrelevaListaElementiDaContoCoge(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ContoCoge As String, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As Dictionary(Of String, AnagraficaElementi)

    Try

      Dim AnagraficaDatiList As New Dictionary(Of String, AnagraficaElementi)

      Dim AnagraficaDati As AnagraficaElementi
      AnagraficaDati = New AnagraficaElementi

      Dim CodiceElemento As String

      Dim strsql As String = "SELECT CODICE FROM vl_enti_pfin " &
                             "WHERE (DITTA IS NULL OR DITTA= '' OR DITTA=?)"
      If VediContiAnnullati = False Then strsql &= " AND (STATO IS NULL OR STATO = '') "
      strsql &= " AND CONTOSTANDARD=?"

      Dim DbCommand As New OdbcCommand(strsql, DBdata)
      If DBdataTran IsNot Nothing Then DbCommand = New OdbcCommand(strsql, DBdata, DBdataTran)
      DbCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      DbCommand.Parameters.AddWithValue("@CONTOSTANDARD", Utility.ValidateString(If(ContoCoge, "").Trim(), MatchType.NumericExtended))
      Dim DbAdapter As New OdbcDataAdapter(DbCommand)

      Dim DbTable As New DataTable
      DbAdapter.Fill(DbTable)

      Dim DbTableEnumerator As IEnumerator

      'Verifico il codice dato, usato se ci sono più risultati
      DbTableEnumerator = DbTable.Rows.GetEnumerator
      CodiceElemento = ""
      While DbTableEnumerator.MoveNext
        ' Rows with a blank CODICE are skipped. The ContainsKey test loads each code only once
        ' when the view repeats it: Add on an existing key would throw and send the whole call
        ' into the catch. Keys are trimmed before the test, so "A1" and "A1 " count as the same
        ' entity.
        If (DbTableEnumerator.Current("CODICE") & "").Trim() <> "" AndAlso Not AnagraficaDatiList.ContainsKey((DbTableEnumerator.Current("CODICE") & "").Trim()) Then AnagraficaDatiList.Add((DbTableEnumerator.Current("CODICE") & "").Trim(), PrelevaAnagraficaElementi(DBdata, DBdataTran, (DbTableEnumerator.Current("CODICE") & "").Trim(), RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI))
      End While

      Return AnagraficaDatiList

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, TelnoVan.TelnoVan.LogLevel.Errori, "PWNET")
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Opens its own connection to resolve the entity that owns a production order. The result comes
  ''' from the transaction-aware overload, and the connection is closed in Finally.
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaOrdineProduzione(ByVal KOrdine As Integer, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As AnagraficaElementi
    Dim DBdata As New OdbcConnection
    Try

      'Apre la connessione
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim AnagraficaDati As AnagraficaElementi
      AnagraficaDati = PrelevaAnagraficaElementiDaOrdineProduzione(DBdata, Nothing, KOrdine, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI, VediContiAnnullati)

      'Chiude la connessione
      DBdata.Close()

      Return AnagraficaDati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Works on the caller's open connection and passes Nothing as the transaction.
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaOrdineProduzione(ByRef DBdata As OdbcConnection, ByVal KOrdine As Integer, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As AnagraficaElementi
    Try
      Return PrelevaAnagraficaElementiDaOrdineProduzione(DBdata, Nothing, KOrdine, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI, VediContiAnnullati)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Loads the production order row for KOrdine. It goes on to the linked sales order only when the
  ''' row has a positive Chiave and a non-blank CodiceCommessa.
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KOrdine As Integer, ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi, ByVal RecuperoContatti As Boolean, ByVal RecuperoParametriFinanziari As Boolean, ByVal RecuperoDichiarazioniEsenzione As Boolean, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As AnagraficaElementi

    Try
      Dim cOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
      Dim ObjOrdine As FunzioniOrdiniProduzione.OrdineProduzione = cOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, KOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

      'Riferimento documento presente
      If ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.CodiceCommessa, "").Trim <> "" Then
        'trovo l'ordine
        Return PrelevaAnagraficaElementiDaOrdineProduzione(DBdata, DBdataTran, ObjOrdine, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI, VediContiAnnullati)
      End If

      ' Unlike the name and account lookups, a production order without a usable commessa
      ' reference returns Nothing, not an empty record.
      Return Nothing

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, TelnoVan.TelnoVan.LogLevel.Errori, "PWNET")
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Uses the order's CodiceCommessa as the sales order number, reads that order's header and loads
  ''' the entity in IntestatarioOriginale. A missing header or blank holder returns an empty record.
  ''' A holder code that loads with a blank Codice raises an error, which is logged and returned as
  ''' Nothing.
  ''' </summary>
  Public Function PrelevaAnagraficaElementiDaOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjOrdine As FunzioniOrdiniProduzione.OrdineProduzione, Optional ByVal RecuperoIndirizzi As ModalitaRecuperoindirizzi = ModalitaRecuperoindirizzi.NonRecuperare, Optional ByVal RecuperoContatti As Boolean = False, Optional ByVal RecuperoParametriFinanziari As Boolean = False, Optional ByVal RecuperoDichiarazioniEsenzione As Boolean = False, Optional ByVal RecuperoFlussi As Boolean = False, Optional ByVal RecuperaEsenzioniCONAI As Boolean = False, Optional ByVal VediContiAnnullati As Boolean = False) As AnagraficaElementi

    Try

      Dim cOrders As New FunzioniOrdiniVendita(Login)

      Dim AnagraficaDati As New AnagraficaElementi

      Dim TestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = cOrders.RecuperaTestataOrdineVenditaDaNumOrdine(DBdata, DBdataTran, ObjOrdine.CodiceCommessa)

      'Riferimento documento presente
      If TestataOrdine.Chiave > 0 AndAlso If(TestataOrdine.IntestatarioOriginale, "").Trim <> "" Then
        'trovo l'ordine
        AnagraficaDati = PrelevaAnagraficaElementi(DBdata, DBdataTran, TestataOrdine.IntestatarioOriginale, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)
        ' The holder code is put into the message, so the log shows which entity code failed to
        ' load.
        If If(AnagraficaDati.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElemento_" & TestataOrdine.IntestatarioOriginale)
      End If

      Return AnagraficaDati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, TelnoVan.TelnoVan.LogLevel.Errori, "PWNET")
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Opens its own connection and returns the codes for the given nation and types. On any error it
  ''' returns an empty string, never Nothing.
  ''' </summary>
  Public Function PrelevaListaElementiDaNazione(ByVal Nazione As Integer, ByVal TipoElemento As String) As String

    Dim DBdata As New OdbcConnection

    Try

      'Apre la connessione
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim AnagraficaDati As String
      AnagraficaDati = PrelevaListaElementiDaNazione(DBdata, Nothing, Nazione, TipoElemento)

      'Chiude la connessione
      DBdata.Close()

      Return AnagraficaDati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Runs on the caller's open connection and passes Nothing as the transaction.
  ''' </summary>
  Public Function PrelevaListaElementiDaNazione(ByRef DBdata As OdbcConnection, ByVal Nazione As Integer, ByVal TipoElemento As String) As String
    Try
      Return PrelevaListaElementiDaNazione(DBdata, Nothing, Nazione, TipoElemento)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Nazione is an Integer, so it goes into the SQL as a literal number. DITTA and the TIPO values
  ''' are the only bound parameters.
  ''' </summary>
  Public Function PrelevaListaElementiDaNazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Nazione As Integer, ByVal TipoElemento As String) As String

    Try

      Dim ElencoElementi As String = ""

      Dim CodiceElemento As String
      Dim strsql As String = "SELECT CODICE FROM an_enti " &
                             "WHERE  (DITTA IS NULL OR DITTA= '' OR DITTA=?) AND NAZIONE=" & Nazione
      ' TipoElemento may list several types separated by commas. For "C,F" the clause becomes "AND
      ' TIPO in (?,?)" and the loop below binds "C" and "F" in that order. Items are not trimmed,
      ' so "C, F" binds " F" with its leading space.
      Dim ElencoTipi() As String = If(TipoElemento, "").Trim.Split(","c)
      If If(TipoElemento, "").Trim <> "" Then strsql &= " AND TIPO in (" & String.Join(",", Enumerable.Repeat("?", ElencoTipi.Length)) & ")"
      Dim DbCommand As New OdbcCommand(strsql, DBdata)
      If DBdataTran IsNot Nothing Then DbCommand = New OdbcCommand(strsql, DBdata, DBdataTran)
      DbCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      If If(TipoElemento, "").Trim <> "" Then
        For IndiceTipo As Integer = 0 To ElencoTipi.Length - 1
          DbCommand.Parameters.AddWithValue("@TIPO" & IndiceTipo, ElencoTipi(IndiceTipo))
        Next
      End If
      Dim DbAdapter As New OdbcDataAdapter(DbCommand)
      Dim DbTable As New DataTable
      DbAdapter.Fill(DbTable)

      Dim DbTableEnumerator As IEnumerator
      DbTableEnumerator = DbTable.Rows.GetEnumerator
      CodiceElemento = ""
      While DbTableEnumerator.MoveNext
        ' Each row adds its trimmed code plus a comma, including rows with a blank CODICE. Codes
        ' A1 and B2 build "A1,B2,", and no rows leaves the string empty.
        ElencoElementi &= (DbTableEnumerator.Current("CODICE") & "").Trim & ","
      End While

      ' TrimEnd removes every trailing comma, not just one: "A1,B2," becomes "A1,B2", and "A1,,"
      ' (last code blank) becomes "A1".
      If If(ElencoElementi, "").Trim().EndsWith(",") Then ElencoElementi = If(ElencoElementi, "").Trim().TrimEnd(","c)

      Return ElencoElementi

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection and forwards TipoElemento and IsFatturazione to the transaction-aware
  ''' overload with no transaction. On error it returns an empty string.
  ''' </summary>
  Public Function PrelevaListaElementiDaTipo(ByVal TipoElemento As String, Optional ByVal IsFatturazione As TelnoVan.TelnoVan.BooleanFilter = -1) As String

    Dim DBdata As New OdbcConnection

    Try

      'Apre la connessione
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim AnagraficaDati As String
      AnagraficaDati = PrelevaListaElementiDaTipo(DBdata, Nothing, TipoElemento, IsFatturazione)

      'Chiude la connessione
      DBdata.Close()

      Return AnagraficaDati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Runs on the caller's open connection and forwards with Nothing as the transaction.
  ''' </summary>
  Public Function PrelevaListaElementiDaTipo(ByRef DBdata As OdbcConnection, ByVal TipoElemento As String, Optional ByVal IsFatturazione As TelnoVan.TelnoVan.BooleanFilter = -1) As String
    Try
      Return PrelevaListaElementiDaTipo(DBdata, Nothing, TipoElemento, IsFatturazione)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    End Try

  End Function


#End Region

End Class
