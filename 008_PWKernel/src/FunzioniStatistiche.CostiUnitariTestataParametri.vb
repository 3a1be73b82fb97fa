' Stores and reads yearly rows of twelve monthly values (VALORE01 to VALORE12), keyed by ANNO,
' MAGAZZINO, PRODOTTO and UM, and creates and reads header rows in st_pararicerche_head. Rows are
' written to st_costunit_app, while every cost read goes to st_costunit. Each read has up to three
' overloads: one opens its own connection from Login.DBAziendaString, one takes a connection and
' passes a Nothing transaction, and the last builds and runs the SQL. Every query filters DITTA on
' Login.Azienda, or on null or empty DITTA. Errors are logged with Utility.LogRecord and come back
' as False, 0, Nothing or -1 instead of being rethrown.
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.Web
Imports System.Math
Imports System.Web
Imports System.Web.UI
Imports System.IO
Partial Public Class FunzioniStatistiche

#Region "COSTI UNITARI APPLICATIVI"
    ''' <summary>
    ''' Builds one INSERT statement as literal text and reports True only when exactly one row was
    ''' added. The caller owns the connection and the transaction, so it must check the Boolean and
    ''' decide itself whether to commit or roll back.
    ''' </summary>
    Public Function InserisciRigaStatisticheCostiUnitariApp_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Anno As Integer, Magazzino As String, Prodotto As String, UM As String _
                                                                    , Valore01 As Decimal _
                                                                    , Valore02 As Decimal _
                                                                    , Valore03 As Decimal _
                                                                    , Valore04 As Decimal _
                                                                    , Valore05 As Decimal _
                                                                    , Valore06 As Decimal _
                                                                    , Valore07 As Decimal _
                                                                    , Valore08 As Decimal _
                                                                    , Valore09 As Decimal _
                                                                    , Valore10 As Decimal _
                                                                    , Valore11 As Decimal _
                                                                    , Valore12 As Decimal _
                                                                    , TipoVal01 As String _
                                                                    , TipoVal02 As String _
                                                                    , TipoVal03 As String _
                                                                    , TipoVal04 As String _
                                                                    , TipoVal05 As String _
                                                                    , TipoVal06 As String _
                                                                    , TipoVal07 As String _
                                                                    , TipoVal08 As String _
                                                                    , TipoVal09 As String _
                                                                    , TipoVal10 As String _
                                                                    , TipoVal11 As String _
                                                                    , TipoVal12 As String _
                                                                     ) As Boolean
        Try
            Dim comando As Odbc.OdbcCommand

            Dim strSql As String = "INSERT INTO st_costunit_app (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strSql = strSql & "ANNO,MAGAZZINO,PRODOTTO,UM,"
            strSql = strSql & "VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12)"
            ' The VALUES order must match the column list above: INUSE 0, then empty USERINUSE,
            ' PRGINUSE, PWUTENTE and PWPROGRAMMA, then DITTA from Login.Azienda and an empty
            ' STATO.
            strSql = strSql & " VALUES (0,'','','','','" & Login.Azienda & "','',"
            strSql = strSql & CStr(Anno) & ","
            ' Appending "" turns a Nothing argument into an empty string before
            ' Utility.ValidateString, and the result is placed inside single quotes in the
            ' statement.
            strSql = strSql & "'" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSql = strSql & "'" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            strSql = strSql & "'" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Each value is rounded to six decimals and any comma is turned into a dot, so the SQL
            ' literal stays valid when the current culture uses a decimal comma. For example,
            ' 12.3456789 rounds to 12.345679; an Italian culture prints "12,345679", and the
            ' Replace gives "12.345679".
            strSql = strSql & Math.Round(Valore01, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore02, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore03, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore04, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore05, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore06, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore07, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore08, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore09, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore10, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & Math.Round(Valore11, 6).ToString.Replace(",", ".") & ","
            ' The twelfth value closes the VALUES list, so it has no trailing comma.
            strSql = strSql & Math.Round(Valore12, 6).ToString.Replace(",", ".") & ")"

            comando = New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            ' Any affected count other than 1 is turned into an exception that the Catch below
            ' logs, so the method returns False. The message carries Prodotto to identify the row.
            If comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_st_costunit_app_" & Prodotto)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unpacks a RigaStatCostiUnit field by field, in the same order as the parameter list of
    ''' ModificaRigaStatisticheCostiUnitariApp_Dati. A False result from that call is raised as an
    ''' exception and logged here too, so one failure produces two log records.
    ''' </summary>
    Public Function ModificaRigaStatisticheCostiUnitariApp(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, objRiga As RigaStatCostiUnit) As Boolean
        Try
            If ModificaRigaStatisticheCostiUnitariApp_Dati(DBdata, DBdataTran _
                                                , objRiga.Anno, objRiga.Magazzino, objRiga.Prodotto, objRiga.UM _
                                                , objRiga.Valore01, objRiga.Valore02, objRiga.Valore03, objRiga.Valore04, objRiga.Valore05, objRiga.Valore06 _
                                                , objRiga.Valore07, objRiga.Valore08, objRiga.Valore09, objRiga.Valore10, objRiga.Valore11, objRiga.Valore12 _
                                                , objRiga.TipoVal01, objRiga.TipoVal02, objRiga.TipoVal03, objRiga.TipoVal04, objRiga.TipoVal05, objRiga.TipoVal06 _
                                                , objRiga.TipoVal07, objRiga.TipoVal08, objRiga.TipoVal09, objRiga.TipoVal10, objRiga.TipoVal11, objRiga.TipoVal12 _
                                                ) = False Then Throw New Exception("er_InsertobjRiga")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the twelve values of one existing row and stamps PWDATA with CURRENT_TIMESTAMP. ANNO
    ''' and the DITTA filter are written into the text, while MAGAZZINO, PRODOTTO and UM are bound
    ''' as ODBC parameters.
    ''' </summary>
    Public Function ModificaRigaStatisticheCostiUnitariApp_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Anno As Integer, Magazzino As String, Prodotto As String, UM As String _
                                                             , Valore01 As Decimal _
                                                             , Valore02 As Decimal _
                                                             , Valore03 As Decimal _
                                                             , Valore04 As Decimal _
                                                             , Valore05 As Decimal _
                                                             , Valore06 As Decimal _
                                                             , Valore07 As Decimal _
                                                             , Valore08 As Decimal _
                                                             , Valore09 As Decimal _
                                                             , Valore10 As Decimal _
                                                             , Valore11 As Decimal _
                                                             , Valore12 As Decimal _
                                                             , TipoVal01 As String _
                                                             , TipoVal02 As String _
                                                             , TipoVal03 As String _
                                                             , TipoVal04 As String _
                                                             , TipoVal05 As String _
                                                             , TipoVal06 As String _
                                                             , TipoVal07 As String _
                                                             , TipoVal08 As String _
                                                             , TipoVal09 As String _
                                                             , TipoVal10 As String _
                                                             , TipoVal11 As String _
                                                             , TipoVal12 As String _
                                                             ) As Boolean
        Try
            Dim comando As Odbc.OdbcCommand
            Dim strSql As String

            strSql = "UPDATE st_costunit_app SET PWDATA=CURRENT_TIMESTAMP,"
            strSql = strSql & " VALORE01=" & Math.Round(Valore01, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE02=" & Math.Round(Valore02, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE03=" & Math.Round(Valore03, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE04=" & Math.Round(Valore04, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE05=" & Math.Round(Valore05, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE06=" & Math.Round(Valore06, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE07=" & Math.Round(Valore07, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE08=" & Math.Round(Valore08, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE09=" & Math.Round(Valore09, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE10=" & Math.Round(Valore10, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " VALORE11=" & Math.Round(Valore11, 6).ToString.Replace(",", ".") & ","
            ' The last SET item has no trailing comma because the WHERE clause follows directly.
            strSql &= " VALORE12=" & Math.Round(Valore12, 6).ToString.Replace(",", ".")

            ' Rows with a null or empty DITTA match as well as rows for the current company. A key
            ' that has one shared row and one company row therefore matches two rows.
            strSql = strSql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSql = strSql & " AND ANNO=" & Anno
            ' ODBC binds "?" placeholders by position, not by name. The AddWithValue calls below
            ' must stay in the order MAGAZZINO, PRODOTTO, UM; the "@" names are only labels.
            strSql = strSql & " AND MAGAZZINO=?"
            strSql = strSql & " AND PRODOTTO=?"
            strSql = strSql & " AND UM=?"

            comando = New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            comando.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            comando.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            comando.Parameters.AddWithValue("@UM", UM & "")
            ' The update must touch exactly one row. No row for the key, or two matching rows as
            ' described at the DITTA filter, returns False.
            If comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_update_st_costunit_app_" & Prodotto)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates to the transaction overload with Nothing, and closes
    ''' the connection. A failure returns 0, which looks the same to the caller as a stored cost of
    ''' zero.
    ''' </summary>
    Public Function RecuperaCostoUnitario(ByVal Data As Integer, Magazzino As String, Prodotto As String, UM As String) As Decimal
        Dim sysCon As New Odbc.OdbcConnection
        Try
            sysCon.ConnectionString = Login.DBAziendaString
            sysCon.Open()

            Dim Costo As Decimal
            Costo = RecuperaCostoUnitario(sysCon, Nothing, Data, Magazzino, Prodotto, UM)
            sysCon.Close()
            Return Costo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0.0
        Finally
            ' The Finally closes the connection only when an exception left it open; on success it
            ' was already closed above.
            If sysCon.State <> ConnectionState.Closed Then sysCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that have an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaCostoUnitario(ByRef DBdata As Odbc.OdbcConnection, Data As Integer, Magazzino As String, Prodotto As String, UM As String) As Decimal
        Try
            Return RecuperaCostoUnitario(DBdata, Nothing, Data, Magazzino, Prodotto, UM)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Reads one monthly value. Characters 5-6 of Data's digits pick the VALORE column, and the
    ''' first four pick ANNO, so Data must have at least six digits laid out as year then month. For
    ''' a value whose digits 5-6 are "03", the query selects VALORE03. Fewer than six digits makes
    ''' Substring throw, and the method then logs and returns 0.
    ''' </summary>
    Public Function RecuperaCostoUnitario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Data As Integer, Magazzino As String, Prodotto As String, UM As String) As Decimal
        Try
            Dim Costo As Decimal
            Costo = 0.0
            Dim strsql As String = "SELECT VALORE" & Data.ToString.Substring(4, 2) & " FROM st_costunit WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            strsql = strsql & " AND ANNO=" & Data.ToString.Substring(0, 4)
            strsql = strsql & " AND MAGAZZINO='" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            strsql = strsql & " AND PRODOTTO='" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            ' The UM condition is added only when UM is not blank. A blank UM matches rows of
            ' every UM, and ExecuteScalar returns the value from the first row returned.
            If (UM & "").Trim <> "" Then strsql = strsql & " AND UM='" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' The command is enlisted in the transaction only when one is given. This lets the
            ' same code run both inside and outside a caller's transaction.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
            End If
            Dim obj As Object = cmd.ExecuteScalar
            ' No matching row (Nothing) or a NULL column (DBNull) leaves Costo at 0.
            If Not obj Is Nothing AndAlso Not obj Is DBNull.Value Then
                Costo = Decimal.Parse(obj)
            End If
            Return Costo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A second log record carries the lookup key (Data, Magazzino, Prodotto, UM), so the
            ' failing combination can be found in the log.
            Utility.LogRecord("er_RecuperaCostoUnitario", "er_CU_" & Data & "_" & Magazzino & "_" & Prodotto & "_" & UM, TelnoVan.TelnoVan.LogLevel.Errore, "PWNET")
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Passes a Nothing transaction to the full overload and returns 0 on any error.
    ''' </summary>
    Public Function RecuperaLastCostoUnitario(ByRef DBdata As Odbc.OdbcConnection, Data As Integer, Magazzino As String, Prodotto As String, UM As String, sottraiMese As Boolean) As Decimal
        Try
            Return RecuperaLastCostoUnitario(DBdata, Nothing, Data, Magazzino, Prodotto, UM, sottraiMese)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Utility.LogRecord("er_RecuperaCostoUnitario", "er_CU_" & Data & "_" & Magazzino & "_" & Prodotto & "_" & UM, TelnoVan.TelnoVan.LogLevel.Errore, "PWNET")
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Finds the most recent nonzero monthly cost at or before a starting month, moving back
    ''' through months and years. It returns 0 when no rows match or when every value it reads is
    ''' zero.
    ''' </summary>
    Public Function RecuperaLastCostoUnitario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Data As Integer, Magazzino As String, Prodotto As String, UM As String, sottraiMese As Boolean) As Decimal
        Dim rs As Odbc.OdbcDataReader = Nothing
        Try
            Dim Costo As Decimal
            Costo = 0.0

            Dim MeseDiPartenza As Integer = Integer.Parse(Data.ToString.Substring(4, 2))
            Dim AnnoDiPartenza As Integer = Integer.Parse(Data.ToString.Substring(0, 4))
            ' With sottraiMese set, the start moves back one month, and January wraps to December
            ' of the year before. For example, month 01 of year Y becomes month 12 of Y-1, and
            ' month 07 becomes month 06 of the same year.
            If sottraiMese Then
                If Integer.Parse(Data.ToString.Substring(4, 2)) = 1 Then
                    MeseDiPartenza = 12
                    AnnoDiPartenza = Integer.Parse(Data.ToString.Substring(0, 4)) - 1
                Else
                    MeseDiPartenza = Integer.Parse(Data.ToString.Substring(4, 2)) - 1
                    AnnoDiPartenza = Integer.Parse(Data.ToString.Substring(0, 4))
                End If
            End If


            ' Loads every year up to the starting year for the key, newest first, so the first
            ' nonzero value met is the latest one.
            Dim strsql As String = "SELECT * FROM st_costunit WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            strsql = strsql & " AND ANNO<=" & AnnoDiPartenza
            strsql = strsql & " AND MAGAZZINO='" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            strsql = strsql & " AND PRODOTTO='" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            If (UM & "").Trim <> "" Then strsql = strsql & " AND UM='" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            strsql = strsql & " ORDER BY ANNO DESC"

            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
            End If
            rs = cmd.ExecuteReader
            While rs.Read
                ' In the starting year, only months up to MeseDiPartenza are read. The loop still
                ' counts down from 12 but skips later months. Earlier years are read from December
                ' back to January.
                If rs("ANNO") = AnnoDiPartenza Then
                    For i As Integer = 12 To 1 Step -1
                        If i <= Integer.Parse(MeseDiPartenza) Then
                            Costo = rs("VALORE" & i.ToString.PadLeft(2, "0") & "")
                            ' Exit While leaves both the For and the While at the first nonzero
                            ' value. For example, with a start month of 5, VALORE05 = 0 and
                            ' VALORE04 = 3.2, the result is 3.2 and older years are never read.
                            If Costo <> 0 Then
                                Exit While
                            End If
                        End If
                    Next
                Else
                    For i As Integer = 12 To 1 Step -1
                        Costo = rs("VALORE" & i.ToString.PadLeft(2, "0") & "")
                        If Costo <> 0 Then
                            Exit While
                        End If
                    Next
                End If
            End While
            ' The reader is closed on both the success path and the Catch path, so the caller's
            ' connection can run further commands.
            rs.Close()
            Return Costo
        Catch ex As Exception
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
            Utility.LogRecord(ex, Login.Utente)
            Utility.LogRecord("er_RecuperaCostoUnitario", "er_CU_" & Data & "_" & Magazzino & "_" & Prodotto & "_" & UM, TelnoVan.TelnoVan.LogLevel.Errore, "PWNET")
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and returns the monthly values for one year and key. It returns
    ''' Nothing on failure, which a caller can tell apart from an empty list for no matching row.
    ''' </summary>
    Public Function RecuperaCostiUnitari(Anno As Integer, Magazzino As String, Prodotto As String, UM As String) As ArrayList
        Dim sysCon As New Odbc.OdbcConnection
        Try
            sysCon.ConnectionString = Login.DBAziendaString
            sysCon.Open()

            Dim arrCostoUnitario As ArrayList
            arrCostoUnitario = RecuperaCostiUnitari(sysCon, Nothing, Anno, Magazzino, Prodotto, UM)
            sysCon.Close()
            Return arrCostoUnitario
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If sysCon.State <> ConnectionState.Closed Then sysCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that passes a Nothing transaction.
    ''' </summary>
    Public Function RecuperaCostiUnitari(ByRef DBdata As Odbc.OdbcConnection, Anno As Integer, Magazzino As String, Prodotto As String, UM As String) As ArrayList
        Try
            Return RecuperaCostiUnitari(DBdata, Nothing, Anno, Magazzino, Prodotto, UM)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike RecuperaCostoUnitario, this always filters on UM, so a blank UM matches only rows
    ''' whose UM is empty.
    ''' </summary>
    Public Function RecuperaCostiUnitari(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Anno As Integer, Magazzino As String, Prodotto As String, UM As String) As ArrayList
        Try
            Dim arrCostoUnitario As New ArrayList

            Dim strsql As String = "SELECT * FROM st_costunit WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strsql = strsql & " AND ANNO=" & Anno
            strsql = strsql & " AND MAGAZZINO='" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            strsql = strsql & " AND PRODOTTO='" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            strsql = strsql & " AND UM='" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
            End If
            Dim rs As Odbc.OdbcDataReader = cmd.ExecuteReader
            ' Each matching row appends its twelve raw column values in month order. For the first
            ' row, index i-1 holds month i, and a second row would continue at index 12. Values
            ' are added as read, so a NULL arrives as DBNull.
            While rs.Read
                For i As Integer = 1 To 12
                    arrCostoUnitario.Add(rs("VALORE" & i.ToString.PadLeft(2, "0")))
                Next
            End While
            rs.Close()
            Return arrCostoUnitario
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Utility.LogRecord("er_RecuperaCostoUnitario", "er_CU_" & Anno & "_" & Magazzino & "_" & Prodotto & "_" & UM, TelnoVan.TelnoVan.LogLevel.Errore, "PWNET")
            Return Nothing
        End Try
    End Function
#End Region

#Region "GESTIONE DELLE TESTATE DEI PARAMETRI DI RICERCA"
    ''' <summary>
    ''' Copies the columns of the row the enumerator is currently on into a new TestataParametri.
    ''' The caller must call MoveNext before this. Current is read late-bound by column name, and a
    ''' missing column or a value that cannot be assigned makes the method log and return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataParametri(RigheDati As IEnumerator) As TestataParametri
        Try
            Dim StrutTestata As New TestataParametri
            StrutTestata.Chiave = RigheDati.Current("CHIAVE")
            StrutTestata.UtenteCreazione = RigheDati.Current("UTENTECREAZIONE")
            StrutTestata.DataCreazione = RigheDati.Current("DATACREAZIONE")
            StrutTestata.Sessione = RigheDati.Current("SESSIONE")
            StrutTestata.Programma = RigheDati.Current("PROGRAMMA")
            StrutTestata.Utente = RigheDati.Current("UTENTE")
            StrutTestata.Data = RigheDati.Current("DATA")
            StrutTestata.NomeRicerca = RigheDati.Current("NOMERICERCA")
            StrutTestata.Condividi = RigheDati.Current("CONDIVIDI")
            Return StrutTestata

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for a single header lookup and returns Nothing on any failure.
    ''' </summary>
    Public Function RecuperaTestataParametri(Chiave As Integer) As TestataParametri
        Dim sysCon As New Odbc.OdbcConnection
        Try
            sysCon.ConnectionString = Login.DBAziendaString
            sysCon.Open()

            Dim StrutTest As TestataParametri
            StrutTest = RecuperaTestataParametri(sysCon, Nothing, Chiave)
            sysCon.Close()
            Return StrutTest
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If sysCon.State <> ConnectionState.Closed Then sysCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that passes a Nothing transaction.
    ''' </summary>
    Public Function RecuperaTestataParametri(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer) As TestataParametri
        Try
            Return RecuperaTestataParametri(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the header with the given CHIAVE through a DataAdapter into a DataTable. It then
    ''' builds the result from the rows in that table.
    ''' </summary>
    Public Function RecuperaTestataParametri(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Chiave As Integer) As TestataParametri
        Try
            Dim strsql As String

            'Variabili di Database
            Dim cmd As Odbc.OdbcCommand
            Dim da As Odbc.OdbcDataAdapter
            Dim dt As DataTable

            ' Chiave is an Integer, so it is written straight into the text without quotes.
            strsql = "SELECT * FROM st_pararicerche_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CHIAVE = " & Chiave

            If DBDataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strsql, DBData)
            Else
                cmd = New Odbc.OdbcCommand(strsql, DBData, DBDataTran)
            End If

            ' The adapter runs the same command object, so the transaction set on it, if any, also
            ' applies to Fill.
            da = New Odbc.OdbcDataAdapter(cmd)

            'DataTable che conterrà i dati
            dt = New DataTable()

            'Passo il datatable
            da.Fill(dt)

            ' The enumerator goes through dt.Rows, and each step hands the current DataRow to
            ' RiempiStrutturaTestataParametri.
            Dim enum1 As IEnumerator
            enum1 = dt.Rows.GetEnumerator()

            Dim objTestata As New TestataParametri
            ' When several rows match, the last one wins. With no rows, the loop never runs and a
            ' new, unfilled TestataParametri is returned rather than Nothing.
            While enum1.MoveNext
                objTestata = RiempiStrutturaTestataParametri(enum1)
            End While

            Return objTestata

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction, commits, and returns the new key. On
    ''' an exception it rolls back and returns -1. The inner overload logs its own errors and
    ''' returns -1 without throwing, and that -1 is passed through here.
    ''' </summary>
    Public Function CreaTestataParametriInTabella(Applicazione As String, Sessione As String, Optional Utente As String = "", Optional Data As Integer = 0, Optional NomeRicerca As String = "", Optional Condividi As Boolean = False) As Integer
        Dim sysCon As New Odbc.OdbcConnection
        Dim sysTran As Odbc.OdbcTransaction = Nothing
        Try
            sysCon.ConnectionString = Login.DBAziendaString
            sysCon.Open()

            sysTran = sysCon.BeginTransaction()
            Dim numChiave As Integer
            numChiave = CreaTestataParametriInTabella(sysCon, sysTran, Applicazione, Sessione, Utente, Data, NomeRicerca, Condividi)
            sysTran.Commit()
            sysCon.Close()
            Return numChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If sysTran IsNot Nothing Then sysTran.Rollback()
            Return -1
        Finally
            ' Closes the connection on every path where it is still open.
            If sysCon.State = ConnectionState.Open Then sysCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one header row and then reads its key back. CHIAVE is computed inside the INSERT, so
    ''' the new key only becomes known through the second query.
    ''' </summary>
    Public Function CreaTestataParametriInTabella(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Applicazione As String, Sessione As String, Optional Utente As String = "", Optional Data As Integer = 0, Optional NomeRicerca As String = "", Optional Condividi As Boolean = False) As Integer
        Try
            Dim strSql As String = "INSERT INTO st_pararicerche_head(INUSE, USERINUSE, PRGINUSE, DITTA, STATO, CHIAVE, UTENTECREAZIONE, DATACREAZIONE, SESSIONE, PROGRAMMA, UTENTE, DATA, NOMERICERCA, CONDIVIDI) VALUES "
            ' USERINUSE is set to Login.SessionID. That value is the tag the key lookup after the
            ' insert searches for.
            strSql = strSql & "(0, '" & Login.SessionID & "', '', '" & Login.Azienda & "', '', "
            'AUTOINCREMENT IN MYSQL
            strSql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM st_pararicerche_head AS NEWK), "
            ' UTENTECREAZIONE takes Login.Utente, while the UTENTE column takes the optional
            ' Utente argument a few lines below.
            strSql = strSql & "'" & Login.Utente & "',"
            strSql = strSql & "CURRENT_TIMESTAMP, "
            ' The first "?" is SESSIONE and the second is PROGRAMMA. ODBC binds them by position,
            ' so the AddWithValue calls below must keep this order.
            strSql = strSql & "?,"
            strSql = strSql & "?,"
            strSql = strSql & "'" & Utility.ValidateString(Utente, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Data is written as a bare number; its default of 0 is stored as 0.
            strSql = strSql & Data & ","
            strSql = strSql & "'" & Utility.ValidateString(NomeRicerca, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Condividi goes through Utility.Convert_BooleanToInt, so it is stored as an integer
            ' literal rather than as True/False text.
            strSql = strSql & Utility.Convert_BooleanToInt(Condividi)
            strSql = strSql & ");"
            Dim cmd As New Odbc.OdbcCommand(strSql, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("@SESSIONE", Sessione & "")
            cmd.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            ' A non-positive affected count raises an exception whose message contains the full
            ' SQL text. The Catch logs it and returns -1.
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_Insert " & strSql)

            Dim Risultato As Integer = -1
            ' The new row took the table's highest key (MAX(CHIAVE)+1), so it is also the highest
            ' key among rows tagged with this session id. Running the SELECT in the same
            ' transaction lets it see the uncommitted row.
            strSql = "SELECT MAX(CHIAVE) FROM st_pararicerche_head WHERE USERINUSE = '" & Login.SessionID & "'"
            cmd = New Odbc.OdbcCommand(strSql, DBData, DBDataTran)
            ' Appending "" turns Nothing, or a DBNull from MAX over no rows, into an empty string,
            ' and an empty string leaves Risultato at -1.
            Dim strRis As String = cmd.ExecuteScalar & ""
            If strRis <> "" Then
                Risultato = Integer.Parse(strRis)
            End If
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region

End Class
