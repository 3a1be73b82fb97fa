' Copies supplier and client master data from an AS400 source over ODBC into the company tables,
' and makes every write through DBData under one transaction, DBDataTran. The supplier update
' rewrites the element's registry data and creates or updates its default address. It then finds
' or creates a matching unconditional-discount record, recreates the financial parameter, and
' finally cancels or restores the element. Client import is layered in three overloads: one opens
' all connections and the transaction, one owns only the transaction, and the innermost works in
' the caller's transaction and sends each source row to cancel, modify or insert. Lookups use
' dbDataRead, and the nation map HashNazioni is loaded once and passed down.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Siberix.ReportWriter
Imports TelnoVan
Imports PWKernel.FunzioniElementi
Imports TelnoVan.PWDataBase.DBParam

Partial Public Class FunzioniMigrazioniDati

#Region "Torravex"
    ''' <summary>
    ''' Updates an existing supplier, CodFornitorePW, from the current source row in DBRead. Every
    ''' write uses the caller's transaction and none is committed here. Any failed step throws, is
    ''' caught below and turns into False, so the caller can roll back the whole supplier.
    ''' </summary>
    Private Function Torravex_ImportazioneFornitoriASPW_Modifica(ByRef DBAS400 As OdbcConnection,
                                                                 ByRef DBData As OdbcConnection,
                                                                 ByRef DBDataTran As OdbcTransaction,
                                                                 ByRef dbDataRead As OdbcConnection, ByRef DBRead As IDataReader,
                                                                 ByVal CodFornitoreAS As String, ByVal CodFornitorePW As String,
                                                                 ByVal HashNazioni As Hashtable,
                                                                 ByVal ChiaveTask As Integer, ByVal CodiceTask As String) As Boolean
        Try
            Dim objAnagrafica As New FunzioniAnagrafiche(Login)
            Dim objElemento As FunzioniElementi = New FunzioniElementi(Login)
            'elimino parametro finanziario per ricrearlo da capo per evitare doppioni
            Dim ParametroFinanziarioAll As FunzioniElementi.ParametriFinanziari = objElemento.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, CodFornitorePW)
            ' A Codice above zero means the supplier already has a financial parameter. If
            ' deleting it fails, the method aborts before the new one is inserted further down.
            If ParametroFinanziarioAll.Codice > 0 Then
                If Not objElemento.EliminaParametroFinanziario(DBData, DBDataTran, ParametroFinanziarioAll.Codice) Then Throw New Exception("er_EliminaParametroFinanziario")
            End If
            'Calcolo Valuta
            Dim Valuta As String = Torravex_CalcolaValuta(dbDataRead, Nothing, (DBRead("CDVAL") & "").ToString.Trim, ChiaveTask, CodiceTask)
            'recupero nazione fornitore
            Dim CodNazione As Integer = 82
            ' HashNazioni is keyed by the trimmed CDNAZ text, and its values expose a Codice. A
            ' code missing from the map leaves the default of 82.
            If HashNazioni.ContainsKey((DBRead("CDNAZ") & "").ToString.Trim) Then CodNazione = HashNazioni.Item((DBRead("CDNAZ") & "").ToString.Trim).Codice
            'recupero Lingua
            Dim ObjNazione As FunzioniAnagrafiche.Nazione = objAnagrafica.RecuperaNazione(dbDataRead, CodNazione)
            ' The nation must resolve to a positive code, because the language for the registry
            ' update comes from it. An unknown code therefore aborts the supplier.
            If Not ObjNazione.Codice > 0 Then Throw New Exception("er_RecuperaNazione")
            Dim CodLingua As String = ObjNazione.CodiceLingua
            'rass.fornitore
            If Not objElemento.ModificaElemento(DBData, DBDataTran, CodFornitorePW, "FORNITORE",
                                                            (DBRead("RASFO") & "").ToString.Trim & " " & (DBRead("RASF2") & "").ToString.Trim,
                                                            (DBRead("CPAIV") & "").ToString.Trim,
                                                            (DBRead("CDFIS") & "").ToString.Trim,
                                                            (DBRead("PEFIG") & "").ToString.Trim,
                                                            CodLingua, CodNazione, "", Valuta,
                                                            "", (DBRead("CDRIF") & "").ToString.Trim, "", "") Then Throw New Exception("er_ModificaElemento")
            'controllo esistenza indirizzo principale
            Dim sql As String = "SELECT CODICE FROM an_enti_indi" &
                                " WHERE DITTA='" & Login.Azienda & "' " &
                                " AND ELEMENTO='" & Utility.ValidateString(CodFornitorePW.ToString.Trim, TelnoVan.TelnoVan.MatchType.AnyChar) & "' AND PREDEFINITO='S'"
            Dim CmdCodIndi As New OdbcCommand(sql, DBData, DBDataTran)
            ' When no row matches, ExecuteScalar returns Nothing, which the concatenation turns
            ' into an empty string. That empty string sends control into the insert branch.
            Dim CodIndi As String = CmdCodIndi.ExecuteScalar & ""
            If CodIndi.Trim = "" Then
                'InserisciIndirizzo
                Dim prefisso As String = ""
                Dim civico As String = ""
                ' The raw street field INDFO goes to the helper together with two empty strings
                ' for the prefix and the house number, passed by reference. Whatever they hold
                ' afterwards becomes the street parts of the address.
                Torravex_CalcolaIndirizzoCivico((DBRead("INDFO") & "").ToString.Trim, prefisso, civico, ChiaveTask, CodiceTask)
                ' InserisciIndirizzo returns a number, and any value of zero or less counts as
                ' failure and aborts the supplier.
                If objElemento.InserisciIndirizzo(DBData, DBDataTran, CodFornitorePW, "",
                                                    prefisso, civico,
                                                    (DBRead("LOCFO") & "").ToString.Trim,
                                                    (DBRead("PROFO") & "").ToString.Trim,
                                                    (DBRead("CAPFO") & "").ToString.Trim, CodNazione,
                                                    (DBRead("NTEFO") & "").ToString.Trim,
                                                    (DBRead("FAXFO") & "").ToString.Trim,
                                                    "", "", "S",
                                                    (DBRead("INEFO") & "").ToString.Trim,
                                                    "", "", "", "", "", PrenotazioneSpedizione.Nessuna, "") <= 0 Then Throw New Exception("er_InserisciIndirizzo")
            Else
                'ModificaIndirizzo
                Dim prefPart As String = ""
                Dim civicoPart As String = ""
                Torravex_CalcolaIndirizzoCivico((DBRead("INDFO") & "").ToString.Trim, prefPart, civicoPart, ChiaveTask, CodiceTask)
                ' The existing address is updated in place through the code CodIndi found above,
                ' using the same source fields as the insert branch, and the update targets the
                ' an_enti_indi table.
                If Not objElemento.ModificaIndirizzo(DBData, DBDataTran,
                                            CodIndi.ToString, "",
                                            prefPart & "", civicoPart & "",
                                            (DBRead("LOCFO") & "").ToString.Trim,
                                            (DBRead("PROFO") & "").ToString.Trim,
                                            (DBRead("CAPFO") & "").ToString.Trim, CodNazione,
                                            (DBRead("NTEFO") & "").ToString.Trim,
                                            (DBRead("FAXFO") & "").ToString.Trim,
                                            "", "",
                                            (DBRead("INEFO") & "").ToString.Trim,
                                            "", "", "", "", "", PrenotazioneSpedizione.Nessuna, "", "an_enti_indi", Nothing, Nothing, Nothing) Then Throw New Exception("er_ModificaIndirizzo")
            End If
            'COND.PAG.
            Dim CodScoInc As String = ""
            Dim PercRicarico As Decimal = 0
            ' Reads the supplier's discount conditions from the AS400 table. Rows are filtered by
            ' the supplier's source code in CDFOR, through the positional ? parameter, and by an
            ' empty FOCLIN. All matching rows are buffered in a DataTable.
            sql = "SELECT * " &
                    " FROM COMVIP_DAT.ANFDA00F WHERE FOCLIN='' AND FOCDFO=?"
            Dim dacmdARC As New OdbcDataAdapter(sql, DBAS400)
            dacmdARC.SelectCommand.Parameters.AddWithValue("FOCDFO", (DBRead("CDFOR") & "").ToString.Trim)
            Dim dtbARC As New DataTable
            dacmdARC.Fill(dtbARC)
            ' Each condition row is matched to, or turned into, a dt_scoinc record. CodScoInc is
            ' overwritten on every pass, so the financial parameter gets the code from the last
            ' row. With no rows it stays empty.
            For Each RigaARC As DataRow In dtbARC.Rows
                ' A match needs the same recharge percentage and five discounts, on a record with
                ' no company or with the current company. The discounts are compared negated,
                ' while FOPRIC is compared as is. FOPER1 to FOPER4 map to SCONTO1 to SCONTO4, and
                ' FOPER6 maps to SCONTO5.
                sql = "SELECT CODICE FROM dt_scoinc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
                ' Values are rounded to six decimals, and commas become dots so the SQL literal
                ' parses under a culture with a decimal comma. For example, FOPER1 = 10,5 gives
                ' SCONTO1=-10.5.
                sql &= " PERCRICARICO=" & Math.Round(Decimal.Parse(RigaARC("FOPRIC")), 6).ToString.Replace(",", ".")
                sql &= " AND SCONTO1=" & Math.Round(Decimal.Parse(-RigaARC("FOPER1")), 6).ToString.Replace(",", ".")
                sql &= " AND SCONTO2=" & Math.Round(Decimal.Parse(-RigaARC("FOPER2")), 6).ToString.Replace(",", ".")
                sql &= " AND SCONTO3=" & Math.Round(Decimal.Parse(-RigaARC("FOPER3")), 6).ToString.Replace(",", ".")
                sql &= " AND SCONTO4=" & Math.Round(Decimal.Parse(-RigaARC("FOPER4")), 6).ToString.Replace(",", ".")
                sql &= " AND SCONTO5=" & Math.Round(Decimal.Parse(-RigaARC("FOPER6")), 6).ToString.Replace(",", ".")
                CmdCodIndi = New OdbcCommand(sql, DBData, DBDataTran)
                ' ODBC binds parameters by position, so this value fills the only ? placeholder
                ' whatever its name. A Nothing company becomes an empty string.
                CmdCodIndi.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                CodScoInc = CmdCodIndi.ExecuteScalar & ""
                If (CodScoInc & "").Trim = "" Then
                    'scoincondizionato presente in altro archivio con altro codice
                    Dim Pr As Integer = 1
                    ' Finds the highest numeric suffix among existing codes by stripping 'Sc'. For
                    ' example, Sc001 to Sc012 return 12, so the new code is Sc013. An empty table
                    ' gives NULL, an empty string and then Sc001.
                    sql = "SELECT MAX(CAST(REPLACE(CODICE,'Sc','') AS SIGNED INTEGER)) FROM dt_scoinc"
                    CmdCodIndi = New OdbcCommand(sql, DBData, DBDataTran)
                    Dim SpProgr As String = CmdCodIndi.ExecuteScalar & ""
                    If SpProgr <> "" Then
                        Pr = Integer.Parse(SpProgr) + 1
                    End If
                    ' The counter is padded to at least three digits. It is never cut, so 1000
                    ' gives Sc1000.
                    Dim Codice As String = "Sc" & Pr.ToString.PadLeft(3, "0")
                    Dim Descr As String = "Sc "
                    ' The description lists only the percentages whose integer part is non-zero.
                    ' For example, FOPER1 = 10, FOPER2 = 5 and FOPRIC = 0 give "Sc " followed by
                    ' 10% and 5%. A value such as 0.5 is stored but left out of the description.
                    If Math.Truncate(Decimal.Parse(RigaARC("FOPER1"))) <> 0 Then Descr &= Math.Round(Decimal.Parse(RigaARC("FOPER1")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(RigaARC("FOPER2"))) <> 0 Then Descr &= " " & Math.Round(Decimal.Parse(RigaARC("FOPER2")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(RigaARC("FOPER3"))) <> 0 Then Descr &= " " & Math.Round(Decimal.Parse(RigaARC("FOPER3")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(RigaARC("FOPER4"))) <> 0 Then Descr &= " " & Math.Round(Decimal.Parse(RigaARC("FOPER4")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(RigaARC("FOPER6"))) <> 0 Then Descr &= " " & Math.Round(Decimal.Parse(RigaARC("FOPER6")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(RigaARC("FOPRIC"))) <> 0 Then Descr &= " Ric." & Math.Round(Decimal.Parse(RigaARC("FOPRIC")), 6) & "%"
                    ' The new record is inserted with the same negated and rounded values used by
                    ' the lookup above, so a later run with the same conditions finds this record
                    ' instead of creating another.
                    sql = "INSERT INTO dt_scoinc (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CODICE,DESCRIZIONE,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,PERCRICARICO) VALUES "
                    sql &= "('','" & Login.Azienda & "',0,'','','','','" & Codice & "','" & Descr & "',"
                    sql &= Math.Round(Decimal.Parse(-RigaARC("FOPER1")), 6).ToString.Replace(",", ".") & " ,"
                    sql &= Math.Round(Decimal.Parse(-RigaARC("FOPER2")), 6).ToString.Replace(",", ".") & " ,"
                    sql &= Math.Round(Decimal.Parse(-RigaARC("FOPER3")), 6).ToString.Replace(",", ".") & " ,"
                    sql &= Math.Round(Decimal.Parse(-RigaARC("FOPER4")), 6).ToString.Replace(",", ".") & " ,"
                    sql &= Math.Round(Decimal.Parse(-RigaARC("FOPER6")), 6).ToString.Replace(",", ".") & " ,"
                    sql &= Math.Round(Decimal.Parse(RigaARC("FOPRIC")), 6).ToString.Replace(",", ".") & " )"
                    CmdCodIndi = New OdbcCommand(sql, DBData, DBDataTran)
                    ' Zero affected rows aborts the supplier, and the exception message carries
                    ' the description. On success the new code becomes the one used for the
                    ' financial parameter.
                    If CmdCodIndi.ExecuteNonQuery <= 0 Then
                        Throw New Exception("er_insert dt_scoinc " & Descr)
                    End If
                    CodScoInc = Codice
                End If
                PercRicarico = CDec(RigaARC("FOPRIC"))
            Next

            'Inserisce Parametro Finanziario 
            Dim BloccoMov As New BloccoMovimento(TipoBloccoMov.Credito, OrigineBlocco.ManBloccoPersonalizzato)
            ' Recreates the financial parameter that was deleted at the start, linked to the
            ' supplier and to the discount code CodScoInc. Nearly every other field is left empty
            ' or at its "none" value. A result of zero or less aborts.
            If Not objElemento.InserisciParametroFinanziario(DBData, DBDataTran, "FORNITORE", CodFornitorePW, "",
                                                FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag,
                                                "", "", "", 0, "", "", "", CodScoInc, "", "", "",
                                                0, False, 0, False, 0, False, "", "", "", False,
                                                BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov,
                                                BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov,
                                                0, 0, "", "", "", "", FattCentralizzata.NonCentralizzata, "", 0, "",
                                                0, TipoLiquidazioniProvv.Nessuno,
                                                "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
                                                False, False, PaPr.SoggettoPrivato, "",
                                                "", "", "", 0, "", "", "",
                                                CadenzaLiquidProvv.Nessuno, EntitaLiquidazione.Nessuno, "", "", "", "",
                                                False, False, 0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "",
                                                False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "",
                                                TipoRigaCicloAttivo.Nessuno, "", False, "", "", "", "", "", "",
                                                FunzioniAnagrafiche.Priorita.NonImpostata, "", False) <= 0 Then
                Throw New Exception("er_InserisciParametroFinanziario")
            End If
            'GESTISCO ANNULLA/RIPRISTINA
            If (DBRead("ATA19") & "").trim = "" Then
                If Not objElemento.RipristinaElemento(DBData, DBDataTran, CodFornitorePW, "FORNITORE") Then Throw New Exception("er_RipristinaElemento")
            Else
                If Not objElemento.AnnullaElemento(DBData, DBDataTran, CodFornitorePW, "FORNITORE") Then Throw New Exception("er_AnnullaElemento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "Elrelin_ImportazioneAS400")
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone entry point. It opens its own connections: DBData for writes under a new
    ''' transaction, dbDataRead for lookups, and DBAS400 for the source. It then delegates to the
    ''' transaction-aware overload and commits only if that succeeds.
    ''' </summary>
    Public Function Torravex_ImportazioneClientiASPW(ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Libreria As String, ByVal CodClienteAS As String, ByVal ImportIndirizziAlt As Boolean, Optional ByRef HashNazioni As Hashtable = Nothing, Optional ByRef ListaAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean
        Dim DBAS400 As OdbcConnection = New OdbcConnection()
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim dbDataRead As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            dbDataRead.ConnectionString = Login.DBAziendaString
            DBAS400.ConnectionString = Login.DBAzienda2String

            DBData.Open()
            dbDataRead.Open()
            DBAS400.Open()
            DBDataTran = DBData.BeginTransaction
            ' The nation map is loaded only when the caller did not pass one. Because it is ByRef,
            ' the caller can reuse the loaded map across calls.
            If HashNazioni Is Nothing Then HashNazioni = Torravex_RecuperaInfoSincronizzazione(dbDataRead, Login.Azienda, ChiaveTask, CodiceTask)

            If Not Torravex_ImportazioneClientiASPW(DBAS400, DBData, DBDataTran, dbDataRead, ChiaveTask, CodiceTask, Libreria, CodClienteAS, ImportIndirizziAlt, HashNazioni, ListaAnalizzati) Then Throw New Exception("er_Torravex_ImportazioneClientiASPW_" & CodClienteAS)

            DBDataTran.Commit()
            DBData.Close()
            DBAS400.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            ' A transaction that is already committed or rolled back has no Connection. The inner
            ' overload rolls back on its own failure, so this check stops a second rollback of the
            ' same transaction.
            If DBDataTran IsNot Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        Finally
            ' Closes whatever is still open on every exit path, including after an exception
            ' thrown before or during the opens.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
            If Not DBAS400.State = ConnectionState.Closed Then DBAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold open connections. It starts and finishes its own transaction
    ''' on DBData but never opens or closes any connection.
    ''' </summary>
    Public Function Torravex_ImportazioneClientiASPW(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef dbDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Libreria As String, ByVal CodClienteAS As String, ByVal ImportIndirizziAlt As Boolean, Optional ByRef HashNazioni As Hashtable = Nothing, Optional ByRef ListaAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBDataTran = DBData.BeginTransaction
            If HashNazioni Is Nothing Then HashNazioni = Torravex_RecuperaInfoSincronizzazione(dbDataRead, Login.Azienda, ChiaveTask, CodiceTask)

            If Not Torravex_ImportazioneClientiASPW(DBAS400, DBData, DBDataTran, dbDataRead, ChiaveTask, CodiceTask, Libreria, CodClienteAS, ImportIndirizziAlt, HashNazioni, ListaAnalizzati) Then Throw New Exception("er_Torravex_ImportazioneClientiASPW_" & CodClienteAS)

            DBDataTran.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            ' Same guard as in the standalone overload: after the inner overload's own rollback,
            ' Connection is Nothing and no rollback is attempted here.
            If DBDataTran IsNot Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Imports one client, by its source code, inside the caller's transaction. A blank code does
    ''' nothing and returns True.
    ''' </summary>
    Public Function Torravex_ImportazioneClientiASPW(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Libreria As String, ByVal CodClienteAS As String, ByVal ImportIndirizziAlt As Boolean, Optional ByRef HashNazioni As Hashtable = Nothing, Optional ByRef ListaAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean
        Try
            Console.WriteLine("Importazione_Clienti " & Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            Dim sql As String = ""
            Dim CmdCodIndi As OdbcCommand = Nothing
            If HashNazioni Is Nothing Then HashNazioni = Torravex_RecuperaInfoSincronizzazione(dbDataRead, Login.Azienda, ChiaveTask, CodiceTask)
            Dim objElemento As FunzioniElementi = New FunzioniElementi(Login)
            If Not (CodClienteAS & "").Trim = "" Then
                '******anagrafica********
                Dim CodCliPW As String = ""
                'controllo esistenza codice ditta.
                sql = "SELECT CODICE FROM an_enti WHERE CODICE=? AND TIPO='CLIENTE'"
                CmdCodIndi = New OdbcCommand(sql, DBData, DBDataTran)
                CmdCodIndi.Parameters.AddWithValue("CODICE", CodClienteAS)
                Dim rs As Object = CmdCodIndi.ExecuteScalar
                If rs IsNot Nothing AndAlso Not rs Is DBNull.Value Then
                    CodCliPW = rs
                End If

                '*************
                sql = "SELECT * FROM " & Libreria & ".ANCL200F WHERE CDCLI=?"
                CmdCodIndi = New OdbcCommand(sql, DBAS400)
                CmdCodIndi.Parameters.AddWithValue("CDCLI", CodClienteAS)
                Dim daArcClienti As New OdbcDataAdapter(CmdCodIndi)
                Dim dtArcClienti As New DataTable
                daArcClienti.Fill(dtArcClienti)
                Dim DBRead As IDataReader = dtArcClienti.CreateDataReader
                While DBRead.Read
                    ' ListaAnalizzati skips codes already handled, within this call and across
                    ' calls that share the list. Given a list, only the first row for the code is
                    ' processed. With Nothing, every row is processed.
                    If ListaAnalizzati Is Nothing OrElse Not ListaAnalizzati.Contains(CodClienteAS) Then
                        If ListaAnalizzati IsNot Nothing Then ListaAnalizzati.Add(CodClienteAS)

                        'ANNULLAMENTO
                        If (DBRead("ATA10") & "").trim = "A" Then
                            If CodCliPW <> "" Then
                                If Not objElemento.AnnullaElemento(DBData, DBDataTran, CodCliPW, "CLIENTE") Then Throw New Exception("er_AnnullaElemento_" & CodCliPW)
                            End If
                        Else
                            'ESISTENTE
                            If CodCliPW <> "" Then
                                ' An existing client is updated and a missing one is inserted.
                                ' ImportIndirizziAlt is passed on to both helpers, and either
                                ' failure throws so the whole client is rolled back.
                                If Not Torravex_ImportazioneClientiASPW_Modifica(DBAS400, DBData, DBDataTran, dbDataRead, DBRead, HashNazioni, ChiaveTask, CodiceTask, ImportIndirizziAlt) Then Throw New Exception("er_Torravex_ImportazioneClientiASPW_Modifica_" & CodClienteAS)
                            Else
                                '*******inserimento***********
                                If Not Torravex_ImportazioneClientiASPW_Inserisci(DBAS400, DBData, DBDataTran, dbDataRead, DBRead, HashNazioni, ChiaveTask, CodiceTask, ImportIndirizziAlt) Then Throw New Exception("er_Torravex_ImportazioneClientiASPW_Inserisci_" & CodClienteAS)
                            End If
                        End If
                    End If
                End While
                DBRead.Close()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            ' Rolls back the caller's transaction directly. After this the transaction is
            ' finished, which the wrapper overloads detect through its Connection being Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try
    End Function

#End Region

End Class
