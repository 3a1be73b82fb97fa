' Manages pending warehouse movements, which are rows in dt_maga_movs tied to the current
' Login.SessionID, and keeps asset assignment data in line with warehouse movements. Most
' operations come in pairs. An outer overload opens its own connection on Login.DBAziendaString,
' begins a transaction, calls the overload that takes a connection and transaction, then commits,
' or rolls back when that call returns False. Inner overloads report failure by logging the
' exception and returning False instead of throwing, so every caller must check the Boolean.
' Creating pending rows first deletes all rows of the session and then copies the movements found
' for an accounting movement. The two asset functions look up product and employee data on a
' private connection but read and write asset data through the caller's connection and
' transaction, so the caller decides commit or rollback.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports TelnoVan.XmlConfigLoader
Imports Ionic.Zip
Imports System.Linq
Imports Excel=OfficeOpenXml
Imports Siberix.ReportWriter

Partial Public Class FunzioniMagazzino

#Region " Dichiarazioni "

#End Region

#Region " Elementi "

    ''' <summary>
    ''' Points an asset at an employee using a movement date, and only moves the assignment forward.
    ''' If the stored assignment date is 120 and DataMovimento is 100, nothing is written. With
    ''' DataMovimento 120 or 130, the employee code and that date are written. Returns True also
    ''' when nothing was done: the product is not an asset, the element is not an HR employee, or no
    ''' asset record exists.
    ''' </summary>
    Public Function ImpostaElementoCespiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal CodiceElemento As String, ByVal DataMovimento As Integer) As Boolean
        ' This private connection serves the product and employee lookups. It is not part of the
        ' caller's transaction and is closed in Finally on every path.
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniCespiti As New FunzioniCespiti(Login)
            ' An empty product code means the product was not found. The thrown exception is
            ' caught below, logged and turned into False before anything is written.
            Dim DatiProdotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DB, Prodotto, False, False)

            ' Appending an empty string turns a Nothing code into "", so Trim cannot fail on a
            ' missing value.
            If (DatiProdotto.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & Prodotto)
            End If
            ' Products not flagged as assets skip all asset work and the function still returns
            ' True.
            If DatiProdotto.Cespite Then
                ' Controllo che l'elemento sia un dipendente e lo imposto come assegnatario
                Dim DatiElementoDipendente As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementiDipendenti(DB, CodiceElemento, TipologiaElemento.HR)

                If (DatiElementoDipendente.Codice & "").Trim <> "" Then

                    ' Prelevo il prodotto come cespite
                    Dim UsaDitta As Boolean = True
                    Dim GestioneCespiti As Dictionary(Of String, String)
                    ' UsaDitta defaults to True. A non-empty USADITTA entry in the GestioneCespiti
                    ' parameters overrides it. Text that Boolean.Parse does not accept as true or
                    ' false throws, and the function then returns False.
                    GestioneCespiti = Utility.GetParameters("GestioneCespiti", "", True)
                    If GestioneCespiti.ContainsKey("USADITTA") AndAlso GestioneCespiti("USADITTA") <> "" Then
                        UsaDitta = Boolean.Parse(GestioneCespiti("USADITTA"))
                    End If
                    ' The asset header is read through the caller's connection and transaction, so
                    ' the read sees changes already made earlier in that same transaction.
                    Dim DatiTestataCespite As FunzioniCespiti.Cespite = FunzioniCespiti.PrelevaCespite(DBdata, DBdataTran, DatiProdotto.Codice, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                    ' When no asset record exists, nothing is created here.
                    ' AssegnaCespiteaUltimoDipendente creates one in that case.
                    If (DatiTestataCespite.CodiceProdotto & "").Trim <> "" Then

                        'Se la data di assegnazione che sto imponendo ora è minore dell'eventuale assegnazione tardiva imposta lascio quella imposta manualmente e non sovrascrivo
                        If DataMovimento >= DatiTestataCespite.DataAssegnazione Then
                            ' A failed update throws into the catch below, which returns False.
                            ' Undoing the caller's transaction is left to the caller.
                            If Not FunzioniCespiti.ModificaDatiAssegnazioneCespite(DBdata, DBdataTran, DatiTestataCespite.CodiceProdotto, UsaDitta, DatiElementoDipendente.Codice, DataMovimento) Then Throw New Exception("er_ModificaDatiAssegnazioneCespite_" & DatiTestataCespite.CodiceProdotto & "_" & DatiElementoDipendente.Codice)
                        End If

                    End If

                End If
            End If

            ' The Finally block also closes the lookup connection when an exception skipped this
            ' line.
            DB.Close()
            Return True
        Catch ex As Exception
            ' No rollback here, because the only transaction involved belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes an asset's assignee from the most recent assignment, temporary assignment,
    ''' unassignment or temporary unassignment movement of the product in dt_maga_mov. If the asset
    ''' record is missing, it creates the record without any assignment. Uses the same
    ''' lookup-connection, UsaDitta and error-handling pattern as ImpostaElementoCespiti.
    ''' </summary>
    Public Function AssegnaCespiteaUltimoDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String) As Boolean
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniCespiti As New FunzioniCespiti(Login)
            ' A product that is not found makes the function return False through the catch, with
            ' no asset writes.
            Dim DatiProdotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DB, Prodotto, False, False)

            If (DatiProdotto.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & Prodotto)
            End If
            If DatiProdotto.Cespite Then

                ' Prelevo il prodotto come cespite
                Dim UsaDitta As Boolean = True
                Dim GestioneCespiti As Dictionary(Of String, String)
                ' Same USADITTA override as in ImpostaElementoCespiti. Text that Boolean.Parse
                ' rejects ends in False.
                GestioneCespiti = Utility.GetParameters("GestioneCespiti", "", True)
                If GestioneCespiti.ContainsKey("USADITTA") AndAlso GestioneCespiti("USADITTA") <> "" Then
                    UsaDitta = Boolean.Parse(GestioneCespiti("USADITTA"))
                End If
                Dim DatiTestataCespite As FunzioniCespiti.Cespite = FunzioniCespiti.PrelevaCespite(DBdata, DBdataTran, DatiProdotto.Codice, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                'Se il cespite non esiste lo creo senza asseganzioni
                If (DatiTestataCespite.CodiceProdotto & "").Trim = "" Then
                    ' The new asset takes the product code and description, with every other field
                    ' empty, zero or False. DatiTestataCespite is not read again after this
                    ' insert, so the block below is skipped for a freshly created asset and it
                    ' stays unassigned.
                    If Not FunzioniCespiti.InserisciCespite(DBdata, DBdataTran, DatiProdotto.Codice, "", "", DatiProdotto.Descrizione, False, 0, "", "", False, "", "", 0, 0, 0, "", "", "", 0, 0, 0, 0, 0, "", "", False, 0, "", "", "", UsaDitta) Then Throw New Exception("er_InserisciCespite " & DatiProdotto.Codice)
                End If

                ' Runs only for an asset that already existed before this call.
                If (DatiTestataCespite.CodiceProdotto & "").Trim <> "" Then

                    ' These keep 0 and an empty string when the query returns no rows, and the
                    ' condition below depends on those defaults.
                    Dim DataUltimoMovimentoCespite As Integer = 0
                    Dim ElementoUltimoMovimentoCespite As String = ""

                    Dim QUERY_Str As String
                    ' The WHERE clause starts with the condition built by Utility.SQL_DittaStato
                    ' on column DITTA. The product is bound through the single ? placeholder.
                    QUERY_Str = "SELECT CHIAVE,CODICEELEMENTO,DATA FROM dt_maga_mov WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")

                    'Prodotto
                    QUERY_Str &= " AND PRODOTTO = ?"

                    ' Cerco movimenti di assegnazione/disassegnazione/assegnazione temporanea/disassegnazione temporanea
                    QUERY_Str &= " AND CAUSALE IN ("
                    ' The subquery maps the four default virtual-warehouse cespite causal codes to
                    ' the CAUSALE values configured in an_causalimaga_default, so movements are
                    ' matched by configured causal rather than by fixed codes.
                    QUERY_Str &= "     SELECT CAUSALE FROM an_causalimaga_default"
                    QUERY_Str &= "     WHERE CODICE IN ('" & FunzioniMagazzino.CausaleMovimentoMagazzinoVirtualeDefault.AssegnazioneCespite & "', '" & FunzioniMagazzino.CausaleMovimentoMagazzinoVirtualeDefault.AssegnazioneTemporaneaCespite & "', '" & FunzioniMagazzino.CausaleMovimentoMagazzinoVirtualeDefault.DisassegnazioneCespite & "', '" & FunzioniMagazzino.CausaleMovimentoMagazzinoVirtualeDefault.DisassegnazioneTemporaneaCespite & "')"
                    QUERY_Str &= " )"

                    'Ordine
                    QUERY_Str &= " ORDER BY PRODOTTO, DATA DESC,CHIAVE DESC"

                    ' The query runs on the caller's connection and transaction, so movements
                    ' inserted earlier in that transaction are included.
                    Dim CMD As New OdbcCommand(QUERY_Str, DBdata, DBdataTran)
                    CMD.Parameters.AddWithValue("@PRODOTTO", DatiProdotto.Codice & "")
                    Dim DA As New OdbcDataAdapter(CMD)
                    Dim DT As New DataTable
                    DA.Fill(DT)
                    ' Only the first row is read, which is the latest movement because of the
                    ' ORDER BY. The loop exits right after it.
                    For Each row In DT.Rows
                        DataUltimoMovimentoCespite = row("DATA")
                        ElementoUltimoMovimentoCespite = row("CODICEELEMENTO")
                        Exit For
                    Next

                    'Se la data di assegnazione che sto imponendo ora è minore dell'eventuale assegnazione tardiva imposta lascio quella imposta manualmente e non sovrascrivo
                    If Not (Utility.IsDate(DataUltimoMovimentoCespite) OrElse (ElementoUltimoMovimentoCespite & "").Trim <> "") OrElse DatiTestataCespite.DataAssegnazione <= DataUltimoMovimentoCespite Then
                        ' The causal of the latest movement is not checked. The element and date
                        ' of an unassignment movement are written the same way as those of an
                        ' assignment.
                        If Not FunzioniCespiti.ModificaDatiAssegnazioneCespite(DBdata, DBdataTran, DatiTestataCespite.CodiceProdotto, UsaDitta, ElementoUltimoMovimentoCespite, DataUltimoMovimentoCespite) Then Throw New Exception("er_ModificaDatiAssegnazioneCespite_" & DatiTestataCespite.CodiceProdotto)
                    End If
                End If
            End If

            ' Returns True also for non-asset products and for newly created assets, where no
            ' assignment is written.
            DB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

#End Region

#Region "Movimenti magazzino in sospeso"

#Region "Database"

#Region "Create"

    ''' <summary>
    ''' Runs the create step inside its own transaction. If the inner call fails, the deletion of
    ''' the session's old pending rows is rolled back together with any partial inserts.
    ''' </summary>
    Public Function CreaMovimentiMagazzinoInSospeso(ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction

            If Not CreaMovimentiMagazzinoInSospeso(DB, DBTran, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile) Then Throw New Exception("er_CreaMovimentiContabiliSospesi")

            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the session's pending rows from an accounting movement. The existing rows are
    ''' deleted first, so calling this twice leaves one copy, not duplicates. On failure it only
    ''' logs and returns False. Undoing the deletion depends on the caller rolling back the
    ''' transaction.
    ''' </summary>
    Public Function CreaMovimentiMagazzinoInSospeso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String) As Boolean
        Try

            'Elimino i movimenti magazzino in sospeso relativi alla sessione
            If Not EliminaMovimentiMagazzinoInSospeso(DBdata, DBdataTran) Then Throw New Exception("er_EliminaMovimentiMagazzinoInSospeso")

            ' The warehouse movements are looked up by the accounting movement number alone. If
            ' the lookup returns Nothing, For Each throws and the function returns False.
            Dim AM_MovimentiMagazzinoInSospeso As ArrayList = RecuperaMovimentiMagazzinoDaMovimentoContabile(DBdata, DBdataTran, RiferimentoNumeroMovimentoContabile)
            For Each MovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino In AM_MovimentiMagazzinoInSospeso
                ' Each movement becomes one pending row. Its RiferimentoChiaveDettaglioCommessa
                ' fills the row-reference argument. Lot keys are 0 and the note is empty. A single
                ' failed insert stops the loop and returns False, leaving earlier inserts to the
                ' caller's transaction.
                If Not InserisciRigaMovimentoMagazzinoInSospeso(DBdata, _
                                                                  DBdataTran, _
                                                                  MovimentoMagazzino.Magazzino, _
                                                                  MovimentoMagazzino.Prodotto, _
                                                                  MovimentoMagazzino.Causale, _
                                                                  MovimentoMagazzino.Segno, _
                                                                  MovimentoMagazzino.UnitaMisura, _
                                                                  MovimentoMagazzino.Quantita, _
                                                                  MovimentoMagazzino.Prezzo, _
                                                                  MovimentoMagazzino.Data, _
                                                                  MovimentoMagazzino.TipoElemento, _
                                                                  MovimentoMagazzino.CodiceElemento, _
                                                                  MovimentoMagazzino.ChiaveDDT, _
                                                                  MovimentoMagazzino.ChiaveFattura, _
                                                                  MovimentoMagazzino.ChiaveRigaFattura, _
                                                                  MovimentoMagazzino.TipoFattura, _
                                                                  MovimentoMagazzino.NumeroFattura, _
                                                                  MovimentoMagazzino.DataFattura, _
                                                                  MovimentoMagazzino.RiferimentoNumeroMovimentoContabile, _
                                                                  MovimentoMagazzino.RiferimentoChiaveDettaglioCommessa, _
                                                                  0, _
                                                                  0, _
                                                                  "") Then Throw New Exception("er_InserisciMovimentoContabileInSospeso")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Convenience overload without a transaction. It passes Nothing as the transaction so the
    ''' command is built on the connection alone.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoInSospesoDaMovimentoContabile(ByRef DBData As OdbcConnection, ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String) As ArrayList
        Try
            Return RecuperaMovimentiMagazzinoInSospesoDaMovimentoContabile(DBData, Nothing, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the pending rows of the current company and session that have an empty STATO and
    ''' match both accounting references. The result is an empty list when nothing matches, and
    ''' Nothing when an error occurs.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoInSospesoDaMovimentoContabile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String) As ArrayList
        Try
            Dim AM_MovimentiMagazzinoInSospeso As New ArrayList

            ' Filtering on SESSIONID keeps rows staged by other sessions out of the result, even
            ' when they carry the same accounting references.
            Dim QUERY_Str As String = "SELECT * FROM dt_maga_movs WHERE DITTA=? AND STATO='' AND RIFNUMMOVCONTABILE=? AND RIFRIGAMOVCONTABILE=? AND SESSIONID=?"

            Dim CMD As OdbcCommand = Nothing
            ' The command is attached to the transaction only when the caller supplied one.
            If DBDataTran Is Nothing Then
                CMD = New OdbcCommand(QUERY_Str, DBData)
            Else
                CMD = New OdbcCommand(QUERY_Str, DBData, DBDataTran)
            End If
            ' ODBC binds ? placeholders by position, not by name. These four parameters must be
            ' added in the same order as DITTA, RIFNUMMOVCONTABILE, RIFRIGAMOVCONTABILE and
            ' SESSIONID appear in the query.
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CMD.Parameters.AddWithValue("@RIFNUMMOVCONTABILE", RiferimentoNumeroMovimentoContabile & "")
            CMD.Parameters.AddWithValue("@RIFRIGAMOVCONTABILE", RiferimentoRigaMovimentoContabile & "")
            CMD.Parameters.AddWithValue("@SESSIONID", Login.SessionID & "")

            Dim DA As New OdbcDataAdapter(CMD)
            Dim DT As New DataTable
            DA.Fill(DT)

            For Each row As DataRow In DT.Rows
                ' RiempiStrutturaMovimentoMagazzino turns each DataRow into a MovimentoMagazzino
                ' before it is added to the list.
                AM_MovimentiMagazzinoInSospeso.Add(RiempiStrutturaMovimentoMagazzino(row))
            Next

            Return AM_MovimentiMagazzinoInSospeso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Standalone insert in its own transaction. The invoice row key is fixed to 0 and the invoice
    ''' type to FATTURA_VENDITA, which the inner overload stores as 'F'.
    ''' </summary>
    Public Function InserisciRigaMovimentoMagazzinoInSospeso(ByVal Magazzino As String, _
                                                            ByVal Prodotto As String, _
                                                            ByVal Causale As String, _
                                                            ByVal Segno As String, _
                                                            ByVal UnitaMisura As String, _
                                                            ByVal Quantita As Double, _
                                                            ByVal Prezzo As Double, _
                                                            ByVal Data As Integer, _
                                                            ByVal TipoElemento As String, _
                                                            ByVal CodiceElemento As String, _
                                                            ByVal ChiaveDDT As Integer, _
                                                            ByVal ChiaveFattura As Integer, _
                                                            ByVal NumeroFattura As String, _
                                                            ByVal DataFattura As Integer, _
                                                            ByVal RiferimentoNumeroMovimentoContabile As String, _
                                                            ByVal RiferimentoRigaMovimentoContabile As String, _
                                                            ByVal ChiaveLotto As Integer, _
                                                            ByVal ChiaveTestataLotto As Integer, _
                                                            ByVal Nota As String) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction

            If Not InserisciRigaMovimentoMagazzinoInSospeso(DB, _
                                                            DBTran, _
                                                            Magazzino, _
                                                            Prodotto, _
                                                            Causale, _
                                                            Segno, _
                                                            UnitaMisura, _
                                                            Quantita, _
                                                            Prezzo, _
                                                            Data, _
                                                            TipoElemento, _
                                                            CodiceElemento, _
                                                            ChiaveDDT, _
                                                            ChiaveFattura, _
                                                            0, _
                                                            TelnoVan.TelnoVan.TipoFattura.FATTURA_VENDITA, _
                                                            NumeroFattura, _
                                                            DataFattura, _
                                                            RiferimentoNumeroMovimentoContabile, _
                                                            RiferimentoRigaMovimentoContabile, _
                                                            ChiaveLotto, _
                                                            ChiaveTestataLotto, _
                                                            Nota) Then Throw New Exception("er_InserisciRigaMovimentoContabileInSospeso")

            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one pending row for the current session and company. Its key comes from the
    ''' table-wide maximum, and most order, DDT-detail and job fields are fixed to zero or empty.
    ''' </summary>
    Public Function InserisciRigaMovimentoMagazzinoInSospeso(ByRef DBdata As OdbcConnection, _
                                                            ByRef DBdataTran As OdbcTransaction, _
                                                            ByVal Magazzino As String, _
                                                            ByVal Prodotto As String, _
                                                            ByVal Causale As String, _
                                                            ByVal Segno As String, _
                                                            ByVal UnitaMisura As String, _
                                                            ByVal Quantita As Double, _
                                                            ByVal Prezzo As Double, _
                                                            ByVal Data As Integer, _
                                                            ByVal TipoElemento As String, _
                                                            ByVal CodiceElemento As String, _
                                                            ByVal ChiaveDDT As Integer, _
                                                            ByVal ChiaveFattura As Integer, _
                                                            ByVal ChiaveRigaFattura As Integer, _
                                                            ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                            ByVal NumeroFattura As String, _
                                                            ByVal DataFattura As Integer, _
                                                            ByVal RiferimentoNumeroMovimentoContabile As String, _
                                                            ByVal RiferimentoRigaMovimentoContabile As String, _
                                                            ByVal ChiaveLotto As Integer, _
                                                            ByVal ChiaveTestataLotto As Integer, _
                                                            ByVal Nota As String) As Boolean
        Try
            ' The key is the highest existing CHIAVE plus one, read inside the caller's
            ' transaction. On an empty table MAX returns NULL, which becomes "" and leaves Chiave
            ' at 1. With a maximum of 41 the new key is 42.
            Dim Chiave As Integer = 1
            ' The FOR UPDATE select and the insert run in the same transaction, so the key is read
            ' and used without a commit in between.
            Dim QUERY_Str = "SELECT MAX(CHIAVE) FROM dt_maga_movs FOR UPDATE"
            Dim CMD As New OdbcCommand(QUERY_Str, DBdata, DBdataTran)
            Dim LastKey As String = CMD.ExecuteScalar() & ""
            If LastKey <> "" Then Chiave = Integer.Parse(LastKey) + 1
            ' The column list and the VALUES list built below must match in count and order. A
            ' column added here needs its value appended at the same position, or values shift
            ' into the wrong columns.
            QUERY_Str = "INSERT INTO dt_maga_movs (SESSIONID,INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,MAGAZZINO,PRODOTTO,CAUSALE,SEGNO,UM,QUANTITA,PREZZO,DATA,TIPOELEMENTO,CODICEELEMENTO,CHIAVEDDT,CHIAVERIGADDT,TIPODDT,NUMERODDT,DATADDT,CHIAVEFATTURA,CHIAVERIGAFATTURA,TIPOFATTURA,NUMEROFATTURA,DATAFATTURA,RIFNUMMOVCONTABILE,RIFRIGAMOVCONTABILE,CHIAVEORDINE,TIPOORDINE,CHIAVERIGAORDINE,NUMEROORDINE,DATAORDINE,CODICECOMMESSA,CHIAVEDETTAGLIORIGACOMMESSA,CHIAVEMOVIMENTOORIGINE,VOCEDICOSTO,CHIAVECOLLEGAMENTOMOVIMENTI,CHIAVELOTTO,CHIAVETESTATALOTTO,CHIAVEPRELIEVO,CHIAVECONTROLLOQ,NOTA,ANALIZZATO,"
            QUERY_Str &= "VAAG1,VAAG2,VAAG3,VATOT)"
            ' Only SESSIONID, PWUTENTE and PWPROGRAMMA are ? placeholders, bound positionally
            ' below in that order. Every other value is written into the SQL text.
            QUERY_Str &= " VALUES(?,"       'SESSIONID
            ' A new row starts with INUSE 0 and empty user and program in-use fields.
            QUERY_Str &= "0,'','',"               'INUSE,USERINUSE,PRGINUSE
            QUERY_Str &= "CURRENT_TIMESTAMP,?,?," 'PWDATA,PWUTENTE,PWPROGRAMMA,
            ' Text values are passed through Utility.ValidateString with MatchType.SQL before
            ' being placed between single quotes. STATO is always empty, which the select above
            ' relies on.
            QUERY_Str &= "'" & Utility.ValidateString(Login.Azienda, MatchType.SQL) & "','',"  'DITTA,STATO
            QUERY_Str &= "" & Chiave & ","                 'CHIAVE
            QUERY_Str &= "'" & Utility.ValidateString(Magazzino, MatchType.SQL) & "'," 'MAGAZZINO
            QUERY_Str &= "'" & Utility.ValidateString(Prodotto, MatchType.SQL) & "'," 'PRODOTTO
            QUERY_Str &= "'" & Utility.ValidateString(Causale, MatchType.SQL) & "'," 'CAUSALE
            QUERY_Str &= "'" & Utility.ValidateString(Segno, MatchType.SQL) & "'," 'SEGNO
            QUERY_Str &= "'" & Utility.ValidateString(UnitaMisura, MatchType.SQL) & "'," 'UM
            ' The value is rounded to 6 decimals and formatted with the current culture, and any
            ' comma is turned into a dot so the SQL literal parses. For example, 2.1234567 under a
            ' comma-decimal culture becomes "2,123457" and then "2.123457".
            QUERY_Str &= "" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & "," 'QUANTITA
            QUERY_Str &= "" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & "," 'PREZZO
            ' Dates are integers and are written as plain numbers.
            QUERY_Str &= "" & Data & ","                 'DATA
            QUERY_Str &= "'" & Utility.ValidateString(TipoElemento, MatchType.SQL) & "'," 'TIPOELEMENTO
            QUERY_Str &= "'" & Utility.ValidateString(CodiceElemento, MatchType.SQL) & "'," 'CODICEELEMENTO

            ' Only the DDT key is kept. The DDT row, type, number and date are always stored as
            ' zero or empty.
            QUERY_Str &= "" & ChiaveDDT & ","                     'CHIAVEDDT
            QUERY_Str &= "0,"                        'CHIAVERIGADDT
            QUERY_Str &= "'',"                       'TIPODDT
            QUERY_Str &= "'',"                       'NUMERODDT
            QUERY_Str &= "0,"                        'DATADDT

            QUERY_Str &= "" & ChiaveFattura & ","                     'CHIAVEFATTURA
            QUERY_Str &= "" & ChiaveRigaFattura & ","                     'CHIAVERIGAFATTURA
            ' Any TipoFattura value not listed, like TUTTI, stores an empty invoice type.
            Select Case TipoFattura
                Case TelnoVan.TelnoVan.TipoFattura.TUTTI
                    QUERY_Str &= "'',"                       'TIPOFATTURA
                Case TelnoVan.TelnoVan.TipoFattura.FATTURA_VENDITA
                    QUERY_Str &= "'F',"                       'TIPOFATTURA
                Case TelnoVan.TelnoVan.TipoFattura.FATTURA_ACQUISTO
                    QUERY_Str &= "'V',"                       'TIPOFATTURA
                Case TelnoVan.TelnoVan.TipoFattura.NOTA_CREDITO_VENDITA
                    QUERY_Str &= "'N',"                       'TIPOFATTURA
                Case Else
                    QUERY_Str &= "'',"                       'TIPOFATTURA
            End Select
            QUERY_Str &= "'" & Utility.ValidateString(NumeroFattura, MatchType.SQL) & "'," 'NUMEROFATTURA
            QUERY_Str &= "" & DataFattura & ","                     'DATAFATTURA

            QUERY_Str &= "'" & Utility.ValidateString(RiferimentoNumeroMovimentoContabile, MatchType.SQL) & "'," 'RIFNUMMOVCONTABILE
            QUERY_Str &= "'" & Utility.ValidateString(RiferimentoRigaMovimentoContabile, MatchType.SQL) & "'," 'RIFRIGAMOVCONTABILE

            ' Order references are always zero or empty for pending rows.
            QUERY_Str &= "0,"                       'CHIAVEORDINE
            QUERY_Str &= "'',"                       'TIPOORDINE
            QUERY_Str &= "0,"                        'CHIAVERIGAORDINE
            QUERY_Str &= "'',"                       'NUMEROORDINE
            QUERY_Str &= "0,"                        'DATAORDINE

            ' Job, cost item and movement-link fields are fixed to zero or empty.
            QUERY_Str &= "''," 'CODICECOMMESSA
            QUERY_Str &= "0," 'CHIAVEDETTAGLIORIGACOMMESSA
            QUERY_Str &= "0," 'CHIAVEMOVIMENTOORIGINE
            QUERY_Str &= "''," 'VOCEDICOSTO
            QUERY_Str &= "0," 'CHIAVECOLLEGAMENTOMOVIMENTI

            ' The lot keys are the only optional references taken from the arguments. The pick and
            ' quality-check keys stay 0.
            QUERY_Str &= "" & ChiaveLotto & "," 'CHIAVELOTTO
            QUERY_Str &= "" & ChiaveTestataLotto & "," 'CHIAVETESTATALOTTO
            QUERY_Str &= "0," 'CHIAVEPRELIEVO
            QUERY_Str &= "0," 'CHIAVECONTROLLOQ

            ' Appending an empty string turns a Nothing note into "" before validation.
            QUERY_Str &= "'" & Utility.ValidateString(Nota & "", MatchType.SQL) & "'," 'NOTA

            QUERY_Str &= "0," 'ANALIZZATO

            ' The four variant columns VAAG1, VAAG2, VAAG3 and VATOT are all set to 0.
            QUERY_Str &= "0,0,0,0)" 'VARIANTI


            CMD = New OdbcCommand(QUERY_Str, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@SESSIONID", Login.SessionID & "")
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Anything other than exactly one inserted row counts as failure. The function then
            ' returns False and leaves the transaction to its caller.
            If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciMovimentoMagazzino")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Standalone update in its own transaction, committed only when exactly one row changes.
    ''' </summary>
    Public Function ModificaRigaMovimentoMagazzinoInSospeso(ByVal Chiave As Integer, ByVal Quantita As Double, ByVal Prezzo As Double) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction

            If Not ModificaRigaMovimentoMagazzinoInSospeso(DB, DBTran, Chiave, Quantita, Prezzo) Then Throw New Exception("er_ModificaRigaMovimentoMagazzinoInSospeso")

            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes the quantity and price of one pending row and refreshes the audit fields with the
    ''' current user and program.
    ''' </summary>
    Public Function ModificaRigaMovimentoMagazzinoInSospeso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Quantita As Double, ByVal Prezzo As Double) As Boolean
        Try
            Dim QUERY_Str As String
            QUERY_Str = "UPDATE dt_maga_movs"
            QUERY_Str &= " SET PWDATA=CURRENT_TIMESTAMP,"
            QUERY_Str &= " PWUTENTE=?,"
            QUERY_Str &= " PWPROGRAMMA=?,"
            ' Quantity keeps 6 decimals while price is rounded to 4 here, unlike the insert, which
            ' keeps 6 for both. A price of 1.234567 is stored as 1.2346. The comma-to-dot
            ' replacement has the same culture reason as in the insert.
            QUERY_Str &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            QUERY_Str &= " PREZZO=" & Math.Round(Prezzo, 4).ToString.Replace(",", ".")
            ' The row is matched by CHIAVE alone. The insert allocates that key across the whole
            ' table, so no session or company filter is applied.
            QUERY_Str &= " WHERE CHIAVE=" & Chiave
            ' PWUTENTE and PWPROGRAMMA are bound positionally in the order of their ?
            ' placeholders.
            Dim CMD As New OdbcCommand(QUERY_Str, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' A key that matches no row gives zero affected rows, which throws and returns False.
            If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRigaMovimentoMagazzinoInSospeso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Standalone deletion of one pending row by key, with rollback when the inner call fails.
    ''' </summary>
    Public Function EliminaRigaMovimentoMagazzinoInSospeso(ByVal Chiave As Integer) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction

            If Not EliminaRigaMovimentoMagazzinoInSospeso(DB, DBTran, Chiave) Then Throw New Exception("er_EliminaRigaMovimentoContabileInSospeso")

            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one pending row by key through Utility.DeleteRecord. Any count other than 1,
    ''' including 0 for a missing key, becomes False.
    ''' </summary>
    Public Function EliminaRigaMovimentoMagazzinoInSospeso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim CondizioniWhere As New Specialized.StringCollection
            CondizioniWhere.Add("CHIAVE=" & Chiave)
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_movs", CondizioniWhere, True) = 1 Then Throw New Exception("er_EliminaRigaMovimentoMagazzinoInSospeso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone deletion of all pending rows of the current session in its own transaction.
    ''' </summary>
    Public Function EliminaMovimentiMagazzinoInSospeso() As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction

            If Not EliminaMovimentiMagazzinoInSospeso(DB, DBTran) Then Throw New Exception("er_EliminaMovimentiMagazzinoInSospeso")

            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears every pending row of the current session. The deleted count is not checked, so a
    ''' session with no rows still returns True, and creation can call this unconditionally.
    ''' </summary>
    Public Function EliminaMovimentiMagazzinoInSospeso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Boolean
        Try
            Dim CondizioniWhere As New Specialized.StringCollection
            ' The session id is placed in quotes directly in the condition rather than bound as a
            ' parameter.
            CondizioniWhere.Add("SESSIONID='" & Login.SessionID & "'")
            Dim int As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_maga_movs", CondizioniWhere, True)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
#End Region

    ''' <summary>
    ''' Confirms the pending changes for an accounting movement and its invoice, protocol, element,
    ''' currency and exchange-rate data. It opens its own transaction and delegates to the overload
    ''' that takes a connection and transaction. The work is committed only when that call returns
    ''' True and rolled back otherwise.
    ''' </summary>
    Public Function ConfermaModificheMovimentiMagazzinoInSospeso(ByVal RiferimentoNumeroMovimentoContabile As String, _
                                                                 ByVal RiferimentoRigaMovimentoContabile As String, _
                                                                 ByVal NumeroFattura As String, _
                                                                 ByVal DataFattura As Integer, _
                                                                 ByVal Protocollo As String, _
                                                                 ByVal TipoElemento As String, _
                                                                 ByVal CodiceElemento As String, _
                                                                 ByVal Valuta As String, _
                                                                 ByVal Cambio As Double) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction

            If Not ConfermaModificheMovimentiMagazzinoInSospeso(DB, DBTran, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile, NumeroFattura, DataFattura, Protocollo, TipoElemento, CodiceElemento, Valuta, Cambio) Then Throw New Exception("er_ConfermaModificheMovimentiContabiliSospesi")

            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

#End Region

End Class
