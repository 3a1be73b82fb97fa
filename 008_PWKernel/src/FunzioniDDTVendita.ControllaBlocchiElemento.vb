Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports PWKernel.FunzioniPegasoWeb
Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Gestione dei blocchi e messaggi conseguenti alle risorse interessate nella Fatturare DDT tipo consegne parziali.
    ''' </summary>
    ''' <param name="Azione">Può assumere i seguenti valori: inseriscirigaddtdaordine, modificariga, eliminarigaddt. Qualora si passa un altro valore la funzione non esegue nessun controllo</param>
    ''' <param name="ChiaveDDT">Se l'azione è inseriscirigaddtdaordine in tale parametro dovrà essere inserita la chiave della testata DDT che lo contiene. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="ChiaveRigaDDT">Se l'azione è modificariga o eliminarigaddt in tale parametro dovrà essere inserita la chiave della riga DDT che viene modificata o eliminata. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="ChiaveRigaOrdine">Se l'azione è inseriscirigaddtdaordine in tale parametro dovrà essere inserita la chiave della riga Ordine che viene generata nel DDT che viene associato. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="Quantita">Se l'azione è inseriscirigaddtdaordine o modificariga in tale parametro dovrà essere inserita la quantità che viene inserita o modificata nel DDT relativamente alla riga Ordine specificata. In qualsiasi altro caso il parametro non ha significato</param>
    Public Function ControllaBlocchiRigheOrdiniConsegneParziali(ByVal Azione As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, _
                                                                  ByVal ChiaveRigaOrdine As Integer, ByVal Quantita As Decimal) As Hashtable

        Dim DBData As New OdbcConnection
        Dim Risultato As New Hashtable

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing

            ' The overload called here catches its own exceptions and returns the error table.
            ' Only a failure while opening the connection reaches the catch below.
            Risultato = ControllaBlocchiRigheOrdiniConsegneParziali(DBData, DBDataTran, Azione, ChiaveDDT, ChiaveRigaDDT, ChiaveRigaOrdine, Quantita)

            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' When the connection cannot be opened, the result holds only Nessuno, with an
            ' ArrayList holding a single "er_controllablocchi" entry.
            Risultato = New Hashtable
            Dim Risultato_Singolo As New TelnoVan.TelnoVan.ResultBlk
            Risultato_Singolo.Messaggi = "er_controllablocchi"
            Dim ListaMessaggi As New ArrayList
            ListaMessaggi.Add(Risultato_Singolo)
            Risultato.Add(TipoBloccoMov.Nessuno, ListaMessaggi)
            Return Risultato
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Gestione dei blocchi e messaggi conseguenti alle risorse interessate nella Fatturare DDT tipo consegne parziali.
    ''' </summary>
    ''' <param name="DBData">Oggetto connesso al database</param>
    ''' <param name="Azione">Può assumere i seguenti valori: inseriscirigaddtdaordine, modificariga, eliminarigaddt. Qualora si passa un altro valore la funzione non esegue nessun controllo</param>
    ''' <param name="ChiaveDDT">Se l'azione è inseriscirigaddtdaordine in tale parametro dovrà essere inserita la chiave della testata DDT che lo contiene. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="ChiaveRigaDDT">Se l'azione è modificariga o eliminarigaddt in tale parametro dovrà essere inserita la chiave della riga DDT che viene modificata o eliminata. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="ChiaveRigaOrdine">Se l'azione è inseriscirigaddtdaordine in tale parametro dovrà essere inserita la chiave della riga Ordine che viene generata nel DDT che viene associato. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="Quantita">Se l'azione è inseriscirigaddtdaordine o modificariga in tale parametro dovrà essere inserita la quantità che viene inserita o modificata nel DDT relativamente alla riga Ordine specificata. In qualsiasi altro caso il parametro non ha significato</param>
    Public Function ControllaBlocchiRigheOrdiniConsegneParziali(ByRef DBData As OdbcConnection, ByVal Azione As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Quantita As Decimal) As Hashtable
        Dim Risultato As New Hashtable

        Try
            ' Commands run with no transaction. If DBData already has a local transaction open,
            ' use the overload that takes it.
            Risultato = ControllaBlocchiRigheOrdiniConsegneParziali(DBData, Nothing, Azione, ChiaveDDT, ChiaveRigaDDT, ChiaveRigaOrdine, Quantita)
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Risultato
        End Try
    End Function

    ''' <summary>
    ''' Gestione dei blocchi e messaggi conseguenti alle risorse interessate nella Fatturare DDT tipo consegne parziali.
    ''' </summary>
    ''' <param name="DBData">Oggetto connesso al database</param>
    ''' <param name="DBDataTran">Oggetto transazione già aperto</param>
    ''' <param name="Azione">Può assumere i seguenti valori: inseriscirigaddtdaordine, modificariga, eliminarigaddt. Qualora si passa un altro valore la funzione non esegue nessun controllo</param>
    ''' <param name="ChiaveDDT">Se l'azione è inseriscirigaddtdaordine in tale parametro dovrà essere inserita la chiave della testata DDT che lo contiene. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="ChiaveRigaDDT">Se l'azione è modificariga o eliminarigaddt in tale parametro dovrà essere inserita la chiave della riga DDT che viene modificata o eliminata. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="ChiaveRigaOrdine">Se l'azione è inseriscirigaddtdaordine in tale parametro dovrà essere inserita la chiave della riga Ordine che viene generata nel DDT che viene associato. In qualsiasi altro caso il parametro non ha significato</param>
    ''' <param name="Quantita">Se l'azione è inseriscirigaddtdaordine o modificariga in tale parametro dovrà essere inserita la quantità che viene inserita o modificata nel DDT relativamente alla riga Ordine specificata. In qualsiasi altro caso il parametro non ha significato</param>
    Public Function ControllaBlocchiRigheOrdiniConsegneParziali(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Azione As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Quantita As Decimal) As Hashtable
        Dim Risultato As New Hashtable

        Try
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)

            ' The keys are boxed TipoBloccoMov values, so lookups must use the enum and not its
            ' Integer value, or they miss.
            Risultato.Add(TipoBloccoMov.Utente, New Hashtable)
            Risultato.Add(TipoBloccoMov.BloccoAutomatico, New Hashtable)
            Risultato.Add(TipoBloccoMov.BloccoManuale, New Hashtable)
            Risultato.Add(TipoBloccoMov.Nessuno, New Hashtable)

            ' Azione must match one of the three strings. Any other value returns the four empty
            ' tables without running a check.
            Select Case Azione
                Case "inseriscirigaddtdaordine"
                    If Risultato(TipoBloccoMov.BloccoManuale).Count = 0 AndAlso Risultato(TipoBloccoMov.Nessuno).Count = 0 Then
                        ControllaBlocchi_ConsegneParziali_Inserisci(DBData, DBDataTran, Risultato, ChiaveDDT, ChiaveRigaOrdine, Quantita)
                    End If
                Case "modificariga"
                    If Risultato(TipoBloccoMov.BloccoManuale).Count = 0 AndAlso Risultato(TipoBloccoMov.Nessuno).Count = 0 Then
                        ControllaBlocchi_ConsegneParziali_Modifica(DBData, DBDataTran, Risultato, ChiaveDDT, ChiaveRigaDDT, Quantita)
                    End If
                Case "eliminarigaddt"
                    If Risultato(TipoBloccoMov.BloccoManuale).Count = 0 AndAlso Risultato(TipoBloccoMov.Nessuno).Count = 0 Then
                        ControllaBlocchi_ConsegneParziali_Elimina(DBData, DBDataTran, Risultato, ChiaveDDT, ChiaveRigaDDT)
                    End If
            End Select

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the four tables are discarded. Callers then find only Nessuno, holding an
            ' ArrayList with a single "er_controllablocchi" entry, and reading any other type key
            ' returns Nothing.
            Risultato = New Hashtable
            Dim Risultato_Singolo As New TelnoVan.TelnoVan.ResultBlk
            Risultato_Singolo.Messaggi = "er_controllablocchi"
            Dim ListaMessaggi As New ArrayList
            ListaMessaggi.Add(Risultato_Singolo)
            Risultato.Add(TipoBloccoMov.Nessuno, ListaMessaggi)
            Return Risultato

        End Try
    End Function


    ''' <summary>
    ''' Funzione che effettua il controllo dei blocchi per l'elemento passato
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione già aperta</param>
    ''' <param name="HashControlli">Hashtable contenente, per ogni tipo di blocco, la Hashtable dei blocchi rilevati</param>
    ''' <param name="FunzioneDaControllare">Funzione da controllare</param>
    ''' <param name="PosizioneRighe">Indica da dove prendere l'elemento qualora si passino i dati riga. Può assumere il valore Transito o Testata</param>
    ''' <param name="Elemento">Elemento di riferimento. Se si passa tale valore non devono essere passati gli altri parametri (ChiaveRiga o ChiaveTestata). Qualora sia passato si fa riferimento a questa key per i controlli</param>
    ''' <param name="ChiaveRiga">Chiave della riga di cui viene recuperato l'elemento per effettuare i controlli
    ''' Deve essere passato se non viene passato Elemento o ChiaveTestata</param>
    ''' <param name="ChiaveTestata">Chiave della testata di cui viene recuperato l'elemento per effettuare i controlli 
    ''' Deve essere passato se non viene passato Elemento o ChiaveRiga</param>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection, _
                                         ByRef DBDataTran As OdbcTransaction, _
                                         ByRef HashControlli As Hashtable, _
                                         ByVal FunzioneDaControllare As BloccoMov_Funzione, _
                                         ByVal PosizioneRighe As PosizioneRiga, _
                                         ByVal Elemento As String, _
                                         Optional ByVal ChiaveRiga As Integer = 0, _
                                         Optional ByVal ChiaveTestata As Integer = 0)
        Try
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniElement As New FunzioniElementi(Login)
            Dim HashCliente As Hashtable = HashControlli(TipoBloccoMov.Utente)
            Dim HashBloccoManuale As Hashtable = HashControlli(TipoBloccoMov.BloccoManuale)
            Dim HashBloccoAutomatico As Hashtable = HashControlli(TipoBloccoMov.BloccoAutomatico)

            Dim DatiDaControllare As New TelnoVan.TelnoVan.ResultBlk

            'prima cosa, propaedeutica al controllo è determinare l'elemento di riferimeno per il controllo

            'se è stato passato un elemento specifico l'elemento è quello
            If Elemento <> "" Then
                ' Precedence is Elemento first, then ChiaveRiga, then ChiaveTestata. A non-empty
                ' Elemento makes both keys irrelevant.
                DatiDaControllare.Parametri = Elemento
                If (Trim(Elemento) <> "") Then
                    ' Parametri2 is only the display text " - " followed by the company name. It
                    ' is filled only for a code that is non-blank after trimming.
                    DatiDaControllare.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", _
                                                                                Trim(Elemento), "CODICE", _
                                                                                "RAGIONE", True, Nothing, "")
                End If
            Else
                'qualora sia stata passato riga o testata si recupera l'elemento associato
                If ChiaveRiga > 0 Then
                    ' With ChiaveRiga set, PosizioneRighe chooses between the in-transit row and
                    ' the saved row. Any other position leaves the element empty and skips every
                    ' check.
                    If PosizioneRighe = PosizioneRiga.Transito Then
                        Dim RigaDDTVendita_InTransito As RigaDDTInTransito = Me.RecuperaRigaDDTVendita_InTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        ' A missing row (Chiave 0 or less) aborts the whole check, and the result
                        ' becomes er_controllablocchi.
                        If RigaDDTVendita_InTransito.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaDDTVendita_InTransito_" & ChiaveRiga)
                        End If

                        ' Only customer-type rows yield an element. Other row types leave
                        ' Parametri empty, and the method returns with no check and no error.
                        If RigaDDTVendita_InTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Cliente Then
                            DatiDaControllare.Parametri = RigaDDTVendita_InTransito.CodiceIntestatario
                            If (Trim(RigaDDTVendita_InTransito.CodiceIntestatario) <> "") Then
                                DatiDaControllare.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", _
                                                                                            Trim(RigaDDTVendita_InTransito.CodiceIntestatario), "CODICE", _
                                                                                            "RAGIONE", True, Nothing, "")
                            End If
                        End If

                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        Dim RigaDDTVendita As RigaDDT = Me.RecuperaRigaDDTVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        If RigaDDTVendita.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRiga)
                        End If

                        If RigaDDTVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Cliente Then
                            DatiDaControllare.Parametri = RigaDDTVendita.CodiceIntestatario
                            If (Trim(RigaDDTVendita.CodiceIntestatario) <> "") Then
                                DatiDaControllare.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", _
                                                                                            Trim(RigaDDTVendita.CodiceIntestatario), "CODICE", _
                                                                                            "RAGIONE", True, Nothing, "")
                            End If
                        End If
                    End If
                ElseIf ChiaveTestata > 0 Then
                    Dim Testata As TestataDDTVendita = Me.RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveTestata)

                    If Testata.Chiave <= 0 Then
                        Throw New Exception("Er_RecuperaTestataDDTVendita_" & ChiaveTestata)
                    End If

                    ' For a header, the element is IntestatarioOriginale.
                    DatiDaControllare.Parametri = Testata.IntestatarioOriginale
                    If (Trim(Testata.IntestatarioOriginale) <> "") Then
                        DatiDaControllare.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", _
                                                                                    Trim(Testata.IntestatarioOriginale), "CODICE", _
                                                                                    "RAGIONE", True, Nothing, "")
                    End If
                End If
            End If
            'da qui in avanti, su DatiDaControllare c'è infatti l'elemento da controllare.

            'se c'è un elemento specificato effettua la prima coppia controlli, che riguarda l'elemento in oggetto
            If DatiDaControllare.Parametri <> "" Then
                ' Each element is checked once per result set. If its "EL_" key is already in any
                ' of the three tables, the earlier outcome stands.
                If Not HashCliente.ContainsKey("EL_" & DatiDaControllare.Parametri) AndAlso Not HashBloccoAutomatico.ContainsKey("EL_" & DatiDaControllare.Parametri) AndAlso Not HashBloccoManuale.ContainsKey("EL_" & DatiDaControllare.Parametri) Then
                    DatiDaControllare.Nota = ""
                    DatiDaControllare.Messaggi = FunzionePegasoWeb.ControllaBloccoMov(DBData, DBDataTran, BloccoMov_Soggetto.Elemento, FunzioneDaControllare, _
                                                                                      DatiDaControllare.Parametri, _
                                                                                      DatiDaControllare.Nota)

                    ' Messaggi is classified by substring: "be_" anywhere goes to BloccoManuale,
                    ' otherwise "ba_" goes to BloccoAutomatico. Everything else, including an
                    ' empty message, goes to the Utente table.
                    If DatiDaControllare.Messaggi.Contains("be_") Then
                        HashBloccoManuale.Add("EL_" & DatiDaControllare.Parametri, DatiDaControllare.Clone)
                    ElseIf DatiDaControllare.Messaggi.Contains("ba_") Then
                        HashBloccoAutomatico.Add("EL_" & DatiDaControllare.Parametri, DatiDaControllare.Clone)
                    Else
                        HashCliente.Add("EL_" & DatiDaControllare.Parametri, DatiDaControllare.Clone)
                    End If
                End If
            End If

            'rilancio i controlli se passo anche ClienteFatturazione, che può essere specificato, come può essere associato nell'elemento non specificato
            HashControlli(TipoBloccoMov.Utente) = HashCliente
            HashControlli(TipoBloccoMov.BloccoAutomatico) = HashBloccoAutomatico
            HashControlli(TipoBloccoMov.BloccoManuale) = HashBloccoManuale

            'verifica che vi siano i presupposti per proseguire con gli ulteriori controlli
            If DatiDaControllare.Parametri <> "" Then
                Dim RecuperoAnagraficaElemento As FunzioniElementi.AnagraficaElementi = FunzioniElement.PrelevaAnagraficaElementi(DBData, DBDataTran, Trim(DatiDaControllare.Parametri), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                ' An element code with no master record aborts the check and the result becomes
                ' er_controllablocchi.
                If Trim(RecuperoAnagraficaElemento.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(DatiDaControllare.Parametri))
                End If

                'qual'ora su Elemento sia associato a sua volta un clientefatturazione differente
                If Trim(RecuperoAnagraficaElemento.ClienteFatturazione) <> "" AndAlso Trim(RecuperoAnagraficaElemento.Codice) <> Trim(RecuperoAnagraficaElemento.ClienteFatturazione) Then
                    Call ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioneDaControllare, _
                                                   PosizioneRighe, Trim(RecuperoAnagraficaElemento.ClienteFatturazione), _
                                                   ChiaveRiga, ChiaveTestata)

                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' HashControlli is ByRef, so the caller's table is replaced. After an error it holds
            ' only the Nessuno key, and its value is an ArrayList with one ResultBlk, not a
            ' Hashtable. The Utente, BloccoAutomatico and BloccoManuale keys are gone.
            HashControlli = New Hashtable
            Dim Risultato_Singolo As New TelnoVan.TelnoVan.ResultBlk
            Risultato_Singolo.Messaggi = "er_controllablocchi"
            Dim ListaMessaggi As New ArrayList
            ListaMessaggi.Add(Risultato_Singolo)
            HashControlli.Add(TipoBloccoMov.Nessuno, ListaMessaggi)
        End Try
    End Sub

    Public Sub ControllaBlocchi_ElementoFidoTR(ByRef DBData As OdbcConnection, _
                                               ByRef DBDataTran As OdbcTransaction, _
                                               ByRef HashControlli As Hashtable, _
                                               ByVal FunzioneDaControllare As BloccoMov_Funzione, _
                                               ByVal PosizioneRighe As PosizioneRiga, _
                                               ByVal Elemento As String, _
                                               ByVal ChiaveRiga As Integer, _
                                               ByVal ChiaveTestata As Integer, _
                                               ByVal ValoreDaAggiungere As Decimal, _
                                               ByVal ControllaSempre As Boolean)
        Try
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniElement As New FunzioniElementi(Login)
            Dim HashCliente As Hashtable = HashControlli(TipoBloccoMov.Utente)
            Dim HashBloccoManuale As Hashtable = HashControlli(TipoBloccoMov.BloccoManuale)
            Dim HashBloccoAutomatico As Hashtable = HashControlli(TipoBloccoMov.BloccoAutomatico)

            ' By default only increases are checked. A zero or negative change (for example a
            ' reduced or deleted quantity) exits without looking at the limit, even if the open
            ' documents already exceed it, unless ControllaSempre is True.
            If ControllaSempre = False AndAlso ValoreDaAggiungere <= 0 Then
                Exit Sub
            End If

            Dim DatiDaControllare As New TelnoVan.TelnoVan.ResultBlk

            'prima cosa, propaedeutica al controllo è determinare l'elemento di riferimeno per il controllo

            'se è stato passato un elemento specifico l'elemento è quello
            If Elemento <> "" Then
                DatiDaControllare.Parametri = Elemento
            Else
                'qualora sia stata passato riga o testata si recupera l'elemento associato
                If ChiaveRiga > 0 Then
                    If PosizioneRighe = PosizioneRiga.Transito Then
                        Dim RigaDDTVendita_InTransito As RigaDDTInTransito = Me.RecuperaRigaDDTVendita_InTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        If RigaDDTVendita_InTransito.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaDDTVendita_InTransito_" & ChiaveRiga)
                        End If

                        ' Same selection as in ControllaBlocchi_Elemento, but no display name is
                        ' read here. Parametri2 is set later from the record that carries the
                        ' limit.
                        If RigaDDTVendita_InTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Cliente Then
                            DatiDaControllare.Parametri = RigaDDTVendita_InTransito.CodiceIntestatario
                        End If

                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        Dim RigaDDTVendita As RigaDDT = Me.RecuperaRigaDDTVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        If RigaDDTVendita.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRiga)
                        End If

                        If RigaDDTVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Cliente Then
                            DatiDaControllare.Parametri = RigaDDTVendita.CodiceIntestatario
                        End If
                    End If
                ElseIf ChiaveTestata > 0 Then
                    Dim Testata As TestataDDTVendita = Me.RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveTestata)

                    If Testata.Chiave <= 0 Then
                        Throw New Exception("Er_RecuperaTestataDDTVendita_" & ChiaveTestata)
                    End If

                    DatiDaControllare.Parametri = Testata.IntestatarioOriginale
                End If
            End If

            If DatiDaControllare.Parametri <> "" Then
                'se è impostato un elemento da controllare o se sono state passare delle chiavi valide, 
                'per l'elemento o il relativo cliente di fatturazione va effettuato il controllo del fido

                'verifica che vi siano i presupposti per proseguire con gli ulteriori controlli
                Dim RecuperoAnagraficaElemento As FunzioniElementi.AnagraficaElementi = FunzioniElement.PrelevaAnagraficaElementi(DBData, DBDataTran, _
                                                                                                                                   Trim(DatiDaControllare.Parametri), _
                                                                                                                                   FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, _
                                                                                                                                   False, True, False, False, False)
                If Trim(RecuperoAnagraficaElemento.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(DatiDaControllare.Parametri))
                End If

                'qual'ora su Elemento sia associato a sua volta un clientefatturazione differente
                If Trim(RecuperoAnagraficaElemento.ClienteFatturazione) <> "" Then
                    ' Only one level is followed here: the credit limit is read from the billing
                    ' customer and never from that customer's own billing customer.
                    If Trim(RecuperoAnagraficaElemento.Codice) <> Trim(RecuperoAnagraficaElemento.ClienteFatturazione) Then
                        Dim CodiceClienteFatturazione As String = Trim(RecuperoAnagraficaElemento.ClienteFatturazione)
                        RecuperoAnagraficaElemento = FunzioniElement.PrelevaAnagraficaElementi(DBData, DBDataTran, _
                                                                                               Trim(RecuperoAnagraficaElemento.ClienteFatturazione), _
                                                                                               FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, _
                                                                                               False, True, False, False, False)
                        If Trim(RecuperoAnagraficaElemento.Codice) = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceClienteFatturazione)
                        End If
                    End If
                End If

                ' A customer whose financial attributes have Codice 0 or less gets no credit check
                ' and no message.
                If RecuperoAnagraficaElemento.AttributiFinanziari.Codice > 0 Then
                    Dim BloccoDaControllare As TipoBloccoMov = FunzionePegasoWeb.RecuperaBlkDaControllareDaSoggettoFunzione(BloccoMov_Soggetto.Elemento, FunzioneDaControllare, _
                                                                                                                    RecuperoAnagraficaElemento.AttributiFinanziari)
                    ' No rule configured for this function is treated as an error, not as "no
                    ' block". The exception replaces the whole result with er_controllablocchi.
                    If BloccoDaControllare = TipoBloccoMov.Nessuno Then
                        Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Elemento_Funzione_" & CInt(FunzioneDaControllare) & "_CodEle_" & Trim(DatiDaControllare.Parametri))
                    End If

                    ' A ValFranchigia of zero means no limit is applied. NonControllare also skips
                    ' the check.
                    If RecuperoAnagraficaElemento.AttributiFinanziari.ValFranchigia = 0 OrElse BloccoDaControllare = TipoBloccoMov.NonControllare Then
                        Exit Sub
                    End If

                    With DatiDaControllare
                        ' From here Parametri holds the code of the record that carries the limit,
                        ' which is the billing customer when one differs. Element A billed to B is
                        ' stored under "FE_B", not "FE_A".
                        .Parametri = RecuperoAnagraficaElemento.Codice
                        .Parametri2 = " - " & (RecuperoAnagraficaElemento.RagioneSociale)
                    End With

                    Dim TipoBloccoDaValutare As TipoBloccoMov = TipoBloccoMov.Utente
                    Dim TipDocFido As String = FunzioniElement.CalcolaTipiDocFidoTempoReale(DBData, DBDataTran, FunzioneDaControllare, TipoBloccoDaValutare)
                    Dim valore As Decimal = Decimal.Zero


                    ' TipDocFido is concatenated into the statement, so it must already be a valid
                    ' SQL value list. An empty string gives "IN ()", which is invalid SQL, and the
                    ' failure ends in the catch as er_controllablocchi.
                    Dim ComandoAcquisizioneElementi As String = "SELECT SUM(VALORE) from vl_fidi_calc WHERE ELEMENTO=? AND TIPODOC IN (" & TipDocFido & ")"

                    Using OdbcCmd As New OdbcCommand(ComandoAcquisizioneElementi, DBData, DBDataTran)
                    ' OdbcCommand binds parameters by position to the "?" markers, so the name
                    ' "@ELEMENTO" has no effect. The order of AddWithValue calls must follow the
                    ' markers.
                    OdbcCmd.Parameters.AddWithValue("@ELEMENTO", Trim(RecuperoAnagraficaElemento.Codice))

                    Dim ris As Object = OdbcCmd.ExecuteScalar()
                    ' SUM over no matching rows returns NULL, so a customer with no open documents
                    ' starts from zero.
                    If ris IsNot DBNull.Value AndAlso ris IsNot Nothing Then
                        valore = Decimal.Parse(ris)
                    End If
                    End Using

                    ' ValoreDaAggiungere is the amount the current change adds to the customer's
                    ' exposure, on top of the documents already counted in vl_fidi_calc.
                    valore += ValoreDaAggiungere

                    ' The limit is exceeded only when the total is strictly greater than
                    ' ValFranchigia. With a limit of 10,000.00, open documents summing to 9,500
                    ' and 600 to add, the total is 10,100 and a block is recorded. Adding exactly
                    ' 500 gives 10,000, which records nothing.
                    If RecuperoAnagraficaElemento.AttributiFinanziari.ValFranchigia < valore Then
                        ' The first credit block found for a code wins. A later check in the same
                        ' run for the same code adds nothing, even with a higher total. "FE_" keys
                        ' are separate from "EL_" keys, so one customer can have both an element
                        ' block and a credit block.
                        If Not HashCliente.ContainsKey("FE_" & DatiDaControllare.Parametri) AndAlso Not HashBloccoAutomatico.ContainsKey("FE_" & DatiDaControllare.Parametri) AndAlso Not HashBloccoManuale.ContainsKey("FE_" & DatiDaControllare.Parametri) Then
                            With DatiDaControllare
                                ' ToString("N2") formats the limit with the current culture, two
                                ' decimals.
                                .Nota = "Val. Franchigia: " & RecuperoAnagraficaElemento.AttributiFinanziari.ValFranchigia.ToString("N2")

                                ' The table this block lands in depends on TipoBloccoDaValutare
                                ' after CalcolaTipiDocFidoTempoReale, not on BloccoDaControllare.
                                ' If it is still Utente, Messaggi is empty and the entry goes to
                                ' the Utente table.
                                If TipoBloccoDaValutare = TipoBloccoMov.BloccoAutomatico Then
                                    .Messaggi = "ba_fidotr"
                                ElseIf TipoBloccoDaValutare = TipoBloccoMov.BloccoManuale Then
                                    .Messaggi = "be_fidotr"
                                ElseIf TipoBloccoDaValutare = TipoBloccoMov.Utente Then
                                    .Messaggi = ""
                                End If
                            End With

                            If DatiDaControllare.Messaggi.Contains("be_") Then
                                HashBloccoManuale.Add("FE_" & DatiDaControllare.Parametri, DatiDaControllare.Clone)
                            ElseIf DatiDaControllare.Messaggi.Contains("ba_") Then
                                HashBloccoAutomatico.Add("FE_" & DatiDaControllare.Parametri, DatiDaControllare.Clone)
                            Else
                                HashCliente.Add("FE_" & DatiDaControllare.Parametri, DatiDaControllare.Clone)
                            End If
                        End If
                    End If
                End If
            End If

            HashControlli(TipoBloccoMov.Utente) = HashCliente
            HashControlli(TipoBloccoMov.BloccoAutomatico) = HashBloccoAutomatico
            HashControlli(TipoBloccoMov.BloccoManuale) = HashBloccoManuale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim Risultato_Singolo As New TelnoVan.TelnoVan.ResultBlk
            Risultato_Singolo.Messaggi = "er_controllablocchi"
            Dim ListaMessaggi As New ArrayList
            ListaMessaggi.Add(Risultato_Singolo)
            HashControlli.Add(TipoBloccoMov.Nessuno, ListaMessaggi)

        End Try
    End Sub

End Class
