' Expands a parent's bill of materials into a flat list of components read over ODBC, and maps
' each row onto a DistintaBase or DefinizioneDistintaBaseAlternativa structure. The public
' RecuperaFigli overloads either open their own connection from the login's company string or
' reuse a caller's connection, and both delegate to the overload that also takes a transaction.
' That overload reads dt_distin, overlays matching dt_distin_alt rows for a production line,
' recurses into phantom or commit-below components, and multiplies coefficients down the tree.
' Login and Utility are set once in the constructor and shared by every method for company
' filtering, input validation, date checks and error logging. Failures are logged and reach the
' caller as Nothing or False rather than as exceptions.
Imports System.Data.Odbc

Partial Public Class FunzioniDistintaBase
    ''' <summary>
    ''' Supplies the company code, the company connection string and the user name written with
    ''' every logged error.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Utility is built from the same login, so the login must be populated before any method runs.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Expects the enumerator to be already positioned on a DataRow, after MoveNext, and reads that
    ''' row by column name. Each column is assigned through implicit conversion, so a DBNull in a
    ''' typed field or an unparsable flag raises an exception, which is logged and turned into a
    ''' Nothing result. RecuperaFigli passes both dt_distin and dt_distin_alt rows here, so both
    ''' tables must expose these columns.
    ''' </summary>
    Public Function RiempiStrutturaDistintaBase(ByVal RigheDati As IEnumerator) As DistintaBase

        Try
            Dim ObjComponente As New DistintaBase
            ObjComponente.Padre = RigheDati.Current("PADRE")
            ObjComponente.Codice = RigheDati.Current("CODICE")
            ObjComponente.Sequenza = RigheDati.Current("SEQUENZA")
            ObjComponente.DataInizio = RigheDati.Current("DATAINIZIO")
            ObjComponente.DataFine = RigheDati.Current("DATAFINE")
            ObjComponente.Coefficiente = RigheDati.Current("COEFFICIENTE")
            ObjComponente.Formula = RigheDati.Current("FORMULA")
            ' Appending an empty string turns a null column into "", so a blank RECUPERO means
            ' False. Otherwise Boolean.Parse accepts only True or False text in any case, and a
            ' value such as "1" makes the whole row fail.
            If (RigheDati.Current("RECUPERO") & "").trim <> "" Then
                ObjComponente.Recupero = Boolean.Parse(RigheDati.Current("RECUPERO"))
            Else
                ObjComponente.Recupero = False
            End If
            ObjComponente.Scarto = RigheDati.Current("SCARTO")
            ObjComponente.FaseProduzioneAssociata = RigheDati.Current("FASEPRODUZIONEASSOCIATA")

            Return ObjComponente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Performs the same mapping as RiempiStrutturaDistintaBase, adding the line, commit-below and
    ''' exclude columns of an alternative row. Alternativa is not read from the row; it is taken as
    ''' given by the caller.
    ''' </summary>
    Private Function RiempiStrutturaDefinizioneDistintaBaseAlternativa(ByVal RigheDati As IEnumerator, ByVal Alternativa As Boolean) As DefinizioneDistintaBaseAlternativa
        Try
            Dim ObjComponente As New DefinizioneDistintaBaseAlternativa
            ObjComponente.Padre = RigheDati.Current("PADRE")
            ObjComponente.Codice = RigheDati.Current("CODICE")
            ObjComponente.Sequenza = RigheDati.Current("SEQUENZA")
            ObjComponente.DataInizio = RigheDati.Current("DATAINIZIO")
            ObjComponente.DataFine = RigheDati.Current("DATAFINE")
            ObjComponente.Coefficiente = RigheDati.Current("COEFFICIENTE")
            ObjComponente.Formula = RigheDati.Current("FORMULA")
            If (RigheDati.Current("RECUPERO") & "").trim <> "" Then
                ObjComponente.Recupero = Boolean.Parse(RigheDati.Current("RECUPERO"))
            Else
                ObjComponente.Recupero = False
            End If
            ObjComponente.Scarto = RigheDati.Current("SCARTO")
            ObjComponente.FaseProduzioneAssociata = RigheDati.Current("FASEPRODUZIONEASSOCIATA")
            ObjComponente.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            ' IMPEGNASOTTO and ESCLUDI follow the RECUPERO rule: a blank or null value means
            ' False, and any text other than True or False aborts the mapping.
            If (RigheDati.Current("IMPEGNASOTTO") & "").trim <> "" Then
                ObjComponente.ImpegnaSotto = Boolean.Parse(RigheDati.Current("IMPEGNASOTTO"))
            Else
                ObjComponente.ImpegnaSotto = False
            End If
            If (RigheDati.Current("ESCLUDI") & "").trim <> "" Then
                ObjComponente.Escludi = Boolean.Parse(RigheDati.Current("ESCLUDI"))
            Else
                ObjComponente.Escludi = False
            End If
            ObjComponente.Alternativa = Alternativa

            Return ObjComponente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection on the company database, delegates with no transaction and closes
    ''' the connection again. The Finally block closes it whenever an exception skips the normal
    ''' Close. Any failure, including one deep in the recursion, returns Nothing.
    ''' </summary>
    Public Function RecuperaFigli(ByVal Padre As String, ByVal DataValidita As Integer, ByVal LineaProduzione As String, Optional ByVal CoefficientePadre As Decimal = 1, Optional ByVal IncludiFittizi As Boolean = False) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Objlista As ArrayList
            Objlista = RecuperaFigli(DBData, Nothing, Padre, DataValidita, LineaProduzione, CoefficientePadre, IncludiFittizi)

            DBData.Close()
            Return Objlista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on a connection the caller has already opened and still owns, which is left open. No
    ''' transaction is attached to the commands.
    ''' </summary>
    Public Function RecuperaFigli(ByRef DBdata As OdbcConnection, ByVal Padre As String, ByVal DataValidita As Integer, ByVal LineaProduzione As String, Optional ByVal CoefficientePadre As Decimal = 1, Optional ByVal IncludiFittizi As Boolean = False) As ArrayList
        Try
            Return RecuperaFigli(DBdata, Nothing, Padre, DataValidita, LineaProduzione, CoefficientePadre, IncludiFittizi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the flattened components of Padre, each coefficient already multiplied by
    ''' CoefficientePadre. With a blank LineaProduzione only dt_distin rows are used. With a line,
    ''' matching dt_distin_alt rows can replace, expand or exclude each dt_distin row, and
    ''' alternative rows for codes absent from dt_distin are appended at the end. A DataValidita
    ''' that Utility.IsDate rejects drops the date window and turns off phantom expansion.
    ''' </summary>
    Public Function RecuperaFigli(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Padre As String, ByVal DataValidita As Integer, ByVal LineaProduzione As String, Optional ByVal CoefficientePadre As Decimal = 1, Optional ByVal IncludiFittizi As Boolean = False) As ArrayList
        Try
            Dim FunzioniPRodott As New FunzioniProdotti(Login)
            Dim ObjOdbcComando As Odbc.OdbcCommand
            Dim ObjListaFigli As New ArrayList
            ' Holds the comma-joined CODICE of every dt_distin row visited, used afterwards to
            ' keep those codes out of the alternative-only query.
            Dim CodiciUsati As String = ""
            Dim CercaProdottiFittizi As Boolean = False
            ' Rows with no company and rows for the login's company are both accepted, and only
            ' rows with an empty or null STATO count.
            Dim StringaSQL As String = "SELECT * FROM dt_distin WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            StringaSQL &= " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.MatchPerfect) & "'"
            If Utility.IsDate(DataValidita) Then
                StringaSQL &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                ' Phantom expansion runs only when a valid date is given and the caller did not
                ' ask to keep phantoms. With IncludiFittizi True, phantom products stay in the
                ' list as ordinary components.
                CercaProdottiFittizi = Not IncludiFittizi
            End If
            ' Ordering by SEQUENZA fixes the order of the result, and children from a recursive
            ' expansion are inserted at the position of the row that produced them.
            StringaSQL &= " ORDER BY SEQUENZA"
            ' ADO.NET requires commands on a connection with an active local transaction to carry
            ' that transaction, so this pattern is repeated for every command below.
            If DBdataTran Is Nothing Then
                ObjOdbcComando = New OdbcCommand(StringaSQL, DBdata)
            Else
                ObjOdbcComando = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            Dim da As New Odbc.OdbcDataAdapter(ObjOdbcComando)
            Dim dt As New System.Data.DataTable
            da.Fill(dt)
            Dim objrow As IEnumerator = dt.Rows.GetEnumerator
            While objrow.MoveNext
                ' With a production line, each base row is checked for alternative rows that have
                ' the same sequence, code and parent on that line.
                If (If(LineaProduzione, "")).Trim <> "" Then
                    StringaSQL = "SELECT * FROM dt_distin_alt WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    ' ODBC binds ? markers by position, not by name, so the AddWithValue calls
                    ' below must stay in the order SEQUENZA, CODICE, LINEAPRODUZIONE.
                    StringaSQL &= " AND SEQUENZA =?"
                    StringaSQL &= " AND CODICE=?"
                    StringaSQL &= " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.MatchPerfect) & "'"
                    StringaSQL &= " AND LINEAPRODUZIONE=? "
                    If Utility.IsDate(DataValidita) Then
                        StringaSQL &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                    End If
                    StringaSQL &= " ORDER BY SEQUENZA"
                    If DBdataTran Is Nothing Then
                        ObjOdbcComando = New OdbcCommand(StringaSQL, DBdata)
                    Else
                        ObjOdbcComando = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
                    End If
                    ObjOdbcComando.Parameters.AddWithValue("@SEQUENZA", objrow.Current("SEQUENZA") & "")
                    ObjOdbcComando.Parameters.AddWithValue("@CODICE", objrow.Current("CODICE") & "")
                    ObjOdbcComando.Parameters.AddWithValue("@LINEAPRODUZIONE", LineaProduzione)
                    da = New Odbc.OdbcDataAdapter(ObjOdbcComando)
                    Dim dtAlt As New System.Data.DataTable
                    da.Fill(dtAlt)
                    Dim objrowDi As IEnumerator = dtAlt.Rows.GetEnumerator
                    ' This flag is set for every alternative row read, excluded ones included, so
                    ' an excluded alternative also prevents the base-row fallback below.
                    Dim ComponenteTrovato As Boolean = False
                    While objrowDi.MoveNext
                        ' A zero coefficient on the alternative means it inherits the base row's
                        ' coefficient. For example, an alternative with 0 over a base row with 2.5
                        ' becomes 2.5 before any scaling. The change is written only to the
                        ' in-memory table.
                        If objrowDi.Current("COEFFICIENTE") = 0 Then objrowDi.Current("COEFFICIENTE") = objrow.Current("COEFFICIENTE")
                        ' A commit-below alternative is not listed itself. Instead, the base
                        ' component is expanded into its own children on the same line, and those
                        ' children are added in its place.
                        If (objrowDi.Current("IMPEGNASOTTO") & "").Trim <> "" AndAlso Boolean.Parse(objrowDi.Current("IMPEGNASOTTO") & "") Then ' Componente Produzione Interna: Se Produzione Esterna non impegna mai sotto.
                            ' The coefficient is multiplied into a local copy, so the DataTable
                            ' row keeps its own value and the scaling is applied only once. For
                            ' example, a parent coefficient of 2 and a row coefficient of 3 give
                            ' 6, and a grandchild with coefficient 4 then comes back as 24.
                            Dim CoefficienteComponente As Decimal = objrow.Current("COEFFICIENTE")
                            If CoefficientePadre <> 1 Then CoefficienteComponente = CoefficienteComponente * CoefficientePadre
                            ' A Nothing result from the nested call makes the For Each throw, so a
                            ' failure anywhere down the tree makes this call return Nothing as
                            ' well.
                            Dim ObjListaProdotti As ArrayList = RecuperaFigli(DBdata, DBdataTran, objrow.Current("CODICE"), DataValidita, LineaProduzione, CoefficienteComponente, IncludiFittizi)
                            For Each objProdotto As DistintaBase In ObjListaProdotti
                                ObjListaFigli.Add(objProdotto)
                            Next
                        Else
                            ' When ESCLUDI is True the component is dropped entirely, and neither
                            ' the alternative row nor the base row is added.
                            If Not ((objrowDi.Current("ESCLUDI") & "").Trim <> "" AndAlso Boolean.Parse(objrowDi.Current("ESCLUDI") & "")) Then
                                Dim ComponenteFittizio As Boolean = False
                                If CercaProdottiFittizi Then
                                    Dim ObjProdotto As FunzioniProdotti.Prodotto
                                    ' Reads the product master on the same connection and
                                    ' transaction. A product that comes back with a blank code
                                    ' aborts the whole expansion.
                                    ObjProdotto = FunzioniPRodott.PrelevaProdotto(DBdata, DBdataTran, objrow.Current("CODICE"), False, False)
                                    If (ObjProdotto.Codice & "").Trim = "" Then
                                        Throw New Exception("er_objComp_" & ObjProdotto.Codice)
                                    End If
                                    If ObjProdotto.LivelloProd = FunzioniProdotti.LivelloProdotto.Fittizio Then ComponenteFittizio = True
                                End If
                                ' A phantom product is not listed; it is replaced by its own
                                ' children.
                                If ComponenteFittizio Then
                                    ' The phantom's coefficient, taken from the alternative row
                                    ' and possibly inherited, is multiplied by CoefficientePadre
                                    ' to become the parent coefficient for its children. For
                                    ' example, 2 × 3 passes 6, and a child with coefficient 5 then
                                    ' comes back as 30.
                                    Dim ObjListaProdotti As ArrayList = RecuperaFigli(DBdata, DBdataTran, objrow.Current("CODICE"), DataValidita, LineaProduzione, objrowDi.Current("COEFFICIENTE") * CoefficientePadre, IncludiFittizi)
                                    For Each objProdotto As DistintaBase In ObjListaProdotti
                                        ObjListaFigli.Add(objProdotto)
                                    Next
                                Else
                                    ' The scaled value is written into the in-memory row so that
                                    ' RiempiStrutturaDistintaBase picks it up. For example, a
                                    ' parent factor of 2 and a row value of 3 store 6. The check
                                    ' for 1 only skips a write that would change nothing.
                                    If CoefficientePadre <> 1 Then objrowDi.Current("COEFFICIENTE") = objrowDi.Current("COEFFICIENTE") * CoefficientePadre
                                    ' The DistintaBase is built from the alternative row, so its
                                    ' SEQUENZA, FORMULA, SCARTO and other values take the place of
                                    ' the base row's values.
                                    Dim ObjComponente As DistintaBase = RiempiStrutturaDistintaBase(objrowDi)
                                    ' If RiempiStrutturaDistintaBase returns Nothing, this check
                                    ' itself throws, so a row that fails to map aborts the call
                                    ' either way.
                                    If ObjComponente.Codice Is Nothing Then Throw New Exception("er_objComp_" & objrowDi.Current("CODICE"))
                                    ObjListaFigli.Add(ObjComponente)
                                End If
                            End If
                        End If
                        ComponenteTrovato = True
                    End While
                    ' No alternative exists on this line, so the base row is used, with the same
                    ' phantom handling as in the alternative branch.
                    If Not ComponenteTrovato Then
                        Dim ComponenteFittizio As Boolean = False
                        If CercaProdottiFittizi Then
                            Dim ObjProdotto As FunzioniProdotti.Prodotto
                            ObjProdotto = FunzioniPRodott.PrelevaProdotto(DBdata, DBdataTran, objrow.Current("CODICE"), False, False)
                            If (ObjProdotto.Codice & "").Trim = "" Then
                                Throw New Exception("er_objComp_" & ObjProdotto.Codice)
                            End If
                            If ObjProdotto.LivelloProd = FunzioniProdotti.LivelloProdotto.Fittizio Then ComponenteFittizio = True
                        End If
                        If ComponenteFittizio Then
                            Dim ObjListaProdotti As ArrayList = RecuperaFigli(DBdata, DBdataTran, objrow.Current("CODICE"), DataValidita, LineaProduzione, objrow.Current("COEFFICIENTE") * CoefficientePadre, IncludiFittizi)
                            For Each objProdotto As DistintaBase In ObjListaProdotti
                                ObjListaFigli.Add(objProdotto)
                            Next
                        Else
                            If CoefficientePadre <> 1 Then objrow.Current("COEFFICIENTE") = objrow.Current("COEFFICIENTE") * CoefficientePadre
                            Dim ObjComponente As DistintaBase = RiempiStrutturaDistintaBase(objrow)
                            If ObjComponente.Codice Is Nothing Then Throw New Exception("er_objComp_" & objrow.Current("CODICE"))
                            ObjListaFigli.Add(ObjComponente)
                        End If
                    End If
                Else
                    ' Without a production line, each base row is used directly, still subject to
                    ' phantom expansion.
                    Dim ComponenteFittizio As Boolean = False
                    If CercaProdottiFittizi Then
                        Dim ObjProdotto As FunzioniProdotti.Prodotto
                        ObjProdotto = FunzioniPRodott.PrelevaProdotto(DBdata, DBdataTran, objrow.Current("CODICE"), False, False)
                        If (ObjProdotto.Codice & "").Trim = "" Then
                            Throw New Exception("er_objComp_" & ObjProdotto.Codice)
                        End If
                        If ObjProdotto.LivelloProd = FunzioniProdotti.LivelloProdotto.Fittizio Then ComponenteFittizio = True
                    End If
                    If ComponenteFittizio Then
                        Dim ObjListaProdotti As ArrayList = RecuperaFigli(DBdata, DBdataTran, objrow.Current("CODICE"), DataValidita, LineaProduzione, objrow.Current("COEFFICIENTE") * CoefficientePadre, IncludiFittizi)
                        For Each objProdotto As DistintaBase In ObjListaProdotti
                            ObjListaFigli.Add(objProdotto)
                        Next
                    Else
                        If CoefficientePadre <> 1 Then objrow.Current("COEFFICIENTE") = objrow.Current("COEFFICIENTE") * CoefficientePadre
                        Dim ObjComponente As DistintaBase = RiempiStrutturaDistintaBase(objrow)
                        If ObjComponente.Codice Is Nothing Then Throw New Exception("er_objComp_" & objrow.Current("CODICE"))
                        ObjListaFigli.Add(ObjComponente)
                    End If
                End If
                ' Every base code is recorded, whether its row was added, expanded, replaced or
                ' excluded.
                CodiciUsati &= objrow.Current("CODICE") & ","
            End While
            ' Drops the trailing comma, so "A,B," becomes "A,B".
            If CodiciUsati.EndsWith(",") Then CodiciUsati = CodiciUsati.TrimEnd(","c)
            ' Runs a second pass over the alternative rows for this parent and line whose code has
            ' no dt_distin row at all, meaning components that exist only in the line's variant.
            If (If(LineaProduzione, "")).Trim <> "" Then
                StringaSQL = "SELECT * FROM dt_distin_alt WHERE (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                StringaSQL &= " AND LINEAPRODUZIONE=?"
                StringaSQL &= " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.MatchPerfect) & "'"
                ' Quotes are doubled and each comma becomes ',' so "A,B" yields NOT IN ('A','B').
                ' With no base rows the list is (''), so only an empty code is excluded.
                StringaSQL &= " AND CODICE NOT IN ('" & CodiciUsati.Replace("'", "''").Replace(",", "','") & "')"
                ' Commit-below and excluded alternatives are filtered out here in SQL, by
                ' comparing with the text 'false'. As a result, this pass only adds components or
                ' expands phantoms.
                StringaSQL &= " AND IMPEGNASOTTO='false'"
                StringaSQL &= " AND ESCLUDI='false'"
                If Utility.IsDate(DataValidita) Then
                    StringaSQL &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                End If
                StringaSQL &= " ORDER BY SEQUENZA"
                If DBdataTran Is Nothing Then
                    ObjOdbcComando = New OdbcCommand(StringaSQL, DBdata)
                Else
                    ObjOdbcComando = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
                End If
                ObjOdbcComando.Parameters.AddWithValue("@LINEAPRODUZIONE", LineaProduzione)
                da = New Odbc.OdbcDataAdapter(ObjOdbcComando)
                Dim dtAlt As New System.Data.DataTable
                da.Fill(dtAlt)
                Dim objrowDi As IEnumerator = dtAlt.Rows.GetEnumerator
                ' Unlike the first pass, a zero coefficient is not replaced here, because these
                ' rows have no base row to inherit from.
                While objrowDi.MoveNext
                    Dim ComponenteFittizio As Boolean = False
                    If CercaProdottiFittizi Then
                        Dim ObjProdotto As FunzioniProdotti.Prodotto
                        ObjProdotto = FunzioniPRodott.PrelevaProdotto(DBdata, DBdataTran, objrowDi.Current("CODICE"), False, False)
                        If (ObjProdotto.Codice & "").Trim = "" Then
                            Throw New Exception("er_objComp_" & ObjProdotto.Codice)
                        End If
                        If ObjProdotto.LivelloProd = FunzioniProdotti.LivelloProdotto.Fittizio Then ComponenteFittizio = True
                    End If
                    If ComponenteFittizio Then
                        Dim ObjListaProdotti As ArrayList = RecuperaFigli(DBdata, DBdataTran, objrowDi.Current("CODICE"), DataValidita, LineaProduzione, objrowDi.Current("COEFFICIENTE") * CoefficientePadre, IncludiFittizi)
                        For Each objProdotto As DistintaBase In ObjListaProdotti
                            ObjListaFigli.Add(objProdotto)
                        Next
                    Else
                        If CoefficientePadre <> 1 Then objrowDi.Current("COEFFICIENTE") = objrowDi.Current("COEFFICIENTE") * CoefficientePadre
                        Dim ObjComponente As DistintaBase = RiempiStrutturaDistintaBase(objrowDi)
                        If ObjComponente.Codice Is Nothing Then Throw New Exception("er_objComp_" & objrowDi.Current("CODICE"))
                        ObjListaFigli.Add(ObjComponente)
                    End If
                End While
            End If
            Return ObjListaFigli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Elenco padri da figlio"

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that also takes a transaction,
    ''' passing Nothing and handing ElencoFigli through as received. A False from that overload is
    ''' turned into an exception so that it is logged before this method returns False. The Finally
    ''' block closes the connection on the error path.
    ''' </summary>
    Public Function RecuperaElencoFigli(ByVal CodiceComponente As String, ByVal ElencoFigli As List(Of String), ByVal DataValidita As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            If Not (RecuperaElencoFigli(DBData, Nothing, CodiceComponente, ElencoFigli, DataValidita)) Then
                Throw New Exception("er_RecuperaElencoPadri")
            End If

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DBData.State = ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works the same way on a connection the caller has already opened; that connection is left
    ''' open and no transaction is used.
    ''' </summary>
    Public Function RecuperaElencoFigli(ByRef DBdata As OdbcConnection, ByVal CodiceComponente As String, ByVal ElencoFigli As List(Of String), ByVal DataValidita As Integer) As Boolean
        Try
            If Not (RecuperaElencoFigli(DBdata, Nothing, CodiceComponente, ElencoFigli, DataValidita)) Then
                Throw New Exception("er_RecuperaElencoPadri")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
