' Records payments against due items through ODBC and rolls the change up into the due item, its
' distinta and its invoice. PagaScadenza works inside a transaction that the caller supplies. It
' finds a bank and, if needed, a payment header, then adds a payment line and updates the due
' item's status and totals. AggiornaKContaAbbuono stamps an accounting registration key on abbuono
' rows. The PagaEffetto overloads are layered: the outer one opens connections and a transaction,
' the middle one resolves the distinta and the company bank, and the last call receives both.
' Every method logs errors through Login.Utente and returns False instead of throwing.
Imports System.Data.Odbc
Partial Public Class FunzioniScadenziari


#Region "Pagamenti"
    ''' <summary>
    ''' Returns True on success and False after logging any exception. The caller owns DBdataTran
    ''' and decides whether to commit or roll back. When ChiavePagamento is 0 a new payment header
    ''' is created and its key is written back through the ByRef argument; otherwise the line is
    ''' attached to the given header.
    ''' </summary>
    Public Function PagaScadenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveScadenza As String, ByVal PagaInteramente As Boolean, ByVal ImportoPagato As Decimal, ByRef ChiavePagamento As Integer, ByVal DataPagamento As Integer, ByVal DataRegistrazione As Integer, ByVal BancaAppoggio As String, ByVal Cambio As Decimal, Optional ByVal ForzaValoreOltre As Boolean = False, Optional ByVal Provenienza As String = "") As Boolean
        Try
            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim FunzioniModalitaPagamento As New FunzioniModalitaPagamento(Login)

            Dim Sql As String = "", cmd As OdbcCommand
            ' Read through the transaction so that it sees rows changed earlier in the same unit
            ' of work.
            Dim Scadenza As Scadenza = PrelevaScadenza(DBdata, DBdataTran, ChiaveScadenza)
            If Scadenza.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ChiaveScadenza)
            ' A full payment uses the outstanding amount, Importo - TotalePagato - ImportoAbbuono.
            ' For example, 100 with 30 paid and 5 written off gives 65. When nothing is paid or
            ' written off this is simply Importo.
            If PagaInteramente Then
                If Scadenza.TotalePagato <> 0 OrElse Scadenza.ImportoAbbuono <> 0 Then
                    ImportoPagato = Scadenza.Importo - Scadenza.TotalePagato - Scadenza.ImportoAbbuono
                Else
                    ImportoPagato = Scadenza.Importo
                End If
            End If
            Dim TotaleInsoluto As Decimal = 0, InteressiInsoluto As Decimal = 0, SpeseInsoluto As Decimal = 0
            ' Absolute values let the overpayment test work for negative items too. For example,
            ' importo -100, paid -30, paying -80 gives 100-30-0-80 = -10, so it is rejected unless
            ' ForzaValoreOltre is set. When it is set, the amount is clamped to the outstanding
            ' balance, except for the BWAY_Import_Incassi provenance, which keeps the amount as
            ' given.
            If Math.Abs(Scadenza.Importo) - Math.Abs(Scadenza.TotalePagato) - Math.Abs(Scadenza.ImportoAbbuono) - Math.Abs(ImportoPagato) < 0 Then
                If ForzaValoreOltre Then
                    If If(Provenienza, "").Trim = "BWAY_Import_Incassi" Then
                    Else
                        ImportoPagato = Scadenza.Importo - Scadenza.TotalePagato - Scadenza.ImportoAbbuono
                    End If
                Else
                    Throw New Exception("er_valoreoltre_" & ChiaveScadenza & "_" & ImportoPagato.ToString)
                End If
            End If
            Dim PagamentoDaInserire As Boolean = False
            Dim BancaPassaggio As String = BancaAppoggio
            Dim K As Integer = 1
            Sql = "Select MAX(CHIAVE) FROM dt_scad_pag"
            cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim maxC As String = cmd.ExecuteScalar() & ""
            If maxC <> "" Then
                K = Integer.Parse(maxC) + 1
            End If
            ' The bank is resolved in this order: the BancaAppoggio argument, then the bank of the
            ' invoice's payment method (customer or supplier invoice), then the holder's financial
            ' attributes. If all are blank, no header and no line are written, yet the method
            ' still returns True.
            If ChiavePagamento = 0 Then
                If If(BancaPassaggio, "").Trim = "" Then
                    If Scadenza.ChiaveFattura > 0 Then
                        If Scadenza.TipoScadenziario = TipoScadenziario.Cliente Then
                            Dim TestataFatturaVendita As FunzioniFattureVendita.TestataFatturaVendita
                            ' Invoice and payment-method lookups use DBdataRead, outside the
                            ' transaction. They therefore do not see uncommitted changes made
                            ' through DBdata.
                            TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdataRead, Scadenza.ChiaveFattura)
                            If TestataFatturaVendita.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Scadenza.ChiaveFattura)
                            Else
                                Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento
                                ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBdataRead, If(TestataFatturaVendita.ModalitaPagamento, "").Trim, False)
                                If If(ModalitaPagamento.Codice, "").Trim = "" Then
                                    Throw New Exception("er_RecuperaModalitaPagamento_" & If(TestataFatturaVendita.ModalitaPagamento, "").Trim)
                                Else
                                    BancaPassaggio = ModalitaPagamento.BancaAppoggio
                                End If
                            End If
                        ElseIf Scadenza.TipoScadenziario = TipoScadenziario.Fornitore Then
                            Dim TestataFatturaFornitore As FunzioniFattureFornitore.TestataFatturaFornitore
                            TestataFatturaFornitore = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBdataRead, Scadenza.ChiaveFattura)
                            If TestataFatturaFornitore.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Scadenza.ChiaveFattura)
                            Else
                                Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento
                                ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBdataRead, If(TestataFatturaFornitore.ModalitaPagamento, "").Trim, False)
                                If If(ModalitaPagamento.Codice, "").Trim = "" Then
                                    Throw New Exception("er_RecuperaModalitaPagamento_" & If(TestataFatturaFornitore.ModalitaPagamento, "").Trim)
                                Else
                                    BancaPassaggio = ModalitaPagamento.BancaAppoggio
                                End If
                            End If
                        End If
                    End If
                End If
                If If(BancaPassaggio, "").Trim = "" Then
                    Dim FunzioniElementi As New FunzioniElementi(Login)
                    ' Only the holder's financial attributes are needed, so addresses are not
                    ' loaded. A blank Codice means the holder was not found, and that is treated
                    ' as an error.
                    Dim Elemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, Scadenza.Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If If(Elemento.Codice, "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & Scadenza.Intestatario)
                    Else
                        ' A financial-attributes Codice of 0 means the holder has none, so the
                        ' bank stays blank.
                        If Elemento.AttributiFinanziari.Codice > 0 Then
                            BancaPassaggio = Elemento.AttributiFinanziari.BancaAppPag
                        End If
                    End If
                End If
                If If(BancaPassaggio, "").Trim <> "" Then
                    ' The header carries the whole ImportoPagato plus the due item's currency,
                    ' distinta, payment type and SEPA key. It starts in the NonInviato accounting
                    ' status.
                    ChiavePagamento = InserisciTestataPagamento(DBdata, DBdataTran, DataRegistrazione, DataPagamento, "", Scadenza.Intestatario, Scadenza.Valuta, ImportoPagato, BancaPassaggio, "", 0, "", False, Scadenza.ChiaveDistinta, Scadenza.TipoPagamento, StatoInvioContabilita.NonInviato, Scadenza.TipoScadenziario, Scadenza.KSepa, Cambio)
                    If ChiavePagamento <= 0 Then Throw New Exception("er_InserisciTestataPagamento_" & Scadenza.Chiave) _
                    Else PagamentoDaInserire = True
                End If
            Else
                ' An existing header key skips every bank lookup, and the line is added straight
                ' to it.
                PagamentoDaInserire = True
            End If
            If PagamentoDaInserire Then
                ' The payment line is linked to both the due item and the header key.
                If InserisciPagamento(DBdata, DBdataTran, ChiaveScadenza, ImportoPagato, DataPagamento, "", ChiavePagamento) <= 0 Then Throw New Exception("er_InserisciPagamento")
            End If
            If PagamentoDaInserire Then
                ' When nothing remains, the item is marked 'P' and TOTALEPAGATO is set to IMPORTO.
                ' Otherwise it is marked 'Z' with the cumulative total. For example, 100 with 30
                ' paid and 20 paid now gives 50. When the cumulative total is 0, no update runs.
                If Scadenza.Importo - Scadenza.TotalePagato - Scadenza.ImportoAbbuono - ImportoPagato = 0 Then
                    Sql = "UPDATE dt_scad Set "
                    Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                    Sql = Sql & " PWUTENTE=?,"
                    Sql = Sql & " PWPROGRAMMA=?,"
                    Sql = Sql & " PAGAMENTO='P' , TOTALEPAGATO=IMPORTO WHERE CHIAVE = ?"
                Else
                    If Scadenza.TotalePagato + ImportoPagato <> 0 Then
                        Sql = "UPDATE dt_scad SET "
                        Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                        Sql = Sql & " PWUTENTE=?,"
                        Sql = Sql & " PWPROGRAMMA=?,"
                        Sql = Sql & " PAGAMENTO='Z' ,"
                        ' The total is written as a literal, rounded to 6 decimals. Any decimal
                        ' comma from the current culture is turned into a dot so the SQL parses.
                        Sql = Sql & "TOTALEPAGATO=" & Math.Round(Scadenza.TotalePagato + ImportoPagato, 6).ToString.Replace(",", ".") & " WHERE CHIAVE = ?"
                    Else
                        Sql = ""
                    End If
                End If
                If If(Sql, "").Trim <> "" Then
                    cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
                    ' ODBC binds parameters by position, so they must be added in the order of the
                    ' ? marks: user, program, key.
                    cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                    cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    ' CInt throws if ChiaveScadenza is not numeric. The exception is caught, so
                    ' the method returns False.
                    cmd.Parameters.AddWithValue("@CHIAVE", CInt(ChiaveScadenza))
                    ' If no row is updated, the method fails. The transaction is left open for the
                    ' caller to roll back.
                    If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_update")
                End If

                ' The distinta and the invoice are refreshed after the due item, so they can read
                ' its new totals in the same transaction.
                If Scadenza.ChiaveDistinta > 0 Then
                    If Not AggiornaTestataDistinta(DBdata, DBdataTran, Scadenza.ChiaveDistinta) Then Throw New Exception("er_AggiornaTestataDistinta_" & Scadenza.ChiaveDistinta)
                End If
                If Scadenza.ChiaveFattura > 0 Then
                    If Not AggiornaPagamentoFattura(DBdata, DBdataTran, Scadenza.ChiaveFattura, True, Scadenza.TipoScadenziario) Then Throw New Exception("er_AggiornaPagamentoFattura")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone form: opens its own company connection and transaction, then commits on success
    ''' or rolls back on failure. Finally closes the connection on every path.
    ''' </summary>
    Public Function AggiornaKContaAbbuono(ByVal ListaChiaviAbbuoni As String, ByVal KRegConta As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not AggiornaKContaAbbuono(DBdata, DBdataTran, ListaChiaviAbbuoni, KRegConta) Then
                Throw New Exception("er_AggiornaKContaAbbuono_" & If(ListaChiaviAbbuoni, "").Trim)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' ListaChiaviAbbuoni holds comma-separated integer keys, and blank entries are skipped. For
    ''' example, "3, ,7" yields keys 3 and 7 and the placeholders "?,?". A non-numeric entry throws
    ''' and the method returns False. An empty list also fails, because "IN ()" would not be valid
    ''' SQL.
    ''' </summary>
    Public Function AggiornaKContaAbbuono(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviAbbuoni As String, ByVal KRegConta As Integer) As Boolean
        Try
            Dim Chiavi As New System.Collections.Generic.List(Of Integer)
            For Each ElementoLista As String In If(ListaChiaviAbbuoni, "").Split(","c)
                If ElementoLista.Trim <> "" Then Chiavi.Add(Integer.Parse(ElementoLista.Trim))
            Next
            If Chiavi.Count = 0 Then Throw New Exception("er_updateKREGCONT")
            Dim Segnaposti As String = ""
            For i As Integer = 0 To Chiavi.Count - 1
                Segnaposti = Segnaposti & If(i = 0, "?", ",?")
            Next
            Dim Sql As String = "UPDATE dt_scad_abb SET KREGCONT=? WHERE CHIAVE IN ( " & Segnaposti & ")"
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' KREGCONT is added first to match its ? position, followed by the keys in list order.
            cmd.Parameters.AddWithValue("@KREGCONT", KRegConta)
            For i As Integer = 0 To Chiavi.Count - 1
                cmd.Parameters.AddWithValue("@CHIAVE" & i, Chiavi(i))
            Next
            ' Succeeds if at least one row changes, even when some keys match no abbuono.
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_updateKREGCONT")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone form with three connections: a read connection and a system-database connection,
    ''' both outside any transaction, plus a company connection carrying the transaction. The
    ''' transaction commits only when the inner call succeeds.
    ''' </summary>
    Public Function PagaEffetto(ByVal ChiaveEffetto As String, ByVal KDistinta As Integer, ByVal DataReg As Integer, ByVal DataDoc As Integer) As Boolean
        Dim DBdata As New OdbcConnection, DbSys As New OdbcConnection, DbDataRead As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DbDataRead.ConnectionString = Login.DBAziendaString
            DbDataRead.Open()
            DbSys.ConnectionString = Login.DBString
            DbSys.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not PagaEffetto(DBdata, DBdataTran, DbSys, DbDataRead, ChiaveEffetto, KDistinta, DataReg, DataDoc) Then
                Throw New Exception("er_PagaEffetto_" & ChiaveEffetto)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                DbDataRead.Close()
                DbSys.Close()
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only if BeginTransaction was reached. An earlier Open failure leaves
            ' DBdataTran as Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DbDataRead.State <> ConnectionState.Closed Then DbDataRead.Close()
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the distinta inside the transaction and finds the company bank from its ContoCorrente
    ''' in the system database. A missing distinta or a bank with a blank code aborts before any
    ''' payment is made.
    ''' </summary>
    Public Function PagaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal ChiaveEffetto As String, ByVal KDistinta As Integer, ByVal DataReg As Integer, ByVal DataDoc As Integer) As Boolean

        Try
            Dim FunzioniPegasoNG As New FunzioniPegasoWeb(Login)

            Dim Distinta = RecuperaDistinta(DBdata, DBdataTran, KDistinta)
            If Distinta.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinta_" & KDistinta)
            Else
                Dim BancaAzienda As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoNG.RecuperaBancaAzienda(DBSys, If(Distinta.ContoCorrente, "").Trim, True)
                If If(BancaAzienda.CodiceBanca, "").Trim = "" Then
                    Throw New Exception("er_RecuperaBancaAzienda_" & If(Distinta.ContoCorrente, "").Trim)
                Else
                    ' The resolved distinta and bank are passed on, so the final step needs no
                    ' further lookups for them.
                    If Not PagaEffetto(DBdata, DBdataTran, DBSys, DBDataRead, ChiaveEffetto, DataReg, DataDoc, Distinta, BancaAzienda) Then
                        Throw New Exception("er_PagaEffetto_ " & ChiaveEffetto)
                    Else
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
End Class
