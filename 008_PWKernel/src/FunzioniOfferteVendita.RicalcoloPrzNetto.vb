' Keeps a history of sales-offer row pricing in dt_offven_rows_rp and recalculates the net price
' of offer rows. Each operation has a form that owns the connection: it opens the company
' database, starts a transaction, calls the form that takes a connection and a transaction, and
' commits only if that call succeeds, otherwise it rolls back. The core forms log their own errors
' and return -1 or False instead of throwing, so the wrappers turn a failed result into an
' exception to reach the rollback. Recalculating a row reads it, saves its current unit, quantity,
' price and discounts as a new history record, and then writes back a rounded net price through
' ModificaRigaOffertaVendita. The multi-row form repeats this for each key in a comma-separated
' list inside one transaction. ControllaBlocchi opens a connection without a transaction and
' returns the error table built by the overload that takes one.
Imports PWKernel.PWConstants.TipoProgramma
Imports PWKernel.PWConstants
Imports PWKernel.Buffer

Partial Public Class FunzioniOfferteVendita

#Region " Ricalcolo Prezzo Netto "

    ''' <summary>
    ''' Inserisce un record nella tabella dt_offven_rows_rp
    ''' </summary>
    ''' <param name="ChiaveOfferta">Chiave dell'offerta di vendita</param>
    ''' <param name="ChiaveRiga">Chiave della riga dell'offerta di vendita</param>
    ''' <param name="Promozione">Promozione</param>
    ''' <param name="UM">Unita' di misura</param>
    ''' <param name="Quantita">Quantita'</param>
    ''' <param name="Prezzo">Prezzo</param>
    ''' <param name="Sconto1">Sconto1</param>
    ''' <param name="Sconto2">Sconto2</param>
    ''' <param name="Sconto3">Sconto3</param>
    ''' <param name="Sconto4">Sconto4</param>
    ''' <param name="Sconto5">Sconto5</param>
    ''' <param name="Sconto6">Sconto6</param>
    ''' <param name="Sconto7">Sconto7</param>
    ''' <param name="Sconto8">Sconto8</param>
    ''' <param name="Sconto9">Sconto9</param>
    ''' <param name="ScontoNC">Sconto NC</param>
    Public Function InserisciRicalcoloPrzNetto(ByVal ChiaveOfferta As Integer, ByVal ChiaveRiga As Integer, ByVal Promozione As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, _
                           ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                           ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                           ByVal UMVendita As String, ByVal QtaVendita As Decimal, ByVal PrezzoVendita As Decimal) As Integer

        ' This form opens and closes its own connection and transaction from
        ' Login.DBAziendaString, so it cannot join a transaction the caller already holds; the
        ' overload taking DBData and DBTran is the one that can.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Chiave As Integer
            Chiave = InserisciRicalcoloPrzNetto(DBData, DBTran, _
                                        ChiaveOfferta, ChiaveRiga, Promozione, UM, Quantita, _
                                        Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, _
                                        Sconto8, Sconto9, ScontoNC, _
                                        UMVendita, QtaVendita, PrezzoVendita)
            ' The core overload logs its own error and returns -1 instead of throwing. A key of
            ' zero or less is therefore turned into an exception here so that the Catch rolls the
            ' insert back.
            If Chiave <= 0 Then
                Throw New Exception("Er_InserisciRicalcoloPrzNetto")
            End If

            ' The commit comes before Close. If any earlier step fails, the Finally block still
            ' closes the connection.
            DBTran.Commit()
            DBData.Close()

            Return Chiave

        Catch ex As Exception

            ' DBTran is still Nothing when Open or BeginTransaction failed, and in that case there
            ' is nothing to roll back. The -1 returned below matches the failure value of the core
            ' overload.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return -1

        Finally
            ' This only closes a connection left open by a failure. On the success path the
            ' connection is already closed at this point.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce un record nella tabella dt_offven_rows_rp
    ''' </summary>
    ''' <param name="ChiaveOfferta">Chiave dell'offerta di vendita</param>
    ''' <param name="ChiaveRiga">Chiave della riga dell'offerta di vendita</param>
    ''' <param name="Promozione">Promozione</param>
    ''' <param name="UM">Unita' di misura</param>
    ''' <param name="Quantita">Quantita'</param>
    ''' <param name="Prezzo">Prezzo</param>
    ''' <param name="Sconto1">Sconto1</param>
    ''' <param name="Sconto2">Sconto2</param>
    ''' <param name="Sconto3">Sconto3</param>
    ''' <param name="Sconto4">Sconto4</param>
    ''' <param name="Sconto5">Sconto5</param>
    ''' <param name="Sconto6">Sconto6</param>
    ''' <param name="Sconto7">Sconto7</param>
    ''' <param name="Sconto8">Sconto8</param>
    ''' <param name="Sconto9">Sconto9</param>
    ''' <param name="ScontoNC">Sconto NC</param>
    Public Function InserisciRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal ChiaveRiga As Integer, ByVal Promozione As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, _
                  ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                  ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                  ByVal UMVendita As String, ByVal QtaVendita As Decimal, ByVal PrezzoVendita As Decimal) As Integer

        ' Works on the caller's connection, with or without a transaction, and never commits or
        ' rolls back. It returns the CHIAVE of the new record, or -1 on any error.
        Try
            'INSERT nella tabella dt_offven_rows_rp
            Dim Sql As String = "INSERT INTO dt_offven_rows_rp (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEOFFERTA,CHIAVERIGA,PROMOZIONE,UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,UMVEN,QTAVEN,PRZVEN)"
            ' The values follow the column list in order: INUSE 0, empty PRGINUSE and USERINUSE,
            ' the server timestamp for PWDATA, three markers for PWUTENTE, PWPROGRAMMA and DITTA,
            ' then an empty STATO.
            Sql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            'CHIAVE
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_offven_rows_rp AS NEWK),"
            ' The three integer keys are written as literals. Integers print without a decimal
            ' separator, so they need none of the conversion applied to the decimals.
            Sql &= ChiaveOfferta & ","
            Sql &= ChiaveRiga & ","
            Sql &= Promozione & ","
            ' This marker receives UM, the fourth bound parameter.
            Sql &= "?,"
            ' Each decimal is rounded to six places with Math.Round's default midpoint-to-even
            ' rule and printed in the current culture, then any comma is turned into a dot. For
            ' example, 12.3456789 becomes 12.345679; under an Italian culture the printed
            ' "12,345679" is rewritten as "12.345679".
            Sql &= System.Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            ' This marker receives UMVendita, the fifth bound parameter. QtaVendita and
            ' PrezzoVendita close the value list as literals.
            Sql &= "?,"
            Sql &= System.Math.Round(QtaVendita, 6).ToString.Replace(",", ".") & ","
            Sql &= System.Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".")
            Sql &= ")"

            Dim DBCommand As New Odbc.OdbcCommand


            ' With no transaction the command runs on the bare connection. With one, it joins the
            ' caller's transaction, so the caller's rollback also removes this record.
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' ODBC binds the '?' markers by position and ignores these names, so the five
            ' additions must keep the marker order: PWUTENTE, PWPROGRAMMA, DITTA, UM, UMVEN.
            ' Appending "" turns a Nothing value into an empty string.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Both unit codes pass through Utility.ValidateString with the Generico match type
            ' before they are bound.
            DBCommand.Parameters.AddWithValue("@UM", Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.Generico) & "")
            DBCommand.Parameters.AddWithValue("@UMVEN", Utility.ValidateString(UMVendita, TelnoVan.TelnoVan.MatchType.Generico) & "")

            ' Exactly one inserted row is required. Anything else throws, and the Catch below
            ' turns that into -1.
            If DBCommand.ExecuteNonQuery() <> 1 Then
                Throw New Exception()
            End If

            ' The new key is read back as the highest CHIAVE in the table. The query runs on the
            ' same connection and transaction, so the uncommitted insert is visible to it.
            DBCommand = New Odbc.OdbcCommand("SELECT MAX(CHIAVE) FROM dt_offven_rows_rp", DBdata, DBdataTran)
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer.
            Dim Chiave As Integer = DBCommand.ExecuteScalar

            InserisciRicalcoloPrzNetto = Chiave

        Catch ex As Exception

            ' The error is logged and reported as -1 rather than rethrown. Rolling back is left to
            ' whoever owns the transaction.
            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Modifica un record nella tabella dt_offven_rows_rp
    ''' </summary>
    ''' <param name="Chiave">Chiave del record nella tabella dt_offven_rows_rp</param>
    Public Function ModificaRigaRicalcoloPrzNetto(ByVal Chiave As String, ByVal Promozione As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, _
                       ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                       ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal) As Boolean

        ' Same pattern as the insert wrapper: it owns the connection and transaction and commits
        ' only when the core update reports True.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result is turned into an exception so that the Catch rolls the transaction
            ' back. The key is included in the message.
            If Not ModificaRigaRicalcoloPrzNetto(DBdata, DBdataTran, Chiave, Promozione, UM, Quantita, _
                      Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC) Then
                Throw New Exception("er_ModificaRigaRicalcoloPrzNetto_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica un record nella tabella dt_offven_rows_rp
    ''' </summary>
    ''' <param name="Chiave">Chiave della tabella dt_offven_rows_rp</param>
    Public Function ModificaRigaRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String, ByVal Promozione As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, _
                       ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
                       ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal) As Boolean

        ' Rewrites the promotion, unit, quantity, price and ten discount fields of the one history
        ' record identified by Chiave, and stamps PWDATA, PWUTENTE and PWPROGRAMMA. The offer and
        ' row keys and the sale unit, quantity and price columns are not touched.
        Try
            'UPDATE nella dt_offven_rows_rp
            Dim Sql As String = "UPDATE dt_offven_rows_rp SET"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE=?,"
            Sql &= " PWPROGRAMMA=?,"
            ' Promozione is an integer written inline as a literal.
            Sql &= " PROMOZIONE=" & Promozione & ","
            Sql &= " UM=?,"
            ' This uses the same six-place rounding and comma-to-dot rewrite as the insert, so the
            ' literals always use a dot as the decimal separator.
            Sql &= " QUANTITA=" & System.Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= " PREZZO=" & System.Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO1=" & System.Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO2=" & System.Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO3=" & System.Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO4=" & System.Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO5=" & System.Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO6=" & System.Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO7=" & System.Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO8=" & System.Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTO9=" & System.Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            Sql &= " SCONTONC=" & System.Math.Round(ScontoNC, 6).ToString.Replace(",", ".")
            ' The key marker comes last in the statement, so its parameter must be added last.
            Sql &= " WHERE CHIAVE=?"

            Dim DBCommand As New Odbc.OdbcCommand

            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' The positional binding order must match the markers: PWUTENTE, PWPROGRAMMA, UM, then
            ' CHIAVE.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@UM", Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.Generico) & "")
            ' Chiave arrives as a string and is converted with CInt. Text that is not a number
            ' raises an exception, which the Catch turns into False.
            DBCommand.Parameters.AddWithValue("@CHIAVE", CInt(Chiave))

            ' Zero affected rows, which happens when no record has this key, counts as failure
            ' just as more than one does.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaRicalcoloPrzNetto_" & Chiave)
            End If

            Return True

        Catch ex As Exception

            ' The error is logged and False is returned. No rollback happens here.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Elimina un record dalla tabella dt_offven_rows_rp
    ''' </summary>
    ''' <param name="Chiave">Chiave del record da eliminare dalla tabella dt_offven_rows_rp</param>
    Public Function EliminaRigaRicalcoloPrzNetto(ByVal Chiave As Integer) As Boolean

        ' Wraps the single-record delete in its own connection and transaction. It commits only
        ' when exactly one record was removed.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ret As Boolean

            Ret = EliminaRigaRicalcoloPrzNetto(DBData, DBTran, Chiave)
            ' A False result from the core delete becomes an exception so that the Catch rolls
            ' back.
            If Not Ret Then Throw New Exception("Er_EliminaRicalcoloPrzNetto_" & Chiave)

            DBTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Cancella un record dalla tabella dt_offven_rows_rp
    ''' </summary>
    ''' <param name="Chiave">Chiave del record da eliminare dalla tabella dt_offven_rows_rp</param>
    Public Function EliminaRigaRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As Integer) As Boolean

        ' Deletes one history record by key on the caller's connection and transaction. Chiave is
        ' passed ByRef but is not changed.
        Try

            Dim CampiWhere As New Specialized.StringCollection
            CampiWhere.Add("CHIAVE=" & Chiave)
            ' The WHERE condition is built as text, for example "CHIAVE=42", and handed to
            ' Utility.DeleteRecord along with the connection and transaction.
            Dim Ris As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_rows_rp", CampiWhere, True)
            ' Any result other than 1 is a failure, so deleting a key that no longer exists
            ' returns False.
            If Ris <> 1 Then
                Throw New Exception("Er_EliminaRicalcoloPrzNetto_" & Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Elimina tutti i record di una offerta dalla tabella dt_offven_rows_rp (storico del ricalcolo prezzo netto)
    ''' </summary>
    ''' <param name="ChiaveOfferta">Chiave dell'offerta di vendita</param>
    Public Function EliminaStoricoRicalcoloPrzNetto(ByVal ChiaveOfferta As Integer) As Boolean

        ' Wraps the deletion of an offer's whole history in its own connection and transaction.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ret As Boolean

            Ret = EliminaStoricoRicalcoloPrzNetto(DBData, DBTran, ChiaveOfferta)
            ' A False result becomes an exception so that the Catch rolls back.
            If Not Ret Then Throw New Exception("Er_EliminaStoricoRicalcoloPrzNetto_" & ChiaveOfferta)

            DBTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina tutti i record di una offerta dalla tabella dt_offven_rows_rp (storico del ricalcolo prezzo netto)
    ''' </summary>
    ''' <param name="ChiaveOfferta">Chiave dell'offerta della vendita</param>
    Public Function EliminaStoricoRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ChiaveOfferta As Integer) As Boolean

        ' Deletes every history record whose CHIAVEOFFERTA matches, on the caller's connection and
        ' transaction.
        Try

            Dim CampiWhere As New Specialized.StringCollection
            CampiWhere.Add("CHIAVEOFFERTA=" & ChiaveOfferta)
            Dim Ris As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_rows_rp", CampiWhere, True)
            ' Only a negative result is an error. An offer with no saved history therefore still
            ' returns True, unlike the single-record delete, which demands exactly one.
            If Ris < 0 Then
                Throw New Exception("Er_EliminaStoricoRicalcoloPrzNetto_" & ChiaveOfferta)
            End If


            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


