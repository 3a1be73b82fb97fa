Imports System.Data.Odbc
Imports System.Math
Partial Public Class FunzioniPackingList

#Region "Gestione Riga PackingList"

  ''' <summary>
  ''' Aggiorna i dati della riga packing list passata in base al range palletizzazione
  ''' Ria-calcola imballi dato, quantità assegnata e pesi
  ''' </summary>
  ''' <param name="ChiaveRiga">chiave della riga da modificare</param>
  ''' <param name="IfAggiornaTestataPackingList">Se true aggiorna i dati sulla testata della PackingList</param>
  ''' <returns>True se tutto ok</returns>
  Public Function AggiornaRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer,
                                          ByVal IfAggiornaTestataPackingList As Boolean) As Boolean
    ' Recomputes the row from its detail lines and writes the totals back. Any error is logged and
    ' False is returned, with no rollback here: the caller owns the connection and transaction.
    Try
      Dim NumeroPalletDa As Integer = 0
      Dim NumeroPalletA As Integer = 0
      Dim QuantitaAssegnata As Decimal = 0
      Dim Contatore As Integer = 0
      Dim pesoNetto As Decimal = 0
      Dim pesoLordo As Decimal = 0

      'Ricavo le informazioni dalle linee che costituiscono la riga
      Dim ListaDettagliRigaPackingList As List(Of DettaglioRigaPackingList) = RecuperaDettagliRigaPackingList(DBdata, DBdataTran, ChiaveRiga)
      ' The pallet range depends on the order in which the detail lines are returned. With no
      ' detail lines the row is written with range 0-0 and zero quantity and weights.
      For Each Dettaglio As DettaglioRigaPackingList In ListaDettagliRigaPackingList
        ' NumeroPalletDa takes the first NumImballo that is not zero. A leading detail with
        ' NumImballo 0 is therefore passed over.
        If NumeroPalletDa = 0 Then
          NumeroPalletDa = Dettaglio.NumImballo
        End If
        QuantitaAssegnata += Dettaglio.QuantitaAssociata
        pesoNetto += Dettaglio.PesoNetto
        pesoLordo += Dettaglio.PesoLordo
        Contatore += 1
        ' This is true only on the last iteration, so NumeroPalletA is always the last detail's
        ' NumImballo, even when that value is 0.
        If Contatore = ListaDettagliRigaPackingList.Count Then
          NumeroPalletA = Dettaglio.NumImballo
        End If
      Next

      Dim SqlString As String = "UPDATE dt_pklist_rows"

      ' The ODBC placeholders are positional and the parameter names are ignored. The AddWithValue
      ' calls must stay in the same order as the "?" marks.
      SqlString += " SET PWDATA=CURRENT_TIMESTAMP,"
      SqlString += " PWUTENTE=?,"
      SqlString += " PWPROGRAMMA=?,"
      SqlString += " NUMIMBALLODA=" & NumeroPalletDa & ","
      SqlString += " NUMIMBALLOA=" & NumeroPalletA & ","
      ' ToString follows the current culture, so a comma decimal separator becomes a dot for the
      ' SQL literal. For example, 12.3456789 rounds to 12.345679, which may print as "12,345679"
      ' and is sent as "12.345679".
      SqlString += " QUANTITAASSOCIATA=" & Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","
      SqlString += " PESONETTO=" & Round(pesoNetto, 6).ToString.Replace(",", ".") & ","
      SqlString += " PESOLORDO=" & Round(pesoLordo, 6).ToString.Replace(",", ".")
      SqlString += " WHERE CHIAVE=" & ChiaveRiga

      Dim CMD As OdbcCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
      ' A missing user or program name is stored as an empty string instead of a null parameter.
      CMD.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
      CMD.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))

      ' Exactly one row must change. A key that matches no row fails here, as would one that
      ' matches several.
      If CMD.ExecuteNonQuery() <> 1 Then
        Throw New Exception("er_ModificaRigaPackingList")
      End If

      ' The header refresh runs after the row update and inside the same transaction, so it works
      ' from the new row values. The row is read back only to get its packing list key.
      If IfAggiornaTestataPackingList Then
        Dim myRiga As RigaPackingList = RecuperaRigaPackingList(DBdata, DBdataTran, ChiaveRiga)
        ' A key of 0 or less means the row was not found.
        If myRiga.Chiave <= 0 Then
          Throw New Exception("er_RecuperaRigaPackingList")
        End If
        If AggiornaTestataPackingList(DBdata, DBdataTran, myRiga.ChiavePackingList) = False Then Throw New Exception("er_AggiornaTestataPackingList")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Modifica i raferimenti della riga packing list da allestimento
  ''' </summary>
  ''' <param name="ChiaveRigaPackingList">Chiave delà riga da modificare</param>
  ''' <param name="ChiaveAllestimento">Chiave allestimento da asegnare</param>
  ''' <param name="ChiaveRigaAllestimento">Chiave riga allestimento da asegnare</param>
  ''' <returns>True se tutto ok</returns>
  Public Function ModificaRiferimentiRigaPackingList(ByVal ChiaveRigaPackingList As Integer, ByVal ChiaveAllestimento As Integer,
                                                     ByVal ChiaveRigaAllestimento As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT,
                                                     ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer) As Boolean
    ' Opens its own connection and transaction and commits only when the update succeeds.
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If Not ModificaRiferimentiRigaPackingList(DBdata, DBdataTran, ChiaveRigaPackingList, ChiaveAllestimento, ChiaveRigaAllestimento, TipoDDT,
                                                  ChiaveDDT, ChiaveRigaDDT) Then
        Throw New Exception("er_ModificaRiferimentiRigaPackingListDaAllestimentoADDT")
      End If
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Modifica i raferimenti della riga packing list da allestimento
  ''' </summary>
  ''' <param name="ChiaveRigaPackingList">Chiave della riga da modificare</param>
  ''' <param name="ChiaveAllestimento">Chiave allestimento da asegnare</param>
  ''' <param name="ChiaveRigaAllestimento">Chiave riga allestimento da asegnare</param>
  ''' <returns>True se tutto ok</returns>
  Public Function ModificaRiferimentiRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                     ByVal ChiaveRigaPackingList As Integer, ByVal ChiaveAllestimento As Integer,
                                                     ByVal ChiaveRigaAllestimento As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT,
                                                     ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer) As Boolean
    ' Overwrites all preparation and delivery note links in one statement. Any link not passed is
    ' set to the value given, including 0.
    Try
      Dim SqlString As String = "UPDATE dt_pklist_rows"

      SqlString += " SET PWDATA=CURRENT_TIMESTAMP,"
      SqlString += " PWUTENTE=?,"
      SqlString += " PWPROGRAMMA=?,"
      SqlString += " CHIAVEALLESTIMENTO=" & ChiaveAllestimento & ","
      SqlString += " CHIAVERIGAALLESTIMENTO=" & ChiaveRigaAllestimento & ","
      ' The delivery note type is stored as the numeric value of the enum.
      SqlString += " TIPODDT=" & CInt(TipoDDT) & ","
      SqlString += " CHIAVEDDT=" & ChiaveDDT & ","
      SqlString += " CHIAVERIGADDT=" & ChiaveRigaDDT
      SqlString += " WHERE CHIAVE=" & ChiaveRigaPackingList

      Dim CMD As OdbcCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
      CMD.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
      CMD.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))

      ' Fails unless exactly one row was updated.
      If CMD.ExecuteNonQuery() <> 1 Then
        Throw New Exception("er_ModificaRiferimentiRigaPackingListDaAllestimentoADDT")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' ''' Divide la riga passata in  2 righe con l-Creazione e il salvataggio
  ''' </summary>
  ''' <param name="ChiaveRiga">Cchiave della riga da dividere</param>
  ''' <param name="NumPalletDa1">Num pallet il cui valore va inderito nel campo numimballoda per la creazione della prima nuova riga </param>
  ''' <param name="NumPalletA1">Num pallet il cui valore va inderito nel campo numimballoa per la creazione della prima nuova riga</param>
  ''' <param name="NumImballi1">Numero imballi il cui valore va inderito nel campo numimballi per la creazione della prima nuova riga</param>
  ''' <param name="NumPalletDa2">Num pallet il cui valore va inderito nel campo numimballoda per la creazione della seconda nuova riga </param>
  ''' <param name="NumPalletA2">Num pallet il cui valore va inderito nel campo numimballoa per la creazione della seconda nuova riga</param>
  ''' <param name="NumImballi2">Numero imballi il cui valore va inderito nel campo numimballi per la creazione della seconda nuova riga</param>
  ''' <param name="IFAggiornaTestataPackingList">True, il sistema provvede ad un roll-back sui gli imballi della packing list. Valori accettati False o True</param>
  ''' <returns>True se tutto è andato bene</returns>
  Public Function DividiRigaPackingList(ByVal ChiaveRiga As Integer, ByVal NumPalletDa1 As Integer, ByVal NumPalletA1 As _
                                        Integer, _
                                        ByVal NumImballi1 As Integer, ByVal NumPalletDa2 As Integer, ByVal NumPalletA2 As _
                                        Integer, _
                                        ByVal NumImballi2 As Integer, ByVal IFAggiornaTestataPackingList As Boolean) As _
                                       Boolean
    ' Opens its own connection and transaction. On failure it logs, rolls back if the transaction
    ' was started, and the Finally block closes the connection whatever happened.
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction

      If Not DividiRigaPackingList(DBdata, DBdataTran, ChiaveRiga, NumPalletDa1, NumPalletA1, NumImballi1, NumPalletDa2,
                                   NumPalletA2, NumImballi2, IFAggiornaTestataPackingList) Then
        Throw New Exception("er_DividiRigaPackingList")
      End If
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
      Return False
    Finally
      If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Divide la riga passata in  2 righe con l-Creazione e il salvataggio
  ''' </summary>
  ''' <param name="ChiaveRiga">Cchiave della riga da dividere</param>
  ''' <param name="NumPalletDa1">Num pallet il cui valore va inderito nel campo numimballoda per la creazione della prima nuova riga </param>
  ''' <param name="NumPalletA1">Num pallet il cui valore va inderito nel campo numimballoa per la creazione della prima nuova riga</param>
  ''' <param name="NumImballi1">Numero imballi il cui valore va inderito nel campo numimballi per la creazione della prima nuova riga</param>
  ''' <param name="NumPalletDa2">Num pallet il cui valore va inderito nel campo numimballoda per la creazione della seconda nuova riga </param>
  ''' <param name="NumPalletA2">Num pallet il cui valore va inderito nel campo numimballoa per la creazione della seconda nuova riga</param>
  ''' <param name="NumImballi2">Numero imballi il cui valore va inderito nel campo numimballi per la creazione della seconda nuova riga</param>
  ''' <param name="IFAggiornaTestataPackingList">True, il sistema provvede ad un roll-back sui gli imballi della packing list. Valori accettati False o True</param>
  ''' <returns>True se tutto è andato bene</returns>
  Public Function DividiRigaPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                        ByVal ChiaveRiga As Integer, ByVal NumPalletDa1 As Integer,
                                        ByVal NumPalletA1 As Integer, ByVal NumImballi1 As Integer,
                                        ByVal NumPalletDa2 As Integer, ByVal NumPalletA2 As Integer,
                                        ByVal NumImballi2 As Integer, ByVal IFAggiornaTestataPackingList As Boolean) As Boolean
    Try
      ' A key of 0 or less means the row was not found, and the split stops before anything is
      ' written.
      Dim MyRiga As RigaPackingList = RecuperaRigaPackingList(DBdata, DBdataTran, ChiaveRiga)
      If MyRiga.Chiave <= 0 Then
        Throw New Exception("er_RecuperaRigaPackingList")
      End If

      ' The actual split is done by the overload that takes the loaded row. The error text carries
      ' the row key so the log shows which row failed.
      If Not DividiRigaPackingList(DBdata, DBdataTran, MyRiga, NumPalletDa1, NumPalletA1, NumImballi1, NumPalletDa2, NumPalletA2, NumImballi2, IFAggiornaTestataPackingList) Then
        Throw New Exception("er_DividiRigaLiberaPackingList_" & MyRiga.Chiave)
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

#End Region

End Class
