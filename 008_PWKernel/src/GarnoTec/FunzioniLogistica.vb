' Reads which handling lists are linked to a recall list, unlinks them, and queries the shortage
' records in dt_mancanti for an order line or one of its components. Most operations come in three
' overloads. One opens its own connection from Login.DBAziendaString, one takes an open
' connection, and one takes a connection plus a transaction; the first two pass down to the last,
' which does the work. Each SELECT binds the company through a DITTA placeholder set to
' Login.Azienda, while the numeric keys are concatenated into the SQL text. Errors are logged
' through Utility.LogRecord with Login.Utente and returned as a sentinel value (Nothing, False,
' NessunMancante or -1) instead of being rethrown.
Imports PWKernel
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
    Partial Public Class FunzioniLogistica


#Region "Lista Richiami"
        ''' <summary>
        ''' Recupera le liste di movimentazione collegate a una lista di richiamo.
        ''' </summary>
        ''' <returns>collezione delle liste di movimentazione collegate,
        ''' Nothing in caso di errore.</returns>
        Public Function RecuperaListeCollegate(ByRef DBData As Odbc.OdbcConnection,
                                               ByRef DBDataTran As Odbc.OdbcTransaction,
                                               ByVal ChiaveListaRichiamo As Integer) As List(Of FunzioniMagazzino.ListaMovimentazione)
            ' Any failure here returns Nothing and never a partly filled collection, including a
            ' linked handling list that does not load. The caller can therefore treat any
            ' non-Nothing result as complete.
            Try
                ' set funzione Magazzino
                Dim FM As New FunzioniMagazzino(Login)

                ' collezione delle liste di movimentazione collegate
                Dim listeAttese As New List(Of FunzioniMagazzino.ListaMovimentazione)
                ' dichiara lista movimentazione
                Dim listaMov As New FunzioniMagazzino.ListaMovimentazione

                ' cerca le liste di movimentazione associate alle righe di questa lista di richiamo
                Dim sSQL As String = "SELECT DISTINCT(CHIAVELISTAMOVIMENTAZIONE) FROM dt_listerich_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVELISTA = " & ChiaveListaRichiamo & " AND CHIAVELISTAMOVIMENTAZIONE > 0"
                ' The query keeps rows whose DITTA is null, empty or the current company and whose
                ' STATO is null or empty. Only positive link keys count. DISTINCT loads each
                ' handling list once even when many recall rows point at it.
                Dim DBCommand As New Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
                ' ODBC placeholders are positional, so this value fills the single ? in the WHERE
                ' clause; the name "DITTA" is not matched against the SQL.
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
                Dim RecordSetOrdine As New DataTable

                DBDataAdapter.Fill(RecordSetOrdine)

                ' With no matching rows the loop never runs, and the result is an empty list
                ' rather than Nothing.
                Dim RigheDati As IEnumerator(Of DataRow) = RecordSetOrdine.Rows.GetEnumerator
                ' Each distinct key is loaded through FunzioniMagazzino on the caller's connection
                ' and transaction. A returned list whose Chiave is not above 0 counts as a failed
                ' load, and the thrown message carries that key.
                While RigheDati.MoveNext

                    ' recupera la lista di movimentazione
                    listaMov = FM.RecuperaListaMovimentazione(DBData, DBDataTran, RigheDati.Current("CHIAVELISTAMOVIMENTAZIONE"))

                    ' return eventuale errore
                    If Not listaMov.Chiave > 0 Then Throw New Exception("er_RecuperaListaMovimentazione_" & RigheDati.Current("CHIAVELISTAMOVIMENTAZIONE"))

                    ' aggiunge la lista movimentazione alla collezione
                    listeAttese.Add(listaMov)

                End While

                Return listeAttese

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
            End Try

            Return Nothing

        End Function
        ''' <summary>
        ''' Owns its connection: it opens it with the company connection string and runs the unlink
        ''' with no transaction. The Finally block closes the connection even when an exception
        ''' skips the explicit Close.
        ''' </summary>
        Public Function DissociaListaMovimentazione(ByVal ChiaveListaRichiamo As Integer, ByVal ChiaveListaMovimentazione As Integer) As Boolean
            ' crea gestione connessione al database
            Dim DBData As New Odbc.OdbcConnection
            ' Holds the result so the connection can be closed before returning it.
            Dim RicevutaDissocia As Boolean

            Try
                ' set stringa di connessione
                DBData.ConnectionString = Login.DBAziendaString
                ' apre connessione
                DBData.Open()
                ' esegue la funzione
                RicevutaDissocia = DissociaListaMovimentazione(DBData, Nothing, ChiaveListaRichiamo, ChiaveListaMovimentazione)
                ' close connessione
                DBData.Close()
                ' return valore
                Return RicevutaDissocia

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return False

            Finally
                ' close connessione al database
                If Not DBData.State = ConnectionState.Closed Then DBData.Close()

            End Try
        End Function

        ''' <summary>
        ''' For a caller that already holds an open connection but no transaction; it passes Nothing
        ''' as the transaction.
        ''' </summary>
        Public Function DissociaListaMovimentazione(ByRef DBData As Odbc.OdbcConnection,
                                                    ByVal ChiaveListaRichiamo As Integer,
                                                    ByVal ChiaveListaMovimentazione As Integer) As Boolean
            Try
                Return DissociaListaMovimentazione(DBData, Nothing, ChiaveListaRichiamo, ChiaveListaMovimentazione)

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return False

            End Try
        End Function

        ''' <summary>
        ''' Performs the unlink by setting CHIAVELISTAMOVIMENTAZIONE to 0 through Utility.SetFlag on
        ''' dt_listerich_rows. Afterwards the rows no longer meet the "&gt; 0" condition used by
        ''' RecuperaListeCollegate, so the handling list stops appearing among the linked ones.
        ''' </summary>
        Public Function DissociaListaMovimentazione(ByRef DBData As Odbc.OdbcConnection,
                                                    ByRef DBDataTran As Odbc.OdbcTransaction,
                                                    ByVal ChiaveListaRichiamo As Integer,
                                                    ByVal ChiaveListaMovimentazione As Integer) As Boolean
            Try
                ' The filter entries are plain "COLUMN=value" strings built from the two integer
                ' keys and handed to SetFlag to choose the rows to change.
                Dim Filtro As New Specialized.StringCollection
                ' imposta filtro su chiave lista richiamo e chiave lista movimentazione
                Filtro.Add("CHIAVELISTA=" & ChiaveListaRichiamo)
                Filtro.Add("CHIAVELISTAMOVIMENTAZIONE=" & ChiaveListaMovimentazione)

                ' azzera la chiave lista movimentazione sulle righe filtrate
                Dim chiave As Integer = Utility.SetFlag(DBData, DBDataTran, "dt_listerich_rows", 0, "CHIAVELISTAMOVIMENTAZIONE", Filtro)

                ' error setting flag
                If chiave < 0 Then Throw New Exception("er_SettaChiaveListaMov_" & ChiaveListaRichiamo & "_" & ChiaveListaMovimentazione)

                ' This line is reached only when SetFlag returned zero or more. A negative result
                ' is thrown, logged and reported as False.
                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return False

            End Try

        End Function

#End Region

#Region "Mancanti"
        ''' <summary>
        ''' Maps the current row of an enumerator over dt_mancanti into a Mancante, so the caller
        ''' must already have called MoveNext. If a field fails to convert, the error is logged and
        ''' Nothing is returned in place of a partly filled object.
        ''' </summary>
        Private Function RiempiStrutturaMancante(ByVal RigheDati As IEnumerator(Of DataRow)) As Mancante
            Try
                Dim Mancante As New Mancante
                Mancante.Chiave = RigheDati.Current("CHIAVE")
                Mancante.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                Mancante.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEPRODOTTO")
                Mancante.LineaImpegno = RigheDati.Current("LINEAIMPEGNO")
                Mancante.ChiaveImpegno = RigheDati.Current("CHIAVEIMPEGNO")
                ' Same letter codes as the TIPOIMPEGNO filter in RecuperaMancanteComponenteOrdine:
                ' "I" is Distinta and "M" is Imballo. Any other value leaves TipoImpegno at the
                ' default of a new Mancante.
                Select Case RigheDati.Current("TIPOIMPEGNO")
                    Case "I"
                        Mancante.TipoImpegno = TipoComponenteImpegno.Distinta
                    Case "M"
                        Mancante.TipoImpegno = TipoComponenteImpegno.Imballo
                End Select
                Mancante.ChiaveRigaOrdineImpegno = RigheDati.Current("CHIAVERIGAORDINEIMPEGNO")
                Mancante.ChiaveOrdineImpegno = RigheDati.Current("CHIAVEORDINEIMPEGNO")
                ' These are the letters the query methods below put into their TIPOORDINEIMPEGNO
                ' filters, so the two mappings must stay in step. An unknown letter becomes
                ' NonDefinito.
                Select Case RigheDati.Current("TIPOORDINEIMPEGNO")
                    Case "P"
                        Mancante.TipoOrdineImpegno2 = TipoOrdine.CaricoProd
                    Case "T"
                        Mancante.TipoOrdineImpegno2 = TipoOrdine.Trasferimento
                    Case "A"
                        Mancante.TipoOrdineImpegno2 = TipoOrdine.AltriCarichi
                    Case "V"
                        Mancante.TipoOrdineImpegno2 = TipoOrdine.Vendita
                    Case Else
                        Mancante.TipoOrdineImpegno2 = TipoOrdine.NonDefinito
                End Select
                Mancante.NumeroOrdineImpegno = RigheDati.Current("NUMEROORDINEIMPEGNO")
                Mancante.DataOrdineImpegno = RigheDati.Current("DATAORDINEIMPEGNO")
                Mancante.Anno = RigheDati.Current("ANNO")
                Mancante.Settimana = RigheDati.Current("SETTIMANA")
                Mancante.DataImpegno = RigheDati.Current("DATAIMPEGNO")
                Mancante.MagazzinoImpegno = RigheDati.Current("MAGAZZINOIMPEGNO")
                Mancante.UM = RigheDati.Current("UM")
                Mancante.GiacenzaMagImpegno = RigheDati.Current("GIACENZAMAGIMPEGNO")
                Mancante.QuantitaImpegnataOrdine = RigheDati.Current("QUANTITAIMPEGNATAORDINE")
                Mancante.QuantitaMancanteSuOrdine = RigheDati.Current("QUANTITAMANCANTESUORDINE")
                Mancante.QuantitaMancanteSettimana = RigheDati.Current("QUANTITAMANCANTESETTIMANA")
                Mancante.TipoLineaApprovvigionamento = RigheDati.Current("TIPOLINEAAPPROVVIGIONAMENTO")
                Mancante.LineaApprovvigionamento = RigheDati.Current("LINEAAPPROVVIGIONAMENTO")
                Mancante.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
                Mancante.CodArtFabb = RigheDati.Current("CODARTFABB")
                Mancante.DataPrimoApprovv = RigheDati.Current("DATAPRIMOAPPROVV")
                ' The column here is FORNITOREAPPR, which is shorter than the member name.
                Mancante.FornitoreApprovv = RigheDati.Current("FORNITOREAPPR")
                Mancante.QtaApprovv = RigheDati.Current("QTAAPPROVV")
                Return Mancante
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Owns its connection. On error it returns NessunMancante, so a failure looks the same to
        ''' the caller as "no shortages".
        ''' </summary>
        Public Function RecuperaPresenzaMancanti(ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As PresenzaMancanti
            Dim DBData As New Odbc.OdbcConnection
            Dim Presenza As PresenzaMancanti
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                Presenza = RecuperaPresenzaMancanti(DBData, Nothing, TipoOrdine, ChiaveRigaOrdine, ChiaveOrdine)
                DBData.Close()
                Return Presenza
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return PresenzaMancanti.NessunMancante
            Finally
                If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            End Try
        End Function

        ''' <summary>
        ''' For a caller with an open connection and no transaction.
        ''' </summary>
        Public Function RecuperaPresenzaMancanti(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As PresenzaMancanti
            Try
                Return RecuperaPresenzaMancanti(DBdata, Nothing, TipoOrdine, ChiaveRigaOrdine, ChiaveOrdine)
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return PresenzaMancanti.NessunMancante
            End Try
        End Function
        ''' <summary>
        ''' Sums the shortage quantities of one order line and turns them into a single
        ''' PresenzaMancanti value.
        ''' </summary>
        Public Function RecuperaPresenzaMancanti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As PresenzaMancanti
            Try
                Dim QuantitaMancanteOrdine As Decimal = 0
                Dim QuantitaMancanteSettimana As Decimal = 0
                Dim sSql As String = "SELECT SUM(QUANTITAMANCANTESUORDINE) AS QUANTITAMANCANTESUORDINE," &
                                            "SUM(QUANTITAMANCANTESETTIMANA) AS QUANTITAMANCANTESETTIMANA" &
                                            " FROM dt_mancanti"
                ' The only placeholder in the statement; the Parameters.AddWithValue call below
                ' fills it.
                sSql &= " WHERE DITTA=?"
                ' A TipoOrdine outside the four listed values, such as NonDefinito, adds no type
                ' filter, so rows of every order type with these keys are summed.
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.CaricoProd
                        sSql &= " AND TIPOORDINEIMPEGNO='P'"
                    Case TelnoVan.TelnoVan.TipoOrdine.Trasferimento
                        sSql &= " AND TIPOORDINEIMPEGNO='T'"
                    Case TelnoVan.TelnoVan.TipoOrdine.AltriCarichi
                        sSql &= " AND TIPOORDINEIMPEGNO='A'"
                    Case TelnoVan.TelnoVan.TipoOrdine.Vendita
                        sSql &= " AND TIPOORDINEIMPEGNO='V'"
                End Select
                sSql &= " AND CHIAVERIGAORDINEIMPEGNO=" & ChiaveRigaOrdine
                sSql &= " AND CHIAVEORDINEIMPEGNO=" & ChiaveOrdine
                ' TIPOORDINEIMPEGNO is part of the grouping. When no type filter was added,
                ' several groups can come back, one per order type.
                sSql &= " GROUP BY TIPOORDINEIMPEGNO,CHIAVERIGAORDINEIMPEGNO,CHIAVEORDINEIMPEGNO"

                ' SQL di ricerca mancanti
                Dim DBCommand As New Odbc.OdbcCommand(sSql, DBdata, DBdataTran)
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
                Dim RecordSetMancanti As New DataTable
                DBDataAdapter.Fill(RecordSetMancanti)
                Dim RigheDati As IEnumerator(Of DataRow) = RecordSetMancanti.Rows.GetEnumerator
                ' Each row overwrites the previous sums, so with several groups only the last row
                ' read is used. With no rows both totals stay 0.
                While RigheDati.MoveNext
                    QuantitaMancanteOrdine = RigheDati.Current("QUANTITAMANCANTESUORDINE")
                    QuantitaMancanteSettimana = RigheDati.Current("QUANTITAMANCANTESETTIMANA")
                End While

                ' Select Case True takes the first true case, so a shortage on the order outranks
                ' a weekly one. Example: order 3 and week 5 gives MancantiSuOrdine; order 0 and
                ' week 5 gives MancantiSuSettimana; zero or negative for both gives
                ' NessunMancante.
                Select Case True
                    Case QuantitaMancanteOrdine > 0
                        Return PresenzaMancanti.MancantiSuOrdine
                    Case QuantitaMancanteSettimana > 0
                        Return PresenzaMancanti.MancantiSuSettimana
                End Select

                Return PresenzaMancanti.NessunMancante
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return PresenzaMancanti.NessunMancante
            End Try
        End Function

        ''' <summary>
        ''' Owns its connection. It returns Nothing on error, while an order line with no shortages
        ''' gives an empty list.
        ''' </summary>
        Public Function RecuperaListaMancantiOrdine(ByVal TipoOrdine As TipoOrdine,
                                                    ByVal ChiaveRigaOrdine As Integer,
                                                    ByVal ChiaveOrdine As Integer) As List(Of Mancante)
            Dim DBData As New Odbc.OdbcConnection
            Dim ListaMancanti As List(Of Mancante)
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                ListaMancanti = RecuperaListaMancantiOrdine(DBData, Nothing, TipoOrdine, ChiaveRigaOrdine, ChiaveOrdine)
                DBData.Close()
                Return ListaMancanti
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            End Try
        End Function

        ''' <summary>
        ''' For a caller with an open connection and no transaction.
        ''' </summary>
        Public Function RecuperaListaMancantiOrdine(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByVal TipoOrdine As TipoOrdine,
                                                    ByVal ChiaveRigaOrdine As Integer,
                                                    ByVal ChiaveOrdine As Integer) As List(Of Mancante)
            Try
                Return RecuperaListaMancantiOrdine(DBdata, Nothing, TipoOrdine, ChiaveRigaOrdine, ChiaveOrdine)
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns every dt_mancanti row of the order line, filtered the same way as
        ''' RecuperaPresenzaMancanti but without grouping.
        ''' </summary>
        Public Function RecuperaListaMancantiOrdine(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByRef DBdataTran As Odbc.OdbcTransaction,
                                                    ByVal TipoOrdine As TipoOrdine,
                                                    ByVal ChiaveRigaOrdine As Integer,
                                                    ByVal ChiaveOrdine As Integer) As List(Of Mancante)
            Try
                Dim sSql As String
                Dim ListaMancanti As List(Of Mancante)
                sSql = "SELECT * FROM dt_mancanti "
                sSql &= " WHERE DITTA=?"
                ' As in the summing query, an order type other than the four listed adds no type
                ' condition.
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.CaricoProd
                        sSql &= " AND TIPOORDINEIMPEGNO='P'"
                    Case TelnoVan.TelnoVan.TipoOrdine.Trasferimento
                        sSql &= " AND TIPOORDINEIMPEGNO='T'"
                    Case TelnoVan.TelnoVan.TipoOrdine.AltriCarichi
                        sSql &= " AND TIPOORDINEIMPEGNO='A'"
                    Case TelnoVan.TelnoVan.TipoOrdine.Vendita
                        sSql &= " AND TIPOORDINEIMPEGNO='V'"
                End Select
                sSql &= " AND CHIAVERIGAORDINEIMPEGNO=" & ChiaveRigaOrdine
                sSql &= " AND CHIAVEORDINEIMPEGNO=" & ChiaveOrdine
                Dim DBCommand As Odbc.OdbcCommand = Nothing
                ' The transaction is given to the command only when the caller supplied one;
                ' otherwise the two-argument constructor is used.
                If Not DBdataTran Is Nothing Then
                    DBCommand = New Odbc.OdbcCommand(sSql, DBdata, DBdataTran)
                Else
                    DBCommand = New Odbc.OdbcCommand(sSql, DBdata)
                End If
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
                Dim RecordSetMancanti As New DataTable
                DBDataAdapter.Fill(RecordSetMancanti)
                Dim RigheDati As IEnumerator(Of DataRow) = RecordSetMancanti.Rows.GetEnumerator
                ' The list is created only after the fill succeeds, so Nothing always means an
                ' error and an empty list means no rows.
                ListaMancanti = New List(Of Mancante)
                While RigheDati.MoveNext
                    ' Each row is mapped by RiempiStrutturaMancante. If a mapping fails, its
                    ' Nothing result is still added as an element.
                    ListaMancanti.Add(RiempiStrutturaMancante(RigheDati))
                End While
                Return ListaMancanti
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Owns its connection and looks up the shortage of one component (a bill-of-materials or
        ''' packaging commitment) of an order line.
        ''' </summary>
        Public Function RecuperaMancanteComponenteOrdine(ByVal TipoOrdine As TipoOrdine, ByVal ChiaveComponente As Integer, ByVal TipoComponente As TipoComponenteImpegno, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As Mancante
            Dim DBData As New Odbc.OdbcConnection
            Dim Mancante As Mancante
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                Mancante = RecuperaMancanteComponenteOrdine(DBData, Nothing, TipoOrdine, ChiaveComponente, TipoComponente, ChiaveRigaOrdine, ChiaveOrdine)
                DBData.Close()
                Return Mancante
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            End Try
        End Function

        ''' <summary>
        ''' For a caller with an open connection and no transaction.
        ''' </summary>
        Public Function RecuperaMancanteComponenteOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveComponente As Integer, ByVal TipoComponente As TipoComponenteImpegno, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As Mancante
            Try
                Return RecuperaMancanteComponenteOrdine(DBdata, Nothing, TipoOrdine, ChiaveComponente, TipoComponente, ChiaveRigaOrdine, ChiaveOrdine)
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Builds on the order-line filter with the component type and the component key to target
        ''' a single shortage record.
        ''' </summary>
        Public Function RecuperaMancanteComponenteOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveComponente As Integer, ByVal TipoComponente As TipoComponenteImpegno, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer) As Mancante
            Try
                Dim sSql As String
                Dim Mancante As Mancante

                ' SQL di ricerca mancanti
                sSql = "SELECT * FROM dt_mancanti"
                sSql &= " WHERE DITTA=?"
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.CaricoProd
                        sSql &= " AND TIPOORDINEIMPEGNO='P'"
                    Case TelnoVan.TelnoVan.TipoOrdine.Trasferimento
                        sSql &= " AND TIPOORDINEIMPEGNO='T'"
                    Case TelnoVan.TelnoVan.TipoOrdine.AltriCarichi
                        sSql &= " AND TIPOORDINEIMPEGNO='A'"
                    Case TelnoVan.TelnoVan.TipoOrdine.Vendita
                        sSql &= " AND TIPOORDINEIMPEGNO='V'"
                End Select
                sSql &= " AND CHIAVERIGAORDINEIMPEGNO=" & ChiaveRigaOrdine
                sSql &= " AND CHIAVEORDINEIMPEGNO=" & ChiaveOrdine
                ' Distinta maps to 'I' and Imballo to 'M', matching the decoding in
                ' RiempiStrutturaMancante. Any other component type adds no TIPOIMPEGNO condition.
                Select Case TipoComponente
                    Case TipoComponenteImpegno.Distinta
                        sSql &= " AND TIPOIMPEGNO='I'"
                    Case TipoComponenteImpegno.Imballo
                        sSql &= " AND TIPOIMPEGNO='M'"
                End Select
                ' CHIAVEIMPEGNO is always filtered, even when no component type was added above.
                sSql &= " AND CHIAVEIMPEGNO=" & ChiaveComponente
                Dim DBCommand As Odbc.OdbcCommand = Nothing
                If Not DBdataTran Is Nothing Then
                    DBCommand = New Odbc.OdbcCommand(sSql, DBdata, DBdataTran)
                Else
                    DBCommand = New Odbc.OdbcCommand(sSql, DBdata)
                End If
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
                Dim RecordSetMancanti As New DataTable
                DBDataAdapter.Fill(RecordSetMancanti)
                Dim RigheDati As IEnumerator(Of DataRow) = RecordSetMancanti.Rows.GetEnumerator
                ' Starts from an empty Mancante, so "not found" returns that default object rather
                ' than Nothing; Nothing is returned only on error.
                Mancante = New Mancante
                While RigheDati.MoveNext
                    ' When several rows match, each one overwrites the last, and the final row
                    ' read is returned.
                    Mancante = RiempiStrutturaMancante(RigheDati)
                End While
                Return Mancante
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Owns its connection and totals the shortage of one product under the given warehouse,
        ''' year and week filters. It returns -1 on error so a failure can be told apart from a zero
        ''' total.
        ''' </summary>
        Public Function CalcolaTotQuantitaMancanteProdotto(ByVal CodiceProdotto As String, ByVal FiltraMagazzinoImpegno As String, ByVal FiltraAnno As Integer, ByVal FiltraSettimana As Integer) As Decimal
            Dim DBData As New Odbc.OdbcConnection
            Dim TotQuantita As Decimal
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                TotQuantita = CalcolaTotQuantitaMancanteProdotto(DBData, Nothing, CodiceProdotto, FiltraMagazzinoImpegno, FiltraAnno, FiltraSettimana)
                DBData.Close()
                Return TotQuantita
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return -1
            Finally
                If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            End Try
        End Function

        ''' <summary>
        ''' For a caller with an open connection and no transaction. Nothing as a Decimal result
        ''' becomes 0, so here an error reads as a zero total, unlike the -1 of the overload above.
        ''' </summary>
        Public Function CalcolaTotQuantitaMancanteProdotto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal FiltraMagazzinoImpegno As String, ByVal FiltraAnno As Integer, ByVal FiltraSettimana As Integer) As Decimal
            Try
                Return CalcolaTotQuantitaMancanteProdotto(DBdata, Nothing, CodiceProdotto, FiltraMagazzinoImpegno, FiltraAnno, FiltraSettimana)
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
#End Region

    End Class

End Namespace
