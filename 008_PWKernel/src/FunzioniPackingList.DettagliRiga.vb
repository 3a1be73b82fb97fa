' Reads, inserts, updates and deletes the detail records of packing list rows in table
' dt_pklist_rows_det, checks that a package number is not repeated within one packing list, and
' wraps the creation of a packing list from an allestimento key. Most operations come in pairs.
' The outer overload opens its own connection from Login.DBAziendaString, starts a transaction
' when it writes, and calls an inner overload that works on the caller's connection and
' transaction. Inner overloads log errors and return Nothing, -1 or False instead of throwing, so
' the outer overload turns such a result into an exception to reach the rollback, and Commit runs
' only on success. After a write, AggiornaRigaPackingList can refresh the parent row, and through
' its flag the header, inside the same transaction.
Imports System.Data.Odbc

Partial Public Class FunzioniPackingList

  ''' <summary>
  ''' Restituisce l'elenco dei dettagli ('DettaglioRigaPackingList') associati alla riga indicata
  ''' </summary>
  Public Function RecuperaDettagliRigaPackingList(ByVal ChiaveRiga As Integer) As List(Of DettaglioRigaPackingList)
    ' The connection is created before the Try so that Finally can read its State even when Open
    ' itself fails.
    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      ' Passing Nothing as the transaction makes the inner overload build a command bound only to
      ' the connection.
      Dim lisDettaglioRiga As List(Of DettaglioRigaPackingList) = RecuperaDettagliRigaPackingList(DBdata, Nothing, ChiaveRiga)
      DBdata.Close()

      Return lisDettaglioRiga

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' Nothing means the read failed, while an empty list means the row has no details, so
      ' callers must tell the two apart.
      Return Nothing
    Finally

      ' Finally also runs after the Return above, and closes only if the connection is still open,
      ' which covers every exception path.
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' For callers that already hold an open connection but no transaction; the connection stays open
  ''' and owned by the caller.
  ''' </summary>
  Public Function RecuperaDettagliRigaPackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As List(Of DettaglioRigaPackingList)
    Try
      Return RecuperaDettagliRigaPackingList(DBdata, Nothing, ChiaveRiga)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Builds the list in package number order. It returns an empty list when the row has no details
  ''' and Nothing on any error.
  ''' </summary>
  Public Function RecuperaDettagliRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As List(Of DettaglioRigaPackingList)
    Dim strSQL As String
    Dim dtbSel As OdbcDataAdapter
    Dim rowSel As DataRow
    Dim dtbRecord As DataTable
    Dim cmdSQL As OdbcCommand
    Dim lisDettaglioRiga As New List(Of DettaglioRigaPackingList)

    Try
      'recupero i righi
      strSQL = "SELECT * FROM dt_pklist_rows_det WHERE " &
               "CHIAVERIGAPACKINGLIST=" & ChiaveRiga
      ' Rows come back ordered by package number so the list follows the package sequence. Ties
      ' have no defined order.
      strSQL &= " ORDER BY NUMIMBALLO"

      cmdSQL = Nothing
      ' A command run on a connection with a pending transaction must be enlisted in it, so the
      ' transaction is attached whenever one is given.
      If DBdataTran Is Nothing Then
        cmdSQL = New OdbcCommand(strSQL, DBdata)
      Else
        cmdSQL = New OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      dtbSel = New OdbcDataAdapter(cmdSQL)
      dtbRecord = New DataTable
      ' Fill leaves an already open connection open, so the caller keeps ownership of it.
      dtbSel.Fill(dtbRecord)

      ' Each selected record becomes one element, in query order.
      For Each rowSel In dtbRecord.Rows
        'riempio la classe
        lisDettaglioRiga.Add(RiempiStrutturaDettaglioRigaPackingList(rowSel))
      Next

      Return lisDettaglioRiga

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Transactional entry point for an insert. It returns the new detail key, or -1 after a
  ''' rollback.
  ''' </summary>
  Public Function InserisciDettaglioRigaPackingList(ByVal ChiaveRiga As Integer,
                                                    ByVal ChiaveTestata As Integer,
                                                    ByVal CodiceProdotto As String,
                                                    ByVal ComponenteImballo As String,
                                                    ByVal NumImballo As Integer,
                                                    ByVal QuantitaAssociata As Decimal,
                                                    ByVal UMPeso As String,
                                                    ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal,
                                                    ByVal IfAggiornaRigaPackingList As Boolean,
                                                    ByVal IfAggiornaTestataPackingList As Boolean) As Integer
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      ' One transaction covers the insert and the optional row and header refresh, so they commit
      ' or roll back together.
      DBdataTran = DBdata.BeginTransaction

      Dim ChiaveDettaglio As Integer = InserisciDettaglioRigaPackingList(DBdata, DBdataTran, ChiaveRiga,
                                                                         ChiaveTestata,
                                                                         CodiceProdotto, ComponenteImballo,
                                                                         NumImballo, QuantitaAssociata, UMPeso,
                                                                         PesoNetto, PesoLordo,
                                                                         IfAggiornaRigaPackingList,
                                                                         IfAggiornaTestataPackingList)
      ' Keys start at 1, so a result of zero or less means the inner overload already logged a
      ' failure. Throwing here sends control to the Catch so the transaction is rolled back.
      If ChiaveDettaglio <= 0 Then
        Throw New Exception("er_InserisciDettaglioRigaPackingList")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return ChiaveDettaglio

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' DBdataTran stays Nothing when Open or BeginTransaction failed, and then there is nothing
      ' to roll back.
      If DBdataTran IsNot Nothing Then
        DBdataTran.Rollback()
      End If
      Return -1
    Finally

      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Inserisce un nuovo dettaglio associato ad una riga di un documento di packing list.
  ''' Restituisce la chiave del dettaglio inserito.
  ''' </summary>
  Public Function InserisciDettaglioRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                    ByVal ChiaveRiga As Integer,
                                                    ByVal ChiaveTestata As Integer,
                                                    ByVal CodiceProdotto As String,
                                                    ByVal ComponenteImballo As String,
                                                    ByVal NumImballo As Integer,
                                                    ByVal QuantitaAssociata As Decimal,
                                                    ByVal UMPeso As String,
                                                    ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal,
                                                    ByVal IfAggiornaRigaPackingList As Boolean,
                                                    ByVal IfAggiornaTestataPackingList As Boolean) As Integer
    Dim strSQL As String
    Dim ChiaveDettaglio As Integer
    Dim cmdSQL As OdbcCommand
    Dim DocChiave As String

    Try
      'creazione di una nuova chiave
      DocChiave = "SELECT MAX(CHIAVE) FROM dt_pklist_rows_det"
      ' The highest existing key is read inside the caller's transaction.
      cmdSQL = New OdbcCommand(DocChiave, DBdata, DBdataTran)
      ' Concatenating with "" turns the NULL that MAX returns on an empty table into "", which
      ' keeps the key at 1. If MAX is 41, the string "41" gives key 42.
      DocChiave = cmdSQL.ExecuteScalar() & ""
      ChiaveDettaglio = 1
      If DocChiave.Trim <> "" Then
        ChiaveDettaglio = Integer.Parse(DocChiave) + 1
      End If

      'salvo il record
      strSQL = "INSERT INTO dt_pklist_rows_det (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      ' INUSE is written as 0, USERINUSE, PRGINUSE and STATO as empty strings, and PWDATA is taken
      ' from the database clock.
      strSQL &= "CHIAVE,CHIAVERIGAPACKINGLIST,CHIAVEPACKINGLIST,CODICEPRODOTTO,"
      strSQL &= "COMPONENTEIMBALLO,NUMIMBALLO,QUANTITAASSOCIATA,UMPESO,PESONETTO,PESOLORDO)"
      ' ODBC markers are positional, so the parameters must be added in exactly this order: user,
      ' program, company, product code, package component, weight unit. The names passed to
      ' AddWithValue do not bind them.
      strSQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
      strSQL &= ChiaveDettaglio & ","
      strSQL &= ChiaveRiga & ","
      strSQL &= ChiaveTestata & ","
      strSQL &= "?,"
      strSQL &= "?,"
      strSQL &= NumImballo & ","
      ' Each value is rounded to 6 decimals and any comma is replaced with a point, so the literal
      ' reads the same under a culture that uses a comma. For example, 2.1234567 prints as
      ' "2,123457" under Italian settings and is sent as 2.123457.
      strSQL &= Math.Round(QuantitaAssociata, 6).ToString.Replace(",", ".") & ","
      strSQL &= "?,"
      strSQL &= Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
      strSQL &= Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ")"
      cmdSQL = New OdbcCommand(strSQL, DBdata, DBdataTran)
      ' Appending "" turns a Nothing value into an empty string, so no parameter is sent as null.
      cmdSQL.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      cmdSQL.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      cmdSQL.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
      cmdSQL.Parameters.AddWithValue("@CODICEPRODOTTO", CodiceProdotto & "")
      cmdSQL.Parameters.AddWithValue("@COMPONENTEIMBALLO", ComponenteImballo & "")
      cmdSQL.Parameters.AddWithValue("@UMPESO", UMPeso & "")
      ' Exactly one inserted record is expected. Any other count is treated as a failure of the
      ' whole operation.
      If cmdSQL.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_InserisciDettaglioRigaPackingList")
      End If

      'aggiorno la riga della packing list
      If IfAggiornaRigaPackingList Then
        ' The refresh targets the row key passed in, and the header flag is passed through
        ' unchanged.
        If AggiornaRigaPackingList(DBdata, DBdataTran, ChiaveRiga, IfAggiornaTestataPackingList) = False Then
          Throw New Exception("er_AggiornaRigaPackingList")
        End If
      End If

      ' The key returned is the one computed before the INSERT.
      Return ChiaveDettaglio

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Transactional entry point for an update. It returns True only after Commit.
  ''' </summary>
  Public Function ModificaDettaglioRigaPackingList(ByVal ChiaveDettaglio As Integer,
                                                   ByVal NumImballo As Integer, ByVal QuantitaAssociata As Decimal,
                                                   ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal,
                                                   ByVal IfAggiornaRigaPackingList As Boolean,
                                                   ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction

      ' A False from the inner overload, which has already logged, is turned into an exception so
      ' the Catch rolls everything back.
      If ModificaDettaglioRigaPackingList(DBdata, DBdataTran, ChiaveDettaglio, NumImballo, QuantitaAssociata, PesoNetto, PesoLordo, IfAggiornaRigaPackingList, IfAggiornaTestataPackingList) = False Then
        Throw New Exception("er_ModificaDettaglioRigaPackingList")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then
        DBdataTran.Rollback()
      End If
      Return False
    Finally

      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Modifica un dettaglio associato ad una riga di un documento di packing list.
  ''' </summary>
  Public Function ModificaDettaglioRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                   ByVal ChiaveDettaglio As Integer,
                                                   ByVal NumImballo As Integer, ByVal QuantitaAssociata As Decimal,
                                                   ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal,
                                                   ByVal IfAggiornaRigaPackingList As Boolean,
                                                   ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
    Dim strSQL As String
    Dim cmdSQL As OdbcCommand
    Dim objDettaglioRiga As DettaglioRigaPackingList 'DEVO SALVARE IL'ID DELLA RIGA PER AGGIORNARLA

    Try
      'recupero il dettaglio
      objDettaglioRiga = RecuperaDettaglioRigaPackingList(DBdata, DBdataTran, ChiaveDettaglio)
      ' The detail is read first to confirm that it exists and to get its parent row key, since
      ' only the detail key is passed in. A key of zero or less is treated as not found.
      If objDettaglioRiga.Chiave <= 0 Then
        Throw New Exception("er_RecuperaDettaglioRigaPackingList")
      End If

      strSQL = "UPDATE dt_pklist_rows_det"
      strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
      strSQL &= " PWUTENTE=?,"
      strSQL &= " PWPROGRAMMA=?,"
      ' Only the package number, the quantity, the two weights and the audit fields change.
      ' Product, component, weight unit and parent keys keep their stored values.
      strSQL &= " NUMIMBALLO=" & NumImballo & ","
      strSQL &= " QUANTITAASSOCIATA=" & Math.Round(QuantitaAssociata, 6).ToString.Replace(",", ".") & ","
      strSQL &= " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
      strSQL &= " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".")
      ' Matching by key must affect exactly one record, or the update counts as failed.
      strSQL &= " WHERE CHIAVE=" & ChiaveDettaglio
      cmdSQL = New OdbcCommand(strSQL, DBdata, DBdataTran)
      cmdSQL.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
      cmdSQL.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      If cmdSQL.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_ModificaDettaglioRigaPackingList")
      End If

      'aggiorno la riga della packing list
      If IfAggiornaRigaPackingList Then
        ' The parent row key comes from the record read before the update.
        If AggiornaRigaPackingList(DBdata, DBdataTran, objDettaglioRiga.ChiaveRigaPackingList, IfAggiornaTestataPackingList) = False Then
          Throw New Exception("er_AggiornaRigaPackingList")
        End If
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Transactional entry point for a delete. It returns True only after Commit.
  ''' </summary>
  Public Function EliminaDettaglioRigaPackingList(ByVal ChiaveDettaglio As Integer,
                                                  ByVal IfAggiornaRigaPackingList As Boolean,
                                                  ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction

      If EliminaDettaglioRigaPackingList(DBdata, DBdataTran, ChiaveDettaglio,
                                         IfAggiornaRigaPackingList, IfAggiornaTestataPackingList) = False Then
        Throw New Exception("er_EliminaDettaglioRigaPackingList")
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then
        DBdataTran.Rollback()
      End If
      Return False
    Finally

      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Elimina un dettaglio associato ad una riga di un documento di packing list.
  ''' </summary>
  Public Function EliminaDettaglioRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                  ByVal ChiaveDettaglio As Integer,
                                                  ByVal IfAggiornaRigaPackingList As Boolean,
                                                  ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
    Dim objFiltriDettaglioRigaPackingList As Collections.Specialized.StringCollection
    Dim NumRec As Integer
    Dim objDettaglioRiga As DettaglioRigaPackingList 'DEVO SALVARE IL'ID DELLA RIGA PER AGGIORNARLA

    Try
      'recupero il dettaglio
      objDettaglioRiga = RecuperaDettaglioRigaPackingList(DBdata, DBdataTran, ChiaveDettaglio)
      ' The record has to be read before deleting, because its parent row key cannot be looked up
      ' once it is gone.
      If objDettaglioRiga.Chiave <= 0 Then
        Throw New Exception("er_RecuperaDettaglioRigaPackingList")
      End If

      'elimino il dettaglio
      objFiltriDettaglioRigaPackingList = New Collections.Specialized.StringCollection
      ' The filter list passed to Utility.DeleteRecord holds the single condition on the detail
      ' key.
      objFiltriDettaglioRigaPackingList.Add("CHIAVE=" & ChiaveDettaglio)
      NumRec = Utility.DeleteRecord(DBdata, DBdataTran, "dt_pklist_rows_det", objFiltriDettaglioRigaPackingList, True)
      ' The returned count must be exactly 1. Zero or several deleted records both abort the
      ' operation.
      If NumRec <> 1 Then
        Throw New Exception("er_EliminaDettaglioRigaPackingList")
      End If

      'aggiorno la riga della packing list
      If IfAggiornaRigaPackingList Then
        ' The refresh runs after the delete and inside the same transaction, so it works on the
        ' row without this detail.
        If AggiornaRigaPackingList(DBdata, DBdataTran, objDettaglioRiga.ChiaveRigaPackingList, IfAggiornaTestataPackingList) = False Then
          Throw New Exception("er_AggiornaRigaPackingList")
        End If
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Restituisce 'true' se il numero imballo indicato per il dettaglio attualmente
  ''' in gestione è univico (non esiste un altro dettaglio associato alla stessa testata
  ''' che possiede il medesimo valore)
  ''' </summary>
  ''' <param name="ChiaveDettaglio">Da passsare 0 in inserimento</param>
  Public Function ControllaUnivocitaNumImballoDettaglioRigaPackingList(ByVal ChiavePackingList As Integer,
                                                                       ByVal NumImballo As Integer,
                                                                       ByVal ChiaveDettaglio As Integer) As Boolean
    ' Reads only, so no transaction is opened.
    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim Esito As Boolean = ControllaUnivocitaNumImballoDettaglioRigaPackingList(DBdata, ChiavePackingList, NumImballo, ChiaveDettaglio)
      DBdata.Close()

      Return Esito

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' An error also returns False, the same value as a duplicate, so callers cannot tell the two
      ' cases apart.
      Return False
    Finally

      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' The command is bound to the connection alone, so it cannot run on a connection that has a
  ''' pending transaction.
  ''' </summary>
  Public Function ControllaUnivocitaNumImballoDettaglioRigaPackingList(ByRef DBdata As OdbcConnection,
                                                                       ByVal ChiavePackingList As Integer,
                                                                       ByVal NumImballo As Integer,
                                                                       ByVal ChiaveDettaglio As Integer) As Boolean
    Dim strSQL As String
    Dim cmdSQL As OdbcCommand
    Dim NumRec As Integer

    Try
      ' Uniqueness is checked across the whole packing list header, not per row. Two rows of the
      ' same list cannot share a package number.
      strSQL = "SELECT COUNT(*) FROM dt_pklist_rows_det WHERE " &
               "CHIAVEPACKINGLIST=" & ChiavePackingList
      strSQL &= " AND NUMIMBALLO=" & NumImballo
      ' When editing detail 12 with package 3, detail 12 is excluded so it does not clash with
      ' itself. On insert the caller passes 0, and every existing detail counts.
      If ChiaveDettaglio > 0 Then
        strSQL &= " AND CHIAVE<>" & ChiaveDettaglio
      End If

      cmdSQL = New OdbcCommand(strSQL, DBdata)

      ' The COUNT result is converted implicitly to Integer. Any value above zero means the number
      ' is already used.
      NumRec = cmdSQL.ExecuteScalar
      If NumRec > 0 Then
        Return False
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Transactional wrapper that returns the new packing list key, or -1 after a rollback.
  ''' </summary>
  Public Function CreaPackingListDaAllestimento(ByVal ChiaveAllestimento As Integer) As Integer
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction

      Dim ChiavePackingList As Integer = CreaPackingListDaAllestimento(DBdata, DBdataTran, ChiaveAllestimento)
      If ChiavePackingList <= 0 Then
        ' The allestimento key is added to the message so the log shows which source failed.
        Throw New Exception("er_CreaPackingListDaAllestimento_" & ChiaveAllestimento)
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return ChiavePackingList

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBdataTran IsNot Nothing Then
        DBdataTran.Rollback()
      End If
      Return -1
    Finally

      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

End Class
