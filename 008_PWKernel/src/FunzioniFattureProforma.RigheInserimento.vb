' Inserts one row into a customer pro-forma invoice inside a transaction the caller already
' opened, then runs the follow-up steps on that row. The public insert validates the customer,
' works out the customs tariff, the company-currency prices, the discounted totals and, for some
' units, the weight. It passes these to the private SQL writer, which returns the new row key.
' That key then drives the payment-discount update, the user and product notes, the header refresh
' and the reference calculation. The other methods here open their own connection when called on
' their own, and all of them share one cascading-discount routine.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureProforma
    'GESTIONE Fatture proforma clienti

    'RIGHE

    Public Function InserisciRigaFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ChiaveFattura As Integer, NumeroFattura As String, DataFattura As Integer, ChiaveRigaOrdine As Integer, ChiaveOrdine As Integer, CausaleVendita As String, Intestatario As String, ClienteFatturazione As String, Valuta As String, Cambio As Decimal, DataConsegnaRichiesta As Integer, TipoProdotto As String, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, Prodotto As String, UnitaMisura As String, Quantita As Decimal, Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, ScontoNC As Decimal, Riferimenti As String, DataRiferimenti As Integer, CodiceIva As String, Peso As Decimal, Colli As Decimal, Optional Nota As String = "", Optional RiportaSuFattura As Boolean = False,
                                                  Optional Omaggio As Boolean = False, Optional AggiornaTestataFattura As Boolean = True, Optional InserisciImballoProdotto As Boolean = True, Optional DescProdotto As String = "", Optional Consorzio As String = "", Optional Associazione As String = "", Optional AreaManager As String = "", Optional CalcolaReferenza As Boolean = False, Optional UMVendita As String = "", Optional QuantitaVendita As Decimal = 0, Optional PrezzoVendita As Decimal = 0, Optional ChiaveRigaOfferta As Integer = 0, Optional ChiaveOfferta As Integer = 0, Optional ScontoPag As Decimal = 0, Optional MadeIn As String = "", Optional OriPrefEu As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato) As Integer
        ' Every failure below is raised as an exception, logged in the Catch and turned into -1.
        ' This method never commits or rolls back the transaction it is given, so after -1 the
        ' caller must roll back whatever was already written.
        Dim cmd As OdbcCommand
        Dim dr As OdbcDataReader
        Try
            Dim objFunProdotti As New FunzioniProdotti(Me.Login)
            Dim objfunebs As New FunzioniElementi(Me.Login)
            Dim objfunane As New FunzioniAnagrafiche(Me.Login)

            ' Only the customer's code and language are used later. A blank code means the
            ' customer was not found, so the method stops before anything is written.
            Dim anaele As FunzioniElementi.AnagraficaElementi = objfunebs.PrelevaAnagraficaElementi(DBdataRead, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (anaele.Codice & "").Trim = "" Then
                Me.Utility.LogRecord("cliente mancante", Intestatario, TelnoVan.TelnoVan.LogLevel.Error_I, "PWNET")
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' This is the list price converted to company currency, and it is converted only when
            ' the currencies differ and a rate was given. For example, 120 at a rate of 1.2
            ' becomes 100. It is computed before a zero rate is replaced by 1, so a zero rate
            ' leaves the price unchanged.
            Dim PrezzoValAzienda As Decimal = Prezzo
            If Me.Login.ValutaAzienda <> Valuta AndAlso Cambio <> 0 Then
                PrezzoValAzienda = Prezzo / Cambio
            End If

            Dim tariffadoganale As String
            ' The lookup reports failure through this sentinel string, not by throwing, so it is
            ' checked and rethrown here to stop the insert.
            tariffadoganale = objfunane.CalcolaTariffaDoganale(DBdataRead, Prodotto, DataFattura, Intestatario)
            If tariffadoganale = "Er_CalcolaTariffaDoganale" Then
                Throw New Exception("Er_CalcolaTariffaDoganale")
            End If

            ' The discounted unit price comes from the sales-unit price (PrezzoVendita), not
            ' Prezzo. Only discounts 1 to 9 are applied, and ScontoNC has no effect on it.
            Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaFatturaProforma(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
            Dim PrezzoScontatoValAzienda As Decimal = PrezzoScontato

            ' A zero rate is stored as 1, and the company-currency price then equals the
            ' pro-forma's price. Otherwise the price is divided by the rate and rounded to 6
            ' decimals, so 85.5 at a rate of 1.1 gives 77.727273.
            If Cambio = 0 Then
                Cambio = 1
            Else
                PrezzoScontatoValAzienda = Math.Round(PrezzoScontato / Cambio, 6, MidpointRounding.AwayFromZero)
            End If
            ' Totals are rounded to 2 decimals: VaTot in the pro-forma's currency, VaTotVa in the
            ' company's, where 77.727273 × 3 = 233.181819 becomes 233.18.
            Dim VaTot As Decimal = Math.Round(PrezzoScontato * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            Dim VaTotVa As Decimal = Math.Round(PrezzoScontatoValAzienda * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            ' For a warehouse product whose sales unit is found in the weight-unit table, the
            ' sales quantity is converted and replaces the Peso the caller passed. The converter
            ' signals failure with -1.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoMagazzino AndAlso (Me.Utility.GetCodeValue(DBdataRead, "an_unitmisurapeso", UMVendita, "CODICE", "CODICE", True, Nothing, "", -1) & "").trim <> "" Then
                Dim QuantitaConvertita As Decimal = Me.Utility.ConversionePesoProdotti(DBdataRead, UMVendita, QuantitaVendita)
                If QuantitaConvertita = -1 Then
                    Throw New Exception("er_ ConversionePesoProdotti")
                End If
                Peso = QuantitaConvertita
            End If

            ' Both payment-discount amounts are written as zero here. They are filled in
            ' afterwards by the recalculation, which needs the new row key.
            Dim ChiaveRigaFattura As Integer = InserisciRigaFatturaProforma_Dati(DBdata, DBdataTran, ChiaveFattura, NumeroFattura, DataFattura, ChiaveRigaOrdine, ChiaveOrdine,
                                                                                 CausaleVendita, Intestatario, ClienteFatturazione, Valuta, DataConsegnaRichiesta,
                                                                                 TipoProdotto, TipoRiga, Prodotto, UnitaMisura, Quantita,
                                                                                 Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC,
                                                                                 Riferimenti, DataRiferimenti, CodiceIva, Peso, Colli, Omaggio, Cambio, PrezzoValAzienda, tariffadoganale, DescProdotto, Consorzio, Associazione, AreaManager,
                                                                                 VaTot, VaTotVa,
                                                                                 UMVendita, QuantitaVendita, PrezzoVendita, ChiaveRigaOfferta, ChiaveOfferta, 0D, 0D, MadeIn, OriPrefEu)

            ' The writer returns -1 on any failure, so a key that is not positive aborts the
            ' remaining steps.
            If ChiaveRigaFattura <= 0 Then
                Throw New Exception("er_InserisciRigaFatturaProforma")
            End If

            ' The recalculation receives the same rounded totals that were just stored, so the
            ' discount is a percentage of the 2-decimal line total.
            If ScontoPag > 0 Then
                If Not RicalcolaScontoPagamentoRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaFattura, TipoRiga, Prodotto, VaTot, VaTotVa, ScontoPag, Omaggio) Then
                    Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaProforma_" & ChiaveRigaFattura)
                End If
            End If
            ' A user note is added only when it has visible text. Whether it is printed on the
            ' invoice follows RiportaSuFattura.
            If (Nota & "").Trim <> "" Then
                If Not InserisciNotaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, Nota, FunzioniCommenti.TipoNota.Utente, RiportaSuFattura) Then
                    Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                End If
            End If

            ' Product notes are read through the same transaction. A note is copied only if its
            ' document-type field contains FATTURAVENDITA and its language is blank or matches the
            ' customer's language, ignoring case. Copied notes are always marked to be printed.
            Dim noteListProdotti As ArrayList = objFunProdotti.RecuperaNote(DBdata, DBdataTran, Prodotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            For Each itmNota As FunzioniCommenti.Nota In noteListProdotti
                If (itmNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso Not itmNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") = -1 Then
                    If (itmNota.CampiCodice("LINGUA") & "").trim = "" OrElse (itmNota.CampiCodice("LINGUA") & "").trim.ToLower = anaele.Lingua.ToLower Then
                        If Not InserisciNotaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, itmNota.pa, FunzioniCommenti.TipoNota.RiportataDaProdotto, True) Then
                            Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                        End If
                    End If
                End If

            Next

            ' This flag currently triggers no work, whatever its value.
            If InserisciImballoProdotto Then
            End If

            ' The header is refreshed after each row unless the caller turns this off. Callers
            ' that add several rows can pass False and refresh the header once at the end. The
            ' last argument is True only for warehouse products and transport arrivals.
            If AggiornaTestataFattura Then
                If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, True, TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoMagazzino OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArrivoTrasporto) Then
                    Throw New Exception("er_AggiornaTestataFatturaProforma")
                End If
            End If

            ' References are computed only when asked and only for warehouse products, using the
            ' key of the row just inserted.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoMagazzino AndAlso CalcolaReferenza Then
                If Not CalcolaReferenzeRigaProforma(DBdata, DBdataTran, Prodotto, ChiaveFattura, ChiaveRigaFattura, Intestatario, DataFattura) Then
                    Throw New Exception("Er_CalcolaReferenzeRigaProforma")
                End If
            End If

            Return ChiaveRigaFattura

        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the row with one INSERT built as text and returns the new CHIAVE, or -1 on failure.
    ''' Every value is already computed by the caller; the only adjustment here is the quantity of
    ''' expense and free-text rows.
    ''' </summary>
    Private Function InserisciRigaFatturaProforma_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveFattura As Integer, NumeroFattura As String, DataFattura As Integer, ChiaveRigaOrdine As Integer, ChiaveOrdine As Integer, CausaleVendita As String, Intestatario As String, ClienteFatturazione As String, Valuta As String, DataConsegnaRichiesta As Integer, TipoProdotto As String, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, Prodotto As String, UnitaMisura As String, Quantita As Decimal, Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, ScontoNC As Decimal, Riferimenti As String, DataRiferimenti As Integer, CodiceIva As String, Peso As Decimal, Colli As Decimal, Omaggio As Boolean, Cambio As Decimal, PrezzoValAzienda As Decimal, TariffaDoganale As String, DescProdotto As String, Consorzio As String, Associazione As String, AreaManager As String, VaTot As Decimal, VaTotVa As Decimal, UMVendita As String, QuantitaVendita As Decimal, PrezzoVendita As Decimal, ChiaveRigaOfferta As Integer, ChiaveOfferta As Integer, VaScontoPag As Decimal, VaScontoPagVa As Decimal, MadeIn As String, OriPrefEu As FunzioniProdotti.OriginePreferenziale) As Integer
        Dim cmd As OdbcCommand
        Try
            ' Without a valid license nothing is written, and the method returns -1 through the
            ' Catch.
            If Me.Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            ' Expense and free-text rows are always stored with quantity 1, whatever quantity was
            ' passed.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoLibero Then
                Quantita = 1
            End If


            Dim CmdString As String = "INSERT INTO dt_fatpro_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            CmdString = CmdString & "TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,DATACREAZIONERIGA,CAUSALE,"
            CmdString = CmdString & "DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,UM,QUANTITA,PREZZO,"
            CmdString = CmdString & "SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,"
            CmdString = CmdString & "RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CODICEIVA,CHIAVEORDINE,CHIAVERIGAORDINE,CHIAVEFATTURA,NUMEROFATTURA,DATAFATTURA,PESO,COLLI,"
            CmdString = CmdString & "ORDINAMENTO,OMAGGIO,CAMBIO,PREZZOVALAZIENDA,TARIFFADOGANALE,CONSORZIO,ASSOCIAZIONE,AREAMANAGER,VATOT,VATOTVA,UMVEN,QTAVEN,PRZVEN,"
            CmdString = CmdString & "CHIAVERIGAOFFERTA,CHIAVEOFFERTA,VASCONTOPAG,VASCONTOPAGVA,MADEIN,ORIPREFEU)"
            ' USERINUSE receives the session ID. This is what lets the key be read back after the
            ' insert. INUSE is 0 and PRGINUSE and STATO are empty.
            CmdString = CmdString & " VALUES(" & "0" & ",'" & Replace(Me.Login.SessionID, "'", "''") & "','',CURRENT_TIMESTAMP,'" & Replace(Me.Login.Utente, "'", "''") & "','" & Replace(Me.Login.ApplicazioneDelTab, "'", "''") & "','" & Replace(Me.Login.Azienda, "'", "''") & "','',"
            ' The key is the table-wide maximum plus 1, or 1 when the table is empty, and it is
            ' computed by the database during the insert itself.
            CmdString = CmdString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatpro_rows AS NEWK),"
            ' Most text values go through ValidateString. Some, such as the VAT code, invoice
            ' number and tariff, only have their single quotes doubled so they stay inside the SQL
            ' literal.
            CmdString = CmdString & "'" & Me.Utility.ValidateString(TipoProdotto, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            CmdString = CmdString & "'" & Me.Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            CmdString = CmdString & "'" & Me.Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            CmdString = CmdString & "'" & Me.Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            ' The creation date is the server's current date as an eight-digit year-month-day
            ' number, not the invoice date.
            CmdString = CmdString & Date.Now.ToString("yyyyMMdd") & ","
            CmdString = CmdString & "'" & Me.Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            CmdString = CmdString & DataConsegnaRichiesta & ","
            CmdString = CmdString & "'" & Me.Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            CmdString = CmdString & "'" & Me.Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            ' The row type is written as its integer value but inside quotes.
            CmdString = CmdString & "'" & CInt(TipoRiga) & "',"
            CmdString = CmdString & "'" & Me.Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            ' Decimals are rounded to 6 places and any comma is replaced by a dot, so a value
            ' formatted as 12,5 under a comma-decimal culture reaches SQL as 12.5.
            CmdString = CmdString & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & "'" & Me.Utility.ValidateString(Riferimenti, TelnoVan.TelnoVan.MatchType.String_AlfaNumerico) & "',"
            CmdString = CmdString & DataRiferimenti & ","
            CmdString = CmdString & "'" & Replace(CodiceIva, "'", "''") & "',"

            CmdString = CmdString & ChiaveOrdine & ","
            CmdString = CmdString & ChiaveRigaOrdine & ","
            CmdString = CmdString & ChiaveFattura & ","
            CmdString = CmdString & "'" & Replace(NumeroFattura, "'", "''") & "',"
            CmdString = CmdString & DataFattura & ","

            ' Weight and packages are not rounded, unlike the other decimals, but they get the
            ' same comma-to-dot replacement.
            CmdString = CmdString & Peso.ToString.Replace(",", ".") & ","
            CmdString = CmdString & Colli.ToString.Replace(",", ".") & ","
            ' The sort position is the highest position among rows of the same invoice plus 1, so
            ' the first row of an invoice gets 1 and each later row goes last.
            CmdString = CmdString & "(SELECT COALESCE(MAX(ORDINAMENTO)+1,1) FROM dt_fatpro_rows AS NEWORD WHERE CHIAVEFATTURA=" & ChiaveFattura & "),"
            CmdString = CmdString & Me.Utility.Convert_BooleanToInt(Omaggio) & ","
            CmdString = CmdString & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(PrezzoValAzienda, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & "'" & Replace(TariffaDoganale, "'", "''") & "',"

            CmdString = CmdString & "'" & Replace(Consorzio, "'", "''") & "',"
            CmdString = CmdString & "'" & Replace(Associazione, "'", "''") & "',"
            CmdString = CmdString & "'" & Replace(AreaManager, "'", "''") & "',"
            CmdString = CmdString & Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(VaTotVa, 6).ToString.Replace(",", ".") & ","

            CmdString = CmdString & "'" & Me.Utility.ValidateString(UMVendita, TelnoVan.TelnoVan.MatchType.String_AlfaNumerico) & "',"
            CmdString = CmdString & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","

            CmdString = CmdString & ChiaveRigaOfferta & ","
            CmdString = CmdString & ChiaveOfferta & ","

            CmdString = CmdString & Math.Round(VaScontoPag, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & Math.Round(VaScontoPagVa, 6).ToString.Replace(",", ".") & ","

            CmdString = CmdString & "'" & Me.Utility.ValidateString((MadeIn & "").Trim, TelnoVan.TelnoVan.MatchType.String_Normal) & "',"
            CmdString = CmdString & CInt(OriPrefEu) & ")"

            cmd = New OdbcCommand(CmdString, DBdata, DBdataTran)

            ' Exactly one affected row counts as success. Any other count is treated as a failure.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaFatturaProforma_Dati")
            End If

            ' The new key is recovered as the highest CHIAVE among rows tagged with this session
            ' ID, read in the same transaction. In normal use this is the row just inserted.
            CmdString = "SELECT MAX(CHIAVE) FROM dt_fatpro_rows WHERE USERINUSE = '" & Replace(Me.Login.SessionID, "'", "''") & "'"
            cmd = New OdbcCommand(CmdString, DBdata, DBdataTran)
            Dim CodiceChiave As Integer = CInt(cmd.ExecuteScalar)
            Return CodiceChiave

        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' A standalone version that opens its own connection and transaction on the company database.
    ''' It commits only when the transactional overload succeeds and rolls back otherwise. The
    ''' Finally block closes the connection on every path.
    ''' </summary>
    Public Function RicalcolaScontoPagamentoRigaFatturaProforma(ChiaveRiga As Integer, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, Prodotto As String, vaTot As Decimal, vaTotVa As Decimal, ScontoPag As Decimal, Omaggio As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RicalcolaScontoPagamentoRigaFatturaProforma(DBData, DBDataTran, ChiaveRiga, TipoRiga, Prodotto, vaTot, vaTotVa, ScontoPag, Omaggio) Then
                Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaProforma_" & ChiaveRiga)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch EX As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Computes the payment-discount amounts for one row and always writes them, so a row that no
    ''' longer qualifies has both amounts reset to zero. Returns False after logging if the voucher
    ''' lookup or the update fails.
    ''' </summary>
    Public Function RicalcolaScontoPagamentoRigaFatturaProforma(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                       ChiaveRiga As Integer, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo,
                                                       Prodotto As String, vaTot As Decimal, vaTotVa As Decimal, ScontoPag As Decimal, omaggio As Boolean) As Boolean
        Try
            Dim vaScontoPag As Decimal = 0
            Dim vaScontoPagVa As Decimal = 0
            ' A discount applies only when the row is not a gift or free-text type, is not flagged
            ' as a gift, and the percentage is positive.
            If TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio AndAlso TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoLibero Then
                If omaggio = False Then
                    If ScontoPag > 0 Then
                        Dim daScontoPag As Boolean = False
                        ' Warehouse products and transport arrivals always qualify. An expense row
                        ' qualifies only if its expense voucher has appScontoPag set, and a
                        ' voucher that is not found stops the method. Any other row type gets
                        ' zero.
                        If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoMagazzino OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArrivoTrasporto Then
                            daScontoPag = True
                        ElseIf TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa Then
                            Dim objFunAna As New FunzioniAnagrafiche(Me.Login)
                            Dim vds As FunzioniAnagrafiche.VoceDiSpesa = objFunAna.RecuperaVoceDiSpesa(DBData, DBDataTran, Prodotto)
                            If (vds.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaVoceDiSpesa_" & Prodotto)
                            End If
                            If vds.appScontoPag Then daScontoPag = True
                        End If
                        If daScontoPag Then
                            ' This is a plain percentage of each total, rounded to 6 decimals only
                            ' when written. For example, 233.18 at 2% gives 4.6636.
                            vaScontoPag = (vaTot * ScontoPag) / 100
                            vaScontoPagVa = (vaTotVa * ScontoPag) / 100
                        End If
                    End If
                End If
            End If

            Dim CmdString As String = "UPDATE dt_fatpro_rows "
            CmdString = CmdString & " SET PWDATA=CURRENT_TIMESTAMP,"
            CmdString = CmdString & " PWUTENTE='" & Replace(Me.Login.Utente, "'", "''") & "',"
            CmdString = CmdString & " PWPROGRAMMA='" & Replace(Me.Login.ApplicazioneDelTab, "'", "''") & "',"

            CmdString = CmdString & " VASCONTOPAG=" & Math.Round(vaScontoPag, 6).ToString.Replace(",", ".") & ","
            CmdString = CmdString & " VASCONTOPAGVA=" & Math.Round(vaScontoPagVa, 6).ToString.Replace(",", ".")

            ' The update targets one row by key and must affect exactly one row, so a missing key
            ' returns False.
            CmdString = CmdString & " WHERE CHIAVE=" & ChiaveRiga
            Dim cmd As New OdbcCommand(CmdString, DBData, DBDataTran)
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaProforma_" & ChiaveRiga)
            End If
            Return True
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection, reads the row without a transaction and returns its discounted
    ''' unit price. When an error occurs it is logged and the function returns without setting a
    ''' value, which for Decimal is 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaFatturaProforma(ChiaveRigaFattura As Integer) As Decimal
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim risultato As Decimal = Me.CalcolaPrezzoScontatoRigaFatturaProforma(DBdata, DBDataTran, ChiaveRigaFattura)
            DBdata.Close()
            Return risultato
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the row through the given connection without a transaction and delegates to the
    ''' row-based overload.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaFatturaProforma(ByRef DBdata As OdbcConnection, ChiaveRigaFattura As Integer) As Decimal
        Try
            Dim RigaFattura As FunzioniFattureProforma.RigaFatturaProforma = Me.RecuperaRigaFatturaProforma(DBdata, Nothing, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            Return CalcolaPrezzoScontatoRigaFatturaProforma(RigaFattura)
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
        End Try

    End Function

    ''' <summary>
    ''' The same as the previous overload, but the row is read inside the caller's transaction, so
    ''' rows not yet committed can be priced.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRigaFattura As Integer) As Decimal
        Try
            Dim RigaFattura As FunzioniFattureProforma.RigaFatturaProforma = Me.RecuperaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            Return CalcolaPrezzoScontatoRigaFatturaProforma(RigaFattura)
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
        End Try

    End Function

    ''' <summary>
    ''' Uses the row's stored Prezzo with its nine discounts. ScontoNC and the payment discount are
    ''' not part of this price.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaFatturaProforma(RigaFatturaProforma As FunzioniFattureProforma.RigaFatturaProforma) As Decimal
        Try
            Return CalcolaPrezzoScontatoRigaFatturaProforma(RigaFatturaProforma.Prezzo, RigaFatturaProforma.Sconto1, RigaFatturaProforma.Sconto2,
                                                            RigaFatturaProforma.Sconto3, RigaFatturaProforma.Sconto4, RigaFatturaProforma.Sconto5,
                                                            RigaFatturaProforma.Sconto6, RigaFatturaProforma.Sconto7, RigaFatturaProforma.Sconto8, RigaFatturaProforma.Sconto9)
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Applies the nine percentages in cascade, each to what remains after the previous ones. For
    ''' example, 100 with 10 and 5 gives 90, then 85.5, a total of 14.5% and not 15%. The order
    ''' makes no difference to the result. No rounding happens here, so callers round.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaFatturaProforma(Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal,
                                                         Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal,
                                                         Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal) As Decimal
        Try
            Dim risultato As Decimal = 0D
            risultato = Prezzo
            ' A zero price skips all discounts. A zero percentage is skipped. A negative
            ' percentage raises the price, and 100 removes the price entirely.
            If risultato <> 0D Then
                If Sconto1 <> 0D Then
                    risultato -= (risultato * Sconto1) / 100D
                End If
                If Sconto2 <> 0D Then
                    risultato -= (risultato * Sconto2) / 100D
                End If
                If Sconto3 <> 0D Then
                    risultato -= (risultato * Sconto3) / 100D
                End If
                If Sconto4 <> 0D Then
                    risultato -= (risultato * Sconto4) / 100D
                End If
                If Sconto5 <> 0D Then
                    risultato -= (risultato * Sconto5) / 100D
                End If
                If Sconto6 <> 0D Then
                    risultato -= (risultato * Sconto6) / 100D
                End If
                If Sconto7 <> 0D Then
                    risultato -= (risultato * Sconto7) / 100D
                End If
                If Sconto8 <> 0D Then
                    risultato -= (risultato * Sconto8) / 100D
                End If
                If Sconto9 <> 0D Then
                    risultato -= (risultato * Sconto9) / 100D
                End If
            End If
            Return risultato
        Catch EX As Exception
            Me.Utility.LogRecord(EX, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
