' Merges supplier invoices into one target invoice and loads "in transit" supplier invoice rows
' from dt_fatfor_tran. UnisciPrefatture copies every row of each source invoice into the target
' and deletes the source, then recalculates the target header once. It works on the caller's data
' connection and transaction plus its own archive connection and transaction. Each loader overload
' either opens a connection from Login.DBAziendaString or passes Nothing as the transaction, and
' ends in the transaction-aware version. That version queries, fills a DataTable and hands each
' row to RiempiStrutturaRigaFatturaInTransito. Failures are logged and reported as False or
' Nothing rather than thrown.
Option Strict Off
Imports System.Data.Odbc
Imports PweXsdFatturePa

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

#Region "Metodi per inserimento e modifica Fatture Fornitore"

    ''' <summary>
    ''' Effettua l' unione di più fatture fornitore in un unico documento
    ''' </summary>
    ''' <param name="KPrefattura">Chiave della fattura di destinazione</param>
    ''' <param name="ChiaviDaAggiungere">Elenco delle chiavi da aggiungere, separate da virgola</param>
    ''' <returns>True se riuscita, False se fallita</returns>
    Public Function UnisciPrefatture(ByRef DbSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal KPrefattura As Integer, _
                                     ByVal ChiaviDaAggiungere As String, _
                                     ByVal ChiaveTask As Integer) As Boolean
        ' Separate connection to the archive database; its transaction is passed to
        ' EliminaFatturaFornitore so source deletions there can be undone together.
        Dim mOdbcConnectionArchivio As New OdbcConnection

        Dim mOdbcTransactionArchivio As OdbcTransaction = Nothing
        Try
            mOdbcConnectionArchivio.ConnectionString = Login.DBArchivioString

            mOdbcConnectionArchivio.Open()

            ' The transaction is started before any row is copied so that the Catch block can roll
            ' back every archive change made by the loop.
            mOdbcTransactionArchivio = mOdbcConnectionArchivio.BeginTransaction

            'inserisco le righe selezionate nella prefatturazione in fase di creazione
            Dim o As New FunzioniPegasoWeb(Login)

            Dim PfDestinazione As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, KPrefattura)
            ' A key of zero or less is treated as "header not found", and the whole merge aborts
            ' before anything is copied or deleted.
            If PfDestinazione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & KPrefattura)
            End If

            Dim RigaFattura As New TestataFatturaFornitore
            Dim ArrayRigheFattura As ArrayList = Nothing

            ' The same list instance is passed to every InserisciRigaFatturaFornitore call, across
            ' all source invoices, so whatever it accumulates is shared by the whole merge.
            Dim ArrayNum As New ArrayList

            Dim cont As Integer = 0
            ' Appending "" turns a Nothing list into an empty string, which Split still returns as
            ' one empty element; elements are not trimmed individually, so "5, 8" yields "5" and "
            ' 8".
            For Each el As String In (ChiaviDaAggiungere & "").Trim.Split(",")
                If ChiaveTask > 0 Then
                    ' Progress is reported as "processed-total" before each invoice: with keys
                    ' "5,8,9" the calls send "0-3", "1-3" and "2-3". It only happens when a job
                    ' key is given, and a failed update aborts the merge.
                    If Not o.aggJobMonitorState(DbSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, cont & "-" & (ChiaviDaAggiungere & "").Trim.Split(",").Count, "") Then
                        Throw New Exception("er_aggJobMonitorState")
                    End If
                End If

                'recupero il documento da aggiungere
                RigaFattura = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, el)
                If RigaFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaFatturaFornitore_" & el)
                End If

                ' Rows are read within the caller's data transaction, so rows inserted earlier in
                ' this merge are visible to later reads.
                ArrayRigheFattura = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, RigaFattura.Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

                ' A source invoice with no rows copies nothing, but it is still deleted below.
                If Not ArrayRigheFattura Is Nothing AndAlso Not ArrayRigheFattura Is DBNull.Value AndAlso ArrayRigheFattura.Count > 0 Then
                    For Each riga As RigaFattura In ArrayRigheFattura
                        ' Each row is attached to the target's supplier
                        ' (TipoElemento/CodiceElemento) and key, and keeps its own DDT and order
                        ' links; a returned key of zero or less means the insert failed and stops
                        ' the merge.
                        If InserisciRigaFatturaFornitore(DBdata, DBdataTran, DBdataRead, PfDestinazione.TipoElemento, PfDestinazione.CodiceElemento, riga.Prodotto, riga.UnitaMisura, _
                                       riga.Quantita, riga.PrezzoInValutaFattura, PfDestinazione.Chiave, riga.ChiaveDDT, riga.ChiaveRigaDDT, riga.ChiaveOrdine, _
                                       riga.TipoOrdine, riga.ChiaveRigaOrdine, False, True, True, riga.DescProdotto, riga.TipoRiga, riga.CodiceCommessa, riga.CodiceIva, riga.CentroDiCosto, riga.VoceDiCosto, riga.ContoStandard, riga.Omaggio, riga.Magazzino, riga.Kkit, ArrayNum, riga.MadeIn, riga.OriPrefEu, _
                                       FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, 0, False, 0) <= 0 Then

                            Throw New Exception("er_InserisciRigaFatForn_" & riga.Chiave)
                        End If
                    Next
                End If
                ' The source is deleted only after all its rows were copied, using both the data
                ' transaction and the archive transaction.
                If Not EliminaFatturaFornitore(DBdata, DBdataTran, mOdbcConnectionArchivio, mOdbcTransactionArchivio, RigaFattura.Chiave) Then
                    Throw New Exception("er_EliminaFatturaFornitore_" & RigaFattura.Chiave)
                End If
                ' Counts processed invoices; it is used only in the progress text.
                cont += 1
            Next

            ' The header is recalculated once, after every source has been merged, rather than
            ' after each inserted row.
            If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, KPrefattura, True, "inserisciriga", True, True, True, True) Then
                Throw New Exception("er_AggiornaTestataFatturaFornitore_" & KPrefattura)
            End If

            ' Only the archive transaction is committed here; the caller's DBdataTran is left
            ' open, and committing it is up to the caller.
            mOdbcTransactionArchivio.Commit()

            mOdbcConnectionArchivio.Close()
            Return True
        Catch ex As Exception
            ' On any failure only the archive work is rolled back; False tells the caller to roll
            ' back its own data transaction too.
            Utility.LogRecord(ex, Login.Utente)
            If mOdbcTransactionArchivio IsNot Nothing Then
                mOdbcTransactionArchivio.Rollback()
            End If
            Return False
        Finally
            ' Runs on both paths; the state check avoids a second Close after the successful path
            ' already closed the connection.
            If mOdbcConnectionArchivio.State <> ConnectionState.Closed Then mOdbcConnectionArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' RigheDati must already be positioned on a row by MoveNext; Current is late-bound (Option
    ''' Strict Off) and indexed by column name. A DBNull in any column converted with CInt, CDbl,
    ''' CStr or CBool throws, so the whole row comes back as Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRigaFatturaInTransito(ByVal RigheDati As System.Collections.IEnumerator, ByVal ArrayNote As ArrayList) As RigaFatturaInTransito
        Try
            ' carica i valori
            Dim NewRiga As New RigaFatturaInTransito

            NewRiga.Chiave = CInt(RigheDati.Current("CHIAVE"))
            NewRiga.NumeroFattura = CStr(RigheDati.Current("NUMEROFATTURA"))
            NewRiga.DataFattura = CInt(RigheDati.Current("DATAFATTURA"))
            NewRiga.CausaleFattura = CStr(RigheDati.Current("CAUSALEFATTURA"))


            NewRiga.TipoElemento = CStr(RigheDati.Current("TIPOELEMENTO"))
            NewRiga.CodiceElemento = CStr(RigheDati.Current("CODICEELEMENTO"))

            NewRiga.Prodotto = CStr(RigheDati.Current("PRODOTTO"))
            NewRiga.UnitaMisura = CStr(RigheDati.Current("UM"))
            NewRiga.Quantita = CDbl(RigheDati.Current("QUANTITA"))
            NewRiga.Prezzo = CDbl(RigheDati.Current("PREZZO"))
            NewRiga.DataCreazione = CInt(RigheDati.Current("DATACREAZIONE"))

            NewRiga.ChiaveDDT = CInt(RigheDati.Current("CHIAVEDDT"))
            NewRiga.ChiaveRigaDDT = CInt(RigheDati.Current("CHIAVERIGADDT"))

            NewRiga.ChiaveOrdine = CInt(RigheDati.Current("CHIAVEORDINE"))

            ' The code is trimmed and upper-cased, so " a" maps to Acquisto; an empty code maps to
            ' Nessuno, and any other code leaves TipoOrdine at its default.
            Select Case (RigheDati.Current("TIPOORDINE") & "").ToString.Trim.ToUpper
                Case "A"
                    NewRiga.TipoOrdine = TipoOrdine.Acquisto
                Case "C"
                    NewRiga.TipoOrdine = TipoOrdine.Conto_Lavorazione
                Case ""
                    NewRiga.TipoOrdine = TipoOrdine.Nessuno
            End Select

            NewRiga.ChiaveRigaOrdine = CInt(RigheDati.Current("CHIAVERIGAORDINE"))

            NewRiga.CodiceCommessa = CStr(RigheDati.Current("CODICECOMMESSA"))

            ' ArrayList.Clone is shallow, so each row gets its own list but shares the note
            ' objects with the caller's list.
            If (Not ArrayNote Is Nothing) Then NewRiga.ListaNote = CType(ArrayNote.Clone, ArrayList)

            NewRiga.DescProdotto = CStr(RigheDati.Current("DESCPRODOTTO"))
            NewRiga.TipoRiga = CInt(RigheDati.Current("TIPORIGA"))
            NewRiga.Causale = CStr(RigheDati.Current("CAUSALE"))
            NewRiga.CentroDiCosto = CStr(RigheDati.Current("CENTRODICOSTO"))
            NewRiga.VoceDiCosto = CStr(RigheDati.Current("VOCEDICOSTO"))
            NewRiga.ContoStandard = CStr(RigheDati.Current("CONTOSTANDARD"))
            NewRiga.Omaggio = CBool(RigheDati.Current("OMAGGIO"))
            NewRiga.Magazzino = CStr(RigheDati.Current("MAGAZZINO"))
            NewRiga.Kkit = CInt(RigheDati.Current("KKIT"))
            NewRiga.CodIva = CStr(RigheDati.Current("CODICEIVA"))
            NewRiga.KNotif = CInt(RigheDati.Current("KNOTIF"))
            NewRiga.KRigaXML = CInt(RigheDati.Current("KRIGAXML"))
            NewRiga.KRigheManuali = CStr(RigheDati.Current("KRIGHEMANUALI"))

            NewRiga.MadeIn = CStr(RigheDati.Current("MADEIN"))
            NewRiga.OriPrefEu = CInt(RigheDati.Current("ORIPREFEU"))
            ' These two values are assigned without explicit conversion and rely on late-bound
            ' implicit conversion to the property types.
            NewRiga.ChiaveStazione = RigheDati.Current("CHIAVESTAZIONE") 'aggiunta chiave stazione
            NewRiga.CreaComponenteInCommessa = RigheDati.Current("CREACOMPONENTEINCOMMESSA")

            Return NewRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company-database connection for the duration of one lookup and passes Nothing
    ''' as the transaction.
    ''' </summary>
    Public Function RecuperaRigaFatturaFornitoreInTransito(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaInTransito
        Dim mConnection As New Odbc.OdbcConnection
        Try
            mConnection.ConnectionString = Login.DBAziendaString
            mConnection.Open()

            Dim result As RigaFatturaInTransito = RecuperaRigaFatturaFornitoreInTransito(mConnection, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            mConnection.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Ensures the connection is released when the lookup or Open throws.
            If mConnection.State <> ConnectionState.Closed Then
                mConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaRigaFatturaFornitoreInTransito(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaInTransito
        Try

            Return RecuperaRigaFatturaFornitoreInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one transit row by company and key. When no row matches, the result is an empty
    ''' RigaFatturaInTransito rather than Nothing; when several match, the last one read wins.
    ''' </summary>
    Public Function RecuperaRigaFatturaFornitoreInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaFatturaInTransito
        Try

            Dim RigaFattura As New RigaFatturaInTransito
            Dim Cmd As OdbcCommand
            Dim Adp As OdbcDataAdapter
            Dim FC As New FunzioniCommenti(Me.Login)
            Dim CommandText As String = "SELECT * FROM dt_fatfor_tran WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            Cmd = Nothing
            ' A command on a connection with a pending transaction must be enlisted in it,
            ' otherwise ADO.NET refuses to execute it.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(CommandText, DBdata)
            Else
                Cmd = New OdbcCommand(CommandText, DBdata, DBdataTran)
            End If
            Adp = New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            Adp.Fill(DT)

            Dim Righe As IEnumerator = DT.Rows.GetEnumerator

            While Righe.MoveNext

                Dim ArrayNote As ArrayList = Nothing

                If RecuperaNote Then
                    ' Notes are fetched per row on the same connection and transaction as the main
                    ' query.
                    ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, Righe.Current("CHIAVE"))
                End If

                ' If mapping fails, the helper returns Nothing, and that is what the caller
                ' receives.
                RigaFattura = RiempiStrutturaRigaFatturaInTransito(Righe, ArrayNote)

            End While

            Return RigaFattura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience entry that opens its own connection; the integer invoice number is converted
    ''' implicitly to the string parameter of the full overload.
    ''' </summary>
    Public Function RecuperaRigheFatturaFornitoreInTransito(ByVal NumeroFattura As Integer, _
                                                            ByVal CodiceFornitore As String, _
                                                            ByVal RecuperaNote As Boolean, _
                                                            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                            Optional ByVal FiltroTipoRiga As String = "", _
                                                            Optional ByVal FiltroDataDa As String = "", _
                                                            Optional ByVal FiltroDataA As String = "", _
                                                            Optional ByVal FindProdotto As String = "") As ArrayList
        Dim mConnection As New Odbc.OdbcConnection
        Try
            mConnection.ConnectionString = Login.DBAziendaString
            mConnection.Open()

            Dim result As ArrayList = RecuperaRigheFatturaFornitoreInTransito(mConnection, Nothing, NumeroFattura, CodiceFornitore, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, FiltroDataDa, FiltroDataA, FindProdotto)
            mConnection.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If mConnection.State <> ConnectionState.Closed Then
                mConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same as the full overload without a transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaFornitoreInTransito(ByRef DBdata As OdbcConnection, _
                                                            ByVal NumeroFattura As String, _
                                                            ByVal CodiceFornitore As String, _
                                                            ByVal RecuperaNote As Boolean, _
                                                            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                            Optional ByVal FiltroTipoRiga As String = "", _
                                                            Optional ByVal FiltroDataDa As String = "", _
                                                            Optional ByVal FiltroDataA As String = "", _
                                                            Optional ByVal FindProdotto As String = "") As ArrayList
        Try
            Return RecuperaRigheFatturaFornitoreInTransito(DBdata, Nothing, NumeroFattura, CodiceFornitore, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, FiltroDataDa, FiltroDataA, FindProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all open transit rows of one invoice number for one supplier. The optional filters
    ''' narrow the result by row type, DDT date range or product; an empty filter string means no
    ''' filter.
    ''' </summary>
    Public Function RecuperaRigheFatturaFornitoreInTransito(ByRef DBdata As OdbcConnection, _
                                                            ByRef DBdataTran As OdbcTransaction, _
                                                            ByVal NumeroFattura As String, _
                                                            ByVal CodiceFornitore As String, _
                                                            ByVal RecuperaNote As Boolean, _
                                                            ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                            Optional ByVal FiltroTipoRiga As String = "", _
                                                            Optional ByVal FiltroDataDa As String = "", _
                                                            Optional ByVal FiltroDataA As String = "", _
                                                            Optional ByVal FindProdotto As String = "") As ArrayList
        Try
            Dim result As New ArrayList
            Dim CommandText As String = "SELECT * FROM dt_fatfor_tran "
            ' The DDT header is joined only when a date bound is supplied, because DATADDT lives
            ' there. As an inner join it drops rows without a matching DDT, even when the date
            ' then fails IsDate and no date condition is added.
            If FiltroDataDa <> "" Or FiltroDataA <> "" Then
                CommandText += "JOIN dt_ddtfor_head ON dt_fatfor_tran.CHIAVEDDT = dt_ddtfor_head.CHIAVE "
            End If

            ' Only rows with a blank or NULL STATO are returned; rows with a blank or NULL DITTA
            ' are visible to every company.
            CommandText += " WHERE ( dt_fatfor_tran.STATO IS NULL OR  dt_fatfor_tran.STATO='') AND (dt_fatfor_tran.DITTA='' OR dt_fatfor_tran.DITTA IS NULL OR dt_fatfor_tran.DITTA='" & Login.Azienda & "') "
            ' Invoice number and supplier code are embedded as quoted literals after passing
            ' through Utility.ValidateString.
            CommandText += " AND dt_fatfor_tran.NUMEROFATTURA='" & Utility.ValidateString(NumeroFattura & "", MatchType.StringaSempliceMatch) & "' AND dt_fatfor_tran.CODICEELEMENTO='" & Utility.ValidateString(CodiceFornitore & "", MatchType.StringaSempliceMatch) & "'"

            Dim TipiRiga As New System.Collections.Generic.List(Of Integer)
            ' Each comma-separated type is trimmed and stripped of single quotes: "'1', 3" becomes
            ' 1 and 3 and adds "IN (?,?)". A non-numeric entry makes Integer.Parse throw, and the
            ' method returns Nothing.
            If FiltroTipoRiga <> "" Then
                Dim Segnaposti As New System.Collections.Generic.List(Of String)
                For Each tr As String In FiltroTipoRiga.Split(","c)
                    TipiRiga.Add(Integer.Parse(tr.Trim.Trim("'"c).Trim))
                    Segnaposti.Add("?")
                Next
                CommandText += " AND dt_fatfor_tran.TIPORIGA IN (" & String.Join(",", Segnaposti) & ")"
            End If

            If FiltroDataDa <> "" AndAlso Utility.IsDate((FiltroDataDa & "").Trim) Then
                ' The bound is appended unquoted, exactly as given, once Utility.IsDate accepts
                ' its trimmed form.
                CommandText += " AND dt_ddtfor_head.DATADDT >= " & FiltroDataDa
            End If
            If FiltroDataA <> "" AndAlso Utility.IsDate((FiltroDataA & "").Trim) Then
                CommandText += " AND dt_ddtfor_head.DATADDT <= " & FiltroDataA
            End If
            If FindProdotto <> "" Then
                CommandText += " AND dt_fatfor_tran.PRODOTTO=?"
            End If


            ' Rows come back grouped by DDT, then by order.
            CommandText += " ORDER BY dt_fatfor_tran.CHIAVEDDT,dt_fatfor_tran.CHIAVEORDINE"

            Dim Cmd As OdbcCommand
            Dim Adp As OdbcDataAdapter

            Cmd = Nothing
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(CommandText, DBdata)
            Else
                Cmd = New OdbcCommand(CommandText, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional, so the names are ignored; they must be added in the
            ' same order as the "?" markers, row types first and then product.
            For i As Integer = 0 To TipiRiga.Count - 1
                Cmd.Parameters.AddWithValue("@TIPORIGA" & i, TipiRiga(i))
            Next
            If FindProdotto <> "" Then
                Cmd.Parameters.AddWithValue("@PRODOTTO", FindProdotto)
            End If
            Adp = New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            Adp.Fill(DT)

            Dim Righe As IEnumerator = DT.Rows.GetEnumerator

            While Righe.MoveNext

                Dim ArrayNote As ArrayList = Nothing

                If RecuperaNote Then
                    ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, Righe.Current("CHIAVE"))
                End If

                ' A row that fails mapping is added as Nothing, so callers may find Nothing
                ' entries in the list.
                result.Add(RiempiStrutturaRigaFatturaInTransito(Righe, ArrayNote))

            End While

            ' No matching rows yields an empty list; Nothing signals an error.
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company-database connection and delegates to the connection-based overload.
    ''' </summary>
    Public Function RecuperaRigheFatturaFornitoreInTransitoDaListaChiaviRighe(ByVal ListaChiavi As String, _
            ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
            Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim mConnection As New Odbc.OdbcConnection
        Try
            mConnection.ConnectionString = Login.DBAziendaString
            mConnection.Open()

            Dim result As ArrayList = RecuperaRigheFatturaFornitoreInTransitoDaListaChiaviRighe(mConnection, ListaChiavi, _
                RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            mConnection.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If mConnection.State <> ConnectionState.Closed Then
                mConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates with Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigheFatturaFornitoreInTransitoDaListaChiaviRighe(ByRef DBdata As OdbcConnection, _
            ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, _
           ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
            Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Return RecuperaRigheFatturaFornitoreInTransitoDaListaChiaviRighe(DBdata, Nothing, _
                ListaChiavi, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
