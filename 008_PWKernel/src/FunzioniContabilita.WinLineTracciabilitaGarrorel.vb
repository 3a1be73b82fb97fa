' Moves sales invoices from the company database into a destination accounting database over ODBC,
' and keeps traceability rows there. The transfer routine opens its own connection to the company
' database and loads causal, tax-liability and conversion lookups once. It then handles each
' invoice inside its own pair of transactions: header refresh, optional virtual stamp, due-date
' schedule, data copy through GARROREL_WinLine_TransferToContabilita_Dati, and the sent flag,
' committed at the end or rolled back on error. The helpers here log failures and report them by
' returning False, -1, Nothing or an error text, so callers must test the result.
Imports System.Data.Odbc
Imports System.Web.HttpServerUtility
Imports System.Web.UI

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Replaces the traceability rows for one TipoReg/Elemento/NumeroFattura key in TRANS_REG_TRAC,
    ''' inside the caller's transaction. Existing rows are counted, deleted and checked against that
    ''' count, then one row with DataDoc and Stato is inserted. Returns True only when the insert
    ''' affects exactly one row; on any error it logs and returns False, leaving rollback to the
    ''' caller.
    ''' </summary>
    Public Function WinLine_Tracciabilita_InsertTranReg(ByRef DBDest As OdbcConnection, _
        ByRef DBDestTran As OdbcTransaction, _
        ByVal TipoReg As Integer, _
        ByVal Elemento As String, _
        ByVal NumeroFattura As String, _
        ByVal DataDoc As Integer, _
        ByVal Stato As String) As Boolean

        Try
            Dim Stringa As String = ""

            Dim Tabella As String = "TRANS_REG_TRAC"

            Dim Comando As OdbcCommand = Nothing

            ' An empty FiltroStato counts rows for the key whatever their Stato, matching the
            ' DELETE below, which has no Stato condition either. A result of -1 means the counter
            ' itself failed.
            Dim Conto As Integer = WinLine_Tracciabilita_ContaRecord(DBDest, DBDestTran, Tabella, TipoReg,
                                                                     Elemento, NumeroFattura, "")

            If Conto < 0 Then
                Throw New Exception("er_WinLine_Tracciabilita_ContaRecord_" & NumeroFattura)
            End If

            If Conto > 0 Then
                Stringa = "DELETE " & Tabella & " WHERE TipoReg=" & TipoReg
                Stringa &= " AND Elemento='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'"
                Stringa &= " AND NumeroFattura='" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'"

                Comando = New OdbcCommand(Stringa, DBDest, DBDestTran)
                ' If the number of deleted rows differs from the count (for example 2 counted, 1
                ' deleted), the function stops before inserting, and the delete is still pending
                ' in the caller's transaction.
                If Comando.ExecuteNonQuery() <> Conto Then
                    Throw New Exception("er_DeleteRigaUguale")
                End If
            End If

            Stringa = "INSERT INTO " & Tabella & " (TipoReg,Elemento,NumeroFattura,DataDoc,Stato)" 
            Stringa &= " VALUES("
            Stringa &= TipoReg & ","
            Stringa &= "'" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            Stringa &= "'" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            Stringa &= DataDoc & ","
            ' Elemento and NumeroFattura are embedded after passing through Utility.ValidateString
            ' with the Alfanumerico match type. Stato goes as an ODBC positional parameter, and
            ' Stato & "" turns Nothing into an empty string.
            Stringa &= "?)"

            Comando = New OdbcCommand(Stringa, DBDest, DBDestTran)
            Comando.Parameters.AddWithValue("@Stato", Stato & "")
            Dim NumRecIns As Integer = Comando.ExecuteNonQuery()

            If NumRecIns <> 1 Then
                Throw New Exception("er_InsertTranMesoReg_Tracciabilita")
            End If

            WinLine_Tracciabilita_InsertTranReg = True

        Catch ex As Exception

            Utility.LogRecord(ex, "WinLine_Tracciabilita_InsertTranReg")

            WinLine_Tracciabilita_InsertTranReg = False

        End Try
    End Function

    ''' <summary>
    ''' Counts rows in Tabella matching TipoReg, Elemento and NumeroFattura, plus Stato when
    ''' FiltroStato is not empty. Returns 0 when INFORMATION_SCHEMA lists no table of that name, and
    ''' -1 when any step throws, so callers must tell -1 apart from a real count.
    ''' </summary>
    Public Function WinLine_Tracciabilita_ContaRecord(ByRef DBDest As OdbcConnection, _
        ByRef DBDestTran As OdbcTransaction, _
        ByVal Tabella As String, _
        ByVal TipoReg As Integer, _
        ByVal Elemento As String, _
        ByVal NumeroFattura As String, _
        ByVal FiltroStato As String) As Integer
        Try
            Dim Stringa As String = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME=?"
            Dim Comando As New OdbcCommand(Stringa, DBDest, DBDestTran)
            Comando.Parameters.AddWithValue("@TABLE_NAME", Tabella & "")

            ' ExecuteScalar gives the first column of the first matching row, or Nothing when
            ' there is none. Appending "" turns Nothing into "", so the existence test needs no
            ' null check.
            Dim Esiste As String = Comando.ExecuteScalar & ""

            If Esiste.Trim = "" Then
                Return 0
            End If

            Stringa = "Select COUNT(*) FROM " & Tabella
            Stringa &= " WHERE TipoReg=" & TipoReg
            Stringa &= " AND Elemento='" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'"
            Stringa &= " AND NumeroFattura='" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'"
            ' The Stato condition and its parameter are added under the same test, which keeps the
            ' single ? placeholder and the parameter list in step.
            If FiltroStato <> "" Then
                Stringa &= " AND Stato=?"
            End If

            Comando = New OdbcCommand(Stringa, DBDest, DBDestTran)
            If FiltroStato <> "" Then
                Comando.Parameters.AddWithValue("@Stato", FiltroStato)
            End If
            ' COUNT(*) comes back as an Object and is converted implicitly to Integer.
            Dim Conto As Integer = Comando.ExecuteScalar

            Return Conto

        Catch ex As Exception

            Utility.LogRecord(ex, "WinLine_Tracciabilita_ContaRecord")

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Overload that runs the lookup outside any transaction by passing Nothing.
    ''' </summary>
    Public Function WinLine_CaricaHashConvImposte(ByRef DBDest As OdbcConnection,
                                                  ByVal MesoComp As String) As Hashtable
        Try

            Return WinLine_CaricaHashConvImposte(DBDest, Nothing, MesoComp)

        Catch ex As Exception

            Utility.LogRecord(ex, "GALDANEX_ExpMesonic")

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable from t010 that maps c009 to c010 for company MesoComp. Only rows whose
    ''' mesoyear equals the value computed from the current year are read. Returns Nothing on any
    ''' error.
    ''' </summary>
    Public Function WinLine_CaricaHashConvImposte(ByRef DBDest As OdbcConnection,
                                                  ByRef DBDestTran As OdbcTransaction,
                                                  ByVal MesoComp As String) As Hashtable
        Try

            Dim hash As New Hashtable

            ' The mesoyear value is 1368 plus 12 for each year after 2014; in 2016 it is 1368 + 2
            ' * 12 = 1392.
            Dim Stringa As String = "SELECT c009,c010 from t010" _
                                    & " where mesocomp=?" _
                                    & " and mesoyear=" & (1368 + (Date.Now.Year - 2014) * 12)

            ' The command is tied to DBDestTran only when one is passed, so the read runs inside
            ' the caller's transaction when there is one.
            Dim Comando As OdbcCommand = New OdbcCommand(Stringa, DBDest)
            If DBDestTran IsNot Nothing Then
                Comando = New OdbcCommand(Stringa, DBDest, DBDestTran)
            End If
            Comando.Parameters.AddWithValue("@mesocomp", MesoComp & "")

            Using DR As OdbcDataReader = Comando.ExecuteReader

            Do While DR.Read
                ' Hashtable.Add throws on a duplicate c009 key, which makes the whole load return
                ' Nothing.
                hash.Add(DR.Item("c009"), DR.Item("c010"))
            Loop

            End Using

            Return hash

        Catch ex As Exception

            Utility.LogRecord(ex, "GALDANEX_ExpMesonic")

            Return Nothing

        End Try
    End Function

    Public Function WinLine_CaricaHashConvPagamenti(ByRef DBDest As OdbcConnection, _
                                                    ByVal MesoComp As String) As Hashtable
        Try

            Dim hash As New Hashtable


            Return hash

        Catch ex As Exception

            Utility.LogRecord(ex, "GALDANEX_ExpMesonic")

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Overload that runs the lookup outside any transaction by passing Nothing.
    ''' </summary>
    Public Function WinLine_CaricaHashConvVeluteEst(ByRef DBDest As OdbcConnection, _
                                                    ByVal MesoComp As String) As Hashtable
        Try

            Return WinLine_CaricaHashConvVeluteEst(DBDest, Nothing, MesoComp)

        Catch ex As Exception

            Utility.LogRecord(ex, "GALDANEX_ExpMesonic")

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the tax table: maps t002.c000 to c017 for MesoComp and the
    ''' current-year mesoyear. A duplicate c000 or any read error yields Nothing.
    ''' </summary>
    Public Function WinLine_CaricaHashConvVeluteEst(ByRef DBDest As OdbcConnection, _
                                                    ByRef DBDestTran As OdbcTransaction, _
                                                    ByVal MesoComp As String) As Hashtable
        Try

            Dim hash As New Hashtable

            Dim Stringa As String = "SELECT c000,c017 from t002" _
                                     & " where mesocomp=?" _
                                     & " and mesoyear=" & (1368 + (Date.Now.Year - 2014) * 12)

            Dim Comando As OdbcCommand = New OdbcCommand(Stringa, DBDest)
            If DBDestTran IsNot Nothing Then
                Comando = New OdbcCommand(Stringa, DBDest, DBDestTran)
            End If
            Comando.Parameters.AddWithValue("@mesocomp", MesoComp & "")

            Using DR As OdbcDataReader = Comando.ExecuteReader

            Do While DR.Read
                hash.Add(DR.Item("c000"), DR.Item("c017"))
            Loop

            End Using

            Return hash

        Catch ex As Exception

            Utility.LogRecord(ex, "GALDANEX_ExpMesonic")

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Checks one sales invoice before transfer by loading its header. When its sales causal has no
    ''' fiscal causal in an_causaliven, it returns an HTML fragment, starting with &lt;BR&gt;, that
    ''' names the invoice, the causal and its description. Returns "" when the check passes and
    ''' "Errore generico" when the header cannot be read or a lookup throws.
    ''' </summary>
    Private Function GARROREL_WinLine_ControllaFileContabilita(ByRef DBdata As OdbcConnection, ChiaveFattura As Integer, ByRef NumeroFattura As String) As String
        Try

            Dim Risultato As String = ""

            Dim Funzioni As New FunzioniFattureVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Testata As FunzioniFattureVendita.TestataFatturaVendita

            Testata = Funzioni.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_TestataFattura_" & ChiaveFattura)
            End If

            ' Appending "" treats a Nothing from GetCodeValue as empty, so a missing causal row
            ' and an empty fiscal causal are reported the same way.
            Dim Risposta As String = Utility.GetCodeValue(DBdata, "an_causaliven", Testata.Causale, "CODICE", "CAUSALEFISCALE", True, Nothing) & ""
            If Risposta = "" Then
                Risultato &= "<BR>Causale fiscale su  " & Testata.NumeroFattura & " non assegnata a causale " & Testata.Causale & " - " & Utility.GetCodeValue(DBdata, "an_causaliven", Testata.Causale, "CODICE", "DESCRIZIONE", True, Nothing)
            End If

            Return Risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return "Errore generico"

        End Try
    End Function

    ''' <summary>
    ''' Transfers the invoices whose keys are listed, comma separated, in ListaChiaviFatt; keys also
    ''' present in ListaKFattBollo get the virtual stamp first. A failed invoice is logged and
    ''' rolled back, and the loop goes on. So True means the run finished, not that every invoice
    ''' moved; False comes only from errors outside the per-invoice block, such as opening the
    ''' connection, reading the registration maximum or the first progress update.
    ''' </summary>
    Private Function GARROREL_WinLine_TransferToContabilita(ByRef DBDest As OdbcConnection, _
                                                        ByRef DBDataRead As OdbcConnection, _
                                                        ByRef DBSys As OdbcConnection, _
                                                        ByVal ListaChiaviFatt As String, _
                                                        ByRef Errore As String, _
                                                        ByVal ChiaveTask As Integer, _
                                                        ListaKFattBollo As String) As Boolean

        Dim Stringa As String = ""

        ' DBDataSend is a separate connection to the company database, opened here and closed in
        ' Finally. The source-side writes run in transactions on it, while DBDataRead stays
        ' outside them.
        Dim DBDataSend As New Data.Odbc.OdbcConnection
        Dim TranDataSend As Data.Odbc.OdbcTransaction = Nothing
        Dim TranDest As Data.Odbc.OdbcTransaction = Nothing

        Try
            DBDataSend.ConnectionString = Login.DBAziendaString
            DBDataSend.Open()

            Dim FunzioniPW As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            Dim FunzScad As FunzioniScadenziari = New FunzioniScadenziari(Login)
            Dim FunzioniFatt As FunzioniFattureVendita = New FunzioniFattureVendita(Login)

            Dim HashCauV As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBDataRead, "")
            Dim HashAssFisc As SortedList = FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)

            ' The conversion tables are loaded once, outside any transaction, and shared by every
            ' invoice. A load error leaves Nothing here instead of stopping the run.
            Dim HashConvImposte As Hashtable = WinLine_CaricaHashConvImposte(DBDest, Login.Azienda)
            Dim HashConvVeluteEst As Hashtable = WinLine_CaricaHashConvVeluteEst(DBDest, Login.Azienda)
            Dim HashConvPagamenti As Hashtable = WinLine_CaricaHashConvPagamenti(DBDest, Login.Azienda)
            Dim Comm As Odbc.OdbcCommand = Nothing
            Dim Testata As FunzioniFattureVendita.TestataFatturaVendita
            Testata = Nothing
            Dim i As Integer = 0
            Dim NrReg As Integer = 1

            ' Registration numbers continue from the highest one in TRANS_REG_VEN: with a maximum
            ' of 57, the first invoice gets 58. On an empty table MAX is NULL, and numbering
            ' starts at 1.
            Stringa = "SELECT MAX(Numeroregistrazione) FROM TRANS_REG_VEN"
            Comm = New Odbc.OdbcCommand(Stringa, DBDest)
            Dim MaxNumReg As Object = Comm.ExecuteScalar
            If Not MaxNumReg Is DBNull.Value Then
                NrReg = Integer.Parse(MaxNumReg) + 1
            End If

            If (ListaChiaviFatt & "").Trim <> "" Then

                If ChiaveTask > 0 Then
                    ' Progress is reported as "done-total". The total counts every comma-separated
                    ' entry, including blank or "null" ones skipped below, so "5,,7" starts at
                    ' 0-3. If this first update fails, the whole run aborts with Errore set.
                    If Not FunzioniPW.aggJobMonitorState(DBSys, ChiaveTask, PWKernel.FunzioniPegasoWeb.jobsState.inCorso, i & "-" & ((ListaChiaviFatt & "").Trim.Split(",").Count), "") Then
                        Errore = "er_aggJobMonitorState"
                        Throw New Exception("er_aggJobMonitorState")
                    End If
                End If
                For Each IdMov In (ListaChiaviFatt & "").Trim.Split(",")
                    ' Blank entries and the literal text null are skipped and never advance the
                    ' done counter.
                    If (IdMov & "").Trim <> "" AndAlso (IdMov & "").Trim <> "null" Then
                        Try
                            ' Each invoice gets a fresh transaction on the source connection and
                            ' another on DBDest; every write up to the commits runs inside them.
                            TranDataSend = DBDataSend.BeginTransaction
                            TranDest = DBDest.BeginTransaction

                            ' Wrapping both the list and the key in commas matches whole keys
                            ' only: with ListaKFattBollo "12,3", key 3 finds ",3," while key 2
                            ' finds nothing inside ",12,". A non-numeric key throws here, and that
                            ' invoice is skipped.
                            If ("," & ListaKFattBollo & ",").Contains("," & Integer.Parse((IdMov & "").Trim) & ",") Then
                                If Not FunzioniFatt.ApplicaBolloVirtuale(DBDataSend, TranDataSend, CInt(IdMov), True) Then
                                    Throw New Exception("er_ApplicaBollo_" & IdMov)
                                End If
                            End If

                            Testata = FunzioniFatt.RecuperaTestataFatturaVendita(DBDataSend, TranDataSend, Integer.Parse((IdMov & "").Trim))
                            If Testata.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Integer.Parse((IdMov & "").Trim))
                            End If

                            ' The header is read first to get EseguitoSuddCoan, whose negation is
                            ' passed to the update. It is read again afterwards so the steps below
                            ' work on the updated values.
                            If Not FunzioniFatt.AggiornaTestataFatturaVendita(DBDataSend, TranDataSend, DBDataRead, Integer.Parse((IdMov & "").Trim), False, "transfercontabilita", True, False, False, Not Testata.EseguitoSuddCoan) Then
                                Throw New Exception("er_AggiornaTestataFatturaVendita_" & (IdMov & "").Trim)
                            End If

                            Testata = FunzioniFatt.RecuperaTestataFatturaVendita(DBDataSend, TranDataSend, Integer.Parse((IdMov & "").Trim))
                            If Testata.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Integer.Parse((IdMov & "").Trim))
                            End If

                            Dim NoScad As Boolean = True
                            ' A new client schedule is written only when no existing due date has
                            ' a payment status other than "N" or a reminder level above 0. An
                            ' invoice with no due dates at all also gets one.
                            For Each sc As FunzioniScadenziari.Scadenza In FunzScad.PrelevaScadenzeFattura(DBDataSend, TranDataSend, Testata.Chiave, FunzioniScadenziari.TipoScadenziario.Cliente)
                                If sc.AvanzamentoPagamento <> "N" OrElse sc.LivelloSoll > 0 Then
                                    NoScad = False
                                    Exit For
                                End If
                            Next

                            If NoScad Then
                                If Not FunzScad.InserisciScadenziario(DBDataRead, DBDataSend, TranDataSend, Testata.Chiave, FunzioniScadenziari.TipoScadenziario.Cliente) Then
                                    Throw New Exception("er_InserisciScadenziarioFatturaVendita_" & Testata.Chiave)
                                End If

                                If Not FunzioniFatt.SettaAvanzamentoPagamentoTestataFatturaVendita(DBDataSend, TranDataSend, Testata.Chiave, FunzioniFattureVendita.StatoPagamentoFattura.EmessaScadenza) Then
                                    Throw New Exception("er_SettaAvanzamentoPagamentoTestataFatturaVendita_" & Testata.Chiave)
                                End If
                            End If

                            ' The accounting rows are written with the current NrReg through both
                            ' transactions. The sent flag is set only after this succeeds.
                            If Not GARROREL_WinLine_TransferToContabilita_Dati(DBDataSend, TranDataSend, DBDest, TranDest, DBDataRead, Testata, NrReg, HashCauV, HashAssFisc, HashConvImposte, HashConvVeluteEst) Then
                                Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_Dati_" & Testata.Chiave)
                            End If

                            If Not FunzioniFatt.SettaFlagSentContabilita(DBDataSend, TranDataSend, Testata.Chiave, True) Then
                                Throw New Exception("er_SettaFlagSentContabilita_" & Testata.Chiave)
                            End If

                            ' NrReg advances only after every step for the invoice has succeeded,
                            ' so an invoice that fails before this point does not use up a number.
                            NrReg += 1

                            TranDataSend.Commit()

                            TranDest.Commit()

                            i += 1
                            ' A failure here comes after both commits. The catch below then finds
                            ' Connection set to Nothing and skips the rollback, so the invoice
                            ' stays transferred while the error is logged and Errore is set.
                            If ChiaveTask > 0 Then
                                If Not FunzioniPW.aggJobMonitorState(DBSys, ChiaveTask, PWKernel.FunzioniPegasoWeb.jobsState.inCorso, i & "-" & ((ListaChiaviFatt & "").Trim.Split(",").Count), "") Then
                                    Errore = "er_aggJobMonitorState"
                                    Throw New Exception("er_aggJobMonitorState")
                                End If
                            End If
                        Catch ex As Exception
                            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
                            ' A committed or rolled-back transaction reports Connection as
                            ' Nothing, so only transactions still open are rolled back. This
                            ' includes the case where BeginTransaction failed and a variable still
                            ' holds the previous invoice's completed transaction.
                            If TranDataSend IsNot Nothing AndAlso TranDataSend.Connection IsNot Nothing Then
                                TranDataSend.Rollback()
                            End If
                            If TranDest IsNot Nothing AndAlso TranDest.Connection IsNot Nothing Then
                                TranDest.Rollback()
                            End If
                        End Try
                    End If
                Next
            End If

            ' Reached even when some invoices failed inside the loop.
            Return True
        Catch ex As Exception

            Utility.LogRecord(ex, "GARROREL_ExpMesonic")

            Return False

        Finally

            ' Only DBDataSend is closed here; DBDest, DBDataRead and DBSys come from the caller
            ' and stay open.
            If Not DBDataSend.State = ConnectionState.Closed Then
                DBDataSend.Close()
            End If

        End Try

    End Function

End Class
