' Maintains the dt_mancanti shortage table for the current company. It sums shortage quantities
' for a product, inserts shortage rows, deletes them for one order or all at once, and reads
' subcontractor (terzista) shortage data from dt_manter. Each write operation comes as a pair: a
' public overload opens its own connection from Login.DBAziendaString, starts a transaction, calls
' the overload that takes a connection and transaction, and then commits or rolls back. Callers
' can use that second overload directly to join a larger transaction. The read overloads open a
' connection without a transaction. Errors are logged through Utility.LogRecord and turned into
' return values (False, 0, -1, Nothing or NessunMancante) instead of being rethrown, so every
' caller must check the result.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniLogistica

#Region " Mancanti "

  ''' <summary>
  ''' Returns the sum of QUANTITAMANCANTESUORDINE for one product in the logged-in company
  ''' (Login.Azienda), optionally narrowed by commitment warehouse, year and week. Pass a blank or
  ''' Nothing warehouse, or 0 for year or week, to skip that filter. Any error is logged and yields
  ''' 0, so a failure looks the same to the caller as having no shortage.
  ''' </summary>
  Public Function CalcolaTotQuantitaMancanteProdotto(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal CodiceProdotto As String, _
                                                     ByVal FiltraMagazzinoImpegno As String, _
                                                     ByVal FiltraAnno As Integer, _
                                                     ByVal FiltraSettimana As Integer) As Decimal
    Try
      Dim strSQL As String = "SELECT SUM(QUANTITAMANCANTESUORDINE) AS QUANTITAMANCANTE FROM dt_mancanti"
      strSQL &= " WHERE DITTA='" & Login.Azienda & "'"
      strSQL &= " AND CODICEPRODOTTO=?"
      ' Appending "" turns Nothing into an empty string, so a missing warehouse just drops the
      ' filter instead of raising an error.
      If (FiltraMagazzinoImpegno & "").Trim <> "" Then
        strSQL &= " AND MAGAZZINOIMPEGNO=?"
      End If
      ' A year or week of 0 means "no filter". For example, Anno=2 and Settimana=0 filter on the
      ' year only.
      If FiltraAnno <> 0 Then
        strSQL &= " AND ANNO=" & FiltraAnno
      End If
      If FiltraSettimana <> 0 Then
        strSQL &= " AND SETTIMANA=" & FiltraSettimana
      End If
      Dim iCommand As OdbcCommand = Nothing
      ' The command is enlisted only when a transaction is supplied, because ADO.NET commands on a
      ' connection with a pending local transaction must carry that transaction.
      If (DBdataTran IsNot Nothing) Then
        iCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
      Else
        iCommand = New OdbcCommand(strSQL, DBdata)
      End If
      ' ODBC parameters bind by position to the "?" placeholders, so they must be added in the
      ' same order as their placeholders appear in the text: product code first, then the
      ' warehouse.
      iCommand.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
      ' This repeats the condition used when building the text, so that a parameter is added
      ' exactly when its placeholder exists. Changing one condition without the other causes a
      ' parameter count mismatch.
      If (FiltraMagazzinoImpegno & "").Trim <> "" Then
        iCommand.Parameters.AddWithValue("MAGAZZINOIMPEGNO", FiltraMagazzinoImpegno)
      End If
      ' SUM over zero matching rows returns DBNull rather than 0, which the check below turns into
      ' 0.
      Dim retVal As Object = iCommand.ExecuteScalar
      Dim tmpDec As Decimal = 0
      If retVal IsNot Nothing AndAlso retVal IsNot DBNull.Value Then
        tmpDec = Decimal.Parse(retVal)
      End If
      Return tmpDec
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Inserts one shortage row in its own transaction and reports success as a Boolean. It commits
  ''' only when the worker overload returns a key greater than 0; otherwise it throws so that the
  ''' catch block rolls everything back.
  ''' </summary>
  Public Function InserisciMancante(ByVal CodiceProdotto As String, _
                                    ByVal DescrizioneProdotto As String, _
                                    ByVal LineaImpegno As String, _
                                    ByVal ChiaveImpegno As Integer, _
                                    ByVal TipoImpegno As TipoComponenteImpegno, _
                                    ByVal ChiaveRigaOrdineImpegno As Integer, _
                                    ByVal ChiaveOrdineImpegno As String, _
                                    ByVal TipoOrdineImpegno As TelnoVan.TelnoVan.TipoOrdine, _
                                    ByVal NumeroOrdineImpegno As String, _
                                    ByVal DataOrdineImpegno As Integer, _
                                    ByVal MagazzinoImpegno As String, _
                                    ByVal TipoApprovvigionamento As FunzioniProdotti.TipologiaApprovigionamentoProdotto, _
                                    ByVal LineaApprovvigionamento As String, _
                                    ByVal UM As String, _
                                    ByVal GiacenzaMagImpegno As Decimal, _
                                    ByVal QuantitaImpegnataOrdine As Decimal, _
                                    ByVal QuantitaMancanteSuOrdine As Decimal, _
                                    ByVal QuantitaMancanteSettimana As Decimal, _
                                    ByVal Anno As Integer, _
                                    ByVal Settimana As Integer, _
                                    ByVal DataImpegno As Integer, _
                                    ByVal CodiceCommessa As String, _
                                    ByVal CodArtFabb As String, _
                                    ByVal DataPrimoApprovv As Integer, _
                                    ByVal FornitoreApprovv As String, _
                                    ByVal QtaApprovv As Decimal) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      Dim Esito As Integer = InserisciMancante(DBdata, DBdataTran, _
                                               CodiceProdotto, DescrizioneProdotto, LineaImpegno, ChiaveImpegno, TipoImpegno, ChiaveRigaOrdineImpegno, ChiaveOrdineImpegno, TipoOrdineImpegno, NumeroOrdineImpegno, DataOrdineImpegno, MagazzinoImpegno, TipoApprovvigionamento, LineaApprovvigionamento, _
                                               UM, GiacenzaMagImpegno, QuantitaImpegnataOrdine, QuantitaMancanteSuOrdine, QuantitaMancanteSettimana, Anno, Settimana, DataImpegno, CodiceCommessa, CodArtFabb, DataPrimoApprovv, FornitoreApprovv, QtaApprovv)
      ' The worker returns -1 on any error and 0 when it cannot read back the new key, so both
      ' cases count as failure here.
      If Esito <= 0 Then Throw New Exception("er_InserisciMancante")
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      ' DBdataTran is still Nothing if opening the connection or BeginTransaction failed, so there
      ' is nothing to roll back in that case.
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, "CalcoloMancanti")
      Console.WriteLine(ex.Message)
      Return False
    Finally
      ' Closes the connection on the error paths; on success it was already closed before
      ' returning.
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Builds and runs a single INSERT into dt_mancanti inside the caller's connection and
  ''' transaction, then returns the CHIAVE just assigned. It returns -1 on any error, including a
  ''' non-numeric ChiaveOrdineImpegno. The row is stamped with the current session, user,
  ''' application and company from Login, and STATO is left empty.
  ''' </summary>
  Public Function InserisciMancante(ByRef DBdata As OdbcConnection, _
                                    ByRef DBdataTran As OdbcTransaction, _
                                    ByVal CodiceProdotto As String, _
                                    ByVal DescrizioneProdotto As String, _
                                    ByVal LineaImpegno As String, _
                                    ByVal ChiaveImpegno As Integer, _
                                    ByVal TipoImpegno As TipoComponenteImpegno, _
                                    ByVal ChiaveRigaOrdineImpegno As Integer, _
                                    ByVal ChiaveOrdineImpegno As String, _
                                    ByVal TipoOrdineImpegno As TelnoVan.TelnoVan.TipoOrdine, _
                                    ByVal NumeroOrdineImpegno As String, _
                                    ByVal DataOrdineImpegno As Integer, _
                                    ByVal MagazzinoImpegno As String, _
                                    ByVal TipoApprovvigionamento As FunzioniProdotti.TipologiaApprovigionamentoProdotto, _
                                    ByVal LineaApprovvigionamento As String, _
                                    ByVal UM As String, _
                                    ByVal GiacenzaMagImpegno As Decimal, _
                                    ByVal QuantitaImpegnataOrdine As Decimal, _
                                    ByVal QuantitaMancanteSuOrdine As Decimal, _
                                    ByVal QuantitaMancanteSettimana As Decimal, _
                                    ByVal Anno As Integer, _
                                    ByVal Settimana As Integer, _
                                    ByVal DataImpegno As Integer, _
                                    ByVal CodiceCommessa As String, _
                                    ByVal CodArtFabb As String, _
                                    ByVal DataPrimoApprovv As Integer, _
                                    ByVal FornitoreApprovv As String, _
                                    ByVal QtaApprovv As Decimal) As Integer

    Try
      Dim myString As String = "INSERT INTO dt_mancanti (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
      myString &= "CODICEPRODOTTO,DESCRIZIONEPRODOTTO,LINEAIMPEGNO,CHIAVEIMPEGNO,TIPOIMPEGNO,CHIAVERIGAORDINEIMPEGNO,CHIAVEORDINEIMPEGNO,"
      myString &= "TIPOORDINEIMPEGNO,NUMEROORDINEIMPEGNO,DATAORDINEIMPEGNO,MAGAZZINOIMPEGNO,TIPOLINEAAPPROVVIGIONAMENTO,LINEAAPPROVVIGIONAMENTO,"
      myString &= "UM,GIACENZAMAGIMPEGNO,QUANTITAIMPEGNATAORDINE,QUANTITAMANCANTESUORDINE,QUANTITAMANCANTESETTIMANA,ANNO,SETTIMANA,DATAIMPEGNO,CODICECOMMESSA,CODARTFABB,"
      myString &= "DATAPRIMOAPPROVV,FORNITOREAPPR,QTAAPPROVV)"
      ' USERINUSE is filled with Login.SessionID. The read-back query at the end relies on this
      ' value to find the row that was just inserted.
      myString &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & _
             Login.Azienda & "','',"
      ' The new key is the table-wide maximum plus one, computed inside the INSERT itself.
      ' COALESCE makes it 1 when the table is empty. For example, if the current maximum is 41,
      ' the new row gets 42.
      myString &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_mancanti AS NEWK),"
      myString &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= "'" & Utility.ValidateString(DescrizioneProdotto, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= "'" & Utility.ValidateString(LineaImpegno, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= ChiaveImpegno & ","
      ' Maps the commitment type to its stored letter: Distinta becomes 'I' and Imballo becomes
      ' 'M'. RiempiStrutturaMancanteTerzista applies the reverse mapping.
      Select Case TipoImpegno
        Case TipoComponenteImpegno.Distinta
          myString &= "'I',"
        Case TipoComponenteImpegno.Imballo
          myString &= "'M',"
      End Select
      myString &= ChiaveRigaOrdineImpegno & ","
      ' ChiaveOrdineImpegno arrives as a string but is stored as a number. A non-numeric value
      ' throws here and the method returns -1.
      myString &= Integer.Parse(ChiaveOrdineImpegno) & ","
      ' Maps the order type to its stored letter: P production, T subcontractor, A purchase, V
      ' sales. Nessuno is stored as an empty string, which reads back as Nessuno through the Case
      ' Else branch when a row is loaded.
      Select Case TipoOrdineImpegno
        Case TelnoVan.TelnoVan.TipoOrdine.Produzione
          myString &= "'P',"
        Case TelnoVan.TelnoVan.TipoOrdine.Terzista
          myString &= "'T',"
        Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisti
          myString &= "'A',"
        Case TelnoVan.TelnoVan.TipoOrdine.OrdineVendite
          myString &= "'V',"
        Case TelnoVan.TelnoVan.TipoOrdine.Nessuno
          myString &= "'',"
      End Select
      myString &= "'" & Utility.ValidateString(NumeroOrdineImpegno, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= DataOrdineImpegno & ","
      myString &= "'" & Utility.ValidateString(MagazzinoImpegno, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      ' Maps the procurement type: Acquisto becomes 'A', ProduzioneEsterna 'T' and
      ' ProduzioneInterna 'P', reusing the same letters as the order types.
      Select Case TipoApprovvigionamento
        Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto
          myString &= "'A',"
        Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna
          myString &= "'T',"
        Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna
          myString &= "'P',"
      End Select
      myString &= "'" & Utility.ValidateString(LineaApprovvigionamento, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= "'" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      ' Quantities are rounded to 6 decimals, and any comma is replaced with a dot so the SQL
      ' literal is valid under cultures that use a decimal comma. For example, 1.2345678 becomes
      ' "1,234568" in an Italian culture, which is then written as 1.234568.
      myString &= Math.Round(GiacenzaMagImpegno, 6).ToString.Replace(",", ".") & ","
      myString &= Math.Round(QuantitaImpegnataOrdine, 6).ToString.Replace(",", ".") & ","
      myString &= Math.Round(QuantitaMancanteSuOrdine, 6).ToString.Replace(",", ".") & ","
      myString &= Math.Round(QuantitaMancanteSettimana, 6).ToString.Replace(",", ".") & ","
      myString &= Anno & ","
      myString &= Settimana & ","
      myString &= DataImpegno & ","
      myString &= "'" & Utility.ValidateString(CodiceCommessa, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= "'" & Utility.ValidateString(CodArtFabb, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= DataPrimoApprovv & ","
      myString &= "'" & Utility.ValidateString(FornitoreApprovv, TelnoVan.TelnoVan.MatchType.SQL) & "',"
      myString &= Math.Round(QtaApprovv, 6).ToString.Replace(",", ".") & ")"
      Dim cmdInsert As New OdbcCommand(myString, DBdata, DBdataTran)
      ' Anything other than exactly one inserted row is treated as an error and reported as -1.
      If cmdInsert.ExecuteNonQuery <> 1 Then
        Throw New Exception("er_InserisciMancanteOrdine_Dati")
      End If
      Dim Chiave As Integer = 0
      ' Reads back the highest CHIAVE written under this session ID, which is taken as the key of
      ' the row inserted above.
      myString = "SELECT MAX(CHIAVE) FROM dt_mancanti WHERE USERINUSE = '" & Login.SessionID & "'"
      cmdInsert = New OdbcCommand(myString, DBdata, DBdataTran)
      ' Appending "" turns a Nothing or DBNull result into an empty string, which leaves Chiave at
      ' 0.
      Dim NuovoNumero As String = cmdInsert.ExecuteScalar & ""
      If NuovoNumero <> "" Then
        Chiave = Integer.Parse(NuovoNumero)
      End If
      Return Chiave
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Deletes every shortage row for one order line in its own transaction. It returns True on
  ''' commit, and False after a rollback.
  ''' </summary>
  Public Function EliminaListaMancantiOrdine(ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                             ByVal ChiaveRigaOrdine As Integer, _
                                             ByVal ChiaveOrdine As Integer) As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not EliminaListaMancantiOrdine(DBdata, DBdataTran, TipoOrdine, ChiaveRigaOrdine, ChiaveOrdine) Then Throw New Exception("er_EliminaListaMancantiOrdine")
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
  ''' Deletes the dt_mancanti rows that match an order line and its order within the caller's
  ''' transaction. The conditions are passed to Utility.DeleteRecord as a list.
  ''' </summary>
  Public Function EliminaListaMancantiOrdine(ByRef DBdata As OdbcConnection, _
                                             ByRef DBdataTran As OdbcTransaction, _
                                             ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                             ByVal ChiaveRigaOrdine As Integer, _
                                             ByVal ChiaveOrdine As Integer) As Boolean
    Try
      Dim wCondizioni As New StringCollection
      ' For Nessuno, no order-type condition is added, so rows with that row key and order key are
      ' deleted whatever their TIPOORDINEIMPEGNO is.
      Select Case TipoOrdine
        Case TelnoVan.TelnoVan.TipoOrdine.Produzione
          wCondizioni.Add("TIPOORDINEIMPEGNO='P'")
        Case TelnoVan.TelnoVan.TipoOrdine.Terzista
          wCondizioni.Add("TIPOORDINEIMPEGNO='T'")
        Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisti
          wCondizioni.Add("TIPOORDINEIMPEGNO='A'")
        Case TelnoVan.TelnoVan.TipoOrdine.OrdineVendite
          wCondizioni.Add("TIPOORDINEIMPEGNO='V'")
      End Select
      wCondizioni.Add("CHIAVERIGAORDINEIMPEGNO=" & ChiaveRigaOrdine)
      wCondizioni.Add("CHIAVEORDINEIMPEGNO=" & ChiaveOrdine)
      ' Only a negative result counts as failure. Deleting zero rows still returns True.
      If Utility.DeleteRecord(DBdata, DBdataTran, "dt_mancanti", wCondizioni, True) < 0 Then
        Throw New Exception("er_EliminaListaMancantiOrdine")
      Else
        Return True
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Removes every row of dt_mancanti in a dedicated transaction and returns False after a rollback
  ''' on error.
  ''' </summary>
  Public Function SvuotaTabellaMancanti() As Boolean
    Dim DBdata As New OdbcConnection
    Dim DBdataTran As OdbcTransaction = Nothing

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      DBdataTran = DBdata.BeginTransaction
      If Not SvuotaTabellaMancanti(DBdata, DBdataTran) Then Throw New Exception("er_SvuotaTabellaMancanti")
      DBdataTran.Commit()
      DBdata.Close()
      Return True
    Catch ex As Exception
      If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
      Utility.LogRecord(ex, "CalcoloMancanti")
      Console.WriteLine(ex.Message)
      Return False
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Empties dt_mancanti within the caller's transaction. No DITTA condition is applied, so the
  ''' rows of all companies are deleted.
  ''' </summary>
  Public Function SvuotaTabellaMancanti(ByRef DBdata As OdbcConnection, _
                                        ByRef DBdataTran As OdbcTransaction) As Boolean
    Try
      Dim strSQL As String = "DELETE FROM dt_mancanti"
      Dim myCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
      ' The affected-row count is not checked. Any successful execution, even one that deletes
      ' nothing, returns True.
      Dim esito As Integer = myCommand.ExecuteNonQuery
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "CalcoloMancanti")
      Console.WriteLine(ex.Message)
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Copies the row at the enumerator's current position into a new MancanteTer, so the caller must
  ''' already have called MoveNext successfully. The row must contain every column read here,
  ''' including PRIORITA and the QTA*ORD* columns. Any missing column or failed conversion is logged
  ''' and returns Nothing.
  ''' </summary>
  Private Function RiempiStrutturaMancanteTerzista(ByVal RigheDati As IEnumerator(Of DataRow)) As MancanteTer
    Try
      Dim iMancante As New MancanteTer
      iMancante.Chiave = RigheDati.Current("CHIAVE")
      iMancante.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
      iMancante.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEPRODOTTO")
      iMancante.LineaImpegno = RigheDati.Current("LINEAIMPEGNO")
      iMancante.ChiaveImpegno = RigheDati.Current("CHIAVEIMPEGNO")
      ' Reverses the 'I' and 'M' codes written by InserisciMancante. For any other value,
      ' TipoImpegno keeps its default.
      Select Case RigheDati.Current("TIPOIMPEGNO")
        Case "I"
          iMancante.TipoImpegno = TipoComponenteImpegno.Distinta
        Case "M"
          iMancante.TipoImpegno = TipoComponenteImpegno.Imballo
      End Select
      iMancante.ChiaveRigaOrdineImpegno = RigheDati.Current("CHIAVERIGAORDINEIMPEGNO")
      iMancante.ChiaveOrdineImpegno = RigheDati.Current("CHIAVEORDINEIMPEGNO")
      ' An empty code or any unknown letter maps to Nessuno.
      Select Case RigheDati.Current("TIPOORDINEIMPEGNO")
        Case "P"
          iMancante.TipoOrdineImpegno2 = TelnoVan.TelnoVan.TipoOrdine.Produzione
        Case "T"
          iMancante.TipoOrdineImpegno2 = TelnoVan.TelnoVan.TipoOrdine.Terzista
        Case "A"
          iMancante.TipoOrdineImpegno2 = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisti
        Case "V"
          iMancante.TipoOrdineImpegno2 = TelnoVan.TelnoVan.TipoOrdine.OrdineVendite
        Case Else
          iMancante.TipoOrdineImpegno2 = TelnoVan.TelnoVan.TipoOrdine.Nessuno
      End Select
      iMancante.NumeroOrdineImpegno = RigheDati.Current("NUMEROORDINEIMPEGNO")
      iMancante.DataOrdineImpegno = RigheDati.Current("DATAORDINEIMPEGNO")
      iMancante.Anno = RigheDati.Current("ANNO")
      iMancante.Settimana = RigheDati.Current("SETTIMANA")
      iMancante.DataImpegno = RigheDati.Current("DATAIMPEGNO")
      iMancante.MagazzinoImpegno = RigheDati.Current("MAGAZZINOIMPEGNO")
      iMancante.UM = RigheDati.Current("UM")
      iMancante.GiacenzaMagImpegno = RigheDati.Current("GIACENZAMAGIMPEGNO")
      iMancante.QuantitaImpegnataOrdine = RigheDati.Current("QUANTITAIMPEGNATAORDINE")
      iMancante.QuantitaMancanteSuOrdine = RigheDati.Current("QUANTITAMANCANTESUORDINE")
      iMancante.QuantitaMancanteSettimana = RigheDati.Current("QUANTITAMANCANTESETTIMANA")
      ' The procurement-type code is copied as stored, unlike the two fields above, which are
      ' mapped back to enum values.
      iMancante.TipoLineaApprovvigionamento = RigheDati.Current("TIPOLINEAAPPROVVIGIONAMENTO")
      iMancante.LineaApprovvigionamento = RigheDati.Current("LINEAAPPROVVIGIONAMENTO")
      iMancante.Priorita = RigheDati.Current("PRIORITA")
      iMancante.QtaInOrdTer = RigheDati.Current("QTAINORDTER")
      iMancante.QtaManConOrd = RigheDati.Current("QTAMANCONORD")
      iMancante.QtaManSetConOrd = RigheDati.Current("QTAMANSETCONORD")
      iMancante.CodArtFabb = RigheDati.Current("CODARTFABB")
      Return iMancante
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens a dedicated connection without a transaction and classifies the subcontractor shortages
  ''' of an order line. Any error is reported as NessunMancante.
  ''' </summary>
  Public Function RecuperaPresenzaMancantiTer(ByVal ChiaveRigaOrdine As Integer, _
                                              ByVal ChiaveOrdine As Integer) As PresenzaMancanti
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim wRit As PresenzaMancanti = RecuperaPresenzaMancantiTer(DBdata, Nothing, _
                                                                 ChiaveRigaOrdine, ChiaveOrdine)
      DBdata.Close()
      Return wRit
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return PresenzaMancanti.NessunMancante
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Same lookup on an existing connection, passing Nothing as the transaction.
  ''' </summary>
  Public Function RecuperaPresenzaMancantiTer(ByRef DBdata As OdbcConnection, _
                                              ByVal ChiaveRigaOrdine As Integer, _
                                              ByVal ChiaveOrdine As Integer) As PresenzaMancanti
    Try
      Return RecuperaPresenzaMancantiTer(DBdata, Nothing, _
                                   ChiaveRigaOrdine, ChiaveOrdine)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return PresenzaMancanti.NessunMancante
    End Try
  End Function

  ''' <summary>
  ''' Sums the order and week shortage quantities in dt_manter for one subcontractor ('T') order
  ''' line of the current company, and classifies the result. An order shortage takes precedence
  ''' over a week shortage.
  ''' </summary>
  Public Function RecuperaPresenzaMancantiTer(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByVal ChiaveRigaOrdine As Integer, _
                                              ByVal ChiaveOrdine As Integer) As PresenzaMancanti
    Try
      Dim strSQL As String = "SELECT SUM(QUANTITAMANCANTESUORDINE) AS QUANTITAMANCANTESUORDINE,SUM(QUANTITAMANCANTESETTIMANA) AS QUANTITAMANCANTESETTIMANA FROM dt_manter"

      strSQL &= " WHERE DITTA='" & Login.Azienda & "'"
      strSQL &= " AND TIPOORDINEIMPEGNO='T'"
      strSQL &= " AND CHIAVERIGAORDINEIMPEGNO=" & ChiaveRigaOrdine
      strSQL &= " AND CHIAVEORDINEIMPEGNO=" & ChiaveOrdine
      ' Because every grouping column is fixed by the WHERE clause, the query returns at most one
      ' row, so the loop below reads a single pair of sums at most.
      strSQL &= " GROUP BY TIPOORDINEIMPEGNO,CHIAVERIGAORDINEIMPEGNO,CHIAVEORDINEIMPEGNO"

      Dim myCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
      Dim ODBCAdapter As New OdbcDataAdapter(myCommand)
      Dim RecordSetDoc As New DataTable
      ODBCAdapter.Fill(RecordSetDoc)
      Dim RigheDati As IEnumerator(Of DataRow) = CType(RecordSetDoc.Rows.GetEnumerator, IEnumerator(Of DataRow))
      Dim QtaManOrd As Decimal = 0
      Dim QtaManSett As Decimal = 0
      ' With no matching rows, both totals stay at 0 and the result is NessunMancante.
      While RigheDati.MoveNext
        QtaManOrd = RigheDati.Current("QUANTITAMANCANTESUORDINE")
        QtaManSett = RigheDati.Current("QUANTITAMANCANTESETTIMANA")
      End While
      ' Examples: order sum 3 with week sum 0 gives MancantiSuOrdine; order sum 0 with week sum 5
      ' gives MancantiSuSettimana; 0 and 0 give NessunMancante.
      If QtaManOrd > 0 Then
        Return PresenzaMancanti.MancantiSuOrdine
      ElseIf QtaManSett > 0 Then
        Return PresenzaMancanti.MancantiSuSettimana
      Else
        Return PresenzaMancanti.NessunMancante
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return PresenzaMancanti.NessunMancante
    End Try
  End Function

  ''' <summary>
  ''' Opens a dedicated connection without a transaction and returns the subcontractor shortage list
  ''' for an order line. It returns Nothing on error, so callers must check for Nothing before using
  ''' the list.
  ''' </summary>
  Public Function RecuperaListaMancantiTerOrdine(ByVal ChiaveRigaOrdine As Integer, _
                                                 ByVal ChiaveOrdine As Integer) As ArrayList
    Dim DBdata As New OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim wRit As ArrayList = RecuperaListaMancantiTerOrdine(DBdata, Nothing, _
                                                        ChiaveRigaOrdine, ChiaveOrdine)
      DBdata.Close()
      Return wRit
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try
  End Function

  ''' <summary>
  ''' Same lookup on an existing connection. It delegates with a Nothing transaction and, like the
  ''' other overload, returns Nothing on error.
  ''' </summary>
  Public Function RecuperaListaMancantiTerOrdine(ByRef DBdata As OdbcConnection, _
                                                 ByVal ChiaveRigaOrdine As Integer, _
                                                 ByVal ChiaveOrdine As Integer) As ArrayList
    Try
      Return RecuperaListaMancantiTerOrdine(DBdata, Nothing, _
                                         ChiaveRigaOrdine, ChiaveOrdine)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

#End Region

End Class
