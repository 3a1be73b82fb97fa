' Manages price-list headers in dt_listin_head and the copying of product rows from one list into
' another. ControllaValutaTestataListino checks whether a header with the same attributes and
' currency already exists. CreaListino inserts a header and reads back its new key.
' CalcolaVariazionePrezzo and ArrotondaMetaVersoZero work out a varied and rounded price.
' ControllaCopiaInListinoEsistente checks each source row against the target list's validity
' periods before a copy. Overloads without a connection open one from Login.DBAziendaString, add a
' transaction when they write, and delegate to the overload that takes the connection; errors are
' logged and turned into a message key, -1 or False.
Option Strict Off

Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Data
Imports PWKernel.Setup
Imports FileManager

Partial Public Class FunzioniListini

   ''' <summary>
   ''' Returns "" when the currency is acceptable, otherwise a message key. It looks for other
   ''' headers of the current company that have the same element, consortium, association,
   ''' processing phase, warehouse, special flag and minimum-price flag, and that use this currency.
   ''' </summary>
   Public Function ControllaValutaTestataListino(ByRef DBdata As OdbcConnection, ByVal Valuta As String, ByVal TipoElemento As String, ByVal CategoriaElemento As String, _
                            ByVal CodiceElemento As String, ByVal CodiceAssociazione As String, ByVal CodiceConsorzio As String, ByVal FaseLavorazione As String, ByVal speciale As Boolean, _
                            ByVal kListinoOri As Integer, ByVal Magazzino As String, ByVal PrezzoMinVendita As Boolean) As String
      Try

         ' Valuta & "" turns Nothing into "", so a missing currency and a blank one give the same
         ' answer.
         If ((Valuta & "").Trim = "") Then
            Return "at_vuotovalutalistino"
         End If

         ' Each condition is plain text with its value written inline, which is why every string
         ' value goes through Utility.ValidateString first.
         Dim lWhere As New System.Collections.Specialized.StringCollection
         lWhere.Add("DITTA='" & Utility.ValidateString(Login.Azienda & "") & "'")
         lWhere.Add("TIPOELEMENTO='" & Utility.ValidateString((TipoElemento & "").Trim) & "'")
         lWhere.Add("CATEGORIAELEMENTO='" & Utility.ValidateString((CategoriaElemento & "").Trim) & "'")
         lWhere.Add("CODICEELEMENTO='" & Utility.ValidateString((CodiceElemento & "").Trim) & "'")
         lWhere.Add("CONSORZIO='" & Utility.ValidateString((CodiceConsorzio & "").Trim) & "'")
         lWhere.Add("ASSOCIAZIONE='" & Utility.ValidateString((CodiceAssociazione & "").Trim) & "'")
         lWhere.Add("FASELAVORAZIONE='" & Utility.ValidateString((FaseLavorazione & "").Trim) & "'")
         lWhere.Add("MAGAZZINO='" & Utility.ValidateString((Magazzino & "").Trim) & "'")

         lWhere.Add("SPECIALE=" & Utility.Convert_BooleanToInt(speciale))
         lWhere.Add("PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinVendita))
         ' When an existing list is being checked, its own key is excluded so that it does not
         ' clash with itself; 0 or less means a new list and excludes nothing.
         If kListinoOri > 0 Then
            lWhere.Add("CHIAVE<>" & kListinoOri)
         End If
         ' GetCodeValue is asked for COUNT(*) on dt_listin_head, filtered by this currency on the
         ' VALUTA column plus the conditions above. A positive count rejects the currency only for
         ' non-special lists, so special lists may repeat a currency.
         If Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "COUNT(*)", True, lWhere, "", -1) > 0 AndAlso Not speciale Then
            Return "at_valutalistinononvalida"
         End If
         Return ""
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return "er_controllavalutatestatalistino"
      End Try
   End Function
   ''' <summary>
   ''' Runs the insert in its own connection and transaction. It commits only when a positive key
   ''' comes back; otherwise it rolls back and returns -1.
   ''' </summary>
   Public Function CreaListino(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoElemento As String, ByVal CategoriaElemento As String, _
                                ByVal CodiceElemento As String, ByVal Valuta As String, ByVal CodiceAssociazione As String, ByVal CodiceConsorzio As String, _
                                ByVal FaseLavorazione As String, ByVal speciale As Boolean, ByVal magazzino As String, ByVal PrezzoMinimoVendita As Boolean) As Integer
      Dim DBAzienda As New OdbcConnection
      Dim TransAzienda As OdbcTransaction = Nothing
      Try
         DBAzienda.ConnectionString = Login.DBAziendaString
         DBAzienda.Open()
         TransAzienda = DBAzienda.BeginTransaction
         Dim ChiaveListino As Integer = CreaListino(DBAzienda, TransAzienda, Codice, Descrizione, TipoElemento, CategoriaElemento, CodiceElemento, Valuta, CodiceAssociazione, CodiceConsorzio, FaseLavorazione, speciale, magazzino, PrezzoMinimoVendita)
         ' The inner overload returns -1 on error and 0 when no key could be read back. Both are
         ' turned into an exception so that the half-created header is rolled back.
         If ChiaveListino <= 0 Then
            Throw New Exception("er_CreaListino")
         End If
         TransAzienda.Commit()
         DBAzienda.Close()
         Return ChiaveListino
      Catch ex As Exception
         ' TransAzienda is still Nothing if Open or BeginTransaction failed, so there is nothing
         ' to roll back.
         If TransAzienda IsNot Nothing Then TransAzienda.Rollback()
         Utility.LogRecord(ex, Login.Utente)
         Return -1
      Finally
         If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
      End Try
   End Function
   ''' <summary>
   ''' Inserts one header inside the caller's transaction, tagged with this session in USERINUSE,
   ''' then reads the key back. Returns the key, 0 if none was read, or -1 on failure; committing or
   ''' rolling back is left to the caller.
   ''' </summary>
   Public Function CreaListino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoElemento As String, ByVal CategoriaElemento As String, _
                              ByVal CodiceElemento As String, ByVal Valuta As String, ByVal CodiceAssociazione As String, ByVal CodiceConsorzio As String, _
                              ByVal FaseLavorazione As String, ByVal speciale As Boolean, ByVal magazzino As String, ByVal PrezzoMinimoVendita As Boolean) As Integer
      Try
         ' ODBC matches parameters by position, not by the @ names, so the AddWithValue calls
         ' below must follow the order of the ? placeholders in this statement.
         Dim sSQL As String = "INSERT INTO dt_listin_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICE,DESCRIZIONE,TIPOELEMENTO,CATEGORIAELEMENTO,CODICEELEMENTO,VALUTA,CONSORZIO,ASSOCIAZIONE,FASELAVORAZIONE,SPECIALE,MAGAZZINO,PREZZOMINIMOVENDITA)"
         ' INUSE is written as 0, USERINUSE gets the session id and PRGINUSE is empty; STATO is
         ' also written empty.
         sSQL = sSQL & " VALUES(0,?,'',"
         sSQL = sSQL & "CURRENT_TIMESTAMP,?,?,"
         sSQL = sSQL & "?,'',"

         ' The new key is worked out inside the INSERT as the highest CHIAVE plus one, or 1 when
         ' the table is empty (for example, a highest key of 41 gives 42).
         sSQL = sSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_listin_head AS NEWK),"

         ' The twelve placeholders cover CODICE through PREZZOMINIMOVENDITA, in the order of the
         ' column list.
         sSQL = sSQL & "?,?,?,?,?,?,?,?,?,?,?,?)"

         Dim ODBCCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
         ODBCCmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
         ODBCCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
         ODBCCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
         ODBCCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
         ODBCCmd.Parameters.AddWithValue("@CODICE", Codice & "")
         ODBCCmd.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
         ' Unlike Codice and Descrizione, these arguments are trimmed directly. A Nothing value
         ' therefore raises an exception, which is caught below and gives -1.
         ODBCCmd.Parameters.AddWithValue("@TIPOELEMENTO", TipoElemento.Trim)
         ODBCCmd.Parameters.AddWithValue("@CATEGORIAELEMENTO", CategoriaElemento.Trim)
         ODBCCmd.Parameters.AddWithValue("@CODICEELEMENTO", CodiceElemento.Trim)
         ODBCCmd.Parameters.AddWithValue("@VALUTA", Valuta.Trim)
         ODBCCmd.Parameters.AddWithValue("@CONSORZIO", CodiceConsorzio.Trim)
         ODBCCmd.Parameters.AddWithValue("@ASSOCIAZIONE", CodiceAssociazione.Trim)
         ODBCCmd.Parameters.AddWithValue("@FASELAVORAZIONE", FaseLavorazione.Trim)
         ODBCCmd.Parameters.AddWithValue("@SPECIALE", Utility.Convert_BooleanToInt(speciale))
         ODBCCmd.Parameters.AddWithValue("@MAGAZZINO", magazzino.Trim)
         ODBCCmd.Parameters.AddWithValue("@PREZZOMINIMOVENDITA", Utility.Convert_BooleanToInt(PrezzoMinimoVendita))
         ' Exactly one inserted row is expected; any other count becomes an error.
         Dim numrec As Integer = ODBCCmd.ExecuteNonQuery()
         If numrec <> 1 Then
            Throw New Exception("er_Inserisci")
         End If

         Dim chiave As Integer = 0
         ' The key is found again as the highest CHIAVE carrying this session id. The uncommitted
         ' row is visible because the query runs on the same transaction.
         sSQL = "SELECT MAX(CHIAVE) FROM dt_listin_head WHERE USERINUSE=?"
         ODBCCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
         ODBCCmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
         ' Appending "" turns a DBNull or Nothing result into "", which leaves chiave at 0.
         Dim strChiaveLetta As String = ODBCCmd.ExecuteScalar & ""
         If strChiaveLetta <> "" Then chiave = Integer.Parse(strChiaveLetta)

         Return chiave
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return -1
      End Try
   End Function
   ''' <summary>
   ''' Calcola il prezzo variato dato un prezzo unitario e la variazione prezzo.
   ''' </summary>
   ''' <param name="TipoVariazione">Tipo di variazione (Percentuale o valore).</param>
   ''' <param name="ArrotondamentoPrz">Tipo di arrotondamento sul prezzo (Per difetto o classico).</param>
   ''' <param name="PrezzoUnitario">Prezzo unitario da cui calcolare la variazione.</param>
   ''' <param name="VariazionePrezzo">Valore della variazione</param>
   ''' <returns>Ritorna il prezzo variato</returns>
   Private Function CalcolaVariazionePrezzo(ByVal TipoVariazione As TipoVariazionePrezzo, _
                                            ByVal ArrotondamentoPrz As Arrotondamento, _
                                            ByVal PrezzoUnitario As Decimal, _
                                            ByVal VariazionePrezzo As Decimal, _
                                            ByVal PosizioneDecimaleArrotondamento As Integer) As Decimal
      ' Percentuale adds price/100 × variation: 12.40 with 10 gives 12.40 + 1.24 = 13.64. Valore
      ' adds the variation as it is. Combinations matched by no Case return the price unchanged.
      Try
         Select Case TipoVariazione
            Case TipoVariazionePrezzo.Percentuale
               Select Case ArrotondamentoPrz
                  Case Arrotondamento.Classico
                     ' Classico uses banker's rounding: at 2 decimals, 13.645 becomes 13.64 and
                     ' 13.655 becomes 13.66.
                     PrezzoUnitario = Math.Round(PrezzoUnitario + ((PrezzoUnitario / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                  Case Arrotondamento.PerDifetto
                     ' PerDifetto rounds a midpoint toward zero, so 10.5 at 0 decimals becomes
                     ' 10.
                     PrezzoUnitario = ArrotondaMetaVersoZero(PrezzoUnitario + ((PrezzoUnitario / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento)
               End Select
            Case TipoVariazionePrezzo.Valore
               Select Case ArrotondamentoPrz
                  Case Arrotondamento.Classico
                     ' Example: 10.00 with a variation of -0.255 gives 9.745, which rounds to 9.74
                     ' at 2 decimals.
                     PrezzoUnitario = Math.Round(PrezzoUnitario + VariazionePrezzo, PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                  Case Arrotondamento.PerDifetto
                     ' Same midpoint-toward-zero rounding as the percentage branch, applied to the
                     ' plain sum.
                     PrezzoUnitario = ArrotondaMetaVersoZero(PrezzoUnitario + VariazionePrezzo, PosizioneDecimaleArrotondamento)
               End Select
         End Select
         Return PrezzoUnitario
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         ' Decimal.MinValue marks failure, for example overflow or a decimal count outside the
         ' range Math.Round accepts, so callers must test for it.
         Return Decimal.MinValue
      End Try
   End Function
   ''' <summary>
   ''' Rounds half away from zero first, then detects an exact midpoint and moves it the other way.
   ''' Example at 2 decimals: 2.345 gives 2.35, the distance is 0.005, and twice that equals 0.01,
   ''' so the result is 2.345 - 0.005 = 2.34; -2.345 gives -2.34; 2.346 is not a midpoint and stays
   ''' 2.35.
   ''' </summary>
   Friend Shared Function ArrotondaMetaVersoZero(ByVal Valore As Decimal, ByVal Decimali As Integer) As Decimal
      Dim Arrotondato As Decimal = Math.Round(Valore, Decimali, MidpointRounding.AwayFromZero)
      ' Unita is one unit in the last kept place, 10^-Decimali (scale 2 gives 0.01); Decimali must
      ' fit a Decimal scale.
      Dim Unita As New Decimal(1, 0, 0, False, CByte(Decimali))
      ' The extra Math.Round only aligns the scale, since the mirrored value already has Decimali
      ' places.
      If Math.Abs(Arrotondato - Valore) * 2 = Unita Then Return Math.Round(Valore - (Arrotondato - Valore), Decimali)
      Return Arrotondato
   End Function
   ''' <summary>
   ''' A read-only check, so it opens a connection but no transaction.
   ''' </summary>
   Public Function ControllaCopiaInListinoEsistente(ByVal ChiaveListino As Integer, _
                                                    ByVal Validita As Integer, _
                                                    ByVal ClasseMerceologica As String, _
                                                    ByVal Marca As String, _
                                                    ByVal FamigliaProd As String, _
                                                    ByVal GruppoProd As String, _
                                                    ByVal DescProdotto As String, _
                                                    ByVal CodiciProdotti As String, ByVal ChiaveNuovoListino As Integer) As String
      Dim DBAzienda As New OdbcConnection
      Try
         DBAzienda.ConnectionString = Login.DBAziendaString
         DBAzienda.Open()
         Dim ReturnValue As String = ControllaCopiaInListinoEsistente(DBAzienda, ChiaveListino, Validita, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, ChiaveNuovoListino)
         DBAzienda.Close()
         Return ReturnValue
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return "er_ControllaCopiaInListinoEsistente"
      Finally
         If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
      End Try
   End Function
   ''' <summary>
   ''' Selects the source list's rows from vl_listin_prod that are valid on the given date and match
   ''' the optional filters. Each row is checked with ControllaValidita against the target list, and
   ''' the first conflict returns "at_validitacopialistino". "" means no conflict, or no rows at
   ''' all.
   ''' </summary>
   Public Function ControllaCopiaInListinoEsistente(ByRef DBdata As Odbc.OdbcConnection, _
                                                    ByVal ChiaveListinoOrigine As Integer, _
                                                    ByVal Validita As Integer, _
                                                    ByVal ClasseMerceologica As String, _
                                                    ByVal Marca As String, _
                                                    ByVal FamigliaProd As String, _
                                                    ByVal GruppoProd As String, _
                                                    ByVal DescProdotto As String, _
                                                    ByVal CodiciProdotti As String, ByVal ChiaveNuovoListino As Integer) As String
      Try
         Dim Messaggio As String = ""
         Dim SelCmd As New OdbcCommand("", DBdata)
         ' Rows with a null or empty DITTA are included as well as those of the current company.
         Dim sSQL As String = "SELECT * FROM vl_listin_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVELISTINO=?"
         SelCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
         SelCmd.Parameters.AddWithValue("@CHIAVELISTINO", ChiaveListinoOrigine)
         ' A row is taken only when Validita lies between VALIDITADA and VALIDITAA, both ends
         ' included.
         sSQL = sSQL & " AND VALIDITADA<=?"
         SelCmd.Parameters.AddWithValue("@VALIDITADA", Validita)
         sSQL = sSQL & " AND VALIDITAA>=?"
         SelCmd.Parameters.AddWithValue("@VALIDITAA", Validita)
         ' Blank filters add no condition, so with every filter blank the whole list valid on that
         ' date is checked.
         If (ClasseMerceologica & "").Trim <> "" Then
            sSQL = sSQL & " AND CLASSEMERCEOLOGICA=?"
            SelCmd.Parameters.AddWithValue("@CLASSEMERCEOLOGICA", (ClasseMerceologica & "").Trim)
         End If
         If (Marca & "").Trim <> "" Then
            sSQL = sSQL & " AND MARCA=?"
            SelCmd.Parameters.AddWithValue("@MARCA", (Marca & "").Trim)
         End If
         If (FamigliaProd & "").Trim <> "" Then
            sSQL = sSQL & " AND FAMIGLIA=?"
            SelCmd.Parameters.AddWithValue("@FAMIGLIA", (FamigliaProd & "").Trim)
         End If
         If (GruppoProd & "").Trim <> "" Then
            sSQL = sSQL & " AND GRUPPO=?"
            SelCmd.Parameters.AddWithValue("@GRUPPO", (GruppoProd & "").Trim)
         End If
         If (DescProdotto & "").Trim <> "" Then
            ' The text is wrapped in %, so any description containing it matches.
            sSQL = sSQL & " AND DESCPROD like ?"
            SelCmd.Parameters.AddWithValue("@DESCPROD", "%" & (DescProdotto & "").Trim & "%")
         End If
         ' Takes a comma-separated list with one placeholder per code: "A1,B2" gives IN (?,?).
         ' Codes are not trimmed, so "A1, B2" searches for " B2".
         If (CodiciProdotti & "").Trim <> "" Then
            Dim Codici() As String = CodiciProdotti.Split(","c)
            Dim Segnaposti(Codici.Length - 1) As String
            For i As Integer = 0 To Codici.Length - 1
               Segnaposti(i) = "?"
               SelCmd.Parameters.AddWithValue("@PRODOTTO" & i, Codici(i))
            Next
            sSQL = sSQL & " AND PRODOTTO IN (" & String.Join(",", Segnaposti) & ")"
         End If
         ' The command text is set only now, because the parameters were added while the SQL was
         ' being built.
         SelCmd.CommandText = sSQL
         Dim Cmd As New OdbcDataAdapter(SelCmd)
         Dim PR As New DataTable
         Cmd.Fill(PR)
         For Each riga In PR.Rows
            ' Each source row's product, validity range and unit are checked against the target
            ' list, and the loop stops at the first non-empty message.
            Messaggio = ControllaValidita(DBdata, ChiaveNuovoListino, riga("PRODOTTO"), riga("VALIDITADA"), riga("VALIDITAA"), riga("UNITAMISURA"), 0)
            If (Messaggio & "").Trim <> "" Then
               Return "at_validitacopialistino"
            End If
         Next
         Return ""
      Catch ex As Exception
         Utility.LogRecord(ex, Login.Utente)
         Return "er_ControllaCopiaInListinoEsistente"
      End Try
   End Function

   ''' <summary>
   ''' Runs the copy in one transaction, so either every row is copied or none is.
   ''' </summary>
   Public Function CopiaListinoInListinoEsistente(ByVal ChiaveListinoOrigine As Integer, _
                                                  ByVal Validita As Integer, _
                                                  ByVal ClasseMerceologica As String, _
                                                  ByVal Marca As String, _
                                                  ByVal FamigliaProd As String, _
                                                  ByVal GruppoProd As String, _
                                                  ByVal DescProdotto As String, _
                                                  ByVal ChiaveNuovoListino As Integer, _
                                                  ByVal VariazionePrezzo As Decimal, _
                                                  ByVal TipoVariazionePrezzo As TipoVariazionePrezzo, _
                                                  ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                                                  ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, _
                                                  ByVal TipoVarSconto As TipoVariazioneSconti, _
                                                  ByVal VarProvvigioneAgente As Decimal, ByVal VarProvvigioneCapozona As Decimal, ByVal VarProvvigioneNegozio As Decimal, _
                                                  ByVal TipoVarProvvigioni As TipoVariazioneSconti, _
                                                  ByVal IfCopiaProvvigioniAlternative As Boolean, _
                                                  ByVal CodiciProdotti As String) As Boolean

      Dim DBAzienda As New OdbcConnection
      Dim TransAzienda As OdbcTransaction = Nothing
      Try
         DBAzienda.ConnectionString = Login.DBAziendaString
         DBAzienda.Open()
         TransAzienda = DBAzienda.BeginTransaction
         ' A False result from the overload that takes the connection is turned into an exception,
         ' so the catch rolls back every change.
         If Not CopiaListinoInListinoEsistente(DBAzienda, TransAzienda, ChiaveListinoOrigine, Validita, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, ChiaveNuovoListino, VariazionePrezzo, TipoVariazionePrezzo, Arrotondamento, PosizioneDecimaleArrotondamento, VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, VarProvvigioneAgente, VarProvvigioneCapozona, VarProvvigioneNegozio, TipoVarProvvigioni, IfCopiaProvvigioniAlternative, CodiciProdotti) Then Throw New Exception("er_CopiaListinoInListinoEsistente")
         TransAzienda.Commit()
         DBAzienda.Close()
         Return True
      Catch ex As Exception
         ' TransAzienda is Nothing if the connection could not be opened, and then no rollback is
         ' attempted.
         If TransAzienda IsNot Nothing Then TransAzienda.Rollback()
         Utility.LogRecord(ex, Login.Utente)
         Return False
      Finally
         If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
      End Try
   End Function

End Class
