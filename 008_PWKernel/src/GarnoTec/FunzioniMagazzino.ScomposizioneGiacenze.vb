' Builds and recalculates stock decomposition records that are kept in dt_maga_sco.
' InserisciScomposizione writes a header row in state 'N' and reads back its key. It then seeds
' dt_maga_sco_das with per-product quantities, taken either from current positive stock or from
' the rows of an inventory. CalcolaScomposizione clears dt_maga_sco_sco for that key and expands
' each seeded row through the bill of materials. The insert and calculate actions each have a form
' that opens its own connection and transaction and commits or rolls back, and a form that works
' inside the caller's transaction and leaves commit or rollback to the caller. Every method
' catches its own exceptions, logs them and reports failure through its return value.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan
Namespace Global.PWKernel
Partial Public Class FunzioniMagazzino

#Region "Scomposizione Giacenze"

    ''' <summary>
    ''' Copies the current row of an enumerator into a new object, so the caller must already have
    ''' advanced it with MoveNext. ORIGINE and STATOSCOPOSIZIONE one-letter codes are mapped to enum
    ''' values, and a code not listed leaves that property at its default. Any failure, such as a
    ''' missing column, is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaScomposizioneGiacenze(ByVal RigheDati As IEnumerator) As ScomposizioneGiacenze
        Try
            Dim OScomposizioneGiacenze As New ScomposizioneGiacenze()
            OScomposizioneGiacenze.Chiave = RigheDati.Current("CHIAVE")
            OScomposizioneGiacenze.Descrizione = RigheDati.Current("DESCRIZIONE")
            OScomposizioneGiacenze.Data = RigheDati.Current("DATA")
            Select Case RigheDati.Current("ORIGINE")
                Case "G"
                    OScomposizioneGiacenze.Origine = origineScomposizione.Giacenza
                Case "I"
                    OScomposizioneGiacenze.Origine = origineScomposizione.Inventario
                Case "E"
                    OScomposizioneGiacenze.Origine = origineScomposizione.Esterno
            End Select
            Select Case RigheDati.Current("STATOSCOPOSIZIONE")
                Case "N"
                    OScomposizioneGiacenze.StatoScoposizione = statoScomposizione.Nuovo
                Case "E"
                    OScomposizioneGiacenze.StatoScoposizione = statoScomposizione.Errore
                Case "S"
                    OScomposizioneGiacenze.StatoScoposizione = statoScomposizione.Scomposto
                Case "I"
                    OScomposizioneGiacenze.StatoScoposizione = statoScomposizione.CalcoloInCorso
            End Select
            OScomposizioneGiacenze.Inventario = RigheDati.Current("INVENTARIO")
            OScomposizioneGiacenze.Magazzino = RigheDati.Current("MAGAZZINO")
            Return OScomposizioneGiacenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection on the company database and reads without a transaction. The
    ''' Finally block closes the connection even when the read throws.
    ''' </summary>
    Public Function RecuperaScomposizioneGiacenze(ByVal Chiave As Integer) As ScomposizioneGiacenze
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim OScomposizioneGiacenze As ScomposizioneGiacenze
            OScomposizioneGiacenze = RecuperaPratica(DBdata, DBdataTran, Chiave)
            DBdata.Close()
            Return OScomposizioneGiacenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads on a connection that the caller has already opened and still owns, so this method
    ''' neither opens nor closes it.
    ''' </summary>
    Public Function RecuperaScomposizioneGiacenze(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ScomposizioneGiacenze
        Try
            Dim OScomposizioneGiacenze As ScomposizioneGiacenze
            OScomposizioneGiacenze = RecuperaPratica(DBdata, Nothing, Chiave)
            Return OScomposizioneGiacenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the dt_maga_sco row with the given key. When DBdataTran is passed, the command is
    ''' enlisted in it so the read can run inside the caller's pending transaction.
    ''' </summary>
    Public Function RecuperaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ScomposizioneGiacenze
        Try
            ' Chiave is an Integer, so concatenating it puts only digits into the SQL text.
            Dim SelectCMD As String = "SELECT * FROM dt_maga_sco WHERE CHIAVE=" & Chiave
            Dim OdbcCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                OdbcCommand = New OdbcCommand(SelectCMD, DBdata)
            Else
                OdbcCommand = New OdbcCommand(SelectCMD, DBdata, DBdataTran)
            End If
            Dim result = New OdbcDataAdapter(OdbcCommand)
            Dim DTReader As New DataTable
            result.Fill(DTReader)
            Dim MyEnumerator As IEnumerator = DTReader.Rows.GetEnumerator()
            ' With no matching row, the empty object created here is returned instead of Nothing,
            ' so callers cannot use Nothing to detect a missing key. With several rows, the last
            ' one read wins.
            Dim OScomposizioneGiacenze As New ScomposizioneGiacenze()
            While MyEnumerator.MoveNext()
                OScomposizioneGiacenze = RiempiStrutturaScomposizioneGiacenze(MyEnumerator)
            End While
            Return OScomposizioneGiacenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in a transaction of its own. A key of zero or less is turned into an
    ''' exception, so the header and any seeded rows are rolled back together and -1 is returned.
    ''' </summary>
    Public Function InserisciScomposizione(Data As Integer, Descrizione As String, Origine As origineScomposizione, chiaveInventario As Integer, codMagazzino As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim ChiaveScomposizione As Integer = InserisciScomposizione(DBdata, DBdataTran, Data, Descrizione, Origine, chiaveInventario, codMagazzino)
            If ChiaveScomposizione <= 0 Then Throw New Exception("er_InserisciScomposizione")
            DBdataTran.Commit()
            DBdata.Close()
            Return ChiaveScomposizione
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the header, obtains its key and seeds dt_maga_sco_das according to Origine, all
    ''' inside the caller's transaction. It returns the new key or -1. On -1 it does not undo rows
    ''' it already wrote, so the caller must roll back.
    ''' </summary>
    Public Function InserisciScomposizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Data As Integer, Descrizione As String, Origine As origineScomposizione, chiaveInventario As Integer, codMagazzino As String) As Integer
        Try
            Dim ChiaveScomposizione As Integer = 0
            ' The audit columns get fixed values: not in use, a timestamp from the database, the
            ' current user, program and company, and an empty STATO.
            Dim CommandSQL As String = "INSERT INTO dt_maga_sco (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            CommandSQL &= "DATA,DESCRIZIONE,ORIGINE,INVENTARIO,MAGAZZINO,STATOSCOPOSIZIONE)"
            CommandSQL &= " VALUES(0,'','',"
            CommandSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            CommandSQL &= "'" & Login.Azienda & "','',"
            CommandSQL &= Data & ","
            ' Free text passes through Utility.ValidateString for SQL before being quoted, while
            ' Data is an Integer and is written unquoted.
            CommandSQL &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' Origine is stored as the same one-letter codes that
            ' RiempiStrutturaScomposizioneGiacenze maps back to enum values.
            Select Case Origine
                Case origineScomposizione.Inventario
                    CommandSQL &= "'I',"
                Case origineScomposizione.Giacenza
                    CommandSQL &= "'G',"
                Case origineScomposizione.Esterno
                    CommandSQL &= "'E',"
            End Select
            CommandSQL &= chiaveInventario & ","
            ' A Nothing warehouse code is written as an empty string.
            CommandSQL &= "'" & Utility.ValidateString(If(codMagazzino, ""), TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' Every new decomposition starts in state 'N', which is read back as Nuovo.
            CommandSQL &= "'N');"
            Dim Command As New OdbcCommand(CommandSQL, DBdata, DBdataTran)
            Dim result = Command.ExecuteNonQuery()
            If result <> 1 Then Throw New Exception("er_insert_dt_maga_sco")
            ' The new key is read as the highest CHIAVE written by this user, program and company,
            ' inside the same transaction as the insert.
            CommandSQL = "SELECT MAX(CHIAVE) FROM dt_maga_sco WHERE PWUTENTE=? AND PWPROGRAMMA=? AND DITTA=?"
            Command = New OdbcCommand(CommandSQL, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim ValChiave As String
            ' Appending an empty string turns a Nothing or DBNull result into an empty string.
            ' That leaves the key at 0, so the next check throws.
            ValChiave = Command.ExecuteScalar & ""
            If ValChiave <> "" Then ChiaveScomposizione = Integer.Parse(ValChiave)
            If ChiaveScomposizione <= 0 Then Throw New Exception("er_chiave_dt_maga_sco")
            ' An Esterno origin gets no seeded rows here; only Inventario and Giacenza fill
            ' dt_maga_sco_das.
            If Origine = origineScomposizione.Inventario Then
                If Not CalcolaOrigineScomposizioneDaInventario(DBdata, DBdataTran, ChiaveScomposizione, chiaveInventario, codMagazzino) Then Throw New Exception("er_CalcolaOrigineScomposizioneDaInventario_" & ChiaveScomposizione)
            ElseIf Origine = origineScomposizione.Giacenza Then
                If Not CalcolaOrigineScomposizioneDaGiacenza(DBdata, DBdataTran, ChiaveScomposizione, codMagazzino) Then Throw New Exception("er_CalcolaOrigineScomposizioneDaGiacenza_" & ChiaveScomposizione)
            End If
            Return ChiaveScomposizione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Seeds dt_maga_sco_das with one row per product of the warehouse, summing only stock lines
    ''' with a positive quantity. The filter applies before grouping, so lines of 5, -2 and 3 for
    ''' one product give 8. A warehouse with no positive stock adds nothing and still returns True.
    ''' </summary>
    Private Function CalcolaOrigineScomposizioneDaGiacenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveScomposizione As Integer, codMagazzino As String) As Boolean
        Try
            Dim SelectCMD As String = "SELECT MAGAZZINO,PRODOTTO,SUM(QUANTITA) AS QUANTITA FROM dt_maga_gia"
            SelectCMD &= " WHERE MAGAZZINO=? AND QUANTITA>0"
            SelectCMD &= " GROUP BY MAGAZZINO,PRODOTTO"
            Dim OdbcCommand As New OdbcCommand(SelectCMD, DBdata, DBdataTran)
            OdbcCommand.Parameters.AddWithValue("@MAGAZZINO", If(codMagazzino, ""))
            Dim result = New OdbcDataAdapter(OdbcCommand)
            Dim DTReader As New DataTable
            result.Fill(DTReader)
            Dim MyEnumerator As IEnumerator = DTReader.Rows.GetEnumerator()
            While MyEnumerator.MoveNext()
                ' The first failed insert stops the loop and returns False. Rows already written
                ' stay in the transaction until the caller rolls back.
                If Not CalcolaOrigineScomposizione_Insert(DBdata, DBdataTran, ChiaveScomposizione, MyEnumerator.Current("MAGAZZINO"), MyEnumerator.Current("PRODOTTO"), MyEnumerator.Current("QUANTITA")) Then Throw New Exception("er_CalcolaOrigineScomposizione_Insert_" & MyEnumerator.Current("PRODOTTO"))
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Performs the same seeding from the rows of one inventory, restricted to one warehouse.
    ''' Unlike the stock version there is no sign filter, so every quantity of a product is summed,
    ''' negatives included.
    ''' </summary>
    Private Function CalcolaOrigineScomposizioneDaInventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveScomposizione As Integer, chiaveInventario As Integer, codMagazzino As String) As Boolean
        Try
            ' chiaveInventario is an Integer and is concatenated into the SQL, while the warehouse
            ' code is bound as an ODBC positional parameter.
            Dim SelectCMD As String = "SELECT CODICEMAGAZZINO,CODICEPRODOTTO,SUM(QUANTITA) AS QUANTITA FROM dt_invent_rows WHERE CHIAVEINVENTARIO=" & chiaveInventario
            SelectCMD &= " AND CODICEMAGAZZINO=?"
            SelectCMD &= " GROUP BY CODICEMAGAZZINO,CODICEPRODOTTO"
            Dim OdbcCommand As New OdbcCommand(SelectCMD, DBdata, DBdataTran)
            OdbcCommand.Parameters.AddWithValue("@CODICEMAGAZZINO", If(codMagazzino, ""))
            Dim result = New OdbcDataAdapter(OdbcCommand)
            Dim DTReader As New DataTable
            result.Fill(DTReader)
            Dim MyEnumerator As IEnumerator = DTReader.Rows.GetEnumerator()
            While MyEnumerator.MoveNext()
                If Not CalcolaOrigineScomposizione_Insert(DBdata, DBdataTran, ChiaveScomposizione, MyEnumerator.Current("CODICEMAGAZZINO"), MyEnumerator.Current("CODICEPRODOTTO"), MyEnumerator.Current("QUANTITA")) Then Throw New Exception("er_CalcolaOrigineScomposizione_Insert_" & MyEnumerator.Current("CODICEPRODOTTO"))
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one seeded product quantity for the decomposition, inside the caller's transaction.
    ''' </summary>
    Private Function CalcolaOrigineScomposizione_Insert(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, chiaveScomposizione As Integer, codMagazzino As String, codProdotto As String, Quantita As Decimal) As Boolean
        Try
            Dim SQLCommand As String = "INSERT INTO dt_maga_sco_das (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLCommand &= "CHIAVESCOMPOSIZIONE,MAGAZZINO,PRODOTTO,QUANTITA)"
            SQLCommand &= " VALUES(0,'','',"
            SQLCommand &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLCommand &= "'" & Login.Azienda & "','',"
            SQLCommand &= chiaveScomposizione & ","
            SQLCommand &= "'" & Utility.ValidateString(codMagazzino, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            SQLCommand &= "'" & Utility.ValidateString(codProdotto, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' The quantity is rounded to six decimals and any comma is replaced with a dot, so the
            ' literal parses as a number whatever the culture's decimal separator. For example,
            ' 1,2345678 becomes 1.234568.
            SQLCommand &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ")"
            Dim Command As New OdbcCommand(SQLCommand, DBdata, DBdataTran)
            Dim result = Command.ExecuteNonQuery()
            If result <> 1 Then Throw New Exception("er_insert_dt_maga_sco_das")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Runs the calculation in its own transaction, so the delete and all inserts are committed
    ''' together or rolled back together. Returns False on any failure.
    ''' </summary>
    Public Function CalcolaScomposizione(ChiaveScomposizione As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not CalcolaScomposizione(DBdata, DBdataTran, ChiaveScomposizione) Then Throw New Exception("er_CalcolaScomposizione_" & ChiaveScomposizione)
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
    ''' Deletes the previous result for the key first, so running the calculation again replaces
    ''' rows instead of duplicating them. It then expands every seeded row read from
    ''' dt_maga_sco_das.
    ''' </summary>
    Public Function CalcolaScomposizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveScomposizione As Integer) As Boolean
        Try
            If Not CalcolaScomposizione_Delete(DBdata, DBdataTran, ChiaveScomposizione) Then Throw New Exception("er_CalcolaScomposizione_Delete")
            Dim SelectCMD As String = "SELECT * FROM dt_maga_sco_das WHERE CHIAVESCOMPOSIZIONE=" & ChiaveScomposizione
            Dim OdbcCommand As New OdbcCommand(SelectCMD, DBdata, DBdataTran)
            Dim result = New OdbcDataAdapter(OdbcCommand)
            Dim DTReader As New DataTable
            result.Fill(DTReader)
            Dim MyEnumerator As IEnumerator = DTReader.Rows.GetEnumerator()
            While MyEnumerator.MoveNext()
                ' CalcolaScomposizione_Insert returns an Integer of -1 or 0. Not on it gives 0 or
                ' -1, which VB treats as False or True, so this check throws only when 0 was
                ' returned.
                If Not CalcolaScomposizione_Insert(DBdata, DBdataTran, ChiaveScomposizione, MyEnumerator.Current("MAGAZZINO"), MyEnumerator.Current("PRODOTTO"), MyEnumerator.Current("QUANTITA")) Then Throw New Exception("er_CalcolaScomposizione_Insert_" & MyEnumerator.Current("PRODOTTO"))
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zero rows deleted is accepted, as happens on the first calculation; only a negative count is
    ''' treated as a failure.
    ''' </summary>
    Private Function CalcolaScomposizione_Delete(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveScomposizione As Integer)
        Try
            Dim SQLCommand As String = "DELETE FROM dt_maga_sco_sco WHERE CHIAVESCOMPOSIZIONE=" & ChiaveScomposizione
            Dim Command As New OdbcCommand(SQLCommand, DBdata, DBdataTran)
            Dim result = Command.ExecuteNonQuery()
            If result < 0 Then Throw New Exception("er_delete_dt_maga_sco_sco")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expands one product quantity through the bill of materials, recursively. Only the first
    ''' supply record is consulted. When it marks internal or external production, each child
    ''' quantity is derived from this one and expanded in turn. Otherwise, or when there is no
    ''' supply record, the product itself goes to CalcolaScomposizione_Insert_Row. Returns -1 on
    ''' success and 0 on failure, the integer values of True and False.
    ''' </summary>
    Private Function CalcolaScomposizione_Insert(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveScomposizione As Integer, codMagazzino As String, codProdotto As String, Quantita As Decimal) As Integer
        Try
            Dim Magazzini As New FunzioniProdotti(Login)
            Dim DistinteBase As New FunzioniDistintaBase(Login)
            Dim Approvigionamenti As ArrayList = Magazzini.RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, codProdotto)
            If Approvigionamenti.Count > 0 Then
                Dim ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto = Approvigionamenti.Item(0)
                If ApprovigionamentoProdotto.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna Or ApprovigionamentoProdotto.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna Then
                    ' Children are requested with today's date as a yyyyMMdd integer and with the
                    ' supply record's production line, which is empty when Nothing.
                    Dim MyArray As ArrayList = DistinteBase.RecuperaFigli(codProdotto, CInt(Date.Now.ToString("yyyyMMdd")), If(ApprovigionamentoProdotto.LineaProduzione, ""), 1D, False)
                    For Each DistintaBase As FunzioniDistintaBase.DistintaBase In MyArray
                        ' Entries carrying the parent's own code are skipped, so a product is
                        ' never expanded directly into itself.
                        If DistintaBase.Codice <> codProdotto Then
                            Dim Prodotto As FunzioniProdotti.Prodotto = Magazzini.PrelevaProdotto(DBdata, DBdataTran, DistintaBase.Codice, False, False)
                            ' A child whose product lookup returns an empty code aborts the whole
                            ' expansion.
                            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & DistintaBase.Codice)
                            ' The child quantity is the coefficient times the parent quantity,
                            ' multiplied by RapportoUnitaMisura when the technical unit differs,
                            ' then rounded to two decimals. For example, a parent of 10 with
                            ' coefficient 0.35 gives 3.5, and with a ratio of 1000 it becomes
                            ' 3500.
                            Dim ProdQta As Decimal = DistintaBase.Coefficiente * Quantita
                            If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura Then
                                ProdQta = ProdQta * Prodotto.RapportoUnitaMisura
                            End If
                            ProdQta = Math.Round(ProdQta, 2)
                            ' The recursion descends until it reaches products that are not
                            ' produced. A produced product whose list yields no other child writes
                            ' nothing.
                            If Not CalcolaScomposizione_Insert(DBdata, DBdataTran, ChiaveScomposizione, codMagazzino, DistintaBase.Codice, ProdQta) Then Throw New Exception("er_CalcolaScomposizione_Insert_" & codProdotto & "_" & DistintaBase.Codice)
                        End If
                    Next
                Else
                    If Not CalcolaScomposizione_Insert_Row(DBdata, DBdataTran, ChiaveScomposizione, codMagazzino, codProdotto, Quantita) Then Throw New Exception("er_CalcolaScomposizione_Insert_Row_" & codProdotto)
                End If
            Else
                If Not CalcolaScomposizione_Insert_Row(DBdata, DBdataTran, ChiaveScomposizione, codMagazzino, codProdotto, Quantita) Then Throw New Exception("er_CalcolaScomposizione_Insert_Row_" & codProdotto)
            End If
            ' Reaching this line means every child expansion or the single row for a non-produced
            ' product succeeded.
            Return -1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

End Class
End Namespace
