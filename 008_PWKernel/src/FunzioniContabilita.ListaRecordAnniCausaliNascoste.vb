' Queries the journal table dt_coge_lg over ODBC for four purposes: listing filtered journal rows,
' listing the years that have postings, checking whether filtered rows use causali configured as
' hidden, and calculating balances. Most public operations come in three overloads. One opens its
' own connection from Login.DBAziendaString, one uses an already-open connection, and one takes a
' connection plus an optional transaction and either does the work or receives the call. Every
' query admits only rows whose DITTA is null, empty or equal to Login.Azienda and whose STATO is
' null or empty. Placeholders are ODBC "?" markers bound by position, so each parameter must be
' added in the same order as its marker appears in the SQL; SegnapostiIn and ValoriSezioni keep
' that true for IN lists.
Imports System
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Opens a private connection, delegates to the transaction overload with no transaction, and
    ''' returns its list. On any failure it logs through Utility.LogRecord and returns Nothing, and
    ''' Finally closes the connection if an earlier step left it open.
    ''' </summary>
    Function RecuperaListaRecordDaInfo(TipoRiga As String, DataDa As Integer, DataA As Integer, CodRegIva As String,
                                       CausaleCont As String, ContoReg As String, SezioniRegistrazione As String, KRegTestata As Integer,
                                       Optional ColData As String = "DATAREGISTRAZIONE") As ArrayList
        ' Declared outside the Try so that Finally can still check its State when Open fails.
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = New ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            Lista = RecuperaListaRecordDaInfo(DBdata, DBdataTran, TipoRiga, DataDa, DataA, CodRegIva, CausaleCont, ContoReg, SezioniRegistrazione, KRegTestata, ColData)
            DBdata.Close()
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already-open connection and leaves it open; passing Nothing as the
    ''' transaction makes the command run outside any transaction.
    ''' </summary>
    Function RecuperaListaRecordDaInfo(ByRef DBdata As OdbcConnection, TipoRiga As String, DataDa As Integer, DataA As Integer, CodRegIva As String,
                                       CausaleCont As String, ContoReg As String, SezioniRegistrazione As String, KRegTestata As Integer,
                                       Optional ColData As String = "DATAREGISTRAZIONE") As ArrayList
        Try
            Return RecuperaListaRecordDaInfo(DBdata, Nothing, TipoRiga, DataDa, DataA, CodRegIva, CausaleCont, ContoReg, SezioniRegistrazione, KRegTestata, ColData)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends one condition per non-empty filter, runs the query and converts each row with
    ''' RiempiStrutturaRecordGiornale. Empty strings and zero numbers mean no filter, so with every
    ''' filter empty it returns all rows of the company with empty STATO and STATOREG. It returns an
    ''' empty list when nothing matches and Nothing after logging an exception.
    ''' </summary>
    Function RecuperaListaRecordDaInfo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, TipoRiga As String, DataDa As Integer, DataA As Integer,
                                       CodRegIva As String, CausaleCont As String, ContoReg As String, SezioniRegistrazione As String, KRegTestata As Integer,
                                       Optional ColData As String = "DATAREGISTRAZIONE") As ArrayList
        Try
            Dim ListaRecord As ArrayList = New ArrayList
            Dim ListaParametri As New List(Of OdbcParameter)

            Dim sSQL As String = "SELECT * FROM dt_coge_lg WHERE  "
            sSQL += " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Added first because the DITTA marker is the first "?" in the statement.
            ListaParametri.Add(New OdbcParameter("DITTA", Login.Azienda & ""))
            sSQL += " AND STATOREG=''"

            If (SezioniRegistrazione & "").Trim() <> "" Then
                ' ValoriSezioni strips surrounding single quotes, so "'A','B'" and "A,B" both
                ' produce "SEZREG IN (?,?)" with the same two parameters.
                sSQL += " AND SEZREG IN (" & SegnapostiIn("SEZREG", ValoriSezioni(SezioniRegistrazione), ListaParametri) & ")"
            End If

            If (TipoRiga & "").Trim <> "" Then
                ' Values are taken exactly as split on commas, without trimming each piece.
                Dim ListaTipiRiga As String() = (TipoRiga & "").Trim.Split(","c)
                ' One marker per value: "A,B,C" gives "TIPORIGA IN(?,?,?)" followed by three
                ' TIPORIGA parameters in that order.
                sSQL += " AND TIPORIGA IN(" & String.Join(",", Enumerable.Repeat("?", ListaTipiRiga.Length)) & ")"
                For Each Valore In ListaTipiRiga
                    ListaParametri.Add(New OdbcParameter("TIPORIGA", Valore))
                Next
            End If

            If (CodRegIva & "").Trim <> "" Then
                ' This condition is inlined as text and adds no parameter, so it does not shift
                ' the positional binding.
                sSQL += " AND CODREGIVA='" & Utility.ValidateString(CodRegIva) & "'"
            End If

            ' The integer dates are written directly into the SQL against the column named by
            ' ColData; a zero, or a value that Utility.IsDate rejects, leaves that end of the
            ' range open.
            If DataDa > 0 AndAlso Utility.IsDate(DataDa) Then
                sSQL += " AND " & ColData & ">= " & DataDa
            End If

            If DataA > 0 AndAlso Utility.IsDate(DataA) Then
                sSQL += " AND " & ColData & "<= " & DataA
            End If

            If (CausaleCont & "").Trim() <> "" Then
                sSQL += " AND CAUSCONT=?"
                ListaParametri.Add(New OdbcParameter("CAUSCONT", (CausaleCont & "").Trim()))
            End If

            If (ContoReg & "").Trim <> "" Then
                Dim ListaConti As String() = (ContoReg & "").Trim.Split(","c)
                sSQL += " AND CODCONTO IN(" & String.Join(",", Enumerable.Repeat("?", ListaConti.Length)) & ")"
                For Each Valore In ListaConti
                    ListaParametri.Add(New OdbcParameter("CODCONTO", Valore))
                Next
            End If


            ' A zero or negative KRegTestata applies no filter on the header key.
            If KRegTestata > 0 Then
                sSQL += " AND KREGTESTATA=" & KRegTestata
            End If

            'PER DARE LA POSSIBILITA' DI ORDINARE X DATA DI COMPETENZA
            sSQL += " ORDER BY " & ColData & ",NUMPRIVA"

            Dim DBCommand As OdbcCommand = Nothing
            ' The transaction is attached only when one is supplied, because a command on a
            ' connection with a pending local transaction must name that transaction.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' The array order is the order in which the filters were appended above, which matches
            ' the "?" markers from left to right.
            DBCommand.Parameters.AddRange(ListaParametri.ToArray())

            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim dTable As New DataTable

            ' Fill leaves the caller's open connection open.
            DBAdapter.Fill(dTable)

            For Each oRow In dTable.Rows
                ListaRecord.Add(Me.RiempiStrutturaRecordGiornale(oRow))
            Next

            Return ListaRecord

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies the same wrapper pattern as the list method: private connection, delegation with no
    ''' transaction, Nothing on failure, and close in Finally.
    ''' </summary>
    Public Function RecuperaAnniContabilita(SezioniRegistrazione As String) As List(Of Integer)
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaAnni As New List(Of Integer)
            Dim DBdataTran As OdbcTransaction = Nothing

            ListaAnni = RecuperaAnniContabilita(DBdata, DBdataTran, SezioniRegistrazione)
            DBdata.Close()
            Return ListaAnni

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAnniContabilita(ByRef DBdata As OdbcConnection, SezioniRegistrazione As String) As List(Of Integer)
        Try
            Return RecuperaAnniContabilita(DBdata, Nothing, SezioniRegistrazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the years found in DATAREGISTRAZIONE, then appends the years found only in
    ''' DATACOMPETENZA. Example: registrations in 2022 and 2023 with competence dates in 2021 and
    ''' 2022 give [2022, 2023, 2021], because the second group is sorted only among its own years.
    ''' </summary>
    Public Function RecuperaAnniContabilita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SezioniRegistrazione As String) As List(Of Integer)
        Try
            Dim AnnoMin = 0
            Dim ListaAnni As New List(Of Integer)

            Dim ParametriSezioni As New List(Of OdbcParameter)

            ' The year is the first four characters of the date cast to eight characters, so
            ' 20230115 gives "2023".
            Dim sSQL As String = "SELECT DISTINCT SUBSTRING(CAST(DATAREGISTRAZIONE AS CHAR(8)),1,4) as ANNO  FROM dt_coge_lg WHERE  "
            ' The DITTA marker comes before the SEZREG markers, which is why DITTA is added before
            ' the section parameters further down.
            sSQL += " (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            If (SezioniRegistrazione & "").Trim() <> "" Then
                sSQL += " AND SEZREG IN (" & SegnapostiIn("SEZREG", ValoriSezioni(SezioniRegistrazione), ParametriSezioni) & ")"
            End If
            sSQL += " ORDER BY ANNO"

            Dim DBcomm As New OdbcCommand(sSQL, DBdata)
            ' The command is rebuilt with the transaction only when one is supplied.
            If Not DBdataTran Is Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            DBcomm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBcomm.Parameters.AddRange(ParametriSezioni.ToArray())

            Dim DBandapter As New OdbcDataAdapter(DBcomm)
            Dim dTable As New DataTable

            DBandapter.Fill(dTable)

            For Each Rowe In dTable.Rows
                ' The text year is converted implicitly to Integer when added; a value that cannot
                ' be converted raises an exception and the method returns Nothing.
                ListaAnni.Add((Rowe("ANNO") & "").trim)
            Next

            ' A new list is needed because an OdbcParameter already held by the first command's
            ' collection cannot be added to a second command.
            ParametriSezioni = New List(Of OdbcParameter)

            sSQL = "SELECT DISTINCT SUBSTRING(CAST(DATACOMPETENZA AS CHAR(8)),1,4) as ANNO  FROM dt_coge_lg WHERE  "
            sSQL += " (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            If (SezioniRegistrazione & "").Trim() <> "" Then
                sSQL += " AND SEZREG IN (" & SegnapostiIn("SEZREG", ValoriSezioni(SezioniRegistrazione), ParametriSezioni) & ")"
            End If
            If ListaAnni.Count > 0 Then
                ' The years found above are joined as bare numbers, for example "not
                ' in(2022,2023)", so only competence years not already listed come back; this list
                ' is literal text and adds no parameter.
                sSQL += " AND SUBSTRING(CAST(DATACOMPETENZA AS CHAR(8)),1,4) not in(" & String.Join(",", ListaAnni) & ")"
            End If
            sSQL += " ORDER BY ANNO"

            DBcomm = New OdbcCommand(sSQL, DBdata)
            If Not DBdataTran Is Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            DBcomm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBcomm.Parameters.AddRange(ParametriSezioni.ToArray())

            DBandapter = New OdbcDataAdapter(DBcomm)
            dTable = New DataTable

            DBandapter.Fill(dTable)

            For Each Rowe In dTable.Rows
                ListaAnni.Add((Rowe("ANNO") & "").trim)
            Next


            Return ListaAnni

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows that match the given search filters and use one of the causali listed in the
    ''' "NASCONDICAUSALI" entry of the Coge functions returned by Utility.GetFunctions. Returns
    ''' NonOK when the count is above zero, OK when it is zero or the entry is missing or blank, and
    ''' Errore after logging an exception. Runs on the caller's connection with no transaction.
    ''' </summary>
    Public Function VerificaPresenzaCausaliNascoste(ByRef DBdata As OdbcConnection, HashValoriDefConta As Hashtable, SezRegistrazione As String, StampaContropartite As Boolean, FindConto As String, FindContropartitaLegata As String, FindDataDa As Integer, FindDataA As Integer, NumRegDa As String, NumRegA As String,
                                                        FindDescRiga As String, FindNumDoc As String, PeriodoApertura As Boolean, PeriodoChiusura As Boolean, NumProtoDa As String,
                                                        NumProtoA As String, DataCompDa As Integer, DataCompA As Integer, DataDocDa As Integer, DataDocA As Integer, ContoDare As String, ContoAvere As String, FindAssogIva As String, FindValuta As String) As stResult
        Try
            Dim FunzioniAggiuntiveCoge As Dictionary(Of String, String) = Utility.GetFunctions("Coge", "", True, False)

            Dim SQLCount As String = ""
            Dim ConditionSQL As String = ""
            Dim CausaliKO As String = ""
            Dim ContoAdd As Boolean = False
            Dim ListaParametri As New List(Of OdbcParameter)

            'GESTIONE CAUSALI DA NASCONDERE
            If FunzioniAggiuntiveCoge.ContainsKey("NASCONDICAUSALI") AndAlso (FunzioniAggiuntiveCoge("NASCONDICAUSALI") & "").Trim <> "" Then

                SQLCount = "SELECT COUNT(*) FROM dt_coge_lg"
                ' The conditions are built separately from SELECT COUNT and appended once, just
                ' before execution.
                ConditionSQL = " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND STATOREG=''"
                ' This is the first positional parameter and matches the DITTA "?" at the start of
                ' ConditionSQL.
                ListaParametri.Add(New OdbcParameter("DITTA", Login.Azienda & ""))

                If (SezRegistrazione & "").Trim <> "" Then
                    ConditionSQL += " AND SEZREG IN (" & SegnapostiIn("SEZREG", ValoriSezioni(SezRegistrazione), ListaParametri) & ")"
                End If
                If (NumRegDa & "").Trim <> "" Then
                    ConditionSQL += " AND NUMREG>=?"
                    ListaParametri.Add(New OdbcParameter("NUMREG", (NumRegDa & "").Trim))
                End If
                If (NumRegA & "").Trim <> "" Then
                    ConditionSQL += " AND NUMREG<=?"
                    ListaParametri.Add(New OdbcParameter("NUMREG", (NumRegA & "").Trim))
                End If
                If (NumProtoDa & "").Trim <> "" Then
                    ConditionSQL += " AND NUMPRIVA>=?"
                    ListaParametri.Add(New OdbcParameter("NUMPRIVA", (NumProtoDa & "").Trim))
                End If
                If (NumProtoA & "").Trim <> "" Then
                    ConditionSQL += " AND NUMPRIVA<=?"
                    ListaParametri.Add(New OdbcParameter("NUMPRIVA", (NumProtoA & "").Trim))
                End If
                ' Unlike the list method, there is no check for a value above zero here; each
                ' bound applies only when Utility.IsDate accepts it.
                If Utility.IsDate(FindDataDa) Then
                    ConditionSQL += " AND DATAREGISTRAZIONE>=" & FindDataDa
                End If
                If Utility.IsDate(FindDataA) Then
                    ConditionSQL += " AND DATAREGISTRAZIONE<=" & FindDataA
                End If
                If Utility.IsDate(DataCompDa) Then
                    ConditionSQL += " AND DATACOMPETENZA>=" & DataCompDa
                End If
                If Utility.IsDate(DataCompA) Then
                    ConditionSQL += " AND DATACOMPETENZA<=" & DataCompA
                End If
                If Utility.IsDate(DataDocDa) Then
                    ConditionSQL += " AND DATADOC>=" & DataDocDa
                End If
                If Utility.IsDate(DataDocA) Then
                    ConditionSQL += " AND DATADOC<=" & DataDocA
                End If
                If (FindDescRiga & "").Trim <> "" Then
                    ' The inlined LIKE with % on both sides matches the text anywhere in DESCRIGA
                    ' and adds no parameter.
                    ConditionSQL += " AND DESCRIGA like '%" & Utility.ValidateString((FindDescRiga & "").Trim) & "%'"
                End If

                If (FindNumDoc & "").Trim <> "" Then
                    ConditionSQL += " AND NUMDOC like '%" & Utility.ValidateString((FindNumDoc & "").Trim) & "%'"
                End If

                If (FindAssogIva & "").Trim <> "" Then
                    Dim ListaAssogIva As String() = (FindAssogIva & "").Trim.ToString.Split(","c)
                    ConditionSQL += " AND CODICEIVA in(" & String.Join(",", Enumerable.Repeat("?", ListaAssogIva.Length)) & ")"
                    For Each Valore In ListaAssogIva
                        ListaParametri.Add(New OdbcParameter("CODICEIVA", Valore))
                    Next
                End If

                If (FindValuta & "").Trim <> "" Then
                    Dim ListaValute As String() = (FindValuta & "").Trim.ToString.Split(","c)
                    ConditionSQL += " AND VALUTA in(" & String.Join(",", Enumerable.Repeat("?", ListaValute.Length)) & ")"
                    For Each Valore In ListaValute
                        ListaParametri.Add(New OdbcParameter("VALUTA", Valore))
                    Next
                End If

                ' Dare and Avere accounts form one OR group. With ContoDare "100,200" and
                ' ContoAvere "300" the text becomes " AND ((CODCONTO in(?,?) AND SEGNORECORD=0) OR
                ' (CODCONTO in(?) AND SEGNORECORD=1))", pairing SEGNORECORD 0 with the Dare
                ' accounts and 1 with the Avere accounts.
                If (ContoDare & "").Trim <> "" Then
                    Dim ListaContiDare As String() = (ContoDare & "").Trim.ToString.Split(","c)
                    ConditionSQL += " AND ((CODCONTO in(" & String.Join(",", Enumerable.Repeat("?", ListaContiDare.Length)) & ")"
                    For Each Valore In ListaContiDare
                        ListaParametri.Add(New OdbcParameter("CODCONTO", Valore))
                    Next
                    ConditionSQL += " AND SEGNORECORD=" & 0 & ")"
                    ContoAdd = True
                End If

                If (ContoAvere & "").Trim <> "" Then
                    ' ContoAdd records whether the group is already open: if it is, the Avere part
                    ' is joined with OR; otherwise the group is opened with " AND (".
                    If ContoAdd Then
                        ConditionSQL += " OR "
                    Else
                        ConditionSQL += " AND ("
                    End If
                    Dim ListaContiAvere As String() = (ContoAvere & "").Trim.ToString.Split(","c)
                    ConditionSQL += " (CODCONTO in(" & String.Join(",", Enumerable.Repeat("?", ListaContiAvere.Length)) & ")"
                    For Each Valore In ListaContiAvere
                        ListaParametri.Add(New OdbcParameter("CODCONTO", Valore))
                    Next
                    ConditionSQL += " AND SEGNORECORD=" & 1 & ")"
                    ContoAdd = True
                End If

                ' Closes the outer parenthesis opened by whichever account list came first.
                If ContoAdd Then
                    ConditionSQL += ")"
                End If

                'SE è STATO RICHIESTO IL FILTRO PER LE CONTROPARTITE FA IN MODO DI FILTRARE ANCORA DI PIU' SUL CONTO ORIGINALE
                If StampaContropartite Then
                    ' Keeps only registrations (NUMREG) that also have a row on FindConto, so
                    ' every row of those registrations is counted, counterpart rows included. This
                    ' subquery carries its own DITTA and SEZREG markers, so their parameters are
                    ' added right where the markers appear.
                    ConditionSQL += " AND NUMREG IN (SELECT DISTINCT NUMREG FROM dt_coge_lg WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND STATOREG=''"
                    ListaParametri.Add(New OdbcParameter("DITTA", Login.Azienda & ""))
                    ConditionSQL += " AND CODCONTO=?"
                    ListaParametri.Add(New OdbcParameter("CODCONTO", (FindConto & "").Trim))
                    If (SezRegistrazione & "").Trim <> "" Then
                        ConditionSQL += " AND SEZREG IN (" & SegnapostiIn("SEZREG", ValoriSezioni(SezRegistrazione), ListaParametri) & ")"
                    End If
                    ConditionSQL += ")"

                    If (FindContropartitaLegata & "").Trim <> "" Then
                        ' A further subquery narrows the set to registrations that also have a row
                        ' on FindContropartitaLegata.
                        ConditionSQL += " AND NUMREG IN (SELECT DISTINCT NUMREG FROM dt_coge_lg WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND STATOREG=''"
                        ListaParametri.Add(New OdbcParameter("DITTA", Login.Azienda & ""))
                        ConditionSQL += " AND CODCONTO=?"
                        ListaParametri.Add(New OdbcParameter("CODCONTO", (FindContropartitaLegata & "").Trim))
                        If (SezRegistrazione & "").Trim <> "" Then
                            ConditionSQL += " AND SEZREG IN (" & SegnapostiIn("SEZREG", ValoriSezioni(SezRegistrazione), ListaParametri) & ")"
                        End If
                        ConditionSQL += ")"
                    End If
                Else
                    If (FindConto & "").Trim <> "" Then
                        ' Without the counterpart option, rows are filtered directly on FindConto,
                        ' inlined as text with no parameter.
                        ConditionSQL += " AND CODCONTO='" & Utility.ValidateString((FindConto & "").Trim) & "'"
                    End If
                End If

                ' When PeriodoApertura is set, the opening causali remain countable; otherwise the
                ' configured opening causali in HashValoriDefConta are queued for exclusion.
                If PeriodoApertura Then

                Else
                    If HashValoriDefConta.ContainsKey("CAUSALEAPERTURAPATR") AndAlso
                            (HashValoriDefConta("CAUSALEAPERTURAPATR") & "").trim <> "" Then
                        CausaliKO = CausaliKO & (HashValoriDefConta("CAUSALEAPERTURAPATR") & "").Trim & ","
                    End If
                    If HashValoriDefConta.ContainsKey("CAUSALEAPERTURACF") AndAlso
                            (HashValoriDefConta("CAUSALEAPERTURACF") & "").trim <> "" Then
                        CausaliKO = CausaliKO & (HashValoriDefConta("CAUSALEAPERTURACF") & "").Trim & ","
                    End If
                End If

                ' The same applies to the four configured closing causali, which are queued for
                ' exclusion unless PeriodoChiusura is set.
                If PeriodoChiusura Then

                Else
                    If HashValoriDefConta.ContainsKey("CAUSALECHIUSURAECO") AndAlso
                        (HashValoriDefConta("CAUSALECHIUSURAECO") & "").trim <> "" Then
                        CausaliKO = CausaliKO & (HashValoriDefConta("CAUSALECHIUSURAECO") & "").Trim & ","
                    End If
                    If HashValoriDefConta.ContainsKey("CAUSALECHIUSURAPATR") AndAlso
                            (HashValoriDefConta("CAUSALECHIUSURAPATR") & "").trim <> "" Then
                        CausaliKO = CausaliKO & (HashValoriDefConta("CAUSALECHIUSURAPATR") & "").Trim & ","
                    End If
                    If HashValoriDefConta.ContainsKey("CAUSALECHIUSURAUTPE") AndAlso
                            (HashValoriDefConta("CAUSALECHIUSURAUTPE") & "").trim <> "" Then
                        CausaliKO = CausaliKO & (HashValoriDefConta("CAUSALECHIUSURAUTPE") & "").Trim & ","
                    End If
                    If HashValoriDefConta.ContainsKey("CAUSALECHIUSURACF") AndAlso
                            (HashValoriDefConta("CAUSALECHIUSURACF") & "").trim <> "" Then
                        CausaliKO = CausaliKO & (HashValoriDefConta("CAUSALECHIUSURACF") & "").Trim & ","
                    End If
                End If

                ' Each causale was appended with a trailing comma, so "AP,CH," is trimmed to
                ' "AP,CH" and Split yields two values instead of an extra empty one.
                If (CausaliKO & "").Trim() <> "" Then
                    If (CausaliKO & "").Trim.EndsWith(",") Then
                        CausaliKO = (CausaliKO & "").Trim.TrimEnd(CChar(","))
                    End If
                    ConditionSQL += " AND CAUSCONT NOT IN (" & SegnapostiIn("CAUSCONT", CausaliKO.Trim().Split(","c), ListaParametri) & ")"
                End If

                ' This last rule restricts the count to the hidden causali, and an excluded
                ' causale is not counted even when it is also hidden. Example: hidden "X,Y" and
                ' excluded "Y" count only rows with X.
                ConditionSQL += " AND CAUSCONT IN (" & SegnapostiIn("CAUSCONT", (FunzioniAggiuntiveCoge("NASCONDICAUSALI") & "").Trim.Split(","c), ListaParametri) & ")"

                SQLCount += ConditionSQL
                Dim DBcountCAUSKO As New OdbcCommand(SQLCount, DBdata)
                DBcountCAUSKO.Parameters.AddRange(ListaParametri.ToArray())
                ' COUNT(*) is returned as an Object and compared late-bound with 0.
                If DBcountCAUSKO.ExecuteScalar > 0 Then
                    Return stResult.NonOK
                Else
                    Return stResult.OK
                End If

            End If

            ' Reached only when no hidden causali are configured, so there is nothing to check.
            Return stResult.OK

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the transaction overload, which fills the ByRef
    ''' outputs TotDare and TotaleAvere. On an exception, Return Nothing becomes False for a
    ''' Boolean, and Finally closes the connection.
    ''' </summary>
    Public Function CalcolaSaldi(FiltroStampaValuta As String, FiltroValuta As String, FiltroConto As String, FiltroSezioneReg As String, FiltroCausale As String, FiltroEscludiCausale As String, ByRef TotDare As Decimal, ByRef TotaleAvere As Decimal, DataCalcoloDa As Integer, DataCalcoloA As Integer, UltimoSaldo As Boolean, ColonnaData As String) As Boolean
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Ris = CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, FiltroValuta, FiltroConto, FiltroSezioneReg, FiltroCausale, FiltroEscludiCausale, TotDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData)

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes the caller's connection with no transaction; a failure here also returns False.
    ''' </summary>
    Public Function CalcolaSaldi(ByRef DBdata As OdbcConnection, FiltroStampaValuta As String, FiltroValuta As String, FiltroConto As String, FiltroSezioneReg As String, FiltroCausale As String, FiltroEscludiCausale As String, ByRef TotDare As Decimal, ByRef TotaleAvere As Decimal, DataCalcoloDa As Integer, DataCalcoloA As Integer, UltimoSaldo As Boolean, ColonnaData As String) As Boolean
        Try
            Return CalcolaSaldi(DBdata, Nothing, FiltroStampaValuta, FiltroValuta, FiltroConto, FiltroSezioneReg, FiltroCausale, FiltroEscludiCausale, TotDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends one OdbcParameter per value to the caller's list and returns the matching markers,
    ''' so ["A","B","C"] gives "?,?,?". An empty sequence returns "" and adds nothing. Call it at
    ''' the exact point where its markers enter the SQL so that the positions line up.
    ''' </summary>
    Private Shared Function SegnapostiIn(NomeParametro As String, Valori As IEnumerable(Of String), ListaParametri As List(Of OdbcParameter)) As String
        Dim Segnaposti As New List(Of String)
        For Each Valore In Valori
            ListaParametri.Add(New OdbcParameter(NomeParametro, Valore))
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    ''' <summary>
    ''' Splits on commas, trims each piece, removes one pair of surrounding single quotes and turns
    ''' doubled quotes back into one. " 'A', B ,'C''D' " gives A, B and C'D. Empty pieces are kept
    ''' as "", so "A,,B" gives three values.
    ''' </summary>
    Private Shared Function ValoriSezioni(Sezioni As String) As List(Of String)
        Dim Valori As New List(Of String)
        For Each Valore In (Sezioni & "").Trim().Split(","c)
            Dim V As String = Valore.Trim()
            ' The length check of at least 2 stops a lone "'" from counting as both the opening
            ' and the closing quote.
            If V.Length >= 2 AndAlso V.StartsWith("'") AndAlso V.EndsWith("'") Then
                V = V.Substring(1, V.Length - 2).Replace("''", "'")
            End If
            Valori.Add(V)
        Next
        Return Valori
    End Function


End Class
