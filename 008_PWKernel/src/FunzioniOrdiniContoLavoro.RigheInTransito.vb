' Reads the in-transit lines of subcontract orders from table dt_ordter_tran and turns each row
' into a RigaOrdineInTransito, optionally with its notes attached. Each lookup (by single key, by
' a list of keys, by supplier, by production-phase key) comes in tiers. One overload opens its own
' connection from Login.DBAziendaString. Another uses a connection the caller already opened. The
' last also takes an optional transaction, runs the query and hands every fetched row to the
' private mapper. Errors are written with Utility.LogRecord and reported to the caller as Nothing,
' or as False for the locking routine, which wraps its work in a transaction it commits or rolls
' back itself.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Copies the columns of the row the enumerator currently points at into a new
    ''' RigaOrdineInTransito, so the caller must already have had MoveNext return True. Columns are
    ''' read by name and assigned with late-bound conversion. A missing column or a value that
    ''' cannot be converted to the property's type throws. That exception is logged here and Nothing
    ''' is returned, so callers that add the result to a list can end up with Nothing entries.
    ''' </summary>
    Private Function RiempiStrutturaRigaOrineContoLavoroInTransito(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaOrdineInTransito
        Try
            Dim RisultatoRiga As RigaOrdineInTransito
            RisultatoRiga = New RigaOrdineInTransito
            RisultatoRiga.Chiave = RigheDati.Current("CHIAVE")
            RisultatoRiga.CodiceFornitore = RigheDati.Current("CODICEFORNITORE")
            RisultatoRiga.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            RisultatoRiga.DataConsegnaConfermata = RigheDati.Current("DATACONSEGNACONFERMATA")
            RisultatoRiga.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            RisultatoRiga.Prodotto = RigheDati.Current("CODICEPRODOTTO")
            RisultatoRiga.UnitaMisura = RigheDati.Current("UM")
            RisultatoRiga.Quantita = RigheDati.Current("QUANTITA")
            RisultatoRiga.Prezzo = RigheDati.Current("PREZZO")
            RisultatoRiga.Sconto1 = RigheDati.Current("SCONTO1")
            RisultatoRiga.Sconto2 = RigheDati.Current("SCONTO2")
            RisultatoRiga.Sconto3 = RigheDati.Current("SCONTO3")
            RisultatoRiga.Sconto4 = RigheDati.Current("SCONTO4")
            RisultatoRiga.Sconto5 = RigheDati.Current("SCONTO5")
            RisultatoRiga.Sconto6 = RigheDati.Current("SCONTO6")
            RisultatoRiga.Sconto7 = RigheDati.Current("SCONTO7")
            RisultatoRiga.Sconto8 = RigheDati.Current("SCONTO8")
            RisultatoRiga.Sconto9 = RigheDati.Current("SCONTO9")
            RisultatoRiga.ConfermaPrz = RigheDati.Current("PREZZODADEFINIRE")
            RisultatoRiga.Valuta = RigheDati.Current("VALUTA")
            RisultatoRiga.Riferimenti = RigheDati.Current("RIFERIMENTI")
            RisultatoRiga.DataRiferimenti = RigheDati.Current("DATARIFERIMENTI")
            RisultatoRiga.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            ' Concatenating with an empty string makes a NULL or blank column compare as "", which
            ' leaves CreaComponenteInCommessa at its default. Any other text goes to
            ' Boolean.Parse, which accepts only "True" or "False" in any casing. For example, "1"
            ' throws and the whole row comes back as Nothing.
            If (RigheDati.Current("CREACOMPONENTEINCOMMESSA") & "").trim <> "" Then
                RisultatoRiga.CreaComponenteInCommessa = Boolean.Parse(RigheDati.Current("CREACOMPONENTEINCOMMESSA"))
            End If
            RisultatoRiga.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            RisultatoRiga.ChiaveStazione = RigheDati.Current("CHIAVESTAZIONE")
            RisultatoRiga.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            RisultatoRiga.ChiaveOrdineProduzione = RigheDati.Current("CHIAVEORDINEPRODUZIONE")
            RisultatoRiga.ChiaveFaseProduzione = RigheDati.Current("CHIAVEFASEPRODUZIONE")
            RisultatoRiga.FaseLavorazione = RigheDati.Current("FASELAVORAZIONE")
            RisultatoRiga.DescProdotto = RigheDati.Current("DESCPRODOTTO")
            RisultatoRiga.TipoRiga = RigheDati.Current("TIPORIGA")
            RisultatoRiga.Magazzino = RigheDati.Current("MAGAZZINO")
            RisultatoRiga.MagazzinoImpegnoComponenti = RigheDati.Current("MAGAZZINOIMPEGNOCOMPONENTI")
            RisultatoRiga.ChiaveRigaDDTTriangolazione = RigheDati.Current("CHIAVERIGADDTTRIANGOLAZIONE")
            RisultatoRiga.CodiceIVA = RigheDati.Current("CODICEIVA")
            RisultatoRiga.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")

            ' ArrayList.Clone is a shallow copy, so the row gets its own list but shares the note
            ' objects with the caller. When no notes are passed, ListaNote keeps its default
            ' value.
            If Not ArrayNote Is Nothing Then
                RisultatoRiga.ListaNote = ArrayNote.Clone
            End If
            Return RisultatoRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and delegates to the connection-and-transaction overload with no
    ''' transaction. The Finally block closes the connection even when the delegate throws.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavoroInTransito(ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdineInTransito
        Dim c_OdbcConnection As New OdbcConnection
        Try
            c_OdbcConnection.ConnectionString = Login.DBAziendaString
            c_OdbcConnection.Open()
            RecuperaRigaOrdineContoLavoroInTransito = RecuperaRigaOrdineContoLavoroInTransito(c_OdbcConnection, Nothing, Chiave, _
                                                                      RecuperaNote, ModalitaRecuperaNote)
            c_OdbcConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If c_OdbcConnection.State <> ConnectionState.Closed Then c_OdbcConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection without opening or closing it, so the caller must pass it
    ''' already open and is responsible for closing it.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdineInTransito
        Try
            Return RecuperaRigaOrdineContoLavoroInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core single-key lookup. The company code goes in as the ODBC parameter and the integer key
    ''' is concatenated into the text; for Chiave 42 the query ends "WHERE DITTA=? AND CHIAVE=42".
    ''' With no matching row the result stays Nothing. If several rows matched, each would be mapped
    ''' and the last one returned.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdineInTransito
        Try
            Dim RisultatiRiga As RigaOrdineInTransito
            Dim c_OdbcDataAdapter As OdbcDataAdapter
            Dim c_DataTable As DataTable
            Dim c_IEnumerator As IEnumerator
            Dim ElencoDocumenti As String
            Dim c_OdbcCommand As OdbcCommand
            RisultatiRiga = Nothing
            ElencoDocumenti = "SELECT * FROM dt_ordter_tran " _
                            & "WHERE DITTA=? AND CHIAVE=" & Chiave

            c_OdbcCommand = New OdbcCommand(ElencoDocumenti, DBdata, DBdataTran)
            c_OdbcCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            c_OdbcDataAdapter = New OdbcDataAdapter(c_OdbcCommand)
            c_DataTable = New DataTable
            c_OdbcDataAdapter.Fill(c_DataTable)
            c_IEnumerator = c_DataTable.Rows.GetEnumerator
            Do While c_IEnumerator.MoveNext
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes are fetched for the row's own CHIAVE column before mapping, so the
                    ' note list travels into the mapper and is cloned there.
                    ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(c_IEnumerator.Current.Item("CHIAVE")), ModalitaRestituzioneNota)
                End If
                RisultatiRiga = RiempiStrutturaRigaOrineContoLavoroInTransito(c_IEnumerator, ListaNote)
            Loop
            Return RisultatiRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for a comma-separated key list, runs the lookup without a
    ''' transaction and closes the connection in Finally.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim c_OdbcConnection As New OdbcConnection
        Try
            c_OdbcConnection.ConnectionString = Login.DBAziendaString
            c_OdbcConnection.Open()
            RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe = RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(c_OdbcConnection, _
                                                                      Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNota)
            c_OdbcConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If c_OdbcConnection.State <> ConnectionState.Closed Then c_OdbcConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction; the caller keeps ownership of the
    ''' connection.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(ByRef DBdata As OdbcConnection, _
                                                                          ByVal ListaChiavi As String, _
                                                                          ByVal RecuperaNote As Boolean, _
                                                                          ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try

            Return RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(DBdata, Nothing, _
                    ListaChiavi, RecuperaNote, ModalitaRestituzioneNota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one mapped row per key found, in ascending key order. Keys that match no row are
    ''' simply absent from the result. An empty key list, or Nothing, since VB compares Nothing
    ''' equal to "", returns an empty ArrayList without touching the database.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(ByRef DBdata As OdbcConnection, _
                                                                          ByRef DBdataTran As OdbcTransaction, _
                                                                          ByVal ListaChiavi As String, _
                                                                          ByVal RecuperaNote As Boolean, _
                                                                          ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe = New ArrayList
            If ListaChiavi <> "" Then
                Dim c_Commenti As New FunzioniCommenti(Login)
                Dim ElencoDocumenti As String
                Dim c_OdbcCommand As OdbcCommand
                Dim c_OdbcDataAdapter As OdbcDataAdapter
                Dim c_DataTable As DataTable
                Dim c_IEnumerator As IEnumerator
                ElencoDocumenti = "SELECT * FROM dt_ordter_tran " _
                                & "WHERE DITTA=?"
                Dim ChiaviRighe As New System.Collections.Generic.List(Of String)
                ' Each comma-separated piece is trimmed, parsed as an integer with the invariant
                ' culture and written back out, so only plain integer text reaches the IN clause.
                ' Input "7, 12,3" becomes "CHIAVE IN (7,12,3)". A blank or non-numeric piece, as
                ' in "7,,3", makes Integer.Parse throw, and the whole call returns Nothing.
                For Each ElementoChiave As String In ListaChiavi.Split(","c)
                    ChiaviRighe.Add(Integer.Parse(ElementoChiave.Trim, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                ' A key listed twice, such as "5,5", still yields a single row because IN matches
                ' each row once.
                ElencoDocumenti &= " AND CHIAVE IN (" & String.Join(",", ChiaviRighe) & ")" _
                                & " ORDER BY CHIAVE ASC"
                ' The transaction is attached only when one was supplied, so the same routine
                ' serves both transactional and plain callers.
                If Not DBdataTran Is Nothing Then
                    c_OdbcCommand = New OdbcCommand(ElencoDocumenti, DBdata, DBdataTran)
                Else
                    c_OdbcCommand = New OdbcCommand(ElencoDocumenti, DBdata)
                End If
                c_OdbcCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                c_OdbcDataAdapter = New OdbcDataAdapter(c_OdbcCommand)
                c_DataTable = New DataTable
                c_OdbcDataAdapter.Fill(c_DataTable)
                c_IEnumerator = c_DataTable.Rows.GetEnumerator
                Do While c_IEnumerator.MoveNext
                    Dim ListaNote As ArrayList = Nothing
                    If RecuperaNote Then
                        ' The note reader is called with the transaction only when there is one;
                        ' otherwise its connection-only overload is used.
                        If Not DBdataTran Is Nothing Then
                            ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(c_IEnumerator.Current.Item("CHIAVE")), ModalitaRestituzioneNota)
                        Else
                            ListaNote = PrelevaNoteRigaInTransito(DBdata, CInt(c_IEnumerator.Current.Item("CHIAVE")), ModalitaRestituzioneNota)
                        End If
                    End If
                    ' A row that fails mapping is added as Nothing, so the list length equals the
                    ' number of rows fetched.
                    RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe.Add(RiempiStrutturaRigaOrineContoLavoroInTransito(c_IEnumerator, ListaNote))
                Loop
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and fetches all in-transit lines for the supplier code in
    ''' CodiceElemento, without extra filters and without a transaction.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroInTransito(ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim c_OdbcConnection As New OdbcConnection
        Try
            c_OdbcConnection.ConnectionString = Login.DBAziendaString
            c_OdbcConnection.Open()
            RecuperaRigheOrdineContoLavoroInTransito = RecuperaRigheOrdineContoLavoroInTransito(c_OdbcConnection, Nothing, _
                                                                          TipoElemento, CodiceElemento, RecuperaNote, _
                                                                          ModalitaRestituzioneNota, Nothing)
            c_OdbcConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If c_OdbcConnection.State <> ConnectionState.Closed Then c_OdbcConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection; optional extra filters are passed through unchanged.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal Filtri As Specialized.StringCollection = Nothing) As ArrayList
        Try
            Return RecuperaRigheOrdineContoLavoroInTransito(DBdata, Nothing, TipoElemento, CodiceElemento, RecuperaNote, ModalitaRestituzioneNota, Filtri)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core supplier lookup. Besides the logged-in company, rows whose DITTA is blank or NULL also
    ''' match. The supplier code is quoted into the SQL after passing through
    ''' Utility.ValidateString.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal Filtri As Specialized.StringCollection = Nothing) As ArrayList
        Try
            RecuperaRigheOrdineContoLavoroInTransito = New ArrayList
            Dim c_Commenti As New FunzioniCommenti(Login)
            Dim ElencoDocumenti As String
            Dim c_OdbcCommand As OdbcCommand
            Dim c_OdbcDataAdapter As OdbcDataAdapter
            Dim c_DataTable As DataTable
            Dim c_IEnumerator As IEnumerator
            ElencoDocumenti = "SELECT * FROM dt_ordter_tran " _
                            & "WHERE (DITTA=?" _
                            & " OR DITTA=''" _
                            & " OR DITTA IS NULL)"
            ElencoDocumenti &= " AND CODICEFORNITORE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.EqualMatch) & "'"
            ' Every non-blank filter is appended verbatim as an extra AND condition, so each entry
            ' must be a complete SQL predicate. With Filtri {"TIPORIGA='M'", ""} the query gains
            ' only " AND TIPORIGA='M'".
            If Not Filtri Is Nothing Then
                Dim en As Specialized.StringEnumerator = Filtri.GetEnumerator
                Do While en.MoveNext
                    Dim Filtro As String = en.Current
                    If (Filtro & "").Trim <> "" Then
                        ElencoDocumenti &= " AND " & Filtro
                    End If
                Loop
            End If
            ' Results come out grouped by reference and then by reference date, which is the order
            ' the returned list keeps.
            ElencoDocumenti &= " ORDER BY RIFERIMENTI,DATARIFERIMENTI"
            ' A command without a transaction is built first and replaced by a transactional one
            ' only when a transaction was given.
            c_OdbcCommand = New OdbcCommand(ElencoDocumenti, DBdata)
            If Not DBdataTran Is Nothing Then
                c_OdbcCommand = New OdbcCommand(ElencoDocumenti, DBdata, DBdataTran)
            End If
            c_OdbcCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            c_OdbcDataAdapter = New OdbcDataAdapter(c_OdbcCommand)
            c_DataTable = New DataTable
            c_OdbcDataAdapter.Fill(c_DataTable)
            c_IEnumerator = c_DataTable.Rows.GetEnumerator
            Do While c_IEnumerator.MoveNext
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote Then
                    ' Unlike the key-list lookup, this passes the transaction argument to the note
                    ' reader even when it is Nothing.
                    ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(c_IEnumerator.Current.Item("CHIAVE")), ModalitaRestituzioneNota)
                End If
                ' A row that fails mapping is stored as Nothing in the list.
                RecuperaRigheOrdineContoLavoroInTransito.Add(RiempiStrutturaRigaOrineContoLavoroInTransito(c_IEnumerator, ListaNote))

            Loop

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and looks up the line tied to a production-phase key, without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione(ByVal ChiaveFaseProduzione As Integer) As RigaOrdineInTransito
        Dim c_OdbcConnection As New OdbcConnection
        Dim c_DBTrans As OdbcTransaction = Nothing
        Try
            c_OdbcConnection.ConnectionString = Login.DBAziendaString
            c_OdbcConnection.Open()
            RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione = RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione(c_OdbcConnection, Nothing, ChiaveFaseProduzione)
            c_OdbcConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction; the connection stays owned by the
    ''' caller.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione(ByRef DBdata As OdbcConnection, ByVal ChiaveFaseProduzione As Integer) As RigaOrdineInTransito
        Try
            Return RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione(DBdata, Nothing, ChiaveFaseProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no line references the phase key. If several lines do, each is mapped
    ''' and the last one wins.
    ''' </summary>
    Public Function RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFaseProduzione As Integer) As RigaOrdineInTransito
        Try
            RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione = Nothing
            Dim ElencoDocumenti As String
            Dim c_OdbcCommand As OdbcCommand
            Dim c_OdbcDataAdapter As OdbcDataAdapter
            Dim c_DataTable As DataTable
            Dim c_IEnumerator As IEnumerator
            ' Only DITTA is bound as a parameter; the integer phase key is concatenated directly,
            ' e.g. "AND CHIAVEFASEPRODUZIONE=310".
            ElencoDocumenti = "SELECT * FROM dt_ordter_tran " _
                            & "WHERE DITTA=? " _
                            & "AND CHIAVEFASEPRODUZIONE=" & ChiaveFaseProduzione
            If Not DBdataTran Is Nothing Then
                c_OdbcCommand = New OdbcCommand(ElencoDocumenti, DBdata, DBdataTran)
            Else
                c_OdbcCommand = New OdbcCommand(ElencoDocumenti, DBdata)
            End If
            c_OdbcCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            c_OdbcDataAdapter = New OdbcDataAdapter(c_OdbcCommand)
            c_DataTable = New DataTable
            c_OdbcDataAdapter.Fill(c_DataTable)
            c_IEnumerator = c_DataTable.Rows.GetEnumerator
            Do While c_IEnumerator.MoveNext()
                ' Notes are never loaded here. An empty ArrayList is passed, so the returned row
                ' carries an empty note list rather than Nothing.
                RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione = RiempiStrutturaRigaOrineContoLavoroInTransito(c_IEnumerator, New ArrayList)
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '''<summary>
    ''' Blocca tutte le righe di ordini in transito
    ''' del fornitore in input
    ''' </summary>
    ''' <param name = "CodiceFornitore">Codice del fornitore</param>
    ''' <returns>Esito della funzione</returns>
    Public Function BloccaRecordOrdineInTransito(ByVal CodiceFornitore As String) As Boolean
        ' Runs the lock on its own connection inside a new transaction, so either all of the
        ' supplier's rows are locked or none are.
        Dim c_OdbcConnection As New OdbcConnection
        Dim c_DBTrans As OdbcTransaction = Nothing
        Try
            c_OdbcConnection.ConnectionString = Login.DBAziendaString
            c_OdbcConnection.Open()
            c_DBTrans = c_OdbcConnection.BeginTransaction()
            ' A False result from the transactional overload is turned into an exception so it
            ' follows the same rollback-and-log path as a database error.
            If Not BloccaRecordOrdineInTransito(c_OdbcConnection, c_DBTrans, CodiceFornitore) Then
                Throw New Exception("er_BloccaRecordOrdineInTransito")
            End If
            c_DBTrans.Commit()
            c_OdbcConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction exists only if the connection opened and BeginTransaction succeeded;
            ' earlier failures skip the rollback and just log and return False.
            If Not c_DBTrans Is Nothing Then c_DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If c_OdbcConnection.State <> ConnectionState.Closed Then c_OdbcConnection.Close()
        End Try
    End Function

End Class
