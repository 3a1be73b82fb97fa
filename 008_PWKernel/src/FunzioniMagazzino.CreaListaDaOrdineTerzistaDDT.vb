' Builds warehouse movement lists from documents: a picking list for a terzista (conto lavoro)
' order's component needs, and a receipt control list from a supplier DDT, plus the first two
' steps for a customer return (reso). Each builder reads its setup from the GestioneMagazzino
' parameters and takes the next list number from the configured counter. It then inserts the list
' header and adds rows, merging rows for the same product so quantities add up and origin keys are
' joined with commas. Overloads without DBdata/DBdataTran open their own connection and
' transaction and commit only on a positive list key. Overloads that take them write inside the
' caller's transaction and leave commit and rollback to the caller. Failures are logged and
' returned as -1, not rethrown.
Imports System.Data.Odbc


Partial Public Class FunzioniMagazzino


#Region "Dichiarazioni"

#End Region

    ''' <summary>
    ''' Crea una nuova lista di prelievo ordine terzista partendo dalla testata di un ordine
    ''' </summary>
    Public Function CreaListaMovimentazioneDaTestataOrdineTerzista(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                   ByVal ChiaveOrdine As String) As Integer
        ' Second connection used only to read the order header and rows, outside the caller's
        ' transaction; all writes go through DBdata/DBdataTran, and the Finally block closes this
        ' one on every path.
        Dim NuovaConnessione As New OdbcConnection

        Try

            NuovaConnessione.ConnectionString = Login.DBAziendaString
            NuovaConnessione.Open()
            Dim ObjFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Me.Login)
            Dim ObjFunzioniProdotti As New FunzioniProdotti(Me.Login)
            Dim ObjTestataOrdine As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = ObjFunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(NuovaConnessione, ChiaveOrdine)
            ' A header that is not found comes back with a non-positive key; throwing here sends
            ' control to the Catch, so the caller sees -1.
            If ObjTestataOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)
            End If

            ' Keyed by product code: each entry is the single list row that collects the
            ' outstanding quantity of that component across all order rows.
            Dim HashDistinte As New Hashtable
            Dim RigaTrasfVettor As New RigaListaMovimentazione

            Dim ChiaveLista, ChiaveRighe As Integer
            ChiaveLista = 0
            Dim NumeroLista, DescrizioneLista As String
            NumeroLista = ""
            DescrizioneLista = ""
            Dim ConfigurazionePrelieviOrdTer As New ListaMagazzinoDefault

            Dim ModalitaScritturaListeDocumenti As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            If ModalitaScritturaListeDocumenti.ContainsKey("CONFLISTPRELTER") AndAlso (ModalitaScritturaListeDocumenti("CONFLISTPRELTER") & "").Trim <> "" Then
                ConfigurazionePrelieviOrdTer = RecuperaConfigurazioneListaDefault(DBdata, DBdataTran, ModalitaScritturaListeDocumenti("CONFLISTPRELTER"))
                If (ConfigurazionePrelieviOrdTer.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ModalitaScritturaListeDocumenti("CONFLISTPRELTER"))
                Else
                    ' The list number comes from the counter named in the configuration, read
                    ' through the caller's transaction; a blank number aborts before any header is
                    ' written.
                    NumeroLista = RecuperaProssimoNumeroLista(DBdata, DBdataTran, (ConfigurazionePrelieviOrdTer.CodiceContatore & "").Trim, True)
                    If (NumeroLista & "").Trim = "" Then
                        Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfigurazionePrelieviOrdTer.CodiceContatore & "").Trim)
                    End If

                    DescrizioneLista = ConfigurazionePrelieviOrdTer.DescrizioneLista
                    Dim HashDesc As New Hashtable
                    HashDesc.Add("%DATA%", ObjTestataOrdine.DataOrdine)
                    HashDesc.Add("%RAGIONE%", ObjTestataOrdine.Fornitore)
                    ' The template description is passed with the order date and supplier as
                    ' values for the %DATA% and %RAGIONE% placeholders; a False result aborts the
                    ' list.
                    If CreaDescrizioneLista(DescrizioneLista, HashDesc, True) = False Then Throw New Exception("er_CreaDescrizioneLista_" & ChiaveOrdine)

                End If
            Else
                Throw New Exception("er_configurazioneListaNonPresente")
            End If


            ' The header is dated today as yyyyMMdd, typed PrelievoOrdTer and linked to the order
            ' key and supplier. The configured origin warehouse is passed in both warehouse
            ' positions, and the list starts in state Aperta.
            ChiaveLista = InserisciListaMovimentazione(DBdata, DBdataTran, NumeroLista, Date.Now.ToString("yyyyMMdd"), _
                                                                 DescrizioneLista, FunzioniMagazzino.TipoListaMovimentazione.PrelievoOrdTer, ConfigurazionePrelieviOrdTer.MagazzinoOrigine, _
                                                                 ConfigurazionePrelieviOrdTer.MagazzinoOrigine, "", ObjTestataOrdine.Chiave, ObjTestataOrdine.Fornitore, _
                                                                 (ConfigurazionePrelieviOrdTer.Codice & "").Trim, 0, FunzioniMagazzino.TipoListaChiaviOrigine.OrdiniTerzista, ConfigurazionePrelieviOrdTer.TipoRiaperturaListeDerivate, 0, _
                                                                 FunzioniMagazzino.StatoListaMovimentazione.Aperta)
            ' A non-positive key means the header insert failed. Rows inserted below are not
            ' possible without it.
            If ChiaveLista <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")

            ' Order rows come from the side connection; Nothing means the read failed, which
            ' aborts even though the header already exists in the caller's transaction.
            Dim ArrRigheOrdine As ArrayList = ObjFunzioniOrdiniContoLavoro.RecuperaRigheOrdineContoLavoro(NuovaConnessione, ObjTestataOrdine.Chiave, True, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
            If ArrRigheOrdine Is Nothing Then Throw New Exception("er_RecuperaRigheOrdineContoLavoro_" & ObjTestataOrdine.Chiave)

            For Each ObjRiga As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro In ArrRigheOrdine
                ' Every order row must have its component list loaded; a single row without one
                ' aborts the whole list.
                If ObjRiga.DistinteRiga Is Nothing Then Throw New Exception("er_RecuperaDistintaRiga_" & ObjRiga.Chiave & "_" & ObjRiga.ChiaveOrdine)

                For Each ObjDistinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In ObjRiga.DistinteRiga
                    ' Only components still to be sent count. Example: needed 10, sent 4 gives 6;
                    ' needed 5, sent 5 gives 0 and is skipped.
                    If ObjDistinta.QuantitaNecessaria - ObjDistinta.QuantitaInviata > 0 Then
                        ' Cleared for each component so the new-product branch below starts
                        ' without fields left from the previous component's row.
                        RigaTrasfVettor = Nothing
                        If HashDistinte.ContainsKey(ObjDistinta.Prodotto) Then
                            RigaTrasfVettor = CType(HashDistinte(ObjDistinta.Prodotto), RigaListaMovimentazione)
                            ' Example: product P already holds 6 from component key 3; another
                            ' component of P with needed 2, sent 0 and key 7 makes it 8 with
                            ' origin keys "3,7".
                            RigaTrasfVettor.Quantita += ObjDistinta.QuantitaNecessaria - ObjDistinta.QuantitaInviata
                            RigaTrasfVettor.ListaChiaviRigheOrigine &= "," & ObjDistinta.Chiave
                            ' Writes the updated row back under the same product key so the table
                            ' holds the summed quantity and key list.
                            HashDistinte.Item(ObjDistinta.Prodotto) = RigaTrasfVettor
                        Else
                            RigaTrasfVettor.CodiceProdotto = ObjDistinta.Prodotto
                            RigaTrasfVettor.UM = ObjDistinta.UnitaMisura
                            RigaTrasfVettor.Quantita = ObjDistinta.QuantitaNecessaria - ObjDistinta.QuantitaInviata
                            RigaTrasfVettor.TipoLista = ConfigurazionePrelieviOrdTer.TipoLista
                            RigaTrasfVettor.ChiaveOrigine = ObjTestataOrdine.Chiave
                            RigaTrasfVettor.ListaChiaviRigheOrigine = ObjDistinta.Chiave
                            RigaTrasfVettor.UbicazioneOrigine = ConfigurazionePrelieviOrdTer.UbicazioneOrigine
                            RigaTrasfVettor.UbicazioneDestinazione = ConfigurazionePrelieviOrdTer.UbicazioneDestinazione
                            RigaTrasfVettor.MagazzinoOrigine = ConfigurazionePrelieviOrdTer.MagazzinoOrigine
                            RigaTrasfVettor.MagazzinoDestinazione = ConfigurazionePrelieviOrdTer.MagazzinoDestinazione
                            RigaTrasfVettor.TipoListaChiaviOrigine = FunzioniMagazzino.TipoListaChiaviOrigine.OrdiniTerzista
                            HashDistinte.Add(ObjDistinta.Prodotto, RigaTrasfVettor)
                        End If
                    End If

                Next
            Next
            'su hashdistinte ho l'insieme delle quantita di prelievo raggruppate per prodotto, le inserisco come lista
            For Each MyEntry As DictionaryEntry In HashDistinte
                ' Hashtable enumeration order is not defined, so rows are inserted in no
                ' particular product order.
                RigaTrasfVettor = CType(MyEntry.Value, RigaListaMovimentazione)

                ' Lot keys go in as 0 with False; warehouse and locations come from the
                ' configuration copied into the row at creation.
                ChiaveRighe = InserisciRigaListaMovimentazione(DBdata, DBdataTran, ChiaveLista, RigaTrasfVettor.CodiceProdotto, RigaTrasfVettor.UM, RigaTrasfVettor.Quantita, _
                                                               RigaTrasfVettor.TipoLista, RigaTrasfVettor.ChiaveOrigine, RigaTrasfVettor.ListaChiaviRigheOrigine, 0, 0, False, _
                                                               RigaTrasfVettor.UbicazioneOrigine, RigaTrasfVettor.UbicazioneDestinazione, RigaTrasfVettor.MagazzinoOrigine, RigaTrasfVettor.TipoListaChiaviOrigine)

                ' Any failed row insert aborts and returns -1; rows already inserted stay in the
                ' caller's transaction until the caller rolls back.
                If ChiaveRighe <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_" & RigaTrasfVettor.CodiceProdotto)

            Next


            NuovaConnessione.Close()

            Return ChiaveLista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Errors are logged under the current user and reported as -1; nothing is rolled back
            ' here.
            Return -1
        Finally
            If NuovaConnessione.State <> ConnectionState.Closed Then NuovaConnessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point: opens a connection and transaction, delegates to the overload
    ''' taking the DDT key, commits only on a positive result.
    ''' </summary>
    Public Function CreaListaControlloDaDDTFornitore(ByVal ChiaveDDT As Integer, ByVal Descrizione As String) As Integer

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim ChiaveLista As Integer = Me.CreaListaControlloDaDDTFornitore(DBData, DBDataTran, ChiaveDDT, Descrizione)
            If ChiaveLista <= 0 Then Throw New Exception("er_CreaListaControlloDaDDTFornitore_" & ChiaveDDT)
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveLista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' After a commit the transaction's Connection is Nothing, so this rolls back only a
            ' transaction that is still pending.
            If DBDataTran IsNot Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the DDT header inside the caller's transaction and hands it to the overload that
    ''' builds the list; it neither commits nor rolls back.
    ''' </summary>
    Public Function CreaListaControlloDaDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                   ByVal ChiaveDDT As Integer, ByVal Descrizione As String) As Integer

        Try
            Dim FunzDDTForn As New FunzioniDDTFornitore(Login)
            Dim DDTFornitore As FunzioniDDTFornitore.TestataDDTFornitore = FunzDDTForn.RecuperaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT)
            ' A missing DDT yields a header with a non-positive key and stops before any list is
            ' written.
            If DDTFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & ChiaveDDT)
            Dim ChiaveLista As Integer = Me.CreaListaControlloDaDDTFornitore(DBdata, DBdataTran, DDTFornitore, Descrizione)
            If ChiaveLista <= 0 Then Throw New Exception("er_CreaListaControlloDaDDTFornitore_" & DDTFornitore.Chiave)
            Return ChiaveLista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Core builder of the receipt control list. It reads settings and writes inside the caller's
    ''' transaction, and uses a side connection only to look up the supplier's name.
    ''' </summary>
    Public Function CreaListaControlloDaDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, _
                                                     ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                     ByVal ObjDDTForn As FunzioniDDTFornitore.TestataDDTFornitore, _
                                                     ByVal Descrizione As String) As Integer
        Dim NuovaConnessione As New OdbcConnection
        Try
            NuovaConnessione.ConnectionString = Me.Login.DBAziendaString
            NuovaConnessione.Open()

            Dim ObjFunzionidDDTForn As New FunzioniDDTFornitore(Me.Login)
            Dim ObjFunzioniCDQ As New FunzioniControlloQualita(Me.Login)

            Dim ModalitaScritturaListeDocumenti As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneMagazzino", "", True)
            Dim CodConfControllo As New ListaMagazzinoDefault
            ' CONFLISTCONTROLLO is optional: when it is missing or blank, the default-constructed
            ' configuration supplies the counter, entity and locations, and no error is raised.
            If ModalitaScritturaListeDocumenti.ContainsKey("CONFLISTCONTROLLO") AndAlso (ModalitaScritturaListeDocumenti("CONFLISTCONTROLLO") & "").Trim <> "" Then
                CodConfControllo = Me.RecuperaConfigurazioneListaDefault(DBdata, DBdataTran, ModalitaScritturaListeDocumenti("CONFLISTCONTROLLO"))
                If (CodConfControllo.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ModalitaScritturaListeDocumenti("CONFLISTCONTROLLO"))
            End If
            ' The counter comes from the configuration chosen above; a blank list number aborts
            ' before the header insert.
            Dim NumeroLista As String = Me.RecuperaProssimoNumeroLista(DBdata, DBdataTran, (CodConfControllo.CodiceContatore & "").Trim, True)
            If (NumeroLista & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & (CodConfControllo.CodiceContatore & "").Trim)
            Dim DescLista As String = Descrizione
            ' A caller-supplied description wins. Only when it is blank and a template exists are
            ' %DATA% (today, dd/MM/yyyy), %NUMERODDT% and %RAGIONE% replaced. The supplier name is
            ' looked up on vl_enti_dipen by CODICE through the side connection.
            If (DescLista & "").Trim = "" AndAlso (CodConfControllo.DescrizioneLista & "").Trim <> "" Then
                DescLista = (CodConfControllo.DescrizioneLista & "").Trim.Replace("%DATA%", Date.Today.ToString("dd/MM/yyyy")).Replace("%NUMERODDT%", ObjDDTForn.NumeroDDT).Replace("%RAGIONE%", Me.Utility.GetCodeValue(NuovaConnessione, "vl_enti_dipen", ObjDDTForn.Fornitore, "CODICE", "RAGIONE", True, Nothing, "", -1))
            End If
            'inserisco la testata della lista di controllo
            Dim ChiaveLista As Integer = Me.InserisciListaMovimentazione(DBdata, DBdataTran, NumeroLista, ObjDDTForn.DataAccettazione, DescLista, FunzioniMagazzino.TipoListaMovimentazione.ControlloRicezione, _
                                                                         ObjDDTForn.MagaAccettazione, ObjDDTForn.MagaAccettazione, "", ObjDDTForn.Chiave, CodConfControllo.CodiceEntita, _
                                                                         (CodConfControllo.Codice & "").Trim, 0, FunzioniMagazzino.TipoListaChiaviOrigine.DDTFornitore, CodConfControllo.TipoRiaperturaListeDerivate, 0, _
                                                                         FunzioniMagazzino.StatoListaMovimentazione.Aperta)
            ' The header uses the DDT acceptance date and acceptance warehouse for both warehouse
            ' positions. It is linked to the DDT key with the configured entity and starts Aperta.
            If ChiaveLista <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")
            Dim ArrRigheDDTFornitore As ArrayList = ObjFunzionidDDTForn.RecuperaRigheDDTFornitore(DBdata, DBdataTran, ObjDDTForn.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, False, 1, "", "", "")
            If ArrRigheDDTFornitore Is Nothing Then Throw New Exception("er_RecuperaRigheDDTFornitore_" & ObjDDTForn.Chiave)
            ' Each DDT row either creates a list row or is merged into an existing row for the
            ' same product on the same list and origin.
            For Each RigaDDT As FunzioniDDTFornitore.RigaDDT In ArrRigheDDTFornitore
                'verifico se già presente un articolo nella lista
                Dim ComDtList As OdbcCommand = Nothing
                ' Under ODBC a command on a connection with a pending transaction must be enlisted
                ' in it, so the transaction is passed whenever one exists.
                If DBdataTran Is Nothing Then
                    ComDtList = New OdbcCommand("SELECT * FROM dt_maga_list_rows WHERE CHIAVELISTA=? AND CHIAVEORIGINE=? AND CODICEPRODOTTO=?", DBdata)
                Else
                    ComDtList = New OdbcCommand("SELECT * FROM dt_maga_list_rows WHERE CHIAVELISTA=? AND CHIAVEORIGINE=? AND CODICEPRODOTTO=?", DBdata, DBdataTran)
                End If
                ComDtList.Parameters.AddWithValue("@CHIAVELISTA", ChiaveLista)
                ' The lookup matches CHIAVEORIGINE to the row's DDT key, the same value stored as
                ' origin when the row is inserted below.
                ComDtList.Parameters.AddWithValue("@CHIAVEORIGINE", RigaDDT.ChiaveDDT)
                ComDtList.Parameters.AddWithValue("@CODICEPRODOTTO", RigaDDT.Prodotto & "")

                Dim DadaList As New OdbcDataAdapter(ComDtList)
                Dim DtList As New DataTable
                DadaList.Fill(DtList)
                If DtList.Rows.Count > 0 Then
                    'Esiste già un articolo, aggiorno sommando solo la quantità
                    Dim RigaList As New RigaListaMovimentazione
                    Dim EnumRighe As IEnumerator = DtList.Rows.GetEnumerator
                    ' If several rows match, the loop leaves the last one in RigaList.
                    While EnumRighe.MoveNext
                        RigaList = Me.RiempiStrutturaRigaListaMovimentazione(EnumRighe)
                    End While
                    If RigaList.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaListaConStessoProdotto_" & RigaDDT.Chiave)
                    ' Example: product X from DDT rows 11 (qty 5) and 12 (qty 3) ends as one list
                    ' row with quantity 8 and origin keys "11,12".
                    Dim Quantita As New Decimal(RigaList.Quantita + RigaDDT.Quantita)
                    Dim ListaChiaviRigheOrigine As String = RigaList.ListaChiaviRigheOrigine & "," & RigaDDT.Chiave
                    ' The existing row is rewritten with all its own fields unchanged except the
                    ' summed quantity and the extended origin key list.
                    If Me.ModificaRigaListaMovimentazione(DBdata, DBdataTran, RigaList.Chiave, RigaList.ChiaveLista, RigaList.Data, RigaList.MagazzinoOrigine, RigaList.MagazzinoDestinazione, RigaList.CodiceProdotto, _
                                                                       RigaList.UM, Quantita, RigaList.TipoLista, RigaList.ChiaveOrigine, ListaChiaviRigheOrigine, RigaList.ChiaveTestataLotto, RigaList.ChiaveLotto, False, RigaList.UbicazioneOrigine, RigaList.UbicazioneDestinazione, RigaList.TipoListaChiaviOrigine) = False Then Throw New Exception("er_ModificaRigalistaMovimentazione_" & RigaList.Chiave)
                Else
                    'inserisco la riga
                    Dim ChiaveRiga As Integer = Me.InserisciRigaListaMovimentazione(DBdata, DBdataTran, ChiaveLista, RigaDDT.Prodotto, RigaDDT.UnitaMisura, New Decimal(RigaDDT.Quantita), _
                                                                                FunzioniMagazzino.TipoListaMovimentazione.ControlloRicezione, ObjDDTForn.Chiave, RigaDDT.Chiave, 0, 0, False, CodConfControllo.UbicazioneOrigine, CodConfControllo.UbicazioneDestinazione, _
                                                                                ObjDDTForn.MagaAccettazione, FunzioniMagazzino.TipoListaChiaviOrigine.DDTFornitore)
                    ' New rows take the DDT row's product, unit and quantity, the DDT key as
                    ' origin, and the acceptance warehouse. Locations come from the configuration
                    ' and lot keys are 0. A non-positive key aborts the list.
                    If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_" & RigaDDT.Chiave)
                End If
            Next

            NuovaConnessione.Close()

            ' The side connection is closed before returning; Finally repeats this only if an
            ' exception skipped it.
            Return ChiaveLista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        Finally
            If NuovaConnessione.State <> ConnectionState.Closed Then NuovaConnessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point for a customer return: owns the connection and transaction and
    ''' commits only when the inner overload returns a positive key.
    ''' </summary>
    Public Function CreaListaMovimentazioneDaResoComm(ByVal ChiaveReso As Integer) As Integer


        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim ChiaveLista As Integer = Me.CreaListaMovimentazioneDaResoComm(DBData, DBDataTran, ChiaveReso)
            If ChiaveLista <= 0 Then Throw New Exception("er_CreaListaMovimentazioneDaResoComm_" & ChiaveReso)
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveLista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Rolls back only a transaction that is still pending, since a committed one has no
            ' Connection.
            If DBDataTran IsNot Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the return header inside the caller's transaction and passes it to the overload that
    ''' takes a TestataReso; commit and rollback stay with the caller.
    ''' </summary>
    Public Function CreaListaMovimentazioneDaResoComm(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                   ByVal ChiaveReso As Integer) As Integer
        Try
            Dim FunzResiComm As New FunzioniResiComm(Login)
            Dim Reso As FunzioniResiComm.TestataReso = FunzResiComm.RecuperaTestataReso(DBdata, DBdataTran, ChiaveReso)
            ' A return that is not found has a non-positive key and ends the call with -1 before
            ' anything is written.
            If Reso.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataReso_" & ChiaveReso)
            Dim ChiaveLista As Integer = Me.CreaListaMovimentazioneDaResoComm(DBdata, DBdataTran, Reso)
            If ChiaveLista <= 0 Then Throw New Exception("er_CreaListaMovimentazioneDaResoComm_" & Reso.Chiave)

            Return ChiaveLista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


End Class
