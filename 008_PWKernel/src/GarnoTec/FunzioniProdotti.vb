' Maintains product supply records in table an_prod_app and reads product packaging records from
' an_prod_imb over ODBC, building SQL by concatenating values passed through
' Utility.ValidateString. Most operations come in pairs. A public overload opens a connection from
' Login.DBAziendaString, begins a transaction, delegates to the overload that takes an open
' connection and transaction, then commits or rolls back. The inner overloads log errors through
' Utility.LogRecord and return False or Nothing instead of throwing. A product's default supply
' row is kept by setting PREDEFINITO on the chosen row and clearing it on the product's other rows
' visible to Login.Azienda, while grid realignment replaces the supply rows of sibling products
' with copies of one product's rows.
Imports PWKernel
Imports System.IO
Imports System.Data.SqlClient
Imports TelnoVan.Extensions
Imports GarnoTec.FunzioniGenerali

Namespace Global.PWKernel
Partial Public Class FunzioniProdotti

#Region "Approvvigionamento prodotti"

#Region "Manipolazione approvvigionamento prodotto"

#Region "Update"

  ''' <summary>
  ''' Overwrites every editable column of the supply row with key Chiave inside the caller's
  ''' transaction and stamps PWDATA, PWUTENTE and PWPROGRAMMA. On any failure it logs and returns
  ''' False, but statements already run stay pending in the transaction, so the caller must roll
  ''' back.
  ''' </summary>
  Public Function ModificaApprovigionamento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                            ByVal Chiave As Integer, ByVal CodiceFornitore As String, ByVal Predefinito As Boolean,
                                            ByVal TempiDiConsegna As Integer, ByVal GiorniAnticipoPerOrdine As Integer,
                                            ByVal LottoMinimo As Decimal, ByVal UtilizzaMultipliLottoMin As Boolean,
                                            ByVal LineaProduzione As String, ByVal GiorniFissiProduzione As Integer,
                                            ByVal LottoStandard As Decimal, ByVal TempoProdLottoStandard As Decimal,
                                            ByVal GeneraProposteOrdinePariFabbisogno As Boolean, ByVal GeneraProposteOrdineQuantitaFissa As Boolean,
                                            ByVal GeneraProposteOrdineConMinimoQuantita As Boolean, ByVal GeneraProposteOrdineCoperturePeriodo As Boolean,
                                            ByVal PeriodoDiCopertura As Integer, ByVal LineaAutomatica As Boolean,
                                            ByVal Confermato As Boolean, ByVal PezziConf As Integer, ByVal PezziPallet As Integer,
                                            ByVal MagazzinoImpegno As String, ByVal MagazzinoImpegnoComponenti As String) As Boolean
    Try
      ' The current row is read first to confirm it exists and to keep its old Predefinito and its
      ' CodiceProdotto for the sibling update below; a returned record whose key differs from
      ' Chiave is treated as not found.
      Dim Approvvigionamento As ApprovigionamentoProdotto = RecuperaApprovigionamentoProdotto(DBdata, DBdataTran, Chiave)
      If Approvvigionamento.Chiave <> Chiave Then
        Throw New Exception("er_RecuperaApprovigionamentoProdotto_" & Chiave)
      End If

      Dim SQLString As String = "UPDATE an_prod_app"
      SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
      ' Text values are coerced from Nothing to "" and passed through Utility.ValidateString with
      ' NoMatch before being quoted into the SQL.
      SQLString &= " PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "',"
      SQLString &= " PWPROGRAMMA='" & Utility.ValidateString(If(Login.ApplicazioneDelTab, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "',"
      SQLString &= " CODICEFORNITORE='" & Utility.ValidateString(If(CodiceFornitore, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "',"
      ' Booleans are written as lowercase text, so the column holds 'true' or 'false'.
      SQLString &= " PREDEFINITO='" & Predefinito.ToString.ToLower & "',"
      SQLString &= " TEMPIDICONSEGNA=" & TempiDiConsegna & ","
      SQLString &= " GIORNIANTICIPOORDINE=" & GiorniAnticipoPerOrdine & ","
      ' Decimals are rounded (6 places for lots, 4 for production time) and any comma is turned
      ' into a dot, because ToString follows the current culture; under a comma-decimal culture
      ' 1.2345678 rounds to 1.234568, prints as "1,234568" and is sent as 1.234568.
      SQLString &= " LOTTOMINIMO=" & Math.Round(LottoMinimo, 6).ToString.Replace(",", ".") & ","
      SQLString &= " UTILIZZAMULTIPLILOTTOMIN='" & UtilizzaMultipliLottoMin.ToString.ToLower & "',"
      SQLString &= " LINEAPRODUZIONE='" & Utility.ValidateString(If(LineaProduzione, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "',"
      SQLString &= " GIORNIFISSIPRODUZIONE=" & GiorniFissiProduzione & ","
      SQLString &= " LOTTOSTANDARD=" & Math.Round(LottoStandard, 6).ToString.Replace(",", ".") & ","
      SQLString &= " TEMPOPRODLOTTOSTANDARD=" & Math.Round(TempoProdLottoStandard, 4).ToString.Replace(",", ".") & ","
      SQLString &= " GENERAPROPORDPARIFABISOGNO='" & GeneraProposteOrdinePariFabbisogno.ToString.ToLower & "',"
      SQLString &= " GENERAPROPORDQUANTITAFISSA='" & GeneraProposteOrdineQuantitaFissa.ToString.ToLower & "',"
      SQLString &= " GENERAPROPORDCONMINIMOQUANTITA='" & GeneraProposteOrdineConMinimoQuantita.ToString.ToLower & "',"
      SQLString &= " GENERAPROPORDCOPERTURAPERIODO='" & GeneraProposteOrdineCoperturePeriodo.ToString.ToLower & "',"
      SQLString &= " PERIODODICOPERTURA=" & PeriodoDiCopertura & ","
      SQLString &= " LINEAAUTOMATICA='" & LineaAutomatica.ToString.ToLower & "',"
      SQLString &= " CONFERMATO='" & Confermato.ToString.ToLower & "',"
      SQLString &= " PEZZICONF=" & PezziConf & ","
      SQLString &= " PEZZIPALLET=" & PezziPallet & ","
      SQLString &= " MAGAIMPEGNO='" & Utility.ValidateString(If(MagazzinoImpegno, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "',"
      SQLString &= " MAGAIMPEGNOCOMP='" & Utility.ValidateString(If(MagazzinoImpegnoComponenti, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "'"
      SQLString &= " WHERE CHIAVE=" & Chiave

      Dim CMD As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
      ' Exactly one row must change; zero rows (the row vanished after the read) or more than one
      ' makes the method return False.
      If CMD.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
      End If

      ' Siblings are cleared only when this row goes from not default to default; switching the
      ' flag off or leaving it unchanged touches no other row. Siblings are rows of the same
      ' product whose DITTA is null, empty or the current company, excluding this key, and no row
      ' count is checked because having no siblings is normal.
      If Approvvigionamento.Predefinito <> Predefinito AndAlso Predefinito = True Then
        SQLString = "UPDATE an_prod_app"
        SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
        SQLString &= " PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "',"
        SQLString &= " PWPROGRAMMA='" & Utility.ValidateString(If(Login.ApplicazioneDelTab, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "',"
        SQLString &= " PREDEFINITO='false'"
        SQLString &= " WHERE CODICEPRODOTTO='" & Utility.ValidateString(If(Approvvigionamento.CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "'"
        SQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "')"
        SQLString &= " AND CHIAVE<>" & Chiave

        CMD = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
        CMD.ExecuteNonQuery()
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function

#End Region

#Region "Delete"

  ''' <summary>
  ''' Standalone delete: runs the transactional overload in its own connection and transaction.
  ''' </summary>
  Public Function EliminaApprovigionamento(ByVal Chiave As Integer) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As Odbc.OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction

      If EliminaApprovigionamento(DBdata, DBdataTran, Chiave) = False Then
        Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
      End If

      DBdataTran.Commit()
      DBdata.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      ' DBdataTran is still Nothing if Open or BeginTransaction failed, so rollback is attempted
      ' only when a transaction exists.
      If DBdataTran IsNot Nothing Then
        DBdataTran.Rollback()
      End If

      Return False
    Finally
      ' Closes the connection on the error path; on success it was already closed above.
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Deletes one supply row inside the caller's transaction after checking it exists (a key of 0 or
  ''' less means not found), and requires Utility.DeleteRecord to report exactly one row removed.
  ''' Deleting the default row does not mark any other row as default.
  ''' </summary>
  Public Function EliminaApprovigionamento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
    Try
      Dim Approvvigionamento As ApprovigionamentoProdotto = RecuperaApprovigionamentoProdotto(DBdata, DBdataTran, Chiave)
      If Approvvigionamento.Chiave <= 0 Then
        Throw New Exception("er_RecuperaApprovigionamentoProdotto")
      End If

      Dim SelectCondition As New Collections.Specialized.StringCollection

      SelectCondition.Add("CHIAVE=" & Chiave)

      If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_app", SelectCondition, True) <> 1 Then
        Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function


  ''' <summary>
  ''' Standalone wrapper that makes one supply row the product's default in its own transaction,
  ''' adding the product and key to the error message when the inner call fails.
  ''' </summary>
  Public Function ImpostaApprovvigionamentoPredefinito(ByVal CodiceProdotto As String, _
                                                       ByVal ChiaveApprovvigionamento As Integer) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As Odbc.OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction

      If ImpostaApprovvigionamentoPredefinito(DBdata, DBdataTran, CodiceProdotto, ChiaveApprovvigionamento) = False Then
        Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "_" & CodiceProdotto & "_" & ChiaveApprovvigionamento)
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
  ''' Sets PREDEFINITO to 'true' on the chosen row, then to 'false' on the product's other rows for
  ''' the current company or no company. Setting comes first, so a missing key fails before any
  ''' other row is cleared. CodiceProdotto is taken from the caller, not from the row, so it must be
  ''' the product the key belongs to.
  ''' </summary>
  Public Function ImpostaApprovvigionamentoPredefinito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveApprovvigionamento As Integer) As Boolean
    Try
      Dim SelectCondition As New Collections.Specialized.StringCollection

      SelectCondition.Add("CHIAVE=" & ChiaveApprovvigionamento)

      If Utility.SetFlag(DBData, DBDataTran, "an_prod_app", "true", "PREDEFINITO", SelectCondition) <> 1 Then
        Throw New Exception("er_SetFlag_PREDEFINITO_" & ChiaveApprovvigionamento)
      End If

      SelectCondition = New Collections.Specialized.StringCollection()

      SelectCondition.Add("CODICEPRODOTTO = '" & Utility.ValidateString(If(CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "'")
      SelectCondition.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "')")
      SelectCondition.Add("CHIAVE<>" & ChiaveApprovvigionamento)
      ' The count is not checked because a product with a single supply row has no siblings to
      ' clear.
      Utility.SetFlag(DBData, DBDataTran, "an_prod_app", "false", "PREDEFINITO", SelectCondition)

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function

#End Region

#Region "Allineamento con griglia"
  ''' <summary>
  ''' Standalone wrapper that realigns sibling products' supply rows in one transaction, so a
  ''' failure on any product rolls back all of them.
  ''' </summary>
  Public Function RiallineaApprovigionamentiProdDaGriglia(ByVal CodiceProdotto As String) As Boolean
    Dim DBdata As New Odbc.OdbcConnection
    Dim DBdataTran As Odbc.OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      DBdataTran = DBdata.BeginTransaction

      If RiallineaApprovigionamentiProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) = False Then
        Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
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
  ''' Loads the product and, only when its CodiceGriglia is non-blank, fetches every product sharing
  ''' its CodiceParte1 and CodiceParte2 and copies this product's supply rows onto them. A product
  ''' without a grid code returns True with no changes.
  ''' </summary>
  Public Function RiallineaApprovigionamentiProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
    Try
      Dim Prodotto As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
      ' A returned product whose code differs from the one asked for is treated as not found.
      If Prodotto.Codice <> CodiceProdotto Then
        Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
      End If

      If (If(Prodotto.CodiceGriglia, "")).Trim <> "" Then
        Dim ListaProdottiDaGriglia As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, Prodotto.CodiceParte1, Prodotto.CodiceParte2)

        If RiallineaApprovigionamentiProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, ListaProdottiDaGriglia) = False Then
          Throw New Exception("er_RiallineaApprovigionamentiProdDaGriglia")
        End If
      End If

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function

  ''' <summary>
  ''' For every listed product other than CodiceProdotto, deletes all its supply rows, then inserts
  ''' a copy of each source row under that product's code. The source rows are read once before the
  ''' loop, and the code comparison keeps the source product's own rows from being deleted. Example:
  ''' source with 2 rows and a list of the source plus products A and B; A and B each lose their old
  ''' rows and gain the 2 copies, while the source is untouched. Everything runs in the caller's
  ''' transaction, so a failure midway leaves partial changes for the caller to roll back.
  ''' </summary>
  Public Function RiallineaApprovigionamentiProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaProdottiDaGriglia As ArrayList) As Boolean
    Try
      Dim ArrayApprovigionamenti As ArrayList = RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, CodiceProdotto)
      Dim Prodotto As Prodotto
      Dim Approvigionamento As ApprovigionamentoProdotto

      For Each Prodotto In ListaProdottiDaGriglia
        If Prodotto.Codice <> CodiceProdotto Then
          For Each Approvigionamento In RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, Prodotto.Codice)
            If EliminaApprovigionamento(DBdata, DBdataTran, Approvigionamento.Chiave) = False Then
              Throw New Exception("er_EliminaApprovigionamento_" & Approvigionamento.Chiave)
            End If
          Next

          For Each Approvigionamento In ArrayApprovigionamenti
            If InserisciApprovigionamento(DBdata, DBdataTran, Prodotto.Codice, Approvigionamento.TipoApprovigionamento,
                                          Approvigionamento.CodiceFornitore, Approvigionamento.Predefinito, Approvigionamento.TempiDiConsegna,
                                          Approvigionamento.GiorniAnticipoOrdine, Approvigionamento.LottoMinimo,
                                          Approvigionamento.UtilizzaMultipliLottoMin, Approvigionamento.LineaProduzione,
                                          Approvigionamento.GiorniFissiProduzione, Approvigionamento.LottoStandard,
                                          Approvigionamento.TempoProdLottoStandard, Approvigionamento.GeneraProposteOrdinePariFabbisogno,
                                          Approvigionamento.GeneraProposteOrdineQuantitaFissa, Approvigionamento.GeneraProposteOrdineConMinimoQuantita,
                                          Approvigionamento.GeneraProposteOrdineCoperturePeriodo, Approvigionamento.PeriodoDiCopertura,
                                          Approvigionamento.LineaAutomatica, Approvigionamento.Confermato, Approvigionamento.PezziConf,
                                          Approvigionamento.PezziPallet, Approvigionamento.MagazzinoImpegno,
                                          Approvigionamento.MagazzinoImpegnoComponenti) = False Then

              Throw New Exception("er_EliminaApprovigionamento")
            End If
          Next

        End If
      Next

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return False
    End Try
  End Function
#End Region

#End Region


#End Region

#Region "Imballolaggio prodotto"

#Region "Recupero imballaggio prodotto"
  ''' <summary>
  ''' Copies the current DataRow of the enumerator into a new ImballoProdotto through late-bound
  ''' column lookups; any exception is logged and Nothing is returned. Concatenating with "" turns a
  ''' DBNull PREDEFINITO or MODALITAUTILIZZO into "", so a blank PREDEFINITO stays False. Other
  ''' values go to Boolean.Parse, which accepts only true or false in any letter case and otherwise
  ''' throws.
  ''' </summary>
  Private Function RiempiStrutturaImballoProdotto(ByVal RigheDati As IEnumerator) As ImballoProdotto
    Try
      Dim ImballoProdotto As New ImballoProdotto

      ImballoProdotto.Chiave = RigheDati.Current("CHIAVE")
      ImballoProdotto.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
      ImballoProdotto.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
      ImballoProdotto.TipoGruppoImballo = RigheDati.Current("TIPOGRUPPOIMBALLO")
      ImballoProdotto.GruppoImballo = RigheDati.Current("GRUPPOIMBALLO")
      ImballoProdotto.Predefinito = False
      If (RigheDati.Current("PREDEFINITO") & "").trim <> "" Then
        ImballoProdotto.Predefinito = Boolean.Parse(RigheDati.Current("PREDEFINITO"))
      End If
      ' Each single-letter code maps to one ModalitaUtilizzoImballo value; an empty or
      ' unrecognized code leaves ModalitaUtilizzo at whatever value a new ImballoProdotto holds.
      Select Case (RigheDati.Current("MODALITAUTILIZZO") & "").TRIM
        Case "V"
          ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerVendita
        Case "P"
          ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerProduzione
        Case "T"
          ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerContoLavoro
        Case "F"
          ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerFornitura
        Case "Z"
          ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerVenditaProduz
        Case "C"
          ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerContoLavoroProduz
        Case "A"
          ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerAll
      End Select
      ImballoProdotto.Nota = RigheDati.Current("NOTA")

      Return ImballoProdotto
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Read-only lookup by key on a connection of its own, with no transaction.
  ''' </summary>
  Public Function RecuperaImballoProdotto(ByVal Chiave As Integer) As ImballoProdotto
    Dim DBdata As New Odbc.OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim DBdataTran As Odbc.OdbcTransaction = Nothing
      Dim ArrayImballi As ImballoProdotto = RecuperaImballoProdotto(DBdata, DBdataTran, Chiave)

      DBdata.Close()

      Return ArrayImballi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Lookup on the caller's connection with no transaction.
  ''' </summary>
  Public Function RecuperaImballoProdotto(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As ImballoProdotto
    Try
      Dim ArrayImballi As ImballoProdotto = RecuperaImballoProdotto(DBdata, Nothing, Chiave)

      Return ArrayImballi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reads the packaging row with key Chiave, with no company or status filter. When no row matches
  ''' it returns the empty ImballoProdotto created above rather than Nothing, so Nothing means only
  ''' an error. If several rows came back, the last one read would be kept.
  ''' </summary>
  Public Function RecuperaImballoProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As ImballoProdotto
    Try
      Dim ImballoProdotto As New ImballoProdotto

      Dim SQLString As String = "SELECT * FROM an_prod_imb WHERE CHIAVE=" & Chiave

      Dim DBCommand As Odbc.OdbcCommand = Nothing
      ' The transaction is attached only when one is given, because ADO.NET requires a command to
      ' carry the connection's pending local transaction.
      If DBdataTran Is Nothing Then
        DBCommand = New Odbc.OdbcCommand(SQLString, DBdata)
      Else
        DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
      End If

      Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)

      Dim DataTable As New DataTable
      DBAdapter.Fill(DataTable)

      Dim RigheDati As IEnumerator = DataTable.Rows.GetEnumerator()

      While RigheDati.MoveNext()
        ImballoProdotto = RiempiStrutturaImballoProdotto(RigheDati)
      End While

      Return ImballoProdotto
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Lists a product's packaging on a connection of its own with no transaction; the result is
  ''' Nothing on error.
  ''' </summary>
  Public Function RecuperaImballiProdotto(ByVal CodiceProdotto As String, ByVal CodiceElemento As String, Optional ByVal IgnoraControlloElemento As Boolean = False) As ArrayList
    Dim DBdata As New Odbc.OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()

      Dim DBdataTran As Odbc.OdbcTransaction = Nothing
      Dim ArrayImballi As ArrayList = RecuperaImballiProdotto(DBdata, DBdataTran, CodiceProdotto,
                                                              CodiceElemento, IgnoraControlloElemento)

      DBdata.Close()

      Return ArrayImballi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then
        DBdata.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Same list on the caller's connection without a transaction.
  ''' </summary>
  Public Function RecuperaImballiProdotto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceElemento As String, Optional ByVal IgnoraControlloElemento As Boolean = False) As ArrayList
    Try
      Dim ArrayImballi As ArrayList = RecuperaImballiProdotto(DBdata, Nothing, CodiceProdotto, CodiceElemento, IgnoraControlloElemento)

      Return ArrayImballi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Lists the active packaging rows of a product: DITTA null, empty or the current company, STATO
  ''' null or empty, and a matching CODICEPRODOTTO.
  ''' </summary>
  Public Function RecuperaImballiProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                         ByVal CodiceProdotto As String, ByVal CodiceElemento As String, Optional ByVal IgnoraControlloElemento As Boolean = False) As ArrayList
    Try
      Dim ArrayImballi As New ArrayList

      Dim SQLString As String = "SELECT * FROM an_prod_imb WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString(If(Login.Azienda, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "') AND (STATO IS NULL OR STATO = '')"
      SQLString &= " AND CODICEPRODOTTO='" & Utility.ValidateString(If(CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.NoMatch) & "'"
      ' Unless IgnoraControlloElemento is set, rows with no element always qualify, and rows for
      ' CodiceElemento qualify too only when that code is not empty.
      If IgnoraControlloElemento = False Then
        SQLString &= " AND (CODICEELEMENTO IS NULL OR CODICEELEMENTO=''"
        If CodiceElemento.IsNotEmpty Then
          SQLString &= " OR CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.NoMatch) & "'"
        End If
        SQLString &= ")"
      End If

      ' Descending order puts rows with a non-empty element code ahead of '' rows, where NULLs
      ' fall depends on the database, and then puts 'true' defaults before 'false', since 'true'
      ' sorts after 'false' as text.
      SQLString &= " ORDER BY CODICEELEMENTO DESC, PREDEFINITO DESC, MODALITAUTILIZZO DESC"

      Dim DBCommand As Odbc.OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        DBCommand = New Odbc.OdbcCommand(SQLString, DBdata)
      Else
        DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
      End If

      Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)

      Dim DataTable As New DataTable
      DBAdapter.Fill(DataTable)

      Dim RigheDati As IEnumerator = DataTable.Rows.GetEnumerator()

      While RigheDati.MoveNext()
        ' A row that fails to map adds Nothing to the list, because the helper returns Nothing on
        ' error.
        ArrayImballi.Add(RiempiStrutturaImballoProdotto(RigheDati))
      End While

      ' No matching rows gives an empty list; Nothing is returned only on an error.
      Return ArrayImballi
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    End Try
  End Function

#End Region

#End Region

End Class
End Namespace