#End Region

#Region " RicalcolaPrzNetto "

    ''' <summary>
    '''  Ricalcola il prezzo netto di una riga di offerta 
    ''' </summary>
    ''' <param name="ChiaveRiga">chiave riga</param>
    Public Function RicalcolaPrzNettoRiga(ByVal ChiaveRiga As Integer, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean) As Boolean

        ' Owns the connection and transaction for recalculating one row. The history insert and
        ' the row update are committed together or rolled back together.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ret As Boolean

            ' A False result becomes an exception, so a failure in any step rolls back both the
            ' saved history record and the row change.
            Ret = RicalcolaPrzNettoRiga(DBData, DBTran, ChiaveRiga, InserisciDistintaBaseInTabellaDistinta)
            If Not Ret Then Throw New Exception("er_RicalcolaPrzNettoRiga_" & ChiaveRiga)

            DBTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    '''  Ricalcola il prezzo netto di una riga di offerta 
    ''' </summary>
    ''' <param name="ChiaveRiga">chiave riga</param>
    ''' <param name="DBData">Connessione al Database del' azienda</param>
    Public Function RicalcolaPrzNettoRiga(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean) As Boolean

        ' Uses a connection the caller has already opened, but starts and ends its own transaction
        ' on it. The connection is neither opened nor closed here.
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBTran = DBData.BeginTransaction

            Dim Ret As Boolean

            Ret = RicalcolaPrzNettoRiga(DBData, DBTran, ChiaveRiga, InserisciDistintaBaseInTabellaDistinta)
            If Not Ret Then Throw New Exception("er_RicalcolaPrzNettoRiga_" & ChiaveRiga)

            DBTran.Commit()

            Return True

        Catch ex As Exception
            ' DBTran is Nothing only when BeginTransaction itself failed. In that case there is
            ' nothing to roll back.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    '''  Ricalcola il prezzo netto di una riga di offerta 
    ''' </summary>
    ''' <param name="ChiaveRiga">chiave riga</param>
    ''' <param name="DBData">Connessione al Database del' azienda</param>
    ''' <param name="DBDataTran">transazione del database ( puo' essere nullo se e' una transazione )</param>
    Public Function RicalcolaPrzNettoRiga(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean) As Boolean

        ' Steps run in a fixed order: read the row, save a history snapshot, compute the net
        ' price, convert it to the sale unit if enabled, then update the row. Any failure throws
        ' and returns False without undoing earlier steps, so the owner of the transaction must
        ' roll back to discard the snapshot.
        Try
            Dim riga As RigaOfferta = RecuperaRigaOffertaVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' A row that cannot be read comes back with a key of zero or less.
            If riga.Chiave <= 0 Then Throw New Exception("er_REcuperaRigaOffertaVendita_" & ChiaveRiga)

            ' Inserisce il record in dt_offven_rows_rp
            Dim Chiave As Integer
            ' The snapshot is saved before the row changes, so the history record holds the unit,
            ' quantity, price, ten discounts and sale values as they were before recalculation. If
            ' saving fails, the row is left untouched.
            Chiave = InserisciRicalcoloPrzNetto(DBData, DBDataTran, riga.ChiaveOfferta, riga.Chiave, riga.Promozione, riga.UnitaMisura, riga.Quantita, _
                            riga.Prezzo, riga.Sconto1, riga.Sconto2, riga.Sconto3, riga.Sconto4, riga.Sconto5, riga.Sconto6, riga.Sconto7, _
                            riga.Sconto8, riga.Sconto9, riga.ScontoNC, riga.UMVendita, riga.QuantitaVendita, riga.PrezzoVendita)

            If Chiave <= 0 Then Throw New Exception("Er_InserisciRicalcoloPrzNetto_" & riga.Chiave)

            ' Calcola il prezzo
            Dim PrezzoNetto As Decimal
            ' The result of CalcolaPrezzoScontatoRigaOfferta is rounded to one decimal with the
            ' midpoint-to-even rule. For example, 12.34 gives 12.3, 12.35 gives 12.4 and 12.25
            ' gives 12.2.
            PrezzoNetto = Math.Round(CalcolaPrezzoScontatoRigaOfferta(riga), 1)

            ' Unless the sale-unit conversion below applies, the same value is used as both
            ' prices.
            Dim PrezzoNettoVendita As Decimal = PrezzoNetto

            ' Conversion happens only when the company parameter UTILIZZAUMVENDITA exists, is not
            ' blank and parses as True, and the row is a product row. A value Boolean.Parse cannot
            ' read, such as "1", throws and makes the whole recalculation return False.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA"))) AndAlso riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TRA_RIGA_PRODOTTO Then


                Dim obj As New FunzioniProdotti(Login)
                ' Looks up the row's sale unit for its product.
                Dim um As FunzioniProdotti.UMProdotto = obj.RecuperaUMProdottoDaProdUM(riga.Prodotto, riga.UMVendita, True, 0)

                ' An empty UM means the unit was not found, which aborts the row instead of
                ' writing an unconverted price. Otherwise the net price is multiplied by the
                ' unit's Valore; for example, 10.5 with a Valore of 6 gives 63.0.
                If um.UM <> "" Then
                    PrezzoNettoVendita = PrezzoNetto * um.Valore
                Else
                    Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & riga.Prodotto & "_" & riga.UMVendita)
                End If

            End If

            ' Aggiorna il prezzo nella riga di offerta
            If riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TRA_RIGA_PRODOTTO Then
                ' The flag is ByVal, so forcing it to False for a non-product row affects only
                ' this row. In RicalcolaPrzNettoRighe, each following row receives the caller's
                ' original value again.
                InserisciDistintaBaseInTabellaDistinta = False
            End If

            ' PrezzoNettoVendita goes in the price position and PrezzoNetto after the sale
            ' quantity, with zeros for the ten values that follow the price. Every other argument
            ' is taken unchanged from the row just read.
            Dim rigaAggiornata As Boolean = ModificaRigaOffertaVendita(DBData, DBDataTran, riga.Chiave, riga.CodiceCliente, riga.ClienteFatturazione, riga.Prodotto, riga.DataConsegnaRichiesta, riga.UnitaMisura, _
                                   riga.Quantita, PrezzoNettoVendita, _
                                   0, 0, 0, 0, 0, 0, _
                                   0, 0, 0, 0, _
                                   riga.CodiceIva, riga.Riferimenti, riga.DataRiferimenti, _
                                   riga.Capozona, riga.ProvvigioneCapozona, _
                                   riga.Agente, riga.ProvvigioneAgente, _
                                   riga.Negozio, riga.ProvvigioneNegozio, _
                                   riga.Magazzino, riga.Omaggio, InserisciDistintaBaseInTabellaDistinta, True, _
                                   riga.DescrizioneProdotto, True, riga.Promozione, riga.KKit, _
                                   riga.dimensLun, riga.dimensLar, riga.dimensAlt, _
                                   riga.dimensioni, riga.volume, riga.Valuta, _
                                   riga.UMVendita, riga.QuantitaVendita, PrezzoNetto, riga.DataConsegnaPrevista, riga.Commessa, riga.PrezzoNettoListino)

            ' A failed update throws so that the caller's transaction can discard the snapshot
            ' saved above.
            If Not rigaAggiornata Then Throw New Exception("er_ModificaRigaOffertaVendita_" & riga.Chiave)

            Return True

        Catch ex As Exception

            ' The error is logged and False is returned. Rolling back is left to the owner of the
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    '''  Ricalcola il prezzo netto delle righe di un offerta 
    ''' </summary>
    ''' <param name="ChiaviRighe">chiave righe da ricalcolare</param>
    Public Function RicalcolaPrzNettoRighe(ByVal ChiaviRighe As String, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean) As Boolean

        ' Recalculates the whole list in one transaction, so a failure on any row rolls back every
        ' row and snapshot already processed.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ret As Boolean

            Ret = RicalcolaPrzNettoRighe(DBData, DBTran, ChiaviRighe, InserisciDistintaBaseInTabellaDistinta)
            ' The failing list is included in the message before the Catch rolls back.
            If Not Ret Then Throw New Exception("er_RicalcolaPrzNettoRighe_" & ChiaviRighe)

            DBTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    '''  Ricalcola il prezzo netto delle righe di un offerta 
    ''' </summary>
    ''' <param name="DBData">Connessione al Database del' azienda</param>
    ''' <param name="ChiaviRighe">chiave righe da ricalcolare</param>
    Public Function RicalcolaPrzNettoRighe(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaviRighe As String, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean) As Boolean

        ' Uses the caller's open connection with a transaction of its own. The connection stays
        ' open afterwards.
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBTran = DBData.BeginTransaction

            Dim Ret As Boolean

            Ret = RicalcolaPrzNettoRighe(DBData, DBTran, ChiaviRighe, InserisciDistintaBaseInTabellaDistinta)
            If Not Ret Then Throw New Exception("er_RicalcolaPrzNettoRighe_" & ChiaviRighe)

            DBTran.Commit()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    '''  Ricalcola il prezzo netto delle righe di un offerta 
    ''' </summary>
    ''' <param name="DBData">Connessione al Database del' azienda</param>
    ''' <param name="DBDataTran">transazione del database ( puo' essere nullo se e' una transazione )</param>
    ''' <param name="ChiaviRighe">chiave righe da ricalcolare</param>
    Public Function RicalcolaPrzNettoRighe(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaviRighe As String, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean) As Boolean

        ' Recalculates each listed row on the caller's connection and transaction, stopping at the
        ' first failure.
        Try

            ' ChiaviRighe is split on commas, so "12,15,20" recalculates rows 12, 15 and 20 in
            ' that order. An empty entry, as in "12,,20", a trailing comma or an empty string,
            ' cannot be converted to Integer and makes the method return False.
            Dim righe() As String = ChiaviRighe.Split(",")

            Dim r As String
            For Each r In righe
                ' Rows before the failing one have already been changed inside the transaction.
                ' They stay changed unless the caller rolls back.
                If Not RicalcolaPrzNettoRiga(DBData, DBDataTran, CType(r, Integer), InserisciDistintaBaseInTabellaDistinta) Then Throw New Exception("er_RicalcolaPrzNettoRiga_" & r)
            Next

            Return True

        Catch ex As Exception

            ' The error is logged and False is returned. No rollback happens here.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function


