' Reads and writes the packaging rows (table dt_fatven_tran_imb) attached to an in-transit sales
' invoice line. Most public routines come in overloads: the shortest opens its own connection from
' Login.DBAziendaString, and for writes also a transaction, then delegates to the overload that
' takes an open connection and an optional transaction. Reads map each fetched DataRow through
' RiempiStrutturaImballoRigaFatturaInTransito. RicalcolaGruppoImballiRigaFatturaInTransito picks a
' product packaging group and hands it to InserisciGruppoImballiRigaFatturaInTransito. That
' routine writes one header row plus one row per component through
' InserisciImballoRigaFatturaInTransito_Dati, all sharing one CHIAVEIMBALLO. Errors are logged
' with Utility.LogRecord and turned into Nothing, False or -1 instead of being rethrown.
Option Strict Off
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Maps the row that the enumerator currently points at, so the caller must already have had
    ''' MoveNext return True. Current is late bound under Option Strict Off, so Current("CHIAVE")
    ''' indexes the underlying DataRow by column name. Any conversion failure, for instance a DBNull
    ''' in a numeric column, is logged and Nothing is returned instead of a partly filled structure.
    ''' </summary>
    Private Function RiempiStrutturaImballoRigaFatturaInTransito(ByVal RigheDati As IEnumerator) As ImballoRigaFatturaInTransito
        Try
            Dim ImballoRigaFattura As New ImballoRigaFatturaInTransito

            'Inserisce i dati letti nella struttura da restituire.
            ImballoRigaFattura.Chiave = RigheDati.Current("CHIAVE")
            ImballoRigaFattura.ChiaveRigaFattura = RigheDati.Current("CHIAVERIGAFATTURA")
            ImballoRigaFattura.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")

            ImballoRigaFattura.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            ImballoRigaFattura.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            ImballoRigaFattura.Magazzino = RigheDati.Current("MAGAZZINO")
            ImballoRigaFattura.UM = RigheDati.Current("UM")
            ImballoRigaFattura.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            ImballoRigaFattura.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            ImballoRigaFattura.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")

            ' Appending "" turns DBNull into an empty string before Trim, so a null or unknown
            ' code falls to NonGestito. For example " S " trims to "S" and maps to Spedizione.
            ' These letters are the same ones the insert routine writes, so a row read back keeps
            ' its mode.
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                Case "V"
                    ImballoRigaFattura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    ImballoRigaFattura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    ImballoRigaFattura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    ImballoRigaFattura.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select

            ImballoRigaFattura.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")

            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E"
                    ImballoRigaFattura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    ImballoRigaFattura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    ImballoRigaFattura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    ImballoRigaFattura.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select

            ImballoRigaFattura.ChiaveMovScaricoOrigine = RigheDati.Current("CHIAVEMOVSCARICOORIGINE")

            Return ImballoRigaFattura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that owns its own connection and runs the query without a
    ''' transaction. A failure returns Nothing, whereas a line with no packaging rows returns an
    ''' empty list, so callers can tell the two cases apart. The Finally block closes the connection
    ''' when an exception skipped the explicit Close.
    ''' </summary>
    Public Function RecuperaImballiRigaFatturaInTransito(ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try

            'Apre la connessione con il database, se e' gia' impostata la stringa di connessione, non fa nulla.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Lista As System.Collections.ArrayList
            ' Leaving the transaction as Nothing makes the core overload build its command without
            ' enlisting it in a transaction.
            Dim DBTran As OdbcTransaction = Nothing

            'Elaborazione e controllo dei dati immessi ed inserimento nel database
            Lista = RecuperaImballiRigaFatturaInTransito(DBdata, DBTran, ChiaveRiga)

            'Chiude la connessione con il database.
            DBdata.Close()

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction. The connection is
    ''' neither opened nor closed here, so it stays in the caller's hands.
    ''' </summary>
    Public Function RecuperaImballiRigaFatturaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
        Try
            Return RecuperaImballiRigaFatturaInTransito(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core reader: returns one element per row whose CHIAVERIGAFATTURA equals ChiaveRiga, in
    ''' whatever order the database returns them, because there is no ORDER BY. ChiaveRiga is an
    ''' Integer, so it concatenates into the SQL text as a plain number. When a transaction is
    ''' passed, the query runs inside it and so sees rows written earlier in that same transaction.
    ''' </summary>
    Public Function RecuperaImballiRigaFatturaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
        Try
            Dim Lista As New System.Collections.ArrayList
            Dim MyDataAdapter As OdbcDataAdapter
            Dim MyDataSet As DataTable
            Dim CommandoSQL As String
            Dim RigheDati As IEnumerator
            Dim ImballoRigaFattura As ImballoRigaFatturaInTransito

            'Recupera tutti gli imballi della riga DDT con chiave passata
            CommandoSQL = "SELECT * FROM dt_fatven_tran_imb WHERE CHIAVERIGAFATTURA=" & ChiaveRiga

            'Apre connessione al database.
            'Deve essere usato il blocco try altrimenti in caso di errore
            'le risorse impegnate non vengono rilasciate
            Dim MyCommand As OdbcCommand = Nothing
            ' ADO.NET refuses to run a command on a connection with a pending transaction unless
            ' the command is bound to that transaction, so the caller's transaction decides which
            ' constructor is used.
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(CommandoSQL, DBdata)
            Else
                MyCommand = New OdbcCommand(CommandoSQL, DBdata, DBdataTran)
            End If

            'Crea il DataAdapter.
            MyDataAdapter = New OdbcDataAdapter(MyCommand)

            'Crea un dataset e lo riempie.
            MyDataSet = New DataTable
            ' Fill loads every matching row into memory first; the mapping loop below then works
            ' on the DataTable, not on an open reader.
            MyDataAdapter.Fill(MyDataSet)

            'Riempie i dati nella struttura
            RigheDati = MyDataSet.Rows.GetEnumerator

            'Legge l'elenco delle registrazioni.
            Do While RigheDati.MoveNext

                ImballoRigaFattura = RiempiStrutturaImballoRigaFatturaInTransito(RigheDati)

                'Restituisce l'elenco degli imballi trovati.
                Lista.Add(ImballoRigaFattura)

                'Discede al record successivo.

            Loop

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches a single packaging row by its CHIAVE column, opening and closing its own connection
    ''' and using no transaction; any failure returns Nothing.
    ''' </summary>
    Public Function RecuperaImballoRigaFatturaInTransito(ByVal ChiaveImballo As Integer) As ImballoRigaFatturaInTransito
        Dim DBdata As New OdbcConnection
        Try
            'Apre la connessione con il database, se e' gia' impostata la stringa di connessione, non fa nulla.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ImballoRigaFattura As ImballoRigaFatturaInTransito
            Dim DBTran As OdbcTransaction = Nothing

            'Elaborazione e controllo dei dati immessi ed inserimento nel database
            ImballoRigaFattura = RecuperaImballoRigaFatturaInTransito(DBdata, DBTran, ChiaveImballo)

            'Chiude la connessione con il database.
            DBdata.Close()

            Return ImballoRigaFattura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Variant for callers with an open connection and no transaction; the connection's lifetime
    ''' stays with the caller.
    ''' </summary>
    Public Function RecuperaImballoRigaFatturaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As ImballoRigaFatturaInTransito
        Try
            Return RecuperaImballoRigaFatturaInTransito(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters on CHIAVE, the row key, not on CHIAVEIMBALLO. If no row matches, the result is
    ''' Nothing. If several rows matched, each pass of the loop overwrites the variable, so the last
    ''' row read would be returned.
    ''' </summary>
    Public Function RecuperaImballoRigaFatturaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As ImballoRigaFatturaInTransito
        Try
            Dim ImballoRigaFattura As New ImballoRigaFatturaInTransito
            Dim MyDataAdapter As OdbcDataAdapter
            Dim MyDataSet As DataTable
            Dim CommandoSQL As String
            Dim RigheDati As IEnumerator

            ' Starting from Nothing means a query that returns no rows gives Nothing instead of an
            ' empty structure; callers use that to detect "not found".
            ImballoRigaFattura = Nothing

            'Recupera tutti gli imballi della riga DDT con chiave passata
            CommandoSQL = "SELECT * FROM dt_fatven_tran_imb WHERE CHIAVE=" & ChiaveImballo

            'Apre connessione al database.
            'Deve essere usato il blocco try altrimenti in caso di errore
            'le risorse impegnate non vengono rilasciate
            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(CommandoSQL, DBdata)
            Else
                MyCommand = New OdbcCommand(CommandoSQL, DBdata, DBdataTran)
            End If


            'Crea il DataAdapter.
            MyDataAdapter = New OdbcDataAdapter(MyCommand)

            'Crea un dataset e lo riempie.
            MyDataSet = New DataTable
            MyDataAdapter.Fill(MyDataSet)

            'Riempie i dati nella struttura
            RigheDati = MyDataSet.Rows.GetEnumerator

            'Legge l'elenco delle registrazioni.
            Do While RigheDati.MoveNext

                ImballoRigaFattura = RiempiStrutturaImballoRigaFatturaInTransito(RigheDati)

            Loop

            'Restituisce l'elenco degli imballi trovati.
            Return ImballoRigaFattura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Transactional wrapper: opens a connection, begins a transaction, and commits only when the
    ''' inner routine returns True. DBdataTran starts as Nothing so that Rollback is skipped when
    ''' Open or BeginTransaction itself fails. A failure at any later step rolls back every
    ''' packaging row written during the call.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaFatturaInTransito(ByVal ChiaveRigaFattura As Integer, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apre la connessione con il database, se e' gia' impostata la stringa di connessione, non fa nulla.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Inizio transazione db
            DBdataTran = DBdata.BeginTransaction()

            If RicalcolaGruppoImballiRigaFatturaInTransito(DBdata, DBdataTran, ChiaveRigaFattura, AggiornaRigaInTransito) = False Then
                ' The inner routine has already logged its own error and returned False; throwing
                ' here sends control to the rollback branch.
                Throw New Exception("er_RicalcolaGruppoImballiRigaFatturaInTransito")
            End If

            'Fine transazione db
            DBdataTran.Commit()

            'Chiude la connessione con il database.
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and never commits or rolls back itself. It loads the
    ''' invoice line, asks FunzioniProdotti for the product's packaging groups (given the line's
    ''' product and CodiceIntestatario), and inserts the first acceptable group with the whole line
    ''' quantity. If no group qualifies, nothing is inserted and the result is still True.
    ''' </summary>
    Public Function RicalcolaGruppoImballiRigaFatturaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Try

            Dim Prodotti As New FunzioniProdotti(Login)
            Dim RigaFattura As RigaFatturaInTransito
            Dim QuantitaDaAssegnare As Decimal
            Dim GruppoImballiTrovato As Boolean
            Dim ListaImballiProdotto As System.Collections.ArrayList

            'recupera la riga fattura passata
            RigaFattura = Me.RecuperaRigaFatturaVendita_InTransito(DBdata, DBdataTran, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A non-positive key from the line lookup is treated as "line not found" and aborts
            ' before any row is written.
            If RigaFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTVendita_InTransito")
            End If

            'imposta la quantita da assegnare alla riga
            QuantitaDaAssegnare = RigaFattura.Quantita

            GruppoImballiTrovato = False

            'recupera i gruppi imballo associati al prodotto
            ListaImballiProdotto = Prodotti.RecuperaImballiProdotto(DBdata, DBdataTran, RigaFattura.Prodotto, RigaFattura.CodiceIntestatario, False)

            'cerca un gruppo imballi utilizzabile in vendita o per l'orgine della produzione associato ad un prodotto
            For Each GruppoImballiProdotto As FunzioniProdotti.ImballoProdotto In ListaImballiProdotto

                ' Only groups whose usage mode is unspecified, sales/production or all are
                ' candidates; groups reserved for other uses are skipped.
                If GruppoImballiProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.NonSpecificato _
                        OrElse GruppoImballiProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz _
                         OrElse GruppoImballiProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll Then

                    ' A blank group code cannot be inserted, so that entry is passed over and the
                    ' search continues with the next one.
                    If (GruppoImballiProdotto.GruppoImballo & "").trim <> "" Then

                        ' A forced count of 0 lets the insert routine derive the number of
                        ' packages from capacity. Passing True makes it refresh the line's package
                        ' totals as well. Exit For then keeps only the first qualifying group in
                        ' list order.
                        If InserisciGruppoImballiRigaFatturaInTransito(DBdata, DBdataTran, ChiaveRigaFattura, GruppoImballiProdotto.GruppoImballo, QuantitaDaAssegnare, 0, True) = False Then
                            Throw New Exception("er_InserisciGruppoImballiRigaFatturaInTransito")
                        Else
                            GruppoImballiTrovato = True
                            Exit For
                        End If

                    End If

                End If

            Next

            ' When the caller asks for it, the invoice line's package totals are refreshed through
            ' AggiornaColliRigaFatturaInTransito, in the same transaction as the inserts.
            If AggiornaRigaInTransito Then
                If AggiornaColliRigaFatturaInTransito(DBdata, DBdataTran, ChiaveRigaFattura) = False Then
                    Throw New Exception("er_AggiornaColliRigaFatturaInTransito")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper around the group insert with the same commit-or-rollback pattern: any
    ''' False from the inner call becomes an exception, which rolls back every header and component
    ''' row written so far.
    ''' </summary>
    Public Function InserisciGruppoImballiRigaFatturaInTransito(ByVal ChiaveRigaFattura As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apre la connessione con il database, se e' gia' impostata la stringa di connessione, non fa nulla.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Inizio transazione db
            DBdataTran = DBdata.BeginTransaction()

            If InserisciGruppoImballiRigaFatturaInTransito(DBdata, DBdataTran, ChiaveRigaFattura, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, AggiornaRigaInTransito) = False Then
                Throw New Exception("er_InserisciGruppoImballiRigaFatturaInTransito")
            End If

            'Fine transazione db
            DBdataTran.Commit()

            'Chiude la connessione con il database.
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one header row for the group, with empty component, warehouse and unit of measure and
    ''' NonGestito modes, then one row per component. Every row gets the same CHIAVEIMBALLO, which
    ''' ties them together as one group. The company parameter MAGAZZINOPRINCIPALE must be set. A
    ''' ForzaQuantitaGruppoImballi above zero overrides the package count computed from capacity.
    ''' </summary>
    Public Function InserisciGruppoImballiRigaFatturaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal CodiceGruppoImballi As String, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Try
            'Variabili
            Dim FunzAngrafiche As New FunzioniAnagrafiche(Login) 'Funzioni Anagrafiche
            Dim Prodotti As New FunzioniProdotti(Login)
            Dim CodiceDefaultMagazzinoPrincipale As String
            Dim ChiaveImballoDisponibile As Integer
            Dim CampoNumerico As String
            Dim Comando As String
            Dim MyCommand As OdbcCommand
            Dim RisultatoCampo As String
            Dim GruppoImballi As FunzioniAnagrafiche.GruppoImballi
            Dim NumeroImballi As Decimal
            Dim ImballoInserito As Integer
            Dim ListaComponenti As System.Collections.ArrayList

            'Recupera il magazzino principale dai parametri aziendali
            CodiceDefaultMagazzinoPrincipale = ""

            ' The key is checked before it is read, so a missing or blank main warehouse stops the
            ' work with er_MAGAZZINOPRINCIPALE before anything is inserted.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                CodiceDefaultMagazzinoPrincipale = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            Else
                'se non è previsto lancia eccezione per bloccare le operazioni
                'continuando poi si genera un errore in scrittura sul database
                Throw New Exception("er_MAGAZZINOPRINCIPALE")
            End If

            'Recupero la disponibilita' di imballi per questa riga
            'Genera nuova chiave imballo
            ChiaveImballoDisponibile = 1
            CampoNumerico = ""
            ' The next CHIAVEIMBALLO is the highest one in the whole table plus one, not a
            ' per-line number. On an empty table ExecuteScalar yields DBNull, which the & "" turns
            ' into "", so the initial 1 stands. For example, a current maximum of 41 gives 42.
            Comando = "SELECT MAX(CHIAVEIMBALLO) FROM dt_fatven_tran_imb"
            MyCommand = New OdbcCommand(Comando, DBdata, DBdataTran)
            RisultatoCampo = MyCommand.ExecuteScalar & ""
            If RisultatoCampo.Trim <> "" Then
                CampoNumerico = RisultatoCampo
                ChiaveImballoDisponibile = Integer.Parse(CampoNumerico)
                ChiaveImballoDisponibile = ChiaveImballoDisponibile + 1
            End If

            'Calcola il numero di imballi necessari ad assorbire la quantita' da spedire
            GruppoImballi = FunzAngrafiche.RecuperaGruppoImballi(DBdata, DBdataTran, CodiceGruppoImballi)

            ' A blank code from RecuperaGruppoImballi means the group code does not exist.
            If (GruppoImballi.Codice & "").trim = "" Then
                Throw New Exception("er_RecuperaGruppoImballi")
            End If

            ' Packages needed is the quantity divided by the group capacity, rounded up: 250 with
            ' capacity 100 gives 2.5, then 3. A zero capacity raises an exception here, which the
            ' Catch turns into False.
            NumeroImballi = System.Math.Ceiling((QuantitaAssegnata / GruppoImballi.Capacita))

            ' A positive forced count replaces the computed one outright. For example, a forced 5
            ' is written even when capacity alone gives 3.
            If ForzaQuantitaGruppoImballi > 0 Then
                NumeroImballi = ForzaQuantitaGruppoImballi
            End If

            'inserisce il nuova gruppo imballo
            ImballoInserito = Me.InserisciImballoRigaFatturaInTransito_Dati(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveImballoDisponibile, GruppoImballi.Codice, "", "", "", NumeroImballi, GruppoImballi.Capacita, QuantitaAssegnata, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito, 0)

            ' The data routine returns the new row's CHIAVE, 0 when that key could not be read
            ' back, or -1 on failure, so anything not positive aborts the group.
            If ImballoInserito <= 0 Then
                Throw New Exception("er_InserisciImballoRigaFatturaInTransito_Dati")
            End If

            'Recupera i componenti del GI da utilizzare come promemoria di prelievo
            ListaComponenti = FunzAngrafiche.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, GruppoImballi.Codice)

            'inserisce i componenti del nuovo gruppo imballo
            For Each ComponenteGruppoImballi As FunzioniAnagrafiche.ComponenteGruppoImballi In ListaComponenti

                ' Every component must exist as a product. A blank code aborts the whole group,
                ' and the wrapper's transaction then discards the header row as well.
                Dim Prodotto As FunzioniProdotti.Prodotto = Prodotti.PrelevaProdotto(DBdata, DBdataTran, ComponenteGruppoImballi.Componente, False, False)

                If (Prodotto.Codice & "").trim = "" Then
                    Throw New Exception("er_ProdottoComponente")
                End If

                ' Each component is picked from its product's default picking warehouse when one
                ' is set; otherwise the company's main warehouse is used.
                Dim MagazzinoComponente As String = CodiceDefaultMagazzinoPrincipale

                If (Prodotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    MagazzinoComponente = Prodotto.MagazzinoPrelievoDefault
                End If

                ' Components needed is the quantity divided by the component capacity, and it may
                ' be fractional: 250 with capacity 40 gives 6.25. A zero component capacity raises
                ' an exception. A rounding multiple of 0 or less leaves the value unrounded.
                Dim NumeroComponenti As Decimal = (QuantitaAssegnata / ComponenteGruppoImballi.CapacitaComponente)

                If ComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                    ' Rounds up to the next multiple. With 6.25 and multiple 5, 6.25 Mod 5 is
                    ' 1.25, which is above 0, so Truncate(6.25/5)=1 and 1*5+5 gives 10.
                    If (NumeroComponenti Mod ComponenteGruppoImballi.MultiploArrotondamento) > 0 Then
                        NumeroComponenti = (System.Math.Truncate(NumeroComponenti / ComponenteGruppoImballi.MultiploArrotondamento) * ComponenteGruppoImballi.MultiploArrotondamento) + ComponenteGruppoImballi.MultiploArrotondamento
                    Else
                        ' A value that is already an exact multiple is kept as is: 10 with
                        ' multiple 5 stays 10.
                        NumeroComponenti = (System.Math.Truncate(NumeroComponenti / ComponenteGruppoImballi.MultiploArrotondamento) * ComponenteGruppoImballi.MultiploArrotondamento)
                    End If
                End If

                ' When the package count is forced, an external component whose capacity equals
                ' the group's follows the forced count instead of the quantity-based one, so it
                ' matches the number of packages.
                If ForzaQuantitaGruppoImballi > 0 AndAlso GruppoImballi.Capacita = ComponenteGruppoImballi.CapacitaComponente AndAlso ComponenteGruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
                    NumeroComponenti = NumeroImballi
                End If

                ' Component rows carry the same CHIAVEIMBALLO as the header, plus the component's
                ' own capacity, unloading mode, rounding multiple and type. The source unloading
                ' movement is set to 0.
                ImballoInserito = InserisciImballoRigaFatturaInTransito_Dati(DBdata, DBdataTran, ChiaveRigaFattura, ChiaveImballoDisponibile, ComponenteGruppoImballi.CodiceGruppoImballi, ComponenteGruppoImballi.Componente, MagazzinoComponente, Prodotto.UnitaMisura, NumeroComponenti, ComponenteGruppoImballi.CapacitaComponente, QuantitaAssegnata, ComponenteGruppoImballi.ScaricoComponente, ComponenteGruppoImballi.MultiploArrotondamento, ComponenteGruppoImballi.TipoComponente, 0)

                If ImballoInserito <= 0 Then
                    Throw New Exception("er_InserisciImballoRigaFatturaInTransito_Dati")
                End If

            Next

            If AggiornaRigaInTransito Then
                If AggiornaColliRigaFatturaInTransito(DBdata, DBdataTran, ChiaveRigaFattura) = False Then
                    Throw New Exception("er_AggiornaColliRigaFatturaInTransito")
                End If
            End If

            ' Any non-positive insert result has already thrown, so reaching this point means the
            ' last key, from the header or the final component, was positive.
            Return (ImballoInserito <> 0)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row and returns its new CHIAVE. Numbers and mode letters are concatenated into
    ''' the SQL text, while strings use ? placeholders. ODBC binds placeholders by position, not by
    ''' name, so the parameters must be added in exactly the order of the ? marks: USERINUSE,
    ''' PWUTENTE, PWPROGRAMMA, DITTA, then group, component, warehouse and unit of measure.
    ''' </summary>
    Private Function InserisciImballoRigaFatturaInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal ChiaveImballo As Integer, ByVal CodiceGruppoImballi As String, ByVal CodiceComponente As String, ByVal Magazzino As String, ByVal UM As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, ByVal ChiaveMovScaricoOrigine As Integer) As Integer
        Try
            Dim ImballiQuery As String
            Dim ModificaRecord As OdbcCommand
            Dim RisultatoLettura As Object
            Dim RisultatoCampo As String

            'Scrive il nuovo Record nel database
            ImballiQuery = "INSERT INTO dt_fatven_tran_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            ImballiQuery = ImballiQuery & "CHIAVE,CHIAVERIGAFATTURA,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,"
            ImballiQuery = ImballiQuery & "QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE,CHIAVEMOVSCARICOORIGINE)"
            ' The row is written with INUSE 0 and empty PRGINUSE and STATO, and PWDATA comes from
            ' the database clock rather than the client.
            ImballiQuery = ImballiQuery & " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' CHIAVE is computed inside the statement as the table maximum plus one, or 1 when the
            ' table is empty; the alias lets the subquery read the same table it inserts into.
            ImballiQuery = ImballiQuery & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_tran_imb AS NEWK),"
            ImballiQuery = ImballiQuery & ChiaveRigaFattura & ","
            ImballiQuery = ImballiQuery & ChiaveImballo & ","
            ImballiQuery = ImballiQuery & "?,"
            ImballiQuery = ImballiQuery & "?,"
            ImballiQuery = ImballiQuery & "?,"
            ImballiQuery = ImballiQuery & "?,"
            ' Values are rounded to 6 decimals, and commas are replaced because Decimal.ToString
            ' follows the current culture. An Italian culture renders 2.5 as "2,5", which SQL
            ' would read as two separate values.
            ImballiQuery = ImballiQuery & Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            ImballiQuery = ImballiQuery & Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            ImballiQuery = ImballiQuery & Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","

            ' Enum values map back to the same single letters that the row mapper decodes.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    ImballiQuery = ImballiQuery & "'N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    ImballiQuery = ImballiQuery & "'V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    ImballiQuery = ImballiQuery & "'S',"
            End Select

            ImballiQuery = ImballiQuery & MultiploArrotondamento & ","

            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    ImballiQuery = ImballiQuery & "'N',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    ImballiQuery = ImballiQuery & "'E',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    ImballiQuery = ImballiQuery & "'I',"
            End Select

            ImballiQuery = ImballiQuery & ChiaveMovScaricoOrigine & ")"

            ModificaRecord = New OdbcCommand(ImballiQuery, DBdata, DBdataTran)
            ModificaRecord.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ModificaRecord.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            ModificaRecord.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ModificaRecord.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ModificaRecord.Parameters.AddWithValue("@CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            ModificaRecord.Parameters.AddWithValue("@CODICECOMPONENTE", CodiceComponente & "")
            ModificaRecord.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            ModificaRecord.Parameters.AddWithValue("@UM", UM & "")

            'Se la scrittura non ha prodotto un record, ritorna errore.
            If ModificaRecord.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciImballoRigaDDT_Dati")
            End If

            'ricava la chiave del movimento appena inserito
            InserisciImballoRigaFatturaInTransito_Dati = 0
            ' CHIAVE was just set to the table maximum plus one, so the highest CHIAVE tagged with
            ' this session's USERINUSE is taken as the row just written.
            ImballiQuery = "SELECT MAX(CHIAVE) FROM dt_fatven_tran_imb WHERE USERINUSE = ?"
            ModificaRecord = New OdbcCommand(ImballiQuery, DBdata, DBdataTran)
            ModificaRecord.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            RisultatoLettura = ModificaRecord.ExecuteScalar
            RisultatoCampo = RisultatoLettura & ""
            ' An empty lookup leaves the result at 0, which callers treat as failure just like -1.
            If RisultatoCampo <> "" Then
                InserisciImballoRigaFatturaInTransito_Dati = Integer.Parse(RisultatoCampo)
            End If

            Return InserisciImballoRigaFatturaInTransito_Dati

            'Errore in scrittura del record.
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 marks any failure, whether in building, executing or reading back the row;
            ' callers test for values of 0 or less.
            Return -1
        End Try
    End Function

End Class
