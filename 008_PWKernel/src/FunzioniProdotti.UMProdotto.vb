' Reads and maintains product unit-of-measure conversion rows in an_prod_um, and counts
' address-usage rows in vl_adr for a list of products. Each operation has up to three overloads.
' One opens its own connection from Login.DBAziendaString, and for writes it also owns a
' transaction. One takes an already open connection. The third takes a connection plus an optional
' transaction and does the actual SQL work. Reads are limited to the current company
' (Login.Azienda) or to rows with no company, and each row is turned into a UMProdotto by
' RiempiStrutturaUMProdotto. Errors are logged with Utility.LogRecord and reported as -1, Nothing
' or False rather than thrown to the caller.
Option Strict On

Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class FunzioniProdotti

#Region " Metodi x gestione UNITA' DI MISURA PRODOTTO"
    ''' <summary>
    ''' Verifica se per tutti codici prodotto nella lista passata è presente almeno un 
    ''' indirizzo l'utilizzo del quale non prevede la liberta' di movimentazione ccr e cla
    ''' </summary>
    ''' <param name="ListaProd">Lista dei prodotti separata da ,</param>
    ''' <returns>0 ok,-1 errore, >0 almeno uno non ok</returns>
    Public Function ControllaUtilizzoAdrProdotti(ByVal ListaProd As String) As Integer
        ' The connection is created here, outside Try, so that Finally can close it whenever Try
        ' leaves it open, for example when Open succeeds but a later step throws.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passing Nothing as the transaction makes the worker overload build a command that is
            ' bound to the connection only.
            ControllaUtilizzoAdrProdotti = ControllaUtilizzoAdrProdotti(DBData, Nothing, ListaProd)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Close has already run on the normal path, so this check only acts after an
            ' exception; calling Close a second time on a closed connection is avoided.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Verifica se per tutti codici prodotto nella lista passata è presente almeno un 
    ''' indirizzo l'utilizzo del quale non prevede la liberta' di movimentazione ccr e cla
    ''' </summary>
    ''' <param name="ListaProd">Lista dei prodotti separata da ,</param>
    ''' <returns>0 ok,-1 errore, >0 almeno uno non ok</returns>
    Public Function ControllaUtilizzoAdrProdotti(ByRef DBData As Odbc.OdbcConnection, ByVal ListaProd As String) As Integer
        ' The worker overload catches and logs its own errors and returns -1, so this Catch only
        ' sees failures that happen before the worker runs.
        Try
            Return ControllaUtilizzoAdrProdotti(DBData, Nothing, ListaProd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Verifica se per tutti codici prodotto nella lista passata è presente almeno un 
    ''' indirizzo l'utilizzo del quale non prevede la liberta' di movimentazione ccr e cla
    ''' </summary>
    ''' <param name="ListaProd">Lista dei prodotti separata da ,</param>
    ''' <returns>0 ok,-1 errore, >0 almeno uno non ok</returns>
    Public Function ControllaUtilizzoAdrProdotti(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                 ByVal ListaProd As String) As Integer
        Dim SqlStr As String

        Try
            ' An empty or blank list is treated as an error and ends in -1, not in a count of 0,
            ' so callers can tell "no products given" apart from "no matching addresses".
            If Trim(ListaProd) = "" Then Throw New Exception("er_listaprod")
            'LEGGO (COUNT) TUTTI GLI INDIRIZZI CHE HANNO CAOLE CASELLA LA CCR E/O LA CLA
            SqlStr = "SELECT COUNT(*) FROM vl_adr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" 'x generalita'
            ' A row matches when USAADRPROD is 2, or is 1 with a non-empty CATEADRPROD, or when
            ' the same test on USAADRSTGR and CATEADRSTGR holds; the two groups are joined with
            ' OR.
            SqlStr &= " AND (((USAADRPROD=" & 1 & " AND CATEADRPROD <> '') OR USAADRPROD=" & 2 & ")OR((USAADRSTGR=" & 1 & " AND CATEADRSTGR <> '')OR USAADRSTGR=" & 2 & "))"
            ' Codes are split on commas without trimming, so "P1, P2" searches for " P2" with its
            ' leading space; a repeated code just adds a repeated value to the IN list.
            Dim ListaCodici() As String = ListaProd.Split(","c)
            Dim Segnaposti As New List(Of String)
            ' One positional "?" marker is emitted per code; ODBC binds parameters by position, so
            ' the loop at the parameter step must add the values in this same order.
            For Each Codice As String In ListaCodici
                Segnaposti.Add("?")
            Next
            SqlStr &= " AND CODICEPRODOTTO IN (" & String.Join(",", Segnaposti) & ")"
            Dim RecordODBC As Odbc.OdbcCommand = Nothing
            ' The command carries the transaction only when one is given, because an ODBC command
            ' on a connection with a pending transaction must be enlisted in it.
            If DBDataTran Is Nothing Then
                RecordODBC = New Odbc.OdbcCommand(SqlStr, DBData)
            Else
                RecordODBC = New Odbc.OdbcCommand(SqlStr, DBData, DBDataTran)
            End If
            ' The "?" name is ignored by the ODBC provider; each value fills the next marker in
            ' order.
            For Each Codice As String In ListaCodici
                RecordODBC.Parameters.AddWithValue("?", Codice)
            Next
            ' The result counts matching address rows, not products: for "P1,P2" with two rows for
            ' P1 and one for P2 it returns 3, and it returns 0 when none match.
            Return CInt(RecordODBC.ExecuteScalar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads only the row the enumerator currently points at, so the caller must already have
    ''' called MoveNext and got True. A missing column or a value that cannot be converted is
    ''' logged, and Nothing is returned instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaUMProdotto(ByVal RigheDati As IEnumerator(Of DataRow)) As UMProdotto
        Try
            RiempiStrutturaUMProdotto = New UMProdotto
            With RiempiStrutturaUMProdotto
                .Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
                .Stato = CStr(RigheDati.Current.Item("STATO"))
                .CodProdotto = CStr(RigheDati.Current.Item("CODICEPRODOTTO"))
                .UM = CStr(RigheDati.Current.Item("UM"))
                .Valore = CDec(RigheDati.Current.Item("VALORE"))
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reading needs no transaction, so this overload opens a connection, delegates with Nothing as
    ''' the transaction, and closes the connection again.
    ''' </summary>
    Public Function RecuperaUMProdotto(ByVal Chiave As Integer) As UMProdotto
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaUMProdotto = RecuperaUMProdotto(DBData, Nothing, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and leaves it open, since the caller owns it.
    ''' </summary>
    Public Function RecuperaUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByVal Chiave As Integer) As UMProdotto
        Try
            Return RecuperaUMProdotto(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As UMProdotto
        Try
            ' Only active rows match here (STATO null or empty), so a cancelled key returns
            ' Nothing just like a missing one.
            Dim SelStr As String = "SELECT * FROM an_prod_um WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            SelStr = SelStr & " AND CHIAVE = " & CStr(Chiave)
            ' Utility.GetIEnumerator signals failure with Nothing; turning that into an exception
            ' that carries the query text gets it logged and answered with Nothing.
            Dim ListaDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SelStr, Nothing)
            If ListaDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SelStr)

            Dim UmProd As UMProdotto
            UmProd = Nothing

            ' The loop keeps the last row it reads, so a key that matches no row gives Nothing;
            ' this is the same result as an error, and callers cannot tell the two apart.
            While ListaDati.MoveNext()
                UmProd = RiempiStrutturaUMProdotto(ListaDati)
            End While

            Return UmProd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other two overloads, filtraStato is required here and has no default of True.
    ''' </summary>
    Public Function RecuperaUMProdottoDaProdUM(ByVal CodProdotto As String, ByVal Um As String, ByVal filtraStato As Boolean, Optional ByVal ChiaveDaEscludere As Integer = 0) As UMProdotto
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaUMProdottoDaProdUM = RecuperaUMProdottoDaProdUM(DBData, Nothing, CodProdotto, Um, filtraStato, ChiaveDaEscludere)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' filtraStato defaults to True, so cancelled rows are hidden unless the caller asks for them.
    ''' </summary>
    Public Function RecuperaUMProdottoDaProdUM(ByRef DBData As Odbc.OdbcConnection, ByVal CodProdotto As String, _
                                                ByVal UM As String, Optional ByVal filtraStato As Boolean = True, Optional ByVal ChiaveDaEscludere As Integer = 0) As UMProdotto
        Try
            Return RecuperaUMProdottoDaProdUM(DBData, Nothing, CodProdotto, UM, filtraStato, ChiaveDaEscludere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' RECUPERA LE UM ASSOCIABILI PER PRODOTTO (recupera da vl_prod_um (vista da archivi e prodotto))
    ''' </summary>
    ''' <param name="CodProdotto">codice prodotto</param>
    ''' <param name="UM">recupera unita' di misura conversione</param>
    ''' <param name="filtraStato">Recupera o meno i record annullati(STATO=A)</param>

    Public Function RecuperaUMProdottoDaProdUM(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                               ByVal CodProdotto As String, ByVal UM As String, Optional ByVal filtraStato As Boolean = True, Optional ByVal ChiaveDaEscludere As Integer = 0) As UMProdotto


        Try

            ' Queries the vl_prod_um view rather than the an_prod_um table that the write methods
            ' update.
            Dim SelStr As String = "SELECT * FROM vl_prod_um WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" 'x generalita'
            ' When filtraStato is False, cancelled and active rows are both returned.
            If filtraStato Then
                SelStr &= " AND (STATO IS NULL OR STATO = '')"
            End If
            ' The product code and the UM are trimmed and passed through Utility.ValidateString
            ' before being placed inside the quoted literals.
            SelStr &= " AND CODICEPRODOTTO = '" & Utility.ValidateString(Trim(CodProdotto), TelnoVan.TelnoVan.MatchType.IsValidString) & "'"
            SelStr &= " AND UM = '" & Utility.ValidateString(Trim(UM), TelnoVan.TelnoVan.MatchType.IsValidString) & "'"
            ' A positive ChiaveDaEscludere leaves that row out of the search, so with key 15 a
            ' search for the same product and UM finds only other rows; 0 or a negative value
            ' applies no exclusion.
            If ChiaveDaEscludere > 0 Then SelStr &= " AND CHIAVE <> " & CStr(ChiaveDaEscludere)

            Dim ListaDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SelStr, Nothing)
            If ListaDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SelStr)
            Dim UmProd As UMProdotto
            UmProd = Nothing

            ' If several rows share the product and UM, the last one enumerated is returned.
            While ListaDati.MoveNext()
                UmProd = RiempiStrutturaUMProdotto(ListaDati)
            End While
            Return UmProd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an ArrayList of UMProdotto objects for one product, using its own short-lived
    ''' connection.
    ''' </summary>
    Public Function RecuperaListaUMProdotto(ByVal CodProdotto As String, ByVal filtraStato As Boolean) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaUMProdotto = RecuperaListaUMProdotto(DBData, Nothing, CodProdotto, filtraStato)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction on the caller's connection, which stays open afterwards.
    ''' </summary>
    Public Function RecuperaListaUMProdotto(ByRef DBData As Odbc.OdbcConnection, _
                        ByVal CodProdotto As String, ByVal filtraStato As Boolean) As ArrayList
        Try
            Return RecuperaListaUMProdotto(DBData, Nothing, CodProdotto, filtraStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    Public Function RecuperaListaUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                        ByVal CodProdotto As String, ByVal filtraStato As Boolean) As ArrayList
        Try
            ' The filters match the single-row lookup by product and UM, but without a UM
            ' condition, so every unit of the product is returned.
            Dim SelStr As String = "SELECT * FROM vl_prod_um WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            If filtraStato Then
                SelStr &= " AND (STATO IS NULL OR STATO = '')"
            End If
            SelStr &= " AND CODICEPRODOTTO = '" & Utility.ValidateString(Trim(CodProdotto), TelnoVan.TelnoVan.MatchType.IsValidString) & "'"

            Dim ListaDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SelStr, Nothing)
            If ListaDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SelStr)
            ' A product with no rows gives an empty list, whereas an error gives Nothing.
            Dim UmList As New ArrayList
            Dim UmProd As UMProdotto
            UmProd = Nothing

            While ListaDati.MoveNext()
                ' If a row cannot be converted, RiempiStrutturaUMProdotto returns Nothing and that
                ' Nothing is still added, so the list length always equals the number of rows
                ' read.
                UmProd = RiempiStrutturaUMProdotto(ListaDati)
                UmList.Add(UmProd)
            End While
            Return UmList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert in its own transaction, which is committed only when the worker overload
    ''' reports success.
    ''' </summary>
    Public Function InserisciUMProdotto(ByVal CodProdotto As String, ByVal Um As String, ByVal Valore As Decimal) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The worker's False is turned into an exception, so that the Catch below rolls the
            ' transaction back.
            DBTran = DBData.BeginTransaction
            If (InserisciUMProdotto(DBData, DBTran, CodProdotto, Um, Valore) = False) Then
                Throw New Exception("er_InserisciUMProdotto_" & CodProdotto & "_" & Um)
            End If
            DBTran.Commit()
            DBData.Close()
            ' Returning from inside Try still runs Finally, and Finally finds the connection
            ' already closed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTran is still Nothing when Open or BeginTransaction failed, and in that case there
            ' is nothing to roll back.
            If Not (DBTran Is Nothing) Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function InserisciUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                 ByVal CodProdotto As String, ByVal Um As String, ByVal Valore As Decimal) As Boolean
        Try
            Dim InsStr As String = "INSERT INTO an_prod_um(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEPRODOTTO,UM,VALORE) VALUES"
            ' Fills the audit and lock columns: INUSE is 0, the lock user and program are empty,
            ' the timestamp comes from the server, and the user, program and company come from
            ' Login. An empty STATO marks the row as active.
            InsStr = InsStr & " (0, '', '' ,CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The new key is worked out inside the INSERT as the highest CHIAVE in the whole table
            ' plus one, across all companies, or 1 when the table is empty; for example, a maximum
            ' of 41 gives 42.
            InsStr = InsStr & " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_prod_um AS NEWK),"
            InsStr = InsStr & "'" & Utility.ValidateString(Trim(CodProdotto), TelnoVan.TelnoVan.MatchType.IsValidString) & "',"
            InsStr = InsStr & "'" & Utility.ValidateString(Trim(Um), TelnoVan.TelnoVan.MatchType.IsValidString) & "',"
            ' The value is rounded to 6 decimals away from zero, so 2.5000005 becomes 2.500001.
            ' ToString uses the current culture, so a comma decimal separator is replaced with a
            ' dot to form a valid SQL number, and "1,5" becomes 1.5.
            InsStr = InsStr & Math.Round(Valore, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            InsStr = InsStr & ")"

            Dim InsCMD As New Odbc.OdbcCommand(InsStr, DBData, DBDataTran)

            ' If no row was inserted, this is treated as a failure, so the owning overload rolls
            ' back.
            If InsCMD.ExecuteNonQuery < 1 Then
                Throw New Exception("er_InserisciUMProdotto_" & CodProdotto & "_" & Um)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the UM and the value can change; the product code and the company of the row stay as
    ''' they are.
    ''' </summary>
    Public Function ModificaUMProdotto(ByVal Chiave As Integer, ByVal Um As String, ByVal Valore As Decimal) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If (ModificaUMProdotto(DBData, DBTran, Chiave, Um, Valore) = False) Then
                Throw New Exception("er_ModificaUMProdotto_" & CStr(Chiave))
            End If
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DBTran Is Nothing) Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function ModificaUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                       ByVal Chiave As Integer, ByVal Um As String, ByVal Valore As Decimal) As Boolean
        Try
            ' The update refreshes the audit columns and matches the row by key alone, with no
            ' company or STATO condition, so cancelled rows can be edited too.
            Dim InsStr As String = "UPDATE an_prod_um SET PWDATA = CURRENT_TIMESTAMP,"
            InsStr = InsStr & " PWUTENTE = '" & Login.Utente & "',"
            InsStr = InsStr & " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            InsStr = InsStr & " UM = '" & Utility.ValidateString(Trim(Um), TelnoVan.TelnoVan.MatchType.IsValidString) & "',"
            ' The value is rounded and formatted exactly as in the insert, so a stored value has
            ' the same precision whichever path wrote it.
            InsStr = InsStr & " VALORE = " & Math.Round(Valore, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            InsStr = InsStr & " WHERE CHIAVE = " & CStr(Chiave)

            Dim InsCMD As New Odbc.OdbcCommand(InsStr, DBData, DBDataTran)

            ' Exactly one row must change; 0 (an unknown key) or more than one is a failure, and
            ' the owning overload then rolls back.
            If InsCMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaUMProdotto_" & CStr(Chiave))
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AnnullaUMProdotto(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If (AnnullaUMProdotto(DBData, DBTran, Chiave) = False) Then
                Throw New Exception("er_AnnullaUMProdotto_" & CStr(Chiave))
            End If
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DBTran Is Nothing) Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Cancelling is a soft change: STATO is set to "A" through Utility.SetFlag, and reads that
    ''' filter on status then skip the row until RipristinaUMProdotto clears the flag.
    ''' </summary>
    Public Function AnnullaUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                      ByVal Chiave As Integer) As Boolean
        Try
            Dim WhereKey As New Specialized.StringCollection
            WhereKey.Add("CHIAVE=" & CStr(Chiave))

            ' Utility.SetFlag must return exactly 1 for a single key; any other result, 0
            ' included, fails the whole operation.
            If Utility.SetFlag(DBData, DBDataTran, "an_prod_um", "A", "STATO", WhereKey) <> 1 Then
                Throw New Exception("er_AnnullaUMProdotto_" & CStr(Chiave))
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AnnullaUMProdottoDaCodProd(ByVal CodProdotto As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If (AnnullaUMProdottoDaCodProd(DBData, DBTran, CodProdotto) = False) Then
                Throw New Exception("er_AnnullaUMProdottoDaCodProd_" & CodProdotto)
            End If
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DBTran Is Nothing) Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Flags every row of the product, in all companies, because the condition uses only
    ''' CODICEPRODOTTO.
    ''' </summary>
    Public Function AnnullaUMProdottoDaCodProd(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                      ByVal CodProdotto As String) As Boolean
        Try
            Dim WhereKey As New Specialized.StringCollection
            WhereKey.Add("CODICEPRODOTTO='" & Utility.ValidateString(Trim(CodProdotto), TelnoVan.TelnoVan.MatchType.IsValidString) & "'")

            ' Here only a negative result counts as failure, so a product with no rows still
            ' succeeds; the by-key version, by contrast, demands exactly 1.
            If Utility.SetFlag(DBData, DBDataTran, "an_prod_um", "A", "STATO", WhereKey) < 0 Then
                Throw New Exception("er_AnnullaUMProdottoDaCodProd_" & CodProdotto)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RipristinaUMProdotto(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If (RipristinaUMProdotto(DBData, DBTran, Chiave) = False) Then
                Throw New Exception("er_RipristinaUMProdotto_" & CStr(Chiave))
            End If
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DBTran Is Nothing) Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Restoring reverses AnnullaUMProdotto by setting STATO back to an empty string, which the
    ''' status filters treat as active.
    ''' </summary>
    Public Function RipristinaUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                       ByVal Chiave As Integer) As Boolean
        Try
            Dim WhereKey As New Specialized.StringCollection
            WhereKey.Add("CHIAVE=" & CStr(Chiave))

            ' As with cancelling, the key must match exactly one row for the restore to succeed.
            If Utility.SetFlag(DBData, DBDataTran, "an_prod_um", "", "STATO", WhereKey) <> 1 Then
                Throw New Exception("er_RipristinaUMProdotto_" & CStr(Chiave))
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RipristinaUMProdottoDaCodProd(ByVal CodProdotto As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If (RipristinaUMProdottoDaCodProd(DBData, DBTran, CodProdotto) = False) Then
                Throw New Exception("er_RipristinaUMProdottoDaCodProd_" & CodProdotto)
            End If
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DBTran Is Nothing) Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RipristinaUMProdottoDaCodProd(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                  ByVal CodProdotto As String) As Boolean
        Try
            Dim WhereKey As New Specialized.StringCollection
            WhereKey.Add("CODICEPRODOTTO='" & Utility.ValidateString(Trim(CodProdotto), TelnoVan.TelnoVan.MatchType.IsValidString) & "'")

            ' Any non-negative result, including zero, counts as success, which mirrors
            ' AnnullaUMProdottoDaCodProd.
            If Utility.SetFlag(DBData, DBDataTran, "an_prod_um", "", "STATO", WhereKey) < 0 Then
                Throw New Exception("er_RipristinaUMProdottoDaCodProd_" & CodProdotto)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaUMProdotto(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If (EliminaUMProdotto(DBData, DBTran, Chiave) = False) Then
                Throw New Exception("er_EliminaUMProdotto_" & CStr(Chiave))
            End If
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DBTran Is Nothing) Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unlike cancelling, this removes the row through Utility.DeleteRecord, so
    ''' RipristinaUMProdotto can no longer bring it back.
    ''' </summary>
    Public Function EliminaUMProdotto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                       ByVal Chiave As Integer) As Boolean
        Try
            Dim WhereKey As New Specialized.StringCollection
            WhereKey.Add("CHIAVE=" & CStr(Chiave))

            ' Exactly one deleted row is required; otherwise the owning overload rolls the
            ' transaction back.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_prod_um", WhereKey, True) <> 1 Then
                Throw New Exception("er_EliminaUMProdotto_" & CStr(Chiave))
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
