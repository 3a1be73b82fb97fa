Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Turns a key from the comma list into a canonical integer literal before it is concatenated
    ''' into a WHERE clause, so only digits and an optional leading minus reach the SQL text.
    ''' Leading and trailing blanks and a sign are accepted, so " 0042 " becomes "42". Empty,
    ''' non-numeric or out-of-range text throws, and the callers turn that into a False result.
    ''' </summary>
    Private Shared Function ChiaveNumerica(ByVal Chiave As String) As String
        Return Long.Parse(Chiave, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

#Region "Raggruppamento DDT in rotte"
    ''' <summary>
    ''' Esegue l'unione delle rotte per gli allestimenti la cui chiave è specificata nella Lista delle chiavi allestimento.
    ''' </summary>
    ''' <param name="ListaChiaviAllestimenti">Lista delle chiavi degli allestimenti alle quali assegnare la stessa rotta.</param>
    ''' <param name="NuovaRotta">Rotta che deve essere assegnata in caso se la stessa sia già stata calcolata oppure meno.</param>
    ''' <returns>
    ''' Restituisce valore TRUE se l'unione delle rotte è stata effettuata correttamente.
    ''' Restituisce valore FALSE se si è verificato un errore e non è stato possibile unire le rotte.
    ''' </returns>
    Public Function UnisciRotte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviAllestimenti As String, Optional ByVal NuovaRotta As String = "") As Boolean
        Try
            'Cerco se esiste già una rotta assegnata alle ddt del documento che sto spostando
            If (NuovaRotta & "").Trim = "" Then
                Dim Chiavi() As String = ListaChiaviAllestimenti.Split(",")
                ' MIN returns the lowest route already held by any listed document. COALESCE gives
                ' an empty string when none has one, and that triggers drawing a new number below.
                Dim sSQL As String = "SELECT COALESCE(MIN(NULLIF(ROTTA,'')),'') AS ROTTA FROM dt_allven_head WHERE CHIAVE IN (" & String.Join(",", Enumerable.Repeat("?", Chiavi.Length)) & ")"

                Dim CmdRecord As OdbcCommand
                CmdRecord = Nothing
                If DBdataTran Is Nothing Then
                    CmdRecord = New OdbcCommand(sSQL, DBdata)
                Else
                    CmdRecord = New OdbcCommand(sSQL, DBdata, DBdataTran)
                End If
                For Each Valore As String In Chiavi
                    ' ODBC binds "?" markers by position and ignores the parameter name, so what
                    ' matters is one value per key in list order.
                    CmdRecord.Parameters.AddWithValue("@Chiave", Valore)
                Next
                ' Concatenating with "" turns a Nothing or DBNull result into an empty string
                ' before Trim.
                NuovaRotta = (CmdRecord.ExecuteScalar() & "").trim

                If (NuovaRotta & "").Trim = "" Then
                    'NuovaRotta è vuoto nessuna ddt ha la rotta
                    Dim Pegaso As New FunzioniPegasoWeb(Me.Login)
                    ' Reached only when no listed document has a route yet. The next number for
                    ' the current year is drawn, and the counter is then advanced past it.
                    Dim _listCodici As ArrayList = Pegaso.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA")
                    NuovaRotta = Pegaso.calcolaNumDoc_Contatore(DBdata, DBdataTran, _listCodici, Date.Now.ToString("yyyy"), True)
                    Pegaso.SettaContatoreNumeroDoc(DBdata, DBdataTran, NuovaRotta, Date.Now.ToString("yyyy"), _listCodici)
                End If
            End If

            ' The same route goes to every listed key, whether it was passed in or found above. If
            ' an update fails partway through, earlier rows are not undone here; only the caller's
            ' transaction can undo them. An empty list yields one empty key, which fails in
            ' ChiaveNumerica after a route number may already have been drawn.
            For Each Chiave As String In ListaChiaviAllestimenti.Split(",")
                'Assegno ad ogni allestimento la NuovaRotta
                Dim WhereClause As New Specialized.StringCollection
                WhereClause.Add("CHIAVE=" & ChiaveNumerica(Chiave))

                Dim iRtn As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_allven_head", NuovaRotta, "ROTTA", WhereClause)
                If iRtn <> 1 Then
                    Throw New Exception("er_SetFlag")
                End If
            Next

            Return True
        Catch ex As Exception
            ' Every error is logged and turned into False. The caller gets no exception and must
            ' roll back its own transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla che i dati delle rotte siano legati da VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE.
    ''' Controlla che assegnando stessa rotta alle DDT indicata nella lista ci siano solo e unicamente ddt 
    ''' con VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE coerente.
    ''' </summary>
    ''' <param name="ListaChiaviAllestimenti">Chiavi degli allestimenti che avranno univocamente la stessa rotta.</param>
    ''' <returns>
    ''' TRUE se assegnando stessa rotta alle DDT ci saranno solo e unicamente ddt 
    ''' con VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE coerenti.
    ''' FALSE se dopo l'assegnazione stessa rotta alle DDT non ci risultasse un univocità 
    ''' di VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE di tutte le DDT.
    ''' </returns>
    Public Function ControllaDatiRotteDaListaChiavi(ByVal ListaChiaviAllestimenti As String) As Boolean
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A mismatch and an error both surface as False. A mismatch is also logged under
            ' "er_UnisciRotte", and the read-only transaction is rolled back.
            If Not ControllaDatiRotteDaListaChiavi(DBdata, DBdataTran, ListaChiaviAllestimenti) Then
                Throw New Exception("er_UnisciRotte")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Controlla che i dati delle rotte siano legati da VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE.
    ''' Controlla che assegnando stessa rotta alle DDT indicata nella lista non ci siano più ddt con 
    ''' coppie diverse di VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE rispetto a quelle appunto indicate nella lista.
    ''' </summary>
    ''' <param name="ListaChiaviAllestimenti">Chiavi degli allestimenti che avranno univocamente la stessa rotta.</param>
    ''' <returns>
    ''' TRUE se assegnando stessa rotta alle DDT ci saranno solo e unicamente ddt 
    ''' con VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE coerenti.
    ''' FALSE se dopo l'assegnazione stessa rotta alle DDT non ci risultasse un univocità di 
    ''' VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE di tutte le DDT.
    ''' </returns>
    Public Function ControllaDatiRotteDaListaChiavi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviAllestimenti As String) As Boolean
        Try
            Dim VettoreDB As String = ""
            Dim ModalitaConsegnaDB As String = ""
            Dim ModalitaSpedizioneDB As String = ""

            'Controlla congruenza della richiesta
            Dim Congruo As Boolean = True

            Dim Chiavi() As String = ListaChiaviAllestimenti.Split(",")
            Dim Segnaposti As String = String.Join(",", Enumerable.Repeat("?", Chiavi.Length))

            ' Self-join over the listed documents: a row is counted when another listed row
            ' differs from it in carrier, delivery mode or shipping mode. Keys 1, 2 and 3 with
            ' carriers A, A and B give a count of 3, because rows 1 and 2 differ from row 3 and
            ' row 3 differs from both. A comparison with NULL is never true, so a NULL field never
            ' counts as a difference.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_allven_head AS D1 WHERE CHIAVE IN (" & Segnaposti & ") AND "
            sSQL &= " EXISTS (SELECT 1 FROM dt_allven_head AS D2 WHERE CHIAVE IN (" & Segnaposti & ") AND "
            sSQL &= " (D1.VETTORE<>D2.VETTORE OR D1.MODALITACONSEGNA <> D2.MODALITACONSEGNA OR D1.MODALITASPEDIZIONE <> D2.MODALITASPEDIZIONE))"

            Dim CmdRecord As OdbcCommand
            CmdRecord = Nothing
            If DBdataTran Is Nothing Then
                CmdRecord = New OdbcCommand(sSQL, DBdata)
            Else
                CmdRecord = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' The placeholder list appears twice in the statement and ODBC binds by position, not
            ' by name. The keys are therefore added once for the outer IN and again, in the same
            ' order, for the inner one.
            For Each Valore As String In Chiavi
                CmdRecord.Parameters.AddWithValue("@Chiave", Valore)
            Next
            For Each Valore As String In Chiavi
                CmdRecord.Parameters.AddWithValue("@Chiave", Valore)
            Next
            ' A single key always passes, since a row never differs from itself.
            If CmdRecord.ExecuteScalar > 0 Then
                'Esiste almeno una fascia diversa di allestimento, non posso unire le rotte
                Return False
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assegna ad ogni DDT la propria rotta
    ''' </summary>
    ''' <param name="ListaChiaviDDT">Lista delle DDT dalla quale separare le rotte.</param>
    ''' <returns>
    ''' Restituisce valore TRUE se la separazione delle rotte è stata effettuata correttamente.
    ''' Restituisce valore FALSE se si è verificato un errore e non è stato possibile separare le rotte.
    ''' </returns>
    Public Function SeparaRotte(ByVal ListaChiaviDDT As String) As Boolean
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not SeparaRotte(DBdata, DBdataTran, ListaChiaviDDT) Then
                Throw New Exception("er_UnisciRotte")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Assegna ad ogni DDT la propria rotta
    ''' </summary>
    ''' <param name="ListaChiaviDDT">Lista delle DDT dalla quale separare le rotte.</param>
    ''' <returns>
    ''' Restituisce valore TRUE se la separazione delle rotte è stata effettuata correttamente.
    ''' Restituisce valore FALSE se si è verificato un errore e non è stato possibile separare le rotte.
    ''' </returns>
    Public Function SeparaRotte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviDDT As String, Optional ByVal NuovaRotta As String = "") As Boolean
        Try
            'Calcolo i dati per la numerazione rotte del documento
            Dim Pegaso As New FunzioniPegasoWeb(Me.Login)
            ' Read once and reused for every counter update in the loop.
            Dim _listCodici As ArrayList = Pegaso.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA")

            For Each Chiave As String In ListaChiaviDDT.Split(",")
                'Ad ogni documento viene legata distintamente una rotta
                Dim _NuovaRotta As String = Me.CalcolaRotta(DBdata, DBdataTran)

                If (_NuovaRotta & "").Trim = "" Then
                    Throw New Exception("er_calcolaNumDoc_Contatore_ROTTA")
                End If

                Dim WhereClause As New Specialized.StringCollection
                WhereClause.Add("CHIAVE=" & ChiaveNumerica(Chiave))

                Dim iRtn As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_allven_head", _NuovaRotta, "ROTTA", WhereClause)
                If iRtn <> 1 Then
                    Throw New Exception("er_SetFlag")
                End If

                ' CalcolaRotta calls SettaContatoreNumeroDoc only for numbers it found in use, so
                ' the number it returns is recorded here, after the write. This is what makes the
                ' next iteration of the loop draw a later number.
                If Not Pegaso.SettaContatoreNumeroDoc(DBdata, DBdataTran, _NuovaRotta, Date.Now.ToString("yyyy"), _listCodici) Then
                    Throw New Exception("er_SettaContatoreNumeroDoc_ROTTA")
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prende in automatico la prima rotta disponibile nella sequenza
    ''' </summary>
    ''' <returns>
    ''' Restituisce la rotta calcolata.
    ''' </returns>
    Public Function CalcolaRotta() As String
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload reports errors by returning an empty string rather than throwing.
            ' In that case Commit still runs and keeps any counter advances made for numbers found
            ' in use.
            Dim RottaCalcolata As String = Me.CalcolaRotta(DBdata, DBdataTran)

            DBdataTran.Commit()

            DBdata.Close()

            Return RottaCalcolata
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Prende in automatico la prima rotta disponibile nella sequenza
    ''' </summary>
    ''' <returns>
    ''' Restituisce la rotta calcolata.
    ''' </returns>
    Public Function CalcolaRotta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As String
        Try
            'Calcolo i dati per la numerazione rotte del documento
            Dim Pegaso As New FunzioniPegasoWeb(Me.Login)
            Dim DDT As New FunzioniDDTVendita(Me.Login)
            Dim _listCodici As ArrayList = Pegaso.recuperaConfCodici(DBdata, DBdataTran, "ROTTA", "ROTTA", Nothing)

            Dim _NuovaRotta As String = Pegaso.calcolaNumDoc_Contatore(DBdata, DBdataTran, _listCodici, Date.Now.ToString("yyyy"), True)

            If (_NuovaRotta & "").Trim = "" Then
                Throw New Exception("er_calcolaNumDoc_Contatore_ROTTA")
            End If

            'controllo se la rotta è già utilizzata da un DB
            Dim _listaAll As ArrayList = Me.RecuperaListaAllestimentiDaRotta(DBdata, DBdataTran, _NuovaRotta, True)
            Dim _listaDDT As ArrayList = DDT.RecuperaListaDDTDaRotta(DBdata, DBdataTran, _NuovaRotta)
            If _listaDDT.Count > 0 OrElse _listaAll.Count > 0 Then
                'setto il contatore al successivo
                If Not Pegaso.SettaContatoreNumeroDoc(DBdata, DBdataTran, _NuovaRotta, Date.Now.ToString("yyyy"), _listCodici) Then
                    Throw New Exception("er_SettaContatoreNumeroDoc_" & _NuovaRotta)
                End If

                ' Each consecutive number already in use adds one recursion level. A failure at
                ' any level returns an empty string back up through the chain.
                Return Me.CalcolaRotta(DBdata, DBdataTran)
            End If

            Return _NuovaRotta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#Region "Funzioni di Controllo Rotte"

    ''' <summary>
    ''' Controlla che i dati delle rotte siano legati da VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE.
    ''' </summary>
    ''' <param name="Rotta">Rotta dalla quale controllare i dati.</param>
    ''' <returns>TRUE se c'è correlazione tra VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE.</returns>
    Public Function ControllaDatiRotte(ByVal Rotta As String) As Boolean
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ControllaDatiRotte(DBdata, DBdataTran, Rotta) Then
                Throw New Exception("er_controlladatirotte")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Controlla che i dati delle rotte siano legati da VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE.
    ''' </summary>
    ''' <param name="Rotta">Rotta dalla quale controllare i dati.</param>
    ''' <returns>TRUE se c'è correlazione tra VETTORE, MODALITA CONSEGNA e MODALITA SPEDIZIONE.</returns>
    Public Function ControllaDatiRotte(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Rotta As String) As Boolean
        Try
            Dim VettoreDB As String = ""
            Dim ModalitaConsegnaDB As String = ""
            Dim ModalitaSpedizioneDB As String = ""

            'Controlla congruenza della richiesta
            Dim Congruo As Boolean = True

            ' Same self-join as for a key list, restricted to one route. The route is bound twice
            ' because it appears in both the outer and the inner query. A route of Nothing becomes
            ' an empty string and checks together all documents whose ROTTA is empty.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_allven_head AS D1 WHERE ROTTA = ? AND EXISTS "
            sSQL &= " (SELECT CHIAVE FROM dt_allven_head AS D2 WHERE ROTTA = ? AND "
            sSQL &= " (D1.VETTORE<>D2.VETTORE OR D1.MODALITACONSEGNA <> D2.MODALITACONSEGNA OR D1.MODALITASPEDIZIONE <> D2.MODALITASPEDIZIONE))"

            Dim CmdRecord As OdbcCommand
            CmdRecord = Nothing
            If DBdataTran Is Nothing Then
                CmdRecord = New OdbcCommand(sSQL, DBdata)
            Else
                CmdRecord = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            CmdRecord.Parameters.AddWithValue("@Rotta", Rotta & "")
            CmdRecord.Parameters.AddWithValue("@Rotta2", Rotta & "")
            If CmdRecord.ExecuteScalar > 0 Then
                'Esiste almeno una fascia diversa di allestimento, non posso unire le rotte
                Return False
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla che la fascia di allestimento scelta sia compatibile con quelle già aggiunte per le stesse rotte.
    ''' </summary>
    ''' <param name="ChiaveAll">Chiave dell'allestimento che si vuole inserire.</param>
    ''' <param name="Rotta">Rotta sulla quale controllare la fascia di allestimento.</param>
    ''' <param name="ModalitaConsegna">Modalità di consegna da controllare.</param>
    ''' <param name="ModalitaSpedizione">Modalità di spedizione da controllare.</param>
    ''' <param name="Vettore">Vettore dell'allestimento da controllare.</param>
    ''' <returns>
    ''' TRUE se compatibile
    ''' FALSE se non compatibile
    ''' </returns>
    Public Function ControllaCongruenzaRotte(ByRef DBdata As OdbcConnection,
                                             ByRef DBdataTran As OdbcTransaction,
                                             ByVal ChiaveAll As Integer,
                                             ByVal Rotta As String,
                                             ByVal ModalitaConsegna As String,
                                             ByVal ModalitaSpedizione As String,
                                             ByVal Vettore As String) As Boolean
        Try
            'Controlla congruenza della richiesta
            Dim CmdRecord As OdbcCommand
            Dim Congruo As Boolean = True

            ' Counts the other documents on the same route whose carrier, delivery mode or
            ' shipping mode differs from the given values; any such document makes the route
            ' incompatible. The parameters below follow the order of the markers: route, carrier,
            ' delivery mode, shipping mode.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_allven_head WHERE " & " ROTTA = ? AND (VETTORE <> ? OR MODALITACONSEGNA <> ? OR MODALITASPEDIZIONE <> ?)"
            ' A positive key excludes the document itself, so checking against its own stored
            ' values cannot conflict. A zero or negative key checks against every document on the
            ' route. The Integer type keeps the concatenated text numeric.
            If ChiaveAll > 0 Then sSQL &= " AND CHIAVE <> " & ChiaveAll
            CmdRecord = Nothing
            If DBdataTran Is Nothing Then
                CmdRecord = New OdbcCommand(sSQL, DBdata)
            Else
                CmdRecord = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            CmdRecord.Parameters.AddWithValue("@Rotta", Rotta & "")
            CmdRecord.Parameters.AddWithValue("@Vettore", Vettore & "")
            CmdRecord.Parameters.AddWithValue("@ModalitaConsegna", ModalitaConsegna & "")
            CmdRecord.Parameters.AddWithValue("@ModalitaSpedizione", ModalitaSpedizione & "")
            If CmdRecord.ExecuteScalar > 0 Then
                'Esiste almeno una fascia diversa di allestimento, non posso unire le rotte
                Return False
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Fasce Orarie di Ritiro"

#Region "Struttura Fasce Orarie di Ritiro"

    ''' <summary>
    ''' Expects the enumerator to be already positioned on a row by MoveNext. Current is a DataRow,
    ''' read late-bound by column name. A column value that cannot be converted to its property type
    ''' makes this return Nothing, and the error is logged.
    ''' </summary>
    Private Function RiempiStrutturaFasciaOrariaRitiro(ByVal RigheDati As System.Collections.IEnumerator) As FasciaOrariaRitiro
        Try
            Dim DatiFasciaOrariaRit As New FasciaOrariaRitiro With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveAllestimento = RigheDati.Current("CHIAVEALLESTIMENTO"),
                .Lunedi = RigheDati.Current("LUNEDI"),
                .Martedi = RigheDati.Current("MARTEDI"),
                .Mercoledi = RigheDati.Current("MERCOLEDI"),
                .Giovedi = RigheDati.Current("GIOVEDI"),
                .Venerdi = RigheDati.Current("VENERDI"),
                .Sabato = RigheDati.Current("SABATO"),
                .Domenica = RigheDati.Current("DOMENICA")
            }
            Return DatiFasciaOrariaRit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


