' Manages notes on the rows of transport DDTs and reads DDT rows in transit from the
' dt_ddttra_tran table. Most operations come as an overload that opens its own ODBC connection
' (and, for writes, its own transaction) plus an overload that works on a connection and
' transaction the caller supplies, so several steps can share one commit. Every note insert,
' change or delete goes through FunzioniCommenti on dt_ddttra_rows_note and is then followed by
' AggiornaTestataDDTTrasporto on the owning DDT inside the same transaction. Reads build a SELECT,
' fill a DataTable, and turn each row into a RigaDDTInTransito through
' RiempiStrutturaRigaDDTInTransito, optionally attaching notes from PrelevaNoteRigaInTransito.
' Errors are logged with Utility.LogRecord and reported as False or Nothing instead of being
' thrown.
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTTrasporto

    ''' <summary>
    ''' Checks a row-type filter before it is pasted verbatim inside "TIPORIGA IN (...)". The whole
    ''' string must be a comma-separated list of values, with optional spaces around the commas and
    ''' at both ends.
    ''' </summary>
    Private Shared Function FiltroTipoRigaValido(ByVal Filtro As String) As Boolean
        ' One value is either a single-quoted text holding no backslash and no lone quote (a
        ' doubled '' is accepted), or a number with an optional minus sign and an optional decimal
        ' part. For example, 'A' and -3.5 match, while 'O'Neil' and 1e5 do not.
        Const Valore As String = "(?:'(?:[^'\\]|'')*'|-?\d+(?:\.\d+)?)"
        ' The ^ and $ anchors force the entire filter to match. So "'A', 'B'" and "1,2" pass,
        ' while "'A' 'B'", a trailing comma or any extra text is rejected.
        Return Regex.IsMatch(Filtro, "^\s*" & Valore & "(?:\s*,\s*" & Valore & ")*\s*$")
    End Function


    ''' <summary>
    ''' Self-contained insert: opens a connection on the company database, runs the transactional
    ''' overload inside a new transaction, and commits only if that overload reports success.
    ''' Otherwise it rolls back and returns False.
    ''' </summary>
    Public Function InserisciNotaRigaDDT(
        ByVal ChiaveRiga As Integer,
        ByVal ChiaveDDT As Integer,
        ByVal Nota As String,
        ByVal TipoNota As FunzioniCommenti.TipoNota,
        ByVal RiportaNotaSuDDT As Boolean,
        ifAggiornaTestataDDTTrasporto As Boolean
    ) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction covers both the note insert and the header refresh done by the inner
            ' overload, so neither one can persist without the other.
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload catches its own errors and returns False. Turning that False into
            ' an exception here is what routes control to the Rollback in the Catch block.
            If Not InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRiga, ChiaveDDT,
                                    Nota, TipoNota, RiportaNotaSuDDT, ifAggiornaTestataDDTTrasporto) _
                Then Throw New Exception("er_InserisciNotaRigaDDT")

            DBdataTran.Commit()

            ' The connection is closed on the success path as well. The Finally block checks State
            ' so it does not close the connection a second time.
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction actually exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every exit path, including a failure before the explicit Close, so the
            ' connection is not left open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inserts the note through the caller's connection and transaction, then refreshes the DDT
    ''' header, and never commits. On any failure it logs the error and returns False, leaving
    ''' rollback to the caller.
    ''' </summary>
    Public Function InserisciNotaRigaDDT(
        ByRef DBdata As OdbcConnection,
        ByRef DBdataTran As OdbcTransaction,
        ByVal ChiaveRiga As Integer,
        ByVal ChiaveDDT As Integer,
        ByVal Nota As String,
        ByVal TipoNota As FunzioniCommenti.TipoNota,
        ByVal RiportaNotaSuDDT As Boolean,
        ifAggiornaTestataDDTTrasporto As Boolean
    ) As Boolean

        Try
            Dim FunzioniIRR As New FunzioniCommenti(Login)
            ' Column-to-value pairs that FunzioniCommenti writes next to the note text, tying the
            ' note to its row and to its DDT.
            Dim Associazioni As New Hashtable

            Associazioni.Add("CHIAVERIGA", ChiaveRiga)
            Associazioni.Add("CHIAVEDDT", ChiaveDDT)
            ' CInt gives the enum's numeric value. Int32.Parse turns it back into an Integer after
            ' VB's implicit conversion to text, so the stored TIPONOTA is the integer code, for
            ' example 2 for a member whose value is 2.
            Associazioni.Add("TIPONOTA", Int32.Parse(CInt(TipoNota)))
            ' The flag is stored as the lowercase text "true" or "false", which is the same form
            ' ModificaNotaRigaDDT writes into the DDT column.
            Associazioni.Add("DDT", RiportaNotaSuDDT.ToString.ToLower)

            ' Any result of zero or less from InserisciNuovoCommento counts as a failed insert.
            If FunzioniIRR.InserisciNuovoCommento(DBdata, DBdataTran,
                                                  "dt_ddttra_rows_note", Associazioni,
                                                  Nota, True,
                                                  "", False, "", False) <= 0 _
            Then Throw New Exception("er_InserisciNuovoCommento")

            ' The header refresh uses the ChiaveDDT passed in. It runs only after the insert has
            ' succeeded and within the same transaction.
            If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT) _
            Then Throw New Exception("er_AggiornaTestataDDTTrasporto")


            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Self-contained update: same connection, transaction, commit and rollback pattern as the
    ''' insert wrapper, applied to the note identified by ChiaveNota.
    ''' </summary>
    Public Function ModificaNotaRigaDDT(
        ByVal ChiaveNota As Integer,
        ByVal Nota As String,
        ByVal TipoNota As FunzioniCommenti.TipoNota,
        ByVal RiportaNotaSuDDT As Boolean,
        ifAggiornaTestataDDTTrasporto As Boolean
    ) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False from the transactional overload is raised as an exception so the Catch block
            ' rolls back the whole update.
            If Not ModificaNotaRigaDDT(
                        DBdata, DBdataTran, ChiaveNota, Nota, TipoNota,
                        RiportaNotaSuDDT, ifAggiornaTestataDDTTrasporto) _
            Then Throw New Exception("er_ModificaNotaRigaDDT")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Updates an existing note on the caller's transaction. The note is loaded first, both to
    ''' confirm that it exists and to learn which DDT it belongs to, because only ChiaveNota is
    ''' passed in.
    ''' </summary>
    Public Function ModificaNotaRigaDDT(
        ByRef DBdata As OdbcConnection,
        ByRef DBdataTran As OdbcTransaction,
        ByVal ChiaveNota As Integer,
        ByVal Nota As String,
        ByVal TipoNota As FunzioniCommenti.TipoNota,
        ByVal RiportaNotaSuDDT As Boolean,
        ifAggiornaTestataDDTTrasporto As Boolean
    ) As Boolean

        Try
            Dim FunzioniIRR As New FunzioniCommenti(Login)

            'recupero dati nota
            Dim NotaOrigine As FunzioniCommenti.Nota =
                RecuperaNotaRigaDDT(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' A key of zero or less on the loaded note means no note was found for ChiaveNota, so
            ' nothing is modified.
            If NotaOrigine.Chiave <= 0 _
            Then Throw New Exception("er_RecuperaNotaRigaDDT")

            ' Extra column assignments as SQL fragments, applied together with the new note text.
            Dim CampiDaModificare As New Specialized.StringCollection
            ' The flag is written as a quoted lowercase literal, for example DDT='false', which
            ' matches the text stored by the insert.
            CampiDaModificare.Add("DDT='" & RiportaNotaSuDDT.ToString.ToLower & "'")
            ' TIPONOTA is an unquoted integer, for example TIPONOTA=3.
            CampiDaModificare.Add("TIPONOTA=" & Int32.Parse(CInt(TipoNota)))

            If Not FunzioniIRR.ModificaCommento(DBdata, DBdataTran,
                                                "dt_ddttra_rows_note", ChiaveNota,
                                                Nota, CampiDaModificare, False, True) _
            Then Throw New Exception("er_ModificaCommento")

            ' The DDT key comes from the CHIAVEDDT code field of the note loaded above, so the
            ' header refresh targets the DDT that owns the note.
            If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, CInt(NotaOrigine.CampiCodice("CHIAVEDDT"))) _
            Then Throw New Exception("er_AggiornaTestataDDTTrasporto")


            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Self-contained delete: opens a connection and transaction, delegates to the key-based
    ''' transactional overload, and commits only if it succeeds.
    ''' </summary>
    Public Function EliminaNotaRigaDDT(
        ByVal ChiaveNota As Integer,
        ByVal ifAggiornaTestataDDTTrasporto As Boolean
    ) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaNotaRigaDDT(DBdata, DBdataTran, ChiaveNota, ifAggiornaTestataDDTTrasporto) _
            Then Throw New Exception("er_EliminaNotaRigaDDT")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function
    ''' <summary>
    ''' Deletes by note key on the caller's transaction. It resolves the key into the full note
    ''' first, then hands it to the note-based overload.
    ''' </summary>
    Public Function EliminaNotaRigaDDT(
        ByRef DBdata As OdbcConnection,
        ByRef DBdataTran As OdbcTransaction,
        ByVal ChiaveNota As Integer,
        ByVal ifAggiornaTestataDDTTrasporto As Boolean
    ) As Boolean

        Try
            Dim FunzioniIRR As New FunzioniCommenti(Login)

            'recupero dati nota
            Dim NotaOrigine As FunzioniCommenti.Nota =
                RecuperaNotaRigaDDT(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' The note must be read before it is deleted, because its CHIAVEDDT is needed
            ' afterwards for the header refresh. A key of zero or less means it was not found.
            If NotaOrigine.Chiave <= 0 _
            Then Throw New Exception("er_RecuperaNotaRigaDDT")

            If Not EliminaNotaRigaDDT(DBdata, DBdataTran, NotaOrigine, ifAggiornaTestataDDTTrasporto) _
            Then Throw New Exception("er_EliminaNotaRigaDDT")

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes a note that has already been loaded, then refreshes the header of its DDT. No commit
    ''' happens here.
    ''' </summary>
    Public Function EliminaNotaRigaDDT(
        ByRef DBdata As OdbcConnection,
        ByRef DBdataTran As OdbcTransaction,
        ByVal NotaOrigine As FunzioniCommenti.Nota,
        ByVal ifAggiornaTestataDDTTrasporto As Boolean
    ) As Boolean

        Try
            Dim FunzioniIRR As New FunzioniCommenti(Login)

            Dim CampiChiave As New Specialized.StringCollection
            ' The delete condition matches on the note's own key only, for example CHIAVE=42.
            CampiChiave.Add("CHIAVE=" & NotaOrigine.Chiave)

            If Not FunzioniIRR.EliminaCommento(DBdata, DBdataTran, "dt_ddttra_rows_note", CampiChiave) _
            Then Throw New Exception("er_EliminaCommento")

            ' Uses the CHIAVEDDT captured in NotaOrigine, since the note row no longer exists at
            ' this point.
            If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, CInt(NotaOrigine.CampiCodice("CHIAVEDDT"))) _
            Then Throw New Exception("er_AggiornaTestataDDTTrasporto")

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies the columns of the DataRow currently under the enumerator into a RigaDDTInTransito.
    ''' The caller must already have called MoveNext. A missing column or a value that cannot be
    ''' converted to its field throws, and the method then logs the error and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaDDTInTransito(ByVal RigheDati As IEnumerator,
                                                      ByVal ArrayNote As ArrayList) As RigaDDTInTransito
        Try
            Dim RigaDDTInTransitoCurrent As RigaDDTInTransito = Nothing
            ' Columns are read by name through late binding on Current, so a renamed column fails
            ' only at run time.
            RigaDDTInTransitoCurrent.Chiave = RigheDati.Current("CHIAVE")
            RigaDDTInTransitoCurrent.TipoElemento = RigheDati.Current("TIPOELEMENTO")
            RigaDDTInTransitoCurrent.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            RigaDDTInTransitoCurrent.MagazzinoOrigine = RigheDati.Current("MAGAZZINOORIGINE")
            RigaDDTInTransitoCurrent.MagazzinoDestinazione = RigheDati.Current("MAGAZZINODESTINAZIONE")
            RigaDDTInTransitoCurrent.Prodotto = RigheDati.Current("PRODOTTO")
            RigaDDTInTransitoCurrent.UnitaMisura = RigheDati.Current("UM")
            RigaDDTInTransitoCurrent.Quantita = RigheDati.Current("QUANTITA")
            RigaDDTInTransitoCurrent.DataCreazione = RigheDati.Current("DATACREAZIONE")
            RigaDDTInTransitoCurrent.ChiaveOrdineContoLavoro = RigheDati.Current("CHIAVEORDINECONTOLAVORO")
            RigaDDTInTransitoCurrent.ChiaveRigaOrdineContoLavoro = RigheDati.Current("CHIAVERIGAORDINECONTOLAVORO")
            RigaDDTInTransitoCurrent.ChiaveDistintaRigaOrdineContoLavoro = RigheDati.Current("CHIAVEDISTINTARIGAORDINECONTOLAVORO")
            RigaDDTInTransitoCurrent.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            RigaDDTInTransitoCurrent.Peso = RigheDati.Current("PESO")
            RigaDDTInTransitoCurrent.Causale = RigheDati.Current("CAUSALE")
            RigaDDTInTransitoCurrent.TipoRiga = RigheDati.Current("TIPORIGA")
            RigaDDTInTransitoCurrent.DescProdotto = RigheDati.Current("DESCPRODOTTO")
            RigaDDTInTransitoCurrent.Temporanea = RigheDati.Current("TEMPORANEA")
            ' ArrayList.Clone makes a shallow copy, so the row gets its own list while the note
            ' objects themselves are shared. ListaNote is left unset when no notes were requested.
            If ArrayNote IsNot Nothing Then RigaDDTInTransitoCurrent.ListaNote = ArrayNote.Clone()

            Return RigaDDTInTransitoCurrent
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection, with no transaction, to read one row in transit by its key,
    ''' optionally with notes. It returns Nothing on error.
    ''' </summary>
    Public Function RecuperaRigaDDTTrasportoInTransito(ByVal Chiave As Integer,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RigaDDTInTransitoCurrent As RigaDDTInTransito
            RigaDDTInTransitoCurrent = RecuperaRigaDDTTrasportoInTransito(DBdata, Nothing,
                                                            Chiave, RecuperaNote,
                                                            ModalitaRecuperaNote)

            DBdata.Close()

            Return RigaDDTInTransitoCurrent
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction by passing Nothing to the full
    ''' overload.
    ''' </summary>
    Public Function RecuperaRigaDDTTrasportoInTransito(ByRef DBdata As OdbcConnection,
                                                    ByVal Chiave As Integer,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito
        Try
            Return RecuperaRigaDDTTrasportoInTransito(DBdata, Nothing,
                                                    Chiave, RecuperaNote,
                                                    ModalitaRecuperaNote)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads the dt_ddttra_tran row with the given CHIAVE for the current company. If no row
    ''' matches, the initial Nothing value is returned.
    ''' </summary>
    Public Function RecuperaRigaDDTTrasportoInTransito(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal Chiave As Integer,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaDDTInTransito

        Try
            Dim RigaDDTInTransitoCurrent As RigaDDTInTransito = Nothing
            ' Only the company and the key limit the query. Unlike the list readers, this one does
            ' not filter on STATO.
            Dim Sql As String =
                "SELECT * FROM dt_ddttra_tran" &
                " WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave

            ' Apro il DataSet contenente la tabella principale
            Dim Righecmd As OdbcCommand = Nothing
            ' The command is enlisted in the transaction only when one is supplied, so this read
            ' works on a plain connection too.
            If DBdataTran Is Nothing Then
                Righecmd = New OdbcCommand(Sql, DBdata)
            Else
                Righecmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim RigheDati As New OdbcDataAdapter(Righecmd)
            Dim Righe As New DataTable
            RigheDati.Fill(Righe)

            Dim RowsEnumerator As IEnumerator
            RowsEnumerator = Righe.Rows.GetEnumerator

            ' Each matching row overwrites the previous result. If several rows share the key,
            ' only the last one is returned.
            Do While RowsEnumerator.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                ' Notes are fetched with a separate call per row, on the same connection and
                ' transaction, only when RecuperaNote is True.
                If RecuperaNote Then ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran,
                                                RowsEnumerator.Current("CHIAVE"),
                                                ModalitaRecuperaNote)
                RigaDDTInTransitoCurrent = RiempiStrutturaRigaDDTInTransito(RowsEnumerator, ArrayNote)

            Loop

            Return RigaDDTInTransitoCurrent
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection to list open rows in transit for an element and a destination
    ''' warehouse, delegating with no transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransito(ByVal TipoElemento As String,
                                                    ByVal CodiceElemento As String,
                                                    ByVal MagazzinoDestinazione As String,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                    Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Righe As ArrayList
            Righe = RecuperaRigheDDTTrasportoInTransito(DBdata, Nothing, TipoElemento,
                                                        CodiceElemento, MagazzinoDestinazione,
                                                        RecuperaNote, ModalitaRecuperaNote,
                                                        FiltroTipoRiga)

            DBdata.Close()

            Return Righe
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransito(ByRef DBdata As OdbcConnection,
                                                    ByVal TipoElemento As String,
                                                    ByVal CodiceElemento As String,
                                                    ByVal MagazzinoDestinazione As String,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                    Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            Return RecuperaRigheDDTTrasportoInTransito(DBdata, Nothing, TipoElemento,
                                                       CodiceElemento, MagazzinoDestinazione,
                                                        RecuperaNote, ModalitaRecuperaNote,
                                                        FiltroTipoRiga)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists rows of the current company whose STATO is empty and that match the element type,
    ''' element code and destination warehouse, optionally narrowed by row type. It returns an empty
    ''' list when nothing matches and Nothing on any error, so callers can tell the two cases apart.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransito(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal TipoElemento As String,
                                                    ByVal CodiceElemento As String,
                                                    ByVal MagazzinoDestinazione As String,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                    Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            Dim Righe As New ArrayList

            ' STATO='' keeps only rows with an empty status. Rows where STATO is NULL are not
            ' matched by this equality.
            Dim Sql As String = "SELECT * FROM dt_ddttra_tran" &
                " WHERE DITTA='" & Login.Azienda & "' AND STATO=''"

            ' An invalid filter aborts the read before any SQL runs. The Catch block then logs the
            ' error and returns Nothing.
            If FiltroTipoRiga <> "" AndAlso Not FiltroTipoRigaValido(FiltroTipoRiga) _
            Then Throw New Exception("er_FiltroTipoRiga")

            ' An empty filter adds no row-type condition, so every TIPORIGA is included.
            If FiltroTipoRiga <> "" _
            Then Sql &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"

            ' Appending "" turns a Nothing argument into an empty string before it is passed to
            ' Utility.ValidateString.
            Sql &= " AND TIPOELEMENTO='" &
                Utility.ValidateString(TipoElemento & "", TelnoVan.TelnoVan.MatchType.StartsEquals) &
                "'"

            Sql &= " AND CODICEELEMENTO='" &
                Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.StartsEquals) &
                "'"

            Sql &= " AND MAGAZZINODESTINAZIONE='" &
                Utility.ValidateString(MagazzinoDestinazione & "", TelnoVan.TelnoVan.MatchType.StartsEquals) &
                "'"

            ' Apro il DataSet contenente la tabella principale
            Dim Righecmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Righecmd = New OdbcCommand(Sql, DBdata)
            Else
                Righecmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim RigheDati As New OdbcDataAdapter(Righecmd)
            Dim RigheTabella As New DataTable
            RigheDati.Fill(RigheTabella)

            Dim RowsEnumerator As IEnumerator
            RowsEnumerator = RigheTabella.Rows.GetEnumerator

            Do While RowsEnumerator.MoveNext

                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran,
                                                RowsEnumerator.Current("CHIAVE"),
                                                ModalitaRecuperaNote)
                ' Each row is appended in the order the DataTable returns it. Whatever
                ' RiempiStrutturaRigaDDTInTransito returns, including its Nothing fallback, is
                ' added as is.
                Righe.Add(RiempiStrutturaRigaDDTInTransito(RowsEnumerator, ArrayNote))

            Loop

            Return Righe
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection to read the rows in transit whose keys appear in a comma-separated
    ''' list, delegating with no transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(ByVal ListaChiavi As String,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                    Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Righe As ArrayList
            Righe = RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(DBdata, Nothing,
                                                                     ListaChiavi, RecuperaNote,
                                                                     ModalitaRecuperaNote,
                                                                     FiltroTipoRiga)

            DBdata.Close()

            Return Righe
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(ByRef DBdata As OdbcConnection,
                                                    ByVal ListaChiavi As String,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                    Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            Return RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(DBdata, Nothing,
                                                                    ListaChiavi, RecuperaNote,
                                                                    ModalitaRecuperaNote,
                                                                    FiltroTipoRiga)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads the rows in transit whose keys are listed in ListaChiavi, optionally filtered by row
    ''' type. It returns an empty list if no usable key remains and Nothing on error, including a
    ''' Nothing ListaChiavi, which makes Split throw.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransitoDaListaChiavi(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal ListaChiavi As String,
                                                    ByVal RecuperaNote As Boolean,
                                                    ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                    Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            Dim Righe As New ArrayList

            ' Unlike the element-based reader, this query also accepts rows with a NULL or empty
            ' DITTA and a NULL STATO.
            Dim Sql As String = "SELECT * FROM dt_ddttra_tran" &
                " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"

            If FiltroTipoRiga <> "" AndAlso Not FiltroTipoRigaValido(FiltroTipoRiga) _
            Then Throw New Exception("er_FiltroTipoRiga")

            If FiltroTipoRiga <> "" _
            Then Sql &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"

            ' solo chiavi numeriche nella lista
            Dim ChiaviValide As New List(Of String)
            ' Each comma-separated piece is trimmed and kept only if it parses as an Integer. Its
            ' text is rebuilt from the parsed number, so "12, abc, 07" yields 12 and 7.
            For Each ChiaveTesto As String In ListaChiavi.Split(","c)
                Dim ChiaveNumero As Integer
                If Integer.TryParse(ChiaveTesto.Trim, ChiaveNumero) Then ChiaviValide.Add(ChiaveNumero.ToString)
            Next

            ' With no valid key the database is not queried at all, and an empty list is returned
            ' rather than Nothing.
            If ChiaviValide.Count = 0 Then Return Righe

            ' Only the re-serialized integers enter the IN clause, for example "AND CHIAVE IN
            ' (12,7)".
            Sql &= " AND CHIAVE IN (" & String.Join(",", ChiaviValide) & ")"

            ' Apro il DataSet contenente la tabella principale
            Dim Righecmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Righecmd = New OdbcCommand(Sql, DBdata)
            Else
                Righecmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim RigheDati As New OdbcDataAdapter(Righecmd)
            Dim RigheTabella As New DataTable
            RigheDati.Fill(RigheTabella)

            Dim RowsEnumerator As IEnumerator
            RowsEnumerator = RigheTabella.Rows.GetEnumerator

            Do While RowsEnumerator.MoveNext

                Dim ArrayNote As ArrayList = Nothing
                ' Notes are read per row with a separate query, only when RecuperaNote is True.
                If RecuperaNote Then ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran,
                                                RowsEnumerator.Current("CHIAVE"),
                                                ModalitaRecuperaNote)
                Righe.Add(RiempiStrutturaRigaDDTInTransito(RowsEnumerator, ArrayNote))

            Loop

            Return Righe
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection to read the rows in transit of a subcontracting order, delegating
    ''' to the transaction-aware overload with no transaction. It returns Nothing on error.
    ''' </summary>
    Public Function RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro(
        ByVal ChiaveOrdine As Integer,
        ByVal RecuperaNote As Boolean,
        ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
        Optional ByVal FiltroTipoRiga As String = ""
    ) As ArrayList

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Righe As ArrayList
            Righe = RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro(DBdata, Nothing, ChiaveOrdine,
                                                                           RecuperaNote, ModalitaRecuperaNote,
                                                                           FiltroTipoRiga)

            DBdata.Close()

            Return Righe
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

End Class
