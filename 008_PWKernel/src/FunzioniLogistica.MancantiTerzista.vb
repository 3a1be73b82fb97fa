' Reads, totals, inserts, updates and clears rows of the dt_manter table, and queues a spreadsheet
' export job. Most operations come in up to three overloads. The first opens its own connection
' from Login.DBAziendaString, plus its own transaction for writes, which it commits or rolls back.
' The second takes an open connection and passes a Nothing transaction. The third does the work on
' the caller's connection and transaction. Most queries filter on Login.Azienda and store enum
' values as one-letter codes. Errors are logged with Utility.LogRecord and reported as Nothing,
' False, -1 or untouched ByRef outputs, never rethrown.
Partial Public Class FunzioniLogistica
#Region "Mancanti Terzisti"
    ''' <summary>
    ''' Returns one RiempiStrutturaMancanteTerzista result for each current-company row with
    ''' TIPOORDINEIMPEGNO 'T' that matches both the order row key and the order key. No match gives
    ''' an empty list, while any error is logged and gives Nothing, so callers must tell the two
    ''' apart.
    ''' </summary>
    Public Function RecuperaListaMancantiTerOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim _sql As String = "SELECT * FROM dt_manter WHERE DITTA='" & Login.Azienda & "'"
            _sql &= " AND TIPOORDINEIMPEGNO='T'"
            _sql &= " AND CHIAVERIGAORDINEIMPEGNO=" & ChiaveRigaOrdine
            _sql &= " AND CHIAVEORDINEIMPEGNO=" & ChiaveOrdine
            Dim Cmd As Odbc.OdbcCommand
            ' The command joins the caller's transaction when there is one, so it runs inside it.
            ' With a Nothing transaction it runs on the bare connection.
            If Not DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(_sql, DBdata, DBdataTran)
            Else
                Cmd = New Odbc.OdbcCommand(_sql, DBdata)
            End If
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Dim RigheDati As IEnumerator(Of DataRow) = Dt.Rows.GetEnumerator()
            Dim ListaMancantiTerOrdine As New ArrayList
            ' RiempiStrutturaMancanteTerzista reads the enumerator's current row, so MoveNext must
            ' succeed before each call.
            While RigheDati.MoveNext
                ListaMancantiTerOrdine.Add(RiempiStrutturaMancanteTerzista(RigheDati))
            End While
            Return ListaMancantiTerOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates with a Nothing transaction, and closes the connection
    ''' on every path. Errors are logged and give Nothing.
    ''' </summary>
    Public Function RecuperaMancanteTerComponenteOrdine(ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveComponente As Integer, ByVal TipoComponente As TipoComponenteImpegno, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As MancanteTer
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Mancante As MancanteTer = RecuperaMancanteTerComponenteOrdine(DBdata, Nothing, TipoOrdine, ChiaveComponente, TipoComponente, ChiaveRigaOrdine, ChiaveOrdine)
            ' This closes the connection on success. The Finally check only closes it again when
            ' an exception left it open.
            DBdata.Close()
            Return Mancante
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers holding an open connection but no transaction. The lookup runs outside any
    ''' transaction.
    ''' </summary>
    Public Function RecuperaMancanteTerComponenteOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveComponente As Integer, ByVal TipoComponente As TipoComponenteImpegno, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As MancanteTer
        Try
            Dim t As Odbc.OdbcTransaction = Nothing
            Return RecuperaMancanteTerComponenteOrdine(DBdata, t, TipoOrdine, ChiaveComponente, TipoComponente, ChiaveRigaOrdine, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core single-component lookup. It filters by company, order-type letter, order row key, order
    ''' key, component-type letter and component key. An enum value not listed in a Select Case adds
    ''' no condition, so that column is then not filtered at all.
    ''' </summary>
    Public Function RecuperaMancanteTerComponenteOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveComponente As Integer, ByVal TipoComponente As TipoComponenteImpegno, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As MancanteTer
        Try
            Dim _sql As String = "SELECT * FROM dt_manter WHERE DITTA='" & Login.Azienda & "'"
            ' Order types are stored as ProduzioneEsterna 'P', Trasferimento 'T', Acquisto 'A' and
            ' OrdineVendita 'V'. These are the same letters InserisciMancanteTerzista writes.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.ProduzioneEsterna
                    _sql &= " AND TIPOORDINEIMPEGNO='P'"
                Case TelnoVan.TelnoVan.TipoOrdine.Trasferimento
                    _sql &= " AND TIPOORDINEIMPEGNO='T'"
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    _sql &= " AND TIPOORDINEIMPEGNO='A'"
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineVendita
                    _sql &= " AND TIPOORDINEIMPEGNO='V'"
            End Select
            _sql &= " AND CHIAVERIGAORDINEIMPEGNO=" & ChiaveRigaOrdine
            _sql &= " AND CHIAVEORDINEIMPEGNO=" & ChiaveOrdine
            ' Component types are stored as Distinta 'I' and Imballo 'M', matching the letters
            ' used on insert.
            Select Case TipoComponente
                Case FunzioniLogistica.TipoComponenteImpegno.Distinta
                    _sql &= " AND TIPOIMPEGNO='I'"
                Case FunzioniLogistica.TipoComponenteImpegno.Imballo
                    _sql &= " AND TIPOIMPEGNO='M'"
            End Select
            _sql &= " AND CHIAVEIMPEGNO=" & ChiaveComponente

            Dim Cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(_sql, DBdata, DBdataTran)
            Else
                Cmd = New Odbc.OdbcCommand(_sql, DBdata)
            End If
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Dim RigheDati As IEnumerator(Of DataRow) = Dt.Rows.GetEnumerator()
            Dim Mancante As New MancanteTer
            ' If several rows match, each one overwrites Mancante, so the last row returned wins.
            ' With no match, the freshly created empty MancanteTer is returned rather than
            ' Nothing; Nothing signals an error.
            While RigheDati.MoveNext
                Mancante = RiempiStrutturaMancanteTerzista(RigheDati)
            End While
            Return Mancante
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and fills AnnoMin and AnnoMax through the transaction-taking
    ''' overload. On error both keep whatever values the caller passed in.
    ''' </summary>
    Public Sub RecuperaMinMaxAnnoManTer(ByRef AnnoMin As Integer, ByRef AnnoMax As Integer)
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaMinMaxAnnoManTer(DBdata, Nothing, AnnoMin, AnnoMax)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same lookup on the caller's open connection, without a transaction.
    ''' </summary>
    Public Sub RecuperaMinMaxAnnoManTer(ByRef DBdata As Odbc.OdbcConnection, ByRef AnnoMin As Integer, ByRef AnnoMax As Integer)
        Try
            Dim t As Odbc.OdbcTransaction = Nothing
            RecuperaMinMaxAnnoManTer(DBdata, t, AnnoMin, AnnoMax)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the lowest and highest ANNO among open rows of type 'T', meaning rows with STATO null
    ''' or empty. The rows must belong to the current company or have no company at all. Aggregates
    ''' without GROUP BY always return one row, and COALESCE turns an empty match into 0. For
    ''' example, with no open rows both outputs become 0.
    ''' </summary>
    Public Sub RecuperaMinMaxAnnoManTer(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef AnnoMin As Integer, ByRef AnnoMax As Integer)
        Try
            Dim _Sql As String = "SELECT COALESCE(MIN(ANNO), 0) AS MINANNO, COALESCE(MAX(ANNO), 0) AS MAXANNO " & _
                                 " FROM dt_manter"
            _Sql &= " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            _Sql &= " AND TIPOORDINEIMPEGNO='T'"
            ' The transaction is passed straight through, whether it is Nothing or not.
            Dim Cmd As New Odbc.OdbcCommand(_Sql, DBdata, DBdataTran)
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Dim RigheDati As IEnumerator(Of DataRow) = Dt.Rows.GetEnumerator()
            While RigheDati.MoveNext
                AnnoMin = RigheDati.Current("MINANNO")
                AnnoMax = RigheDati.Current("MAXANNO")
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Opens its own connection, then delegates with a Nothing transaction. On error
    ''' QtaOrdineMancante and QtaManConORd keep the caller's values.
    ''' </summary>
    Public Sub CalcolaTotQuantitaMancanteTerProdotto(ByVal CodiceProdotto As String, ByRef QtaOrdineMancante As Decimal, ByRef QtaManConORd As Decimal, ByVal FiltraMagazzinoImpegno As String, ByVal FiltraAnno As Integer, ByVal FiltraSettimana As Integer)
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            CalcolaTotQuantitaMancanteTerProdotto(DBdata, Nothing, CodiceProdotto, QtaOrdineMancante, QtaManConORd, FiltraMagazzinoImpegno, FiltraAnno, FiltraSettimana)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the totals on the caller's open connection, without a transaction.
    ''' </summary>
    Public Sub CalcolaTotQuantitaMancanteTerProdotto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByRef QtaOrdineMancante As Decimal, ByRef QtaManConORd As Decimal, ByVal FiltraMagazzinoImpegno As String, ByVal FiltraAnno As Integer, ByVal FiltraSettimana As Integer)
        Try
            Dim t As Odbc.OdbcTransaction = Nothing
            CalcolaTotQuantitaMancanteTerProdotto(DBdata, t, CodiceProdotto, QtaOrdineMancante, QtaManConORd, FiltraMagazzinoImpegno, FiltraAnno, FiltraSettimana)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sums QUANTITAMANCANTESUORDINE and QTAMANCONORD for one product of the current company,
    ''' across every order type. A blank warehouse, a year of 0 or a week of 0 means that filter is
    ''' skipped. For example, FiltraAnno 0 with FiltraSettimana 12 totals week 12 across all years.
    ''' </summary>
    Public Sub CalcolaTotQuantitaMancanteTerProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByRef QtaOrdineMancante As Decimal, ByRef QtaManConORd As Decimal, ByVal FiltraMagazzinoImpegno As String, ByVal FiltraAnno As Integer, ByVal FiltraSettimana As Integer)
        Try
            Dim _Sql As String = "SELECT COALESCE(SUM(QUANTITAMANCANTESUORDINE), 0) AS QUANTITAMANCANTE, COALESCE(SUM(QTAMANCONORD), 0) AS QTAMANCONORD FROM dt_manter"
            _Sql &= " WHERE DITTA='" & Login.Azienda & "'"
            ' Product code and warehouse go through ODBC '?' placeholders, which bind by position,
            ' not by parameter name.
            _Sql &= " AND CODICEPRODOTTO=?"
            If If(FiltraMagazzinoImpegno, "").Trim <> "" Then
                _Sql &= " AND MAGAZZINOIMPEGNO=?"
            End If
            If FiltraAnno <> 0 Then
                _Sql &= " AND ANNO=" & FiltraAnno
            End If
            If FiltraSettimana <> 0 Then
                _Sql &= " AND SETTIMANA=" & FiltraSettimana
            End If

            Dim Cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(_Sql, DBdata, DBdataTran)
            Else
                Cmd = New Odbc.OdbcCommand(_Sql, DBdata)
            End If
            ' Parameters are added in placeholder order: product first, then warehouse. The
            ' warehouse parameter is added only under the same condition that added its
            ' placeholder, so the two checks must stay identical. A Nothing product code is sent
            ' as an empty string.
            Cmd.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))
            If If(FiltraMagazzinoImpegno, "").Trim <> "" Then
                Cmd.Parameters.AddWithValue("MAGAZZINOIMPEGNO", FiltraMagazzinoImpegno)
            End If
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            Dim RigheDati As IEnumerator(Of DataRow) = Dt.Rows.GetEnumerator()
            ' The aggregate always yields exactly one row, so both outputs are set, to 0 when
            ' nothing matches.
            While RigheDati.MoveNext
                QtaOrdineMancante = RigheDati.Current("QUANTITAMANCANTE")
                QtaManConORd = RigheDati.Current("QTAMANCONORD")
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the core insert inside its own transaction. A result of 0 or less is turned into an
    ''' exception, which logs under "CalcoloMancanti", rolls back and returns False. True is
    ''' returned only after commit, and the new key is not passed back.
    ''' </summary>
    Public Function InserisciMancanteTerzista(ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String, ByVal LineaImpegno As String, ByVal ChiaveImpegno As Integer, ByVal TipoImpegno As TipoComponenteImpegno, ByVal ChiaveRigaOrdineImpegno As Integer, ByVal ChiaveOrdineImpegno As String, ByVal TipoOrdineImpegno As TelnoVan.TelnoVan.TipoOrdine, ByVal NumeroOrdineImpegno As String, ByVal DataOrdineImpegno As Integer, ByVal MagazzinoImpegno As String, ByVal TipoApprovvigionamento As FunzioniProdotti.TipologiaApprovigionamentoProdotto, ByVal LineaApprovvigionamento As String, ByVal UM As String, ByVal GiacenzaMagImpegno As Decimal, ByVal QuantitaImpegnataOrdine As Decimal, ByVal QuantitaMancanteSuOrdine As Decimal, ByVal QuantitaMancanteSettimana As Decimal, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal DataImpegno As Integer, ByVal Priorita As FunzioniAnagrafiche.Priorita, ByVal CodArtFabb As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction covers both the INSERT and the MAX(CHIAVE) read-back in the core
            ' overload.
            Tran = DBdata.BeginTransaction()
            Dim Ret As Integer = InserisciMancanteTerzista(DBdata, Tran, CodiceProdotto, DescrizioneProdotto, LineaImpegno, _
                                             ChiaveImpegno, TipoImpegno, ChiaveRigaOrdineImpegno, ChiaveOrdineImpegno, TipoOrdineImpegno, _
                                             NumeroOrdineImpegno, DataOrdineImpegno, MagazzinoImpegno, TipoApprovvigionamento, LineaApprovvigionamento, _
                                             UM, GiacenzaMagImpegno, QuantitaImpegnataOrdine, QuantitaMancanteSuOrdine, QuantitaMancanteSettimana, _
                                             Anno, Settimana, DataImpegno, Priorita, CodArtFabb)
            If Ret <= 0 Then
                Throw New Exception("er_InserisciMancanteTerzista")
            End If
            Tran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "CalcoloMancanti")
            If Not Tran Is Nothing Then
                Tran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one dt_manter row and returns its CHIAVE, or -1 after logging any error. Audit
    ''' columns are filled from Login: session ID, user, application tab and company. INUSE is 0,
    ''' PRGINUSE and STATO are empty, and PWDATA is the current timestamp. QTAINORDTER, QTAMANCONORD
    ''' and QTAMANSETCONORD start at 0 and are later set by ModificaMancanteTerzistaConOrd. Text
    ''' values pass through Utility.ValidateString before being quoted, and only ChiaveOrdineImpegno
    ''' is bound as a parameter.
    ''' </summary>
    Public Function InserisciMancanteTerzista(ByRef DBdata As Odbc.OdbcConnection, _
                                              ByRef DBdataTran As Odbc.OdbcTransaction, _
                                              ByVal CodiceProdotto As String, _
                                              ByVal DescrizioneProdotto As String, _
                                              ByVal LineaImpegno As String, _
                                              ByVal ChiaveImpegno As Integer, _
                                              ByVal TipoImpegno As TipoComponenteImpegno, _
                                              ByVal ChiaveRigaOrdineImpegno As Integer, _
                                              ByVal ChiaveOrdineImpegno As String, _
                                              ByVal TipoOrdineImpegno As TelnoVan.TelnoVan.TipoOrdine, _
                                              ByVal NumeroOrdineImpegno As String, _
                                              ByVal DataOrdineImpegno As Integer, _
                                              ByVal MagazzinoImpegno As String, _
                                              ByVal TipoApprovvigionamento As FunzioniProdotti.TipologiaApprovigionamentoProdotto, _
                                              ByVal LineaApprovvigionamento As String, _
                                              ByVal UM As String, _
                                              ByVal GiacenzaMagImpegno As Decimal, _
                                              ByVal QuantitaImpegnataOrdine As Decimal, _
                                              ByVal QuantitaMancanteSuOrdine As Decimal, _
                                              ByVal QuantitaMancanteSettimana As Decimal, _
                                              ByVal Anno As Integer, _
                                              ByVal Settimana As Integer, _
                                              ByVal DataImpegno As Integer, _
                                              ByVal Priorita As FunzioniAnagrafiche.Priorita, _
                                              ByVal CodArtFabb As String) As Integer

        Try
            Dim _Sql As String = "INSERT INTO dt_manter (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            _Sql &= "CODICEPRODOTTO,DESCRIZIONEPRODOTTO,LINEAIMPEGNO,CHIAVEIMPEGNO,TIPOIMPEGNO,CHIAVERIGAORDINEIMPEGNO,CHIAVEORDINEIMPEGNO,"
            _Sql &= "TIPOORDINEIMPEGNO,NUMEROORDINEIMPEGNO,DATAORDINEIMPEGNO,MAGAZZINOIMPEGNO,TIPOLINEAAPPROVVIGIONAMENTO,LINEAAPPROVVIGIONAMENTO,"
            _Sql &= "UM,GIACENZAMAGIMPEGNO,QUANTITAIMPEGNATAORDINE,QUANTITAMANCANTESUORDINE,QUANTITAMANCANTESETTIMANA,ANNO,SETTIMANA,DATAIMPEGNO,PRIORITA,"
            _Sql &= "QTAINORDTER,QTAMANCONORD,QTAMANSETCONORD,CODARTFABB)"
            _Sql &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The key is computed inside the INSERT as one more than the highest CHIAVE in the
            ' whole table, across all companies, or 1 when the table is empty. For example, a
            ' current maximum of 41 gives 42.
            _Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_manter AS NEWK),"
            _Sql &= "'" & Utility.ValidateString(CodiceProdotto) & "',"
            _Sql &= "'" & Utility.ValidateString(DescrizioneProdotto) & "',"
            _Sql &= "'" & Utility.ValidateString(LineaImpegno) & "',"
            _Sql &= ChiaveImpegno & ","
            ' Each Select Case appends a letter and a comma only for the listed enum values. Any
            ' other value leaves the VALUES list one item short, so the insert fails and -1 is
            ' returned.
            Select Case TipoImpegno
                Case FunzioniLogistica.TipoComponenteImpegno.Distinta
                    _Sql &= "'I',"
                Case FunzioniLogistica.TipoComponenteImpegno.Imballo
                    _Sql &= "'M',"
            End Select
            _Sql &= ChiaveRigaOrdineImpegno & ","
            ' Placeholder for the string key CHIAVEORDINEIMPEGNO. It is filled by the single
            ' parameter added after the statement is built.
            _Sql &= "?,"
            Select Case TipoOrdineImpegno
                Case TelnoVan.TelnoVan.TipoOrdine.ProduzioneEsterna
                    _Sql &= "'P',"
                Case TelnoVan.TelnoVan.TipoOrdine.Trasferimento
                    _Sql &= "'T',"
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    _Sql &= "'A',"
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineVendita
                    _Sql &= "'V',"
            End Select
            _Sql &= "'" & Utility.ValidateString(NumeroOrdineImpegno) & "',"
            _Sql &= DataOrdineImpegno & ","
            _Sql &= "'" & Utility.ValidateString(MagazzinoImpegno) & "',"
            ' Supply types are stored as Acquisto 'A', ProduzioneEsterna 'T' and ProduzioneInterna
            ' 'P'. These letters differ from the order-type letters above, where ProduzioneEsterna
            ' is 'P', so the two columns' codes cannot be compared directly.
            Select Case TipoApprovvigionamento
                Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto
                    _Sql &= "'A',"
                Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna
                    _Sql &= "'T',"
                Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna
                    _Sql &= "'P',"
            End Select
            _Sql &= "'" & Utility.ValidateString(LineaApprovvigionamento) & "',"
            _Sql &= "'" & Utility.ValidateString(UM) & "',"
            ' Each quantity is rounded to six decimals, and any comma decimal separator from the
            ' current culture is replaced with a dot so the SQL literal parses. For example,
            ' 1.23456789 prints as "1,234568" under a comma culture and is sent as 1.234568.
            _Sql &= Math.Round(GiacenzaMagImpegno, 6).ToString.Replace(",", ".") & ","
            _Sql &= Math.Round(QuantitaImpegnataOrdine, 6).ToString.Replace(",", ".") & ","
            _Sql &= Math.Round(QuantitaMancanteSuOrdine, 6).ToString.Replace(",", ".") & ","
            _Sql &= Math.Round(QuantitaMancanteSettimana, 6).ToString.Replace(",", ".") & ","
            _Sql &= Anno & ","
            _Sql &= Settimana & ","
            ' After the date and priority come the three zero-valued ordered-quantity columns,
            ' then the last value, CodArtFabb.
            _Sql &= DataImpegno & "," & Priorita & ",0,0,0,"
            _Sql &= "'" & Utility.ValidateString(CodArtFabb) & "')"
            Dim Cmd As New Odbc.OdbcCommand(_Sql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("CHIAVEORDINEIMPEGNO", If(ChiaveOrdineImpegno, ""))
            Dim Ris As Integer = Cmd.ExecuteNonQuery()
            ' Exactly one row must be inserted; any other count is raised as an error and gives
            ' -1.
            If Ris <> 1 Then
                Throw New Exception("er_InserisciMancanteOrdine_Dati")
            End If
            ' Reads back the highest CHIAVE stored under this session ID and treats it as the new
            ' row's key. A null result concatenates to an empty string, which keeps the default of
            ' 1.
            Dim ProgressivoInserimento As Integer = 1
            _Sql = "SELECT MAX(CHIAVE) FROM dt_manter WHERE USERINUSE='" & Login.SessionID & "'"
            Cmd = New Odbc.OdbcCommand(_Sql, DBdata, DBdataTran)
            Dim ProgressivoImpegno As String = Cmd.ExecuteScalar & ""
            If ProgressivoImpegno <> "" Then
                ProgressivoInserimento = Integer.Parse(ProgressivoImpegno)
            End If
            Return ProgressivoInserimento
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and transaction around the core update. It commits and returns True on
    ''' success; on failure it logs under "CalcoloMancanti", rolls back and returns False.
    ''' </summary>
    Public Function ModificaMancanteTerzistaConOrd(ByVal KMancante As Integer, ByVal QtaInOrdTer As Decimal, ByVal QuantitaMancanteSuOrdine As Decimal) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Tran = DBdata.BeginTransaction()
            If Not ModificaMancanteTerzistaConOrd(DBdata, Tran, KMancante, QtaInOrdTer, QuantitaMancanteSuOrdine) Then
                Throw New Exception("er_InserisciMancanteTerzista")
            End If
            Tran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "CalcoloMancanti")
            If Not Tran Is Nothing Then
                Tran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets QTAINORDTER and QTAMANCONORD on the row whose CHIAVE equals KMancante; QTAMANCONORD
    ''' takes the QuantitaMancanteSuOrdine argument. There is no company filter, since CHIAVE is
    ''' assigned table-wide on insert. Exactly one row must change: an unknown key updates 0 rows,
    ''' raises an exception naming the key, logs it and returns False.
    ''' </summary>
    Public Function ModificaMancanteTerzistaConOrd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KMancante As Integer, ByVal QtaInOrdTer As Decimal, ByVal QuantitaMancanteSuOrdine As Decimal) As Boolean
        Try
            Dim _Sql As String = "UPDATE dt_manter SET"
            ' Same rounding to six decimals and comma-to-dot conversion as on insert, so the
            ' literals parse in any culture.
            _Sql &= " QTAINORDTER=" & Math.Round(QtaInOrdTer, 6).ToString.Replace(",", ".") & ","
            _Sql &= " QTAMANCONORD=" & Math.Round(QuantitaMancanteSuOrdine, 6).ToString.Replace(",", ".")
            _Sql &= " WHERE CHIAVE=" & KMancante
            Dim Cmd As New Odbc.OdbcCommand(_Sql, DBdata, DBdataTran)
            Dim Ris As Integer = Cmd.ExecuteNonQuery()
            If Ris <> 1 Then
                Throw New Exception("er_ModificaMancanteTerzistaConOrd_" & KMancante)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row of dt_manter for all companies, with no filter. The affected count is
    ''' ignored, so an already empty table still returns True. It runs on the caller's transaction,
    ''' so the caller can roll back the delete. Errors are also written to the console.
    ''' </summary>
    Public Function SvuotaTabellaMancantiTer(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Boolean
        Try
            Dim _Sql As String = "DELETE FROM dt_manter"
            Dim Cmd As New Odbc.OdbcCommand(_Sql, DBdata, DBdataTran)
            Dim Ris As Integer = Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "CalcoloMancanti")
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues an export job instead of writing the spreadsheet itself. The base file name comes
    ''' from the vl_report_xls_desc value for code reportfattxls in the user's language, followed by
    ''' a timestamp to the second and ".xlsx". The full temporary path is encrypted with
    ''' Utility.CryptData and returned through IndirizzoFile even if the job launch fails. Returns
    ''' the job's progressive number, or -1.
    ''' </summary>
    Public Function GeneraReportFattibilitaXLS(ByVal FiltroLinea As String, ByVal FiltroSettimana As Integer, ByVal FiltroAnno As Integer, ByRef IndirizzoFile As String) As Integer
        Try
            Dim FunzionePW As New FunzioniPegasoWeb(Login)
            Dim FiltriTipofilecol As New System.Collections.Specialized.StringCollection
            FiltriTipofilecol.Add("LINGUA = '" & Login.Lingua & "'")
            Dim _NomeFileXLS As String = Utility.GetCodeValue(Login.DBString, "vl_report_xls_desc", "reportfattxls", "CODICE", "VALORE", False, FiltriTipofilecol, "")
            _NomeFileXLS = _NomeFileXLS & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            IndirizzoFile = Utility.CryptData(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.FileTemporaneoGeneric, "GENERIC", "", "", 0, "") & _NomeFileXLS)

            ' Job parameters are one string joined with '-', in the order line, week, year,
            ' encrypted path. For example, "L1", 12 and 0 give "L1-12-0-" followed by the path.
            Dim ParametriJob As String = FiltroLinea
            ParametriJob &= "-" & FiltroSettimana
            ParametriJob &= "-" & FiltroAnno
            ParametriJob &= "-" & IndirizzoFile

            Dim Progr As Integer = FunzionePW.LanciaJob(0, "ExportReportFattibilita", FunzioniPegasoWeb.jobsType.system, Login.Azienda, Login.Utente, DateTime.Now, Login.SessionID, ParametriJob, "", "", "", True, 0D, 0D)
            ' A negative result from LanciaJob counts as a failed launch and is turned into -1.
            If Progr < 0 Then
                Throw New Exception("er_LanciaJob")
            End If
            Return Progr
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region
#Region "DataRecord"
    ''' <summary>
    ''' Copies CODICE and DESCRIZIONE from the enumerator's current row, so the caller must already
    ''' have advanced it with MoveNext. A failed read or conversion is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaLineaCommerciale(ByVal RigheDati As IEnumerator(Of DataRow)) As LineaCommerciale
        Try
            Dim RowLineaCommerciale As New LineaCommerciale
            With RowLineaCommerciale
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
            End With
            Return RowLineaCommerciale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
