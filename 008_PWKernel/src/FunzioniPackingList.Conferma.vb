' Confirms a packing list. It copies the package counts for its rows onto the linked sales
' preparation (allestimento) or delivery note (DDT), pushes its weight, package and pallet totals
' onto that source document, rebuilds the document's pallet weight and volume records, and then
' sets the CONFERMATO flag. It also provides helpers to rewrite the header references, check that
' a packing list number is unique and read header notes. ConfermaPackingList works entirely on the
' caller's connection and transaction, so the caller decides whether to commit or roll back.
' Overloads without a connection open one from Login.DBAziendaString and hand the work to the
' overload that takes a connection. Every method catches its errors, logs them with Login.Utente
' and returns False or Nothing.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.IO.File
Imports System.Data.SqlClient
Imports System.Threading.Thread
Imports System.Globalization.CultureInfo
Imports rw = Siberix.ReportWriter

Partial Public Class FunzioniPackingList
    ''' <summary>
    ''' Conferma il PackingList con l'aggiornamento dei dati 
    ''' in allestimento vendita o in DDT
    ''' </summary>
    Public Function ConfermaPackingList(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                        ByVal ChiavePackingList As Integer) As Boolean
        ' Nothing in this method commits or rolls back. Every write goes through DBdata and
        ' DBdataTran, which the caller owns, so on a False return the caller must roll back to
        ' discard the package updates already made earlier in the loop.
        Try
            'Recupero testata del PackingList
            Dim TestPack As TestataPackingList = RecuperaPackingList(DBdata, DBdataTran, ChiavePackingList)
            ' A header key of zero or less means the packing list could not be read. The exception
            ' is caught below and becomes a False return.
            If TestPack.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingList")

            Dim AlleFu As New FunzioniAllestimentiVendita(Login)
            Dim DDTFu As New FunzioniDDTVendita(Login)
            Dim DDTTrasportoFu As New FunzioniDDTTrasporto(Login)

            ' Keys are stored as boxed Integers, and ArrayList.Contains compares them by value, so
            ' each preparation row is cleared at most once per confirmation even when several
            ' packing list rows point to it.
            Dim AlleRigheCanc As New ArrayList          'Per tenere traccia delle righe allestimento dove eliminare gli imballi
            Dim DDTRigheCanc As New ArrayList           'Per tenere traccia delle righe DDT dove eliminare gli imballi
            ' Despite its name, this collects one packing list row for each change of pallet
            ' range. These rows later become the pallet weight and volume records.
            Dim AlleGruppiImballoAssociati As New ArrayList              'Per tenere traccia dei gruppi imballi già associati al materiale prodotto
            '
            'Leggo le righe materiali prodotti e per i colli inseriti in un materiale prodotto completo e in un gruppo imballo
            'specificato aggiungo alla rispettiva immagine dove già esiste (come risultato di ricalcolo) o la creo se 
            'non esiste
            '
            Dim NumPallDa As Integer = 0
            ' NumPallDa and NumPallA remember the pallet range of the last pallet row seen.
            ' Because they start at 0, a first pallet row whose range is 0..0 is not collected.
            Dim NumPallA As Integer = 0

            ' The pallet grouping below depends on the order in which these rows come back,
            ' because only a change from the previous pallet row is detected.
            Dim ListaRighePackingList As ArrayList = RecuperaRighePackingList(DBdata, DBdataTran, ChiavePackingList, "")
            For Each RigaPackingList As PWKernel.FunzioniPackingList.RigaPackingList In ListaRighePackingList
                If RigaPackingList.TipoPallet <> "" Then
                    ' Example: pallet rows with ranges 1-1, 1-1 and 2-3 add the first and third
                    ' rows. A range that reappears after a different one is added again.
                    If NumPallDa <> RigaPackingList.NumPalletDa OrElse NumPallA <> RigaPackingList.NumPalletA Then
                        AlleGruppiImballoAssociati.Add(RigaPackingList)
                    End If
                    NumPallDa = RigaPackingList.NumPalletDa
                    NumPallA = RigaPackingList.NumPalletA
                End If

                ' Only rows of type Allestimento are processed. Within them, the preparation keys
                ' take precedence, and the sales DDT keys are used only when the preparation key
                ' or the preparation row key is not positive.
                If RigaPackingList.TipoRiga = TipoRigaCicloAttivo.Allestimento Then
                    If RigaPackingList.ChiaveAllestimento > 0 AndAlso RigaPackingList.ChiaveRigaAllestimento > 0 Then
                        '
                        'Riga Allestimento
                        '
                        Dim NumImballiRiga As Decimal = RigaPackingList.NumImballoA - RigaPackingList.NumImballoDa + 1
                        ' The package count comes from the inclusive range: NumImballoDa 3 and
                        ' NumImballoA 5 give 5 - 3 + 1 = 3 packages. With a ChiaveImballo the row
                        ' already has a detailed package group, which is only adjusted; otherwise
                        ' the row's groups are rebuilt.
                        If RigaPackingList.ChiaveImballo > 0 Then
                            Dim Modifica As Boolean = False
                            'Gruppo imballo dettagliato
                            Dim ListaImballi As ArrayList = AlleFu.RecuperaImballiRigaAllestimento(DBdata, DBdataTran, RigaPackingList.ChiaveRigaAllestimento)
                            ' The base component is the first package with an empty or Nothing
                            ' CodiceComponente, and it carries the count to compare. If no package
                            ' matches, Modifica stays False and the group is left as it is.
                            For Each Imb As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ListaImballi
                                'Cerco il componente imballo base che rispecchia il pallet
                                If If(Imb.CodiceComponente, "").Trim = "" Then
                                    If Imb.QuantitaImballi <> NumImballiRiga Then
                                        Modifica = True
                                    End If
                                    Exit For
                                End If
                            Next
                            ' The group identified by ChiaveImballo gets the associated quantity
                            ' and the new count, with the same True, False flags passed to the
                            ' insert below.
                            If Modifica Then
                                'Devo andare a modificare il numero dei colli
                                If Not AlleFu.ModificaGruppoImballiRigaAllestimento(DBdata, DBdataTran, RigaPackingList.ChiaveImballo, _
                                                                                    RigaPackingList.QuantitaAssociata, NumImballiRiga, True, False) Then Throw New Exception("er_ModificaGruppoImballiRigaAllestimento")
                            End If
                        Else
                            'Cancello tutti i gruppi imballi associati alla riga se non già cancellato
                            If Not AlleRigheCanc.Contains(RigaPackingList.ChiaveRigaAllestimento) Then
                                ' Deletion happens before the insert and only for the first
                                ' packing list row of each preparation row. This way, groups
                                ' inserted for earlier packing list rows of the same preparation
                                ' row are not removed by later ones.
                                Dim ListaImballiDaEliminare As ArrayList = AlleFu.RecuperaImballiRigaAllestimento(DBdata, DBdataTran, RigaPackingList.ChiaveRigaAllestimento)
                                For Each Imb As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ListaImballiDaEliminare
                                    If Not AlleFu.EliminaComponenteImballoRigaAllestimento(DBdata, DBdataTran, Imb.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaAllestimento")
                                Next
                                AlleRigheCanc.Add(RigaPackingList.ChiaveRigaAllestimento)
                            End If
                            'Aggiungo l'imballo singolo
                            Dim ChiaveImballo As Integer = AlleFu.InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran, _
                                                                                RigaPackingList.ChiaveRigaAllestimento, RigaPackingList.ChiaveAllestimento, RigaPackingList.GruppoImballo, _
                                                                                RigaPackingList.QuantitaAssociata, NumImballiRiga, True, False)
                            ' The key of the inserted group must be positive; zero or less aborts
                            ' the whole confirmation.
                            If ChiaveImballo <= 0 Then Throw New Exception("er_ InserisciGruppoImballiRigaAllestimento")
                        End If
                    ElseIf RigaPackingList.ChiaveDDT > 0 AndAlso _
                            RigaPackingList.ChiaveRigaDDT > 0 AndAlso _
                            RigaPackingList.TipoDDT = TipoDDT.Vendita Then
                        '
                        'Riga DDT
                        '
                        'Recupero la riga DDT per ricavare i riferimenti all'intestatario
                        Dim RigaDDT As FunzioniDDTVendita.RigaDDT = DDTFu.RecuperaRigaDDTVendita(DBdata, DBdataTran, RigaPackingList.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        ' The DDT row is read first because the insert below needs its NumeroDDT,
                        ' DataDDT and CodiceIntestatario.
                        If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                        Dim NumImballiRiga As Decimal = RigaPackingList.NumImballoA - RigaPackingList.NumImballoDa + 1
                        ' Same logic as the preparation branch, applied to sales DDT rows. Here
                        ' the modify and insert calls also receive dbDataRead.
                        If RigaPackingList.ChiaveImballo > 0 Then
                            Dim Modifica As Boolean = False
                            'Gruppo imballo dettagliato
                            Dim ListaImballi As ArrayList = DDTFu.RecuperaImballiRigaDDT(DBdata, DBdataTran, RigaDDT.Chiave)
                            ' As above, only the first package with no component code is compared
                            ' with the inclusive count.
                            For Each Imb As FunzioniDDTVendita.ImballoRigaDDT In ListaImballi
                                'Cerco il componente imballo base che rispecchia il pallet
                                If If(Imb.CodiceComponente, "").Trim = "" Then
                                    If Imb.QuantitaImballi <> NumImballiRiga Then
                                        Modifica = True
                                    End If
                                    Exit For
                                End If
                            Next
                            If Modifica Then
                                'Devo andare a modificare il numero dei colli
                                If Not DDTFu.ModificaGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, RigaPackingList.ChiaveImballo, _
                                                                          RigaPackingList.QuantitaAssociata, NumImballiRiga, True, False, False) Then Throw New Exception("er_ModificaGruppoImballiRigaDDT")
                            End If
                        Else
                            'Cancello tutti i gruppi imballi associati alla riga se non già cancellato
                            If Not DDTRigheCanc.Contains(RigaPackingList.ChiaveRigaDDT) Then
                                ' Tracking each ChiaveRigaDDT in DDTRigheCanc stops later packing
                                ' list rows for the same DDT row from deleting the groups inserted
                                ' for earlier ones.
                                Dim ListaImballiDaEliminare As ArrayList = DDTFu.RecuperaImballiRigaDDT(DBdata, DBdataTran, RigaDDT.Chiave)
                                For Each Imb As FunzioniDDTVendita.ImballoRigaDDT In ListaImballiDaEliminare
                                    If Not DDTFu.EliminaComponenteImballoRigaDDT(DBdata, DBdataTran, Imb.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaDDT")
                                Next
                                DDTRigheCanc.Add(RigaPackingList.ChiaveRigaDDT)
                            End If
                            'Aggiungo l'imballo singolo
                            Dim ChiaveImballo As Integer = DDTFu.InserisciGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, _
                                                                RigaPackingList.ChiaveRigaDDT, RigaPackingList.ChiaveDDT, RigaPackingList.GruppoImballo, _
                                                                RigaPackingList.QuantitaAssociata, NumImballiRiga, RigaDDT.NumeroDDT, _
                                                                RigaDDT.DataDDT, RigaDDT.CodiceIntestatario, True, False, False)
                            If ChiaveImballo <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaDDT")
                        End If
                    End If
                End If
            Next

            'Preparo le annotazioni per gli spostamenti
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneDDTVendita", "", True)
            Dim ModalitaSpostamentoPallet As String = ""
            ' A missing or empty PALLET_MODSCARICO leaves the mode empty. No causale is then
            ' chosen, and the pallet records get an empty CausalePallet.
            If Parametri.ContainsKey("PALLET_MODSCARICO") AndAlso Parametri("PALLET_MODSCARICO") <> "" Then ModalitaSpostamentoPallet = Parametri("PALLET_MODSCARICO")

            Dim CausalePallet As String = ""
            ' CAUSALEDEFAULT takes a fixed causale from the parameters. CAUSALEDOC copies the
            ' causale from the source document header, preferring the preparation when both keys
            ' are set. In CAUSALEDOC mode a transport DDT gets no causale.
            If ModalitaSpostamentoPallet = "CAUSALEDEFAULT" Then
                If Parametri.ContainsKey("PALLET_CAUSALEDEFAULTSCARICO") AndAlso Parametri("PALLET_CAUSALEDEFAULTSCARICO") <> "" Then CausalePallet = Parametri("PALLET_CAUSALEDEFAULTSCARICO")
            ElseIf ModalitaSpostamentoPallet = "CAUSALEDOC" Then
                '
                'Devo recuperarmi la causale del documento di origine per inserirla nelle annotazioni di consumo componente
                '
                If TestPack.ChiaveAllestimento > 0 Then
                    'Allestimento Vendita
                    Dim TestAlle As FunzioniAllestimentiVendita.TestataAllestimentoVendita = AlleFu.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, TestPack.ChiaveAllestimento)
                    ' The preparation key is appended to the message so the log shows which header
                    ' failed.
                    If TestAlle.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & TestPack.ChiaveAllestimento)
                    CausalePallet = TestAlle.Causale
                ElseIf TestPack.ChiaveDDT > 0 AndAlso TestPack.TipoDDT = TipoDDT.Vendita Then
                    'DDT Vendita
                    Dim TestDDT As FunzioniDDTVendita.TestataDDTVendita = DDTFu.RecuperaTestataDDTVendita(DBdata, DBdataTran, TestPack.ChiaveDDT)
                    If TestDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & TestPack.ChiaveDDT)
                    CausalePallet = TestDDT.Causale
                End If
            End If

            '
            'Preparo i riferimenti per la gestione dei pesi e volumi pallet
            '
            Dim ChiaveDocPesiVolumiPallet As Integer = 0
            ' When the packing list has neither a preparation key nor a DDT key, these defaults
            ' (type AllestimentoVendita, key 0) are what the pallet delete and insert below
            ' receive.
            Dim TipoDocPesiVolumiPallet As PWKernel.FunzioniPackingList.DocPesiVolumiPallet = FunzioniPackingList.DocPesiVolumiPallet.AllestimentoVendita

            ' When a preparation is linked it wins over any DDT key, so only one source document
            ' receives the packing list totals.
            If TestPack.ChiaveAllestimento > 0 Then
                'Allestimento vendita
                If Not AlleFu.AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, TestPack.ChiaveAllestimento, True, True, True) Then Throw New Exception("er_AggiornaTestataAllestimentoVendita")
                'Aggiorno i pesi e colli
                If Not AlleFu.ModificaPesiColliAllestimentoVendita(DBdata, DBdataTran, TestPack.ChiaveAllestimento, TestPack.TotaleColli, TestPack.TotalePesoNetto, TestPack.TotalePesoLordo, TestPack.TotalePallet, TestPack.TotalePesoPallet) Then Throw New Exception("er_ModificaPesiColliAllestimentoVendita")
                '
                'Prelevo i dati di pesi e volumi pallet dal documento di origine da lasciare sul packing list
                '
                TipoDocPesiVolumiPallet = FunzioniPackingList.DocPesiVolumiPallet.AllestimentoVendita
                ChiaveDocPesiVolumiPallet = TestPack.ChiaveAllestimento
            ElseIf TestPack.ChiaveDDT > 0 Then
                ' Any TipoDDT other than Trasporto is handled as a sales DDT in the Else branch.
                If TestPack.TipoDDT = TipoDDT.Trasporto Then
                    'DDT trasporto
                    Dim TestDDTTrasporto As FunzioniDDTTrasporto.TestataDDTTrasporto = DDTTrasportoFu.RecuperaTestataDDTTrasporto(dbDataRead, TestPack.ChiaveDDT)
                    ' The transport header is read through dbDataRead rather than the transaction.
                    ' It is needed because ModificaTestataDDTTrasporto rewrites the whole header.
                    If TestDDTTrasporto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTTrasporto_" & TestPack.ChiaveDDT)
                    'Aggiorno il flag di aggiornamento gruppi imballi
                    If Not DDTTrasportoFu.AggiornaTestataDDTTrasporto(DBdata, DBdataTran, TestPack.ChiaveDDT) Then Throw New Exception("er_AggiornaTestataDDTVendita")
                    ' Every header field is passed back as it was read, except net weight, gross
                    ' weight, package count, pallet count, pallet weight and volume, which come
                    ' from the packing list totals.
                    If Not DDTTrasportoFu.ModificaTestataDDTTrasporto(DBdata, DBdataTran, _
                                                                      TestDDTTrasporto.Chiave, _
                                                                      TestDDTTrasporto.NumeroDDT, _
                                                                      TestDDTTrasporto.DataDDT, _
                                                                      TestDDTTrasporto.Causale, _
                                                                      TestDDTTrasporto.IndirizzoAlternativo, _
                                                                      TestDDTTrasporto.ModalitaConsegna, _
                                                                      TestDDTTrasporto.ModalitaSpedizione, _
                                                                      TestDDTTrasporto.Vettore, _
                                                                      TestDDTTrasporto.Vettore2, _
                                                                      TestPack.TotalePesoNetto, _
                                                                      TestPack.TotalePesoLordo, _
                                                                      TestPack.TotaleColli, _
                                                                      TestDDTTrasporto.AspettoEsterioreBeni1, _
                                                                      TestDDTTrasporto.AspettoEsterioreBeni2, _
                                                                      TestDDTTrasporto.DataOraSpedizione, _
                                                                      TestDDTTrasporto.UMPeso, _
                                                                      TestPack.TotalePallet, _
                                                                      TestPack.TotalePesoPallet, _
                                                                      TestDDTTrasporto.ContattoRifFatturazione, _
                                                                      TestDDTTrasporto.ContattoRiFSpedizione, _
                                                                      False, TestPack.TotaleVolume) Then Throw New Exception("er_ModificaTestataDDTTrasporto_" & TestDDTTrasporto.Chiave)
                    '
                    'Prelevo i dati di pesi e volumi pallet dal documento di origine da lasciare sul packing list
                    '
                    TipoDocPesiVolumiPallet = FunzioniPackingList.DocPesiVolumiPallet.DDTTrasporto
                    ' The transport DDT becomes the document that owns the pallet records.
                    ChiaveDocPesiVolumiPallet = TestPack.ChiaveDDT
                Else
                    'DDT vendita
                    'Aggiorno il flag di aggiornamento gruppi imballi
                    If Not DDTFu.AggiornaTestataDDTVendita(DBdata, DBdataTran, TestPack.ChiaveDDT, False, True) Then Throw New Exception("er_AggiornaTestataDDTVendita")
                    'Aggiorno i pesi e colli
                    If Not DDTFu.ModificaPesiColliDDTVendita(DBdata, DBdataTran, TestPack.ChiaveDDT, TestPack.TotaleColli, TestPack.TotalePesoNetto, TestPack.TotalePesoLordo, TestPack.TotalePallet, TestPack.TotalePesoPallet) Then Throw New Exception("er_ModificaPesiColliDDTVendita")
                    '
                    'Prelevo i dati di pesi e volumi pallet dal documento di origine da lasciare sul packing list
                    '
                    TipoDocPesiVolumiPallet = FunzioniPackingList.DocPesiVolumiPallet.DDTVendita
                    ChiaveDocPesiVolumiPallet = TestPack.ChiaveDDT
                End If
            End If

            'Elimino le informazioni di Pesi e Pallet se già registrate
            If Not EliminaListaPesiVolumiPallet(DBdata, DBdataTran, ChiaveDocPesiVolumiPallet, TipoDocPesiVolumiPallet, True) Then Throw New Exception("er_EliminaListaPesiVolumiPallet_" & TestPack.Chiave)

            'A prescindere dal carico/scarico devo comunque inserire le righe dei pallet. Il carico/scarico lo farà 
            'successivamente la funzione che vorrà prendere in carico la riga d'ingresso o completerà solamente lo scarico

            'Qui dovrei inserirmi le info di riepilogo pesi, pallet e volumi pallet
            For Each Pall As FunzioniPackingList.RigaPackingList In AlleGruppiImballoAssociati
                ' Existing pallet records for the document were deleted just above, so a repeated
                ' confirmation does not duplicate them. Each collected pallet row becomes one
                ' record with quantity 1, its dimensions, volume and weight, and the chosen
                ' causale.
                Dim ChiavePesoVolumePallet As Integer = InserisciPesiVolumiPallet(dbDataRead, DBdata, DBdataTran, ChiaveDocPesiVolumiPallet, _
                                                                                  TipoDocPesiVolumiPallet, Pall.TipoPallet, 1, Pall.DimLunPallet, _
                                                                                  Pall.DimLarPallet, Pall.DimAltPallet, Pall.DimensioniPallet, Pall.VolumePallet, _
                                                                                  Pall.PesoPallet, CausalePallet, True)
                ' Both the row key and its packing list key go into the message, to identify the
                ' failing pallet in the log.
                If ChiavePesoVolumePallet <= 0 Then Throw New Exception("er_InserisciPesiVolumiPallet_" & Pall.Chiave & "_pklist_" & Pall.ChiavePackingList)
            Next

            'FINALMENTE CONFERMO IL PACKING LIST
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & ChiavePackingList)
            ' The flag is set only after every document update has succeeded. Exactly one header
            ' row must change, so an unknown CHIAVE fails the confirmation.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_pklist_head", "true", "CONFERMATO", Condizioni) <> 1 Then Throw New Exception("er_SetFlag")

            Return (True)
        Catch ex As Exception
            ' Logging with the current user and returning False is the only error signal; the
            ' exception does not propagate.
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, for callers that are not already inside one. The
    ''' update itself is done by the overload that takes a connection.
    ''' </summary>
    Public Function ModificaRiferimentiTestataPackingList(ByVal ChiavePackingList As Integer, _
                                                          ByVal ChiaveAllestimento As Integer, ByVal NumeroAllestimento As String, ByVal DataAllestimento As Integer, _
                                                          ByVal TipoDDT As TipoDDT, ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction covers both the header update and the link changes made by the inner
            ' overload.
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaRiferimentiTestataPackingList(DBData, DBDataTran, _
                                                        ChiavePackingList, _
                                                        ChiaveAllestimento, NumeroAllestimento, DataAllestimento, _
                                                        TipoDDT, ChiaveDDT, NumeroDDT, DataDDT) Then Throw New Exception("er_ModificaRiferimentiTestataPackingList_" & ChiavePackingList)

            ' Commit happens only after the inner overload returns True. On failure no Rollback is
            ' issued here, and the Finally block closes the connection with the transaction
            ' uncommitted.
            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes the preparation and DDT references in one statement, so passing zero or an empty
    ''' string for either side overwrites what was stored. Callers must pass every reference they
    ''' want to keep.
    ''' </summary>
    Public Function ModificaRiferimentiTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                            ByVal ChiavePackingList As Integer, _
                            ByVal ChiaveAllestimento As Integer, ByVal NumeroAllestimento As String, ByVal DataAllestimento As Integer, _
                            ByVal TipoDDT As TipoDDT, ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer) As Boolean
        Try
            'Assegno alla testata i riferimenti
            Dim Ch As String = "UPDATE dt_pklist_head"
            ' PWDATA, PWUTENTE and PWPROGRAMMA stamp the change with the server time, the user and
            ' Login.ApplicazioneDelTab.
            Ch &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Ch &= " PWUTENTE=?,"
            Ch &= " PWPROGRAMMA=?,"
            ' Numeric values are concatenated into the SQL, while the text values use ? markers
            ' bound below.
            Ch &= " CHIAVEALLESTIMENTO=" & ChiaveAllestimento & ","
            Ch &= " NUMEROALLESTIMENTO=?,"
            Ch &= " DATAALLESTIMENTO=" & DataAllestimento & ","

            Ch &= " TIPODDT=" & TipoDDT & ","
            Ch &= " CHIAVEDDT=" & ChiaveDDT & ","
            Ch &= " NUMERODDT=?,"
            Ch &= " DATADDT=" & DataDDT


            Ch &= " WHERE CHIAVE=" & ChiavePackingList
            Dim Cm As New OdbcCommand(Ch, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by name. The four AddWithValue calls must
            ' therefore stay in the marker order: user, program, preparation number, DDT number.
            ' Nothing values become empty strings.
            Cm.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Cm.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Cm.Parameters.AddWithValue("NUMEROALLESTIMENTO", If(NumeroAllestimento, ""))
            Cm.Parameters.AddWithValue("NUMERODDT", If(NumeroDDT, ""))
            ' Exactly one header must be updated; a ChiavePackingList that matches no row fails
            ' the call.
            If Cm.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRiferimentiTestataPackingListDaAllestimentoADDT")

            ' Links change only when both documents are given. The preparation-to-packing-list
            ' links matched by the EliminaLegame filter are removed, then a
            ' sales-DDT-to-packing-list link is inserted. Only a failed insert aborts, because
            ' EliminaLegame's result is not checked.
            If ChiaveAllestimento > 0 AndAlso ChiaveDDT > 0 Then
                'Per legarli fra di loro vado a legare le righe relative
                'NB: Assegnazione riferimenti solamente per il caso Allestimento vendita -> Packing list -> DDT Vendita
                Dim Legami As New FunzioniLegami(Login)
                Legami.EliminaLegame(DBdata, DBdataTran, "dt_legami", _
                                     ChiaveAllestimento, "ALLESTIMENTOVENDITA", FunzioniLegami.TipiLegami.Entrambi, "", "PACKINGLIST", FunzioniLegami.FiltroLegame.Uguaglianza, False)
                If Not Legami.InserisciLegame(DBdata, DBdataTran, "dt_legami", _
                                     ChiaveDDT, ChiavePackingList, "DDTVENDITA", "PACKINGLIST", False) Then Throw New Exception("er_InserisciLegame")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Controlla l'univocità del numero di packing list tramite CHIAVE e NUMERO dello stesso
    ''' Se CHIAVE è a zero viene fatto un controllo per quanto riguarda un inserimento di un nuovo packing list
    ''' altrimenti viene fatto un controllo in modifica.
    ''' </summary>
    Public Function ControllaUnivocitaNumPackingList(ByVal ChiavePackingList As Integer, _
                            ByVal NumeroPackingList As String) As Boolean
        ' Runs the check on a connection of its own, without a transaction.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passing Nothing makes the command below run outside any transaction.
            Dim Ris As Boolean = ControllaUnivocitaNumPackingList(DBData, Nothing, ChiavePackingList, NumeroPackingList)

            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaUnivocitaNumPackingList(ByRef DBdata As OdbcConnection, ByVal ChiavePackingList As Integer, _
                            ByVal NumeroPackingList As String) As Boolean
        Try
            ' Same check on an existing connection, outside any transaction.
            Dim Ris As Boolean = ControllaUnivocitaNumPackingList(DBdata, Nothing, ChiavePackingList, NumeroPackingList)
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when no other packing list header has the same NUMERO. With ChiavePackingList 0
    ''' (a new record) every header counts. Otherwise the record's own row is excluded: saving
    ''' header 12 with a number that only header 12 uses gives a count of 0 and True. An exception
    ''' also returns False, so False means either a duplicate or a failed check.
    ''' </summary>
    Public Function ControllaUnivocitaNumPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePackingList As Integer, _
                            ByVal NumeroPackingList As String) As Boolean
        Try
            Dim Ch As String = "SELECT COUNT(*) FROM dt_pklist_head"
            Ch &= " WHERE NUMERO=?"
            If ChiavePackingList <> 0 Then Ch &= " AND CHIAVE<>" & ChiavePackingList
            Dim Cm As OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is given.
            If DBdataTran Is Nothing Then
                Cm = New OdbcCommand(Ch, DBdata)
            Else
                Cm = New OdbcCommand(Ch, DBdata, DBdataTran)
            End If
            ' A Nothing number becomes an empty string, so it is checked against headers whose
            ' NUMERO is empty.
            Cm.Parameters.AddWithValue("NUMERO", If(NumeroPackingList, ""))

            ' COUNT(*) always returns one row, so ExecuteScalar yields a number even when nothing
            ' matches.
            Dim Conta As Integer = CInt(Cm.ExecuteScalar)
            If Conta > 0 Then Return (False)

            Return (True)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns Nothing on failure, so callers must check for Nothing
    ''' before using the note.
    ''' </summary>
    Public Function RecuperaNotaTestataPackingList(ByVal ChiaveNota As Integer, _
                                            Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ris As FunzioniCommenti.Nota = RecuperaNotaTestataPackingList(DBData, Nothing, ChiaveNota, ModalitaRestituzione)

            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaNotaTestataPackingList(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, _
                                                   Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try

            ' Delegates with no transaction.
            Return RecuperaNotaTestataPackingList(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads a single note of the packing list header by the note's own key, not by the packing
    ''' list key.
    ''' </summary>
    Public Function RecuperaNotaTestataPackingList(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, _
                                                   Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            ' The note row is selected in dt_pklist_head_note by its CHIAVE through
            ' FunzioniCommenti.PrelevaNota and formatted according to ModalitaRestituzione, which
            ' defaults to Html. CHIAVEPACKINGLIST and KNOTAORIGINE are passed as the extra field
            ' list.
            Dim Fu As New FunzioniCommenti(Login)
            Dim Condizione As New Specialized.StringCollection
            Condizione.Add("CHIAVE=" & ChiaveNota)

            Dim CampiDiversi As New Specialized.StringCollection
            CampiDiversi.Add("CHIAVEPACKINGLIST")
            CampiDiversi.Add("KNOTAORIGINE")

            Return Fu.PrelevaNota(DBdata, DBdataTran, "dt_pklist_head_note", ModalitaRestituzione, Condizione, CampiDiversi, True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every note of one packing list header. Nothing on failure must be told apart from an
    ''' empty list.
    ''' </summary>
    Public Function RecuperaNoteTestataPackingList(ByVal ChiavePackingList As Integer, _
                                            Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Delegates on the new connection without a transaction.
            Dim Ris As ArrayList = RecuperaNoteTestataPackingList(DBData, Nothing, ChiavePackingList, ModalitaRestituzione)

            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses an existing connection and delegates without a transaction, returning Nothing if that
    ''' call throws.
    ''' </summary>
    Public Function RecuperaNoteTestataPackingList(ByRef DBdata As OdbcConnection, ByVal ChiavePackingList As Integer, _
                                                            Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Return RecuperaNoteTestataPackingList(DBdata, Nothing, ChiavePackingList, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
