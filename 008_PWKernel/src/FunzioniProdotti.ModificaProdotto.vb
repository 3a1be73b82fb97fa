' Updates one product row in an_prod inside an ODBC transaction and carries the change over to the
' other products that share its two code parts. The public entry points open a connection on
' Login.DBAziendaString, begin a transaction, delegate to the overload that takes the connection
' and transaction, and then commit on success or roll back on any failure. The transaction-aware
' ModificaProdotto first reads the stored row, then writes the new values. If a grid code is
' given, it rewrites each child product by calling itself. If the grid code has been cleared, it
' unhooks the children and deletes the grid rows. Failures are logged through Utility.LogRecord
' and returned as False; only the method that opened the transaction commits or rolls it back.
Option Strict Off
Imports System.Data.Odbc
Imports Ionic.Zip
Imports TelnoVan.TelnoVan

Imports System.IO.Path
Imports System.IO
Imports System.Drawing.Imaging


Partial Public Class FunzioniProdotti

    Public Function ModificaProdotto(ByVal Codice As String, ByVal Descrizione As String, ByVal ClasseMerceologica As String, _
                                     ByVal UM As String, ByVal UMTecnica As String, ByVal RapportoUM As Decimal, _
                                     ByVal FornitoreSuggerito As String, ByVal CodiceCommerciale As String, _
                                     ByVal Dimensioni As String, ByVal UMPeso As String, ByVal Peso As String, _
                                     ByVal Materiale As String, ByVal Formato As String, ByVal DescrizioneBreve As String, _
                                     ByVal Marca As String, ByVal Caratteristiche As String, _
                                     ByVal AssoggettamentoIvaAcquisti As String, ByVal AssoggettamentoIvaVendita As String, _
                                     ByVal ParametriDaCopiareGriglia As ParametriDaCopiareConGriglia, ByVal Famiglia As String, _
                                     ByVal Gruppo As String, ByVal SottoGruppo As String, ByVal CriterioPubblicazione As String, _
                                     ByVal TariffaDoganale As String, ByVal OrigineMerce As String, ByVal LottoMinimo As String, _
                                     ByVal UtilizzaMultipliLottoMin As String, ByVal MagazzinoPrelievoDefault As String, _
                                     ByVal ContoStandardAcquisti As String, ByVal ContoStandardVendite As String, _
                                     ByVal DimensioniLun As Decimal, ByVal DimensioniLar As Decimal, ByVal DimensioniAlt As Decimal, _
                                     ByVal Volume As Decimal, ByVal EdizioneTavola As String, ByVal Cespite As Boolean, _
                                     ByVal Obsoleto As Boolean, ByVal DataObsolescenza As Int32, _
                                     ByVal ProdottoSostitutivo As String, ByVal PesoConai As Decimal, ByVal UsaXCalcConai As Boolean, _
                                     ByVal LivelloProd As LivelloProdotto, ByVal Tipologia As String, ByVal CodiceLineaCommer As String, _
                                     ByVal EAN13 As String, ByVal CodCateFisc As String, ByVal Rae As UtilizzaRae, _
                                     ByVal UtilConf As UtilizzaConfezione, ByVal VoceCosto As String, ByVal CodiceGriglia As String, _
                                     ByVal PesoLordo As Decimal, ByVal VoceDiRicavo As String, ByVal Kit As Boolean, _
                                     ByVal EdizioneDistinta As String, ByVal CategRae As String, ByVal PesoRae As Decimal, _
                                     ByVal UsaAdr As UtilizzareAdr, ByVal CateAdr As String, ByVal PezziConf As Decimal, _
                                     ByVal PezziPallet As Decimal, ByVal Scomparto As String, ByVal AreaIngombro As Decimal, _
                                     ByVal VolumeIngombro As Decimal, ByVal CategConai As String, ByVal CentroDiCosto As String, _
                                     ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale, ByVal CodONU As String, _
                                     ByVal ImballoAdr As String) As Boolean

        ' The connection is created outside the Try so that the Finally block can check its State
        ' even when ConnectionString or Open fails.
        Dim myCnAZ As New OdbcConnection
        ' The transaction stays Nothing until BeginTransaction succeeds. The Catch tests for that,
        ' so a failed Open never calls Rollback on a missing transaction.
        Dim myTransationAz As OdbcTransaction = Nothing
        Try

            Dim myRag As Boolean
            myCnAZ.ConnectionString = Login.DBAziendaString
            myCnAZ.Open()
            myTransationAz = myCnAZ.BeginTransaction
            ' The parent update, every child update and any grid deletions all run on this one
            ' connection and transaction, so they succeed or fail together.
            myRag = ModificaProdotto(myCnAZ, myTransationAz, Codice, Descrizione, ClasseMerceologica, UM, UMTecnica, RapportoUM, _
                                FornitoreSuggerito, CodiceCommerciale, Dimensioni, UMPeso, Peso, Materiale, Formato, DescrizioneBreve, _
                                Marca, Caratteristiche, AssoggettamentoIvaAcquisti, AssoggettamentoIvaVendita, ParametriDaCopiareGriglia, _
                               Famiglia, Gruppo, SottoGruppo, CriterioPubblicazione, TariffaDoganale, OrigineMerce, LottoMinimo, _
                               UtilizzaMultipliLottoMin, MagazzinoPrelievoDefault, ContoStandardAcquisti, ContoStandardVendite, _
                               DimensioniLun, DimensioniLar, DimensioniAlt, Volume, EdizioneTavola, Cespite, Obsoleto, _
                               DataObsolescenza, ProdottoSostitutivo, PesoConai, UsaXCalcConai, LivelloProd, Tipologia, _
                               CodiceLineaCommer, EAN13, CodCateFisc, Rae, UtilConf, VoceCosto, CodiceGriglia, PesoLordo, _
                               VoceDiRicavo, Kit, EdizioneDistinta, CategRae, PesoRae, UsaAdr, CateAdr, PezziConf, _
                               PezziPallet, Scomparto, AreaIngombro, VolumeIngombro, CategConai, CentroDiCosto, OriPrefEu, _
                               CodONU, ImballoAdr)


            ' The inner overload reports failure as False instead of throwing. This turns that
            ' result into an exception so control reaches the rollback path in the Catch.
            If Myrag = False Then
                Throw New Exception("er_ModificaProdotto_" & Codice)
            End If
            ' The commit comes only after the inner call has finished the parent and all children,
            ' so a half-propagated change is never stored.
            myTransationAz.Commit()
            myCnAZ.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back everything written through this transaction: the parent row, child rows,
            ' DIPENDEDAGRIGLIA flags and deleted grid rows.
            If Not myTransationAz Is Nothing Then myTransationAz.Rollback()
            Return False
        Finally
            If myCnAZ.State <> ConnectionState.Closed Then
                myCnAZ.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs inside the caller's connection and transaction and never commits or rolls back. When it
    ''' returns False, the statements already executed are still pending, and the caller must roll
    ''' back, as the public overload does. Here Peso and LottoMinimo are Decimal.
    ''' </summary>
    Public Function ModificaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, _
                                     ByVal ClasseMerceologica As String, ByVal UM As String, ByVal UMTecnica As String, ByVal RapportoUM As Decimal, _
                                     ByVal FornitoreSuggerito As String, ByVal CodiceCommerciale As String, ByVal Dimensioni As String, ByVal UMPeso As String, _
                                     ByVal Peso As Decimal, ByVal Materiale As String, ByVal Formato As String, ByVal DescrizioneBreve As String, ByVal Marca As String, _
                                     ByVal Caratteristiche As String, ByVal AssoggettamentoIvaAcquisti As String, ByVal AssoggettamentoIvaVendita As String, _
                                     ByVal ParametriDaCopiareGriglia As ParametriDaCopiareConGriglia, ByVal Famiglia As String, ByVal Gruppo As String, _
                                     ByVal SottoGruppo As String, ByVal CriterioPubblicazione As String, ByVal TariffaDoganale As String, ByVal OrigineMerce As String, _
                                     ByVal LottoMinimo As Decimal, ByVal UtilizzaMultipliLottoMin As String, ByVal MagazzinoPrelievoDefault As String, _
                                     ByVal ContoStandardAcquisti As String, ByVal ContoStandardVendite As String, ByVal DimensioniLun As Decimal, _
                                     ByVal DimensioniLar As Decimal, ByVal DimensioniAlt As Decimal, ByVal Volume As Decimal, ByVal EdizioneTavola As String, _
                                     ByVal Cespite As Boolean, ByVal Obsoleto As Boolean, ByVal DataObsolescenza As Int32, ByVal ProdottoSostitutivo As String, _
                                     ByVal PesoConai As Decimal, ByVal UsaXCalcConai As Boolean, ByVal LivelloProd As LivelloProdotto, ByVal Tipologia As String, _
                                     ByVal CodiceLineaCommer As String, ByVal EAN13 As String, ByVal CodCateFisc As String, ByVal Rae As UtilizzaRae, _
                                     ByVal UtilConf As UtilizzaConfezione, ByVal VoceCosto As String, ByVal CodiceGriglia As String, ByVal PesoLordo As Decimal, _
                                     ByVal VoceDiRicavo As String, ByVal Kit As Boolean, ByVal EdizioneDistinta As String, ByVal CategRae As String, _
                                     ByVal PesoRae As Decimal, ByVal UsaAdr As UtilizzareAdr, ByVal CateAdr As String, ByVal PezziConf As Decimal, _
                                     ByVal PezziPallet As Decimal, ByVal Scomparto As String, ByVal AreaIngombro As Decimal, ByVal VolumeIngombro As Decimal, _
                                     ByVal CategConai As String, ByVal CentroDiCosto As String, ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale, _
                                     ByVal CodONU As String, ByVal ImballoAdr As String) As Boolean
        Try

            ' Reads the stored row before the UPDATE, so myProdottoPadre holds the old values. The
            ' checks on EdizioneTavola, description, short description, EAN and grid code below
            ' depend on comparing against that pre-update state.
            Dim myProdottoPadre As Prodotto = PrelevaProdotto(DBdata, DBdataTran, Codice, False, False)
            ' Makes sure the record fetched is the one asked for. The comparison trims both sides,
            ' so a stored "ABC " matches a requested "ABC".
            If myProdottoPadre.Codice.Trim <> Codice.Trim Then
                Throw New Exception("er_PrelevaProdotto_ CodiceOrigine_" & myProdottoPadre.Codice & " Codice_" & Codice)
            End If

            ' The statement mixes ? placeholders for text columns with numeric, boolean and enum
            ' values written straight into the SQL text. ODBC binds ? marks by position and
            ' ignores parameter names, so the AddWithValue calls below must keep exactly this
            ' order of ? marks.
            Dim Mycmd As String = " UPDATE an_prod"
            ' The timestamp comes from the database clock. User and program come from Login and
            ' are bound as the first two parameters.
            Mycmd &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Mycmd &= " PWUTENTE=?,"
            Mycmd &= " PWPROGRAMMA=?,"
            Mycmd &= " DESCRIZIONE=?,"
            Mycmd &= " CLASSEMERCEOLOGICA=?,"
            Mycmd &= " UM=?,"
            Mycmd &= " UMTECNICA=?,"
            ' Math.Round with two arguments uses banker's rounding. To 6 places, 1.0000005 becomes
            ' 1.000000 and 1.0000015 becomes 1.000002. The text is then embedded directly in the
            ' statement.
            Mycmd &= " RAPPORTOUM=" & Math.Round(RapportoUM, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " FORNITORESUGGERITO=?,"
            Mycmd &= " CODICECOMMERCIALE=?,"
            Mycmd &= " DIMENSIONI=?,"
            Mycmd &= " UMPESO=?,"
            ' Peso is already Decimal, but Decimal.Parse takes text. Under Option Strict Off the
            ' value is converted to a string in the current culture and parsed back with the same
            ' culture before rounding.
            Mycmd &= " PESO=" & Math.Round(Decimal.Parse(Peso), 6).ToString.Replace(",", ".") & ","
            Mycmd &= " MATERIALE=?,"
            Mycmd &= " FORMATO=?,"
            Mycmd &= " DESCRIZIONEBREVE=?,"
            Mycmd &= " MARCA=?,"
            Mycmd &= " CARATTERISTICHE=?,"
            Mycmd &= " ASSOGGETTAMENTOIVA=?,"
            Mycmd &= " ASSOGGETTAMENTOIVAVENDITA=?,"
            Mycmd &= " FAMIGLIA=?,"
            Mycmd &= " GRUPPO=?,"
            Mycmd &= " SOTTOGRUPPO=?,"
            Mycmd &= " CRITERIOPUBBLICAZIONE=?,"
            Mycmd &= " TARIFFADOGANALE=?,"
            Mycmd &= " ORIGINEMERCE=?,"
            Mycmd &= " LOTTOMINIMO=" & Math.Round(LottoMinimo + 0, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " UTILIZZAMULTIPLILOTTOMIN=?,"
            Mycmd &= " MAGPRELIEVODEFAULT=?,"
            Mycmd &= " CONTOSTANDARDACQUISTI=?,"
            Mycmd &= " CONTOSTANDARDVENDITE=?,"
            ' Length, width, height and volume are stored exactly as passed, after rounding. No
            ' volume is derived from the three sides here, so 2, 3, 4 with Volume 10 are written
            ' as 2, 3, 4 and 10.
            Mycmd &= " DIMENSIONILUN=" & Math.Round(DimensioniLun + 0, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " DIMENSIONILAR=" & Math.Round(DimensioniLar + 0, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " DIMENSIONIALT=" & Math.Round(DimensioniAlt + 0, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " VOLUME=" & Math.Round(Volume + 0, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " EDIZIONETAVOLA=?,"
            Mycmd &= " CESPITE=" & Utility.Convert_BooleanToInt(Cespite) & ","
            'SE LA VERSIONE DEVO CAMBIARE LA DATA DI AGGIORNAMENTO VERSIONE
            If (myProdottoPadre.EdizioneTavola & "").Trim <> (EdizioneTavola & "").Trim Then
                ' Only runs when the drawing edition changes after trimming, with Nothing counted
                ' as empty. Stored "A" against a new "A " leaves the date alone; "A" to "B" writes
                ' today's date as an unquoted yyyyMMdd number.
                Mycmd &= " DATAVAREDIZIONE=" & System.DateTime.Now.ToString("yyyyMMdd") & ","
            End If
            ' Boolean.ToString gives "True" or "False". Lowercased and quoted, the column receives
            ' the text 'true' or 'false'. CESPITE, USAXCALCCONAI and KIT instead go through
            ' Utility.Convert_BooleanToInt.
            Mycmd &= " OBSOLETO='" & Obsoleto.ToString.ToLower & "',"
            ' Written as a bare integer, so a value of 0 reaches the row as 0 rather than as a
            ' null.
            Mycmd &= " DATAOBSOLESCENZA=" & DataObsolescenza & ","
            Mycmd &= " PRODOTTOSOSTITUTIVO=?,"
            Mycmd &= " PESOCONAI=" & Math.Round(PesoConai, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " USAXCALCCONAI=" & Utility.Convert_BooleanToInt(UsaXCalcConai) & ","
            ' An enum joined with & becomes its underlying number, not its name. The same holds
            ' for RAE, UTILIZZACONFEZIONE, USAADR and ORIPREFEU below.
            Mycmd &= " LIVELLOPROD=" & LivelloProd & ","
            Mycmd &= " TIPOLOGIA=?,"
            Mycmd &= " CODICELINEACOMMERCIALE=?,"
            Mycmd &= " EAN13=?,"
            Mycmd &= " CODCATEFISCALE=?,"
            Mycmd &= " RAE=" & Rae & ","
            Mycmd &= " UTILIZZACONFEZIONE=" & UtilConf & ","
            Mycmd &= " VOCEDICOSTO=?,"
            Mycmd &= " CODICEGRIGLIA=?,"
            ' PesoLordo takes the same text round trip through Decimal.Parse as PESO before
            ' rounding.
            Mycmd &= " PESOLORDO=" & Math.Round(Decimal.Parse(PesoLordo), 6).ToString.Replace(",", ".") & ","
            Mycmd &= " VOCEDIRICAVO=?,"
            Mycmd &= " KIT=" & Utility.Convert_BooleanToInt(Kit) & ","
            Mycmd &= " EDIZIONEDISTINTA=?,"
            Mycmd &= " CATEGRAE=?,"
            Mycmd &= " PESORAE=" & Math.Round(PesoRae, 6).ToString.Replace(",", ".") & ","
            Mycmd &= " USAADR=" & UsaAdr & ","
            Mycmd &= " CATEADR=?,"
            Mycmd &= " IMBALLOADR=?,"
            ' A decimal comma from the current culture is swapped for a dot, so
            ' 12,5 becomes 12.5.
            Mycmd &= " PEZZICONF=" & Math.Round(PezziConf, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' These four columns round with AwayFromZero. Here 0.0000005 becomes 0.000001, while
            ' the default rounding used for PESO or VOLUME gives 0.000000.
            Mycmd &= " PEZZIPALLET=" & Math.Round(PezziPallet, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Mycmd &= " SCOMPARTO=?,"
            Mycmd &= " AREAINGOMBRO=" & Math.Round(AreaIngombro, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Mycmd &= " VOLUMEINGOMBRO=" & Math.Round(VolumeIngombro, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Mycmd &= " CATEGCONAI = ?,"
            Mycmd &= " CENTRODICOSTO = ?,"
            Mycmd &= " ORIPREFEU=" & OriPrefEu & ","
            Mycmd &= " CODONU=?"
            ' CODICE is the last ? and is bound last, after CODONU.
            Mycmd &= " WHERE CODICE=?"

            ' The command must carry the caller's transaction. ODBC will not execute a command on
            ' a connection that has a pending transaction unless that transaction is attached.
            Dim Cmd As New OdbcCommand(Mycmd, DBdata, DBdataTran)
            ' Appending "" turns Nothing into an empty string, so no parameter is bound as null.
            ' Child updates pass Nothing for fields that are not copied, and those columns are
            ' therefore written as empty strings.
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            Cmd.Parameters.AddWithValue("@CLASSEMERCEOLOGICA", ClasseMerceologica & "")
            Cmd.Parameters.AddWithValue("@UM", UM & "")
            Cmd.Parameters.AddWithValue("@UMTECNICA", UMTecnica & "")
            Cmd.Parameters.AddWithValue("@FORNITORESUGGERITO", FornitoreSuggerito & "")
            Cmd.Parameters.AddWithValue("@CODICECOMMERCIALE", CodiceCommerciale & "")
            Cmd.Parameters.AddWithValue("@DIMENSIONI", Dimensioni & "")
            Cmd.Parameters.AddWithValue("@UMPESO", UMPeso & "")
            Cmd.Parameters.AddWithValue("@MATERIALE", Materiale & "")
            Cmd.Parameters.AddWithValue("@FORMATO", Formato & "")
            Cmd.Parameters.AddWithValue("@DESCRIZIONEBREVE", DescrizioneBreve & "")
            Cmd.Parameters.AddWithValue("@MARCA", Marca & "")
            Cmd.Parameters.AddWithValue("@CARATTERISTICHE", Caratteristiche & "")
            Cmd.Parameters.AddWithValue("@ASSOGGETTAMENTOIVA", AssoggettamentoIvaAcquisti & "")
            Cmd.Parameters.AddWithValue("@ASSOGGETTAMENTOIVAVENDITA", AssoggettamentoIvaVendita & "")
            Cmd.Parameters.AddWithValue("@FAMIGLIA", Famiglia & "")
            Cmd.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            Cmd.Parameters.AddWithValue("@SOTTOGRUPPO", SottoGruppo & "")
            Cmd.Parameters.AddWithValue("@CRITERIOPUBBLICAZIONE", CriterioPubblicazione & "")
            Cmd.Parameters.AddWithValue("@TARIFFADOGANALE", TariffaDoganale & "")
            Cmd.Parameters.AddWithValue("@ORIGINEMERCE", OrigineMerce & "")
            Cmd.Parameters.AddWithValue("@UTILIZZAMULTIPLILOTTOMIN", UtilizzaMultipliLottoMin & "")
            Cmd.Parameters.AddWithValue("@MAGPRELIEVODEFAULT", MagazzinoPrelievoDefault & "")
            Cmd.Parameters.AddWithValue("@CONTOSTANDARDACQUISTI", ContoStandardAcquisti & "")
            Cmd.Parameters.AddWithValue("@CONTOSTANDARDVENDITE", ContoStandardVendite & "")
            Cmd.Parameters.AddWithValue("@EDIZIONETAVOLA", EdizioneTavola & "")
            Cmd.Parameters.AddWithValue("@PRODOTTOSOSTITUTIVO", ProdottoSostitutivo & "")
            Cmd.Parameters.AddWithValue("@TIPOLOGIA", Tipologia & "")
            Cmd.Parameters.AddWithValue("@CODICELINEACOMMERCIALE", CodiceLineaCommer & "")
            Cmd.Parameters.AddWithValue("@EAN13", EAN13 & "")
            Cmd.Parameters.AddWithValue("@CODCATEFISCALE", CodCateFisc & "")
            Cmd.Parameters.AddWithValue("@VOCEDICOSTO", VoceCosto & "")
            Cmd.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            Cmd.Parameters.AddWithValue("@VOCEDIRICAVO", VoceDiRicavo & "")
            Cmd.Parameters.AddWithValue("@EDIZIONEDISTINTA", EdizioneDistinta & "")
            Cmd.Parameters.AddWithValue("@CATEGRAE", CategRae & "")
            ' CateAdr and ImballoAdr are the only text values trimmed before binding, so " X " is
            ' stored as "X".
            Cmd.Parameters.AddWithValue("@CATEADR", (CateAdr & "").Trim)
            Cmd.Parameters.AddWithValue("@IMBALLOADR", (ImballoAdr & "").Trim)
            Cmd.Parameters.AddWithValue("@SCOMPARTO", Scomparto & "")
            Cmd.Parameters.AddWithValue("@CATEGCONAI", CategConai & "")
            Cmd.Parameters.AddWithValue("@CENTRODICOSTO", CentroDiCosto & "")
            Cmd.Parameters.AddWithValue("@CODONU", CodONU & "")
            Cmd.Parameters.AddWithValue("@CODICE", Codice & "")
            ' Exactly one row must change. Zero rows (code not stored as given) or more than one
            ' both raise, and the method returns False.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaProdotto_" & Codice)
            End If

            Dim ModificaIDELConto As Boolean = True

            If (myProdottoPadre.Ditta & "").Trim = "" Then
                ModificaIDELConto = False
            End If

            ' Children are rewritten only for a non-blank grid code. A code of spaces is blank
            ' here, yet it also fails the untrimmed test on the ElseIf, so no grid work is done
            ' for it. Nested calls for children pass "" as the grid code, which keeps them out of
            ' this loop, so the recursion goes only one level deep.
            If (CodiceGriglia & "").Trim <> "" Then
                'PER OGNI PRODOTTO IDEL DEVO MODIFICARE DI CONSEGUENZA
                For Each myProdottoFiglio As Prodotto In RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, myProdottoPadre.CodiceParte1, myProdottoPadre.CodiceParte2)

                    ' The list is looked up by the parent's own code parts, so the parent is
                    ' skipped by comparing codes.
                    If myProdottoFiglio.Codice <> myProdottoPadre.Codice Then
                        Dim myDescrizione As String = Nothing
                        ' A child keeps its own description unless it still equals the parent's
                        ' old one. If the parent "Bolt" is renamed "Screw", a child "Bolt" becomes
                        ' "Screw" and a child "Bolt red" stays as it is. The same rule applies to
                        ' the short description and the EAN below.
                        If myProdottoFiglio.Descrizione = myProdottoPadre.Descrizione Then
                            myDescrizione = Descrizione
                        Else
                            myDescrizione = myProdottoFiglio.Descrizione
                        End If

                        Dim myClasseMerceologica As String = Nothing
                        ' For every field controlled by ParametriDaCopiareGriglia, a false flag
                        ' leaves the local value Nothing. The nested update then writes it as an
                        ' empty string, so unflagged text fields are emptied on the child rather
                        ' than kept.
                        If ParametriDaCopiareGriglia.ClasseMerceologica = True Then
                            myClasseMerceologica = ClasseMerceologica
                        End If


                        Dim myUM As String = Nothing
                        Dim myUMTecnica As String = Nothing
                        ' When UM is not copied, the child's unit ratio is written as 1, not left
                        ' at its stored value.
                        Dim myRapportoUM As Decimal = 1
                        If ParametriDaCopiareGriglia.UM = True Then
                            myUM = UM
                            myUMTecnica = UMTecnica
                            myRapportoUM = RapportoUM
                        End If

                        Dim myFornitoreSuggerito As String = Nothing
                        If ParametriDaCopiareGriglia.FornitoreSuggerito = True Then
                            myFornitoreSuggerito = FornitoreSuggerito
                        End If

                        Dim myCodiceCommerciale As String = Nothing
                        If ParametriDaCopiareGriglia.CodiceCommerciale = True Then
                            myCodiceCommerciale = CodiceCommerciale
                        End If

                        Dim myDimensioni As String = Nothing
                        If ParametriDaCopiareGriglia.Dimensioni = True Then
                            myDimensioni = Dimensioni
                        End If

                        Dim myUMPeso As String = Nothing
                        ' myPeso is a String holding the parent's Decimal. It is converted back to
                        ' Decimal at the nested call through Option Strict Off.
                        Dim myPeso As String = Nothing
                        If ParametriDaCopiareGriglia.Peso = True Then
                            myUMPeso = UMPeso
                            myPeso = Peso
                        End If

                        Dim myMateriale As String = Nothing
                        If ParametriDaCopiareGriglia.Materiale = True Then
                            myMateriale = Materiale
                        End If

                        Dim myFormato As String = Nothing
                        If ParametriDaCopiareGriglia.Formato = True Then
                            myFormato = Formato
                        End If

                        Dim myMarca As String = Nothing
                        If ParametriDaCopiareGriglia.Marca = True Then
                            myMarca = Marca
                        End If

                        Dim myCaratteristiche As String = Nothing
                        If ParametriDaCopiareGriglia.Caratteristiche = True Then
                            myCaratteristiche = Caratteristiche
                        End If

                        Dim myAssoggettamentoIvaAcquisti As String = Nothing
                        If ParametriDaCopiareGriglia.AssoggettamentoIvaAcquisti = True Then
                            myAssoggettamentoIvaAcquisti = AssoggettamentoIvaAcquisti
                        End If

                        Dim myAssoggettamentoIvaVendita As String = Nothing
                        If ParametriDaCopiareGriglia.AssoggettamentoIvaVendita = True Then
                            myAssoggettamentoIvaVendita = AssoggettamentoIvaVendita
                        End If

                        Dim myFamiglia As String = Nothing
                        If ParametriDaCopiareGriglia.Famiglia = True Then
                            myFamiglia = Famiglia
                        End If

                        Dim myGruppo As String = Nothing
                        If ParametriDaCopiareGriglia.Gruppo = True Then
                            myGruppo = Gruppo
                        End If

                        Dim mySottoGruppo As String = Nothing
                        If ParametriDaCopiareGriglia.SottoGruppo = True Then
                            mySottoGruppo = SottoGruppo
                        End If

                        Dim myCriterioPubblicazione As String = Nothing
                        If ParametriDaCopiareGriglia.CriterioPubblicazione = True Then
                            myCriterioPubblicazione = CriterioPubblicazione
                        End If

                        Dim myTariffaDoganale As String = Nothing
                        If ParametriDaCopiareGriglia.TariffaDoganale = True Then
                            myTariffaDoganale = TariffaDoganale
                        End If

                        Dim myOrigineMerce As String = Nothing
                        ' One flag controls both the goods origin and the preferential origin.
                        ' When it is off, the child is given OriginePreferenziale.NonEU.
                        Dim myOriPrefEu As OriginePreferenziale = OriginePreferenziale.NonEU
                        If ParametriDaCopiareGriglia.OrigineMerce = True Then
                            myOrigineMerce = OrigineMerce
                            myOriPrefEu = OriPrefEu
                        End If

                        ' LottoMinimo is turned into text here and back into Decimal at the nested
                        ' call. UtilizzaMultipliLottoMin follows the same flag.
                        Dim myLottoMinimo As String = Nothing
                        Dim myUtilizzaMultipliLottoMin As String = Nothing
                        If ParametriDaCopiareGriglia.LottoMinimo = True Then
                            myLottoMinimo = LottoMinimo
                            myUtilizzaMultipliLottoMin = UtilizzaMultipliLottoMin
                        End If

                        Dim myMagazzinoPrelievoDefault As String = Nothing
                        If ParametriDaCopiareGriglia.MagazzinoPrelievoDefault = True Then
                            myMagazzinoPrelievoDefault = MagazzinoPrelievoDefault
                        End If

                        Dim myContoStandardAcquisti As String = Nothing
                        Dim myContoStandardVendite As String = Nothing
                        ' A single ContoStandard flag governs both the purchase and the sales
                        ' standard accounts.
                        If ParametriDaCopiareGriglia.ContoStandard = True Then
                            myContoStandardAcquisti = ContoStandardAcquisti
                            myContoStandardVendite = ContoStandardVendite
                        End If


                        Dim myVoceCosto As String = Nothing
                        If ParametriDaCopiareGriglia.VoceDiCosto = True Then
                            myVoceCosto = VoceCosto
                        End If

                        Dim myCentroDiCosto As String = Nothing
                        If ParametriDaCopiareGriglia.CentroDiCosto = True Then
                            myCentroDiCosto = CentroDiCosto
                        End If

                        Dim myPesoLordo As String = Nothing
                        If ParametriDaCopiareGriglia.PesoLordo = True Then
                            myPesoLordo = PesoLordo
                        End If

                        Dim myDescrizioneBreve As String = Nothing
                        If myProdottoFiglio.DescrizioneBreve = myProdottoPadre.DescrizioneBreve Then
                            myDescrizioneBreve = DescrizioneBreve
                        Else
                            myDescrizioneBreve = myProdottoFiglio.DescrizioneBreve
                        End If

                        Dim m_eanValue As String = Nothing
                        If myProdottoFiglio.Ean13 = myProdottoPadre.Ean13 Then
                            m_eanValue = EAN13
                        Else
                            m_eanValue = myProdottoFiglio.Ean13
                        End If

                        Dim myVoceDiRicavo As String = Nothing
                        If ParametriDaCopiareGriglia.VoceDiRicavo = True Then
                            myVoceDiRicavo = VoceDiRicavo
                        End If


                        ' ParametriDaCopiareGriglia is passed as Nothing; the nested call never
                        ' reads it, because it skips the child loop. ProdottoSostitutivo and
                        ' CodiceGriglia are sent as "". Dimensions, volume, editions, Cespite,
                        ' Obsoleto, the CONAI and RAE values, level, type, line, fiscal category,
                        ' Kit and CodONU always come from the parent. ADR data, pieces per pack
                        ' and pallet, compartment, footprint area and volume, CONAI category and
                        ' ADR packaging come from the child's own record, so they are rewritten
                        ' unchanged.
                        Dim myRagCreazioneEd As Boolean = ModificaProdotto( _
                            DBdata, DBdataTran, myProdottoFiglio.Codice, _
                            myDescrizione, _
                            myClasseMerceologica, _
                            myUM, myUMTecnica, myRapportoUM, myFornitoreSuggerito, _
                            myCodiceCommerciale, myDimensioni, myUMPeso, myPeso, _
                            myMateriale, myFormato, myDescrizioneBreve, myMarca, _
                            myCaratteristiche, myAssoggettamentoIvaAcquisti, myAssoggettamentoIvaVendita, _
                            Nothing, myFamiglia, myGruppo, mySottoGruppo, _
                            myCriterioPubblicazione, myTariffaDoganale, _
                            myOrigineMerce, myLottoMinimo, myUtilizzaMultipliLottoMin, _
                            myMagazzinoPrelievoDefault, myContoStandardAcquisti, _
                            myContoStandardVendite, DimensioniLun, DimensioniLar, DimensioniAlt, _
                            Volume, EdizioneTavola, Cespite, Obsoleto, DataObsolescenza, "", PesoConai, _
                            UsaXCalcConai, LivelloProd, Tipologia, CodiceLineaCommer, m_eanValue, _
                            CodCateFisc, Rae, UtilConf, myVoceCosto, "", myPesoLordo, myVoceDiRicavo, _
                            Kit, EdizioneDistinta, CategRae, PesoRae, myProdottoFiglio.UsaAdr, _
                            myProdottoFiglio.CateAdr, myProdottoFiglio.PezziConf, myProdottoFiglio.PezziPallet, _
                            myProdottoFiglio.Scomparto, myProdottoFiglio.AreaIngombro, myProdottoFiglio.VolumeIngombro, _
                            myProdottoFiglio.CategConai, myCentroDiCosto, myOriPrefEu, CodONU, myProdottoFiglio.ImballoAdr)

                        ' One failing child makes this whole call return False. Children already
                        ' updated stay pending in the transaction until the caller rolls it back.
                        If myRagCreazioneEd = False Then
                            Throw New Exception("er_ModificaProdottoFiglio")
                        End If
                    End If
                Next

                'SE IL CODICE GRIGLIA E' VUOTO
            ElseIf CodiceGriglia = "" And myProdottoPadre.CodiceGriglia <> "" Then
                '******************** RIMUOVO LA GRIGLIA SE E' STATO SGANCIATO ******************
                Dim myEditionIdel As ArrayList
                ' Children are found by the parent's code parts. In a nested call for a child,
                ' myProdottoPadre is that child's record, so this branch also runs for a child
                ' whose stored grid code was not empty.
                myEditionIdel = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, myProdottoPadre.CodiceParte1, myProdottoPadre.CodiceParte2)
                Dim CodEditionFiglio As String = ""
                Dim ValoriEditionFiglio As New ArrayList
                For Each myProdottoFiglio As Prodotto In myEditionIdel
                    ' Codes are added to the list in the same order as the ? marks, and they are
                    ' bound in that order below.
                    If myProdottoFiglio.Codice <> myProdottoPadre.Codice Then
                        ValoriEditionFiglio.Add(myProdottoFiglio.Codice & "")
                        CodEditionFiglio &= "?,"
                    End If
                Next
                ' Removes the comma left after the last mark, so "?,?," becomes "?,?".
                If CodEditionFiglio.EndsWith(",") = True Then
                    CodEditionFiglio = CodEditionFiglio.TrimEnd(","c)
                End If
                ' A list without variants leaves no placeholders, so the update is skipped
                ' instead of sending "IN ()".
                If (CodEditionFiglio.Trim <> "") Then
                    ' The parent is left out, so the number of ? marks matches the variant
                    ' list. With three variants the list reads "?,?,?".
                    Mycmd = "UPDATE an_prod SET DIPENDEDAGRIGLIA = 'false' WHERE CODICE IN (" & CodEditionFiglio & ")"
                    ' Each code gets its own parameter. The repeated name @CODICE does not matter,
                    ' because ODBC binds by position.
                    Cmd = New OdbcCommand(Mycmd, DBdata, DBdataTran)
                    For Each ValoreFiglio As String In ValoriEditionFiglio
                        Cmd.Parameters.AddWithValue("@CODICE", ValoreFiglio)
                    Next
                    ' At least one row must change, since every code in the list is a
                    ' variant.
                    If Cmd.ExecuteNonQuery <= 0 Then
                        Throw New Exception("er_modificaprodotto")
                    End If
                End If
                '******************** RIMUOVO I CAMPI DELLA GRIGLIA 
                Mycmd = "DELETE FROM an_prod_grgl_str WHERE CODICEGRIGLIA = ?"
                ' The grid tables are keyed by the parent product's code, not by the grid code
                ' argument, which is empty in this branch. Row counts are not checked, so a grid
                ' with no stored structure or value rows still passes.
                Cmd = New OdbcCommand(Mycmd, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@CODICEGRIGLIA", myProdottoPadre.Codice & "")
                Cmd.ExecuteNonQuery()
                Mycmd = "DELETE FROM an_prod_grgl_val WHERE CODICEGRIGLIA = ?"
                Cmd = New OdbcCommand(Mycmd, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@CODICEGRIGLIA", myProdottoPadre.Codice & "")
                Cmd.ExecuteNonQuery()
                ' The header row goes last, after its structure rows and value rows have been
                ' removed.
                Mycmd = "DELETE FROM an_prod_grgl_head WHERE CODICE = ?"
                Cmd = New OdbcCommand(Mycmd, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@CODICE", myProdottoPadre.Codice & "")
                Cmd.ExecuteNonQuery()
            End If

            ' True here only means the statements ran. Nothing is committed until the method that
            ' owns the transaction commits.
            Return True 'Confermo il salvataggio
        Catch ex As Exception
            ' Any exception, including those raised above for row counts or child failures, is
            ' logged and returned as False. The transaction is left for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same open, begin, delegate, commit-or-rollback pattern as the public
    ''' ModificaProdotto, and passes the dimension, volume and weight values to the overload that
    ''' takes a connection and transaction.
    ''' </summary>
    Public Function ModificaDimensioniArticoli(ByVal Codice As String, _
                                            ByVal Dimensioni As String, _
                                            ByVal Lunghezza As Decimal, _
                                            ByVal Larghezza As Decimal, _
                                            ByVal Altezza As Decimal, _
                                            ByVal AreaIngombro As Decimal, _
                                            ByVal Volume As Decimal, _
                                            ByVal VolumeIngombro As Decimal, _
                                            ByVal Peso As Decimal, _
                                            ByVal PesoConai As Decimal) As Boolean

        ' Created outside the Try, so the Finally block can close it even when opening fails.
        Dim myCnAZ As New OdbcConnection
        Dim myTransationAz As OdbcTransaction = Nothing
        Try
            Dim myRag As Boolean
            myCnAZ.ConnectionString = Login.DBAziendaString
            myCnAZ.Open()
            myTransationAz = myCnAZ.BeginTransaction

            myRag = ModificaDimensioniArticoli(myCnAZ, _
                                              myTransationAz, _
                                              Codice, _
                                              Dimensioni, _
                                              Lunghezza, _
                                              Larghezza, _
                                              Altezza, _
                                              AreaIngombro, _
                                              Volume, _
                                              VolumeIngombro, _
                                              Peso, _
                                              PesoConai)
            ' A False result is turned into an exception so the Catch rolls back whatever the
            ' inner call wrote.
            If myRag = False Then
                Throw New Exception("er_ModificaDimensioniArticoli_" & Codice)
            End If
            ' The commit happens only after the inner call reports success.
            myTransationAz.Commit()
            myCnAZ.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so Rollback is
            ' called only when one was started.
            If Not myTransationAz Is Nothing Then myTransationAz.Rollback()
            Return False
        Finally
            ' On the success path the connection is already closed, so this acts only after an
            ' error.
            If myCnAZ.State <> ConnectionState.Closed Then
                myCnAZ.Close()
            End If
        End Try
    End Function

End Class
