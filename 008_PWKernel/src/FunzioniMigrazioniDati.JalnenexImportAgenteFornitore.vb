' Imports suppliers and agents from an external SQL source into the local registry of elements,
' through ODBC connections. The agent import looks up its rows by a given code, finds the local
' element by its "code - name" company name, and either builds a new element code from the code
' configuration and inserts it, or updates the existing one. The supplier entry points differ only
' in how many connections and which transaction they own. All of them reach the core overload,
' which runs inside the caller's transaction and sends each source row to the insert step or the
' modify step. Every step turns a failure into an exception that its own handler logs, and the
' handler then returns False to the level above.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.DataTableConverter
Imports TelnoVan.TelnoVan.Conversione
Imports TelnoVan.TelnoVan.MenuPersonalizzato
Imports System.IO


Partial Public Class FunzioniMigrazioniDati


    ''' <summary>
    ''' Works on the caller's connections and transaction and never commits or rolls back itself, so
    ''' the caller decides whether the inserts and updates made here are kept. It returns False
    ''' after logging any error, and by then some writes may already be in the open transaction.
    ''' </summary>
    Public Function JALNENEX_ImportAgente(
                        ByRef DBSqlServer As OdbcConnection,
                        ByRef DBData As OdbcConnection,
                        ByRef DBDataTran As OdbcTransaction,
                        ByVal ChiaveTask As Integer,
                        ByVal CodiceTask As String,
                        ByVal HashNazioni As Hashtable,
                        ByVal CodAgente As String
                        ) As Boolean

        Try
            'importo gli agenti
            Dim objFunzioniElementi As New PWKernel.FunzioniElementi(Login)

            '-----------------------------------------
            'ELENCO AGENTI
            '-----------------------------------------
            Dim StrSql As String = "SELECT * FROM V_WELDAREL_Agenti WHERE CodiceAgente = ?"
            Dim OdbcComm As New OdbcCommand(StrSql, DBSqlServer)
            ' Appending "" turns a Nothing code into an empty string, so the parameter is never
            ' Nothing. With an empty code, the query returns only rows whose code is empty.
            OdbcComm.Parameters.AddWithValue("CodiceAgente", CodAgente & "")
            Dim Adapter As New OdbcDataAdapter(OdbcComm)

            '-----------------------------------------
            'ESEGUO LA QUERY
            '-----------------------------------------
            Dim tb As New DataTable
            ' The whole result is loaded into memory before any write starts. The source
            ' connection is therefore free while the element functions use the local connection.
            Adapter.Fill(tb)
            Dim ProgReg As Integer = 0
            Dim Numero As Integer = 0
            Dim Totale As Integer = tb.Rows.Count

            Dim dtr As IDataReader = tb.CreateDataReader
            Dim HashElementi As New Collections.Specialized.StringCollection

            While dtr.Read

                ' The element's company name is built as "CodiceAgente - Agente". For example,
                ' code 12 and name Rossi give "12 - Rossi". The same string is used to look the
                ' element up and to insert or update it, so the three calls must stay in step.
                Dim CodiceAgente As String = dtr("CodiceAgente").ToString.Trim
                Dim RagioneSociale As String = dtr("Agente").ToString.Trim

                ' Rows with an empty agent code are skipped, with no insert and no update.
                If CodiceAgente <> "" Then
                    '------------------------------
                    'CONTROLLO PRESENZA ANAGRAFICA
                    '------------------------------
                    Dim AgenteInfo As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementiDaRagioneSociale(DBData, DBDataTran, CodiceAgente & " - " & RagioneSociale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "", False)

                    ' An empty or missing Codice on the returned record means no element has that
                    ' company name, so a new code must be generated. Otherwise the existing
                    ' element is updated.
                    If (AgenteInfo.Codice Is Nothing OrElse AgenteInfo.Codice.Trim = "") Then
                        ' The configuration rows that describe how an agent code is assembled are
                        ' read in ORDINE order. Rows for the current company and rows with an
                        ' empty DITTA both take part.
                        StrSql = "SELECT * FROM pw_confcodici WHERE (DITTA='" & Login.Azienda & "' OR DITTA='') AND GRUPPO='ELEMENTO' AND CODICE='AGENTE' ORDER BY ORDINE"
                        OdbcComm = New OdbcCommand(StrSql, DBData, DBDataTran)
                        Adapter = New OdbcDataAdapter(OdbcComm)
                        Dim tb2 As New DataTable
                        Adapter.Fill(tb2)
                        Dim DR2 As IEnumerator = tb2.Rows.GetEnumerator
                        Dim cod_elemento As String
                        Dim cod_elemento_mastro As String
                        ' The counter is always the one named ELEMENTO_AGENTE. cod_elemento starts
                        ' empty for each new agent and grows one configuration row at a time.
                        cod_elemento_mastro = "ELEMENTO_AGENTE"
                        cod_elemento = ""
                        While DR2.MoveNext
                            ' Rows with ORDINE 0 add nothing to the code. An empty ORDINE makes
                            ' Integer.Parse throw, and the whole import then ends with False.
                            If Integer.Parse(DR2.Current("ORDINE") & "") <> 0 Then
                                Select Case DR2.Current("TIPO").ToString.ToUpper
                                    Case "N"
                                        ' Type "N" takes the next value of the counter. For
                                        ' example, with a "V" row with VALORI "AG" and then an "N"
                                        ' row with fixed length 4, a counter value of 7 builds
                                        ' "AG0007".
                                        ProgReg = Utility.GetNextNumber(DBData, DBDataTran, cod_elemento_mastro, Login.Azienda, True, True, -1, "", DR2.Current("DESCRIZIONE"))
                                        ' A counter value of zero or less aborts the import, so
                                        ' every value appended below is positive.
                                        If ProgReg <= 0 Then
                                            Throw New Exception("er_recuperacontatore_" & cod_elemento_mastro)
                                        End If
                                        If (ProgReg & "").Trim <> "0" Then
                                            ' Padding is applied only when LUNGHEZZAFISSA holds
                                            ' text that parses as True. A text other than True or
                                            ' False makes Boolean.Parse throw.
                                            If (DR2.Current("LUNGHEZZAFISSA") & "").trim <> "" AndAlso Boolean.Parse(DR2.Current("LUNGHEZZAFISSA") & "") Then
                                                cod_elemento &= ProgReg.ToString.PadLeft(DR2.Current("LUNGHEZZA"), "0"c)
                                            Else
                                                cod_elemento &= ProgReg
                                            End If
                                        End If
                                    ' Type "V" appends the literal VALORI text as it is. Any other
                                    ' TIPO adds nothing.
                                    Case "V"
                                        cod_elemento &= DR2.Current("VALORI")
                                End Select
                            End If
                        End While
                        ' The counter is written back with the last number drawn after the code is
                        ' assembled. If no "N" row ran for this agent, ProgReg still holds 0 or a
                        ' value from an earlier row.
                        If Not Utility.SetNextNumber(DBData, DBDataTran, cod_elemento_mastro, ProgReg, Login.Azienda, -1, "") Then
                            Throw New Exception("er_SetNextNumber_" & cod_elemento_mastro)
                        End If
                        'INSERIMENTO ANAGRAFICA ELEMENTI
                        If Not objFunzioniElementi.InserisciElemento(DBData, DBDataTran, cod_elemento, "AGENTE", cod_elemento, cod_elemento, CodiceAgente & " - " & RagioneSociale, "", "", "", "", 82, "", "", "", "", "", "", "", "", "", "", "", "", "", "") Then
                            ' The new element takes cod_elemento as its code and twice more in the
                            ' following arguments, with the type AGENTE, the "code - name" company
                            ' name and the value 82 where the supplier insert passes its nation
                            ' code.
                            Throw New Exception("er_InserisciElemento_" & CodiceAgente)
                        End If

                    Else
                        '-----------------------------------------------------------------------------------
                        'c'è l'anagrafica elementi.... la modifico
                        '-----------------------------------------------------------------------------------


                        If Not objFunzioniElementi.ModificaElemento(DBData, DBDataTran, AgenteInfo.Codice,
                                                                        AgenteInfo.Tipo, CodiceAgente & " - " & RagioneSociale,
                                                                        AgenteInfo.PartitaIVA, AgenteInfo.CodiceFiscale,
                                                                        AgenteInfo.Persona, AgenteInfo.Lingua, AgenteInfo.Nazione,
                                                                        AgenteInfo.Zona, AgenteInfo.Valuta, AgenteInfo.CategoriaAppartenenza,
                                                                        AgenteInfo.Sigla, AgenteInfo.ClasseISIC, AgenteInfo.Fascia
                                                                       ) Then
                            ' Only the company name is replaced. Every other field is passed back
                            ' from the existing record, so it keeps its stored value.
                            Throw New Exception("er_ModificaElemento_" & AgenteInfo.Codice)
                        End If

                    End If


                End If

            End While
            ' Closing releases the reader over the in-memory table. The source connection stays
            ' open for the caller.
            dtr.Close()


            Console.WriteLine("Fine agenti alle " & Date.Now.ToString("HH:mm:ss"))

            Return True

        Catch Excp As Exception
            ' The error is logged under the task code, and the handler swallows the exception.
            ' Callers see only False.
            Utility.LogRecord(Excp, CodiceTask)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens its own write connection, read connection and source connection, and runs the whole
    ''' supplier import in one transaction on the write connection. The import is committed as a
    ''' whole or rolled back as a whole.
    ''' </summary>
    Public Function JALNENEX_ImportFornitore(
                         ByVal ChiaveTask As Integer,
                         ByVal CodiceTask As String,
                         HashNazioni As Hashtable,
                         ByVal CodForn As String
                         ) As Boolean

        Dim DBSqlServer As New OdbcConnection
        Dim DBDataWrite As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            ' The write and read connections use the same company database but are separate
            ' connections. Lookups on the read connection do not run inside the write transaction.
            DBDataWrite.ConnectionString = Login.DBAziendaString
            DBDataWrite.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            ' The source rows come from a second connection string, DBAzienda2String.
            DBSqlServer.ConnectionString = Login.DBAzienda2String
            DBSqlServer.Open()
            ' The transaction starts only after all three connections open. If an open fails,
            ' DBDataTran is still Nothing, and the handler skips the rollback.
            DBDataTran = DBDataWrite.BeginTransaction
            'chiamo la funzione originale
            If Not JALNENEX_ImportFornitore(
                         DBSqlServer,
                         DBDataWrite,
                         DBDataTran,
                         DBDataRead,
                         ChiaveTask,
                         CodiceTask,
                         HashNazioni,
                         CodForn) Then
                ' A False from the core overload is turned into an exception, so the commit below
                ' is skipped and the rollback in the handler runs.
                Throw New Exception("er_JALNENEX_ImportFornitore_" & CodForn)
            End If
            DBDataTran.Commit()
            DBDataWrite.Close()
            DBDataRead.Close()
            DBSqlServer.Close()
            Return True
        Catch Excp As Exception
            ' This wrapper logs under the user name, while the core overload logs under the task
            ' code. One failure can therefore produce two log entries.
            Utility.LogRecord(Excp, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' The Finally block closes any connection still open after a failure. After a success
            ' it finds them already closed and does nothing.
            If DBDataWrite.State <> ConnectionState.Closed Then
                DBDataWrite.Close()
            End If
            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
            If DBSqlServer.State <> ConnectionState.Closed Then
                DBSqlServer.Close()
            End If
        End Try




    End Function
    ''' <summary>
    ''' The caller owns the source connection and the read connection. This method opens only the
    ''' write connection and its transaction, commits or rolls them back, and leaves the caller's
    ''' connections open.
    ''' </summary>
    Public Function JALNENEX_ImportFornitore(
                         ByRef DBSqlServer As OdbcConnection,
                         ByRef DBDataRead As OdbcConnection,
                         ByVal ChiaveTask As Integer,
                         ByVal CodiceTask As String,
                         HashNazioni As Hashtable,
                         ByVal CodForn As String
                         ) As Boolean


        Dim DBDataWrite As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try


            DBDataWrite.ConnectionString = Login.DBAziendaString
            DBDataWrite.Open()


            ' The transaction is on the new write connection only. The caller's read connection
            ' sees only committed data.
            DBDataTran = DBDataWrite.BeginTransaction


            'chiamo la funzione originale
            If Not JALNENEX_ImportFornitore(
                         DBSqlServer,
                         DBDataWrite,
                         DBDataTran,
                         DBDataRead,
                         ChiaveTask,
                         CodiceTask,
                         HashNazioni,
                         CodForn) Then
                ' A False from the core overload becomes an exception, so the import is rolled
                ' back and not committed.
                Throw New Exception("er_JALNENEX_ImportFornitore_" & CodForn)
            End If


            DBDataTran.Commit()
            DBDataWrite.Close()
            Return True
        Catch Excp As Exception
            Utility.LogRecord(Excp, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Only the write connection created here is closed. The caller's connections are left
            ' as they are.
            If DBDataWrite.State <> ConnectionState.Closed Then
                DBDataWrite.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Core supplier import that writes through the caller's connection and transaction and never
    ''' commits. Each source row is inserted or modified, and then cancelled when the source marks
    ''' it as no longer valid.
    ''' </summary>
    Public Function JALNENEX_ImportFornitore(
                        ByRef DBSqlServer As OdbcConnection,
                        ByRef DBData As OdbcConnection,
                        ByRef DBDataTran As OdbcTransaction,
                        ByRef DBDataRead As OdbcConnection,
                        ByVal ChiaveTask As Integer,
                        ByVal CodiceTask As String,
                        HashNazioni As Hashtable,
                        ByVal CodForn As String
                        ) As Boolean

        Try
            'controllo il passaggio del hashtable gia aperto
            If HashNazioni Is Nothing Then
                ' A Nothing country table is loaded here from the read connection, so callers may
                ' pass Nothing. The table is indexed by the source's Nazione text, and each
                ' entry's Codice is the local nation code.
                HashNazioni = Me.JALNENEX_RecuperaInfoSincronizzazione(DBDataRead, ChiaveTask, CodiceTask, Login.Azienda)
            End If


            Dim OdbcComm As OdbcCommand = Nothing


            ' LogText goes to the insert step as its payment-mode table. Modes looked up or
            ' created for one row are reused for later rows in the same call. HashCondPag goes to
            ' the parameter named HashScoInc.
            Dim LogText As Hashtable = New Hashtable
            Dim HashCondPag As Hashtable = New Hashtable
            Dim ReportText As ArrayList = New ArrayList

            'importo i fornitori
            Dim objFunzioniElementi As New PWKernel.FunzioniElementi(Login)
            Dim StrSql1 As String = ""


            '-----------------------------------------
            'ELENCO FORNITORE
            '-----------------------------------------
            StrSql1 = "SELECT * FROM V_WELDAREL_Fornitori WHERE CodiceFornitore = ? "

            Dim Adapter1 As New OdbcDataAdapter(StrSql1, DBSqlServer)
            ' Appending "" turns a Nothing supplier code into an empty string before it is bound.
            Adapter1.SelectCommand.Parameters.AddWithValue("CodiceFornitore", CodForn & "")
            Dim DataTable1 As New DataTable
            Adapter1.Fill(DataTable1)
            Dim Totale As Integer = DataTable1.Rows.Count
            Dim DTR1 As IDataReader = DataTable1.CreateDataReader
            Dim HashElementi As New Collections.Specialized.StringCollection
            While DTR1.Read
                Dim CodiceFornitore As String
                Dim AliasFornitore As String


                'imposto il codice e l'alias indipendentemente dal tipo( utile per la ricerca)
                CodiceFornitore = CType((DTR1("CodiceFornitore") & "").trim, String)

                ' The local code is "F" followed by the source code padded with zeros to six
                ' characters, so "123" becomes "F000123". Codes already six characters or longer
                ' get only the "F" prefix.
                AliasFornitore = "F" & CodiceFornitore.ToString.PadLeft(6, "0"c)


                'controllo prima se non esiste già l'anagrafica
                Dim objComm As OdbcCommand = Nothing
                Dim objReader As Object = Nothing

                ' An existing supplier is searched by the padded code, for the current company or
                ' with no company, so the insert-or-modify choice depends on that code only.
                StrSql1 = "SELECT CODICE FROM an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE=? AND TIPO='FORNITORE'  "
                objComm = New Odbc.OdbcCommand(StrSql1, DBData, DBDataTran)
                objComm.Parameters.AddWithValue("CODICE", (AliasFornitore & "").Trim)
                objReader = objComm.ExecuteScalar()
                ' No row, or a null CODICE, means the supplier is new.
                If objReader Is Nothing OrElse objReader Is DBNull.Value Then
                    ' The arguments go in alias first. Inside the insert step, the parameter named
                    ' CodiceFornitore holds the padded "F" code and AliasFornitore holds the raw
                    ' source code.
                    If Not JALNENEX_ImportFornitore_Inserisci(DBSqlServer, DBData, DBDataTran, DTR1, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, LogText, HashCondPag, AliasFornitore, CodiceFornitore) Then
                        Throw New Exception("er_JALNENEX_ImportFornitore_Inserisci_" & AliasFornitore)
                    End If
                Else
                    If Not JALNENEX_ImportFornitore_Modifica(DBSqlServer, DBData, DBDataTran, DTR1, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, LogText, HashCondPag, AliasFornitore) Then
                        Throw New Exception("er_JALNENEX_ImportFornitore_Modifica_" & AliasFornitore)
                    End If
                End If
                ' The cancellation runs after the insert or the modify. A supplier marked invalid
                ' in the source is therefore still created or updated, and then cancelled under
                ' the padded code.
                If DTR1("AnagraficaValida") = 0 Then
                    If Not objFunzioniElementi.AnnullaElemento(DBData, DBDataTran, AliasFornitore, "FORNITORE") Then
                        Throw New Exception("er_AnnullaElemento_" & AliasFornitore)
                    End If
                End If
            End While
            DTR1.Close()

            Return True
        Catch Excp As Exception

            Utility.LogRecord(Excp, CodiceTask)
            Console.WriteLine(Excp.Message)
            ' ChiaveTask 0 makes the console wait for a line of input before the method returns. A
            ' scheduled task with a nonzero key returns at once.
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Creates a new supplier from one source row, all inside the caller's transaction. It adds the
    ''' category if needed, the element, the main address, the payment mode if needed, the chained
    ''' unconditional discount if needed, and the financial parameters, in that order. Any failed
    ''' step aborts the rest with False.
    ''' </summary>
    Private Function JALNENEX_ImportFornitore_Inserisci(
                        ByRef DBSqlServer As OdbcConnection,
                        ByRef DBData As OdbcConnection,
                        ByRef DBDataTran As OdbcTransaction,
                        ByRef DBRead As IDataReader,
                        ByRef DBDataRead As OdbcConnection,
                        ByVal ChiaveTask As Integer,
                        ByVal CodiceTask As String,
                        HashNazioni As Hashtable,
                        ByRef HashModPag As Hashtable,
                        ByRef HashScoInc As Hashtable,
                        ByVal CodiceFornitore As String,
                        ByVal AliasFornitore As String
                        ) As Boolean


        Try
            Dim objFunzioniElementi = New PWKernel.FunzioniElementi(Login)
            Dim objFunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            Dim objFunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
            Dim Errore As Boolean = False
            Dim strSql As String = ""
            Dim Comando As OdbcCommand = Nothing


            ' Nation code 82 is the default when the source Nazione text is not a key of the
            ' country table.
            Dim CodNazione As Integer = 82
            If HashNazioni.ContainsKey(CType((DBRead("Nazione") & "").ToString.Trim, String)) Then
                CodNazione = HashNazioni(CType((DBRead("Nazione") & "").ToString.Trim, String)).Codice
            End If
            Dim objNazione As FunzioniAnagrafiche.Nazione = objFunzioniAnagrafiche.RecuperaNazione(DBDataRead, CodNazione)
            ' A nation that cannot be read back stops the insert, since its language code is
            ' needed for the element.
            If (objNazione.Codice <= 0) Then
                Throw New Exception("er_RecuperaNazione")
            End If
            Dim CodLingua As String = objNazione.CodiceLingua
            Dim RagioneSociale As String = CType((DBRead("RagioneSociale") & "").trim, String)
            Dim CodProfessione As String = ""
            Dim Valuta As String = "EUR"
            Dim TipoStrRSNominativo As String = ""
            Dim Persona As String = ""
            Dim Cognome As String = ""
            Dim Nome As String = ""
            Dim Sesso As String = ""
            Dim Titolo As String = ""
            Dim CodCatAppartenenza As String = ""


            If (DBRead("CodMacrocategoria") & "").trim <> "" Then
                CodCatAppartenenza = CType((DBRead("CodMacrocategoria") & "").trim, String)

                ' The category row is inserted only when ControllaCodice returns True for this
                ' code, so an existing category is left alone. ControllaCodice runs on its own
                ' connection string and not on the transaction.
                If objFunzioniAnagrafiche.ControllaCodice(Login.DBAziendaString, "an_enti_categ", CodCatAppartenenza, True) Then
                    '----------------------------------------------------------------
                    'creo le macrocategorie
                    '----------------------------------------------------------------
                    strSql = "INSERT INTO an_enti_categ (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,PRIORITA,TIPIELEMENTO) VALUES ("
                    ' The new category belongs to the current company, with an empty STATO and the
                    ' current time as PWDATA.
                    strSql &= "0,'','',CURRENT_TIMESTAMP,'','','" & Login.Azienda & "','',"
                    ' The code and the description pass through ValidateString with NoSpace before
                    ' they are put between quotes in the SQL text.
                    strSql &= "'" & Me.Utility.ValidateString(CodCatAppartenenza, TelnoVan.TelnoVan.MatchType.NoSpace) & "',"
                    strSql &= "'" & Me.Utility.ValidateString(CType((DBRead("Macrocategoria") & "").trim, String), TelnoVan.TelnoVan.MatchType.NoSpace) & "',"
                    ' A new category gets priority -2 and is open to both customers and suppliers.
                    strSql &= -2 & ","
                    strSql &= "'CLIENTE,FORNITORE'"
                    strSql &= ")"
                    Comando = New Odbc.OdbcCommand(strSql, DBData, DBDataTran)
                    If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_insert_an_enti_categ_" & CodCatAppartenenza)
                End If
            End If


            'INSERIMENTO ANAGRAFICA ELEMENTI
            If Not objFunzioniElementi.InserisciElemento(DBData, DBDataTran, CodiceFornitore, "FORNITORE", AliasFornitore, CodiceFornitore, RagioneSociale, "", "", "G", CodLingua, objNazione.Codice, "", Valuta, CodCatAppartenenza, CodProfessione, Persona, TipoStrRSNominativo, Cognome, Nome, Sesso, "", "", "", "", "") Then
                ' The element gets the padded code as its code, the raw source code in the third
                ' argument, the nation and language worked out above, EUR as currency and the
                ' source macrocategory. The person and name fields are left empty.
                Throw New Exception("er_InserisciElemento_" & CodiceFornitore)
            End If

            '----------------------------------------------------------------
            'INSERIMENTO SEDE LEGALE = 0
            '----------------------------------------------------------------
            Dim Indirizzo As String = ""
            ' The address fields come straight from the source row. The house number is always
            ' empty, and any number stays inside the Indirizzo text.
            Dim Cap As String = ""
            Dim Citta As String = ""
            Dim Provincia As String = ""
            Dim CodNazioneInd As Integer = 82
            Dim Numero As String = ""

            Indirizzo = CType((DBRead("Indirizzo") & "").trim, String)
            Cap = CType((DBRead("Cap") & "").trim, String)
            Citta = CType((DBRead("Citta") & "").trim, String)
            Provincia = CType((DBRead("Provincia") & "").trim, String)
            ' The address nation is worked out the same way as CodNazione, with 82 as the
            ' fallback.
            If HashNazioni.ContainsKey(CType((DBRead("Nazione") & "").ToString.Trim, String)) Then
                CodNazioneInd = HashNazioni(CType((DBRead("Nazione") & "").ToString.Trim, String)).Codice
            End If

            ' A result of zero or less counts as failure. The "S" argument is the one that marks
            ' this address as the main one.
            If objFunzioniElementi.InserisciIndirizzo(DBData, DBDataTran, CodiceFornitore, "", (Indirizzo & "").Trim, (Numero & "").Trim, (Citta & "").Trim, (Provincia & "").Trim, (Cap & "").Trim, CodNazioneInd, "", "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") <= 0 Then
                Throw New Exception("er_InserisciIndirizzo_" & CodiceFornitore)
            End If

            '----------------------------------------------------------------
            'CERCO MODALITA PAGAMENTO E LA INSERISCO SE NON PRESENTE
            '----------------------------------------------------------------

            Dim objModalitaPag As New FunzioniModalitaPagamento.ModalitaPagamento
            Dim CodModPag As String = CType((DBRead("CodicePagamento") & "").Trim, String)
            ' Suppliers without a payment code get no payment mode, and an empty code is passed to
            ' the financial parameters below.
            If (CodModPag & "").Trim <> "" Then
                ' The cache avoids a lookup for codes already handled earlier in the same import
                ' call.
                If Not HashModPag.ContainsKey((CodModPag & "").Trim) Then
                    objModalitaPag = objFunzioniModalitaPagamento.RecuperaModalitaPagamento(DBData, DBDataTran, (CodModPag & "").Trim, False)
                    If (objModalitaPag.Codice & "").Trim = "" Then
                        'devo creare una modalità pagamento
                        If Not objFunzioniModalitaPagamento.InserisciModalitaPagamento(DBData, DBDataTran, (CodModPag & "").Trim, CType((DBRead("Pagamento") & "").trim, String), FunzioniModalitaPagamento.TipoRate.Fisse, "",
                                                                                       1, 0, False, 0, Decimal.Zero, FunzioniModalitaPagamento.DistribuzioneIva.Uniforme, False, 0, Decimal.Zero, "",
                                                                                       FunzioniModalitaPagamento.tipoScontoPag.totale, "", "", "", "", "", "", "", "", "", "", "", "", "", 0, 0) Then
                            Throw New Exception("er_inserisciModPag_" & CodModPag)
                        Else
                            ' The mode is read back after the insert, so the cached object is the
                            ' one stored in the database.
                            objModalitaPag = objFunzioniModalitaPagamento.RecuperaModalitaPagamento(DBData, DBDataTran, (CodModPag & "").Trim, False)
                            If (objModalitaPag.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaModalitaPagamento_" & (CodModPag & "").Trim)
                            End If
                        End If
                    End If
                    ' The key is the Codice returned by the lookup. If the cache already holds
                    ' that key, Hashtable.Add throws and the insert fails.
                    HashModPag.Add((objModalitaPag.Codice & "").Trim, objModalitaPag)
                End If
            End If

            '----------------------------
            'GESTIONE SCONTI 
            '--------------------------------
            Dim Sconto1 As Decimal = CType(DBRead("Sconto1"), Decimal)
            ' CType on a null column throws, so each of the three discount columns must hold a
            ' number.
            Dim Sconto2 As Decimal = CType(DBRead("Sconto2"), Decimal)
            Dim Sconto3 As Decimal = CType(DBRead("Sconto3"), Decimal)
            Dim Cod_ScontoFin As String = ""
            ' The description starts with "Sc. ", and each positive discount is added after it.
            Dim Des_ScontoFin As String = "Sc. "
            If Sconto1 > 0 Then
                ' The discount code joins each positive discount in order with "+", and the
                ' description lists them. For example, 10, 5 and 2.5 give code "10+5+2.5" and
                ' "Sc. 10% 5% 2.5%". Zero or negative values are left out of both.
                Cod_ScontoFin = Cod_ScontoFin & Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                Des_ScontoFin = Des_ScontoFin & Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If
            If Sconto2 > 0 Then
                Cod_ScontoFin = Cod_ScontoFin & If(Cod_ScontoFin = "", "", "+") & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                Des_ScontoFin = Des_ScontoFin & " " & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If
            If Sconto3 > 0 Then
                Cod_ScontoFin = Cod_ScontoFin & If(Cod_ScontoFin = "", "", "+") & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                Des_ScontoFin = Des_ScontoFin & " " & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If

            'Se catenazione sconti
            If Sconto1 > 0 OrElse Sconto2 > 0 OrElse Sconto3 > 0 Then
                ' Only an active chain (STATO empty or null) for the current company or with no
                ' company counts as already present. The code string is the chain key.
                strSql = "SELECT COUNT(*) from dt_scoinc WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CODICE='" & Cod_ScontoFin & "'"
                ''Verifico se esiste già la catenazione
                Comando = New OdbcCommand(strSql, DBData, DBDataTran)
                ' The count comes back as an object and is compared with late binding. Zero means
                ' the chain must be created.
                If Comando.ExecuteScalar <= 0 Then
                    strSql = "INSERT INTO dt_scoinc (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CODICE,DESCRIZIONE,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,PERCRICARICO) VALUES "
                    strSql &= "('','" & Login.Azienda & "',0,'','','','','" & (Cod_ScontoFin & "").Trim & "','" & (Des_ScontoFin & "").Trim & "',"
                    ' Values are rounded to six decimals, and any decimal comma is turned into a
                    ' dot so the SQL literal parses the same in every culture. For example, 12,5
                    ' becomes 12.5.
                    strSql &= Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
                    strSql &= Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
                    strSql &= Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
                    ' Only three discount slots are filled. SCONTO4, SCONTO5 and PERCRICARICO are
                    ' stored as 0.
                    strSql &= "0,"
                    strSql &= "0,0 )"
                    Comando = New OdbcCommand(strSql, DBData, DBDataTran)
                    ' Anything other than exactly one inserted row counts as failure.
                    If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_scontiincondizionati")
                End If
            End If


            ' One no-block object is shared by every movement-block argument below, so the new
            ' supplier starts with no movement blocked.
            Dim objBlocco As New FunzioniElementi.BloccoMovimento(TelnoVan.TelnoVan.TipoBloccoMov.NoBlocco, TelnoVan.TelnoVan.OrigineBlocco.Nessuna)
            ' The financial parameters link the supplier to the payment code and to the discount
            ' chain code. Both are empty strings when the source row had no payment code or no
            ' positive discount.
            If objFunzioniElementi.InserisciParametroFinanziario(DBData, DBDataTran, "FORNITORE", CodiceFornitore, (CodModPag & "").Trim,
                                                                 FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "", "", -1, "", "", "", Cod_ScontoFin, "", "", "",
                                                                 Decimal.Zero, False, Decimal.Zero, False, Decimal.Zero, False, "", "", "", False,
                                                                 objBlocco, objBlocco, objBlocco, objBlocco, objBlocco, objBlocco, objBlocco,
                                                                 objBlocco, objBlocco, objBlocco, objBlocco, objBlocco, objBlocco, objBlocco,
                                                                 Decimal.Zero, Decimal.Zero, "", "", "", "", FunzioniElementi.FattCentralizzata.NonCentralizzata, "", Decimal.Zero, "", 0,
                                                                 FunzioniElementi.TipoLiquidazioniProvv.Fatturato, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "",
                                                                 False, False, FunzioniElementi.PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "",
                                                                 FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "",
                                                                 False, False, Decimal.Zero, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False,
                                                                 FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "",
                                                                 TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nessuno, "", False, "", "", "", "", "", "",
                                                                 FunzioniAnagrafiche.Priorita.NonImpostata, "", False) <= 0 Then
                ' A result of zero or less from the financial-parameter insert counts as failure.
                Throw New Exception("er_InserisciParametroFinanziario")
            End If


            Return True
        Catch Excp As Exception

            ' Here the error is logged and False returned. The core overload then throws its own
            ' exception, so both messages end up in the log.
            Utility.LogRecord(Excp, CodiceTask)
            Console.WriteLine(Excp.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try



    End Function


End Class
