' Looks up warehouse storage locations for products in the company database over ODBC. It answers
' three questions: whether an area code is used by any location, which locations hold nonzero
' stock of a product, and which location is suggested for a product in a given warehouse. Each
' lookup has three overloads. The first opens and closes its own connection from
' Login.DBAziendaString, the second takes an open connection, and the third also takes a
' transaction that every command joins when it is not Nothing. Every query accepts rows whose
' DITTA is null, empty or equal to Login.Azienda. Errors are logged and turned into a default
' result instead of being rethrown.
Imports PWKernel
Imports System.Security.Cryptography
Imports System.IO

Imports Microsoft.Office.Interop
Imports TelnoVan.TelnoVan
Imports System.Collections.Generic
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports System.Drawing

Namespace Global.PWKernel

    Partial Public Class FunzioniMagazzino

#Region " Funzioni Private "
        ''' <summary>
        ''' Opens a private connection only for this check and delegates to the transaction-aware
        ''' overload with no transaction.
        ''' </summary>
        Public Function ControlloUtilizzoArea(ByVal Codice As String) As Boolean
            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' Exit Function inside Try still runs the Finally block, so the second Close there
                ' only acts when the first was skipped by an exception.
                ControlloUtilizzoArea = ControlloUtilizzoArea(DBdata, Nothing, Codice)
                DBdata.Close()
                Exit Function
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ControlloUtilizzoArea = False
                Exit Function
            Finally
                ' Guards the close so a connection that failed to open, or was already closed on
                ' the normal path, is not touched again.
                If DBdata.State <> ConnectionState.Closed Then
                    DBdata.Close()
                End If
            End Try
        End Function
        ''' <summary>
        ''' Uses a connection the caller already opened and leaves it open; the caller keeps
        ''' ownership of it.
        ''' </summary>
        Public Function ControlloUtilizzoArea(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Codice As String) As Boolean
            Try
                ControlloUtilizzoArea = ControlloUtilizzoArea(DBData, Nothing, Codice)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ControlloUtilizzoArea = False
            End Try
        End Function
        ''' <summary>
        ''' Returns True when at least one location row for the current company, or shared by all
        ''' companies, carries the given area code. For example, a count of 3 gives True and a count
        ''' of 0 gives False. False is also returned when the query fails, so a caller cannot tell
        ''' an unused area from an error.
        ''' </summary>
        Public Function ControlloUtilizzoArea(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As Boolean
            Try
                ' The area code goes in as an ODBC positional parameter (?), so its value is bound
                ' rather than concatenated into the text.
                Dim SQLStringa As String = "SELECT COUNT(*) FROM an_maga_ubi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + Login.Azienda + "') AND CODICEAREA = ?"
                Dim SQLCommand As System.Data.Odbc.OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    SQLCommand = New System.Data.Odbc.OdbcCommand(SQLStringa, DBdata)
                Else
                    SQLCommand = New System.Data.Odbc.OdbcCommand(SQLStringa, DBdata, DBdataTran)
                End If
                ' A Nothing code is sent as an empty string, so it only matches rows whose
                ' CODICEAREA is empty.
                SQLCommand.Parameters.AddWithValue("CODICEAREA", If(Codice, ""))
                Dim Count As Object
                Count = SQLCommand.ExecuteScalar
                Dim Numero As Integer = 0
                ' COUNT(*) comes back as an Object; if it cannot be read as an Integer, the thrown
                ' error is caught below and the result becomes False.
                If Not Integer.TryParse(Count, Numero) Then Throw New Exception("er_ControlloUtilizzoArea_" + Codice)
                If Numero = 0 Then
                    ControlloUtilizzoArea = False
                Else
                    ControlloUtilizzoArea = True
                End If
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ControlloUtilizzoArea = False
            End Try
        End Function
#End Region

#Region " Ubicazioni "
        ''' <summary>
        ''' One row of stock for a product at a storage location (area, shelf, location, column,
        ''' height, position).
        ''' </summary>
        ''' <summary>
        ''' Copies the current row into the structure. A DBNull or a value that cannot be converted
        ''' in any column raises an error, and the default (empty) structure is returned.
        ''' </summary>
        Public Function RiempiStrutturaUbicazioneGiacenzeProdotto(ByVal RigheDati As IEnumerator) As UbicazioneGiacenzeProdotto
            ' Reads each column by name from the current DataRow through late binding, so the
            ' enumerator must already be positioned on a row by MoveNext.
            Try
                Dim Prodotto As New UbicazioneGiacenzeProdotto
                Prodotto.Prodotto = RigheDati.Current("PRODOTTO")
                Prodotto.CodiceArea = RigheDati.Current("CODICEAREA")
                Prodotto.CodiceScaffale = RigheDati.Current("CODICESCAFFALE")
                Prodotto.CodiceUbicazione = RigheDati.Current("CODICEUBICAZIONE")
                Prodotto.Magazzino = RigheDati.Current("MAGAZZINO")
                Prodotto.Colonna = RigheDati.Current("COLONNA")
                Prodotto.Altezza = RigheDati.Current("ALTEZZA")
                Prodotto.Posizione = RigheDati.Current("POSIZIONE")
                Prodotto.Quantita = RigheDati.Current("QUANTITA")
                RiempiStrutturaUbicazioneGiacenzeProdotto = Prodotto
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ' On failure the caller receives the default structure rather than an exception.
                RiempiStrutturaUbicazioneGiacenzeProdotto = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns an ArrayList of UbicazioneGiacenzeProdotto, one per location holding the
        ''' product, or Nothing on error. An empty list means the query ran but found no stock.
        ''' </summary>
        Public Function RecuperaUbicazioneGiacenzeProdotto(ByVal Prodotto As String, ByVal FiltroArea As String, ByVal FiltroMagazzino As String) As ArrayList
            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                RecuperaUbicazioneGiacenzeProdotto = RecuperaUbicazioneGiacenzeProdotto(DBdata, Nothing, Prodotto, FiltroArea, FiltroMagazzino)
                DBdata.Close()
                Exit Function
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                RecuperaUbicazioneGiacenzeProdotto = Nothing
                Exit Function
            Finally
                If DBdata.State <> ConnectionState.Closed Then
                    DBdata.Close()
                End If
            End Try
        End Function
        Public Function RecuperaUbicazioneGiacenzeProdotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Prodotto As String, ByVal FiltroArea As String, ByVal FiltroMagazzino As String) As ArrayList
            Try
                RecuperaUbicazioneGiacenzeProdotto = RecuperaUbicazioneGiacenzeProdotto(DBdata, Nothing, Prodotto, FiltroArea, FiltroMagazzino)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                RecuperaUbicazioneGiacenzeProdotto = Nothing
            End Try
        End Function
        ''' <summary>
        ''' A blank or Nothing area or warehouse filter adds no condition. For example, FiltroArea
        ''' "A1" with FiltroMagazzino "" returns the product's locations in area A1 across all
        ''' warehouses.
        ''' </summary>
        Public Function RecuperaUbicazioneGiacenzeProdotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Prodotto As String, ByVal FiltroArea As String, ByVal FiltroMagazzino As String) As ArrayList
            Try
                ' Rows with a non-empty STATO are left out, so only rows without a status are
                ' listed.
                Dim SQLQuery As String = "SELECT * FROM vl_ubiprod WHERE ( DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO='' OR STATO IS NULL)"
                SQLQuery += " AND PRODOTTO='" + Utility.ValidateString(Prodotto, MatchType.ExactMatch) + "'"
                ' Excludes locations with zero stock but keeps negative quantities.
                SQLQuery += " AND QUANTITA<>0"
                If If(FiltroArea, "").Trim <> "" Then
                    ' Filter values are trimmed before being matched, but the product code is not.
                    SQLQuery += " AND CODICEAREA='" + Utility.ValidateString(If(FiltroArea, "").Trim, MatchType.ExactMatch) + "'"
                End If
                If If(FiltroMagazzino, "").Trim <> "" Then
                    SQLQuery += " AND MAGAZZINO = '" + Utility.ValidateString(If(FiltroMagazzino, "").Trim, MatchType.ExactMatch) + "'"
                End If
                Dim SQLCommand As System.Data.Odbc.OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata)
                Else
                    SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
                End If
                Dim SQLAdapter As New System.Data.Odbc.OdbcDataAdapter(SQLCommand)
                Dim SQLTable As New System.Data.DataTable
                SQLAdapter.Fill(SQLTable)
                ' The non-generic row enumerator is handed to the row reader, which reads the
                ' Current row.
                Dim RigheDati As IEnumerator = SQLTable.Rows.GetEnumerator
                Dim Array As New ArrayList
                While RigheDati.MoveNext()
                    ' A row that fails to convert still adds an entry, the default structure, so
                    ' the list can hold empty items.
                    Array.Add(RiempiStrutturaUbicazioneGiacenzeProdotto(RigheDati))
                End While
                RecuperaUbicazioneGiacenzeProdotto = Array
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                RecuperaUbicazioneGiacenzeProdotto = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Unlike the other row reader, this one takes a typed DataRow enumerator. CHIAVE is
        ''' converted with CInt, and the rest are assigned directly.
        ''' </summary>
        Public Function RiempiStrutturaUbicazioneSuggeritaProdotto(ByVal RigheDati As Generic.IEnumerator(Of DataRow)) As UbicazioneSuggeritaProdotto
            Try
                Dim Prodotto As New UbicazioneSuggeritaProdotto
                Prodotto.Chiave = CInt(RigheDati.Current("CHIAVE"))
                Prodotto.Magazzino = RigheDati.Current("MAGAZZINO")
                Prodotto.GruppoMagazzino = RigheDati.Current("GRUPPOMAGAZZINO")
                Prodotto.Prodotto = RigheDati.Current("PRODOTTO")
                Prodotto.SottoGruppo = RigheDati.Current("SOTTOGRUPPO")
                Prodotto.Gruppo = RigheDati.Current("GRUPPO")
                Prodotto.Famiglia = RigheDati.Current("FAMIGLIA")
                Prodotto.MacroFamiglia = RigheDati.Current("MACROFAM")
                Prodotto.ClasseMerceologica = RigheDati.Current("CLASSEMERCEOLOGICA")
                Prodotto.Ubicazione = RigheDati.Current("UBICAZIONE")
                Prodotto.Scaffale = RigheDati.Current("SCAFFALE")
                Prodotto.Area = RigheDati.Current("AREA")
                RiempiStrutturaUbicazioneSuggeritaProdotto = Prodotto
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                RiempiStrutturaUbicazioneSuggeritaProdotto = Nothing
            End Try
        End Function
        ''' <summary>
        ''' The second string is passed through as the warehouse code that the full overload matches
        ''' against MAGAZZINO.
        ''' </summary>
        Public Function RecuperaUbicazioneSuggeritaProdotto(ByVal Prodotto As String, ByVal FiltroArea As String) As UbicazioneSuggeritaProdotto
            Dim DBData As New System.Data.Odbc.OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                RecuperaUbicazioneSuggeritaProdotto = RecuperaUbicazioneSuggeritaProdotto(DBData, Nothing, Prodotto, FiltroArea)
                DBData.Close()
                Exit Function
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                RecuperaUbicazioneSuggeritaProdotto = Nothing
                Exit Function
            Finally
                If DBData.State <> ConnectionState.Closed Then
                    DBData.Close()
                End If
            End Try
        End Function
        Public Function RecuperaUbicazioneSuggeritaProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Prodotto As String, ByVal FiltroArea As String) As UbicazioneSuggeritaProdotto
            Try
                RecuperaUbicazioneSuggeritaProdotto = RecuperaUbicazioneSuggeritaProdotto(DBData, Nothing, Prodotto, FiltroArea)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                RecuperaUbicazioneSuggeritaProdotto = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Picks a single suggested location for the product in four tiers, stopping at the first
        ''' tier that yields a row with a nonzero Chiave. The tiers are: rules for this exact
        ''' warehouse, rules for the warehouse's group, generic rules with neither warehouse nor
        ''' group, and finally any location where the product has stock. Result is _VERO on success
        ''' and _FALSO on error.
        ''' </summary>
        Public Function RecuperaUbicazioneSuggeritaProdotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Prodotto As String, ByVal Magazzino As String) As UbicazioneSuggeritaProdotto
            ' Starts from Nothing so that an exit without an assignment still returns the default.
            RecuperaUbicazioneSuggeritaProdotto = Nothing
            Dim ProdottoApp As New UbicazioneSuggeritaProdotto
            Try
                Dim Funzioni As New FunzioniProdotti(Login)
                ' The product record supplies the codes used to match suggestion rules: code,
                ' subgroup, group, family and commodity class.
                Dim Prodotti As FunzioniProdotti.Prodotto = Funzioni.PrelevaProdotto(DBdata, DBdataTran, Prodotto, False, False)
                ' Because this guarantees a non-blank product code, every rule query below starts
                ' with a PRODOTTO term, and the OR clauses that follow always have a left operand.
                If If(Prodotti.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" + Prodotto)
                ' Only the traceability setting from these quality parameters is used, in the
                ' stock fallback at the end.
                Dim ParametriControlloProdotto As FunzioniProdotti.ParametriControlloQualita = Funzioni.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, Prodotto)
                ' The warehouse record is needed for its group code in the second tier; an unknown
                ' warehouse aborts the lookup.
                Dim InfoMagazzino As FunzioniMagazzino.Magazzino = RecuperaInformazioniMazzino(DBdata, DBdataTran, Magazzino)
                If If(InfoMagazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" + Magazzino)

                ' The macro-family is known only from the family record, so it is loaded only when
                ' the product has a family.
                Dim InfoFamiglia As FunzioniProdotti.Famiglia = Nothing
                If If(Prodotti.Famiglia, "").Trim <> "" Then
                    InfoFamiglia = Funzioni.RecuperaFamiglia(DBdata, DBdataTran, Prodotti.Famiglia)
                    If If(InfoFamiglia.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaFamiglia_" + Prodotti.Famiglia)
                End If
                ' A rule matches when any one of its classification columns equals the product's
                ' value, so a single query gathers rules at every level of detail.
                Dim SQLQuery As String = "SELECT * FROM dt_maga_ubi_sugg WHERE ( DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO='' OR STATO IS NULL)"
                SQLQuery += " AND ( "
                If If(Prodotti.Codice, "").Trim <> "" Then
                    SQLQuery += " PRODOTTO = '" + Utility.ValidateString(Prodotti.Codice, MatchType.ExactMatch) + "'"
                End If
                If If(Prodotti.SottoGruppo, "").Trim <> "" Then
                    SQLQuery += " OR SOTTOGRUPPO = '" + Utility.ValidateString(Prodotti.SottoGruppo, MatchType.ExactMatch) + "'"
                End If
                If If(Prodotti.Gruppo, "").Trim <> "" Then
                    SQLQuery += " OR GRUPPO ='" + Utility.ValidateString(Prodotti.Gruppo, MatchType.ExactMatch) + "'"
                End If
                If If(Prodotti.Famiglia, "").Trim <> "" Then
                    SQLQuery += " OR FAMIGLIA = '" + Utility.ValidateString(Prodotti.Famiglia, MatchType.ExactMatch) + "'"
                End If
                If (If(InfoFamiglia.macroFamiglia, "").Trim <> "") Then
                    SQLQuery += " OR MACROFAM = '" + Utility.ValidateString(InfoFamiglia.macroFamiglia, MatchType.ExactMatch) + "'"
                End If
                If If(Prodotti.ClasseMerceologica, "").Trim <> "" Then
                    SQLQuery += " OR CLASSEMERCEOLOGICA ='" + Utility.ValidateString(Prodotti.ClasseMerceologica, MatchType.ExactMatch) + "'"
                End If
                SQLQuery += " )"
                ' First tier: rules bound to this warehouse alone, with no warehouse group.
                SQLQuery += " AND MAGAZZINO = '" + Utility.ValidateString(Magazzino, MatchType.ExactMatch) + "' AND GRUPPOMAGAZZINO = ''"
                ' Sorting each column descending places filled values above empty ones. A rule
                ' naming the product therefore precedes a subgroup rule, which precedes a group
                ' rule, and so on, and the first row is the most specific.
                SQLQuery += " ORDER BY PRODOTTO DESC, SOTTOGRUPPO DESC, GRUPPO DESC, FAMIGLIA DESC, MACROFAM DESC, CLASSEMERCEOLOGICA DESC"
                Dim SQLCommand As System.Data.Odbc.OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata)
                Else
                    SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
                End If
                Dim SQLAdapter As New System.Data.Odbc.OdbcDataAdapter(SQLCommand)
                Dim SQLTable As New System.Data.DataTable
                SQLAdapter.Fill(SQLTable)
                ' Only the first row is read; Exit While stops after it, so the most specific rule
                ' wins.
                Dim RigheDati As Generic.IEnumerator(Of DataRow) = SQLTable.Rows.GetEnumerator
                While RigheDati.MoveNext()
                    ProdottoApp = RiempiStrutturaUbicazioneSuggeritaProdotto(RigheDati)
                    Exit While
                End While
                ' Chiave stays 0 when no rule row was found. The group tier runs only if the
                ' warehouse belongs to a group.
                If ProdottoApp.Chiave = 0 AndAlso If(InfoMagazzino.CodiceGruppo, "").Trim <> "" Then
                    SQLQuery = "SELECT * FROM dt_maga_ubi_sugg WHERE ( DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO='' OR STATO IS NULL)"
                    SQLQuery += " AND ( "
                    If If(Prodotti.Codice, "").Trim <> "" Then
                        SQLQuery += " PRODOTTO = '" + Utility.ValidateString(Prodotti.Codice, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.SottoGruppo, "").Trim <> "" Then
                        SQLQuery += " OR SOTTOGRUPPO = '" + Utility.ValidateString(Prodotti.SottoGruppo, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.Gruppo, "").Trim <> "" Then
                        SQLQuery += " OR GRUPPO ='" + Utility.ValidateString(Prodotti.Gruppo, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.Famiglia, "").Trim <> "" Then
                        SQLQuery += " OR FAMIGLIA = '" + Utility.ValidateString(Prodotti.Famiglia, MatchType.ExactMatch) + "'"
                    End If
                    If (If(InfoFamiglia.macroFamiglia, "").Trim <> "") Then
                        SQLQuery += " OR MACROFAM = '" + Utility.ValidateString(InfoFamiglia.macroFamiglia, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.ClasseMerceologica, "").Trim <> "" Then
                        SQLQuery += " OR CLASSEMERCEOLOGICA ='" + Utility.ValidateString(Prodotti.ClasseMerceologica, MatchType.ExactMatch) + "'"
                    End If
                    SQLQuery += " )"
                    ' Second tier: rules defined for the warehouse group and not for a single
                    ' warehouse.
                    SQLQuery += " AND GRUPPOMAGAZZINO = '" + Utility.ValidateString(InfoMagazzino.CodiceGruppo, MatchType.ExactMatch) + "' AND MAGAZZINO = ''"
                    SQLQuery += " ORDER BY PRODOTTO DESC, SOTTOGRUPPO DESC, GRUPPO DESC, FAMIGLIA DESC, MACROFAM DESC, CLASSEMERCEOLOGICA DESC"
                    If DBdataTran Is Nothing Then
                        SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata)
                    Else
                        SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
                    End If
                    SQLAdapter = New System.Data.Odbc.OdbcDataAdapter(SQLCommand)
                    ' Fill appends to the same DataTable, which is empty here when the previous
                    ' tier returned no rows, so the first row read comes from this query.
                    SQLAdapter.Fill(SQLTable)
                    RigheDati = SQLTable.Rows.GetEnumerator
                    While RigheDati.MoveNext()
                        ProdottoApp = RiempiStrutturaUbicazioneSuggeritaProdotto(RigheDati)
                        Exit While
                    End While
                End If
                ' Third tier: generic rules that name neither a warehouse nor a group.
                If ProdottoApp.Chiave = 0 Then
                    SQLQuery = "SELECT * FROM dt_maga_ubi_sugg WHERE ( DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO='' OR STATO IS NULL)"
                    SQLQuery += " AND ( "
                    If If(Prodotti.Codice, "").Trim <> "" Then
                        SQLQuery += " PRODOTTO = '" + Utility.ValidateString(Prodotti.Codice, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.SottoGruppo, "").Trim <> "" Then
                        SQLQuery += " OR SOTTOGRUPPO = '" + Utility.ValidateString(Prodotti.SottoGruppo, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.Gruppo, "").Trim <> "" Then
                        SQLQuery += " OR GRUPPO ='" + Utility.ValidateString(Prodotti.Gruppo, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.Famiglia, "").Trim <> "" Then
                        SQLQuery += " OR FAMIGLIA = '" + Utility.ValidateString(Prodotti.Famiglia, MatchType.ExactMatch) + "'"
                    End If
                    If (If(InfoFamiglia.macroFamiglia, "").Trim <> "") Then
                        SQLQuery += " OR MACROFAM = '" + Utility.ValidateString(InfoFamiglia.macroFamiglia, MatchType.ExactMatch) + "'"
                    End If
                    If If(Prodotti.ClasseMerceologica, "").Trim <> "" Then
                        SQLQuery += " OR CLASSEMERCEOLOGICA ='" + Utility.ValidateString(Prodotti.ClasseMerceologica, MatchType.ExactMatch) + "'"
                    End If
                    SQLQuery += " )"
                    SQLQuery += " AND MAGAZZINO = '' AND GRUPPOMAGAZZINO = ''"
                    SQLQuery += " ORDER BY PRODOTTO DESC, SOTTOGRUPPO DESC, GRUPPO DESC, FAMIGLIA DESC, MACROFAM DESC, CLASSEMERCEOLOGICA DESC"
                    If DBdataTran Is Nothing Then
                        SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata)
                    Else
                        SQLCommand = New System.Data.Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
                    End If
                    SQLAdapter = New System.Data.Odbc.OdbcDataAdapter(SQLCommand)
                    SQLAdapter.Fill(SQLTable)
                    RigheDati = SQLTable.Rows.GetEnumerator
                    While RigheDati.MoveNext()
                        ProdottoApp = RiempiStrutturaUbicazioneSuggeritaProdotto(RigheDati)
                        Exit While
                    End While
                End If
                ' Last resort: uses the location of existing stock for the product in this
                ' warehouse, keyed by the product's traceability setting.
                If ProdottoApp.Chiave = 0 Then
                    Dim Giacenze As Hashtable = RecuperaGiacenzeProdottoUbicazione(DBdata, DBdataTran, Prodotto, Magazzino, 0, 0, "", TelnoVan.TelnoVan.BooleanFilter.SoloVeri, True, ParametriControlloProdotto.Tracciabilita, "")
                    ' Each hashtable entry holds an ArrayList of GiacenzaUbicazione. Only the
                    ' first item of the first non-empty list is taken, in whatever order the
                    ' hashtable enumerates its keys.
                    For Each o As Object In Giacenze
                        Dim ArrayGiacenze As ArrayList = CType(Giacenze.Item(o.key), ArrayList)
                        For Each Giacenza As FunzioniMagazzino.GiacenzaUbicazione In ArrayGiacenze
                            ' Chiave is set to 1 only to mark a found location; no suggestion rule
                            ' row stands behind it, so shelf and area stay empty.
                            ProdottoApp.Chiave = 1
                            ProdottoApp.Ubicazione = Giacenza.Ubicazione
                            ProdottoApp.Scaffale = ""
                            ProdottoApp.Area = ""
                            Exit For
                        Next
                        ' Breaks the outer loop as soon as the inner loop has filled in a
                        ' location.
                        If ProdottoApp.Chiave > 0 Then Exit For
                    Next
                End If
                ' Reached even when no tier found anything; success with Chiave 0 means no
                ' suggestion exists.
                ProdottoApp.Result = stResult._VERO
                RecuperaUbicazioneSuggeritaProdotto = ProdottoApp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ' Clears any values gathered before the failure, then sets _FALSO, so callers
                ' detect errors through Result rather than through Nothing.
                ProdottoApp = Nothing
                ProdottoApp.Result = stResult._FALSO
                RecuperaUbicazioneSuggeritaProdotto = ProdottoApp
            End Try
        End Function
#End Region

    End Class

End Namespace
