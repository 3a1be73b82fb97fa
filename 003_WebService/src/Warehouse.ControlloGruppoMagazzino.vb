' Works out which origin and destination warehouses a picking-list row and its withdrawal should
' use when the list configuration enables warehouse groups, and checks whether a DDT number
' already exists in dt_ddtfor_head. CalcoloGruppoMagazzino picks a candidate origin from the lot,
' the product or the configuration. It then tries to reconcile that candidate with the configured
' origin in a fixed order: an exact match, membership of a group, a walk along MagazzinoLE links
' (ControlloMagazzinoLE) and a walk the other way (ControlloMagazzinoDaLE). The destination is
' reconciled the same way, starting from the origin's MagazzinoLE. Warehouse records and group
' member lists are cached in the caller-owned HashMagazzini and hashGruppiMagazzino, which every
' lookup reads first and fills on a miss, so callers that pass the same caches across rows avoid
' repeated queries. Failures flag the list, row and withdrawal with DataBaseError and end in a
' logged False return.
Imports System.Data.Odbc
Imports Newtonsoft.Json
Imports TelnoVanWS.Base
Imports TelnoVanWS.Warehouse
Imports PWKernel
Imports TelnoVanWS
Imports TelnoVanWS.DataBaseSQL


Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse


#Region " Membri privati "


#End Region

