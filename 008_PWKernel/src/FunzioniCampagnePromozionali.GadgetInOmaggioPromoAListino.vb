' Manages free-item rows in dt_promo_dett_omag: insert, delete, cancel, restore and read. It also
' checks tier quantities in dt_promo_dett and applies a campaign detail's price and discounts to a
' price-list tier. Most operations come as a pair. A public overload opens its own ODBC connection
' and transaction, calls the overload that takes a connection and transaction, commits on success,
' and otherwise rolls back and logs. The inner overloads log errors and return -1, False or
' Nothing instead of throwing. Each outer wrapper turns that failure value back into an exception
' so its Catch reaches the rollback. Reads load rows through Utility.GetIEnumerator and map each
' current row with RiempiStrutturaGadgetInOmaggioDettaglioCampagna.
Imports System.Data.Odbc

Partial Public Class FunzioniCampagnePromozionali


#Region "DettaglioCampagnaPromozionale"

  ''' <summary>
  ''' Returns the new CHIAVE after committing, or -1 after a rollback. For example, if the inner
  ''' overload returns -1, the check below throws, the Catch rolls back and logs, and the final
  ''' Return gives -1.
  ''' </summary>
  Public Function InserisciGadgetInOmaggioDettaglioCampagna(ByVal ChiaveCampagna As Integer, ByVal ChiaveDettaglio As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal) As Integer
    Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBAzienda.Open()
      DBdataTran = DBAzienda.BeginTransaction()

      Dim Chiave As Integer = InserisciGadgetInOmaggioDettaglioCampagna(DBAzienda, DBdataTran, ChiaveCampagna, ChiaveDettaglio, CodiceProdotto, Quantita)
      ' The inner overload returns -1 instead of throwing, so this converts that value into an
      ' exception, letting the Catch roll back the open transaction.
      If Chiave <= 0 Then Throw New Exception("er_InserisciGadgetInOmaggioDettaglioCampagna")

      DBdataTran.Commit()
      ' The Finally block closes the connection again only when it is not already closed, so
      ' closing here first is harmless.
      DBAzienda.Close()
      Return Chiave
    Catch ex As Exception
      ' DBdataTran is still Nothing when Open or BeginTransaction failed, and then there is
      ' nothing to roll back.
      If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
    End Try

    Return -1
  End Function

  ''' <summary>
  ''' Runs inside the caller's connection and transaction and never commits or rolls back itself; on
  ''' any failure it logs and returns -1, and the caller decides whether to roll back.
  ''' </summary>
  Public Function InserisciGadgetInOmaggioDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal ChiaveDettaglio As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal) As Integer
    Try
      ' Stays at 1 when the table has no rows, because MAX then yields NULL and the parse below is
      ' skipped.
      Dim IntCodice As Integer = 1

      Dim SQLStr As String = "SELECT MAX(CHIAVE) FROM dt_promo_dett_omag"
      Dim DbCmd As New OdbcCommand(SQLStr, DBdata, DBdataTran)
      ' Concatenating with "" turns a DBNull result into an empty string, so an empty table keeps
      ' the key at 1. If the current maximum is 41, the string is "41" and the new key is 42.
      Dim strMaxChiave As String = CStr(DbCmd.ExecuteScalar & "")
      If If(strMaxChiave, "").Trim <> "" Then IntCodice = Integer.Parse(strMaxChiave) + 1

      ' INUSE 0 with an empty user and program inserts the row unlocked. STATO '' is the value the
      ' restore path sets, unlike the 'A' written by the cancel path.
      SQLStr = "INSERT INTO dt_promo_dett_omag (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
      SQLStr &= "CHIAVE,CHIAVECAMPAGNA,CHIAVEDETTAGLIO,CODICEPRODOTTO,QUANTITA)"
      SQLStr &= " VALUES(0,'','',"
      ' The timestamp comes from the database server. User and program are positional ODBC
      ' placeholders, bound in the order the parameters are added below.
      SQLStr &= "CURRENT_TIMESTAMP,?,?,"
      ' The company and the product code are embedded as quoted literals after
      ' Utility.ValidateString; a Nothing product code becomes an empty string.
      SQLStr &= "'" & Utility.ValidateString(Login.Azienda) & "','',"
      SQLStr &= IntCodice & ","
      SQLStr &= ChiaveCampagna & ","
      SQLStr &= ChiaveDettaglio & ","
      SQLStr &= "'" & Utility.ValidateString(If(CodiceProdotto, "")) & "',"
      ' The quantity is rounded to four decimals, and a comma decimal separator is swapped for a
      ' dot so the SQL literal stays valid. For example, 1.23456 becomes 1.2346, printed as
      ' "1,2346" under an Italian culture and sent as 1.2346.
      SQLStr &= Math.Round(Quantita, 4).ToString.Replace(",", ".") & ")"

      DbCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
      ' ODBC binds "?" markers by position, not by name, so PWUTENTE must be added before
      ' PWPROGRAMMA to match the column order. Appending "" turns a Nothing value into an empty
      ' string.
      DbCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
      DbCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
      ' Exactly one inserted row counts as success. Any other count is logged and yields -1, and
      ' the caller's transaction is left for the caller to roll back.
      If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciGadgetInOmaggioDettaglioCampagna_Dati")

      Return IntCodice
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
    Return -1
  End Function

  ''' <summary>
  ''' Same wrapper pattern as the insert: it commits only when the inner delete reports success, and
  ''' otherwise rolls back and returns False.
  ''' </summary>
  Public Function EliminaGadgetInOmaggioDettaglioCampagna(ByVal Chiave As Integer) As Boolean
    Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBAzienda.Open()
      DBdataTran = DBAzienda.BeginTransaction()

      If Not EliminaGadgetInOmaggioDettaglioCampagna(DBAzienda, DBdataTran, Chiave) Then Throw New Exception("er_EliminaGadgetInOmaggioDettaglioCampagna")

      DBdataTran.Commit()
      DBAzienda.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
    Finally
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Deletes the row whose CHIAVE matches through Utility.DeleteRecord. Success requires exactly
  ''' one affected row, so a key that does not exist (zero rows) is reported as failure.
  ''' </summary>
  Public Function EliminaGadgetInOmaggioDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
    Try
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_promo_dett_omag", New Specialized.StringCollection From {"CHIAVE=" & Chiave}, True) <> 1 Then Throw New Exception("er_EliminaGadgetInOmaggioDettaglioCampagna")
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Wrapper for the cancel operation; it commits only when the inner overload returns True.
  ''' </summary>
  Public Function AnnullaGadgetInOmaggioDettaglioCampagna(ByVal Chiave As Integer) As Boolean
    Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBAzienda.Open()
      DBdataTran = DBAzienda.BeginTransaction()

      If Not AnnullaGadgetInOmaggioDettaglioCampagna(DBAzienda, DBdataTran, Chiave) Then Throw New Exception("er_AnnullaGadgetInOmaggioDettaglioCampagna")

      DBdataTran.Commit()
      DBAzienda.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
    Finally
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Sets STATO to 'A' on the matching row instead of deleting it, so the row remains and can be
  ''' restored later. Exactly one updated row is required.
  ''' </summary>
  Public Function AnnullaGadgetInOmaggioDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
    Try
      If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_dett_omag", "A", "STATO", New Specialized.StringCollection From {"CHIAVE=" & Chiave}) <> 1 Then Throw New Exception("er_AnnullaGadgetInOmaggioDettaglioCampagna")
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Wrapper for the restore operation. The restore itself runs in the overload taking a connection
  ''' and transaction, which RipristinaScaglioneDettaglioCampagna also calls for each free item.
  ''' </summary>
  Public Function RipristinaGadgetInOmaggioDettaglioCampagna(ByVal Chiave As Integer) As Boolean
    Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
    Dim DBdataTran As OdbcTransaction = Nothing
    Try
      DBAzienda.Open()
      DBdataTran = DBAzienda.BeginTransaction()

      If Not RipristinaGadgetInOmaggioDettaglioCampagna(DBAzienda, DBdataTran, Chiave) Then Throw New Exception("er_RipristinaGadgetInOmaggioDettaglioCampagna")

      DBdataTran.Commit()
      DBAzienda.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
    Finally
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
    End Try
    Return False
  End Function

