' Updates an existing shipping client from the current row of an import reader, all inside the
' caller's transaction. It reads the client record and resolves its nation and language, and finds
' the agent and area chief, importing either one if it is missing. It also creates any new group
' association, then rewrites the client's core and linked fields. Next it adds the address if no
' identical one is stored, and ensures the payment mode exists and is cached. It then upserts the
' unconditional-discount row and inserts or updates the financial parameters. Any failure is
' logged and turned into a False return.
Imports TelnoVan.FunzioniUtili
Imports TelnoVan.XMLUtility

Partial Public Class FunzioniMigrazioniDati
    ''' <summary>
    ''' Returns True only when every step succeeds; each failing step throws an exception whose
    ''' message starts with "er_" plus the failing key, and the catch block turns it into False.
    ''' IsFatturazione selects the billing columns of DBRead rather than the "Sede" columns.
    ''' HashModPag and ArrayAssociazioni are caches owned by the caller and filled here across
    ''' calls, so the same payment mode or group is processed once per run.
    ''' </summary>
    Private Function JALNENEX_ImportCliente_Modifica(ByRef DBSqlServer As System.Data.Odbc.OdbcConnection, ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef DBRead As IDataReader, ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal HashNazioni As Hashtable, ByRef HashModPag As Hashtable, ByRef HashScoInc As Hashtable, ByVal IsFatturazione As Boolean, ByVal ClieFatt As String, ByVal ClieSped As String, ByVal ArrayAssociazioni As ArrayList) As Boolean
        Try
            ' The helper objects are built from the same Login, so every lookup and write below
            ' uses the same company context.
            Dim Funzioni As New FunzioniElementi(Login)
            Dim FunzioniAnag As New FunzioniAnagrafiche(Login)
            Dim FunzioniModPag As New FunzioniModalitaPagamento(Login)

            ' Every address is loaded (RecuperaTutti) because the address match further down walks
            ' PrevAnagCliSped.Indirizzi.
            Dim PrevAnagCliSped As FunzioniElementi.AnagraficaElementi = Funzioni.PrelevaAnagraficaElementi(DBData, DBDataTran, ClieSped, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaTutti, False, False, False, False, False)
            ' This is the modify path, so the client must already exist; an empty Codice means the
            ' lookup found nothing, and the function aborts before any write.
            If Trim(PrevAnagCliSped.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ClieSped)

            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            Dim TrovatoScontoIncondizionato As Boolean = False
            Dim CodiceScontoInc As String = ""
            Dim Nazione As Integer = PrevAnagCliSped.Nazione
            ' The nation starts from the stored client and is replaced only when the reader's
            ' Nazione value is a key of HashNazioni, whose entries expose the target Codice. The
            ' billing Nazione column is used here even when IsFatturazione is False.
            If HashNazioni.ContainsKey((DBRead("Nazione") & "").ToString.Trim) Then Nazione = HashNazioni((DBRead("Nazione") & "").ToString.Trim).Codice
            Dim PrevNazione As FunzioniAnagrafiche.Nazione = FunzioniAnag.RecuperaNazione(DBDataRead, Nazione)
            ' A Codice of zero or less means the nation could not be read, and the language taken
            ' from it on the next lines would then be unusable.
            If PrevNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione")

            Dim Lingua As String = PrevNazione.CodiceLingua
            Dim RagSoc As String = ""
            If IsFatturazione Then
                ' Appending "" before the cast turns a DBNull column into an empty string instead
                ' of a cast error. The same pattern is used for every text column below.
                RagSoc = CType(DBRead("RagioneSociale") & "", String).trim
            Else
                RagSoc = CType(DBRead("RagioneSocialeSede") & "", String).trim
            End If

            Dim CliFatt As String = ClieFatt
            ' The currency is always written as EUR, whatever the stored client had.
            Dim Valuta As String = "EUR"

            Dim Agente As String = ""
            If CType(DBRead("CodiceAgente") & "", String).ToString.Trim <> "" Then
                ' Agents are found by company name, looked up as the agent code followed by " - "
                ' with element type "AGENTE"; for example, code A12 is searched as "A12 - ".
                Agente = Funzioni.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CType(DBRead("CodiceAgente") & "", String).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice
                If Trim(Agente) = "" Then
                    ' When the agent is missing, it is imported and then looked up again; a second
                    ' miss is treated as an error, so the linked element is never written with an
                    ' empty agent when a code was supplied.
                    If Not JALNENEX_ImportAgente(DBSqlServer, DBData, DBDataTran, ChiaveTask, CodiceTask, HashNazioni, CType(DBRead("CodiceAgente") & "", String).ToString.Trim) Then Throw New Exception("er_JALNENEX_ImportAgente_AGENTE_" & CType(DBRead("CodiceAgente") & "", String).ToString.Trim)
                    Agente = Funzioni.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CType(DBRead("CodiceAgente") & "", String).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice
                    If Trim(Agente) = "" Then Throw New Exception("er_PrelevaAnagraficaElementiDaRagioneSociale_" & DBRead("CodiceAgente") & " - ")
                End If
            End If

            ' The area chief follows the same import-then-retry rule as the agent. When
            ' CodiceCapoArea is empty, CapoZona stays empty and is written as such.
            Dim CapoZona As String = CType(DBRead("CodiceCapoArea") & "", String).ToString.Trim
            If CType(DBRead("CodiceCapoArea") & "", String).ToString.Trim <> "" Then
                CapoZona = Funzioni.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CType(DBRead("CodiceCapoArea") & "", String).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice
                If Trim(CapoZona) = "" Then
                    If Not JALNENEX_ImportAgente(DBSqlServer, DBData, DBDataTran, ChiaveTask, CodiceTask, HashNazioni, CType(DBRead("CodiceCapoArea") & "", String).ToString.Trim) Then Throw New Exception("er_JALNENEX_ImportAgente_CAPOZONA_" & CType(DBRead("CodiceCapoArea") & "", String).ToString.Trim)
                    CapoZona = Funzioni.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CType(DBRead("CodiceCapoArea") & "", String).ToString.Trim & " - ", FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "AGENTE", False).Codice
                    If Trim(CapoZona) = "" Then Throw New Exception("er_PrelevaAnagraficaElementiDaRagioneSociale_" & DBRead("CodiceCapoArea") & " - ")
                End If
            End If

            Dim CodiceClasseStat1 As String = ""
            Dim CodiceClasseStat2 As String = ""
            Dim CodiceClasseStat3 As String = ""
            Dim CodiceClasseStat4 As String = ""
            ' Only the first group column feeds a statistical class; classes 2 to 4 are passed on
            ' empty.
            If CType(DBRead("CodGruppo1") & "", String).trim <> "" Then
                CodiceClasseStat1 = CType(DBRead("CodGruppo1") & "", String).trim
                ' ArrayAssociazioni records codes already handled in this run. A code is added
                ' after the check whether or not an insert happened, so later rows skip both the
                ' database check and the insert.
                If Not ArrayAssociazioni.Contains(CodiceClasseStat1) Then
                    ' The association element is created only when ControllaCodice returns True
                    ' for the code in table an_enti; its description comes from the Gruppo1
                    ' column.
                    If FunzioniAnag.ControllaCodice(Login.DBAziendaString, "an_enti", CodiceClasseStat1, True) Then
                        If Not Funzioni.InserisciElemento(DBData, DBDataTran, CodiceClasseStat1, "ASSOCIAZIONE", CodiceClasseStat1, CodiceClasseStat1, CType(DBRead("Gruppo1") & "", String).trim, "", "", "", "IT", 82, "", "EUR", "", "", "", "", "", "", "", "", "", "", "", "") Then Throw New Exception("er_inserisciassociazione_" & CType(DBRead("CodGruppo1") & "", String).trim)
                    End If
                    ArrayAssociazioni.Add(CodiceClasseStat1)
                End If
            End If

            ' Every field of the stored client is passed back unchanged except company name,
            ' language, nation and currency, which come from this row.
            If Not Funzioni.ModificaElemento(DBData, DBDataTran, PrevAnagCliSped.Codice, PrevAnagCliSped.Tipo, RagSoc, PrevAnagCliSped.PartitaIVA, PrevAnagCliSped.CodiceFiscale, PrevAnagCliSped.Persona, Lingua, PrevNazione.Codice, PrevAnagCliSped.Zona, Valuta, PrevAnagCliSped.CategoriaAppartenenza, PrevAnagCliSped.Sigla, PrevAnagCliSped.ClasseISIC, PrevAnagCliSped.Fascia) Then Throw New Exception("er_ModificaElemento_" & ClieFatt & "." & ClieSped)
            ' The last argument is True. The billing client, area chief, agent and class codes
            ' replace the linked elements, and the previous billing client is passed alongside the
            ' new one.
            If Not Funzioni.ModificaElemento_ElementiCollegati(DBData, DBDataTran, PrevAnagCliSped.Codice, PrevAnagCliSped.Tipo, CliFatt, PrevAnagCliSped.ClienteFatturazione, CapoZona, Agente, CodiceClasseStat1, CodiceClasseStat2, CodiceClasseStat3, CodiceClasseStat4, True) Then Throw New Exception("er_ModificaElemento_ElementiCollegati_" & PrevAnagCliSped.Codice)

            'Indirizzo, CAP,Città, Provincia
            Dim Indirizzo As String = ""
            Dim Cap As String = ""
            Dim Città As String = ""
            Dim Provincia As String = ""
            ' The value 82 is kept as the address nation when the reader's nation key is not found
            ' in HashNazioni.
            Dim LocalitaID As Integer = 82
            Dim Civico As String = ""
            If IsFatturazione Then
                Indirizzo = CType(DBRead("Indirizzo") & "", String).trim
            Else
                Indirizzo = CType(DBRead("IndirizzoSede") & "", String).trim
            End If
            If IsFatturazione Then
                Cap = CType(DBRead("Cap") & "", String).trim
            Else
                Cap = CType(DBRead("CapSede") & "", String).trim
            End If
            If IsFatturazione Then
                Città = CType(DBRead("Citta") & "", String).trim
            Else
                Città = CType(DBRead("CittaSede") & "", String).trim
            End If
            If IsFatturazione Then
                Provincia = CType(DBRead("Provincia") & "", String).trim
            Else
                Provincia = CType(DBRead("ProvinciaSede") & "", String).trim
            End If
            If IsFatturazione Then
                ' The address nation comes from Nazione for billing rows and NazioneSede
                ' otherwise, through the same HashNazioni mapping used above.
                If HashNazioni.ContainsKey((CType(DBRead("Nazione") & "", String)).ToString.Trim) Then LocalitaID = HashNazioni((CType(DBRead("Nazione") & "", String)).ToString.Trim).Codice
            Else
                If HashNazioni.ContainsKey((CType(DBRead("NazioneSede") & "", String)).ToString.Trim) Then LocalitaID = HashNazioni((CType(DBRead("NazioneSede") & "", String)).ToString.Trim).Codice
            End If

            ' Despite its name, True here means "no matching address, insert one". It flips to
            ' False as soon as a stored address equals this row on street, civic number, city,
            ' postal code and nation. Province is not compared, so a province change alone adds no
            ' new address.
            Dim TrovatoIndirizzo As Boolean = True
            For Each IndirizzoCliente As FunzioniElementi.AnagraficaIndirizzo In PrevAnagCliSped.Indirizzi
                If IndirizzoCliente.Via = Indirizzo AndAlso IndirizzoCliente.Civico = Civico AndAlso IndirizzoCliente.Localita = Città AndAlso IndirizzoCliente.CAP = Cap AndAlso IndirizzoCliente.Nazione = LocalitaID Then TrovatoIndirizzo = False
            Next
            If TrovatoIndirizzo Then
                ' InserisciIndirizzo returns a numeric result, and zero or less is treated as
                ' failure. The new address is inserted with flag "S" and no shipping reservation.
                If Funzioni.InserisciIndirizzo(DBData, DBDataTran, ClieSped, "", Trim(Indirizzo), Trim(Civico), Trim(Città), Trim(Provincia), Trim(Cap), LocalitaID, "", "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") <= 0 Then Throw New Exception("er_InserisciIndirizzo_" & ClieSped)
            End If

            'PARAMETRI FINANZIARI
            'MODALITà PAGAMENTO
            Dim PrevMod As New FunzioniModalitaPagamento.ModalitaPagamento
            Dim ModPag As String = CType(DBRead("CodicePagamento") & "", String).Trim
            ' An empty payment code skips the whole payment block, and the empty code is still
            ' written to the financial parameters below.
            If Trim(ModPag) <> "" Then
                ' A code already in HashModPag was created or updated earlier in this run, so it
                ' is not touched again.
                If Not HashModPag.ContainsKey(Trim(ModPag)) Then
                    PrevMod = FunzioniModPag.RecuperaModalitaPagamento(DBData, DBDataTran, Trim(ModPag), False)
                    ' When the mode is missing, it is created with fixed rates, one instalment and
                    ' uniform VAT split, using the Pagamento text as description. It is then read
                    ' back, so the cached object reflects what was stored.
                    If Trim(PrevMod.Codice) = "" Then
                        If Not FunzioniModPag.InserisciModalitaPagamento(DBData, DBDataTran, Trim(ModPag), CType(DBRead("Pagamento") & "", String).trim, FunzioniModalitaPagamento.TipoRate.Fisse, "", 1, 0, False, 0, 0, FunzioniModalitaPagamento.DistribuzioneIva.Uniforme, False, 0, 0, "", FunzioniModalitaPagamento.tipoScontoPag.totale, "", "", "", "", "", "", "", "", "", "", "", "", "", 0, 0) Then Throw New Exception("er_inserisciModPag_" & ModPag)
                        PrevMod = FunzioniModPag.RecuperaModalitaPagamento(DBData, DBDataTran, Trim(ModPag), False)
                        If Trim(PrevMod.Codice) = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & Trim(ModPag))
                    Else
                        ' When the mode exists, only its description is replaced from the
                        ' Pagamento column; every other stored property is passed back as read.
                        If Not FunzioniModPag.ModificaModalitaPagamento(DBData, DBDataTran, PrevMod.Codice, CType(DBRead("Pagamento") & "", String).trim, PrevMod.TipoRate, PrevMod.TipologiaPagamento, PrevMod.Rate, PrevMod.Intervallo, PrevMod.ScadFineMese, PrevMod.ScadGiornoScad, PrevMod.Sconto, PrevMod.DivisioneIva, False, PrevMod.PartenzaCalcoloRate, 0, PrevMod.AliasCoGe, PrevMod.tipoSconto, PrevMod.MeseDaSost1, PrevMod.GgDaSost1, PrevMod.MeseSost1, PrevMod.GgSost1, PrevMod.MeseDaSost2, PrevMod.GgDaSost2, PrevMod.MeseSost2, PrevMod.GgSost2, PrevMod.MeseDaSost3, PrevMod.GgDaSost3, PrevMod.MeseSost3, PrevMod.GgSost3, PrevMod.CodTrasm, PrevMod.PartenzaCalcoloRateMonth, PrevMod.IntervalloMonth, PrevMod.DataXCalcScad, PrevMod.BancaAppoggio, PrevMod.PagaAutoScad, PrevMod.DataXCalcAutoPag, PrevMod.ModalitaCalcDataScad) Then Throw New Exception("er_ModificaModalitaPagamento_" & PrevMod.Codice)
                    End If
                    ' Hashtable.Add throws on a duplicate key, and the catch block would then
                    ' report the row as failed.
                    HashModPag.Add(Trim(PrevMod.Codice), PrevMod)
                End If
            End If

            ' These columns are cast without the "" guard, so a DBNull discount raises an
            ' InvalidCastException and the row fails.
            Dim Sconto1 As Decimal = CType(DBRead("Sconto1"), Decimal)
            Dim Sconto2 As Decimal = CType(DBRead("Sconto2"), Decimal)
            Dim Sconto3 As Decimal = CType(DBRead("Sconto3"), Decimal)
            Dim CodiceScontiIncondizionati As String = ""
            Dim DescrizioneScontiIncondizionati As String = "Sc. "

            If Sconto1 > 0 Then
                ' The code joins the positive discounts with "+", and the description lists them
                ' as percentages. Example: 10.5, 5 and 0 give code "10.5+5" and description "Sc.
                ' 10.5% 5%".
                CodiceScontiIncondizionati = CodiceScontiIncondizionati & Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                ' The invariant culture and the "0.######" format give a dot separator and drop
                ' trailing zeros, so the code is the same under any regional settings.
                DescrizioneScontiIncondizionati = DescrizioneScontiIncondizionati & Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If
            ' The "+" separator is added only when an earlier discount already produced text. For
            ' example, 0, 5 and 2 give code "5+2".
            If Sconto2 > 0 Then
                CodiceScontiIncondizionati = CodiceScontiIncondizionati & If(CodiceScontiIncondizionati = "", "", "+") & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                DescrizioneScontiIncondizionati = DescrizioneScontiIncondizionati & " " & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If
            If Sconto3 > 0 Then
                CodiceScontiIncondizionati = CodiceScontiIncondizionati & If(CodiceScontiIncondizionati = "", "", "+") & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                DescrizioneScontiIncondizionati = DescrizioneScontiIncondizionati & " " & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If

            ' With all three discounts at zero, no dt_scoinc row is read or written, and the
            ' financial parameters receive an empty discount code.
            If Sconto1 > 0 OrElse Sconto2 > 0 OrElse Sconto3 > 0 Then
                ' A row counts as a match when it is active (STATO null or empty), has the same
                ' code, and either belongs to the current company or has no company.
                CodiceScontoInc = "SELECT COUNT(*) from dt_scoinc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE=?"
                DBCommand = New System.Data.Odbc.OdbcCommand(CodiceScontoInc, DBData, DBDataTran)
                ' ODBC binds "?" placeholders by position, not by name, so these parameters must
                ' stay in the same order as the placeholders.
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                DBCommand.Parameters.AddWithValue("CODICE", CodiceScontiIncondizionati & "")
                If DBCommand.ExecuteScalar <= 0 Then
                    ' The discount values are written as literals, not parameters. Fourth and
                    ' fifth discounts, the surcharge percentage and the in-use fields are set to
                    ' zero or empty.
                    CodiceScontoInc = "INSERT INTO dt_scoinc (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CODICE,DESCRIZIONE,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,PERCRICARICO) VALUES "
                    CodiceScontoInc += "('',?,0,'','','','',?,?,"
                    ' Rounding to 6 decimals keeps the precision of the code format. Replace turns
                    ' a comma decimal separator from the current culture into the dot SQL expects;
                    ' for example, "10,5" becomes "10.5".
                    CodiceScontoInc += System.Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
                    CodiceScontoInc += System.Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
                    CodiceScontoInc += System.Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
                    CodiceScontoInc += "0,"
                    CodiceScontoInc += "0,0 )"
                    DBCommand = New System.Data.Odbc.OdbcCommand(CodiceScontoInc, DBData, DBDataTran)
                    DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                    DBCommand.Parameters.AddWithValue("CODICE", Trim(CodiceScontiIncondizionati))
                    DBCommand.Parameters.AddWithValue("DESCRIZIONE", Trim(DescrizioneScontiIncondizionati))
                    ' The insert must affect exactly one row.
                    If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_scontiincondizionati")
                Else
                    ' Only the three percentages are refreshed. The description is left as first
                    ' inserted, which already matches because the code encodes the same values.
                    CodiceScontoInc = "UPDATE dt_scoinc SET SCONTO1 = " & System.Math.Round(Sconto1, 6).ToString.Replace(",", ".") & " , SCONTO2 = " & System.Math.Round(Sconto2, 6).ToString.Replace(",", ".") & " , SCONTO3 = " & System.Math.Round(Sconto3, 6).ToString.Replace(",", ".")
                    CodiceScontoInc = CodiceScontoInc & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE = ?"
                    DBCommand = New System.Data.Odbc.OdbcCommand(CodiceScontoInc, DBData, DBDataTran)
                    DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                    DBCommand.Parameters.AddWithValue("CODICE", CodiceScontiIncondizionati & "")
                    ' Exactly one updated row is required. If both a company row and a
                    ' company-less row share the code, the count is 2, the update touches 2 rows,
                    ' and the row fails.
                    If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE_dt_scontiincondizionati")
                End If
            End If

            Dim PrevPar As FunzioniElementi.ParametriFinanziari = Funzioni.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, PrevAnagCliSped.Codice)
            ' A Codice of zero or less means the client has no financial parameters yet, so a new
            ' record is inserted instead of updated.
            If PrevPar.Codice <= 0 Then
                ' One BloccoMovimento(0, 0) instance is passed for all fourteen document-block
                ' slots of the new record.
                Dim BloccoDefault As New FunzioniElementi.BloccoMovimento(0, 0)
                ' "Not ... > 0" applies Not to the comparison, so the insert must return a
                ' positive value or the row fails. The new record gets the payment mode, the
                ' default due-date calculation and the discount code, with other fields empty,
                ' zero or False.
                If Not Funzioni.InserisciParametroFinanziario(DBData, DBDataTran, "CLIENTE", ClieSped, Trim(ModPag), FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "", "", -1, "", "", "", CodiceScontiIncondizionati, "", "", "", 0, False, 0, False, 0, False, "", "", "", False, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, BloccoDefault, 0, 0, "", "", "", "", FunzioniElementi.FattCentralizzata.NonCentralizzata, "", 0, "", 0, FunzioniElementi.TipoLiquidazioniProvv.Fatturato, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, False, FunzioniElementi.PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "", FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "", 0, "", False, "", "", "", "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", False) > 0 Then Throw New Exception("er_InserisciParametroFinanziario")
            Else
                ' Each block is rebuilt from its stored value and its stored origin field, so the
                ' update below writes the existing blocks back unchanged.
                Dim BloccoModuloVenditaDoc As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkOffVen, PrevPar.OriBlkOffVen)
                Dim BloccoModuloVenditaOrdini As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkOrdVen, PrevPar.OriBlkOrdVen)
                Dim BloccoModuloVenditaConsegne As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkAllVen, PrevPar.OriBlkAllVen)
                Dim BloccoModuloVenditaDDT As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkDDTVen, PrevPar.OriBlkDDTVen)
                Dim BloccoModuloVenditaFatture As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkFatVen, PrevPar.OriBlkFatVen)
                Dim BloccoModuloVenditaFatPro As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkFatPro, PrevPar.OriBlkFatPro)
                Dim BloccoModuloVenditaNoteAccr As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkNotCre, PrevPar.OriBlkNotCre)
                Dim BloccoModuloVenditaOrdTerz As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkOrdTer, PrevPar.OriBlkOrdTer)
                Dim BloccoModuloAcquisti As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkOrdAcq, PrevPar.OriBlkOrdAcq)
                Dim BloccoModuloVenditaDDTiningresso As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkDDTTra, PrevPar.OriBlkDDTTra)
                Dim BloccoModuloVenditaConsParziali As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkCnsParRow, PrevPar.OriBlkCnsParRow)
                Dim BloccoModuloVenditaConsParzialiOrd As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkCnsParOrd, PrevPar.OriBlkCnsParOrd)
                Dim BloccoModuloVenditaDDInFat As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkDDTinFat, PrevPar.OriBlkDDTinFat)
                Dim BloccoModuloVenditaOrdinInDDT As FunzioniElementi.BloccoMovimento = New FunzioniElementi.BloccoMovimento(PrevPar.BlkOrdinDDT, PrevPar.OriBlkOrdinDDT)
                Dim LocalMCDS As FunzioniModalitaPagamento.ModalitaCalcDataScad = PrevPar.ModalitaCalcDataScad
                ' The stored due-date calculation mode is kept only while the payment mode stays
                ' the same; a different mode resets it to DefModPag. Trimmed codes are compared,
                ' so padding alone does not count as a change.
                If Trim(ModPag) <> Trim(PrevPar.ModalitaPagamento) Then LocalMCDS = FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag
                ' Payment mode, calculation mode and discount code are the only values taken from
                ' this import; every other stored parameter is passed back as read.
                If Not Funzioni.ModificaParametroFinanziario(DBData, DBDataTran, PrevPar.Codice, Trim(ModPag), LocalMCDS, PrevPar.ModalitaSpedizione, PrevPar.ModalitaConsegna, PrevPar.Vettore, PrevPar.DaysAntSped, PrevPar.IBAN, PrevPar.Banca, PrevPar.AssoggettamentoFiscale, CodiceScontiIncondizionati, PrevPar.ListinoVendita, PrevPar.ListinoAcquisto, PrevPar.ListinoContoLavoro, PrevPar.ProvvigioneCapozona, PrevPar.RimuoviProvvCapozona, PrevPar.ProvvigioneAgente, PrevPar.RimuoviProvvAgente, PrevPar.ProvvigioneNegozio, PrevPar.RimuoviProvvNegozio, PrevPar.AliasRagioneSocialeContabilita, PrevPar.Etichette, PrevPar.ContoStandard, PrevPar.NonSolvente, BloccoModuloVenditaDoc, BloccoModuloVenditaOrdini, BloccoModuloVenditaConsegne, BloccoModuloVenditaDDT, BloccoModuloVenditaFatture, BloccoModuloVenditaFatPro, BloccoModuloVenditaNoteAccr, BloccoModuloVenditaOrdTerz, BloccoModuloAcquisti, BloccoModuloVenditaDDTiningresso, BloccoModuloVenditaConsParziali, BloccoModuloVenditaConsParzialiOrd, BloccoModuloVenditaDDInFat, BloccoModuloVenditaOrdinInDDT, PrevPar.ValMinOrd, PrevPar.ValMaxOrd, PrevPar.NotaBlk, PrevPar.NotaImp, PrevPar.Note, PrevPar.BancaAppPag, PrevPar.FattCentr, PrevPar.Assicurazione, PrevPar.ValFranchigia, PrevPar.CodFornCorr, PrevPar.DataObsolescenza, PrevPar.TipoLiquidazioneProvv, PrevPar.Cig, PrevPar.Cup, PrevPar.MeseDaSost1Pag, PrevPar.GgDaSost1Pag, PrevPar.MeseSost1Pag, PrevPar.GgSost1Pag, PrevPar.MeseDaSost2Pag, PrevPar.GgDaSost2Pag, PrevPar.MeseSost2Pag, PrevPar.GgSost2Pag, PrevPar.MeseDaSost3Pag, PrevPar.GgDaSost3Pag, PrevPar.MeseSost3Pag, PrevPar.GgSost3Pag, PrevPar.ContoContropartita, PrevPar.SoggCONAI, PrevPar.FattSingolaXClieSped, PrevPar.PercentualeAnticipoLiquidProvv, PrevPar.GiorniAnticipoLiquidProvv, PrevPar.PaPr, PrevPar.CodDestFatEl, PrevPar.PecDestFatEl, PrevPar.ContrattoFornitura, PrevPar.BicSwift, PrevPar.DataContratto, PrevPar.CodiceAmm, PrevPar.CodRitenuta, PrevPar.CentroDiCosto, PrevPar.CadenzaLiquid, PrevPar.EntitaLiquid, PrevPar.VCostoStd, PrevPar.RegimeFiscale, PrevPar.NumeroREA, PrevPar.UfficioREA, PrevPar.SocioUnico, PrevPar.Liquidazione, PrevPar.CapitaleSociale, PrevPar.TipoSocieta, PrevPar.CausaleAcqDef, PrevPar.CausaleVenDef, PrevPar.Dogana, PrevPar.ModRilevRitenuta, PrevPar.CodElemSost, PrevPar.MagaImpegno, PrevPar.CodCassa, PrevPar.CodEnasarco, PrevPar.TipoRigaDefAcq, PrevPar.ProdottoDefAcq, PrevPar.NonConsiderareScontoIncondizionato, PrevPar.ContoRiepilogoA1, PrevPar.ContoRiepilogoA2, PrevPar.ContoRiepilogoA3, PrevPar.DettagliRitiro, PrevPar.AspettoBeni1, PrevPar.AspettoBeni2, PrevPar.Priorita, PrevPar.NotaBlkAuto, False) Then Throw New Exception("er_ModificaPfin_" & PrevPar.Codice)
            End If

            Return True
        Catch ex As Exception
            ' The task code passed in tags the log entry, so failures can be traced to the import
            ' task that raised them.
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            ' A ChiaveTask of 0 makes the function block on Console.ReadLine until a line is
            ' entered before returning.
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            ' Nothing is rolled back here. DBDataTran belongs to the caller, which decides what to
            ' do with the writes already made when False comes back.
            Return False
        End Try
    End Function

End Class
