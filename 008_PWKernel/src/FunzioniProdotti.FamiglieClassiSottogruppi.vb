Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniProdotti

#Region " Dichiarazioni "

#End Region

#Region " Classi Merceologiche "

    ''' <summary>
    ''' Inserisce una nuova famiglia a partire da una nuova connessione al database.
    ''' </summary>
    ''' <remarks>PWDATA si valorizza automaticamente</remarks>
    Public Function InserisciFamiglia(ByVal Codice As String, ByVal Descrizione As String, ByVal EscludiListaMov As Boolean, _
                                      ByVal VoceDiCosto As String, ByVal ContoStdAcquisti As String, ByVal ContoStdVendite As String, ByVal TariffaDoganale As String, _
                                      ByVal macroFamiglia As String, ByVal VoceDiRicavo As String, ByVal EscludiCalcPesoNet As Boolean, _
                                      ByVal Scomparto As String, ByVal MadeIn As String, ByVal OriPrefEu As OriginePreferenziale, _
                                      ByVal CentroDiCosto As String) As Boolean
        ' This overload owns its connection and transaction. Both are created, committed or
        ' rolled back, and closed within this call.
        Dim Conn As New OdbcConnection
        Dim TRANSAZIONE As OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            TRANSAZIONE = Conn.BeginTransaction

            If Not InserisciFamiglia(Conn, TRANSAZIONE, Codice, Descrizione, EscludiListaMov, VoceDiCosto, ContoStdAcquisti, ContoStdVendite, TariffaDoganale, macroFamiglia, VoceDiRicavo, EscludiCalcPesoNet, _
                                     Scomparto, MadeIn, OriPrefEu, CentroDiCosto) Then
                ' The inner call has already logged its error and returned False. Throwing
                ' here sends control to the Catch, so rollback happens in a single place, at
                ' the cost of a second log entry.
                Throw New Exception("er_InserisciFamiglia")
            End If

            TRANSAZIONE.Commit()
            Conn.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' TRANSAZIONE is still Nothing if Open or BeginTransaction failed. In that case
            ' there is nothing to roll back.
            If Not TRANSAZIONE Is Nothing Then
                TRANSAZIONE.Rollback()
            End If
            Return False
        Finally
            ' This covers the paths that leave before the Close in the Try, such as a failed
            ' commit or a thrown error.
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova famiglia operando su tabelle già aperte, quindi transazioni, connessioni, ecc.
    ''' ATTENZIONE: PWDATA si valorizza automaticamente!
    ''' </summary>
    ''' <param name="DBdata">Variabile di tipo OdbcConnection</param>
    ''' <param name="Codice">Codice famiglia</param>
    Public Function InserisciFamiglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal EscludiListaMov As Boolean, _
                                      ByVal VoceDiCosto As String, ByVal ContoStdAcquisti As String, ByVal ContoStdVendite As String, ByVal TariffaDoganale As String, _
                                      ByVal macroFamiglia As String, ByVal VoceDiRicavo As String, ByVal EscludiCalcPesoNet As Boolean, _
                                      ByVal Scomparto As String, ByVal MadeIn As String, ByVal OriPrefEu As OriginePreferenziale, _
                                      ByVal CentroDiCosto As String) As Boolean

        Dim strSQL As String = ""

        Try
            ' ODBC binds the ? placeholders by position and ignores the parameter names. The
            ' AddWithValue calls below must stay in the same order as the ? marks in this
            ' text. Columns written as literals (the flags and ORIPREFEU) take no slot in that
            ' order.
            strSQL = "INSERT INTO an_prod_fam (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,ESCLUDILISTAMOV,VOCEDICOSTO,CONTOSTANDARDACQUISTI,CONTOSTANDARDVENDITE,TARIFFADOGANALE,MACROFAM,VOCEDIRICAVO,ESCLUDICALCPESONET,SCOMPARTO,MADEIN,ORIPREFEU,CENTRODICOSTO) VALUES"
            ' INUSE is always 0, and USERINUSE, PRGINUSE and STATO are always empty on insert.
            ' PWDATA comes from the database clock, not the client's.
            strSQL = strSQL & " (0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            ' The flag is written as the integer returned by Convert_BooleanToInt, not as a
            ' parameter.
            strSQL = strSQL & Utility.Convert_BooleanToInt(EscludiListaMov) & ","
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & Utility.Convert_BooleanToInt(EscludiCalcPesoNet) & ","
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            ' CStr on the enum gives its numeric value, which goes into the SQL text as a
            ' literal. That is why ORIPREFEU, like the two flags, has no parameter.
            strSQL = strSQL & CStr(OriPrefEu) & ","
            strSQL = strSQL & "?"
            strSQL += ")"

            ' The command is enlisted in the caller's transaction. ADO.NET rejects a command
            ' on a connection with a pending transaction unless that transaction is set on it.
            Dim CMD As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Concatenating with an empty string turns Nothing into "", so no parameter is
            ' ever bound as null. Missing values are stored as empty strings.
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CMD.Parameters.AddWithValue("@CODICE", Codice & "")
            CMD.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            CMD.Parameters.AddWithValue("@VOCEDICOSTO", VoceDiCosto & "")
            CMD.Parameters.AddWithValue("@CONTOSTANDARDACQUISTI", ContoStdAcquisti & "")
            CMD.Parameters.AddWithValue("@CONTOSTANDARDVENDITE", ContoStdVendite & "")
            CMD.Parameters.AddWithValue("@TARIFFADOGANALE", TariffaDoganale & "")
            CMD.Parameters.AddWithValue("@MACROFAM", macroFamiglia & "")
            CMD.Parameters.AddWithValue("@VOCEDIRICAVO", VoceDiRicavo & "")
            CMD.Parameters.AddWithValue("@SCOMPARTO", Scomparto & "")
            CMD.Parameters.AddWithValue("@MADEIN", MadeIn & "")
            CMD.Parameters.AddWithValue("@CENTRODICOSTO", CentroDiCosto & "")

            ' An insert must affect exactly one row. Any other count is logged and turned into
            ' False. The caller's transaction is left for the caller to roll back.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciFamiglia_" & Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica una famiglia a partire da una nuova connessione al database. Uso massivo di campi ricevuti per reset di quelli non inviati!
    ''' Non modifica contoriddata
    ''' </summary>
    ''' <remarks>PWDATA si valorizza automaticamente</remarks>
    Public Function ModificaFamiglia(ByVal Codice As String, ByVal Descrizione As String, ByVal EscludiListaMov As Boolean, _
                                      ByVal VoceDiCosto As String, ByVal ContoStdAcquisti As String, ByVal ContoStdVendite As String, ByVal TariffaDoganale As String, _
                                      ByVal macroFamiglia As String, ByVal VoceDiRicavo As String, ByVal EscludiCalcPesoNet As Boolean, _
                                      ByVal Scomparto As String, ByVal MadeIn As String, ByVal OriPrefEu As OriginePreferenziale, _
                                      ByVal CentrodiCosto As String) As Boolean
        Dim Conn As New OdbcConnection
        Dim TRANSAZIONE As OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            TRANSAZIONE = Conn.BeginTransaction

            If Not ModificaFamiglia(Conn, TRANSAZIONE, Codice, Descrizione, EscludiListaMov, VoceDiCosto, _
                                     ContoStdAcquisti, ContoStdVendite, TariffaDoganale, macroFamiglia, VoceDiRicavo, _
                                     EscludiCalcPesoNet, Scomparto, MadeIn, OriPrefEu, CentrodiCosto) Then
                ' As with the insert, a False from the inner update becomes an exception so
                ' the Catch rolls back and the caller gets False.
                Throw New Exception("er_ModificaFamiglia")
            End If

            TRANSAZIONE.Commit()
            Conn.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not TRANSAZIONE Is Nothing Then
                TRANSAZIONE.Rollback()
            End If
            Return False
        Finally
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica una famiglia merceologica su tabelle già aperte, quindi transazioni, connessioni, ecc.
    ''' ATTENZIONE: PWDATA si valorizza automaticamente!
    ''' </summary>
    ''' <param name="DBdata">Variabile di tipo OdbcConnection</param>
    ''' <param name="Codice">Codice famiglia</param>
    Public Function ModificaFamiglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal EscludiListaMov As Boolean, _
                                      ByVal VoceDiCosto As String, ByVal ContoStdAcquisti As String, ByVal ContoStdVendite As String, ByVal TariffaDoganale As String, _
                                      ByVal macroFamiglia As String, ByVal VoceDiRicavo As String, ByVal EscludiCalcPesoNet As Boolean, _
                                      ByVal Scomparto As String, ByVal MadeIn As String, ByVal OriPrefEu As OriginePreferenziale, _
                                      ByVal CentrodiCosto As String) As Boolean
        Try
            Dim strSQL As String

            strSQL = " UPDATE an_prod_fam"
            ' The timestamp is taken from the database on every update, like the insert, so
            ' client clock skew does not matter.
            strSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " PWUTENTE=?,"
            strSQL += " PWPROGRAMMA=?,"

            'anagrafe
            strSQL += " DESCRIZIONE=?,"
            ' Both flags are always rewritten. An unchanged value must be passed in again, or
            ' it will be overwritten.
            strSQL += " ESCLUDILISTAMOV=" & Utility.Convert_BooleanToInt(EscludiListaMov) & ","

            'dipendenze
            strSQL += " CENTRODICOSTO=?,"
            strSQL += " VOCEDICOSTO=?,"
            strSQL += " CONTOSTANDARDACQUISTI=?,"
            strSQL += " CONTOSTANDARDVENDITE=?,"
            strSQL += " TARIFFADOGANALE=?,"
            strSQL += " MACROFAM=?,"
            strSQL += " VOCEDIRICAVO=?,"

            'calcolo costi
            strSQL += " ESCLUDICALCPESONET=" & Utility.Convert_BooleanToInt(EscludiCalcPesoNet) & ","

            'altre info
            strSQL += " SCOMPARTO=?,"
            strSQL += " MADEIN=?,"
            ' There is no trailing comma here because the WHERE clause comes straight after.
            ' Any new column added after this one needs the comma moved.
            strSQL += " ORIPREFEU=" & CStr(OriPrefEu)

            'where
            strSQL += " WHERE CODICE=? AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            Dim CMD As New OdbcCommand(strSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            CMD.Parameters.AddWithValue("@CENTRODICOSTO", CentrodiCosto & "")
            CMD.Parameters.AddWithValue("@VOCEDICOSTO", VoceDiCosto & "")
            CMD.Parameters.AddWithValue("@CONTOSTANDARDACQUISTI", ContoStdAcquisti & "")
            CMD.Parameters.AddWithValue("@CONTOSTANDARDVENDITE", ContoStdVendite & "")
            CMD.Parameters.AddWithValue("@TARIFFADOGANALE", TariffaDoganale & "")
            CMD.Parameters.AddWithValue("@MACROFAM", macroFamiglia & "")
            CMD.Parameters.AddWithValue("@VOCEDIRICAVO", VoceDiRicavo & "")
            CMD.Parameters.AddWithValue("@SCOMPARTO", Scomparto & "")
            CMD.Parameters.AddWithValue("@MADEIN", MadeIn & "")
            ' CODICE and DITTA are added last because their ? marks are the ones in the WHERE
            ' clause, after all the SET placeholders.
            CMD.Parameters.AddWithValue("@CODICE", Codice & "")
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Exactly one row must be affected. Zero rows (unknown code) or several rows both
            ' end in the Catch. That logs the error and returns False without rolling back, so
            ' the caller owns the rollback.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("ER_ModificaFamiglia_" & Codice)
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the row the enumerator is currently on, so the caller must already have called
    ''' MoveNext. Any column that cannot be converted to its field makes the whole result
    ''' Nothing, not a partial structure.
    ''' </summary>
    Private Function RiempiStrutturaClasseMerceologica(ByVal RigheDati As IEnumerator(Of DataRow)) As ClasseMerceologica
        Try
            With RiempiStrutturaClasseMerceologica
                .Codice = RigheDati.Current.Item("CODICE")
                .Descrizione = RigheDati.Current.Item("DESCRIZIONE")
                .ContoStdAcquisti = RigheDati.Current.Item("CONTOSTANDARDACQUISTI")
                .ContoStdVendite = RigheDati.Current.Item("CONTOSTANDARDVENDITE")
                .CentroDiCosto = RigheDati.Current.Item("CENTRODICOSTO")
                .VoceDiCosto = RigheDati.Current.Item("VOCEDICOSTO")
                .VoceDiRicavo = RigheDati.Current.Item("VOCEDIRICAVO")
                .TariffaDoganale = RigheDati.Current.Item("TARIFFADOGANALE")
                .RagCls = RigheDati.Current.Item("RAGCLS")
                .MadeIn = RigheDati.Current.Item("MADEIN")
                .OriPrefEU = RigheDati.Current.Item("ORIPREFEU")
            End With

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Effettua le connessioni per recuperare la struttura di una classe merceologica
    ''' </summary>
    Public Function RecuperaClasseMerceologica(ByVal Codice As String) As ClasseMerceologica
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ' No transaction is passed, so this read runs outside any transaction on a
            ' connection opened only for it.
            RecuperaClasseMerceologica = RecuperaClasseMerceologica(Conn, Nothing, Codice)
            Conn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupero la struttura della classe merceologica su tabelle già aperte in consultazione
    ''' </summary>
    ''' <param name="DBdata">Variabile di tipo OdbcConnection</param>
    ''' <param name="Codice">Codice di tipo stringa</param>
    ''' <returns> ClasseMerceologica</returns>
    Public Function RecuperaClasseMerceologica(ByRef DBdata As OdbcConnection, ByVal Codice As String) As ClasseMerceologica
        Try
            ' This overload passes no transaction, so it is meant for connections with no
            ' transaction pending.
            Return RecuperaClasseMerceologica(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera la struttura di una classe merceologica su tabelle e transazioni già aperte
    ''' </summary>
    ''' <param name="DBdata">Variabile di tipo OdbcConnection</param>
    ''' <param name="DBdataTran">Variabile di tipo OdbcTransaction</param>
    ''' <param name="Codice">Codice della classe merceologica da recuperare</param>
    Public Function RecuperaClasseMerceologica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As ClasseMerceologica
        Try
            Dim StrSQL As String
            ' Rows with a null or empty DITTA are shared by every company and are read
            ' together with the current company's rows. Apostrophes in the code are doubled so
            ' a code containing one still matches.
            StrSQL = "SELECT * FROM an_prod_clsme WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE='" & Replace(Codice, "'", "''") & "'"
            Dim RIGHE As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSQL, Nothing)
            ' A Nothing enumerator means the query itself failed, unlike an empty result. It
            ' is raised so the SQL text ends up in the log.
            If RIGHE Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & StrSQL)
            Else
                ' Only the last row read is kept. When a shared row and a company row share
                ' the code, which one wins depends on row order, and the query has no ORDER
                ' BY. If no row matches, the return variable is never assigned and its default
                ' value is returned.
                Do While RIGHE.MoveNext
                    RecuperaClasseMerceologica = RiempiStrutturaClasseMerceologica(RIGHE)
                Loop
            End If

            Return RecuperaClasseMerceologica

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutto il contenuto, la lista delle classi merceologiche esistenti
    ''' </summary>
    ''' <returns> Hash delle classi merceologiche</returns>
    Public Function RecuperaListaClassiMerceologiche() As Hashtable
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            RecuperaListaClassiMerceologiche = RecuperaListaClassiMerceologiche(Conn, Nothing)
            Conn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when the inner call or Close itself threw before the
            ' normal close.
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Effettua le connessioni per recuperare la lista classi merceologiche su tabelle già aperte in consultazione
    ''' </summary>
    ''' <param name="DBdata">Variabile di tipo OdbcConnection</param>
    ''' <returns>Hash delle classi merceologiche </returns>
    Public Function RecuperaListaClassiMerceologiche(ByRef DBdata As OdbcConnection) As Hashtable
        Try
            ' This overload also passes no transaction. Use the three-argument overload when
            ' DBdata has one open.
            Return RecuperaListaClassiMerceologiche(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista delle classi merceologiche su tabelle e transazioni già aperte.
    ''' </summary>
    ''' <param name="DBdata">database su cui avviene la transazione</param>
    ''' <param name="DBdataTran">transazione che si sta eseguendo</param>
    ''' <returns>Hashtable della lista.</returns>
    Public Function RecuperaListaClassiMerceologiche(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Hashtable
        Try
            Dim ListaClassiMerceotemp As New Hashtable
            Dim StrSQL As String
            Dim aritem As ClasseMerceologica

            'costruisco la lista.......
            StrSQL = "SELECT * FROM an_prod_clsme WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim RIGHE As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSQL, Nothing)
            If RIGHE Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & StrSQL)
            Else
                Do While RIGHE.MoveNext
                    aritem = RiempiStrutturaClasseMerceologica(RIGHE)
                    ' If a code exists both as a shared row (empty or null DITTA) and as a
                    ' row for the current company, the company row is kept. An entry can
                    ' also be Nothing if its row could not be read.
                    If Not ListaClassiMerceotemp.ContainsKey(RIGHE.Current.Item("CODICE")) OrElse Convert.ToString(RIGHE.Current.Item("DITTA")) = Login.Azienda & "" Then
                        ListaClassiMerceotemp(RIGHE.Current.Item("CODICE")) = aritem
                    End If
                Loop
            End If
            Return ListaClassiMerceotemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Sottogruppi"

    ''' <summary>
    ''' Riempe la struttura Sottogruppo con i valori della riga recuperata in una select.
    ''' </summary>
    ''' <param name="RigheDati">Righe della select, posizionate sulla riga da leggere.</param>
    Public Function RiempiStrutturaSottoGruppo(ByVal RigheDati As IEnumerator(Of DataRow)) As Sottogruppo
        ' Same precondition as for classes: the enumerator must be on a row. One column that
        ' fails to convert makes the result Nothing.
        Try
            With RiempiStrutturaSottoGruppo
                .Inuse = RigheDati.Current.Item("INUSE")
                .UserInuse = RigheDati.Current.Item("USERINUSE")
                .PrgInuse = RigheDati.Current.Item("PRGINUSE")
                .PWData = RigheDati.Current.Item("PWDATA")
                .PWUtente = RigheDati.Current.Item("PWUTENTE")
                .PWProgramma = RigheDati.Current.Item("PWPROGRAMMA")
                .Ditta = RigheDati.Current.Item("DITTA")
                .Stato = RigheDati.Current.Item("STATO")
                .Codice = RigheDati.Current.Item("CODICE")
                .Descrizione = RigheDati.Current.Item("DESCRIZIONE")
                .EscludiListaMov = RigheDati.Current.Item("ESCLUDILISTAMOV")
                .UtilizzaRAE = RigheDati.Current.Item("UTILIZZARAE")
                .CategRae = RigheDati.Current.Item("CATEGRAE")
                .TipologiaImballaggio = RigheDati.Current.Item("TIPOLOGIAIMBALLAGGIO")
                .TariffaDoganale = RigheDati.Current.Item("TARIFFADOGANALE")
                ' The column is read as USAASDR.
                .UsaAdr = RigheDati.Current.Item("USAASDR")
                .CategAdr = RigheDati.Current.Item("CATEGADR")
                .CodMacroStgr = RigheDati.Current.Item("MACROSTGR")
                .CodONU = RigheDati.Current.Item("CODONU")
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di un Sottogruppo, a partire da una nuova connessione.
    ''' </summary>
    ''' <param name="Codice">Codice Sottogruppo.</param>
    ''' <returns>Struttura Sottogruppo </returns>
    Public Function RecuperaSottoGruppo(ByVal Codice As String) As Sottogruppo
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ' The connection is opened only for this read and no transaction is started.
            RecuperaSottoGruppo = RecuperaSottoGruppo(Conn, Nothing, Codice)
            Conn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di un Sottogruppo, su tabelle già aperte.
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection</param>
    ''' <param name="Codice">Codice Sottogruppo.</param>
    ''' <returns>Struttura Sottogruppo</returns>
    Public Function RecuperaSottoGruppo(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Sottogruppo
        Try
            ' This overload passes no transaction. With a pending transaction on DBdata, use
            ' the overload that takes it.
            Return RecuperaSottoGruppo(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di un Sottogruppo, su tabelle e transazioni già aperte.
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection</param>
    ''' <param name="DBdataTran">OdbcTransaction</param>
    ''' <param name="Codice">Codice Sottogruppo.</param>
    ''' <returns>Struttura Sottogruppo</returns>
    Public Function RecuperaSottoGruppo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Sottogruppo
        Try
            Dim StrSQL As String
            ' Same company filter as for classes: shared rows with an empty or null DITTA are
            ' included, and apostrophes in the code are doubled.
            StrSQL = "SELECT * FROM an_prod_stgr WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE='" & Replace(Codice, "'", "''") & "'"
            Dim RIGHE As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSQL, Nothing)
            If RIGHE Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & StrSQL)
            Else
                ' Same last-row-wins rule as for classes. With no matching row, the default
                ' value of the return variable is returned.
                Do While RIGHE.MoveNext
                    RecuperaSottoGruppo = RiempiStrutturaSottoGruppo(RIGHE)
                Loop
            End If

            Return RecuperaSottoGruppo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutto il contenuto, la lista dei soottogruppi, a partire da una nuova connessione.
    ''' </summary>
    ''' <returns>Hashtable </returns>
    Public Function RecuperaListaSottogruppi(ByVal FiltraEscludiListaMov As BooleanFilter) As Hashtable
        Dim Conn As New OdbcConnection
        Try
            ' Canali connessione al database aziendale.
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ' The filter is passed through unchanged. notdefined returns every subgroup
            ' regardless of ESCLUDILISTAMOV.
            RecuperaListaSottogruppi = RecuperaListaSottogruppi(Conn, Nothing, FiltraEscludiListaMov)
            Conn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutto il contenuto, la lista dei soottogruppi, su tabelle già aperte.
    ''' </summary>
    ''' <returns>HasTable</returns>
    Public Function RecuperaListaSottogruppi(ByRef DBdata As OdbcConnection, ByVal FiltraEscludiListaMov As BooleanFilter) As Hashtable
        Try
            ' This overload reads without a transaction. Use the three-argument overload
            ' inside one.
            Return RecuperaListaSottogruppi(DBdata, Nothing, FiltraEscludiListaMov)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutto il contenuto, la lista dei soottogruppi, su tabelle e transazioni già aperte.
    ''' </summary>
    ''' <returns>HasTable</returns>
    Public Function RecuperaListaSottogruppi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FiltraEscludiListaMov As BooleanFilter) As Hashtable
        Try
            Dim ListaSottogruppi As New Hashtable
            Dim StrSQL As String

            ' Costruisco la lista...
            StrSQL = "SELECT * FROM an_prod_stgr WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' BooleanFilter.notdefined means no filter on ESCLUDILISTAMOV. Any other value is
            ' written as its numeric enum value, so those values must match what the column
            ' stores.
            If Not FiltraEscludiListaMov = BooleanFilter.notdefined Then
                StrSQL = StrSQL & " AND ESCLUDILISTAMOV=" & CStr(FiltraEscludiListaMov)
            End If
            Dim RIGHE As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSQL, Nothing)
            If RIGHE Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & StrSQL)
            Else
                Do While RIGHE.MoveNext
                    ' Mette struttura dentro alla collezione. A code that exists both as a shared
                    ' row and as a row of the current company keeps the company row.
                    If Not ListaSottogruppi.ContainsKey(RIGHE.Current.Item("CODICE")) OrElse Convert.ToString(RIGHE.Current.Item("DITTA")) = Login.Azienda & "" Then
                        ListaSottogruppi(RIGHE.Current.Item("CODICE")) = RiempiStrutturaSottoGruppo(RIGHE)
                    End If
                Loop
            End If
            Return ListaSottogruppi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce nuovo Sottogruppo, a partire da una nuova connessione.
    ''' </summary>
    ''' <param name="Codice">Codice sottogruppo</param>
    ''' <returns>Boolean</returns>
    Public Function InserisciSottoGruppo(ByVal Codice As String, ByVal Descrizione As String, ByVal EscludiListaMov As Boolean,
                                         ByVal CategRae As String, ByVal TipologiaImballaggio As String, ByVal UtilizzaRAE As UtilizzaRae,
                                         ByVal TariffaDoganale As String, ByVal UsaDitta As Boolean, ByVal CodMacroSottoGruppo As String,
                                         ByVal CodONU As String) As Boolean
        Dim Conn As New OdbcConnection
        Dim TRANSAZIONE As OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            TRANSAZIONE = Conn.BeginTransaction

            If Not InserisciSottoGruppo(Conn, TRANSAZIONE, Codice, Descrizione, EscludiListaMov,
                                        CategRae, TipologiaImballaggio, UtilizzaRAE, TariffaDoganale,
                                        UsaDitta, CodMacroSottoGruppo, CodONU) Then
                ' A False from the inner insert is raised so the Catch rolls back the
                ' transaction opened here.
                Throw New Exception("er_InserisciSottoGruppo")
            End If

            TRANSAZIONE.Commit()
            Conn.Close()

            Return True

        Catch ex As Exception
            ' Rollback happens before logging here. The order does not change the result,
            ' because the connection is closed in Finally either way.
            If Not TRANSAZIONE Is Nothing Then
                TRANSAZIONE.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try
    End Function

#End Region

End Class
