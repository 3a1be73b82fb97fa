' Validates a picking list sent to the warehouse web service and, when nothing fails, records it
' as a movement list with its rows and withdrawals. A single private function on the partial
' Warehouse class does the work in two passes. The validation pass resolves products, lots,
' warehouses, locations, stock, complaints and packing codes. The write pass then inserts
' everything through the caller's connection and transaction. Dictionaries and hashtables built at
' the start act as per-call caches shared by both passes, and each outcome returns to the caller
' through ErrorType flags on the list, its rows and its withdrawals.
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.Odbc
Imports System.Data.SqlClient

Imports PWReport
Imports PWReport.PWReports
Imports TelnoVan.TelnoVan
Imports TelnoVanWS.Warehouse
Imports PWPasswordManager.PWPasswordManager
Imports PWPasswordManager.PWPasswordManager.Struttura
Imports ObnoNo
Imports System.ServiceModel
Imports Newtonsoft.Json
Imports System.ServiceModel.Activation
Imports System.Runtime.Caching
Imports System.Globalization

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse


    ''' <summary>
    ''' Checks every row and withdrawal of the picking list and, only when all pass, writes the
    ''' list, its rows and its withdrawals through DBData within DBDataTran. Errors are reported
    ''' through the ErrorType fields of the list, rows and withdrawals. Returns False only when an
    ''' exception reaches the outer catch. This method never commits or rolls back DBDataTran; that
    ''' is left to the caller.
    ''' </summary>
    Private Function SendPickingList_OBJ(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef PickingList As PickingList) As Boolean

        ' This separate connection serves the validation lookups outside the caller's transaction.
        ' Anything inserted through DBDataTran during validation must be read back through DBData
        ' and DBDataTran, not through DB.
        Dim DB As New OdbcConnection

        ' The outer Try spans both passes and is the only place where the method returns False.
        ' Failures raised before the row loop, such as an unknown configuration or configured
        ' location, land directly in it, so no row gets checked.
        Try

            ' The local variable has the same name as its class, so the complaint lookup in the
            ' withdrawal loop resolves to this instance, which is built from the current Login.
            Dim FunzioniReclami As New PWKernel.FunzioniReclami(Login, Nothing)
            ' Only the MODALITASECOM key of this set is consulted. Each use passes the value
            ' through Boolean.Parse, which accepts "True" or "False" in any case and throws on
            ' anything else. Inside the loops, that exception becomes an Integration flag on the
            ' row or withdrawal being checked.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' The read connection uses the company connection string from Login. It is opened
            ' inside the Try, so a failure to open reaches the outer catch. It is a separate
            ' connection and is not enlisted in DBDataTran.
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            ' The main warehouse is blank when the company parameter is missing or blank.
            ' Fictitious lots are created on this warehouse.
            Dim MagazzinoPrincipale As String = If(Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim() <> "", Login.ParametriAziendali("MAGAZZINOPRINCIPALE"), "")
            Dim ParametriGestioneMagazzino As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' The ImpostazioniPegaso / Imballi settings supply the AUTO_PRODOTTOPALLET and
            ' AUTO_PRODOTTOBOX defaults. These are applied to withdrawals only when the
            ' configuration enables packing functions.
            Dim ParametriImballi As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "Imballi", True)
            ' Running balances for warehouses with locations. The stock check fills and reduces
            ' this cache, and entries are never reloaded during the call, so after the first
            ' withdrawal an entry no longer equals the database figure.
            Dim Giacenze_UbicazioneMagazzino As New Dictionary(Of String, PWKernel.FunzioniMagazzino.GiacenzaUbicazione)
            ' Running lot balances, keyed by the lot-stock key as a string. An entry is filled the
            ' first time its key is read and is reduced by each traced withdrawal that uses it.
            Dim Lotti As New Dictionary(Of String, PWKernel.FunzioniControlloQualita.GiacenzaLotto)
            ' Warehouse-level balances for untraced products in warehouses without locations. Like
            ' Lotti, each entry is read once and then reduced in memory.
            Dim GiacenzaProdottoAMagazzino As New Dictionary(Of String, PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino)
            ' Complaints validated for the complaint-driven list type, keyed by withdrawal ID. The
            ' write pass reads them back to attach each complaint's key to its withdrawal.
            Dim Reclami As New Dictionary(Of String, PWKernel.FunzioniReclami.Reclamo)
            ' Warehouse records by code. The origin, destination, group and LE steps all share
            ' this cache, so a code already stored is not read from the database again.
            Dim Magazzini As New Dictionary(Of String, PWKernel.FunzioniMagazzino.Magazzino)
            ' Location records by code. The origin and destination location checks both add to and
            ' read from this cache.
            Dim Ubicazioni As New Dictionary(Of String, PWKernel.FunzioniMagazzino.Ubicazione)
            ' Prodotto holds the product of the row being processed. It is reassigned near the
            ' start of every row in both passes, and everything after the product lookup treats it
            ' as the current row's product.
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = Nothing
            Dim Ubicazione As PWKernel.FunzioniMagazzino.Ubicazione
            ' Products cached across rows. The write pass takes each row's product from here
            ' instead of reading the database again.
            Dim Prodotti As New Dictionary(Of String, PWKernel.FunzioniProdotti.Prodotto)
            ' Maps a product code to its quality parameters. The write pass reads the
            ' Tracciabilita flag from this same table.
            Dim ParametriControlloQualitaProdotto As Hashtable = New Hashtable
            ' Maps a group code to an ArrayList of its member warehouses. The same table is also
            ' passed to ControlloMagazzinoLE and ControlloMagazzinoDaLE.
            Dim ListaMagazziniGruppo As Hashtable = New Hashtable
            ' Extra-parameter configuration for an_prod_pa. With MODALITASECOM, it supplies the
            ' barcode fields used to find a product whose code is unknown.
            Dim ListaParametriAggiuntiviConfigurati As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(DB, "an_prod_pa", True)
            ' Reassigned for each row. Every withdrawal of that row reads it, and the write pass
            ' reads it again.
            Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = Nothing
            ' Chiave starts as the list key sent by the caller. A value of zero or less means a
            ' new list: the write pass inserts one and replaces Chiave with the new key, which
            ' every row insert and the final status and time updates then use.
            Dim Chiave As Integer = PickingList.Key
            Dim SetNeedUpdate As Boolean = False
            Dim UbicazioneDestinazione As PWKernel.FunzioniMagazzino.Ubicazione
            Dim UbicazioneDefaultPrelievo As PWKernel.FunzioniMagazzino.Ubicazione
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto
            Dim MagazzinoOrigine As PWKernel.FunzioniMagazzino.Magazzino
            Dim ListaMagDefault As PWKernel.FunzioniMagazzino.ListaMagazzinoDefault

            ' The configuration is optional, but when a code is given it must exist. Its origin
            ' and destination locations, when set, must also exist, because they serve as defaults
            ' for rows and withdrawals.
            If (If(PickingList.ConfigurationCode, "")).Trim() <> "" Then
                'controllo che esista la configurazione
                ListaMagDefault = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DB, PickingList.ConfigurationCode)
                ' A configuration code that finds nothing throws here, before any row is touched.
                ' The outer catch then flags the list as Integration and returns False.
                If (If(ListaMagDefault.Codice, "")).Trim() = "" Then
                    Throw New Exception($"er_RecuperaConfigurazioneListaDefault_{PickingList.ConfigurationCode}")
                End If
                If (If(ListaMagDefault.UbicazioneOrigine, "")).Trim() <> "" Then
                    ' The configured origin location has two later uses: it is the last fallback
                    ' for a withdrawal's origin location, and it is the default origin location
                    ' for new rows in the write pass.
                    UbicazioneDefaultPrelievo = FunzioniMagazzino.RecuperaUbicazione(DB, ListaMagDefault.UbicazioneOrigine)
                    If (If(UbicazioneDefaultPrelievo.Codice, "")).Trim() = "" Then
                        Throw New Exception($"er_RecuperaUbicazioneOrigine_ConfiugrazioneLista_{ListaMagDefault.UbicazioneOrigine}")
                    End If
                End If
                If (If(ListaMagDefault.UbicazioneDestinazione, "")).Trim() <> "" Then
                    ' The configured destination location likewise becomes the last fallback for
                    ' withdrawal destination locations and the default destination location for
                    ' new rows.
                    UbicazioneDestinazione = FunzioniMagazzino.RecuperaUbicazione(DB, ListaMagDefault.UbicazioneDestinazione)
                    If (If(UbicazioneDestinazione.Codice, "")).Trim() = "" Then
                        Throw New Exception($"er_RecuperaUbicazioneDestinazione_ConfigurazioneLista_{ListaMagDefault.UbicazioneDestinazione}")
                    End If
                End If
            End If

            ' Every row is added back, failed or not, in the order received. The rebuilt list
            ' replaces PickingList.RowsList, so the caller gets the same rows back with their
            ' flags.
            Dim RowsList As New List(Of PickingList_Row)
            ' A list with no rows goes straight to the write pass. A Nothing RowsList makes For
            ' Each throw into the outer catch.
            For Each PickingListRow As PickingList_Row In PickingList.RowsList
                ' Flags are reset so that only problems found in this call are reported.
                PickingListRow.ErrorType = ErrorTypeRow.NoError
                ' Failures in the row's own checks (key, product, quality parameters) happen
                ' before the withdrawal loop. This row's catch handles them, so the row's
                ' withdrawals are skipped and the next row is checked.
                Try

                    ' A row with a key must match an existing movement list row. It is then
                    ' updated instead of inserted.
                    If PickingListRow.Key > 0 Then
                        ' The key is checked through the read connection, so the movement list row
                        ' must already exist in the database. Its contents are not compared with
                        ' the request.
                        If Not FunzioniMagazzino.RecuperaRigaListaMovimentazione(DB, PickingListRow.Key).Chiave > 0 Then
                            PickingList.ErrorType = ErrorTypeList.Integration
                            PickingListRow.ErrorType = ErrorTypeRow.KeyError
                            Throw New Exception($"er_RecuperaRigaListaMovimentazione_{PickingListRow.Key}")
                        End If
                    End If

                    Dim ParametriLotti As New Hashtable
                    ' The cache is tested with the trimmed code. On a hit, no database read
                    ' happens for this row.
                    If Prodotti.ContainsKey((If(PickingListRow.ProductCode, "")).Trim()) Then
                        Prodotto = Prodotti((If(PickingListRow.ProductCode, "")).Trim())
                    Else
                        ' The first lookup uses the read connection and the trimmed code. A blank
                        ' Codice on the result is what the code treats as "not found", both for
                        ' the barcode branch and for the check below.
                        Prodotto = FunzioniProdotti.PrelevaProdotto(DB, (If(PickingListRow.ProductCode, "")).Trim(), False, False)
                        ' With MODALITASECOM, an unknown product code is searched for in every
                        ' configured field whose name starts with BARCODE, and the first non-blank
                        ' match becomes the product code. That product is read through the
                        ' transaction.
                        If If(Prodotto.Codice, "") = "" AndAlso Parametri.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parametri("MODALITASECOM")) Then

                            ' An empty configuration list for an_prod_pa aborts the row without
                            ' setting a specific flag, so the row catch records it as Integration.
                            If Not ListaParametriAggiuntiviConfigurati.Count > 0 Then Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                            Dim BarcodeRecuperato As String = ""
                            For Each parametroConfigurato As Object In ListaParametriAggiuntiviConfigurati
                                Dim ConfigurazioneParametroAgg As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg = CType(parametroConfigurato, PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg)
                                ' StartsWith is case-sensitive here. Fields such as BARCODE1 or
                                ' BARCODE_EAN match, but barcode1 does not.
                                If ConfigurazioneParametroAgg.Campo.StartsWith("BARCODE") Then
                                    ' The configured fields are tried one at a time, in the order
                                    ' the configuration list returns them. Each call passes the
                                    ' sent code, the field name and "CODICE".
                                    BarcodeRecuperato = Utility.GetCodeValue(Login.DBAziendaString, ConfigurazioneParametroAgg.NomeTabella, PickingListRow.ProductCode.Trim(), ConfigurazioneParametroAgg.Campo, "CODICE", True, Nothing, "")
                                    If (If(BarcodeRecuperato, "")).Trim <> "" Then Exit For
                                End If
                            Next
                            Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, (If(BarcodeRecuperato, "")).Trim(), False, False)
                        End If
                        ' Both the direct lookup and the barcode lookup end at this check. The
                        ' list flag is set as well, so the write pass is skipped.
                        If (If(Prodotto.Codice, "")).Trim() = "" Then
                            PickingList.ErrorType = ErrorTypeList.Integration
                            PickingListRow.ErrorType = ErrorTypeRow.ProductError
                            Throw New Exception($"er_PrelevaProdotto_{PickingListRow.ProductCode}")
                        End If
                        ' Later rows with the same product code reuse this product without another
                        ' lookup.
                        Prodotti.Add(PickingListRow.ProductCode, Prodotto)
                    End If

                    ' Quality parameters are cached per product. The Tracciabilita flag decides
                    ' whether a lot is required.
                    If ParametriControlloQualitaProdotto.ContainsKey(Prodotto.Codice) Then
                        ParametriControlloQualita = CType(ParametriControlloQualitaProdotto(Prodotto.Codice), PWKernel.FunzioniProdotti.ParametriControlloQualita)
                    Else
                        ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DB, Prodotto.Codice)
                        ParametriControlloQualitaProdotto.Add(Prodotto.Codice, ParametriControlloQualita)
                    End If

                    ' A fresh list collects the withdrawals as they are processed. It replaces the
                    ' row's WithdrawalsList only once the loop finishes, which happens unless
                    ' something escapes a withdrawal's own catch.
                    Dim PickingListRow_WithdrawalList As New List(Of PickingList_Row_Withdrawal)
                    ' Each withdrawal is checked on its own but shares the caches and running
                    ' balances with every other withdrawal of the list. The order of the
                    ' withdrawals therefore decides which one reports a shortage.
                    For Each PickingListRow_Withdrawal As PickingList_Row_Withdrawal In PickingListRow.WithdrawalsList
                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.NoError
                        ' Resetting the header stops the previous withdrawal's lot from being
                        ' reused. Without the reset, a withdrawal with no lot would pass that lot
                        ' to the traced-lot check and the stock lookup further down.
                        TestataLotto = Nothing
                        Try
                            ' Both keys start at zero. A withdrawal for an untraced product
                            ' without a lot reaches the write pass with a zero header key.
                            Dim IdTestataLotto As Integer = 0
                            Dim IdGiacenzaLotto As Integer = 0

                            ' A lot number made only of zeros, as long as LunghezzaNumeroLotto, is
                            ' the placeholder for "no real lot". For example, with a length of 6,
                            ' "000000" is handled by the fictitious-lot branch below and not here.
                            If (If(PickingListRow_Withdrawal.LotNumber, "")).Trim() <> "" AndAlso PickingListRow_Withdrawal.LotNumber.Trim() <> "".PadLeft(Me.LunghezzaNumeroLotto, "0"c) Then
                                ' The lot is looked up first by internal lot number for the
                                ' product. If that fails, it is looked up as an external parent
                                ' lot for the list's Entity.
                                TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DB, PickingListRow_Withdrawal.LotNumber.Trim(), Prodotto.Codice)
                                If Not TestataLotto.Chiave > 0 Then
                                    ' The external lookup covers parent lots only and is scoped by
                                    ' the list's Entity and the product code as sent.
                                    TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, PickingListRow.ProductCode, PWKernel.FunzioniControlloQualita.TipoLotto.Padre, PickingListRow_Withdrawal.LotNumber.Trim(), PickingList.Entity)

                                    ' With MODALITASECOM enabled, an unknown external lot is
                                    ' created from the lot and expiry dates sent with the
                                    ' withdrawal. Both dates use the dd/MM/yy format, and
                                    ' two-digit years are resolved by the calendar's
                                    ' TwoDigitYearMax. Boolean.Parse throws if the parameter is
                                    ' not "True" or "False".
                                    If TestataLotto.Chiave <= 0 AndAlso Parametri.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parametri("MODALITASECOM")) Then

                                        ' A blank or Nothing LotDate is rejected as ErrorLotDate,
                                        ' because VB's = treats Nothing like "". A non-blank
                                        ' LotDate that is not in dd/MM/yy makes ParseExact throw
                                        ' before IsDate runs, so that withdrawal ends with
                                        ' Integration instead of ErrorLotDate.
                                        If PickingListRow_Withdrawal.LotDate = "" OrElse Not Utility.IsDate(DateTime.ParseExact(PickingListRow_Withdrawal.LotDate, "dd/MM/yy", New DateTimeFormatInfo).ToString("yyyyMMdd")) Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                                            PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.ErrorLotDate
                                            Throw New Exception($"er_datalottononvalida_{PickingListRow.ProductCode}_{PickingListRow_Withdrawal.LotDate}")
                                        End If
                                        ' Dates are compared as fixed-width yyyyMMdd strings, and
                                        ' these sort in calendar order. An expiry earlier than the
                                        ' lot date is rejected.
                                        If Not (PickingListRow_Withdrawal.LotExpDate <> "" _
                                            AndAlso Utility.IsDate(DateTime.ParseExact(PickingListRow_Withdrawal.LotExpDate, "dd/MM/yy", New DateTimeFormatInfo).ToString("yyyyMMdd"))) _
                                            OrElse DateTime.ParseExact(PickingListRow_Withdrawal.LotExpDate, "dd/MM/yy", New DateTimeFormatInfo).ToString("yyyyMMdd") < DateTime.ParseExact(PickingListRow_Withdrawal.LotDate, "dd/MM/yy", New DateTimeFormatInfo).ToString("yyyyMMdd") Then
                                            ' Reaching this line means the expiry was blank, not a
                                            ' date, or earlier than the lot date. For lot date
                                            ' 15/03/24 and expiry 01/03/24 the strings are
                                            ' 20240315 and 20240301; the expiry sorts lower, so
                                            ' the withdrawal is rejected. An expiry equal to the
                                            ' lot date passes. An unreadable expiry throws in
                                            ' ParseExact instead.
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                                            PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.ErrorLotExpDate
                                            Throw New Exception($"er_datalottoscadenzanonvalida_{PickingListRow.ProductCode}_{PickingListRow_Withdrawal.LotDate}")
                                        End If
                                        ' The new header takes the row's total Quantity and the
                                        ' list's origin warehouse, with Documento as the origin
                                        ' reference type.
                                        IdTestataLotto = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, PWKernel.FunzioniControlloQualita.TipoLotto.Padre, PickingListRow_Withdrawal.LotNumber, PickingList.Entity, Prodotto.Codice, PickingList.OriginWarehouse, CInt(DateTime.ParseExact(PickingListRow_Withdrawal.LotDate, "dd/MM/yy", New DateTimeFormatInfo).ToString("yyyyMMdd")), CInt(DateTime.ParseExact(PickingListRow_Withdrawal.LotExpDate, "dd/MM/yy", New DateTimeFormatInfo).ToString("yyyyMMdd")), PickingListRow.Quantity, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Documento, 0, 0, "")
                                        'inserisco il lotto non trovato
                                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, IdTestataLotto)
                                    End If

                                    ' Without MODALITASECOM, any lot that is unknown by both its
                                    ' internal and its external number ends here.
                                    If Not TestataLotto.Chiave > 0 Then
                                        PickingList.ErrorType = ErrorTypeList.Integration
                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                        Throw New Exception($"er_RecuperaTestataLotto_{TestataLotto.Chiave}_{PickingListRow.ProductCode}_{PickingListRow_Withdrawal.LotNumber.Trim()}")
                                    End If
                                End If

                                ' A lot found by number must belong to the row's product. The
                                ' comparison ignores case and surrounding spaces.
                                If TestataLotto.CodiceProdotto.ToUpper.Trim <> PickingListRow.ProductCode.ToUpper.Trim Then
                                    PickingList.ErrorType = ErrorTypeList.Integration
                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                    Throw New Exception($"er_lotto_{TestataLotto.LottoInterno}_nonAssociatoAProdotto_{PickingListRow.ProductCode.Trim}")
                                End If

                                ' When the configuration has BloccaFittizio set, fictitious lots
                                ' are rejected even when they are found by lot number.
                                If ListaMagDefault.BloccaFittizio And TestataLotto.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.Fittizio Then
                                    PickingList.ErrorType = ErrorTypeList.Integration
                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                    Throw New Exception($"er_Fittizio_non_consentito_{TestataLotto.Chiave}_{PickingListRow.ProductCode}_{PickingListRow_Withdrawal.LotNumber}")
                                End If

                                ' The header key is kept for the stock lookups. It is stored on
                                ' the withdrawal at the end of validation, so the write pass needs
                                ' no further lookup.
                                IdTestataLotto = TestataLotto.Chiave
                                ' With UsaGruppoMagazzino, the origin is chosen in this order: the
                                ' lot's own warehouse, then the product's default pick warehouse,
                                ' then the configuration's origin, then the row's origin. The
                                ' destination is then adjusted through the origin's MagazzinoLE
                                ' warehouse.
                                If ListaMagDefault.UsaGruppoMagazzino Then
                                    ' Both variables start from the row's current warehouses. When
                                    ' no rule changes them, the same values are written back.
                                    Dim MagOrigine As String = PickingListRow.OriginWarehouse
                                    Dim MagDest As String = PickingListRow.DestinationWarehouse
                                    Dim IsUbicazioneEffettuata As Boolean = False
                                    Dim ListaMagazziniDaGruppoMagazziniO As ArrayList = Nothing
                                    Dim oMagazzino As PWKernel.FunzioniMagazzino.Magazzino = Nothing
                                    Dim LeMagazzino As PWKernel.FunzioniMagazzino.Magazzino = Nothing
                                    ' Only a found header with a non-blank warehouse takes this
                                    ' branch. When that warehouse already equals MagOrigine,
                                    ' nothing changes, and the product default and configuration
                                    ' fallbacks are not consulted either.
                                    If TestataLotto.Chiave > 0 AndAlso (If(TestataLotto.MagazzinoOrigine, "")).Trim() <> "" Then
                                        ' Only for company 0000000002, a lot whose origin
                                        ' warehouse is CQ is treated as coming from warehouse 01
                                        ' before any of the checks below.
                                        If Login.Azienda = "0000000002" AndAlso TestataLotto.MagazzinoOrigine = "CQ" Then
                                            TestataLotto.MagazzinoOrigine = "01"
                                        End If
                                        ' When the row already names the lot's warehouse as its
                                        ' origin, that origin is kept and no group checks run.
                                        If MagOrigine <> TestataLotto.MagazzinoOrigine Then
                                            ' The lot's warehouse record is needed for its group
                                            ' code and as the candidate origin.
                                            If Magazzini.ContainsKey(TestataLotto.MagazzinoOrigine) Then
                                                oMagazzino = Magazzini(TestataLotto.MagazzinoOrigine)
                                            Else
                                                oMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, TestataLotto.MagazzinoOrigine)
                                                If (If(oMagazzino.Codice, "")).Trim() = "" Then
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                    Throw New Exception($"er_PWLotto_RecuperaInformazioniMazzino_PWLotto_MagazzinoOrigine_{TestataLotto.MagazzinoOrigine}")
                                                End If
                                                Magazzini.Add(TestataLotto.MagazzinoOrigine, oMagazzino)
                                            End If

                                            ' When the configured origin is the lot's own
                                            ' warehouse, it is accepted without checking groups.
                                            If ListaMagDefault.MagazzinoOrigine = TestataLotto.MagazzinoOrigine Then
                                                'AssegnoMagazzinoOrigine
                                                MagOrigine = oMagazzino.Codice
                                                ' For example, a lot in warehouse 02 with configured
                                                ' origin 02 gives MagOrigine 02, and the group and
                                                ' LE checks below are skipped.
                                                IsUbicazioneEffettuata = True
                                            End If

                                            ' When the configured origin belongs to the same
                                            ' warehouse group as the lot's warehouse, the lot's
                                            ' warehouse becomes the origin. Group member lists are
                                            ' cached per group code for the rest of the call.
                                            If Not IsUbicazioneEffettuata Then
                                                ' Member lists are cached by group code. A Nothing
                                                ' group code makes the Hashtable lookup throw, and
                                                ' the withdrawal catch flags that as Integration.
                                                If ListaMagazziniGruppo.ContainsKey(oMagazzino.CodiceGruppo) Then
                                                    ListaMagazziniDaGruppoMagazziniO = CType(ListaMagazziniGruppo.Item(oMagazzino.CodiceGruppo), ArrayList)
                                                Else
                                                    ListaMagazziniDaGruppoMagazziniO = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DB, oMagazzino.CodiceGruppo)
                                                    ' Only Nothing is treated as an error. An empty list
                                                    ' is accepted and matches no warehouse, which leaves
                                                    ' the decision to the LE checks.
                                                    If ListaMagazziniDaGruppoMagazziniO Is Nothing Then
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"er_PWLotto_RecuperaListaMagazziniDaGruppoMagazzino_{oMagazzino.CodiceGruppo}")
                                                    End If
                                                    ListaMagazziniGruppo.Add(oMagazzino.CodiceGruppo, ListaMagazziniDaGruppoMagazziniO)
                                                End If
                                                ' The loop scans every member without stopping
                                                ' early. On a match, the origin becomes the lot's
                                                ' warehouse, not the configured one. For example,
                                                ' with the lot in 02 and the configured origin 03 in
                                                ' the same group, MagOrigine becomes 02.
                                                For Each LeMagOrig As PWKernel.FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppoMagazziniO
                                                    If ListaMagDefault.MagazzinoOrigine = LeMagOrig.Codice Then
                                                        'AssegnoMagazzinoOrigine
                                                        MagOrigine = oMagazzino.Codice
                                                        IsUbicazioneEffettuata = True
                                                    End If
                                                Next
                                            End If
                                            ' An Ok result does not count as settled, so
                                            ' ControlloMagazzinoDaLE below still runs after it.
                                            ' Only MagazzinoAlternativoDefault stops the chain. KO
                                            ' rejects the withdrawal.
                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoLE(DB, DBData, DBDataTran, Magazzini, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                ' A result other than MagazzinoAlternativoDefault,
                                                ' Ok or KO matches no Case. MagOrigine then keeps
                                                ' its value and the DaLE check still runs.
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        ' When MagOrigine is blank after the check, the
                                                        ' configured origin is used.
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"er_PWLotto_RecuperaInformazioniMazzinoOrigine_ControlloMagazzinoLE_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If

                                            ' The second check runs only when neither the group
                                            ' match nor ControlloMagazzinoLE settled the origin.
                                            ' Its results are handled the same way.
                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoDaLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoDaLE(DB, DBData, DBDataTran, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"er_PWLotto_RecuperaInformazioniMazzinoOrigine_ControlloMagazzinoDaLE_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If
                                        End If
                                    ElseIf (If(Prodotto.MagazzinoPrelievoDefault, "")).Trim() <> "" Then
                                        ' When the row's origin already equals the product
                                        ' default, nothing changes and no checks run.
                                        If MagOrigine <> Prodotto.MagazzinoPrelievoDefault Then
                                            If Magazzini.ContainsKey(Prodotto.MagazzinoPrelievoDefault) Then
                                                oMagazzino = Magazzini(Prodotto.MagazzinoPrelievoDefault)
                                            Else
                                                oMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, Prodotto.MagazzinoPrelievoDefault)
                                                If (If(oMagazzino.Codice, "")).Trim() = "" Then
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                    Throw New Exception($"er_ObjProdotto_RecuperaInformazioniMazzino_MagazzinoPrelievoDefault_{Prodotto.MagazzinoPrelievoDefault}")
                                                End If
                                                Magazzini.Add(Prodotto.MagazzinoPrelievoDefault, oMagazzino)
                                            End If

                                            ' For example, a product default of 04 that equals a
                                            ' configured origin of 04 gives MagOrigine 04
                                            ' directly.
                                            If ListaMagDefault.MagazzinoOrigine = Prodotto.MagazzinoPrelievoDefault Then
                                                'AssegnoMagazzinoOrigine
                                                MagOrigine = oMagazzino.Codice
                                                IsUbicazioneEffettuata = True
                                            End If

                                            If Not IsUbicazioneEffettuata Then
                                                If ListaMagazziniGruppo.ContainsKey(oMagazzino.CodiceGruppo) Then
                                                    ListaMagazziniDaGruppoMagazziniO = CType(ListaMagazziniGruppo.Item(oMagazzino.CodiceGruppo), ArrayList)
                                                Else
                                                    ListaMagazziniDaGruppoMagazziniO = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DB, oMagazzino.CodiceGruppo)
                                                    If ListaMagazziniDaGruppoMagazziniO Is Nothing Then
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"er_ObjProdotto_RecuperaListaMagazziniDaGruppoMagazzino_{oMagazzino.CodiceGruppo}")
                                                    End If
                                                    ListaMagazziniGruppo.Add(oMagazzino.CodiceGruppo, ListaMagazziniDaGruppoMagazziniO)
                                                End If
                                                ' As in the lot branch, a group match makes the
                                                ' product's default warehouse the origin, not the
                                                ' configured one.
                                                For Each LeMagOrig As PWKernel.FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppoMagazziniO
                                                    If ListaMagDefault.MagazzinoOrigine = LeMagOrig.Codice Then
                                                        'AssegnoMagazzinoOrigine
                                                        MagOrigine = oMagazzino.Codice
                                                        IsUbicazioneEffettuata = True
                                                    End If
                                                Next
                                            End If

                                            ' In this branch, the LE checks receive the product's
                                            ' default warehouse where the lot branch passed the
                                            ' lot's warehouse.
                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoLE(DB, DBData, DBDataTran, Magazzini, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"er_ObjProdotto_ControlloMagazzinoLE_Origine_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If

                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoDaLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoDaLE(DB, DBData, DBDataTran, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"er_ObjProdotto_ControlloMagazzinoDaLE_Origine_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If
                                        End If
                                    ElseIf (If(ListaMagDefault.MagazzinoOrigine, "")).Trim() <> "" Then
                                        MagOrigine = ListaMagDefault.MagazzinoOrigine
                                    Else
                                        ' Otherwise the row keeps its own origin, which may be
                                        ' blank or Nothing. Nothing makes the Dictionary lookup
                                        ' below throw ArgumentNullException, which is flagged as
                                        ' Integration.
                                        MagOrigine = PickingListRow.OriginWarehouse
                                    End If

                                    ' The resolved origin must exist, because its MagazzinoLE
                                    ' field drives the destination rules below.
                                    If Magazzini.ContainsKey(MagOrigine) Then
                                        MagazzinoOrigine = Magazzini(MagOrigine)
                                    Else
                                        MagazzinoOrigine = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, MagOrigine)
                                        If (If(MagazzinoOrigine.Codice, "")).Trim() = "" Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                                            PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                            Throw New Exception($"1_er_RecuperaInformazioniMazzino_{MagOrigine}")
                                        End If
                                        Magazzini.Add(MagOrigine, MagazzinoOrigine)
                                    End If

                                    ' When the destination is not the origin's LE warehouse, the
                                    ' configured destination is checked against the LE warehouse's
                                    ' group. A match moves the destination to that LE warehouse.
                                    ' Otherwise the LE and DaLE checks decide, and KO rejects the
                                    ' withdrawal.
                                    If MagDest <> MagazzinoOrigine.MagazzinoLE Then
                                        ' The flag may already be True from the origin steps, so
                                        ' it is reset before the destination steps reuse it. VB's
                                        ' <> treats Nothing and "" as equal, so a blank
                                        ' destination paired with a blank MagazzinoLE never enters
                                        ' this block.
                                        IsUbicazioneEffettuata = False
                                        'riprendo il magazzino LE destinazione
                                        If Magazzini.ContainsKey(MagazzinoOrigine.MagazzinoLE) Then
                                            ' The LE warehouse record supplies the group code that
                                            ' the configured destination is tested against.
                                            LeMagazzino = Magazzini(MagazzinoOrigine.MagazzinoLE)
                                        Else
                                            LeMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, MagazzinoOrigine.MagazzinoLE)
                                            If (If(LeMagazzino.Codice, "")).Trim() = "" Then
                                                PickingList.ErrorType = ErrorTypeList.Integration
                                                PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                Throw New Exception($"2_er_RecuperaInformazioniMazzino_Destinazione_{MagazzinoOrigine.MagazzinoLE}")
                                            End If
                                            Magazzini.Add(MagazzinoOrigine.MagazzinoLE, LeMagazzino)
                                        End If

                                        If ListaMagazziniGruppo.ContainsKey(LeMagazzino.CodiceGruppo) Then
                                            ListaMagazziniDaGruppoMagazziniO = CType(ListaMagazziniGruppo.Item(LeMagazzino.CodiceGruppo), ArrayList)
                                        Else
                                            ListaMagazziniDaGruppoMagazziniO = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DB, LeMagazzino.CodiceGruppo)
                                            If ListaMagazziniDaGruppoMagazziniO Is Nothing Then
                                                PickingList.ErrorType = ErrorTypeList.Integration
                                                PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                Throw New Exception($"er_RecuperaListaMagazziniDaGruppoMagazzino_MagazzinoDestinazione_{LeMagazzino.CodiceGruppo}")
                                            End If
                                            ListaMagazziniGruppo.Add(LeMagazzino.CodiceGruppo, ListaMagazziniDaGruppoMagazziniO)
                                        End If

                                        ' For example, if origin 01 has LE warehouse L1, the row's
                                        ' destination is 05 and the configured destination 07
                                        ' belongs to L1's group, then MagDest becomes L1.
                                        For Each LeMagOrig As PWKernel.FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppoMagazziniO
                                            If ListaMagDefault.MagazzinoDestinazione = LeMagOrig.Codice Then
                                                MagDest = MagazzinoOrigine.MagazzinoLE
                                                IsUbicazioneEffettuata = True
                                            End If
                                        Next
                                        If Not IsUbicazioneEffettuata Then
                                            'ControllaMagazzinoLE
                                            Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoLE(DB, DBData, DBDataTran, Magazzini, ListaMagazziniGruppo, ListaMagDefault.MagazzinoDestinazione, LeMagazzino.Codice, MagDest)
                                            Select Case okControlloMagazzino
                                                Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                    IsUbicazioneEffettuata = True
                                                Case TelnoVan.TelnoVan.stResult.Ok
                                                    If (If(MagDest, "")).Trim() = "" Then
                                                        'forzo a magazzino destinazione
                                                        MagDest = ListaMagDefault.MagazzinoDestinazione
                                                    End If
                                                Case TelnoVan.TelnoVan.stResult.KO
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                    Throw New Exception($"3_er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.DestinationWarehouse}")
                                            End Select
                                        End If

                                        ' The DaLE destination check gets the same group cache and
                                        ' targets the configured destination.
                                        If Not IsUbicazioneEffettuata Then
                                            'ControllaMagazzinoDaLE
                                            Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoDaLE(DB, DBData, DBDataTran, ListaMagazziniGruppo, ListaMagDefault.MagazzinoDestinazione, LeMagazzino.Codice, MagDest)
                                            Select Case okControlloMagazzino
                                                Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                    IsUbicazioneEffettuata = True
                                                Case TelnoVan.TelnoVan.stResult.Ok
                                                    If (If(MagDest, "")).Trim() = "" Then
                                                        'forzo a magazzino destinazione
                                                        MagDest = ListaMagDefault.MagazzinoDestinazione
                                                    End If
                                                Case TelnoVan.TelnoVan.stResult.KO
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                    Throw New Exception($"4_er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.DestinationWarehouse}")
                                            End Select
                                        End If
                                    End If


                                    ' The resolved warehouses are written back onto the row as
                                    ' well as the withdrawal. The next withdrawal of the same row
                                    ' starts its resolution from PickingListRow.OriginWarehouse
                                    ' and DestinationWarehouse, so it begins from this result and
                                    ' not from the values the caller sent.
                                    PickingListRow_Withdrawal.OriginWarehouse = MagOrigine
                                    PickingListRow_Withdrawal.DestinationWarehouse = MagDest

                                    PickingListRow.OriginWarehouse = MagOrigine
                                    PickingListRow.DestinationWarehouse = MagDest
                                End If
                            ElseIf (If(PickingListRow_Withdrawal.LotNumber, "")).Trim() = "".PadLeft(Me.LunghezzaNumeroLotto, "0"c) AndAlso ParametriControlloQualita.Tracciabilita Then

                                ' The block is applied before any lookup, so under BloccaFittizio
                                ' a placeholder never creates a header.
                                If ListaMagDefault.BloccaFittizio Then
                                    PickingList.ErrorType = ErrorTypeList.Integration
                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                    Throw New Exception($"er_Fittizio_non_consentito_{PickingListRow.ProductCode}_{PickingListRow_Withdrawal.LotNumber}")
                                End If

                                ' A real parent lot whose external number is the placeholder takes
                                ' precedence. It is read through the read connection.
                                TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DB, PickingListRow.ProductCode, PWKernel.FunzioniControlloQualita.TipoLotto.Padre, PickingListRow_Withdrawal.LotNumber.Trim(), PickingList.Entity)
                                If Not TestataLotto.Chiave > 0 Then
                                    TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, PickingListRow.ProductCode, PWKernel.FunzioniControlloQualita.TipoLotto.Fittizio, PickingListRow_Withdrawal.LotNumber.Trim(), PickingList.Entity)
                                    If Not TestataLotto.Chiave > 0 Then
                                        ' A new fictitious header starts on the main warehouse
                                        ' with today's date, no expiry, and the withdrawal's
                                        ' quantity.
                                        IdTestataLotto = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, PWKernel.FunzioniControlloQualita.TipoLotto.Fittizio, "", "", Prodotto.Codice, MagazzinoPrincipale, CInt(DateTime.Now.ToString("yyyyMMdd")), 0, PickingListRow_Withdrawal.Quantity, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                        ' These two failures set only the list flag. The
                                        ' withdrawal catch then marks the withdrawal as
                                        ' Integration.
                                        If Not IdTestataLotto > 0 Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            Throw New Exception($"er_InserisciTestataLotto_Fittizio_{Prodotto.Codice}")
                                        End If
                                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, IdTestataLotto)
                                        If Not TestataLotto.Chiave > 0 Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            Throw New Exception($"er_InserisciTestataLotto_Fittizio_{Prodotto.Codice}")
                                        End If
                                    End If
                                End If
                                ' This uses the same warehouse resolution as the lot branch above.
                                ' Change both together, or fictitious and real lots will pick
                                ' different warehouses.
                                If ListaMagDefault.UsaGruppoMagazzino Then
                                    Dim MagOrigine As String = PickingListRow.OriginWarehouse
                                    Dim MagDest As String = PickingListRow.DestinationWarehouse
                                    Dim IsUbicazioneEffettuata As Boolean = False
                                    Dim ListaMagazziniDaGruppoMagazziniO As ArrayList = Nothing
                                    Dim oMagazzino As PWKernel.FunzioniMagazzino.Magazzino = Nothing
                                    Dim LeMagazzino As PWKernel.FunzioniMagazzino.Magazzino = Nothing
                                    ' A header inserted above was given MagazzinoPrincipale as its
                                    ' warehouse. When the main-warehouse parameter is set, this
                                    ' branch can therefore start from that warehouse.
                                    If TestataLotto.Chiave > 0 AndAlso (If(TestataLotto.MagazzinoOrigine, "")).Trim() <> "" Then
                                        If Login.Azienda = "0000000002" AndAlso TestataLotto.MagazzinoOrigine = "CQ" Then
                                            TestataLotto.MagazzinoOrigine = "01"
                                        End If
                                        If MagOrigine <> TestataLotto.MagazzinoOrigine Then
                                            If Magazzini.ContainsKey(TestataLotto.MagazzinoOrigine) Then
                                                oMagazzino = Magazzini(TestataLotto.MagazzinoOrigine)
                                            Else
                                                oMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, TestataLotto.MagazzinoOrigine)
                                                If (If(oMagazzino.Codice, "")).Trim() = "" Then
                                                    ' This path sets no error flags, so the catch below
                                                    ' marks the withdrawal as Integration.
                                                    Throw New Exception($"5_er_RecuperaInformazioniMazzino_{TestataLotto.MagazzinoOrigine}")
                                                End If
                                                Magazzini.Add(TestataLotto.MagazzinoOrigine, oMagazzino)
                                            End If

                                            If ListaMagDefault.MagazzinoOrigine = TestataLotto.MagazzinoOrigine Then
                                                'AssegnoMagazzinoOrigine
                                                MagOrigine = oMagazzino.Codice
                                                IsUbicazioneEffettuata = True
                                            End If

                                            If Not IsUbicazioneEffettuata Then
                                                If ListaMagazziniGruppo.ContainsKey(oMagazzino.CodiceGruppo) Then
                                                    ListaMagazziniDaGruppoMagazziniO = CType(ListaMagazziniGruppo.Item(oMagazzino.CodiceGruppo), ArrayList)
                                                Else
                                                    ListaMagazziniDaGruppoMagazziniO = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DB, oMagazzino.CodiceGruppo)
                                                    If ListaMagazziniDaGruppoMagazziniO Is Nothing Then
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"6_er_RecuperaListaMagazziniDaGruppoMagazzino_{oMagazzino.CodiceGruppo}")
                                                    End If
                                                    ListaMagazziniGruppo.Add(oMagazzino.CodiceGruppo, ListaMagazziniDaGruppoMagazziniO)
                                                End If
                                                For Each LeMagOrig As PWKernel.FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppoMagazziniO
                                                    If ListaMagDefault.MagazzinoOrigine = LeMagOrig.Codice Then
                                                        'AssegnoMagazzinoOrigine
                                                        MagOrigine = oMagazzino.Codice
                                                        IsUbicazioneEffettuata = True
                                                    End If
                                                Next
                                            End If
                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoLE(DB, DBData, DBDataTran, Magazzini, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"7_er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If

                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoDaLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoDaLE(DB, DBData, DBDataTran, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"8_er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If
                                        End If
                                    ElseIf (If(Prodotto.MagazzinoPrelievoDefault, "")).Trim() <> "" Then
                                        If MagOrigine <> Prodotto.MagazzinoPrelievoDefault Then
                                            If Magazzini.ContainsKey(Prodotto.MagazzinoPrelievoDefault) Then
                                                oMagazzino = Magazzini(Prodotto.MagazzinoPrelievoDefault)
                                            Else
                                                oMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, Prodotto.MagazzinoPrelievoDefault)
                                                If (If(oMagazzino.Codice, "")).Trim() = "" Then
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                    Throw New Exception($"9_er_RecuperaInformazioniMazzino_{Prodotto.MagazzinoPrelievoDefault}")
                                                End If
                                                Magazzini.Add(Prodotto.MagazzinoPrelievoDefault, oMagazzino)
                                            End If

                                            If ListaMagDefault.MagazzinoOrigine = Prodotto.MagazzinoPrelievoDefault Then
                                                'AssegnoMagazzinoOrigine
                                                MagOrigine = oMagazzino.Codice
                                                IsUbicazioneEffettuata = True
                                            End If

                                            If Not IsUbicazioneEffettuata Then
                                                If ListaMagazziniGruppo.ContainsKey(oMagazzino.CodiceGruppo) Then
                                                    ListaMagazziniDaGruppoMagazziniO = CType(ListaMagazziniGruppo.Item(oMagazzino.CodiceGruppo), ArrayList)
                                                Else
                                                    ListaMagazziniDaGruppoMagazziniO = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DB, oMagazzino.CodiceGruppo)
                                                    If ListaMagazziniDaGruppoMagazziniO Is Nothing Then
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"10_er_RecuperaListaMagazziniDaGruppoMagazzino_{oMagazzino.CodiceGruppo}")
                                                    End If
                                                    ListaMagazziniGruppo.Add(oMagazzino.CodiceGruppo, ListaMagazziniDaGruppoMagazziniO)
                                                End If
                                                For Each LeMagOrig As PWKernel.FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppoMagazziniO
                                                    If ListaMagDefault.MagazzinoOrigine = LeMagOrig.Codice Then
                                                        'AssegnoMagazzinoOrigine
                                                        MagOrigine = oMagazzino.Codice
                                                        IsUbicazioneEffettuata = True
                                                    End If
                                                Next
                                            End If
                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoLE(DB, DBData, DBDataTran, Magazzini, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"11_er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If

                                            If Not IsUbicazioneEffettuata Then
                                                'ControllaMagazzinoDaLE
                                                Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoDaLE(DB, DBData, DBDataTran, ListaMagazziniGruppo, ListaMagDefault.MagazzinoOrigine, oMagazzino.Codice, MagOrigine)
                                                Select Case okControlloMagazzino
                                                    Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                        IsUbicazioneEffettuata = True
                                                    Case TelnoVan.TelnoVan.stResult.Ok
                                                        If (If(MagOrigine, "")).Trim() = "" Then
                                                            MagOrigine = ListaMagDefault.MagazzinoOrigine
                                                        End If
                                                    Case TelnoVan.TelnoVan.stResult.KO
                                                        PickingList.ErrorType = ErrorTypeList.Integration
                                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                        Throw New Exception($"12_er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.OriginWarehouse}")
                                                End Select
                                            End If
                                        End If
                                    ElseIf (If(ListaMagDefault.MagazzinoOrigine, "")).Trim() <> "" Then
                                        MagOrigine = ListaMagDefault.MagazzinoOrigine
                                    Else
                                        MagOrigine = PickingListRow.OriginWarehouse
                                    End If

                                    If Magazzini.ContainsKey(MagOrigine) Then
                                        MagazzinoOrigine = Magazzini(MagOrigine)
                                    Else
                                        MagazzinoOrigine = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, MagOrigine)
                                        If (If(MagazzinoOrigine.Codice, "")).Trim() = "" Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                                            PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                            Throw New Exception($"14_er_RecuperaInformazioniMazzino_{MagOrigine}")
                                        End If
                                        Magazzini.Add(MagOrigine, MagazzinoOrigine)
                                    End If

                                    If Magazzini.ContainsKey(MagOrigine) Then
                                        MagazzinoOrigine = Magazzini(MagOrigine)
                                    Else
                                        MagazzinoOrigine = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, MagOrigine)
                                        If (If(MagazzinoOrigine.Codice, "")).Trim() = "" Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                                            PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                            Throw New Exception($"15_er_RecuperaInformazioniMazzino_{MagOrigine}")
                                        End If
                                        Magazzini.Add(MagOrigine, MagazzinoOrigine)
                                    End If

                                    If MagDest <> MagazzinoOrigine.MagazzinoLE Then
                                        IsUbicazioneEffettuata = False
                                        'riprendo il magazzino LE destinazione
                                        If Magazzini.ContainsKey(MagazzinoOrigine.MagazzinoLE) Then
                                            LeMagazzino = Magazzini(MagazzinoOrigine.MagazzinoLE)
                                        Else
                                            LeMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, MagazzinoOrigine.MagazzinoLE)
                                            If (If(LeMagazzino.Codice, "")).Trim() = "" Then
                                                PickingList.ErrorType = ErrorTypeList.Integration
                                                PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                Throw New Exception($"16_er_RecuperaInformazioniMazzino_{MagazzinoOrigine.MagazzinoLE}")
                                            End If
                                            Magazzini.Add(MagazzinoOrigine.MagazzinoLE, LeMagazzino)
                                        End If

                                        If ListaMagazziniGruppo.ContainsKey(LeMagazzino.CodiceGruppo) Then
                                            ListaMagazziniDaGruppoMagazziniO = CType(ListaMagazziniGruppo.Item(LeMagazzino.CodiceGruppo), ArrayList)
                                        Else
                                            ListaMagazziniDaGruppoMagazziniO = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DB, LeMagazzino.CodiceGruppo)
                                            If ListaMagazziniDaGruppoMagazziniO Is Nothing Then
                                                PickingList.ErrorType = ErrorTypeList.Integration
                                                PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                Throw New Exception($"17_er_RecuperaListaMagazziniDaGruppoMagazzino_{LeMagazzino.CodiceGruppo}")
                                            End If
                                            ListaMagazziniGruppo.Add(LeMagazzino.CodiceGruppo, ListaMagazziniDaGruppoMagazziniO)
                                        End If

                                        For Each LeMagOrig As PWKernel.FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppoMagazziniO
                                            If ListaMagDefault.MagazzinoDestinazione = LeMagOrig.Codice Then
                                                MagDest = MagazzinoOrigine.MagazzinoLE
                                                IsUbicazioneEffettuata = True
                                            End If
                                        Next
                                        If Not IsUbicazioneEffettuata Then
                                            'ControllaMagazzinoLE
                                            Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoLE(DB, DBData, DBDataTran, Magazzini, ListaMagazziniGruppo, ListaMagDefault.MagazzinoDestinazione, LeMagazzino.Codice, MagDest)
                                            Select Case okControlloMagazzino
                                                Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                    IsUbicazioneEffettuata = True
                                                Case TelnoVan.TelnoVan.stResult.Ok
                                                    If (If(MagDest, "")).Trim() = "" Then
                                                        'forzo a magazzino destinazione
                                                        MagDest = ListaMagDefault.MagazzinoDestinazione
                                                    End If
                                                Case TelnoVan.TelnoVan.stResult.KO
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                    Throw New Exception($"er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.DestinationWarehouse}")
                                            End Select
                                        End If

                                        If Not IsUbicazioneEffettuata Then
                                            'ControllaMagazzinoDaLE
                                            Dim okControlloMagazzino As TelnoVan.TelnoVan.stResult = Me.ControlloMagazzinoDaLE(DB, DBData, DBDataTran, ListaMagazziniGruppo, ListaMagDefault.MagazzinoDestinazione, LeMagazzino.Codice, MagDest)
                                            Select Case okControlloMagazzino
                                                Case TelnoVan.TelnoVan.stResult.MagazzinoAlternativoDefault
                                                    IsUbicazioneEffettuata = True
                                                Case TelnoVan.TelnoVan.stResult.Ok
                                                    If (If(MagDest, "")).Trim() = "" Then
                                                        'forzo a magazzino destinazione
                                                        MagDest = ListaMagDefault.MagazzinoDestinazione
                                                    End If
                                                Case TelnoVan.TelnoVan.stResult.KO
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoError
                                                    Throw New Exception($"18_er_RecuperaInformazioniMazzinoOrigine_{PickingListRow.DestinationWarehouse}")
                                            End Select
                                        End If
                                    End If
                                    PickingListRow_Withdrawal.OriginWarehouse = MagOrigine
                                    PickingListRow_Withdrawal.DestinationWarehouse = MagDest

                                    PickingListRow.OriginWarehouse = MagOrigine
                                    PickingListRow.DestinationWarehouse = MagDest
                                End If
                                ' The header key is taken after warehouse resolution, whether the
                                ' header was found or just created.
                                IdTestataLotto = TestataLotto.Chiave
                            End If
                            ' A traced product must end up with a lot header. A blank lot number
                            ' on a traced product is rejected here.
                            If TestataLotto.Chiave <= 0 AndAlso ParametriControlloQualita.Tracciabilita Then
                                PickingList.ErrorType = ErrorTypeList.Integration
                                PickingListRow.ErrorType = ErrorTypeRow.Integration
                                PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoNeeded
                                Throw New Exception($"er_lotto_richiesto_{Prodotto.Codice}")
                            End If

                            ' Lot stock is read for the withdrawal's origin warehouse, or the
                            ' row's origin warehouse when the withdrawal has none. It is cached
                            ' only the first time its key is seen. A later read would replace the
                            ' running balance that the negativity check below reduces.
                            Dim Giacenza_Lotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DB, TestataLotto.Chiave, If((If(PickingListRow_Withdrawal.OriginWarehouse, "")).Trim() <> "", PickingListRow_Withdrawal.OriginWarehouse, PickingListRow.OriginWarehouse))
                            If Not Lotti.ContainsKey(CStr(Giacenza_Lotto.Chiave)) Then Lotti.Add(CStr(Giacenza_Lotto.Chiave), Giacenza_Lotto)
                            ' A zero here tells the write pass to find or create the stock record
                            ' inside the transaction.
                            IdGiacenzaLotto = Giacenza_Lotto.Chiave
                            ' The origin location comes from the withdrawal, then the list
                            ' default, then the configuration's default pick location. Codes are
                            ' compared in upper case.
                            Dim SiteOrigin As String = If(PickingListRow_Withdrawal.OriginSite, "").ToUpper()
                            If (SiteOrigin).Trim() = "" Then SiteOrigin = If(PickingList.OriginSiteDefault, "").ToUpper
                            If (SiteOrigin).Trim() = "" Then SiteOrigin = If(UbicazioneDefaultPrelievo.Codice, "").Trim().ToUpper
                            ' The destination location falls back in the same order, ending with
                            ' the configuration's destination location.
                            Dim SiteDestination As String = If(PickingListRow_Withdrawal.DestinationSite, "").ToUpper
                            If (SiteDestination).Trim() = "" Then SiteDestination = If(PickingList.DestinationSiteDefault, "").ToUpper
                            If (SiteDestination).Trim() = "" Then SiteDestination = If(UbicazioneDestinazione.Codice, "").Trim().ToUpper
                            ' The stock and location checks use the row's origin, which has
                            ' already been resolved when warehouse groups are in use. A blank
                            ' origin skips every origin check, stock included.
                            If PickingListRow.OriginWarehouse <> "" Then
                                Dim OriginWarehouseO As PWKernel.FunzioniMagazzino.Magazzino = Nothing
                                If Magazzini.ContainsKey(PickingListRow.OriginWarehouse) Then
                                    OriginWarehouseO = Magazzini(PickingListRow.OriginWarehouse)
                                Else
                                    OriginWarehouseO = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, PickingListRow.OriginWarehouse)
                                    If (If(OriginWarehouseO.Codice, "")).Trim() = "" Then
                                        PickingList.ErrorType = ErrorTypeList.WarehouseError
                                        ' Only the list flag is set here. The catch adds
                                        ' Integration to the withdrawal, and the row flag stays as
                                        ' it was.
                                        Throw New Exception($"19_er_RecuperaInformazioniMazzino_{PickingListRow.OriginWarehouse}")
                                    End If
                                    Magazzini.Add(OriginWarehouseO.Codice, OriginWarehouseO)
                                End If
                                ' A warehouse without locations ignores any origin location. Stock
                                ' is checked per lot for traced products with quality parameters,
                                ' and per warehouse for all other products.
                                If OriginWarehouseO.Ubicazioni = False Then
                                    SiteOrigin = ""
                                    ' When the caller sets ForceNegativityWithdrawal, every origin
                                    ' stock check is bypassed: lots, warehouse products and
                                    ' locations alike.
                                    If Not PickingList.ForceNegativityWithdrawal Then
                                        ' The availability check runs only when ConfermaEccesso is
                                        ' FareAnchePrima, FareAncheDopo, FareSoloDopo or
                                        ' FareAnchePrimaEDopo. With any other setting, or when the
                                        ' caller sets ForceNegativityWithdrawal, stock may go
                                        ' negative.
                                        If Not (ListaMagDefault.ConfermaEccesso <> PWKernel.FunzioniMagazzino.ConfermaEccesso.FareAnchePrima AndAlso ListaMagDefault.ConfermaEccesso <> PWKernel.FunzioniMagazzino.ConfermaEccesso.FareAncheDopo AndAlso ListaMagDefault.ConfermaEccesso <> PWKernel.FunzioniMagazzino.ConfermaEccesso.FareSoloDopo) OrElse ListaMagDefault.ConfermaEccesso = PWKernel.FunzioniMagazzino.ConfermaEccesso.FareAnchePrimaEDopo Then
                                            ' A product that has quality parameters and
                                            ' Tracciabilita set is checked per lot. Every other
                                            ' product falls through to the warehouse stock check.
                                            If ParametriControlloQualita.Chiave > 0 AndAlso ParametriControlloQualita.Tracciabilita Then
                                                ' Lotti holds a running available quantity for each
                                                ' lot stock key. Each withdrawal subtracts its
                                                ' quantity and writes the result back, so several
                                                ' withdrawals on the same lot in one list are
                                                ' checked together. For example, with 10 available,
                                                ' withdrawals of 6 and then 5 leave 4 and then -1,
                                                ' and only the second one is rejected.
                                                Dim lotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = Lotti(CStr(IdGiacenzaLotto))
                                                lotto.QuantitaDisponibile = lotto.QuantitaDisponibile - PickingListRow_Withdrawal.Quantity
                                                ' The changed copy is stored back. This keeps the
                                                ' reduction for later withdrawals even if
                                                ' GiacenzaLotto is a value type.
                                                Lotti(CStr(IdGiacenzaLotto)) = lotto
                                                If lotto.QuantitaDisponibile < 0 Then
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.Negativity
                                                    Throw New Exception($"er_NegativeWithdrawal_{Prodotto.Codice}-{IdGiacenzaLotto}")
                                                End If
                                            Else
                                                ' An untraced product in a warehouse without
                                                ' locations is checked against warehouse product
                                                ' stock. That stock is cached under
                                                ' "warehouse-product", for example "01-ABC". Like
                                                ' the lot balance, it is reduced by each withdrawal
                                                ' so the whole list is checked together.
                                                Dim prodMagGiac As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino = Nothing
                                                ' Stock is read only on first use, through the read
                                                ' connection. For example, with 12 in stock,
                                                ' withdrawals of 7 and 7 leave 5 and then -2, and
                                                ' only the second is rejected.
                                                If Not GiacenzaProdottoAMagazzino.ContainsKey(OriginWarehouseO.Codice & "-" & Prodotto.Codice) Then
                                                    prodMagGiac = FunzioniMagazzino.RecuperaGiacenzaProdotto(DB, OriginWarehouseO.Codice, Prodotto.Codice, Nothing, Nothing, Nothing, False)
                                                    GiacenzaProdottoAMagazzino.Add(OriginWarehouseO.Codice & "-" & Prodotto.Codice, prodMagGiac)
                                                End If
                                                prodMagGiac = GiacenzaProdottoAMagazzino(OriginWarehouseO.Codice & "-" & Prodotto.Codice)
                                                prodMagGiac.Quantita = prodMagGiac.Quantita - PickingListRow_Withdrawal.Quantity
                                                GiacenzaProdottoAMagazzino(OriginWarehouseO.Codice & "-" & Prodotto.Codice) = prodMagGiac

                                                If prodMagGiac.Quantita < 0 Then
                                                    PickingList.ErrorType = ErrorTypeList.Integration
                                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.Negativity
                                                    Throw New Exception($"er_NegativeWithdrawal_{Prodotto.Codice}-{IdGiacenzaLotto}")
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A warehouse with locations needs an origin location, and
                                    ' that location must exist. Locations are cached for the rest
                                    ' of the call.
                                    If OriginWarehouseO.Ubicazioni AndAlso (If(SiteOrigin, "")).Trim() = "" Then
                                        PickingList.ErrorType = ErrorTypeList.Integration
                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.SiteError
                                        Throw New Exception("er_ubicazione_origine_richiesta")
                                    End If
                                    'recupero l'ubicazione
                                    If Not Ubicazioni.ContainsKey(SiteOrigin.ToUpper()) Then
                                        Ubicazione = FunzioniMagazzino.RecuperaUbicazione(DB, SiteOrigin)
                                        If (If(Ubicazione.Codice, "")).Trim() = "" Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                                            PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.SiteError
                                            Throw New Exception($"er_RecuperaUbicazione_{SiteOrigin}")
                                        End If
                                        Ubicazioni.Add(Ubicazione.Codice, Ubicazione)
                                    End If
                                    Ubicazione = Ubicazioni(SiteOrigin.ToUpper())

                                    If Not PickingList.ForceNegativityWithdrawal Then
                                        ' The same ConfermaEccesso rule applies here as for
                                        ' warehouses without locations.
                                        If Not (ListaMagDefault.ConfermaEccesso <> PWKernel.FunzioniMagazzino.ConfermaEccesso.FareAnchePrima AndAlso ListaMagDefault.ConfermaEccesso <> PWKernel.FunzioniMagazzino.ConfermaEccesso.FareAncheDopo AndAlso ListaMagDefault.ConfermaEccesso <> PWKernel.FunzioniMagazzino.ConfermaEccesso.FareSoloDopo) OrElse ListaMagDefault.ConfermaEccesso = PWKernel.FunzioniMagazzino.ConfermaEccesso.FareAnchePrimaEDopo Then
                                            Dim uniqueLotto As PWKernel.FunzioniMagazzino.GiacenzaUbicazione = Nothing
                                            ' A warehouse with locations is checked per product,
                                            ' lot header, warehouse and location. The key has the
                                            ' form "product-lotheader-warehouse-location". The
                                            ' running balance works the same way as for lots: 8
                                            ' available with withdrawals of 5 and 4 fails on the
                                            ' second.
                                            If Giacenze_UbicazioneMagazzino.ContainsKey(Prodotto.Codice & "-" & IdTestataLotto & "-" & OriginWarehouseO.Codice & "-" & Ubicazione.Codice) Then
                                                uniqueLotto = Giacenze_UbicazioneMagazzino(Prodotto.Codice & "-" & IdTestataLotto & "-" & OriginWarehouseO.Codice & "-" & Ubicazione.Codice)
                                            Else
                                                ' Stock is read once per key through the read
                                                ' connection, filtered by product, warehouse, lot
                                                ' header and location. Later withdrawals with the
                                                ' same key only reduce the cached value.
                                                uniqueLotto = FunzioniMagazzino.RecuperaGiacenzaProdottoUbicazione(DB, Prodotto.Codice, OriginWarehouseO.Codice, IdTestataLotto, 0, Ubicazione.Codice, TelnoVan.TelnoVan.BooleanFilter.Escludi, True)
                                                Giacenze_UbicazioneMagazzino.Add(Prodotto.Codice & "-" & IdTestataLotto & "-" & OriginWarehouseO.Codice & "-" & Ubicazione.Codice, uniqueLotto)
                                            End If
                                            uniqueLotto.Quantita = uniqueLotto.Quantita - PickingListRow_Withdrawal.Quantity
                                            Giacenze_UbicazioneMagazzino(Prodotto.Codice & "-" & IdTestataLotto & "-" & OriginWarehouseO.Codice & "-" & Ubicazione.Codice) = uniqueLotto
                                            If uniqueLotto.Quantita < 0 Then
                                                PickingList.ErrorType = ErrorTypeList.Integration
                                                PickingListRow.ErrorType = ErrorTypeRow.Integration
                                                PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.Negativity
                                                Throw New Exception($"er_NegativeWithdrawal_{Prodotto.Codice}-{IdTestataLotto}-{OriginWarehouseO.Codice}-{Ubicazione.Codice}")
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' The destination checks run only when the row's destination is not
                            ' blank. They cover the warehouse and its location, never stock.
                            If PickingListRow.DestinationWarehouse <> "" Then
                                Dim DestinationWarehouseO As PWKernel.FunzioniMagazzino.Magazzino = Nothing
                                If Magazzini.ContainsKey(PickingListRow.DestinationWarehouse) Then
                                    DestinationWarehouseO = Magazzini(PickingListRow.DestinationWarehouse)
                                Else
                                    DestinationWarehouseO = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, PickingListRow.DestinationWarehouse)
                                    If (If(DestinationWarehouseO.Codice, "")).Trim() = "" Then
                                        ' As for the origin, only the list flag is set here; the
                                        ' withdrawal gets Integration from its catch.
                                        PickingList.ErrorType = ErrorTypeList.WarehouseError
                                        Throw New Exception($"20_er_RecuperaInformazioniMazzino_{PickingListRow.DestinationWarehouse}")
                                    End If
                                    Magazzini.Add(DestinationWarehouseO.Codice, DestinationWarehouseO)
                                End If

                                ' The destination gets no stock check. A warehouse without
                                ' locations drops the location, and a warehouse with locations
                                ' needs one that exists.
                                If DestinationWarehouseO.Ubicazioni = False Then
                                    SiteDestination = ""
                                Else
                                    ' A missing destination location is reported as
                                    ' DestinationSiteError, separate from the origin's SiteError.
                                    If DestinationWarehouseO.Ubicazioni AndAlso (If(SiteDestination, "")).Trim() = "" Then
                                        PickingList.ErrorType = ErrorTypeList.Integration
                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                        Throw New Exception("er_ubicazione_destinazione_richiesta")
                                    End If
                                    'recupero l'ubicazione
                                    If Not Ubicazioni.ContainsKey(SiteDestination.ToUpper()) Then
                                        ' Destination locations share the Ubicazioni cache with
                                        ' origin locations, so a code already checked as an origin
                                        ' is not read again.
                                        Ubicazione = FunzioniMagazzino.RecuperaUbicazione(DB, SiteDestination)
                                        If (If(Ubicazione.Codice, "")).Trim() = "" Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                                            PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                            Throw New Exception($"er_RecuperaUbicazione_{SiteDestination}")
                                        End If
                                        Ubicazioni.Add(Ubicazione.Codice, Ubicazione)
                                    End If
                                End If
                            End If

                            ' The keys found during validation are stored on the withdrawal so the
                            ' write phase does not look them up again.
                            PickingListRow_Withdrawal.ChiaveLotto = IdGiacenzaLotto
                            PickingListRow_Withdrawal.ChiaveTestataLotto = IdTestataLotto

                            ' For this list type, every withdrawal needs a complaint for the same
                            ' product. When the list has an Entity, the complaint's Elemento must
                            ' match it. The complaint is kept by withdrawal ID so that its key is
                            ' stored on the withdrawal when it is written.
                            If PickingList.Type = PWKernel.FunzioniMagazzino.TipoListaMovimentazione.Carico_Ordine_di_Lavoro_Completato_da_Reperto Then
                                Dim ReclamoNew As PWKernel.FunzioniReclami.Reclamo = FunzioniReclami.RecuperaReclamoDaNumero(DB, (If(PickingListRow_Withdrawal.ComplaintCode, "")).Trim())
                                ' Trace: a blank ComplaintCode is looked up as an empty number.
                                ' The withdrawal passes only if a complaint comes back with a key
                                ' above zero and the same product code, and, when Entity is set,
                                ' the same Elemento. For example, Entity E1 with a complaint for
                                ' element E2 fails even when the product matches.
                                If Not (ReclamoNew.Chiave > 0 AndAlso ReclamoNew.CodiceProdotto = Prodotto.Codice) OrElse (PickingList.Entity <> "" AndAlso PickingList.Entity <> ReclamoNew.Elemento) Then
                                    PickingList.ErrorType = ErrorTypeList.Integration
                                    PickingListRow.ErrorType = ErrorTypeRow.Integration
                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.ComplaintError
                                    Throw New Exception($"er_RecuperaReclamoDaNumero_{PickingListRow_Withdrawal.ComplaintCode}")
                                Else
                                    ' Dictionary.Add throws on an ID that is already present. If
                                    ' two withdrawals in a complaint list share an ID, the second
                                    ' fails with Integration.
                                    Reclami.Add(PickingListRow_Withdrawal.ID, ReclamoNew)
                                End If
                            End If

                            'carica packing list affinchè sia aggiornabile
                            If ListaMagDefault.AbilitaFunzioniPacking Then

                                ' With packing enabled, a withdrawal that has pallets but no
                                ' pallet code gets AUTO_PRODOTTOPALLET. A pallet count of zero
                                ' always clears the pallet code.
                                If (PickingListRow_Withdrawal.PalletCode & "").Trim() = "" AndAlso PickingListRow_Withdrawal.Pallet > 0 AndAlso ParametriImballi.ContainsKey("AUTO_PRODOTTOPALLET") AndAlso (ParametriImballi("AUTO_PRODOTTOPALLET") & "").Trim() <> "" Then
                                    PickingListRow_Withdrawal.PalletCode = ParametriImballi("AUTO_PRODOTTOPALLET")
                                ElseIf PickingListRow_Withdrawal.Pallet = 0 Then
                                    ' For example, PalletCode P1 with Pallet 0 is cleared to
                                    ' blank, while PalletCode P1 with Pallet 3 is kept as sent.
                                    PickingListRow_Withdrawal.PalletCode = ""
                                End If

                                ' A missing box code is filled from AUTO_PRODOTTOBOX whenever that
                                ' parameter is set, whatever the pallet count.
                                If (PickingListRow_Withdrawal.BoxCode & "").Trim() = "" AndAlso ParametriImballi.ContainsKey("AUTO_PRODOTTOBOX") AndAlso (ParametriImballi("AUTO_PRODOTTOBOX") & "").Trim() <> "" Then
                                    PickingListRow_Withdrawal.BoxCode = ParametriImballi("AUTO_PRODOTTOBOX")
                                End If
                            End If

                        Catch ex As Exception
                            ' Validation of the other withdrawals continues after a failure, so
                            ' the caller gets every problem at once. A specific ErrorType set
                            ' before the throw is kept. Integration is only a fallback for
                            ' failures that set none, such as a date that ParseExact cannot read.
                            Utility.LogRecord(ex, "WebService")
                            If PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.NoError Then
                                PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.Integration
                            End If
                            If PickingList.ErrorType = ErrorTypeList.NoError Then
                                PickingList.ErrorType = ErrorTypeList.Integration
                            End If
                            ' The row's LastUpdate is set to the current time in yyyyMMddHHmmss
                            ' form, for example 20240315143005, so the row carries the time of the
                            ' failure.
                            PickingListRow.LastUpdate = DateTime.Now.ToString("yyyyMMddHHmmss")
                        End Try

                        ' The withdrawal keeps its place whatever the outcome, so the caller sees
                        ' every withdrawal with its own flag.
                        PickingListRow_WithdrawalList.Add(PickingListRow_Withdrawal)
                    Next
                    PickingListRow.WithdrawalsList = PickingListRow_WithdrawalList
                Catch ex As Exception
                    ' This catch sets only the row's flag and time, never the list flag. A row
                    ' that fails this way without setting the list flag itself is still stopped by
                    ' the row check at the start of the write pass.
                    Utility.LogRecord(ex, "WebService")
                    If PickingListRow.ErrorType = ErrorTypeRow.NoError Then PickingListRow.ErrorType = ErrorTypeRow.Integration
                    PickingListRow.LastUpdate = DateTime.Now.ToString("yyyyMMddHHmmss")
                End Try
                RowsList.Add(PickingListRow)
            Next
            PickingList.RowsList = RowsList

            ' The database is written only when validation found no error anywhere in the list.
            ' One bad withdrawal blocks the whole list, while the flags on every row and
            ' withdrawal still go back to the caller.
            If PickingList.ErrorType = ErrorTypeList.NoError Then

                ' A list without a key is created here. Otherwise the rows are added to the
                ' existing list. The list's own warehouses take precedence over the
                ' configuration's.
                If Not Chiave > 0 Then
                    'inserisco lista
                    Dim MagOrigine As String = ""
                    Dim MagDest As String = ""
                    ' The list's own warehouses take precedence. The configuration's warehouses,
                    ' trimmed, are used only when the list's are blank.
                    If (If(PickingList.OriginWarehouse, "")).Trim() <> "" Then
                        MagOrigine = PickingList.OriginWarehouse
                    Else
                        MagOrigine = If(ListaMagDefault.MagazzinoOrigine, "").Trim()
                    End If
                    If (If(PickingList.DestinationWarehouse, "")).Trim() <> "" Then
                        MagDest = PickingList.DestinationWarehouse
                    Else
                        MagDest = If(ListaMagDefault.MagazzinoDestinazione, "").Trim()
                    End If

                    ' The list number comes from the configuration's counter inside the
                    ' transaction. A blank number stops the write.
                    Dim warehousing As String = FunzioniMagazzino.RecuperaProssimoNumeroLista(DBData, DBDataTran, ListaMagDefault.CodiceContatore, True)

                    If (If(warehousing, "")).Trim() = "" Then
                        Throw New Exception($"er_RecuperaProssimoNumeroLista_{ListaMagDefault.CodiceContatore}")
                    End If

                    ' ListDate must be a 14-digit yyyyMMddHHmmss value, and its first 8 digits
                    ' become the load date. A value ParseExact cannot read throws, and the method
                    ' ends with False.
                    Dim loadDate As String = DateTime.Now.ToString("yyyyMMdd")
                    If (Utility.IsDate(DateTime.ParseExact(PickingList.ListDate, "yyyyMMddHHmmss", New DateTimeFormatInfo).ToString("yyyyMMdd"))) Then
                        loadDate = DateTime.ParseExact(PickingList.ListDate, "yyyyMMddHHmmss", New DateTimeFormatInfo).ToString("yyyyMMdd")
                    End If

                    ' For example, a ListDate of 20240315143005 gives load date 20240315. The
                    ' returned key replaces Chiave, so every row insert below attaches to the new
                    ' list.
                    Chiave = FunzioniMagazzino.InserisciListaMovimentazione(DBData, DBDataTran, warehousing, CInt(loadDate), PickingList.Description, PickingList.Type, MagOrigine, MagDest, Login.Utente, "", PickingList.Entity, PickingList.ConfigurationCode, 0, , , 0)

                    If Not Chiave > 0 Then
                        ' This is the only place where the list flag is set to Application.
                        PickingList.ErrorType = ErrorTypeList.Application
                        Throw New Exception($"er_InserisciListaMovimentazione_{PickingList.Number}")
                    End If
                    SetNeedUpdate = True
                End If

                ' The loop covers every row returned to the caller. A row flagged during
                ' validation whose failure never reached the list flag, because the row catch sets
                ' only the row, is stopped here.
                For Each PickingListRow As PickingList_Row In PickingList.RowsList
                    ' A row flagged during validation stops the write phase. The throw reaches the
                    ' outer catch, and the method returns False with the transaction still open
                    ' for the caller.
                    If PickingListRow.ErrorType <> ErrorTypeRow.NoError Then Throw New Exception($"er_riga_{PickingListRow.ProductCode}")

                    ' Failures inside the row, including a flagged withdrawal, are caught below
                    ' and rethrown as a single generic error.
                    Try
                        'inserisco riga
                        Dim idRigaListaMovimentazione As Integer = PickingListRow.Key
                        ' The product and its quality parameters were cached during validation
                        ' under the same keys, so these lookups find them.
                        Prodotto = Prodotti(PickingListRow.ProductCode)
                        ParametriControlloQualita = CType(ParametriControlloQualitaProdotto(Prodotto.Codice), PWKernel.FunzioniProdotti.ParametriControlloQualita)

                        ' An existing row has all its previous withdrawals deleted first. The
                        ' withdrawals in this request are then inserted in their place, so a
                        ' resubmitted row replaces its withdrawals and does not add to them.
                        If PickingListRow.Key > 0 Then
                            ' The delete joins the caller's transaction, so a rollback by the
                            ' caller restores the old withdrawals.
                            If Not FunzioniMagazzino.EliminaPrelieviRigaListaMovimentazione(DBData, DBDataTran, PickingListRow.Key, False) Then
                                'cancello prelievi riga lista movimentazione
                                PickingList.ErrorType = ErrorTypeList.Integration
                                ' WithdrawalErrorList is set only here.
                                PickingListRow.ErrorType = ErrorTypeRow.WithdrawalErrorList
                                Throw New Exception($"er_EliminaPrelieviRigaListaMovimentazione_{PickingListRow.Key}")
                            End If
                        Else
                            ' New rows without locations take the configuration's default origin
                            ' and destination locations.
                            If (If(PickingListRow.OriginSiteCode, "")).Trim = "" Then PickingListRow.OriginSiteCode = UbicazioneDefaultPrelievo.Codice
                            ' The defaults are written onto the row object itself, so the caller
                            ' sees them in the returned row.
                            If (If(PickingListRow.DestinationSiteCode, "")).Trim = "" Then PickingListRow.DestinationSiteCode = UbicazioneDestinazione.Codice

                            ' The row is inserted with CompletedQuantity as sent, its locations,
                            ' LotKey and its resolved origin warehouse. The completed quantity is
                            ' recalculated after its withdrawals are written.
                            idRigaListaMovimentazione = FunzioniMagazzino.InserisciRigaListaMovimentazione(DBData, DBDataTran, Chiave, Prodotto.Codice, Prodotto.UnitaMisura, PickingListRow.CompletedQuantity, PickingList.Type, 0, "", 0, PickingListRow.LotKey, False, PickingListRow.OriginSiteCode, PickingListRow.DestinationSiteCode, PickingListRow.OriginWarehouse)

                            ' A failed row insert sets only the list flag. The row catch then adds
                            ' Integration to the row and rethrows.
                            If Not idRigaListaMovimentazione > 0 Then
                                PickingList.ErrorType = ErrorTypeList.Integration
                                Throw New Exception($"er_InserisciRigaListaMovimentazione_{PickingListRow.ProductCode}")
                            End If
                        End If

                        For Each PickingListRow_Withdrawal As PickingList_Row_Withdrawal In PickingListRow.WithdrawalsList
                            ' Every withdrawal flag set during validation also sets the list flag,
                            ' so a list that reached this pass has none. If one is present anyway,
                            ' the throw ends the row through its catch.
                            If PickingListRow_Withdrawal.ErrorType <> ErrorTypeWithdrawal.NoError Then Throw New Exception($"er_prel_{PickingListRow.ProductCode}_{PickingListRow_Withdrawal.LotNumber}_{PickingListRow_Withdrawal.SerialLabelNumber}")

                            Try
                                ' The keys stored during validation are reused here. The header
                                ' key may be zero for untraced products.
                                Dim IdTestataLotto As Integer = PickingListRow_Withdrawal.ChiaveTestataLotto
                                Dim IdGiacenzaLotto As Integer = PickingListRow_Withdrawal.ChiaveLotto

                                ' A traced withdrawal that still has no lot header gets a
                                ' fictitious header inside the transaction, but only for the
                                ' zero-filled placeholder. Any other lot number is rejected.
                                If IdTestataLotto <= 0 AndAlso ParametriControlloQualita.Tracciabilita Then

                                    If (PickingListRow_Withdrawal.LotNumber & "").Trim = "".PadLeft(Me.LunghezzaNumeroLotto, "0"c) Then
                                        ' For example, with LunghezzaNumeroLotto 6, only 000000
                                        ' gets a fictitious header here. A lot number such as
                                        ' 123456 with no header fails as LottoNeeded.
                                        IdTestataLotto = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, PWKernel.FunzioniControlloQualita.TipoLotto.Fittizio, "", "", Prodotto.Codice, MagazzinoPrincipale, CInt(DateTime.Now.ToString("yyyyMMdd")), 0, PickingListRow_Withdrawal.Quantity, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                        If Not IdTestataLotto > 0 Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            Throw New Exception($"er_InserisciTestataLotto_Fittizio_{Prodotto.Codice}")
                                        End If
                                    Else
                                        PickingList.ErrorType = ErrorTypeList.Integration
                                        PickingListRow.ErrorType = ErrorTypeRow.Integration
                                        PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.LottoNeeded
                                        Throw New Exception($"er_lotto_richiest_{Prodotto.Codice}")
                                    End If

                                End If

                                ' Each lot header needs a stock record for the withdrawal's origin
                                ' warehouse, or the row's when the withdrawal has none (as the check
                                ' above read it). One is created inside the transaction when it is
                                ' missing.
                                Dim MagazzinoGiacenzaLotto As String = If((If(PickingListRow_Withdrawal.OriginWarehouse, "")).Trim() <> "", PickingListRow_Withdrawal.OriginWarehouse, PickingListRow.OriginWarehouse)
                                ' This stock lookup goes through the transaction, so a stock
                                ' record created for an earlier withdrawal with the same header
                                ' and warehouse in this request is found instead of being inserted
                                ' again.
                                If IdGiacenzaLotto <= 0 AndAlso IdTestataLotto > 0 Then

                                    'recupero l'id giacenza lotto
                                    Dim lottoGiacenza As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, IdTestataLotto, MagazzinoGiacenzaLotto)
                                    If Not lottoGiacenza.Chiave > 0 Then
                                        'inserisco giacenza lotto
                                        'recupero dati testata lotto

                                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, IdTestataLotto)

                                        ' This failure sets no flag itself. The withdrawal catch
                                        ' supplies Integration for both the withdrawal and the
                                        ' list.
                                        If Not TestataLotto.Chiave > 0 Then
                                            Throw New Exception($"er_RecuperaTestataLotto_Nuovo_{IdTestataLotto}_{Prodotto.Codice}")
                                        End If
                                        ' The new stock record copies the header's type, internal
                                        ' and external numbers and product. It is tied to the same
                                        ' warehouse the stock check used.
                                        IdGiacenzaLotto = FunzioniControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran, TestataLotto.Chiave, TestataLotto.TipoLotto, TestataLotto.LottoInterno, TestataLotto.LottoEsterno, TestataLotto.CodiceProdotto, MagazzinoGiacenzaLotto)
                                        If Not IdGiacenzaLotto > 0 Then
                                            PickingList.ErrorType = ErrorTypeList.Integration
                                            Throw New Exception($"er_InserisciGiacenzaLotto_{TestataLotto.Chiave}_{MagazzinoGiacenzaLotto}")
                                        End If
                                    Else
                                        IdGiacenzaLotto = lottoGiacenza.Chiave
                                    End If
                                End If

                                'gestione peso

                                Dim UMPeso As String = ""
                                Dim Peso As Decimal = 0
                                ' Weight is recorded only when the configuration uses weights. The
                                ' withdrawal's own weight is used when it is positive, otherwise
                                ' the product's unit and default weight.
                                If ListaMagDefault.UtilizzaPeso Then
                                    ' For example, a withdrawal weighing 12.5 keeps its own weight
                                    ' and unit, while a weight of 0 takes the product's Peso and
                                    ' UnitaMisuraPeso. Without UtilizzaPeso, a blank unit and 0
                                    ' are stored.
                                    If PickingListRow_Withdrawal.Weight > 0 Then
                                        UMPeso = PickingListRow_Withdrawal.UMWeight
                                        Peso = PickingListRow_Withdrawal.Weight
                                    Else
                                        UMPeso = Prodotto.UnitaMisuraPeso
                                        Peso = Prodotto.Peso
                                    End If
                                End If

                                ' A complaint exists only for the complaint list type. Otherwise
                                ' ReclamoPresente stays Nothing.
                                Dim ReclamoPresente As PWKernel.FunzioniReclami.Reclamo = Nothing
                                ' The insert that follows stamps today's date as yyyyMMdd. It also
                                ' links both lot keys, the pallet and box codes set during
                                ' validation, the serial numbers, ManualUpdate and the complaint
                                ' key.
                                Reclami.TryGetValue(PickingListRow_Withdrawal.ID, ReclamoPresente)

                                ' The withdrawal's warehouses fall back to the row's warehouses.
                                ' Locations are stored as sent, in upper case.
                                Dim idPrelievo As Integer = FunzioniMagazzino.InserisciPrelievoListaMovimentazione(DBData, DBDataTran, Chiave, idRigaListaMovimentazione, CInt(DateTime.Now.ToString("yyyyMMdd")), PickingListRow_Withdrawal.Quantity, False, IdTestataLotto, IdGiacenzaLotto, If((If(PickingListRow_Withdrawal.OriginWarehouse, "")).Trim() <> "", PickingListRow_Withdrawal.OriginWarehouse, PickingListRow.OriginWarehouse), If((If(PickingListRow_Withdrawal.DestinationWarehouse, "")).Trim() <> "", PickingListRow_Withdrawal.DestinationWarehouse, PickingListRow.DestinationWarehouse), If(PickingListRow_Withdrawal.OriginSite, "").ToUpper(), If(PickingListRow_Withdrawal.DestinationSite, "").ToUpper(), False, , PickingListRow_Withdrawal.SerialLabelNumber, UMPeso, Peso, PickingListRow_Withdrawal.Pallet, PickingListRow_Withdrawal.Parcels, (PickingListRow_Withdrawal.SerialCodeNumber & "").Trim, PickingListRow_Withdrawal.ManualUpdate, ReclamoPresente.Chiave, PickingListRow_Withdrawal.PalletCode, PickingListRow_Withdrawal.BoxCode)

                                If Not idPrelievo > 0 Then
                                    PickingList.ErrorType = ErrorTypeList.Integration
                                    Throw New Exception("er_InserisciPrelievoListaMovimentazione")
                                End If
                            Catch ex_prelievo As Exception
                                ' A withdrawal that fails here is logged and flagged, but the row
                                ' continues with its next withdrawal and the method can still
                                ' finish with True. The caller has to read the flags as well as
                                ' the return value.
                                Utility.LogRecord(ex_prelievo, "WebService")
                                If PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.NoError Then
                                    PickingListRow_Withdrawal.ErrorType = ErrorTypeWithdrawal.Integration
                                End If
                                If PickingList.ErrorType = ErrorTypeList.NoError Then
                                    PickingList.ErrorType = ErrorTypeList.Integration
                                End If
                                PickingListRow.LastUpdate = DateTime.Now.ToString("yyyyMMddHHmmss")
                            End Try
                        Next
                        ' The row's completed quantity is recalculated from the withdrawals just
                        ' written.
                        If idRigaListaMovimentazione > 0 Then
                            'aggiorno riga
                            If Not FunzioniMagazzino.AggiornaQuantitaCompletataRigaListaMovimentazione(DBData, DBDataTran, idRigaListaMovimentazione, False, DateTime.Now) Then
                                ' Recalculation runs in the transaction after the row's
                                ' withdrawals, including when some of them failed above.
                                Throw New Exception($"er_AggiornaQuantitaCompletataRigaListaMovimentazione_{PickingListRow.Key}")
                            End If
                        End If

                    Catch ex_riga As Exception
                        ' The real exception is logged here before being replaced, because the
                        ' rethrown one carries only a fixed message.
                        Utility.LogRecord(ex_riga, "WebService")
                        If PickingListRow.ErrorType = ErrorTypeRow.NoError Then
                            PickingListRow.ErrorType = ErrorTypeRow.Integration
                        End If
                        PickingListRow.LastUpdate = DateTime.Now.ToString("yyyyMMddHHmmss")
                        ' Any row failure in the write phase is turned into a generic exception so
                        ' the outer catch ends the method with False. Rows after this one are not
                        ' written.
                        Throw New Exception("er_operazione_riga")
                    End Try
                Next

                ' The list is set to Aperta and its update time is refreshed only after every row
                ' has been written.
                If Not FunzioniMagazzino.SettaStatoListaMovimentazione(DBData, DBDataTran, Chiave, PWKernel.FunzioniMagazzino.StatoListaMovimentazione.Aperta) Then
                    Throw New Exception($"er_SettaStatoListaMovimentazione_{Chiave}")
                End If

                ' The update time is set to the current moment. Status comes first, then time, and
                ' either failure throws into the outer catch.
                If Not FunzioniMagazzino.AggiornaDataAggiornamentoListaMovimentazione(DBData, DBDataTran, Chiave, DateTime.Now) Then
                    Throw New Exception($"er_AggiornaDataAggiornamentoListaMovimentazione_{Chiave}")
                End If

                ' Packing labels are produced only after the list has been written, using the
                ' list's current pallet and parcel counts.
                If PickingList.TagConfigurationKey > 0 Then
                    'genera file
                    Dim PackingLabel As New TelnoVanWS.Warehouse.PackingLabel
                    ' A failure in PackingListLabel reaches the outer catch, so the method returns
                    ' False even though every row was already written in the transaction.
                    PackingLabel.Pallet = PickingList.CurrentPallet
                    PackingLabel.Box = PickingList.CurrentParcels
                    PackingLabel.ConfigurationKey = PickingList.TagConfigurationKey
                    Me.PackingListLabel(PackingLabel)
                End If
            End If

            ' This is the success path. The Finally block then finds the connection closed and
            ' does nothing.
            DB.Close()

            ' True is also returned when validation found errors and nothing was written, so True
            ' alone does not mean the list was saved.
            Return True
        Catch ex As Exception
            ' A more specific list flag set earlier, such as Application or WarehouseError, is
            ' kept.
            If PickingList.ErrorType = ErrorTypeList.NoError Then
                PickingList.ErrorType = ErrorTypeList.Integration
            End If
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            ' Only the read connection is closed here. DBData and its transaction stay open for
            ' the caller.
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function

End Class