#End Region

#Region " Controllo Blocchi "
    ''' <summary>
    ''' Opens a connection but no transaction. DBTran stays Nothing and is passed to the overload
    ''' that takes a transaction. If that call throws, the still-empty Hashtable created above is
    ''' returned after logging.
    ''' </summary>
    Public Function ControllaBlocchi(ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer, ByVal ReqTipoRiga As String, ByVal DataOfferta As Integer, ByVal ProdottiObsoletiDaSostituire As String) As Collections.Hashtable


        Dim DBData As New Odbc.OdbcConnection
        Dim Errori As New Collections.Hashtable
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBTran As Odbc.OdbcTransaction = Nothing

            ' The overload's result replaces the empty table only when the call returns normally.
            Errori = ControllaBlocchi(DBData, DBTran, Azione, Elemento, Prodotto, ListaChiaviRighe, ChiaveTestata, ReqTipoRiga, DataOfferta, ProdottiObsoletiDaSostituire)

            DBData.Close()

            Return Errori

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Errori
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Runs the check on the caller's open connection with no transaction, and leaves the
    ''' connection open.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As Odbc.OdbcConnection, ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer, ByVal ReqTipoRiga As String, ByVal DataOfferta As Integer, ByVal ProdottiObsoletiDaSostituire As String) As Collections.Hashtable

        Dim Errori As New Collections.Hashtable
        Try

            ' Passing Nothing as the transaction runs the check outside any transaction.
            Errori = ControllaBlocchi(DBData, Nothing, Azione, Elemento, Prodotto, ListaChiaviRighe, ChiaveTestata, ReqTipoRiga, DataOfferta, ProdottiObsoletiDaSostituire)

            Return Errori

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' After an exception, the empty table created above is returned, so the caller cannot
            ' tell a failed check from one that found no errors.
            Return Errori
        End Try

    End Function

#End Region

End Class
