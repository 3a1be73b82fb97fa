' Reads and writes company lookup data: customs tariff codes, VAT nature codes, ticket status
' descriptions and reason codes, plus the made-in and preferential EU origin of products. Most
' operations come as overload chains. The shortest form opens its own connection from
' Login.DBAziendaString, the connection form passes Nothing as the transaction, and the
' connection-plus-transaction form does the work, so callers already inside a transaction should
' use the last one. The hand-written read queries keep rows whose DITTA is empty, null or the
' current company and whose STATO is empty or null. Every method catches its own errors, logs them
' with the current user, and reports failure through its return value instead of throwing.
Imports System.Web

Partial Public Class FunzioniAnagrafiche

#Region " TariffaDoganale "

    ''' <summary>
    ''' Loads every visible tariff row into a Hashtable keyed by CODICE, with each value built by
    ''' RiempiStrutturaTariffaDoganale from the reader row, and leaves the caller's connection open.
    ''' Hashtable.Add throws on a repeated key. So if a shared row (empty DITTA) and a company row
    ''' carry the same CODICE, the exception is caught and the whole result becomes Nothing rather
    ''' than a partial table.
    ''' </summary>
    Public Function RecuperaHashTariffaDoganale(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Hashtable
        Try
            Dim TariffaDoganale As New Hashtable
            Dim Query As String = "SELECT * FROM an_tarifdogana " + _
                "WHERE " + _
                "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND " + _
                "(STATO IS NULL OR STATO = '')"
            Dim cmdMyCommand As Odbc.OdbcCommand
            ' A transaction passed in must be attached to the command, because ADO.NET refuses to
            ' run a command on a connection with a pending local transaction unless the command
            ' joins it.
            If Not DBDataTran Is Nothing Then
                cmdMyCommand = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            Else
                cmdMyCommand = New Odbc.OdbcCommand(Query, DBData)
            End If
            ' ODBC binds parameters by position, not by name, so this value fills the single ? in
            ' the DITTA test. A null company becomes an empty string, which then matches only the
            ' shared rows.
            cmdMyCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim MyDataAdapter As New Odbc.OdbcDataAdapter(cmdMyCommand)
            Dim DataSet As New DataTable
            MyDataAdapter.Fill(DataSet)
            ' The adapter first buffers the full result in the DataTable. The reader then walks
            ' those in-memory rows, so no live database reader stays open while the structures are
            ' built.
            Dim drMyReader As IDataReader = DataSet.CreateDataReader
            While drMyReader.Read()
                TariffaDoganale.Add(drMyReader("CODICE"), RiempiStrutturaTariffaDoganale(drMyReader))
            End While
            drMyReader.Close()
            Return TariffaDoganale
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated company connection, returns the comma-separated code list and closes the
    ''' connection. On error it logs and returns an empty string, which is the same value returned
    ''' when no code matches.
    ''' </summary>
    Public Function RecuperaCodiciTariffeDoganali(CBAM As TelnoVan.TelnoVan.BooleanFilter) As String
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim TariffaDoganali As String = RecuperaCodiciTariffeDoganali(Conn, CBAM)
            Conn.Close()
            Return TariffaDoganali
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return ""
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the code list query on the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaCodiciTariffeDoganali(ByRef DBData As Odbc.OdbcConnection, CBAM As TelnoVan.TelnoVan.BooleanFilter) As String
        Try
            Return RecuperaCodiciTariffeDoganali(DBData, Nothing, CBAM)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Concatenates the CODICE of every matching tariff row into one comma-separated string. For
    ''' example, rows 0101 and 0202 give "0101,0202,", and the final trim removes the trailing comma
    ''' to leave "0101,0202". No rows give an empty string.
    ''' </summary>
    Public Function RecuperaCodiciTariffeDoganali(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CBAM As TelnoVan.TelnoVan.BooleanFilter) As String
        Try
            Dim Query As String = ""
            Dim Where As String = "SELECT * FROM an_tarifdogana WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            ' A filter value of -1 means no CBAM restriction. Any other value is appended to the
            ' query as an equality test on the CBAM column.
            If CInt(CBAM) <> -1 Then
                Where &= " AND CBAM=" & CBAM
            End If

            Dim cmdMyCommand As Odbc.OdbcCommand
            If Not DBDataTran Is Nothing Then
                cmdMyCommand = New Odbc.OdbcCommand(Where, DBData, DBDataTran)
            Else
                cmdMyCommand = New Odbc.OdbcCommand(Where, DBData)
            End If
            Dim MyDataAdapter As New Odbc.OdbcDataAdapter(cmdMyCommand)
            Dim DataSet As New DataTable
            MyDataAdapter.Fill(DataSet)
            Dim TariffeDoganali As IDataReader = DataSet.CreateDataReader
            While TariffeDoganali.Read
                Query &= TariffeDoganali("CODICE") & ","
            End While
            TariffeDoganali.Close()
            If Query.Trim.EndsWith(",") Then Query = Query.Trim.TrimEnd(",")
            Return Query
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Resolves a product's tariff code by falling from the most specific source to the most
    ''' general: the product reference for this holder and invoice date, then the product record,
    ''' then its subgroup, group, family and merchandise class tables. The first non-empty value
    ''' wins. An empty product code, or one PrelevaProdotto does not find, yields an empty string.
    ''' An exception yields the text "Er_CalcolaTariffaDoganale", which callers must tell apart from
    ''' a real code.
    ''' </summary>
    Public Function CalcolaTariffaDoganale(ByRef DBData As Odbc.OdbcConnection, Prodotto As String, DataFattura As Integer, Intestatario As String) As String
        Try
            Dim funzioniProd As New FunzioniProdotti(Login)

            Dim Tariffa As String = ""

            If Not Prodotto = "" Then

                Dim Riferimento As FunzioniProdotti.ReferenzaProdotto = funzioniProd.RecuperaReferenza(DBData, Prodotto, Intestatario, DataFattura)
                ' A reference counts only when its Chiave is positive and it carries a tariff;
                ' otherwise the lookup continues on the product itself.
                If Riferimento.Chiave > 0 AndAlso Not Riferimento.TariffaDoganale = "" Then
                    Tariffa = Riferimento.TariffaDoganale

                    Return Tariffa
                End If

                If Tariffa = "" Then
                    Dim oProdotto As FunzioniProdotti.Prodotto = funzioniProd.PrelevaProdotto(DBData, Prodotto, False, False)
                    ' A product returned without a code was not found, so there is nothing to
                    ' inherit from.
                    If oProdotto.Codice = "" Then Return ""

                    Tariffa = oProdotto.TariffaDoganale
                    If Tariffa = "" AndAlso Not oProdotto.SottoGruppo = "" Then
                        ' Each fallback reads the TARIFFADOGANALE column of the row whose CODICE
                        ' matches. Appending an empty string turns a Nothing result into text
                        ' before trimming, so such a result leaves Tariffa empty and the next
                        ' level is tried.
                        Tariffa = (Utility.GetCodeValue(DBData, "an_prod_stgr", oProdotto.SottoGruppo, "CODICE", "TARIFFADOGANALE", True, Nothing, "", -1) & "").ToString.Trim
                    End If
                    If Tariffa = "" AndAlso Not oProdotto.Gruppo = "" Then
                        Tariffa = (Utility.GetCodeValue(DBData, "an_prod_grup", oProdotto.Gruppo, "CODICE", "TARIFFADOGANALE", True, Nothing, "", -1) & "").ToString.Trim
                    End If
                    If Tariffa = "" AndAlso Not oProdotto.Famiglia = "" Then
                        Tariffa = (Utility.GetCodeValue(DBData, "an_prod_fam", oProdotto.Famiglia, "CODICE", "TARIFFADOGANALE", True, Nothing, "", -1) & "").ToString.Trim
                    End If
                    If Tariffa = "" AndAlso Not oProdotto.ClasseMerceologica = "" Then
                        Tariffa = (Utility.GetCodeValue(DBData, "an_prod_clsme", oProdotto.ClasseMerceologica, "CODICE", "TARIFFADOGANALE", True, Nothing, "", -1) & "").ToString.Trim
                    End If
                End If
            End If
            Return Tariffa
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return "Er_CalcolaTariffaDoganale"
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection for the lookup by product code. The Finally block closes it
    ''' whether the inner call succeeds, fails or throws.
    ''' </summary>
    Public Function RecuperaMadeInOriPrefEU(CodiceProdotto As String, ByRef MadeIn As String, ByRef OriPrefEu As FunzioniProdotti.OriginePreferenziale) As Boolean
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Return RecuperaMadeInOriPrefEU(Conn, CodiceProdotto, MadeIn, OriPrefEu)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the product by trimmed code. An unknown product is turned into an exception, so the
    ''' caller gets False with both outputs untouched.
    ''' </summary>
    Public Function RecuperaMadeInOriPrefEU(ByRef DBdata As Odbc.OdbcConnection, CodiceProdotto As String, ByRef MadeIn As String, ByRef OriPrefEu As FunzioniProdotti.OriginePreferenziale) As Boolean
        Try
            Dim funzioniProd As New FunzioniProdotti(Login)
            Dim Prod As FunzioniProdotti.Prodotto = funzioniProd.PrelevaProdotto(DBdata, CodiceProdotto.Trim, False, False)
            If Prod.Codice.Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto.Trim)
            End If
            Return RecuperaMadeInOriPrefEU(DBdata, Prod, MadeIn, OriPrefEu)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills MadeIn and OriPrefEu by inheritance: the product's own value first, then its family's,
    ''' then its merchandise class's. When none of the three is set, the ByRef argument keeps
    ''' whatever the caller passed in, so callers should initialise it. A family or class code on
    ''' the product that cannot be loaded returns False before either output is written.
    ''' </summary>
    Public Function RecuperaMadeInOriPrefEU(ByRef DBdata As Odbc.OdbcConnection, objProdotto As FunzioniProdotti.Prodotto, ByRef MadeIn As String, ByRef OriPrefEu As FunzioniProdotti.OriginePreferenziale) As Boolean
        Try
            Dim funzioniProd As New FunzioniProdotti(Login)

            Dim fam As New FunzioniProdotti.Famiglia
            Dim cl As New FunzioniProdotti.ClasseMerceologica
            ' Family and class start as new instances so that the fallbacks below can read them
            ' even when the product has no family or class code.
            If Not objProdotto.Famiglia.Trim = "" Then
                fam = funzioniProd.RecuperaFamiglia(DBdata, objProdotto.Famiglia.Trim)
                If Not fam.Codice.Trim = "" Then
                Else
                    Throw New Exception("er_RecuperaFamiglia_" & objProdotto.Famiglia.Trim)
                End If
            End If
            If Not objProdotto.ClasseMerceologica.Trim = "" Then
                cl = funzioniProd.RecuperaClasseMerceologica(DBdata, objProdotto.ClasseMerceologica.Trim)
                If Not cl.Codice.Trim = "" Then
                Else
                    Throw New Exception("er_RecuperaClasseMerceologica" & objProdotto.ClasseMerceologica.Trim)
                End If
            End If


            If Not objProdotto.OrigineMerce.Trim = "" Then
                MadeIn = objProdotto.OrigineMerce.Trim
            ElseIf Not If(fam.MadeIn, "").Trim = "" Then
                MadeIn = If(fam.MadeIn, "").Trim
            ElseIf Not If(cl.MadeIn, "").Trim = "" Then
                MadeIn = If(cl.MadeIn, "").Trim
            End If

            ' NonImpostato marks an origin that is not set, so it is skipped the same way an empty
            ' MadeIn string is.
            If Not objProdotto.OriPrefEU = FunzioniProdotti.OriginePreferenziale.NonImpostato Then
                OriPrefEu = CStr(objProdotto.OriPrefEU).Trim
            ElseIf Not fam.OriPrefEU = FunzioniProdotti.OriginePreferenziale.NonImpostato Then
                OriPrefEu = CStr(fam.OriPrefEU).Trim
            ElseIf Not cl.OriPrefEU = FunzioniProdotti.OriginePreferenziale.NonImpostato Then
                OriPrefEu = CStr(cl.OriPrefEU).Trim
            End If
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection and a transaction, runs the insert, and commits only when the inner
    ''' method reports success. The inner method swallows its own errors and returns False, so this
    ''' wrapper turns False into an exception and the Catch rolls the transaction back. True means
    ''' the row was committed.
    ''' </summary>
    Public Function InserisciTariffaDoganale(Codice As String, Descrizione As String, CodUMSuppl As String, ObbligoUMSuppl As Boolean, ObbligoPeso As Boolean, Dazio As Decimal, CBAM As Boolean) As Boolean
        Dim Conn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Tran = Conn.BeginTransaction
            If Not InserisciTariffaDoganale(Conn, Tran, Codice, Descrizione, CodUMSuppl, ObbligoUMSuppl, ObbligoPeso, Dazio, CBAM) Then
                Throw New Exception("er_InserisciTariffaDoganale_" & Codice)
            End If
            Tran.Commit()
            Conn.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' Rollback runs only when the transaction was started. If the connection failed to
            ' open, Tran is still Nothing.
            If Not Tran Is Nothing Then Tran.Rollback()
            Return False
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one customs tariff row for the current company inside the caller's transaction, with
    ''' STATO empty, INUSE 0 and the timestamp taken from the database clock. Text values pass
    ''' through Utility.ValidateString with the alphanumeric-plus-space rule and are written as
    ''' quoted literals. User and program are the only bound parameters.
    ''' </summary>
    Public Function InserisciTariffaDoganale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Codice As String, Descrizione As String, CodUMSuppl As String, ObbligoUMSuppl As Boolean, ObbligoPeso As Boolean, Dazio As Decimal, CBAM As Boolean) As Boolean
        Try
            Dim SQLQuery As String = ""

            SQLQuery += "INSERT INTO an_tarifdogana"
            SQLQuery += "(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, "
            SQLQuery += "CODICE, DESCRIZIONE, CODICEUMSUPP, OBBLIGOUMSUPP, OBBLIGOPESO, DAZIO,CBAM)"
            SQLQuery += "VALUES"
            SQLQuery += "(0,'','',CURRENT_TIMESTAMP,?,?,"
            SQLQuery += "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.ALFANUMERICO_SPACE) & "',''," ' DITTA, STATO,
            SQLQuery += "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.ALFANUMERICO_SPACE) & "'," 'CODICE
            SQLQuery += "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.ALFANUMERICO_SPACE) & "'," 'DESCRIZIONE
            SQLQuery += "'" & Utility.ValidateString(CodUMSuppl, TelnoVan.TelnoVan.MatchType.ALFANUMERICO_SPACE) & "'," 'CODICEUMSUPP
            SQLQuery += Utility.Convert_BooleanToInt(ObbligoUMSuppl) & ","
            SQLQuery += Utility.Convert_BooleanToInt(ObbligoPeso) & ","
            ' Rounds the duty to six decimals and swaps a decimal comma for a dot, so a culture
            ' that writes a decimal comma still produces a dot literal. For example, 1.23456789
            ' becomes "1,234568" and then "1.234568".
            SQLQuery += Math.Round(Dazio, 6).ToString().Replace(",", ".") & ","
            SQLQuery += Utility.Convert_BooleanToInt(CBAM)
            SQLQuery += ")"

            Dim cmdmycommand As New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' ODBC ignores these names and binds by position, so the two AddWithValue calls must
            ' stay in the order of the two ? marks for PWUTENTE and PWPROGRAMMA in the VALUES
            ' list.
            cmdmycommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmdmycommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Any result other than exactly one affected row is treated as failure and reported as
            ' False.
            If cmdmycommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciTariffaDoganaleDati")
            End If

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " DescStato "

    ''' <summary>
    ''' Replaces the multilingual descriptions of a ticket status inside one transaction, so the
    ''' delete and the re-insert are committed or rolled back together.
    ''' </summary>
    Public Function ModificaDescStatoTicket(Codice As String, ArrayDescrizioniInLingua As ArrayList, UsaDitta As Boolean) As Boolean
        Dim Conn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Tran = Conn.BeginTransaction
            If Not ModificaDescStatoTicket(Conn, Tran, Codice, ArrayDescrizioniInLingua, UsaDitta) Then
                Throw New Exception("er_ModificaDescStatoTicket_" & Codice)
            End If
            Tran.Commit()
            Conn.Close()
            Return True
        Catch Err As Exception
            If Not Tran Is Nothing Then Tran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the stored translations for the code in an_ticket_stati_desc through EliminaValore,
    ''' then inserts the supplied list. The delete result is not checked. Only a failed insert makes
    ''' the method return False, which lets the caller's transaction roll back the delete as well.
    ''' </summary>
    Public Function ModificaDescStatoTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, Codice As String, ArrayDescrizioniInLingua As ArrayList, UsaDitta As Boolean) As Boolean
        Try
            Dim Traduzione As New FunzioniLingue(Login)
            Traduzione.EliminaValore(DBdata, DBTran, "an_ticket_stati_desc", Codice, UsaDitta)
            If Not Traduzione.InserisciValori(DBdata, DBTran, "an_ticket_stati_desc", ArrayDescrizioniInLingua, UsaDitta) Then
                Throw New Exception("er_InserisciValori")
            End If
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " NaturaIva "
    ''' <summary>
    ''' Copies CODICE, DESCRIZIONE and RIFAMMINIS from the row the enumerator currently points at,
    ''' so the caller must have called MoveNext first. A read or conversion failure is logged and
    ''' yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaNaturaIva(enumData As IEnumerator) As NaturaIva
        Try
            'Inizio a mettere i valori nella struttura
            Dim strutturaRitorno As New NaturaIva
            With strutturaRitorno
                .Codice = enumData.Current("CODICE")
                .Descrizione = enumData.Current("DESCRIZIONE")
                .RifAmminis = enumData.Current("RIFAMMINIS")
            End With
            'Ritorno la struttura
            Return strutturaRitorno
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for a single VAT nature lookup and closes it in Finally even
    ''' when the lookup throws.
    ''' </summary>
    Public Function RecuperaNaturaIva(Codice As String) As NaturaIva
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            Dim objNatura As NaturaIva = RecuperaNaturaIva(Conn, Codice)

            Conn.Close()

            'Ritorno la struttura
            Return objNatura

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's connection with no transaction; the caller keeps ownership of the
    ''' connection.
    ''' </summary>
    Public Function RecuperaNaturaIva(ByRef DBData As Odbc.OdbcConnection, Codice As String) As NaturaIva
        Try
            Return RecuperaNaturaIva(DBData, Nothing, Codice)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the VAT nature row for the code, limited to shared or current-company rows with an
    ''' empty STATO. The code is inlined after ValidateString, while the company is the only
    ''' positional parameter. The loop keeps overwriting the result, so if several rows match, the
    ''' last one returned wins. If none match, the method returns the empty NaturaIva created before
    ''' the loop rather than Nothing.
    ''' </summary>
    Public Function RecuperaNaturaIva(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As NaturaIva
        Try
            Dim Query As String = "SELECT * FROM an_natura " + _
                "WHERE " + _
                "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND " + _
                "(STATO IS NULL OR STATO = '') AND " + _
                "CODICE = '" + Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.ALFANUMERICO_SPACE) + "'"

            Dim cmdMyCommand As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                cmdMyCommand = New Odbc.OdbcCommand(Query, DBData)
            Else
                cmdMyCommand = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmdMyCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim MyDataAdapter As New Odbc.OdbcDataAdapter(cmdMyCommand)
            Dim DataSet As New DataTable
            MyDataAdapter.Fill(DataSet)

            Dim enumData As IEnumerator = DataSet.Rows.GetEnumerator

            'Instanzio una struttura
            Dim strutturaRitorno As New NaturaIva

            'Scorro il record restituito
            While enumData.MoveNext

                'Costruisco la stuttura di ritorno
                strutturaRitorno = RiempiStrutturaNaturaIva(enumData)
            End While

            'Ritorno il risultato
            Return strutturaRitorno
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection to build the full VAT nature table and releases it in Finally.
    ''' </summary>
    Public Function RecuperaHashNaturaIva() As Hashtable
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            Dim hash As Hashtable = RecuperaHashNaturaIva(Conn)

            Conn.Close()

            'Ritorno la struttura
            Return hash

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's connection with no transaction; the caller keeps ownership of the
    ''' connection.
    ''' </summary>
    Public Function RecuperaHashNaturaIva(ByRef DBData As Odbc.OdbcConnection) As Hashtable
        Try
            Return RecuperaHashNaturaIva(DBData, Nothing)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a Hashtable of every visible VAT nature keyed by CODICE. A CODICE present both as a
    ''' shared row and as a company row makes Add throw, and the method then returns Nothing instead
    ''' of a partial table.
    ''' </summary>
    Public Function RecuperaHashNaturaIva(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Hashtable
        Try
            Dim Query As String = "SELECT * FROM an_natura " + _
                "WHERE " + _
                "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND " + _
                "(STATO IS NULL OR STATO = '')"

            Dim cmdMyCommand As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                cmdMyCommand = New Odbc.OdbcCommand(Query, DBData)
            Else
                cmdMyCommand = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmdMyCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim MyDataAdapter As New Odbc.OdbcDataAdapter(cmdMyCommand)
            Dim DataSet As New DataTable
            MyDataAdapter.Fill(DataSet)

            Dim enumData As IEnumerator = DataSet.Rows.GetEnumerator

            'Instanzio una Hashtable   
            Dim table As New Hashtable

            'Scorro il record restituito
            While enumData.MoveNext

                'Costruisco la stuttura di ritorno
                Dim strutturaRitorno As NaturaIva = RiempiStrutturaNaturaIva(enumData)

                table.Add(enumData.Current("CODICE"), strutturaRitorno)

            End While

            'Ritorno il risultato
            Return table
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Motivazione "
    ''' <summary>
    ''' Copies CODICE and DESCRIZIONE from the enumerator's current row into a new Motivazione. A
    ''' failure is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaMotivazione(RigheDati As IEnumerator) As Motivazione

        Try

            Dim risultato As New Motivazione

            With risultato
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
            End With

            'Ritorno la struttura
            Return risultato

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' With a transaction, the lookup runs on that transaction's connection. Otherwise it opens
    ''' and closes its own company connection for this single lookup.
    ''' </summary>
    Public Function RecuperaMotivazione(ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As Motivazione
        Dim Conn As New Odbc.OdbcConnection
        Try
            ' With a transaction, the work runs on that transaction's connection and this method
            ' leaves it open. The Finally closes only the local Conn, which was never opened on
            ' this path.
            If Not DBDataTran Is Nothing Then Return RecuperaMotivazione(DBDataTran.Connection, DBDataTran, Codice)
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            'Recupero della anagrafica
            Dim Tipo As Motivazione = RecuperaMotivazione(Conn, Codice)

            Conn.Close()

            'Ritorno la struttura
            Return Tipo

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the reason on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaMotivazione(ByRef DBData As Odbc.OdbcConnection, Codice As String) As Motivazione
        Try
            Return RecuperaMotivazione(DBData, Nothing, Codice)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
