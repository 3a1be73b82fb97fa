' Reads lines of in-transit purchase orders from dt_ordacq_tran and manages a per-supplier lock
' row in dt_ordacq_blkt that decides whether a supplier's card opens for editing or read-only.
' Each reading operation comes in three overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection and passes Nothing as the transaction, and
' one takes a connection plus an optional transaction and does the work. The lock operations come
' in pairs, where the outer one opens a connection and its own transaction and commits or rolls
' back around the worker. Every catch block logs through Utility.LogRecord and returns Nothing or
' False instead of rethrowing, so callers detect failure from the return value. Readers map each
' row through RiempiStrutturaRigaOrdineAcquistoInTransito, optionally attaching notes from
' PrelevaNoteRigaInTransito, and ImpostaModalitaOrdineInTransito combines Utility.IsDBRecordLock
' with the lock and unlock functions.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniAcquisto

#Region "Ordine In Transito"

    ''' <summary>
    ''' Opens a dedicated connection for one lookup, delegates to the worker overload with no
    ''' transaction and closes it again; any failure is logged and yields Nothing.
    ''' </summary>
    Public Function RecuperaRigaOrdineAcquistoInTransitoDaFornitoreProdottoCommessaStazionePrezzo(ByVal CodiceFornitore As String, ByVal CodiceProdotto As String, ByVal CodiceCommessa As String, ByVal ChiaveStazione As Integer, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As StatoConfermaPrezzo) As RigaOrdineInTransito
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim RetValue As RigaOrdineInTransito

            RetValue = RecuperaRigaOrdineAcquistoInTransitoDaFornitoreProdottoCommessaStazionePrezzo(DBData, Nothing, CodiceFornitore, CodiceProdotto, CodiceCommessa, ChiaveStazione, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz)

            DBData.Close()
            Return RetValue

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Runs when an exception skipped the Close above, so the connection opened here is
            ' closed on every path.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection stays
    ''' open and owned by the caller.
    ''' </summary>
    Public Function RecuperaRigaOrdineAcquistoInTransitoDaFornitoreProdottoCommessaStazionePrezzo(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceFornitore As String, ByVal CodiceProdotto As String, ByVal CodiceCommessa As String, ByVal ChiaveStazione As Integer, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As StatoConfermaPrezzo) As RigaOrdineInTransito
        Try
            Return RecuperaRigaOrdineAcquistoInTransitoDaFornitoreProdottoCommessaStazionePrezzo(DBdata, Nothing, CodiceFornitore, CodiceProdotto, CodiceCommessa, ChiaveStazione, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the line matching exactly on supplier, product, job, station, price, all nine
    ''' discounts and the price-confirmation state, and only for the current company, unlike the
    ''' other readers here that also accept blank or null DITTA.
    ''' </summary>
    Public Function RecuperaRigaOrdineAcquistoInTransitoDaFornitoreProdottoCommessaStazionePrezzo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceFornitore As String, ByVal CodiceProdotto As String, ByVal CodiceCommessa As String, ByVal ChiaveStazione As Integer, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As StatoConfermaPrezzo) As RigaOrdineInTransito
        Try
            Dim QueryString As String
            Dim myStruct As New RigaOrdineInTransito
            Dim objCMD As Odbc.OdbcCommand
            Dim objDAP As Odbc.OdbcDataAdapter
            Dim objDT As DataTable

            QueryString = ""

            ' Reset so that, when no row matches, the function returns the Nothing value of
            ' RigaOrdineInTransito rather than a filled line.
            myStruct = Nothing

            'Costruisco la query
            QueryString = "SELECT * FROM dt_ordacq_tran WHERE DITTA='" & Me.Login.Azienda & "'"
            ' The three codes use positional ODBC placeholders, so the parameters added below must
            ' stay in this same order: supplier, product, job.
            QueryString = QueryString & " AND CODICEFORNITORE=?"
            QueryString = QueryString & " AND CODICEPRODOTTO=?"
            QueryString = QueryString & " AND CODICECOMMESSA=?"
            QueryString = QueryString & " AND CHIAVESTAZIONE=" & ChiaveStazione
            ' Decimal.ToString follows the current culture, so under an Italian culture 12.50
            ' becomes "12,50" and the Replace turns it into the SQL literal "12.50"; the discounts
            ' below get the same treatment.
            QueryString = QueryString & " AND PREZZO=" & Prezzo.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO1=" & Sconto1.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO2=" & Sconto2.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO3=" & Sconto3.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO4=" & Sconto4.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO5=" & Sconto5.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO6=" & Sconto6.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO7=" & Sconto7.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO8=" & Sconto8.ToString.Replace(",", ".")
            QueryString = QueryString & " AND SCONTO9=" & Sconto9.ToString.Replace(",", ".")
            ' Concatenating the enum value with & writes its underlying number into the query, not
            ' its name.
            QueryString = QueryString & " AND PREZZODADEFINIRE=" & ConfermaPrz

            ' When a transaction is pending on the connection, ODBC refuses to run a command that
            ' is not enlisted in it, so the transaction is attached whenever one is supplied.
            If (DBdataTran Is Nothing) Then
                objCMD = New Odbc.OdbcCommand(QueryString, DBdata)
            Else
                objCMD = New Odbc.OdbcCommand(QueryString, DBdata, DBdataTran)
            End If

            ' A Nothing code is bound as an empty string, so it only matches rows whose code is
            ' empty, and no null parameter value is ever sent.
            objCMD.Parameters.AddWithValue("CODICEFORNITORE", If(CodiceFornitore, ""))
            objCMD.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))
            objCMD.Parameters.AddWithValue("CODICECOMMESSA", If(CodiceCommessa, ""))

            objDAP = New Odbc.OdbcDataAdapter(objCMD)
            objDT = New DataTable
            objDAP.Fill(objDT)

            Dim objDREnum As IEnumerator = objDT.Rows.GetEnumerator

            ' Each row overwrites the previous result, so if several rows match, the last one
            ' returned by the database wins; the query sets no ORDER BY.
            While objDREnum.MoveNext
                ' Notes are never loaded by this lookup; Nothing is passed in their place.
                myStruct = Me.RiempiStrutturaRigaOrdineAcquistoInTransito(objDREnum, True, Nothing)
            End While
            Return myStruct

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, runs the key-list lookup without a transaction and closes it;
    ''' failures are logged and yield Nothing.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim RetValue As ArrayList

            RetValue = RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(DBData, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)

            DBData.Close()
            Return RetValue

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
    ''' Variant for an already open connection with no transaction.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the open lines (blank or null STATO) of the current company or with no company whose
    ''' CHIAVE is in a comma-separated key list, in RIFERIMENTI, DATARIFERIMENTI order rather than
    ''' the order of the list.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim RetValue As ArrayList = New ArrayList
            Dim QueryString As String
            Dim objCMD As Odbc.OdbcCommand
            Dim objDAP As Odbc.OdbcDataAdapter
            Dim objDT As DataTable

            Dim ValoriChiavi As New ArrayList
            ' Appending "" turns a Nothing list into an empty string before Split; blank entries
            ' are skipped, and a non-numeric entry makes Long.Parse throw, so the whole call is
            ' logged and returns Nothing.
            For Each Chiave As String In (ListaChiavi & "").Split(","c)
                If Trim(Chiave) <> "" Then
                    ValoriChiavi.Add(Long.Parse(Trim(Chiave), Globalization.CultureInfo.InvariantCulture))
                End If
            Next

            ' One placeholder per parsed key: the list "12, 7,,30" gives keys 12, 7 and 30 and the
            ' text "?,?,?".
            Dim Segnaposti As String = ""
            For i As Integer = 0 To ValoriChiavi.Count - 1
                Segnaposti &= If(i = 0, "?", ",?")
            Next

            QueryString = "SELECT * FROM dt_ordacq_tran WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) AND (STATO='' OR STATO IS NULL)"
            ' With an empty or blank list no placeholder is built and the clause reads CHIAVE IN
            ' (); if the driver rejects that, the catch logs it and returns Nothing.
            QueryString = QueryString & " AND CHIAVE IN (" & Segnaposti & ") ORDER BY RIFERIMENTI,DATARIFERIMENTI"

            If (DBdataTran IsNot Nothing) Then
                objCMD = New Odbc.OdbcCommand(QueryString, DBdata, DBdataTran)
            Else
                objCMD = New Odbc.OdbcCommand(QueryString, DBdata)
            End If

            ' Parameters are bound by position, so adding them in list order pairs each key with
            ' its placeholder; the shared name "CHIAVE" plays no part in the binding.
            For Each ValoreChiave As Long In ValoriChiavi
                objCMD.Parameters.AddWithValue("CHIAVE", ValoreChiave)
            Next

            objDAP = New Odbc.OdbcDataAdapter(objCMD)
            objDT = New DataTable
            objDAP.Fill(objDT)

            Dim objDREnum As IEnumerator = objDT.Rows.GetEnumerator

            While objDREnum.MoveNext
                Dim NoteRiga As ArrayList = Nothing

                If RecuperaNote = True Then
                    ' Notes are read per row on the same connection and transaction, which costs
                    ' one extra query for each returned line.
                    NoteRiga = PrelevaNoteRigaInTransito(DBdata, DBdataTran, objDREnum.Current("CHIAVE"), ModalitaRestituzioneNote)
                End If

                RetValue.Add(Me.RiempiStrutturaRigaOrdineAcquistoInTransito(objDREnum, True, NoteRiga))
            End While

            Return RetValue

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, runs the supplier lookup without a transaction and closes it;
    ''' failures are logged and yield Nothing.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoInTransito(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal Filtri As Specialized.StringCollection = Nothing) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim RetValue As ArrayList

            RetValue = RecuperaRigheOrdineAcquistoInTransito(DBData, Nothing, TipoElemento, CodiceElemento, RecuperaNote, ModalitaRestituzioneNote, Filtri)

            DBData.Close()
            Return RetValue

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
    ''' Variant for an already open connection with no transaction; Filtri is passed on unchanged.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal Filtri As Specialized.StringCollection = Nothing) As ArrayList
        Try
            Return RecuperaRigheOrdineAcquistoInTransito(DBdata, Nothing, TipoElemento, CodiceElemento, RecuperaNote, ModalitaRestituzioneNote, Filtri)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every line of a supplier, given in CodiceElemento, for the current company or with
    ''' no company, ordered by CHIAVE; unlike the key and kit readers it does not restrict STATO
    ''' unless a filter does.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal Filtri As Specialized.StringCollection = Nothing) As ArrayList
        Try
            Dim RetValue As ArrayList = New ArrayList
            Dim FunzioniCdC As FunzioniCommenti = New FunzioniCommenti(Me.Login)

            Dim QueryString As String = ""
            Dim objCMD As Odbc.OdbcCommand
            Dim objDAP As Odbc.OdbcDataAdapter
            Dim objDT As DataTable

            'Costruisco la query
            QueryString = "SELECT * FROM dt_ordacq_tran WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL)"
            QueryString = QueryString & " AND CODICEFORNITORE='" & Utility.ValidateString(CodiceElemento) & "'"

            ' Each non-blank entry of Filtri is appended verbatim as an extra AND condition, so it
            ' must be a complete SQL predicate, for example "STATO=''" gives "... AND STATO=''".
            If Filtri IsNot Nothing Then
                For Each myFiltro As String In Filtri
                    If Trim(myFiltro) <> "" Then
                        QueryString = QueryString & " AND " & myFiltro
                    End If
                Next
            End If

            QueryString = QueryString & " ORDER BY CHIAVE ASC"

            objCMD = New Odbc.OdbcCommand(QueryString, DBdata)

            ' The command built without a transaction is replaced when one is supplied, which
            ' gives the same result as the if/else used by the other readers.
            If (DBdataTran IsNot Nothing) Then
                objCMD = New Odbc.OdbcCommand(QueryString, DBdata, DBdataTran)
            End If

            objDAP = New Odbc.OdbcDataAdapter(objCMD)
            objDT = New DataTable
            objDAP.Fill(objDT)

            Dim objDREnum As IEnumerator = objDT.Rows.GetEnumerator

            While objDREnum.MoveNext
                Dim NoteRiga As ArrayList = Nothing

                If RecuperaNote = True Then
                    NoteRiga = PrelevaNoteRigaInTransito(DBdata, DBdataTran, objDREnum.Current("CHIAVE"), ModalitaRestituzioneNote)
                End If

                RetValue.Add(Me.RiempiStrutturaRigaOrdineAcquistoInTransito(objDREnum, True, NoteRiga))
            End While

            Return RetValue

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, collects the lines linked to a kit line and closes it;
    ''' failures are logged and yield Nothing.
    ''' </summary>
    Public Function RecuperaRigheInTransitoCollegateKKit(ByVal ChiaveRiga As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim RetValue As ArrayList

            RetValue = RecuperaRigheInTransitoCollegateKKit(DBData, ChiaveRiga, RecuperaNote, ModalitaRestituzioneNote)

            DBData.Close()
            Return RetValue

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
    ''' Variant for an already open connection; passes Nothing as the transaction to the worker.
    ''' </summary>
    Public Function RecuperaRigheInTransitoCollegateKKit(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return Me.RecuperaRigheInTransitoCollegateKKit(DBData, Nothing, ChiaveRiga, RecuperaNote, ModalitaRestituzioneNote)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the open lines whose KKIT equals the given line key, for the current company or with
    ''' no company.
    ''' </summary>
    Public Function RecuperaRigheInTransitoCollegateKKit(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim QueryString As String

            ' CHIAVE <> excludes the given line itself, so for key 100 the rows with KKIT=100 are
            ' returned except row 100, even when its own KKIT is 100.
            QueryString = "SELECT * FROM dt_ordacq_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE <> " & ChiaveRiga & " AND KKIT = " & ChiaveRiga

            Dim objCMD As Odbc.OdbcCommand

            If DBDataTran Is Nothing Then
                objCMD = New Odbc.OdbcCommand(QueryString, DBData)
            Else
                objCMD = New Odbc.OdbcCommand(QueryString, DBData, DBDataTran)
            End If

            Dim objDAP As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(objCMD)
            Dim objDT As DataTable = New DataTable
            objDAP.Fill(objDT)

            Dim objDREnum As IEnumerator = objDT.Rows.GetEnumerator
            Dim myListInTransito As ArrayList = New ArrayList

            While objDREnum.MoveNext
                Dim NoteRiga As ArrayList = Nothing

                If RecuperaNote = True Then
                    NoteRiga = Me.PrelevaNoteRigaInTransito(DBData, DBDataTran, objDREnum.Current("CHIAVE"), ModalitaRestituzioneNote)
                End If

                myListInTransito.Add(Me.RiempiStrutturaRigaOrdineAcquistoInTransito(objDREnum, True, NoteRiga))
            End While

            Return myListInTransito

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the lock in its own transaction: it commits only when the worker reports success, and
    ''' turns False into an exception so the transaction is rolled back.
    ''' </summary>
    Public Function BloccaRecordOrdineInTransito(ByVal CodiceFornitore As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim success As Boolean = Me.BloccaRecordOrdineInTransito(DBData, DBDataTran, CodiceFornitore)

            ' The worker also returns False when the supplier is already locked, so that case is
            ' logged here as an error as well and the caller just sees False.
            If Not success Then Throw New Exception("er_BloccaRecordOrdineInTransito")

            DBDataTran.Commit()

            DBData.Close()
            Return success

        Catch ex As Exception
            ' Undoes anything the worker wrote before the failure.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks for a lock row on the supplier and inserts one for this session if none is found;
    ''' both steps run in the caller's transaction.
    ''' </summary>
    Public Function BloccaRecordOrdineInTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceFornitore As String) As Boolean
        Dim QueryString As String
        Dim objCMD As Odbc.OdbcCommand

        Try
            QueryString = "SELECT * FROM dt_ordacq_blkt"

            ' The existence check matches on supplier code only, whatever DITTA the existing row
            ' holds.
            QueryString = QueryString & " WHERE CODICEFORNITORE='" & Utility.ValidateString(CodiceFornitore & "") & "'"

            objCMD = New Odbc.OdbcCommand(QueryString, DBData, DBDataTran)

            ' ExecuteScalar yields the first column of the first matching row; with no row it
            ' returns Nothing, which CType turns into 0, so the insert goes ahead; a row whose
            ' first column converts to a positive number makes the function return False without
            ' inserting.
            Dim ris As Integer = CType(objCMD.ExecuteScalar, Integer)

            If ris > 0 Then Return False

            'SE NON C'è LO INSERISCO
            QueryString = "INSERT INTO dt_ordacq_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEFORNITORE)"
            ' The lock row stores the current SessionID in USERINUSE, which is the value that
            ' SbloccaRecordOrdineInTransito and ImpostaModalitaOrdineInTransito later compare
            ' against, and takes its timestamp from the database clock.
            QueryString = QueryString & " VALUES(1,'" & Me.Login.SessionID & "','" & Me.Login.ApplicazioneDelTab & "',"
            QueryString = QueryString & "CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "',"
            QueryString = QueryString & "'" & Me.Login.Azienda & "','',"
            QueryString = QueryString & "'" & Utility.ValidateString(CodiceFornitore) & "')"

            objCMD = New Odbc.OdbcCommand(QueryString, DBData, DBDataTran)

            ris = objCMD.ExecuteNonQuery

            ' Exactly one inserted row counts as success; any other count is thrown, logged and
            ' reported as False.
            If ris <> 1 Then Throw New Exception("er_BloccaRecordOrdineInTransito")

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlocks in its own transaction; the default "SessionID" is a marker meaning the current
    ''' session, not a literal session value.
    ''' </summary>
    Public Function SbloccaRecordOrdineInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' Any failure of the worker is turned into an exception so the delete is rolled back.
            If Not Me.SbloccaRecordOrdineInTransito(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordOrdineInTransito")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes lock rows in one of three ways: every row of the whole login, the current session's
    ''' rows, or the rows of an explicitly given session.
    ''' </summary>
    Public Function SbloccaRecordOrdineInTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim QueryString As String
        Dim objCMD As Odbc.OdbcCommand
        ' Stays Nothing unless an explicit session is requested, and decides below whether a
        ' parameter has to be bound.
        Dim SessionIDParametro As String = Nothing

        Try
            QueryString = "DELETE FROM dt_ordacq_blkt WHERE"

            If SbloccaInteroLogin = True Then
                ' Prefix match: it removes every lock whose USERINUSE begins with Login.IDLogin,
                ' across all suppliers.
                QueryString &= " USERINUSE LIKE'" & Me.Login.IDLogin & "%'"
            Else
                If SessionID = "SessionID" Then
                    QueryString &= " USERINUSE='" & Me.Login.SessionID & "'"
                Else
                    ' An explicit session value is bound as a parameter, and a Nothing value
                    ' becomes an empty string.
                    QueryString &= " USERINUSE=?"
                    SessionIDParametro = If(SessionID, "")
                End If
            End If

            objCMD = New Odbc.OdbcCommand(QueryString, DBData, DBDataTran)
            If SessionIDParametro IsNot Nothing Then objCMD.Parameters.AddWithValue("USERINUSE", SessionIDParametro)
            ' The number of deleted rows is not checked, so deleting nothing still returns True;
            ' only an exception yields False.
            Dim risult As Integer = objCMD.ExecuteNonQuery
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides the card mode in its own transaction; RecordLock is returned to the caller by
    ''' reference.
    ''' </summary>
    Public Function ImpostaModalitaOrdineInTransito(ByVal CodiceFornitore As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = Me.ImpostaModalitaOrdineInTransito(DBData, DBDataTran, CodiceFornitore, RecordLock, ModalitaDaImpostare)

            ' Errors inside the worker are caught there and only yield Nothing, so this commit
            ' still runs in that case; rollback happens only for exceptions raised at this level.
            DBDataTran.Commit()
            DBData.Close()
            Return Modalita

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Decision table, with case-insensitive requests: locked by this session and "visualizza"
    ''' requested releases the lock and gives Visualizza, or Modifica if the release fails; locked
    ''' by this session otherwise gives Modifica; locked by another session gives Visualizza;
    ''' unlocked and "modifica" requested takes the lock and gives Modifica, or Visualizza if it
    ''' fails; anything else gives Visualizza.
    ''' </summary>
    Public Function ImpostaModalitaOrdineInTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceFornitore As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda

            ModalitaScheda = Nothing

            Dim FilterCollection As New Specialized.StringCollection

            FilterCollection.Add("CODICEFORNITORE='" & Utility.ValidateString(CodiceFornitore) & "'")

            ' Overwrites whatever RecordLock the caller passed with the current lock state of the
            ' supplier's row in dt_ordacq_blkt.
            RecordLock = Me.Utility.IsDBRecordLock(DBData, DBDataTran, FilterCollection, "dt_ordacq_blkt", True)

            If RecordLock.isLock = True Then
                ' UserCode is compared with the SessionID that BloccaRecordOrdineInTransito writes
                ' into USERINUSE, so only the session that created the lock counts as its owner.
                If RecordLock.UserCode = Me.Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' Uses the default session marker, so it deletes every lock row held by
                        ' this session, not only the one for this supplier.
                        If Me.SbloccaRecordOrdineInTransito(DBData, DBDataTran, False) = True Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        'Dico modifica ma in realtà RestaModifica
                        'Il perchè è in logica di gestione bozza in cui mi copio la riga in tabelle di servizio e lavoro sul duplicato
                        'Se sono cmq in modalità recupera non sono in grado di sapere quali campi vanno modificati per salvare diventa complicato
                        'Quindi resto in modifica e marco come tale il recupero dati provenienti da fonti esterne almeno a part le QUANTITà
                        'Al salvataggio cmq da procedure tanto verranno sovrascritti
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ' Another session holds the lock, so this one can only read.
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                ' A Nothing request would throw on ToLower and end in the catch with Nothing; the
                ' default "" falls through to Visualizza.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If Me.BloccaRecordOrdineInTransito(DBData, DBDataTran, CodiceFornitore) Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If

            Return ModalitaScheda

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
