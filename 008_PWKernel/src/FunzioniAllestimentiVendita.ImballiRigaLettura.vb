' Manages the packaging records kept in dt_allven_rows_imb for an allestimento row, and deletes
' the row's notes in dt_allven_rows_note. Each read method has three overloads: one opens its own
' connection from Login.DBAziendaString, one takes an open connection, and one also takes a
' transaction. The shorter forms delegate to the longest, which fills a DataTable and maps each
' record through RiempiStrutturaImballoRigaAllestimento. Writing starts in
' RicalcolaGruppoImballiRigaAllestimento, which picks a packaging group from the product's
' packaging list and hands it to InserisciGruppoImballiRigaAllestimento; that method writes one
' group record and one record per component, all under a single new CHIAVEIMBALLO, then optionally
' calls AggiornaColliRigaAllestimento and AggiornaTestataAllestimentoVendita. Every method catches
' its own exceptions, logs them with the current user and returns False, -1 or Nothing, so callers
' must check the returned value.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Elimina tutti i commenti legati ad una riga di allestimento
    ''' </summary>
    ''' <param name="TipoNote">vuoto per include tutti i tipi di commento </param>
    Public Function EliminaNoteRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoNote As String) As Boolean
        ' Deletes through FunzioniCommenti.EliminaCommento on dt_allven_rows_note, filtered by row
        ' key and, when TipoNote is not blank, by note type. A failed delete is turned into an
        ' exception so the method logs and returns False.
        Try
            Dim objFunzioniCommenti As New PWKernel.FunzioniCommenti(Login)
            Dim CriteriFiltro As New Specialized.StringCollection
            CriteriFiltro.Add("CHIAVERIGA=" & ChiaveRiga)
            ' TipoNote goes as-is inside the IN list, so the caller must supply an already
            ' formatted SQL list (for example quoted codes separated by commas). A blank or
            ' whitespace value adds no type filter, and every note of the row is removed.
            If TipoNote.Trim <> "" Then CriteriFiltro.Add("TIPONOTA IN (" & TipoNote & ")")
            If objFunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_allven_rows_note", CriteriFiltro) = False Then Throw New Exception("er_EliminaNoteRigaAllestimento_" & ChiaveRiga)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#Region "Imballi Riga Allestimento"
    ''' <summary>
    ''' Maps the DataRow under the enumerator into an ImballoRigaAllestimento, so the caller must
    ''' have called MoveNext first. Numeric columns go through CInt or CDec, so a null in any of
    ''' them throws and the method returns Nothing, which the list callers add unchanged.
    ''' </summary>
    Private Function RiempiStrutturaImballoRigaAllestimento(ByVal RigheDati As IEnumerator) As ImballoRigaAllestimento
        Try
            Dim Struttura As New ImballoRigaAllestimento
            Struttura.Chiave = CInt(RigheDati.Current("CHIAVE"))
            Struttura.ChiaveRigaAllestimento = CInt(RigheDati.Current("CHIAVERIGAALLESTIMENTO"))
            Struttura.ChiaveAllestimento = CInt(RigheDati.Current("CHIAVEALLESTIMENTO"))
            Struttura.ChiaveImballo = CInt(RigheDati.Current("CHIAVEIMBALLO"))
            Struttura.CodiceGruppoImballi = CStr(RigheDati.Current("CODICEGRUPPOIMBALLI"))
            Struttura.CodiceComponente = CStr(RigheDati.Current("CODICECOMPONENTE"))
            Struttura.Magazzino = CStr(RigheDati.Current("MAGAZZINO"))
            Struttura.UM = CStr(RigheDati.Current("UM"))
            Struttura.CapacitaImballo = CDec(RigheDati.Current("CAPACITAIMBALLO"))
            Struttura.QuantitaImballi = CDec(RigheDati.Current("QUANTITAIMBALLI"))
            Struttura.QuantitaAssegnata = CDec(RigheDati.Current("QUANTITAASSEGNATA"))
            ' Concatenating with "" turns a null column into an empty string before Trim. V, S and
            ' N map to the enum, and anything else, including empty, falls back to NonGestito.
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                Case "V" : Struttura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S" : Struttura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N" : Struttura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else : Struttura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            Struttura.MultiploArrotondamento = CInt(RigheDati.Current("MULTIPLOARROTONDAMENTO"))
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E" : Struttura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I" : Struttura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N" : Struttura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else : Struttura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overload that owns its connection: it opens one from the company connection string and runs
    ''' the transactional overload with no transaction, and the Finally block closes the connection
    ''' even when the query fails.
    ''' </summary>
    Public Function RecuperaImballiRigaAllestimento(ByVal ChiaveRiga As Integer) As Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Collections.ArrayList = RecuperaImballiRigaAllestimento(DBdata, Nothing, ChiaveRiga)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection but no transaction; it passes Nothing, so the command is
    ''' built without one.
    ''' </summary>
    Public Function RecuperaImballiRigaAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As Collections.ArrayList
        Try
            Return RecuperaImballiRigaAllestimento(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every packaging record of the given allestimento row, ordered by CHIAVEIMBALLO then
    ''' CHIAVE so the records that share a group key come out together. An empty result gives an
    ''' empty list; a query failure gives Nothing.
    ''' </summary>
    Public Function RecuperaImballiRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Collections.ArrayList
        Try
            Dim Lista As New Collections.ArrayList
            Dim CommandSQL As String = "SELECT * FROM dt_allven_rows_imb"
            CommandSQL += " WHERE CHIAVERIGAALLESTIMENTO=" & ChiaveRiga
            CommandSQL += " ORDER BY CHIAVEIMBALLO,CHIAVE"
            Dim DataCommand As OdbcCommand = Nothing
            ' When a transaction is pending on the connection, ADO.NET requires the command to be
            ' enlisted in it, so the transaction is attached whenever the caller supplies one.
            If DBdataTran Is Nothing Then
                DataCommand = New OdbcCommand(CommandSQL, DBdata)
            Else
                DataCommand = New OdbcCommand(CommandSQL, DBdata, DBdataTran)
            End If
            Dim OleDbDataAdapter1 As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DataCommand)
            Dim DBTable As New DataTable
            OleDbDataAdapter1.Fill(DBTable)
            Dim RigheDati As System.Collections.IEnumerator = DBTable.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                Lista.Add(RiempiStrutturaImballoRigaAllestimento(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection overload using the same open, delegate and close pattern as the list reader
    ''' above.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaAllestimento(ByVal ChiaveImballo As Integer) As ImballoRigaAllestimento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ImballoRigaAllestimento = RecuperaComponenteImballoRigaAllestimento(DBdata, Nothing, ChiaveImballo)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaComponenteImballoRigaAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As ImballoRigaAllestimento
        Try
            Return RecuperaComponenteImballoRigaAllestimento(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up a single record by its CHIAVE. Risultato starts as an empty structure, so when
    ''' nothing matches the caller gets that empty instance, not Nothing. If several records
    ''' matched, the loop would keep the last one.
    ''' </summary>
    Public Function RecuperaComponenteImballoRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As ImballoRigaAllestimento
        Try
            Dim Risultato As New ImballoRigaAllestimento
            Dim CommandSQL As String = "SELECT * FROM dt_allven_rows_imb"
            CommandSQL += " WHERE CHIAVE=" & ChiaveImballo
            Dim DataCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DataCommand = New OdbcCommand(CommandSQL, DBdata)
            Else
                DataCommand = New OdbcCommand(CommandSQL, DBdata, DBdataTran)
            End If
            Dim OleDbDataAdapter1 As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DataCommand)
            Dim DBTable As New DataTable
            OleDbDataAdapter1.Fill(DBTable)
            Dim RigheDati As System.Collections.IEnumerator = DBTable.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                Risultato = RiempiStrutturaImballoRigaAllestimento(RigheDati)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection overload for reading all records of one packaging group.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaAllestimento(ByVal ChiaveImballo As Integer) As Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Collections.ArrayList = RecuperaListaComponentiImballoRigaAllestimento(DBdata, Nothing, ChiaveImballo)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaListaComponentiImballoRigaAllestimento(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As Collections.ArrayList
        Try
            Return RecuperaListaComponentiImballoRigaAllestimento(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns all records sharing one CHIAVEIMBALLO, that is the group record written by
    ''' InserisciGruppoImballiRigaAllestimento together with its component records, ordered by
    ''' CHIAVE.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As Collections.ArrayList
        Try
            Dim Lista As New Collections.ArrayList
            Dim CommandSQL As String = "SELECT * FROM dt_allven_rows_imb"
            CommandSQL += " WHERE CHIAVEIMBALLO=" & ChiaveImballo
            CommandSQL += " ORDER BY CHIAVEIMBALLO,CHIAVE"
            Dim DataCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DataCommand = New OdbcCommand(CommandSQL, DBdata)
            Else
                DataCommand = New OdbcCommand(CommandSQL, DBdata, DBdataTran)
            End If
            Dim OleDbDataAdapter1 As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DataCommand)
            Dim DBTable As New DataTable
            OleDbDataAdapter1.Fill(DBTable)
            Dim RigheDati As System.Collections.IEnumerator = DBTable.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                Lista.Add(RiempiStrutturaImballoRigaAllestimento(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region "Gestione Gruppi Imballi su Righe Allestimenti"
    ''' <summary>
    ''' Transactional wrapper: it opens a connection, starts a transaction and commits only when the
    ''' inner recalculation reports success. The inner method swallows its errors and returns False,
    ''' so that False is rethrown here to make the Catch roll back every insert made so far.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaAllestimento(ByVal ChiaveRigaAllestimento As Integer, ByVal AggiornaRigaAllestimento As Boolean, ByVal AggiornaAllestimento As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            Dim Risultato As Boolean = RicalcolaGruppoImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento, AggiornaRigaAllestimento, AggiornaAllestimento)
            If Risultato = False Then Throw New Exception("er_RicalcolaGruppoImballiRigaAllestimento")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if the failure came before BeginTransaction (for example
            ' in Open), and then the rollback is skipped.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Uses the row's Quantita as the quantity to package and walks the packaging list of the row's
    ''' Prodotto and CodiceElemento. The first entry whose usage mode is PerVenditaNonProduz,
    ''' PerVenditaProduz or PerAll and that names a packaging group is inserted, and the loop stops
    ''' there. If no entry qualifies, nothing is inserted and the method still returns True.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer, ByVal AggiornaRigaAllestimento As Boolean, ByVal AggiornaAllestimento As Boolean) As Boolean
        Try
            Dim objFunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            'Recupera Testata riga allestimento
            Dim StrutturaRigaAllestimento As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, ChiaveRigaAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A non-positive key is how a missing row is detected here.
            If StrutturaRigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")

            'Determino Colli assegnati
            Dim QuantitaAssegnata As Decimal = StrutturaRigaAllestimento.Quantita

            Dim TrovatoImballo As Boolean = False
            'controllo anagrafica prodotto
            Dim ElencoImballiProdotto As Collections.ArrayList = objFunzioniProdotti.RecuperaImballiProdotto(DBdata, DBdataTran, StrutturaRigaAllestimento.Prodotto, StrutturaRigaAllestimento.CodiceElemento, False)
            For Each Imballo As FunzioniProdotti.ImballoProdotto In ElencoImballiProdotto
                If (Imballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaNonProduz OrElse Imballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz OrElse Imballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll) AndAlso (Imballo.GruppoImballo.Trim <> "") Then
                    'inserisci riga imballo
                    Dim RisultatoInserimento As Integer = InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento, StrutturaRigaAllestimento.ChiaveAllestimento, Imballo.GruppoImballo, QuantitaAssegnata, 0, AggiornaRigaAllestimento, AggiornaAllestimento)
                    ' ForzaQuantitaGruppoImballi is passed as 0 here, so the group quantity is
                    ' computed from the capacity. The insert returns the new CHIAVEIMBALLO, or -1
                    ' on failure, hence the <=0 check.
                    If RisultatoInserimento <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaAllestimento")
                    TrovatoImballo = True
                    Exit For
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <param name="ForzaQuantitaGruppoImballi">se maggiore di zero modifica la qta del grupp imb</param>
    Public Function InserisciGruppoImballiRigaAllestimento(ByVal ChiaveRigaAllestimento As Integer, ByVal ChiaveAllestimento As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal AggiornaRigaAllestimento As Boolean, ByVal AggiornaAllestimento As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            Dim Risultato As Integer = InserisciGruppoImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento, ChiaveAllestimento, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, AggiornaRigaAllestimento, AggiornaAllestimento)
            If Risultato <= 0 Then Throw New Exception("er_InserisciGruppoImballiRigaAllestimento")

            DBdataTran.Commit()
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <param name="ForzaQuantitaGruppoImballi">se maggiore di zero modifica la qta del grupp imb</param>
    Public Function InserisciGruppoImballiRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer, ByVal ChiaveAllestimento As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal AggiornaRigaAllestimento As Boolean, ByVal AggiornaAllestimento As Boolean) As Integer
        ' Builds a packaging group on an allestimento row. It computes the number of group
        ' packages from the quantity and writes the group record, then writes one record per
        ' component of the group with its own quantity and pick warehouse. All of these records
        ' share the key returned at the end.
        Try
            Dim objFunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim objFunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim MagazzinoDefault As String = ""
            ' The company parameter MAGAZZINOPRINCIPALE must exist and be non-blank even when each
            ' component has its own default warehouse. Otherwise the method returns -1 before
            ' anything is written.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                MagazzinoDefault = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            Else
                Throw New Exception("er_MAGAZZINOPRINCIPALE")
            End If

            ' The new group key is the highest CHIAVEIMBALLO in the whole table plus one, read
            ' inside the caller's transaction; for example, a highest value of 41 gives 42. On an
            ' empty table MAX yields DBNull, the concatenation gives an empty string, and the key
            ' stays 1.
            Dim NuovaChiave As Integer = 1
            Dim CommandSQLKey As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_allven_rows_imb"
            Dim DataCommandKey As OdbcCommand = New OdbcCommand(CommandSQLKey, DBdata, DBdataTran)
            Dim MaxChiave As String = DataCommandKey.ExecuteScalar() & ""
            If MaxChiave.Trim <> "" Then NuovaChiave = Integer.Parse(MaxChiave) + 1

            'Recupero Struttura GruppoImballi
            Dim StrutturaGruppoImballi As FunzioniAnagrafiche.GruppoImballi = objFunzioniAnagrafiche.RecuperaGruppoImballi(DBdata, DBdataTran, CodiceGruppoImballi)

            ' A blank Codice means the packaging group was not found.
            If StrutturaGruppoImballi.Codice.Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")

            'Determino Numero Pezzi
            Dim QuantitaComponente As Decimal = Math.Ceiling(QuantitaAssegnata / StrutturaGruppoImballi.Capacita)
            If ForzaQuantitaGruppoImballi > 0 Then QuantitaComponente = ForzaQuantitaGruppoImballi

            'riga imballo
            Dim Risultato As Integer = InserisciImballoRigaAllestimento_Dati(DBdata, DBdataTran, ChiaveRigaAllestimento, ChiaveAllestimento, NuovaChiave, StrutturaGruppoImballi.Codice, "", "", "", QuantitaComponente, StrutturaGruppoImballi.Capacita, QuantitaAssegnata, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito)
            ' The group record carries empty strings where the component records carry the
            ' component code, warehouse and unit. It also gets the group capacity, NonGestito
            ' modes and a rounding multiple of 0.
            If Risultato <= 0 Then Throw New Exception("er_InserisciImballoRigaAllestimento_Dati")

            'componenti imballo
            Dim ElencoComponenti As Collections.ArrayList = objFunzioniAnagrafiche.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, StrutturaGruppoImballi.Codice)
            ' Each component must resolve to a product record, or the whole insert fails. The
            ' product's own default pick warehouse takes precedence over MAGAZZINOPRINCIPALE.
            For Each StrutturaComponente As FunzioniAnagrafiche.ComponenteGruppoImballi In ElencoComponenti
                Dim StrutturaProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, StrutturaComponente.Componente, False, False)
                If StrutturaProdotto.Codice.trim = "" Then Throw New Exception("er_ProdottoComponente")
                Dim MagazzinoPrelievoComponente As String = MagazzinoDefault
                If StrutturaProdotto.MagazzinoPrelievoDefault.Trim <> "" Then MagazzinoPrelievoComponente = StrutturaProdotto.MagazzinoPrelievoDefault
                ' The component quantity is the assigned quantity divided by the component
                ' capacity. When MultiploArrotondamento is positive, it is raised to the next
                ' multiple unless it already is one. Example: 100/12 = 8.33 with multiple 5 gives
                ' 8.33 Mod 5 = 3.33 > 0, so Truncate(8.33/5) = 1 and 1*5+5 = 10. With capacity 10
                ' the quotient is 10, 10 Mod 5 = 0, and it stays 10. With a multiple of 0 the
                ' fractional quotient is kept unrounded.
                Dim QuantitaGruppoImballi As Decimal = QuantitaAssegnata / StrutturaComponente.CapacitaComponente
                If StrutturaComponente.MultiploArrotondamento > 0 Then
                    If (QuantitaGruppoImballi Mod StrutturaComponente.MultiploArrotondamento) > 0 Then
                        QuantitaGruppoImballi = Math.Truncate(QuantitaGruppoImballi / StrutturaComponente.MultiploArrotondamento) * StrutturaComponente.MultiploArrotondamento + StrutturaComponente.MultiploArrotondamento
                    Else
                        QuantitaGruppoImballi = Math.Truncate(QuantitaGruppoImballi / StrutturaComponente.MultiploArrotondamento) * StrutturaComponente.MultiploArrotondamento
                    End If
                End If
                ' Each component record reuses NuovaChiave as its group key and carries the same
                ' QuantitaAssegnata as the group record, along with the component's discharge
                ' mode, rounding multiple and type.
                Risultato = InserisciImballoRigaAllestimento_Dati(DBdata, DBdataTran, ChiaveRigaAllestimento, ChiaveAllestimento, NuovaChiave, StrutturaComponente.CodiceGruppoImballi, StrutturaComponente.Componente, MagazzinoPrelievoComponente, StrutturaProdotto.UnitaMisura, QuantitaGruppoImballi, StrutturaComponente.CapacitaComponente, QuantitaAssegnata, StrutturaComponente.ScaricoComponente, StrutturaComponente.MultiploArrotondamento, StrutturaComponente.TipoComponente)
                If Risultato <= 0 Then Throw New Exception("er_InserisciImballoRigaAllestimento_Dati")
            Next

            ' The row and header updates run after all inserts and inside the same transaction, so
            ' they see the new records, and a rollback by the caller undoes everything together.
            If AggiornaRigaAllestimento = True Then
                Dim RisultatoAggiornamentoRiga As Boolean = AggiornaColliRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento)
                If RisultatoAggiornamentoRiga = False Then Throw New Exception("er_AggiornaColliRigaAllestimento")
            End If
            If AggiornaAllestimento = True Then
                Dim RisultatoAggiornamentoTestata As Boolean = AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, True, True, False)
                If RisultatoAggiornamentoTestata = False Then Throw New Exception("er_AggiornaTestataAllestimentoVendita")
            End If

            ' The shared group key is the success value; callers treat any value <=0 as failure.
            Return NuovaChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region
End Class
