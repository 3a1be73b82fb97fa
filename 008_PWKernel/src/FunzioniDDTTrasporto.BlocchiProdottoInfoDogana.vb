' Checks products on transport DDT rows for movement blocks, sets a sent flag on a DDT head, and
' records the customs bills behind the components of a shipped lot; the enums and structures at
' the top are the row shapes the lookup functions return. The block check sorts each product into
' one of three hashtables that the caller passes in and reuses across calls, so a product is
' checked once per run. Each public wrapper opens its own connection and transaction and calls an
' overload of the same name that reuses that transaction. The overloads catch their own errors and
' return False, so the wrappers turn False into an exception to reach the rollback. The customs
' routine reads from a second company database and writes rows and a row note inside the
' transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports FileManager


Partial Public Class FunzioniDDTTrasporto

    ''' <summary>
    ''' Tells the block check whether row keys refer to rows still in transit (RigaDDTInTransito) or
    ''' to rows already under a DDT head (RigaDDT), which picks the lookup function used.
    ''' </summary>
    Public Enum PosizioneRiga
        Transito = 0
        Testata = 1
    End Enum

    Public Enum Origine
        RigheInTransito = 0
        ListePrelievoTerzista = 1
        ListeLogisticaEsterna = 2
    End Enum

    ''' <summary>
    ''' Values start at 1, so a RigaDDT that was never filled holds 0 in StatoDDT, which matches no
    ''' named state.
    ''' </summary>
    Public Enum StatoDDTTrasporto
        Aperta = 1
        Parziale = 2
        Chiusa = 3
        Triangolata = 4
    End Enum

    Structure AllegatoDDT
        Dim Chiave As Integer
        Dim ChiaveDDT As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    Structure ReferenzaRiga
        Dim Chiave As Integer
        Dim ChiaveDDT As Integer
        Dim ChiaveRigaDDT As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String

    End Structure

    ''' <summary>
    ''' A row read from a DDT head. Callers in this file treat Chiave &lt;= 0 as "row not found".
    ''' </summary>
    Structure RigaDDT
        Dim Chiave As Integer
        Dim TipoElemento As String
        Dim CodiceElemento As String
        Dim MagazzinoOrigine As String
        Dim MagazzinoDestinazione As String
        Dim Prodotto As String
        Dim UnitaMisura As String
        Dim Quantita As Double
        Dim DataCreazione As Integer
        Dim TipoRiga As TipoRigaCicloAttivo
        Dim NumeroRiga As Integer
        Dim ChiaveDDT As Integer
        Dim NumeroDDT As String
        Dim DataDDT As Integer
        Dim ChiaveOrdineContoLavoro As Integer
        Dim ChiaveRigaOrdineContoLavoro As Integer
        Dim ChiaveDistintaRigaOrdineContoLavoro As Integer
        Dim CodiceCommessa As String
        Dim StatoDDT As StatoDDTTrasporto
        Dim QuantitaChiuduraDDT As Double
        Dim Peso As Decimal
        Dim Causale As String
        ''' <summary>
        ''' ArrayList is a reference type, so copies of this structure share the same note list.
        ''' </summary>
        Dim ListaNote As ArrayList
        Dim DescProdotto As String
        Dim Temporanea As Boolean
        Dim stato As String
    End Structure

    ''' <summary>
    ''' Same row shape as RigaDDT but without the DDT head fields (number, date, state, closing
    ''' quantity).
    ''' </summary>
    Structure RigaDDTInTransito
        Dim Chiave As Integer
        Dim TipoElemento As String
        Dim CodiceElemento As String
        Dim MagazzinoOrigine As String
        Dim MagazzinoDestinazione As String
        Dim Prodotto As String
        Dim UnitaMisura As String
        Dim Quantita As Double
        Dim DataCreazione As Integer
        Dim ChiaveOrdineContoLavoro As Integer
        Dim ChiaveRigaOrdineContoLavoro As Integer
        Dim ChiaveDistintaRigaOrdineContoLavoro As Integer
        Dim CodiceCommessa As String
        Dim Peso As Decimal
        Dim Causale As String
        Dim ListaNote As ArrayList
        Dim TipoRiga As TipoRigaCicloAttivo
        Dim DescProdotto As String
        Dim Temporanea As Boolean
    End Structure

    ''' <summary>
    ''' Only the first non-empty input is used, in this order: Prodotto, then ChiaveRiga, then
    ''' ListaChiaviRighe, then ChiaveTestata. HashControlli must already hold three hashtables under
    ''' the ProdottoOK, ProdottoBloccante and ProdottoBloccanteAggirabile keys. Products are stored
    ''' in them under "PR_" plus the product code. HashControlli is ByRef, so replacing it in the
    ''' Catch block is visible to the caller.
    ''' </summary>
    Public Sub ControllaBlocchi_ProdottoRigheDDTTrasporto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable,
                                                                 ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Prodotto As String, ByVal ChiaveRiga As Integer, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer)
        Try
            Dim FunzWeb As New FunzioniPegasoWeb(Login)
            ' If an entry is missing, CType gives Nothing, and the first Add or ContainsKey on it
            ' throws into the Catch block.
            Dim Hash_ProdottoOK As Hashtable = CType(HashControlli.Item(TipoBloccoMov.ProdottoOK), Hashtable)
            Dim Hash_ProdottoBLOCCANTE As Hashtable = CType(HashControlli.Item(TipoBloccoMov.ProdottoBloccante), Hashtable)
            Dim Hash_ProdottoBLOCCANTE_IGNORABILE As Hashtable = CType(HashControlli.Item(TipoBloccoMov.ProdottoBloccanteAggirabile), Hashtable)
            Dim Result As New ResultBlk()

            ' This branch does not look in the hashtables before adding. Passing a product that is
            ' already classified makes Hashtable.Add throw on the duplicate key, which ends in the
            ' Catch block.
            If Prodotto <> "" Then
                Result.Parametri = Prodotto
                Result.Nota = ""
                ' The returned message string is the verdict. "be_" is tested before "ba_", so a
                ' message containing both counts as blocking.
                Result.Messaggi = FunzWeb.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Result.Parametri, Result.Nota)
                If Result.Messaggi.Contains("be_") Then
                    ' Result is reused for every later product, so each entry is stored as a
                    ' Clone.
                    Hash_ProdottoBLOCCANTE.Add("PR_" & Result.Parametri, Result.Clone)
                ElseIf Result.Messaggi.Contains("ba_") Then
                    Hash_ProdottoBLOCCANTE_IGNORABILE.Add("PR_" & Result.Parametri, Result.Clone)
                Else
                    Hash_ProdottoOK.Add("PR_" & Result.Parametri, Result.Clone)
                End If

            ElseIf ChiaveRiga > 0 Then
                ' Parametri is set only for a product-type row whose product is in none of the
                ' three hashtables. Any other row leaves it empty, and the check below is skipped.
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim Riga As RigaDDTInTransito = RecuperaRigaDDTTrasportoInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' A key with no matching row is an error, not a skip: it throws and replaces
                    ' HashControlli with the error result.
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTTrasportoInTransito_" & ChiaveRiga)
                    If Riga.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso Hash_ProdottoOK.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE_IGNORABILE.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE.ContainsKey("PR_" & Riga.Prodotto) = False Then
                        Result.Parametri = Riga.Prodotto
                    End If
                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    Dim Riga As RigaDDT = RecuperaRigaDDTTrasporto(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTTrasporto_" & ChiaveRiga)
                    If Riga.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso Hash_ProdottoOK.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE_IGNORABILE.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE.ContainsKey("PR_" & Riga.Prodotto) = False Then
                        Result.Parametri = Riga.Prodotto
                    End If
                End If
                ' Parametri stays empty for non-product rows, already classified products, and a
                ' PosizioneRighe value matching neither branch.
                If Result.Parametri <> "" Then
                    Result.Nota = ""
                    Result.Messaggi = FunzWeb.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Result.Parametri, Result.Nota)
                    If Result.Messaggi.Contains("be_") Then
                        Hash_ProdottoBLOCCANTE.Add("PR_" & Result.Parametri, Result.Clone)
                    ElseIf Result.Messaggi.Contains("ba_") Then
                        Hash_ProdottoBLOCCANTE_IGNORABILE.Add("PR_" & Result.Parametri, Result.Clone)
                    Else
                        Hash_ProdottoOK.Add("PR_" & Result.Parametri, Result.Clone)
                    End If
                End If


            ElseIf ListaChiaviRighe <> "" Then

                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim ListaRighe As ArrayList = RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                    ' Checking ContainsKey before each Add also covers a product that appears on
                    ' several rows of the same list: only its first row is sent to
                    ' ControllaBloccoMov.
                    For Each Riga As RigaDDTInTransito In ListaRighe
                        If Riga.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso Hash_ProdottoOK.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE_IGNORABILE.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE.ContainsKey("PR_" & Riga.Prodotto) = False Then
                            Result.Parametri = Riga.Prodotto
                            Result.Nota = ""
                            Result.Messaggi = FunzWeb.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Result.Parametri, Result.Nota)
                            If Result.Messaggi.Contains("be_") Then
                                Hash_ProdottoBLOCCANTE.Add("PR_" & Result.Parametri, Result.Clone)
                                ' The loop stops at the first blocking product, so products on
                                ' later rows stay unclassified after this call.
                                Exit For
                            ElseIf Result.Messaggi.Contains("ba_") Then
                                Hash_ProdottoBLOCCANTE_IGNORABILE.Add("PR_" & Result.Parametri, Result.Clone)
                            Else
                                Hash_ProdottoOK.Add("PR_" & Result.Parametri, Result.Clone)
                            End If
                        End If
                    Next
                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    Dim ListaRighe As ArrayList = RecuperaRigheDDTTrasportoDaListaChiavi(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                    For Each Riga As RigaDDT In ListaRighe
                        If Riga.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso Hash_ProdottoOK.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE_IGNORABILE.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE.ContainsKey("PR_" & Riga.Prodotto) = False Then
                            Result.Parametri = Riga.Prodotto
                            Result.Nota = ""
                            Result.Messaggi = FunzWeb.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Result.Parametri, Result.Nota)
                            If Result.Messaggi.Contains("be_") Then
                                Hash_ProdottoBLOCCANTE.Add("PR_" & Result.Parametri, Result.Clone)
                                Exit For
                            ElseIf Result.Messaggi.Contains("ba_") Then
                                Hash_ProdottoBLOCCANTE_IGNORABILE.Add("PR_" & Result.Parametri, Result.Clone)
                            Else
                                Hash_ProdottoOK.Add("PR_" & Result.Parametri, Result.Clone)
                            End If
                        End If
                    Next
                End If
            ElseIf ChiaveTestata > 0 Then

                Dim ListaRighe As New ArrayList
                ' This branch reads every row of the DDT head. Unlike the row-key branches, it
                ' does not filter on TipoRiga, so every row's Prodotto is checked.
                ListaRighe = RecuperaRigheDDTTrasporto(DBData, DBDataTran, ChiaveTestata, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
                For Each Riga As RigaDDT In ListaRighe
                    If Hash_ProdottoOK.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE_IGNORABILE.ContainsKey("PR_" & Riga.Prodotto) = False AndAlso Hash_ProdottoBLOCCANTE.ContainsKey("PR_" & Riga.Prodotto) = False Then
                        Result.Parametri = Riga.Prodotto
                        Result.Nota = ""
                        Result.Messaggi = FunzWeb.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Result.Parametri, Result.Nota)
                        If Result.Messaggi.Contains("be_") Then
                            Hash_ProdottoBLOCCANTE.Add("PR_" & Result.Parametri, Result.Clone)
                            Exit For
                        ElseIf Result.Messaggi.Contains("ba_") Then
                            Hash_ProdottoBLOCCANTE_IGNORABILE.Add("PR_" & Result.Parametri, Result.Clone)
                        Else
                            Hash_ProdottoOK.Add("PR_" & Result.Parametri, Result.Clone)
                        End If
                    End If
                Next
            End If
            ' The local variables point to the same Hashtable objects taken out above, so these
            ' assignments store back the tables just filled.
            HashControlli.Item(TipoBloccoMov.ProdottoOK) = Hash_ProdottoOK
            HashControlli.Item(TipoBloccoMov.ProdottoBloccanteAggirabile) = Hash_ProdottoBLOCCANTE_IGNORABILE
            HashControlli.Item(TipoBloccoMov.ProdottoBloccante) = Hash_ProdottoBLOCCANTE
        Catch ex As Exception
            ' On any error, all classifications gathered so far are dropped. The caller gets a new
            ' HashControlli holding only TuttiITipi, mapped to a list with a single
            ' "er_controllablocchi" result, so no movement is allowed.
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            'in questo caso mettiamo * a 0 casi nessuno possa effettuare la descrizione
            Dim ListaResult As New ArrayList
            Dim Result As New ResultBlk()
            Result.Messaggi = "er_controllablocchi"
            ListaResult.Add(Result)
            HashControlli.Item(TipoBloccoMov.TuttiITipi) = ListaResult
        End Try
    End Sub


    ''' <summary>
    ''' Runs the update below in its own connection and transaction. It returns True only after the
    ''' commit and returns False after a rollback.
    ''' </summary>
    Public Function SettaInviataListaAssociata(ByVal ChiaveLista As Integer, ByVal NewStatoInvio As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'blocchiamo la tabella per evitare problemi concorrenza
            DBdataTran = DBdata.BeginTransaction()

            ' The overload logs and returns False instead of throwing, so this throw is what
            ' routes a failure to the rollback.
            If SettaInviataListaAssociata(DBdata, DBdataTran, ChiaveLista, NewStatoInvio) = False Then Throw New Exception("er_SettaStatoInvioDocumento") 'rimando la colpa in alto cambiamo lo stato

            DBdataTran.Commit()
            DBdata.Close()
            'ok finito torno true
            Return True
        Catch ex As Exception

            If (DBdataTran IsNot Nothing) Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs after a commit and after a failure alike; the State check avoids closing a
            ' connection twice.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Sets INVIATALISTAASSOCIATA on the dt_ddttra_head row whose CHIAVE is ChiaveDDT, and stamps
    ''' the audit columns with the time, user and program. It works with a Nothing transaction, so
    ''' it can also run outside a transaction.
    ''' </summary>
    Public Function SettaInviataListaAssociata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal NewStatoInvio As Boolean) As Boolean
        Try


            Dim StrSQL As String = "UPDATE dt_ddttra_head"
            StrSQL = StrSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSQL = StrSQL & " PWUTENTE=?,"
            StrSQL = StrSQL & " PWPROGRAMMA=?,"
            ' The flag and the key are put directly into the SQL text. Only the user and program
            ' are bound as parameters.
            StrSQL = StrSQL & " INVIATALISTAASSOCIATA=" & Utility.Convert_BooleanToInt(NewStatoInvio)
            StrSQL = StrSQL & " WHERE CHIAVE =" & ChiaveDDT


            Dim dbRecordCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbRecordCommand = New OdbcCommand(StrSQL, DBdata)
            Else
                dbRecordCommand = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' ODBC placeholders are positional, so these must be added in the same order as the
            ' "?" marks: PWUTENTE, then PWPROGRAMMA. Appending "" turns Nothing into an empty
            ' string.
            dbRecordCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            dbRecordCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim NumRecord As Integer = dbRecordCommand.ExecuteNonQuery()

            ' Only a negative count is an error. A key that matches no row updates 0 rows and
            ' still returns True.
            If NumRecord < 0 Then Throw New Exception("er_VersioniDocumento")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#Region "Ventilatore bolle doganali"


    ''' <summary>
    ''' Opens two connections to the company database: DBdata carries the transaction for all
    ''' writes, and dbDataRead serves the lot and order lookups outside it. It commits only if the
    ''' overload returns True.
    ''' </summary>
    Public Function InserisciInfoDoganaVentilatore(ByVal ObjPrelievo As FunzioniMagazzino.PrelievoListaMovimentazione, ByVal ChiaveRigaDDt As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'blocchiamo la tabella per evitare problemi concorrenza
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' The overload returns False instead of throwing, so this throw routes its failure to
            ' the rollback, which undoes every inserted row and the note.
            If InserisciInfoDoganaVentilatore(DBdata, DBdataTran, dbDataRead, ObjPrelievo, ChiaveRigaDDt) = False Then Throw New Exception("er_InserisciInfoDoganaVentilatore") 'rimando la colpa in alto cambiamo lo stato

            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            'ok finito torno true
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the DDT row, then the lot. For a finished-product lot that points to a production
    ''' order, it lists the order's item/lot pairs on the second database and, for each pair, the
    ''' distinct customs bill codes. It inserts one dt_infodogvent row per bill found and gathers
    ''' the bills into HashBolleDoganali. Finally it writes them as a note on the DDT row.
    ''' DBdataAzienda2 is opened and closed here, and only for reads.
    ''' </summary>
    Public Function InserisciInfoDoganaVentilatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ObjPrelievo As FunzioniMagazzino.PrelievoListaMovimentazione, ByVal ChiaveRigaDDt As Integer) As Boolean
        Dim DBdataAzienda2 As New OdbcConnection
        Try

            DBdataAzienda2.ConnectionString = Login.DBAzienda2String
            DBdataAzienda2.Open()

            Dim FunzMag As New FunzioniMagazzino(Login)
            Dim FunzCQ As New FunzioniControlloQualita(Login)
            Dim FunzPrd As New FunzioniOrdiniProduzione(Login)

            Dim ReadRecord2 As OdbcDataReader = Nothing
            Dim dbRecordCommand2 As OdbcCommand = Nothing
            Dim StrSQL As String = ""
            Dim TestataLotto As New FunzioniControlloQualita.TestataLotto
            'INSERISCO LA BOLLA INFO VENTILATORE IN TABELLA RESIDENTE
            Dim Ordine As New FunzioniOrdiniProduzione.OrdineProduzione
            Dim HashBolleDoganali As New Dictionary(Of String, ArrayList)


            'recupero prodotto 
            Dim Prodotto As RigaDDT = RecuperaRigaDDTTrasporto(DBdata, DBdataTran, ChiaveRigaDDt, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' The DDT row supplies the product, DDT key, number, date and quantity written into
            ' every inserted row.
            If Prodotto.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTTrasporto_" & ChiaveRigaDDt)

            ' With no lot key, or a lot that is not a finished product with an origin reference,
            ' nothing is inserted, no note is written, and the function still returns True.
            If ObjPrelievo.ChiaveTestataLotto > 0 Then
                TestataLotto = FunzCQ.RecuperaTestataLotto(dbDataRead, ObjPrelievo.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & ObjPrelievo.ChiaveTestataLotto)
                If TestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.ProdottoFinito AndAlso TestataLotto.ChiaveTestataRiferimentoOrigine > 0 Then
                    'recupero ordine
                    Ordine = FunzPrd.RecuperaRigaOrdineProduzione(dbDataRead, TestataLotto.ChiaveTestataRiferimentoOrigine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & TestataLotto.ChiaveTestataRiferimentoOrigine)

                    ' The order number is put directly into the SQL. GROUP BY leaves one row per
                    ' distinct item/lot pair.
                    StrSQL = "SELECT T$ITEM,T$CLOT FROM BAAN.TTDLTC902505 WHERE T$PDNO=" & Ordine.NumeroOrdine & " GROUP BY T$ITEM,T$CLOT"
                    dbRecordCommand2 = New OdbcCommand(StrSQL, DBdataAzienda2)
                    Dim ad As New OdbcDataAdapter(dbRecordCommand2)
                    Dim dt As New DataTable
                    ' Fill loads all pairs into memory and closes its reader, so DBdataAzienda2
                    ' has no open reader when the reader for each pair is run on it below.
                    ad.Fill(dt)
                    'loop materiali
                    For Each Dr As DataRow In dt.Rows
                        'do la descrizione della mia bolla vett con all'interno i codici ,  il proprmo articolo lo socco
                        StrSQL = "SELECT DISTINCT T$BOLLD FROM BAAN.TTDLTC901505 WHERE T$ITEM=?"
                        StrSQL = StrSQL & " AND T$CLOT=?"

                        dbRecordCommand2 = New OdbcCommand(StrSQL, DBdataAzienda2)
                        ' These are bound by position in the same order as the "?" marks: item,
                        ' then lot.
                        dbRecordCommand2.Parameters.AddWithValue("T$ITEM", Dr.Item("T$ITEM") & "")
                        dbRecordCommand2.Parameters.AddWithValue("T$CLOT", Dr.Item("T$CLOT") & "")
                        ReadRecord2 = dbRecordCommand2.ExecuteReader()
                        'loop sottolotti
                        While ReadRecord2.Read() = True

                            ' One row per customs bill of the current item/lot pair. INUSE is 0,
                            ' PRGINUSE and STATO are empty, and USERINUSE, PWUTENTE and
                            ' PWPROGRAMMA come from the three "?" marks.
                            StrSQL = "INSERT INTO dt_infodogvent(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODVENTILATORE, LOTTOVENTILATORE, CODMOTORE, LOTTOMOTORE, BOLLADOGANALE, KDDTTRASPORTO,NUMERODDT,DATADDT,QTA)VALUES"
                            StrSQL = StrSQL & " (0,?,'',CURRENT_TIMESTAMP,?,?,"

                            ' Text values are passed through Utility.ValidateString before they
                            ' are concatenated into the SQL; only the session, user and program
                            ' are bound as parameters.
                            StrSQL = StrSQL & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Carattere) & "','',"
                            ' The key is computed inside the INSERT, as one more than the current
                            ' maximum, or 1 if the table is empty: a maximum of 41 gives 42. The
                            ' row then runs inside the caller's transaction.
                            StrSQL = StrSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_infodogvent AS NEWK),"
                            'devo andare a recupeare le info da bolla ddt e commessa..
                            StrSQL = StrSQL & "'" & Utility.ValidateString(Trim(Prodotto.Prodotto), TelnoVan.TelnoVan.MatchType.Carattere) & "',"
                            StrSQL = StrSQL & "'" & Utility.ValidateString(Trim(TestataLotto.LottoInterno), TelnoVan.TelnoVan.MatchType.Carattere) & "',"
                            StrSQL = StrSQL & "'" & Utility.ValidateString((Dr.Item("T$ITEM") & "").Trim, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
                            StrSQL = StrSQL & "'" & Utility.ValidateString((Dr.Item("T$CLOT") & "").Trim, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
                            StrSQL = StrSQL & "'" & Utility.ValidateString((ReadRecord2("T$BOLLD") & "").Trim, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
                            StrSQL = StrSQL & Prodotto.ChiaveDDT & ","
                            StrSQL = StrSQL & "'" & Utility.ValidateString(Trim(Prodotto.NumeroDDT), TelnoVan.TelnoVan.MatchType.Carattere) & "',"
                            StrSQL = StrSQL & Prodotto.DataDDT & ","
                            ' -----------------------------------------
                            ' Q.TA' : USATA PER INSERIRE PZ PER MARCHIO
                            ' -----------------------------------------
                            StrSQL = StrSQL & Math.Round(Prodotto.Quantita, 6).ToString.Replace(",", ".") & ")"
                            'tot passo il db piu' esterno perchè sono alberghiero
                            dbRecordCommand2 = New OdbcCommand(StrSQL, DBdata, DBdataTran)
                            dbRecordCommand2.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
                            dbRecordCommand2.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                            dbRecordCommand2.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                            ' Anything other than exactly one inserted row aborts the routine, and
                            ' the wrapper rolls back the rows already inserted.
                            If dbRecordCommand2.ExecuteNonQuery() <> 1 Then

                                Throw New Exception("er_InserisciInfoDoganaVent")
                            End If
                            'carico hash
                            If HashBolleDoganali.ContainsKey((ReadRecord2("T$BOLLD") & "").Trim) = False Then
                                Dim ListaMotori As New ArrayList
                                ListaMotori.Add((Dr.Item("T$ITEM") & "").Trim)
                                HashBolleDoganali.Add((ReadRecord2("T$BOLLD") & "").Trim, ListaMotori)
                            Else
                                Dim ListaMotori As ArrayList = HashBolleDoganali.Item((ReadRecord2("T$BOLLD") & "").Trim)
                                If ListaMotori.Contains((Dr.Item("T$ITEM") & "").Trim) = False Then
                                    ListaMotori.Add((Dr.Item("T$ITEM") & "").Trim)
                                End If
                            End If

                        End While
                        ' The reader must be closed before the next pair opens a new one on the
                        ' same connection.
                        ReadRecord2.Close()
                    Next
                End If
            End If


            'aggiornamento note
            Dim StrInfoDoganale As String = ""
            ' Builds one line per bill, such as "Bolla Doganale: B7 Codici Motori: M1,M2", and
            ' ends each with a newline.
            For Each keyval In HashBolleDoganali
                StrInfoDoganale = StrInfoDoganale & "Bolla Doganale: " & keyval.Key
                If keyval.Value Is Nothing = False AndAlso keyval.Value.Count > 0 Then
                    StrInfoDoganale = StrInfoDoganale & " Codici Motori: "
                    For Each Cod As String In keyval.Value
                        StrInfoDoganale = StrInfoDoganale & Cod & ","
                    Next
                    ' Removes the comma left after the last item code. Trim acts on the whole text
                    ' built so far, but earlier lines end in a newline followed by more text, so
                    ' only the end of the current line is affected.
                    If Trim(StrInfoDoganale).EndsWith(",") Then StrInfoDoganale = StrInfoDoganale.Trim.TrimEnd(CType(",", Char))
                End If
                StrInfoDoganale = StrInfoDoganale & Environment.NewLine
            Next

            ' The note is written only when at least one customs bill was found.
            If Trim(StrInfoDoganale) <> "" Then
                'inseriamo una nota a riga di prelievo ad uso interno con informazioni da parte delle bolle doganali.
                If Not InserisciNotaRigaDDT(DBdata, DBdataTran, Prodotto.Chiave, Prodotto.ChiaveDDT, StrInfoDoganale, FunzioniCommenti.TipoNota.Utente, True, False) Then
                    Throw New Exception("er_InserisciNotaRigaDDT_" & Prodotto.Chiave)
                End If
            End If

            ' Closed here on success; the Finally block closes it again only if it is still open
            ' after an error.
            DBdataAzienda2.Close()

            'ok finito torno true
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdataAzienda2.State <> ConnectionState.Closed Then DBdataAzienda2.Close()
        End Try
    End Function
#End Region

End Class
