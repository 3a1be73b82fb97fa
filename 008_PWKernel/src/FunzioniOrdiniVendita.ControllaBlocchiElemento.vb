' Checks a sales order, its rows and the customers behind them against configured movement blocks
' and real-time credit limits, and files each finding into per-severity tables inside one shared
' Hashtable. The first two ControllaBlocchiModificheRighe overloads differ only in who owns the
' ODBC connection and transaction, and both hand over to the transaction-aware one. That overload
' seeds the Alert, Warning, Blocking and Generale tables before any check runs.
' ControllaBlocchi_Elemento and ControllaBlocchi_ElementoFidoTR take that same Hashtable ByRef and
' add entries keyed by a prefix plus the customer code, so a customer is reported once per kind of
' check. On failure, each of them replaces the whole Hashtable with a single Generale error list.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniVendita

#Region " Funzioni Condivise per più Utenti "
    ''' <summary>
    ''' Self-contained entry point: opens its own connection to the company database and runs the
    ''' check with no transaction. If opening fails, the exception is logged and an empty Hashtable
    ''' comes back, without any of the four severity keys.
    ''' </summary>
    Public Function ControllaBlocchiModificheRighe(ByVal Azione As String, ByVal ChiaveTestataOrdine As Integer,
                                                  ByVal VaTotVA As Decimal,
                                                  ByVal ChiaveListino As Integer) As Hashtable
        Dim DBData As New OdbcConnection
        Dim HashControlli As New Hashtable

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            HashControlli = ControllaBlocchiModificheRighe(DBData, Nothing, Azione, ChiaveTestataOrdine, VaTotVA, ChiaveListino)

            DBData.Close()

            Return HashControlli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return HashControlli
        Finally
            ' Runs on every path, so a connection opened here is closed even when a later step
            ' threw; after the explicit Close above it does nothing.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the caller keeps
    ''' ownership and must close it. Nothing is passed as the transaction, so the queries run
    ''' outside any transaction.
    ''' </summary>
    Public Function ControllaBlocchiModificheRighe(ByRef DBData As OdbcConnection, ByVal Azione As String, ByVal ChiaveTestataOrdine As Integer,
                                                 ByVal VaTotVA As Decimal,
                                                 ByVal ChiaveListino As Integer) As Hashtable
        Dim HashControlli As New Hashtable

        Try
            HashControlli = ControllaBlocchiModificheRighe(DBData, Nothing, Azione, ChiaveTestataOrdine, VaTotVA, ChiaveListino)

            Return HashControlli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return HashControlli
        End Try
    End Function

    ''' <summary>
    ''' On success the returned Hashtable holds the four severity keys, each mapping to a Hashtable
    ''' keyed by check id. Only the three row actions trigger checks; any other Azione returns the
    ''' four empty tables.
    ''' </summary>
    Public Function ControllaBlocchiModificheRighe(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Azione As String, ByVal ChiaveTestataOrdine As Integer,
                                                 ByVal VaTotVA As Decimal,
                                                 ByVal ChiaveListino As Integer) As Hashtable
        Dim HashControlli As New Hashtable

        Try
            Dim FunzPW As New FunzioniPegasoWeb(Login)

            ' Seeded before any check because the check routines read these keys and add into the
            ' inner tables in place.
            HashControlli.Add(TipoBloccoMov.Alert, New Hashtable)
            HashControlli.Add(TipoBloccoMov.Warning, New Hashtable)
            HashControlli.Add(TipoBloccoMov.Blocking, New Hashtable)
            HashControlli.Add(TipoBloccoMov.Generale, New Hashtable)

            Select Case Azione
                Case "inseriscirigaordine", "modificarigaordine", "eliminarigaordine"

                    If HashControlli(TipoBloccoMov.Blocking).Count = 0 AndAlso HashControlli(TipoBloccoMov.Generale).Count = 0 Then
                        ' Passes the order header key together with the order total VaTotVA and
                        ' the price-list key; the remaining arguments are left empty or zero.
                        ControllaBlocchi_Valori(DBData, DBDataTran, HashControlli, PosizioneRiga.Testata, "", "", 0, ChiaveTestataOrdine, "", 0, VaTotVA, ChiaveListino)
                    End If
            End Select

            Return HashControlli

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' On error the result holds only the Generale key, and its value is an ArrayList with
            ' one ResultBlk carrying er_controllablocchi, not a Hashtable as on success, so
            ' callers must check for this shape before indexing Alert, Warning or Blocking.
            HashControlli = New Hashtable

            Dim Result As New ResultBlk
            Result.Messaggi = "er_controllablocchi"

            Dim ResultErrArray As New ArrayList

            ResultErrArray.Add(Result)
            HashControlli.Add(TipoBloccoMov.Generale, ResultErrArray)
            Return HashControlli
        End Try
    End Function

    ''' <summary>
    ''' Finds the customer to check, asks ControllaBloccoMov whether it is blocked for
    ''' FunzioneDaControllare, files the result by severity, then repeats for its invoiced customer.
    ''' Elemento wins if given; otherwise a positive ChiaveRiga decides, and a row not of customer
    ''' type leaves no code, so nothing is checked; only with no positive ChiaveRiga does
    ''' ChiaveTestata pick the header's original holder.
    ''' </summary>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer)

        Try
            Dim FunzPw As New FunzioniPegasoWeb(Login)
            Dim FunzElementi As New FunzioniElementi(Login)

            ' These are the same Hashtable objects stored in HashControlli, not copies, so Add
            ' below updates the caller's result directly; NewBlkHash holds the Alert entries.
            Dim NewBlkHash As Hashtable = HashControlli(TipoBloccoMov.Alert)
            Dim NewBloHash As Hashtable = HashControlli(TipoBloccoMov.Blocking)
            Dim NewWarHash As Hashtable = HashControlli(TipoBloccoMov.Warning)

            Dim Result As New ResultBlk

            ' In VB string comparison Nothing equals "", so a Nothing Elemento also takes the
            ' row/header branch.
            If Elemento <> "" Then
                'cerca se il cliente è bloccato
                'recupera il cliente
                Result.Parametri = Elemento

                If (Elemento Is Nothing OrElse Elemento.Trim = "") = False Then
                    ' Parametri2 is a display suffix, " - " followed by the RAGIONE column of
                    ' an_enti for that CODICE; it is built only for a non-blank code.
                    Result.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Elemento.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                End If
            Else
                If ChiaveRiga > 0 Then
                    'Recupera Riga
                    If PosizioneRighe = PosizioneRiga.Transito Then
                        Dim RigaTran As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        'Se intestato al cliente lo usa, altrimenti tiene il cliente della testata
                        If RigaTran.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVenditaInTransito_" & ChiaveRiga)
                        If RigaTran.TipoRiga = TipoRigaCicloAttivo.Cliente Then
                            Result.Parametri = RigaTran.CodiceCliente
                            If (RigaTran.CodiceCliente Is Nothing OrElse RigaTran.CodiceCliente.Trim = "") = False Then
                                Result.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", RigaTran.CodiceCliente.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                            End If
                        End If
                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        Dim RigaOrd As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        'Se intestato al cliente lo usa, altrimenti tiene il cliente della testata
                        If RigaOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
                        If RigaOrd.TipoRiga = TipoRigaCicloAttivo.Cliente Then
                            Result.Parametri = RigaOrd.CodiceCliente
                            If (RigaOrd.CodiceCliente Is Nothing OrElse RigaOrd.CodiceCliente.Trim = "") = False Then
                                Result.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", RigaOrd.CodiceCliente.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                            End If
                        End If
                    End If
                ElseIf ChiaveTestata > 0 Then
                    'Recupera la testata
                    Dim Tst As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveTestata)

                    If Tst.Chiave <= 0 Then Throw New Exception("Er_RecuperaTestataOrdineVendita_" & ChiaveTestata)

                    Result.Parametri = Tst.IntestatarioOriginale
                    If (Tst.IntestatarioOriginale Is Nothing OrElse Tst.IntestatarioOriginale.Trim = "") = False Then
                        Result.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Tst.IntestatarioOriginale.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                    End If
                End If
            End If

            ' A customer already filed under EL_ in any of the three tables is not queried again,
            ' which also keeps Add from failing on a duplicate key.
            If Result.Parametri <> "" Then
                If Not NewBlkHash.ContainsKey("EL_" & Result.Parametri) AndAlso Not NewWarHash.ContainsKey("EL_" & Result.Parametri) AndAlso Not NewBloHash.ContainsKey("EL_" & Result.Parametri) Then
                    Result.Nota = ""
                    Result.Messaggi = FunzPw.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, Result.Parametri, Result.Nota)

                    ' The returned message code picks the table: one containing be_ goes to
                    ' Blocking, one containing ba_ to Warning, anything else, including an empty
                    ' code, to Alert.
                    If Result.Messaggi.Contains("be_") Then
                        NewBloHash.Add("EL_" & Result.Parametri, Result.Clone)
                    ElseIf Result.Messaggi.Contains("ba_") Then
                        NewWarHash.Add("EL_" & Result.Parametri, Result.Clone)
                    Else
                        NewBlkHash.Add("EL_" & Result.Parametri, Result.Clone)
                    End If
                End If
            End If

            ' Reassigns the same references; the tables were already updated in place.
            HashControlli(TipoBloccoMov.Alert) = NewBlkHash
            HashControlli(TipoBloccoMov.Warning) = NewWarHash
            HashControlli(TipoBloccoMov.Blocking) = NewBloHash

            'Controlla il cliente fatturazione
            If Result.Parametri <> "" Then
                ' The customer record is needed for its ClienteFatturazione; a missing record
                ' aborts the whole check with the general error.
                Dim Elt As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, Result.Parametri.Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (Elt.Codice Is Nothing OrElse Elt.Codice.Trim = "") = True Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Result.Parametri.Trim)

                ' Recurses with the invoiced customer as Elemento. The chain is followed until a
                ' customer's ClienteFatturazione is empty, equals its own code or was already checked.
                If Elt.Codice.Trim <> Trim(Elt.ClienteFatturazione) AndAlso Trim(Elt.ClienteFatturazione) <> "" AndAlso Not NewBlkHash.ContainsKey("EL_" & Trim(Elt.ClienteFatturazione)) AndAlso Not NewWarHash.ContainsKey("EL_" & Trim(Elt.ClienteFatturazione)) AndAlso Not NewBloHash.ContainsKey("EL_" & Trim(Elt.ClienteFatturazione)) Then
                    ' The recursive call passes Elemento, so ChiaveRiga and ChiaveTestata play no
                    ' part there. Example: row customer A bills to B and B bills to itself: A is
                    ' filed here, B in the recursive call, and B's self reference ends the chain.
                    ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioneDaControllare, PosizioneRighe, Trim(Elt.ClienteFatturazione), ChiaveRiga, ChiaveTestata)
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' HashControlli is ByRef, so this replacement reaches the caller and discards
            ' everything gathered so far, including results of outer recursive levels.
            HashControlli = New Hashtable

            Dim Result As New ResultBlk
            Result.Messaggi = "er_controllablocchi"

            Dim ResultErrArray As New ArrayList
            ResultErrArray.Add(Result)

            HashControlli.Add(TipoBloccoMov.Generale, ResultErrArray)
        End Try
    End Sub

    ''' <summary>
    ''' Real-time credit check: sums the open document values of the invoiced customer, adds
    ''' ValoreDaAggiungere and files an FE_ entry when the total exceeds that customer's
    ''' ValFranchigia. Unlike ControllaBlocchi_Elemento, it resolves the invoiced customer one level
    ''' only and does not recurse.
    ''' </summary>
    Public Sub ControllaBlocchi_ElementoFidoTR(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer, ByVal ValoreDaAggiungere As Decimal, ByVal ControllaSempre As Boolean)

        Try
            Dim FunzPw As New FunzioniPegasoWeb(Login)
            Dim FunzElementi As New FunzioniElementi(Login)

            Dim NewBlkHash As Hashtable = HashControlli(TipoBloccoMov.Alert)
            Dim NewBloHash As Hashtable = HashControlli(TipoBloccoMov.Blocking)
            Dim NewWarHash As Hashtable = HashControlli(TipoBloccoMov.Warning)

            ' Without ControllaSempre, a zero or negative amount cannot raise exposure, so the
            ' check ends before any lookup.
            If ControllaSempre = False AndAlso ValoreDaAggiungere <= 0 Then Exit Sub

            Dim Result As New ResultBlk

            ' Same customer resolution as ControllaBlocchi_Elemento, but no display name is built
            ' here; it is taken later from the customer record.
            If Elemento <> "" Then
                'cerca se il cliente è bloccato
                'recupera il cliente
                Result.Parametri = Elemento
            Else
                If ChiaveRiga > 0 Then
                    'Recupera Riga
                    If PosizioneRighe = PosizioneRiga.Transito Then
                        Dim RigaTran As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        'Se intestato al cliente lo usa, altrimenti tiene il cliente della testata
                        If RigaTran.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVenditaInTransito_" & ChiaveRiga)
                        If RigaTran.TipoRiga = TipoRigaCicloAttivo.Cliente Then
                            Result.Parametri = RigaTran.CodiceCliente
                        End If
                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        Dim RigaOrd As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        'Se intestato al cliente lo usa, altrimenti tiene il cliente della testata
                        If RigaOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
                        If RigaOrd.TipoRiga = TipoRigaCicloAttivo.Cliente Then
                            Result.Parametri = RigaOrd.CodiceCliente
                        End If
                    End If
                ElseIf ChiaveTestata > 0 Then
                    'Recupera la testata
                    Dim Tst As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveTestata)

                    If Tst.Chiave <= 0 Then Throw New Exception("Er_RecuperaTestataOrdineVendita_" & ChiaveTestata)

                    Result.Parametri = Tst.IntestatarioOriginale
                End If
            End If

            If Result.Parametri <> "" Then
                Dim Elt As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, Result.Parametri.Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (Elt.Codice Is Nothing OrElse Elt.Codice.Trim = "") = True Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Result.Parametri.Trim)

                ' The credit limit is read from the invoiced customer: when the codes differ, Elt
                ' is replaced with that customer's record and every later step uses it.
                If Elt.Codice.Trim <> Trim(Elt.ClienteFatturazione) Then
                    Dim CodiceFatturazione As String = Trim(Elt.ClienteFatturazione)
                    Elt = FunzElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If (Elt.Codice Is Nothing OrElse Elt.Codice.Trim = "") = True Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceFatturazione)
                End If

                'Controlla se i fidi sono bloccati
                If Elt.AttributiFinanziari.Codice > 0 Then
                    ' A Generale answer from this lookup is treated as a failure and throws; a
                    ' zero franchigia or NonPresente means no credit check applies, and the method
                    ' returns without touching the tables.
                    Dim TipoBlocco As TipoBloccoMov = FunzPw.RecuperaBlkDaControllareDaSoggettoFunzione(FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, Elt.AttributiFinanziari)

                    If TipoBlocco = TipoBloccoMov.Generale Then Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Elemento_Funzione_" & CInt(FunzioneDaControllare) & "_CodEle_" & Result.Parametri.Trim)
                    If Elt.AttributiFinanziari.ValFranchigia = 0 OrElse TipoBlocco = TipoBloccoMov.NonPresente Then Exit Sub

                    ' From here Parametri is the invoiced customer, so the FE_ key and the message
                    ' refer to it, not to the row's customer.
                    Result.Parametri = Elt.Codice
                    Result.Parametri2 = " - " & Elt.RagioneSociale

                    Dim TipoTipoBlocco As TipoBloccoMov = TipoBloccoMov.Alert

                    ' TipoTipoBlocco starts as Alert, and the Select below maps whatever value it
                    ' holds. The returned document types are pasted into the IN clause, so the
                    ' string must already be a valid SQL list; only ELEMENTO is bound as a
                    ' parameter.
                    Dim TipiDocDaControllare As String = FunzElementi.CalcolaTipiDocFidoTempoReale(DBData, DBDataTran, FunzioneDaControllare, TipoTipoBlocco)

                    Dim FidoAttuale As Decimal = 0
                    Dim StrSQLFido As String = "SELECT SUM(VALORE) from vl_fidi_calc WHERE ELEMENTO=? AND TIPODOC IN (" & TipiDocDaControllare & ")"
                    Dim CmdSQL As New OdbcCommand(StrSQLFido, DBData, DBDataTran)
                    CmdSQL.Parameters.AddWithValue("@ELEMENTO", Elt.Codice.Trim)
                    Dim FidoAttualeObj As Object = CmdSQL.ExecuteScalar

                    ' SUM over no matching rows yields NULL, which arrives as DBNull; that case
                    ' leaves the current exposure at zero.
                    If FidoAttualeObj IsNot DBNull.Value AndAlso FidoAttualeObj IsNot Nothing Then
                        FidoAttuale = Decimal.Parse(FidoAttualeObj)
                    End If

                    FidoAttuale += ValoreDaAggiungere

                    ' Strictly greater: with franchigia 10,000.00 and 9,500.00 already open,
                    ' adding 600.00 gives 10,100.00 and is filed, while adding 500.00 gives
                    ' exactly 10,000.00 and is not.
                    If Elt.AttributiFinanziari.ValFranchigia < FidoAttuale Then
                        ' FE_ keys are separate from the EL_ keys of the block check, so one
                        ' customer can carry both a block entry and a credit entry.
                        If Not NewBlkHash.ContainsKey("FE_" & Result.Parametri) AndAlso Not NewWarHash.ContainsKey("FE_" & Result.Parametri) AndAlso Not NewBloHash.ContainsKey("FE_" & Result.Parametri) Then
                            ' N2 formats with two decimals and the current culture's group
                            ' separator, e.g. 10000 shows as 10,000.00 in an English culture.
                            Result.Nota = "Val. Franchigia: " & Elt.AttributiFinanziari.ValFranchigia.ToString("N2")
                            Select Case TipoTipoBlocco
                                Case TipoBloccoMov.Warning
                                    Result.Messaggi = "ba_fidotr"
                                Case TipoBloccoMov.Blocking
                                    Result.Messaggi = "be_fidotr"
                                Case TipoBloccoMov.Alert
                                    ' An empty message falls into the final else branch below, so
                                    ' an Alert outcome lands in the Alert table.
                                    Result.Messaggi = ""
                            End Select

                            If Result.Messaggi.Contains("be_") Then
                                NewBloHash.Add("FE_" & Result.Parametri, Result.Clone)
                            ElseIf Result.Messaggi.Contains("ba_") Then
                                NewWarHash.Add("FE_" & Result.Parametri, Result.Clone)
                            Else
                                NewBlkHash.Add("FE_" & Result.Parametri, Result.Clone)
                            End If
                        End If
                    End If
                End If
            End If

            ' Reassigns the same references; the tables were already updated in place.
            HashControlli(TipoBloccoMov.Alert) = NewBlkHash
            HashControlli(TipoBloccoMov.Warning) = NewWarHash
            HashControlli(TipoBloccoMov.Blocking) = NewBloHash

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' As in ControllaBlocchi_Elemento, this ByRef replacement reaches the caller and drops
            ' all earlier findings in favour of the single Generale error list.
            HashControlli = New Hashtable

            Dim Result As New ResultBlk
            Result.Messaggi = "er_controllablocchi"

            Dim ResultErrArray As New ArrayList
            ResultErrArray.Add(Result)

            HashControlli.Add(TipoBloccoMov.Generale, ResultErrArray)
        End Try
    End Sub

#End Region

End Class
