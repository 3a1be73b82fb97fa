' Builds job-cost data from warehouse 01 movements, filtered by a caller-given comma-separated
' list of causal codes and an optional date range held as integers. One method empties
' cyvinor_tm_comm_remaga and writes one row per accepted movement. The other writes nothing: it
' fills collections owned by the caller with movement rows keyed by date and key, plus invoiced
' order rows grouped by invoice month. Both catch any exception, log it with the current user and
' return False, keeping whatever was already done. Five small private helpers each pick one of two
' table names from a Boolean flag.
Partial Public Class FunzioniCommessa

   ''' <summary>
   ''' Rebuilds cyvinor_tm_comm_remaga from warehouse 01 movements of the current company or of no
   ''' company. Movements with no job are taken as they are. Those with a job are taken only for PC,
   ''' PP, PM, CM, CS and AM. Errors are logged and give False.
   ''' </summary>
   Public Function CYVINOR_CalcCosti_CostiMaga(ByRef DBdata As Odbc.OdbcConnection, ByVal CausaliAccettate As String, ByVal dataInizio As Integer, ByVal dataFine As Integer) As Boolean
      Try

         ' fUtility finds movements derived from a given one, and fProdotti loads products.
         ' HashProdotti caches each loaded product by code, so a product is read at most once per
         ' run.
         Dim fUtility As New FunzioniMagazzino(Me.Login)
         Dim fProdotti As New FunzioniProdotti(Me.Login)
         Dim HashProdotti As New Hashtable
         ' The table is emptied first and outside any transaction. If a later read or insert
         ' fails, the method returns False with the table empty or only partly refilled.
         Dim Comando As String = "delete from cyvinor_tm_comm_remaga"
         Dim CmdSql As New Odbc.OdbcCommand(Comando, DBdata)

         CmdSql.ExecuteNonQuery()

         Dim ElencoCausali As String() = CausaliAccettate.ToString.Split(","c)
         ' ODBC placeholders are positional. DITTA must therefore be added first and the causals
         ' after it in split order, whatever names AddWithValue is given.
         Comando = "SELECT * FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND (CODICECOMMESSA = '' " &
                      "OR (CODICECOMMESSA <> '' AND CAUSALE = 'PC') " &
                      "OR (CODICECOMMESSA <> '' AND CAUSALE = 'PP') " &
                      "OR (CODICECOMMESSA <> '' AND CAUSALE = 'PM') " &
                      "OR (CODICECOMMESSA <> '' AND CAUSALE = 'CM')" &
                      "OR (CODICECOMMESSA <> '' AND CAUSALE = 'CS')" &
                      "OR (CODICECOMMESSA <> '' AND CAUSALE = 'AM')" &
                   ") " &
                   " AND MAGAZZINO ='01'"
         Comando += " AND CAUSALE IN (" & String.Join(",", Enumerable.Repeat("?", ElencoCausali.Length)) & ")"
         ' The date bounds are appended as literal integers, and a value of zero or less leaves
         ' that side open. Ordering by DATA makes the inserts follow movement date.
         If dataFine > 0 Then Comando = Comando & " AND DATA <=" & dataFine
         If dataInizio > 0 Then Comando = Comando & " AND DATA >=" & dataInizio
         Comando += " ORDER BY DATA"
         CmdSql = New Odbc.OdbcCommand(Comando, DBdata)
         CmdSql.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
         For Each Causale As String In ElencoCausali
            CmdSql.Parameters.AddWithValue("CAUSALE", Causale)
         Next
         Dim Adapter As New Odbc.OdbcDataAdapter(CmdSql)
         Dim DatiMagazzino As New DataTable
         Adapter.Fill(DatiMagazzino)
         Dim Riga As DataRow
         Dim EstratteContoMinus As ArrayList

         For Each Riga In DatiMagazzino.Rows
            Dim Scrivi As Boolean = True

            'Se ottengo le fatture d'acquisto devo solo scartare quelle acquisite senza ordine
            If Riga("CAUSALE") = "PC" AndAlso Riga("CODICECOMMESSA") <> "" Then
               EstratteContoMinus = fUtility.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, Riga("CHIAVE"))
               For Each Causaline As FunzioniMagazzino.MovimentoMagazzino In EstratteContoMinus
                  If Causaline.Causale = "01" AndAlso Causaline.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.DaAcquistoNonEvaso Then
                     Scrivi = False
                  End If
               Next
            End If

            If Scrivi Then
               Dim Prodotto As FunzioniProdotti.Prodotto = Nothing
               'Se il prodotto è già in cache uso quello
               If HashProdotti.ContainsKey(Riga("PRODOTTO")) Then
                  Prodotto = HashProdotti(Riga("PRODOTTO"))
               Else
                  Prodotto = fProdotti.PrelevaProdotto(DBdata, Riga("PRODOTTO"), False, False)
                  ' A product that comes back with a blank code is treated as not found. The
                  ' thrown exception is caught below, so the method returns False, and rows
                  ' already inserted stay in the table.
                  If Trim(Prodotto.Codice) = "" Then
                     Throw New Exception("er_ObjProd_" & Riga("PRODOTTO"))
                  End If
                  HashProdotti.Add(Riga("PRODOTTO"), Prodotto)
               End If
               ' Non-empty commercial code, brand and dimensions are joined with "-" and the
               ' trailing dash is cut. For example, "AB1", "" and "10x20" build "AB1-10x20-",
               ' which becomes "AB1-10x20". If all three are empty, the result is "".
               Dim Caratteristiche As String = ""
               If Prodotto.CodiceCommerciale <> "" Then Caratteristiche = Caratteristiche & Prodotto.CodiceCommerciale & "-"
               If Prodotto.Marca <> "" Then Caratteristiche = Caratteristiche & Prodotto.Marca & "-"
               If Prodotto.Dimensioni <> "" Then Caratteristiche = Caratteristiche & Prodotto.Dimensioni & "-"
               If Caratteristiche.EndsWith("-") Then Caratteristiche = Caratteristiche.Substring(0, Caratteristiche.Length - 1)

               ' The PRODOTTO column gets the movement's product code. When the row points to a
               ' job row detail (key not 0), it gets that detail's full code instead.
               Dim DescProdotto As String = Riga("PRODOTTO")
               If Riga("CHIAVEDETTAGLIORIGACOMMESSA") <> 0 Then
                  DescProdotto = RecuperaDettaglioRigaCommessa(DBdata, Riga("CHIAVEDETTAGLIORIGACOMMESSA")).CodiceCompleto
               End If

               Dim Quantita As Decimal = Riga("QUANTITA")
               Dim Prezzo As Decimal = Riga("PREZZO")
               ' Example: quantity 3 at price 2.50 gives 7.50, and a "-" sign turns it into -7.50,
               ' stored as VALORECONSEGNO.
               Dim Totale As Decimal = Decimal.Multiply(Quantita, Prezzo)
               If Riga("SEGNO") = "-" Then Totale = Decimal.Negate(Totale)

               'I movimenti vengono salvati senza committ e rollback. Bisogna eliminarli in caso di errore
               Comando = "INSERT INTO cyvinor_tm_comm_remaga (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,CODICESPESA,DATAMOVIMENTO,SEGNO,COMMESSA,PRODOTTO,DESCRIZIONE,CARATTERISTICHE,QUANTITA,PREZZO,VALORECONSEGNO,CAUSALE) VALUES "
               ' The ? values are bound in this order: session, company, cost item, date, sign,
               ' product, causal. That order must match the AddWithValue calls below.
               Comando += "(0,?,'','','',?,"
               Comando = Comando & "?,?,?,'',"
               ' Description and characteristics are passed through Utility.ValidateString before
               ' being inlined. Numbers are inlined with any comma turned into a dot, so a culture
               ' printing 7,5 still sends 7.5.
               Comando = Comando & "?,'" & Utility.ValidateString(Prodotto.Descrizione, TelnoVan.TelnoVan.MatchType.Percentuale) & "','" & Utility.ValidateString(Caratteristiche, TelnoVan.TelnoVan.MatchType.Percentuale) & "'," & Quantita.ToString.Replace(",", ".") & "," & Prezzo.ToString.Replace(",", ".") & "," & Totale.ToString.Replace(",", ".") & ",?)"

               CmdSql = New Odbc.OdbcCommand(Comando, DBdata)
               CmdSql.Parameters.AddWithValue("USERINUSE", Me.Login.SessionID & "")
               CmdSql.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
               CmdSql.Parameters.AddWithValue("CODICESPESA", Riga("VOCEDICOSTO") & "")
               CmdSql.Parameters.AddWithValue("DATAMOVIMENTO", Riga("DATA"))
               CmdSql.Parameters.AddWithValue("SEGNO", Riga("SEGNO") & "")
               CmdSql.Parameters.AddWithValue("PRODOTTO", DescProdotto & "")
               CmdSql.Parameters.AddWithValue("CAUSALE", Riga("CAUSALE") & "")
               CmdSql.ExecuteNonQuery()
            End If
         Next

         ' True is reached only after every fetched row has been processed.
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Me.Login.Utente)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Loads movements for the accepted causals plus "01" and drops those derived from a PI
   ''' movement. It also drops CS movements whose year differs from their origin's. Each remaining
   ''' movement is added to HashDati under "date-CHIAVE", with the same key appended to Elenco,
   ''' which is then sorted. It next gathers invoiced rows for product 0000000018 of orders that
   ''' have zero-priced movements, grouping them in HashVociDiSpesa by invoice month and adding
   ''' their order numbers to ElencoOrdiniTotali. The collections are added to, never cleared.
   ''' </summary>
   Public Function CYVINOR_CalcCosti_CostiMovMaga(ByRef DBdata As Odbc.OdbcConnection, ByVal CausaliAccettate As String, ByVal dataInizio As Integer, ByVal dataFine As Integer, ByVal VisualizzaAZero As Boolean, ByRef HashDati As Hashtable, ByRef Elenco As ArrayList, ByRef HashVociDiSpesa As Hashtable, ByRef ElencoOrdiniTotali As String) As Boolean
      Try

         Dim fUtility As New FunzioniMagazzino(Me.Login)
         Dim HashCausali As New Dictionary(Of String, String)
         Dim HashProdotti As New Dictionary(Of String, String)
         Dim ElencoCausali As String() = CausaliAccettate.ToString.Split(","c)

         Dim Comando As String = "SELECT * FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND "
         ' Causal "01" is always included, on top of the caller's list.
         Comando = Comando & " CAUSALE IN (" & String.Join(",", Enumerable.Repeat("?", ElencoCausali.Length)) & ",'01')  AND MAGAZZINO ='01' "
         If dataInizio > 0 Then Comando = Comando & " AND DATA>=" & dataInizio
         If dataFine > 0 Then Comando = Comando & " AND DATA<=" & dataFine

         ' When VisualizzaAZero is False, only movements with PREZZO = 0 are read. When it is
         ' True, every price is read.
         If VisualizzaAZero Then
         Else
            Comando += " AND PREZZO =0  "
         End If

         Comando += " ORDER BY SEGNO,DATA "

         Dim CmdSql As New Odbc.OdbcCommand(Comando, DBdata)
         CmdSql.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
         For Each Causale As String In ElencoCausali
            CmdSql.Parameters.AddWithValue("CAUSALE", Causale)
         Next
         Dim Adapter As New Odbc.OdbcDataAdapter(CmdSql)
         Dim DatiMagazzino As New DataTable
         Adapter.Fill(DatiMagazzino)
         Dim TotRighe As Integer = DatiMagazzino.Rows.Count

         Dim iEnumerator As IEnumerator(Of DataRow) = DatiMagazzino.Rows.GetEnumerator()
         Dim strElencoFatture As String = ""

         Do While iEnumerator.MoveNext

            ' Only for zero-priced movements carrying an order number other than "" or "0". These
            ' count rows of product 0000000018 priced above zero in the purchase order rows (type
            ' A) or third-party order rows (type C). If any exist, the movement key is appended to
            ' strElencoFatture.
            If Not VisualizzaAZero Then
               If iEnumerator.Current("NUMEROORDINE") <> "" AndAlso iEnumerator.Current("NUMEROORDINE") <> "0" AndAlso iEnumerator.Current("PREZZO") = 0 Then
               If iEnumerator.Current("TIPOORDINE") = "A" Then
                  Comando = "SELECT COUNT(*) FROM dt_ordacq_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICEPRODOTTO='0000000018' AND NUMEROORDINE=? AND PREZZO>0 " &
                         " AND TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio & "')"
               ElseIf iEnumerator.Current("TIPOORDINE") = "C" Then
                  Comando = "SELECT COUNT(*) FROM dt_ordter_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICEPRODOTTO='0000000018' AND NUMEROORDINE=? AND PREZZO>0 " &
                         " AND TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio & "')"
               End If
               CmdSql = New Odbc.OdbcCommand(Comando, DBdata)
               CmdSql.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
               CmdSql.Parameters.AddWithValue("NUMEROORDINE", iEnumerator.Current("NUMEROORDINE") & "")
               Dim TotOrdini As Integer = CmdSql.ExecuteScalar
               If TotOrdini > 0 Then
                  strElencoFatture = strElencoFatture & iEnumerator.Current("CHIAVE") & ","
               End If
            End If
            End If

            Dim DatiDescrProdotto As String = ""
            ' A detail key of "0" means the movement's own product is used. Otherwise
            ' ProdottoDaUsare is handed to EsplodiCodiceComponente with the detail key.
            Dim ChiaveDettaglioRagaCommessa As String = iEnumerator.Current("CHIAVEDETTAGLIORIGACOMMESSA") & ""
            Dim ProdottoDaUsare As String = ""
            If ChiaveDettaglioRagaCommessa = "0" Then
               ProdottoDaUsare = iEnumerator.Current("PRODOTTO")
            Else
               EsplodiCodiceComponente(DBdata, ChiaveDettaglioRagaCommessa, ProdottoDaUsare)
            End If
            ' The description always comes from an_prod for the movement's own product, cached per
            ' code.
            If HashProdotti.TryGetValue(iEnumerator.Current("PRODOTTO"), DatiDescrProdotto) = False Then
               DatiDescrProdotto = Utility.GetCodeValue(DBdata, "an_prod", iEnumerator.Current("PRODOTTO"), "CODICE", "DESCRIZIONE", ReturnString:=True)
               HashProdotti.Add(iEnumerator.Current("PRODOTTO"), DatiDescrProdotto)

            End If
            Dim PassoImporto As Integer = 0
            Dim bScrivi As Boolean = True

            ' The DDT date is used when it is non-zero, otherwise the movement date. This value
            ' prefixes the key, so sorting the keys orders them by that date.
            If iEnumerator.Current("DATADDT") <> 0 Then
               PassoImporto = iEnumerator.Current("DATADDT")
            Else
               PassoImporto = iEnumerator.Current("DATA")
            End If
            ' An origin key of "0" means the movement has no origin and is kept. For CS, the first
            ' four digits of DATA are compared as years. For example, 20231231 against an origin
            ' dated 20240102 gives 2023 ≠ 2024, so the row is dropped.
            If iEnumerator.Current("CHIAVEMOVIMENTOORIGINE") & "" <> "0" Then
               Dim Movimento As FunzioniMagazzino.MovimentoMagazzino = fUtility.RecuperaMovimentoMagazzino(DBdata, iEnumerator.Current("CHIAVEMOVIMENTOORIGINE"))
               If Movimento.Causale = "PI" Then
                  bScrivi = False

               ElseIf iEnumerator.Current("CAUSALE") = "CS" Then
                  Dim AnnodiCarico As Integer = Integer.Parse(iEnumerator.Current("DATA").ToString.Substring(0, 4))
                  Dim AnnodiScarico As Integer = Integer.Parse(Movimento.Data.ToString.Substring(0, 4))
                  If AnnodiCarico <> AnnodiScarico Then
                     bScrivi = False
                  End If
               End If
            End If

            If bScrivi Then
               Elenco.Add(PassoImporto & "-" & iEnumerator.Current("CHIAVE"))
               ' Fields are read by position, so the order must stay: sign, job, product, product
               ' description, causal description, quantity, price, date, order number, PC/01 flag,
               ' job again. The first job field is filled only for CC, PC, CM, PM and AM, while
               ' the last one is always filled.
               Dim ar As New ArrayList
               ar.Add(iEnumerator.Current("SEGNO"))
               If iEnumerator.Current("CAUSALE") = "CC" OrElse iEnumerator.Current("CAUSALE") = "PC" OrElse
                  iEnumerator.Current("CAUSALE") = "CM" OrElse iEnumerator.Current("CAUSALE") = "PM" OrElse
                  iEnumerator.Current("CAUSALE") = "AM" Then
                  ar.Add(iEnumerator.Current("CODICECOMMESSA"))
               Else
                  ar.Add("")
               End If
               ar.Add(ProdottoDaUsare)
               ar.Add(DatiDescrProdotto)
               If iEnumerator.Current("CAUSALE") & "" <> "" Then
                  Dim DatiDescrCausale As String = ""
                  If HashCausali.TryGetValue(iEnumerator.Current("CAUSALE"), DatiDescrCausale) = False Then
                     DatiDescrCausale = Utility.GetCodeValue(DBdata, "an_causalimaga", iEnumerator.Current("CAUSALE"), "CODICE", "DESCRIZIONE", ReturnString:=True)
                     HashCausali.Add(iEnumerator.Current("CAUSALE"), DatiDescrCausale)
                  End If
                  ar.Add(DatiDescrCausale)
               Else
                  ar.Add("")
               End If
               ar.Add(iEnumerator.Current("QUANTITA"))
               ar.Add(iEnumerator.Current("PREZZO"))
               ar.Add(PassoImporto)
               ar.Add(iEnumerator.Current("NUMEROORDINE"))

               If iEnumerator.Current("CAUSALE") = "PC" OrElse iEnumerator.Current("CAUSALE") = "01" Then
                  ar.Add(True)
               Else
                  ar.Add(False)
               End If
               ar.Add(iEnumerator.Current("CODICECOMMESSA"))
               ' Hashtable.Add throws on a duplicate key, which makes the whole method return
               ' False.
               HashDati.Add(PassoImporto & "-" & iEnumerator.Current("CHIAVE"), ar)
            End If
         Loop

         ' The keys are sorted as strings. With 8-digit dates this gives date order, but keys with
         ' the same date compare CHIAVE as text, so "20240105-10" sorts before "20240105-9".
         Elenco.Sort()

         ' Lists each distinct order behind the zero-priced movements that carry an order number.
         ' Here the date bounds apply whenever they are non-zero, so negative values also filter.
         Comando = "SELECT DISTINCT TIPOORDINE,NUMEROORDINE,DATAORDINE FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND"
         Comando = Comando & " CAUSALE IN (" & String.Join(",", Enumerable.Repeat("?", ElencoCausali.Length)) & ",'01')  AND MAGAZZINO ='01' "
         If dataInizio <> 0 Then Comando = Comando & " AND DATA>=" & dataInizio
         If dataFine <> 0 Then Comando = Comando & " AND DATA<=" & dataFine
         Comando = Comando & " AND PREZZO =0 AND NUMEROORDINE<>''"
         Comando += " ORDER BY DATAORDINE,NUMEROORDINE "
         CmdSql = New Odbc.OdbcCommand(Comando, DBdata)
         CmdSql.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
         For Each Causale As String In ElencoCausali
            CmdSql.Parameters.AddWithValue("CAUSALE", Causale)
         Next
         Dim AdapterFat As New Odbc.OdbcDataAdapter(CmdSql)
         Dim DatiFatt As New DataTable
         AdapterFat.Fill(DatiFatt)

         iEnumerator = DatiFatt.Rows.GetEnumerator()

         Do While iEnumerator.MoveNext

            If iEnumerator.Current("TIPOORDINE") = "A" Then
               ' Only rows of product 0000000018 with a positive invoiced value are fetched, from
               ' the table chosen by order type as above.
               Comando = "SELECT * FROM dt_ordacq_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICEPRODOTTO='0000000018' AND NUMEROORDINE=? AND VALOREFATTURATO>0" &
                      " AND TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio & "')"
            ElseIf iEnumerator.Current("TIPOORDINE") = "C" Then
               Comando = "SELECT * FROM dt_ordter_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICEPRODOTTO='0000000018' AND NUMEROORDINE=? AND VALOREFATTURATO>0" &
                      " AND TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio & "')"
            End If

            CmdSql = New Odbc.OdbcCommand(Comando, DBdata)
            CmdSql.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            CmdSql.Parameters.AddWithValue("NUMEROORDINE", iEnumerator.Current("NUMEROORDINE") & "")
            Dim AdpRighe As New Odbc.OdbcDataAdapter(CmdSql)
            Dim DatiRighe As New DataTable
            AdpRighe.Fill(DatiRighe)
            Dim iEnumerator2 As IEnumerator(Of DataRow) = DatiRighe.Rows.GetEnumerator()
            Do While iEnumerator2.MoveNext

               Dim NumFat As String = ""
               Dim DataFat As String = ""
               Dim CmdOp As Odbc.OdbcDataReader

               ' The loop keeps the last invoice read. If none matches, NumFat and DataFat stay
               ' "", ParseExact below throws, and the method returns False.
               Comando = "SELECT NUMEROFATTURA,DATAFATTURA FROM dt_fatfor_rows WHERE TIPOORDINE=? AND CHIAVERIGAORDINE=?"
               CmdSql = New Odbc.OdbcCommand(Comando, DBdata)
               CmdSql.Parameters.AddWithValue("TIPOORDINE", iEnumerator.Current("TIPOORDINE") & "")
               CmdSql.Parameters.AddWithValue("CHIAVERIGAORDINE", iEnumerator2.Current("CHIAVE") & "")
               CmdOp = CmdSql.ExecuteReader
               Try
                  Do While CmdOp.Read
                     NumFat = CmdOp("NUMEROFATTURA")
                     DataFat = CmdOp("DATAFATTURA")
                  Loop
               Finally
                  ' The reader is closed in Finally before the next command is run on the same
                  ' connection, even when a read fails.
                  CmdOp.Close()
               End Try
               Dim ar As New ArrayList
               ar.Add(iEnumerator2.Current("CODICECOMMESSA"))
               ar.Add(iEnumerator.Current("NUMEROORDINE"))
               ' An order number is appended only if it is not already in the comma list. For
               ' example, "12,15," already contains "15", so "15" is not added again.
               Dim iErrore As Integer = Array.IndexOf(ElencoOrdiniTotali.Split(","c), iEnumerator.Current("NUMEROORDINE") & "")
               If iErrore = -1 Then
                  ElencoOrdiniTotali = ElencoOrdiniTotali & iEnumerator.Current("NUMEROORDINE") & ","
               End If
               ar.Add(iEnumerator.Current("DATAORDINE"))
               ar.Add(NumFat)
               ar.Add(DataFat)
               ar.Add(iEnumerator2.Current("CODICEPRODOTTO") & " " & iEnumerator2.Current("DESCPRODOTTO"))
               ar.Add(iEnumerator2.Current("VALOREFATTURATO"))
               ar.Add(iEnumerator2.Current("CODICECOMMESSA"))

               ' An invoice date of "20240315" gives the month key "202403".
               Dim StringaData As String = Date.ParseExact(DataFat, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("yyyyMM")
               ' For a month already present, the row is appended to its list, and the entry is
               ' then replaced by a shallow clone of that list. A new month gets a fresh list
               ' holding just this row.
               If HashVociDiSpesa.ContainsKey(StringaData) Then
                  Dim Supporto As ArrayList = HashVociDiSpesa.Item(StringaData)
                  Supporto.Add(ar)
                  HashVociDiSpesa.Item(StringaData) = Supporto.Clone
               Else
                  Dim Supporto As New ArrayList
                  Supporto.Add(ar)
                  HashVociDiSpesa.Add(StringaData, New ArrayList From {ar})
               End If
            Loop
         Loop

         ' TrimEnd removes every trailing comma, so "12,15," becomes "12,15".
         If ElencoOrdiniTotali.EndsWith(",") Then
            ElencoOrdiniTotali = ElencoOrdiniTotali.TrimEnd(","c)
         End If
         Return True

      Catch ex As Exception
         Utility.LogRecord(ex, Me.Login.Utente)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Each helper returns the costpunt or comm variant of its table name when the flag is True, and
   ''' the plain name otherwise.
   ''' </summary>
   Private Function tabellaCommessa(CostiPuntuali As Boolean) As String
      If CostiPuntuali = True Then Return "dt_commes_costpunt" Else Return "dt_commes"
   End Function
   Private Function tabellaRighe(CostiPuntuali As Boolean) As String
      If CostiPuntuali = True Then Return "dt_commes_rows_costpunt" Else Return "dt_commes_rows"
   End Function
   Private Function tabellaDettagli(CostiPuntuali As Boolean) As String
      If CostiPuntuali = True Then Return "dt_commes_detail_costpunt" Else Return "dt_commes_detail"
   End Function
   Private Function tabellaTmpCosti(CostiPuntuali As Boolean) As String
      If CostiPuntuali = True Then Return "tm_costefprod_comm" Else Return "tm_costefprod"
   End Function
   Private Function tabellaCostiEff(CostiPuntuali As Boolean) As String
      If CostiPuntuali = True Then Return "st_costefprod_comm" Else Return "st_costefprod"
   End Function

End Class
