' Imports one customer row from an open ODBC reader into the target database, all inside the
' caller's ODBC transaction. The row's country, agent, area manager and group codes are first
' resolved or created. The customer is then inserted with one address. A payment method and a
' discount record are found or created, and a financial-parameter record ties the customer to
' both. Helper classes do the writes, and the payment-method cache and the group list passed in
' persist across calls, so each is created only once per run.
Imports System.Data.Odbc

Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' DBRead must already point at the source row. ClieSped becomes the new customer's code, and
    ''' ClieFatt fills both its account field and its billing-customer field. Any failure is turned
    ''' into a False return, and rolling back DBDataTran is left to the caller.
    ''' </summary>
    Private Function JALNENEX_ImportCliente_Inserisci(ByRef DBSqlServer As System.Data.Odbc.OdbcConnection, ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef DBRead As IDataReader, ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal HashNazioni As Hashtable, ByRef HashModPag As Hashtable, ByRef HashScoInc As Hashtable, ByVal IsFatturazione As Boolean, ByVal ClieFatt As String, ByVal ClieSped As String, ByVal ArrayAssociazioni As ArrayList) As Boolean

        Try

            Dim FunctionElementi As New FunzioniElementi(Login)
            Dim FunctionAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunctionModPag As New FunzioniModalitaPagamento(Login)

            Dim FattEle As Boolean = False
            ' The default 82 is kept when the row's Nazione value, trimmed, is not a key of
            ' HashNazioni; otherwise the stored entry's Codice is used.
            Dim CodNazione As Integer = 82
            If HashNazioni.ContainsKey(CStr((DBRead("Nazione") & "")).ToString.Trim) Then CodNazione = HashNazioni(CStr((DBRead("Nazione") & "")).ToString.Trim).Codice

            Dim ObjNazione As PWKernel.FunzioniAnagrafiche.Nazione = FunctionAnagrafiche.RecuperaNazione(DBDataRead, CodNazione)
            ' A country that cannot be read back aborts the import, since its CodiceLingua is
            ' needed for the customer record.
            If ObjNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione")
            Dim CodiceLingua As String = ObjNazione.CodiceLingua


            'INSERISCO CLIENTE
            Dim RagioneSociale As String = ""
            ' IsFatturazione picks the billing columns; otherwise the "Sede" columns of the same
            ' row are used, here and for the address below.
            If IsFatturazione Then
                RagioneSociale = CStr((DBRead("RagioneSociale") & "")).trim
            Else
                RagioneSociale = CStr((DBRead("RagioneSocialeSede") & "")).trim
            End If

            Dim CodicePartita As String = ClieFatt
            Dim Divisa As String = "EUR"

            Dim LineaPricing As String = ""
            ' The agent is looked up by its code followed by " - " among elements of type AGENTE.
            ' If nothing is found, JALNENEX_ImportAgente creates it and the lookup is repeated; a
            ' second miss aborts. A blank CodiceAgente leaves LineaPricing empty.
            If CStr((DBRead("CodiceAgente") & "")).ToString.Trim <> "" Then
                LineaPricing = FunctionElementi.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CStr((DBRead("CodiceAgente") & "")).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice

                If If(LineaPricing, "").Trim = "" Then
                    If Not JALNENEX_ImportAgente(DBSqlServer, DBData, DBDataTran, ChiaveTask, CodiceTask, HashNazioni, CStr((DBRead("CodiceAgente") & "")).ToString.Trim) Then
                        Throw New Exception("er_JALNENEX_ImportAgente_AGENTE_" & CStr((DBRead("CodiceAgente") & "")).ToString.Trim)
                    End If
                    LineaPricing = FunctionElementi.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CStr((DBRead("CodiceAgente") & "")).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice
                    If If(LineaPricing, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementiDaRagioneSociale_" & CStr((DBRead("CodiceAgente") & "")) & " - ")
                End If
            End If

            ' Agente starts as the raw CodiceCapoArea but is replaced by the code found through
            ' the same lookup-or-import pattern, so a blank source value stays "".
            Dim Agente As String = CStr((DBRead("CodiceCapoArea") & "")).ToString.Trim
            If CStr((DBRead("CodiceCapoArea") & "")).ToString.Trim <> "" Then
                Agente = FunctionElementi.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CStr((DBRead("CodiceCapoArea") & "")).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice

                If If(Agente, "").Trim = "" Then
                    If Not JALNENEX_ImportAgente(DBSqlServer, DBData, DBDataTran, ChiaveTask, CodiceTask, HashNazioni, CStr((DBRead("CodiceCapoArea") & "")).ToString.Trim) Then
                        Throw New Exception("er_JALNENEX_ImportAgente_CAPOZONA_" & CStr((DBRead("CodiceCapoArea") & "")).ToString.Trim)
                    End If
                    Agente = FunctionElementi.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CStr((DBRead("CodiceCapoArea") & "")).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice
                    If If(Agente, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementiDaRagioneSociale_" & CStr((DBRead("CodiceCapoArea") & "")) & " - ")
                End If
            End If

            ' Only Gruppo1 is ever filled; Gruppo2 and Gruppo3 reach InserisciElemento empty, and
            ' Gruppo4 is not passed.
            Dim Gruppo1 As String = ""
            Dim Gruppo2 As String = ""
            Dim Gruppo3 As String = ""
            Dim Gruppo4 As String = ""

            If CStr((DBRead("CodGruppo1") & "")).trim <> "" Then
                Gruppo1 = CStr((DBRead("CodGruppo1") & "")).trim

                ' ArrayAssociazioni remembers codes already handled in this run, so each group
                ' code is checked at most once. The code is added even when ControllaCodice
                ' returns False and nothing is inserted.
                If Not ArrayAssociazioni.Contains(Gruppo1) Then

                    If FunctionAnagrafiche.ControllaCodice(Login.DBAziendaString, "an_enti", Gruppo1, True) Then
                        If Not FunctionElementi.InserisciElemento(DBData, DBDataTran, Gruppo1, "ASSOCIAZIONE", Gruppo1, Gruppo1, CStr((DBRead("Gruppo1") & "")).trim, "", "", "", "IT", 82, "", "EUR", "", "", "", "", "", "", "", "", "", "", "", "") Then Throw New Exception("er_inserisciassociazione_" & CStr((DBRead("CodGruppo1") & "")).trim)
                    End If
                    ArrayAssociazioni.Add(Gruppo1)

                End If
            End If
            ' The customer is inserted before its address and financial parameters, because those
            ' later calls refer to it by ClieSped.
            If Not FunctionElementi.InserisciElemento(DBData, DBDataTran, ClieSped, "CLIENTE", ClieSped, CodicePartita, RagioneSociale, "", "", "G", CodiceLingua, ObjNazione.Codice, "", Divisa, "", ClieFatt, Agente, LineaPricing, Gruppo1, Gruppo2, Gruppo3, "", "", "", "", "") Then Throw New Exception("er_InserisciElemento_" & ClieSped)

            Dim Indirizzo As String = ""
            Dim Prefisso As String = ""
            Dim CAP As String = ""
            Dim Localita As String = ""
            Dim SiglaProv As String = ""
            ' This country code is resolved separately from CodNazione. For a "Sede" address it
            ' comes from NazioneSede, while the language above always follows Nazione.
            Dim CodiceNazione As Integer = 82
            If IsFatturazione Then
                Indirizzo = CStr((DBRead("Indirizzo") & "")).trim
            Else
                Indirizzo = CStr((DBRead("IndirizzoSede") & "")).trim
            End If

            If IsFatturazione Then
                CAP = CStr((DBRead("Cap") & "")).trim
            Else
                CAP = CStr((DBRead("CapSede") & "")).trim
            End If
            If IsFatturazione Then
                Localita = CStr((DBRead("Citta") & "")).trim
            Else
                Localita = CStr((DBRead("CittaSede") & "")).trim
            End If
            If IsFatturazione Then
                SiglaProv = CStr((DBRead("Provincia") & "")).trim
            Else
                SiglaProv = CStr((DBRead("ProvinciaSede") & "")).trim
            End If
            If IsFatturazione Then
                If HashNazioni.ContainsKey(CStr((DBRead("Nazione") & "")).ToString.Trim) Then CodiceNazione = HashNazioni(CStr((DBRead("Nazione") & "")).ToString.Trim).Codice
            Else
                If HashNazioni.ContainsKey(CStr((DBRead("NazioneSede") & "")).ToString.Trim) Then CodiceNazione = HashNazioni(CStr((DBRead("NazioneSede") & "")).ToString.Trim).Codice
            End If

            ' Prefisso is never assigned, so the address goes in with an empty prefix.
            ' InserisciIndirizzo must return a positive value, or the import aborts.
            If Not (FunctionElementi.InserisciIndirizzo(DBData, DBDataTran, ClieSped, "", If(Indirizzo, "").Trim, If(Prefisso, "").Trim, If(Localita, "").Trim, If(SiglaProv, "").Trim, If(CAP, "").Trim, CodiceNazione, "", "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") > 0) Then Throw New Exception("er_InserisciIndirizzo_" & ClieSped)

            'INSERISCI PARAMETRI FINANZIARI

            'MODPAG
            Dim ObjModPag As New FunzioniModalitaPagamento.ModalitaPagamento
            ' A non-blank payment code missing from HashModPag is read from the database. If it is
            ' absent there, it is created with the row's Pagamento text as description and fixed
            ' defaults, then read back. It is cached under the Codice returned, so later customers
            ' with the same code skip the database.
            Dim ModPag As String = CStr((DBRead("CodicePagamento") & "")).Trim
            If If(ModPag, "").Trim <> "" Then
                If Not HashModPag.ContainsKey(If(ModPag, "").Trim) Then
                    ObjModPag = FunctionModPag.RecuperaModalitaPagamento(DBData, DBDataTran, If(ModPag, "").Trim, False)
                    If If(ObjModPag.Codice, "").Trim = "" Then
                        If Not FunctionModPag.InserisciModalitaPagamento(DBData, DBDataTran, If(ModPag, "").Trim, CStr((DBRead("Pagamento") & "")).trim, FunzioniModalitaPagamento.TipoRate.Fisse, "", 1, 0, False, 0, 0, FunzioniModalitaPagamento.DistribuzioneIva.Uniforme, False, 0, 0, "", FunzioniModalitaPagamento.tipoScontoPag.totale, "", "", "", "", "", "", "", "", "", "", "", "", "", 0, 0) Then Throw New Exception("er_inserisciModPag_" & ModPag)
                        ObjModPag = FunctionModPag.RecuperaModalitaPagamento(DBData, DBDataTran, If(ModPag, "").Trim, False)
                        If If(ObjModPag.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & If(ModPag, "").Trim)
                    End If
                    HashModPag.Add(If(ObjModPag.Codice, "").Trim, ObjModPag)
                End If
            End If

            'scoincond
            Dim Sconto1 As Decimal = CDec(DBRead("Sconto1"))
            Dim Sconto2 As Decimal = CDec(DBRead("Sconto2"))
            Dim Sconto3 As Decimal = CDec(DBRead("Sconto3"))

            ' The discount code is the positive percentages joined by "+", e.g. 10, 5, 0 gives
            ' "10+5" and the description "Sc. 10% 5%", and 10.5, 5, 0 gives "10.5+5", so each
            ' code stands for one set of percentages.
            Dim Scon As String = ""
            Dim Desc As String = "Sc. "
            If Sconto1 > 0 Then
                Scon += Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                Desc = Desc & Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If

            If Sconto2 > 0 Then
                Scon += If(Scon = "", "", "+") & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                Desc = Desc & " " & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If

            If Sconto3 > 0 Then
                Scon += If(Scon = "", "", "+") & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                Desc = Desc & " " & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If

            ' When no discount is positive, no discount row is searched or written, and Scon stays
            ' "" for the financial parameters.
            If Sconto1 > 0 OrElse Sconto2 > 0 OrElse Sconto3 > 0 Then

                Dim strSQLIns As String
                strSQLIns = "SELECT COUNT(*) from dt_scoinc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE=?"
                Dim cmdCerca As New OdbcCommand(strSQLIns, DBData, DBDataTran)
                Try
                cmdCerca.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                cmdCerca.Parameters.AddWithValue("@CODICE", If(Scon, ""))
                ' An existing row is reused whenever the joined code matches. The search covers
                ' rows of this company, rows with no company, and only rows with empty or null
                ' STATO.
                If cmdCerca.ExecuteScalar() <= 0 Then

                    strSQLIns = "INSERT INTO dt_scoinc (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CODICE,DESCRIZIONE,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,PERCRICARICO) VALUES "
                    strSQLIns = strSQLIns & "('',?,0,'','','','',?,?,"
                    ' The percentages are put into the SQL text rather than bound.
                    ' Decimal.ToString follows the current culture, so a comma separator is
                    ' replaced by a dot; e.g. 10.5 formatted as "10,5" becomes "10.5". SCONTO4,
                    ' SCONTO5 and PERCRICARICO are always 0.
                    strSQLIns = strSQLIns & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
                    strSQLIns = strSQLIns & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
                    strSQLIns = strSQLIns & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
                    strSQLIns = strSQLIns & "0,"
                    strSQLIns = strSQLIns & "0,0 )"
                    ' The count command is disposed and replaced by the insert. The Finally then
                    ' disposes whichever command is current, so both are released on every path.
                    cmdCerca.Dispose()
                    cmdCerca = New OdbcCommand(strSQLIns, DBData, DBDataTran)
                    cmdCerca.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    cmdCerca.Parameters.AddWithValue("@CODICE", If(Scon, "").Trim)
                    cmdCerca.Parameters.AddWithValue("@DESCRIZIONE", If(Desc, "").Trim)
                    ' Exactly one inserted row is required; any other count aborts the import.
                    If cmdCerca.ExecuteNonQuery() <> 1 Then Throw New Exception("er_insert_dt_scontiincondizionati")

                End If
                Finally
                    cmdCerca.Dispose()
                End Try

            End If
            ' One BloccoMovimento with no block and no origin is passed for every movement-block
            ' argument below.
            Dim BloccoMovimento As New FunzioniElementi.BloccoMovimento(TelnoVan.TelnoVan.TipoBloccoMov.Nessuno, TelnoVan.TelnoVan.OrigineBlocco.Nessuna)
            ' The financial parameters link the customer to the payment code and the discount code
            ' Scon, either of which may be empty. A result of zero or less aborts.
            If FunctionElementi.InserisciParametroFinanziario(DBData, DBDataTran, "CLIENTE", ClieSped, If(ModPag, "").Trim, FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "",
            "", -1, "", "", "", Scon, "", "", "", 0, False, 0, False, 0, False, "", "", "", False, BloccoMovimento, BloccoMovimento, BloccoMovimento, BloccoMovimento,
            BloccoMovimento, BloccoMovimento, BloccoMovimento, BloccoMovimento, BloccoMovimento, BloccoMovimento, BloccoMovimento, BloccoMovimento,
            BloccoMovimento, BloccoMovimento, 0, 0, "", "", "", "", FunzioniElementi.FattCentralizzata.NonCentralizzata, "", 0, "", 0, FunzioniElementi.TipoLiquidazioniProvv.Fatturato, "", "", "", "",
            "", "", "", "", "", "", "", "", "", "", "", False, False, FunzioniElementi.PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "", FunzioniElementi.CadenzaLiquidProvv.Nessuno,
            FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno,
            "", "", "", "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nessuna, "", False, "", "", "", "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", False) <= 0 Then Throw New Exception("er_InserisciParametroFinanziario")

            Return True

        Catch ex As Exception

            ' Every failure above ends here. The error is logged under CodiceTask and printed, and
            ' the function returns False.
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)

            ' When ChiaveTask is 0, the method waits for a console line before returning, so the
            ' message stays visible.
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If

            Return False
        End Try

    End Function


End Class
