Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniPremi

#Region "Private variables"

#End Region 'End Private variables

#Region "Public methods"

    ''' <summary>
    ''' Unlinks an invoice from split results only. Every dt_premi_res_sudd row that references
    ''' ChiaveFattura gets CHIAVEFATTURA set to 0, and rows in dt_premi_result are not touched.
    ''' </summary>
    Public Function ScollegaFatturaRisultato(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean

        Try
            Dim whereFields As New Specialized.StringCollection
            whereFields.Add(String.Concat("CHIAVEFATTURA=", ChiaveFattura))
            ' A negative return from SetFlag means failure. Zero matching rows is not an error.
            If Utility.SetFlag(DBData, DBDataTran, "dt_premi_res_sudd", 0, "CHIAVEFATTURA", whereFields) < 0 Then
                Throw New Exception("er_ScollegaFatturaRisultato " & ChiaveFattura)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione serve per eliminare tutti i risultati relativi ad un premio
    ''' </summary>
    ''' <param name="ChiavePremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRisultatiPremio(ByVal ChiavePremio As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            If Not EliminaRisultatiPremio(DBData, ChiavePremio) Then
                Throw New Exception("er_EliminaRisultatiPremio_" & ChiavePremio)
            End If
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' ConnectionState.Closed is 0, so this closes the connection only if an exception left
            ' it open.
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione serve per eliminare tutti i risultati relativi ad un premio
    ''' </summary>
    ''' <param name="ChiavePremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRisultatiPremio(ByRef DBData As Odbc.OdbcConnection, ByVal ChiavePremio As Integer) As Boolean

        Try
            ' Passing Nothing as the transaction makes the deletes run without a transaction.
            Return EliminaRisultatiPremio(DBData, Nothing, ChiavePremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione serve per eliminare tutti i risultati relativi ad un premio (anche i risultati suddivisi)
    ''' </summary>
    ''' <param name="ChiavePremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRisultatiPremio(ByRef DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction, ByVal ChiavePremio As Integer) As Boolean

        Try
            Dim WhereFields As New Specialized.StringCollection
            WhereFields.Add(String.Concat("CHIAVEPREMIO=", ChiavePremio))

            'Cancello prima tutte le suddivioni relative ai risultati
            If Not EliminaRisultatiSuddivisi(DBData, DBDataTran, ChiavePremio) Then
                Throw New Exception("er_EliminaRisultatiSuddivisi_" & ChiavePremio)
            End If

            ' Reached only after the split results were deleted. If that deletion fails,
            ' dt_premi_result is left untouched.
            Dim Return_value As Integer = Nothing
            Return_value = Utility.DeleteRecord(DBData, DBDataTran, "dt_premi_result", WhereFields, True)
            ' Only a negative count is an error, so a rebate with no results still deletes
            ' successfully.
            If Return_value < 0 Then
                Throw New Exception("er_EliminaRisultatiPremio_" & ChiavePremio)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina le suddivisioni per risultato di un premio
    ''' </summary>
    ''' <param name="ChiavePremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRisultatiSuddivisi(ByVal ChiavePremio As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            If Not EliminaRisultatiSuddivisi(DBData, ChiavePremio) Then
                Throw New Exception("er_EliminaRisultatiSuddivisi_" & ChiavePremio)
            End If
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione serve per eliminare tutti i risultati suddivisi relativi ad un premio
    ''' </summary>
    ''' <param name="ChiavePremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRisultatiSuddivisi(ByRef DBData As Odbc.OdbcConnection, ByVal ChiavePremio As Integer) As Boolean

        Try
            ' Passing Nothing as the transaction makes the delete run without a transaction.
            Return EliminaRisultatiSuddivisi(DBData, Nothing, ChiavePremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione serve per eliminare tutti i risultati suddivisi relativi ad un premio
    ''' </summary>
    ''' <param name="ChiavePremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRisultatiSuddivisi(ByRef DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction, ByVal ChiavePremio As Integer) As Boolean
        Try
            Dim WhereFields As New Specialized.StringCollection
            WhereFields.Add(String.Concat("CHIAVEPREMIO=", ChiavePremio))

            Dim Return_value As Integer = Nothing
            Return_value = Utility.DeleteRecord(DBData, DBDataTran, "dt_premi_res_sudd", WhereFields, True)
            If Return_value < 0 Then
                Throw New Exception("er_EliminaRisultatiPremio_" & ChiavePremio)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function CreaNotaAccredito(ByVal KPremio As Integer, ByVal DataFattura As Integer, ByVal DataCompetenza As Integer, ByVal Rigenera As Boolean, ByVal RiferimentiFatture As String, ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, ByVal ClienteFatturazioneXAssoCons As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer, Optional ByVal FiltroClieFatt As String = Nothing) As Boolean
        ' This overload works without a transaction. Each write commits on its own under ADO.NET
        ' autocommit, so a failure midway leaves earlier writes in place.
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Creo la fattura
            If Not CreaNotaAccredito(DBData, KPremio, DataFattura, DataCompetenza, Rigenera, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, ClienteFatturazioneXAssoCons, FattDaEmettere, DataFattDaEmettere, FiltroClieFatt) Then
                Throw New Exception("er_CreaNotaAccredito")
            End If

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' In caso di eccezzione, se la connessione risulta aperta la chiudo
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    Public Function CreaNotaAccredito(ByRef DBData As Odbc.OdbcConnection, ByVal KPremio As Integer, ByVal DataFattura As Integer, ByVal DataCompetenza As Integer, ByVal Rigenera As Boolean, ByVal RiferimentiFatture As String, ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, ByVal ClienteFatturazioneXAssoCons As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer, Optional ByVal FiltroClieFatt As String = Nothing) As Boolean
        Try

            ' Passing Nothing as the transaction runs every company-side step without a
            ' transaction.
            Return CreaNotaAccredito(DBData, Nothing, KPremio, DataFattura, DataCompetenza, Rigenera, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, ClienteFatturazioneXAssoCons, FattDaEmettere, DataFattDaEmettere, FiltroClieFatt)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Crea una fattura di acquisto (nota di credito) per il cliente del premio.
    ''' </summary>
    Public Function CreaNotaAccredito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KPremio As Integer, ByVal DataFattura As Integer, ByVal DataCompetenza As Integer, ByVal Rigenera As Boolean, ByVal RiferimentiFatture As String, ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, ByVal ClienteFatturazioneXAssoCons As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer, Optional ByVal FiltroClieFatt As String = Nothing) As Boolean
        ' Three connections take part. DBData is the caller's and may carry DBDataTran. DBLoc is a
        ' separate connection to the company database, outside that transaction, used for registry
        ' lookups. DBCanc is the archive database and is opened only when linked notes exist to
        ' delete.
        Dim DBCanc As New Odbc.OdbcConnection
        Dim TranCanc As Odbc.OdbcTransaction = Nothing
        Dim DBLoc As New Odbc.OdbcConnection

        Try
            DBLoc.ConnectionString = Login.DBAziendaString
            DBLoc.Open()

            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioneAnagrafica As New FunzioniAnagrafiche(Login)
            Dim FunzioneElementi As New FunzioniElementi(Login)
            Dim FunzioneFatture As New FunzioniFattureVendita(Login)
            Dim FunzioneLegami As New FunzioniLegami(Login)

            ' Recupero il premio
            Dim Premio As Premio = RecuperaPremio(DBData, DBDataTran, KPremio)
            ' A key of zero or below means the rebate was not found.
            If Premio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPremio_" & KPremio)
            End If

            Dim KFattureAcquistoCliente As New List(Of Integer)

            ' Recupero la modalit? di competenza
            Dim ModalitaCompetenza As CompetenzaPremio = RecuperaCompetenza(DBData, DBDataTran, Premio.Chiave)

            ' Se devo rigenerare metto in nota di credito le fatture gi? collegate
            If Rigenera Then

                ' Recupero le note collegate
                Dim ListaNote As ArrayList = RecuperaListaNoteCollegate(DBData, DBDataTran, Premio.Chiave)
                ' Nothing signals a failed lookup. An empty list is a valid result meaning no
                ' notes are linked yet.
                If ListaNote Is Nothing Then
                    Throw New Exception("er_RecuperaListaNoteCollegate_" & Premio.Chiave)
                End If

                ' Ciclo sulle note gi? collegate e le elimino
                If ListaNote.Count > 0 Then
                    ' The archive connection and its transaction are opened only when there are
                    ' notes to remove. An empty list leaves DBCanc closed and TranCanc Nothing.
                    DBCanc.ConnectionString = Login.DBArchivioString
                    DBCanc.Open()
                    TranCanc = DBCanc.BeginTransaction()

                    For Each ChiaveNota As Integer In ListaNote
                        ' Keys of zero or below are skipped without error. Any other key must
                        ' resolve to a sales invoice header, or the whole run fails.
                        If ChiaveNota > 0 Then
                            Dim NotaTestata As FunzioniFattureVendita.TestataFatturaVendita = FunzioneFatture.RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveNota)
                            If NotaTestata.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveNota)
                            End If

                            ' FiltroClieFatt is a comma-separated list of billing client codes,
                            ' matched exactly with no trimming. With "C1,C2", a note for C3 is
                            ' kept, but " C2" written with a space never matches. An empty filter
                            ' deletes every linked note.
                            If StringExtensions.IsEmpty(FiltroClieFatt) OrElse FiltroClieFatt.Split(","c).Contains(NotaTestata.ClienteFatturazione) Then

                                If Not FunzioneFatture.EliminaFatturaVendita(DBLoc, DBData, DBDataTran, DBCanc, TranCanc, ChiaveNota) Then
                                    Throw New Exception("er_EliminaFatturaVendita_" & ChiaveNota)
                                End If

                            Else
                                ' Notes outside the filter are not deleted. Their keys go into the
                                ' list that is linked again below, so they stay attached to the
                                ' rebate together with the new notes.
                                KFattureAcquistoCliente.Add(NotaTestata.Chiave)
                            End If

                        End If
                    Next

                    ' After this commit the catch no longer rolls back the archive-side deletions.
                    ' If note creation below then fails, the old notes stay deleted in the archive
                    ' database, while the company-side work stays in the caller's DBDataTran.
                    TranCanc.Commit()
                    ' Clearing the reference stops the catch block from calling Rollback on a
                    ' transaction that is already committed.
                    TranCanc = Nothing
                    DBCanc.Close()
                End If

            End If

            ' Se il premio ha la modalit? di riconoscimento tramite fattura di vendita allora posso creare la fattura di acquisto (nota di credito)
            If ModalitaCompetenza.Chiave > 0 AndAlso ModalitaCompetenza.ModalitaRiconoscimento = RiconoscimentoPremio.NotaCredito Then
                ' Notes are created only when a competence record exists (Chiave > 0) and its
                ' recognition mode is credit note. Otherwise the method returns True without
                ' linking or confirming anything, even if Rigenera has already deleted the old
                ' notes.
                Dim ObjEnteFatturazione As FunzioniElementi.AnagraficaElementi
                Dim ObjClieFatt As New FunzioniElementi.AnagraficaElementi
                Dim ObjConsorzio As New FunzioniElementi.AnagraficaElementi
                Dim EntityClieFattAsCharged As New Hashtable
                Dim ConsorziPremioFattura As New Hashtable
                Dim KNotaAcquisto As Integer = Nothing
                Dim CreaConsorzio As Boolean = False
                Dim NumDoc As String = ""
                ' Fixed document reason that ties each note to its rebate. For rebate 125 this
                ' gives "PREMIO:125".
                Dim MotivazioneDocumento As String = "PREMIO:" & Premio.Chiave
                Dim ObjCausale As FunzioniAnagrafiche.CausaleVendita = FunzioneAnagrafica.RecuperaCausaleVendita(DBLoc, ModalitaCompetenza.CausaleVendita)
                ' Concatenating with "" turns a Nothing code into an empty string, so both missing
                ' and blank codes count as a failed lookup.
                If (ObjCausale.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & ModalitaCompetenza.CausaleVendita)
                End If

                ' Recupero l'enumerazione sezionale preferito
                Dim SezionaliPreferiti As ArrayList = Nothing
                ' The same class "FATVEN" is used both to look up the preferred sections and to
                ' compute every document number below.
                Dim classe As String = "FATVEN"
                ' Only the first entry returned by the lookup supplies the preferred sections. An
                ' empty result fails the run.
                SezionaliPreferiti = FunzionePegasoWeb.recuperaConfNumDocDaCausale(DBLoc, classe, FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice).Values(0)
                If SezionaliPreferiti.Count <= 0 Then
                    Throw New Exception("er_recuperaConfNumDocDaCausale_" & classe)
                End If

                ' Recupero il cliente del premio per stabilire il tipo di intestazione della fattura
                Select Case Premio.TipoEntitaRif.ToUpper
                    ' TipoEntitaRif is matched in upper case, so the stored casing does not
                    ' matter. Any other entity type creates no note but still goes on to the
                    ' linking and the confirmed state below. A Nothing TipoEntitaRif throws on
                    ' ToUpper and the method returns False.
                    Case "CLIENTE"
                        'Se nel premio inserisco un cliente cerco le fatture da legare proprio per quel cliente
                        Dim ObjClieFattAsCharged As FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, Premio.EntitaRif, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, True, False, False)
                        If (ObjClieFattAsCharged.Codice & "").Trim = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_")
                        End If

                        ObjClieFatt = ObjClieFattAsCharged
                        ' By default the client itself is both the billing entity and the invoiced
                        ' client. Only a centralized client with a consortium code replaces the
                        ' billing entity with the consortium's billing client and sets
                        ' CreaConsorzio.
                        ObjEnteFatturazione = ObjClieFattAsCharged

                        ' Verifico se il cliente ? centralizzato, ma benche non sia centralizzato lo richiamo cmq in quanto posso avere due fatture distinte per cliente centralizzato e non
                        Select Case ObjClieFattAsCharged.AttributiFinanziari.FattCentr
                            Case FunzioniElementi.FattCentralizzata.Centralizzata
                                ' Se centralizzato recupero il cliente di fatturazione per avere l'indirizzo e per calcolare il numero doc
                                If (ObjClieFattAsCharged.Consorzio & "").Trim <> "" Then
                                    Dim ObjConsFatt As FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, ObjClieFattAsCharged.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                                    If (ObjConsFatt.Codice & "").Trim = "" Then
                                        Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjClieFattAsCharged.Consorzio)
                                    End If

                                    ObjEnteFatturazione = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, ObjConsFatt.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, True, False, False)
                                    If (ObjEnteFatturazione.Codice & "").Trim = "" Then
                                        Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjConsFatt.ClienteFatturazione)
                                    End If

                                    CreaConsorzio = True
                                End If
                            Case FunzioniElementi.FattCentralizzata.NonCentralizzata
                                ' Ok il cliente non ? centralizzato quindi va bene cos? e non devo gestire gli indirizzi
                            Case FunzioniElementi.FattCentralizzata.Singola
                                ' Ok il cliente non ? centralizzato quindi va bene cos? e non devo gestire gli indirizzi
                        End Select

                        ' Creo la nota di acquisto solo per questo cliente facente parte del premio cliente
                        NumDoc = FunzionePegasoWeb.calcolaNumDoc(DBData, DBDataTran, classe, FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice, DataFattura, "", 0, "", "", SezionaliPreferiti, True, False)

                        ' Controllo che il numdoc sia stato calcolato correttamente
                        If NumDoc = "" Then
                            Throw New Exception("er_calcolaNumDoc_kpremio_" & Premio.Chiave)
                        End If

                        ' Creo la testata della fattura di acquisto (nota di credito) per questo cliente (premio cliente)
                        KNotaAcquisto = FunzioneFatture.CreaNotaAccreditoDaPremio(DBData, DBDataTran, DBLoc, Premio, NumDoc, DataFattura, ObjEnteFatturazione, ObjClieFatt, DataCompetenza, CreaConsorzio, False, MotivazioneDocumento, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, False, FattDaEmettere, DataFattDaEmettere)
                        If KNotaAcquisto < 0 Then
                            Throw New Exception("er_CreaNotaAccreditoDaPremio_" & Premio.Chiave)
                        End If

                        KFattureAcquistoCliente.Add(KNotaAcquisto)

                    Case "ASSOCIAZIONE", "CONSORZIO"
                        ' Controllo se il premio non deve essere suddiviso per cliente
                        If Not ModalitaCompetenza.SuddivisoPremiClienti Then
                            ' Se inserisco associazione o consorzio (premio non suddiviso per cliente) cerco per tutti i clienti del consorzio o associazione
                            If StringExtensions.IsNotEmpty(ClienteFatturazioneXAssoCons) Then
                                ' A non-empty ClienteFatturazioneXAssoCons takes precedence over
                                ' the billing client recorded on the association or consortium
                                ' itself.
                                Dim ObjCliFattXAssociazione As FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, ClienteFatturazioneXAssoCons, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, True, False, False)
                                If (ObjCliFattXAssociazione.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaAnagraficaElementi_" & ClienteFatturazioneXAssoCons)
                                End If

                                ObjEnteFatturazione = ObjCliFattXAssociazione
                            Else
                                ' Recupero l'anagrafica dell'ente e poi il cliente di fatturazione
                                Dim ObjEnti As FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, Premio.EntitaRif, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                                If (ObjEnti.Codice & "").Trim = "" Then
                                    Throw New Exception("er_objEnti_" & Premio.EntitaRif)
                                End If

                                Dim ObjClieFattAsCharged As FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, ObjEnti.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, True, False, False)
                                If (ObjClieFattAsCharged.Codice & "").Trim = "" Then
                                    Throw New Exception("er_ASSOCIAZIONE_CONSORZIO_ObjClieFatt_" & Premio.EntitaRif)
                                End If

                                ObjEnteFatturazione = ObjClieFattAsCharged
                            End If

                            ' Calcolo il numero doc
                            NumDoc = FunzionePegasoWeb.calcolaNumDoc(DBData, DBDataTran, classe, FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice, DataFattura, "", 0, "", "", SezionaliPreferiti, True, False)

                            ' Controllo che il numdoc sia stato calcolato correttamente
                            If NumDoc = "" Then
                                Throw New Exception("er_calcolaNumDoc_kpremio_" & Premio.Chiave)
                            End If

                            ' Creo la testata della fattura di acquisto (nota di credito) per questo cliente (premio consorzio o associazione)
                            KNotaAcquisto = FunzioneFatture.CreaNotaAccreditoDaPremio(DBData, DBDataTran, DBLoc, Premio, NumDoc, DataFattura, ObjEnteFatturazione, ObjEnteFatturazione, DataCompetenza, CreaConsorzio, True, MotivazioneDocumento, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, True, FattDaEmettere, DataFattDaEmettere)
                            If KNotaAcquisto < 0 Then
                                Throw New Exception("er_CreaNotaAccreditoDaPremio_" & Premio.Chiave)
                            End If

                            KFattureAcquistoCliente.Add(KNotaAcquisto)
                        Else
                            ' Ciclo per ogni cliente fattura degli ordini e creo una fattura di acquisto (nota di credito)
                            Dim DistribuzioneRisultatiRagg As ArrayList = RecuperaRisultatiSuddivisiRaggruppati(DBData, DBDataTran, Premio.Chiave, False, "", False)
                            If DistribuzioneRisultatiRagg Is Nothing Then
                                Throw New Exception("er_RecuperaRisultatiSuddivisiRaggruppati_" & Premio.Chiave)
                            End If

                            If DistribuzioneRisultatiRagg.Count > 0 Then
                                For Each RisSud As RisultatoSuddivisoRaggruppato In DistribuzioneRisultatiRagg
                                    ' Se il risultato non deve essere contabilizzato non lo considero nella creazione della nota di accredito.
                                    If RisSud.CreaNota = False Then
                                        Continue For
                                    End If

                                    ' Salto il cliente fatturazione se viene fatto un filtro
                                    If StringExtensions.IsNotEmpty(FiltroClieFatt) AndAlso Not FiltroClieFatt.Split(","c).Contains(RisSud.ClieFatt) Then
                                        Continue For
                                    End If

                                    ' Recupero l'anagrafica dell'ente e poi il cliente di fatturazione
                                    Dim ObjClieFattAsCharged As FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, RisSud.ClieFatt, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, False, False, False)
                                    If (ObjClieFattAsCharged.Codice & "").Trim = "" Then
                                        Throw New Exception("er_PrelevaAnagraficaElementi_" & RisSud.ClieFatt)
                                    End If

                                    ObjEnteFatturazione = ObjClieFattAsCharged
                                    ObjClieFatt = ObjClieFattAsCharged
                                    ' Reset on every row so a consortium billing entity chosen for
                                    ' the previous client does not carry over to this one.
                                    CreaConsorzio = False

                                    ' Verifico se il cliente ? centralizzato, ma benche non sia centralizzato lo richiamo cmq in quanto posso avere due fatture distinte per cliente centralizzato e non
                                    Select Case ObjClieFattAsCharged.AttributiFinanziari.FattCentr
                                        Case FunzioniElementi.FattCentralizzata.Centralizzata
                                            ' Se centralizzato recupero il cliente di fatturazione per avere l'indirizzo e per calcolare il numNumero doc
                                            If (ObjClieFattAsCharged.Consorzio & "").Trim <> "" Then
                                                ' Recupero il consorzio e poi il cliente
                                                If ConsorziPremioFattura.ContainsKey(ObjClieFattAsCharged.Consorzio) Then
                                                    ObjConsorzio = ConsorziPremioFattura.Item(ObjClieFattAsCharged.Consorzio)
                                                Else
                                                    ObjConsorzio = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, ObjClieFattAsCharged.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, False, False, False)
                                                    If (ObjConsorzio.Codice & "").Trim = "" Then
                                                        Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjClieFattAsCharged.Consorzio)
                                                    End If
                                                    ConsorziPremioFattura.Add(ObjClieFattAsCharged.Consorzio, ObjConsorzio)
                                                End If

                                                ' Billing client records are cached by billing
                                                ' client code, again for this call only.
                                                If EntityClieFattAsCharged.ContainsKey(ObjConsorzio.ClienteFatturazione) Then
                                                    ObjClieFatt = EntityClieFattAsCharged.Item(ObjConsorzio.ClienteFatturazione)
                                                Else
                                                    ObjClieFatt = FunzioneElementi.PrelevaAnagraficaElementi(DBLoc, ObjConsorzio.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, False, False, False)
                                                    If (ObjClieFatt.Codice & "").Trim = "" Then
                                                        Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjConsorzio.ClienteFatturazione)
                                                    End If
                                                    EntityClieFattAsCharged.Add(ObjConsorzio.ClienteFatturazione, ObjClieFatt)
                                                End If

                                                CreaConsorzio = True

                                            End If
                                        Case FunzioniElementi.FattCentralizzata.NonCentralizzata
                                            ' Ok il cliente non ? centralizzato quindi va bene cos? e gestisco l'indirizzo inserendo dove possibile le informazioni dal listino sui consorzi
                                        Case FunzioniElementi.FattCentralizzata.Singola
                                            ' Ok il cliente non ? centralizzato quindi va bene cos? e gestisco l'indirizzo inserendo dove possibile le informazioni dal listino sui consorzi
                                    End Select

                                    ' Calcolo il numero documento
                                    NumDoc = FunzionePegasoWeb.calcolaNumDoc(DBData, DBDataTran, classe, FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice, DataFattura, "", 0, "", "", SezionaliPreferiti, True, False)

                                    ' Controllo che il numdoc sia stato calcolato correttamente
                                    If NumDoc = "" Then
                                        Throw New Exception("er_calcolaNumDoc_kpremio_" & Premio.Chiave)
                                    End If

                                    ' Creo la testata della fattura di acquisto (non di credito) per questo cliente (premio consorzio o associazione)
                                    KNotaAcquisto = FunzioneFatture.CreaNotaAccreditoDaPremio(DBData, DBDataTran, DBLoc, Premio, NumDoc, DataFattura, ObjClieFatt, ObjEnteFatturazione, DataCompetenza, CreaConsorzio, True, MotivazioneDocumento, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, False, FattDaEmettere, DataFattDaEmettere)
                                    If KNotaAcquisto < 0 Then
                                        Throw New Exception("er_CreaNotaAccreditoDaPremio_" & Premio.Chiave)
                                    End If

                                    KFattureAcquistoCliente.Add(KNotaAcquisto)

                                Next
                            End If
                        End If
                End Select

                ' Collego le note nuovamente create
                If Not ModificaListaFattureCollegate(DBData, DBDataTran, Premio.Chiave, String.Join(",", KFattureAcquistoCliente.ToArray), Modalita.Includi, FunzioniAnagrafiche.TipoCausale.Vendita) Then
                    Throw New Exception("er_ModificaListaFattureCollegate_" & Premio.Chiave)
                End If

                ' Confermo il premio facendolo passare in stato confermato
                If Not CambiaStatoPremio(DBData, DBDataTran, Premio.Chiave, StatoPremio.Confermato) Then
                    Throw New Exception("er_CambiaStatoPremio_" & Premio.Chiave)
                End If

            End If

            DBLoc.Close()
            Return True

        Catch ex As Exception
            ' Errore
            If TranCanc IsNot Nothing Then
                TranCanc.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' In caso di eccezzione, se la connessione risulta aperta la chiudo
            If DBCanc.State <> 0 Then DBCanc.Close()
            If DBLoc.State <> 0 Then DBLoc.Close()
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione serve per cambiare lo stato del premio
    ''' </summary>
    ''' <param name="KPremio"></param>
    ''' <param name="StatoPremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CambiaStatoPremio(ByVal KPremio As Integer, ByVal StatoPremio As FunzioniPremi.StatoPremio) As Boolean
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The result of the inner call is passed back, so False here can mean either a
            ' connection failure or a failed update.
            Dim Risultato As Boolean = CambiaStatoPremio(DBData, KPremio, StatoPremio)
            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' In caso di eccezzione, se la connessione risulta aperta la chiudo
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione serve per cambiare lo stato di un premio
    ''' </summary>
    Public Function CambiaStatoPremio(ByRef DBData As Odbc.OdbcConnection, ByVal KPremio As Integer, ByVal StatoPremio As FunzioniPremi.StatoPremio) As Boolean
        Try
            Return CambiaStatoPremio(DBData, Nothing, KPremio, StatoPremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione serve per cambiare lo stato di un premio
    ''' </summary>
    Public Function CambiaStatoPremio(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KPremio As Integer, ByVal StatoPremio As FunzioniPremi.StatoPremio) As Boolean
        Try
            ' Recupero il premio
            Dim Premio As Premio = RecuperaPremio(DBData, DBDataTran, KPremio)
            ' A key of zero or below means the rebate was not found, and nothing is written.
            If Premio.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaPremio_" & KPremio)
            End If

            ' The rebate is read back and rewritten with all its current values, with only the
            ' state replaced. Every field ModificaPremio takes is therefore written again.
            If Not ModificaPremio(DBData, DBDataTran, Premio.Chiave, Premio.Descrizione, Premio.Oggetto, Premio.ValiditaDa, Premio.ValiditaA, StatoPremio, Premio.TipoEntitaRif, Premio.EntitaRif, Premio.Tipologia, Premio.Imponibile) Then
                Throw New Exception("er_CambiaStatoPremio")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista delle note di accredito collegate al premio
    ''' </summary>
    Public Function RecuperaListaFattureFornitoreCollegate(kPremio As Integer) As HashSet(Of Integer)
        Dim DBD As New Odbc.OdbcConnection

        Try
            DBD.ConnectionString = Login.DBAziendaString
            DBD.Open()
            Dim result = RecuperaListaFattureFornitoreCollegate(DBD, kPremio)
            DBD.Close()

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing is returned on failure, which callers must tell apart from an empty set.
            Return Nothing
        Finally
            If DBD.State <> 0 Then DBD.Close()
        End Try
    End Function

#End Region 'End Public methods

End Class
