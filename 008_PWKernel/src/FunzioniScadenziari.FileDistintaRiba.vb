' Deletes a bank-receipt (RIBA) batch and writes the batch's bank file. Each public entry point
' comes in overloads: the outer ones open the company connection and transaction, and commit or
' roll back around the inner one, which works only on connections it is given. Deletion resets the
' linked schedule rows, refreshes invoice payment status, removes linked payment lists and, if
' asked, the accounting entry, and deletes the batch header last. File generation writes an ASCII
' text file with one IB header, a group of records for each effect, and an EF footer. A running
' line count, a progressive number and an amount total are passed by reference through the record
' writers, and the footer uses them.
Imports System.Data.Odbc
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports TelnoVan
Imports System.Web

Partial Public Class FunzioniScadenziari

#Region "Gestione attributi finanziari"

    ''' <summary>
    ''' Wrapper that opens its own company connection and transaction around the inner check. It
    ''' returns False after logging and rolling back on any exception.
    ''' </summary>
    Public Function ControllaEliminaDistintaRiba(ByVal ChiaveDistinta As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing
        Dim ret As Boolean
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DbdataTran = DBdata.BeginTransaction
            ret = Me.ControllaEliminaDistintaRiba(DBdata, DbdataTran, ChiaveDistinta)
            ' The check only reads, so the commit just ends the transaction it opened.
            DbdataTran.Commit()
            DBdata.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DbdataTran Is Nothing Then DbdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts schedule rows in dt_scad tied to the batch whose PAGAMENTO is anything but 'I'. The
    ''' batch is deletable only when that count is zero. An exception is logged and also yields
    ''' False, so callers cannot tell a failure from "not deletable".
    ''' </summary>
    Public Function ControllaEliminaDistintaRiba(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDistinta As String) As Boolean
        Try
            Dim Sql As String
            Dim CMD As OdbcCommand

            Sql = "SELECT COUNT(*) FROM  dt_scad " & _
                  " WHERE CHIAVEDISTINTA =?" & _
                  " AND PAGAMENTO <>'I'"
            CMD = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Appending "" turns a Nothing key into an empty string, so the parameter is never
            ' null.
            CMD.Parameters.AddWithValue("?", ChiaveDistinta & "")
            ' ExecuteScalar returns an Object, and the comparison with 0 relies on VB late-bound
            ' conversion of the count.
            If CMD.ExecuteScalar() = 0 Then Return True

            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper: a False from the inner delete is turned into an exception so the catch rolls back
    ''' every step done so far on the shared transaction.
    ''' </summary>
    Public Function EliminaDistintaRiba(ByVal ChiaveDistinta As String, ByVal EliminaRegContabilita As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DbdataTran = DBdata.BeginTransaction
            If Not EliminaDistintaRiba(DBdata, DbdataTran, ChiaveDistinta, EliminaRegContabilita) Then Throw New Exception("er_EliminaDistintaRiba")
            DbdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DbdataTran Is Nothing Then DbdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs every step on the caller's connection and transaction and never commits. It returns
    ''' False on the first failure and leaves the rollback to the caller. The order is: read the
    ''' linked rows, reset them, refresh the invoices, remove payment lists, remove the accounting
    ''' entry, and delete the header last.
    ''' </summary>
    Public Function EliminaDistintaRiba(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDistinta As String, ByVal EliminaRegContabilita As Boolean) As Boolean
        Try
            Dim FunzioniContabilita As New FunzioniContabilita(Login)
            Dim regContRiba As Distinta
            Dim Sql As String
            Dim ElencoFatture As String
            Dim TipoScadenziario As TipoScadenziario
            Dim CmdRead As OdbcCommand
            Dim AdpRead As OdbcDataAdapter
            Dim Dati As DataTable

            ' A key of zero or less in the result means the batch was not found, and the deletion
            ' stops before touching anything.
            regContRiba = RecuperaDistinta(DBdata, DBdataTran, ChiaveDistinta)
            If regContRiba.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta_" & ChiaveDistinta)

            'recupero le scadenze legate alla distinta
            Sql = "SELECT CHIAVEFATTURA,TIPOSCADENZIARIO FROM  dt_scad" _
                & " WHERE CHIAVEDISTINTA = " & regContRiba.Chiave
            ' If no schedule row is linked, the invoice list stays empty and the scadenziario type
            ' keeps its Cliente default.
            ElencoFatture = ""
            TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente

            CmdRead = New OdbcCommand(Sql, DBdata, DBdataTran)
            AdpRead = New OdbcDataAdapter(CmdRead)
            Dati = New DataTable

            ' This read must come before the UPDATE below: the UPDATE sets CHIAVEDISTINTA to 0,
            ' after which the rows can no longer be found by batch key.
            AdpRead.Fill(Dati)

            Dim FunzioniElementi As New FunzioniElementi(Login)
            ' Builds a comma-separated list of invoice keys. For example, rows with invoices 12, 0
            ' and 15 give "12,0,15,". The type keeps only the last row's value, and that value is
            ' then used for every invoice.
            For Each row As Object In Dati.Rows
                'imposto lo stato delle scadenze in z (distinta eliminata)
                ElencoFatture &= row.Item("CHIAVEFATTURA") & ","
                TipoScadenziario = row.Item("TIPOSCADENZIARIO")
            Next

            ' Drops the trailing comma, turning "12,0,15," into "12,0,15".
            If ElencoFatture.EndsWith(",") Then ElencoFatture = ElencoFatture.Substring(0, ElencoFatture.Length - 1)

            ' Marks every linked schedule as 'Z' and detaches it from the batch by zeroing both
            ' batch key and batch date.
            Sql = "UPDATE dt_scad SET PAGAMENTO='Z',CHIAVEDISTINTA=0,DATADISTINTA=0" _
                  & " WHERE CHIAVEDISTINTA = " & regContRiba.Chiave
            CmdRead = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' If no bill was linked, nothing is updated and the deletion goes on.
            If CmdRead.ExecuteNonQuery < 0 Then
                Throw New Exception("er_EliminaDistintaRiba")
            End If

            'aggiorno lo stato di pagamento delle fatture della scadenza
            If ElencoFatture <> "" Then
                Dim VettElencoFatture() As String
                Dim CntFatture As Integer

                ' Duplicate keys are not removed, so an invoice referenced by several schedule
                ' rows is refreshed once per row.
                VettElencoFatture = ElencoFatture.Split(",")

                For CntFatture = 0 To VettElencoFatture.Length - 1
                    Select Case VettElencoFatture(CntFatture)
                        ' Empty entries and key 0 are schedule rows with no invoice, so there is
                        ' nothing to refresh.
                        Case "", "0"
                            'nothing to do
                        Case Else
                            ' Runs after the UPDATE above, so the refresh sees the schedules
                            ' already set to 'Z' and detached.
                            If Not AggiornaPagamentoFattura(DBdata, DBdataTran, VettElencoFatture(CntFatture), True, TipoScadenziario) Then Throw New Exception("er_AggiornaPagamentoFattura")
                    End Select
                Next
            End If

            'cerco se la distinta ha delle liste pagamento associate
            Dim ListaTestate As ArrayList = RecuperaListaTestataPagamentoDaChiaveDistinta(DBdata, DBdataTran, regContRiba.Chiave)

            'elimino le liste pagamento legate alla distinta
            For Each itemListaTest As TestataPagamento In ListaTestate
                'elimino la testata, la allego, aggiorno lo stato pagamento delle fatture
                If Not EliminaTestataPagamento(DBdata, DBdataTran, itemListaTest.Chiave, True) Then
                    Throw New Exception("er_EliminaTestataPagamento_" & itemListaTest.Chiave)
                End If
            Next

            'elimino la registrazione contabile associata alla distinta
            If regContRiba.KRegCont > 0 AndAlso EliminaRegContabilita Then
                If Not FunzioniContabilita.EliminaRegistrazione(DBdata, DBdataTran, regContRiba.KRegCont, True, False, False, False, False, True, False, False, False) Then
                    Throw New Exception("er_EliminaRegistrazione_Riba" & regContRiba.KRegCont)
                End If
            End If

            ' The header row goes last, so every earlier step could still read it by key.
            Sql = "DELETE FROM dt_scad_riba WHERE CHIAVE=" & regContRiba.Chiave
            CmdRead = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Zero affected rows means the header vanished in the meantime, which is treated as a
            ' failure so the caller rolls back.
            If CmdRead.ExecuteNonQuery <= 0 Then Throw New Exception("er_EliminaDistinta")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '''<summary>Sub-procedura che permette di scaricare il file Riba</summary>
    Public Function GenerazioneFileDistintaRiba(ByVal ChiaveBancaria As String, ByVal ElencoEffetti As String) As String
        Dim DBsys As New OdbcConnection
        Dim DBdata As New OdbcConnection
        Dim DBRead As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()
            ' Commit and rollback here cover only reads and writes made through DBRead. Work done
            ' on DBdata and DBsys is outside this transaction.
            DBdataTran = DBRead.BeginTransaction

            Dim ret As String = GenerazioneFileDistintaRiba(DBsys, DBRead, DBdataTran, DBdata, ChiaveBancaria, ElencoEffetti)

            DBdataTran.Commit()
            DBRead.Close()
            DBdata.Close()
            DBsys.Close()

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBRead.State <> ConnectionState.Closed Then DBRead.Close()
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold the system connection and a company transaction. It adds a
    ''' fresh company connection for lookups outside that transaction and closes it, but never
    ''' commits or rolls back the caller's transaction.
    ''' </summary>
    Public Function GenerazioneFileDistintaRiba(ByRef DbSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DbdataTran As OdbcTransaction, ByVal ChiaveBancaria As String, ByVal ElencoEffetti As String) As String
        Dim DBDataRead As New OdbcConnection

        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            Dim ret As String = GenerazioneFileDistintaRiba(DbSys, DBdata, DbdataTran, DBDataRead, ChiaveBancaria, ElencoEffetti)

            DBDataRead.Close()

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    '''<summary>Funzione che permette di generare il file della distinta RI.BA.</summary>
    Public Function GenerazioneFileDistintaRiba(ByRef DBsys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal CodiceBanca As String, ByRef ElencoEffetti As String) As String

        'Crea file di testo ed effettua una scrittura per qualunque effetto passato per parametro

        'Gestione RIBA
        'UN FILE PER SCADENZA
        'RECORD DI TESTA IB (IMPRESA BENEFICIARIA)
        'RECORD EF  TOTALIZZATORE FILE NR RECORD,IMPORTO COMPLESSIVO EFFETTI PRESENTATI
        Dim nomeFile As String = ""
        ' The stream and writer are declared before the Try so the catch can close them and delete
        ' the partly written file.
        Dim ScriptOut As System.IO.FileStream = Nothing
        Dim output As StreamWriter = Nothing
        Try

            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            '
            ' Creo il file che conterra' La distinta
            '
            '=========================================================================================================

            ' Names carry the time and a unique suffix, and FileMode.Create overwrites an existing
            ' file with the same name.
            nomeFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Tmp_Generiche, "GENERIC", "", "", 0, "") & "Temp_RIBA_" & Now.ToString("yyyyMMdd_HHmmss") & "_" & Guid.NewGuid().ToString("N") & ".txt"

            'Apre lo stream, se non esiste lo crea
            ScriptOut = New FileStream(nomeFile, System.IO.FileMode.Create, System.IO.FileAccess.Write)

            ' ASCII encoding means any non-ASCII character in names or addresses is written as '?'
            ' by the .NET encoder.
            output = New StreamWriter(ScriptOut, System.Text.Encoding.ASCII)

            'Recupero i codici della banca
            Dim sql As String = "SELECT * FROM an_aziende_bank WHERE CODICEAZIENDA=? AND CODICEBANCA=?"
            ' Bank codes come from the system database, keyed by the logged-in company and the
            ' bank code passed in.
            Dim cmd As New OdbcCommand(sql, DBsys)
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            cmd.Parameters.AddWithValue("?", CodiceBanca & "")
            Dim reader As OdbcDataReader = cmd.ExecuteReader
            Dim IBANBanca, CodiceSiaBanca As String
            IBANBanca = ""
            CodiceSiaBanca = ""
            ' If several rows match, the last one wins. If none match, IBAN and SIA stay empty,
            ' and the empty IBAN then goes to the coordinate parser below.
            While reader.Read
                IBANBanca = reader.Item("IBAN") & ""
                CodiceSiaBanca = reader.Item("SIA") & ""
            End While
            reader.Close()

            'Preleva i dati dell'azienda
            Dim StrutturaAzienda As FunzioniPegasoWeb.StrutturaAzienda = FunzioniPegasoWeb.RecuperaAzienda(DBsys, Login.Azienda)
            If (StrutturaAzienda.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAzienda_" & Login.Azienda)
            End If

            ' Inizializzazione dell'ABI, CAB, NC e Checkdigit per una Partita di Giro
            Dim CCCIN As String = "", CCABI As String = "", CCCAB As String = "", CCCC As String = ""
            ' The parser fills CIN, ABI, CAB and account number through its by-reference
            ' arguments. A False result aborts the file before any line is written.
            If Not Utility.CalcoloCoordinateBancaDaIBAN(IBANBanca, CCCIN, CCABI, CCCAB, CCCC) Then
                Throw New Exception("er_IBAN_" & IBANBanca)
            End If

            ' Line counter passed by reference to every record writer. The footer reports it as
            ' the total line count.
            Dim ContaRighe As Integer = 0 'Conta righe scritta sul file

            Dim ContaScadenze As Integer
            Dim Totale As Decimal = 0

            'Scrive il record di testa
            If Not GeneraRecordIB(CodiceSiaBanca, CCABI, ContaRighe, output) Then
                Throw New Exception("er_GeneraRecordIB")
            End If

            ' Progressive number shared by every record of one effect. It starts at 1 and is
            ' raised after each effect, so after three effects it is 4, and the footer subtracts
            ' 1.
            ContaScadenze = 1
            Dim ObjEffetto As New Effetto
            Dim CollScadenze As ArrayList = Nothing
            Dim StrAnagraficaElementi As New FunzioniElementi.AnagraficaElementi
            Dim ParamFin As New FunzioniElementi.ParametriFinanziari
            Dim AbiBanca As String = ""
            ' Cache of client records keyed by trimmed client code, so a client with several
            ' effects is read from the database once per file.
            Dim HashAnagraficaClienti As New Hashtable
            '****************************************
            Dim strCig As String = ""
            Dim arrCig As ArrayList = Nothing
            Dim strCodCig As String = ""
            Dim strCodCup As String = ""

            Dim StrApptestata As New FunzioniFattureVendita.TestataFatturaVendita
            Dim DtAnagraficaCliente As New FunzioniElementi.AnagraficaElementi
            Dim AbiCliente As String = ""
            Dim CabCliente As String = ""
            Dim DescBanca As String = ""

            ' Effect keys arrive comma-separated. Empty items, such as from a trailing comma, are
            ' skipped and do not consume a progressive number.
            For Each item As String In ElencoEffetti.Split(",")
                'ciclo che cambia ogni scadenza dell'effetto
                If item <> "" Then
                    ObjEffetto = PrelevaEffetto(DBdata, DBdataTran, item)
                    If ObjEffetto.Chiave <= 0 Then
                        Throw New Exception("er_PrelevaEffetto_" & item)
                    End If
                    CollScadenze = PrelevaListaScadenzeDaEffetto(DBdata, DBdataTran, ObjEffetto.Chiave)
                    If CollScadenze Is Nothing Then
                        Throw New Exception("er_PrelevaListaScadenzeDaEffetto_" & ObjEffetto.Chiave)
                    End If

                    'preleva intestatario
                    If Not HashAnagraficaClienti.Contains((ObjEffetto.Cliente & "").Trim) Then
                        HashAnagraficaClienti.Add((ObjEffetto.Cliente & "").Trim, FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjEffetto.Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False))
                    End If
                    StrAnagraficaElementi = HashAnagraficaClienti.Item((ObjEffetto.Cliente & "").Trim)
                    ' A cached record with an empty code is treated as "client not found" and
                    ' aborts the file. The empty record also stays in the cache.
                    If (StrAnagraficaElementi.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjEffetto.Cliente)
                    End If
                    ParamFin = StrAnagraficaElementi.AttributiFinanziari

                    'CODICE BANCA
                    AbiBanca = ObjEffetto.BancaCliente

                    'Gestione CIG e CUP
                    'carico il cig da record fattura rilegando via chiave fattura
                    '   nel caso di più fatture collegate alla singola scadenza (ma dello stesso cliente e quindi sull'effetto)

                    strCig = ""
                    ' Collects CIG/CUP text across all invoices of the effect. arrCig remembers
                    ' each "CIG-CUP" pair already written, so a pair is added once. For example,
                    ' invoices with CIG A/CUP B, CIG A/CUP B and CIG A only give "CIG:A-CUP:B,
                    ' CIG:A".
                    arrCig = New ArrayList
                    For Each ItemScadenza As Scadenza In CollScadenze
                        'ciclo che cambia ogni scadenza
                        strCodCig = ""
                        strCodCup = ""
                        ' Schedule rows with no invoice add nothing to the CIG/CUP text.
                        If ItemScadenza.ChiaveFattura > 0 Then
                            StrApptestata = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBDataRead, CInt(ItemScadenza.ChiaveFattura))
                            If StrApptestata.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & ItemScadenza.ChiaveFattura)
                            End If
                            'Leggo i dati dell'anagrafica del cliente sulle fatture
                            DtAnagraficaCliente = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, StrApptestata.RifClieSped, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                            ' Codes are read from the customer referenced by the invoice
                            ' (RifClieSped), and only when that customer has financial attributes
                            ' with a positive code.
                            If (DtAnagraficaCliente.Codice & "").Trim <> "" AndAlso DtAnagraficaCliente.AttributiFinanziari.Codice > 0 Then
                                'Se esiste leggo il CIG e il CUP nel cliente
                                If DtAnagraficaCliente.AttributiFinanziari.Cig <> "" Then strCodCig = DtAnagraficaCliente.AttributiFinanziari.Cig
                                If DtAnagraficaCliente.AttributiFinanziari.Cup <> "" Then strCodCup = DtAnagraficaCliente.AttributiFinanziari.Cup
                            End If

                            If (strCodCig & "").Trim <> "" OrElse (strCodCup & "").Trim <> "" Then
                                If Not arrCig.Contains(strCodCig & "-" & strCodCup) Then
                                    arrCig.Add(strCodCig & "-" & strCodCup)
                                    ' The separator is skipped if the text already ends with a
                                    ' space, so no double separator is produced.
                                    If strCig <> "" AndAlso Not strCig.EndsWith(" ") Then strCig &= ", "
                                    If (strCodCig & "").Trim <> "" AndAlso (strCodCup & "").Trim <> "" Then
                                        strCig &= "CIG:" & strCodCig & "-" & "CUP:" & strCodCup
                                    ElseIf (strCodCig & "").Trim <> "" AndAlso (strCodCup & "").Trim = "" Then
                                        strCig &= "CIG:" & strCodCig
                                    ElseIf (strCodCig & "").Trim = "" AndAlso (strCodCup & "").Trim <> "" Then
                                        strCig &= "CUP:" & strCodCup
                                    End If
                                End If
                            End If
                        End If
                        'fine ciclo scadenze effetto
                    Next

                    ' The effect's own client bank wins. The client's financial parameters supply
                    ' the bank code only when the effect has none.
                    If AbiBanca = "" Then
                        AbiBanca = ParamFin.Banca
                    End If

                    ' Looks the bank code up in the company bank table. ABI and CAB are
                    ' zero-padded to 5 characters, and the last matching row wins.
                    sql = "SELECT ABI,CAB,DESCRIZIONE FROM an_banche WHERE CODICE=?"
                    cmd = New OdbcCommand(sql, DBDataRead)
                    cmd.Parameters.AddWithValue("?", AbiBanca & "")
                    reader = cmd.ExecuteReader
                    AbiCliente = ""
                    CabCliente = ""
                    DescBanca = ""
                    While reader.Read
                        AbiCliente = reader.Item("ABI").PadLeft(5, "0")
                        CabCliente = reader.Item("CAB").PadLeft(5, "0")
                        DescBanca = CType(reader.Item("DESCRIZIONE"), String)
                    End While
                    reader.Close()

                    'Qualora il parametro finanziario è stato inserito nell'ancliefo, lo utilizzo se i campi Abi e Cab sono vuoti 
                    If ParamFin.IBAN <> "" AndAlso ParamFin.IBAN.IndexOf("-") <> -1 Then
                        AbiCliente = ParamFin.IBAN.Split("-")(0)
                        CabCliente = ParamFin.IBAN.Split("-")(1)
                    ElseIf ParamFin.IBAN <> "" AndAlso (AbiCliente = "" OrElse CabCliente = "") Then
                        ' In an Italian IBAN, characters 5–9 hold the ABI and 10–14 the CAB, after
                        ' the country code, check digits and CIN letter. The length checks keep
                        ' Substring in range.
                        If ParamFin.IBAN.Length > 10 Then AbiCliente = ParamFin.IBAN.Substring(5, 5)
                        If ParamFin.IBAN.Length > 15 Then CabCliente = ParamFin.IBAN.Substring(10, 5)
                    End If
                    ' With no description yet, a second lookup by the ABI/CAB pair is tried. A
                    ' match also replaces ABI and CAB with the table's zero-padded values.
                    If (DescBanca & "").Trim = "" Then
                        sql = "SELECT ABI,CAB,DESCRIZIONE FROM an_banche WHERE ABI=? AND CAB=?"
                        cmd = New OdbcCommand(sql, DBDataRead)
                        cmd.Parameters.AddWithValue("?", AbiCliente & "")
                        cmd.Parameters.AddWithValue("?", CabCliente & "")
                        reader = cmd.ExecuteReader

                        While reader.Read
                            AbiCliente = reader.Item("ABI").PadLeft(5, "0")
                            CabCliente = reader.Item("CAB").PadLeft(5, "0")
                            DescBanca = CType(reader.Item("DESCRIZIONE"), String)
                        End While
                        reader.Close()
                    End If
                    ' Missing ABI or CAB aborts the whole file, while a missing description is
                    ' replaced by a fixed placeholder.
                    If (AbiCliente & "").Trim = "" Then Throw New Exception("er_AbiCliente " & StrAnagraficaElementi.Codice)
                    If (CabCliente & "").Trim = "" Then Throw New Exception("er_CabCliente " & StrAnagraficaElementi.Codice)
                    If (DescBanca & "").Trim = "" Then DescBanca = "Descrizione Banca"

                    'Scrive il 14 - Scrive un record per ogni Scadenza
                    Dim ImportoPagato As Decimal = 0
                    ' Passing 0 as the paid amount means the full effect amount is written and
                    ' added to the running total.
                    If Not GeneraRecord14(ObjEffetto, StrAnagraficaElementi, AbiCliente, CabCliente, ContaScadenze, CCABI, CCCAB, CCCC, CodiceSiaBanca, Totale, ImportoPagato, ContaRighe, output) Then
                        Throw New Exception("er_GeneraRecord14")
                    End If

                    'Scrive il 20 per ogni Scadenza
                    If Not GeneraRecord20(DBDataRead, StrutturaAzienda, ContaScadenze, ContaRighe, output) Then
                        Throw New Exception("er_GeneraRecord20")
                    End If

                    'Scrive il 30 per ogni Scadenza
                    If Not GeneraRecord30(DBDataRead, ContaScadenze, StrAnagraficaElementi, ContaRighe, output) Then
                        Throw New Exception("er_GeneraRecord30")
                    End If
                    'Scrive il 40 per ogni Scadenza
                    If Not GeneraRecord40(ContaScadenze, StrAnagraficaElementi, DescBanca, ContaRighe, output) Then
                        Throw New Exception("er_GeneraRecord40")
                    End If

                    'Scrive 50  (carta commerciale) --
                    If Not GeneraRecord50(DBDataRead, StrutturaAzienda, ContaScadenze, ObjEffetto, CollScadenze, ContaRighe, output, strCig) Then
                        Throw New Exception("er_GeneraRecord50")
                    End If


                    'Scrive 51 riferimenti alla Ricevuta Bancaria- Scrive 51 per ogni scadenza)
                    If Not GeneraRecord51(StrutturaAzienda, ContaScadenze, ObjEffetto, ContaRighe, output) Then
                        Throw New Exception("er_GeneraRecord51")
                    End If


                    'Scrive il 70 per ogni Scadenza
                    If Not GeneraRecord70(ContaScadenze, ContaRighe, output) Then
                        Throw New Exception("er_GeneraRecord70")
                    End If

                    'fine ciclo scadenze effetto
                    ContaScadenze += 1
                End If
            Next

            ' The footer is written after the loop, from the last values of the counters and the
            ' total.
            If Not GeneraRecordEF(CodiceSiaBanca, CCABI, ContaScadenze, Totale, ContaRighe, output) Then
                Throw New Exception("er_GeneraRecordEF")
            End If
            ' Closing the writer also closes the underlying file stream, so the file is complete
            ' before its path is returned.
            output.Close()

            Return nomeFile

        Catch ex As Exception
            ' On failure the partial file is closed and deleted, and an empty string tells the
            ' caller no file exists.
            Utility.LogRecord(ex, Login.Utente)
            If Not output Is Nothing Then output.Close()
            If Not ScriptOut Is Nothing Then
                ScriptOut.Close()
                If File.Exists(nomeFile) Then File.Delete(nomeFile)
            End If
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the 120-character header: " IB", SIA code (5, space-padded), ABI (5, zero-padded),
    ''' date ddMMyy, a 20-character title, blank filler, then the flag "E" and trailing blanks. It
    ''' adds one to the line count.
    ''' </summary>
    Private Function GeneraRecordIB(ByVal CodiceSia As String, ByVal Abi As String, ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter) As Boolean
        'COSTRUZIONE DEL RECORD DI TETSTA (IB)

        Try
            Dim strIB As String

            strIB = " IB"
            strIB = strIB & (CodiceSia & "").Trim.PadRight(5, " "c) 'constano alfanumerico
            strIB = strIB & (Abi & "").Trim.PadLeft(5, "0"c)
            strIB = strIB & Now.ToString("ddMMyy")
            Dim strTitolo As String = "RIBA " & Now.ToString("dd/MM/yy HH:mm")
            ' The title "RIBA " plus a 14-character timestamp is 19 characters, padded to the
            ' 20-character field.
            strIB = strIB & strTitolo.PadRight(20, " "c)        'nome supporto solo 20 caratteri numeri
            ' PadLeft on a single space gives a run of that many spaces, and the fillers below
            ' rely on this to reach their field widths.
            strIB = strIB & " ".PadLeft(6, " "c)
            strIB = strIB & " ".PadLeft(59, " "c)
            strIB = strIB & " ".PadLeft(7, " "c)
            strIB = strIB & " ".PadLeft(2, " "c)
            strIB = strIB & "E"
            strIB = strIB & " "
            strIB = strIB & " ".PadLeft(5, " "c)
            OutPut.WriteLine(strIB)
            ContaRighe = ContaRighe + 1

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the 120-character footer from the same SIA, ABI, date and title fields as the header,
    ''' plus the effect count, the total, a zero amount field and the line count. It does not add to
    ''' the line count because it is the last line.
    ''' </summary>
    Private Function GeneraRecordEF(ByVal CodiceSia As String, ByVal Abi As String, ByVal NumeroScadenze As Integer, ByVal Totale As Decimal, ByRef NumeroRigheTesto As Integer, ByRef OutPut As StreamWriter) As Boolean
        'COSTRUZIONE DEL RECORD DI CODA (EF)

        Try
            Dim strOutput As String


            strOutput = " EF"
            strOutput = strOutput & (CodiceSia & "").Trim.PadRight(5, " "c) 'constante alfanumerico
            strOutput = strOutput & (Abi & "").Trim.PadLeft(5, "0"c)
            strOutput = strOutput & Now.ToString("ddMMyy")
            Dim strTitolo As String = "RIBA " & Now.ToString("dd/MM/yy HH:mm")
            strOutput = strOutput & strTitolo.PadRight(20, " "c)        'nome supporto solo 20 caratteri numeri
            strOutput = strOutput & " ".PadLeft(6, " "c)
            ' The progressive number is one past the last effect written, so subtracting 1 gives
            ' the effect count. For example, 4 becomes "0000003".
            strOutput = strOutput & CStr(NumeroScadenze - 1).PadLeft(7, "0"c)
            ' "N" formatting gives two decimals with separators, and stripping both "." and ","
            ' leaves the amount in cents whatever the culture. For example, 1234.5 becomes
            ' "123450", then is padded to 15 digits.
            Dim strimporto As String = Totale.ToString("N").Replace(".", "").Replace(",", "")
            strOutput = strOutput & strimporto.PadLeft(15, "0"c)
            strOutput = strOutput & "0".PadLeft(15, "0"c)
            ' Adding 1 counts this footer line itself on top of the lines already counted.
            strOutput = strOutput & CStr(NumeroRigheTesto + 1).PadLeft(7, "0"c)
            strOutput = strOutput & " ".PadLeft(24, " "c)
            strOutput = strOutput & "E"
            strOutput = strOutput & " ".PadLeft(6, " "c)
            OutPut.WriteLine(strOutput)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the 120-character record 14 for one effect: progressive number, due date, net amount
    ''' in cents, the company's ABI/CAB/account, the client's ABI/CAB, SIA code and client code. It
    ''' adds the net amount to Totale and one to the line count.
    ''' </summary>
    Private Function GeneraRecord14(ByVal ObjEffetto As Effetto, ByVal Intestatario As FunzioniElementi.AnagraficaElementi, ByVal AbiCliente As String, ByVal CabCliente As String,
                                   ByVal NumeroScadenza As Integer, ByVal Abi As String, ByVal Cab As String, ByVal ContoCorrente As String, ByVal CodiceSia As String,
                                  ByRef Totale As Decimal, ByVal GiaPagato As Decimal, ByRef ContaRighe As Integer, ByRef OutPut As StreamWriter) As Boolean
        Try

            Dim strOutput As String

            'numero scadenza: un record per ogni scadenza
            strOutput = " 14"
            strOutput = strOutput & NumeroScadenza.ToString.PadLeft(7, "0"c)

            strOutput = strOutput & " ".PadRight(12, " "c)
            ' The due date is stored as yyyyMMdd and rewritten as ddMMyy. A malformed stored date
            ' throws and makes the record fail.
            strOutput = strOutput & Date.ParseExact(ObjEffetto.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("ddMMyy")
            strOutput = strOutput & "30000"

            ' Net amount is effect amount minus what was already paid, in cents. For example, 250
            ' becomes "25000", then is padded to "0000000025000".
            Dim strimporto As String = (Decimal.Subtract(ObjEffetto.Importo, GiaPagato)).ToString("N").Replace(".", "").Replace(",", "")
            strOutput = strOutput & strimporto.PadLeft(13, "0"c)

            strOutput = strOutput & "-"
            strOutput = strOutput & (Abi & "").Trim.PadLeft(5, "0"c)
            strOutput = strOutput & (Cab & "").Trim.PadLeft(5, "0"c)
            ' The company's account number is left-aligned in 12 characters, while bank codes are
            ' right-aligned with zeros.
            strOutput = strOutput & (ContoCorrente & "").Trim.PadRight(12, " "c)

            strOutput = strOutput & (AbiCliente & "").Trim.PadLeft(5, "0"c)
            strOutput = strOutput & (CabCliente & "").Trim.PadLeft(5, "0"c)

            strOutput = strOutput & " ".PadLeft(12, " "c)
            strOutput = strOutput & (CodiceSia & "").Trim.PadRight(5, " "c) 'constante
            strOutput = strOutput & "4"

            ' The client code is right-aligned in a 16-character field padded with spaces.
            strOutput = strOutput & (Intestatario.Codice & "").Trim.PadLeft(16, " "c)

            strOutput = strOutput & " "
            strOutput = strOutput & " ".PadLeft(5, " "c)
            strOutput = strOutput & "E"

            ' The total is added from the same two-decimal "N" text parsed back in the current
            ' culture, so it matches the cents written in the record.
            Totale = Totale + Decimal.Parse(Decimal.Subtract(ObjEffetto.Importo, GiaPagato).ToString("N"))

            OutPut.WriteLine(strOutput)
            ContaRighe = ContaRighe + 1
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

#End Region

End Class
