' Deletes, cancels and edits warehouse movements in dt_maga_mov, and writes invoice references
' onto them. Most operations come as a pair of overloads. The overload without a connection opens
' one from Login.DBAziendaString, begins a transaction, calls the overload that takes a connection
' and transaction, and commits only if that returns True. The inner overloads never commit; they
' turn any failed step into an exception that is logged and returned as False, and the outer
' wrapper turns that back into a rollback. Price edits spread recursively down chains of movements
' linked by origin key, note edits reach one level up and one level down, and bulk deletions fetch
' the movements of a DDT or invoice row and remove them one at a time.
Imports PWKernel
Imports System.IO
Imports System.Data.Odbc

Namespace Global.PWKernel
Partial Public Class FunzioniMagazzino

#Region "Eliminazione movimento di magazzino"
  'Elimina fisicamente un movimento di magazzino da dt_maga_mov 
  Public Function EliminaMovimentoMagazzino_Dati(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByVal ChiaveMovimento As Integer) As Boolean

    ' The main row is deleted before any linked row, inside the caller's transaction. If a later
    ' step fails, the function returns False with the first delete still pending, so the caller
    ' must roll back.
    Try
      Dim campiWhere As New Specialized.StringCollection()

      'Elimino il movimento di magazzino
      campiWhere.Add("CHIAVE=" & ChiaveMovimento)
      ' Only a result of exactly 1 counts as success. Any other value aborts before the linked
      ' tables are touched.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_mov", campiWhere, True) <> 1 Then
        Throw New Exception("er_EliminaMovimentoMagazzino_Dati")
      End If

      'ELIMINA EVENTUALE RIGA DELLA FATTURA ELETTRONICA ASSOCIATA
      If Utility.DoesTableExists(DBdata, DBdataTran, "elrelin_imp_magamov", False) Then
        campiWhere = New Specialized.StringCollection From {
          "CHIAVEMOV=" & ChiaveMovimento
          }
        ' Only a negative result is an error here. A result of zero is accepted because a movement
        ' need not have a linked row in this table.
        Dim result As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "elrelin_imp_magamov", campiWhere, False)
        If result < 0 Then
          Throw New Exception("er_elimina_tabella_mov_torravex_KMOV_" & ChiaveMovimento)
        End If
      End If

      'ELIMINA EVENTUALE RIGA DELLA FATTURA ELETTRONICA ASSOCIATA
      If Utility.DoesTableExists(DBdata, DBdataTran, "reit_imp_magamov", False) Then
        campiWhere = New Specialized.StringCollection From {
          "CHIAVEMOV=" & ChiaveMovimento
          }
        ' The same rule as the previous table applies: only a negative result aborts.
        Dim result As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "reit_imp_magamov", campiWhere, False)
        If result < 0 Then
          Throw New Exception("er_elimina_tabella_mov_solririo_KMOV_" & ChiaveMovimento)
        End If
      End If

      Return True

    Catch ex As Exception
      ' The exception is logged with the current user and not rethrown. Callers see only False and
      ' must decide whether to roll back.
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Cancels a movement without deleting it by setting STATO to "A" on the row with this key, and
  ''' requires exactly one result. The DDT-row invoice update below filters on STATO='', so a
  ''' cancelled movement no longer receives new invoice references from it.
  ''' </summary>
  Public Function AnnullaMovimentoMagazzino_Dati(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByVal ChiaveMovimento As Integer) As Boolean

    Try
      Dim campiWhere As New Specialized.StringCollection()

      campiWhere.Add("CHIAVE=" & ChiaveMovimento)
      If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", "A", "STATO", campiWhere) <> 1 Then
        Throw New Exception("er_AnnullaMovimentoMagazzino_Dati")
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Runs the price change in its own connection and transaction. A False from the inner overload
  ''' is raised as an exception so the catch rolls back every row already rewritten, including
  ''' linked movements changed further down the chain.
  ''' </summary>
  Public Function ModificaPrezzoMovimentoMagazzino(ByVal ChiaveMovimento As Integer,
                                                   ByVal Prezzo As Double) As Boolean

    Dim DBdata As New OdbcConnection()
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction()

      If Not ModificaPrezzoMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento, Prezzo) Then
        Throw New Exception("er_ModificaMovimentoMagazzino")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True

    Catch ex As Exception
      ' The transaction exists only if Open and BeginTransaction succeeded. If Open threw,
      ' DBdataTran is still Nothing and there is nothing to roll back.
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      ' Closes the connection on every failure path. On success it was already closed, so this
      ' check skips the second Close.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Loads the stored movement so the recursive overload can write back its date, quantity, item,
  ''' lot and warehouse unchanged alongside the new price.
  ''' </summary>
  Public Function ModificaPrezzoMovimentoMagazzino(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal ChiaveMovimentoMagazzino As Integer,
                                                   ByVal Prezzo As Double) As Boolean

    Try
      Dim MovimentoMagazzino As MovimentoMagazzino = RecuperaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimentoMagazzino)
      If Not ModificaPrezzoMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzino, Prezzo) Then
        Throw New Exception("er_ModificaPrezzoMovimentoMagazzino")
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Rewrites one movement with the new price, then recurses into every movement whose origin key
  ''' is this one. For example, if A is the origin of B and B is the origin of C, a call on A
  ''' updates A, fetches [B], updates B, fetches [C], updates C, then fetches an empty list and
  ''' stops.
  ''' </summary>
  Public Function ModificaPrezzoMovimentoMagazzino(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal MovimentoMagazzino As MovimentoMagazzino,
                                                   ByVal Prezzo As Double) As Boolean
    Try
      ' The blocked-date check runs for each movement in the chain. A linked movement dated in a
      ' blocked period therefore aborts the whole change even when the first movement is open.
      If Login.DataMovimentoBloccata(MovimentoMagazzino.Data) Then
        Throw New Exception("er_DATABLOCKMOV")
      End If

      ' Every argument except Prezzo is taken from the stored movement, so only the price actually
      ' changes.
      If Not ModificaMovimentoMagazzino_Dati(DBdata, DBdataTran, MovimentoMagazzino.Chiave, MovimentoMagazzino.Quantita, Prezzo, MovimentoMagazzino.Data, MovimentoMagazzino.TipoElemento,
                                             MovimentoMagazzino.CodiceElemento, MovimentoMagazzino.ChiaveLotto, MovimentoMagazzino.Magazzino) Then
        Throw New Exception("er_ModificaMovimentoMagazzino_Dati")
      End If

      'Recupero eventuali movimenti collegati
      Dim ListaMovimentiCollegati As ArrayList = RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, DBdataTran, MovimentoMagazzino.Chiave)
      ' An empty list of linked movements ends the recursion at this level.
      For Each MovimentoMagazzinoCollegato As MovimentoMagazzino In ListaMovimentiCollegati
        If Not ModificaPrezzoMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoCollegato, Prezzo) Then
          Throw New Exception("er_ModificaPrezzoMovimentoMagazzino")
        End If
      Next

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  'REGION: MODIFICA NOTE SU MOVIMENTI
  Public Function ModificaNotaMovimento(ByVal ChiaveMovimento As Integer,
                                        ByVal Nota As String) As Boolean

    ' Uses the same connection, transaction and commit-or-rollback wrapper as the price change,
    ' around the note update.
    Dim DBdata As New OdbcConnection()
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction()

      If Not ModificaNotaMovimento(DBdata, DBdataTran, ChiaveMovimento, Nota) Then
        Throw New Exception("er_ModificaNotaMovimento")
      End If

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
  ''' Writes the same note on the movement, on its origin one level up, and on its direct children
  ''' one level down. Unlike the price change there is no recursion. If B has origin A and C has
  ''' origin B, a call on B sets the note on A, B and C, while a call on A sets it on A and B only.
  ''' </summary>
  Public Function ModificaNotaMovimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMovimento As Integer, ByVal Nota As String) As Boolean

    Try
      Dim MovimentoMagazzino As MovimentoMagazzino = RecuperaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento)
      ' A key of zero or less from the lookup is treated as "not found", and the function aborts
      ' before any update.
      If MovimentoMagazzino.Chiave <= 0 Then
        Throw New Exception("er_RecuperaMovimentoMagazzino")
      End If

      Dim campiWhere As Specialized.StringCollection

      'Modifica movimento
      campiWhere = New Specialized.StringCollection()
      campiWhere.Add("CHIAVE=" & ChiaveMovimento)
      ' SetFlag is used here to write free text into the NOTA column. As with cancelling, exactly
      ' one result is required.
      If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", Nota, "NOTA", campiWhere) <> 1 Then
        Throw New Exception("er_ModificaNota")
      End If

      'Modifico eventuale movimento origine collegato
      If MovimentoMagazzino.ChiaveMovimentoOrigine <> 0 Then
        'Recupero movimento origine che ha una relazione
        campiWhere = New Specialized.StringCollection()
        ' This runs only when ChiaveMovimentoOrigine is nonzero; zero means the movement has no
        ' origin.
        campiWhere.Add("CHIAVE=" & MovimentoMagazzino.ChiaveMovimentoOrigine)
        If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", Nota, "NOTA", campiWhere) <> 1 Then
          Throw New Exception("er_ModificaNota")
        End If
      End If

      'Recupero eventuali movimenti collegati
      Dim ListaMovimentiCollegati As ArrayList = RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, DBdataTran, MovimentoMagazzino.Chiave)
      For Each MovimentoMagazzinoCollegato As MovimentoMagazzino In ListaMovimentiCollegati
        campiWhere = New Specialized.StringCollection()
        campiWhere.Add("CHIAVE=" & MovimentoMagazzinoCollegato.Chiave)
        ' If any direct child fails to update, the whole note change fails. Earlier writes stay
        ' pending for the caller's rollback.
        If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_mov", Nota, "NOTA", campiWhere) <> 1 Then
          Throw New Exception("er_ModificaNota")
        End If
      Next

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
#End Region

