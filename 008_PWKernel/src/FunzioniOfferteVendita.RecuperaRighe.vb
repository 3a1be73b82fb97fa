' Reads sales-offer rows from dt_offven_rows and turns each DataTable row into a RigaOfferta
' through RiempiStrutturaRigaOfferta, attaching notes from RecuperaNoteRigaOfferta when asked.
' Most queries come in three overloads: one opens its own connection from Login.DBAziendaString
' and closes it in Finally, one takes an open connection and passes Nothing as the transaction,
' and the last does the work. Each overload logs exceptions with Utility.LogRecord and returns
' Nothing instead of throwing. An optional comma-separated row-type filter is parsed into typed
' values and bound as positional ? parameters, which must be added in the same order their
' placeholders appear in the SQL.
Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Opens a dedicated connection to the company database and delegates to the connection
    ''' overload; the caller gets Nothing on error and never sees the exception.
    ''' </summary>
    Public Function RecuperaRigheOffertaVendita(ByVal ChiaveOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim ODBcConnection As New Odbc.OdbcConnection

        Try

            ODBcConnection.ConnectionString = Login.DBAziendaString
            ODBcConnection.Open()

            Dim ret As ArrayList = RecuperaRigheOffertaVendita(ODBcConnection, ChiaveOfferta, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

            ' The explicit Close covers the normal path, and the Finally below also closes the
            ' connection when the query or Open throws.
            ODBcConnection.Close()

            Return ret

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If ODBcConnection.State <> ConnectionState.Closed Then
                ODBcConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs without a transaction by passing Nothing; the inner overload already catches and logs,
    ''' so this Catch only sees failures raised outside it.
    ''' </summary>
    Public Function RecuperaRigheOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            Return RecuperaRigheOffertaVendita(DBdata, Nothing, ChiaveOfferta, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns active rows of one offer in display order: ORDINAMENTO first, then, among equal
    ''' positions, promotion rows and bill-of-materials rows ahead of the others (DESC), then
    ''' article code. No DITTA condition is applied here, and a NULL STATO is excluded because NULL
    ''' = '' is not true in SQL. An empty offer gives an empty list while an error gives Nothing, so
    ''' callers must tell the two apart.
    ''' </summary>
    Public Function RecuperaRigheOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal RecuperaNote As Boolean, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            Dim ret As New ArrayList
            Dim ValoriFiltro As New ArrayList
            ' ChiaveOfferta is an Integer, so concatenating it yields only digits and a possible
            ' sign; the text filter is bound through parameters instead.
            Dim Sql As String = "SELECT * FROM dt_offven_rows WHERE STATO='' AND CHIAVEOFFERTA=" & ChiaveOfferta
            If FiltroTipoRiga <> "" Then
                ' Example: FiltroTipoRiga "'A','B'" yields two String values, so the clause
                ' becomes TIPORIGA IN (?,?).
                ValoriFiltro = ValoriFiltroTipoRiga(FiltroTipoRiga)
                Sql &= " AND TIPORIGA IN (" & SegnapostiFiltro(ValoriFiltro.Count) & ")"
            End If
            Sql &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC,CODICEARTICOLO "
            Dim ObjCheckCommand As Odbc.OdbcCommand = Nothing
            ' An OdbcCommand on a connection with a pending transaction must carry that
            ' transaction, so the command is built with it whenever one is passed.
            If Not DBdataTran Is Nothing Then
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata)
            End If
            ' Called even when no filter was given: an empty ValoriFiltro adds no parameters,
            ' matching SQL that then has no placeholders.
            AggiungiParametriFiltro(ObjCheckCommand, ValoriFiltro)
            Dim ObjCheckReader As New Odbc.OdbcDataAdapter(ObjCheckCommand)
            Dim Datat As New DataTable
            ' Fill loads every row before returning, so the per-row notes queries below do not
            ' overlap an open reader on the same connection.
            ObjCheckReader.Fill(Datat)

            Dim EnumRows As IEnumerator = Datat.Rows.GetEnumerator()
            While EnumRows.MoveNext
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes cost one extra query per row, on the same connection and transaction,
                    ' keyed by the current row's CHIAVE.
                    Note = RecuperaNoteRigaOfferta(DBdata, DBdataTran, EnumRows.Current.Item("CHIAVE"), ModalitaRecuperaNote)
                End If
                ' RiempiStrutturaRigaOfferta receives the enumerator positioned on the current
                ' row, so it has to be called before the next MoveNext.
                ret.Add(RiempiStrutturaRigaOfferta(EnumRows, Note))
            End While

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same rows as RecuperaRigheOffertaVendita, but grouped by content instead of position; this
    ''' overload opens and closes its own connection.
    ''' </summary>
    Public Function RecuperaRigheOffertaVenditaOrdinatePerProdottoPrezzoIvaSconto(ByVal ChiaveOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim ODBcConnection As New Odbc.OdbcConnection

        Try

            ODBcConnection.ConnectionString = Login.DBAziendaString
            ODBcConnection.Open()

            Dim ret As ArrayList = RecuperaRigheOffertaVenditaOrdinatePerProdottoPrezzoIvaSconto(ODBcConnection, ChiaveOfferta, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

            ODBcConnection.Close()

            Return ret

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If ODBcConnection.State <> ConnectionState.Closed Then
                ODBcConnection.Close()
            End If
        End Try
    End Function

    Public Function RecuperaRigheOffertaVenditaOrdinatePerProdottoPrezzoIvaSconto(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            Return RecuperaRigheOffertaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBdata, Nothing, ChiaveOfferta, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sorts by row type, article, price, VAT code, gift flag, NC discount and all nine discounts
    ''' before ORDINAMENTO, so rows with identical terms end up adjacent wherever they sit in the
    ''' offer, and ORDINAMENTO only breaks ties among them. Example: article X at price 10 in
    ''' positions 1 and 5 and article Y in position 3 come out as X, X, Y.
    ''' </summary>
    Public Function RecuperaRigheOffertaVenditaOrdinatePerProdottoPrezzoIvaSconto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            Dim ret As New ArrayList
            Dim ValoriFiltro As New ArrayList
            Dim Sql As String = "SELECT * FROM dt_offven_rows WHERE STATO='' AND CHIAVEOFFERTA=" & ChiaveOfferta
            If FiltroTipoRiga <> "" Then
                ValoriFiltro = ValoriFiltroTipoRiga(FiltroTipoRiga)
                Sql &= " AND TIPORIGA IN (" & SegnapostiFiltro(ValoriFiltro.Count) & ")"
            End If
            Sql &= " ORDER BY TIPORIGA,CODICEARTICOLO,PREZZO,CODICEIVA,OMAGGIO,SCONTONC,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "

            Dim ObjCheckCommand As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata)
            End If
            ' Parameter binding matches the single IN clause; no other placeholder exists in this
            ' query.
            AggiungiParametriFiltro(ObjCheckCommand, ValoriFiltro)
            Dim ObjCheckReader As New Odbc.OdbcDataAdapter(ObjCheckCommand)
            Dim Datat As New DataTable
            ObjCheckReader.Fill(Datat)

            Dim EnumRows As IEnumerator = Datat.Rows.GetEnumerator()
            While EnumRows.MoveNext
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = RecuperaNoteRigaOfferta(DBdata, DBdataTran, EnumRows.Current.Item("CHIAVE"), ModalitaRecuperaNote)
                End If
                ret.Add(RiempiStrutturaRigaOfferta(EnumRows, Note))
            End While

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and returns the active rows of offer ChiaveOff whose KKIT equals
    ''' KKit.
    ''' </summary>
    Public Function RecuperaRigheDaKKit(ByVal ChiaveOff As Integer, ByVal KKit As Integer) As ArrayList
        Dim ODBcConnection As New Odbc.OdbcConnection

        Try

            ODBcConnection.ConnectionString = Login.DBAziendaString
            ODBcConnection.Open()

            Dim ret As ArrayList = RecuperaRigheDaKKit(ODBcConnection, ChiaveOff, KKit)

            ODBcConnection.Close()

            Return ret

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If ODBcConnection.State <> ConnectionState.Closed Then
                ODBcConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates without a transaction by passing Nothing.
    ''' </summary>
    Public Function RecuperaRigheDaKKit(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveOff As Integer, ByVal KKit As Integer) As ArrayList
        Try

            Return RecuperaRigheDaKKit(DBData, Nothing, ChiaveOff, KKit)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every active row of the offer that shares the KKIT value, in ascending CHIAVE order.
    ''' Rows whose DITTA is NULL or empty are accepted along with those of the current company, and
    ''' STATO may be NULL or empty.
    ''' </summary>
    Public Function RecuperaRigheDaKKit(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveOff As Integer, ByVal KKit As Integer) As ArrayList
        Try

            Dim Sql As String
            Sql = "SELECT * FROM dt_offven_rows"
            ' The single ? is bound by the AddWithValue below; a Nothing Login.Azienda is bound as
            ' an empty string so the parameter is never null.
            Sql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND CHIAVEOFFERTA = " & ChiaveOff
            ' Unlike RecuperaRigheCollegateDaKKit, the row whose own CHIAVE equals KKit is not
            ' excluded, so it is returned when its KKIT also equals KKit.
            Sql &= " AND KKIT = " & KKit
            Sql &= " ORDER BY CHIAVE"

            Dim DatCmd As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DatCmd = New Odbc.OdbcCommand(Sql, DBData)
            Else
                DatCmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            ' OdbcCommand binds parameters by position, not by name, so @DITTA is only a label;
            ' what matters is that it is the first and only parameter.
            DatCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim Ris As ArrayList = New ArrayList
            Dim DatExe As Odbc.OdbcDataAdapter
            DatExe = New Odbc.OdbcDataAdapter(DatCmd)
            Dim DatTab As DataTable
            DatTab = New DataTable
            DatExe.Fill(DatTab)
            Dim EnumRowsCli As IEnumerator
            EnumRowsCli = DatTab.Rows.GetEnumerator()
            Dim Note As ArrayList = Nothing
            While EnumRowsCli.MoveNext
                'Recupero le note, poiche nella funzione RiempiStrutturaRigaOfferta
                'le note non vengono recuperate, ma devo passargliele.
                Note = RecuperaNoteRigaOfferta(DBData, DBDataTran, EnumRowsCli.Current.Item("CHIAVE"), FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Ris.Add(RiempiStrutturaRigaOfferta(EnumRowsCli, Note))
            End While

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and returns the rows linked to the kit row KKit, excluding that row
    ''' itself.
    ''' </summary>
    Public Function RecuperaRigheCollegateDaKKit(ByVal ChiaveOff As Integer, ByVal KKit As Integer) As ArrayList
        Dim ODBcConnection As New Odbc.OdbcConnection

        Try

            ODBcConnection.ConnectionString = Login.DBAziendaString
            ODBcConnection.Open()

            Dim ret As ArrayList = RecuperaRigheCollegateDaKKit(ODBcConnection, ChiaveOff, KKit)

            ODBcConnection.Close()

            Return ret

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If ODBcConnection.State <> ConnectionState.Closed Then
                ODBcConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates without a transaction by passing Nothing.
    ''' </summary>
    Public Function RecuperaRigheCollegateDaKKit(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveOff As Integer, ByVal KKit As Integer) As ArrayList
        Try

            Return RecuperaRigheCollegateDaKKit(DBData, Nothing, ChiaveOff, KKit)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as RecuperaRigheDaKKit but leaves out the row whose CHIAVE equals KKit. Example: with
    ''' rows CHIAVE 10, 11 and 12 all having KKIT 10, KKit = 10 gives rows 11 and 12 here, while
    ''' RecuperaRigheDaKKit gives 10, 11 and 12.
    ''' </summary>
    Public Function RecuperaRigheCollegateDaKKit(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveOff As Integer, ByVal KKit As Integer) As ArrayList
        Try

            Dim Sql As String
            Sql = "SELECT * FROM dt_offven_rows"
            Sql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND CHIAVEOFFERTA = " & ChiaveOff
            Sql &= " AND CHIAVE <> " & KKit
            Sql &= " AND KKIT = " & KKit
            Sql &= " ORDER BY CHIAVE"

            Dim DatCmd As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DatCmd = New Odbc.OdbcCommand(Sql, DBData)
            Else
                DatCmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            DatCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim Ris As ArrayList = New ArrayList
            Dim DatExe As Odbc.OdbcDataAdapter
            DatExe = New Odbc.OdbcDataAdapter(DatCmd)
            Dim DatTab As DataTable
            DatTab = New DataTable
            DatExe.Fill(DatTab)
            Dim EnumRowsCli As IEnumerator
            EnumRowsCli = DatTab.Rows.GetEnumerator()
            Dim Note As ArrayList = Nothing
            While EnumRowsCli.MoveNext
                'Recupero le note, poiche nella funzione RiempiStrutturaRigaOfferta
                'le note non vengono recuperate, ma devo passargliele.
                Note = RecuperaNoteRigaOfferta(DBData, DBDataTran, EnumRowsCli.Current.Item("CHIAVE"), FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Ris.Add(RiempiStrutturaRigaOfferta(EnumRowsCli, Note))
            End While

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and calls the transactional overload directly with Nothing,
    ''' skipping the middle overload.
    ''' </summary>
    Public Function RecuperaRigaOffertaVendita(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOfferta
        Dim ODBcConnection As New Odbc.OdbcConnection

        Try
            ODBcConnection.ConnectionString = Login.DBAziendaString
            ODBcConnection.Open()

            Dim ret As RigaOfferta = RecuperaRigaOffertaVendita(ODBcConnection, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

            ODBcConnection.Close()

            Return ret

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If ODBcConnection.State <> ConnectionState.Closed Then
                ODBcConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates without a transaction by passing Nothing.
    ''' </summary>
    Public Function RecuperaRigaOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOfferta
        Try

            Return RecuperaRigaOffertaVendita(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one row by primary key with no STATO condition, so a row in any state is returned.
    ''' When nothing matches, the new empty RigaOfferta created below is returned rather than
    ''' Nothing; Nothing only signals an error.
    ''' </summary>
    Public Function RecuperaRigaOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOfferta
        Try

            Dim ret As New RigaOfferta
            ' Chiave is an Integer concatenated into the SQL; only DITTA goes through a parameter.
            Dim Sql As String = "SELECT * FROM dt_offven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim ObjCheckCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ObjCheckCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim ObjCheckReader As New Odbc.OdbcDataAdapter(ObjCheckCommand)
            Dim Datat As New DataTable
            ObjCheckReader.Fill(Datat)

            Dim EnumRows As IEnumerator = Datat.Rows.GetEnumerator()
            ' If more than one row matched, each assignment overwrites the previous one and the
            ' last row is returned.
            While EnumRows.MoveNext
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = RecuperaNoteRigaOfferta(DBdata, DBdataTran, EnumRows.Current.Item("CHIAVE"), ModalitaRecuperaNote)
                End If
                ret = RiempiStrutturaRigaOfferta(EnumRows, Note)
            End While

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the most recently dated active row of offer KOfferta,
    ''' optionally limited to some row types.
    ''' </summary>
    Public Function RecuperaUltimaRigaOffertaVendita(ByVal KOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOfferta

        Dim ODBcConnection As New Odbc.OdbcConnection

        Try

            ODBcConnection.ConnectionString = Login.DBAziendaString
            ODBcConnection.Open()

            Dim ret As RigaOfferta = RecuperaUltimaRigaOffertaVendita(ODBcConnection, Nothing, KOfferta, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)

            ODBcConnection.Close()

            Return ret

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If ODBcConnection.State <> ConnectionState.Closed Then
                ODBcConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates without a transaction by passing Nothing.
    ''' </summary>
    Public Function RecuperaUltimaRigaOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal KOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOfferta
        Try

            Return RecuperaUltimaRigaOffertaVendita(DBdata, Nothing, KOfferta, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the offer row with the greatest PWDATA among the active rows of the offer. The
    ''' subquery repeats the DITTA, STATO, row-type and offer conditions, so the maximum is taken
    ''' over the same set the outer query reads.
    ''' </summary>
    Public Function RecuperaUltimaRigaOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KOfferta As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOfferta
        Try

            Dim ret As New RigaOfferta
            Dim ValoriFiltro As New ArrayList
            If FiltroTipoRiga <> "" Then
                ValoriFiltro = ValoriFiltroTipoRiga(FiltroTipoRiga)
            End If
            Dim Sql As String = "SELECT * FROM dt_offven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            If FiltroTipoRiga <> "" Then
                Sql &= " AND TIPORIGA IN (" & SegnapostiFiltro(ValoriFiltro.Count) & ")"
            End If
            Sql &= " AND CHIAVEOFFERTA=" & KOfferta
            ' If several rows share the maximum PWDATA, all of them match and the loop below keeps
            ' the first one the database returns; the query sets no ORDER BY.
            Sql &= " AND PWDATA = (SELECT MAX(PWDATA) FROM dt_offven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            If FiltroTipoRiga <> "" Then
                Sql &= " AND TIPORIGA IN (" & SegnapostiFiltro(ValoriFiltro.Count) & ")"
            End If
            Sql &= " AND CHIAVEOFFERTA=" & KOfferta
            Sql &= " )"

            Dim ObjCheckCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                ObjCheckCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' These four calls follow the placeholder order of the SQL exactly, as ODBC matches by
            ' position. With filter 'A','B' the order is DITTA, ?,? for the outer IN, DITTA, ?,?
            ' for the inner IN, which is why the filter values are bound twice.
            ObjCheckCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            AggiungiParametriFiltro(ObjCheckCommand, ValoriFiltro)
            ObjCheckCommand.Parameters.AddWithValue("@DITTA2", If(Login.Azienda, ""))
            AggiungiParametriFiltro(ObjCheckCommand, ValoriFiltro)

            Dim ObjCheckReader As New Odbc.OdbcDataAdapter(ObjCheckCommand)
            Dim Datat As New DataTable
            ObjCheckReader.Fill(Datat)

            Dim EnumRows As IEnumerator = Datat.Rows.GetEnumerator()
            While EnumRows.MoveNext
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = RecuperaNoteRigaOfferta(DBdata, DBdataTran, EnumRows.Current.Item("CHIAVE"), ModalitaRestituzioneNote)
                End If
                ret = RiempiStrutturaRigaOfferta(EnumRows, Note)
                ' Exit While keeps only the first row; with no rows the empty RigaOfferta created
                ' above is returned.
                Exit While
            End While

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and calls the transactional overload with Cliente and
    ''' CausaleVendita, returning a RigaOffertaInTransito or Nothing on error.
    ''' </summary>
    Public Function RecuperaUltimaRigaOffertaVenditaInTransito(ByVal Cliente As String, ByVal CausaleVendita As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOffertaInTransito

        Dim ODBcConnection As New Odbc.OdbcConnection

        Try

            ODBcConnection.ConnectionString = Login.DBAziendaString
            ODBcConnection.Open()

            Dim ret As RigaOffertaInTransito = RecuperaUltimaRigaOffertaVenditaInTransito(ODBcConnection, Nothing, Cliente, CausaleVendita, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)

            ODBcConnection.Close()

            Return ret

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If ODBcConnection.State <> ConnectionState.Closed Then
                ODBcConnection.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Delegates without a transaction by passing Nothing.
    ''' </summary>
    Public Function RecuperaUltimaRigaOffertaVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal Cliente As String, ByVal CausaleVendita As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOffertaInTransito
        Try

            Return RecuperaUltimaRigaOffertaVenditaInTransito(DBdata, Nothing, Cliente, CausaleVendita, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)

        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits a comma-separated list into values using SQL-style single quotes: inside quotes,
    ''' commas and spaces are kept and a doubled quote stands for one quote, while outside quotes
    ''' whitespace is dropped. Example: "'A', 'B''C' , 12" yields "A", "B'C" and the Integer 12.
    ''' </summary>
    Private Function ValoriFiltroTipoRiga(ByVal FiltroTipoRiga As String) As ArrayList
        Dim Valori As New ArrayList
        Dim Corrente As New System.Text.StringBuilder
        Dim InStringa As Boolean = False
        Dim Quotato As Boolean = False
        Dim i As Integer = 0
        While i < FiltroTipoRiga.Length
            Dim c As Char = FiltroTipoRiga(i)
            If InStringa Then
                If c = "'"c Then
                    ' A doubled quote inside a string is an escaped quote, so one is kept and the
                    ' index skips the second.
                    If i + 1 < FiltroTipoRiga.Length AndAlso FiltroTipoRiga(i + 1) = "'"c Then
                        Corrente.Append(c)
                        i += 1
                    Else
                        InStringa = False
                    End If
                Else
                    Corrente.Append(c)
                End If
            ElseIf c = "'"c Then
                InStringa = True
                ' Quotato stays set until the next comma, so the whole token stays text even if it
                ' looks numeric: '12' remains the String "12".
                Quotato = True
            ElseIf c = ","c Then
                Valori.Add(ValoreFiltro(Corrente.ToString(), Quotato))
                Corrente.Clear()
                Quotato = False
            ElseIf Not Char.IsWhiteSpace(c) Then
                Corrente.Append(c)
            End If
            i += 1
        End While
        ' The last token is always added after the loop, so a trailing comma adds one empty value,
        ' and "A" with no comma still gives one value.
        Valori.Add(ValoreFiltro(Corrente.ToString(), Quotato))
        Return Valori
    End Function

    ''' <summary>
    ''' Unquoted tokens are typed so the bound parameter can compare with a numeric column. Example:
    ''' "7" becomes Integer 7, "2.5" becomes Decimal 2.5 whatever the machine culture, and "X" stays
    ''' the String "X".
    ''' </summary>
    Private Function ValoreFiltro(ByVal Testo As String, ByVal Quotato As Boolean) As Object
        If Quotato Then
            Return Testo
        End If
        Dim Intero As Integer
        ' A value beyond the Integer range fails here and falls through to Decimal; for example,
        ' "3000000000" becomes a Decimal.
        If Integer.TryParse(Testo, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Intero) Then
            Return Intero
        End If
        Dim Numero As Decimal
        If Decimal.TryParse(Testo, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, Numero) Then
            Return Numero
        End If
        Return Testo
    End Function

    ''' <summary>
    ''' Builds Numero comma-separated ? marks, so 3 gives "?,?,?". With 0, the array has no elements
    ''' and the result is empty, but callers only call it after a non-empty filter, which always
    ''' yields at least one value.
    ''' </summary>
    Private Function SegnapostiFiltro(ByVal Numero As Integer) As String
        Dim Segnaposti(Numero - 1) As String
        For i As Integer = 0 To Numero - 1
            Segnaposti(i) = "?"
        Next
        Return String.Join(",", Segnaposti)
    End Function

    ''' <summary>
    ''' Adds one parameter per value in list order, with indexed names that are labels only; it must
    ''' be called exactly where the IN placeholders fall among the command's parameters.
    ''' </summary>
    Private Sub AggiungiParametriFiltro(ByVal Comando As Odbc.OdbcCommand, ByVal Valori As ArrayList)
        For i As Integer = 0 To Valori.Count - 1
            Comando.Parameters.AddWithValue("@TIPORIGA" & i, Valori(i))
        Next
    End Sub


End Class