#End Region

#Region "GadgetInOmaggioDettaglioCampagna"

  ''' <summary>
  ''' Reads RigheDati.Current, so the caller must already have advanced the enumerator with a
  ''' successful MoveNext. If any column cannot be converted, the error is logged and Nothing is
  ''' returned instead of an object.
  ''' </summary>
  Private Function RiempiStrutturaGadgetInOmaggioDettaglioCampagna(ByRef RigheDati As IEnumerator(Of DataRow)) As GadgetInOmaggioDettaglioCampagna
    Try
      Dim TMPDatiRitornati As New GadgetInOmaggioDettaglioCampagna With {
        .Inuse = CBool(RigheDati.Current("INUSE")),
        .UserInuse = CStr(RigheDati.Current("USERINUSE")),
        .PrgInuse = CStr(RigheDati.Current("PRGINUSE")),
        .Chiave = CInt(RigheDati.Current("CHIAVE")),
        .ChiaveCampagna = CInt(RigheDati.Current("CHIAVECAMPAGNA")),
        .ChiaveDettaglio = CInt(RigheDati.Current("CHIAVEDETTAGLIO")),
        .CodiceProdotto = CStr(RigheDati.Current("CODICEPRODOTTO")),
        .Quantita = CDec(RigheDati.Current("QUANTITA"))
      }
      Return TMPDatiRitornati

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Opens its own connection without a transaction and passes a Nothing transaction to the reading
  ''' overload.
  ''' </summary>
  Public Function RecuperaGadgetInOmagggio(ByVal Chiave As Integer) As GadgetInOmaggioDettaglioCampagna
    Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
    Try
      DBAzienda.Open()
      Dim DBdataTran As OdbcTransaction = Nothing
      Dim Aliq As GadgetInOmaggioDettaglioCampagna = RecuperaGadgetInOmagggio(DBAzienda, DBdataTran, Chiave)
      DBAzienda.Close()

      Return Aliq
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' Lets a caller reuse an open connection without a transaction.
  ''' </summary>
  Public Function RecuperaGadgetInOmagggio(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As GadgetInOmaggioDettaglioCampagna
    Try
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaGadgetInOmagggio(DBdata, DBdataTran, Chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' When no row matches, this returns a new object with default fields (Chiave 0), not Nothing.
  ''' Nothing signals a failed query or mapping error, so callers should test Chiave as well as
  ''' Nothing.
  ''' </summary>
  Public Function RecuperaGadgetInOmagggio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As GadgetInOmaggioDettaglioCampagna
    Try
      Dim SQLStr As String = "SELECT * FROM dt_promo_dett_omag WHERE CHIAVE=" & Chiave
      Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLStr, Nothing)
      If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLStr)

      Dim TMPDatiRitornati As New GadgetInOmaggioDettaglioCampagna

      ' If several rows matched, only the last mapped one would be kept; each iteration overwrites
      ' the result.
      While RigheDati.MoveNext
        TMPDatiRitornati = RiempiStrutturaGadgetInOmaggioDettaglioCampagna(RigheDati)
      End While

      Return TMPDatiRitornati
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' Returns every free-item row whose CHIAVEDETTAGLIO equals the given key, using a connection
  ''' opened and closed here, or Nothing on error.
  ''' </summary>
  Public Function RecuperaGadgetInOmaggioDettaglioCampagna(ByVal ChiaveDettaglio As Integer) As ArrayList
    Dim PWStarGest As New OdbcConnection(Login.DBAziendaString)
    Try
      PWStarGest.Open()
      Dim DBdataTran As OdbcTransaction = Nothing
      Dim tmpGadgetInOmaggioDettaglioCampagna As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(PWStarGest, DBdataTran, ChiaveDettaglio)
      PWStarGest.Close()
      Return tmpGadgetInOmaggioDettaglioCampagna
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If PWStarGest.State <> ConnectionState.Closed Then PWStarGest.Close()
    End Try
    Return Nothing
  End Function

  Public Function RecuperaGadgetInOmaggioDettaglioCampagna(ByRef DBdata As OdbcConnection, ByVal ChiaveDettaglio As Integer) As ArrayList
    Try
      Dim DBdataTran As OdbcTransaction = Nothing
      Return RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, ChiaveDettaglio)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns an empty ArrayList when no rows match and Nothing only on failure. An element can
  ''' itself be Nothing if mapping that row failed.
  ''' </summary>
  Public Function RecuperaGadgetInOmaggioDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer) As ArrayList
    Try
      Dim SQLStr As String = "SELECT * FROM dt_promo_dett_omag WHERE CHIAVEDETTAGLIO=" & ChiaveDettaglio
      ' Sorting by CHIAVE returns rows in insertion order, because new keys are always the
      ' previous maximum plus one.
      SQLStr &= " ORDER BY CHIAVE"
      Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLStr, Nothing)
      If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLStr)

      Dim ListaRitornata As New ArrayList

      While RigheDati.MoveNext
        ListaRitornata.Add(RiempiStrutturaGadgetInOmaggioDettaglioCampagna(RigheDati))
      End While

      Return ListaRitornata
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
    Return Nothing
  End Function

#End Region

#Region "Sconti"

  ''' <summary>
  ''' Restores the tier row in dt_promo_dett (STATO back to '') and then restores each free item
  ''' whose CHIAVEDETTAGLIO equals Chiave, all in the caller's transaction. The first failure stops
  ''' the loop and returns False without rolling back; if the list lookup returns Nothing, For Each
  ''' throws and the result is also False. Errors are logged under "PWNET" rather than the current
  ''' user.
  ''' </summary>
  Public Function RipristinaScaglioneDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
    Try
      If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_dett", "", "STATO", New Specialized.StringCollection From {"CHIAVE=" & Chiave}) <> 1 Then Throw New Exception("er_RipristinaScaglioneDettaglioCampagna")

      Dim ListaAziende As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Chiave)
      For Each Aliq As GadgetInOmaggioDettaglioCampagna In ListaAziende
        If Not RipristinaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Aliq.Chiave) Then Throw New Exception("er_RipristinaGadgetInOmaggioDettaglioCampagna")
      Next

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "PWNET")
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Opens its own connection without a transaction. It returns False on any error, so a connection
  ''' failure looks the same as a quantity conflict.
  ''' </summary>
  Public Function ControllaQuantitaScaglioneDettaglioCampagna(ByVal ChiaveDettaglio As Integer,
                                                              ByVal QuantitaScaglione As Decimal,
                                                              Optional ByVal ChiaveScaglione As Integer = 0) _
                                                              As Boolean
    Dim PWStarGest As New OdbcConnection(Login.DBAziendaString)
    Try
      PWStarGest.Open()
      Dim Ritorno As Boolean = ControllaQuantitaScaglioneDettaglioCampagna(PWStarGest, ChiaveDettaglio,
                                                                           QuantitaScaglione, ChiaveScaglione)
      PWStarGest.Close()
      Return Ritorno
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If PWStarGest.State <> ConnectionState.Closed Then PWStarGest.Close()
    End Try
  End Function

  ''' <summary>
  ''' Controllo che il nuovo scaglione sia coerente (più grande) del precedente: paragono le quantità
  ''' </summary>
  Public Function ControllaQuantitaScaglioneDettaglioCampagna(ByRef DBdata As OdbcConnection,
                                                              ByVal ChiaveDettaglio As Integer,
                                                              ByVal QuantitaScaglione As Decimal,
                                                              Optional ByVal ChiaveScaglione As Integer = 0) _
                                                              As Boolean
    Try
      Dim Ritorno As Boolean

      ' With ChiaveScaglione set, loads that tier's own row to get its NumeroScaglione and group
      ' key. Otherwise it loads the row keyed by ChiaveDettaglio. Either way, the group compared
      ' below is that row's ChiaveDettaglio field.
      Dim DettaglioCampagna As DettaglioCampagna = RecuperaDettaglioCampagna(DBdata, If(ChiaveScaglione > 0,
                                                                                       ChiaveScaglione, ChiaveDettaglio))
      If DettaglioCampagna.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioCampagna")

      Dim SqlStr As String = "SELECT COUNT(*) FROM dt_promo_dett" &
                             " WHERE CHIAVEDETTAGLIO=" & DettaglioCampagna.ChiaveDettaglio
      ' When editing an existing tier, itself is excluded. A conflict is a lower-numbered tier
      ' with quantity at or above the new one, or a higher-numbered tier at or below it. With
      ' tiers 1:10, 2:20, 3:30, editing tier 2 to 25 counts 0 (valid); editing it to 35 counts
      ' tier 3 (invalid).
      If ChiaveScaglione <> 0 Then
        SqlStr &= " AND CHIAVE<>" & ChiaveScaglione
        SqlStr &= " AND ((NUMEROSCAGLIONE < " & DettaglioCampagna.NumeroScaglione & " AND " & _
                  "QUANTITASCAGLIONE >= " & QuantitaScaglione.ToString.Replace(",", ".") & ")"
        SqlStr &= " OR (NUMEROSCAGLIONE > " & DettaglioCampagna.NumeroScaglione & " AND " & _
                  "QUANTITASCAGLIONE <= " & QuantitaScaglione.ToString.Replace(",", ".") & "))"
      Else
        ' A new tier must exceed every existing tier in the group. If the largest existing
        ' quantity is 30, a new 30 counts one row and is rejected.
        SqlStr &= " AND QUANTITASCAGLIONE >= " & QuantitaScaglione.ToString.Replace(",", ".")
      End If

      ' Runs outside any transaction and is true only when the count of conflicting rows is zero.
      Ritorno = (New OdbcCommand(SqlStr, DBdata).ExecuteScalar = 0)

      Return Ritorno
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Builds a new tier from the given one: price and nine discounts are merged with the campaign
  ''' detail, then the net price is computed. The result's Prezzo keeps the original list price
  ''' while ValoreFinaleReale holds the promotional net value. Other fields keep their defaults, and
  ''' Nothing is returned on error.
  ''' </summary>
  Public Function ApplicaPromoAListino(ByVal DettaglioCampagna As DettaglioCampagna,
                                       ByVal DettaglioScaglione As FunzioniListini.ListinoDettagliato) As FunzioniListini.ListinoDettagliato
    Try
      Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
      Dim DettaglioScaglionePromo As New FunzioniListini.ListinoDettagliato With {.Prezzo = DettaglioScaglione.Prezzo}

      Dim Prezzo As Decimal = DettaglioScaglione.Prezzo
      Dim Sconto1 As Decimal = DettaglioScaglione.Sconto1
      Dim Sconto2 As Decimal = DettaglioScaglione.Sconto2
      Dim Sconto3 As Decimal = DettaglioScaglione.Sconto3
      Dim Sconto4 As Decimal = DettaglioScaglione.Sconto4
      Dim Sconto5 As Decimal = DettaglioScaglione.Sconto5
      Dim Sconto6 As Decimal = DettaglioScaglione.Sconto6
      Dim Sconto7 As Decimal = DettaglioScaglione.Sconto7
      Dim Sconto8 As Decimal = DettaglioScaglione.Sconto8
      Dim Sconto9 As Decimal = DettaglioScaglione.Sconto9

      ' Aggiungi adds the campaign unit price (10 + 2 gives 12) and Sostituisci replaces it. Any
      ' other action leaves the list price unchanged.
      Select Case DettaglioCampagna.AzionePrezzo
        Case AzionePerPrezzoDettaglioCampagna.Aggiungi
          Prezzo += DettaglioCampagna.PrezzoUnitario
        Case AzionePerPrezzoDettaglioCampagna.Sostituisci
          Prezzo = DettaglioCampagna.PrezzoUnitario
      End Select

      Select Case DettaglioCampagna.AzioneSconti
        ' Finds the first zero slot in the list discounts and lays the campaign discounts in from
        ' there, dropping any that would pass slot 9. List 10,5,0 with campaign 3,2 gives
        ' 10,5,3,2. Because += is used, a later nonzero list slot is summed: list 10,0,4 with
        ' campaign 3,2 gives 10,3,6. If all nine list slots are nonzero, nothing changes.
        Case AzionePerPrezzoDettaglioCampagna.Aggiungi
          If Sconto1 = 0 Then
            Sconto1 += DettaglioCampagna.Sconto1
            Sconto2 += DettaglioCampagna.Sconto2
            Sconto3 += DettaglioCampagna.Sconto3
            Sconto4 += DettaglioCampagna.Sconto4
            Sconto5 += DettaglioCampagna.Sconto5
            Sconto6 += DettaglioCampagna.Sconto6
            Sconto7 += DettaglioCampagna.Sconto7
            Sconto8 += DettaglioCampagna.Sconto8
            Sconto9 += DettaglioCampagna.Sconto9
          ElseIf Sconto2 = 0 Then
            Sconto2 += DettaglioCampagna.Sconto1
            Sconto3 += DettaglioCampagna.Sconto2
            Sconto4 += DettaglioCampagna.Sconto3
            Sconto5 += DettaglioCampagna.Sconto4
            Sconto6 += DettaglioCampagna.Sconto5
            Sconto7 += DettaglioCampagna.Sconto6
            Sconto8 += DettaglioCampagna.Sconto7
            Sconto9 += DettaglioCampagna.Sconto8
          ElseIf Sconto3 = 0 Then
            Sconto3 += DettaglioCampagna.Sconto1
            Sconto4 += DettaglioCampagna.Sconto2
            Sconto5 += DettaglioCampagna.Sconto3
            Sconto6 += DettaglioCampagna.Sconto4
            Sconto7 += DettaglioCampagna.Sconto5
            Sconto8 += DettaglioCampagna.Sconto6
            Sconto9 += DettaglioCampagna.Sconto7
          ElseIf Sconto4 = 0 Then
            Sconto4 += DettaglioCampagna.Sconto1
            Sconto5 += DettaglioCampagna.Sconto2
            Sconto6 += DettaglioCampagna.Sconto3
            Sconto7 += DettaglioCampagna.Sconto4
            Sconto8 += DettaglioCampagna.Sconto5
            Sconto9 += DettaglioCampagna.Sconto6
          ElseIf Sconto5 = 0 Then
            Sconto5 += DettaglioCampagna.Sconto1
            Sconto6 += DettaglioCampagna.Sconto2
            Sconto7 += DettaglioCampagna.Sconto3
            Sconto8 += DettaglioCampagna.Sconto4
            Sconto9 += DettaglioCampagna.Sconto5
          ElseIf Sconto6 = 0 Then
            Sconto6 += DettaglioCampagna.Sconto1
            Sconto7 += DettaglioCampagna.Sconto2
            Sconto8 += DettaglioCampagna.Sconto3
            Sconto9 += DettaglioCampagna.Sconto4
          ElseIf Sconto7 = 0 Then
            Sconto7 += DettaglioCampagna.Sconto1
            Sconto8 += DettaglioCampagna.Sconto2
            Sconto9 += DettaglioCampagna.Sconto3
          ElseIf Sconto8 = 0 Then
            Sconto8 += DettaglioCampagna.Sconto1
            Sconto9 += DettaglioCampagna.Sconto2
          ElseIf Sconto9 = 0 Then
            Sconto9 += DettaglioCampagna.Sconto1
          End If
        ' Overwrites all nine slots, so any list discount where the campaign has 0 is cleared.
        Case AzionePerPrezzoDettaglioCampagna.Sostituisci
          Sconto1 = DettaglioCampagna.Sconto1
          Sconto2 = DettaglioCampagna.Sconto2
          Sconto3 = DettaglioCampagna.Sconto3
          Sconto4 = DettaglioCampagna.Sconto4
          Sconto5 = DettaglioCampagna.Sconto5
          Sconto6 = DettaglioCampagna.Sconto6
          Sconto7 = DettaglioCampagna.Sconto7
          Sconto8 = DettaglioCampagna.Sconto8
          Sconto9 = DettaglioCampagna.Sconto9
        ' Overwrites only the slots where the campaign value is nonzero. List 10,5 with campaign
        ' 0,8 gives 10,8.
        Case AzionePerPrezzoDettaglioCampagna.SostituisciPosizione
          If DettaglioCampagna.Sconto1 <> 0 Then Sconto1 = DettaglioCampagna.Sconto1
          If DettaglioCampagna.Sconto2 <> 0 Then Sconto2 = DettaglioCampagna.Sconto2
          If DettaglioCampagna.Sconto3 <> 0 Then Sconto3 = DettaglioCampagna.Sconto3
          If DettaglioCampagna.Sconto4 <> 0 Then Sconto4 = DettaglioCampagna.Sconto4
          If DettaglioCampagna.Sconto5 <> 0 Then Sconto5 = DettaglioCampagna.Sconto5
          If DettaglioCampagna.Sconto6 <> 0 Then Sconto6 = DettaglioCampagna.Sconto6
          If DettaglioCampagna.Sconto7 <> 0 Then Sconto7 = DettaglioCampagna.Sconto7
          If DettaglioCampagna.Sconto8 <> 0 Then Sconto8 = DettaglioCampagna.Sconto8
          If DettaglioCampagna.Sconto9 <> 0 Then Sconto9 = DettaglioCampagna.Sconto9
      End Select

      ' The net price comes from FunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine, applied to
      ' the merged price and all nine merged discounts.
      Prezzo = FunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4,
                                                                     Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, False)

      DettaglioScaglionePromo.ValoreFinaleReale = Prezzo
      DettaglioScaglionePromo.Sconto1 = Sconto1
      DettaglioScaglionePromo.Sconto2 = Sconto2
      DettaglioScaglionePromo.Sconto3 = Sconto3
      DettaglioScaglionePromo.Sconto4 = Sconto4
      DettaglioScaglionePromo.Sconto5 = Sconto5
      DettaglioScaglionePromo.Sconto6 = Sconto6
      DettaglioScaglionePromo.Sconto7 = Sconto7
      DettaglioScaglionePromo.Sconto8 = Sconto8
      DettaglioScaglionePromo.Sconto9 = Sconto9

      Return DettaglioScaglionePromo
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

End Class
