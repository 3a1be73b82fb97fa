' Reads, inserts, updates and deletes rows of the dt_ordter_ddp_rows table, mapping each row read
' to a RigaDistintaPrelievo. Each public operation comes in pairs: one overload opens its own ODBC
' connection from Login.DBAziendaString (plus a transaction for writes, committed or rolled back
' here), and another takes the caller's connection and optional transaction so several steps can
' share one transaction. Every method catches its own exceptions, logs them with Utility.LogRecord
' under Login.Utente, and reports failure as Nothing or False instead of rethrowing. Reads filter
' by Login.Azienda and inserts stamp it, while updates and deletes match on CHIAVE alone.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Partial Public Class FunzioniOrdiniContoLavoro


#Region "Righe distinta di prelievo"

    ''' <summary>
    ''' Reads the row under the enumerator's current position by column name, so the caller must
    ''' already have called MoveNext and got True. A missing column or a value that cannot be
    ''' converted to the property's type raises, and the row then maps to Nothing. Column
    ''' QTAMANDAPREL feeds QtaMancanteDaPrel.
    ''' </summary>
    Private Function RiempiStrutturaRigaDistintaDiPrelievo(ByVal RigheDati As System.Collections.IEnumerator) As RigaDistintaPrelievo
        Try
            Return New RigaDistintaPrelievo With _
            {
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveDistinta = RigheDati.Current("CHIAVEDISTINTA"),
                .Prodotto = RigheDati.Current("PRODOTTO"),
                .DescProdotto = RigheDati.Current("DESCPRODOTTO"),
                .Fabbisogno = RigheDati.Current("FABBISOGNO"),
                .GiacenzaAzienda = RigheDati.Current("GIACENZAAZIENDA"),
                .GiacenzaTerzista = RigheDati.Current("GIACENZATERZISTA"),
                .DataScadenza = RigheDati.Current("DATASCADENZA"),
                .FabbisogniInterni = RigheDati.Current("FABBISOGNIINTERNI"),
                .FabbisogniEsterni = RigheDati.Current("FABBISOGNIESTERNI"),
                .Priorita = RigheDati.Current("PRIORITA"),
                .Nota = RigheDati.Current("NOTA"),
                .Magazzino = RigheDati.Current("MAGAZZINO"),
                .QtaMancante = RigheDati.Current("QTAMANCANTE"),
                .QtaMancanteDaPrel = RigheDati.Current("QTAMANDAPREL"),
                .GiacenzaCo = RigheDati.Current("GIACENZACO"),
                .GiacenzaAltri = RigheDati.Current("GIACENZAALTRI")
            }
        Catch ex As Exception
            ' Callers do not check for this Nothing: the single-row read returns it as its result
            ' and the list read adds it to the list as an element.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection with no transaction and delegates to the three-argument overload.
    ''' The Finally block closes the connection on both the success and the error path.
    ''' </summary>
    Public Function RecuperaRigaDistintaDiPrelievo(ByVal Chiave As Integer) As RigaDistintaPrelievo
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The delegate catches its own errors, so a failed query comes back here as Nothing
            ' rather than as an exception.
            RecuperaRigaDistintaDiPrelievo = RecuperaRigaDistintaDiPrelievo(DBData, Nothing, Chiave)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Close is reached here only when Open succeeded but a later step threw; on the normal
            ' path the connection is already closed.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the command is not enlisted; when a transaction is
    ''' open on DBdata, call the three-argument overload with it instead.
    ''' </summary>
    Public Function RecuperaRigaDistintaDiPrelievo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As RigaDistintaPrelievo
        Try
            Return RecuperaRigaDistintaDiPrelievo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty RigaDistintaPrelievo when no row has this key, Nothing on error, and the
    ''' mapped row otherwise.
    ''' </summary>
    Public Function RecuperaRigaDistintaDiPrelievo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As RigaDistintaPrelievo
        Try
            Dim Riga As New RigaDistintaPrelievo
            Dim Query As String
            Dim CMD As OdbcCommand = Nothing
            Dim DA As OdbcDataAdapter
            Dim DT As DataTable

            ' Chiave is an Integer, so concatenating it yields only digits; DITTA is bound through
            ' the single ? placeholder.
            Query = "SELECT * " & _
                    "FROM dt_ordter_ddp_rows " & _
                    "WHERE DITTA=? AND CHIAVE=" & Chiave

            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(Query, DBdata)
            Else
                CMD = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by the name given here. A missing company
            ' becomes an empty string, which matches only rows whose DITTA is empty.
            CMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            DA = New OdbcDataAdapter(CMD)
            DT = New DataTable
            DA.Fill(DT)
            Dim RigheDati As System.Collections.IEnumerator = DT.Rows.GetEnumerator
            ' Each matching row overwrites Riga, so if the key were not unique the last row
            ' returned would win.
            While RigheDati.MoveNext
                Riga = RiempiStrutturaRigaDistintaDiPrelievo(RigheDati)
            End While

            Return Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the three-argument overload, but the command is not enlisted in any transaction.
    ''' </summary>
    Public Function RecuperaRigheDistintaDiPrelievo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveDistinta As Integer) As ArrayList
        Try
            Return RecuperaRigheDistintaDiPrelievo(DBdata, Nothing, ChiaveDistinta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an ArrayList of RigaDistintaPrelievo for one distinta. The list is empty when
    ''' nothing matches and is Nothing only on error. There is no ORDER BY, so row order is whatever
    ''' the database returns.
    ''' </summary>
    Public Function RecuperaRigheDistintaDiPrelievo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveDistinta As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim Query As String
            Dim CMD As OdbcCommand = Nothing
            Dim DA As OdbcDataAdapter
            Dim DT As DataTable

            Query = "SELECT * " & _
                         "FROM dt_ordter_ddp_rows " & _
                         "WHERE DITTA=? AND CHIAVEDISTINTA=" & ChiaveDistinta

            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(Query, DBdata)
            Else
                CMD = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            CMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            DA = New OdbcDataAdapter(CMD)
            DT = New DataTable
            DA.Fill(DT)
            Dim RigheDati As System.Collections.IEnumerator = DT.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' A row that fails to map is still added, as a Nothing element, so callers
                ' iterating the list must expect it.
                Lista.Add(RiempiStrutturaRigaDistintaDiPrelievo(RigheDati))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert in its own connection and transaction; the transaction is committed only
    ''' when the inner overload reports success.
    ''' </summary>
    Public Function InserisciRigaDistintaPrelievo(ByVal ChiaveDistinta As Integer, ByVal Prodotto As String,
                                                  ByVal DescProdotto As String, ByVal Fabbisogno As Decimal,
                                                  ByVal GiacenzaAzienda As Decimal, ByVal GiacenzaTerzista As Decimal,
                                                  ByVal DataScadenza As Integer, ByVal FabbisogniInterni As Integer,
                                                  ByVal FabbisogniEsterni As Integer, ByVal Priorita As FunzioniAnagrafiche.Priorita,
                                                  ByVal Nota As String, ByVal Magazzino As String, ByVal QtaMancante As Decimal,
                                                  ByVal QtaMancanteDaPrel As Decimal, ByVal GiacenzaCo As Decimal,
                                                  ByVal GiacenzaAltri As Decimal) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The inner overload returns False instead of throwing, so a failure is turned into an
            ' exception here to reach the rollback in the Catch block.
            If Not InserisciRigaDistintaPrelievo(DBData, DBDataTran, ChiaveDistinta, Prodotto, DescProdotto,
                                                 Fabbisogno, GiacenzaAzienda, GiacenzaTerzista, DataScadenza,
                                                 FabbisogniInterni, FabbisogniEsterni, Priorita, Nota, Magazzino,
                                                 QtaMancante, QtaMancanteDaPrel, GiacenzaCo, GiacenzaAltri) Then Throw New Exception("er_InserisciDistintaPrelievo")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Expects DBdata already open and passes DBdataTran, which may be Nothing, straight to the
    ''' command. Succeeds only when exactly one row is inserted.
    ''' </summary>
    Public Function InserisciRigaDistintaPrelievo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                  ByVal ChiaveDistinta As Integer, ByVal Prodotto As String,
                                                  ByVal DescProdotto As String, ByVal Fabbisogno As Decimal,
                                                  ByVal GiacenzaAzienda As Decimal, ByVal GiacenzaTerzista As Decimal,
                                                  ByVal DataScadenza As Integer, ByVal FabbisogniInterni As Integer,
                                                  ByVal FabbisogniEsterni As Integer, ByVal Priorita As FunzioniAnagrafiche.Priorita,
                                                  ByVal Nota As String, ByVal Magazzino As String,
                                                  ByVal QtaMancante As Decimal, ByVal QtaMancanteDaPrel As Decimal,
                                                  ByVal GiacenzaCo As Decimal, ByVal GiacenzaAltri As Decimal) As Boolean
        Try
            Dim CMD As OdbcCommand
            Dim SQLQuery As String

            ' The column list and the VALUES list below must stay in the same order. INUSE,
            ' USERINUSE, PRGINUSE and STATO are always written as 0 or empty strings.
            SQLQuery = "INSERT INTO dt_ordter_ddp_rows " &
                       "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA," &
                       "DITTA,STATO,CHIAVEDISTINTA,PRODOTTO,DESCPRODOTTO,FABBISOGNO," &
                       "GIACENZAAZIENDA,GIACENZATERZISTA,DATASCADENZA,FABBISOGNIINTERNI," &
                       "FABBISOGNIESTERNI,PRIORITA,NOTA,MAGAZZINO,QTAMANCANTE,QTAMANDAPREL," &
                       "GIACENZACO,GIACENZAALTRI)"

            ' Of the four ? placeholders, three are here (PWUTENTE, PWPROGRAMMA, DITTA) and the
            ' fourth is NOTA further down. The parameters added after the SQL must follow this
            ' exact order because ODBC binds them by position.
            SQLQuery += " VALUES(0,'','',"
            SQLQuery += "CURRENT_TIMESTAMP,?,?,"
            SQLQuery += "?,'',"
            SQLQuery += ChiaveDistinta & ","
            SQLQuery += "'" & Utility.ValidateString(If(Prodotto, "")) & "',"
            SQLQuery += "'" & Utility.ValidateString(If(DescProdotto, "")) & "',"
            ' Rounds to 6 decimals and formats with the current culture, then turns a comma
            ' decimal separator into a dot for SQL. With a comma culture, 12.3456789 becomes
            ' "12,345679" and then "12.345679"; the default format adds no thousands separators.
            SQLQuery += Math.Round(Fabbisogno, 6).ToString.Replace(",", ".") & ","
            SQLQuery += Math.Round(GiacenzaAzienda, 6).ToString.Replace(",", ".") & ","
            SQLQuery += Math.Round(GiacenzaTerzista, 6).ToString.Replace(",", ".") & ","
            ' DataScadenza is written as a plain integer, not as a quoted date.
            SQLQuery += DataScadenza & ","
            ' The value is an Integer, so rounding changes nothing: 5 is written as "5".
            SQLQuery += Math.Round(FabbisogniInterni, 6).ToString.Replace(",", ".") & ","
            SQLQuery += Math.Round(FabbisogniEsterni, 6).ToString.Replace(",", ".") & ","
            ' The enum is stored as its underlying integer value.
            SQLQuery += CInt(Priorita) & ","
            ' Unlike the other text columns, NOTA is bound as a parameter rather than inlined
            ' through Utility.ValidateString.
            SQLQuery += "?,"
            SQLQuery += "'" & Utility.ValidateString(If(Magazzino, "")) & "',"
            SQLQuery += Math.Round(QtaMancante, 6).ToString.Replace(",", ".") & ","
            SQLQuery += Math.Round(QtaMancanteDaPrel, 6).ToString.Replace(",", ".") & ","
            SQLQuery += Math.Round(GiacenzaCo, 6).ToString.Replace(",", ".") & ","
            SQLQuery += Math.Round(GiacenzaAltri, 6).ToString.Replace(",", ".")
            SQLQuery += ")"

            CMD = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CMD.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            CMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            CMD.Parameters.AddWithValue("NOTA", If(Nota, ""))

            ' Any affected-row count other than 1, including 0, counts as failure. The exception
            ' is caught just below, so the caller sees only False.
            If Not CMD.ExecuteNonQuery = 1 Then
                Throw New Exception("er_InserisciRigaDistintaPrelievo")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the update in its own connection and transaction. MAGAZZINO, QTAMANCANTE, QTAMANDAPREL,
    ''' STATO and DITTA are not among the updated columns and keep their stored values.
    ''' </summary>
    Public Function ModificaRigaDistintaPrelievo(ByVal Chiave As Integer, ByVal ChiaveDistinta As Integer, ByVal Prodotto As String,
                                            ByVal DescProdotto As String, ByVal Fabbisogno As Decimal, ByVal GiacenzaAzienda As Decimal,
                                            ByVal GiacenzaTerzista As Decimal, ByVal DataScadenza As Integer, ByVal FabbisogniInterni As Integer,
                                            ByVal FabbisogniEsterni As Integer, ByVal Priorita As FunzioniAnagrafiche.Priorita,
                                            ByVal Nota As String, ByVal GiacenzaCo As Decimal, ByVal GiacenzaAltri As Decimal) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' ChiaveDistinta is an Integer here, but the inner overload declares it as String, so
            ' it is converted on the call and again with CInt when the SQL is built.
            If Not ModificaRigaDistintaPrelievo(DBData, DBDataTran, Chiave, ChiaveDistinta, Prodotto, DescProdotto, Fabbisogno,
                                           GiacenzaAzienda, GiacenzaTerzista, DataScadenza, FabbisogniInterni,
                                           FabbisogniEsterni, Priorita, Nota, GiacenzaCo, GiacenzaAltri) Then Throw New Exception("er_ModificaDistintaPrelievo")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates the row whose CHIAVE matches, without checking DITTA, and succeeds only when exactly
    ''' one row is affected. A ChiaveDistinta string that CInt cannot convert raises and yields
    ''' False.
    ''' </summary>
    Public Function ModificaRigaDistintaPrelievo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                            ByVal Chiave As Integer, ByVal ChiaveDistinta As String, ByVal Prodotto As String,
                                            ByVal DescProdotto As String, ByVal Fabbisogno As Decimal, ByVal GiacenzaAzienda As Decimal,
                                            ByVal GiacenzaTerzista As Decimal, ByVal DataScadenza As Integer, ByVal FabbisogniInterni As Integer,
                                            ByVal FabbisogniEsterni As Integer, ByVal Priorita As FunzioniAnagrafiche.Priorita,
                                            ByVal Nota As String, ByVal GiacenzaCo As Decimal, ByVal GiacenzaAltri As Decimal) As Boolean
        Try
            Dim SQLQuery As String
            Dim Cmd As OdbcCommand

            ' PWDATA is refreshed by the database clock on every update, not from the client.
            SQLQuery = "UPDATE dt_ordter_ddp_rows"
            SQLQuery += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery += " PWUTENTE=?,"
            SQLQuery += " PWPROGRAMMA=?,"
            SQLQuery += " CHIAVEDISTINTA=" & CInt(ChiaveDistinta) & ","
            SQLQuery += " PRODOTTO='" & Utility.ValidateString(If(Prodotto, "")) & "',"
            SQLQuery += " DESCPRODOTTO='" & Utility.ValidateString(If(DescProdotto, "")) & "',"
            SQLQuery += " FABBISOGNO=" & Math.Round(Fabbisogno, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " GIACENZAAZIENDA=" & Math.Round(GiacenzaAzienda, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " GIACENZATERZISTA=" & Math.Round(GiacenzaTerzista, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " GIACENZACO=" & Math.Round(GiacenzaCo, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " GIACENZAALTRI=" & Math.Round(GiacenzaAltri, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " DATASCADENZA=" & DataScadenza & ","
            SQLQuery += " FABBISOGNIINTERNI=" & Math.Round(FabbisogniInterni, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " FABBISOGNIESTERNI=" & Math.Round(FabbisogniEsterni, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " PRIORITA=" & CInt(Priorita) & ","
            ' Unlike the insert, NOTA is inlined here through Utility.ValidateString with the
            ' AN_DESCR match type rather than bound as a parameter.
            SQLQuery += " NOTA='" & Utility.ValidateString(If(Nota, ""), TelnoVan.TelnoVan.MatchType.AN_DESCR) & "'"
            SQLQuery += " WHERE CHIAVE=" & Chiave

            Cmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' Only two ? placeholders appear in this statement, PWUTENTE then PWPROGRAMMA, and the
            ' parameters are added in that order.
            Cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            Dim Res As Integer
            Res = Cmd.ExecuteNonQuery

            ' A Chiave with no row gives 0 and fails here; the outer overload then rolls back.
            If Not Res = 1 Then Throw New Exception("er_ModificaDistintaPrelievo")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the delete in its own connection and transaction and commits only when exactly one row
    ''' was removed.
    ''' </summary>
    Public Function EliminaRigaDistintaPrelievo(ByVal Chiave As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaRigaDistintaPrelievo(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaRigaDistintaPrelievo")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE condition as text and hands it, with the table name, to
    ''' Utility.DeleteRecord. A return value other than 1, such as 0 for an unknown key, is thrown
    ''' with Chiave in the message, then logged and returned as False.
    ''' </summary>
    Public Function EliminaRigaDistintaPrelievo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ParametriWhere As New StringCollection()
            ParametriWhere.Add("CHIAVE=" & Chiave)

            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_ddp_rows", ParametriWhere, True) = 1 Then Throw New Exception("Er_EliminaDistintaPrelievo_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
