' Pays or rejects bank advance/transfer records (AntBon), each given as a comma-separated key
' list, by working on the scadenziario rows tied to them inside a caller-supplied ODBC
' transaction. Paying loads each record and its bank, and then either settles its scadenza at once
' or groups it by currency and bank code so that one payment header covers the whole group.
' Rejecting marks the linked scadenza with PAGAMENTO='X', updates the invoice and adds an
' offsetting scadenziario row under the insolvency causale. Ledger registrations are written only
' when the MODCONTABILITA parameter maps to the PegasoWeb member. Every step throws an "er_..."
' exception, which is logged and turned into a False result.
Imports System.Data.Odbc
Imports System.Math
Imports System.Web
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniScadenziari

#Region "Anticipi-Bonifici"
    ''' <summary>
    ''' Paga gli AnticipoBonificoloo chiuso su altra transazione
    ''' </summary>
    ''' <param name="DBdata">Connessione al db per i dati</param>
    ''' <param name="DBdataTran">Transazione su database dati</param>
    ''' <param name="DBSys">Connessione al db di sistema</param>
    ''' <param name="DBDataRead">Connessione per le letture</param>
    ''' <param name="ChiaviAntBon">Stringa di chiavi di AntBon da pagare separate da virgola (es. "1,2,6")</param>
    ''' <param name="DataReg">Data di registrazione del pagamento</param>
    ''' <returns>True se tutto ok</returns>
    Public Function PagaAntBon(ByRef DBdata As OdbcConnection, _
                               ByRef DBdataTran As OdbcTransaction, _
                               ByRef DBSys As OdbcConnection, _
                               ByRef DBDataRead As OdbcConnection, _
                               ByVal ChiaviAntBon As String, _
                               ByVal DataReg As Integer) As Boolean

        ' Any failure below, including a non-numeric key, is logged and gives False; DBdataTran is
        ' neither committed nor rolled back here, so writes made before the failure stay in the
        ' open transaction.
        Try


            'variabili di utility per FunzioniContabilita
            Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzContab As New FunzioniContabilita(Login)
            ' Settings come from the "GestioneScadenziari" section; only MODCONTABILITA is read,
            ' and the resulting SWContab is only ever compared to the PegasoWeb member.
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari", "", True)

            ' A missing parameter or an unrecognised value leaves SWContab at Nessuno, which turns
            ' off every ledger write in this method.
            Dim SWContab As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
            If Parametri.ContainsKey("MODCONTABILITA") Then
                Select Case (Parametri.Item("MODCONTABILITA") & "").Trim()
                    Case "GALDANEX_IBMACG"
                        SWContab = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE"
                        SWContab = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE"
                        SWContab = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS"
                        SWContab = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO"
                        SWContab = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO"
                        SWContab = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB"
                        SWContab = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    Case "AS400_ACG"
                        SWContab = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                    Case Else
                        SWContab = FunzioniContabilita.SoftwareContabilita.Nessuno
                End Select
            End If

            ' Despite its name, this holds the exchange factor: 1 when the record's currency is
            ' the company currency, otherwise the value left by Utility.CambioValuta for DataReg.
            Dim ImportoAppUsato As Decimal = 0 'importo riga scadenza da incassare
            Dim KScritt As Integer = 0
            Dim AntBon As New AnticipoBonificoBanca
            Dim Scad As New Scadenza
            ' Cache of banks keyed by the trimmed CodBancaAzienda, so each bank is read from DBSys
            ' only once per call; the grouped phase also reads banks back from it.
            Dim HashBancheAz As New Hashtable
            Dim Bancaz As New FunzioniPegasoWeb.StrutturaBancaAzienda
            ' Groups records whose bank has RaggrAccAntBon set, keyed "currency;bank code" and
            ' holding an ArrayList of AnticipoBonificoBanca.
            Dim hashRagAB As New Hashtable
            Dim ScadSelezionate As ArrayList = Nothing

            ' "1,2,6" splits into three keys; an empty or non-numeric entry makes CInt throw, and
            ' the catch turns that into False.
            Dim TabChiaviScad As String() = ChiaviAntBon.Trim.ToString.Split(",")
            For J As Integer = 0 To TabChiaviScad.Length - 1 'identifico le righe selezionate del db di sistema della ditta
                Dim ChiaveAntBon As Integer = CInt(TabChiaviScad(J))
                AntBon = PrelevaAnticipoBonificoBanca(DBdata, DBdataTran, ChiaveAntBon) 'carico l'AntBon

                ' A key of zero or less means the record was not found.
                If Not AntBon.Chiave > 0 Then Throw New Exception("er_PrelevaAnticipoBonificoBanca_" & ChiaveAntBon)

                If Not HashBancheAz.ContainsKey(AntBon.CodBancaAzienda.Trim) Then
                    Bancaz = FunzPegasoWeb.RecuperaBancaAzienda(DBSys, AntBon.CodBancaAzienda.Trim, True)
                    ' An empty CodiceBanca means the bank lookup failed, so processing stops
                    ' before the bank is cached.
                    If Bancaz.CodiceBanca.Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & AntBon.CodBancaAzienda.Trim)
                    HashBancheAz.Add(AntBon.CodBancaAzienda.Trim, Bancaz)
                Else
                    Bancaz = HashBancheAz.Item(AntBon.CodBancaAzienda.Trim)
                End If

                ' Banks with RaggrAccAntBon set are only collected here and paid in the grouped
                ' phase after the loop; the others are paid immediately.
                If Bancaz.RaggrAccAntBon Then
                    If Not hashRagAB.ContainsKey(AntBon.Valuta.Trim & ";" & Bancaz.CodiceBanca.Trim) Then
                        Dim ArrAB As New ArrayList
                        ArrAB.Add(AntBon)
                        hashRagAB.Add(AntBon.Valuta.Trim & ";" & Bancaz.CodiceBanca.Trim, ArrAB)
                    Else
                        hashRagAB.Item(AntBon.Valuta.Trim & ";" & Bancaz.CodiceBanca.Trim).add(AntBon)
                    End If
                Else
                    ' A one-item list gives PegasoWeb_InserisciRegPagAntBon the same input shape
                    ' as in the grouped path.
                    ScadSelezionate = New ArrayList
                    ScadSelezionate.Add(AntBon)

                    'update scadenza selezionata
                    Scad = PrelevaScadenzaDaKAntBon(DBdata, DBdataTran, AntBon.Chiave) 'carico la scadenza della contabilità con il bonifico
                    If Scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenzaDaKAntBon_" & AntBon.Chiave)

                    ' Both values are reset because they are reused across iterations and KScritt
                    ' is read after PagaScadenza.
                    KScritt = 0
                    ImportoAppUsato = 0
                    'Ricavo il cambio specifico inerente data registrazione e valuta
                    If AntBon.Valuta.Trim <> Login.ValutaAzienda.Trim Then
                        Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, AntBon.Valuta.Trim, DataReg, 1, ImportoAppUsato)
                    Else
                        ImportoAppUsato = 1
                    End If

                    ' Pays the scadenza with today's date as a yyyyMMdd integer and DataReg as the
                    ' registration date, against the scadenza's own BancaAppoggio.
                    If Not PagaScadenza(DBdata, DBdataTran, DBDataRead, Scad.Chiave, True, 0, KScritt, CInt(Date.Now.ToString("yyyyMMdd")), DataReg, Scad.BancaAppoggio, ImportoAppUsato, False, "") Then
                        Throw New Exception("er_pagaScadenza_" & Scad.Chiave)
                    End If

                    ' Ledger rows are written only when the payment produced a positive KScritt.
                    If KScritt > 0 Then 'inserisco le scritture su contabilità
                        'ESEGUO PER SOLI MODULI CHE HANNO TABELLE di MASTRINO ApertuteChiusureFatture COME PEGASOWEB, ANCHE SE LA REG é GENERATA DA SCADENZARIO ESTERNO
                        If SWContab = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                            ' Skipped only when the whole amount was advanced (PercAnt 100) to the
                            ' bank's own ContoCoge, which leaves nothing to post.
                            If AntBon.PercAnt <> 100 OrElse (AntBon.PercAnt = 100 AndAlso Bancaz.ContoCoge.Trim <> AntBon.ContoAnt.Trim) Then
                                Dim ImpApertura As Decimal = Round(Scad.Importo, 2, MidpointRounding.AwayFromZero)
                                ' When the advance sits on the bank's own account, the advanced
                                ' part is subtracted: scadenza 1000.005 rounds to 1000.01, minus
                                ' an advance of 800 gives 200.01.
                                If AntBon.ContoAnt.Trim = Bancaz.ContoCoge.Trim Then ImpApertura = ImpApertura - Round(AntBon.Importo, 2, MidpointRounding.AwayFromZero)
                                If Not FunzContab.PegasoWeb_InserisciRegPagAntBon(DBSys, DBdata, DBdataTran, DBDataRead, DataReg, KScritt, ScadSelezionate, Bancaz, AntBon.Valuta, ImportoAppUsato, ImpApertura) Then
                                    Throw New Exception("er_PegasoWeb_InserisciRegPagAntBon_" & AntBon.Chiave)
                                End If
                            End If
                        End If
                    End If

                    ' The record is marked Pagato even when no ledger rows were written for it.
                    If Not ImpostaStatoAntBon(DBdata, DBdataTran, AntBon.Chiave, FunzioniScadenziari.StatoAntBon.Pagato) Then
                        Throw New Exception("er_ImpostaStatoAntBon_" & AntBon.Chiave)
                    End If
                End If
            Next

            ' Second phase: one payment header and one ledger registration per currency/bank
            ' group.
            If hashRagAB IsNot Nothing AndAlso hashRagAB.Count > 0 Then
                Dim TotImpSenzaRagAntBon As Decimal = 0
                Dim ValutaRagAB, KeyBancaAz, RifBonifAccRagAB As String
                ValutaRagAB = ""
                KeyBancaAz = ""
                RifBonifAccRagAB = ""
                Dim TabScadSelezionate As New ArrayList
                For Each elem As DictionaryEntry In hashRagAB
                    ScadSelezionate = New ArrayList
                    TabScadSelezionate = New ArrayList
                    TotImpSenzaRagAntBon = 0
                    RifBonifAccRagAB = ""

                    ' A key such as "USD;0001" gives ValutaRagAB "USD" and KeyBancaAz "0001".
                    ValutaRagAB = (elem.Key & "").Trim.ToString.Split(";")(0)
                    KeyBancaAz = (elem.Key & "").Trim.ToString.Split(";")(1)

                    ' The exchange factor is worked out once per group, because all members share
                    ' a currency.
                    If ValutaRagAB.Trim <> Login.ValutaAzienda.Trim Then
                        Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, ValutaRagAB.Trim, DataReg, 1, ImportoAppUsato)
                    Else
                        ImportoAppUsato = 1
                    End If
                    'carico la banca
                    Bancaz = HashBancheAz.Item(KeyBancaAz.Trim)
                    'Creo il raggruppamento AB ai fini contabili e nello scadenziario cliente
                    For Each CurAntBon As AnticipoBonificoBanca In elem.Value
                        'update scadenza selezionata
                        Scad = PrelevaScadenzaDaKAntBon(DBdata, DBdataTran, CurAntBon.Chiave) 'carico la scadenza della contabilità con il bonifico
                        If Scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenzaDaKAntBon_" & CurAntBon.Chiave)
                        ' Every scadenza of the group is kept for payment, while ScadSelezionate
                        ' below keeps only the records that need ledger posting.
                        TabScadSelezionate.Add(Scad)
                        'Mi sommo il q.te
                        If CurAntBon.PercAnt <> 100 OrElse (CurAntBon.PercAnt = 100 AndAlso Bancaz.ContoCoge.Trim <> CurAntBon.ContoAnt.Trim) Then
                            TotImpSenzaRagAntBon += Scad.Importo
                            If CurAntBon.ContoAnt.Trim = Bancaz.ContoCoge.Trim Then
                                TotImpSenzaRagAntBon -= Round(CurAntBon.Importo, 2, MidpointRounding.AwayFromZero)
                            End If
                            ' Builds the invoice-number reference used in the header description,
                            ' e.g. "F1,F2,".
                            RifBonifAccRagAB += Scad.NumeroFattura.Trim & ","
                            ScadSelezionate.Add(CurAntBon)
                        End If
                    Next

                    ' Drops the trailing comma: "F1,F2," becomes "F1,F2".
                    If RifBonifAccRagAB.Trim.EndsWith(",") Then RifBonifAccRagAB = RifBonifAccRagAB.Trim.TrimEnd(",")

                    ' One header per group, carrying the filtered total and the group's bank; its
                    ' key is passed to every PagaScadenza call below, so all the group's scadenze
                    ' hang on it.
                    KScritt = InserisciTestataPagamento(DBdata, DBdataTran, CInt(Date.Now.ToString("yyyyMMdd")), DataReg, _
                                            "Accr. AntBon", "", _
                                            ValutaRagAB, TotImpSenzaRagAntBon, KeyBancaAz, _
                                            " Accr. AntBon " & RifBonifAccRagAB, 0, "", False, 0, "B", StatoInvioContabilita.NonInviato, TipoScadenziario.Cliente, 0, ImportoAppUsato)

                    ' A non-positive key means the header was not created; the whole group key is
                    ' put in the error text.
                    If Not KScritt > 0 Then Throw New Exception("er_InserisciTestataPagamentoAccreditoAntBon_" & elem.Key)

                    'Sulla testata creo l'incasso sul conto di sistema
                    For Each Scadenza As Scadenza In TabScadSelezionate 'identifico le righe selezionate del db di sistema della ditta
                        ' Pays each scadenza against the shared header and the group's bank code
                        ' rather than the scadenza's own BancaAppoggio.
                        If Not PagaScadenza(DBdata, DBdataTran, DBDataRead, Scadenza.Chiave, True, 0, KScritt, CInt(Date.Now.ToString("yyyyMMdd")), DataReg, KeyBancaAz, ImportoAppUsato, False, "") Then
                            Throw New Exception("er_pagaScadenza_" & Scadenza.Chiave)
                        End If
                    Next

                    ' The registration is posted only if at least one record passed the filter;
                    ' otherwise only the header and the payments exist.
                    If KScritt > 0 AndAlso SWContab = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                        'contabilizzazione delle scadenze su PW
                        If ScadSelezionate.Count > 0 Then
                            If Not FunzContab.PegasoWeb_InserisciRegPagAntBon(DBSys, DBdata, DBdataTran, DBDataRead, DataReg, KScritt, ScadSelezionate, _
                                                                              Bancaz, ValutaRagAB, ImportoAppUsato, TotImpSenzaRagAntBon) Then
                                Throw New Exception("er_PegasoWeb_InserisciRegPagAntBon_" & elem.Key)
                            End If
                        End If
                    End If

                    'imposto lo stato della fattura a chiusa  
                    For Each CurAntBon As AnticipoBonificoBanca In elem.Value
                        If Not ImpostaStatoAntBon(DBdata, DBdataTran, CurAntBon.Chiave, FunzioniScadenziari.StatoAntBon.Pagato) Then
                            Throw New Exception("er_ImpostaStatoAntBon_" & CurAntBon.Chiave)
                        End If
                    Next
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Respinge l'AnticipoBonificoloo
    ''' </summary>
    ''' <param name="ChiaviAntBon">Stringa di chiavi di AntBon da respingere separate da virgola (es. "1,2,6")</param>
    Public Function RespingiAntBon(ByVal ChiaviAntBon As String, ByVal DataReg As Integer) As Boolean
        ' Standalone overload: it owns its connections and its transaction, commits on success and
        ' rolls back on any failure.
        Dim DBData As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Dim DBAziArcSys As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'descrittore connessione al db di Sistema
            DBSys.ConnectionString = Login.DBAziendaString
            DBSys.Open()
            DBData.ConnectionString = Login.DBString
            DBData.Open()
            DBAziArcSys.ConnectionString = Login.DBAziendaString
            DBAziArcSys.Open()
            'transazione per update scadenza appena inserita
            DBDataTran = DBAziArcSys.BeginTransaction

            ' The inner overload logs its own error and returns False, and this throw sends
            ' control to the rollback.
            If Not RespingiAntBon(DBAziArcSys, DBDataTran, DBData, DBSys, ChiaviAntBon, DataReg) Then Throw New Exception("er_RespingiAntBon_" & ChiaviAntBon)

            DBDataTran.Commit()
            DBAziArcSys.Close()
            DBSys.Close()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is Nothing only if opening a connection failed before BeginTransaction.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback() 'annullo
            Return False
        Finally
            ' Closes whatever the success path did not close, e.g. after an exception.
            If Not DBData.State = System.Data.ConnectionState.Closed Then DBData.Close()
            If Not DBAziArcSys.State = System.Data.ConnectionState.Closed Then DBAziArcSys.Close()
            If Not DBSys.State = System.Data.ConnectionState.Closed Then DBSys.Close()
            If Not DBData.State = System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Rejects each record in the key list inside the given transaction; like PagaAntBon, it only
    ''' logs and returns False on failure and never commits or rolls back.
    ''' </summary>
    Public Function RespingiAntBon(ByRef DBdata As OdbcConnection, _
                                   ByRef DBdataTran As OdbcTransaction, _
                                   ByRef DBSys As OdbcConnection, _
                                   ByRef DBDataRead As OdbcConnection, _
                                   ByVal ChiaviAntBon As String, _
                                   ByVal DataReg As Integer) As Boolean

        Try


            'variabili di utility per FunzioniContabilita
            Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzContab As New FunzioniContabilita(Login)
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari", "", True)

            Dim SWContab As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
            If Parametri.ContainsKey("MODCONTABILITA") Then
                Select Case (Parametri.Item("MODCONTABILITA") & "").Trim()
                    Case "GALDANEX_IBMACG"
                        SWContab = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE"
                        SWContab = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE"
                        SWContab = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS"
                        SWContab = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO"
                        SWContab = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO"
                        SWContab = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB"
                        SWContab = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    Case "AS400_ACG"
                        SWContab = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                    Case Else
                        SWContab = FunzioniContabilita.SoftwareContabilita.Nessuno
                End Select
            End If

            'Valori di default che potranno essere personlizz. da ini
            'La causale delle fatture insolute
            Dim CausaleInsolutoScadenza As String = FunzPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CAUSALEINSOLUTI") 'paragonare ad altre contabil.
            ' An empty configured value falls back to "INS", which is then used both for the new
            ' scadenziario row and for the ledger registration.
            If CausaleInsolutoScadenza.Trim = "" Then CausaleInsolutoScadenza = "INS" 'in PegasoWeb c'è la tabella Causali 
            'variabili programma
            Dim ImportoAppUsato As Decimal = 0 'importo riga scadenza da incassare
            Dim KScritt As Integer = 0
            Dim AntBon As New AnticipoBonificoBanca
            Dim Scad As New Scadenza

            Dim HashBancheAz As New Hashtable
            Dim Bancaz As New FunzioniPegasoWeb.StrutturaBancaAzienda

            Dim Stringa As String = ""
            Dim Comando As OdbcCommand = Nothing
            Dim RigaScad As String = ""
            ' Key of the offsetting scadenziario row created for the current record; it is later
            ' linked to the ledger registration.
            Dim k_rigascadOK As Integer = 0

            ' Same key parsing as PagaAntBon: "1,2,6" gives three records, and a bad entry throws
            ' and gives False.
            Dim TabChiaviScad As String() = ChiaviAntBon.Trim.ToString.Split(",")
            For J As Integer = 0 To TabChiaviScad.Length - 1 'identifico le righe selezionate del db di sistema della ditta
                Dim ChiaveAntBon As Integer = CInt(TabChiaviScad(J))
                ' Reset for each record so that no value from the previous iteration carries over.
                KScritt = 0
                ImportoAppUsato = 0
                AntBon = PrelevaAnticipoBonificoBanca(DBdata, DBdataTran, ChiaveAntBon) 'carico l'AntBon

                If Not AntBon.Chiave > 0 Then Throw New Exception("er_PrelevaAnticipoBonificoBanca_" & ChiaveAntBon)

                Scad = PrelevaScadenzaDaKAntBon(DBdata, DBdataTran, AntBon.Chiave) 'carico la scadenza della contabilità con il bonifico
                If Scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenzaDaKAntBon_" & AntBon.Chiave)

                'togliamo il pagamento da scadenza
                Stringa = "UPDATE dt_scad SET PAGAMENTO='X' WHERE CHIAVE=?"
                Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("@CHIAVE", CInt(Scad.Chiave))
                If Not Comando.ExecuteNonQuery > 0 Then Throw New Exception("er_updateScadenza_" & Scad.Chiave)

                'aggiorno la fattura
                If Scad.ChiaveFattura > 0 Then
                    If Not AggiornaPagamentoFattura(DBdata, DBdataTran, CInt(Scad.ChiaveFattura), True, Scad.TipoScadenziario) Then Throw New Exception("er_AggiornaPagamentoFattura_" & Scad.ChiaveFattura)
                End If

                'Ricavo il cambio specifico inerente data registrazione e valuta
                If AntBon.Valuta.Trim <> Login.ValutaAzienda.Trim Then
                    Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, AntBon.Valuta.Trim, DataReg, 1, ImportoAppUsato)
                Else
                    ImportoAppUsato = 1
                End If

                'inserisco la riga insoluto nella relativa fattura
                RigaScad = "Ins. rif. ant. bon. " & AntBon.NumDoc
                ' Adds a new scadenziario row that copies the original's amount, type, holder,
                ' invoice number, banks and due date, dated DataReg, with the insolvency causale,
                ' and referencing the original scadenza key.
                k_rigascadOK = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, 0, Scad.TipoPagamento, Scad.Valuta, CDec(Scad.Importo), _
                                                              DataReg, Scad.TipoRata, Scad.Intestatario, Scad.NumeroFattura, DataReg, 0, Scad.Causale, _
                                                              Scad.Segno, RigaScad, Scad.BancaAppoggio, Scad.BancaCliente, CausaleInsolutoScadenza, Scad.TipoScadenziario, ImportoAppUsato, False, CInt(Scad.Chiave), StatoApprovazioneDoc.NonInApprovazione, Scad.DataScadenza)

                If Not k_rigascadOK > 0 Then Throw New Exception("er_InserisciRigaScadenziarioFatturaVendita_Dati_" & Scad.Chiave)

                'contabilizzo le righe
                If k_rigascadOK > 0 Then
                    ' Ledger posting and the bank lookup happen only in PegasoWeb mode; in other
                    ' modes the bank is never read.
                    If SWContab = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then 'ESEGUO PER SOLI MODULI CHE HANNO TABELLE di MASTRINO ApertuteChiusureFatture COME PEGASOWEB, ANCHE SE LA REG é GENERATA DA SCADENZARIO ESTERNO
                        Dim k_reg As Integer
                        If Not HashBancheAz.ContainsKey(AntBon.CodBancaAzienda.Trim) Then
                            Bancaz = FunzPegasoWeb.RecuperaBancaAzienda(DBSys, AntBon.CodBancaAzienda.Trim, True)
                            If Bancaz.CodiceBanca.Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & AntBon.CodBancaAzienda.Trim)
                            HashBancheAz.Add(AntBon.CodBancaAzienda.Trim, Bancaz)
                        Else
                            Bancaz = HashBancheAz.Item(AntBon.CodBancaAzienda.Trim)
                        End If

                        'passo unica a valuta di conto
                        k_reg = FunzContab.PegasoWeb_InserisciRegInsolutoDaAntBon(DBdata, DBdataTran, DBDataRead, DataReg, AntBon, Scad, Bancaz, ImportoAppUsato, CausaleInsolutoScadenza)

                        If Not k_reg > 0 Then Throw New Exception("er_PegasoWeb_InserisciRegInsolutoDaAntBon_" & AntBon.Chiave & "_KSCAD_" & k_rigascadOK)
                        ' Links the new scadenziario row to the registration just created, so the
                        ' two stay connected.
                        If Not LegaScadenzaAKRegContabile(DBdata, DBdataTran, k_rigascadOK, k_reg) Then Throw New Exception("er_LegaScadenzaAKRegContabile_" & k_rigascadOK & "_" & k_reg)
                    End If
                End If

                ' The record is marked Respinto for every mode, after the scadenza, invoice and
                ' optional ledger updates have succeeded.
                If Not ImpostaStatoAntBon(DBdata, DBdataTran, AntBon.Chiave, FunzioniScadenziari.StatoAntBon.Respinto) Then
                    Throw New Exception("er_ImpostaStatoAntBon_" & AntBon.Chiave)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
