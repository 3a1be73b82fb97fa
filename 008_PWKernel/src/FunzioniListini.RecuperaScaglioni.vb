' Reads quantity-tier price rows from dt_listin_rows for the current company (Login.Azienda) and
' turns each DataRow into a Scaglione through RiempiStrutturaScaglione. Most public functions come
' as chains of overloads. The one without a connection opens its own from Login.DBAziendaString
' and closes it in Finally, the one without a transaction passes Nothing, and the fullest one
' builds the SQL, joins the transaction when given, fills a DataTable and maps the rows. Lookups
' by row key first read that row's listino, product, validity range and unit, then fetch the
' matching tier set. Every function catches its exceptions, logs them with Utility.LogRecord and
' returns Nothing.
Imports TelnoVan.TelnoVan
Imports Siberix.Formats.Networks
Imports System.Net.Mail
Imports System.Drawing.Drawing2D
Imports Siberix.ReportWriter
Imports System.IO

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Works on an already open connection with no transaction; FiltraProdotto is passed on as
    ''' given, so Nothing or blank means no product filter.
    ''' </summary>
    Function RecuperaRighe(ByRef DBdata As Odbc.OdbcConnection, _
                           ByVal ChiaveListino As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean, _
                           ByVal FiltraProdotto As String) As ArrayList
        Try
            Return RecuperaRighe(DBdata, Nothing, ChiaveListino, RecuperaScontiCategorieProdotti, FiltraProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only rows whose NUMEROSCAGLIONE is 1. Unlike the other queries here, DITTA must
    ''' equal the current company exactly, so rows with a null or empty DITTA are not returned.
    ''' </summary>
    Function RecuperaRighe(ByRef DBdata As Odbc.OdbcConnection, _
                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                      ByVal ChiaveListino As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean, _
                                      Optional ByVal FiltraProdotto As String = "") As ArrayList
        Try
            Dim ListaScaglioni As ArrayList = New ArrayList
            ' The company goes through a ? placeholder, while the integer ChiaveListino is
            ' concatenated into the text as digits.
            Dim Testo As String = "SELECT * FROM dt_listin_rows WHERE DITTA=?"
            Testo = Testo & " AND CHIAVELISTINO=" & ChiaveListino & " AND NUMEROSCAGLIONE=1"
            ' The same non-blank test guards the PRODOTTO parameter further down. ODBC binds ?
            ' markers by position, so both tests must stay in step, with PRODOTTO after DITTA.
            If (FiltraProdotto Is Nothing OrElse FiltraProdotto.Trim = "") = False Then
                Testo = Testo & " AND PRODOTTO=?"
            End If
            Testo = Testo & " ORDER BY VALIDITADA,VALIDITAA,QUANTITASCAGLIONE ASC"
            Dim Comando As Odbc.OdbcCommand = Nothing
            ' With a transaction the command joins it; with Nothing it runs directly on the
            ' connection.
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Testo, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Testo, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a Nothing company code into "" so the
            ' parameter always has a value.
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            If (FiltraProdotto Is Nothing OrElse FiltraProdotto.Trim = "") = False Then
                Comando.Parameters.AddWithValue("PRODOTTO", FiltraProdotto)
            End If
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            ' The enumerator itself is handed to RiempiStrutturaScaglione, which reads the row it
            ' currently stands on, so MoveNext must run before each call.
            Dim Enumeratore As IEnumerator = Tabella.Rows.GetEnumerator
            While Enumeratore.MoveNext
                ' If mapping a row fails, RiempiStrutturaScaglione returns Nothing and that
                ' Nothing is still added, so the list can contain Nothing entries.
                ListaScaglioni.Add(RiempiStrutturaScaglione(DBdata, DBdataTran, Enumeratore, RecuperaScontiCategorieProdotti))
            End While
            Return ListaScaglioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the columns of the row on which RigheDati currently stands into a new Scaglione
    ''' without advancing the enumerator. Current is late-bound and indexed by column name, so the
    ''' caller must already have positioned it with MoveNext.
    ''' </summary>
    Function RiempiStrutturaScaglione(ByRef DBdata As Odbc.OdbcConnection, _
                               ByRef DBdataTran As Odbc.OdbcTransaction, _
                               ByVal RigheDati As IEnumerator, _
                                      ByVal RecuperaScontiCategorieProdotti As Boolean) As Scaglione
        Try
            Dim RowScaglione As New Scaglione
            RowScaglione.Chiave = RigheDati.Current("CHIAVE")
            RowScaglione.ChiaveListino = RigheDati.Current("CHIAVELISTINO")
            RowScaglione.Prodotto = RigheDati.Current("PRODOTTO")
            RowScaglione.ValiditaDa = RigheDati.Current("VALIDITADA")
            RowScaglione.ValiditaA = RigheDati.Current("VALIDITAA")
            RowScaglione.UnitaMisura = RigheDati.Current("UNITAMISURA")
            RowScaglione.NumeroScaglione = RigheDati.Current("NUMEROSCAGLIONE")
            RowScaglione.QuantitaScaglione = RigheDati.Current("QUANTITASCAGLIONE")
            RowScaglione.PrezzoUnitario = RigheDati.Current("PREZZOUNITARIO")
            RowScaglione.Sconto1 = RigheDati.Current("SCONTO1")
            RowScaglione.Sconto2 = RigheDati.Current("SCONTO2")
            RowScaglione.Sconto3 = RigheDati.Current("SCONTO3")
            RowScaglione.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            RowScaglione.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            RowScaglione.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")
            RowScaglione.CodiceScontoIncondizionato = RigheDati.Current("SCONTOINCONDIZIONATO")
            ' The flag defaults to False and is parsed only when the column holds text.
            ' Boolean.Parse accepts True or False in any letter case; any other text throws, and
            ' the whole function then returns Nothing.
            RowScaglione.NonConsiderareScontoIncondizionato = False
            If RigheDati.Current("NONCONSIDERARESCONTOINCONDIZIONATO") <> "" Then
                RowScaglione.NonConsiderareScontoIncondizionato = Boolean.Parse(RigheDati.Current("NONCONSIDERARESCONTOINCONDIZIONATO"))
            End If
            ' On request, the filled structure goes to
            ' RecuperaScaglione_CalcolaScontiCategorieProd on the same connection and transaction,
            ' together with the row's listino key, VALIDITADA and QUANTITASCAGLIONE.
            If RecuperaScontiCategorieProdotti = True Then
                RecuperaScaglione_CalcolaScontiCategorieProd(DBdata, DBdataTran, RowScaglione, _
                                                             RigheDati.Current("CHIAVELISTINO"), _
                                                             RigheDati.Current("VALIDITADA"), _
                                                             RigheDati.Current("QUANTITASCAGLIONE"))
            End If
            Return RowScaglione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses a private connection. Close on success plus the Finally check ensure it ends up closed
    ''' whether the lookup returns or throws, including when Open itself fails.
    ''' </summary>
    Function RecuperaScaglioni(ByVal ChiaveRiga As Integer, ByVal RecuperaScontiCategorieProdotti As Boolean) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaScaglioni(DBdata, ChiaveRiga, RecuperaScontiCategorieProdotti)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Two-step lookup: reads the row with key ChiaveRiga to learn its listino, product, validity
    ''' range and unit, then returns every tier row sharing them.
    ''' </summary>
    Function RecuperaScaglioni(ByRef DBdata As Odbc.OdbcConnection, _
                    ByVal ChiaveRiga As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean) As ArrayList
        Try

            ' These defaults apply when no row matches. The second query then asks for listino 0
            ' with an empty product and unit, with only the VALIDITADA>=0 bound, since ValiditaA 0
            ' adds no upper bound.
            Dim ChiaveListino As Integer = 0
            Dim Prodotto As String = ""
            Dim ValiditaDa As Integer = 0
            Dim ValiditaA As Integer = 0
            Dim UnitaMisura As String = ""

            Dim Testo As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & ChiaveRiga

            Testo = Testo & " ORDER BY QUANTITASCAGLIONE ASC"

            Dim Adattatore As New Odbc.OdbcDataAdapter(Testo, DBdata)
            ' This DITTA test also accepts null or empty company values, so rows with no company
            ' set are found as well.
            Adattatore.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            ' CHIAVE is expected to match one row. If several came back, the values of the last
            ' one in QUANTITASCAGLIONE order would be kept.
            For Each Riga As DataRow In Tabella.Rows
                ChiaveListino = Riga("CHIAVELISTINO")
                Prodotto = Riga("PRODOTTO")
                ValiditaDa = Riga("VALIDITADA")
                ValiditaA = Riga("VALIDITAA")
                UnitaMisura = Riga("UNITAMISURA")
            Next
            ' The seven-argument overload runs the tier query with no transaction.
            Return RecuperaScaglioni(DBdata, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, RecuperaScontiCategorieProdotti, UnitaMisura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same two-step lookup as the overload above, but both queries run inside DBdataTran when it
    ''' is not Nothing.
    ''' </summary>
    Function RecuperaScaglioni(ByRef DBdata As Odbc.OdbcConnection, _
                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                    ByVal ChiaveRiga As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean) As ArrayList
        Try

            Dim ChiaveListino As Integer = 0
            Dim Prodotto As String = ""
            Dim ValiditaDa As Integer = 0
            Dim ValiditaA As Integer = 0
            Dim UnitaMisura As String = ""

            Dim Testo As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & ChiaveRiga

            Testo = Testo & " ORDER BY QUANTITASCAGLIONE ASC"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Testo, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Testo, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The adapter reuses the command so the key lookup sees the transaction's uncommitted
            ' changes too.
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            For Each Riga As DataRow In Tabella.Rows
                ChiaveListino = Riga("CHIAVELISTINO")
                Prodotto = Riga("PRODOTTO")
                ValiditaDa = Riga("VALIDITADA")
                ValiditaA = Riga("VALIDITAA")
                UnitaMisura = Riga("UNITAMISURA")
            Next
            ' The transaction is forwarded so the tier query runs in the same unit of work.
            Return RecuperaScaglioni(DBdata, DBdataTran, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, RecuperaScontiCategorieProdotti, UnitaMisura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the fullest overload with a Nothing transaction.
    ''' </summary>
    Function RecuperaScaglioni(ByVal ChiaveListino As Integer, _
                    ByVal Prodotto As String, _
                    ByVal ValiditaDa As Integer, _
                           ByVal ValiditaA As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean, _
                           ByVal UnitaMisura As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaScaglioni(DBdata, Nothing, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, RecuperaScontiCategorieProdotti, UnitaMisura)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Function RecuperaScaglioni(ByRef DBdata As Odbc.OdbcConnection, _
                               ByVal ChiaveListino As Integer, _
                               ByVal Prodotto As String, _
                               ByVal ValiditaDa As Integer, _
                               ByVal ValiditaA As Integer, _
                               ByVal RecuperaScontiCategorieProdotti As Boolean, _
                               ByVal UnitaMisura As String) As ArrayList
        Try
            ' Only fills in the missing transaction argument.
            Return RecuperaScaglioni(DBdata, Nothing, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, RecuperaScontiCategorieProdotti, UnitaMisura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tier query: rows for the listino, product and unit whose whole validity range lies inside
    ''' the given bounds. They are ordered by validity, then quantity, so the tiers of one period
    ''' are contiguous and ascending.
    ''' </summary>
    Function RecuperaScaglioni(ByRef DBdata As Odbc.OdbcConnection, _
                    ByRef DBdataTran As Odbc.OdbcTransaction, _
                    ByVal ChiaveListino As Integer, _
                    ByVal Prodotto As String, _
                    ByVal ValiditaDa As Integer, _
                           ByVal ValiditaA As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean, _
                           ByVal UnitaMisura As String) As ArrayList
        Try
            Dim ListaScaglioni As ArrayList = New ArrayList
            Dim Testo As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Testo = Testo & " AND CHIAVELISTINO=" & ChiaveListino
            Testo = Testo & " AND PRODOTTO=?"
            ' The unit is written into the SQL as a quoted literal after Utility.ValidateString,
            ' whereas company and product are bound as ? parameters in the order DITTA, PRODOTTO.
            Testo = Testo & " AND UNITAMISURA='" & Utility.ValidateString(UnitaMisura, MatchType.MassiveSearch) & "'"

            ' A negative ValiditaDa drops the lower bound, and a ValiditaA of zero or less drops
            ' the upper one. For example, ValiditaDa 100 and ValiditaA 200 keep a row valid 120 to
            ' 180 but not one valid 90 to 180 or 120 to 210.
            If ValiditaDa >= 0 Then
                Testo = Testo & " AND VALIDITADA>=" & ValiditaDa
            End If
            If ValiditaA > 0 Then
                Testo = Testo & " AND VALIDITAA<=" & ValiditaA
            End If
            Testo = Testo & " ORDER BY VALIDITADA,VALIDITAA,QUANTITASCAGLIONE ASC"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Testo, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Testo, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' A Nothing product becomes "". This parameter must be added after DITTA to match the
            ' placeholder order.
            Comando.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim Enumeratore As IEnumerator = Tabella.Rows.GetEnumerator
            While Enumeratore.MoveNext
                ListaScaglioni.Add(RiempiStrutturaScaglione(DBdata, _
                                                            DBdataTran, _
                                                            Enumeratore, _
                                                            RecuperaScontiCategorieProdotti))
            End While
            Return ListaScaglioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the tiers of the product in the listino that are valid
    ''' on the single value ValiditaAl.
    ''' </summary>
    Function RecuperaScaglioniListinoValiditaAl(ByVal ChiaveListino As Integer, _
                          ByVal Prodotto As String, _
                          ByVal ValiditaAl As Integer, _
                          ByVal RecuperaScontiCategorieProdotti As Boolean) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaScaglioniListinoValiditaAl(DBdata, _
                                                                        Nothing, _
                                                                        ChiaveListino, _
                    Prodotto, _
                    ValiditaAl, _
                    RecuperaScontiCategorieProdotti)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Function RecuperaScaglioniListinoValiditaAl(ByRef DBdata As Odbc.OdbcConnection, _
                          ByVal ChiaveListino As Integer, _
                           ByVal Prodotto As String, _
                           ByVal ValiditaAl As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean) As ArrayList
        Try
            ' Only fills in the missing transaction argument.
            Return RecuperaScaglioniListinoValiditaAl(DBdata, Nothing, ChiaveListino, Prodotto, ValiditaAl, RecuperaScontiCategorieProdotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike RecuperaScaglioni, this selects rows whose validity range contains a point rather
    ''' than rows lying inside a range.
    ''' </summary>
    Function RecuperaScaglioniListinoValiditaAl(ByRef DBdata As Odbc.OdbcConnection, _
                          ByRef DBdataTran As Odbc.OdbcTransaction, _
                          ByVal ChiaveListino As Integer, _
                           ByVal Prodotto As String, _
                           ByVal ValiditaAl As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean) As ArrayList
        Try
            Dim ListaScaglioni As ArrayList = New ArrayList

            Dim Testo As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Testo = Testo & " AND CHIAVELISTINO=" & ChiaveListino
            Testo = Testo & " AND PRODOTTO=?"

            ' Both ends are inclusive. With ValiditaAl 150, a row valid 100 to 150 matches, but
            ' one valid 151 to 200 does not. No unit or tier-number filter applies, so rows of
            ' several units or of overlapping ranges all come back, ordered by validity and
            ' quantity.
            Testo = Testo & " AND VALIDITADA<=" & ValiditaAl
            Testo = Testo & " AND VALIDITAA>=" & ValiditaAl

            Testo = Testo & " ORDER BY VALIDITADA,VALIDITAA,QUANTITASCAGLIONE ASC"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Testo, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Testo, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim Enumeratore As IEnumerator = Tabella.Rows.GetEnumerator
            While Enumeratore.MoveNext
                ListaScaglioni.Add(RiempiStrutturaScaglione(DBdata, _
                                                            DBdataTran, _
                                                            Enumeratore, _
                                                            RecuperaScontiCategorieProdotti))
            End While
            Return ListaScaglioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Single-row lookup on a private connection, closed in Finally on every path.
    ''' </summary>
    Function RecuperaScaglione(ByVal ChiaveRiga As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean) As Scaglione
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Row As Scaglione = RecuperaScaglione(DBdata, _
                                                     Nothing, _
                                                                         ChiaveRiga, _
                                                                         RecuperaScontiCategorieProdotti)
            DBdata.Close()
            Return Row
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Function RecuperaScaglione(ByRef DBdata As Odbc.OdbcConnection, _
                                ByVal ChiaveRiga As Integer, _
                           ByVal RecuperaScontiCategorieProdotti As Boolean) As Scaglione
        Try
            ' Only fills in the missing transaction argument.
            Return RecuperaScaglione(DBdata, Nothing, ChiaveRiga, RecuperaScontiCategorieProdotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first row with key ChiaveRiga whose DITTA is the current company or is null or
    ''' empty.
    ''' </summary>
    Function RecuperaScaglione(ByRef DBdata As Odbc.OdbcConnection, _
                               ByRef DBdataTran As Odbc.OdbcTransaction, _
                               ByVal ChiaveRiga As Integer, _
                               ByVal RecuperaScontiCategorieProdotti As Boolean) As Scaglione
        Try
            ' Because this starts as a new Scaglione, a key with no row yields an empty Scaglione,
            ' not Nothing. Nothing comes back only when the query or the row mapping fails.
            Dim RowScaglione As New Scaglione
            Dim Testo As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Testo = Testo & " AND CHIAVE=" & ChiaveRiga
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(Testo, DBdata) _
            Else Comando = New Odbc.OdbcCommand(Testo, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim Enumeratore As IEnumerator = Tabella.Rows.GetEnumerator
            While Enumeratore.MoveNext
                ' Exit While stops after the first row, so any further matches are ignored.
                RowScaglione = RiempiStrutturaScaglione(DBdata, DBdataTran, Enumeratore, RecuperaScontiCategorieProdotti) : Exit While
            End While
            Return RowScaglione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and forwards every argument unchanged and in the same order, with Nothing
    ''' as the transaction, then returns the result as is. The connection is closed on success, and
    ''' Finally closes it on the error path too.
    ''' </summary>
    Function RecuperaScaglioneValiditaAl(ByVal Prodotto As String, _
                                              ByVal ValiditaAl As Integer, _
                                              ByVal QuantitaScaglione As Decimal, _
                                                   ByVal Valuta As String, _
                                                   ByVal TipoElemento As String, _
                                                   ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                   ByVal CodiceElemento As String, _
                                                   ByVal codFaseLavorazione As String, _
                                                   ByVal RecuperaScontiCategorieProdotti As Boolean, _
                                                   ByVal codMagazzino As String, _
                                                   ByVal UM As String, _
                                                   ByVal ChiaveListinoForzato As Integer _
                                         ) As Scaglione
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Row As Scaglione = RecuperaScaglioneValiditaAl( _
                                                   DBdata, _
                                                   Nothing, _
                                                   Prodotto, _
                                                   ValiditaAl, _
                                                   QuantitaScaglione, _
                                                   Valuta, _
                                                   TipoElemento, _
                                                   TipoOrdine, _
                                                   CodiceElemento, _
                                                   codFaseLavorazione, _
                                                                         RecuperaScontiCategorieProdotti, _
                                                                         codMagazzino, _
                                                                         UM, _
                                                                         ChiaveListinoForzato _
                                                                         )
            DBdata.Close()
            Return Row
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
