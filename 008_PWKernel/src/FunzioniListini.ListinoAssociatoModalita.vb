Imports TelnoVan

Partial Public Class FunzioniListini


#Region "Funzioni Listino"

    ''' <summary>
    ''' Funzione per il recupero della chiave del listino associato ad un'entità. Viene fatto un controllo di unicità per evitare ambiguità.
    ''' Tramite apposito parametro è possibile scegliere se recuperare un listino pmv o un listino di vendite.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveListino">Eventuale chiave listino rilevata da operazioni esterne</param>
    ''' <param name="ValiditaAl">Data finale per la validità del listino. Esso deve essere successivo o uguale a tale data.</param>
    ''' <param name="Valuta">Valuta che viene cercata nell'anagrafica corrente.</param>
    ''' <param name="TipoElemento">Tipologia dell'elemento cercato</param>
    ''' <param name="TipoOrdine">Tipologia dell'ordine</param>
    ''' <param name="Elemento">Informazioni precedentemente lette relativamente all'anagrafica dell'elemento.</param>
    ''' <param name="CategoriaElemento">Indica la categoria associata all'elemento.</param>
    ''' <param name="CodiceConsorzio">Codice del consorzio su cui è stato fatto l'ordine.</param>
    ''' <param name="CodiceAssociazione">Codice dell'associazione su cui è stato fatto l'ordine.</param>
    ''' <param name="ForzaCodiceListino">Forza l'utillizzo di un particolare codice listino. Quando la stringa è valorizzata non vengono applicati criteri di ricerca "speciale".</param>
    ''' <param name="PrezzoMinimoVendita">Indica se deve essere recuperato un listino PMV o un listino di vendita.</param>
    Private Function RecuperaChiaveListinoAssociatoAdEntita_Calcola(ByRef DBdata As Odbc.OdbcConnection, ByRef ChiaveListino As Integer, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal Elemento As FunzioniElementi.AnagraficaElementi, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal ForzaCodiceListino As String, ByVal PrezzoMinimoVendita As Boolean) As Boolean
        ' The search is a cascade: element, billing customer (customers only), consortium,
        ' association, category, company-wide list (sales lists only), and finally, for agents,
        ' the company-wide customer list. Every step after the first runs only while ChiaveListino
        ' <= 0, so the first match wins. Example: customer C1 has billing customer C2 and a
        ' consortium. There is no list for C1 but there is one for C2, so C2's key is returned and
        ' the consortium is never queried.
        Try
            ' Per prima cosa si verifica se è presente un listino relativo all'elemento
            Dim MultiWhere As System.Collections.Specialized.StringCollection
            ' The element and billing-customer steps need an element code. Without one, the search
            ' starts at the consortium.
            If (Elemento.Codice & "").Trim <> "" Then
                ' Solo se la chiave del listino non è stata ricevuta in ingresso
                If ChiaveListino <= 0 Then
                    ' Aggiunge filtro su prezzo minimo vendita
                    MultiWhere = New System.Collections.Specialized.StringCollection
                    ' Lists with no company and lists of the current company both match. Every
                    ' step repeats this filter.
                    MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                    MultiWhere.Add("TIPOELEMENTO='" & (TipoElemento & "").Replace("'", "''") & "'")
                    MultiWhere.Add("CODICEELEMENTO='" & Elemento.Codice.Replace("'", "''") & "'")
                    ' Keeps PMV lists and sales lists apart in this search.
                    MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                    ' Se è valorizzato il codice, ignora il criterio "speciale"
                    If (ForzaCodiceListino & "").Trim <> "" Then
                        ' Applica sempre la condizione e non considera il criterio "speciale"
                        MultiWhere.Add("CODICE='" & ForzaCodiceListino.Replace("'", "''") & "'")
                    Else
                        ' Applica il criterio "speciale"
                        MultiWhere.Add("SPECIALE=0")
                    End If

                    ' Looks up CHIAVE by currency, with MultiWhere as extra conditions.
                    ' Concatenating with "" turns a Nothing result into an empty string.
                    Dim ChiaveListinoTmp As String = Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "CHIAVE", True, MultiWhere, "", -1) & ""

                    ' An empty string means no match. A non-numeric value makes Integer.Parse
                    ' throw, and the catch returns False; for example "125" becomes 125.
                    If (ChiaveListinoTmp).Trim <> "" Then
                        ChiaveListino = Integer.Parse(ChiaveListinoTmp)
                    End If
                End If


                ' Se non è stato trovato verifico se ce n'è uno specifico per il cliente di fatturazione
                ' Questa condizione si verifica solo se l'entità corrente è cliente
                If ChiaveListino <= 0 Then
                    ' The comparison is case-insensitive here, while the agent step compares
                    ' "AGENTE" case-sensitively. A Nothing TipoElemento throws here and the
                    ' function returns False.
                    If TipoElemento.ToUpper = "CLIENTE" Then
                        ' Cerca il prezzo del listino per tipo elemento
                        MultiWhere = New System.Collections.Specialized.StringCollection
                        MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                        MultiWhere.Add("TIPO='" & (TipoElemento & "").Replace("'", "''") & "'")
                        MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                        ' Verifica se è stato specificato il cliente di fatturazione, se non coincide col codice dell'elemento corrente e ne aggiunge il filtro
                        If (Elemento.ClienteFatturazione & "").Trim <> "" AndAlso Elemento.ClienteFatturazione <> Elemento.Codice Then

                            ' Imposta la query sulla testata del listino
                            MultiWhere = New System.Collections.Specialized.StringCollection
                            MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                            MultiWhere.Add("TIPOELEMENTO='" & (TipoElemento & "").Replace("'", "''") & "'")
                            MultiWhere.Add("CODICEELEMENTO='" & Elemento.ClienteFatturazione.Replace("'", "''") & "'")
                            MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                            ' Se è valorizzato il codice, ignora il criterio "speciale"
                            If (ForzaCodiceListino & "").Trim <> "" Then
                                ' Applica sempre la condizione e non considera il criterio "speciale"
                                MultiWhere.Add("CODICE='" & ForzaCodiceListino.Replace("'", "''") & "'")
                            Else
                                ' Applica il criterio "speciale"
                                MultiWhere.Add("SPECIALE=0")
                            End If

                            ' Reset so that a negative incoming key ends as 0 when this search
                            ' finds nothing.
                            ChiaveListino = 0
                            Dim ChiaveListinoTmp As String = Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "CHIAVE", True, MultiWhere, "", -1) & ""
                            If (ChiaveListinoTmp).Trim <> "" Then
                                ChiaveListino = Integer.Parse(ChiaveListinoTmp)
                            End If
                        End If
                    End If
                End If
            End If

            ' Se il consorzio è presente e non è stato trovato un listino specifico per il cliente si verifica se ve ne è uno intestato al consorzio
            If (CodiceConsorzio & "").Trim <> "" AndAlso ChiaveListino <= 0 Then
                ' Cerca il prezzo del listino per tipo elemento
                MultiWhere = New System.Collections.Specialized.StringCollection
                MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                MultiWhere.Add("CONSORZIO='" & CodiceConsorzio.Replace("'", "''") & "'")
                MultiWhere.Add("TIPOELEMENTO='" & (TipoElemento & "").Replace("'", "''") & "'")
                ' Only lists not bound to a single element match, so a consortium search never
                ' picks up a customer's own list.
                MultiWhere.Add("CODICEELEMENTO=''")
                MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                ' Se è valorizzato il codice, ignora il criterio "speciale"
                If (ForzaCodiceListino & "").Trim <> "" Then
                    ' Applica sempre la condizione e non considera il criterio "speciale"
                    MultiWhere.Add("CODICE='" & ForzaCodiceListino.Replace("'", "''") & "'")
                Else
                    ' Applica il criterio "speciale"
                    MultiWhere.Add("SPECIALE=0")
                End If

                ChiaveListino = 0
                Dim ChiaveListinoTmp As String = Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "CHIAVE", True, MultiWhere, "", -1) & ""
                If (ChiaveListinoTmp).Trim <> "" Then
                    ChiaveListino = Integer.Parse(ChiaveListinoTmp)
                End If
            End If

            ' Se è presente il codice associazione e non è stato trovato un listino specifico per il cliente o consorzio si verifica se ve ne è uno intestato al codice dell'associazione
            If (CodiceAssociazione & "").Trim <> "" AndAlso ChiaveListino <= 0 Then
                ' Cerca il prezzo del listino per tipo elemento
                MultiWhere = New System.Collections.Specialized.StringCollection
                MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                MultiWhere.Add("ASSOCIAZIONE='" & CodiceAssociazione.Replace("'", "''") & "'")
                MultiWhere.Add("TIPOELEMENTO='" & (TipoElemento & "").Replace("'", "''") & "'")
                ' As for the consortium, only lists not bound to a single element match.
                MultiWhere.Add("CODICEELEMENTO=''")
                MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                ' Se è valorizzato il codice, ignora il criterio "speciale"
                If (ForzaCodiceListino & "").Trim <> "" Then
                    ' Applica sempre la condizione e non considera il criterio "speciale"
                    MultiWhere.Add("CODICE='" & ForzaCodiceListino.Replace("'", "''") & "'")
                Else
                    ' Applica il criterio "speciale"
                    MultiWhere.Add("SPECIALE=0")
                End If

                ChiaveListino = 0
                Dim ChiaveListinoTmp As String = Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "CHIAVE", True, MultiWhere, "", -1) & ""
                If (ChiaveListinoTmp).Trim <> "" Then
                    ChiaveListino = Integer.Parse(ChiaveListinoTmp)
                End If
            End If

            ' Se è presente la categoria specifica e non è stato trovato un listino specifico per il cliente, consorzio od associazione 
            ' si verifica se ve ne è uno intestato alla categoria dell'elemento
            If (CategoriaElemento & "").Trim <> "" Then
                If ChiaveListino <= 0 Then
                    ' Cerca il prezzo del listino per tipo elemento
                    MultiWhere = New System.Collections.Specialized.StringCollection
                    MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                    MultiWhere.Add("CATEGORIAELEMENTO='" & CategoriaElemento.Replace("'", "''") & "'")
                    MultiWhere.Add("TIPOELEMENTO='" & (TipoElemento & "").Replace("'", "''") & "'")
                    ' As for the consortium, only lists not bound to a single element match.
                    MultiWhere.Add("CODICEELEMENTO=''")
                    MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                    ' Se è valorizzato il codice, ignora il criterio "speciale"
                    If (ForzaCodiceListino & "").Trim <> "" Then
                        ' Applica sempre la condizione e non considera il criterio "speciale"
                        MultiWhere.Add("CODICE='" & ForzaCodiceListino.Replace("'", "''") & "'")
                    Else
                        ' Applica il criterio "speciale"
                        MultiWhere.Add("SPECIALE=0")
                    End If

                    ChiaveListino = 0
                    Dim ChiaveListinoTmp As String = Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "CHIAVE", True, MultiWhere, "", -1) & ""
                    If (ChiaveListinoTmp).Trim <> "" Then
                        ChiaveListino = Integer.Parse(ChiaveListinoTmp)
                    End If
                End If
            End If

            ' Se rimane ancora senza listino si verifica se ve n'è uno intestato alla ditta
            If ChiaveListino <= 0 AndAlso PrezzoMinimoVendita = False Then
                ' Cerca il prezzo del listino per tipo elemento
                MultiWhere = New System.Collections.Specialized.StringCollection
                MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                MultiWhere.Add("TIPOELEMENTO='" & (TipoElemento & "").Replace("'", "''") & "'")
                MultiWhere.Add("CODICEELEMENTO=''")
                MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                ' Se è valorizzato il codice, ignora il criterio "speciale"
                If (ForzaCodiceListino & "").Trim <> "" Then
                    ' Applica sempre la condizione e non considera il criterio "speciale"
                    MultiWhere.Add("CODICE='" & ForzaCodiceListino.Replace("'", "''") & "'")
                Else
                    ' Applica il criterio "speciale"
                    MultiWhere.Add("SPECIALE=0")
                End If

                ChiaveListino = 0
                Dim ChiaveListinoTmp As String = Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "CHIAVE", True, MultiWhere, "", -1) & ""
                If (ChiaveListinoTmp).Trim <> "" Then
                    ChiaveListino = Integer.Parse(ChiaveListinoTmp)
                End If
            End If


            ' Se rimane ancora senza listino si verifica se ve n'è uno intestato ad un cliente con agente ed intestato alla ditta
            If ChiaveListino <= 0 AndAlso TipoElemento = "AGENTE" AndAlso PrezzoMinimoVendita = False Then
                ' Cerca il prezzo del listino per tipo elemento
                MultiWhere = New System.Collections.Specialized.StringCollection
                MultiWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                ' Agents with no list of their own and no company list fall back to the company
                ' list for customers. The step runs only when PrezzoMinimoVendita is False, so the
                ' filter below always asks for sales lists.
                MultiWhere.Add("TIPOELEMENTO='" & "CLIENTE" & "'")
                MultiWhere.Add("CODICEELEMENTO=''")
                MultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinimoVendita)))
                ' Se è valorizzato il codice, ignora il criterio "speciale"
                If (ForzaCodiceListino & "").Trim <> "" Then
                    ' Applica sempre la condizione e non considera il criterio "speciale"
                    MultiWhere.Add("CODICE='" & ForzaCodiceListino.Replace("'", "''") & "'")
                Else
                    ' Applica il criterio "speciale"
                    MultiWhere.Add("SPECIALE=0")
                End If

                ChiaveListino = 0
                Dim ChiaveListinoTmp As String = Utility.GetCodeValue(DBdata, "dt_listin_head", Valuta, "VALUTA", "CHIAVE", True, MultiWhere, "", -1) & ""
                If (ChiaveListinoTmp).Trim <> "" Then
                    ChiaveListino = Integer.Parse(ChiaveListinoTmp)
                End If
            End If

            ' True only means that no error occurred. Whether a list was found must be read from
            ' ChiaveListino, which may still be 0 or the negative value passed in.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il recupero della chiave del listino di tipo P.M.V. associato ad un'entità.
    ''' </summary>    
    ''' <param name="ChiaveListino">Chiave del listino di vendita</param>   
    ''' <param name="ValiditaAl">Data finale per la validità del listino. Esso deve essere successivo o uguale a tale data.</param>
    Public Function RecuperaListinoPMVAssociato(ByVal ChiaveListino As Integer, ByVal ValiditaAl As Integer) As Integer
        ' Opens its own connection; -1 means an error.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Nothing is passed as the transaction, so the lookup runs on the new connection
            ' outside any transaction.
            Dim ReturnValue As Integer = RecuperaListinoPMVAssociato(DBdata, Nothing, ChiaveListino, ValiditaAl)

            DBdata.Close()

            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il recupero della chiave del listino di tipo P.M.V. associato ad un'entità.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    Public Function RecuperaListinoPMVAssociato(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveListino As Integer, ByVal ValiditaAl As Integer) As Integer
        Try
            Return RecuperaListinoPMVAssociato(DBdata, Nothing, ChiaveListino, ValiditaAl)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il recupero della chiave del listino di tipo P.M.V. associato ad un'entità.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    Public Function RecuperaListinoPMVAssociato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer, ByVal ValiditaAl As Integer) As Integer
        Try
            ' Recupera le informazioni relative al listino di partenza
            Dim InformazioniListino As FunzioniListini.Listino = RecuperaInformazioniListino(DBdata, DBdataTran, ChiaveListino)
            ' A key of 0 or less means the source header was not read. The exception leads to a
            ' result of -1.
            If InformazioniListino.Chiave <= 0 Then Throw New Exception("er_RecuperaInformazioniListino_" & CStr(ChiaveListino))

            ' Se il listino è già di tipo prezzo minimo di vendita allora restituisce il riferimento allo stesso listino
            If InformazioniListino.PrezzoMinimoVendita = True Then Return 0

            ' Recupera il listino P.M.V. di riferimento per l'elemento trovato
            ' Si verifica l'esistenza di un listino associato al soggetto filtrando anche la chiave della testata del listino
            ' In questo modo si va a verificare che effettivamente tale listino sia ad esso collegato.
            Dim ChiaveListinoPMV As Integer = RecuperaChiaveListinoAssociatoAdEntitaPMV(DBdata, ValiditaAl, InformazioniListino.Valuta, InformazioniListino.TipoElemento, TelnoVan.TelnoVan.TipoOrdine.Altro, InformazioniListino.CodiceElemento, InformazioniListino.CategoriaElemento, InformazioniListino.Consorzio, InformazioniListino.Associazione, "")

            ' Se il listino non è stato trovato si verifica se è possibile utilizzare il relativo cliente di fatturazione
            If ChiaveListinoPMV = 0 Then
                ' Recupera le informazioni relative all'elemento attuale
                Dim InfoElemento As New FunzioniElementi.AnagraficaElementi
                ' Se l'elemento non ha un cliente di fatturazione valido allora la funzione viene abortita
                If (InformazioniListino.CodiceElemento & "").Trim <> "" Then
                    ' Chiama la funzione
                    Dim Ele As New FunzioniElementi(Login)
                    InfoElemento = Ele.PrelevaAnagraficaElementi(DBdata, InformazioniListino.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    ' An empty code means the element was not found. This also returns -1 through
                    ' the catch.
                    If (InfoElemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & InformazioniListino.CodiceElemento)

                    ' Impostazione del codice elemento e categoria
                    ChiaveListinoPMV = RecuperaChiaveListinoAssociatoAdEntitaPMV(DBdata, ValiditaAl, InformazioniListino.Valuta, InformazioniListino.TipoElemento, TelnoVan.TelnoVan.TipoOrdine.Altro, InfoElemento.Codice, InfoElemento.CategoriaAppartenenza, InfoElemento.Consorzio, InfoElemento.Associazione, "")
                End If
            End If

            Return ChiaveListinoPMV
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il blocco del record dell'entità nel database
    ''' </summary>
    ''' <param name="ChiaveListino">Chiave del listino</param>
    Public Function BloccaRecord(ByVal ChiaveListino As Integer) As Boolean
        ' Opens its own connection and transaction. The lock is committed only when the inner call
        ' returns True; otherwise it is rolled back.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            If BloccaRecord(DBData, DBdataTran, ChiaveListino) = False Then Throw New Exception("er_BloccaRecord_" & ChiaveListino)

            ' Commit transazione
            DBdataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il blocco del record dell'entità nel database
    ''' </summary>
    ''' <param name="ChiaveListino">Chiave del listino</param>
    Public Function BloccaRecord(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer) As Boolean
        Try
            'Blocco del record 
            ' Imposta i multiwhere che andranno a filtrare sull'utente e la sessione
            Dim MultiWhereLock As New System.Collections.Specialized.StringCollection
            ' The lock is keyed on CHIAVE only.
            MultiWhereLock.Add("CHIAVE=" & ChiaveListino)
            ' Verifica se il record è già in uso
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, MultiWhereLock, "dt_listin_head", True)
            ' If the record is already locked, by this session or by any other, no lock is taken
            ' and True is still returned. So True does not prove the caller holds the lock.
            ' ImpostaModalitaListino checks the lock state before it calls this.
            If RecordLock.isLock = False Then
                ' Esegue il blocco del record
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_listin_head", MultiWhereLock, True, "SessionID", "GestioneListini", True) = False Then Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il rilascio di tutti i record bloccati dal preventivatore. La funzione rilascia anche tutti i blocchi con la medesima chiave dell'utente.
    ''' Se la funzione restituisce False allora la connessione non va rilasciata, in quanto non è andata a buon fine.
    ''' </summary>
    Public Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' Commits only if the release succeeded. On failure it rolls back, so no release is left
        ' half done.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            If SbloccaRecord(DBData, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecord")

            ' Commit transazione
            DBdataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il rilascio di tutti i record bloccati dal preventivatore. La funzione rilascia anche tutti i blocchi con la medesima chiave dell'utente.
    ''' Se la funzione restituisce False allora la connessione non va rilasciata, in quanto non è andata a buon fine.
    ''' </summary>
    Public Function SbloccaRecord(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim MultiWhere As New System.Collections.Specialized.StringCollection
            ' Se si è richiesto lo sblocco dell'intero Login o si sono inviate stringhe vuote od a null è necessario effetture un controllo più approfondito
            If SbloccaInteroLogin = True Then
                ' Matches every session value that starts with the login ID, so the locks of all
                ' sessions of this login are released.
                MultiWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' E' stato richiesto di sbloccare la singola sessione
                ' Aggiunge il criterio sul campo SessionID
                If SessionID = "SessionID" Then
                    MultiWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    MultiWhere.Add("USERINUSE='" & (SessionID & "").Replace("'", "''") & "'")
                End If
            End If
            ' Restricts the release to locks taken by list management, so locks on the same table
            ' held by other programs stay in place.
            MultiWhere.Add("PRGINUSE='" & "GestioneListini" & "'")

            ' The release is filtered by session and program, not by CHIAVE, so every list held by
            ' this session (or this login) in GestioneListini is unlocked at once. The fourth
            ' argument is False here and True when locking.
            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_listin_head", MultiWhere, False, "SessionID", "GestioneListini", True) = False Then Throw New Exception("er_BloccaRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione per l'impostazione dello stato della scheda e blocco della risorsa.
    ''' </summary>
    ''' <param name="ChiaveListino">Intero che definisce la chiave del listino.</param>    
    ''' <param name="RecordLock">Struttura utilizzata per la condivisione dell'informazione sul blocco del record.</param>    
    ''' <param name="ModalitaDaImpostare">Modalita che si desidera impostare. Se vuota il programma sceglierà il modo in automatico, <br/>
    ''' se in Modifica l'utente sceglie quando entrare in modifica. Accetta solo valori come "visualizza" oppure "modifica".</param>
    Public Function ImpostaModalitaListino(ByVal ChiaveListino As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        ' On any error it rolls back any lock taken and returns Nothing, which yields the default
        ' value of ModalitaScheda.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            Dim ReturnValue As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaListino(DBData, DBdataTran, ChiaveListino, RecordLock, ModalitaDaImpostare)

            ' Commit transazione
            DBdataTran.Commit()
            DBData.Close()

            Return ReturnValue
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per l'impostazione dello stato della scheda e blocco della risorsa.
    ''' </summary>
    ''' <param name="ChiaveListino">Intero che definisce la chiave del listino.</param>    
    ''' <param name="RecordLock">Struttura utilizzata per la condivisione dell'informazione sul blocco del record.</param>    
    ''' <param name="ModalitaDaImpostare">Modalita che si desidera impostare. Se vuota il programma sceglierà il modo in automatico, <br/>
    ''' se in Modifica l'utente sceglie quando entrare in modifica. Accetta solo valori come "visualizza" oppure "modifica".</param>
    Public Function ImpostaModalitaListino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = Nothing

            ' Imposta i multiwhere che andranno a filtrare sull'utente e la sessione
            Dim MultiWhere As New System.Collections.Specialized.StringCollection
            MultiWhere.Add("CHIAVE=" & ChiaveListino)
            ' Verifica se il record è già in uso
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, MultiWhere, "dt_listin_head", True)

            ' Se il record è in uso e non è in utilizzo dall'utente corrente allora mette la scheda in sola lettura
            If RecordLock.isLock = True Then
                ' E' stato fatto il blocco del record, verifica se con l'utente corrente
                ' Controlla se è lo stesso utente
                If RecordLock.UserCode = Login.SessionID Then
                    ' Lo stesso utente ha richiesto la modifica del record quindi se era richiesta la visualizzazione, 
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' sblocca il record e rimane in visualizzazione
                        If SbloccaRecord(DBdata, DBdataTran, False, "SessionID") = True Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            ' Non riuscendo a sbloccarlo nella medesima sessione allora lo lascia in modalita modifica
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        ' Quindi è mantenuta in modalita modifica
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ' Locked by another session means read-only, whatever mode was requested.
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                ' Qui si controlla se il record può essere messo in modifica, altrimenti va in sola lettura

                ' Se è stata richiesta la modifica ed il record non è bloccato, allora si cerca di mettere il record in modifica
                ' In tutti gli altri casi viene visualizzato.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' Blocco del record
                    If BloccaRecord(DBdata, DBdataTran, ChiaveListino) = True Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ' A failed lock falls back to read-only rather than returning an error.
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If

            Return ModalitaScheda

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per verificare se il codice dell'anagrafica listino utlizzato è già stato utilizzato da un precedente listino
    ''' </summary>
    ''' <param name="CodiceListino">Codice dell'anagrafica listino utilizzata</param>
    ''' <returns>Restituisce il codice stringa d'errore nel caso di codice già utilizzato oppure vuota in caso di corretto utilizzo.</returns>
    Public Function ControllaCodiceTestataListino(ByVal CodiceListino As String, ByVal TipoElemento As String, ByVal CategoriaElemento As String, ByVal CodiceElemento As String, ByVal CodiceAssociazione As String, ByVal CodiceConsorzio As String, ByVal FaseLavorazione As String, ByVal kListinoOri As Integer, ByVal Magazzino As String, ByVal PrezzoMinVendita As Boolean) As String
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ReturnValue As String = ControllaCodiceTestataListino(DBData, CodiceListino, TipoElemento, CategoriaElemento, CodiceElemento, CodiceAssociazione, CodiceConsorzio, FaseLavorazione, kListinoOri, Magazzino, PrezzoMinVendita)

            DBData.Close()
            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllacodicetestatalistino"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per verificare se il codice dell'anagrafica listino utlizzato è già stato utilizzato da un precedente listino
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="CodiceListino">Codice dell'anagrafica listino utilizzata</param>
    ''' <returns>Restituisce il codice stringa d'errore nel caso di codice già utilizzato oppure vuota in caso di corretto utilizzo.</returns>
    Public Function ControllaCodiceTestataListino(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceListino As String, ByVal TipoElemento As String, ByVal CategoriaElemento As String, ByVal CodiceElemento As String, ByVal CodiceAssociazione As String, ByVal CodiceConsorzio As String, ByVal FaseLavorazione As String, ByVal kListinoOri As Integer, ByVal Magazzino As String, ByVal PrezzoMinVendita As Boolean) As String
        Try
            ' Controlla la valorizzazione delle variabili passate in ingresso
            If (CodiceListino & "").Trim = "" Then Return "at_vuotocodicelistino"

            ' Si scrive la query che verrà utilizzata per verificare la presenza di codici listino già utilizzati
            Dim MyMultiWhere As New System.Collections.Specialized.StringCollection
            ' Unlike the list lookup, only headers of the current company are counted; headers
            ' with an empty company are ignored.
            MyMultiWhere.Add("DITTA='" & Login.Azienda & "'")
            ' Values are trimmed before comparison, so " A" and "A" count as the same scope.
            ' CodiceListino itself is not trimmed.
            MyMultiWhere.Add("TIPOELEMENTO='" & Utility.ValidateString((TipoElemento & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            MyMultiWhere.Add("CATEGORIAELEMENTO='" & Utility.ValidateString((CategoriaElemento & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            MyMultiWhere.Add("CODICEELEMENTO='" & Utility.ValidateString((CodiceElemento & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            MyMultiWhere.Add("CONSORZIO='" & Utility.ValidateString((CodiceConsorzio & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            MyMultiWhere.Add("ASSOCIAZIONE='" & Utility.ValidateString((CodiceAssociazione & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            MyMultiWhere.Add("FASELAVORAZIONE='" & Utility.ValidateString((FaseLavorazione & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            MyMultiWhere.Add("MAGAZZINO='" & Utility.ValidateString((Magazzino & "").Trim, TelnoVan.TelnoVan.MatchType.Esatta) & "'")
            MyMultiWhere.Add("PREZZOMINIMOVENDITA=" & CStr(Utility.Convert_BooleanToInt(PrezzoMinVendita)))

            ' Se è stato richiesto di ricalcolare un listino diverso da quello originale si escude dal conteggio
            ' il codice relativo allo stesso.
            If kListinoOri > 0 Then
                ' Excludes the list being edited so that saving it again does not count itself. A
                ' value of 0 or less means a new list, and nothing is excluded.
                MyMultiWhere.Add("CHIAVE<>" & kListinoOri)
            End If

            ' Effettua il controllo sull'utilizzo del medesimo codice cliente in diverse anagrafiche listino
            If Utility.GetCodeValue(DBdata, "dt_listin_head", CodiceListino, "CODICE", "COUNT(*)", True, MyMultiWhere, "", -1) > 0 Then Return "at_codicelistinononvalido"

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllacodicetestatalistino"
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il controllo del codice Valuta utilizzato nella testata degli listini della ditta.
    ''' </summary>
    ''' <param name="Valuta">Codice della valuta</param>   
    ''' <returns>Restituisce il codice stringa d'errore nel caso di codice già utilizzato oppure vuota in caso di corretto utilizzo.</returns>
    Public Function ControllaValutaTestataListino(ByVal Valuta As String, ByVal TipoElemento As String, ByVal CategoriaElemento As String, ByVal CodiceElemento As String, ByVal CodiceAssociazione As String, ByVal CodiceConsorzio As String, ByVal FaseLavorazione As String, ByVal speciale As Boolean, ByVal kListinoOri As Integer, ByVal Magazzino As String, ByVal PrezzoMinVendita As Boolean) As String
        ' Any error returns "er_controllavalutatestatalistino", so callers must treat that string
        ' as a failure, not as a validation message.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ReturnValue As String = ControllaValutaTestataListino(DBData, Valuta, TipoElemento, CategoriaElemento, CodiceElemento, CodiceAssociazione, CodiceConsorzio, FaseLavorazione, speciale, kListinoOri, Magazzino, PrezzoMinVendita)
            DBData.Close()
            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllavalutatestatalistino"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function



#End Region

End Class
