' Synchronises one product from the AS400 item file into the PW database within the caller's
' transaction. Depending on the flags, it either annuls the product or creates or updates the
' product record, its package group, its rows in four base price lists, its supply source and,
' optionally, its alternative client codes. AS400 tables are only read, through DBAS400 without a
' transaction, while every write goes through DBData and DBDataTran, so the caller must commit or
' roll back afterwards. Each step throws on failure, and a single catch turns any failure into a
' logged False.
Imports System.Data.Odbc
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports TelnoVan.TelnoVan
Imports FileManager.FileManager
Imports System.Web
Imports System.Math
Imports PWPasswordManager.AccessManager
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.ExportReport
Imports ConvalidateSerialKey
Imports PWKernel.RicalcoloDistinteAutomatico
Imports OfficeOpenXml

Partial Public Class FunzioniMigrazioniDati

#Region " Funzioni Specifiche per TORRAVEX "

    ''' <summary>
    ''' Returns True when the product was processed, skipped as already analysed, or given as blank,
    ''' and False after logging when any step fails. ListaProdAnalizzati, when passed, is shared
    ''' across the calls of one batch so that each code is imported at most once. FormatoDecimali is
    ''' expected to use a dot as decimal separator, because commas in AS400 amounts are turned into
    ''' dots before parsing.
    ''' </summary>
    Public Function Torravex_ImportProdottoASPW(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef DBAS400 As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Prodotto As String, ByVal AnnullaProd As Boolean, ByVal ImportCodiciAltProd As Boolean, ByVal FormatoDecimali As System.Globalization.NumberFormatInfo, Optional ByRef ListaProdAnalizzati As Specialized.StringCollection = Nothing) As Boolean

        ' Every failure below is raised as an exception whose message is a short error code
        ' followed by the key involved, so the catch at the end can log it against CodiceTask.
        Try

            ' The helper objects share the caller's login and are always called with the
            ' connection and transaction passed in, so their writes join the caller's transaction.
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Me.Login)
            Dim FunzioniListini As New FunzioniListini(Me.Login)

            '----------------------------------------------------------------------------------
            Dim Sql As String = ""
            ' Cmd is reused for several PW queries in turn; the AS400 and temporary queries use
            ' their own command objects.
            Dim Cmd As OdbcCommand = Nothing

            ' A blank or Nothing product code skips all work and still returns True.
            If If(Prodotto, "").Trim <> "" Then

                ' Annul mode touches only products that already exist in an_prod; an unknown code
                ' is ignored without error and nothing is read from AS400.
                If AnnullaProd Then
                    Sql = "SELECT CODICE FROM an_prod WHERE CODICE=?"
                    Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
                    Cmd.Parameters.AddWithValue("@CODICE", Prodotto)
                    ' ExecuteScalar gives Nothing when no row matches and DBNull for a null
                    ' column, so both cases mean the product is absent.
                    Dim Ris As Object = Cmd.ExecuteScalar
                    If Not Ris Is Nothing AndAlso Not Ris Is System.DBNull.Value Then
                        ' Ris holds the stored code, which is appended to the error code if the
                        ' annulment fails.
                        If Not FunzioniProdotti.AnnullaProdotto(DBData, DBDataTran, Prodotto, True, True, True, True, False, False) Then
                            Throw New Exception("er_AnnullaProdotto_" & Ris)
                        End If
                    End If
                Else

                    ' Without the list every call imports again; with it, a code already handled
                    ' in this batch is skipped and the method still returns True.
                    If ListaProdAnalizzati Is Nothing OrElse Not ListaProdAnalizzati.Contains(If(Prodotto, "").Trim) Then

                        ' The code is marked as analysed before the import runs, so a later call
                        ' for the same code is skipped even when this one fails.
                        If Not ListaProdAnalizzati Is Nothing Then ListaProdAnalizzati.Add(If(Prodotto, "").Trim)

                        'RECUPERO PRODOTTO
                        Dim Prod As New FunzioniProdotti.Prodotto
                        ' RisInserimento holds each list lookup or creation result as text; an
                        ' empty value means the list was not found.
                        Dim RisInserimento As String = ""

                        '--------------------------------------------------------------------------------------------------------
                        '--- CARICO TUTTI I LISTINI BASE SE NON ESISTONO, PER SEPARARE IL LISTINO DALLA RIGA DICHIARAZIONE
                        '--------------------------------------------------------------------------------------------------------
                        Dim ChiaveListino_1 As Integer = 0
                        Dim ChiaveListino_2 As Integer = 0
                        Dim ChiaveListino_3 As Integer = 0
                        Dim ChiaveListino_4 As Integer = 0

                        ' Sc is reused for the base tier of each of the four lists in turn.
                        Dim Sc As FunzioniListini.Scaglione = Nothing

                        ' Prices for lists 01 to 04 come from AFPRE1 to AFPRE4 and stay zero when
                        ' the AS400 field is blank or no AS400 row exists.
                        Dim Prezzo_L1 As Decimal = 0
                        Dim Prezzo_L2 As Decimal = 0
                        Dim Prezzo_L3 As Decimal = 0
                        Dim Prezzo_L4 As Decimal = 0

                        ' Sconto1 and PercProv are read once from the item and applied to the rows
                        ' of all four lists.
                        Dim Sconto1 As Decimal = 0
                        Dim PercProv As Decimal = 0

                        ' Each base list is looked up by code and EUR currency and created when
                        ' missing, so all four keys are set before any price row is written. This
                        ' runs even when the product later proves absent on AS400.
                        Sql = "SELECT CHIAVE FROM dt_listin_head WHERE CODICE='01' and VALUTA='EUR'"
                        Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
                        ' Appending an empty string turns a Nothing or DBNull result into an empty
                        ' string, which is the not-found signal.
                        RisInserimento = Cmd.ExecuteScalar & ""
                        If RisInserimento.Trim = "" Then

                            RisInserimento = FunzioniListini.CreaListino(DBData, DBDataTran, "01", "Listino base 01", "CLIENTE", "", "", "EUR", "", "", "", False, "", False)
                            ' CreaListino returns the new key as text; a value of zero or less
                            ' throws, and text that cannot convert makes CDbl throw, both ending
                            ' the import through the catch.
                            If CDbl(RisInserimento) <= 0 Then Throw New Exception("er_CreaListino")
                            ChiaveListino_1 = CInt(RisInserimento)
                        Else
                            ' Integer.Parse expects the stored key as plain digits; any other
                            ' content throws and ends the import.
                            ChiaveListino_1 = Integer.Parse(RisInserimento)
                        End If

                        ' Same lookup-or-create step for list 02; lists 03 and 04 below repeat it.
                        Sql = "SELECT CHIAVE FROM dt_listin_head WHERE CODICE='02' and VALUTA='EUR'"
                        Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
                        RisInserimento = Cmd.ExecuteScalar & ""
                        If RisInserimento.Trim = "" Then

                            RisInserimento = FunzioniListini.CreaListino(DBData, DBDataTran, "02", "Listino base 02", "CLIENTE", "", "", "EUR", "", "", "", False, "", False)
                            If CDbl(RisInserimento) <= 0 Then Throw New Exception("er_CreaListino")
                            ChiaveListino_2 = CInt(RisInserimento)
                        Else
                            ChiaveListino_2 = Integer.Parse(RisInserimento)
                        End If

                        Sql = "SELECT CHIAVE FROM dt_listin_head WHERE CODICE='03' and VALUTA='EUR'"
                        Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
                        RisInserimento = Cmd.ExecuteScalar & ""
                        If RisInserimento.Trim = "" Then

                            RisInserimento = FunzioniListini.CreaListino(DBData, DBDataTran, "03", "Listino base 03", "CLIENTE", "", "", "EUR", "", "", "", False, "", False)
                            If CDbl(RisInserimento) <= 0 Then Throw New Exception("er_CreaListino")
                            ChiaveListino_3 = CInt(RisInserimento)
                        Else
                            ChiaveListino_3 = Integer.Parse(RisInserimento)
                        End If

                        Sql = "SELECT CHIAVE FROM dt_listin_head WHERE CODICE='04' and VALUTA='EUR'"
                        Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
                        RisInserimento = Cmd.ExecuteScalar & ""
                        If RisInserimento.Trim = "" Then

                            RisInserimento = FunzioniListini.CreaListino(DBData, DBDataTran, "04", "Listino base 04", "CLIENTE", "", "", "EUR", "", "", "", False, "", False)
                            If CDbl(RisInserimento) <= 0 Then Throw New Exception("er_CreaListino")
                            ChiaveListino_4 = CInt(RisInserimento)
                        Else
                            ChiaveListino_4 = Integer.Parse(RisInserimento)
                        End If
                        '--------------------------------------------------------------------------------------------------------

                        Dim UnitaMisura As String = ""
                        Dim Utf As String = ""
                        Dim Desc1 As String = ""
                        Dim Clapr As String = ""
                        Dim UM As String = ""
                        Dim CatM As String = ""
                        Dim Forn As String = ""
                        Dim CodForn As String = ""
                        ' Stato_AS400 holds the AS400 status flag, compared later with the PW
                        ' status to decide whether to restore or annul.
                        Dim Stato_AS400 As String = ""
                        ' NumInV and NumInS come from the box count AFNBOX and the pack count
                        ' AFNCON and decide the package mode below.
                        Dim NumInV As Integer = 0
                        Dim NumInS As Integer = 0
                        Dim SaldoVend As Decimal = 0
                        Dim SaldoAcq As Decimal = 0
                        Dim ImballoProdottoTrovato As Boolean = False
                        Dim ModalitaUtilizzoConfezione As FunzioniProdotti.UtilizzaConfezione = FunzioniProdotti.UtilizzaConfezione.NoUtilizzo
                        ' CodiciAltProdCorr stays empty when AS400 has no row for the code. Its
                        ' emptiness is the only sign used below that the item is missing on AS400.
                        Dim CodiciAltProdCorr As String = ""
                        ' The AS400 item file is queried by part code, and the rows are buffered
                        ' into a DataTable so that no reader stays open on the AS400 connection
                        ' while later commands run.
                        Sql = "SELECT * FROM COMVIP_DAT.ANFIL00F WHERE AFCPAR=?"
                        Cmd = New OdbcCommand(Sql, DBAS400)
                        Cmd.Parameters.AddWithValue("@AFCPAR", Prodotto)
                        Dim Da As New OdbcDataAdapter(Cmd)
                        Dim Dt As New DataTable
                        Da.Fill(Dt)

                        Dim Reader As IDataReader = Dt.CreateDataReader
                        ' Text fields are overwritten on every row, while numeric fields change
                        ' only when non-blank. With several matching rows the last row wins,
                        ' except where its numbers are blank and an earlier row's value survives.
                        While Reader.Read
                            CodiciAltProdCorr = (Reader("AFCPAR") & "").trim
                            Stato_AS400 = (Reader("AFFLSO") & "").trim
                            ' Utf is fixed to PR and is used only when a new product is inserted.
                            Utf = "PR"
                            Desc1 = (Reader("AFDPAR") & "").ToString.Replace("\", " ")
                            UnitaMisura = (Reader("AFUMIS") & "").trim
                            Clapr = (Reader("AFCLIS") & "").trim
                            UM = (Reader("AFSTGR") & "").trim
                            CatM = (Reader("AFCREP") & "").trim
                            ' A non-empty supplier code gets an F prefix, so 123 becomes F123. An
                            ' empty one stays empty, which later prevents the supply record from
                            ' being created.
                            CodForn = If((Reader("AFCFOR") & "").trim <> "", "F" & (Reader("AFCFOR") & "").trim, "")
                            Forn = (Reader("AFCLIN") & "").trim

                            If (Reader("AFPRE1") & "").Trim <> "" Then
                                ' Commas become dots before parsing with FormatoDecimali, so 12,50
                                ' is read as 12.50; a value that still fails to parse throws and
                                ' ends the import.
                                Prezzo_L1 = Decimal.Parse((Reader("AFPRE1") & "").Trim.Replace(",", "."), FormatoDecimali)
                            End If
                            If (Reader("AFPRE2") & "").Trim <> "" Then
                                Prezzo_L2 = Decimal.Parse((Reader("AFPRE2") & "").Trim.Replace(",", "."), FormatoDecimali)
                            End If
                            If (Reader("AFPRE3") & "").Trim <> "" Then
                                Prezzo_L3 = Decimal.Parse((Reader("AFPRE3") & "").Trim.Replace(",", "."), FormatoDecimali)
                            End If
                            If (Reader("AFPRE4") & "").Trim <> "" Then
                                Prezzo_L4 = Decimal.Parse((Reader("AFPRE4") & "").Trim.Replace(",", "."), FormatoDecimali)
                            End If

                            If (Reader("AFSCRI") & "").Trim <> "" Then
                                Sconto1 = Decimal.Parse((Reader("AFSCRI") & "").Trim.Replace(",", "."), FormatoDecimali)
                            End If

                            If (Reader("AFPCP1") & "").Trim <> "" Then
                                PercProv = Decimal.Parse((Reader("AFPCP1") & "").Trim.Replace(",", "."), FormatoDecimali)
                            End If

                            If (Reader("AFNBOX") & "").trim <> "" Then
                                ' Box and pack counts are parsed as plain integers with the
                                ' current culture, so a decimal or non-numeric value throws.
                                NumInV = Integer.Parse((Reader("AFNBOX") & "").trim)
                            End If


                            If (Reader("AFNCON") & "").trim <> "" Then
                                NumInS = Integer.Parse((Reader("AFNCON") & "").trim)
                            End If

                            If (Reader("AFSBOX") & "").Trim <> "" Then
                                ' SaldoVend is stored as the package group's discount value and
                                ' also decides whether an existing group still matches.
                                SaldoVend = Decimal.Parse((Reader("AFSBOX") & "").Trim.Replace(",", "."), FormatoDecimali)
                            End If

                        End While
                        ' The same variables are reused for the PW query below, so the reader is
                        ' closed before Da, Dt and Reader are reassigned.
                        Reader.Close()

                        ' The box count takes priority. AFNBOX 6 with AFNCON 10 gives
                        ' AncheConfezione and capacity 6. AFNBOX 0 with AFNCON 10 gives
                        ' SoloConfezione and capacity 10. AFNCON of 1 or less with no boxes leaves
                        ' NoUtilizzo and capacity 0, so no package group is created.
                        If NumInV > 0 Then
                            ModalitaUtilizzoConfezione = FunzioniProdotti.UtilizzaConfezione.AncheConfezione
                            SaldoAcq = NumInV
                        ElseIf NumInS > 1 Then
                            ModalitaUtilizzoConfezione = FunzioniProdotti.UtilizzaConfezione.SoloConfezione
                            SaldoAcq = NumInS
                        End If

                        ' CorrCodice stays empty when the product is not in PW, which selects the
                        ' insert branch below; RStato keeps the current PW status for the
                        ' comparison with AS400.
                        Dim CorrCodice As String = ""
                        Dim RStato As String = ""
                        ' The PW product is looked up by the same code through a separate command,
                        ' so Cmd is not disturbed.
                        Sql = "SELECT STATO,CODICE FROM an_prod WHERE CODICE=?"
                        Dim Cmd_TMP As New OdbcCommand(Sql, DBData, DBDataTran)
                        Cmd_TMP.Parameters.AddWithValue("@CODICE", Prodotto)
                        Da = New OdbcDataAdapter(Cmd_TMP)
                        Dt = New DataTable
                        Da.Fill(Dt)

                        Reader = Dt.CreateDataReader
                        While Reader.Read
                            ' ToString turns a null status into an empty string, which then
                            ' matches an empty AS400 flag.
                            RStato = Reader("STATO").tostring.Trim
                            CorrCodice = Reader("CODICE")
                        End While
                        Reader.Close()

                        ' An existing PW product is updated or annulled; otherwise it may be
                        ' inserted.
                        If CorrCodice <> "" Then

                            'RECUPERO PRODOTTO IN MANIERA TALE DA AVERE LO STATO CORRETTO
                            Prod = FunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, CorrCodice, False, False)
                            ' PrelevaProdotto reloads the full record, whose current values fill
                            ' every ModificaProdotto argument that AS400 does not supply.
                            If Prod.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & CorrCodice)

                            ' A product present in PW but missing on AS400 is annulled with the
                            ' same flags as annul mode, and none of its other data is updated.
                            If If(CodiciAltProdCorr, "").Trim = "" Then
                                If Not FunzioniProdotti.AnnullaProdotto(DBData, DBDataTran, CorrCodice, True, True, True, True, False, False) Then
                                    Throw New Exception("er_AnnullaProdotto_" & CorrCodice)
                                End If
                            Else

                                ' Codes longer than 12 characters are split: Parte1 takes the
                                ' first 11 and Parte2 the rest, so ABCDEFGHIJKLM gives ABCDEFGHIJK
                                ' and LM. A code of 12 characters or fewer gives Parte1 equal to
                                ' the whole code and an empty Parte2.
                                Dim Parte1 As String = CorrCodice
                                If CorrCodice.Length > 12 Then Parte1 = Parte1.Substring(0, 11)
                                Dim Parte2 As String = ""
                                ' Parte2 is built by removing Parte1 from the code, so it is empty
                                ' exactly when no split happened.
                                If Parte1 <> CorrCodice Then Parte2 = CorrCodice.Replace(Parte1, "")

                                ' GruppoImballi is refilled for each package of the product inside
                                ' the loop.
                                Dim GruppoImballi As New FunzioniAnagrafiche.GruppoImballi

                                ' An existing package is kept only when its group still has
                                ' capacity SaldoAcq and discount SaldoVend, with SaldoAcq above
                                ' zero. Any other group is annulled and its link deleted, while
                                ' groups whose code comes back blank are left untouched.
                                Dim ListaImb As ArrayList = FunzioniProdotti.RecuperaImballiProdotto(DBData, DBDataTran, Prod.Codice, "", False)
                                Dim ImballoProdotto As FunzioniProdotti.ImballoProdotto

                                If Not ListaImb Is Nothing AndAlso Not ListaImb Is System.DBNull.Value AndAlso ListaImb.Count > 0 Then
                                    For Each ImballoProdotto In ListaImb

                                        ' The group is fetched by the code stored on the product's
                                        ' package link.
                                        GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBData, DBDataTran, ImballoProdotto.GruppoImballo)

                                        If If(GruppoImballi.Codice, "").Trim <> "" Then

                                            ' For example, a box count of 6 with SaldoVend 0 keeps
                                            ' a group of capacity 6 and discount 0, but a group of
                                            ' capacity 12 is annulled and replaced.
                                            If SaldoAcq = GruppoImballi.Capacita AndAlso SaldoVend = GruppoImballi.ScontoImballo AndAlso SaldoAcq > 0 Then
                                                'PREEXIST
                                                ImballoProdottoTrovato = True
                                            Else
                                                ' The group is annulled before its product link is
                                                ' deleted, and each failure aborts with the group
                                                ' code or link key.
                                                If Not FunzioniAnagrafiche.AnnullaGruppoImballi(DBData, DBDataTran, GruppoImballi.Codice) Then Throw New Exception("er_AnnullaGruppoImballi_" & GruppoImballi.Codice)
                                                If Not FunzioniProdotti.EliminaImballoProdotto(DBData, DBDataTran, ImballoProdotto.Chiave) Then Throw New Exception("er_EliminaImballoProdotto_" & ImballoProdotto.Chiave)
                                            End If

                                        End If
                                    Next
                                End If

                                ' A new group and sales link are created only when a capacity is
                                ' needed and no existing group matched. With capacity 0 the
                                ' product keeps no package other than those skipped above.
                                If SaldoAcq > 0 AndAlso Not ImballoProdottoTrovato Then
                                    ' The group receives SaldoAcq as capacity and SaldoVend as
                                    ' discount, the same two fields compared above, so the next
                                    ' import finds it as a match.
                                    Dim ChiaveGi As String = FunzioniAnagrafiche.InserisciGruppoImballi(DBData, DBDataTran, "", "", "", SaldoAcq, "", SaldoVend, "GI")
                                    If If(ChiaveGi, "").Trim = "" Then Throw New Exception("er_InserisciGruppoImballi")
                                    If Not FunzioniProdotti.InserisciImballoProdotto(DBData, DBDataTran, Prod.Codice, "", ChiaveGi, False, FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita, "", "") Then Throw New Exception("er_InserisciImballoProdotto")
                                End If

                                'MODIFICO IL PRODOTTO ESISTENTE
                                If Not FunzioniProdotti.ModificaProdotto(DBData, DBDataTran, CorrCodice,
                            Desc1, Prod.ClasseMerceologica, UnitaMisura, Prod.UnitaMisuraTecnica,
                            Prod.RapportoUnitaMisura, CodForn, Prod.CodiceCommerciale, Prod.Dimensioni, Prod.UnitaMisuraPeso,
                            Prod.Peso, Prod.Materiale, Prod.Formato, Prod.DescrizioneBreve, Prod.Marca, Prod.Caratteristiche,
                            Prod.AssoggettamentoIvaAcquisti, Prod.AssoggettamentoIvaVendita, Nothing, CatM,
                            Clapr, UM, Prod.CriterioPubblicazione, Prod.TariffaDoganale, Prod.OrigineMerce,
                            Prod.LottoMinimo, Prod.UtilizzaMultipliLottoMin, Prod.MagazzinoPrelievoDefault, Prod.ContoStandardAcquisti,
                            Prod.ContoStandardVendite, Prod.DimensioniLun, Prod.DimensioniLar, Prod.DimensioniAlt, Prod.Volume, Prod.EdizioneTavola,
                            Prod.Cespite, Prod.Obsoleto, Prod.DataObsolescenza, Prod.ProdottoSostitutivo, Prod.PesoConai, Prod.UsaXCalcConai,
                            Prod.LivelloProd, Prod.Tipologia, Prod.CodiceLineaCommerciale, Prod.Ean13, Prod.CodCateFiscale, Prod.Rae,
                            ModalitaUtilizzoConfezione, Prod.VoceDiCosto, Prod.CodiceGriglia, Prod.PesoLordo, Prod.VoceDiRicavo, Prod.Kit,
                            Prod.EdizioneDistinta, Prod.CategRae, Prod.PesoRae, Prod.UsaAdr, Prod.CateAdr, Prod.PezziConf,
                            Prod.PezziPallet, Prod.Scomparto, Prod.AreaIngombro, Prod.VolumeIngombro, Prod.CategConai, Prod.CentroDiCosto,
                            Prod.OriPrefEU, Prod.CodONU, Prod.ImballoAdr) Then
                                    ' The update takes the description, unit of measure, supplier
                                    ' code, the AFCREP, AFCLIS and AFSTGR fields and the package
                                    ' mode from AS400, and every other argument from the reloaded
                                    ' record, so data kept only in PW is preserved.
                                    Throw New Exception("er_ModificaProdotto_" & CorrCodice)
                                End If

                                ' Status follows AS400 for only two values: an empty AFFLSO
                                ' restores the product and A annuls it. Any other AS400 status, or
                                ' one equal to the PW status, leaves the PW state unchanged.
                                If RStato <> Stato_AS400 Then
                                    If Stato_AS400 = "" Then
                                        ' Restore uses the same four true and two false flags as
                                        ' the annul calls in this method.
                                        If Not FunzioniProdotti.RipristinaProdotto(DBData, DBDataTran, CorrCodice, True, True, True, True, False, False) Then
                                            Throw New Exception("er_RipristinaProdotto_" & CorrCodice)
                                        End If
                                    ElseIf Stato_AS400 = "A" Then
                                        If Not FunzioniProdotti.AnnullaProdotto(DBData, DBDataTran, Prodotto, True, True, True, True, False, False) Then
                                            ' The error reports CorrCodice, which came from the
                                            ' lookup by Prodotto.
                                            Throw New Exception("er_AnnullaProdotto_" & CorrCodice)
                                        End If
                                    End If
                                End If

                                'AGGIORNO I CODICI PARTE, SE NECESSARIO
                                If Prod.CodiceParte1 <> Parte1 Then
                                    Dim conditions_prod As New Specialized.StringCollection
                                    ' ValidateString is applied because SetFlag receives the
                                    ' condition as literal SQL text rather than as a parameter.
                                    conditions_prod.Add("CODICE='" & Utility.ValidateString(CorrCodice, TelnoVan.TelnoVan.MatchType.NoWildcards) & "'")
                                    ' SetFlag must report exactly one affected row; zero or
                                    ' several rows abort the import.
                                    If Utility.SetFlag(DBData, DBDataTran, "an_prod", Parte1, "CODICEPARTE1", conditions_prod) <> 1 Then Throw New Exception("er_CODICEPARTE1_" & CorrCodice)
                                End If

                                ' Parte2 is written only when it differs from the stored value,
                                ' including when it changes to empty.
                                If Prod.CodiceParte2 <> Parte2 Then
                                    Dim conditions_prod As New Specialized.StringCollection
                                    conditions_prod.Add("CODICE='" & Utility.ValidateString(CorrCodice, TelnoVan.TelnoVan.MatchType.NoWildcards) & "'")
                                    ' Same single-row check as for CODICEPARTE1.
                                    If Utility.SetFlag(DBData, DBDataTran, "an_prod", Parte2, "CODICEPARTE2", conditions_prod) <> 1 Then Throw New Exception("er_CODICEPARTE2_" & CorrCodice)
                                End If

                            End If

                        Else

                            ' A product unknown to both systems is neither created nor annulled;
                            ' only a code found on AS400 is inserted.
                            If If(CodiciAltProdCorr, "").Trim <> "" Then

                                ' From here CorrCodice is set, which enables the price list step
                                ' below for the new product.
                                CorrCodice = Prodotto

                                Dim Parte1 As String = CorrCodice
                                ' Same split rule as for existing products: over 12 characters
                                ' gives 11 plus the rest.
                                If CorrCodice.Length > 12 Then Parte1 = Parte1.Substring(0, 11)
                                Dim Parte2 As String = ""
                                If Parte1 <> CorrCodice Then Parte2 = CorrCodice.Replace(Parte1, "")

                                Dim ChiaveGi As String = ""
                                ' The package group and its sales link are written before the
                                ' product row exists, using the same code that InserisciProdotto
                                ' then receives.
                                If SaldoAcq > 0 Then
                                    ChiaveGi = FunzioniAnagrafiche.InserisciGruppoImballi(DBData, DBDataTran, "", "", "", SaldoAcq, "", SaldoVend, "GI")
                                    If If(ChiaveGi, "").Trim = "" Then Throw New Exception("er_InserisciGruppoImballi")
                                    ' A failed link aborts before the product is inserted.
                                    If Not FunzioniProdotti.InserisciImballoProdotto(DBData, DBDataTran, CorrCodice, "", ChiaveGi, False, FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita, "", "") Then Throw New Exception("er_InserisciImballoProdotto")
                                End If

                                ' The new product gets the code and its split parts, the AS400
                                ' description, unit, supplier, AFCREP, AFCLIS and AFSTGR values,
                                ' Utf, the package mode and level ProdottoFinito, with
                                ' CodiciAltProdCorr as the last argument and empty or zero
                                ' defaults elsewhere.
                                If Not FunzioniProdotti.InserisciProdotto(DBData, DBDataTran,
                            CorrCodice, Parte1, Parte2, "", "", CorrCodice, 0,
                            Desc1, "", UnitaMisura, CodForn, "", "", "", 0, "",
                            Utf, "", "", "", "", 1, "", "", "",
                            False, "", "", CatM, Clapr, UM, "", "", "", 0, False, "", "",
                            "", 0, 0, 0, 0, "", False, False, False, 0, "", 0, False, FunzioniProdotti.LivelloProdotto.ProdottoFinito,
                            "", "", "", "", FunzioniProdotti.UtilizzaRae.NoUtilizzo, ModalitaUtilizzoConfezione,
                            "", 0, "", False, "", "", 0, FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "",
                            "", FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", CodiciAltProdCorr) Then Throw New Exception("er_InserisciProdotto")

                            End If

                        End If

                        '--
                        If If(CodiciAltProdCorr, "").Trim <> "" AndAlso If(CorrCodice, "").Trim <> "" Then
                        ' Price rows are synchronised only when the item exists on AS400 and a PW
                        ' code is known, so an annulled missing product keeps its rows. The base
                        ' tier is looked up for date 20991231 and the AS400 unit of measure.
                        Sc = FunzioniListini.RecuperaScaglioneBase(DBData, DBDataTran, ChiaveListino_1, CorrCodice, 20991231, UnitaMisura)
                        ' A positive Chiave means a base tier exists. It is rewritten only when
                        ' the unit price differs, so a change in Sconto1 or PercProv alone leaves
                        ' the row as it is.
                        If Sc.Chiave > 0 Then
                            'Aggiorno la riga qualora necessario
                            If Sc.PrezzoUnitario <> Prezzo_L1 Then
                                ' Only the price, the first discount and the agent commission take
                                ' AS400 values; the quantity, the other discounts and the other
                                ' commission fields keep what the tier already had.
                                If Not FunzioniListini.ModificaScaglione(DBData, DBDataTran, Sc.Chiave, Sc.QuantitaScaglione, Prezzo_L1, Sconto1, Sc.Sconto2, Sc.Sconto3, PercProv, Sc.ProvvigioneCapozona, Sc.ProvvigioneNegozio, Sc.CodiceScontoIncondizionato) Then
                                    Throw New Exception("er_ModificaScaglione_" & Sc.Chiave)
                                End If
                            End If
                        Else
                            'Inserisco nuova riga
                            If Not FunzioniListini.InserisciRiga(DBData, DBDataTran, ChiaveListino_1, CorrCodice, 20010101, 20991231, Prezzo_L1, Sconto1, 0, 0, PercProv, 0, 0, "", False, "", True, "") Then
                                ' A missing tier gets a new row valid from 20010101 to 20991231
                                ' with the AS400 price, Sconto1 and PercProv, and zero or empty
                                ' for the other amounts.
                                Throw New Exception("er_InserisciRigaListino")
                            End If
                        End If
                        '--

                        '--
                        Sc = FunzioniListini.RecuperaScaglioneBase(DBData, DBDataTran, ChiaveListino_2, CorrCodice, 20991231, UnitaMisura)
                        ' Same update-or-insert for list 02 with Prezzo_L2.
                        If Sc.Chiave > 0 Then
                            'Aggiorno la riga qualora necessario
                            If Sc.PrezzoUnitario <> Prezzo_L2 Then
                                If Not FunzioniListini.ModificaScaglione(DBData, DBDataTran, Sc.Chiave, Sc.QuantitaScaglione, Prezzo_L2, Sconto1, Sc.Sconto2, Sc.Sconto3, PercProv, Sc.ProvvigioneCapozona, Sc.ProvvigioneNegozio, Sc.CodiceScontoIncondizionato) Then
                                    ' Failure reports the key of the tier being rewritten.
                                    Throw New Exception("er_ModificaScaglione_" & Sc.Chiave)
                                End If
                            End If
                        Else
                            'Inserisco nuova riga
                            If Not FunzioniListini.InserisciRiga(DBData, DBDataTran, ChiaveListino_2, CorrCodice, 20010101, 20991231, Prezzo_L2, Sconto1, 0, 0, PercProv, 0, 0, "", False, "", True, "") Then
                                ' The insert error code is the same for all four lists, so the log
                                ' does not tell which list failed.
                                Throw New Exception("er_InserisciRigaListino")
                            End If
                        End If
                        '--

                        '--
                        Sc = FunzioniListini.RecuperaScaglioneBase(DBData, DBDataTran, ChiaveListino_3, CorrCodice, 20991231, UnitaMisura)
                        If Sc.Chiave > 0 Then
                            'Aggiorno la riga qualora necessario
                            If Sc.PrezzoUnitario <> Prezzo_L3 Then
                                If Not FunzioniListini.ModificaScaglione(DBData, DBDataTran, Sc.Chiave, Sc.QuantitaScaglione, Prezzo_L3, Sconto1, Sc.Sconto2, Sc.Sconto3, PercProv, Sc.ProvvigioneCapozona, Sc.ProvvigioneNegozio, Sc.CodiceScontoIncondizionato) Then
                                    ' List 03 uses Prezzo_L3 with the same shared discount and
                                    ' commission.
                                    Throw New Exception("er_ModificaScaglione_" & Sc.Chiave)
                                End If
                            End If
                        Else
                            'Inserisco nuova riga
                            If Not FunzioniListini.InserisciRiga(DBData, DBDataTran, ChiaveListino_3, CorrCodice, 20010101, 20991231, Prezzo_L3, Sconto1, 0, 0, PercProv, 0, 0, "", False, "", True, "") Then
                                ' Same insert rule for list 03.
                                Throw New Exception("er_InserisciRigaListino")
                            End If
                        End If
                        '--

                        '--
                        Sc = FunzioniListini.RecuperaScaglioneBase(DBData, DBDataTran, ChiaveListino_4, CorrCodice, 20991231, UnitaMisura)
                        If Sc.Chiave > 0 Then
                            'Aggiorno la riga qualora necessario
                            If Sc.PrezzoUnitario <> Prezzo_L4 Then
                                If Not FunzioniListini.ModificaScaglione(DBData, DBDataTran, Sc.Chiave, Sc.QuantitaScaglione, Prezzo_L4, Sconto1, Sc.Sconto2, Sc.Sconto3, PercProv, Sc.ProvvigioneCapozona, Sc.ProvvigioneNegozio, Sc.CodiceScontoIncondizionato) Then
                                    ' List 04 uses Prezzo_L4 and follows the same rules.
                                    Throw New Exception("er_ModificaScaglione_" & Sc.Chiave)
                                End If
                            End If
                        Else
                            'Inserisco nuova riga
                            If Not FunzioniListini.InserisciRiga(DBData, DBDataTran, ChiaveListino_4, CorrCodice, 20010101, 20991231, Prezzo_L4, Sconto1, 0, 0, PercProv, 0, 0, "", False, "", True, "") Then
                                ' Same insert rule for list 04.
                                Throw New Exception("er_InserisciRigaListino")
                            End If
                        End If
                        '--

                        End If

                        'RECUPERO PRODOTTO IN MANIERA TALE DA AVERE LO STATO CORRETTO
                        Prod = FunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, Prodotto, False, False)
                        ' The product is reloaded by the requested code so the remaining steps see
                        ' the state left by the insert, update or annulment above; when the code
                        ' is still unknown, all of them are skipped.
                        If If(Prod.Codice, "").Trim <> "" Then

                            ' Client and supplier references are imported by the two companion
                            ' routines, which also receive the read connection and the task key; a
                            ' failure in either aborts the whole product.
                            If Not Torravex_ImportProdottoASPW_ReferenzeProdottiCliente(DBAS400, DBData, DBDataTran, DBDataRead, ChiaveTask, CodiceTask, Prod) Then Throw New Exception("er_Importazione_ReferenzeProdottiCliente_" & Prodotto)
                            If Not Torravex_ImportProdottoASPW_ReferenzeProdottiFornitore(DBAS400, DBData, DBDataTran, DBDataRead, ChiaveTask, CodiceTask, Prod) Then Throw New Exception("er_Importazione_ReferenzeProdottiFornitore_" & Prodotto)

                            'APPROVIGIONAMENTO PRODOTTO
                            Dim ListaAppr As ArrayList = FunzioniProdotti.RecuperaApprovigionamentiProdotto(DBData, DBDataTran, If(Prod.Codice, "").Trim)
                            ' Every existing supply record is deleted first and at most one is
                            ' recreated, so the AS400 supplier replaces any earlier sources. If
                            ' either supplier field is empty, the product is left with none.
                            If ListaAppr.Count > 0 Then
                                For Each _ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto In ListaAppr
                                    'ANNULLA E POI INSERISCI APPROVIGIONAMENTO NUOVO
                                    If Not FunzioniProdotti.EliminaApprovigionamento(DBData, DBDataTran, _ApprovigionamentoProdotto.Chiave) Then
                                        Throw New Exception("er_EliminaApprovigionamento_" & _ApprovigionamentoProdotto.Chiave)
                                    End If
                                Next
                            End If

                            If If(CodForn, "").Trim <> "" AndAlso If(Forn, "").Trim <> "" Then
                                ' The single new record is of type Acquisto and uses the
                                ' F-prefixed supplier code together with the AFCLIN value.
                                If Not FunzioniProdotti.InserisciApprovigionamento(DBData, DBDataTran, Prod.Codice, FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto, If(CodForn, "").Trim, True, 0, 0, 0, False, If(Forn, "").Trim, 0, 0, 0, False, False, False, False, 0, False, True, 0, 0, "", "") Then
                                    Throw New Exception("er_InserisciApprovigionamento_" & Prod.Codice & "_" & CodForn & "_" & Forn)
                                End If
                            End If

                            ' Alternative client codes are read from CDALT00F only when the caller
                            ' asks for them.
                            If ImportCodiciAltProd Then
                                Sql = "SELECT * FROM COMVIP_DAT.CDALT00F WHERE CDART=? "
                                Dim CmdAlt As New OdbcCommand(Sql, DBAS400)
                                ' The lookup uses the PW product code, which for a product found
                                ' above equals the trimmed requested code.
                                CmdAlt.Parameters.AddWithValue("@CDART", If(Prod.Codice, "").Trim)
                                Dim DaAlt As New OdbcDataAdapter(CmdAlt)
                                Dim DtAlt As New DataTable
                                DaAlt.Fill(DtAlt)

                                Dim Rs As IEnumerator = DtAlt.Rows.GetEnumerator
                                ' These variables are overwritten on every AS400 row, so no value
                                ' carries over unless a conversion fails first.
                                Dim Annullato As String = ""
                                Dim Cliente As String = ""
                                Dim CodAlternativo As String = ""
                                Dim RepartoAlt As Integer = 0
                                Dim AggregazioneAlt As Integer = 0
                                Dim PercZonaComm As Integer = 0
                                Dim Sconto As Decimal = 0

                                Dim CAZ As New CodiceAltProdTorravex
                                While Rs.MoveNext
                                    Annullato = (Rs.Current("CDANN") & "").trim
                                    Cliente = (Rs.Current("CDCLI") & "").trim
                                    CodAlternativo = (Rs.Current("CDARA") & "").trim
                                    ' CDQTA, CDAGG and CDPZC are converted to Integer, and CDVVV
                                    ' to Decimal, by implicit conversion from text, so an empty or
                                    ' non-numeric value throws and ends the import with False.
                                    RepartoAlt = (Rs.Current("CDQTA") & "").trim
                                    AggregazioneAlt = (Rs.Current("CDAGG") & "").trim

                                    PercZonaComm = (Rs.Current("CDPZC") & "").trim
                                    Sconto = (Rs.Current("CDVVV") & "").trim

                                    ' CAZ is replaced on every row by the stored record for the
                                    ' client, product and alternative code. All three keys being
                                    ' non-empty means the record exists.
                                    CAZ = RecuperaProdottoAlternativoTorravex(DBData, DBDataTran, Cliente, Prod.Codice, CodAlternativo)
                                    If If(CAZ.CodClie, "").Trim <> "" AndAlso If(CAZ.CodProd, "").Trim <> "" AndAlso If(CAZ.CodAlternativo, "").Trim <> "" Then
                                        ' An existing record is updated with the AS400 values and
                                        ' then annulled only when the AS400 flag is A and differs
                                        ' from its stored state. A cleared AS400 flag does not
                                        ' restore an annulled record.
                                        If Not ModificaProdAltElrelin(DBData, DBDataTran, Cliente, Prod.Codice, CodAlternativo, RepartoAlt, AggregazioneAlt, PercZonaComm, Sconto) Then
                                            Throw New Exception("ModificaProdAltElrelin_CodCLi_" & Cliente & "_CodProd_" & Prod.Codice & "_CodAlt_" & CodAlternativo)
                                        Else
                                            ' Comparing with the stored state avoids annulling a
                                            ' record that is already annulled.
                                            If If(Annullato, "").Trim <> If(CAZ.Stato, "").Trim AndAlso If(Annullato, "").Trim = "A" Then
                                                If Not AnnullaProdAltElrelin(DBData, DBDataTran, Cliente, Prod.Codice, CodAlternativo) Then
                                                    Throw New Exception("er_AnnullaProdAltElrelin_" & Cliente & "_" & Prod.Codice & "_" & CodAlternativo)
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' A new record is inserted first and annulled right after
                                        ' when the AS400 flag is A, so annulled AS400 entries
                                        ' still exist in PW, in annulled state.
                                        If Not InserisciProdAltElrelin(DBData, DBDataTran, Cliente, Prod.Codice, CodAlternativo, RepartoAlt, AggregazioneAlt, PercZonaComm, Sconto) Then
                                            Throw New Exception("er_InserisciProdAltElrelin_CodCli_" & Cliente & "_CodProd_" & Prod.Codice & "_CodAlt_" & CodAlternativo)
                                        Else
                                            ' Any flag other than A leaves the new record active.
                                            If If(Annullato, "").Trim = "A" Then
                                                If Not AnnullaProdAltElrelin(DBData, DBDataTran, Cliente, Prod.Codice, CodAlternativo) Then
                                                    Throw New Exception("er_AnnullaProdAltElrelin_" & Cliente & "_" & Prod.Codice & "_" & CodAlternativo)
                                                End If
                                            End If
                                        End If
                                    End If

                                End While

                            End If

                        End If

                    End If

                End If

            End If

            ' Reaching here means every requested step succeeded or there was nothing to do.
            Return True

        Catch ex As Exception
            ' Any failure is logged against CodiceTask. DBDataTran is not rolled back here, so
            ' writes made before the failure stay in the pending transaction.
            Utility.LogRecord(ex, CodiceTask)
            ' The console receives only the error code text built by the throwing step.
            Console.WriteLine(ex.Message)
            ' False is the only failure signal the caller gets; the exception itself is not
            ' rethrown.
            Return False
        End Try

    End Function

#End Region

End Class
