' Splits one packing-list row into two new rows, each with its own pallet and package range,
' inside the caller's ODBC transaction. The original row is deleted first. A product row whose
' package group is tied to a DDT row or an allestimento row has that group deleted and replaced by
' two new groups. It then gets quantities and weights recomputed from product and component
' weights, read over a second connection opened from Login.DBAziendaString. Any other row is split
' proportionally on its stored quantity and weights. The two rows are then inserted and the header
' optionally refreshed; any exception is logged and turned into a False result.
Imports PWKernel.FunzioniAllestimentiVendita.ModalitaPallet
Imports TelnoVan.TelnoVan.TipoRigaCicloAttivo
Imports TelnoVan
Imports System.Web.HttpUtility
Imports PWKernel.FunzioniTabellaImport
Partial Public Class FunzioniPackingList
#Region "Dividi riga packing"
    ''' <summary>
    ''' Returns True only when every step succeeds; on any thrown error it logs and returns False
    ''' without rolling anything back itself. Writes already made through DBdata under DBdataTran
    ''' therefore stay in that transaction, and the caller decides whether to commit or roll back.
    ''' NumPalletDa1/A1 and NumPalletDa2/A2 are passed straight through as the pallet ranges of the
    ''' two new rows. NumImballi1 and NumImballi2 are package counts and drive both the package
    ''' numbering and, for product rows, the quantity split.
    ''' </summary>
    Function DividiRigaPackingList(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef RigaOrigine As RigaPackingList _
                 , ByVal NumPalletDa1 As Integer, ByVal NumPalletA1 As Integer, ByVal NumImballi1 As Integer _
                 , ByVal NumPalletDa2 As Integer, ByVal NumPalletA2 As Integer, ByVal NumImballi2 As Integer, ByVal IFAggiornaTestataPackingList As Boolean) As Boolean
        ' Second connection, separate from DBdata and outside DBdataTran, used for product
        ' lookups, weight conversions and as the first argument of InserisciGruppoImballiRigaDDT.
        ' It is closed on success and again in Finally if still open, so an exception never leaves
        ' it open.
        Dim DBPW As New Odbc.OdbcConnection
        Try
            DBPW.ConnectionString = Login.DBAziendaString
            DBPW.Open()
            ' The original row is removed before anything is recomputed or inserted. A failure
            ' here aborts the whole split before any group or row is touched. RigaOrigine is still
            ' read afterwards, so all its values come from the in-memory copy, not from the
            ' database.
            If Not EliminaRigaPackingList(DBdata, DBdataTran, RigaOrigine.Chiave, False) Then Throw New Exception("er_EliminaRigaPackingList")
            Dim AppoFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim AppoFunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim AppoFunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)

            ' Package numbering of the new rows always restarts at 1 and runs contiguously,
            ' whatever range the original row had. For example, NumImballi1 = 3 and NumImballi2 =
            ' 2 give packages 1..3 on the first row and 4..5 on the second (NumImballoDa2 = 4,
            ' NumImballoA2 = 4 + 2 - 1 = 5).
            Dim NumImballoDa1 As Integer = 1
            Dim NumImballoA1 As Integer = NumImballi1
            Dim NumImballoDa2 As Integer = NumImballi1 + 1
            Dim NumImballoA2 As Integer = NumImballoDa2 + NumImballi2 - 1
            ' Product rows get quantities and weights rebuilt from master data. Every other row
            ' type takes the proportional branch further down, which uses only values already
            ' stored on RigaOrigine.
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                Dim AppoFunzioniProdotti As New FunzioniProdotti(Login)
                ' The product must exist; an empty or blank Codice on the returned record is
                ' treated as not found and aborts with an error carrying the product code.
                Dim AppoProdotto As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, RigaOrigine.CodiceProdotto, False, False)
                If CStr(AppoProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaOrigine.CodiceProdotto)
                ' Weight of one unit of product, converted by Utility.ConversionePesoProdotti from
                ' the product's own weight unit. Every net weight below is this value times a
                ' quantity, for example 36 units at 0.5 give a net weight of 18.
                Dim UMPesoMonoImballoSecondoProdotto As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdotto.UnitaMisuraPeso, AppoProdotto.Peso)
                ' These start at zero because some paths assign only part of them. When a product
                ' row has a GruppoImballo code but neither a DDT row nor an allestimento row key,
                ' no group is inserted. Both group keys then reach InserisciRigaPackingList as 0,
                ' and gross weight equals net weight.
                Dim QtaPrimoImballo As Decimal = 0
                Dim QtaSecondoImballo As Decimal = 0
                Dim PesoNettoPrimoImballo As Decimal = 0
                Dim PesoNettoSecondoImballo As Decimal = 0
                Dim PesoLordoPrimoImballo As Decimal = 0
                Dim PesoLordoSecondoImballo As Decimal = 0
                Dim ChiaveGruppoImballo1 As Integer = 0
                Dim ChiaveGruppoImballo2 As Integer = 0
                Dim ChiaveRigaPL1 As Integer
                Dim ChiaveRigaPL2 As Integer
                ' A package group already exists for this row and belongs to a DDT row, so it is
                ' rebuilt there. The check on ChiaveImballo comes first, so a row with both a DDT
                ' key and an allestimento key goes down this path.
                If RigaOrigine.ChiaveImballo > 0 AndAlso RigaOrigine.ChiaveRigaDDT > 0 Then
                    ' The DDT row supplies NumeroDDT, DataDDT and CodiceIntestatario for the two
                    ' new groups; a non-positive Chiave means it was not found.
                    Dim RigaDDT As FunzioniDDTVendita.RigaDDT = AppoFunzioniDDTVendita.RecuperaRigaDDTVendita(DBdata, DBdataTran, RigaOrigine.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                    Dim ImballoPrimario As New FunzioniDDTVendita.ImballoRigaDDT
                    ' The primary package is the one component with a blank CodiceComponente. The
                    ' loop stops at the first such entry, and its capacity sets how many units fit
                    ' in one package. The other, coded components are secondary packaging and only
                    ' add weight.
                    Dim ListaImballiRiga As ArrayList = AppoFunzioniDDTVendita.RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, RigaOrigine.ChiaveImballo)
                    For Each RigaImballo As FunzioniDDTVendita.ImballoRigaDDT In ListaImballiRiga
                        If CStr(RigaImballo.CodiceComponente & "").Trim = "" Then
                            ImballoPrimario = RigaImballo
                            Exit For
                        End If
                    Next
                    ' No primary component found leaves ImballoPrimario at its freshly constructed
                    ' default, whose Chiave is taken as non-positive, and the split is aborted.
                    If ImballoPrimario.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")
                    ' First row quantity is full packages times capacity; the second row takes
                    ' whatever remains of QuantitaAssociata. Example: capacity 12, NumImballi1 =
                    ' 3, QuantitaAssociata = 50 gives 36 on the first row and 14 on the second.
                    ' NumImballi2 is not used in this arithmetic, only as the package count of the
                    ' second group.
                    QtaPrimoImballo = ImballoPrimario.CapacitaImballo * NumImballi1
                    QtaSecondoImballo = RigaOrigine.QuantitaAssociata - QtaPrimoImballo
                    PesoNettoPrimoImballo = QtaPrimoImballo * UMPesoMonoImballoSecondoProdotto
                    PesoNettoSecondoImballo = QtaSecondoImballo * UMPesoMonoImballoSecondoProdotto
                    ' Gross weight starts equal to net weight; the component loops below add the
                    ' packaging weight once the new groups exist.
                    PesoLordoPrimoImballo = PesoNettoPrimoImballo
                    PesoLordoSecondoImballo = PesoNettoSecondoImballo
                    ' The old group is deleted before the two replacements are inserted, so the
                    ' DDT row never holds the old group alongside the new ones. Both replacements
                    ' reuse the original GruppoImballo code and differ only in quantity and
                    ' package count.
                    If Not AppoFunzioniDDTVendita.EliminaGruppoImballiRigaDDT(DBdata, DBdataTran, RigaOrigine.ChiaveImballo, False, False, False) Then Throw New Exception("er_EliminaGruppoImballiRigaDDT")
                    ' Returns the key of the new group, which becomes ChiaveGruppoImballo1 on the
                    ' first new packing-list row; a non-positive key is treated as failure.
                    ChiaveGruppoImballo1 = AppoFunzioniDDTVendita.InserisciGruppoImballiRigaDDT(DBPW, DBdata, DBdataTran _
                                                                                                , RigaOrigine.ChiaveRigaDDT _
                                                                                                , RigaOrigine.ChiaveDDT _
                                                                                                , RigaOrigine.GruppoImballo _
                                                                                                , QtaPrimoImballo _
                                                                                                , NumImballi1 _
                                                                                                , RigaDDT.NumeroDDT _
                                                                                                , RigaDDT.DataDDT _
                                                                                                , RigaDDT.CodiceIntestatario _
                                                                                                , True _
                                                                                                , True _
                                                                                                , False)
                    If ChiaveGruppoImballo1 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaDDT")
                    ' Same call for the remainder, linked later to the second new packing-list
                    ' row.
                    ChiaveGruppoImballo2 = AppoFunzioniDDTVendita.InserisciGruppoImballiRigaDDT(DBPW, DBdata, DBdataTran _
                                                                                                , RigaOrigine.ChiaveRigaDDT _
                                                                                                , RigaOrigine.ChiaveDDT _
                                                                                                , RigaOrigine.GruppoImballo _
                                                                                                , QtaSecondoImballo _
                                                                                                , NumImballi2 _
                                                                                                , RigaDDT.NumeroDDT _
                                                                                                , RigaDDT.DataDDT _
                                                                                                , RigaDDT.CodiceIntestatario _
                                                                                                , True _
                                                                                                , True _
                                                                                                , False)
                    If ChiaveGruppoImballo2 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaDDT")
                    ' Components are read back from the group just inserted, not from the deleted
                    ' one, so gross weight reflects the packaging the insert created for
                    ' NumImballi1 packages. Each coded component adds QuantitaImballi times its
                    ' own converted unit weight. Example: 3 cartons at 0.2 add 0.6 to a net weight
                    ' of 18, giving 19.2.
                    ListaImballiRiga = AppoFunzioniDDTVendita.RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballo1)
                    For Each ImballoSecondario As FunzioniDDTVendita.ImballoRigaDDT In ListaImballiRiga
                        If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                            ' Each secondary component must itself exist as a product; a blank
                            ' Codice aborts with the component code in the message.
                            Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                            If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                            Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                            PesoLordoPrimoImballo = PesoLordoPrimoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                        End If
                    Next
                    ' Same accumulation for the second group, adding only to the second row's
                    ' gross weight.
                    ListaImballiRiga = AppoFunzioniDDTVendita.RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballo2)
                    For Each ImballoSecondario As FunzioniDDTVendita.ImballoRigaDDT In ListaImballiRiga
                        If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                            Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                            If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                            Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                            PesoLordoSecondoImballo = PesoLordoSecondoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                        End If
                    Next
                ElseIf RigaOrigine.ChiaveImballo > 0 AndAlso RigaOrigine.ChiaveRigaAllestimento > 0 Then
                    ' Same rebuild as the DDT path, but for a group belonging to an allestimento
                    ' row. The primary component is again the first entry with a blank
                    ' CodiceComponente, and its capacity splits the quantity.
                    Dim ImballoPrimario As New FunzioniAllestimentiVendita.ImballoRigaAllestimento
                    Dim ListaImballiRiga As ArrayList = AppoFunzioniAllestimentiVendita.RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, RigaOrigine.ChiaveImballo)
                    For Each RigaImballo As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ListaImballiRiga
                        If CStr(RigaImballo.CodiceComponente & "").Trim = "" Then
                            ImballoPrimario = RigaImballo
                            Exit For
                        End If
                    Next
                    ' Same abort when no primary component is found in the allestimento group.
                    If ImballoPrimario.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")
                    ' Same capacity-based split as the DDT path: capacity times NumImballi1 for
                    ' the first row, the rest of QuantitaAssociata for the second.
                    QtaPrimoImballo = ImballoPrimario.CapacitaImballo * NumImballi1
                    QtaSecondoImballo = RigaOrigine.QuantitaAssociata - QtaPrimoImballo
                    PesoNettoPrimoImballo = QtaPrimoImballo * UMPesoMonoImballoSecondoProdotto
                    PesoNettoSecondoImballo = QtaSecondoImballo * UMPesoMonoImballoSecondoProdotto
                    PesoLordoPrimoImballo = PesoNettoPrimoImballo
                    PesoLordoSecondoImballo = PesoNettoSecondoImballo
                    ' The old allestimento group is removed before the two replacements are
                    ' created. Both replacements keep the original GruppoImballo code and
                    ' ChiaveAllestimento.
                    If Not AppoFunzioniAllestimentiVendita.EliminaGruppoImballiRigaAllestimento(DBdata, DBdataTran, RigaOrigine.ChiaveImballo, False, False) Then Throw New Exception("er_EliminaGruppoImballiRigaAllestimento")
                    ' Unlike the DDT insert, this takes no second connection and no document
                    ' header data; the returned key links the first new packing-list row to its
                    ' group.
                    ChiaveGruppoImballo1 = AppoFunzioniAllestimentiVendita.InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran _
                                                                                                                  , RigaOrigine.ChiaveRigaAllestimento _
                                                                                                                  , RigaOrigine.ChiaveAllestimento _
                                                                                                                  , RigaOrigine.GruppoImballo _
                                                                                                                  , QtaPrimoImballo _
                                                                                                                  , NumImballi1 _
                                                                                                                  , True _
                                                                                                                  , True)
                    If ChiaveGruppoImballo1 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaAllestimento")
                    ' Second allestimento group for the remaining quantity and NumImballi2
                    ' packages.
                    ChiaveGruppoImballo2 = AppoFunzioniAllestimentiVendita.InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran _
                                                                                                                  , RigaOrigine.ChiaveRigaAllestimento _
                                                                                                                  , RigaOrigine.ChiaveAllestimento _
                                                                                                                  , RigaOrigine.GruppoImballo _
                                                                                                                  , QtaSecondoImballo _
                                                                                                                  , NumImballi2 _
                                                                                                                  , True _
                                                                                                                  , True)
                    If ChiaveGruppoImballo2 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaAllestimento")
                    ' Gross weight of the first row: net weight plus each coded component of the
                    ' newly inserted group times that component's converted unit weight.
                    ListaImballiRiga = AppoFunzioniAllestimentiVendita.RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballo1)
                    For Each ImballoSecondario As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ListaImballiRiga
                        If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                            Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                            If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                            Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                            PesoLordoPrimoImballo = PesoLordoPrimoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                        End If
                    Next
                    ' Same accumulation for the second allestimento group.
                    ListaImballiRiga = AppoFunzioniAllestimentiVendita.RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballo2)
                    For Each ImballoSecondario As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ListaImballiRiga
                        If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                            Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                            If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                            Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                            PesoLordoSecondoImballo = PesoLordoSecondoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                        End If
                    Next
                ElseIf CStr(RigaOrigine.GruppoImballo & "").Trim <> "" Then
                    ' No group instance exists yet, only a GruppoImballo code, so capacity comes
                    ' from the group's master data; a blank Codice means the code was not found.
                    Dim GruppoImballo As FunzioniAnagrafiche.GruppoImballi = AppoFunzioniAnagrafiche.RecuperaGruppoImballi(DBdata, DBdataTran, RigaOrigine.GruppoImballo)
                    If CStr(GruppoImballo.Codice & "").Trim = "" Then Throw New Exception("er_ComponenteGruppoImb")
                    Dim ComponentiGruppoImballo As ArrayList = AppoFunzioniAnagrafiche.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, RigaOrigine.GruppoImballo)
                    ' Capacity-based split as in the paths above, using GruppoImballo.Capacita in
                    ' place of a component's capacity. Example: capacity 10, NumImballi1 = 4,
                    ' QuantitaAssociata = 55 gives 40 and 15.
                    QtaPrimoImballo = GruppoImballo.Capacita * NumImballi1
                    QtaSecondoImballo = RigaOrigine.QuantitaAssociata - QtaPrimoImballo
                    PesoNettoPrimoImballo = QtaPrimoImballo * UMPesoMonoImballoSecondoProdotto
                    PesoLordoPrimoImballo = PesoNettoPrimoImballo
                    PesoNettoSecondoImballo = QtaSecondoImballo * UMPesoMonoImballoSecondoProdotto
                    PesoLordoSecondoImballo = PesoNettoSecondoImballo
                    ' New groups are created only where the row links to a DDT row or an
                    ' allestimento row. Without either key none is created, and both rows keep
                    ' group key 0 with gross weight equal to net weight.
                    If RigaOrigine.ChiaveRigaDDT > 0 Then
                        ' Header data for the new groups comes from the DDT row, which must exist.
                        Dim RigaDDT As FunzioniDDTVendita.RigaDDT = AppoFunzioniDDTVendita.RecuperaRigaDDTVendita(DBdata, DBdataTran, RigaOrigine.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                        ' Nothing is deleted first on this path, since the row carried no group
                        ' instance (ChiaveImballo not positive); two groups are simply created.
                        ChiaveGruppoImballo1 = AppoFunzioniDDTVendita.InserisciGruppoImballiRigaDDT(DBPW, DBdata, DBdataTran _
                                                                                                    , RigaOrigine.ChiaveRigaDDT _
                                                                                                    , RigaOrigine.ChiaveDDT _
                                                                                                    , RigaOrigine.GruppoImballo _
                                                                                                    , QtaPrimoImballo _
                                                                                                    , NumImballi1 _
                                                                                                    , RigaDDT.NumeroDDT _
                                                                                                    , RigaDDT.DataDDT _
                                                                                                    , RigaDDT.CodiceIntestatario _
                                                                                                    , True _
                                                                                                    , True _
                                                                                                    , False)
                        If ChiaveGruppoImballo1 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaDDT")
                        ChiaveGruppoImballo2 = AppoFunzioniDDTVendita.InserisciGruppoImballiRigaDDT(DBPW, DBdata, DBdataTran _
                                                                                                    , RigaOrigine.ChiaveRigaDDT _
                                                                                                    , RigaOrigine.ChiaveDDT _
                                                                                                    , RigaOrigine.GruppoImballo _
                                                                                                    , QtaSecondoImballo _
                                                                                                    , NumImballi2 _
                                                                                                    , RigaDDT.NumeroDDT _
                                                                                                    , RigaDDT.DataDDT _
                                                                                                    , RigaDDT.CodiceIntestatario _
                                                                                                    , True _
                                                                                                    , True _
                                                                                                    , False)
                        If ChiaveGruppoImballo2 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaDDT")
                        ' Gross weight of each row is built from the secondary components the
                        ' insert generated. Only entries with a non-blank CodiceComponente add
                        ' weight, each as QuantitaImballi times the component's converted unit
                        ' weight.
                        Dim ListaImballiRiga As ArrayList = AppoFunzioniDDTVendita.RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballo1)
                        For Each ImballoSecondario As FunzioniDDTVendita.ImballoRigaDDT In ListaImballiRiga
                            If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                                Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                                If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                                Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                                PesoLordoPrimoImballo = PesoLordoPrimoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                            End If
                        Next
                        ' Same accumulation over the second new group, adding only to the second
                        ' row's gross weight.
                        ListaImballiRiga = AppoFunzioniDDTVendita.RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, ChiaveGruppoImballo2)
                        For Each ImballoSecondario As FunzioniDDTVendita.ImballoRigaDDT In ListaImballiRiga
                            If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                                Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                                If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                                Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                                PesoLordoSecondoImballo = PesoLordoSecondoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                            End If
                        Next
                    ElseIf RigaOrigine.ChiaveRigaAllestimento > 0 Then
                        ' Allestimento counterpart: two groups are created from the code alone,
                        ' one for each quantity and package count.
                        ChiaveGruppoImballo1 = AppoFunzioniAllestimentiVendita.InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran _
                                                                                                                      , RigaOrigine.ChiaveRigaAllestimento _
                                                                                                                      , RigaOrigine.ChiaveAllestimento _
                                                                                                                      , RigaOrigine.GruppoImballo _
                                                                                                                      , QtaPrimoImballo _
                                                                                                                      , NumImballi1 _
                                                                                                                      , True _
                                                                                                                      , True)
                        If ChiaveGruppoImballo1 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaAllestimento")
                        ChiaveGruppoImballo2 = AppoFunzioniAllestimentiVendita.InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran _
                                                                                                                      , RigaOrigine.ChiaveRigaAllestimento _
                                                                                                                      , RigaOrigine.ChiaveAllestimento _
                                                                                                                      , RigaOrigine.GruppoImballo _
                                                                                                                      , QtaSecondoImballo _
                                                                                                                      , NumImballi2 _
                                                                                                                      , True _
                                                                                                                      , True)
                        If ChiaveGruppoImballo2 <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaAllestimento")
                        ' Gross weight for the first row from the components of the first new
                        ' allestimento group.
                        Dim ListaImballiRiga As ArrayList = AppoFunzioniAllestimentiVendita.RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballo1)
                        For Each ImballoSecondario As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ListaImballiRiga
                            If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                                Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                                If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                                Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                                PesoLordoPrimoImballo = PesoLordoPrimoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                            End If
                        Next
                        ' Gross weight for the second row from the components of the second new
                        ' allestimento group.
                        ListaImballiRiga = AppoFunzioniAllestimentiVendita.RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, ChiaveGruppoImballo2)
                        For Each ImballoSecondario As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ListaImballiRiga
                            If CStr(ImballoSecondario.CodiceComponente & "").Trim <> "" Then
                                Dim AppoProdottoCompoImbaCartone As FunzioniProdotti.Prodotto = AppoFunzioniProdotti.PrelevaProdotto(DBPW, ImballoSecondario.CodiceComponente, False, False)
                                If CStr(AppoProdottoCompoImbaCartone.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ImballoSecondario.CodiceComponente)
                                Dim UMPesoMonoComponente As Decimal = Utility.ConversionePesoProdotti(DBPW, AppoProdottoCompoImbaCartone.UnitaMisuraPeso, AppoProdottoCompoImbaCartone.Peso)
                                PesoLordoSecondoImballo = PesoLordoSecondoImballo + (ImballoSecondario.QuantitaImballi * UMPesoMonoComponente)
                            End If
                        Next
                    End If
                Else
                    ' No group at all: the quantity is split in proportion to the package
                    ' counts, as for the other row types, and the second row takes the rest.
                    QtaPrimoImballo = Math.Truncate(RigaOrigine.QuantitaAssociata / (RigaOrigine.NumImballoA - RigaOrigine.NumImballoDa + 1) * NumImballi1)
                    ' The second row takes the exact remainder, so the two quantities always add
                    ' up to QuantitaAssociata. Example: 47 units over original packages 1..5 with
                    ' NumImballi1 = 3 gives Truncate(47 / 5 * 3) = Truncate(28.2) = 28 and 19.
                    QtaSecondoImballo = RigaOrigine.QuantitaAssociata - QtaPrimoImballo
                    ' Weights are recomputed from the product's unit weight rather than taken from
                    ' the original row; with no group there is no packaging, so gross weight
                    ' equals net weight.
                    PesoNettoPrimoImballo = QtaPrimoImballo * UMPesoMonoImballoSecondoProdotto
                    PesoLordoPrimoImballo = PesoNettoPrimoImballo
                    PesoNettoSecondoImballo = QtaSecondoImballo * UMPesoMonoImballoSecondoProdotto
                    PesoLordoSecondoImballo = PesoNettoSecondoImballo
                End If

                ' First new row. Document and product links, pallet type, dimensions, volumes,
                ' description and pallet weight are copied unchanged from the original row, as are
                ' QuantitaOrigine and CapacitaImballo. Only the pallet and package ranges, the
                ' group key, the quantity and the weights differ between the two rows.
                ChiaveRigaPL1 = InserisciRigaPackingList(DBdata, DBdataTran _
                                                , RigaOrigine.ChiavePackingList _
                                                , RigaOrigine.ChiaveAllestimento _
                                                , RigaOrigine.ChiaveRigaAllestimento _
                                                , RigaOrigine.TipoDDT _
                                                , RigaOrigine.ChiaveDDT _
                                                , RigaOrigine.ChiaveRigaDDT _
                                                , RigaOrigine.CodiceProdotto _
                                                , RigaOrigine.TipoRiga _
                                                , RigaOrigine.QuantitaOrigine _
                                                , NumPalletDa1 _
                                                , NumPalletA1 _
                                                , RigaOrigine.TipoPallet _
                                                , ChiaveGruppoImballo1 _
                                                , RigaOrigine.GruppoImballo _
                                                , RigaOrigine.ComponenteImballo _
                                                , RigaOrigine.CapacitaImballo _
                                                , NumImballoDa1 _
                                                , NumImballoA1 _
                                                , QtaPrimoImballo _
                                                , RigaOrigine.UMPeso _
                                                , PesoNettoPrimoImballo _
                                                , PesoLordoPrimoImballo _
                                                , RigaOrigine.DimLunImballo _
                                                , RigaOrigine.DimLarImballo _
                                                , RigaOrigine.DimAltImballo _
                                                , RigaOrigine.DimensioniImballo _
                                                , RigaOrigine.VolumeImballo _
                                                , RigaOrigine.DimLunPallet _
                                                , RigaOrigine.DimLarPallet _
                                                , RigaOrigine.DimAltPallet _
                                                , RigaOrigine.DimensioniPallet _
                                                , RigaOrigine.VolumePallet _
                                                , False _
                                                , RigaOrigine.DescrizioneProdotto _
                                                , RigaOrigine.PesoPallet _
                                                , RigaOrigine.CodIndiCons)
                ' A non-positive key from the insert is treated as failure. The second row is then
                ' never created, and the error leaves the transaction with the original row
                ' already deleted.
                If ChiaveRigaPL1 <= 0 Then Throw New Exception("er_InserisciRigaPackingList")

                ' Second new row, built from the same copied values with the second pallet range,
                ' the second group key, packages NumImballoDa2..NumImballoA2 and the remainder
                ' quantity and weights.
                ChiaveRigaPL2 = InserisciRigaPackingList(DBdata, DBdataTran _
                                                , RigaOrigine.ChiavePackingList _
                                                , RigaOrigine.ChiaveAllestimento _
                                                , RigaOrigine.ChiaveRigaAllestimento _
                                                , RigaOrigine.TipoDDT _
                                                , RigaOrigine.ChiaveDDT _
                                                , RigaOrigine.ChiaveRigaDDT _
                                                , RigaOrigine.CodiceProdotto _
                                                , RigaOrigine.TipoRiga _
                                                , RigaOrigine.QuantitaOrigine _
                                                , NumPalletDa2 _
                                                , NumPalletA2 _
                                                , RigaOrigine.TipoPallet _
                                                , ChiaveGruppoImballo2 _
                                                , RigaOrigine.GruppoImballo _
                                                , RigaOrigine.ComponenteImballo _
                                                , RigaOrigine.CapacitaImballo _
                                                , NumImballoDa2 _
                                                , NumImballoA2 _
                                                , QtaSecondoImballo _
                                                , RigaOrigine.UMPeso _
                                                , PesoNettoSecondoImballo _
                                                , PesoLordoSecondoImballo _
                                                , RigaOrigine.DimLunImballo _
                                                , RigaOrigine.DimLarImballo _
                                                , RigaOrigine.DimAltImballo _
                                                , RigaOrigine.DimensioniImballo _
                                                , RigaOrigine.VolumeImballo _
                                                , RigaOrigine.DimLunPallet _
                                                , RigaOrigine.DimLarPallet _
                                                , RigaOrigine.DimAltPallet _
                                                , RigaOrigine.DimensioniPallet _
                                                , RigaOrigine.VolumePallet _
                                                , False _
                                                , RigaOrigine.DescrizioneProdotto _
                                                , RigaOrigine.PesoPallet _
                                                , RigaOrigine.CodIndiCons)
                If ChiaveRigaPL2 <= 0 Then Throw New Exception("er_InserisciRigaPackingList")
            Else
                ' Despite its name, this is the package count of the original row, used as the
                ' denominator of the proportional split. Example: packages 6..10 give 5.
                Dim QtaPrimoPallet As Integer = RigaOrigine.NumImballoA - RigaOrigine.NumImballoDa + 1
                ' First row quantity is the per-package share times NumImballi1, truncated to a
                ' whole number. Example: QuantitaAssociata 47, 5 packages, NumImballi1 = 3 gives
                ' 28.
                Dim AppoQuantitaPrimoImballo As Decimal = Math.Truncate(RigaOrigine.QuantitaAssociata / QtaPrimoPallet * NumImballi1)
                ' Weights are split in the same proportion as the quantity, using the original
                ' row's stored weights. Example: PesoNetto 10 and QuantitaAssociata 47 with 28
                ' units on the first row give about 5.957. This path depends on QuantitaAssociata
                ' not being zero, since it is the divisor.
                Dim PesoNettoPrimoImballo As Decimal = RigaOrigine.PesoNetto / RigaOrigine.QuantitaAssociata * AppoQuantitaPrimoImballo
                Dim PesoLordoPrimoImballo As Decimal = RigaOrigine.PesoLordo / RigaOrigine.QuantitaAssociata * AppoQuantitaPrimoImballo
                ' Non-product rows get group key 0 and capacity 0: no package group is read,
                ' deleted or created for them, whatever GruppoImballo and ComponenteImballo values
                ' they carry.
                Dim ChiaveRigaPL1 As Integer = InserisciRigaPackingList(DBdata, DBdataTran _
                                                , RigaOrigine.ChiavePackingList _
                                                , RigaOrigine.ChiaveAllestimento _
                                                , RigaOrigine.ChiaveRigaAllestimento _
                                                , RigaOrigine.TipoDDT _
                                                , RigaOrigine.ChiaveDDT _
                                                , RigaOrigine.ChiaveRigaDDT _
                                                , RigaOrigine.CodiceProdotto _
                                                , RigaOrigine.TipoRiga _
                                                , RigaOrigine.QuantitaOrigine _
                                                , NumPalletDa1 _
                                                , NumPalletA1 _
                                                , RigaOrigine.TipoPallet _
                                                , 0 _
                                                , RigaOrigine.GruppoImballo _
                                                , RigaOrigine.ComponenteImballo _
                                                , 0 _
                                                , NumImballoDa1 _
                                                , NumImballoA1 _
                                                , AppoQuantitaPrimoImballo _
                                                , RigaOrigine.UMPeso _
                                                , PesoNettoPrimoImballo _
                                                , PesoLordoPrimoImballo _
                                                , RigaOrigine.DimLunImballo _
                                                , RigaOrigine.DimLarImballo _
                                                , RigaOrigine.DimAltImballo _
                                                , RigaOrigine.DimensioniImballo _
                                                , RigaOrigine.VolumeImballo _
                                                , RigaOrigine.DimLunPallet _
                                                , RigaOrigine.DimLarPallet _
                                                , RigaOrigine.DimAltPallet _
                                                , RigaOrigine.DimensioniPallet _
                                                , RigaOrigine.VolumePallet _
                                                , False _
                                                , RigaOrigine.DescrizioneProdotto _
                                                , RigaOrigine.PesoPallet _
                                                , RigaOrigine.CodIndiCons)
                If ChiaveRigaPL1 <= 0 Then Throw New Exception("er_InserisciRigaPackingList")
                ' Quantity and both weights of the second row are the remainders of the original
                ' values. The two new rows therefore always sum back to the original totals,
                ' whatever rounding the proportional shares produced. Example: 19 units and about
                ' 4.043 net weight in the case above.
                Dim AppoQiantitaSecondoImballo As Decimal = RigaOrigine.QuantitaAssociata - AppoQuantitaPrimoImballo
                Dim PesoNettoSecondoImballo As Decimal = RigaOrigine.PesoNetto - PesoNettoPrimoImballo
                Dim PesoLordoSecondoImballo As Decimal = RigaOrigine.PesoLordo - PesoLordoPrimoImballo
                ' Second non-product row, with the second pallet range, packages
                ' NumImballoDa2..NumImballoA2 and the remainder quantity and weights.
                Dim ChiaveRigaPL2 As Integer = InserisciRigaPackingList(DBdata, DBdataTran _
                                                , RigaOrigine.ChiavePackingList _
                                                , RigaOrigine.ChiaveAllestimento _
                                                , RigaOrigine.ChiaveRigaAllestimento _
                                                , RigaOrigine.TipoDDT _
                                                , RigaOrigine.ChiaveDDT _
                                                , RigaOrigine.ChiaveRigaDDT _
                                                , RigaOrigine.CodiceProdotto _
                                                , RigaOrigine.TipoRiga _
                                                , RigaOrigine.QuantitaOrigine _
                                                , NumPalletDa2 _
                                                , NumPalletA2 _
                                                , RigaOrigine.TipoPallet _
                                                , 0 _
                                                , RigaOrigine.GruppoImballo _
                                                , RigaOrigine.ComponenteImballo _
                                                , 0 _
                                                , NumImballoDa2 _
                                                , NumImballoA2 _
                                                , AppoQiantitaSecondoImballo _
                                                , RigaOrigine.UMPeso _
                                                , PesoNettoSecondoImballo _
                                                , PesoLordoSecondoImballo _
                                                , RigaOrigine.DimLunImballo _
                                                , RigaOrigine.DimLarImballo _
                                                , RigaOrigine.DimAltImballo _
                                                , RigaOrigine.DimensioniImballo _
                                                , RigaOrigine.VolumeImballo _
                                                , RigaOrigine.DimLunPallet _
                                                , RigaOrigine.DimLarPallet _
                                                , RigaOrigine.DimAltPallet _
                                                , RigaOrigine.DimensioniPallet _
                                                , RigaOrigine.VolumePallet _
                                                , False _
                                                , RigaOrigine.DescrizioneProdotto _
                                                , RigaOrigine.PesoPallet _
                                                , RigaOrigine.CodIndiCons)
                If ChiaveRigaPL2 <= 0 Then Throw New Exception("er_InserisciRigaPackingList")
            End If
            ' Callers that split several rows in one go can pass False and refresh the header once
            ' themselves. A failed refresh still makes the whole method return False after both
            ' rows were inserted.
            If IFAggiornaTestataPackingList Then
                If Not AggiornaTestataPackingList(DBdata, DBdataTran, RigaOrigine.ChiavePackingList) Then Throw New Exception("er_AggiornaTestataPackingList")
            End If
            ' Explicit close on the success path; Finally closes it again only if it is still
            ' open.
            DBPW.Close()
            Return True
        Catch ex As Exception
            ' Every failure, whether from the "er_" codes thrown above or from a database call,
            ' ends here. It is logged with the current user and turned into False, so callers
            ' never see the exception itself.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on both success and failure, so the second connection is closed even when the
            ' Catch returns early.
            If DBPW.State <> ConnectionState.Closed Then
                DBPW.Close()
            End If
        End Try
    End Function
#End Region

End Class