#Region "Calcolo Gruppo Magazzino"

    ''' <summary>
    ''' Returns True when the row was processed or the feature is off, and False after any failure.
    ''' On success with UsaGruppoMagazzino set, it overwrites OriginWarehouse and
    ''' DestinationWarehouse on both PickingList_Row and PickingList_Row_Withdrawal. DBData and
    ''' DBDataTran are only forwarded to the two check helpers; every read here goes through
    ''' DBDataRead.
    ''' </summary>
    Private Function CalcoloGruppoMagazzino(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef PickingList As PickingList, ByRef PickingList_Row As PickingList_Row, ByRef PickingList_Row_Withdrawal As PickingList_Row_Withdrawal, ByRef PWLotto As FunzioniControlloQualita.TestataLotto, ByRef HashMagazzini As Dictionary(Of String, FunzioniMagazzino.Magazzino), ByRef hashGruppiMagazzino As Hashtable, ConfigurazioneLista As FunzioniMagazzino.ListaMagazzinoDefault, ObjProdotto As FunzioniProdotti.Prodotto) As Boolean
        Try
            ' When warehouse groups are disabled nothing is read or changed, and the method still
            ' returns True.
            If ConfigurazioneLista.UsaGruppoMagazzino = True Then
                Dim Risultato As Boolean
                ' Both working values start from the row's current warehouses. Any fallback below
                ' that leaves them untouched therefore keeps the row as it was, except where a
                ' blank value is replaced by the configured one.
                Dim MagazzinoOrigine As String = PickingList_Row.OriginWarehouse
                Dim MagazzinoLeDestinazione As String = PickingList_Row.DestinationWarehouse
                ' MagazzinoFinale becomes True at the first rule that settles the origin, and each
                ' later rule is skipped once it is set. The checks therefore run in strict order:
                ' exact configured match, group membership, upward LE walk, then the reverse walk.
                Dim MagazzinoFinale As Boolean = False
                Dim ListaMagazziniDaGruppo As ArrayList = Nothing


                Dim InfoLotto As FunzioniMagazzino.Magazzino = Nothing
                Dim InfoMagazzinoOrigine As FunzioniMagazzino.Magazzino = Nothing
                Dim InfoMagazzinoDestinazione As FunzioniMagazzino.Magazzino = Nothing


                ' Origin candidate priority: a lot with a positive key and a non-blank warehouse
                ' wins, then the product's default picking warehouse, then the configured origin,
                ' then the row's own origin. Only the first two go through group reconciliation.
                If PWLotto.Chiave > 0 AndAlso Trim(PWLotto.MagazzinoOrigine) <> "" Then
                    ' For the company code tested here, a lot origin of CQ is replaced by 01
                    ' before any lookup. Since PWLotto is passed ByRef, the caller's lot keeps the
                    ' replaced value.
                    If Login.Azienda = "0000000002" AndAlso PWLotto.MagazzinoOrigine = "CQ" Then
                        PWLotto.MagazzinoOrigine = "01"
                    End If

                    ' If the row already uses the lot's warehouse, the whole reconciliation is
                    ' skipped and the origin stays as on the row.
                    If Not MagazzinoOrigine = PWLotto.MagazzinoOrigine Then

                        ' This is a cache-first lookup. A miss queries the database, and a record
                        ' with a blank Codice counts as not found; that flags all three levels
                        ' with DataBaseError and aborts through the Catch block.
                        If HashMagazzini.ContainsKey(PWLotto.MagazzinoOrigine) Then
                            InfoLotto = HashMagazzini.Item(PWLotto.MagazzinoOrigine)
                        Else
                            InfoLotto = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataRead, PWLotto.MagazzinoOrigine)
                            If Trim(InfoLotto.Codice) = "" Then
                                PickingList.ErrorType = ErrorTypeList.DataBaseError
                                PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                Throw New Exception("er_PWLotto_RecuperaInformazioniMazzino_PWLotto_MagazzinoOrigine_" & PWLotto.MagazzinoOrigine)
                            End If
                            ' Only valid records are cached, so a code that failed is queried
                            ' again on a later call.
                            HashMagazzini.Add(PWLotto.MagazzinoOrigine, InfoLotto)
                        End If

                        ' Example: a configured origin of 05 and a lot warehouse of 05 give origin
                        ' = InfoLotto.Codice, and no further rule runs.
                        If ConfigurazioneLista.MagazzinoOrigine = PWLotto.MagazzinoOrigine Then
                            MagazzinoOrigine = InfoLotto.Codice
                            MagazzinoFinale = True
                        End If

                        If MagazzinoFinale = False Then
                            ' Group member lists are keyed by CodiceGruppo in the untyped
                            ' Hashtable and cast back to ArrayList. A Nothing list from the
                            ' database is an error, while an empty list simply matches nothing.
                            If hashGruppiMagazzino.ContainsKey(InfoLotto.CodiceGruppo) Then
                                ListaMagazziniDaGruppo = CType(hashGruppiMagazzino.Item(InfoLotto.CodiceGruppo), ArrayList)
                            Else
                                ListaMagazziniDaGruppo = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DBDataRead, InfoLotto.CodiceGruppo)
                                If ListaMagazziniDaGruppo Is Nothing Then
                                    PickingList.ErrorType = ErrorTypeList.DataBaseError
                                    PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                    PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                    Throw New Exception("er_PWLotto_RecuperaListaMagazziniDaGruppoMagazzino_" & InfoLotto.CodiceGruppo)
                                End If
                                hashGruppiMagazzino.Add(InfoLotto.CodiceGruppo, ListaMagazziniDaGruppo)
                            End If

                            ' If the configured origin belongs to the lot warehouse's group, the
                            ' lot warehouse itself, not the configured one, becomes the origin.
                            ' The loop has no early exit, but every match assigns the same values.
                            For Each mag As FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppo
                                If ConfigurazioneLista.MagazzinoOrigine = mag.Codice Then
                                    MagazzinoOrigine = InfoLotto.Codice
                                    MagazzinoFinale = True
                                End If
                            Next
                        End If

                        If MagazzinoFinale = False Then
                            ' MagazzinoOrigine is passed ByRef and is only overwritten when the
                            ' helper returns Ok. On nonTrovato it still holds the row's origin,
                            ' which is replaced by the configured origin only if it is blank.
                            Select Case Me.ControlloMagazzinoLE(DBDataRead, DBData, DBDataTran, HashMagazzini, hashGruppiMagazzino, ConfigurazioneLista.MagazzinoOrigine, InfoLotto.Codice, MagazzinoOrigine)
                                Case TelnoVan.TelnoVan.stResult.Ok
                                    MagazzinoFinale = True
                                Case TelnoVan.TelnoVan.stResult.nonTrovato
                                    If Trim(MagazzinoOrigine) = "" Then
                                        MagazzinoOrigine = ConfigurazioneLista.MagazzinoOrigine
                                    End If
                                Case TelnoVan.TelnoVan.stResult.Errore
                                    PickingList.ErrorType = ErrorTypeList.DataBaseError
                                    PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                    PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                    Throw New Exception("er_PWLotto_RecuperaInformazioniMazzinoOrigine_ControlloMagazzinoLE_" & PickingList_Row.OriginWarehouse)
                            End Select
                        End If

                        If MagazzinoFinale = False Then
                            ' The reverse walk gets the same inputs and runs only if the upward
                            ' walk found nothing. If both return nonTrovato, the origin keeps the
                            ' row's value.
                            Select Case Me.ControlloMagazzinoDaLE(DBDataRead, DBData, DBDataTran, hashGruppiMagazzino, ConfigurazioneLista.MagazzinoOrigine, InfoLotto.Codice, MagazzinoOrigine)
                                Case TelnoVan.TelnoVan.stResult.Ok
                                    MagazzinoFinale = True
                                Case TelnoVan.TelnoVan.stResult.nonTrovato
                                    If Trim(MagazzinoOrigine) = "" Then
                                        MagazzinoOrigine = ConfigurazioneLista.MagazzinoOrigine
                                    End If
                                Case TelnoVan.TelnoVan.stResult.Errore
                                    PickingList.ErrorType = ErrorTypeList.DataBaseError
                                    PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                    PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                    Throw New Exception("er_PWLotto_RecuperaInformazioniMazzinoOrigine_ControlloMagazzinoDaLE_" & PickingList_Row.OriginWarehouse)
                            End Select
                        End If
                    End If


                ElseIf Trim(ObjProdotto.MagazzinoPrelievoDefault) <> "" Then
                    ' The product branch mirrors the lot branch step for step, using
                    ' MagazzinoPrelievoDefault as the candidate; only the exception message
                    ' prefixes differ.
                    If Not MagazzinoOrigine = ObjProdotto.MagazzinoPrelievoDefault Then

                        If HashMagazzini.ContainsKey(ObjProdotto.MagazzinoPrelievoDefault) Then
                            InfoLotto = HashMagazzini.Item(ObjProdotto.MagazzinoPrelievoDefault)
                        Else
                            InfoLotto = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataRead, ObjProdotto.MagazzinoPrelievoDefault)
                            If Trim(InfoLotto.Codice) = "" Then
                                PickingList.ErrorType = ErrorTypeList.DataBaseError
                                PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                Throw New Exception("er_ObjProdotto_RecuperaInformazioniMazzino_MagazzinoPrelievoDefault_" & ObjProdotto.MagazzinoPrelievoDefault)
                            End If
                            HashMagazzini.Add(ObjProdotto.MagazzinoPrelievoDefault, InfoLotto)
                        End If

                        If ConfigurazioneLista.MagazzinoOrigine = ObjProdotto.MagazzinoPrelievoDefault Then
                            MagazzinoOrigine = InfoLotto.Codice
                            MagazzinoFinale = True
                        End If

                        If MagazzinoFinale = False Then
                            If hashGruppiMagazzino.ContainsKey(InfoLotto.CodiceGruppo) Then
                                ListaMagazziniDaGruppo = CType(hashGruppiMagazzino.Item(InfoLotto.CodiceGruppo), ArrayList)
                            Else
                                ListaMagazziniDaGruppo = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DBDataRead, InfoLotto.CodiceGruppo)
                                If ListaMagazziniDaGruppo Is Nothing Then
                                    PickingList.ErrorType = ErrorTypeList.DataBaseError
                                    PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                    PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                    Throw New Exception("er_ObjProdotto_RecuperaListaMagazziniDaGruppoMagazzino_" & InfoLotto.CodiceGruppo)
                                End If
                                hashGruppiMagazzino.Add(InfoLotto.CodiceGruppo, ListaMagazziniDaGruppo)
                            End If

                            For Each mag As FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppo
                                If ConfigurazioneLista.MagazzinoOrigine = mag.Codice Then
                                    MagazzinoOrigine = InfoLotto.Codice
                                    MagazzinoFinale = True
                                End If
                            Next
                        End If

                        If MagazzinoFinale = False Then
                            Select Case Me.ControlloMagazzinoLE(DBDataRead, DBData, DBDataTran, HashMagazzini, hashGruppiMagazzino, ConfigurazioneLista.MagazzinoOrigine, InfoLotto.Codice, MagazzinoOrigine)
                                Case TelnoVan.TelnoVan.stResult.Ok
                                    MagazzinoFinale = True
                                Case TelnoVan.TelnoVan.stResult.nonTrovato
                                    ' Same blank-only fallback as in the lot branch: a non-blank
                                    ' row origin survives a nonTrovato result.
                                    If Trim(MagazzinoOrigine) = "" Then MagazzinoOrigine = ConfigurazioneLista.MagazzinoOrigine
                                Case TelnoVan.TelnoVan.stResult.Errore
                                    PickingList.ErrorType = ErrorTypeList.DataBaseError
                                    PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                    PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                    Throw New Exception("er_ObjProdotto_ControlloMagazzinoLE_Origine_" & PickingList_Row.OriginWarehouse)
                            End Select
                        End If

                        If MagazzinoFinale = False Then
                            Select Case Me.ControlloMagazzinoDaLE(DBDataRead, DBData, DBDataTran, hashGruppiMagazzino, ConfigurazioneLista.MagazzinoOrigine, InfoLotto.Codice, MagazzinoOrigine)
                                Case TelnoVan.TelnoVan.stResult.Ok
                                    MagazzinoFinale = True
                                Case TelnoVan.TelnoVan.stResult.nonTrovato
                                    If Trim(MagazzinoOrigine) = "" Then MagazzinoOrigine = ConfigurazioneLista.MagazzinoOrigine
                                Case TelnoVan.TelnoVan.stResult.Errore
                                    PickingList.ErrorType = ErrorTypeList.DataBaseError
                                    PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                    PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                    Throw New Exception("er_ObjProdotto_ControlloMagazzinoDaLE_Origine_" & PickingList_Row.OriginWarehouse)
                            End Select
                        End If
                    End If
                ElseIf Trim(ConfigurazioneLista.MagazzinoOrigine) <> "" Then
                    ' With no usable lot or product warehouse, the configured origin is taken
                    ' directly, without any group or LE checks.
                    MagazzinoOrigine = ConfigurazioneLista.MagazzinoOrigine
                Else
                    ' The last resort reassigns the row's own origin, which was already the
                    ' starting value, so the origin does not change.
                    MagazzinoOrigine = PickingList_Row.OriginWarehouse
                End If

                'recupera info magazzino origine
                If HashMagazzini.ContainsKey(MagazzinoOrigine) Then
                    InfoMagazzinoOrigine = HashMagazzini.Item(MagazzinoOrigine)
                Else
                    ' Whatever origin was chosen must resolve to a stored warehouse with a
                    ' non-blank Codice. Otherwise the row fails with DataBaseError, even in the
                    ' fallback branches.
                    InfoMagazzinoOrigine = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataRead, MagazzinoOrigine)

                    If Trim(InfoMagazzinoOrigine.Codice) = "" Then
                        PickingList.ErrorType = ErrorTypeList.DataBaseError
                        PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                        PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                        Throw New Exception("1_er_RecuperaInformazioniMazzino_" & MagazzinoOrigine)
                    End If
                    HashMagazzini.Add(MagazzinoOrigine, InfoMagazzinoOrigine)
                End If

                ' The destination is reconciled only when the row's destination differs from the
                ' origin's MagazzinoLE; when they match, the row's destination is kept. Risultato
                ' plays the role that MagazzinoFinale plays for the origin.
                If Not MagazzinoLeDestinazione = InfoMagazzinoOrigine.MagazzinoLE Then
                    Risultato = False
                    If HashMagazzini.ContainsKey(InfoMagazzinoOrigine.MagazzinoLE) Then
                        InfoMagazzinoDestinazione = HashMagazzini.Item(InfoMagazzinoOrigine.MagazzinoLE)
                    Else
                        ' A MagazzinoLE on the origin that does not resolve to a record with a
                        ' non-blank Codice aborts the row.
                        InfoMagazzinoDestinazione = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataRead, InfoMagazzinoOrigine.MagazzinoLE)

                        If Trim(InfoMagazzinoDestinazione.Codice) = "" Then
                            PickingList.ErrorType = ErrorTypeList.DataBaseError
                            PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                            PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                            Throw New Exception("2_er_RecuperaInformazioniMazzino_Destinazione_" & InfoMagazzinoOrigine.MagazzinoLE)
                        End If
                        HashMagazzini.Add(InfoMagazzinoOrigine.MagazzinoLE, InfoMagazzinoDestinazione)
                    End If


                    If hashGruppiMagazzino.ContainsKey(InfoMagazzinoDestinazione.CodiceGruppo) Then
                        ListaMagazziniDaGruppo = CType(hashGruppiMagazzino.Item(InfoMagazzinoDestinazione.CodiceGruppo), ArrayList)
                    Else
                        ListaMagazziniDaGruppo = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DBDataRead, InfoMagazzinoDestinazione.CodiceGruppo)
                        If ListaMagazziniDaGruppo Is Nothing Then
                            PickingList.ErrorType = ErrorTypeList.DataBaseError
                            PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                            PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                            Throw New Exception("er_RecuperaListaMagazziniDaGruppoMagazzino_MagazzinoDestinazione_" & InfoMagazzinoDestinazione.CodiceGruppo)
                        End If
                        hashGruppiMagazzino.Add(InfoMagazzinoDestinazione.CodiceGruppo, ListaMagazziniDaGruppo)
                    End If
                    ' If the configured destination is in the group of the origin's LE warehouse,
                    ' that LE warehouse becomes the destination. Example: the origin's LE is 10,
                    ' group of 10 contains 12, and the configured destination is 12, so the
                    ' destination becomes 10.
                    For Each mag As FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppo
                        If ConfigurazioneLista.MagazzinoDestinazione = mag.Codice Then
                            MagazzinoLeDestinazione = InfoMagazzinoOrigine.MagazzinoLE
                            Risultato = True
                        End If
                    Next


                    If Risultato = False Then
                        ' The destination walks start from the LE warehouse's code and compare
                        ' against the configured destination. On Ok, the ByRef
                        ' MagazzinoLeDestinazione receives the matched code; on nonTrovato it
                        ' keeps the row's destination unless that is blank.
                        Select Case Me.ControlloMagazzinoLE(DBDataRead, DBData, DBDataTran, HashMagazzini, hashGruppiMagazzino, ConfigurazioneLista.MagazzinoDestinazione, InfoMagazzinoDestinazione.Codice, MagazzinoLeDestinazione)
                            Case TelnoVan.TelnoVan.stResult.Ok
                                Risultato = True
                            Case TelnoVan.TelnoVan.stResult.nonTrovato
                                If Trim(MagazzinoLeDestinazione) = "" Then MagazzinoLeDestinazione = ConfigurazioneLista.MagazzinoDestinazione
                            Case TelnoVan.TelnoVan.stResult.Errore
                                PickingList.ErrorType = ErrorTypeList.DataBaseError
                                PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                Throw New Exception("3_er_RecuperaInformazioniMazzinoOrigine_" & PickingList_Row.DestinationWarehouse)
                        End Select
                    End If

                    If Risultato = False Then
                        ' This runs only when the upward walk did not settle the destination, the
                        ' same order as for the origin.
                        Select Case Me.ControlloMagazzinoDaLE(DBDataRead, DBData, DBDataTran, hashGruppiMagazzino, ConfigurazioneLista.MagazzinoDestinazione, InfoMagazzinoDestinazione.Codice, MagazzinoLeDestinazione)
                            Case TelnoVan.TelnoVan.stResult.Ok
                                Risultato = True
                            Case TelnoVan.TelnoVan.stResult.nonTrovato
                                If Trim(MagazzinoLeDestinazione) = "" Then MagazzinoLeDestinazione = ConfigurazioneLista.MagazzinoDestinazione
                            Case TelnoVan.TelnoVan.stResult.Errore
                                PickingList.ErrorType = ErrorTypeList.DataBaseError
                                PickingList_Row.ErrorType = ErrorTypeRow.DataBaseError
                                PickingList_Row_Withdrawal.ErrorType = ErrorTypeWithdrawal.DataBaseError
                                Throw New Exception("4_er_RecuperaInformazioniMazzinoOrigine_" & PickingList_Row.DestinationWarehouse)
                        End Select
                    End If

                End If
                ' The withdrawal and the row receive the same final pair, so later steps reading
                ' either one see the same warehouses.
                PickingList_Row_Withdrawal.OriginWarehouse = MagazzinoOrigine
                PickingList_Row_Withdrawal.DestinationWarehouse = MagazzinoLeDestinazione
                PickingList_Row.OriginWarehouse = MagazzinoOrigine
                PickingList_Row.DestinationWarehouse = MagazzinoLeDestinazione
            End If

            Return True
        Catch ex As Exception
            ' Keeps any list error already set before the exception. Row and withdrawal flags are
            ' set only at the explicit throw sites, so other exceptions mark only the list.
            If PickingList.ErrorType = ErrorTypeList.NoError Then
                PickingList.ErrorType = ErrorTypeList.DataBaseError
            End If
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the opposite way to ControlloMagazzinoLE. It asks RecuperaMagazzinoDaMagazzinoLE for
    ''' the warehouse linked to CodiceMagazzinoAnalizzato and tests that warehouse against
    ''' CodiceMagazzinoRiferimento, recursing with its code until a match or until the lookup
    ''' returns a blank Codice (NonTrovato). RisultatoMagazzino is written only on Ok. Errors at any
    ''' level are logged and returned as Errore, which outer levels pass up unchanged.
    ''' </summary>
    Private Function ControlloMagazzinoDaLE(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashGruppiMagazzino As Hashtable, ByVal CodiceMagazzinoRiferimento As String, ByVal CodiceMagazzinoAnalizzato As String, ByRef RisultatoMagazzino As String) As TelnoVan.TelnoVan.stResult
        Try
            Dim ListaMagazziniDaGruppo As ArrayList = Nothing
            ' NonTrovato is the default result and is kept when the lookup yields no warehouse.
            Dim ris As TelnoVan.TelnoVan.stResult = TelnoVan.TelnoVan.stResult.NonTrovato
            Dim MagazzinoAnalizzato As FunzioniMagazzino.Magazzino
            ' This lookup bypasses HashMagazzini, which is not passed in, so each step of the walk
            ' queries the database.
            MagazzinoAnalizzato = FunzioniMagazzino.RecuperaMagazzinoDaMagazzinoLE(DBDataRead, CodiceMagazzinoAnalizzato)

            If Trim(MagazzinoAnalizzato.Codice) <> "" Then
                ' A direct match returns the reference code itself.
                If CodiceMagazzinoRiferimento = MagazzinoAnalizzato.Codice Then
                    RisultatoMagazzino = CodiceMagazzinoRiferimento
                    ris = TelnoVan.TelnoVan.stResult.Ok
                Else

                    If HashGruppiMagazzino.ContainsKey(MagazzinoAnalizzato.CodiceGruppo) Then
                        ListaMagazziniDaGruppo = CType(HashGruppiMagazzino.Item(MagazzinoAnalizzato.CodiceGruppo), ArrayList)
                    Else
                        ListaMagazziniDaGruppo = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DBDataRead, MagazzinoAnalizzato.CodiceGruppo)
                        If ListaMagazziniDaGruppo Is Nothing Then
                            Throw New Exception("er_RecuperaListaMagazziniDaGruppoMagazzino_" & MagazzinoAnalizzato.CodiceGruppo)
                        End If
                        HashGruppiMagazzino.Add(MagazzinoAnalizzato.CodiceGruppo, ListaMagazziniDaGruppo)
                    End If

                    ' A group match returns the linked warehouse's code rather than the reference,
                    ' and the loop stops at the first match.
                    For Each mag As FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppo
                        If CodiceMagazzinoRiferimento = mag.Codice Then
                            RisultatoMagazzino = MagazzinoAnalizzato.Codice
                            ris = TelnoVan.TelnoVan.stResult.Ok
                            Exit For
                        End If
                    Next


                    If ris <> TelnoVan.TelnoVan.stResult.Ok Then
                        ' Recursion continues from the linked warehouse, so each level moves one
                        ' link further. The group cache is shared across all levels.
                        ris = ControlloMagazzinoDaLE(DBDataRead, DBData, DBDataTran, HashGruppiMagazzino, CodiceMagazzinoRiferimento, MagazzinoAnalizzato.Codice, RisultatoMagazzino)
                    End If
                End If
            End If

            Return ris
        Catch ex As Exception

            Utility.LogRecord(ex, "WebService")
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Walks up the MagazzinoLE chain from CodiceMagazzinoAnalizzato, looking for
    ''' CodiceMagazzinoRiferimento either as the current warehouse's MagazzinoLE or as a member of
    ''' its group. Example: A has LE B, B has LE C, and reference C is not in A's group. The call on
    ''' A fails both tests and recurses on B, where B's LE equals C, so RisultatoMagazzino becomes C
    ''' and Ok is returned.
    ''' </summary>
    Private Function ControlloMagazzinoLE(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashMagazzini As Dictionary(Of String, FunzioniMagazzino.Magazzino), ByRef HashGruppiMagazzino As Hashtable, ByVal CodiceMagazzinoRiferimento As String, ByVal CodiceMagazzinoAnalizzato As String, ByRef RisultatoMagazzino As String) As TelnoVan.TelnoVan.stResult
        Try
            Dim ListaMagazziniDaGruppo As ArrayList = Nothing
            Dim ris As TelnoVan.TelnoVan.stResult = TelnoVan.TelnoVan.stResult.NonTrovato
            Dim MagazzinoAnalizzato As FunzioniMagazzino.Magazzino = Nothing

            'Recupera informazioni magazzino analizzato
            If HashMagazzini.ContainsKey(CodiceMagazzinoAnalizzato) Then
                MagazzinoAnalizzato = HashMagazzini.Item(CodiceMagazzinoAnalizzato)
            Else
                MagazzinoAnalizzato = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataRead, CodiceMagazzinoAnalizzato)

                ' A blank Codice means the code is unknown. The thrown exception is caught below
                ' and becomes Errore instead of NonTrovato.
                If Trim(MagazzinoAnalizzato.Codice) = "" Then
                    Throw New Exception("er_RecuperaInformazioniMazzino_" & CodiceMagazzinoAnalizzato)
                End If
                HashMagazzini.Add(CodiceMagazzinoAnalizzato, MagazzinoAnalizzato)
            End If

            ' An LE match returns the LE code, which equals the reference. A group match further
            ' down returns the analysed warehouse's own code instead.
            If CodiceMagazzinoRiferimento = MagazzinoAnalizzato.MagazzinoLE Then
                RisultatoMagazzino = MagazzinoAnalizzato.MagazzinoLE
                ris = TelnoVan.TelnoVan.stResult.Ok
            Else
                If HashGruppiMagazzino.ContainsKey(MagazzinoAnalizzato.CodiceGruppo) Then
                    ListaMagazziniDaGruppo = CType(HashGruppiMagazzino.Item(MagazzinoAnalizzato.CodiceGruppo), ArrayList)
                Else
                    ListaMagazziniDaGruppo = FunzioniMagazzino.RecuperaListaMagazziniDaGruppoMagazzino(DBDataRead, MagazzinoAnalizzato.CodiceGruppo)
                    If ListaMagazziniDaGruppo Is Nothing Then
                        Throw New Exception("er_RecuperaListaMagazziniDaGruppoMagazzino_" & MagazzinoAnalizzato.CodiceGruppo)
                    End If
                    HashGruppiMagazzino.Add(MagazzinoAnalizzato.CodiceGruppo, ListaMagazziniDaGruppo)
                End If

                For Each mag As FunzioniMagazzino.Magazzino In ListaMagazziniDaGruppo
                    If CodiceMagazzinoRiferimento = mag.Codice Then
                        RisultatoMagazzino = MagazzinoAnalizzato.Codice
                        ris = TelnoVan.TelnoVan.stResult.Ok
                        Exit For
                    End If
                Next

                If ris <> TelnoVan.TelnoVan.stResult.Ok Then
                    ' A Nothing, empty or blank MagazzinoLE ends the walk with NonTrovato rather
                    ' than looking up an empty code.
                    If (Not MagazzinoAnalizzato.MagazzinoLE Is Nothing AndAlso Not String.IsNullOrEmpty((MagazzinoAnalizzato.MagazzinoLE.Trim))) Then
                        ris = ControlloMagazzinoLE(DBDataRead, DBData, DBDataTran, HashMagazzini, HashGruppiMagazzino, CodiceMagazzinoRiferimento, MagazzinoAnalizzato.MagazzinoLE, RisultatoMagazzino)
                    End If
                End If

            End If

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try

    End Function

#End Region

#Region "Utility"

    ''' <summary>
    ''' Controllo duplicato numero DDT
    ''' </summary>
    Public Function CheckDDTNumber(DDTNumber As Integer) As Boolean Implements TelnoVanWS.Warehouse.IWarehouse.CheckDDTNumber
        ' The connection is created outside Try so the Finally block can close it on every path,
        ' including when Open fails.
        Dim connection As New OdbcConnection
        Try
            connection.ConnectionString = Login.DBAziendaString
            connection.Open()
            ' ODBC binds parameters by the position of ?, so the parameter name plays no part in
            ' matching. The number is sent in its string form.
            Dim sql As String = "SELECT NUMERODDT FROM dt_ddtfor_head WHERE NUMERODDT = ?"
            Dim cmd As OdbcCommand = New OdbcCommand(sql, connection)
            cmd.Parameters.AddWithValue("@NUMERODDT", CStr(DDTNumber))
            ' ExecuteScalar yields Nothing when no row matches. Any non-null value, however many
            ' rows exist, means the number is already present.
            Dim quanti As Object = cmd.ExecuteScalar()
            If quanti IsNot Nothing AndAlso Not IsDBNull(quanti) Then
                ' A duplicate is reported by throwing into the Catch block, which logs it and
                ' returns False. A connection or query error also returns False, so the two
                ' outcomes share one result.
                Throw New Exception("er_NumeroDDTgiapresente_" & DDTNumber)
            End If
            connection.Close()
            ' True only when the query ran and found no row with this number.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            If connection.State <> ConnectionState.Closed Then connection.Close()
        End Try
    End Function

#End Region


End Class
