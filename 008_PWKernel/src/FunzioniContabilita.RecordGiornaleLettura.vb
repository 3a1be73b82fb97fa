Imports System.Web
Imports System.Data.Odbc
Imports TelnoVan
Partial Public Class FunzioniContabilita

#Region "Funzione di ricerca di un record dalla chiave della tabella giornale-Lg-del db contabile"

    ''' <summary>
    ''' Maps the row the enumerator is on now, so the caller must already have called MoveNext and
    ''' got True. Several column names differ from the property names (NUMRREG feeds NumRegRow,
    ''' MODALITAPAGAMENTO feeds CodModPag, KREGCOLLAUTO feeds KRegCollegatoAuto). Any missing column
    ''' or failed conversion is logged and gives Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRecordGiornale(ByVal RigheDati As System.Collections.IEnumerator) As RecordGiornale
        Try
            Dim myRow As RecordGiornale
            myRow = New RecordGiornale With {
                          .PWUtente = RigheDati.Current("PWUTENTE"), .Chiave = RigheDati.Current("CHIAVE"), .SegnoRecord = RigheDati.Current("SEGNORECORD"), .MovProvv = RigheDati.Current("MOVPROVVI"), .NumReg = RigheDati.Current("NUMREG"), .NumRegRow = RigheDati.Current("NUMRREG"), .CausCont = RigheDati.Current("CAUSCONT"), .TipoRiga = RigheDati.Current("TIPORIGA"), .DescRiga = RigheDati.Current("DESCRIGA"), .Valuta = RigheDati.Current("VALUTA"), .ImportoMov = RigheDati.Current("IMPORTOMOV"), .ImportoMovValAz = RigheDati.Current("IMPORTOMOVVALAZ"), .Cambio = RigheDati.Current("CAMBIO"), .CodConto = RigheDati.Current("CODCONTO"), .DescConto = RigheDati.Current("DESCCONTO"), .DataDoc = RigheDati.Current("DATADOC"), .NumDoc = RigheDati.Current("NUMDOC"), .AnnoGiornale = RigheDati.Current("ANNOGIORNALE"), .AnnoCoge = RigheDati.Current("ANNOCOGE"), .DataRegistrazione = RigheDati.Current("DATAREGISTRAZIONE"), .DataCompetenza = RigheDati.Current("DATACOMPETENZA"), .CodModPag = RigheDati.Current("MODALITAPAGAMENTO"), .KFatt = RigheDati.Current("KFATT"), .NumPrIva = RigheDati.Current("NUMPRIVA"), .NumSDI = RigheDati.Current("NUMSDI"), .CodIva = RigheDati.Current("CODICEIVA"), .CodRegIva = RigheDati.Current("CODREGIVA"), .TipoRegIva = RigheDati.Current("TIPOREGISTRO"), .ImponibileMov = RigheDati.Current("IMPONIBILEMOV"), .ImpostaMov = RigheDati.Current("IMPOSTAMOV"), .ImponibileMovValAz = RigheDati.Current("IMPONIBILEMOVVALAZ"), .ImpostaMovValAz = RigheDati.Current("IMPOSTAMOVVALAZ"),
                          .StatoReg = RigheDati.Current("STATOREG"), .PercIndetr = RigheDati.Current("PERCINDETR"), .KregTestata = RigheDati.Current("KREGTESTATA"), .NumRigaGiornaleIva = RigheDati.Current("NUMRIGAGIORNALEIVA"), .NumRigaGiornale = RigheDati.Current("NUMRIGAGIORNALE"), .UsaRatRis = RigheDati.Current("USARATRIS"), .SezRegistrazione = RigheDati.Current("SEZREG"), .InfoCespite = RigheDati.Current("INFOCESP"), .PwInUser = RigheDati.Current("PWINUSER"), .PwInDate = RigheDati.Current("PWINDATE"), .LastPWModDate = RigheDati.Current("LASTPWMODDATE"), .LastPWModUsr = RigheDati.Current("LASTPWMODUSR"), .KConfRegAuto = RigheDati.Current("KCONFREGAUTO"), .CodContatoreProtocollo = RigheDati.Current("CODICECONTNUMPROTO"), .KRegCollegatoAuto = RigheDati.Current("KREGCOLLAUTO"), .ListaChiaviGiroDaRiceEmett = RigheDati.Current("LISTAKGIRORICE")
                          }
            Return myRow
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per la ricerca di un tracciato in base alla sua chiave
    ''' </summary>
    ''' <param name="Chiave">Chiave del record da cercare</param>
    ''' <returns>Ritorna la struttura del tracciato</returns>
    Public Function RecuperaRecordGiornale(ByVal Chiave As Integer) As RecordGiornale
        ' Opens a private connection from Login.DBAziendaString and always closes it in Finally,
        ' including when the query fails.
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Me.Login.DBAziendaString

            DBDati.Open()
            Dim Result As RecordGiornale = RecuperaRecordGiornale(DBDati, Nothing, Chiave)
            DBDati.Close()
            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Funzione per la ricerca di un tracciato in base alla sua chiave
    ''' </summary>
    ''' <param name="DBdata">DataBase su cui eseguire la query</param>
    ''' <param name="Chiave">Chiave del record da cercare</param>
    ''' <returns>Ritorna la struttura del tracciato</returns>
    Public Function RecuperaRecordGiornale(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RecordGiornale
        Try
            Return RecuperaRecordGiornale(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core lookup. The other overloads delegate here. The caller owns DBdata and it stays open.
    ''' DBdataTran may be Nothing when no transaction is in progress.
    ''' </summary>
    Public Function RecuperaRecordGiornale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RecordGiornale
        Try
            Dim myrow As New RecordGiornale
            Dim MySql As String = "SELECT * FROM dt_coge_lg WHERE " & " CHIAVE=" & Chiave
            Dim cm As OdbcCommand
            ' A command on a connection with a pending local transaction must carry that
            ' transaction, or ADO.NET refuses to run it. That is why the command is rebuilt with
            ' DBdataTran when one is given.
            cm = New OdbcCommand(MySql, DBdata)
            If DBdataTran IsNot Nothing Then
                cm = New OdbcCommand(MySql, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim MyRowTipi As IEnumerator = dt.Rows.GetEnumerator
            ' If no row matches, the empty RecordGiornale created above is returned, not Nothing.
            ' Nothing means an error, either here or in the row mapping. If several rows matched,
            ' the last one read would win.
            Do While MyRowTipi.MoveNext
                myrow = RiempiStrutturaRecordGiornale(MyRowTipi)
            Loop
            Return myrow

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per verificare l'esistenza di un record ricercato per chiave
    ''' </summary>
    ''' <param name="Chiave">Chiave del record da cercare</param>
    Public Function TrovaRecordGiornale(ByVal Chiave As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString

            DBData.Open()
            ' The result is computed before Finally runs, so the connection closes only after the
            ' count is read.
            Return TrovaRecordGiornale(DBData, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Died
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione per verificare l'esistenza di un record 
    ''' </summary>
    ''' <param name="DBdata">DataBase su cui eseguire la query</param>
    ''' <param name="Chiave">Chiave del record da cercare</param>
    Public Function TrovaRecordGiornale(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return TrovaRecordGiornale(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Died
        End Try
    End Function

    ''' <summary>
    ''' Returns NotEsiste for a count of 0 and Esiste for 1 or more. Died is returned for any
    ''' exception and for a result that is neither.
    ''' </summary>
    Public Function TrovaRecordGiornale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Dim MySql As String = "SELECT COUNT(*) FROM dt_coge_lg WHERE " & " CHIAVE=" & Chiave
            Dim cm As New OdbcCommand(MySql, DBdata, DBdataTran)
            If cm.ExecuteScalar = 0 Then
                Return TelnoVan.TelnoVan.stResult.NotEsiste
            ElseIf cm.ExecuteScalar > 0 Then
                Return TelnoVan.TelnoVan.stResult.Esiste
            Else
                Return TelnoVan.TelnoVan.stResult.Died
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Died
        End Try
    End Function

    ''' <summary>
    ''' Funzione per eseguire la ricerca della lista dei record del giornale, in base alla KRegCont della testata
    ''' </summary>
    ''' <param name="KRegCont">KRegCont da cercare nella tabella giornale</param>
    ''' <param name="TipoRiga">Identifica la lista dei tipi di riga da considerare. Se mancante considera tutti i record della KRegCont</param>
    ''' <remarks>TipoRiga. Una lista di caratteri di TP presenti tra quelli in elenco, separati da virgola (D,I,E,0,1,2,3,4). Ad esempio per trovare tutte le testate si deve specificare "D,I,E". Notare l'assenza della S che è la testata nella tabella Testa del giornale IVA, e non è inclusa in queste testate.</remarks>
    Public Function RecuperaListaRecordDaKRegistrazione(ByVal KRegCont As Integer, Optional ByVal TipoRiga As String = "") As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString

            DBData.Open()
            Dim Result As New ArrayList
            ' The list from the core overload is passed back as is. It is Nothing if the query
            ' failed, even though the connection here opened.
            Result = RecuperaListaRecordDaKRegistrazione(DBData, Nothing, KRegCont, TipoRiga)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione per eseguire la ricerca della lista dei record del giornale, in base alla KRegCont della testata
    ''' </summary>
    ''' <param name="DBdata">DataBase su cui eseguire la query</param>
    ''' <param name="KRegCont">KRegCont da cercare nella tabella giornale</param>
    ''' <param name="TipoRiga">Identifica la lista dei tipi di riga da considerare. Se mancante considera tutti i record della KRegCont</param>
    ''' <remarks>TipoRiga. Una lista di caratteri di TP presenti tra quelli in elenco, separati da virgola (D,I,E,0,1,2,3,4). Ad esempio per trovare tutte le testate si deve specificare "D,I,E". Notare l'assenza della S che è la testata nella tabella Testa del giornale IVA, e non è inclusa in queste testate.</remarks>
    Public Function RecuperaListaRecordDaKRegistrazione(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer, Optional ByVal TipoRiga As String = "") As ArrayList
        Try
            Return RecuperaListaRecordDaKRegistrazione(DBdata, Nothing, KRegCont, TipoRiga)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core list query for a registration header key. The caller owns DBdata, and DBdata is never
    ''' reassigned despite ByRef.
    ''' </summary>
    Public Function RecuperaListaRecordDaKRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer, Optional ByVal TipoRiga As String = "") As ArrayList
        Try
            Dim myArray As New ArrayList
            Dim Parametri As New List(Of String)
            Dim MySql As String = "SELECT * FROM dt_coge_lg WHERE  "
            ' Active rows only. A row is active when STATO is empty or NULL. A row with no DITTA
            ' is visible to every company, and the other rows only to the logged-in one.
            MySql = MySql & " (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                      & " AND (STATO IS NULL OR STATO='')"
            ' A missing company becomes "" so the parameter is never null. With "" only rows with
            ' no DITTA can match.
            Parametri.Add(If(Login.Azienda, ""))
            MySql = MySql & " AND KREGTESTATA=" & KRegCont
            ' An empty or Nothing TipoRiga adds no type filter, so every active row of the
            ' registration is returned.
            If If(TipoRiga, "").Trim <> "" Then
                ' Only the whole string is trimmed. Each item keeps its own spaces, so "D, I"
                ' passes " I" as the second value.
                Dim Tipi() As String = If(TipoRiga, "").Trim.Split(","c)
                ' ODBC markers are positional, so values must be added in marker order: company
                ' first, then the row types. For example, "D,I,E" adds " AND TIPORIGA IN (?,?,?)"
                ' with parameters [Azienda, "D", "I", "E"].
                MySql = MySql & " AND TIPORIGA IN (" & String.Join(",", Enumerable.Repeat("?", Tipi.Length)) & ")"
                Parametri.AddRange(Tipi)
            End If
            ' Rows come back in registration and row-number order.
            MySql = MySql & " ORDER BY NUMREG,NUMRREG"
            Dim cm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(MySql, DBdata)
            Else
                cm = New OdbcCommand(MySql, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                ' The "?" name is ignored by the ODBC provider. Only the order of Add calls binds
                ' values to markers.
                cm.Parameters.AddWithValue("?", Valore)
            Next
            Dim da As New OdbcDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim MyRowTipi As IEnumerator = dt.Rows.GetEnumerator
            Do While MyRowTipi.MoveNext
                ' A row that fails mapping is added as Nothing, so the list always has one item
                ' per row read. An empty list means no match, and Nothing means the query failed.
                myArray.Add(RiempiStrutturaRecordGiornale(MyRowTipi))
            Loop
            Return myArray
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per eseguire la ricerca della lista dei record del giornale, in base alla KFatt della fattura contabilizzata
    ''' </summary>
    ''' <param name="Kfatt">KFatt da cercare nella tabella giornale</param>
    ''' <param name="TipoCausale">posizione e dati relativi alla causale da ricercare</param>
    ''' <remarks>Utilizzata tutti i record del giornale che hanno il CausCont con la causale indicata, per la Kfatt indicata</remarks>
    Public Function RecuperaListaRecordDaKFatt(ByVal Kfatt As Integer, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleContabile) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString

            DBData.Open()
            Dim Result As New ArrayList
            ' Errors inside the core overload are already logged there. This level logs only
            ' connection failures.
            Result = RecuperaListaRecordDaKFatt(DBData, Nothing, Kfatt, TipoCausale)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione per eseguire la ricerca della lista dei record del giornale, in base alla KFatt della fattura contabilizzata
    ''' </summary>
    ''' <param name="DBdata">DataBase su cui eseguire la query</param>
    ''' <param name="Kfatt">KFatt da cercare nella tabella giornale</param>
    ''' <param name="TipoCausale">posizione e dati relativi alla causale da ricercare</param>
    ''' <remarks>Utilizzata tutti i record del giornale che hanno il CausCont con la causale indicata, per la Kfatt indicata</remarks>
    Public Function RecuperaListaRecordDaKFatt(ByRef DBdata As OdbcConnection, ByVal Kfatt As Integer, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleContabile) As ArrayList
        Try
            Return RecuperaListaRecordDaKFatt(DBdata, Nothing, Kfatt, TipoCausale)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core list query for an invoice. It returns only active rows of that invoice whose reason
    ''' belongs to TipoCausale. It runs the reason lookup on the same connection and transaction.
    ''' </summary>
    Public Function RecuperaListaRecordDaKFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kfatt As Integer, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleContabile) As ArrayList
        Try
            Dim FunzioniAnags As New FunzioniAnagrafiche(Me.Login)
            Dim myArray As New ArrayList
            Dim Parametri As New List(Of String)
            Dim MySql As String = "SELECT * FROM dt_coge_lg WHERE  "
            MySql = MySql & " (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                      & " AND (STATO IS NULL OR STATO='')"
            Parametri.Add(If(Login.Azienda, ""))
            ' Kfatt is an Integer, so it is concatenated as digits. Only the company and the
            ' reasons go through parameters.
            MySql = MySql & " AND KFATT=" & Kfatt
            ' The accounting reasons for TipoCausale come as one comma-separated string. If that
            ' string is empty, Split yields one empty item and the filter becomes CAUSCONT IN
            ' (''). If it is Nothing, Split throws and the method returns Nothing.
            Dim Causali() As String = FunzioniAnags.RecuperaCausaliContabiliDaTipo(DBdata, DBdataTran, "", TipoCausale).Split(","c)
            ' One marker per reason, after the company marker. Two reasons give " AND CAUSCONT IN
            ' (?,?)" with parameters [Azienda, reason1, reason2].
            MySql = MySql & " AND CAUSCONT IN (" & String.Join(",", Enumerable.Repeat("?", Causali.Length)) & ")"
            Parametri.AddRange(Causali)
            MySql = MySql & " ORDER BY NUMREG,NUMRREG"
            Dim cm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(MySql, DBdata)
            Else
                cm = New OdbcCommand(MySql, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                cm.Parameters.AddWithValue("?", Valore)
            Next
            Dim da As New OdbcDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim MyRowTipi As IEnumerator = dt.Rows.GetEnumerator
            Do While MyRowTipi.MoveNext
                myArray.Add(RiempiStrutturaRecordGiornale(MyRowTipi))
            Loop
            Return myArray
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per eseguire la ricerca della lista dei record del giornale, Con registrazione collegata (KRegCollAuto) alla testata
    ''' </summary>
    ''' <param name="KRegCont">KRegCont da cercare nella tabella giornale</param>
    ''' <param name="TipoRiga">Identifica la lista dei tipi di riga da considerare. Se mancante considera tutti i record della KRegCont</param>
    ''' <remarks>TipoRiga. Una lista di caratteri di TP presenti tra quelli in elenco, separati da virgola (D,I,E,0,1,2,3,4). Ad esempio per trovare tutte le testate si deve specificare "D,I,E". Notare l'assenza della S che è la testata nella tabella Testa del giornale IVA, e non è inclusa in queste testate.</remarks>
    Public Function RecuperaListaRecordDaKRegCollAuto(ByVal KRegCont As Integer, Optional ByVal TipoRiga As String = "") As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString

            DBData.Open()
            Dim Result As New ArrayList
            Result = RecuperaListaRecordDaKRegCollAuto(DBData, Nothing, KRegCont, TipoRiga)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione per eseguire la ricerca della lista dei record del giornale, Con registrazione collegata (KRegCollAuto) alla testata
    ''' </summary>
    ''' <param name="DBdata">DataBase su cui eseguire la query</param>
    ''' <param name="KRegCont">KRegCont da cercare nella tabella giornale</param>
    ''' <param name="TipoRiga">Identifica la lista dei tipi di riga da considerare. Se mancante considera tutti i record della KRegCont</param>
    ''' <remarks>TipoRiga. Una lista di caratteri di TP presenti tra quelli in elenco, separati da virgola (D,I,E,0,1,2,3,4). Ad esempio per trovare tutte le testate si deve specificare "D,I,E". Notare l'assenza della S che è la testata nella tabella Testa del giornale IVA, e non è inclusa in queste testate.</remarks>
    Public Function RecuperaListaRecordDaKRegCollAuto(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer, Optional ByVal TipoRiga As String = "") As ArrayList
        Try
            Return RecuperaListaRecordDaKRegCollAuto(DBdata, Nothing, KRegCont, TipoRiga)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same filters, parameter order and ordering as RecuperaListaRecordDaKRegistrazione. Only the
    ''' key column differs.
    ''' </summary>
    Public Function RecuperaListaRecordDaKRegCollAuto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer, Optional ByVal TipoRiga As String = "") As ArrayList
        Try
            Dim myArray As New ArrayList
            Dim Parametri As New List(Of String)
            Dim MySql As String = "SELECT * FROM dt_coge_lg WHERE  "
            MySql = MySql & " (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                      & " AND (STATO IS NULL OR STATO='')"
            Parametri.Add(If(Login.Azienda, ""))
            ' Filters on KREGCOLLAUTO, the registration automatically linked to KRegCont, not on
            ' KREGTESTATA. It returns rows of other registrations that point to this one.
            MySql = MySql & " AND KREGCOLLAUTO=" & KRegCont
            If If(TipoRiga, "").Trim <> "" Then
                Dim Tipi() As String = If(TipoRiga, "").Trim.Split(","c)
                MySql = MySql & " AND TIPORIGA IN (" & String.Join(",", Enumerable.Repeat("?", Tipi.Length)) & ")"
                Parametri.AddRange(Tipi)
            End If
            MySql = MySql & " ORDER BY NUMREG,NUMRREG"
            Dim cm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(MySql, DBdata)
            Else
                cm = New OdbcCommand(MySql, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                cm.Parameters.AddWithValue("?", Valore)
            Next
            Dim da As New OdbcDataAdapter(cm)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim MyRowTipi As IEnumerator = dt.Rows.GetEnumerator
            Do While MyRowTipi.MoveNext
                myArray.Add(RiempiStrutturaRecordGiornale(MyRowTipi))
            Loop
            Return myArray
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
