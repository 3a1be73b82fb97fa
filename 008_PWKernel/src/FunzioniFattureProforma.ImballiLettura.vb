' Deletes customs tariff rows of proforma invoices, reads the packaging component rows of invoice
' lines from dt_fatpro_rows_imb, and assigns a packaging group to an invoice line. Most operations
' come as overloads. The public entry point opens its own connection on Login.DBAziendaString, and
' a transaction when it writes, then delegates to the overload that takes a connection and
' transaction. Inner overloads log exceptions through Utility.LogRecord and return False or
' Nothing instead of throwing. Each outer wrapper turns a False result back into an exception so
' its Catch rolls back, and reads made with no transaction build their command without one.
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Deletes one tariff row by key in a transaction of its own. It commits only if the inner
    ''' overload succeeds. Any failure rolls back, is logged and yields False, and the Finally block
    ''' closes the connection when the exception path skipped the Close before Return.
    ''' </summary>
    Public Function EliminaTariffaDoganaleFattura(ByVal Chiave As Integer) As Boolean
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBDatiTran As Odbc.OdbcTransaction = Nothing

        Try

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            DBDatiTran = DBDati.BeginTransaction

            ' The inner overload swallows its own exceptions and only returns False. Throwing here
            ' is what routes control into the Catch so the transaction is rolled back instead of
            ' committed.
            If EliminaTariffaDoganaleFattura(DBDati, DBDatiTran, Chiave) = False Then
                Throw New Exception("er_EliminaTariffaDoganaleFattura")
            End If

            DBDatiTran.Commit()

            DBDati.Close()
            Return True
        Catch ex As Exception
            ' DBDatiTran is still Nothing if Open or BeginTransaction threw, so a rollback is
            ' attempted only once a transaction exists.
            If Not DBDatiTran Is Nothing Then
                DBDatiTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes from dt_fatpro_tarif the row whose CHIAVE equals Chiave, using the caller's
    ''' connection and transaction, and never commits. Success requires Utility.DeleteRecord to
    ''' return exactly 1. Any other result, such as 0 for a key that does not exist, is treated as
    ''' an error and gives False.
    ''' </summary>
    Public Function EliminaTariffaDoganaleFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Parametri As New System.Collections.Specialized.StringCollection

            ' The filter is passed as text. For example, Chiave 57 becomes "CHIAVE=57".
            Parametri.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_tarif", Parametri, True) <> 1 Then
                Throw New Exception("er_EliminaTariffaDoganaleFattura")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all tariff rows of an invoice in a transaction of its own. It uses the same commit,
    ''' rollback and close sequence as the single-row wrapper above.
    ''' </summary>
    Public Function EliminaTariffaDoganaleDaKFattura(ByVal KFattura As Integer) As Boolean
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBDatiTran As Odbc.OdbcTransaction = Nothing

        Try

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            DBDatiTran = DBDati.BeginTransaction

            If EliminaTariffaDoganaleDaKFattura(DBDati, DBDatiTran, KFattura) = False Then
                Throw New Exception("er_EliminaTariffaDoganaleDaKFattura")
            End If

            DBDatiTran.Commit()

            DBDati.Close()
            Return True
        Catch ex As Exception
            If Not DBDatiTran Is Nothing Then
                DBDatiTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the tariff rows of invoice KFattura and deletes them one by one by key through the
    ''' single-row overload, all inside the caller's transaction. The first failed deletion stops
    ''' the loop and returns False. Deletions already made stay pending in the transaction, so the
    ''' caller must roll back.
    ''' </summary>
    Public Function EliminaTariffaDoganaleDaKFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFattura As Integer) As Boolean
        Try
            Dim ListaElementi As ArrayList

            ListaElementi = RecuperaRigheTariffaDaKFattura(DBdata, DBdataTran, KFattura)
            ' A missing or empty list means there is nothing to delete, and it counts as success:
            ' an invoice with no tariff rows returns True.
            If (Not ListaElementi Is Nothing) AndAlso (Not ListaElementi Is DBNull.Value) AndAlso (ListaElementi.Count > 0) Then
                For Each Elemento As TariffaDoganaleFtPro In ListaElementi
                    If EliminaTariffaDoganaleFattura(DBdata, DBdataTran, Elemento.Chiave) = False Then
                        ' The message carries the key of the row that failed, so the log shows
                        ' which tariff row stopped the batch.
                        Throw New Exception("er_EliminaTariffaDoganaleFattura_" & Elemento.Chiave)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current DataRow of the enumerator into an ImballoRigaFattura by column name, so
    ''' the caller must already have called MoveNext. If any column read or conversion throws, the
    ''' error is logged and Nothing is returned instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaImballoRigaFattura(ByVal RigheDati As IEnumerator) As ImballoRigaFattura
        Try
            Dim Elemento As New ImballoRigaFattura

            Elemento = New ImballoRigaFattura
            Elemento.Chiave = RigheDati.Current("CHIAVE")
            Elemento.ChiaveRigaFattura = RigheDati.Current("CHIAVERIGAFATTURA")
            Elemento.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            Elemento.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
            Elemento.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            Elemento.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            Elemento.Magazzino = RigheDati.Current("MAGAZZINO")
            Elemento.UM = RigheDati.Current("UM")
            Elemento.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            Elemento.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            Elemento.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")
            ' Concatenating "" turns a DBNull column into an empty string before Trim, so a null
            ' falls into Case Else instead of throwing. Only V and S select a real unloading mode.
            ' N, blank, null and any other code all map to NonGestito.
            Select Case CStr(RigheDati.Current("SCARICOCOMPONENTE") & "").Trim
                Case "V"
                    Elemento.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    Elemento.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    Elemento.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    Elemento.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            Elemento.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")
            Select Case CStr(RigheDati.Current("TIPOCOMPONENTE") & "").Trim
                Case "E"
                    Elemento.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    Elemento.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    Elemento.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    Elemento.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select
            Elemento.ChiaveMovimentoCollegato = RigheDati.Current("CHIAVEMOVIMENTOCOLLEGATO")

            Return Elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the packaging components of one invoice line on a short-lived connection of its own,
    ''' outside any transaction. On error it returns Nothing, and the Finally block guarantees the
    ''' connection is closed.
    ''' </summary>
    Public Function RecuperaImballiRigaFattura(ByVal ChiaveRiga As Integer) As ArrayList
        Dim Rit As ArrayList
        Dim DBDati As New Odbc.OdbcConnection

        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            ' A Nothing transaction tells the three-argument overload to build its command without
            ' enlisting it in a transaction.
            Dim TransazioneDBDati As Odbc.OdbcTransaction = Nothing

            Rit = RecuperaImballiRigaFattura(DBDati, TransazioneDBDati, ChiaveRiga)

            DBDati.Close()

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same read, but on a connection the caller has already opened and keeps owning. It is not
    ''' closed here.
    ''' </summary>
    Public Function RecuperaImballiRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Dim Rit As ArrayList

        Try
            Dim TransazioneDBDati As Odbc.OdbcTransaction = Nothing

            Rit = RecuperaImballiRigaFattura(DBdata, TransazioneDBDati, ChiaveRiga)

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of dt_fatpro_rows_imb for invoice line ChiaveRiga, sorted by CHIAVEIMBALLO
    ''' and then CHIAVE. A line with no components gives an empty list, not Nothing; Nothing means
    ''' the query itself failed. A row that fails mapping still adds a Nothing entry to the list.
    ''' </summary>
    Public Function RecuperaImballiRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim Rit As New ArrayList
            Dim SQLStr As String

            SQLStr = "SELECT * FROM dt_fatpro_rows_imb WHERE CHIAVERIGAFATTURA=" & ChiaveRiga
            SQLStr += " ORDER BY CHIAVEIMBALLO,CHIAVE"

            Dim cmd As Odbc.OdbcCommand = Nothing

            ' When the connection has a pending transaction, ADO.NET requires the command to be
            ' enlisted in it, so the transaction is attached whenever the caller supplied one.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLStr, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(SQLStr, DBdata, DBdataTran)
            End If
            Dim adp As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            adp.Fill(dt)
            Dim righeDati As IEnumerator = dt.Rows.GetEnumerator
            Do While righeDati.MoveNext
                Rit.Add(RiempiStrutturaImballoRigaFattura(righeDati))
            Loop

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a single packaging component by its own key on a short-lived connection of its own,
    ''' closing it in Finally.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaFattura(ByVal ChiaveComponenteImballo As Integer) As ImballoRigaFattura
        Dim Rit As ImballoRigaFattura
        Dim DBDati As New Odbc.OdbcConnection

        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            Dim TransazioneDBDati As Odbc.OdbcTransaction = Nothing

            Rit = RecuperaComponenteImballoRigaFattura(DBDati, TransazioneDBDati, ChiaveComponenteImballo)

            DBDati.Close()

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Single-component read on the caller's open connection without a transaction. The connection
    ''' is left open for the caller.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveComponenteImballo As Integer) As ImballoRigaFattura
        Dim Rit As ImballoRigaFattura

        Try
            Dim TransazioneDBDati As Odbc.OdbcTransaction = Nothing

            Rit = RecuperaComponenteImballoRigaFattura(DBdata, TransazioneDBDati, ChiaveComponenteImballo)

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one component by CHIAVE. Rit starts as a new empty ImballoRigaFattura, so a key
    ''' with no matching row returns an empty object rather than Nothing. Callers must check its
    ''' fields to detect "not found". If several rows matched, the last one mapped would win.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponenteImballo As Integer) As ImballoRigaFattura
        Try
            Dim Rit As New ImballoRigaFattura
            Dim SQLStr As String

            SQLStr = "SELECT * FROM dt_fatpro_rows_imb WHERE CHIAVE=" & ChiaveComponenteImballo

            Dim cmd As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLStr, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(SQLStr, DBdata, DBdataTran)
            End If
            Dim adp As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            adp.Fill(dt)
            Dim righeDati As IEnumerator = dt.Rows.GetEnumerator
            Do While righeDati.MoveNext
                Rit = RiempiStrutturaImballoRigaFattura(righeDati)
            Loop

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads every component row carrying a given packaging key on a short-lived connection of its
    ''' own.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaFattura(ByVal ChiaveImballo As Integer) As ArrayList
        Dim Rit As ArrayList
        Dim DBDati As New Odbc.OdbcConnection

        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            Dim TransazioneDBDati As Odbc.OdbcTransaction = Nothing

            Rit = RecuperaListaComponentiImballoRigaFattura(DBDati, TransazioneDBDati, ChiaveImballo)

            DBDati.Close()

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same list read on the caller's open connection, with no transaction and without closing it.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveImballo As Integer) As ArrayList
        Dim Rit As ArrayList

        Try
            Dim TransazioneDBDati As Odbc.OdbcTransaction = Nothing

            Rit = RecuperaListaComponentiImballoRigaFattura(DBdata, TransazioneDBDati, ChiaveImballo)

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters on CHIAVEIMBALLO alone, so rows belonging to any invoice line with that packaging
    ''' key are returned. Because CHIAVEIMBALLO is constant in the result, the effective order is by
    ''' CHIAVE. It returns an empty list when nothing matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer) As ArrayList
        Try
            Dim Rit As New ArrayList
            Dim SQLStr As String

            SQLStr = "SELECT * FROM dt_fatpro_rows_imb WHERE CHIAVEIMBALLO=" & ChiaveImballo
            SQLStr += " ORDER BY CHIAVEIMBALLO,CHIAVE"

            Dim cmd As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLStr, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(SQLStr, DBdata, DBdataTran)
            End If
            Dim adp As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            adp.Fill(dt)
            Dim righeDati As IEnumerator = dt.Rows.GetEnumerator
            Do While righeDati.MoveNext
                Rit.Add(RiempiStrutturaImballoRigaFattura(righeDati))
            Loop

            Return Rit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reassigns the packaging group of one invoice line using two connections. DBdata carries the
    ''' transaction for all writes and the invoice line read. DBdataRead is a separate connection
    ''' used by the inner overload to read product packaging, so that read is not part of the
    ''' transaction. The transaction is committed only if the whole recalculation succeeds.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaFattura(ByVal ChiaveRigaFattura As Integer, ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBdataRead As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            If RicalcolaGruppoImballiRigaFattura(DBdataRead, DBdata, DBdataTran, ChiaveRigaFattura, AggiornaRigaFattura, AggiornaFattura) = False Then
                Throw New Exception("er_RicalcolaGruppoImballiRigaFattura")
            End If

            DBdataTran.Commit()

            DBdata.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            ' Here the error is logged before the rollback. Both connections are closed in Finally
            ' whichever path was taken.
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the invoice line inside the caller's transaction, then fetches the product's packaging
    ''' for the line's holder over the read connection. It picks the first packaging whose usage
    ''' mode is Standard, PerVenditaProduz or PerAll and whose group code is not blank. That group
    ''' is inserted with the line quantity as the assigned quantity and 0 as the forced group
    ''' quantity. If no packaging qualifies, nothing is written and True is returned.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaFattura(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        Dim MR As FunzioniProdotti

        Try
            MR = New FunzioniProdotti(Login)

            Dim RigaFatturaProforma As RigaFatturaProforma = RecuperaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of 0 or less is treated as "line not found". A Nothing result would make the
            ' .Chiave access throw, which also ends in the Catch and returns False.
            If RigaFatturaProforma.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaProforma_" & ChiaveRigaFattura)
            End If
            Dim QuantitaBase As Decimal = RigaFatturaProforma.Quantita
            Dim Varia As Boolean = False
            ' The packaging is read for the product and holder of this invoice line. A Nothing
            ' list makes the For Each throw, which ends in the Catch and returns False.
            Dim Imballi As ArrayList = MR.RecuperaImballiProdotto(dbDataRead, RigaFatturaProforma.Prodotto, RigaFatturaProforma.CodiceIntestatario, False)
            For Each ElementoImballo As FunzioniProdotti.ImballoProdotto In Imballi
                ' Concatenating "" lets a Nothing group code compare as blank instead of failing
                ' in Trim, so packaging with no group is skipped.
                If ((ElementoImballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.Standard) OrElse
                    (ElementoImballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz) OrElse
                    (ElementoImballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll)) AndAlso
                    Not ((ElementoImballo.GruppoImballo & "").Trim = "") Then
                    ' Any failure of the insert is rethrown so the Catch reports False and the
                    ' outer wrapper rolls back. The two Aggiorna flags are passed through
                    ' unchanged.
                    If InserisciGruppoImballiRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveRigaFattura, RigaFatturaProforma.ChiaveFattura,
                                                         ElementoImballo.GruppoImballo, QuantitaBase, 0,
                                                         RigaFatturaProforma.NumeroFattura, RigaFatturaProforma.DataFattura, RigaFatturaProforma.CodiceIntestatario,
                                                         AggiornaRigaFattura, AggiornaFattura) = False Then
                        Throw New Exception("er_InserisciGruppoImballiRigaFattura")
                    End If
                    Varia = True
                    ' Only the first qualifying packaging is applied. Later matches in the list
                    ' are ignored even if they also qualify.
                    Exit For
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for assigning a packaging group to an invoice line. It opens a write
    ''' connection with a transaction plus a separate read connection, delegates to the overload
    ''' taking both, and commits only when that returns True.
    ''' </summary>
    Public Function InserisciGruppoImballiRigaFattura(ByVal ChiaveRigaFattura As Integer, ByVal ChiaveFattura As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal,
                                                      ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceIntestatario As String,
                                                      ByVal AggiornaRigaFattura As Boolean, ByVal AggiornaFattura As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBdataRead As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            If InserisciGruppoImballiRigaFattura(DBdataRead, DBdata, DBdataTran, ChiaveRigaFattura, ChiaveFattura, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, NumeroFattura, DataFattura, CodiceIntestatario, AggiornaRigaFattura, AggiornaFattura) = False Then
                Throw New Exception("er_InserisciGruppoImballiRigaFattura")
            End If

            DBdataTran.Commit()

            DBdata.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            ' The rollback runs only if BeginTransaction was reached. It happens before logging,
            ' and Finally then closes both connections.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try
    End Function

End Class