#Region "Preleva Fascia Oraria di Ritiro"

    ''' <summary>
    ''' Prende i dati di una fascia oraria di ritiro tramite la chiave della fascia cercata.
    ''' </summary>
    ''' <param name="Chiave">Chiave per la ricerca della fascia oraria.</param>
    ''' <returns>
    ''' Restituisce la struttura con i dati della fascia oraria relativa alla chiave cercata.
    ''' Restituisce NOTHING se si è verificato un errore e la fascia non è stata prelevata.
    ''' </returns>
    Public Function PrelevaFasciaOrariaRitiro(ByVal Chiave As Integer) As FasciaOrariaRitiro
        Dim DBdata As New OdbcConnection()

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' This is a read-only lookup, so no transaction is opened and Nothing is passed in its
            ' place.
            Dim _fasciaOrRit As FasciaOrariaRitiro = PrelevaFasciaOrariaRitiro(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return _fasciaOrRit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Prende i dati di una fascia oraria di ritiro tramite la chiave della fascia cercata.
    ''' </summary>
    ''' <param name="Chiave">Chiave per la ricerca della fascia oraria.</param>
    ''' <returns>
    ''' Restituisce la struttura con i dati della fascia oraria relativa alla chiave cercata.
    ''' Restituisce NOTHING se si è verificato un errore e la fascia non è stata prelevata.
    ''' </returns>
    Public Function PrelevaFasciaOrariaRitiro(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As FasciaOrariaRitiro
        Try
            Return PrelevaFasciaOrariaRitiro(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Prende i dati di una fascia oraria di ritiro tramite la chiave della fascia cercata.
    ''' </summary>
    ''' <param name="Chiave">Chiave per la ricerca della fascia oraria.</param>
    ''' <returns>
    ''' Restituisce la struttura con i dati della fascia oraria relativa alla chiave cercata.
    ''' Restituisce NOTHING se si è verificato un errore e la fascia non è stata prelevata.
    ''' </returns>
    Public Function PrelevaFasciaOrariaRitiro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As FasciaOrariaRitiro
        Try
            Dim NuovaFasciaOrarioRitiro As FasciaOrariaRitiro
            NuovaFasciaOrarioRitiro = Nothing

            ' Rows with a blank or NULL DITTA are shared by every company; all other rows must
            ' match the logged-in company. Only rows with a blank or NULL STATO are read.
            Dim SSQL As String = "SELECT * FROM dt_allven_fascerit WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            SSQL &= " AND CHIAVE=" & Chiave

            Dim CmdRecord As OdbcCommand = If(DBdataTran Is Nothing, New OdbcCommand(SSQL, DBdata), New OdbcCommand(SSQL, DBdata, DBdataTran))
            CmdRecord.Parameters.AddWithValue("@Ditta", Login.Azienda & "")

            Dim RecordDati As New OdbcDataAdapter(CmdRecord)

            Dim DsDatiDocumento As New DataTable
            'Riempio la griglia del dataset e contemporaneamente creo il datatable per la consegna dei dati
            RecordDati.Fill(DsDatiDocumento)
            Dim DatiTable As System.Collections.IEnumerator = DsDatiDocumento.Rows.GetEnumerator
            ' When several rows match, the last one read wins, and without an ORDER BY the
            ' database decides which row comes last. No match returns Nothing, the same as an
            ' error.
            Do While DatiTable.MoveNext()
                NuovaFasciaOrarioRitiro = RiempiStrutturaFasciaOrariaRitiro(DatiTable)
            Loop

            Return NuovaFasciaOrarioRitiro
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prende i dati di una fascia oraria di ritiro tramite la chiave dell'allestimento della fascia cercata.
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'allestimento relativo alla fascia oraria di ritiro da prelevare.</param>
    ''' <returns>
    ''' Restituisce la struttura con i dati della fascia oraria relativa alla chiave dell'allestimento cercata.
    ''' Restituisce NOTHING se si è verificato un errore e la fascia non è stata prelevata.
    ''' </returns>
    Public Function PrelevaFasciaOrariaRitiroDaKAllestimento(ByVal ChiaveAllestimento As Integer) As FasciaOrariaRitiro
        Dim DBdata As New OdbcConnection()

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim _FasciaOraria As FasciaOrariaRitiro = PrelevaFasciaOrariaRitiroDaKAllestimento(DBdata, Nothing, ChiaveAllestimento)

            DBdata.Close()

            Return _FasciaOraria
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Prende i dati di una fascia oraria di ritiro tramite la chiave dell'allestimento della fascia cercata.
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'allestimento relativo alla fascia oraria di ritiro da prelevare.</param>
    ''' <returns>
    ''' Restituisce la struttura con i dati della fascia oraria relativa alla chiave dell'allestimento cercata.
    ''' Restituisce NOTHING se si è verificato un errore e la fascia non è stata prelevata.
    ''' </returns>
    Public Function PrelevaFasciaOrariaRitiroDaKAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveAllestimento As Integer) As FasciaOrariaRitiro
        Try
            Return PrelevaFasciaOrariaRitiroDaKAllestimento(DBdata, Nothing, ChiaveAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Prende i dati di una fascia oraria di ritiro tramite la chiave dell'allestimento della fascia cercata.
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'allestimento relativo alla fascia oraria di ritiro da prelevare.</param>
    ''' <returns>
    ''' Restituisce la struttura con i dati della fascia oraria relativa alla chiave dell'allestimento cercata.
    ''' Restituisce NOTHING se si è verificato un errore e la fascia non è stata prelevata.
    ''' </returns>
    Public Function PrelevaFasciaOrariaRitiroDaKAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer) As FasciaOrariaRitiro
        Try
            Dim NuovaFasciaOrarioRitiro As FasciaOrariaRitiro
            NuovaFasciaOrarioRitiro = Nothing

            Dim SSQL As String = "SELECT * FROM dt_allven_fascerit WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            SSQL &= " AND CHIAVEALLESTIMENTO=" & ChiaveAllestimento

            Dim CmdRecord As OdbcCommand = If(DBdataTran Is Nothing, New OdbcCommand(SSQL, DBdata), New OdbcCommand(SSQL, DBdata, DBdataTran))
            CmdRecord.Parameters.AddWithValue("@Ditta", Login.Azienda & "")

            Dim RecordDati As New OdbcDataAdapter(CmdRecord)

            Dim DsDatiDocumento As New DataTable
            'Riempio la griglia del dataset e contemporaneamente creo il datatable per la consegna dei dati
            RecordDati.Fill(DsDatiDocumento)
            Dim DatiTable As System.Collections.IEnumerator = DsDatiDocumento.Rows.GetEnumerator
            ' Same rule as above: when one preparation has several windows, only the last one read
            ' is returned.
            Do While DatiTable.MoveNext()
                NuovaFasciaOrarioRitiro = RiempiStrutturaFasciaOrariaRitiro(DatiTable)
            Loop

            Return NuovaFasciaOrarioRitiro
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Inserisci Fascia Oraria di Ritiro"

    ''' <summary>
    ''' Inserisce una fascia oraria di ritiro relativa ad una chiave di un allestimento
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'allestimento che deve essere associata all'inserimento della fascia oraria di ritiro.</param>
    ''' <param name="Lunedi">Fascia oraria di ritiro di Lunedi</param>
    ''' <param name="Martedi">Fascia oraria di ritiro di Martedi</param>
    ''' <param name="Mercoledi">Fascia oraria di ritiro di Mercoledi</param>
    ''' <param name="Giovedi">Fascia oraria di ritiro di Giovedi</param>
    ''' <param name="Venerdi">Fascia oraria di ritiro di Venerdi</param>
    ''' <param name="Sabato">Fascia oraria di ritiro di Sabato</param>
    ''' <param name="Domenica">Fascia oraria di ritiro di Domenica</param>
    ''' <returns>
    ''' Restituisce il Progressivo univoco della fascia oraria inserita.
    ''' Restituisce -1 se l'inserimento non è andato a buon fine.
    ''' </returns>
    Public Function InserisciFasciaOrariaRitiro(ByVal ChiaveAllestimento As Integer, ByVal Lunedi As String, ByVal Martedi As String,
                                                ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String,
                                                ByVal Sabato As String, ByVal Domenica As String) As Integer
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Cod As Integer = InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ChiaveAllestimento, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
            If Cod <> -1 Then DBdataTran.Commit()
            Return Cod
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Runs only when an exception escapes. The inner overload catches its own errors and
            ' returns -1 instead.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce una fascia oraria di ritiro relativa ad una chiave di un allestimento
    ''' </summary>
    ''' <param name="ChiaveAllestimento">Chiave dell'allestimento che deve essere associata all'inserimento della fascia oraria di ritiro.</param>
    ''' <param name="Lunedi">Fascia oraria di ritiro di Lunedi</param>
    ''' <param name="Martedi">Fascia oraria di ritiro di Martedi</param>
    ''' <param name="Mercoledi">Fascia oraria di ritiro di Mercoledi</param>
    ''' <param name="Giovedi">Fascia oraria di ritiro di Giovedi</param>
    ''' <param name="Venerdi">Fascia oraria di ritiro di Venerdi</param>
    ''' <param name="Sabato">Fascia oraria di ritiro di Sabato</param>
    ''' <param name="Domenica">Fascia oraria di ritiro di Domenica</param>
    ''' <returns>
    ''' Restituisce il Progressivo univoco della fascia oraria inserita.
    ''' Restituisce -1 se l'inserimento non è andato a buon fine.
    ''' </returns>
    Public Function InserisciFasciaOrariaRitiro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal Lunedi As String, ByVal Martedi As String,
                                                ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String,
                                                ByVal Sabato As String, ByVal Domenica As String) As Integer
        Try
            Dim Cod As Integer = InserisciFasciaOrariaRitiro_Dati(DBdata, DBdataTran, ChiaveAllestimento, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
            Return Cod
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region


#End Region

End Class
