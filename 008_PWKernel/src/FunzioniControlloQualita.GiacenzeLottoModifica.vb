' Reads, inserts, updates, deletes and recalculates the per-warehouse lot stock rows of
' dt_lotti_giac and its availability view. Most operations come as a pair: a public overload opens
' its own ODBC connection from Login.DBAziendaString, plus a transaction for writes, and calls an
' overload that takes the caller's connection and transaction; only the outer one commits or rolls
' back. Failures are caught, logged through Utility.LogRecord and reported as Nothing, -1 or False
' instead of being rethrown. Recalculation finds every warehouse touched by a lot header, rebuilds
' each warehouse's quantities from movements and transfers, then inserts or updates the stock row
' through InserisciGiacenzaLotto and ModificaQuantitaGiacenzaLotto_Dati.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniControlloQualita

#Region "Variabili e costanti"

#End Region

#Region "Giacenza lotti prodotto"
    ''' <summary>
    ''' Opens a private connection, delegates to the four-argument overload with no transaction, and
    ''' returns its list; Nothing means either the connection or the query failed.
    ''' </summary>
    Public Function RecuperaGiacenzeLottiDisponibiliProdotto(ByVal CodiceProdotto As String, ByVal Magazzino As String) As ArrayList
        'recupero la lista delle giacenze dei lotti di uno specifico prodotto su uno specifico magazzino 

        Dim DBAzienda As New OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim arrayG As ArrayList = RecuperaGiacenzeLottiDisponibiliProdotto(DBAzienda, Nothing, CodiceProdotto, Magazzino)
            DBAzienda.Close()

            Return arrayG
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            ' Needed because an exception after Open skips the Close in the Try block, which would
            ' otherwise leave the connection open.
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection, which must already be open; it is neither opened nor closed
    ''' here, and no transaction is attached to the query.
    ''' </summary>
    Public Function RecuperaGiacenzeLottiDisponibiliProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal Magazzino As String) As ArrayList
        Try

            'recupero la lista delle giacenze dei lotti di uno specifico prodotto su uno specifico magazzino 
            Return RecuperaGiacenzeLottiDisponibiliProdotto(DBdata, Nothing, CodiceProdotto, Magazzino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads from the view vl_lotti_giac_disp, keeping rows of the current company or with no
    ''' company, active rows (STATO null or empty) and the given product. The optional warehouse
    ''' filter is added, and rows are sorted by ascending DATALOTTO, so the oldest lots come first.
    ''' No matching rows gives an empty list, not Nothing.
    ''' </summary>
    Public Function RecuperaGiacenzeLottiDisponibiliProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Magazzino As String) As ArrayList
        'recupero la lista delle giacenze dei lotti di uno specifico prodotto su uno specifico magazzino 
        'dal momento che uno stesso lotto può trovarsi allocato su magazzini differenti, nella lista matcherò il CodiceProdotto anche con il magazzino
        Try
            Dim arrayG As New ArrayList()

            Dim sSQL As String = "SELECT * FROM vl_lotti_giac_disp" _
                               & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" _
                               & " AND (STATO IS NULL OR STATO='')"
            ' Appending "" turns a Nothing product code into an empty string, so the filter then
            ' matches CODICEPRODOTTO=''.
            sSQL = sSQL _
                    & " AND CODICEPRODOTTO='" & Utility.ValidateSQL(CodiceProdotto & "") & "'"
            ' When Magazzino is empty, the warehouse filter is left out and lots of the product in
            ' every warehouse are returned.
            If Magazzino.IsNotEmpty Then sSQL = sSQL _
                    & " AND MAGAZZINO='" & Utility.ValidateSQL(Magazzino) & "'"
            sSQL = sSQL _
                    & " ORDER BY DATALOTTO"

            Dim cmd As OdbcCommand = Nothing
            ' With ODBC, a command on a connection that has a pending local transaction must be
            ' given that transaction, so it is attached whenever the caller supplies one.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sSQL, DBdata)
            Else
                cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            ' The enumerator itself, positioned on the current row, is handed to
            ' RiempiStrutturaGiacenzaLotto, which builds one list item per row.
            Dim Iterator As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            While Iterator.MoveNext
                arrayG.Add(RiempiStrutturaGiacenzaLotto(Iterator))
            End While

            Return arrayG
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function


