' Maintains the shipping-cost tier rows of the an_paraspesesped table: it inserts them, changes
' their three amounts, deletes them physically, and exposes entry points for the automatic
' extra-cost calculation. Update and delete each come in two forms. The outer form opens its own
' connection from Login.DBAziendaString, starts a transaction, calls the inner form, and commits
' or rolls back. The inner form runs on the caller's connection and transaction, so several writes
' can be committed as one unit. Inner forms do not throw; they log through Utility.LogRecord and
' return -1 or False, which the outer forms turn into a rollback.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

    'inserisce una configurazione per spese aggiuntive nazione
    Public Function InserisciScaglioneSpesaSped(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ChiavePadre As Integer,
                                                Nazione As String,
                                                CategApp As String,
                                                Cliente As String,
                                                ClienteSpedizione As String,
                                                CausaleVendita As String,
                                                ModPag As String,
                                                ModConsegna As String,
                                                ValOrdine As Decimal,
                                                ValSpeseFisso As Decimal,
                                                ValSpesePerc As Decimal,
                                                VoceSpesa As String,
                                                EscLivSup As Boolean,
                                                ProporzionaValoreSuFatt As Boolean) As Integer
        ' The new key is computed as MAX(CHIAVE) plus one and the row is written on the caller's
        ' connection and transaction. Any failure is logged and reported as -1 instead of being
        ' thrown, so callers must check for -1 before committing.
        Try
            Dim dbCmd As OdbcCommand
            Dim Chiave As Integer

            dbCmd = New OdbcCommand("SELECT MAX(CHIAVE) FROM an_paraspesesped", DBdata, DBdataTran)
            Dim MaxChiave As Object = dbCmd.ExecuteScalar
            ' An empty table, or a NULL maximum, yields 0, so the first row ever inserted gets key
            ' 1.
            Chiave = If(MaxChiave Is Nothing OrElse IsDBNull(MaxChiave), 0, CInt(MaxChiave))

            Dim SQLInsert As String
            SQLInsert = "INSERT INTO an_paraspesesped (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CHIAVEPADRE,NAZIONE," &
                    "CATEGORIAAPPARTENENZA,CLIENTE,CLIENTESPEDIZIONE,CAUSALEVENDITA,MODALITAPAGAMENTO,VALOREORDINE,VALSPESEFISSO,VALSPESEPERC,VOCESPESA,ESCLUDILIVELLISUP," &
                    "PROPORZIONAVALORESUFATT,MODCONSEGNA)"

            ' The lock columns are written empty with INUSE 0, STATO is left empty, and the audit
            ' columns take the current timestamp, user and program. The value order must match the
            ' column list above, with MODCONSEGNA last.
            SQLInsert = SQLInsert & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            SQLInsert = SQLInsert & Chiave + 1 & ","
            SQLInsert = SQLInsert & ChiavePadre & ","
            ' Nazione is only escaped by doubling its single quotes, while the other text codes go
            ' through Utility.ValidateString with the VerificaSigla match type.
            SQLInsert = SQLInsert & "'" & Replace(Nazione, "'", "''") & "',"
            SQLInsert = SQLInsert & "'" & Utility.ValidateString(CategApp, MatchType.VerificaSigla) & "',"
            SQLInsert = SQLInsert & "'" & Utility.ValidateString(Cliente, MatchType.VerificaSigla) & "',"
            SQLInsert = SQLInsert & "'" & Utility.ValidateString(ClienteSpedizione, MatchType.VerificaSigla) & "',"
            SQLInsert = SQLInsert & "'" & Utility.ValidateString(CausaleVendita, MatchType.VerificaSigla) & "',"
            SQLInsert = SQLInsert & "'" & Utility.ValidateString(ModPag, MatchType.VerificaSigla) & "',"
            ' Amounts are rounded to six decimals and any comma is swapped for a dot, so an
            ' Italian-locale ToString still gives a valid SQL literal. For example, 12.3456789
            ' becomes 12,345679 in that locale and is sent as 12.345679.
            SQLInsert = SQLInsert & Math.Round(ValOrdine, 6).ToString.Replace(",", ".") & ","
            SQLInsert = SQLInsert & Math.Round(ValSpeseFisso, 6).ToString.Replace(",", ".") & ","
            SQLInsert = SQLInsert & Math.Round(ValSpesePerc, 6).ToString.Replace(",", ".") & ","
            SQLInsert = SQLInsert & "'" & Utility.ValidateString(VoceSpesa, MatchType.VerificaSigla) & "',"
            ' The two flags are written unquoted, as the integer returned by
            ' Utility.Convert_BooleanToInt.
            SQLInsert = SQLInsert & Utility.Convert_BooleanToInt(EscLivSup) & ","
            SQLInsert = SQLInsert & Utility.Convert_BooleanToInt(ProporzionaValoreSuFatt) & ","
            SQLInsert = SQLInsert & "'" & Utility.ValidateString(ModConsegna, MatchType.VerificaSigla) & "'"

            SQLInsert = SQLInsert & ")"

            dbCmd = New OdbcCommand(SQLInsert, DBdata, DBdataTran)
            ' Any row count other than exactly one is treated as a failure and ends in the Catch
            ' block, which returns -1.
            If dbCmd.ExecuteNonQuery <> 1 Then Throw New Exception

            dbCmd = New OdbcCommand("SELECT MAX(CHIAVE) FROM an_paraspesesped", DBdata, DBdataTran)
            ' The maximum is read again inside the same transaction, so it returns the key just
            ' written. If the table held 41 before the insert, the row gets 42 and 42 is returned.
            Chiave = dbCmd.ExecuteScalar

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    'Modifica uno scaglione di spesa
    Public Function ModificaScaglioneSpesaSped(Chiave As Integer,
                                              ValOrdine As Decimal,
                                              ValSpeseFisso As Decimal,
                                              ValSpesePerc As Decimal) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        ' The inner update returns -1 instead of throwing, so this wrapper checks the returned
        ' value and raises its own error to reach the rollback.
        Try
            'inizio transazione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim retInt As Integer
            'eseguo update 
            retInt = ModificaScaglioneSpesaSped(DBdata, DBdataTran, Chiave, ValOrdine, ValSpeseFisso, ValSpesePerc)
            ' A key of 0 or less is also treated as a failure here, because the inner update
            ' returns the key it updated.
            If retInt <= 0 Then Throw New Exception("Er_Edit")
            DBdataTran.Commit()
            DBdata.Close()
            Return retInt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is rolled back only if it was actually started; a failure in Open
            ' leaves it as Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            ' The connection is closed here when an exception skipped the Close in the Try block.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    'uguale alla funzione precedente ma in questo caso riceve 2 parametri ByRef per effettuare l'update
    'come atomo di una transazione
    Public Function ModificaScaglioneSpesaSped(ByRef DBdata As OdbcConnection,
                                             ByRef DBdataTran As OdbcTransaction,
                                             Chiave As Integer,
                                             ValOrdine As Decimal,
                                             ValSpeseFisso As Decimal,
                                             ValSpesePerc As Decimal) As Integer

        Try
            Dim SQLStr As String

            ' Only the audit columns and the three amounts change; the filter columns such as
            ' nation, customer and payment mode stay as they were inserted.
            SQLStr = "UPDATE an_paraSpeseSped SET"
            SQLStr = SQLStr & " PWDATA=CURRENT_TIMESTAMP,"
            SQLStr = SQLStr & " PWUTENTE='" & Login.Utente & "',"
            SQLStr = SQLStr & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLStr = SQLStr & " VALOREORDINE=" & Math.Round(ValOrdine, 6).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & " VALSPESEFISSO=" & Math.Round(ValSpeseFisso, 6).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & " VALSPESEPERC=" & Math.Round(ValSpesePerc, 6).ToString.Replace(",", ".")
            SQLStr = SQLStr & " WHERE CHIAVE=" & Chiave

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            ' Exactly one row must match the key. A missing key raises an error naming it, which
            ' is then logged and returned as -1.
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("Er_Update_Chiave_" & Chiave)
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    'funzione di eliminazione fisica uno scaglione
    Public Function EliminaScaglioneSpesaped(ChiaveScaglione As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            'inizio transazione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'chiamo la funzione principale
            If EliminaScaglioneSpesaped(DBdata, DBdataTran, ChiaveScaglione) = False Then Throw New Exception("Er_Delete")
            ' The commit is reached only when the inner delete reported True; otherwise the thrown
            ' error leads to the rollback below.
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    'funzione di eliminazione fisica di 1 (uno) scaglione
    Public Function EliminaScaglioneSpesaped(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveScaglione As Integer) As Boolean
        Try
            Dim RecToDel As New Specialized.StringCollection

            ' The condition passed to Utility.DeleteRecord is a single "CHIAVE=n" string. For
            ' example, key 7 gives "CHIAVE=7".
            RecToDel.Add("CHIAVE=" & ChiaveScaglione)

            'lancio la query
            Dim RecDeleted As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_paraSpeseSped", RecToDel, True)
            ' The delete must remove exactly one row. Zero rows means the key did not exist, and
            ' either case returns False after logging.
            If RecDeleted <> 1 Then Throw New Exception("ErrDelete_CHIAVE=" & ChiaveScaglione)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction for the calculation and returns Nothing on any
    ''' failure, so callers must test the result before reading the list.
    ''' </summary>
    Public Function CalcolaSpesaAggAuto(codNazione As Integer,
                                        codCategoriaClie As String,
                                        codCliente As String,
                                        codClienteSpedizione As String,
                                        causaleVendita As String,
                                        Modalitapag As String,
                                        ModConsegna As String,
                                        valOrdine As Decimal) As SortedList

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ret As SortedList
            ' chiamo la funzione principale                                       
            ret = CalcolaSpesaAggAuto(DBdata, Nothing, codNazione, codCategoriaClie, codCliente, codClienteSpedizione, causaleVendita, Modalitapag, ModConsegna, valOrdine)
            ' The delegated call receives Nothing in the transaction position. The connection is
            ' closed either here or in Finally.
            DBdata.Close()
            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on a connection the caller already opened and neither opens nor closes it. Exceptions
    ''' are logged and turned into a Nothing result.
    ''' </summary>
    Public Function CalcolaSpesaAggAuto(ByRef DBdata As OdbcConnection,
                                        codNazione As Integer,
                                        codCategoriaClie As String,
                                        codCliente As String,
                                        codClienteSpedizione As String,
                                        causaleVendita As String,
                                        Modalitapag As String,
                                        ModConsegna As String,
                                        valOrdine As Decimal) As SortedList

        Try
            ' Delegates with Nothing as the second argument and forwards the remaining arguments
            ' unchanged.
            Return CalcolaSpesaAggAuto(DBdata, Nothing, codNazione, codCategoriaClie, codCliente, codClienteSpedizione, causaleVendita, Modalitapag, ModConsegna, valOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
