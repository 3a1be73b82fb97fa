' Keeps the variant products generated from a product grid in line with their master product, and
' moves or removes grid axes. The alignment method works through the grid cells that are switched
' on. For each one it creates the missing variant from the master's data, or restores or re-flags
' a variant that already exists. It then cancels any product that shares the master's code parts
' but came from no enabled cell, and can optionally realign attachments, categories, related
' products, bills of materials and price lists. It runs entirely on a connection and transaction
' supplied by the caller and does not itself commit or roll back. SpostaAsse and EliminaAsse each
' have a wrapper that opens a connection on Login.DBAziendaString, starts a transaction, calls the
' overload that takes that connection and transaction, and commits on success or rolls back on
' failure.
Imports System.Data.Odbc
Imports System.Web
Imports System.Runtime.InteropServices
Imports TelnoVan
Imports System.Math

Partial Public Class FunzioniProdotti


    ''' <summary>
    ''' Returns True only when every step succeeds. Any exception, including the ones thrown on
    ''' purpose when a helper returns False, is logged and turns the result into False. Writes
    ''' already made stay inside the caller's transaction, so the caller must roll back on False.
    ''' </summary>
    Public Function AllinamentoAnagraficaGrigliaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Prodotto As Prodotto, ByVal Griglia As FunzioniGriglia.Griglia, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean, ByVal CodiceDipendeteDaTipoProd As Boolean, ByVal ParametriDaCopiareGriglia As ParametriDaCopiareConGriglia, ByVal AllineaAllegati As Boolean, ByVal AllineaCategorie As Boolean, ByVal AllineaProdCorrelati As Boolean, ByVal AllineaDistinta As Boolean, ByVal AllineaListino As Boolean)
        Try
            ' The table is keyed by "column-row" text, with a Boolean written as text for each
            ' cell. It is read for the master's code and its grid code.
            Dim DatiDefault As System.Collections.Hashtable = RecuperaValoriGriglia(DBdata, DBdataTran, Prodotto.Codice, Prodotto.CodiceGriglia)
            Dim ArrayCodiciValidi As New ArrayList
            ArrayCodiciValidi.Add(Prodotto.Codice)
            ' CodConfronto is the same ArrayList object as ArrayCodiciValidi, not a copy. It
            ' starts with the master's own code, so the cancellation pass further down never
            ' cancels the master.
            Dim CodConfronto As System.Collections.ArrayList = ArrayCodiciValidi
            ' Enumerating a Hashtable yields DictionaryEntry items, reached here through late
            ' binding. Hashtable order is not defined, so variants are created or updated in no
            ' fixed order.
            For Each Item As Object In DatiDefault
                ' Empty values are skipped. Boolean.Parse accepts only "True" or "False" (ignoring
                ' case and surrounding spaces), so any other text throws and ends the whole
                ' alignment with False. Only cells whose value is True produce a variant.
                If (Item.value & "").trim <> "" AndAlso Boolean.Parse(Item.value) Then
                    ' A key such as "2-0" gives Colonna = 2 and Riga = 0. A key without a dash
                    ' fails on index (1) and aborts the method.
                    Dim Colonna As Integer = CInt(Item.key.ToString.Split("-")(0))
                    Dim Riga As Integer = CInt(Item.key.ToString.Split("-")(1))
                    ' The indexes are zero-based positions in the grid's comma-separated value
                    ' lists. For example, with ElencoValoriColonne "S,M,L", Colonna 2 gives "L".
                    ' An index past the end of a list throws and the method returns False.
                    Dim CodColonna As String = Griglia.ElencoValoriColonne.Split(",")(Colonna)
                    Dim CodRiga As String = Griglia.ElencoValoriRighe.Split(",")(Riga)
                    Dim CodPerXml, CodRigaXml, CodColonnaXml As String
                    CodPerXml = ""
                    CodRigaXml = ""
                    CodColonnaXml = ""
                    ' The row value fills the first code segment and the column value the second,
                    ' while the third segment stays empty. The three segments are also passed one
                    ' by one to InserisciProdotto.
                    CodPerXml = CodRiga
                    CodRigaXml = CodColonna
                    ' The segments are joined with no separator. For example, CodiceParte1 "TS",
                    ' row "RED" and column "L" give "TSREDL".
                    Dim CodiceProdotto As String = Prodotto.CodiceParte1 & CodPerXml & CodRigaXml & CodColonnaXml
                    ' An empty Codice on the returned product is taken to mean that no variant
                    ' with this code exists yet.
                    Dim ProdottoVariante As Prodotto = PrelevaProdotto(CodiceProdotto, False, False)
                    Dim DescVar, ClasseMerceologica, UnitaMisura, CodiceCommerciale, Dimensioni, Peso, UnitaMisuraPeso, Materiale, DescrizioneBreve, Formato As String
                    If (ProdottoVariante.Codice & "").Trim = "" Then
                        ' A new variant always gets the master's main description, whatever the
                        ' copy flags say.
                        DescVar = Prodotto.Descrizione
                        Dim ArrayDescVar As New System.Collections.ArrayList
                        Dim DescProd As New DescrizioneProdotto
                        ' These per-language descriptions are collected now and written only after
                        ' the variant row has been inserted, through ModificaDescrizione on
                        ' an_prod_desc. Each entry carries the variant's code.
                        If MultiLinguaDesc Then
                            For Each item2 As Object In Prodotto.DescrizioniInLingua
                                DescProd = CType(item2, DescrizioneProdotto)
                                DescProd.Codice = CodiceProdotto
                                DescProd.Lingua = CType(item2, DescrizioneProdotto).Lingua
                                DescProd.TipoDescrizione = CType(item2, DescrizioneProdotto).TipoDescrizione
                                DescProd.Valore = CType(item2, DescrizioneProdotto).Valore
                                ArrayDescVar.Add(DescProd)
                            Next
                        End If
                        ' From here on, each optional attribute is taken from the master only when
                        ' its flag in ParametriDaCopiareGriglia is set. Otherwise it stays at the
                        ' default given in its declaration: Nothing, empty text, "0", NonEU or
                        ' False.
                        ClasseMerceologica = Nothing
                        If ParametriDaCopiareGriglia.ClasseMerceologica Then
                            ClasseMerceologica = Prodotto.ClasseMerceologica
                        End If
                        UnitaMisura = Nothing
                        If ParametriDaCopiareGriglia.UM Then
                            UnitaMisura = Prodotto.UnitaMisura
                        End If
                        Dim FornitoreSuggerito As String = Nothing
                        If ParametriDaCopiareGriglia.FornitoreSuggerito Then
                            FornitoreSuggerito = Prodotto.FornitoreSuggerito
                        End If
                        CodiceCommerciale = Nothing
                        If ParametriDaCopiareGriglia.CodiceCommerciale Then
                            CodiceCommerciale = Prodotto.CodiceCommerciale
                        End If
                        Dimensioni = Nothing
                        If ParametriDaCopiareGriglia.Dimensioni Then
                            Dimensioni = Prodotto.Dimensioni
                        End If
                        UnitaMisuraPeso = Nothing
                        Peso = Nothing
                        If ParametriDaCopiareGriglia.Peso Then
                            UnitaMisuraPeso = Prodotto.UnitaMisuraPeso
                            Peso = Prodotto.Peso
                        End If
                        Materiale = Nothing
                        If ParametriDaCopiareGriglia.Materiale Then
                            Materiale = Prodotto.Materiale
                        End If
                        Formato = Nothing
                        If ParametriDaCopiareGriglia.Formato Then
                            Formato = Prodotto.Formato
                        End If
                        DescrizioneBreve = Nothing
                        Dim ArrayDescBreveVar As New System.Collections.ArrayList
                        Dim DescBreveProd As New DescrizioneProdotto
                        ' The short description is copied unconditionally, unlike the flagged
                        ' fields. Its per-language versions are added only when
                        ' MultiLinguaDescBreve is set.
                        DescrizioneBreve = Prodotto.DescrizioneBreve
                        If MultiLinguaDescBreve Then
                            For Each item2 As Object In Prodotto.DescrizioniBreviInLingua
                                DescBreveProd = CType(item2, DescrizioneProdotto)
                                DescBreveProd.Codice = CodiceProdotto
                                DescBreveProd.Lingua = CType(item2, DescrizioneProdotto).Lingua
                                DescBreveProd.TipoDescrizione = CType(item2, DescrizioneProdotto).TipoDescrizione
                                DescBreveProd.Valore = CType(item2, DescrizioneProdotto).Valore
                                ArrayDescBreveVar.Add(DescBreveProd)
                            Next
                        End If
                        Dim Marca As String = Nothing
                        If ParametriDaCopiareGriglia.Marca Then
                            Marca = Prodotto.Marca
                        End If
                        Dim Caratteristiche As String = Nothing
                        If ParametriDaCopiareGriglia.Caratteristiche Then
                            Caratteristiche = Prodotto.Caratteristiche
                        End If
                        Dim AssoggettamentoIvaAcquisti As String = Nothing
                        If ParametriDaCopiareGriglia.AssoggettamentoIvaAcquisti Then
                            AssoggettamentoIvaAcquisti = Prodotto.AssoggettamentoIvaAcquisti
                        End If
                        Dim AssoggettamentoIvaVendita As String = Nothing
                        If ParametriDaCopiareGriglia.AssoggettamentoIvaVendita Then
                            AssoggettamentoIvaVendita = Prodotto.AssoggettamentoIvaVendita
                        End If
                        Dim Famiglia As String = Nothing
                        If ParametriDaCopiareGriglia.Famiglia Then
                            Famiglia = Prodotto.Famiglia
                        End If
                        Dim Gruppo As String = Nothing
                        If ParametriDaCopiareGriglia.Gruppo Then
                            Gruppo = Prodotto.Gruppo
                        End If
                        Dim SottoGruppo As String = Nothing
                        If ParametriDaCopiareGriglia.SottoGruppo Then
                            SottoGruppo = Prodotto.SottoGruppo
                        End If
                        Dim CriterioPubblicazione As String = Nothing
                        If ParametriDaCopiareGriglia.CriterioPubblicazione Then
                            CriterioPubblicazione = Prodotto.CriterioPubblicazione
                        End If

                        Dim TariffaDoganale As String = Nothing
                        If ParametriDaCopiareGriglia.TariffaDoganale Then
                            TariffaDoganale = Prodotto.TariffaDoganale
                        End If
                        Dim OrigineMerce As String = Nothing
                        ' The goods origin and the preferential origin share one flag. When the
                        ' flag is off, the preferential origin defaults to NonEU.
                        Dim OriPrefEU As OriginePreferenziale = OriginePreferenziale.NonEU
                        If ParametriDaCopiareGriglia.OrigineMerce Then
                            OrigineMerce = Prodotto.OrigineMerce
                            OriPrefEU = Prodotto.OriPrefEU
                        End If

                        ' Assigning Nothing to a Decimal gives 0, so without the flag the minimum
                        ' lot is zero and its multiples option is off.
                        Dim LottoMinimo As Decimal = Nothing
                        Dim UtilizzaMultipliLottoMin As Boolean = False
                        ' The minimum lot and the use of its multiples are copied together under a
                        ' single flag.
                        If ParametriDaCopiareGriglia.LottoMinimo Then
                            LottoMinimo = Prodotto.LottoMinimo
                            UtilizzaMultipliLottoMin = Prodotto.UtilizzaMultipliLottoMin
                        End If

                        Dim MagazzinoPrelievoDefault As String = ""
                        If ParametriDaCopiareGriglia.MagazzinoPrelievoDefault Then
                            MagazzinoPrelievoDefault = Prodotto.MagazzinoPrelievoDefault
                        End If

                        Dim ContoStandardAcquisti As String = ""
                        Dim ContoStandardVendite As String = ""
                        ' The purchase and sales standard accounts share one flag. Both default to
                        ' empty text.
                        If ParametriDaCopiareGriglia.ContoStandard Then
                            ContoStandardAcquisti = Prodotto.ContoStandardAcquisti
                            ContoStandardVendite = Prodotto.ContoStandardVendite
                        End If

                        Dim VoceDiCosto As String = ""
                        If ParametriDaCopiareGriglia.VoceDiCosto Then
                            VoceDiCosto = Prodotto.VoceDiCosto
                        End If

                        Dim CentroDiCosto As String = ""
                        If ParametriDaCopiareGriglia.CentroDiCosto Then
                            CentroDiCosto = Prodotto.CentroDiCosto
                        End If

                        ' Gross weight defaults to the text "0" rather than to empty text like the
                        ' other optional fields.
                        Dim PesoLordo As String = "0"
                        If ParametriDaCopiareGriglia.PesoLordo Then
                            PesoLordo = Prodotto.PesoLordo
                        End If

                        Dim VoceDiRicavo As String = ""
                        If ParametriDaCopiareGriglia.VoceDiRicavo Then
                            VoceDiRicavo = Prodotto.VoceDiRicavo
                        End If
                        ' Many values, such as Revisione, TipoProdotto, DistintaBase, the three
                        ' dimensions, Volume, Ean13 and the Adr and Conai fields, always come from
                        ' the master whatever the flags say. The variant code is passed twice. A
                        ' False result aborts the alignment.
                        If Not InserisciProdotto(DBdata,
                                                 DBdataTran,
                                                 CodiceProdotto,
                                                 Prodotto.CodiceParte1,
                                                 CodPerXml,
                                                 CodRigaXml,
                                                 CodColonnaXml,
                                                 CodiceProdotto,
                                                 Prodotto.Revisione,
                                                 DescVar,
                                                 ClasseMerceologica,
                                                 UnitaMisura,
                                                 FornitoreSuggerito,
                                                 CodiceCommerciale,
                                                 Dimensioni,
                                                 UnitaMisuraPeso,
                                                 Peso,
                                                 Materiale,
                                                 Prodotto.TipoProdotto,
                                                 Formato,
                                                 DescrizioneBreve,
                                                 Prodotto.DistintaBase,
                                                 Prodotto.UnitaMisuraTecnica,
                                                 Prodotto.RapportoUnitaMisura,
                                                 Marca,
                                                 Caratteristiche,
                                                 "",
                                                 True,
                                                 "",
                                                 "",
                                                 Famiglia,
                                                 Gruppo,
                                                 SottoGruppo,
                                                 CriterioPubblicazione,
                                                 TariffaDoganale,
                                                 OrigineMerce,
                                                 LottoMinimo,
                                                 UtilizzaMultipliLottoMin,
                                                 MagazzinoPrelievoDefault,
                                                 ContoStandardAcquisti,
                                                 ContoStandardVendite,
                                                 Prodotto.DimensioniLun,
                                                 Prodotto.DimensioniLar,
                                                 Prodotto.DimensioniAlt,
                                                 Prodotto.Volume,
                                                 Prodotto.EdizioneTavola,
                                                 Prodotto.Cespite,
                                                 True,
                                                 False,
                                                 0,
                                                 "",
                                                 Prodotto.PesoConai,
                                                 Prodotto.UsaXCalcConai,
                                                 Prodotto.LivelloProd,
                                                 Prodotto.Tipologia,
                                                 Prodotto.CodiceLineaCommerciale,
                                                 Prodotto.Ean13,
                                                 Prodotto.CodCateFiscale,
                                                 Prodotto.Rae,
                                                 Prodotto.UtilizzaConfezione,
                                                 VoceDiCosto,
                                                 PesoLordo,
                                                 VoceDiRicavo,
                                                 Prodotto.Kit,
                                                 Prodotto.EdizioneDistinta,
                                                 Prodotto.CategRae,
                                                 Prodotto.PesoRae,
                                                 Prodotto.UsaAdr,
                                                 Prodotto.CateAdr,
                                                 Prodotto.PezziConf,
                                                 Prodotto.PezziPallet,
                                                 Prodotto.Scomparto,
                                                 Prodotto.AreaIngombro,
                                                 Prodotto.VolumeIngombro,
                                                 Prodotto.CategConai,
                                                 CentroDiCosto,
                                                 OriPrefEU,
                                                 Prodotto.CodONU,
                                                 Prodotto.ImballoAdr, "") Then Throw New Exception("er_InserisciProdotto")

                        ' The descriptions can only be written once the variant row exists, which
                        ' is why this step follows the insert. The error text includes the variant
                        ' code.
                        If MultiLinguaDesc Then
                            If Not ModificaDescrizione(DBdata, DBdataTran, "an_prod_desc", CodiceProdotto, ArrayDescVar, ParametriDaCopiareGriglia) Then
                                Throw New Exception("er_ModificaDEscGrigliaProd_" & CodiceProdotto)
                            End If
                        End If

                        If MultiLinguaDescBreve Then

                            ' Short descriptions go to an_prod_desb. This failure uses the same
                            ' error text as the long descriptions, so the log does not tell the
                            ' two apart.
                            If Not ModificaDescrizione(DBdata, DBdataTran, "an_prod_desb", CodiceProdotto, ArrayDescBreveVar, ParametriDaCopiareGriglia) Then
                                Throw New Exception("er_ModificaDEscGrigliaProd_" & CodiceProdotto)
                            End If
                        End If


                    Else
                        ' An existing variant whose Stato is "A" and that has a grid code is
                        ' restored, together with its language descriptions when the
                        ' multi-language flags are set. Appending "" before Trim makes a Nothing
                        ' state or grid code compare as empty text instead of throwing.
                        If CType(ProdottoVariante.Stato & "", String).Trim = "A" AndAlso CType(ProdottoVariante.CodiceGriglia & "", String).Trim <> "" Then
                            If Not RipristinaProdotto(DBdata, DBdataTran, CodiceProdotto, True, True, True, True, MultiLinguaDesc, MultiLinguaDescBreve) Then Throw New Exception("er_RipristinaProdotto")
                        Else

                            ' In every other case the existing variant is only flagged as
                            ' dependent on the grid. Its other data is not overwritten with the
                            ' master's here.
                            Dim CmdSql As String = "UPDATE an_prod " &
                                                   "SET DIPENDEDAGRIGLIA = 'true' "
                            CmdSql += " WHERE CODICE = ?"

                            Dim Comando As New OdbcCommand(CmdSql, DBdata, DBdataTran)
                            Comando.Parameters.AddWithValue("@CODICE", ProdottoVariante.Codice & "")
                            ' If no row is updated, the variant found by PrelevaProdotto was not
                            ' matched by code, so the alignment aborts.
                            If Not Comando.ExecuteNonQuery > 0 Then Throw New Exception("er_modificaprodotto")
                        End If
                    End If
                    ' New variants and existing ones are both recorded, so the cancellation pass
                    ' below keeps them.
                    CodConfronto.Add(CodiceProdotto & "")
                End If
            Next

            ' The list is read after all cells have been handled, matching on both code parts of
            ' the master. This single list is then used for the cancellation pass and passed
            ' unchanged to every realignment step.
            Dim ListaProdDaGriglia As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, Prodotto.CodiceParte1, Prodotto.CodiceParte2)
            For Each ProdottoGriglia As Prodotto In ListaProdDaGriglia

                ' ArrayList.Contains compares with Equals, which for strings is an exact,
                ' case-sensitive match. A product is cancelled when no enabled cell produced its
                ' code, for example when a cell whose variant exists now has the value False.
                If Not CodConfronto.Contains(ProdottoGriglia.Codice) Then
                    ' Cancelled products are not removed from ListaProdDaGriglia, so the
                    ' realignment steps below still receive them.
                    If Not AnnullaProdotto(DBdata, DBdataTran, ProdottoGriglia.Codice, True, True, True, True, MultiLinguaDesc, MultiLinguaDescBreve) Then Throw New Exception("er_AnnullaProdotto")
                End If
            Next

            ' Each optional realignment step runs only when its flag is set, and a False result
            ' aborts the method. Only the attachment step also uses the archive connection and its
            ' transaction.
            If AllineaAllegati Then
                If Not RiallineaAllegatiProdDaGriglia(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Prodotto.Codice, MultiLinguaDesc, ListaProdDaGriglia) Then Throw New Exception("er_RiallineaAllegatiProdDaGriglia")
            End If

            If AllineaCategorie Then
                If Not RiallineaCategorieProdDaGriglia(DBdata, DBdataTran, Prodotto.Codice, ListaProdDaGriglia) Then Throw New Exception("er_RiallineaCategorieProdDaGriglia")
            End If


            If AllineaProdCorrelati Then
                If Not RiallineaProdCorrelatiProdDaGriglia(DBdata, DBdataTran, Prodotto.Codice, ListaProdDaGriglia) Then Throw New Exception("er_RiallineaProdCorrelatiProdDaGriglia")
            End If


            If AllineaDistinta Then
                ' The distinta-base and price-list helpers are built with the same Login as this
                ' object.
                Dim FunzioniDistinteBase As New FunzioniDistintaBase(Login)
                If Not FunzioniDistinteBase.RiallineaDistintaProdDaGriglia(DBdata, DBdataTran, Prodotto.Codice, ListaProdDaGriglia) Then Throw New Exception("er_RiallineaDistintaProdDaGriglia")

            End If

            If AllineaListino Then
                Dim FunzioniListini As New FunzioniListini(Login)
                If Not FunzioniListini.RiallineaListiniProdDaGriglia(DBdata, DBdataTran, Prodotto.Codice, ListaProdDaGriglia) Then Throw New Exception("er_RiallineaLisitniProdDaGriglia")
            End If
            ' Reached only when every enabled step has succeeded.
            AllinamentoAnagraficaGrigliaProdotto = True

        Catch ex As Exception
            ' The error is logged for the current user. No rollback happens here, because the
            ' transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            AllinamentoAnagraficaGrigliaProdotto = False
        End Try

    End Function

    ''' <summary>
    ''' This wrapper opens its own connection and transaction, so the whole swap done by the
    ''' overload is committed or rolled back as one unit.
    ''' </summary>
    Public Function SpostaAsse(ByVal CodiceGriglia As String, ByVal Asse As FunzioniGriglia.Asse, ByVal PosizioneVariante As Integer, ByVal Direzione As FunzioniGriglia.DirezioneSpostamento) As Boolean
        Dim objCn As New OdbcConnection
        Dim objTran As OdbcTransaction = Nothing
        Try

            'Tento la connessione con la tabella
            objCn.ConnectionString = Login.DBAziendaString
            objCn.Open()

            ' The overload runs six updates that pass through a temporary position of -1. Without
            ' the transaction, a failure halfway would leave rows parked at -1.
            objTran = objCn.BeginTransaction

            If Not SpostaAsse(objCn, objTran, CodiceGriglia, Asse, PosizioneVariante, Direzione) Then Throw New Exception("er_SpostaAsse")

            objTran.Commit()
            objCn.Close()
            Return True
        Catch ex As Exception
            ' objTran is still Nothing if Open or BeginTransaction failed, so Rollback is
            ' attempted only when a transaction was actually started.
            If Not objTran Is Nothing Then objTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure path. After a successful commit it is already
            ' closed, so this check does nothing.
            If objCn.State <> ConnectionState.Closed Then
                objCn.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Swaps the axis entry at PosizioneVariante with its neighbour, which is PosizioneVariante + 1
    ''' for Avanti and PosizioneVariante - 1 otherwise. The swap is done in both an_prod_grgl_val
    ''' and an_prod_grgl_str, using -1 as a parking slot. Every update runs on the caller's
    ''' transaction. On failure the method logs, returns False and leaves the rollback to the
    ''' caller.
    ''' </summary>
    Public Function SpostaAsse(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceGriglia As String, ByVal Asse As FunzioniGriglia.Asse, ByVal PosizioneVariante As Integer, ByVal Direzione As FunzioniGriglia.DirezioneSpostamento) As Boolean
        Try

            Dim CmdSql As String = ""
            ' Step 1 parks the values at the moving position at -1. A direct update would merge
            ' them with the neighbour's values, making the two sets impossible to tell apart.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                'An_prod_grgl_val
                CmdSql = "UPDATE an_prod_grgl_val " &
                         "SET COLONNA =-1 where CODICEGRIGLIA=? AND COLONNA =" & PosizioneVariante

            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                CmdSql = "UPDATE an_prod_grgl_val " &
                         "SET RIGA = -1 where CODICEGRIGLIA=? AND RIGA =" & PosizioneVariante
            End If

            ' The grid code is bound as a parameter, while the positions are concatenated into the
            ' SQL text as integers.
            Dim Comando As New OdbcCommand(CmdSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            ' Only a negative count counts as failure. Zero affected rows are accepted, so a
            ' position with no values does not stop the swap.
            If Comando.ExecuteNonQuery < 0 Then Throw New Exception("er_SpostaAsse")

            ' Step 2 moves the neighbour's values into the vacated position. For example, with P =
            ' 2 and Avanti, rows at 2 go to -1, rows at 3 go to 2, and then rows at -1 go to 3.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET COLONNA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND COLONNA =" & PosizioneVariante + 1
                Else
                    'There never should be this kind of situation...
                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET COLONNA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND COLONNA =" & PosizioneVariante - 1
                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET RIGA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND RIGA =" & PosizioneVariante + 1
                Else
                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET RIGA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND RIGA =" & PosizioneVariante - 1
                End If
            End If

            Comando = New OdbcCommand(CmdSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            If Comando.ExecuteNonQuery < 0 Then Throw New Exception("er_SpostaAsse")

            ' Step 3 moves the parked rows to the neighbour's old position. Any rows of this grid
            ' already sitting at -1 before the call would be moved along with them.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET COLONNA =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND COLONNA =-1"

                Else
                    'There never should be this kind of situation...
                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET COLONNA =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND COLONNA =-1"

                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET RIGA =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND RIGA =-1"
                Else

                    CmdSql = "UPDATE an_prod_grgl_val " &
                             "SET RIGA =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND RIGA =-1"
                End If
            End If

            Comando = New OdbcCommand(CmdSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            If Comando.ExecuteNonQuery < 0 Then Throw New Exception("er_SpostaAsse")


            ' The same three-step swap is repeated on the structure table. Filtering on TIPO keeps
            ' the ORDINE values of rows and columns from touching each other.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                'an_prod_grgl_str
                CmdSql = "UPDATE an_prod_grgl_str " &
                         "SET ORDINE =-1 where CODICEGRIGLIA=? AND TIPO='COLONNA' AND ORDINE =" & PosizioneVariante

            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                CmdSql = "UPDATE an_prod_grgl_str " &
                         "SET ORDINE =-1 where CODICEGRIGLIA=? AND TIPO='RIGA' AND ORDINE =" & PosizioneVariante
            End If

            Comando = New OdbcCommand(CmdSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            If Comando.ExecuteNonQuery < 0 Then Throw New Exception("er_SpostaAsse")

            ' Second step on the structure table: the neighbour's ORDINE takes the vacated
            ' position.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='COLONNA'  AND ORDINE =" & PosizioneVariante + 1
                Else
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='COLONNA'  AND ORDINE =" & PosizioneVariante - 1
                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='RIGA'  AND ORDINE =" & PosizioneVariante + 1
                Else
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='RIGA'  AND ORDINE =" & PosizioneVariante - 1
                End If
            End If

            Comando = New OdbcCommand(CmdSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            If Comando.ExecuteNonQuery < 0 Then Throw New Exception("er_SpostaAsse")

            ' Third step on the structure table: the parked entry takes the neighbour's old
            ' ORDINE, which completes the swap.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND TIPO='COLONNA'  AND ORDINE =-1"
                Else
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND TIPO='COLONNA'  AND ORDINE =-1"
                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = FunzioniGriglia.DirezioneSpostamento.Avanti Then
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND TIPO='RIGA'  AND ORDINE=-1"
                Else
                    CmdSql = "UPDATE an_prod_grgl_str " &
                             "SET ORDINE =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND TIPO='RIGA'  AND ORDINE =-1"
                End If
            End If

            Comando = New OdbcCommand(CmdSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            If Comando.ExecuteNonQuery < 0 Then Throw New Exception("er_SpostaAsse")


            ' Reached only when all six updates have run without a negative row count or an
            ' exception.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' This wrapper gives the overload its own connection and transaction. The deletion is
    ''' committed only if the overload returns True, and is rolled back otherwise.
    ''' </summary>
    Public Function EliminaAsse(ByVal CodiceGriglia As String, ByVal Asse As FunzioniGriglia.Asse, ByVal PosizioneVariante As Integer) As Boolean
        Dim objCn As New OdbcConnection
        Dim objTran As OdbcTransaction = Nothing
        Try

            'Tento la connessione con la tabella
            objCn.ConnectionString = Login.DBAziendaString
            objCn.Open()

            objTran = objCn.BeginTransaction

            If Not EliminaAsse(objCn, objTran, CodiceGriglia, Asse, PosizioneVariante) Then Throw New Exception("er_EliminaAsse")

            objTran.Commit()
            objCn.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Here the error is logged before the rollback, the reverse of SpostaAsse. The outcome
            ' is the same, because the log call does not use the transaction.
            If Not objTran Is Nothing Then objTran.Rollback()
            Return False
        Finally
            If objCn.State <> ConnectionState.Closed Then
                objCn.Close()
            End If
        End Try
    End Function


End Class
