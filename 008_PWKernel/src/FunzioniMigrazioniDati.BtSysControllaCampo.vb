' Validates one named cell of a record read from the temporary import tables. It normalizes the
' cell text in place and returns an empty string when the cell passes, or an error text ending in
' a comma when it fails. The cell name selects a check kind, and blank values are then defaulted
' or rejected. Each kind runs its own rule: parsing, existence counts on lookup tables through the
' caller's ODBC connection and transaction, registry lookups through FunzioniElementi and
' FunzioniProdotti, or a price-list bracket lookup through FunzioniListini. Provenienza picks date
' formats, code prefixes and decoding helpers per source, and ArrayBolle carries state between
' calls so repeated document keys are reported.
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniElementi
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniGeoTab
Imports PWKernel.FunzioniCategorie
Imports System.Globalization
Imports OfficeOpenXml

Partial Public Class FunzioniMigrazioniDati

#Region "Metodi e Funzioni Condivise"

    ''' <summary>
    ''' Controlla i dati dalle tabelle temporanee
    ''' </summary>
    Public Function BTSYS_ControllaCampo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal NomeCella As String, ByRef ValoreCella As String, ByVal CodiceEleTab As String, ByVal DescEleTab As String, ByVal CodProdTab As String, ByVal QtaProdTab As Decimal, ByVal DataBolla As Integer, ByVal Impianto As String, ByVal Provenienza As String, ByRef ArrayBolle As ArrayList, ByVal CellaTemporaneo As Boolean, ByRef DataBollaToCheck As String, ByRef ElementoToCheck As String) As String
        ' The whole check runs inside one Try. Any exception from a query or lookup, including the
        ' one thrown on purpose for an unknown plant, is logged and returned as an error text
        ' instead of reaching the caller. ValoreCella, ArrayBolle and DataBollaToCheck are ByRef,
        ' so the caller also sees the normalized value, the grown key list and the converted date.
        Try
            ' Reused for every SQL text built below. Only the branch picked by TipoCella runs a
            ' query.
            Dim SoloTest As String = ""
            Dim Comando As OdbcCommand = Nothing
            ' Holds the COUNT(*) result of the existence checks. The Object from ExecuteScalar is
            ' converted implicitly to Integer.
            Dim EsisteRecord As Integer = 0
            ' These helpers are built with the same Login as this instance. Every lookup they
            ' perform goes through the DBData connection and DBDataTran transaction passed in, so
            ' they read the same transactional view as the SQL run here.
            Dim FunEle As New FunzioniElementi(Me.Login)
            Dim FunProd As New FunzioniProdotti(Me.Login)
            Dim FunAna As New FunzioniAnagrafiche(Me.Login)
            ' Holds the fully qualified registry code built for the client, destination, supplier
            ' and carrier checks. It starts empty, so a source with no matching branch looks up an
            ' empty code.
            Dim CodiceCliente As String = ""
            Dim TipoCella As String = ""
            ' When True, a blank cell is not simply skipped. The block after the mapping either
            ' defaults it to "0" or rejects it as an empty cell.
            Dim RecuperaSoloNull As Boolean = False
            Dim AnagraficheEle As New FunzioniElementi.AnagraficaElementi

            ' Each of these Select blocks tests NomeCella against one list of column names and
            ' sets the check kind. No name appears in two lists, so at most one assignment
            ' happens. A name in none of the lists leaves TipoCella empty, no case below matches,
            ' and the function returns "" (accepted).
            Select Case NomeCella
                Case "aut_bet", "aut_pom"
                    TipoCella = "autista"
            End Select
            Select Case NomeCella
                Case "cod_bet"
                    TipoCella = "betoniera"
            End Select
            Select Case NomeCella
                Case "cod_pom"
                    TipoCella = "pompa"
            End Select
            Select Case NomeCella
                Case "listino"
                    TipoCella = "listino"
            End Select
            Select Case NomeCella
                Case "cod_vet", "cod_vetp"
                    TipoCella = "vettore"
            End Select
            ' A payment code is flagged RecuperaSoloNull but is not numeric, so a blank payment
            ' cell is rejected as an empty cell further down.
            Select Case NomeCella
                Case "cod_pag"
                    TipoCella = "pagamento"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "nr_bolla"
                    TipoCella = "bolle"
                    RecuperaSoloNull = True
            End Select
            ' Both date columns share the "datetoint" check, which only validates the text. The
            ' value is not converted here.
            Select Case NomeCella
                Case "data", "d_ritiro"
                    TipoCella = "datetoint"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "h_bolla", "harrcant", "h_st_sca", "h_ed_sca", "h_st_can", "harrcent", "dt_0001", "dt_0002", "dt_0003", "dt_0004", "dt_0005", "h_ritiro", "st_h", "ed_h"
                    TipoCella = "time"
                    RecuperaSoloNull = True
            End Select
            ' The "int" kind also covers flag-like columns such as stampata or tipo_bo. A blank
            ' cell in any of them becomes "0" before parsing.
            Select Case NomeCella
                Case "tsca_max", "tsca_tot", "calc_sos", "km_perc", "h2o_agg", "sosta", "dos_cem", "spec_01", "spec_02", "tipo_bo", "stampata", "prt_cic", "nr_ciclo", "t_amb", "t_notte", "radiale"
                    TipoCella = "int"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "tp_prd01", "tp_prd02", "tp_prd03", "tp_prd04", "tp_prd05"
                    TipoCella = "tipoprodotto"
            End Select
            ' These two PLC fields accept only the exact texts 0 and 1, checked later.
            Select Case NomeCella
                Case "tamb_plc", "tnot_plc"
                    TipoCella = "enumplc"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "cod_cli"
                    TipoCella = "cliente"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "cod_dst"
                    TipoCella = "destinazione"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "m3_resi", "mas_vol", "diam_ine", "rapp_hc", "spec_ps1", "spec_ps2", "m3mancar", "m3o_ord", "m3o_cons", "m3o_left", "upd_ps01", "upd_ps02", "upd_ps03", "upd_ps04", "upd_ps05", "cic_m3", "m3_pomp", "a_perc01", "a_perc02", "a_perc03", "a_perc04", "m3", "ps_prd", "ps_prd01", "ps_prd02", "ps_prd03", "ps_prd04", "ps_prd05", "a_pes_01", "a_pes_02", "a_pes_03", "a_pes_04"
                    TipoCella = "decimal"
                    RecuperaSoloNull = True
            End Select
            ' The temporary-record flags are checked only against CellaTemporaneo. A blank flag is
            ' rejected as an empty cell because "temp" gets no default.
            Select Case NomeCella
                Case "cli_tmp", "dst_tmp"
                    TipoCella = "temp"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "fin_get"
                    TipoCella = "finegetto"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "pomp_on", "ine_cli", "cem_cli", "add_cli", "fuori_or", "extra", "ecc_km", "man_car"
                    TipoCella = "boolean"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "annofisc"
                    TipoCella = "year"
                    RecuperaSoloNull = True
            End Select
            ' Unit-of-measure cells are not flagged RecuperaSoloNull. An empty unit is therefore
            ' allowed, and only a non-empty value (after per-source decoding) must exist in
            ' an_unitmisura.
            Select Case NomeCella
                Case "um_frm", "un_prd", "un_prd01", "un_prd02", "un_prd03", "un_prd04", "un_prd05", "add_um01", "add_um02", "add_um03", "add_um04"
                    TipoCella = "unitamisura"
            End Select
            Select Case NomeCella
                Case "causale"
                    TipoCella = "causale"
            End Select
            Select Case NomeCella
                Case "trasport", "trasp"
                    TipoCella = "modsped"
            End Select
            Select Case NomeCella
                Case "cartrasp"
                    TipoCella = "modcons"
            End Select
            ' Product cells are checked only when non-empty. The price list is checked separately
            ' under the "listino" kind, using CodProdTab, not this cell.
            Select Case NomeCella
                Case "cd_prd", "cd_prd01", "cd_prd02", "cd_prd03", "cd_prd04", "cd_prd05", "add_01", "add_02", "add_03", "add_04", "cod_fatt"
                    TipoCella = "prodotto"
            End Select
            Select Case NomeCella
                Case "id_imp"
                    TipoCella = "impianto"
            End Select
            Select Case NomeCella
                Case "cod_for"
                    TipoCella = "fornitore"
                    RecuperaSoloNull = True
            End Select
            Select Case NomeCella
                Case "causaleacq"
                    TipoCella = "causaleacq"
            End Select

            'aggiustamento dati per tipo celle
            If RecuperaSoloNull = True Then
                ' The condition is True for "decimal", "year" and "int". For these kinds a blank
                ' value becomes "0", so "" parses as zero and a blank year passes the 0..9999
                ' range.
                If Not (TipoCella <> "decimal" AndAlso TipoCella <> "year") OrElse TipoCella = "int" Then
                    If ((ValoreCella & "").Trim = "") Then
                        ValoreCella = "0"
                    End If
                Else
                    ' For flags, blank and "false" become "0", "true" and "x" become "1"
                    ' (case-insensitive, trimmed), and any other text is left for the boolean
                    ' parse to reject.
                    If TipoCella = "boolean" Then
                        If ((ValoreCella & "").Trim = "") Then
                            ValoreCella = "0"
                        Else
                            If ValoreCella.ToLower.Trim = "false" Then
                                ValoreCella = "0"
                            ElseIf ValoreCella.ToLower.Trim = "true" OrElse ValoreCella.ToLower.Trim = "x" Then
                                ValoreCella = "1"
                            End If
                        End If
                    Else
                        ' Every other kind flagged RecuperaSoloNull rejects a blank cell at this
                        ' point. That covers date, time, document number, payment, client,
                        ' destination, supplier, PLC enum, temp and finegetto. Their case branches
                        ' therefore always receive non-blank text.
                        If ((ValoreCella & "").Trim = "") Then
                            Return NomeCella & "  cella vuota,"
                        End If
                    End If
                End If
            End If


            ' Each case returns at the first failure. Reaching the end of the Select means the
            ' cell passed, possibly with ValoreCella rewritten to its normalized form.
            Select Case TipoCella
                Case "autista"

                    If (ValoreCella & "").Trim <> "" Then
                        ' The value goes through Utility.ValidateString in exact-match mode before
                        ' it is placed inside the quoted SQL literal.
                        SoloTest = "SELECT COUNT(*) FROM an_garrorel_autisti WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        ' When the raw code is not found, a numeric code is retried left-padded
                        ' with zeros to three digits, and the padded form is written back on
                        ' success. Example: "7" is missing, "007" exists, so ValoreCella becomes
                        ' "007". PadLeft never truncates, so "1234" is retried unchanged.
                        If EsisteRecord = 0 Then
                            'non trovo l'autista con quel codice allora provo a mettere prima del codice autista uno 0
                            Dim IntValoreCella As Integer = 0
                            If Integer.TryParse(ValoreCella.Trim, IntValoreCella) Then
                                SoloTest = "SELECT COUNT(*) FROM an_garrorel_autisti WHERE CODICE='" & Utility.ValidateString(IntValoreCella.ToString.PadLeft(3, "0"), TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                                Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                                EsisteRecord = Comando.ExecuteScalar()
                                If EsisteRecord = 0 Then
                                    Return NomeCella & " " & ValoreCella & " autista non trovato,"
                                Else
                                    ValoreCella = IntValoreCella.ToString.PadLeft(3, "0")
                                End If
                            Else
                                ' Non-numeric codes get no padded retry and fail straight away.
                                Return NomeCella & " " & ValoreCella & " autista non trovato,"
                            End If
                        End If
                    End If

                ' Same two-step lookup as for drivers, against an_garrorel_betoniere: exact code
                ' first, then the three-digit zero-padded integer form, which replaces the cell
                ' value when it matches.
                Case "betoniera"

                    If (ValoreCella & "").Trim <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_garrorel_betoniere WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Dim IntValoreCella As Integer = 0
                            If Integer.TryParse(ValoreCella.Trim, IntValoreCella) Then
                                SoloTest = "SELECT COUNT(*) FROM an_garrorel_betoniere WHERE CODICE='" & Utility.ValidateString(IntValoreCella.ToString.PadLeft(3, "0"), TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                                Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                                EsisteRecord = Comando.ExecuteScalar()
                                If EsisteRecord = 0 Then
                                    Return NomeCella & " " & ValoreCella & " betoniera non trovata,"
                                Else
                                    ValoreCella = IntValoreCella.ToString.PadLeft(3, "0")
                                End If
                            Else
                                Return NomeCella & " " & ValoreCella & " betoniera non trovata,"
                            End If
                        End If
                    End If

                ' Same two-step lookup against an_garrorel_pompe, normalizing a matching numeric
                ' code to three digits.
                Case "pompa"

                    If (ValoreCella & "").Trim <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_garrorel_pompe WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Dim IntValoreCella As Integer = 0
                            If Integer.TryParse(ValoreCella.Trim, IntValoreCella) Then
                                SoloTest = "SELECT COUNT(*) FROM an_garrorel_pompe WHERE CODICE='" & Utility.ValidateString(IntValoreCella.ToString.PadLeft(3, "0"), TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                                Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                                EsisteRecord = Comando.ExecuteScalar()
                                If EsisteRecord = 0 Then
                                    Return NomeCella & " " & ValoreCella & " pompa non trovata,"
                                Else
                                    ValoreCella = IntValoreCella.ToString.PadLeft(3, "0")
                                End If
                            Else
                                Return NomeCella & " " & ValoreCella & " pompa non trovata,"
                            End If
                        End If
                    End If

                ' Checks that a sales price bracket exists for the row's product (CodProdTab) and
                ' element (CodiceEleTab) on DataBolla for quantity QtaProdTab. The cell's own text
                ' is not read. A missing product or element produces no error, and only a bracket
                ' with ChiaveListino <= 0 is reported.
                Case "listino"

                    Dim UmListino As String = ""
                    ' DataBolla must be accepted by Utility.IsDate. Otherwise the row is reported
                    ' as having no price list, before any lookup is made.
                    If Not Utility.IsDate(DataBolla) Then
                        Return "listino non presente per il prodotto " & CodProdTab & ","
                    End If

                    'dati della riga in elaborazione
                    Dim ProdottoRiga As New FunzioniProdotti.Prodotto

                    'recupero prodotto
                    If (CodProdTab & "").Trim <> "" Then
                        ' PrelevaProdotto returns a structure with an empty Codice when the
                        ' product is unknown. That empty code is what the next test uses to skip
                        ' the price check.
                        ProdottoRiga = FunProd.PrelevaProdotto(DBData, DBDataTran, CodProdTab, False, False)
                        If (ProdottoRiga.Codice & "").Trim <> "" Then

                            'dati della riga in elaborazione
                            AnagraficheEle = FunEle.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceEleTab, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                            ' The element is loaded without addresses. Only its financial
                            ' attributes, type and grouping codes are used below.
                            If (AnagraficheEle.Codice & "").Trim <> "" Then

                                'verifico se devo utilizzare un listino sepcifico sull'elemento
                                If AnagraficheEle.AttributiFinanziari.Codice > 0 AndAlso (AnagraficheEle.AttributiFinanziari.ListinoVendita IsNot Nothing AndAlso AnagraficheEle.AttributiFinanziari.ListinoVendita.Trim <> "") Then
                                    UmListino = AnagraficheEle.AttributiFinanziari.ListinoVendita
                                End If

                                Dim FunListini As New FunzioniListini(Me.Login)

                                'preparo inizializzo la struttura scaglione
                                Dim ScaglioneListino As New FunzioniListini.Scaglione

                                ' TROVA SCAGLIONE LISTINO PER ELEMENTO TABELLA
                                Dim MagaImpegno As String = ""
                                Dim ImpiantoProduzione As ImpiantoProduzione
                                If Not ProdottoRiga.Codice Is Nothing AndAlso ProdottoRiga.Codice.Trim <> "" Then

                                    'recupero il magazzino dell'impianto da consgiderare quando determinare il margine del prodotto
                                    If Not Impianto Is Nothing AndAlso Impianto.Trim <> "" Then

                                        'recupero il codice magazzino associato all'ipianto produzione
                                        ImpiantoProduzione = FunAna.RecuperaImpiantoProduzione(DBData, DBDataTran, Impianto.Trim)
                                        ' An unknown plant code is raised as an exception. The
                                        ' Catch turns it into "errore controllo:
                                        ' er_RecuperaImpiantoProduzione_<plant>" in the returned
                                        ' text.
                                        If ImpiantoProduzione.Codice Is Nothing OrElse ImpiantoProduzione.Codice.Trim = "" Then
                                            Throw New Exception("er_RecuperaImpiantoProduzione_" & Impianto.Trim)
                                        Else
                                            ' Starting warehouse is the plant's warehouse, or
                                            ' empty when no plant was given. The element's own
                                            ' override or the substitution table may replace it
                                            ' next.
                                            MagaImpegno = ImpiantoProduzione.CodMagazzino
                                        End If

                                    End If

                                    'se sull'elemnto esiste un magazzino d'impegno sostitutivo allora lo considero
                                    If AnagraficheEle.AttributiFinanziari.Codice > 0 AndAlso AnagraficheEle.AttributiFinanziari.MagaImpegno IsNot Nothing AndAlso AnagraficheEle.AttributiFinanziari.MagaImpegno.Trim <> "" Then
                                        ' The element's own commitment warehouse takes priority,
                                        ' and the substitution table is then not consulted.
                                        MagaImpegno = AnagraficheEle.AttributiFinanziari.MagaImpegno.Trim
                                    Else

                                        'verifico se per l'elemento esiste un mag. d'impegno sostitutivo
                                        SoloTest = "SELECT MAGAUTILIZZATO FROM an_maga_sost where (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                                        SoloTest &= " AND CODICEELEMENTO='" & Utility.ValidateString(AnagraficheEle.Codice.Trim, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                                        SoloTest &= " AND MAGAORIGINE='" & Utility.ValidateString((MagaImpegno & "").Trim, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                                        ' When no substitution row matches, ExecuteScalar
                                        ' gives Nothing and the plant warehouse is kept.
                                        Dim MagaSostitutivo As String = Comando.ExecuteScalar() & ""
                                        If MagaSostitutivo.Trim <> "" Then
                                            MagaImpegno = MagaSostitutivo
                                        End If

                                    End If

                                    ' The bracket is resolved for a sales order in the company
                                    ' currency. It uses the product, document date, quantity,
                                    ' element type and code, billing client, category, consortium
                                    ' and association, plus the list and warehouse chosen above.
                                    ScaglioneListino = FunListini.RecuperaScaglioneValiditaAl(DBData, DBDataTran, ProdottoRiga, DataBolla, QtaProdTab, Me.Login.ValutaAzienda, AnagraficheEle.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, AnagraficheEle.Codice, AnagraficheEle.ClienteFatturazione, AnagraficheEle.CategoriaAppartenenza, AnagraficheEle.Consorzio, AnagraficheEle.Associazione, "", False, UmListino, MagaImpegno, "", 0)
                                End If

                                'se chiave listino non è maggiore di zero allora il listino non è presente
                                If ScaglioneListino.ChiaveListino <= 0 Then
                                    ' This also fires when the product was found but the bracket
                                    ' lookup was skipped, because ScaglioneListino then keeps its
                                    ' initial key.
                                    Return "listino non presente per il prodotto " & CodProdTab & " ,"
                                End If

                            End If

                        End If

                    End If

                ' A non-empty product code must exist in the product registry. An empty cell is
                ' accepted without a lookup.
                Case "prodotto"

                    Dim DatiProdotto As New FunzioniProdotti.Prodotto
                    If (ValoreCella & "").Trim <> "" Then
                        DatiProdotto = FunProd.PrelevaProdotto(DBData, DBDataTran, ValoreCella, False, False)
                        If (DatiProdotto.Codice & "").Trim = "" Then
                            Return NomeCella & " " & ValoreCella & " prodotto non in anagrafica,"
                        End If
                    End If

                Case "temp"

                    Dim DatiTempEle As New FunzioniElementi.AnagraficaElementi
                    ' With CellaTemporaneo set, a flag equal to exactly "1" (not trimmed) is
                    ' reported against the related cod_cli or cod_dst column. Any other value
                    ' passes.
                    If CellaTemporaneo Then
                        If ValoreCella = "1" AndAlso NomeCella = "cli_tmp" Then
                            Return "cod_cli cliente temporaneo,"
                        ElseIf ValoreCella = "1" AndAlso NomeCella = "dst_tmp" Then
                            Return "cod_dst destinatario temporaneo,"
                        End If
                    End If


                Case "enumplc"

                    ' Only the exact texts 0 and 1 are accepted, after trimming. Blank never gets
                    ' here because it was rejected earlier.
                    If ValoreCella.Trim <> "0" AndAlso ValoreCella.Trim <> "1" Then
                        Return NomeCella & " " & ValoreCella & " scelta non valida,"
                    End If

                Case "int"

                    Dim IntValore As Integer = 0
                    ' Integer.TryParse uses the current culture. Thousands separators or decimals,
                    ' such as "1.5", make the cell invalid.
                    If Not Integer.TryParse(ValoreCella, IntValore) Then
                        Return NomeCella & " " & ValoreCella & " int non valido,"
                    End If

                Case "decimal"

                    Dim DecValore As New Decimal
                    ' Decimal.TryParse uses the current culture's separators, so whether "1,5" or
                    ' "1.5" parses depends on the thread culture.
                    If Not Decimal.TryParse(ValoreCella, DecValore) Then
                        Return NomeCella & " " & ValoreCella & " decimal non valido,"
                    End If

                Case "datetoint"
                    'verificare se la data inserita è valida
                    Dim DataValore As Date = Nothing
                    Dim FormatoData As String = ""
                    ' The expected date layout depends on the source. With an unlisted Provenienza
                    ' the format stays empty, TryParseExact fails, and the cell is reported as an
                    ' invalid date.
                    If Provenienza = "pegaso" Then
                        FormatoData = "yyyyMMdd"
                    ElseIf Provenienza = "btsys" Then
                        FormatoData = "dd/MM/yyyy"
                    ElseIf Provenienza = "btwin" Then
                        FormatoData = "MM/dd/yyyy HH.mm.ss"
                    ElseIf Provenienza = "de" Then
                        FormatoData = "yyyyMMdd"
                    End If
                    ' A date must both match the exact layout and, re-rendered as yyyyMMdd, pass
                    ' Utility.IsDate. Example: with "btsys", "31/12/2023" parses and is checked as
                    ' "20231231". The cell text itself is left unchanged.
                    If Not (Date.TryParseExact(ValoreCella.Trim, FormatoData, New DateTimeFormatInfo, DateTimeStyles.None, DataValore) AndAlso Utility.IsDate(DataValore.ToString("yyyyMMdd"))) Then
                        Return NomeCella & " " & ValoreCella & " data non valida,"
                    End If

                Case "time"

                    Dim tempo As New TimeSpan
                    'se non è un tempo provo a scambiare  . con :
                    If Not TimeSpan.TryParse(ValoreCella, tempo) Then
                        If ValoreCella.Contains(".") Then
                            If TimeSpan.TryParse(ValoreCella.Replace(".", ":"), tempo) Then
                                ValoreCella = ValoreCella.Replace(".", ":")
                            Else
                                Return NomeCella & " " & ValoreCella & " time non valido,"
                            End If
                        Else
                            Return NomeCella & " " & ValoreCella & " time non valido,"
                        End If
                    End If

                Case "boolean"

                    Dim BoolValore As Boolean = False
                    Dim NumValore As Double = 0
                    ' Accepted values are any number equal to 0 or 1, or text that
                    ' Boolean.TryParse accepts ("true"/"false"). Earlier normalization already
                    ' turned blank, "false", "true" and "x" into "0" or "1".
                    If Not (Double.TryParse(ValoreCella, NumValore) AndAlso (NumValore = 0 OrElse NumValore = 1)) AndAlso Not Boolean.TryParse(ValoreCella, BoolValore) Then
                        Return NomeCella & " " & ValoreCella & " boolean non valido,"
                    End If

                Case "year"
                    Dim IntValore As Integer
                    If ValoreCella <> "" Then
                        IntValore = 0
                        ' The year must be an integer from 0 to 9999. Blank was turned into "0"
                        ' earlier, so it passes.
                        If Not ((Integer.TryParse(ValoreCella, IntValore) AndAlso (IntValore >= 0)) AndAlso IntValore <= 9999) Then
                            Return NomeCella & " " & ValoreCella & " anno non valido,"
                        End If
                    End If

                Case "bolle"
                    ' Dashes are stripped from the document number before it forms part of the
                    ' duplicate key. Example: "12-A" becomes "12A".
                    ValoreCella = (ValoreCella.ToString.Replace("-", "") & "").Trim

                    'ATTENZIONE controllo se la data è una data valida della la data in formato stirnga  preso e confrontato con yyyyMMdd
                    Dim DataValore As Date = Nothing
                    Dim FormatoData As String = ""
                    ' Unlike the "datetoint" kind, btwin delivery dates are expected here as
                    ' yyyyMMdd, not in the month/day/time layout.
                    If Provenienza = "pegaso" OrElse Provenienza = "btwin" Then
                        FormatoData = "yyyyMMdd"
                    ElseIf Provenienza = "btsys" Then
                        FormatoData = "dd/MM/yyyy"
                    ElseIf Provenienza = "de" Then
                        FormatoData = "yyyyMMdd"
                    End If

                    'Se data non è valida
                    If Not (Date.TryParseExact(DataBollaToCheck, FormatoData, New DateTimeFormatInfo, DateTimeStyles.None, DataValore) AndAlso Utility.IsDate(DataValore.ToString("yyyyMMdd"))) Then
                        Return ""
                    End If

                    'Se la data è btsys converto in yyyyMMdd
                    If (Provenienza & "").Trim = "btsys" Then
                        Dim datacorretta As DateTime = DateTime.ParseExact(DataBollaToCheck, "dd/MM/yyyy", New DateTimeFormatInfo)
                        DataBollaToCheck = datacorretta.ToString("yyyyMMdd")
                    End If

                    'Se il recordo non è stato ancora processato lo aggiungo all'array (per ogni file di import)
                    If ArrayBolle Is Nothing OrElse ArrayBolle Is DBNull.Value Then
                        ArrayBolle = New ArrayList
                        ArrayBolle.Add(ValoreCella & "-" & DataBollaToCheck.ToString & "-" & ElementoToCheck)
                    Else
                        'Se ho già processato il record la bolla è duplicata
                        If ArrayBolle.Contains(ValoreCella & "-" & DataBollaToCheck.ToString & "-" & ElementoToCheck) Then
                            Return "bolla duplicata,"
                        Else
                            'Se il recordo non è stato ancora processato lo aggiungo all'array (per ogni file di import)
                            ArrayBolle.Add(ValoreCella & "-" & DataBollaToCheck.ToString & "-" & ElementoToCheck)
                        End If
                    End If

                Case "cliente"

                    Dim AnagraficheEleCli As New FunzioniElementi.AnagraficaElementi
                    ' Code resolution depends on the logged-in company. For "VALL", pegaso and de
                    ' values are used as-is, while btsys values are aliases resolved to the real
                    ' code through an_enti.ALIASCODICE, restricted to active rows of this company
                    ' or no company.
                    If Login.Azienda = "VALL" Then

                        If Provenienza = "pegaso" OrElse Provenienza = "de" Then
                            CodiceCliente = ValoreCella & ""
                            CodiceCliente = CodiceCliente.Trim
                        ElseIf Provenienza = "btsys" Then
                            SoloTest = "SELECT CODICE FROM an_enti WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ALIASCODICE = ?"
                            Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                            ' The alias is passed as an ODBC positional parameter. The "?"
                            ' placeholder is bound by order, and the name given here is not used
                            ' for binding.
                            Comando.Parameters.AddWithValue("@ALIASCODICE", ValoreCella & "")
                            ' An unmatched alias gives Nothing, which becomes an empty code. The
                            ' registry lookup below then fails and the client is reported as
                            ' missing.
                            CodiceCliente = (Comando.ExecuteScalar() & "").Trim()
                        End If

                    Else

                        If Provenienza = "pegaso" Then
                            CodiceCliente = ValoreCella & ""
                            CodiceCliente = CodiceCliente.Trim
                        ElseIf Provenienza = "btsys" OrElse (Provenienza & "").Trim = "btwin" Then
                            CodiceCliente = (ValoreCella & "").Trim
                            ' btsys and btwin numbers become "C" plus five digits. Example: "123"
                            ' becomes "C00123". Longer numbers are not cut.
                            CodiceCliente = "C" & CodiceCliente.PadLeft(5, "0")
                        End If

                    End If

                    'recupero anagrafcia cliente
                    AnagraficheEleCli = FunEle.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    ' The found record must be of type CLIENTE. On success the cell is replaced by
                    ' the registry code, so later steps see the full code instead of the source
                    ' value.
                    If AnagraficheEleCli.Codice Is Nothing OrElse AnagraficheEleCli.Codice.Trim = "" OrElse AnagraficheEleCli.Tipo <> "CLIENTE" Then
                        Return NomeCella & " " & ValoreCella & " cliente non in anagrafica,"
                    Else
                        ValoreCella = AnagraficheEleCli.Codice
                    End If

                Case "destinazione"

                    'recupero anagrafcia destinazione
                    If Login.Azienda = "VALL" Then

                        If Provenienza = "pegaso" OrElse Provenienza = "de" Then
                            CodiceCliente = ValoreCella & ""
                            CodiceCliente = CodiceCliente.Trim
                        ElseIf Provenienza = "btsys" Then
                            SoloTest = "SELECT CODICE FROM an_enti WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ALIASCODICE = ?"
                            Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                            Comando.Parameters.AddWithValue("@ALIASCODICE", ValoreCella & "")
                            CodiceCliente = (Comando.ExecuteScalar() & "").Trim()
                        End If

                    Else
                        If Provenienza = "pegaso" Then
                            CodiceCliente = ValoreCella & ""
                            CodiceCliente = CodiceCliente.Trim
                        ElseIf Provenienza = "btsys" OrElse (Provenienza & "").Trim = "btwin" Then
                            ' For non-VALL btsys and btwin sources, a destination code is the
                            ' row's element code plus a dot and the three-digit destination
                            ' number. Example: element "C00123" with cell "2" gives "C00123.002".
                            CodiceCliente = CodiceEleTab
                            CodiceCliente &= "." & ValoreCella.ToString.PadLeft(3, "0")
                        End If
                    End If

                    Dim AnagraficheEleDest As AnagraficaElementi = FunEle.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceCliente, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    ' Destinations are stored as elements of type CLIENTE, so that type is
                    ' required here. On success the resolved code replaces the cell value.
                    If AnagraficheEleDest.Codice Is Nothing OrElse AnagraficheEleDest.Codice.Trim = "" OrElse AnagraficheEleDest.Tipo <> "CLIENTE" Then
                        Return NomeCella & " " & ValoreCella & " destinazione non in anagrafica,"
                    Else
                        ValoreCella = AnagraficheEleDest.Codice
                    End If

                Case "fornitore"

                    Dim DatiFornitore As New FunzioniElementi.AnagraficaElementi
                    ' Supplier codes do not depend on the company. btsys and btwin numbers become
                    ' "F" plus five digits, e.g. "45" becomes "F00045", and pegaso values are used
                    ' as-is.
                    If Provenienza = "pegaso" Then
                        CodiceCliente = ValoreCella & ""
                        CodiceCliente = CodiceCliente.Trim
                    ElseIf Provenienza = "btsys" OrElse (Provenienza & "").Trim = "btwin" Then
                        CodiceCliente = (ValoreCella & "").Trim
                        CodiceCliente = "F" & CodiceCliente.PadLeft(5, "0")
                    End If

                    'recupero anagrafica fornitore
                    DatiFornitore = FunEle.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceCliente, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    ' The record must be of type FORNITORE, and the resolved code replaces the
                    ' cell value.
                    If DatiFornitore.Codice Is Nothing OrElse DatiFornitore.Codice.Trim = "" OrElse DatiFornitore.Tipo <> "FORNITORE" Then
                        Return NomeCella & " " & ValoreCella & " fornitore non in anagrafica,"
                    Else
                        ValoreCella = DatiFornitore.Codice
                    End If

                Case "vettore"

                    ' An empty carrier cell is accepted without any lookup, because "vettore" is
                    ' not flagged RecuperaSoloNull.
                    If ValoreCella <> "" Then

                        'recupero anagrafcia vettore
                        If Login.Azienda = "VALL" Then

                            If Provenienza = "pegaso" OrElse Provenienza = "de" Then
                                CodiceCliente = ValoreCella & ""
                                CodiceCliente = CodiceCliente.Trim
                            ElseIf Provenienza = "btsys" Then
                                SoloTest = "SELECT CODICE FROM an_enti WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ALIASCODICE = ?"
                                Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                                Comando.Parameters.AddWithValue("@ALIASCODICE", ValoreCella & "")
                                CodiceCliente = (Comando.ExecuteScalar() & "").Trim()
                            End If

                        Else
                            If Provenienza = "pegaso" Then
                                CodiceCliente = ValoreCella & ""
                                CodiceCliente = CodiceCliente.Trim
                            ElseIf Provenienza = "btsys" OrElse (Provenienza & "").Trim = "btwin" Then
                                CodiceCliente = (ValoreCella & "").Trim
                                ' Values already starting with "V" are kept as they are. Otherwise
                                ' "V" plus five digits is built, e.g. "45" becomes "V00045".
                                If Not CodiceCliente.StartsWith("V") Then
                                    CodiceCliente = "V" & CodiceCliente.PadLeft(5, "0")
                                End If
                            End If
                        End If


                        Dim AnagraficheEleVet As AnagraficaElementi = FunEle.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceCliente, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        ' The record must be of type VETTORE. On success the cell holds the
                        ' registry code.
                        If AnagraficheEleVet.Codice Is Nothing OrElse AnagraficheEleVet.Codice.Trim = "" OrElse AnagraficheEleVet.Tipo <> "VETTORE" Then
                            Return NomeCella & " " & ValoreCella & " vettore non in anagrafica,"
                        Else
                            ValoreCella = AnagraficheEleVet.Codice
                        End If
                    End If

                Case "unitamisura"

                    ' Each source's own decoder maps the imported unit to a registry code. pegaso
                    ' values are checked as-is, and an empty result after decoding is accepted.
                    If Provenienza = "btsys" Then
                        ValoreCella = Me.BTSYS_CodificaUM(ValoreCella)
                    ElseIf Provenienza = "de" Then
                        ValoreCella = Me.DE_CodificaUM(ValoreCella)
                    ElseIf (Provenienza & "").Trim = "btwin" Then
                        ValoreCella = Me.BTWIN_CodificaUM(ValoreCella)
                    End If

                    'verifico se unita misura presente 
                    If ValoreCella <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_unitmisura WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " unita misura non valida,"
                        End If
                    End If


                Case "causale"

                    ' The condition is True for btsys, de and btwin, so all three decode through
                    ' BTSYS_CodificaCausale with the plant, and only pegaso values are checked
                    ' raw. An empty decoded reason is accepted.
                    If Not (Provenienza <> "btsys" AndAlso Provenienza <> "de") OrElse (Provenienza & "").Trim = "btwin" Then
                        ValoreCella = Me.BTSYS_CodificaCausale(ValoreCella, Impianto)
                    End If
                    'verifico se causale presente 
                    If ValoreCella <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_causaliven WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " causale non valida,"
                        End If
                    End If

                Case "causaleacq"

                    ' Same source rule as for sales reasons, but decoded through
                    ' BTSYS_CodificaCausaleAcq and checked against the purchase reasons table.
                    If Not (Provenienza <> "btsys" AndAlso Provenienza <> "de") OrElse (Provenienza & "").Trim = "btwin" Then
                        ValoreCella = Me.BTSYS_CodificaCausaleAcq(ValoreCella, Impianto)
                    End If
                    'verifico se causale presente 
                    If ValoreCella <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_causaliacq WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " causale non valida,"
                        End If
                    End If

                Case "pagamento"

                    ' Blank payment cells were already rejected earlier, so here the code is only
                    ' checked for existence in an_modpag.
                    If ValoreCella <> "" Then

                        'verifico se il pagamento esiste 
                        SoloTest = "SELECT COUNT(*) FROM an_modpag WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " mod. pag. non valida,"
                        End If
                    End If

                Case "modsped"

                    ' btsys, de and btwin values are decoded through BTSYS_CodificaModSped before
                    ' the existence check. pegaso values are checked as-is.
                    If Not (Provenienza <> "btsys" AndAlso Provenienza <> "de") OrElse (Provenienza & "").Trim = "btwin" Then
                        ValoreCella = Me.BTSYS_CodificaModSped(ValoreCella)
                    End If
                    If ValoreCella <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_modsped WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " mod. sped. non valida,"
                        End If
                    End If

                Case "modcons"

                    ' btsys, de and btwin values are decoded through BTSYS_CodificaModCons, then
                    ' checked in an_modcons. Empty after decoding is accepted.
                    If Not (Provenienza <> "btsys" AndAlso Provenienza <> "de") OrElse (Provenienza & "").Trim = "btwin" Then
                        ValoreCella = Me.BTSYS_CodificaModCons(ValoreCella)
                    End If
                    If ValoreCella <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_modcons WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " mod. cons. non valida,"
                        End If
                    End If

                Case "tipoprodotto"

                    ' btsys, de and btwin values are decoded through BTSYS_CodificaTipoProd. A
                    ' non-empty result must exist in the product family table an_prod_fam.
                    If Not (Provenienza <> "btsys" AndAlso Provenienza <> "de") OrElse (Provenienza & "").Trim = "btwin" Then
                        ValoreCella = Me.BTSYS_CodificaTipoProd(ValoreCella)
                    End If
                    If ValoreCella <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_prod_fam WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " tipo prod. non valido,"
                        End If
                    End If

                Case "impianto"

                    ' The plant cell is only checked for existence in an_prz_impianti. It is
                    ' independent of the Impianto argument used by the price and reason checks.
                    If ValoreCella <> "" Then
                        SoloTest = "SELECT COUNT(*) FROM an_prz_impianti WHERE CODICE='" & Utility.ValidateString(ValoreCella, TelnoVan.TelnoVan.MatchType.Esatto) & "'"
                        Comando = New Odbc.OdbcCommand(SoloTest, DBData, DBDataTran)
                        EsisteRecord = Comando.ExecuteScalar()
                        If EsisteRecord = 0 Then
                            Return NomeCella & " " & ValoreCella & " impianto non valido,"
                        End If
                    End If

                Case "finegetto"

                    If Login.Azienda = "VALL" Then
                        ' For VALL btsys files the flag must be S or N, case-insensitive and
                        ' trimmed. The text is left as is, not converted to 0 or 1.
                        If Provenienza = "btsys" Then
                            If (ValoreCella & "").Trim.ToString.ToUpper <> "N" AndAlso (ValoreCella & "").Trim.ToString.ToUpper <> "S" Then
                                Return NomeCella & " " & ValoreCella & " boolean non valido,"
                            End If
                        Else
                            Dim BoolValore As Boolean = False
                            Dim NumValore As Double = 0
                            ' Other sources and companies use the same normalization as the
                            ' "boolean" kind: blank or "false" becomes "0", "true" or "x" becomes
                            ' "1", and only 0/1 numbers or true/false text then pass.
                            If (ValoreCella & "").Trim = "" OrElse ValoreCella.ToLower.Trim = "false" Then
                                ValoreCella = "0"
                            ElseIf ValoreCella.ToLower.Trim = "true" OrElse ValoreCella.ToLower.Trim = "x" Then
                                ValoreCella = "1"
                            End If
                            If Not (Double.TryParse(ValoreCella, NumValore) AndAlso (NumValore = 0 OrElse NumValore = 1)) AndAlso Not Boolean.TryParse(ValoreCella, BoolValore) Then
                                Return NomeCella & " " & ValoreCella & " boolean non valido,"
                            End If
                        End If
                    Else
                        Dim BoolValore As Boolean = False
                        Dim NumValore As Double = 0
                        If (ValoreCella & "").Trim = "" OrElse ValoreCella.ToLower.Trim = "false" Then
                            ValoreCella = "0"
                        ElseIf ValoreCella.ToLower.Trim = "true" OrElse ValoreCella.ToLower.Trim = "x" Then
                            ValoreCella = "1"
                        End If
                        If Not (Double.TryParse(ValoreCella, NumValore) AndAlso (NumValore = 0 OrElse NumValore = 1)) AndAlso Not Boolean.TryParse(ValoreCella, BoolValore) Then
                            Return NomeCella & " " & ValoreCella & " boolean non valido,"
                        End If
                    End If

            End Select

            ' Reached only when the selected check found no problem, or when NomeCella matched no
            ' known column.
            Return ""
        Catch ex As Exception
            ' The exception is logged for the current user. The returned text still names the cell
            ' and value so the row can be reported with the other errors.
            Utility.LogRecord(ex, Login.Utente)
            Return NomeCella & " " & ValoreCella & " errore controllo: " & ex.Message & ","
        End Try

    End Function

#End Region


End Class
