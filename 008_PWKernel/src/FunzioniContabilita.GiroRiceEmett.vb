' Checks and reads links between ledger rows in dt_coge_lg, which are kept as a comma-separated
' key list in LISTAKGIRORICE, and inserts ledger records inside a transaction. Most operations
' come as three overloads: one opens its own connection from Login.DBAziendaString and closes it
' in Finally, one takes a connection and passes Nothing as the transaction, and one does the real
' work on the given connection and transaction. Count checks return OK when at least one row
' matches, NOK when none do, and ERRORE after logging any exception. List methods return Nothing
' on failure, so callers must test for it before iterating.
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Counts type 'C' ledger rows whose LISTAKGIRORICE is still empty. They must sit on the
    ''' selected accounts, use a causal of the handled document types and be registered after the
    ''' cutoff date. Rows of header KRegDaEscl are left out, so the registration being edited does
    ''' not count itself. OK means at least one row still needs processing.
    ''' </summary>
    Public Function VerificaPresenzaGiroDaRiceDaEffettuare(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FiltroConto As String, ByVal KRegDaEscl As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ' Used only to resolve the accounting causals for the handled document types further
            ' down.
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

            Dim Comando As OdbcCommand

            'recupero ultima data registrazione salvata per le preimpost vend
            Dim HashDefArt As Hashtable = FunzioniPegasoWeb.RecuperaHashValoriDefConta(DBdata, DBdataTran)
            ' Dates are compared as yyyyMMdd integers, which sort in calendar order. With this
            ' default, only rows registered after today would count.
            Dim LastDataEmiss As Integer = CInt(Date.Today.ToString("yyyyMMdd"))
            ' A stored DATAUTILIZZOGIRORICE replaces the default. A missing or blank value keeps
            ' today. A non-numeric value makes CInt throw, and the method returns ERRORE.
            If HashDefArt.ContainsKey("DATAUTILIZZOGIRORICE") = True AndAlso CStr(HashDefArt("DATAUTILIZZOGIRORICE") & "").trim <> "" Then
                LastDataEmiss = CInt(CStr(HashDefArt("DATAUTILIZZOGIRORICE") & "").trim)
            End If

            Dim ContiNoteRicevRicorr As New List(Of String)
            ' An explicit account filter replaces the whole configured set, so the query then
            ' looks at that single account only.
            If (FiltroConto & "").Trim <> "" Then 'filtro conto principale
                ContiNoteRicevRicorr.Add((FiltroConto & "").Trim)
            Else
                'prelevo i conti in base al tipo documento e alla normalizzazione
                If HashDefArt.ContainsKey("CONTONOTEDARICE") = True AndAlso CStr(HashDefArt("CONTONOTEDARICE") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDARICE") & "").trim)
                If HashDefArt.ContainsKey("CONTOFATTDARICE") = True AndAlso CStr(HashDefArt("CONTOFATTDARICE") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDARICE") & "").trim)
                If HashDefArt.ContainsKey("CONTONOTEDARICENA") = True AndAlso CStr(HashDefArt("CONTONOTEDARICENA") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDARICENA") & "").trim)
                If HashDefArt.ContainsKey("CONTOFATTDARICENA") = True AndAlso CStr(HashDefArt("CONTOFATTDARICENA") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDARICENA") & "").trim)

                If HashDefArt.ContainsKey("CONTONOTEDARICELP") = True AndAlso CStr(HashDefArt("CONTONOTEDARICELP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDARICELP") & "").trim)
                If HashDefArt.ContainsKey("CONTOFATTDARICELP") = True AndAlso CStr(HashDefArt("CONTOFATTDARICELP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDARICELP") & "").trim)
                If HashDefArt.ContainsKey("CONTONOTEDARICENALP") = True AndAlso CStr(HashDefArt("CONTONOTEDARICENALP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDARICENALP") & "").trim)
                If HashDefArt.ContainsKey("CONTOFATTDARICENALP") = True AndAlso CStr(HashDefArt("CONTOFATTDARICENALP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDARICENALP") & "").trim)

                If HashDefArt.ContainsKey("CONTOFATTDAEMET") = True AndAlso CStr(HashDefArt("CONTOFATTDAEMET") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDAEMET") & "").trim)
                If HashDefArt.ContainsKey("CONTOFATTDAEMETNA") = True AndAlso CStr(HashDefArt("CONTOFATTDAEMETNA") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDAEMETNA") & "").trim)
                If HashDefArt.ContainsKey("CONTOFATTDAEMETLP") = True AndAlso CStr(HashDefArt("CONTOFATTDAEMETLP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDAEMETLP") & "").trim)
                If HashDefArt.ContainsKey("CONTOFATTDAEMETNALP") = True AndAlso CStr(HashDefArt("CONTOFATTDAEMETNALP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTOFATTDAEMETNALP") & "").trim)

                If HashDefArt.ContainsKey("CONTONOTEDAEMET") = True AndAlso CStr(HashDefArt("CONTONOTEDAEMET") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDAEMET") & "").trim)
                If HashDefArt.ContainsKey("CONTONOTEDAEMETNA") = True AndAlso CStr(HashDefArt("CONTONOTEDAEMETNA") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDAEMETNA") & "").trim)
                If HashDefArt.ContainsKey("CONTONOTEDAEMETLP") = True AndAlso CStr(HashDefArt("CONTONOTEDAEMETLP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDAEMETLP") & "").trim)
                If HashDefArt.ContainsKey("CONTONOTEDAEMETNALP") = True AndAlso CStr(HashDefArt("CONTONOTEDAEMETNALP") & "").trim <> "" Then ContiNoteRicevRicorr.Add(CStr(HashDefArt("CONTONOTEDAEMETNALP") & "").trim)

            End If

            'recupero le causali contabili prima nota che appartengono ai tipi documento da gestire
            Dim CausContGestiteCREG As String = FunzioniAnagrafiche.RecuperaCausaliContabiliDaTipo(DBdata, DBdataTran, "", CStr(0) & "," & CStr(1))
            ' Splitting an empty causal string still yields one empty element. The IN list then
            ' gets one parameter bound to an empty string, so only rows with an empty CAUSCONT
            ' could match.
            Dim CausContLista As String() = (CausContGestiteCREG & "").Trim.Split(","c)

            Dim SQLstring As String = "SELECT COUNT(*) FROM dt_coge_lg WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            SQLstring &= " AND KREGTESTATA<>" & KRegDaEscl
            SQLstring &= " AND TIPORIGA='C'"
            ' With no accounts, the list becomes IN (''), which matches only rows whose CODCONTO
            ' is empty.
            SQLstring &= " AND CODCONTO in (" & If(ContiNoteRicevRicorr.Count > 0, String.Join(",", ContiNoteRicevRicorr.Select(Function(x) "?")), "''") & ")"
            SQLstring &= " AND CAUSCONT IN (" & String.Join(",", CausContLista.Select(Function(x) "?")) & ")"
            ' The cutoff is strict: rows registered on the cutoff date itself are excluded.
            SQLstring &= " AND DATAREGISTRAZIONE>" & LastDataEmiss
            SQLstring &= " AND LISTAKGIRORICE=''"	'vuoto cerco tutte le regid non gestite in area giroric, l'entrata del giroric dovrà uscire e registrare lì
            ' ODBC binds "?" placeholders by position and ignores parameter names. The two loops
            ' below must therefore add the accounts first and the causals second, in the same
            ' order the placeholders appear in SQLstring; reordering them would bind values to the
            ' wrong columns.
            Comando = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            For Each CodContoPar As String In ContiNoteRicevRicorr
                Comando.Parameters.AddWithValue("@CODCONTO", CodContoPar)
            Next
            For Each CausContPar As String In CausContLista
                Comando.Parameters.AddWithValue("@CAUSCONT", CausContPar)
            Next
            ' COUNT(*) never yields a negative number, so the result maps to OK or NOK.
            Dim NumRegpresente As Integer = CInt(Comando.ExecuteScalar)
            If NumRegpresente > 0 Then
                Return TelnoVan.TelnoVan.stResult.OK
            ElseIf NumRegpresente = 0 Then
                Return TelnoVan.TelnoVan.stResult.NOK
            End If
            Return TelnoVan.TelnoVan.stResult.ERRORE

        Catch ex As Exception
            ' The error is logged with the current user and turned into ERRORE instead of being
            ' rethrown.
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection without a transaction, so it sees only committed data and does
    ''' not join a caller's pending changes.
    ''' </summary>
    Public Function TrovaCollegamentoRegGiroFatt(ByVal KRigaReg As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing 'traansazione nulla
            Return TrovaCollegamentoRegGiroFatt(DBdata, DBdataTran, KRigaReg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's connection outside any transaction. The caller keeps ownership of the
    ''' connection, which this overload never closes.
    ''' </summary>
    Public Function TrovaCollegamentoRegGiroFatt(ByRef DBdata As OdbcConnection, ByVal KRigaReg As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return TrovaCollegamentoRegGiroFatt(DBdata, Nothing, KRigaReg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function
    ''' <summary>
    ''' Returns OK when at least one type 'C' ledger row lists KRigaReg among its LISTAKGIRORICE
    ''' keys, meaning that row is already linked to it.
    ''' </summary>
    Public Function TrovaCollegamentoRegGiroFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRigaReg As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Dim Comando As OdbcCommand

            Dim SQLstring As String = "SELECT COUNT(*) FROM dt_coge_lg WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            SQLstring &= " And TIPORIGA ='C'"
            ' Adding commas at both ends turns each key into a whole ",key," token. For example,
            ' the list "12,345" becomes ",12,345,". KRigaReg 34 gives "%,34,%", which does not
            ' match, while 345 does. A plain LIKE '%34%' would wrongly match 345.
            SQLstring &= " AND CONCAT(',',LISTAKGIRORICE,',') LIKE '%," & KRigaReg & ",%'"
            Comando = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            Dim Numero As Integer = CInt(Comando.ExecuteScalar)

            If Numero > 0 Then
                Return TelnoVan.TelnoVan.stResult.OK
            ElseIf Numero = 0 Then
                Return TelnoVan.TelnoVan.stResult.NOK
            End If
            Return TelnoVan.TelnoVan.stResult.ERRORE

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function
    ''' <summary>
    ''' Opens and closes its own connection. Nothing means an error, while an empty list means no
    ''' linked rows.
    ''' </summary>
    Public Function RecuperaListaRegCollegateAGiroRiceEmett(ByVal KRigaReg As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing 'traansazione nulla
            Return RecuperaListaRegCollegateAGiroRiceEmett(DBdata, DBdataTran, KRigaReg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaRegCollegateAGiroRiceEmett(ByRef DBdata As OdbcConnection, ByVal KRigaReg As Integer) As ArrayList
        Try
            Return RecuperaListaRegCollegateAGiroRiceEmett(DBdata, Nothing, KRigaReg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds every type 'C' row whose key list contains KRigaReg, using the same comma-token match
    ''' as the link check. For each one it loads the full record with RecuperaRecordGiornale, one
    ''' extra query per row on the same connection and transaction. No ORDER BY is given, so the
    ''' order is whatever the database returns.
    ''' </summary>
    Public Function RecuperaListaRegCollegateAGiroRiceEmett(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRigaReg As Integer) As ArrayList
        Try
            Dim Comando As OdbcCommand
            Dim lista As New ArrayList
            Dim SQLstring As String = "SELECT CHIAVE FROM dt_coge_lg WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            SQLstring &= " AND TIPORIGA='C'"
            SQLstring &= " AND CONCAT(',',LISTAKGIRORICE,',') LIKE '%," & KRigaReg & ",%'"
            Comando = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            Dim DAdett As New OdbcDataAdapter(Comando)
            Dim DTdett As New DataTable
            DAdett.Fill(DTdett)
            For Each myRow As DataRow In DTdett.Rows
                ' If any single record lookup throws, the whole call returns Nothing and the
                ' records already gathered are discarded.
                lista.Add(RecuperaRecordGiornale(DBdata, DBdataTran, CInt(myRow("CHIAVE"))))
            Next
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection. Nothing means an error, while an empty dictionary means
    ''' no linked rows.
    ''' </summary>
    Public Function RecuperaListaLegamiGiroRiceEmett(ByVal KRigaReg As Integer) As Dictionary(Of Integer, String)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing 'traansazione nulla
            Return RecuperaListaLegamiGiroRiceEmett(DBdata, DBdataTran, KRigaReg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaLegamiGiroRiceEmett(ByRef DBdata As OdbcConnection, ByVal KRigaReg As Integer) As Dictionary(Of Integer, String)
        Try
            Return RecuperaListaLegamiGiroRiceEmett(DBdata, Nothing, KRigaReg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Like the record list, but returns each matching row's CHIAVE mapped to its trimmed
    ''' LISTAKGIRORICE. Callers can then read or rewrite the key list without loading the full
    ''' records.
    ''' </summary>
    Public Function RecuperaListaLegamiGiroRiceEmett(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRigaReg As Integer) As Dictionary(Of Integer, String)
        Try
            Dim Comando As OdbcCommand
            Dim lista As New Dictionary(Of Integer, String)
            Dim SQLstring As String = "SELECT CHIAVE,LISTAKGIRORICE FROM dt_coge_lg WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            SQLstring &= " AND TIPORIGA='C'"
            SQLstring &= " AND CONCAT(',',LISTAKGIRORICE,',') LIKE '%," & KRigaReg & ",%'"
            Comando = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            Dim DAdett As New OdbcDataAdapter(Comando)
            Dim DTdett As New DataTable
            DAdett.Fill(DTdett)
            For Each myRow As DataRow In DTdett.Rows
                ' Dictionary.Add throws on a repeated CHIAVE, and the method would then return
                ' Nothing.
                lista.Add(CInt(myRow("CHIAVE")), (myRow("LISTAKGIRORICE") & "").trim)
            Next
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction, so one ledger record
    ''' is written atomically. A positive result is committed and returned; any other result, or any
    ''' exception, rolls back and returns -1.
    ''' </summary>
    Public Function InserisciRecordGiornale(ByVal SegnoRecord As SegnoRecord, ByVal MovProvv As Boolean, ByVal NumRegistrazione As Integer, ByVal NumRigaReg As Integer, ByVal CausCont As String, ByVal TipoRiga As String, ByVal DescRiga As String, ByVal Valuta As String, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal, ByVal Cambio As Decimal, ByVal CodConto As String, ByVal DataDoc As Integer, ByVal NumDoc As String, ByVal DataReg As Integer, ByVal DataCompetenza As Integer, ByVal CodModPag As String, ByVal KFatt As Integer, ByVal NumPrIva As String, ByVal NumSDI As String, ByVal CodIva As String, ByVal CodRegIva As String, ByVal TipoRegIva As String, ByVal ImponibileMov As Decimal, ByVal ImpostaMov As Decimal, ByVal ImponibileMovValAz As Decimal, ByVal ImpostaMovValAz As Decimal, ByVal StatoReg As String, ByVal PercIndetr As Integer, ByVal KregTestata As Integer, ByVal UsaRatRis As Boolean, ByVal SezRegistrazione As SezRegistrazione, ByVal DescConto As String, ByVal KConfRegAuto As Integer, ByVal CodContatoreProtocollo As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Resultdb As Integer = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRecord, MovProvv, NumRegistrazione, NumRigaReg, CausCont, TipoRiga, DescRiga, Valuta, ImportoMov, ImportoMovValAz, Cambio, CodConto, DataDoc, NumDoc, DataReg, DataCompetenza, CodModPag, KFatt, NumPrIva, NumSDI, CodIva, CodRegIva, TipoRegIva, ImponibileMov, ImpostaMov, ImponibileMovValAz, ImpostaMovValAz, StatoReg, PercIndetr, KregTestata, UsaRatRis, SezRegistrazione, DescConto, KConfRegAuto, CodContatoreProtocollo)
            ' A result of zero or less is turned into an exception so that the Catch below rolls
            ' the transaction back. Otherwise the insert would be committed even though it
            ' reported failure.
            If Resultdb <= 0 Then Throw New Exception("er_InserisciRecordGiornale")
            DBdataTran.Commit()
            ' Closing here before returning is harmless, because Finally checks the state and does
            ' not close the connection again.
            DBdata.Close()
            Return Resultdb

        Catch ex As Exception
            ' Logged under the fixed name "PWNET", not under Login.Utente as the other methods do.
            Utility.LogRecord(ex, "PWNET")
            ' The transaction is Nothing when Open or BeginTransaction failed, so rollback runs
            ' only once a transaction actually exists.
            If Not (DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
