' Computes a delivery date for an order line as a yyyyMMdd integer by reading the rule rows
' configured for the given table name and applying them in order until one succeeds. Each rule
' adds GGDAAGG working days from the production calendar. The days start from the line's insertion
' date, or from the first date stock becomes available for the availability rules. A rule's
' condition can be a stock check on bill-of-materials components, a stock count filtered by a SQL
' condition, a product filter, or a running availability over all movement views. The result is
' raised to the requested date when that is later, and any exception is logged with the last SQL
' text and yields 0.
Imports System.Data.Odbc
Imports TelnoVan.Extensions
Imports PWLogLevel = TelnoVan.TelnoVan.LogLevel
Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' calcolo della data di consegna data la data di inserimento della riga e la data di consegna al cliente del documento
    ''' </summary>
    Public Function CalcolaDataCons(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NomeTabella As String, ByVal DataInsRiga As Integer, ByVal DataConsRich As Integer, ByVal Magazzino As String, ByVal Prodotto As String, ByVal Quantita As Decimal, ByRef PresenteConfig As Boolean, Optional ByVal ChiaveRigaImpegnoVendita As Integer = 0, Optional ByRef QtaDispo As Decimal = 0, Optional ByRef DataPrimaDispo As Integer = 0) As Integer
        ' Declared outside the Try so the Catch can log whichever query text was built last.
        Dim StrSql As String = ""
        Try
            ' Both helpers are bound to the current login. The calendar one supplies the
            ' working-day lookups used by every rule type; the registry one only supplies the
            ' causal lists used by the availability rules.
            Dim FunzioneCalendario As New FunzioniCalendario(Me.Login)
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Me.Login)

            ' The integers are converted to strings and parsed as exact yyyyMMdd with invariant
            ' format info. A value that is not a valid date in that form throws, and the Catch
            ' turns this into a return of 0. DataRich is the lower bound applied at the end;
            ' DataRicalcolo is the moving cursor from which working days are counted.
            Dim formatoDataRich As System.DateTime = DateTime.ParseExact(DataConsRich, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
            Dim DataRich As Date = formatoDataRich
            Dim formatoDataRighe As System.DateTime = DateTime.ParseExact(DataInsRiga, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
            Dim DataRicalcolo As Date = formatoDataRighe
            ' Stays 0 unless some rule's working-day walk runs. 0 is also what the function
            ' returns on failure.
            Dim DataConsegnaCalcolata As Integer = 0
            '0) per ogni elemento cerco se c'è parametrizzazione relativo all'esistenza di prodotti o magazzini nelle righe dettaglio del documento
            Dim CmdRicalcolo As OdbcCommand = Nothing
            ' A rule applies to the current company, or to every company when DITTA is blank, and
            ' rows with a nonblank STATO are skipped. Rules are tried in ORDINE order, and the
            ' first one whose branch reaches its working-day walk ends the scan, so ORDINE decides
            ' precedence.
            StrSql = "SELECT * FROM pw_setdtconsord WHERE  (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            StrSql &= " AND NOMETABELLA=?"
            StrSql &= " ORDER BY ORDINE"
            ' The command joins the caller's transaction when one is given and otherwise runs on
            ' the bare connection; the same choice is repeated for every command below.
            If DBdataTran Is Nothing Then
                CmdRicalcolo = New OdbcCommand(StrSql, DBdata)
            Else
                CmdRicalcolo = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position, so the names are ignored and the AddWithValue
            ' calls must follow marker order: company first, then table name. Appending "" turns
            ' Nothing into an empty string.
            CmdRicalcolo.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            CmdRicalcolo.Parameters.AddWithValue("@NOMETABELLA", NomeTabella & "")
            Dim DaRicalcolo As New OdbcDataAdapter(CmdRicalcolo)
            Dim DTRicalcolo As New DataTable()
            DaRicalcolo.Fill(DTRicalcolo)
            ' One pass per rule row; DataRicalcolo carries over between passes, but only the
            ' availability rules move it before a walk.
            For Each DRricalcolo In DTRicalcolo.Rows
                ' Set as soon as at least one rule row exists, even if none applies. With no rows
                ' the caller's value is left untouched.
                PresenteConfig = True
                ' A rule with GGDAAGG of zero or less never adds days. It only clears the running
                ' result, and the next rule is tried.
                If DRricalcolo("GGDAAGG") > 0 Then
                    ' CHECKDISPCOMP holds a SQL condition checked on stock rows of each component
                    ' of a product. Because the tests are chained with ElseIf, a rule with
                    ' CHECKDISPCOMP set never reaches the FORMULA, filter or availability
                    ' branches.
                    If (DRricalcolo("CHECKDISPCOMP") & "").trim <> "" Then
                        'lettura da Distinta Base del prodotto speciale in funzione dello stato del prodotto
                        Dim ProdottoSpeciale As String = ""
                        '0.1) regole per eventuale sostituzione del prodotto inserito
                        '0.1.1) lettura prodotto speciale da PW_PROD_ALERTMAGA se inserito valore in FILTROCATEGPROD o ALERTPRODMAGA
                        If (DRricalcolo("FILTROCATEGPROD") & "").trim <> "" OrElse (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                            ' The product to explode is the first CODICE from the product registry
                            ' that matches the rule's category filter and, when given, the
                            ' alert-warehouse condition. Both filter texts are inserted as SQL
                            ' text, not as parameters.
                            StrSql = "SELECT CODICE from an_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                            If (DRricalcolo("FILTROCATEGPROD") & "").trim <> "" Then
                                StrSql &= " AND (" & (DRricalcolo("FILTROCATEGPROD") & "").trim & ")"
                            End If
                            If (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                                StrSql &= " AND CODICE IN (SELECT CODICEPRODOTTO FROM an_prod_alertmaga WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND (" & (DRricalcolo("ALERTPRODMAGA") & "").trim & "))"
                            End If
                            Dim cmdVar As OdbcCommand
                            If DBdataTran Is Nothing Then
                                cmdVar = New OdbcCommand(StrSql, DBdata)
                            Else
                                cmdVar = New OdbcCommand(StrSql, DBdata, DBdataTran)
                            End If
                            ' Positional order: the outer DITTA marker first, then the one inside
                            ' the alert subquery when that clause was appended.
                            cmdVar.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                            If (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                                cmdVar.Parameters.AddWithValue("@DITTAALERT", Me.Login.Azienda & "")
                            End If
                            ' ExecuteScalar yields only the first row's value. Nothing means no
                            ' product matched; ProdottoSpeciale then stays empty and the rule is
                            ' skipped.
                            Dim SpesaTrasp = cmdVar.ExecuteScalar()
                            If Not SpesaTrasp Is Nothing AndAlso SpesaTrasp IsNot DBNull.Value AndAlso (SpesaTrasp & "").trim <> "" Then
                                ProdottoSpeciale = SpesaTrasp.ToString
                            End If
                        Else
                            ' Without filters, the line's own product is exploded.
                            ProdottoSpeciale = Prodotto
                        End If
                        ' Empty means the filters matched no product, so this rule is passed over
                        ' and the next one tried.
                        If If(ProdottoSpeciale, "").Trim <> "" Then

                            'se arriva qui ho letto la riga preposta ed il prodotto speciale e procedo al calcolo del check
                            Dim DistinteValide As Boolean = True
                            Dim objDBDistintaBase As New FunzioniDistintaBase(Me.Login)
                            ' Gets the children of ProdottoSpeciale at the insertion date for
                            ' Quantita. Each element carries at least the Codice and Coefficiente
                            ' used below.
                            Dim ArrayDistinta As ArrayList = objDBDistintaBase.RecuperaFigli(DBdata, DBdataTran, ProdottoSpeciale, DataInsRiga, "", Quantita, False)
                            ' All components must pass. As soon as one has no stock row in the
                            ' line's warehouse meeting CHECKDISPCOMP, the check fails and the loop
                            ' stops. An empty list leaves DistinteValide True, so the days are
                            ' still added.
                            For Each Elemento As FunzioniDistintaBase.DistintaBase In ArrayDistinta
                                StrSql = "SELECT COUNT(*) from dt_maga_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                                StrSql &= " AND MAGAZZINO=?"
                                StrSql &= " AND PRODOTTO=?"
                                If (DRricalcolo("CHECKDISPCOMP") & "").trim <> "" Then
                                    ' {qty} becomes the component coefficient rounded to six
                                    ' decimals, with any comma turned into a dot, so the SQL
                                    ' literal stays valid under a decimal-comma culture. For
                                    ' example, a coefficient printed as "2,5" is written as 2.5.
                                    StrSql &= " AND (" & (DRricalcolo("CHECKDISPCOMP") & "").ToString.Trim.Replace("{qty}", Math.Round(Elemento.Coefficiente, 6).ToString.Replace(",", ".")) & ")"
                                End If
                                Dim cmdVar As OdbcCommand
                                If DBdataTran Is Nothing Then
                                    cmdVar = New OdbcCommand(StrSql, DBdata)
                                Else
                                    cmdVar = New OdbcCommand(StrSql, DBdata, DBdataTran)
                                End If
                                cmdVar.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                                cmdVar.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
                                cmdVar.Parameters.AddWithValue("@PRODOTTO", Elemento.Codice & "")
                                Dim TestoTrasporto = cmdVar.ExecuteScalar()
                                ' A count of zero fails the component. A null result is not
                                ' counted as a failure.
                                If Not TestoTrasporto Is Nothing AndAlso TestoTrasporto IsNot DBNull.Value AndAlso Integer.Parse(TestoTrasporto) <= 0 Then
                                    DistinteValide = False
                                    Exit For
                                End If
                            Next
                            'calcolo del risultato
                            If DistinteValide Then
                                ' When any component failed, nothing below runs for this rule, and
                                ' the next rule row is evaluated with DataRicalcolo unchanged.
                                Dim z As Integer = 0
                                ' Counts working days after DataRicalcolo. Each following day is
                                ' fetched from the production calendar and counted only when it is
                                ' a working day with more than zero hours; the last counted day
                                ' becomes the result. Example: GGDAAGG 2 starting on a Friday with
                                ' the weekend closed skips Saturday and Sunday, counts Monday as 1
                                ' and Tuesday as 2, and the result is Tuesday. GGDAAGG is positive
                                ' here because of the outer test.
                                Do While z <> DRricalcolo("GGDAAGG")
                                    Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione = FunzioneCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, DataRicalcolo.AddDays(1).ToString("yyyyMMdd"), "")
                                    If GiornoCalendario.Chiave > 0 Then
                                        If GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Lavorativo AndAlso GiornoCalendario.OreLavorative > 0 Then
                                            DataConsegnaCalcolata = GiornoCalendario.Data
                                            DataRicalcolo = DataRicalcolo.AddDays(1)
                                            z = z + 1
                                        Else
                                            DataRicalcolo = DataRicalcolo.AddDays(1)
                                        End If
                                    ElseIf GiornoCalendario.Chiave <= 0 Then
                                        ' A day missing from the calendar aborts the whole
                                        ' calculation: the Catch logs it and the function returns
                                        ' 0.
                                        Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataRicalcolo.AddDays(1).ToString("yyyyMMdd"))
                                    End If
                                Loop
                                ' A successful rule ends the scan of rules.
                                Exit For
                            End If
                        End If
                    ElseIf (DRricalcolo("FORMULA") & "").trim <> "" Then
                        ' FORMULA holds a SQL condition on stock rows of the line's own product in
                        ' the line's warehouse. When a category filter is also set, the count
                        ' comes from vl_maga_giacprod instead of dt_maga_gia, and the filter is
                        ' applied to that source.
                        If (DRricalcolo("FILTROCATEGPROD") & "").trim <> "" Then
                            'query controllo
                            StrSql = "SELECT COUNT(*) from vl_maga_giacprod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                        Else
                            StrSql = "SELECT COUNT(*) from dt_maga_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                        End If
                        StrSql &= " AND MAGAZZINO=?"
                        StrSql &= " AND PRODOTTO=?"
                        If (DRricalcolo("FORMULA") & "").trim <> "" Then
                            ' Same placeholder rule as in the component check: a Quantita of 12.5
                            ' is written as 12.5 in the SQL whatever the culture.
                            StrSql &= " AND (" & (DRricalcolo("FORMULA") & "").ToString.Trim.Replace("{qty}", Math.Round(Quantita, 6).ToString.Replace(",", ".")) & ")"
                        End If
                        If (DRricalcolo("FILTROCATEGPROD") & "").trim <> "" Then
                            StrSql &= " AND (" & (DRricalcolo("FILTROCATEGPROD") & "").trim & ")"
                        End If
                        If (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                            StrSql &= " AND PRODOTTO IN (SELECT CODICEPRODOTTO FROM an_prod_alertmaga WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND (" & (DRricalcolo("ALERTPRODMAGA") & "").trim & "))"
                        End If
                        Dim cmdVar As OdbcCommand
                        If DBdataTran Is Nothing Then
                            cmdVar = New OdbcCommand(StrSql, DBdata)
                        Else
                            cmdVar = New OdbcCommand(StrSql, DBdata, DBdataTran)
                        End If
                        ' Markers in order: DITTA, MAGAZZINO, PRODOTTO, then the alert DITTA,
                        ' added only when the alert subquery was appended last.
                        cmdVar.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                        cmdVar.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
                        cmdVar.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
                        If (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                            cmdVar.Parameters.AddWithValue("@DITTAALERT", Me.Login.Azienda & "")
                        End If
                        Dim ScorteProd = cmdVar.ExecuteScalar()
                        Dim x As Integer = 0
                        ' The empty Then part means a count of zero leaves this rule without
                        ' effect, and the next rule is tried. Any positive count, or a null
                        ' result, runs the working-day walk from the insertion date.
                        If Not ScorteProd Is Nothing AndAlso ScorteProd IsNot DBNull.Value AndAlso Integer.Parse(ScorteProd) <= 0 Then
                        Else
                            Do While x <> DRricalcolo("GGDAAGG")
                                Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione = FunzioneCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, DataRicalcolo.AddDays(1).ToString("yyyyMMdd"), "")
                                If GiornoCalendario.Chiave > 0 Then
                                    If GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Lavorativo AndAlso GiornoCalendario.OreLavorative > 0 Then
                                        DataConsegnaCalcolata = GiornoCalendario.Data
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                        x = x + 1
                                    Else
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                    End If
                                ElseIf GiornoCalendario.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataRicalcolo.AddDays(1).ToString("yyyyMMdd"))
                                End If
                            Loop
                            Exit For
                        End If
                    ElseIf (DRricalcolo("FILTROCATEGPROD") & "").trim <> "" OrElse (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                        'lettura prodotto
                        StrSql = "SELECT COUNT(*)  from an_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE=?"
                        ' Only tests whether the line's product itself passes the category and
                        ' alert filters in the product registry; no stock is read.
                        If (DRricalcolo("FILTROCATEGPROD") & "").trim <> "" Then
                            StrSql &= " AND (" & (DRricalcolo("FILTROCATEGPROD") & "").trim & ")"
                        End If
                        If (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                            StrSql &= " AND PRODOTTO IN (SELECT CODICEPRODOTTO FROM an_prod_alertmaga WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND (" & (DRricalcolo("ALERTPRODMAGA") & "").trim & "))"
                        End If
                        Dim cmdVar As OdbcCommand
                        If DBdataTran Is Nothing Then
                            cmdVar = New OdbcCommand(StrSql, DBdata)
                        Else
                            cmdVar = New OdbcCommand(StrSql, DBdata, DBdataTran)
                        End If
                        ' Markers in order: DITTA, CODICE, then the alert DITTA when present.
                        cmdVar.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                        cmdVar.Parameters.AddWithValue("@CODICE", Prodotto & "")
                        If (DRricalcolo("ALERTPRODMAGA") & "").trim <> "" Then
                            cmdVar.Parameters.AddWithValue("@DITTAALERT", Me.Login.Azienda & "")
                        End If
                        Dim ProdSpeciale = cmdVar.ExecuteScalar()
                        Dim w As Integer = 0
                        ' As in the stock-count rule, zero matches skips the rule; otherwise the
                        ' working days are added from the insertion date and the scan ends.
                        If Not ProdSpeciale Is Nothing AndAlso ProdSpeciale IsNot DBNull.Value AndAlso Integer.Parse(ProdSpeciale) <= 0 Then
                        Else
                            Do While w <> DRricalcolo("GGDAAGG")
                                Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione = FunzioneCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, DataRicalcolo.AddDays(1).ToString("yyyyMMdd"), "")
                                If GiornoCalendario.Chiave > 0 Then
                                    If GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Lavorativo AndAlso GiornoCalendario.OreLavorative > 0 Then
                                        DataConsegnaCalcolata = GiornoCalendario.Data
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                        w = w + 1
                                    Else
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                    End If
                                ElseIf GiornoCalendario.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataRicalcolo.AddDays(1).ToString("yyyyMMdd"))
                                End If
                            Loop
                            Exit For
                        End If
                    ElseIf DRricalcolo("CALCDISPONIBILITA") = TipoCalcoloPrimaDisponibilita.PrimaDispLibera Then
                        'parametro calcolo prima disponibilita data una qta
                        Dim qtaMeno As modDisponibilita = modDisponibilita.qtaMenoImp
                        ' Handles the first free availability for the whole quantity, computed by
                        ' the movement-list helper from all movement views of the product. The
                        ' mode is fixed to the "quantity minus commitments" figure and passed to
                        ' that helper. Righemap, qtaDispEsclScorta and qtaDispQtaMinImp are not
                        ' read in this rule.
                        Dim Righemap As New Hashtable()
                        Dim qtaDisp As Decimal = 0
                        Dim qtaDispEsclScorta As Decimal = 0
                        Dim qtaDispQtaMinImp As Decimal = 0
                        Dim primadispdata As Integer = 0

                        ' These causal lists are used to drop purchase orders of the purchase
                        ' program and sale commitments excluded from MRP.
                        Dim CausaliOaProgIm As String = FunzioneAnagrafiche.RecuperaCausaliAcquistoDaTipo(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti)
                        Dim CauselVenEscluse As String = FunzioneAnagrafiche.RecuperaListaCausaliVenEscluseMRP(DBdata, DBdataTran)

                        Dim WhereDatiRif As String = " WHERE MAGAZZINO=? AND PRODOTTO=?"
                        ' Fifteen views are merged with UNION, each filtered on the same warehouse
                        ' and product; UNION also collapses rows that are identical across views.
                        ' The ORDER BY delivers movements by date, then by ORDINE and reference
                        ' keys.
                        StrSql = "(select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_g " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_gnu " & WhereDatiRif & "  ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_s " & WhereDatiRif & "  ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_oa  " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_oap " & WhereDatiRif & "  ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ot  " & WhereDatiRif & " ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_op  " & WhereDatiRif & " ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_iv " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ivp " & WhereDatiRif & "  ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ip " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_it " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ite " & WhereDatiRif & " ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ipb  " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ivb " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ar " & WhereDatiRif & " ) "
                        StrSql &= " order by MAGAZZINO,PRODOTTO,DATA,ORDINE,CHIAVETESTATARIFERIMENTO,CHIAVERIGARIFERIMENTO;"
                        If DBdataTran Is Nothing Then
                            CmdRicalcolo = New OdbcCommand(StrSql, DBdata)
                        Else
                            CmdRicalcolo = New OdbcCommand(StrSql, DBdata, DBdataTran)
                        End If
                        ' Each of the fifteen selects has two markers, so the pairs are added in
                        ' the same warehouse-then-product order the markers appear in, 30 values
                        ' in total.
                        For k As Integer = 1 To 15
                            CmdRicalcolo.Parameters.AddWithValue("@MAGAZZINO" & k, Magazzino & "")
                            CmdRicalcolo.Parameters.AddWithValue("@PRODOTTO" & k, Prodotto & "")
                        Next
                        ' The reader is closed in Finally, so the connection is free for later
                        ' commands even if a row fails to convert.
                        Dim ReaderDatiRif As OdbcDataReader = CmdRicalcolo.ExecuteReader

                        Dim ListaMovDispoDatiRif As New CalcoloDisponibilita.ListaMovimentiDisponibilita(qtaMeno)
                        Try
                        While ReaderDatiRif.Read
                            ' These assignments convert reader values directly. A DBNull in any of
                            ' these columns throws, and the function returns 0 through the Catch.
                            Dim TipoRiferimento As String = ReaderDatiRif("TIPORIFERIMENTO")
                            Dim DataRif As Integer = ReaderDatiRif("DATA")
                            Dim CHIAVETESTATARIFERIMENTO As Integer = ReaderDatiRif("CHIAVETESTATARIFERIMENTO")
                            Dim chiaverigarif As Integer = ReaderDatiRif("CHIAVERIGARIFERIMENTO")
                            Dim Qta As Decimal = ReaderDatiRif("QUANTITARESIDUA")
                            Dim ReaderDatiRifCAUSALEORD As String = ReaderDatiRif("CAUSALEORD")
                            ' Purchase orders whose causal belongs to the purchase program are not
                            ' counted as incoming. The check uses Contains on the string returned
                            ' by the registry helper.
                            If TipoRiferimento = "OA" AndAlso ReaderDatiRifCAUSALEORD.IsNotEmpty AndAlso CausaliOaProgIm.Contains(ReaderDatiRifCAUSALEORD) Then
                                Continue While
                            End If
                            ' Sale commitments with an excluded causal are ignored in the same
                            ' way.
                            If TipoRiferimento = "IV" AndAlso ReaderDatiRifCAUSALEORD.IsNotEmpty AndAlso CauselVenEscluse.Contains(ReaderDatiRifCAUSALEORD) Then
                                Continue While
                            End If
                            ' All other movements go into the list in query order.
                            ListaMovDispoDatiRif.Add(Login, DBdata, DBdataTran, DataRif, TipoRiferimento, CHIAVETESTATARIFERIMENTO, chiaverigarif, Qta, False)
                        End While
                        Finally
                            ReaderDatiRif.Close()
                        End Try
                        ' Debug.WriteLine calls are compiled only in debug builds, so these dumps
                        ' of the list before and after analysis do nothing in release builds.
                        Debug.WriteLine(" === Prima === ")
                        Debug.WriteLine(ListaMovDispoDatiRif.ToString)
                        Debug.WriteLine(" ============= ")
                        ' Passes the line quantity and ChiaveRigaImpegnoVendita. qtaDisp and
                        ' primadispdata are read right after this call; if primadispdata is still
                        ' 0, no date is produced.
                        ListaMovDispoDatiRif.AnalizzaMovimenti(1, Quantita, qtaDisp, primadispdata, Nothing, Nothing, ChiaveRigaImpegnoVendita)
                        Debug.WriteLine(" === Dopo === ")
                        Debug.WriteLine(ListaMovDispoDatiRif.ToString)
                        Debug.WriteLine(" ============= ")

                        Dim avantiGG As Boolean = False
                        ' With CONTROLLAQTA, availability must cover the whole quantity; without
                        ' it, availability must only be non-negative. In both cases a
                        ' first-availability date is required. Example: Quantita 10 with qtaDisp 8
                        ' passes only when CONTROLLAQTA is off.
                        If ((DRricalcolo("CONTROLLAQTA") AndAlso qtaDisp >= Quantita) OrElse (Not DRricalcolo("CONTROLLAQTA") AndAlso qtaDisp >= 0)) AndAlso primadispdata > 0 Then
                            ' Working days are counted from the first-availability date, not from
                            ' the insertion date.
                            DataRicalcolo = Date.ParseExact(primadispdata, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                            Dim x As Integer = 0
                            Do While x <> DRricalcolo("GGDAAGG")
                                Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione = FunzioneCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, DataRicalcolo.AddDays(1).ToString("yyyyMMdd"), "")
                                If GiornoCalendario.Chiave > 0 Then
                                    If GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Lavorativo AndAlso GiornoCalendario.OreLavorative > 0 Then
                                        DataConsegnaCalcolata = GiornoCalendario.Data
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                        x = x + 1
                                    Else
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                    End If
                                ElseIf GiornoCalendario.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataRicalcolo.AddDays(1).ToString("yyyyMMdd"))
                                End If
                            Loop
                            avantiGG = True
                        End If

                        ' The outputs are written whether or not days were added, so a later rule
                        ' may overwrite them. When none does, the caller sees this rule's figures.
                        QtaDispo = qtaDisp
                        DataPrimaDispo = primadispdata
                        ' When availability was not found, the rule is passed over and the next
                        ' one tried.
                        If avantiGG Then
                            Exit For
                        End If
                    ElseIf DRricalcolo("CALCDISPONIBILITA") = TipoCalcoloPrimaDisponibilita.PrimaDispDataRichiesta Then
                        'parametro calcolo prima disponibilita alla data richiesta
                        Dim qtaMeno As modDisponibilita = modDisponibilita.qtaMenoImp
                        ' Handles availability at the requested date. It is computed inline with
                        ' three running totals over the same fifteen views, read in date order.
                        ' Righemap collects per-commitment coverage as the rows are read.
                        Dim Righemap As New Hashtable()
                        Dim qtaDisp As Decimal = 0
                        Dim qtaDispEsclScorta As Decimal = 0
                        Dim qtaDispQtaMinImp As Decimal = 0
                        Dim primadispdata As Integer = 0

                        Dim CausaliOaProgIm As String = FunzioneAnagrafiche.RecuperaCausaliAcquistoDaTipo(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti)
                        Dim CauselVenEscluse As String = FunzioneAnagrafiche.RecuperaListaCausaliVenEscluseMRP(DBdata, DBdataTran)

                        Dim WhereDatiRif As String = " WHERE MAGAZZINO=?"
                        WhereDatiRif &= " AND PRODOTTO=?"
                        StrSql = "(select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_g " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_gnu " & WhereDatiRif & "  ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_s " & WhereDatiRif & "  ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_oa  " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_oap " & WhereDatiRif & "  ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ot  " & WhereDatiRif & " ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_op  " & WhereDatiRif & " ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_iv " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ivp " & WhereDatiRif & "  ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ip " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_it " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ite " & WhereDatiRif & " ) union ("
                        StrSql &= " select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ipb  " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ivb " & WhereDatiRif & " ) union ("
                        StrSql &= " Select DITTA,MAGAZZINO,PRODOTTO,TIPORIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVETESTATARIFERIMENTO,INTESTATARIO,LINEAPRODUZIONE,DATA,UM,QUANTITAORDINE,QUANTITARESIDUA,CAUSALEORD,ORDINE from vl_detdis_ar " & WhereDatiRif & " ) "
                        StrSql &= " order by MAGAZZINO,PRODOTTO,DATA,ORDINE,CHIAVETESTATARIFERIMENTO,CHIAVERIGARIFERIMENTO;"
                        If DBdataTran Is Nothing Then
                            CmdRicalcolo = New OdbcCommand(StrSql, DBdata)
                        Else
                            CmdRicalcolo = New OdbcCommand(StrSql, DBdata, DBdataTran)
                        End If
                        For k As Integer = 1 To 15
                            CmdRicalcolo.Parameters.AddWithValue("@MAGAZZINO" & k, Magazzino & "")
                            CmdRicalcolo.Parameters.AddWithValue("@PRODOTTO" & k, Prodotto & "")
                        Next
                        Dim ReaderDatiRif As OdbcDataReader = CmdRicalcolo.ExecuteReader
                        Try
                        While ReaderDatiRif.Read
                            ' Totals by movement type: G, AR and VT add to all three totals. OA
                            ' rows (outside the purchase program), OT and OP add to qtaDisp and
                            ' qtaDispEsclScorta only. GE, IT, IP and counted IV rows subtract from
                            ' all three. S subtracts from qtaDisp only. Types not listed change no
                            ' total.
                            Select Case ReaderDatiRif("TIPORIFERIMENTO")
                                Case "G"
                                    qtaDisp += ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispEsclScorta += ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispQtaMinImp += ReaderDatiRif("QUANTITARESIDUA")
                                    ' This type does not use its own DATA. The first such row sets
                                    ' the start date to the rule's DATAINIZIODEFAULT, or to today
                                    ' when that is 0.
                                    If primadispdata = 0 Then
                                        primadispdata = DRricalcolo("DATAINIZIODEFAULT")
                                        If primadispdata = 0 Then
                                            primadispdata = Date.Today.ToInt
                                        End If
                                    End If
                                Case "AR", "VT"
                                    qtaDisp += ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispEsclScorta += ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispQtaMinImp += ReaderDatiRif("QUANTITARESIDUA")
                                    ' Incoming movements set the first-availability date to their
                                    ' own DATA, but only when no date is set yet.
                                    If primadispdata = 0 Then
                                        primadispdata = ReaderDatiRif("DATA")
                                    End If
                                Case "GE"
                                    qtaDisp -= ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispEsclScorta -= ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispQtaMinImp -= ReaderDatiRif("QUANTITARESIDUA")
                                Case "S"
                                    qtaDisp -= ReaderDatiRif("QUANTITARESIDUA")
                                Case "OA"
                                    If ReaderDatiRif("CAUSALEORD") = "" OrElse Not CausaliOaProgIm.Contains(ReaderDatiRif("CAUSALEORD")) Then
                                        qtaDisp += ReaderDatiRif("QUANTITARESIDUA")
                                        qtaDispEsclScorta += ReaderDatiRif("QUANTITARESIDUA")
                                        If primadispdata = 0 Then
                                            primadispdata = ReaderDatiRif("DATA")
                                        End If
                                    End If
                                Case "OT"
                                    qtaDisp += ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispEsclScorta += ReaderDatiRif("QUANTITARESIDUA")
                                    If primadispdata = 0 Then
                                        primadispdata = ReaderDatiRif("DATA")
                                    End If
                                Case "OP"
                                    qtaDisp += ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispEsclScorta += ReaderDatiRif("QUANTITARESIDUA")
                                    If primadispdata = 0 Then
                                        primadispdata = ReaderDatiRif("DATA")
                                    End If
                                Case "IV"
                                    ' The line being recalculated is skipped, so its own
                                    ' commitment is not counted against itself.
                                    If ChiaveRigaImpegnoVendita > 0 AndAlso ReaderDatiRif("CHIAVERIGARIFERIMENTO") = ChiaveRigaImpegnoVendita Then
                                        Continue While
                                    End If
                                    If ReaderDatiRif("CAUSALEORD") = "" OrElse Not CauselVenEscluse.Contains(ReaderDatiRif("CAUSALEORD")) Then
                                        Dim QtaDispoRiga As Decimal = 0
                                        ' qtaMeno is fixed above to qtaMenoImp, so coverage is
                                        ' measured on qtaDispQtaMinImp.
                                        Select Case qtaMeno
                                            Case modDisponibilita.classica : QtaDispoRiga = qtaDisp
                                            Case modDisponibilita.esclScorta : QtaDispoRiga = qtaDispEsclScorta
                                            Case modDisponibilita.qtaMenoImp : QtaDispoRiga = qtaDispQtaMinImp
                                        End Select
                                        ' Records how much of each commitment the running total
                                        ' covers. With 5 available and a row of 8, the key maps to
                                        ' 5; with 0 or less, nothing is recorded. A key seen twice
                                        ' makes Hashtable.Add throw, which ends in a return of 0.
                                        If QtaDispoRiga >= ReaderDatiRif("QUANTITARESIDUA") Then
                                            Righemap.Add(ReaderDatiRif("CHIAVERIGARIFERIMENTO"), ReaderDatiRif("QUANTITARESIDUA"))
                                        ElseIf QtaDispoRiga > 0 Then
                                            Righemap.Add(ReaderDatiRif("CHIAVERIGARIFERIMENTO"), QtaDispoRiga)
                                        End If
                                        ' The full residual quantity is subtracted even when only
                                        ' part of it was covered.
                                        qtaDisp -= ReaderDatiRif("QUANTITARESIDUA")
                                        qtaDispEsclScorta -= ReaderDatiRif("QUANTITARESIDUA")
                                        qtaDispQtaMinImp -= ReaderDatiRif("QUANTITARESIDUA")
                                    End If
                                Case "IT"
                                    qtaDisp -= ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispEsclScorta -= ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispQtaMinImp -= ReaderDatiRif("QUANTITARESIDUA")
                                Case "IP"
                                    qtaDisp -= ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispEsclScorta -= ReaderDatiRif("QUANTITARESIDUA")
                                    qtaDispQtaMinImp -= ReaderDatiRif("QUANTITARESIDUA")
                            End Select
                            ' Going negative cancels the first-availability date, so the next
                            ' incoming movement sets a fresh one.
                            If qtaDisp < 0 Then
                                primadispdata = 0
                            End If
                            ' An early stop is only considered for movements dated after the
                            ' requested date; earlier ones only build the totals. Example with
                            ' CONTROLLAQTA and Quantita 12: an AR of 5 before the requested date
                            ' sets the start date and gives 5; an OT of 10 after it gives 15,
                            ' which passes, so reading stops with DataPrimaDispo at the AR date.
                            If ReaderDatiRif("DATA") > DataConsRich Then
                                If ((DRricalcolo("CONTROLLAQTA") AndAlso qtaDisp >= Quantita) OrElse (Not DRricalcolo("CONTROLLAQTA") AndAlso qtaDisp >= 0)) AndAlso primadispdata > 0 Then
                                    'go!
                                    QtaDispo = qtaDisp
                                    DataPrimaDispo = primadispdata
                                    Exit While
                                End If
                            End If
                        End While
                        Finally
                            ReaderDatiRif.Close()
                        End Try
                        ' Re-tested after the reader is closed, so when no later movement
                        ' triggered the early stop, the final totals decide. QtaDispo and
                        ' DataPrimaDispo are only written by the early stop.
                        If ((DRricalcolo("CONTROLLAQTA") AndAlso qtaDisp >= Quantita) OrElse (Not DRricalcolo("CONTROLLAQTA") AndAlso qtaDisp >= 0)) AndAlso primadispdata > 0 Then
                            ' As in the free-availability rule, days are counted from the
                            ' first-availability date.
                            DataRicalcolo = Date.ParseExact(primadispdata, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                            Dim x As Integer = 0
                            Do While x <> DRricalcolo("GGDAAGG")
                                Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione = FunzioneCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, DataRicalcolo.AddDays(1).ToString("yyyyMMdd"), "")
                                If GiornoCalendario.Chiave > 0 Then
                                    If GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Lavorativo AndAlso GiornoCalendario.OreLavorative > 0 Then
                                        DataConsegnaCalcolata = GiornoCalendario.Data
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                        x = x + 1
                                    Else
                                        DataRicalcolo = DataRicalcolo.AddDays(1)
                                    End If
                                ElseIf GiornoCalendario.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataRicalcolo.AddDays(1).ToString("yyyyMMdd"))
                                End If
                            Loop
                            Exit For
                        End If
                    Else
                        ' Fallback for a rule with no condition columns and no matching
                        ' availability type. It always adds GGDAAGG working days from the
                        ' insertion date and ends the scan.
                        Dim x As Integer = 0
                        Do While x <> DRricalcolo("GGDAAGG")
                            Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione = FunzioneCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, DataRicalcolo.AddDays(1).ToString("yyyyMMdd"), "")
                            If GiornoCalendario.Chiave > 0 Then
                                If GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Lavorativo AndAlso GiornoCalendario.OreLavorative > 0 Then
                                    DataConsegnaCalcolata = GiornoCalendario.Data
                                    DataRicalcolo = DataRicalcolo.AddDays(1)
                                    x = x + 1
                                Else
                                    DataRicalcolo = DataRicalcolo.AddDays(1)
                                End If
                            ElseIf GiornoCalendario.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataRicalcolo.AddDays(1).ToString("yyyyMMdd"))
                            End If
                        Loop

                        Exit For
                    End If
                Else
                    DataConsegnaCalcolata = 0
                End If
            Next

            ' When a date was computed, the result is kept no earlier than the requested date: if
            ' the requested date is later, it replaces the computed one.
            If Utility.IsDate(CStr(DataConsegnaCalcolata)) Then
                Dim g2 As Date = Date.ParseExact(DataConsegnaCalcolata, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                If DataRich > g2 Then
                    DataConsegnaCalcolata = DataConsRich
                End If
            End If
            ' A value of 0 here means no rule produced a date.
            CalcolaDataCons = DataConsegnaCalcolata
        Catch ex As Exception
            ' Both the exception and the last SQL text are logged, so the failing query can be
            ' identified.
            Utility.LogRecord(ex, Me.Login.Utente)
            Utility.LogRecord("calc_date_cons", StrSql, PWLogLevel.Errore, "PWNET")
            CalcolaDataCons = 0
        End Try
    End Function

End Class
