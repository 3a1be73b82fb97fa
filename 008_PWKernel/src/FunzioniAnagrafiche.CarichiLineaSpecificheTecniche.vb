Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Recupera le linee caricate per data (ove presenti)
    ''' </summary>
    ''' <param name="Codice"></param>
    ''' <param name="TipoLinee"></param>
    ''' <returns>Collezione dei carichi se Ok, Nothing se ko</returns>
    ''' <remarks>La collezione restituita è una hashtable, la cui chiave è il codice linea, mentre il valore è una hashtable, la cui chiave è l'anno e il cui valore è una hashtable, cui chiave è il numero della settimana e cui valore è la struttura di caricolinea</remarks>
    Public Function RecuperaCarichiLinea(ByRef DBData As Odbc.OdbcConnection, _
                                        ByVal Codice As String, _
                                        Optional ByVal TipoLinee As TipoLinea = CType(-1, TipoLinea)) As Collections.Hashtable
        Try

            ' Passing Nothing as the transaction makes the query run on the connection outside any
            ' transaction.
            RecuperaCarichiLinea = RecuperaCarichiLinea(DBData, Nothing, Codice, TipoLinee)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCarichiLinea = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le linee caricate per data (ove presenti)
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Codice"></param>
    ''' <param name="TipoLinee"></param>
    ''' <returns>Collezione dei carichi se Ok, Nothing se ko</returns>
    ''' <remarks>La collezione restituita è una hashtable, la cui chiave è il codice linea, mentre il valore è una hashtable, la cui chiave è l'anno e il cui valore è una hashtable, cui chiave è il numero della settimana e cui valore è la struttura di caricolinea</remarks>
    Public Function RecuperaCarichiLinea(ByRef DBData As Odbc.OdbcConnection, _
                                        ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByVal Codice As String, _
                                        ByVal TipoLinee As TipoLinea) As Collections.Hashtable
        Try
            ' Rows with a null or empty DITTA are read for every company. Only rows with a null or
            ' empty STATO are read.
            Dim sSQL As String = "SELECT * FROM dt_prz_linee_carichi WHERE " & _
                                 "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " & _
                                 "(STATO IS NULL OR STATO = '')"
            ' Appending "" turns a Nothing code into an empty string, which then matches only rows
            ' whose CODICE is empty.
            sSQL &= " AND CODICE = '" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'"
            ' Any TipoLinea value other than these three adds no filter, so loads of every line
            ' type with that code are returned.
            Select Case TipoLinee
                Case FunzioniAnagrafiche.TipoLinea.Acquisto
                    sSQL &= " AND TIPOLINEA = 'A'"
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneInterna
                    sSQL &= " AND TIPOLINEA = 'P'"
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneEsterna
                    sSQL &= " AND TIPOLINEA = 'T'"
            End Select
            Dim cmdDati As Odbc.OdbcCommand = Nothing
            ' A Nothing transaction means the command is not enlisted. A caller with an open
            ' transaction on this connection must pass it in.
            If DBDataTran Is Nothing Then
                cmdDati = New Odbc.OdbcCommand(sSQL, DBData)
            Else
                cmdDati = New Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            Dim rsDati As Odbc.OdbcDataReader = cmdDati.ExecuteReader

            Dim TmpCarico As CaricoLinea
            TmpCarico = Nothing

            Dim Collezione As New Collections.Hashtable
            Do While rsDati.Read
                ' The result nests three Hashtables: line code, then year, then week, ending in a
                ' CaricoLinea. Keys are the column values as the reader returns them, so a lookup
                ' must use the same boxed type. A boxed Integer never equals a boxed Short or
                ' Decimal key.
                If Not Collezione.ContainsKey(rsDati("CODICE")) Then Collezione.Add(rsDati("CODICE"), New Collections.Hashtable)
                If Not Collezione(rsDati("CODICE")).ContainsKey(rsDati("ANNO")) Then Collezione(rsDati("CODICE")).Add(rsDati("ANNO"), New Collections.Hashtable)
                ' When several rows share code, year and week, only the first one read is kept and
                ' later ones are skipped.
                If Not Collezione(rsDati("CODICE"))(rsDati("ANNO")).ContainsKey(rsDati("SETTIMANA")) Then
                    TmpCarico = RiempiStrutturaCaricoLinea(rsDati)
                    Collezione(rsDati("CODICE"))(rsDati("ANNO"))(rsDati("SETTIMANA")) = TmpCarico
                End If
            Loop
            rsDati.Close()

            'restituisco la collezione
            RecuperaCarichiLinea = Collezione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCarichiLinea = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce le linee caricate per data
    ''' </summary>
    ''' <returns>True se Ok, false se ko</returns>
    ''' <remarks></remarks>
    Public Function InserisciCaricoLinea(ByVal CodLinea As String, _
                                         ByVal Tipo As TipoLinea, _
                                         ByVal Anno As Integer, _
                                         ByVal Settimana As Integer, _
                                         ByVal CapacitaDisponibile As Decimal, _
                                         ByVal CapacitaPrevista As Decimal, _
                                         ByVal CapacitaAttuale As Decimal) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' This overload owns the connection and the transaction. Callers that already hold a
            ' transaction should call the overload that takes one, so the work joins it.
            DBTran = DBData.BeginTransaction

            ' The inner overload logs and returns False instead of throwing. This throw is what
            ' routes a failure to the rollback below, so the row is never committed half-done.
            If Not InserisciCaricoLinea(DBData, _
                                        DBTran, _
                                        CodLinea, _
                                        Tipo, _
                                        Anno, _
                                        Settimana, _
                                        CapacitaDisponibile, _
                                        CapacitaPrevista, _
                                        CapacitaAttuale) Then Throw New Exception("er_InserisciCaricoLinea_" & CodLinea)


            DBTran.Commit()
            DBData.Close()
            InserisciCaricoLinea = True
        Catch ex As Exception
            ' DBTran stays Nothing when opening the connection fails, so there is nothing to roll
            ' back in that case.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciCaricoLinea = False
        Finally
            ' Closes the connection on the error path, because the Close after Commit is skipped
            ' when an exception is thrown.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce le linee caricate per data
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodLinea"></param>
    ''' <param name="Tipo"></param>
    ''' <param name="Anno"></param>
    ''' <param name="Settimana"></param>
    ''' <param name="CapacitaDisponibile"></param>
    ''' <param name="CapacitaPrevista"></param>
    ''' <param name="CapacitaAttuale"></param>
    ''' <returns>True se Ok, false se ko</returns>
    ''' <remarks></remarks>
    Public Function InserisciCaricoLinea(ByRef DBData As Odbc.OdbcConnection, _
                                         ByRef DBDataTran As Odbc.OdbcTransaction, _
                                         ByVal CodLinea As String, _
                                         ByVal Tipo As TipoLinea, _
                                         ByVal Anno As Integer, _
                                         ByVal Settimana As Integer, _
                                         ByVal CapacitaDisponibile As Decimal, _
                                         ByVal CapacitaPrevista As Decimal, _
                                         ByVal CapacitaAttuale As Decimal) As Boolean
        Try
            Dim sSQL As String = "INSERT INTO dt_prz_linee_carichi(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, TIPOLINEA, ANNO, SETTIMANA, CAPACITADISPONIBILE, CAPACITAPREVISTA, CAPACITAATTUALE) VALUES"
            ' Rows are written with an empty STATO and the current company in DITTA, so
            ' RecuperaCarichiLinea reads them back.
            sSQL &= " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            sSQL &= " '" & Utility.ValidateString((CodLinea & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "',"
            Select Case Tipo
                Case TipoLinea.Acquisto
                    sSQL &= " 'A',"
                Case TipoLinea.ProduzioneInterna
                    sSQL &= " 'P',"
                Case TipoLinea.ProduzioneEsterna
                    sSQL &= " 'T',"
            End Select
            sSQL &= Anno & ","
            sSQL &= Settimana & ","
            ' The decimal is rounded to six places, then written with the invariant culture, so
            ' the decimal separator is always a dot whatever the current culture. For example,
            ' 2.1234567 rounds to 2.123457 and goes into the SQL as 2.123457.
            sSQL &= Math.Round(CapacitaDisponibile, 6, MidpointRounding.AwayFromZero).ToString(Globalization.CultureInfo.InvariantCulture) & ","
            sSQL &= Math.Round(CapacitaPrevista, 6, MidpointRounding.AwayFromZero).ToString(Globalization.CultureInfo.InvariantCulture) & ","
            sSQL &= Math.Round(CapacitaAttuale, 6, MidpointRounding.AwayFromZero).ToString(Globalization.CultureInfo.InvariantCulture) & ")"

            Dim cmdDati As New Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
            ' Exactly one row must be written. Any other count is treated as a failure, so the
            ' wrapper rolls the transaction back.
            If cmdDati.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciCaricoLinea")

            InserisciCaricoLinea = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciCaricoLinea = False
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti i carichi della linea indicata
    ''' </summary>
    ''' <returns>True se Ok, false se ko</returns>
    ''' <remarks></remarks>
    Public Function EliminaCarichiLinea(ByVal CodLinea As String, _
                                        ByVal Tipo As TipoLinea) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            If Not EliminaCarichiLinea(DBData, _
                                       DBTran, _
                                       CodLinea, _
                                       Tipo) Then Throw New Exception("er_EliminaCarichiLinea_" & CodLinea)

            DBTran.Commit()
            DBData.Close()
            EliminaCarichiLinea = True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaCarichiLinea = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti i carichi della linea indicata
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodLinea"></param>
    ''' <param name="Tipo"></param>
    ''' <returns>True se Ok, false se ko</returns>
    ''' <remarks></remarks>
    Public Function EliminaCarichiLinea(ByRef DBData As Odbc.OdbcConnection, _
                                        ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByVal CodLinea As String, _
                                        ByVal Tipo As TipoLinea) As Boolean
        Try
            Dim DeleteCondition As New Specialized.StringCollection
            DeleteCondition.Add("CODICE = '" & Utility.ValidateString((CodLinea & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            ' Any TipoLinea value other than these three adds no type condition, so every load
            ' with that code is deleted whatever its line type.
            Select Case Tipo
                Case FunzioniAnagrafiche.TipoLinea.Acquisto
                    DeleteCondition.Add("TIPOLINEA = 'A'")
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneInterna
                    DeleteCondition.Add("TIPOLINEA = 'P'")
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneEsterna
                    DeleteCondition.Add("TIPOLINEA = 'T'")
            End Select
            ' Only a negative result counts as failure. Deleting zero rows is a success.
            If Utility.DeleteRecord(DBData, _
                                    DBDataTran, _
                                    "dt_prz_linee_carichi", _
                                    DeleteCondition, _
                                    True) < 0 Then Throw New Exception("er_DeleteRecord_" & CodLinea)

            EliminaCarichiLinea = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaCarichiLinea = False
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti i carichi linea successivi ad oggi
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaCarichiLineeDaOggi() As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            If Not EliminaCarichiLineeDaOggi(DBData, _
                                             DBTran) Then Throw New Exception("er_EliminaCarichiLineeDaOggi")

            DBTran.Commit()
            DBData.Close()
            EliminaCarichiLineeDaOggi = True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaCarichiLineeDaOggi = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti i carichi linea successivi ad oggi
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaCarichiLineeDaOggi(ByRef DBData As Odbc.OdbcConnection, _
                                              ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean
        Try
            Dim DeleteCondition As New Specialized.StringCollection
            ' AND binds tighter than OR, so this keeps every later year plus the current year from
            ' the current week on. If today falls in week 10, weeks 10 onward of this year are
            ' deleted and week 9 stays. Week numbering is whatever Utility.WeekOfYear returns.
            DeleteCondition.Add("(ANNO > " & Date.Today.Year & " OR ANNO = " & Date.Today.Year & " AND SETTIMANA >= " & Utility.WeekOfYear(Date.Today) & ")")
            If Utility.DeleteRecord(DBData, _
                                    DBDataTran, _
                                    "dt_prz_linee_carichi", _
                                    DeleteCondition, _
                                    True) < 0 Then Throw New Exception("er_EliminaCarichiLineeDaOggi")

            EliminaCarichiLineeDaOggi = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaCarichiLineeDaOggi = False
        End Try
    End Function

    ''' <summary>
    ''' Riempie la struttura della specifica tecnica 
    ''' </summary>
    ''' <returns>Struttura della specifica tecnica, vuota se errore</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaSpecificaTecnica(ByVal RigheDati As IEnumerator) As SpecificaTecnica
        ' Reads from RigheDati.Current, so the caller must have called MoveNext and got True
        ' first. Any failed field conversion logs the error and returns Nothing instead of a
        ' partial structure.
        Try
            Dim s As New SpecificaTecnica

            s.Codice = RigheDati.Current("CODICE")
            s.Descrizione = RigheDati.Current("DESCRIZIONE")
            s.DescrizioneLunga = RigheDati.Current("DESCRIZIONELUNGA")
            s.Tipo = RigheDati.Current("TIPO")
            s.TipoConfronto = RigheDati.Current("TIPOCONFRONTO")
            s.Um = RigheDati.Current("UM")
            s.ValoriPredefiniti = RigheDati.Current("VALORIPREDEFINITI")
            s.Decimali = RigheDati.Current("DECIMALI")
            s.DataBase = RigheDati.Current("DB")
            s.Tabella = RigheDati.Current("TABELLA")
            s.ColonnaCodice = RigheDati.Current("COLONNACODICE")
            s.ColonnaDescrizione = RigheDati.Current("COLONNADESCRIZIONE")
            s.CondizioneTabella = RigheDati.Current("CONDIZIONETABELLA")
            ' Appending "" turns DBNull into an empty string, so a missing value gives False.
            ' Boolean.Parse accepts only "True" or "False" text. Any other text throws, and the
            ' whole structure comes back as Nothing.
            If RigheDati.Current("USAFILTRO") & "" <> "" Then
                s.UtilizzaComeFiltro = Boolean.Parse(RigheDati.Current("USAFILTRO"))
            Else
                s.UtilizzaComeFiltro = False
            End If
            If RigheDati.Current("VISUALIZZAWEB") & "" <> "" Then
                s.VisualizzaWeb = Boolean.Parse(RigheDati.Current("VISUALIZZAWEB"))
            Else
                s.VisualizzaWeb = False
            End If
            s.AliasCodice = RigheDati.Current("ALIASCODICE")
            s.Tolleranza = RigheDati.Current("TOLLERANZA")
            s.TipoTolleranza = RigheDati.Current("TIPOTOLLERANZA")
            s.TipoDatoEreditato = RigheDati.Current("TIPODATOEREDITATO")
            s.CondizioneEreditato = RigheDati.Current("CONDIZIONEEREDITATO")
            s.Obbligatorio = RigheDati.Current("OBBLIGATORIO")

            RiempiStrutturaSpecificaTecnica = s

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaSpecificaTecnica = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la struttura della specifica tecnica richiesta
    ''' </summary>
    ''' <param name="Codice">Codice della specifica tecnica richiesta</param>
    ''' <returns>Dati della specifica tecnica richiesta</returns>
    ''' <remarks></remarks>
    Public Function RecuperaSpecificaTecnica(ByVal Codice As String) As SpecificaTecnica
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' This wrapper opens its own connection without a transaction and closes it in Finally
            ' whether or not the read succeeds.
            Dim Temp As SpecificaTecnica = RecuperaSpecificaTecnica(DBData, Codice)

            DBData.Close()
            RecuperaSpecificaTecnica = Temp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaSpecificaTecnica = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la struttura della specifica tecnica richiesta
    ''' </summary>
    ''' <param name="DBdata">Database da utilizzare</param>
    ''' <param name="Codice">Codice della specifica tecnica richiesta</param>
    ''' <returns>Dati della specifica tecnica richiesta</returns>
    ''' <remarks></remarks>
    Public Function RecuperaSpecificaTecnica(ByRef DBdata As Odbc.OdbcConnection, _
                                             ByVal Codice As String) As SpecificaTecnica
        Try
            Return RecuperaSpecificaTecnica(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la struttura della specifica tecnica richiesta
    ''' </summary>
    ''' <param name="DBdata">Database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione da utilizzare</param>
    ''' <param name="Codice">Codice della specifica tecnica richiesta</param>
    ''' <returns>Dati della specifica tecnica richiesta</returns>
    ''' <remarks></remarks>
    Public Function RecuperaSpecificaTecnica(ByRef DBdata As Odbc.OdbcConnection, _
                                             ByRef DBdataTran As Odbc.OdbcTransaction, _
                                             ByVal Codice As String) As SpecificaTecnica
        Try
            ' The returned structure starts out empty, so a code with no matching row yields an
            ' empty SpecificaTecnica rather than Nothing.
            Dim TmpStruct As New SpecificaTecnica

            Dim sSQL As String = "SELECT * FROM an_spetec WHERE DITTA='" & Login.Azienda & "' AND CODICE=?"

            Dim cmdData As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                cmdData = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Else
                cmdData = New Odbc.OdbcCommand(sSQL, DBdata)
            End If
            ' ODBC binds parameters by position to the "?" markers, so the name given here is not
            ' used and the order of additions must follow the markers. Appending "" turns a
            ' Nothing code into an empty string.
            cmdData.Parameters.AddWithValue("@CODICE", Codice & "")
            Dim adpData As New Odbc.OdbcDataAdapter(cmdData)
            Dim dtData As New DataTable
            adpData.Fill(dtData)

            ' The enumerator is handed to RiempiStrutturaSpecificaTecnica, which reads its current
            ' row, so each call must follow a successful MoveNext.
            Dim righe As IEnumerator = dtData.Rows.GetEnumerator

            ' When several rows match, each overwrites the previous one and the last row read
            ' wins. When none match, the empty SpecificaTecnica created above is returned rather
            ' than Nothing.
            Do While righe.MoveNext
                TmpStruct = RiempiStrutturaSpecificaTecnica(righe)
            Loop

            RecuperaSpecificaTecnica = TmpStruct
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaSpecificaTecnica = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sorted list delle specifiche tecniche
    ''' </summary>
    ''' <returns>Lista delle specifiche tecniche</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaSpecificheTecniche() As Collections.SortedList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Temp As Collections.SortedList = RecuperaListaSpecificheTecniche(DBData)

            DBData.Close()
            RecuperaListaSpecificheTecniche = Temp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaSpecificheTecniche = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sorted list delle specifiche tecniche
    ''' </summary>
    ''' <param name="DBdata">Database da utilizzare</param>
    ''' <returns>Lista delle specifiche tecniche</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaSpecificheTecniche(ByRef DBdata As Odbc.OdbcConnection) As Collections.SortedList
        Try
            Return RecuperaListaSpecificheTecniche(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sorted list delle specifiche tecniche
    ''' </summary>
    ''' <param name="DBdata">Database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione da utilizzare</param>
    ''' <returns>Lista delle specifiche tecniche</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaSpecificheTecniche(ByRef DBdata As Odbc.OdbcConnection, _
                                                    ByRef DBdataTran As Odbc.OdbcTransaction) As Collections.SortedList
        Try
            Dim ListaRisultati As New Collections.SortedList

            Dim sSQL As String = "SELECT * FROM an_spetec WHERE DITTA='" & Login.Azienda & "'"

            Dim cmdData As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                cmdData = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Else
                cmdData = New Odbc.OdbcCommand(sSQL, DBdata)
            End If
            Dim adpData As New Odbc.OdbcDataAdapter(cmdData)
            Dim dtData As New DataTable
            adpData.Fill(dtData)

            Dim righe As IEnumerator = dtData.Rows.GetEnumerator

            Do While righe.MoveNext
                ' Only the first row for each code is kept. A null code becomes the key "". An
                ' entry's value can be Nothing when filling the structure failed.
                If Not ListaRisultati.ContainsKey(righe.Current("CODICE") & "") Then ListaRisultati.Add(righe.Current("CODICE") & "", RiempiStrutturaSpecificaTecnica(righe))
            Loop

            RecuperaListaSpecificheTecniche = ListaRisultati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaSpecificheTecniche = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sorted list con gli alias delle specifiche tecniche
    ''' </summary>
    ''' <returns>Lista delle specifiche tecniche</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaAliasSpecificheTecniche() As Collections.SortedList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Temp As Collections.SortedList = RecuperaListaAliasSpecificheTecniche(DBData)

            DBData.Close()
            RecuperaListaAliasSpecificheTecniche = Temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAliasSpecificheTecniche = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sorted list con gli alias delle specifiche tecniche
    ''' </summary>
    ''' <param name="DBdata">Database da utilizzare</param>
    ''' <returns>Lista delle specifiche tecniche</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaAliasSpecificheTecniche(ByRef DBdata As Odbc.OdbcConnection) As Collections.SortedList
        Try
            Return RecuperaListaAliasSpecificheTecniche(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sorted list con gli alias delle specifiche tecniche
    ''' </summary>
    ''' <param name="DBdata">Database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione da utilizzare</param>
    ''' <returns>Lista delle specifiche tecniche</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaAliasSpecificheTecniche(ByRef DBdata As Odbc.OdbcConnection, _
                                                         ByRef DBdataTran As Odbc.OdbcTransaction) As Collections.SortedList
        Try
            Dim ListaRisultati As New Collections.SortedList

            Dim sSQL As String = "SELECT * FROM an_spetec WHERE DITTA='" & Login.Azienda & "'"

            Dim cmdData As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                cmdData = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Else
                cmdData = New Odbc.OdbcCommand(sSQL, DBdata)
            End If
            Dim adpData As New Odbc.OdbcDataAdapter(cmdData)
            Dim dtData As New DataTable
            adpData.Fill(dtData)

            Dim righe As IEnumerator = dtData.Rows.GetEnumerator

            Do While righe.MoveNext
                ' Rows are keyed by alias, so rows without an alias all share the key "" and only
                ' the first of them is kept. Two codes with the same alias also collapse to the
                ' first one read.
                If Not ListaRisultati.ContainsKey(righe.Current("ALIASCODICE") & "") Then ListaRisultati.Add(righe.Current("ALIASCODICE") & "", RiempiStrutturaSpecificaTecnica(righe))
            Loop

            RecuperaListaAliasSpecificheTecniche = ListaRisultati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAliasSpecificheTecniche = Nothing
        End Try
    End Function

End Class
