' Reads production-program rows from the dt_ordprz_prog table over ODBC and turns each row into a
' ProgrammaProduzione. Each query has three overloads. The first opens and closes its own
' connection from Login.DBAziendaString, the second takes an open connection, and the third also
' takes an optional transaction and does the real work; the first two delegate down that chain.
' The worker overloads bind Login.Azienda to the DITTA placeholder, fill a DataTable and hand each
' row's enumerator to RiempiStrutturaProgrammaProduzione. Failures are logged through
' Utility.LogRecord and turned into Nothing rather than rethrown, so a Nothing list means the
' query failed, not that it found nothing.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Namespace Global.PWKernel
    Partial Public Class FunzioniOrdiniProduzione

#Region "Variabili"
#End Region
#Region "Gestione Programma Produzione"

#Region "Struttura dati"
        ''' <summary>
        ''' Copies the columns of the row the enumerator currently points at into a new result, so
        ''' the caller must already have called MoveNext and got True. Most columns are assigned
        ''' directly and converted implicitly. A column whose value cannot be converted to the
        ''' field's type raises an exception, which is logged, and the result is set to Nothing.
        ''' Only OPERAZIONEESTERNA and STATOPROGRAMMA get explicit blank handling.
        ''' </summary>
        Public Function RiempiStrutturaProgrammaProduzione(ByVal RigheDati As IEnumerator(Of DataRow)) As ProgrammaProduzione
            Try
                With RiempiStrutturaProgrammaProduzione
                    .Chiave = RigheDati.Current("CHIAVE")
                    .ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
                    .ChiaveFase = RigheDati.Current("CHIAVEFASE")
                    .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                    .UM = RigheDati.Current("UM")
                    .Quantita = RigheDati.Current("QUANTITA")
                    .QuantitaProdotta = RigheDati.Current("QUANTITAPRODOTTA")
                    .QuantitaControllata = RigheDati.Current("QUANTITACONTROLLATA")
                    .QuantitaScarti = RigheDati.Current("QUANTITASCARTI")
                    .QuantitaRecuperata = RigheDati.Current("QUANTITARECUPERATA")
                    .QuantitaNonRecuperata = RigheDati.Current("QUANTITANONRECUPERATA")
                    .QuantitaVersata = RigheDati.Current("QUANTITAVERSATA")
                    .Impianto = RigheDati.Current("IMPIANTO")
                    .LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
                    .Reparto = RigheDati.Current("REPARTO")
                    .DataInizio = RigheDati.Current("DATAINIZIO")
                    .DataFine = RigheDati.Current("DATAFINE")
                    .Turno = RigheDati.Current("TURNO")
                    .NumeroOperai = RigheDati.Current("NUMEROOPERAI")
                    .NumeroMacchine = RigheDati.Current("NUMEROMACCHINE")
                    .Avanzamento = RigheDati.Current("AVANZAMENTO")
                    ' Concatenating with "" turns a DBNull into an empty string, so a null or
                    ' blank column leaves OperazioneEsterna at its default. Boolean.Parse accepts
                    ' only "True" or "False", ignoring case and surrounding spaces. A value such
                    ' as "1" throws, and the whole row then maps to Nothing.
                    If (RigheDati.Current("OPERAZIONEESTERNA") & "").Trim <> "" Then
                        .OperazioneEsterna = Boolean.Parse(RigheDati.Current("OPERAZIONEESTERNA"))
                    End If
                    .TotaleOre = RigheDati.Current("TOTALEORE")
                    .TotOrePausaOr = RigheDati.Current("TOTOREPAUSAOR")
                    .TotOrePausaSt = RigheDati.Current("TOTOREPAUSAST")
                    ' The one-letter code is trimmed and upper-cased before matching. For example,
                    ' " v" becomes "V" and maps to InProduzione.
                    Select Case (RigheDati.Current("STATOPROGRAMMA") & "").ToString.Trim.ToUpper
                        Case "C"    ' Confermato
                            .StatoProgramma = StatoOrdineProduzione.Confermato
                        Case "R"    ' Rilasciato
                            .StatoProgramma = StatoOrdineProduzione.Rilasciato
                        Case "I"    ' In Corso
                            .StatoProgramma = StatoOrdineProduzione.Incorso
                        Case "P"    ' In Pausa
                            .StatoProgramma = StatoOrdineProduzione.Pausa
                        Case "V"    ' In Produzione
                            .StatoProgramma = StatoOrdineProduzione.InProduzione
                        Case "W"    ' In Fase principale
                            .StatoProgramma = StatoOrdineProduzione.InFasePrincipale
                        Case "F"    ' Finito
                            .StatoProgramma = StatoOrdineProduzione.FinitoConfermato
                        Case "L"    ' Previsione
                            .StatoProgramma = StatoOrdineProduzione.Previsione
                        Case Else       ' Valore non gestito
                            ' Blank, null and unrecognised codes all fall back to Confermato, so a
                            ' row with no state reads as confirmed rather than failing.
                            .StatoProgramma = StatoOrdineProduzione.Confermato
                    End Select
                    .AvanzPrelievo = RigheDati.Current("AVANZPRELIEVO")
                    .Ordinamento = RigheDati.Current("ORDINAMENTO")
                    .OreForzate = RigheDati.Current("OREFORZATE")
                    .Efficienza = RigheDati.Current("EFFICIENZA")
                End With
            Catch ex As Exception
                ' Logged together with the current user. The function then yields Nothing instead
                ' of a partly filled result.
                Utility.LogRecord(ex, Login.Utente)
                RiempiStrutturaProgrammaProduzione = Nothing
            End Try
        End Function

#End Region

#Region "Recupera"
        ''' <summary>
        ''' Convenience overload for callers without a connection. It opens one, delegates to the
        ''' connection overload and closes it again. The inner overloads catch their own exceptions,
        ''' so this Catch mainly sees failures in setting the connection string or in Open.
        ''' </summary>
        Public Function RecuperaProgrammaProduzione(ByVal Chiave As Integer) As ProgrammaProduzione
            Dim DBdata As New OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' Esecuzione query
                Dim Appoggio As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, Chiave)
                DBdata.Close()
                Return Appoggio
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                ' Runs on every exit path, so a connection opened before an exception is never
                ' left open. The explicit Close on the success path makes this a no-op there.
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Passes Nothing as the transaction, so the command runs outside any transaction on the
        ''' caller's connection. The connection must already be open.
        ''' </summary>
        Public Function RecuperaProgrammaProduzione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ProgrammaProduzione
            Try
                Return RecuperaProgrammaProduzione(DBdata, Nothing, Chiave)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Worker overload that builds and runs the query. Chiave is an Integer, so concatenating
        ''' it into the SQL text can only add a number; only DITTA is bound as a parameter.
        ''' </summary>
        Public Function RecuperaProgrammaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ProgrammaProduzione
            Try
                ' Starts from a new instance, so when no row matches the key, an empty
                ' ProgrammaProduzione is returned rather than Nothing.
                Dim Appoggio As New ProgrammaProduzione
                Dim SQLpc As String = "SELECT * FROM dt_ordprz_prog WHERE DITTA=? AND CHIAVE=" & Chiave
                Dim Righe As OdbcCommand = Nothing
                ' When the caller has a pending transaction on this connection, ADO.NET requires
                ' the command to carry that transaction, otherwise execution throws. Without one,
                ' the plain constructor is used.
                If Not DBdataTran Is Nothing Then
                    Righe = New OdbcCommand(SQLpc, DBdata, DBdataTran)
                Else
                    Righe = New OdbcCommand(SQLpc, DBdata)
                End If
                ' ODBC placeholders are positional: the "@DITTA" name is not matched against the
                ' SQL, so the order of AddWithValue calls must follow the order of the ? marks.
                Righe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Dim Tabella As OdbcDataAdapter = New OdbcDataAdapter(Righe)
                Dim Programmi As New DataTable
                ' Fill leaves an already open connection open, so the caller keeps ownership of
                ' DBdata and of any transaction on it.
                Tabella.Fill(Programmi)
                With Programmi
                    Dim Riga As IEnumerator(Of DataRow) = .Rows.GetEnumerator
                    ' Each matching row overwrites Appoggio, so if several rows share the key, the
                    ' last one returned by the database wins.
                    While Riga.MoveNext
                        Appoggio = RiempiStrutturaProgrammaProduzione(Riga)
                    End While
                End With
                Return Appoggio
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Opens a private connection for the phase lookup and always closes it in Finally. It
        ''' passes Nothing as the transaction directly instead of going through the two-argument
        ''' overload.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaChiaveFase(ByVal ChiaveFase As Integer) As ArrayList
            Dim DBdata As New OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' Esecuzione query
                Dim Appoggio As ArrayList = RecuperaProgrammaProduzioneDaChiaveFase(DBdata, Nothing, ChiaveFase)
                DBdata.Close()
                Return Appoggio
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function


        ''' <summary>
        ''' Uses the caller's open connection without a transaction.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaChiaveFase(ByRef DBdata As OdbcConnection, ByVal ChiaveFase As Integer) As ArrayList

            Try
                Return RecuperaProgrammaProduzioneDaChiaveFase(DBdata, Nothing, ChiaveFase)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns every program of the given phase for the current company, one entry per row.
        ''' Rows with STATOPROGRAMMA 'L' are left out.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaChiaveFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                         ByVal ChiaveFase As Integer) As ArrayList
            Try
                Dim Programmi As New ArrayList
                Dim SQLpc As String = "SELECT * FROM dt_ordprz_prog WHERE DITTA=?"
                SQLpc &= " AND CHIAVEFASE=" & ChiaveFase
                ' 'L' is the code that RiempiStrutturaProgrammaProduzione maps to Previsione, so
                ' forecast programs are never returned by this lookup.
                SQLpc &= " AND STATOPROGRAMMA<>" & "'L'"
                Dim Righe As OdbcCommand = Nothing
                If Not DBdataTran Is Nothing Then
                    Righe = New OdbcCommand(SQLpc, DBdata, DBdataTran)
                Else
                    Righe = New OdbcCommand(SQLpc, DBdata)
                End If
                Righe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Dim Tabella As OdbcDataAdapter = New OdbcDataAdapter(Righe)
                Dim Appoggio As New DataTable
                Tabella.Fill(Appoggio)
                With Appoggio
                    Dim Riga As IEnumerator(Of DataRow) = .Rows.GetEnumerator
                    While Riga.MoveNext
                        ' Whatever the mapping returns is added, including its failure result, so
                        ' the list length always equals the number of rows read.
                        Programmi.Add(RiempiStrutturaProgrammaProduzione(Riga))
                    End While
                End With
                Return Programmi
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Opens a private connection for the order lookup and always closes it in Finally.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
            Dim DBdata As New OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' Esecuzione query
                Dim Appoggio As ArrayList = RecuperaProgrammaProduzioneDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
                DBdata.Close()
                Return Appoggio
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function


        ''' <summary>
        ''' Uses the caller's open connection without a transaction.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As ArrayList

            Try
                Return RecuperaProgrammaProduzioneDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same pattern as the phase lookup, but filtered on CHIAVEORDINE. Forecast rows ('L') are
        ''' again excluded. An order with no programs yields an empty list, not Nothing.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                           ByVal ChiaveOrdine As Integer) As ArrayList
            Try
                Dim Programmi As New ArrayList
                Dim SQLpc As String = "SELECT * FROM dt_ordprz_prog WHERE DITTA=?"
                SQLpc &= " AND CHIAVEORDINE=" & ChiaveOrdine
                SQLpc &= " AND STATOPROGRAMMA<>" & "'L'"
                Dim Righe As OdbcCommand = Nothing
                If Not DBdataTran Is Nothing Then
                    Righe = New OdbcCommand(SQLpc, DBdata, DBdataTran)
                Else
                    Righe = New OdbcCommand(SQLpc, DBdata)
                End If
                Righe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Dim Tabella As OdbcDataAdapter = New OdbcDataAdapter(Righe)
                Dim Appoggio As New DataTable
                Tabella.Fill(Appoggio)
                With Appoggio
                    Dim Riga As IEnumerator(Of DataRow) = .Rows.GetEnumerator
                    While Riga.MoveNext
                        Programmi.Add(RiempiStrutturaProgrammaProduzione(Riga))
                    End While
                End With
                Return Programmi
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' ChiaveFase is optional; its default of 0 means no phase filter is applied. It is passed
        ''' unchanged through both delegating overloads.
        ''' </summary>
        Function RecuperaListaProgrammiDaChiaveOrdine(ByVal ChiaveOrdine As Integer, Optional ByVal ChiaveFase As Integer = 0) As ArrayList
            Dim DBdata As New OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' Esecuzione query
                Dim Appoggio As ArrayList = RecuperaListaProgrammiDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, ChiaveFase)
                DBdata.Close()
                Return Appoggio
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        Function RecuperaListaProgrammiDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer,
                                                      Optional ByVal ChiaveFase As Integer = 0) As ArrayList
            Try
                Return RecuperaListaProgrammiDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, ChiaveFase)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike RecuperaProgrammaProduzioneDaChiaveOrdine, there is no STATOPROGRAMMA condition
        ''' here, so forecast ('L') programs are included in the result.
        ''' </summary>
        Function RecuperaListaProgrammiDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveOrdine As Integer, Optional ByVal ChiaveFase As Integer = 0) As ArrayList

            Try
                Dim Programmi As New ArrayList
                Dim SQLpc As String = "SELECT * FROM dt_ordprz_prog WHERE DITTA=?"
                SQLpc &= " AND CHIAVEORDINE=" & ChiaveOrdine
                ' Only a positive phase narrows the query, so 0 and negative values both return
                ' every phase. For example, ChiaveOrdine 12 with ChiaveFase 3 yields "... AND
                ' CHIAVEORDINE=12 AND CHIAVEFASE = 3", while ChiaveFase 0 stops after
                ' "CHIAVEORDINE=12".
                If ChiaveFase > 0 Then
                    SQLpc &= " AND CHIAVEFASE = " & ChiaveFase
                End If
                Dim Righe As OdbcCommand = Nothing
                If Not DBdataTran Is Nothing Then
                    Righe = New OdbcCommand(SQLpc, DBdata, DBdataTran)
                Else
                    Righe = New OdbcCommand(SQLpc, DBdata)
                End If
                Righe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Dim Tabella As OdbcDataAdapter = New OdbcDataAdapter(Righe)
                Dim Appoggio As New DataTable
                Tabella.Fill(Appoggio)
                With Appoggio
                    Dim Riga As IEnumerator(Of DataRow) = .Rows.GetEnumerator
                    While Riga.MoveNext
                        Programmi.Add(RiempiStrutturaProgrammaProduzione(Riga))
                    End While
                End With
                Return Programmi
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Takes the start date as an Integer and delegates with a private connection. It differs
        ''' from RecuperaProgrammadiProduzioneDaImpiantoData, which takes a Date and queries other
        ''' columns.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaImpiantoData(ByVal Impianto As String, ByVal DataInizio As Integer) As ArrayList
            Dim DBdata As New OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' Esecuzione query
                Dim Appoggio As ArrayList = RecuperaProgrammaProduzioneDaImpiantoData(DBdata, Nothing, Impianto, DataInizio)
                DBdata.Close()
                Return Appoggio
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function


        Function RecuperaProgrammaProduzioneDaImpiantoData(ByRef DBdata As OdbcConnection, ByVal Impianto As String, ByVal DataInizio As Integer) As ArrayList

            Try
                Return RecuperaProgrammaProduzioneDaImpiantoData(DBdata, Nothing, Impianto, DataInizio)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Matches Impianto against the CENTRODILAVORO column, not IMPIANTO. DataInizio is compared
        ''' for exact equality with the Integer value concatenated into the SQL. Forecast rows are
        ''' excluded.
        ''' </summary>
        Function RecuperaProgrammaProduzioneDaImpiantoData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                           ByVal Impianto As String, ByVal DataInizio As Integer) As ArrayList
            Try
                Dim Programmi As New ArrayList
                Dim SQLpc As String = "SELECT * FROM dt_ordprz_prog WHERE DITTA=?"
                ' This second ? is bound by the second AddWithValue below, so the two Parameters
                ' calls must stay in this order.
                SQLpc &= " AND CENTRODILAVORO=?"
                SQLpc &= " AND DATAINIZIO=" & DataInizio
                SQLpc &= " AND STATOPROGRAMMA<>" & "'L'"
                Dim Righe As OdbcCommand = Nothing
                If Not DBdataTran Is Nothing Then
                    Righe = New OdbcCommand(SQLpc, DBdata, DBdataTran)
                Else
                    Righe = New OdbcCommand(SQLpc, DBdata)
                End If
                Righe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Righe.Parameters.AddWithValue("@CENTRODILAVORO", Impianto & "")
                Dim Tabella As OdbcDataAdapter = New OdbcDataAdapter(Righe)
                Dim Appoggio As New DataTable
                Tabella.Fill(Appoggio)
                With Appoggio
                    Dim Riga As IEnumerator(Of DataRow) = .Rows.GetEnumerator
                    While Riga.MoveNext
                        Programmi.Add(RiempiStrutturaProgrammaProduzione(Riga))
                    End While
                End With
                Return Programmi
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Date-based variant. Its name differs from the Integer-based overload set only by "di",
        ''' so the two families are not overloads of each other.
        ''' </summary>
        Function RecuperaProgrammadiProduzioneDaImpiantoData(ByVal Impianto As String, ByVal DataInizio As Date) _
                    As ArrayList
            Dim DBdata As New OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' Esecuzione query
                Dim Appoggio As ArrayList = RecuperaProgrammadiProduzioneDaImpiantoData(DBdata, Nothing, Impianto, DataInizio)
                DBdata.Close()
                Return Appoggio
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function


        Function RecuperaProgrammadiProduzioneDaImpiantoData(ByRef DBdata As OdbcConnection, ByVal Impianto As String,
                                                             ByVal DataInizio As Date) As ArrayList

            Try
                Return RecuperaProgrammadiProduzioneDaImpiantoData(DBdata, Nothing, Impianto, DataInizio)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the programs of one plant whose start falls on the given calendar day, sorted by
        ''' start time. The time-of-day part of DataInizio is ignored.
        ''' </summary>
        Function RecuperaProgrammadiProduzioneDaImpiantoData(ByRef DBdata As OdbcConnection,
                                                             ByRef DBdataTran As OdbcTransaction,
                                                             ByVal Impianto As String, ByVal DataInizio As Date) As ArrayList
            Try
                Dim Programmi As New ArrayList
                ' Accepts rows whose DITTA is null, empty or equal to the current company, a wider
                ' match than the other queries use. It also requires STATO to be null or empty.
                Dim SQLpc As String = "SELECT * FROM dt_ordprz_prog WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                SQLpc &= " AND IMPIANTO=?"
                ' Both bounds are built from the same yyyy-MM-dd text, one at 00:00:00 and one at
                ' 23:59:59, so they cover the single day of DataInizio. They are sent as string
                ' literals for the database to compare with the DATAINIZIO column.
                SQLpc &= " AND DATAINIZIO>=" & "'" & DataInizio.ToString("yyyy-MM-dd") & " 00:00:00'"
                SQLpc &= " AND DATAINIZIO<=" & "'" & DataInizio.ToString("yyyy-MM-dd") & " 23:59:59'"
                SQLpc &= " AND STATOPROGRAMMA<>" & "'L'"
                ' The ordering comes from the database. The ArrayList keeps rows in the order Fill
                ' reads them, so callers get programs by increasing start time.
                SQLpc &= " ORDER BY DATAINIZIO"
                Dim Righe As OdbcCommand = Nothing
                If Not DBdataTran Is Nothing Then
                    Righe = New OdbcCommand(SQLpc, DBdata, DBdataTran)
                Else
                    Righe = New OdbcCommand(SQLpc, DBdata)
                End If
                ' Bound positionally: DITTA fills the first ? in the WHERE clause and IMPIANTO the
                ' second, matching the order in which the SQL text was built.
                Righe.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Righe.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
                Dim Tabella As OdbcDataAdapter = New OdbcDataAdapter(Righe)
                Dim Appoggio As New DataTable
                Tabella.Fill(Appoggio)
                With Appoggio
                    Dim Riga As IEnumerator(Of DataRow) = .Rows.GetEnumerator
                    While Riga.MoveNext
                        Programmi.Add(RiempiStrutturaProgrammaProduzione(Riga))
                    End While
                End With
                Return Programmi
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

#End Region

#End Region


    End Class
End Namespace