#End Region

#Region "Giacenza lotto"
    ''' <summary>
    ''' Wraps the insert in its own transaction and returns the new key, or -1 after rolling back.
    ''' </summary>
    Public Function InserisciGiacenzaLotto(ByVal ChiaveTestataLotto As Integer, ByVal TipoLotto As TipoLotto, ByVal LottoInterno As String, ByVal LottoEsterno As String, ByVal CodiceProdotto As String, ByVal Magazzino As String) As Integer
        'inserisco un nuovo record sulla tabella dt_lotti_Giac e lo restituisco valorizzato con la chiave
        'eseguo il commit della transazione

        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction()

            Dim k As Integer = InserisciGiacenzaLotto(DBAzienda, DBAziendaTran, ChiaveTestataLotto, TipoLotto, LottoInterno, LottoEsterno, CodiceProdotto, Magazzino)
            ' The inner overload returns 0 when it cannot read the key back and -1 on error; both
            ' are treated as failure, so the insert is rolled back.
            If k <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto")

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return k
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds a row that starts unlocked (INUSE 0), is stamped with the session, time, user, program
    ''' and company, and has all four quantities at zero. The key is computed inside the INSERT and
    ''' then read back, so both statements must run in the caller's transaction.
    ''' </summary>
    Public Function InserisciGiacenzaLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal TipoLotto As TipoLotto, ByVal LottoInterno As String, ByVal LottoEsterno As String, ByVal CodiceProdotto As String, ByVal Magazzino As String) As Integer
        'inserisco un nuovo record sulla tabella dt_lotti_Giac e lo restituisco valorizzato con la chiave
        'il metodo non esegue commit o rollback, pertanto viene sfruttata la transazione passata per parametro

        Try

            Dim sSQL As String = "INSERT INTO dt_lotti_giac (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL &= "CHIAVE,CHIAVETESTATALOTTO,TIPOLOTTO,LOTTOINTERNO,LOTTOESTERNO,CODICEPRODOTTO,MAGAZZINO,DESCRIZIONE,QUANTITACOLLAUDATA,QUANTITADISPONIBILE,QUANTITAIMPEGNATA,QUANTITAUTILIZZATA)"
            sSQL &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The key is the current maximum plus one: if the highest CHIAVE is 41 the new row
            ' gets 42, and an empty table gives 1 through COALESCE.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lotti_giac AS NEWK),"

            sSQL &= ChiaveTestataLotto & ","

            ' Stores the lot type as one letter: A purchase, T subcontracting, P production, N no
            ' order, X fictitious, C received from customer. The fictitious 'X' is what the
            ' uniqueness check and recalculation test for.
            Select Case TipoLotto
                Case TipoLotto.Acquisto : sSQL = sSQL & "'A',"
                Case TipoLotto.ContoLavoro : sSQL = sSQL & "'T',"
                Case TipoLotto.Produzione : sSQL = sSQL & "'P',"
                Case TipoLotto.NessunOrdine : sSQL = sSQL & "'N',"
                Case TipoLotto.Fittizio : sSQL = sSQL & "'X',"
                Case TipoLotto.RicevutoDaCliente : sSQL = sSQL & "'C',"
            End Select

            sSQL = sSQL & "'" & Utility.ValidateString(LottoInterno & "", MatchType.NumericExtended) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(LottoEsterno & "", MatchType.NumericExtended) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceProdotto, MatchType.NumericExtended) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Magazzino, MatchType.NumericExtended) & "',"

            Dim Descrizione As String = ""
            ' For example, a fictitious lot with LottoInterno "12" in warehouse "M1" gets "lotto
            ' fittizio n. 12 magaz: M1". Any other type with internal "12" and external "E7" gets
            ' "lotto interno: 12 lotto esterno: E7 magaz: M1". The text then passes through
            ' ValidateString like the other values.
            If TipoLotto = TipoLotto.Fittizio Then
                Descrizione = "lotto fittizio n. " & LottoInterno & " magaz: " & Magazzino
            Else
                Descrizione = "lotto interno: " & LottoInterno & " lotto esterno: " & LottoEsterno & " magaz: " & Magazzino
            End If

            sSQL = sSQL & "'" & Utility.ValidateString(Descrizione & "", MatchType.NumericExtended) & "',"

            sSQL &= "0,0,0,0)"

            Dim objCMDdt_lotti_Giac As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one inserted row is required; anything else is raised and ends up as -1.
            If Not objCMDdt_lotti_Giac.ExecuteNonQuery = 1 Then Throw New Exception("er_dt_lotti_giacenze")

            'recupero l'ultima chiave inserita
            Dim NewK As Integer = 0
            ' Reads back the highest key stamped with this session's USERINUSE. This relies on the
            ' row just inserted being that session's highest key.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_lotti_giac WHERE USERINUSE='" & Login.SessionID & "'"
            objCMDdt_lotti_Giac = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim maxK As String = objCMDdt_lotti_Giac.ExecuteScalar & ""
            ' A null or empty scalar leaves NewK at 0, which the callers reject as a failed
            ' insert.
            If Not maxK = "" Then NewK = Integer.Parse(maxK)

            Return NewK
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the delta update in its own transaction; returns False and rolls back when it fails or
    ''' when no single row was changed.
    ''' </summary>
    Public Function ModificaQuantitaGiacenzaLotto(ByVal ChiaveGiacenzaLotto As Integer, _
                                   ByVal QuantitaDaAggiungere As Decimal, _
                                    ByVal TipoQuantita As TipoQuantita) As Boolean
        'modifico la quantita in base a quanto specificato nel parametro TipoQta (collaudata, disponibile, impegnata, utilizzata)
        'la quantita da aggiungere può avere segno negativo
        'eseguo il commit della transazione

        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction()

            If Not ModificaQuantitaGiacenzaLotto(DBAzienda, DBAziendaTran, ChiaveGiacenzaLotto, QuantitaDaAggiungere, TipoQuantita) Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds QuantitaDaAggiungere to the single quantity column chosen by TipoQuantita and restamps
    ''' PWDATA, PWUTENTE and PWPROGRAMMA. For example, QUANTITADISPONIBILE 10 with -3 becomes 7. The
    ''' addition happens in SQL, so it works on the stored value, not on a value read earlier.
    ''' </summary>
    Public Function ModificaQuantitaGiacenzaLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGiacenzaLotto As Integer, _
                               ByVal QuantitaDaAggiungere As Decimal, _
                                ByVal TipoQuantita As TipoQuantita) As Boolean
        'modifico la quantita in base a quanto specificato nel parametro TipoQta (collaudata, disponibile, impegnata, utilizzata)
        'la quantita da aggiungere può avere segno negativo
        'il metodo non esegue commit o rollback, pertanto viene sfruttata la transazione passata per parametro
        Try
            Dim sSQL As String = "UPDATE dt_lotti_giac"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Select Case TipoQuantita
                ' Decimal.ToString follows the current culture, so a comma decimal separator such
                ' as "-3,5" is replaced with "-3.5" for the SQL literal.
                Case TipoQuantita.Collaudo : sSQL = sSQL & " QUANTITACOLLAUDATA = QUANTITACOLLAUDATA + " & QuantitaDaAggiungere.ToString.Replace(",", ".")
                Case TipoQuantita.Disponibile : sSQL = sSQL & " QUANTITADISPONIBILE = QUANTITADISPONIBILE + " & QuantitaDaAggiungere.ToString.Replace(",", ".")
                Case TipoQuantita.Impegnata : sSQL = sSQL & " QUANTITAIMPEGNATA = QUANTITAIMPEGNATA + " & QuantitaDaAggiungere.ToString.Replace(",", ".")
                Case TipoQuantita.Utilizzata : sSQL = sSQL & " QUANTITAUTILIZZATA = QUANTITAUTILIZZATA + " & QuantitaDaAggiungere.ToString.Replace(",", ".")
            End Select
            sSQL &= " WHERE CHIAVE=" & ChiaveGiacenzaLotto

            Dim objCMD As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one row must match CHIAVE; a missing key (0 rows) makes the method return
            ' False.
            If Not objCMD.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ModificaQuantitaGiacenzaLotto, this overwrites all four quantities with absolute
    ''' values rather than adding to them. Each value is rounded to 6 decimals first, so 1.23456789
    ''' is written as 1.234568. Math.Round with no mode rounds halves to even. It does not commit
    ''' and relies on the caller's transaction.
    ''' </summary>
    Public Function ModificaQuantitaGiacenzaLotto_Dati(ByRef DBdata As OdbcConnection, _
                                       ByRef DBdataTran As OdbcTransaction, _
                                       ByVal kGiacLotto As Integer, _
                                       ByVal qtaCollaudata As Decimal, _
                                       ByVal qtaDisponibile As Decimal, _
                                       ByVal qtaImpegnata As Decimal, _
                                       ByVal qtaUtilizzata As Decimal) As Boolean

        Try
            Dim sSQL As String

            sSQL = "UPDATE dt_lotti_giac"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL &= " QUANTITACOLLAUDATA=" & Math.Round(qtaCollaudata, 6).ToString.Replace(",", ".") & ","
            sSQL &= " QUANTITADISPONIBILE=" & Math.Round(qtaDisponibile, 6).ToString.Replace(",", ".") & ","
            sSQL &= " QUANTITAIMPEGNATA=" & Math.Round(qtaImpegnata, 6).ToString.Replace(",", ".") & ","
            sSQL &= " QUANTITAUTILIZZATA=" & Math.Round(qtaUtilizzata, 6).ToString.Replace(",", ".")
            sSQL &= " WHERE CHIAVE=" & kGiacLotto

            Dim objCMD As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one row must be updated; a missing key returns False.
            If Not objCMD.ExecuteNonQuery = 1 Then Throw New Exception("er_update_dt_lotti_giac")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes one stock row in its own transaction; it rolls back and returns False unless exactly
    ''' one row was removed.
    ''' </summary>
    Public Function EliminaGiacenzaLotto(ByVal ChiaveGiacenzaLotto As Integer) As Boolean
        'elimino un record dalla tabella giacenze lotto
        'eseguo il commit della transazione

        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction()

            Dim k As Boolean = EliminaGiacenzaLotto(DBAzienda, DBAziendaTran, ChiaveGiacenzaLotto)
            If Not k Then Throw New Exception("er_EliminaGiacenzaLotto")

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the single condition "CHIAVE=n" to Utility.DeleteRecord and demands a count of
    ''' exactly 1, so a missing key is reported as a failure.
    ''' </summary>
    Public Function EliminaGiacenzaLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGiacenzaLotto As Integer) As Boolean
        'elimino un record dalla tabella giacenze lotto
        'il metodo non esegue commit o rollback, pertanto viene sfruttata la transazione passata per parametro

        Try
            Dim sWHERE As New Collections.Specialized.StringCollection
            sWHERE.Add("CHIAVE=" & ChiaveGiacenzaLotto)

            Dim kCanc As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_giac", sWHERE, True)
            If kCanc <> 1 Then Throw New Exception("er_DeleteRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no matching stock row exists. False comes back both for a duplicate and
    ''' for any error, including a failed connection, so callers cannot tell the two apart.
    ''' </summary>
    Public Function ControllaUnivocitaGiacenzaLotto(ByVal TipoLotto As TipoLotto, _
                                               ByVal LottoEsterno As String, ByVal CodiceProdotto As String, _
                                               ByVal CodiceElemento As String, ByVal Magazzino As String) As Boolean
        'controllo se esiste un lotto già inserito con lo stesso numero di lotto esterno, codice prodotto, codice elemento
        'restituisce:
        '           VERO: se NON esiste
        '           FALSO: se esiste già

        Dim DBAzienda As New OdbcConnection


        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim RV As Boolean = ControllaUnivocitaGiacenzaLotto(DBAzienda, Nothing, TipoLotto, LottoEsterno, CodiceProdotto, CodiceElemento, Magazzino)
            DBAzienda.Close()

            Return RV
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the check on the caller's open connection without a transaction.
    ''' </summary>
    Public Function ControllaUnivocitaGiacenzaLotto(ByRef DBdata As OdbcConnection, _
                                                    ByVal TipoLotto As TipoLotto, _
                                               ByVal LottoEsterno As String, ByVal CodiceProdotto As String, _
                                               ByVal CodiceElemento As String, ByVal Magazzino As String) As Boolean
        'controllo se esiste un lotto già inserito con lo stesso numero di lotto esterno, codice prodotto, codice elemento
        'restituisce:
        '           VERO: se NON esiste
        '           FALSO: se esiste già

        Try
            Dim RV As Boolean = ControllaUnivocitaGiacenzaLotto(DBdata, Nothing, TipoLotto, LottoEsterno, CodiceProdotto, CodiceElemento, Magazzino)

            Return RV
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' A fictitious lot is a duplicate when any 'X' row exists for the same product and warehouse;
    ''' LottoEsterno and CodiceElemento are then ignored. Any other type is a duplicate only when a
    ''' non-'X' row matches product, warehouse, external lot and element code. No DITTA or STATO
    ''' filter is applied, so rows of every company and status count.
    ''' </summary>
    Public Function ControllaUnivocitaGiacenzaLotto(ByRef DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal TipoLotto As TipoLotto, _
                                       ByVal LottoEsterno As String, ByVal CodiceProdotto As String, _
                                       ByVal CodiceElemento As String, ByVal Magazzino As String) As Boolean
        'controllo se esiste un lotto già inserito con numero di lotto esterno, codice prodotto, codice elemento
        'restituisce:
        '           VERO: se NON esiste
        '           FALSO: se esiste già
        Try
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_lotti_giac"
            sSQL = sSQL & " WHERE CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", MatchType.NumericExtended) & "'"
            sSQL = sSQL & " AND MAGAZZINO='" & Utility.ValidateSQL(Magazzino) & "' "

            If TipoLotto = TipoLotto.Fittizio Then
                sSQL = sSQL & " AND TIPOLOTTO='X'"
            Else
                sSQL = sSQL & " AND TIPOLOTTO<>'X'"

                sSQL = sSQL & " AND LOTTOESTERNO='" & Utility.ValidateString(LottoEsterno & "", MatchType.NumericExtended) & "'"
                sSQL = sSQL & " AND CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", MatchType.NumericExtended) & "' "
            End If

            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sSQL, DBdata)
            Else
                cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ExecuteScalar returns an Object, compared late-bound with 0; any count above zero
            ' means a duplicate, so the method returns False.
            If cmd.ExecuteScalar > 0 Then Return False Else Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recalculates every warehouse of one lot header inside a single transaction, so either all
    ''' warehouse rows are updated or none are.
    ''' </summary>
    Public Function ricalcolaGiacenzeLotto(ByVal kTestatLotto As Integer) As Boolean
        'ricalcolo le giacenze dei lotti in funzione dei movimenti di magazzino 
        'il ricalcolo della giacenza deve avvenire per ogni magazzino
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction()

            If Not ricalcolaGiacenzeLotto(DBAzienda, DBAziendaTran, kTestatLotto) Then _
                Throw New Exception("er_ricalcolaGiacenzeLotto_" & kTestatLotto)

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return True
        Catch ex As Exception
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the set of warehouses from active movements in dt_maga_mov and from existing stock
    ''' rows of the lot header, then recalculates each one. For example, movements in M1 and M2 plus
    ''' a stock row in M3 give M1, M2 and M3, so a stock row without movements is reset. The first
    ''' failing warehouse aborts the loop and returns False.
    ''' </summary>
    Public Function ricalcolaGiacenzeLotto(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kTestatLotto As Integer) As Boolean
        'ricalcolo le giacenze dei lotti in funzione dei movimenti di magazzino 
        'il ricalcolo della giacenza deve avvenire per ogni magazzino
        'il metodo non esegue commit o rollback, pertanto viene sfruttata la transazione passata per parametro
        Try
            Dim arrMagazzini As New ArrayList

            Dim sSQL As String, cmd As OdbcCommand, dr As OdbcDataReader
            sSQL = "SELECT DISTINCT MAGAZZINO FROM dt_maga_mov "
            sSQL &= "WHERE(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sSQL &= " AND CHIAVETESTATALOTTO=" & kTestatLotto

            cmd = New OdbcCommand(sSQL, dbData, dbDataTran)
            dr = cmd.ExecuteReader
            While dr.Read
                arrMagazzini.Add(dr("MAGAZZINO"))
            End While
            ' Each reader is closed before the next command runs on the same connection.
            dr.Close()

            sSQL = "SELECT DISTINCT MAGAZZINO FROM dt_lotti_giac "
            sSQL &= "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sSQL &= " AND CHIAVETESTATALOTTO=" & kTestatLotto
            cmd = New OdbcCommand(sSQL, dbData, dbDataTran)
            dr = cmd.ExecuteReader
            While dr.Read
                ' Contains compares the boxed values with Equals, so a warehouse already found
                ' among the movements is not added twice.
                If Not arrMagazzini.Contains(dr("MAGAZZINO")) Then arrMagazzini.Add(dr("MAGAZZINO"))
            End While
            dr.Close()

            ' When neither table has rows for the header, the loop does nothing and the method
            ' returns True.
            For Each magazzino As Object In arrMagazzini
                If Not ricalcolaGiacenzaLotto(dbData, dbDataTran, kTestatLotto, magazzino) Then _
                    Throw New Exception("er_ricalcolaGiacenzaLotto_" & magazzino & "_" & kTestatLotto)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds one warehouse row from scratch: loads minus unloads minus outgoing transfers
    ''' becomes the available quantity, and the transfers become the committed quantity. An existing
    ''' row keeps its tested and used quantities; a new row gets zero for both. It does not commit
    ''' and relies on the caller's transaction.
    ''' </summary>
    Public Function ricalcolaGiacenzaLotto(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kTestatLotto As Integer, ByVal Magazzino As String) As Boolean
        'ricalcolo le giacenze dei lotti 
        'il ricalcolo della giacenza deve avvenire per magazzino
        'il metodo non esegue commit o rollback, pertanto viene sfruttata la transazione passata per parametro
        Try
            'dovrei a questo punto filtrare non solo per il kTestatLotto ma anche per STATO/MAGAZZINOdt che non siano canc 
            'recupero l'oggetto testata individuato dalla sua chiave
            Dim objTestata As TestataLotto = RecuperaTestataLotto(dbData, dbDataTran, kTestatLotto)
            ' A header key of 0 or less means the header was not found, and the whole
            ' recalculation fails.
            If objTestata.Chiave <= 0 Then Throw New Exception("er_objTestata_" & kTestatLotto)

            'Carico
            Dim QuantitaCarico As Decimal = 0
            Dim sSQL As String = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_maga_mov "
            sSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') "
            sSQL &= " AND MAGAZZINO='" & Utility.ValidateSQL(Magazzino) & "'"
            sSQL &= " AND PRODOTTO='" & Utility.ValidateSQL(objTestata.CodiceProdotto) & "'"
            ' For fictitious lots, movements of the product with CHIAVETESTATALOTTO 0, meaning
            ' tied to no lot header, are counted as well.
            If objTestata.TipoLotto = TipoLotto.Fittizio Then
                sSQL &= " AND (CHIAVETESTATALOTTO=" & kTestatLotto & " OR CHIAVETESTATALOTTO=0)"
            Else
                sSQL &= " AND CHIAVETESTATALOTTO=" & kTestatLotto
            End If
            sSQL &= " AND SEGNO='+'"
            Dim cmd As New OdbcCommand(sSQL, dbData, dbDataTran)
            ' The sum is read as Double and then added to the Decimal total; COALESCE makes an
            ' empty sum 0 rather than null.
            Dim dQtaC As Double = cmd.ExecuteScalar
            QuantitaCarico += dQtaC

            'Scarico
            sSQL = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_maga_mov "
            sSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND MAGAZZINO='" & Utility.ValidateSQL(Magazzino) & "'"
            sSQL &= " AND PRODOTTO='" & Utility.ValidateSQL(objTestata.CodiceProdotto) & "'"
            If objTestata.TipoLotto = TipoLotto.Fittizio Then
                sSQL &= " AND (CHIAVETESTATALOTTO=" & kTestatLotto & " OR CHIAVETESTATALOTTO=0)"
            Else
                sSQL &= " AND CHIAVETESTATALOTTO=" & kTestatLotto
            End If
            sSQL &= " AND SEGNO='-'"
            cmd = New OdbcCommand(sSQL, dbData, dbDataTran)
            Dim dQtaS As Double = cmd.ExecuteScalar
            QuantitaCarico -= dQtaS

            'Trasferimento uscita
            Dim QuantitaTrasferito As Decimal
            QuantitaTrasferito = 0
            sSQL = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_lotti_prel "
            sSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sSQL &= " AND MAGAZZINO='" & Utility.ValidateSQL(Magazzino) & "' AND CHIAVETESTATALOTTO=" & kTestatLotto
            ' Only transfers in dt_lotti_prel with destination type A, II or ST count as outgoing.
            sSQL &= " AND (TIPODESTINAZIONE IN ('A','II','ST'))"

            cmd = New OdbcCommand(sSQL, dbData, dbDataTran)
            Dim dQtaT As Double = cmd.ExecuteScalar
            QuantitaTrasferito = dQtaT
            QuantitaCarico -= QuantitaTrasferito

            ' For example, loads 100, unloads 30 and transfers 20 give 50 available and 20
            ' committed. With unloads of 90 the result would be -10, which is clamped to 0.
            If QuantitaCarico < 0 Then QuantitaCarico = 0

            ' A returned key of 0 or less means this warehouse has no stock row yet, so one is
            ' inserted instead of updated.
            Dim objGiacenzeLotto As GiacenzaLotto = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(dbData, dbDataTran, kTestatLotto, Magazzino)
            'aggiorno la giacenza per questo magazzino
            If objGiacenzeLotto.Chiave <= 0 Then
                ' The new row takes its type, lot numbers and product from the header; its
                ' quantities are written right after, because InserisciGiacenzaLotto always starts
                ' them at zero.
                Dim kGiacLotto As Integer = InserisciGiacenzaLotto(dbData, dbDataTran, objTestata.Chiave, objTestata.TipoLotto, objTestata.LottoInterno, _
                   objTestata.LottoEsterno, objTestata.CodiceProdotto, Magazzino)
                If kGiacLotto <= 0 Then Throw New Exception("er_InserisciRigaGiacenzaLotto_" & objTestata.Chiave & "_" & Magazzino)

                'in fase di inserimento la qta generata va messa sui disponibili
                If Not ModificaQuantitaGiacenzaLotto_Dati(dbData, dbDataTran, kGiacLotto, 0, QuantitaCarico, QuantitaTrasferito, 0) Then _
                    Throw New Exception("er_ModificaQuantitaGiacenzaLotto_Dati")
            Else
                ' The row is written only when the available or committed quantity differs, so an
                ' unchanged row keeps its PWDATA and PWUTENTE stamps.
                If objGiacenzeLotto.QuantitaDisponibile <> QuantitaCarico OrElse _
                        objGiacenzeLotto.QuantitaImpegnata <> QuantitaTrasferito Then
                    If Not ModificaQuantitaGiacenzaLotto_Dati(dbData, dbDataTran, objGiacenzeLotto.Chiave, objGiacenzeLotto.QuantitaCollaudata, QuantitaCarico, QuantitaTrasferito, objGiacenzeLotto.QuantitaUtilizzata) Then _
                        Throw New Exception("er_ModificaQuantitaGiacenzaLotto_Dati")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

#End Region

End Class
