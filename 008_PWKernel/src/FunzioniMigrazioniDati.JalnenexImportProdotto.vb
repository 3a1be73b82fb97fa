' Imports one product and its classification records into the company database, and wraps the
' client import in transactions. The product routine first remaps codes. It then handles the
' merchandise class, family, group, brand and subgroup in turn: a missing description is read from
' the V_WELDAREL_Articoli view through DBSqlServer, and the record is inserted or updated through
' DBData inside DBDataTran. After that it inserts or updates the product, rebuilds its supply
' records and cancels the product when it is dismissed. Failures are logged and returned as False,
' so commit or rollback is left to whoever owns the transaction; the two client functions own
' theirs.
Imports System.Data.Odbc
Imports System.IO

Imports System.Math
Imports OfficeOpenXml

Partial Public Class FunzioniMigrazioniDati

#Region "Prodotto"


    ''' <summary>
    ''' The caller must have opened DBSqlServer, DBData and DBDataRead and begun DBDataTran on
    ''' DBData. Writes go through DBData and DBDataTran. Lookups go through DBSqlServer or
    ''' DBDataRead and do not see the uncommitted writes. An optional description left as Nothing
    ''' makes the matching step query the view for it. Passing any value, even an empty string,
    ''' skips that query unless the code was remapped.
    ''' </summary>
    Function JALNENEX_ImportProdotto(ByRef DBSqlServer As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                 ByRef DBDataRead As OdbcConnection, ChiaveTask As Integer, CodiceTask As String, CodiceProdotto As String, DescrizioneProdotto As String,
                                 CodiceClsMerceologica As String, CodiceMarca As String, CodiceFamiglia As String, CodiceGruppo As String, CodiceSottoGruppo As String,
                                 UM As String, DataDismissione As String, CodFornitoreApprovv As String, StatoArticolo As String,
                                 AliasImportazione As String, Optional DescrizioneClsMerceologica As String = Nothing, Optional DescrizioneFamiglia As String = Nothing,
                                 Optional DescrizioneMarca As String = Nothing, Optional DescrizioneGruppo As String = Nothing, Optional DescrizioneSottoGruppo As String = Nothing) As Boolean
        ' Every exception below, including the ones thrown deliberately on a failed insert or
        ' update, ends in the Catch and becomes a False return; nothing is rolled back here.
        Try

            Dim FunzioniP As New FunzioniProdotti(Login)
            Dim FunzioniA As New FunzioniAnagrafiche(Login)
            Dim Cmd As String = ""
            Dim adapter As OdbcDataAdapter = Nothing
            Dim DtTable As DataTable = Nothing
            Dim IsRecordKo As Boolean = False
            Dim Comando As OdbcCommand = Nothing

            ' The incoming codes are kept so that, after remapping, the code can tell whether a
            ' code changed and can fall back to the old family code when looking up descriptions.
            Dim OldCodiceClsMerceologica As String = CodiceClsMerceologica
            Dim OldCodiceFamiglia As String = CodiceFamiglia

            ' The test is trimmed and case-insensitive, but Replace below is case-sensitive and
            ' replaces every "AV." occurrence. For example, class "AV" with family "AV.12" becomes
            ' "AR" with "AR.12", while family "av.12" would stay unchanged.
            If (CodiceClsMerceologica & "").Trim.Equals("AV", StringComparison.InvariantCultureIgnoreCase) Then
                CodiceClsMerceologica = "AR"
                CodiceFamiglia = CodiceFamiglia.Replace("AV.", "AR.")
            End If

            ' This runs after the AV remap and overrides it. Because the class code now differs
            ' from OldCodiceClsMerceologica, the class description is always looked up again for
            ' these two products.
            If {"SPESE_TR1", "SPESE_TRV"}.Contains((CodiceProdotto & "").Trim.ToUpper) Then CodiceClsMerceologica = "TRV"

            ' The String starts as "0" and stays so for an empty dismissal date; it is passed as
            ' the in-use value to both InserisciProdotto and ModificaProdotto.
            Dim InUseImport As String = 0
            Dim DataDism As String = (DataDismissione & "").Trim
            If (DataDism & "").Trim <> "" Then
                ' The three slash-separated parts are reordered as third, first, second, with the
                ' first two padded to two digits, so "3/7/2021" becomes "20210307". A date with
                ' fewer than three parts throws, and the import returns False.
                InUseImport = DataDism.Split("/")(2) + DataDism.Split("/")(0).PadLeft(2, "0") + DataDism.Split("/")(1).PadLeft(2, "0")
            End If

            Dim DescrProd As String
            ' The short description is the first 25 characters; a 30-character description loses
            ' its last 5. A Nothing DescrizioneProdotto throws here and the import returns False.
            If DescrizioneProdotto.Length > 25 Then DescrProd = DescrizioneProdotto.Substring(0, 25) Else DescrProd = DescrizioneProdotto

            ' With an empty product code nothing is written and the function still returns True.
            If CodiceProdotto <> "" Then
                'Inserimento Classe Merceologica
                If CodiceClsMerceologica <> "" Then
                    ' The description is fetched when the class code was remapped, even if the
                    ' caller supplied one, or when the caller gave none.
                    If Not String.Equals(OldCodiceClsMerceologica, CodiceClsMerceologica, StringComparison.InvariantCultureIgnoreCase) OrElse (DescrizioneClsMerceologica Is Nothing AndAlso CodiceClsMerceologica <> "") Then
                        ' This query runs on DBSqlServer with the code concatenated into the SQL
                        ' text after Utility.ValidateString. When no row matches, appending ""
                        ' turns the result into an empty description.
                        Cmd = "SELECT TOP 1 Famiglia FROM V_WELDAREL_Articoli WHERE CodiceFamiglia = '" + Utility.ValidateString(CodiceClsMerceologica, TelnoVan.TelnoVan.MatchType.Equals) + "'"
                        Comando = New OdbcCommand(Cmd, DBSqlServer)
                        DescrizioneClsMerceologica = (Comando.ExecuteScalar() & "").Trim
                    End If

                    ' A True result from ControllaCodice leads to an insert. The check is given
                    ' the connection string, not DBData and DBDataTran.
                    If FunzioniA.ControllaCodice(Login.DBAziendaString, "an_prod_clsme", CodiceClsMerceologica, True) Then
                        'Inserisco il record (non trovato)
                        Cmd = "INSERT INTO an_prod_clsme (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,CONTOSTANDARDVENDITE,CONTOSTANDARDACQUISTI,VOCEDICOSTO,TARIFFADOGANALE,VOCEDIRICAVO,MADEIN,ORIPREFEU) VALUES ("
                        ' ODBC binds "?" placeholders by position, so the three AddWithValue calls
                        ' below must stay in the order DITTA, CODICE, DESCRIZIONE; their "@" names
                        ' are not used for matching.
                        Cmd &= "0,'','',CURRENT_TIMESTAMP,'','',?,''," 'INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,
                        Cmd &= "?," 'CODICE
                        Cmd &= "?," ' DESCRIZIONE
                        ' All the remaining columns are written as literals, with -1 for
                        ' ORIPREFEU.
                        Cmd &= "'','','','','',''," & -1 & ");"  'CONTOSTANDARDVENDITE,CONTOSTANDARDACQUISTI,VOCEDICOSTO,TARIFFADOGANALE,VOCEDIRICAVO,MADEIN,ORIPREFEU
                        Comando = New OdbcCommand(Cmd, DBData, DBDataTran)
                        Comando.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
                        Comando.Parameters.AddWithValue("@Codice", CodiceClsMerceologica & "")
                        Comando.Parameters.AddWithValue("@Descrizione", DescrizioneClsMerceologica & "")
                        ' A statement that affects no rows is treated as a failure, and the whole
                        ' import returns False.
                        If Comando.ExecuteNonQuery() <= 0 Then
                            Throw New Exception("er_insert_an_prod_clsme_" + CodiceClsMerceologica)
                        End If
                    Else 'la classe merceologica esiste quindi la modifico
                        ' The update is skipped for an empty description, so a failed lookup never
                        ' blanks the existing text. An update that matches no row with this CODICE
                        ' throws.
                        If DescrizioneClsMerceologica & "" <> "" Then
                            Cmd = "UPDATE an_prod_clsme SET DESCRIZIONE = ? " &
                                   "WHERE CODICE = ?;"
                            Comando = New OdbcCommand(Cmd, DBData, DBDataTran)
                            Comando.Parameters.AddWithValue("@Descrizione", DescrizioneClsMerceologica & "")
                            Comando.Parameters.AddWithValue("@Codice", CodiceClsMerceologica & "")
                            If Comando.ExecuteNonQuery() <= 0 Then
                                Throw New Exception("er_update_an_prod_clsme_" + CodiceClsMerceologica)
                            End If
                        End If
                    End If

                End If

                'Inserimento famiglie e recupero codice
                If CodiceFamiglia <> "" Then
                    ' This follows the same rule as the class: the description is looked up when
                    ' the family code was remapped or none was supplied. The view is searched on
                    ' its sub-family columns.
                    If Not String.Equals(OldCodiceFamiglia, CodiceFamiglia, StringComparison.InvariantCultureIgnoreCase) OrElse (DescrizioneFamiglia Is Nothing AndAlso CodiceFamiglia <> "") Then
                        Cmd = "SELECT TOP 1 SottoFamiglia FROM V_WELDAREL_Articoli WHERE CodiceSottoFamiglia = '" + Utility.ValidateString(CodiceFamiglia, TelnoVan.TelnoVan.MatchType.Equals) + "'"
                        Comando = New OdbcCommand(Cmd, DBSqlServer)
                        Dim rsDescr As Object = Comando.ExecuteScalar()
                        ' AndAlso binds tighter than OrElse. A missing row therefore always
                        ' triggers the second query, while a DBNull triggers it only when the code
                        ' was remapped. For example, "AR.12" with no row is retried as "AV.12".
                        If rsDescr Is Nothing OrElse rsDescr Is DBNull.Value AndAlso Not String.Equals(OldCodiceFamiglia, CodiceFamiglia, StringComparison.InvariantCultureIgnoreCase) Then
                            Cmd = "SELECT TOP 1 SottoFamiglia FROM V_WELDAREL_Articoli WHERE CodiceSottoFamiglia = '" + Utility.ValidateString(OldCodiceFamiglia, TelnoVan.TelnoVan.MatchType.Equals) + "'"
                            Comando = New OdbcCommand(Cmd, DBSqlServer)
                            DescrizioneFamiglia = (Comando.ExecuteScalar() & "").Trim
                        Else
                            ' A row with a value uses that value, trimmed.
                            DescrizioneFamiglia = (rsDescr & "").Trim
                        End If
                    End If


                    ' An empty Codice on the returned family means the family does not exist yet,
                    ' so it is inserted with literal defaults.
                    Dim FamigliaLetta As FunzioniProdotti.Famiglia = FunzioniP.RecuperaFamiglia(DBData, DBDataTran, CodiceFamiglia)
                    If FamigliaLetta.Codice & "" = "" Then
                        If Not FunzioniP.InserisciFamiglia(DBData, DBDataTran, CodiceFamiglia, DescrizioneFamiglia, False, "", "", "", "", "", "", False, "", "", FunzioniProdotti.OriginePreferenziale.NonImpostato, "") Then
                            Throw New Exception("er_InserisciFamiglia_" + CodiceFamiglia)
                        End If
                    Else
                        ' Only the description changes. Every other family field is passed back
                        ' exactly as read, so ModificaFamiglia keeps the stored values.
                        If DescrizioneFamiglia & "" <> "" Then
                            ' modifica famiglia
                            If Not FunzioniP.ModificaFamiglia(DBData, DBDataTran, FamigliaLetta.Codice, DescrizioneFamiglia,
                                                              FamigliaLetta.EscludiListaMov, FamigliaLetta.VoceDiCosto, FamigliaLetta.ContoStdAcquisti, FamigliaLetta.ContoStdVendite,
                                                              FamigliaLetta.TariffaDoganale, FamigliaLetta.macroFamiglia, FamigliaLetta.VoceDiRicavo, FamigliaLetta.escludiCalcPesoNet,
                                                              FamigliaLetta.Scomparto, FamigliaLetta.MadeIn, FamigliaLetta.OriPrefEU, FamigliaLetta.CentroDiCosto) Then
                                ' The error text uses the code read from the database rather than
                                ' the imported one.
                                Throw New Exception("er_ModificaFamiglia_" + FamigliaLetta.Codice)
                            End If
                        End If
                    End If
                End If

                'Inserimento gruppi
                If CodiceGruppo <> "" Then
                    ' Groups and later brands and subgroups are never remapped, so their
                    ' descriptions are looked up only when the caller passes Nothing.
                    If DescrizioneGruppo Is Nothing AndAlso CodiceGruppo <> "" Then
                        Cmd = "SELECT TOP 1 Gruppo FROM V_WELDAREL_Articoli WHERE CodiceGruppo = '" + Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.Equals) + "'"
                        Comando = New OdbcCommand(Cmd, DBSqlServer)
                        DescrizioneGruppo = (Comando.ExecuteScalar() & "").Trim
                    End If

                    ' A True result leads to InserisciGruppo, which receives a trimmed code and
                    ' description; the update branch below uses them untrimmed.
                    If FunzioniA.ControllaCodice(Login.DBAziendaString, "an_prod_grup", CodiceGruppo, True) Then
                        If Not FunzioniP.InserisciGruppo(DBData, DBDataTran, (CodiceGruppo & "").Trim, (DescrizioneGruppo & "").Trim, "") Then
                            Throw New Exception("er_InserisciGruppo_" + CodiceGruppo)
                        End If
                    Else
                        If DescrizioneGruppo & "" <> "" Then
                            Cmd = "UPDATE an_prod_grup SET DESCRIZIONE = ? " &
                                   "WHERE CODICE = ?"
                            Comando = New OdbcCommand(Cmd, DBData, DBDataTran)
                            Comando.Parameters.AddWithValue("@Descrizione", DescrizioneGruppo & "")
                            Comando.Parameters.AddWithValue("@Codice", CodiceGruppo & "")
                            If Comando.ExecuteNonQuery() <= 0 Then
                                Throw New Exception("er_update_an_prod_grup_" + CodiceGruppo)
                            End If
                        End If
                    End If
                End If

                'Inserimento marche
                If CodiceMarca <> "" Then
                    If DescrizioneMarca Is Nothing AndAlso CodiceMarca <> "" Then
                        Cmd = "SELECT TOP 1 Marca FROM V_WELDAREL_Articoli WHERE CodiceMarca = '" + Utility.ValidateString(CodiceMarca, TelnoVan.TelnoVan.MatchType.Equals) + "'"
                        Comando = New OdbcCommand(Cmd, DBSqlServer)
                        DescrizioneMarca = (Comando.ExecuteScalar() & "").Trim
                    End If

                    ' A True result leads to an insert. This step uses the generic table routines:
                    ' the table configuration decides whether languages, company and
                    ' code-description apply. Empty lists are passed for the two list arguments.
                    If FunzioniA.ControllaCodice(Login.DBAziendaString, "an_prod_marca", CodiceMarca, True) Then
                        Dim TabAnprodmarca As FunzioniAnagrafiche.TabellaGenerica = FunzioniA.RecuperaConfigurazioneTabellaGenerica("an_prod_marca", True)
                        Dim ArrListDep As New ArrayList
                        Dim ArrListLin As New ArrayList
                        ' Inserisci is given Login.DBAziendaString rather than DBData and
                        ' DBDataTran.
                        If Not FunzioniA.Inserisci(Login.DBAziendaString, "an_prod_marca", CodiceMarca, DescrizioneMarca, ArrListDep, TabAnprodmarca.UsaLingue, ArrListLin, TabAnprodmarca.UsaDitta, TabAnprodmarca.UsaCodiceDescrizione) Then
                            Throw New Exception("er_inserisci_" + CodiceMarca)
                        End If
                    Else
                        If DescrizioneMarca & "" <> "" Then
                            Cmd = "UPDATE an_prod_marca SET DESCRIZIONE = ? " &
                                   "WHERE CODICE = ?;"
                            Comando = New OdbcCommand(Cmd, DBData, DBDataTran)
                            Comando.Parameters.AddWithValue("@Descrizione", DescrizioneMarca & "")
                            Comando.Parameters.AddWithValue("@Codice", CodiceMarca & "")
                            If Comando.ExecuteNonQuery() <= 0 Then
                                Throw New Exception("er_update_an_prod_marca_" + CodiceMarca)
                            End If
                        End If
                    End If
                End If

                'Inserimento sottogruppo recuperando il codice

                If CodiceSottoGruppo <> "" Then
                    If DescrizioneSottoGruppo Is Nothing AndAlso CodiceSottoGruppo <> "" Then
                        Cmd = "SELECT TOP 1 SottoGruppo FROM V_WELDAREL_Articoli WHERE CodiceSottoGruppo = '" + Utility.ValidateString(CodiceSottoGruppo, TelnoVan.TelnoVan.MatchType.Equals) + "'"
                        Comando = New OdbcCommand(Cmd, DBSqlServer)
                        DescrizioneSottoGruppo = (Comando.ExecuteScalar() & "").Trim
                    End If
                    ' This follows the same pattern as the family: an empty Codice means insert
                    ' with literal defaults; otherwise only the description changes and every
                    ' other subgroup field is passed back as read.
                    Dim SottoGruppoLetto As FunzioniProdotti.Sottogruppo = FunzioniP.RecuperaSottoGruppo(DBData, DBDataTran, CodiceSottoGruppo)
                    If (SottoGruppoLetto.Codice & "").Trim = "" Then
                        If Not FunzioniP.InserisciSottoGruppo(DBData, DBDataTran, CodiceSottoGruppo, DescrizioneSottoGruppo, False, "", "", FunzioniProdotti.UtilizzaRae.NoUtilizzo, "", True, "", "") Then
                            Throw New Exception("er_InserisciSottoGruppo_" + CodiceSottoGruppo)
                        End If
                    Else
                        If DescrizioneSottoGruppo & "" <> "" Then
                            'modificasottogruppo
                            If Not FunzioniP.ModificaSottoGruppo(DBData, DBDataTran, SottoGruppoLetto.Codice, DescrizioneSottoGruppo,
                                                                 SottoGruppoLetto.EscludiListaMov, SottoGruppoLetto.CategRae, SottoGruppoLetto.TipologiaImballaggio,
                                                                 SottoGruppoLetto.UtilizzaRAE, SottoGruppoLetto.TariffaDoganale, SottoGruppoLetto.CodMacroStgr, SottoGruppoLetto.CodONU) Then
                                Throw New Exception("er_ModificaSottoGruppo_" + SottoGruppoLetto.Codice)
                            End If
                        End If
                    End If

                End If

                'Inserimento Prodotto
                Dim ProdottoLetto As FunzioniProdotti.Prodotto = FunzioniP.PrelevaProdotto(DBData, DBDataTran, CodiceProdotto, False, False)
                ' An empty Codice from PrelevaProdotto means the product is new.
                If (ProdottoLetto.Codice & "").Trim = "" Then
                    ' CodiceProdotto fills two arguments, and DescrProd is the 25-character short
                    ' description; the rest are literal defaults plus the codes set above,
                    ' InUseImport and AliasImportazione.
                    If Not FunzioniP.InserisciProdotto(DBData, DBDataTran, CodiceProdotto, "", "", "", "", CodiceProdotto, 0, DescrizioneProdotto, CodiceClsMerceologica,
                                                       UM, "", "", "", "", 0, "", "",
                                                       "", DescrProd, "", "", 1, CodiceMarca, "", "", False, "", "", CodiceFamiglia, CodiceGruppo, CodiceSottoGruppo,
                                                       "", "", "", 0, False, "", "", "", 0, 0, 0, 0, "", False, True, False, InUseImport, "", 0, False, FunzioniProdotti.LivelloProdotto.ProdottoFinito, "", "", "", "", FunzioniProdotti.UtilizzaRae.NoUtilizzo, FunzioniProdotti.UtilizzaConfezione.NoUtilizzo, "", 0, "", False, "", "", 0, FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "", "", FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", AliasImportazione) Then
                        Throw New Exception("er_InserisciProdotto" + CodiceProdotto)
                    End If
                Else
                    ' Only the imported values are replaced: description, class, unit, short
                    ' description, brand, family, group, subgroup and InUseImport. Every other
                    ' argument is the stored product value passed back, so existing data survives
                    ' a re-import.
                    If Not FunzioniP.ModificaProdotto(DBData, DBDataTran, ProdottoLetto.Codice, DescrizioneProdotto, CodiceClsMerceologica, UM, ProdottoLetto.UnitaMisuraTecnica, ProdottoLetto.RapportoUnitaMisura, ProdottoLetto.FornitoreSuggerito, ProdottoLetto.CodiceCommerciale,
                                                      ProdottoLetto.Dimensioni, ProdottoLetto.UnitaMisuraPeso, ProdottoLetto.Peso, ProdottoLetto.Materiale, ProdottoLetto.Formato, DescrProd,
                                                      CodiceMarca, ProdottoLetto.Caratteristiche, ProdottoLetto.AssoggettamentoIvaAcquisti, ProdottoLetto.AssoggettamentoIvaVendita, Nothing, CodiceFamiglia,
                                                      CodiceGruppo, CodiceSottoGruppo, ProdottoLetto.CriterioPubblicazione, ProdottoLetto.TariffaDoganale, ProdottoLetto.OrigineMerce,
                                                      ProdottoLetto.LottoMinimo,
                                                      (ProdottoLetto.UtilizzaMultipliLottoMin),
                                                      (ProdottoLetto.MagazzinoPrelievoDefault), ProdottoLetto.ContoStandardAcquisti, ProdottoLetto.ContoStandardVendite,
                                                      ProdottoLetto.DimensioniLun, ProdottoLetto.DimensioniLar, ProdottoLetto.DimensioniAlt,
                                                      ProdottoLetto.Volume, ProdottoLetto.EdizioneTavola, ProdottoLetto.Cespite, ProdottoLetto.Obsoleto, InUseImport,
                                                      ProdottoLetto.ProdottoSostitutivo, ProdottoLetto.PesoConai, ProdottoLetto.UsaXCalcConai, ProdottoLetto.LivelloProd, ProdottoLetto.Tipologia, ProdottoLetto.CodiceLineaCommerciale, ProdottoLetto.Ean13, ProdottoLetto.CodCateFiscale, ProdottoLetto.Rae, ProdottoLetto.UtilizzaConfezione, ProdottoLetto.VoceDiCosto, ProdottoLetto.CodiceGriglia, ProdottoLetto.PesoLordo, ProdottoLetto.VoceDiRicavo, ProdottoLetto.Kit, ProdottoLetto.EdizioneDistinta, ProdottoLetto.CategRae, ProdottoLetto.PesoRae, ProdottoLetto.UsaAdr, ProdottoLetto.CateAdr, ProdottoLetto.PezziConf, ProdottoLetto.PezziPallet, ProdottoLetto.Scomparto, ProdottoLetto.AreaIngombro, ProdottoLetto.VolumeIngombro, ProdottoLetto.CategConai, ProdottoLetto.CentroDiCosto, ProdottoLetto.OriPrefEU, ProdottoLetto.CodONU, ProdottoLetto.ImballoAdr) Then
                        Throw New Exception("er_ModificaProdotto_" + ProdottoLetto.Codice)
                    End If
                End If

                'Inserimento Approvigionamento

                Dim ListApprovigionamento As ArrayList = FunzioniP.RecuperaApprovigionamentiProdotto(DBDataRead, (CodiceProdotto & "").Trim)
                If ListApprovigionamento IsNot Nothing AndAlso ListApprovigionamento.Count > 0 Then
                    'Cancello tutti gli approvigionamenti esistenti x rieseguire tutta la migrazione
                    For Each tmp As FunzioniProdotti.ApprovigionamentoProdotto In ListApprovigionamento
                        If Not FunzioniP.EliminaApprovigionamento(DBData, DBDataTran, tmp.Chiave) Then
                            Throw New Exception("er_EliminaApprovigionamento_" & tmp.Chiave)
                        End If
                    Next
                End If

                ' A supplier code of "0" or less adds no supply record, and a non-numeric one
                ' makes CDbl throw, so the import returns False. The deletions above have already
                ' happened in either case.
                If (CodFornitoreApprovv & "").Trim <> "" AndAlso CDbl(CodFornitoreApprovv) > 0 Then
                    Dim Fornitore As String = ""
                    ' The imported supplier code is matched against ALIASCODICE among active
                    ' suppliers of this company or of no company; ExecuteScalar returns the CODICE
                    ' of the first matching row.
                    Cmd = "SELECT CODICE FROM an_enti WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND ALIASCODICE =? AND TIPO='FORNITORE'"
                    Comando = New OdbcCommand(Cmd, DBDataRead)
                    Comando.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
                    Comando.Parameters.AddWithValue("@AliasCodice", CodFornitoreApprovv & "")
                    Fornitore = (Comando.ExecuteScalar() & "").trim
                    ' When no supplier matches, the product is left with no supply record and no
                    ' error is raised.
                    If (Fornitore & "").Trim <> "" Then
                        ' Each record is inserted as a purchase from the resolved supplier; the
                        ' remaining arguments are literal defaults.
                        If Not FunzioniP.InserisciApprovigionamento(DBData, DBDataTran, CodiceProdotto,
                                                                        FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto, Fornitore, True, 0, 0, 0, False, "ACQ", 0, 0, 0, False, False, False, False, 0, True, True, 0, 0, "", "") Then
                            Throw New Exception("er_InserisciApprovigionamento_" + CodiceProdotto)
                        End If
                    End If
                End If


                ' The comparison is trimmed but case-sensitive, so only the exact text "Dismesso"
                ' cancels the product.
                If ((StatoArticolo & "").Trim = "Dismesso") Then
                    ' Cancellation runs after the insert or update and the supply rebuild, inside
                    ' the same transaction.
                    If Not FunzioniP.AnnullaProdotto(DBData, DBDataTran, CodiceProdotto, False, False, False, False, False, False) Then
                        Throw New Exception("er_AnnullaProdotto_" + CodiceProdotto)
                    End If
                End If


            End If
            Return True
        Catch ex As Exception
            ' The error is logged against CodiceTask. When ChiaveTask is 0, the console waits for
            ' a line of input before False is returned.
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try
    End Function

#End Region

#Region "Clienti"

    ''' <summary>
    ''' Opens all three connections: DBData and DBDataRead on the company database, DBSqlServer on
    ''' the second database. The transaction covers DBData only, and success requires the delegated
    ''' call to return True.
    ''' </summary>
    Function JALNENEX_ImportCliente(ByVal ChiaveTask As Integer,
                                ByVal CodiceTask As String,
                                ByVal HashNazioni As Hashtable,
                                ByVal CodClie As String,
                                ByVal CodSede As String) As Boolean
        Dim DBSqlServer As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            DBSqlServer.ConnectionString = Login.DBAzienda2String
            DBSqlServer.Open()
            DBDataTran = DBData.BeginTransaction()

            ' A False result is turned into an exception so that the Catch rolls back everything
            ' written through DBDataTran.
            If Not JALNENEX_ImportCliente(DBSqlServer, DBData, DBDataTran, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, CodClie, CodSede) Then
                Throw New Exception("er_JALNENEX_ImportCliente_" & CodClie & "_" & CodSede)
            End If

            ' The commit comes before the explicit closes; the Finally block closes only the
            ' connections still open, using State 0, which is Closed.
            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()
            DBSqlServer.Close()
            Return True
        Catch ex As Exception
            ' Unlike the product import, the error is logged against Login.Utente and there is no
            ' console pause.
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            ' This cleanup runs on both paths, so a failure after opening any connection still
            ' closes it.
            If Not DBData.State = 0 Then DBData.Close()
            If Not DBDataRead.State = 0 Then DBDataRead.Close()
            If Not DBSqlServer.State = 0 Then DBSqlServer.Close()
        End Try

    End Function

    ''' <summary>
    ''' The caller supplies DBSqlServer and DBDataRead already open and keeps ownership of them:
    ''' this overload never opens or closes them. Only its own DBData and the transaction on it are
    ''' created and released here.
    ''' </summary>
    Function JALNENEX_ImportCliente(ByRef DBSqlServer As OdbcConnection,
                                ByRef DBDataRead As OdbcConnection,
                                ByVal ChiaveTask As Integer,
                                ByVal CodiceTask As String,
                                ByVal HashNazioni As Hashtable,
                                ByVal CodClie As String,
                                ByVal CodSede As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The same pattern applies: a False result becomes an exception so that the Catch
            ' rolls back the transaction.
            If Not JALNENEX_ImportCliente(DBSqlServer, DBData, DBDataTran, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, CodClie, CodSede) Then
                Throw New Exception("er_JALNENEX_ImportCliente_" & CodClie & "_" & CodSede)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            ' Only DBData is closed here; the caller's connections stay open for further imports.
            If Not DBData.State = 0 Then DBData.Close()
        End Try

    End Function

#End Region

End Class
