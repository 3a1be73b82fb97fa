' Imports supplier e-invoice XML into staging tables linked to a notification record. The
' payment-mode check compares the first ModalitaPagamento found under a DettaglioPagamento against
' the invoice's own mode, or against the supplier's registry mode when the invoice header is not
' stored yet. AnalizzaFile_SCADENZE writes one due-date row per DettaglioPagamento, or computes
' installments from the supplier's payment mode when the file has none. AnalizzaFile_IVA writes
' one VAT-breakdown row per DatiRiepilogo and maps each row to an internal tax code through a
' cache keyed on rate and Natura. The remaining functions find other staged rows linked to given
' rows, and apply discounts and markups to a line price.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Controlla se il codice della modalità di pagamento indicata nel file corrisponde alla modalità di
    '''pagamento depositata in anagrafica del fornitore.
    '''Le informazioni vengono prese dalle sezioni DettaglioPagamento/ModalitaPagamento del file XML della fatture.
    ''' </summary>
    Public Function ControllaCorrispondenzaFileXmlScadModPag(ByRef DBData As OdbcConnection, ByVal nav As System.Xml.XPath.XPathNavigator, ByVal ObjNotif As NotificaFattEleSuppl, ByVal ObjForn As FunzioniElementi.AnagraficaElementi, ByVal ObjFattura As TestataFatturaFornitore) As Boolean
        Try

            Dim ObjFPag As New FunzioniModalitaPagamento(Login)

            Dim CodModPag As String = ""

            Dim ObjModPag As New FunzioniModalitaPagamento.ModalitaPagamento

            '-- recupero modalita di pagamento
            '-- se la testata è già presente recupero il codice pagamento dai dati della fattura 
            '-- altrimenti recupero la modalità di pagamento dell'anagrafica del fornitore
            If ObjFattura.Chiave > 0 Then
                ' A positive Chiave means the invoice header already exists, so its stored payment
                ' mode wins over the supplier's default one.
                ObjModPag = ObjFPag.RecuperaModalitaPagamento(DBData, CType(ObjFattura.ModalitaPagamento, String).Trim, False)
            Else
                ObjModPag = ObjFPag.RecuperaModalitaPagamento(DBData, CType(ObjForn.AttributiFinanziari.ModalitaPagamento, String).Trim, False)
            End If

            ' Only the first DettaglioPagamento that carries a ModalitaPagamento decides the
            ' result. If no block has one, the loop ends without a Return, and the function yields
            ' the Boolean default False.
            For Each navScadPag As System.Xml.XPath.XPathNavigator In nav.Select("//DettaglioPagamento")

                For Each fc As System.Xml.XPath.XPathNavigator In navScadPag.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                    Select Case CType(fc.Name, String).Trim
                        Case "ModalitaPagamento"
                            CodModPag = CType(fc.Value, String).Trim
                        Case Else
                            '-- non faccio nulla
                    End Select

                    ' Stops scanning the children as soon as the payment-mode code is found.
                    If CType(CodModPag, String).Trim <> "" Then
                        Exit For
                    End If
                Next

                ' The comparison is on CodTrasm, the transmission code of the internal payment
                ' mode, ignoring case and surrounding spaces.
                If CType(CodModPag, String).Trim <> "" Then
                    If CType(ObjModPag.CodTrasm, String).Trim.ToUpper = CType(CodModPag, String).Trim.ToUpper Then
                        Return True
                    Else
                        Return False
                    End If
                End If

            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Any failure, including a missing payment mode, is logged and reported as a mismatch.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the due dates of a notified invoice and returns True on success, or False after
    ''' logging and a rollback. Each DettaglioPagamento is inserted and committed in its own
    ''' transaction, so installments already committed stay stored if a later one fails. When the
    ''' file has no DettaglioPagamento, installments are calculated from the supplier's payment mode
    ''' and the notification's date and amount.
    ''' </summary>
    Public Function AnalizzaFile_SCADENZE(ByRef DBData As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal nav As System.Xml.XPath.XPathNavigator, ByVal ObjNotif As NotificaFattEleSuppl, ByVal ObjForn As FunzioniElementi.AnagraficaElementi) As Boolean
        Dim ObjFPag As New FunzioniModalitaPagamento(Login)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Dim ObjScad As New ScadFattEleSuppl

            ' Starts from the supplier's registry payment mode. This variable is replaced inside
            ' the loop when a file code does not match, so later installments are compared with
            ' the most recently resolved mode.
            Dim ModPag As FunzioniModalitaPagamento.ModalitaPagamento = ObjFPag.RecuperaModalitaPagamento(DBDataRead, CType(ObjForn.AttributiFinanziari.ModalitaPagamento, String).Trim, False)
            ' Installment order number, starting at 1. The fallback calculation goes on from the
            ' value reached here, which is still 1 when the file has no payment details.
            Dim IndiceRata As Integer = 1

            Dim AggiuntoDettPagamento As Boolean = False

            For Each navScadPag As System.Xml.XPath.XPathNavigator In nav.Select("//DettaglioPagamento")
                AggiuntoDettPagamento = True

                DBDataTran = DBData.BeginTransaction()

                ObjScad = New ScadFattEleSuppl

                ObjScad.KNotif = ObjNotif.Chiave

                ObjScad.Ordine = IndiceRata

                For Each fc As System.Xml.XPath.XPathNavigator In navScadPag.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                    Select Case CType(fc.Name, String).Trim
                        Case "DataScadenzaPagamento"
                            ' Turns the XML date text (yyyy-MM-dd) into an integer of the form
                            ' yyyyMMdd. Text in any other format raises an exception and aborts
                            ' the import.
                            ObjScad.DataScadenza = Integer.Parse(DateTime.ParseExact(CType(fc.Value, String).Trim, "yyyy-MM-dd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
                        Case "ImportoPagamento"
                            ObjScad.Importo = CDec(fc.ValueAsDouble)

                            ' TD04 and TD05 document types get a minus sign. The sign is set only
                            ' when an ImportoPagamento element is present.
                            If (CType(ObjNotif.TipoDoc, String).Trim.ToUpper = "TD04" OrElse CType(ObjNotif.TipoDoc, String).Trim.ToUpper = "TD05") Then
                                ObjScad.Segno = "-"
                            Else
                                ObjScad.Segno = "+"
                            End If
                        Case "CodicePagamento"
                            ObjScad.Nota = CType(fc.Value, String).Trim
                        Case "ModalitaPagamento"
                            ObjScad.TipoPagamento = CType(fc.Value, String).Trim
                        Case Else
                            '-- non faccio nulla
                    End Select
                Next

                IndiceRata += 1

                ' Makes the stored amount agree with the sign. For example, a TD04 with
                ' ImportoPagamento 122.00 is stored as -122.00, while a value that is already
                ' negative is left as it is.
                If ObjScad.Segno = "-" AndAlso ObjScad.Importo > 0 Then
                    ObjScad.Importo = CDec(ObjScad.Importo) * -1
                End If

                ' Translates the XML payment code into the internal payment type. The current mode
                ' is used when its CodTrasm matches; otherwise a mode is looked up by transmission
                ' code, and an empty Codice from that lookup aborts the import.
                If CType(ObjScad.TipoPagamento, String).Trim <> "" Then
                    If CType(ModPag.CodTrasm, String).Trim.ToUpper = CType(ObjScad.TipoPagamento, String).Trim.ToUpper Then
                        '-- il tipo pagamento del file xml corrisponde al tipo pagamento associato del tipo pagamento del 
                        ObjScad.TipoPagamento = CType(ModPag.TipologiaPagamento, String).Trim
                    Else
                        ModPag = ObjFPag.RecuperaModalitaPagamentoDaTipoTrasmissione(DBDataRead, CType(ObjScad.TipoPagamento, String).Trim, False)
                        If CType(ModPag.Codice, String).Trim = "" Then
                            Throw New Exception("er_RecuperaModalitaPagamentoDaTipoTrasmissione_" & ObjScad.TipoPagamento)
                        Else
                            ObjScad.TipoPagamento = CType(ModPag.TipologiaPagamento, String).Trim
                        End If
                    End If
                End If

                ' When the parsed due date does not pass Utility.IsDate but the invoice date does,
                ' the invoice date is used as the due date.
                If Not Utility.IsDate(CStr(ObjScad.DataScadenza)) AndAlso Utility.IsDate(CStr(ObjNotif.DataFattura)) Then
                    ObjScad.DataScadenza = ObjNotif.DataFattura
                End If

                If Not InserisciScadenzaFattEle(DBData, DBDataTran, ObjScad) Then
                    Throw New Exception("er_InserisciScadenzaFatturaFornitore")
                End If

                ' Commits this single installment before the next DettaglioPagamento opens a new
                ' transaction on the same connection.
                DBDataTran.Commit()
            Next

            ' Fallback path for files without payment details. ModPag here is still the supplier's
            ' registry mode, because the loop never ran.
            If AggiuntoDettPagamento = False Then
                '-- non sono presenti riferimenti a scadenze o pagamento, le calcoliamo quindi per conto nostro.                
                If CType(ModPag.Codice, String).Trim = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_FORNITORE: " & ObjForn.Codice & " MODPAG:" & ObjForn.AttributiFinanziari.ModalitaPagamento)
                End If


                ' Each returned Scadenza becomes one row whose amount is ValoreRata plus
                ' ValoreIva. For example, an installment of 100 with 22 VAT gives 122, or -122
                ' with sign "-" for TD04 and TD05.
                Dim RateScadenza As ArrayList = ObjFPag.CalcoloScadenze(DBDataRead, ObjNotif.DataFattura, ModPag, ObjNotif.Importo, 0, ObjForn.AttributiFinanziari, 0, 0) 'non serve l'oggetto ordine perchè per questo metodo non mi servono i centri costo
                If Not RateScadenza Is Nothing AndAlso RateScadenza.Count > 0 Then
                    For Each SG As FunzioniModalitaPagamento.Scadenza In RateScadenza
                        Dim KArtCCGN As Integer = 0

                        If CType(ObjNotif.TipoDoc, String).Trim.ToUpper = "TD04" OrElse CType(ObjNotif.TipoDoc, String).Trim.ToUpper = "TD05" Then
                            ' DBDataTran is still Nothing on this path, because no transaction was
                            ' opened by the loop above.
                            If Not InserisciScadenzaFattEle(DBData, DBDataTran, ObjNotif.Chiave, SG.TipologiaPagamento, -1 * (SG.ValoreRata + SG.ValoreIva), SG.DataScadenza, SG.Descrizione, IndiceRata, "", "-") Then
                                Throw New Exception("er_InserisciScadenzaFatturaFornitore")
                            End If
                        Else
                            If Not InserisciScadenzaFattEle(DBData, DBDataTran, ObjNotif.Chiave, SG.TipologiaPagamento, SG.ValoreRata + SG.ValoreIva, SG.DataScadenza, SG.Descrizione, IndiceRata, "", "+") Then
                                Throw New Exception("er_InserisciScadenzaFatturaFornitore")
                            End If
                        End If

                        IndiceRata += 1
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' A transaction is only rolled back if one was opened. Rows committed in earlier
            ' iterations are not undone.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one VAT-breakdown row per DatiRiepilogo block and returns True, or False after
    ''' logging. Each row is resolved to an internal tax code through a hashtable keyed on rate and
    ''' Natura. The hashtable is seeded with the company's default and the supplier's tax regime,
    ''' and each row is committed in its own transaction.
    ''' </summary>
    Public Function AnalizzaFile_IVA(ByRef DBData As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal nav As System.Xml.XPath.XPathNavigator, ByVal ObjNotif As NotificaFattEleSuppl, ByVal ObjForn As FunzioniElementi.AnagraficaElementi) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            Dim Funzioni As New FunzioniAnagrafiche(Login)

            Dim ObjIVA As New SuddIvaFattEleSuppl

            Dim ObjAssFiscAzienda As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim ObjAssFiscFornitore As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim ObjAssFisc As New FunzioniAnagrafiche.AssoggettamentoFiscale

            ' The cache key is the rate formatted with "N6", then "#", then the trimmed Natura.
            ' For example, rate 22 with no Natura gives "22.000000#" in a culture that uses a dot
            ' as decimal separator. The same formatting is used on both the writing and the
            ' reading side.
            Dim AssFiscMemorizzati As Hashtable = New Hashtable

            If CType(Login.IVAAzienda, String).Trim <> "" Then
                ObjAssFiscAzienda = Funzioni.RecuperaAssoggettamentoFiscale(DBDataRead, CType(Login.IVAAzienda, String).Trim)
                ' The double negative throws when the company's configured regime resolves to an
                ' empty Codice.
                If Not CType(ObjAssFiscAzienda.Codice, String).Trim <> "" Then
                    Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & CType(Login.IVAAzienda, String).Trim)
                End If

                AssFiscMemorizzati.Add(ObjAssFiscAzienda.Aliquota.ToString("N6") & "#" & CType(ObjAssFiscAzienda.CodNatura, String).Trim, ObjAssFiscAzienda)
            End If

            If ObjForn.AttributiFinanziari.Codice > 0 AndAlso CType(ObjForn.AttributiFinanziari.AssoggettamentoFiscale, String).Trim <> "" Then
                ObjAssFiscFornitore = Funzioni.RecuperaAssoggettamentoFiscale(DBDataRead, CType(ObjForn.AttributiFinanziari.AssoggettamentoFiscale, String).Trim)
                If CType(ObjAssFiscFornitore.Codice, String).Trim = "" Then
                    Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & CType(ObjForn.AttributiFinanziari.AssoggettamentoFiscale, String).Trim)
                End If

                ' The supplier's regime is added only when no entry with the same rate and Natura
                ' exists, so the company's entry wins if both share a key.
                If Not AssFiscMemorizzati.ContainsKey(ObjAssFiscFornitore.Aliquota.ToString("N6") & "#" & CType(ObjAssFiscFornitore.CodNatura, String).Trim) Then
                    AssFiscMemorizzati.Add(ObjAssFiscFornitore.Aliquota.ToString("N6") & "#" & CType(ObjAssFiscFornitore.CodNatura, String).Trim, ObjAssFiscFornitore)
                End If
            End If

            ' A fresh SuddIvaFattEleSuppl is built per summary block, so values from one block
            ' never carry into the next.
            For Each navScadPag As System.Xml.XPath.XPathNavigator In nav.Select("//DatiRiepilogo")

                DBDataTran = DBData.BeginTransaction()

                ObjIVA = New SuddIvaFattEleSuppl
                ObjIVA.KNotif = ObjNotif.Chiave

                For Each fc As System.Xml.XPath.XPathNavigator In navScadPag.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                    Select Case CType(fc.Name, String).Trim
                        Case "AliquotaIVA"
                            ObjIVA.Aliquota = CDec(fc.ValueAsDouble)


                        Case "Natura"
                            ObjIVA.Natura = CType(fc.Value, String).Trim

                        Case "SpeseAccessorie"
                            ObjIVA.SpeseAccessorie = CDec(fc.ValueAsDouble)
                        Case "Arrotondamento"
                            ObjIVA.Arrotondamento = CDec(fc.ValueAsDouble)
                        Case "ImponibileImporto"
                            ObjIVA.Imponibile = CDec(fc.ValueAsDouble)

                        Case "Imposta"
                            ObjIVA.Imposta = CDec(fc.ValueAsDouble)

                        Case "EsigibilitaIVA"
                            ObjIVA.Esigibilita = CType(fc.Value, String).Trim

                        Case "RiferimentoNormativo"
                            ObjIVA.RifNormativo = CType(fc.Value, String).Trim
                        Case Else
                            '-- non faccio nulla
                    End Select
                Next

                ' On a cache miss, the tax regime is looked up by percentage and Natura. A found
                ' regime is cached under its own rate and CodNatura, which may differ from the key
                ' that missed.
                If AssFiscMemorizzati.ContainsKey(ObjIVA.Aliquota.ToString("N6") & "#" & CType(ObjIVA.Natura, String).Trim) Then
                    ObjAssFisc = CType(AssFiscMemorizzati.Item(ObjIVA.Aliquota.ToString("N6") & "#" & CType(ObjIVA.Natura, String).Trim), FunzioniAnagrafiche.AssoggettamentoFiscale)
                Else
                    ObjAssFisc = Funzioni.RecuperaAssoggettamentoFiscaleDaPercentuale(DBDataRead, ObjIVA.Aliquota, CType(ObjIVA.Natura, String).Trim, "")
                    If Not CType(ObjAssFisc.Codice, String).Trim = "" Then
                        If Not AssFiscMemorizzati.ContainsKey(ObjAssFisc.Aliquota.ToString("N6") & "#" & CType(ObjAssFisc.CodNatura, String).Trim) Then
                            AssFiscMemorizzati.Add(ObjAssFisc.Aliquota.ToString("N6") & "#" & CType(ObjAssFisc.CodNatura, String).Trim, ObjAssFisc)
                        End If
                    End If
                End If

                ' CodIvaPW is left unset when neither the cache nor the lookup gives a regime with
                ' a Codice. The row is inserted anyway.
                If CType(ObjAssFisc.Codice, String).Trim <> "" Then
                    ObjIVA.CodIvaPW = CType(ObjAssFisc.Codice, String).Trim
                End If

                If Not InserisciSuddivizioneIvaFattEle(DBData, DBDataTran, ObjIVA) Then
                    Throw New Exception("er_InserisciSuddivizioneIvaFattEle")
                End If

                DBDataTran.Commit()
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, runs the lookup without a transaction,
    ''' and always closes the connection in Finally. It returns the linked keys, "" when there are
    ''' none, or "er_ControllaPresenzaAltreRigheCollegate" on error, so callers must test for that
    ''' error string.
    ''' </summary>
    Public Function ControllaPresenzaAltreRigheCollegate(ByVal KNotif As Integer, ByVal ChiaviRighe As String) As String
        Dim DBData As New OdbcConnection

        Try : DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As String
            Dim DBDataTransaction As OdbcTransaction = Nothing

            Risultato = ControllaPresenzaAltreRigheCollegate(DBData, DBDataTransaction, KNotif, ChiaviRighe)

            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPresenzaAltreRigheCollegate"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction, and leaves it open.
    ''' </summary>
    Public Function ControllaPresenzaAltreRigheCollegate(ByRef DBData As OdbcConnection, ByVal KNotif As Integer, ByVal ChiaviRighe As String) As String
        Try
            Dim Risultato As String
            Dim DBDataTransaction As OdbcTransaction = Nothing

            Risultato = ControllaPresenzaAltreRigheCollegate(DBData, DBDataTransaction, KNotif, ChiaviRighe)

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPresenzaAltreRigheCollegate"
        End Try
    End Function

    ''' <summary>
    ''' Finds staged rows of the same notification that share a KRIGAXML/KRIGHEMANUALI pair with the
    ''' given rows. The given rows themselves are left out, and the result is a comma-separated list
    ''' of CHIAVE. For example, if rows "5,7" carry the pair (12, "") and rows 9 and 11 carry the
    ''' same pair, the result is "9,11".
    ''' </summary>
    Public Function ControllaPresenzaAltreRigheCollegate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer, ByVal ChiaviRighe As String) As String
        Try
            ' Only the whole string is trimmed, not each item. An empty ChiaviRighe still yields
            ' one empty key, and so one placeholder.
            Dim ListaChiavi As New List(Of String)(CType(ChiaviRighe, String).Trim.Split(","c))
            ' One ODBC "?" placeholder per key. For example, "5,7" becomes "?,?".
            Dim SegnapostiChiavi As String = String.Join(",", ListaChiavi.Select(Function(Chiave) "?"))

            Dim Comando As String = "SELECT DISTINCT KRIGAXML, KRIGHEMANUALI FROM dt_fatfor_tran"
            Comando = Comando & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' KNotif is an Integer, so it is concatenated into the SQL text rather than passed as
            ' a parameter.
            Comando = Comando & " AND KNOTIF = " & KNotif
            Comando = Comando & " AND (KRIGAXML <> 0 OR KRIGHEMANUALI <> '')"
            Comando = Comando & " AND CHIAVE IN (" & SegnapostiChiavi & ")"

            Dim cmd As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Comando, DBData)
            Else
                cmd = New OdbcCommand(Comando, DBData, DBDataTran)
            End If

            ' ODBC binds parameters by position, not by name, so the order of AddWithValue calls
            ' must follow the order of the "?" marks: DITTA first, then the keys.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            For Each Chiave As String In ListaChiavi
                cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
            Next

            Dim WhereTran As String = ""
            Dim ValoriTran As New List(Of Object)
            Dim dr As OdbcDataReader = cmd.ExecuteReader
            While dr.Read
                ' Each distinct pair adds one OR clause with two placeholders. The values are
                ' stored in the same order, to be bound later.
                WhereTran &= "(KRIGAXML = ? AND KRIGHEMANUALI = ?) OR "
                ValoriTran.Add(dr("KRIGAXML"))
                ValoriTran.Add(dr("KRIGHEMANUALI").ToString)
            End While
            dr.Close()

            ' Removes the trailing " OR " (four characters) so that the clause is valid SQL.
            If CType(WhereTran, String).EndsWith(" OR ") Then
                WhereTran = CType(WhereTran, String).Substring(0, CType(WhereTran, String).Length - 4)
            End If

            Dim ChiaveCorrelate As String = ""

            ' When none of the given rows has a link, the second query is skipped and the empty
            ' string is returned.
            If CType(WhereTran, String).Trim <> "" Then
                Comando = "SELECT CHIAVE FROM dt_fatfor_tran"
                Comando = Comando & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                Comando = Comando & " AND KNOTIF = " & KNotif
                Comando = Comando & " AND (" & WhereTran & ")"
                Comando = Comando & " AND CHIAVE NOT IN (" & SegnapostiChiavi & ")"

                If DBDataTran Is Nothing Then
                    cmd = New OdbcCommand(Comando, DBData)
                Else
                    cmd = New OdbcCommand(Comando, DBData, DBDataTran)
                End If

                ' The binding order repeats the placeholder order: DITTA, then every pair value,
                ' then the keys excluded by NOT IN.
                cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                For Each Valore As Object In ValoriTran
                    cmd.Parameters.AddWithValue("@VALORE", Valore)
                Next
                For Each Chiave As String In ListaChiavi
                    cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
                Next

                dr = cmd.ExecuteReader
                While dr.Read
                    ChiaveCorrelate += dr("CHIAVE") & ","
                End While

                ' Removes the trailing comma left by the concatenation inside the loop.
                If CType(ChiaveCorrelate, String).EndsWith(",") Then
                    ChiaveCorrelate = CType(ChiaveCorrelate, String).TrimEnd(",").Trim
                End If

                dr.Close()
            End If

            Return ChiaveCorrelate

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPresenzaAltreRigheCollegate"
        End Try
    End Function

    ''' <summary>
    ''' Dato il prezzo lordo della linea calcola il prezzo scontato in base agli sconti dati come parametro
    ''' </summary>
    Private Function CalcolaPrezzoScontatoRigaFatturaEle(ByVal Prezzo As Decimal, ByVal ListaSconti As ArrayList) As Decimal
        Try
            ' Applies the discounts in list order, each one on the running total, so the effects
            ' compound. For example, 100 with SC 10% and then SC 10% gives 81. With SC 10% then SC
            ' 5 it gives 85, while SC 5 then SC 10% gives 85.5.
            Dim TotLinea As Decimal = Prezzo
            For Each Sc As ScontoFattEle In ListaSconti
                Select Case Sc.Tipo
                    ' SC lowers the price and MG raises it. A non-zero Importo takes precedence
                    ' over Percentuale, and entries of any other Tipo are ignored.
                    Case "SC"
                        If CDec(Sc.Importo) <> 0 Then
                            TotLinea -= CDec(Sc.Importo)
                        ElseIf CDec(Sc.Percentuale) <> 0 Then
                            TotLinea *= ((100 - CDec(Sc.Percentuale)) / 100)
                        End If
                    Case "MG"
                        If CDec(Sc.Importo) <> 0 Then
                            TotLinea += CDec(Sc.Importo)
                        ElseIf CDec(Sc.Percentuale) <> 0 Then
                            TotLinea *= ((100 + CDec(Sc.Percentuale)) / 100)
                        End If
                End Select
            Next

            Return TotLinea

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On any error the price is reported as 0 after logging, so a caller cannot tell a
            ' failure from a price that is truly zero.
            Return 0
        End Try
    End Function
End Class