#Region "Movimento di magazzino"

  Public Function AggiornaRiferimentiTestataFatturaSuMovimentiMagazzino(ByVal ChiaveDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveRigaDDT As Integer, ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal ChiaveFattura As Integer,
                                                                             ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal ChiaveRigaFattura As Integer) As Boolean

    ' Runs the DDT-row invoice update in its own connection and transaction, committing only when
    ' the inner overload returns True.
    Dim DBdata As New OdbcConnection()
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction()

      If Not AggiornaRiferimentiTestataFatturaSuMovimentiMagazzino(DBdata, DBdataTran, ChiaveDDT, TipoDDT, ChiaveRigaDDT, TipoFattura, ChiaveFattura,
                                                                   NumeroFattura, DataFattura, ChiaveRigaFattura) Then
        Throw New Exception("er_AggiornaRiferimentiTestataFatturaSuMovimentiMagazzino")
      End If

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

  Public Function AggiornaRiferimentiTestataFatturaSuMovimentiMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveRigaDDT As Integer, ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal ChiaveFattura As Integer,
                                                                            ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal ChiaveRigaFattura As Integer) As Boolean
    Try
      ' Stamps invoice key, type, number, date and row on every movement of one DDT row. The user,
      ' program and invoice number are bound as ODBC positional parameters. The other values are
      ' concatenated as numbers or as fixed letters.
      Dim ComandoSQL As String = ("UPDATE dt_maga_mov")

      ComandoSQL = ComandoSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
      ComandoSQL = ComandoSQL & " PWUTENTE=?,"
      ComandoSQL = ComandoSQL & " PWPROGRAMMA=?,"
      ComandoSQL = ComandoSQL & " CHIAVEFATTURA=" & ChiaveFattura & ","
      ' Maps the invoice type to a letter: purchase to F, sale to V, credit note to N. Nessuno and
      ' any unlisted value write an empty string, which clears the type.
      Select Case TipoFattura
        Case TelnoVan.TelnoVan.TipoFattura.FatturaAcquisto
          ComandoSQL = ComandoSQL & " TIPOFATTURA='F',"
        Case TelnoVan.TelnoVan.TipoFattura.FatturaVendita
          ComandoSQL = ComandoSQL & " TIPOFATTURA='V',"
        Case TelnoVan.TelnoVan.TipoFattura.NotaAccredito
          ComandoSQL = ComandoSQL & " TIPOFATTURA='N',"
        Case TelnoVan.TelnoVan.TipoFattura.Nessuno
          ComandoSQL = ComandoSQL & " TIPOFATTURA='',"
        Case Else
          ComandoSQL = ComandoSQL & " TIPOFATTURA='',"
      End Select
      ComandoSQL = ComandoSQL & " NUMEROFATTURA=?,"
      ComandoSQL = ComandoSQL & " DATAFATTURA=" & DataFattura & ","
      ComandoSQL = ComandoSQL & " CHIAVERIGAFATTURA=" & ChiaveRigaFattura

      ComandoSQL = ComandoSQL & " WHERE CHIAVEDDT=" & ChiaveDDT
      ' A TipoDDT value with no matching case adds no TIPODDT condition. The update then matches
      ' movements of that DDT key and row regardless of type.
      Select Case TipoDDT
        Case TelnoVan.TelnoVan.TipoDDT.DDTAcquisto
          ComandoSQL = ComandoSQL & " AND TIPODDT='F'"
        Case TelnoVan.TelnoVan.TipoDDT.DDTTrasferimento
          ComandoSQL = ComandoSQL & " AND TIPODDT='T'"
        Case TelnoVan.TelnoVan.TipoDDT.DDTVendita
          ComandoSQL = ComandoSQL & " AND TIPODDT='V'"
      End Select
      ComandoSQL = ComandoSQL & " AND CHIAVERIGADDT=" & ChiaveRigaDDT
      ' This restricts the update to active movements. Rows cancelled with STATO "A" keep their
      ' old references.
      ComandoSQL = ComandoSQL & " AND STATO=''"

      'Esecuzione comando SQL
      Dim Comando As OdbcCommand = New OdbcCommand(ComandoSQL, DBdata, DBdataTran)
      ' ODBC matches "?" markers by position, not by name. These three AddWithValue calls must
      ' stay in the same order as PWUTENTE, PWPROGRAMMA and NUMEROFATTURA in the SQL text. Nothing
      ' values are bound as empty strings.
      Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
      Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
      Comando.Parameters.AddWithValue("@NUMEROFATTURA", Utility.ValidateString(If(NumeroFattura, ""), TelnoVan.TelnoVan.MatchType.Intero))
      ' A result of zero rows is accepted, since a DDT row may have no movements. Only a negative
      ' result is an error.
      If Comando.ExecuteNonQuery < 0 Then Throw New Exception("er_AggiornaRiferimentiTestataFatturaSuMovimentiMagazzino")

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  Public Function AggiornaRiferimentiTestataFatturaSuMovimentoMagazzino(ByVal ChiaveMovimento As Integer, ByVal ChiaveFattura As Integer,
                                                                       ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean

    ' Runs the single-movement invoice update in its own connection and transaction.
    Dim DBdata As New OdbcConnection()
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction()

      If Not AggiornaRiferimentiTestataFatturaSuMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento, ChiaveFattura, NumeroFattura, DataFattura) Then
        Throw New Exception("er_AggiornaRiferimentiTestataFatturaSuMovimentoMagazzino")
      End If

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

  Public Function AggiornaRiferimentiTestataFatturaSuMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMovimento As Integer, ByVal ChiaveFattura As Integer,
                                                                        ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean
    Try
      ' Targets one movement by CHIAVE. There is no invoice type, invoice row or STATO filter
      ' here, so a cancelled movement is updated too.
      Dim ComandoSQL As String = ("UPDATE dt_maga_mov")

      ComandoSQL = ComandoSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
      ComandoSQL = ComandoSQL & " PWUTENTE=?,"
      ComandoSQL = ComandoSQL & " PWPROGRAMMA=?,"
      ComandoSQL = ComandoSQL & " CHIAVEFATTURA=" & ChiaveFattura & ","
      ComandoSQL = ComandoSQL & " NUMEROFATTURA=?,"
      ComandoSQL = ComandoSQL & " DATAFATTURA=" & DataFattura
      ComandoSQL = ComandoSQL & " WHERE CHIAVE=" & ChiaveMovimento

      Dim Comando As OdbcCommand = New OdbcCommand(ComandoSQL, DBdata, DBdataTran)
      ' These parameters must be added in the same order as the "?" markers in the statement
      ' above.
      Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
      Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
      Comando.Parameters.AddWithValue("@NUMEROFATTURA", Utility.ValidateString(If(NumeroFattura, ""), TelnoVan.TelnoVan.MatchType.Intero))
      ' Unlike the DDT-row version, exactly one updated row is required. A key that matches
      ' nothing fails, and the outer wrapper rolls back.
      If Comando.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_AggiornaRiferimentiTestataFatturaSuMovimentoMagazzino")
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' FUNZIONI PER ARRAYLIST
  ''' </summary>
  Public Function AnnullaMovimentiMagazzinoDaChiaveRigaDDT(ByVal ChiaveDDT As Integer,
                                                           ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT,
                                                           ByVal ChiaveRigaDDT As Integer) As Boolean

    ' Wraps the DDT-row overload below in its own connection and transaction.
    Dim DBdata As New OdbcConnection()
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction()

      If Not AnnullaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, ChiaveDDT, TipoDDT, ChiaveRigaDDT) Then
        Throw New Exception("er_AnnullaMovimentiMagazzinoDaChiaveRigaDDT")
      End If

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

  Public Function AnnullaMovimentiMagazzinoDaChiaveRigaDDT(ByRef DBdata As OdbcConnection,
                                                           ByRef DBdataTran As OdbcTransaction,
                                                           ByVal ChiaveDDT As Integer,
                                                           ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT,
                                                           ByVal ChiaveRigaDDT As Integer) As Boolean
    Try
      ' Fetches the movements of the DDT row and passes each key to EliminaMovimentoMagazzino with
      ' both Boolean flags False and an empty string. The first failure stops the loop, and
      ' earlier deletions remain in the transaction for the caller to roll back.
      Dim ListaMovimentoMagazzino As ArrayList = RecuperaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, ChiaveDDT, TipoDDT, ChiaveRigaDDT)

      For Each MovimentoMagazzino As MovimentoMagazzino In ListaMovimentoMagazzino
        If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzino.Chiave, False, False, "") Then
          Throw New Exception("er_AnnullaMovimentoMagazzino")
        End If
      Next

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  Public Function EliminaMovimentiMagazzinoDaChiaveRigaDDT(ByVal ChiaveDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT,
                                                           ByVal ChiaveRigaDDT As Integer, ByVal EliminaMovimentoOrigine As Boolean) As Boolean

    ' Wraps the DDT-row deletion in its own connection and transaction. EliminaMovimentoOrigine is
    ' passed through unchanged.
    Dim DBdata As New OdbcConnection()
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction()

      If Not EliminaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, ChiaveDDT, TipoDDT, ChiaveRigaDDT, EliminaMovimentoOrigine) Then
        Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaDDT")
      End If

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

  Public Function EliminaMovimentiMagazzinoDaChiaveRigaDDT(ByRef DBdata As OdbcConnection,
                                                           ByRef DBdataTran As OdbcTransaction,
                                                           ByVal ChiaveDDT As Integer,
                                                           ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT,
                                                           ByVal ChiaveRigaDDT As Integer,
                                                           Optional ByVal EliminaMovimentoOrigine As Boolean = False) As Boolean

    Try
      ' Built once with the same Login and reused for every movement's job update.
      Dim FunzioniCommessa As New FunzioniCommessa(Login)
      Dim ListaMovimentoMagazzino As ArrayList = RecuperaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, ChiaveDDT, TipoDDT, ChiaveRigaDDT)

      ' Each MovimentoMagazzino was loaded before its row is deleted. Its job and withdrawal
      ' fields therefore stay readable for the steps after the deletion.
      For Each MovimentoMagazzino As MovimentoMagazzino In ListaMovimentoMagazzino
        'ELIMINO IL MOVIMENTO
        If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzino.Chiave, True, EliminaMovimentoOrigine, "") Then
          Throw New Exception("er_EliminaMovimentoMagazzino")
        End If

        'AGGIORNAMENTO DELLE COMMESSE
        If MovimentoMagazzino.ChiaveDDT > 0 AndAlso If(MovimentoMagazzino.CodiceCommessa, "").Trim <> "" AndAlso MovimentoMagazzino.ChiaveDettaglioRigaCommessa > 0 Then
          If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, MovimentoMagazzino.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, MovimentoMagazzino.Quantita) Then
            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
          End If
        End If

        'ELIMINAZIONE PRELIEVO
        If MovimentoMagazzino.ChiavePrelievo > 0 Then
          Dim campiWhere As New Specialized.StringCollection()

          campiWhere.Add("CHIAVE=" & MovimentoMagazzino.ChiavePrelievo)
          If Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_prel", campiWhere, True) <> 1 Then
            Throw New Exception("er_dt_lotti_prelievi")
          End If
        End If
      Next

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' FUNZIONI PER ARRAYLIST (eliminazione dati)
  ''' </summary>
  Public Function EliminaMovimentiMagazzinoDaChiaveRigaFatturaVendita(ByVal ChiaveFattura As Integer, ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal ChiaveRigaFattura As Integer, ByVal EliminaMovimentoOrigine As Boolean) As Boolean

    ' Wraps the invoice-row deletion in its own connection and transaction.
    Dim DBdata As New OdbcConnection()
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction()

      If Not EliminaMovimentiMagazzinoDaChiaveRigaFatturaVendita(DBdata, DBdataTran, ChiaveFattura, TipoFattura, ChiaveRigaFattura, EliminaMovimentoOrigine) Then
        Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaFatturaVendita")
      End If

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

  Public Function EliminaMovimentiMagazzinoDaChiaveRigaFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal ChiaveRigaFattura As Integer, ByVal EliminaMovimentoOrigine As Boolean) As Boolean

    Try
      Dim FunzioniCommessa As New FunzioniCommessa(Login)
      ' The lookup uses only TipoFattura and ChiaveRigaFattura. Unlike the DDT variant, no job
      ' quantity or lot withdrawal is updated, only EliminaMovimentoMagazzino is called for each
      ' movement.
      Dim ListaMovimentoMagazzino As ArrayList = RecuperaMovimentiMagazzinoDaChiaveRigaFattura(DBdata, DBdataTran, TipoFattura, ChiaveRigaFattura)

      For Each MovimentoMagazzino As MovimentoMagazzino In ListaMovimentoMagazzino
        'ELIMINO IL MOVIMENTO
        If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzino.Chiave, True, EliminaMovimentoOrigine, "") Then
          Throw New Exception("er_EliminaMovimentoMagazzino")
        End If

      Next

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region


End Class
End Namespace
