' Handles recalling effects from the due-date schedule, offsetting a credit note against another
' due date, creating a RiBa batch header, and deleting due-date rows. Credit-note offsetting and
' the two deletions each come as a pair: one overload opens its own ODBC connection and
' transaction, calls the overload that takes an existing connection and transaction, and commits
' only when that call returns True, otherwise rolling back. The inner overloads report failure by
' throwing a coded message, which their catch logs through Utility.LogRecord and turns into False
' (or 0), so callers must test the return value. Deletion gathers the affected invoices and
' batches before the DELETE so it can realign them afterwards.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Web
Imports System.Globalization
Imports System.Math
Imports PWKernel.FunzioniContabilita

Partial Public Class FunzioniScadenziari

#Region " Gestione Richiami"

    ''' <summary>
    ''' Recalls every due date that PrelevaListaScadenzeDaEffetto returns for the effect key,
    ''' passing each to the Scadenza overload inside the caller's transaction. A Nothing list counts
    ''' as a failure, but an empty list returns True with nothing written. The first failing item
    ''' stops the loop, and rows already written stay in the caller's transaction, so the caller
    ''' decides whether to roll back.
    ''' </summary>
    Public Function RichiamaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                    ByVal ChiaveEffetto As String, ByVal DataReg As Integer, ByVal DataDoc As Integer) As Boolean
        Try
            'Prelevo le scadenze da richiamare per l'effetto in oggetto!
            Dim ListaScadenze As ArrayList = PrelevaListaScadenzeDaEffetto(DBdata, DBdataTran, ChiaveEffetto)
            If ListaScadenze Is Nothing Then Throw New Exception("er_PrelevaListaScadenzeDaEffetto_" & ChiaveEffetto)
            For Each Scad As Scadenza In ListaScadenze
                If RichiamaEffetto(DBdata, DBdataTran, Scad, DataReg, DataDoc) = False Then Throw New Exception("er_RichiamaEffetto_" & Scad.Chiave)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serve)) per richiamare gli effetti dello scadenziario devo avere un Chiave distinta (quella con status BankRiba)
    ''' Dopo aver effettuato il richiamo nelle scadenze inserisco la chiave della scadenza precedente
    ''' </summary>
    Public Function RichiamaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                    ByVal ObjScad As Scadenza, ByVal DataReg As Integer, ByVal DataDoc As Integer) As Boolean

        ' A second connection, outside the caller's transaction, is used for the configuration and
        ' exchange-rate lookups and is passed to the registration routine. The schedule rows
        ' themselves are written through DBdata and DBdataTran. The Finally block closes this
        ' connection on every path.
        Dim DBCon As OdbcConnection = New OdbcConnection
        Try
            DBCon.ConnectionString = Login.DBAziendaString
            DBCon.Open()
            Dim FunzioniContabilita As New FunzioniContabilita(Login)
            Dim FunzioniPegaso As New FunzioniPegasoWeb(Login)
            Dim ParamList As Generic.Dictionary(Of String, String)
            Dim CausaleRichiamo As String = ""
            ' ParamList later drives two choices: the accounting software (MODCONTABILITA) and
            ' whether a registration is written (AZIONEPAGA).
            ParamList = Utility.GetParameters("GestioneScadenziari", "", True)
            CausaleRichiamo = FunzioniPegaso.RecuperaValoreDefConfConta(DBCon, "CAUSRICHEFFRIBA")
            ' Concatenating with "" turns Nothing into an empty string, so a missing or blank
            ' CAUSRICHEFFRIBA value falls back to the causal "GE".
            If (CausaleRichiamo & "").Trim = "" Then CausaleRichiamo = "GE"
            ' Only due dates with TipoPagamento "R" are recalled. Any other type skips the whole
            ' block, and the method still returns True without writing anything.
            If ObjScad.TipoPagamento = "R" Then
                Dim CausaDescrizione = "Richiamo effetto distinta " & ObjScad.ChiaveDistinta

                Dim CambioValuta As Decimal = 0

                ' The currencies are compared after trimming. When they match, the rate is 1.
                ' Otherwise Utility.CambioValuta fills CambioValuta by reference for DataDoc, and
                ' the rate stays 0 unless that lookup sets it.
                If (ObjScad.Valuta & "").Trim <> (Login.ValutaAzienda & "").Trim Then
                    Utility.CambioValuta(DBCon, Login.ValutaAzienda, (ObjScad.Valuta & "").Trim, DataDoc, 1, CambioValuta)
                Else
                    CambioValuta = 1
                End If

                ' The recall row is a new schedule row that copies the original's payment type,
                ' currency, amount, dates, holder, invoice, banks and causals. Key 0 is passed in
                ' and the function returns the key actually assigned. The original's DataScadenza
                ' is passed again as the last argument.
                Dim NewChiave As Integer = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, 0, _
                                                                        ObjScad.TipoPagamento, _
                                                                        ObjScad.Valuta, _
                                                                        ObjScad.Importo, _
                                                                        ObjScad.DataScadenza, _
                                                                        ObjScad.TipoRata, _
                                                                        ObjScad.Intestatario, _
                                                                        ObjScad.NumeroFattura, _
                                                                        ObjScad.DataFattura, _
                                                                        ObjScad.Ordine, _
                                                                        ObjScad.Causale, _
                                                                        ObjScad.Segno, _
                                                                        ObjScad.Nota, _
                                                                        ObjScad.BancaAppoggio, _
                                                                        ObjScad.BancaCliente, _
                                                                        ObjScad.CausaleContabile, _
                                                                        ObjScad.TipoScadenziario, _
                                                                        ObjScad.Cambio, _
                                                                        False, _
                                                                        0, _
                                                                        0, _
                                                                        ObjScad.DataScadenza _
                                                                        )

                ' A key of zero or below is how the insert reports failure, so the recall is
                ' aborted before anything gets linked to it.
                If NewChiave <= 0 Then Throw New Exception("er_InserisciRigaScadenziario_Dati_" & ObjScad.Chiave)

                'Aggiorno la chiave della vecchia Scadenza nella nuova per il richiamo
                If LegaScadenzaARichiamo(DBdata, DBdataTran, NewChiave, ObjScad.Chiave, "effetto") = False Then Throw New Exception("er_LegaScadenzaARichiamo_" & ObjScad.Chiave)


                'Aggiorno la tabella delle scadenze distinte aggiornandogi i totali
                If ObjScad.ChiaveDistinta > 0 Then
                    ' Runs only when the original belonged to a batch. It comes after the insert
                    ' and the link, so the recomputed header totals can see the new recall row.
                    If AggiornaTestataDistinta(DBdata, DBdataTran, ObjScad.ChiaveDistinta) = False Then Throw New Exception("er_AggiornaTestataDistinta_" & ObjScad.ChiaveDistinta)
                End If

                'Ricavo l'azione e il software contabile
                Dim CodSoftware As FunzioniContabilita.SoftwareContabilita = SoftwareContabilita.PegasoWeb
                Dim Azione As String = "0"
                ' A missing MODCONTABILITA key, or text that matches no Case, leaves CodSoftware
                ' at the default assigned just above.
                If ParamList.ContainsKey("MODCONTABILITA") Then
                    Select Case (ParamList("MODCONTABILITA") & "").Trim
                        Case "GALDANEX_IBMACG"
                            CodSoftware = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                        Case "GALDANEX_WINLINE"
                            CodSoftware = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                        Case "GARROREL_WINLINE"
                            CodSoftware = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                        Case "MELLALIA_TEAMSYS"
                            CodSoftware = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                        Case "EVTEBEX_LEMCO"
                            CodSoftware = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                        Case "LORRENIX_JGALILEO"
                            CodSoftware = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                        Case "PEGASOWEB"
                            CodSoftware = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    End Select
                End If
                If ParamList.ContainsKey("AZIONEPAGA") Then
                    If (ParamList("AZIONEPAGA") & "").Trim <> "" Then
                        ' The trimmed text is compared with numbers, so VB converts it to a number
                        ' first: " 4" and "4" both match. Non-numeric text raises an exception,
                        ' which the catch turns into False. Only the values 4, 5, 8 and 9 lead to
                        ' an accounting registration.
                        If ((ParamList("AZIONEPAGA") & "").Trim = 4 OrElse (ParamList("AZIONEPAGA") & "").Trim = 5) OrElse ((ParamList("AZIONEPAGA") & "").Trim = 8 OrElse (ParamList("AZIONEPAGA") & "").Trim = 9) Then
                            ' The registration is written only for the default software value.
                            ' Every other software choice skips it and still returns True.
                            If CodSoftware = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then

                                Dim KRegCont As Integer = FunzioniContabilita.PegasoWeb_InserisciRegRichiamoEffettiRiba(DBdata, DBdataTran, DBCon, ObjScad, CambioValuta, CausaleRichiamo, DataReg, DataDoc)
                                If KRegCont <= 0 Then Throw New Exception("er_PegasoWeb_InserisciRegRichiamoEffettiRiba_" & ObjScad.Chiave)
                                If LegaScadenzaAKRegContabile(DBdata, DBdataTran, NewChiave, KRegCont) = False Then Throw New Exception("er_LegaScadenzaAKRegContabile_" & NewChiave & "_" & KRegCont)

                            End If
                        End If
                    End If
                End If
            End If

            DBCon.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If Not DBCon.State = ConnectionState.Closed Then DBCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Procedura per lo storno di una nota di credito (Richiamo nota di credito e diminuzione della scadenza in cui verrà utilizzata)
    ''' </summary>
    ''' <param name="ScadenzaNota">Scadenza della nota di credito che concorre</param>
    ''' <param name="ScadenzaDaUtilizzare">Scadenza da ridurre</param>
    Public Function StornaScadenzaNotaCredito(ByVal ScadenzaNota As String, ByVal ScadenzaDaUtilizzare As String) As Boolean

        ' Owns the connection and the transaction. The inner overload's writes are committed only
        ' when it returns True; any thrown error rolls back all of them.
        Dim DBCon As OdbcConnection = New OdbcConnection
        Dim DBT As OdbcTransaction = Nothing
        Try
            DBCon.ConnectionString = Login.DBAziendaString
            DBCon.Open()
            DBT = DBCon.BeginTransaction()

            If StornaScadenzaNotaCredito(DBCon, DBT, ScadenzaNota, ScadenzaDaUtilizzare) = False Then Throw New Exception("er_StornaScadenzaNotaCredito")

            DBT.Commit()
            DBCon.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBT IsNot Nothing Then DBT.Rollback()
            Return False
        Finally
            If Not DBCon.State = ConnectionState.Closed Then DBCon.Close()
        End Try

    End Function
    ''' <summary>
    ''' Offsets a credit note against another due date, using the smaller of their two open
    ''' residuals. Example: note Importo -100 with no payments gives a residual of -(-100) - 0 =
    ''' 100; a due date of 300 with 250 paid gives 50. The offset is 50: the due date ends fully
    ''' paid 'P' (50 - 50 = 0) and the note becomes 'Z' (100 - 50 ≠ 0). Both invoices are then
    ''' refreshed.
    ''' </summary>
    Public Function StornaScadenzaNotaCredito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                             ByVal ScadenzaNota As String, ByVal ScadenzaDaUtilizzare As String) As Boolean
        Try
            Dim SQLQuery As String = ""
            Dim Comando As OdbcCommand = Nothing

            ' The payment key is the table's MAX(CHIAVE) + 1, read inside the same transaction. An
            ' empty table yields DBNull, which becomes "" after concatenation, leaving the counter
            ' at 1. The due date's payment uses this counter and the note's payment uses counter +
            ' 1.
            Dim NuovoCounter As Integer = 1
            SQLQuery = "SELECT MAX(CHIAVE) FROM dt_scad_pag"
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Dim ChiaveTemp As String = Comando.ExecuteScalar & ""
            If ChiaveTemp <> "" Then
                NuovoCounter = Int32.Parse(ChiaveTemp) + 1
            End If


            Dim ScadObjNota As Scadenza = PrelevaScadenza(DBdata, DBdataTran, ScadenzaNota)

            'Descrivo lo storno della "Nota" (Importo da stornare)
            SQLQuery = "SELECT SUM(VALOREPAGATO) FROM  dt_scad_pag WHERE CHIAVESCADENZA=?"
            Dim ImportoPagatoDellaNota As Decimal = 0

            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVESCADENZA", CInt(ScadenzaNota))
            Dim Risultato = Comando.ExecuteScalar
            ' DBNull means the note has no payments yet, so the paid sum stays 0.
            If Risultato IsNot System.DBNull.Value Then ImportoPagatoDellaNota = Risultato

            'Calcolo il Residuo
            ImportoPagatoDellaNota = -ScadObjNota.Importo - ImportoPagatoDellaNota


            'Descrivo lo storno del "Residuo" della Scadenza a cui è collegata 
            Dim ObjScadDaUtilizzare As Scadenza = PrelevaScadenza(DBdata, DBdataTran, ScadenzaDaUtilizzare)
            SQLQuery = "SELECT SUM(VALOREPAGATO) FROM  dt_scad_pag WHERE CHIAVESCADENZA=?"
            Dim ImportoPagatoDellaScadenzaDaUsare As Decimal = 0
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVESCADENZA", CInt(ScadenzaDaUtilizzare))
            Risultato = Comando.ExecuteScalar
            If Risultato IsNot System.DBNull.Value Then ImportoPagatoDellaScadenzaDaUsare = Risultato
            ' The due date's open residual is its amount minus the sum of its payments. The note's
            ' residual above uses the negated amount instead, so both come out as positive figures
            ' to compare.
            ImportoPagatoDellaScadenzaDaUsare = ObjScadDaUtilizzare.Importo - ImportoPagatoDellaScadenzaDaUsare

            Dim ImportoDaStornare As Decimal = 0
            ' When the two residuals are equal, the Else branch is taken; both hold the same
            ' value, so the result is unchanged.
            If ImportoPagatoDellaNota < ImportoPagatoDellaScadenzaDaUsare Then
                ImportoDaStornare = ImportoPagatoDellaNota
            Else
                ImportoDaStornare = ImportoPagatoDellaScadenzaDaUsare
            End If


            'Procedo allo storno della Nota di credito
            If InserisciPagamento(DBdata, DBdataTran, ScadenzaNota, ImportoDaStornare, DateTime.Now.ToString("yyyyMMdd"), NuovoCounter + 1, 0) <= 0 Then Throw New Exception("er_InserisciPagamento")
            ' Both payments are stamped with today's date as yyyyMMdd. The note's status is then
            ' set, and the audit columns record the current user and program.
            SQLQuery = "UPDATE dt_scad SET "
            SQLQuery += " PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery += " PWUTENTE=?,"
            SQLQuery += " PWPROGRAMMA=?,"
            ' Both sides are rounded to 2 decimals before comparing, so tiny differences don't
            ' stop a full match. When the note is fully used, it is marked 'P' and TOTALEPAGATO is
            ' set to its IMPORTO; otherwise it is marked 'Z'.
            If Round(ImportoPagatoDellaNota, 2) - Round(ImportoDaStornare, 2) = 0 Then
                SQLQuery += " PAGAMENTO='P', TOTALEPAGATO=IMPORTO "
            Else
                SQLQuery += " PAGAMENTO='Z' "
            End If
            SQLQuery += " WHERE CHIAVE = ?"
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("CHIAVE", CInt(ScadenzaNota))
            ' An update touching no row means the note key was not found, which aborts the whole
            ' offset.
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_update")

            If InserisciPagamento(DBdata, DBdataTran, ScadenzaDaUtilizzare, ImportoDaStornare, DateTime.Now.ToString("yyyyMMdd"), NuovoCounter, 0) <= 0 Then Throw New Exception("er_InserisciPagamento")
            SQLQuery = "UPDATE dt_scad SET "
            SQLQuery += " PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery += " PWUTENTE=?,"
            SQLQuery += " PWPROGRAMMA=?,"
            ' Same status rule for the due date, but TOTALEPAGATO is left as it is here.
            If Round(ImportoPagatoDellaScadenzaDaUsare, 2) - Round(ImportoDaStornare, 2) = 0 Then
                SQLQuery += " PAGAMENTO='P' "
            Else
                SQLQuery += " PAGAMENTO='Z' "
            End If
            SQLQuery += " WHERE CHIAVE = ?"
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("CHIAVE", CInt(ScadenzaDaUtilizzare))
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_update")


            'Aggiorno lo stato del documento sulla prima nota (Nota)
            SQLQuery = "SELECT CHIAVEFATTURA,TIPOSCADENZIARIO FROM  dt_scad WHERE CHIAVE IN (?)"
            ' Each row with a positive CHIAVEFATTURA has that invoice's payment state recalculated
            ' through AggiornaPagamentoFattura, called with True and the row's own schedule type.
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVE", CInt(ScadenzaNota))
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim Riga As IEnumerator = Tabella.Rows.GetEnumerator
            Dim FunzionElementi As New FunzioniElementi(Login)
            While Riga.MoveNext
                If Riga.Current("CHIAVEFATTURA") > 0 Then
                    If Not AggiornaPagamentoFattura(DBdata, DBdataTran, Riga.Current("CHIAVEFATTURA"), True, Riga.Current("TIPOSCADENZIARIO")) Then Throw New Exception("er_AggiornaPagamentoFattura")
                End If
            End While

            'Aggiorno lo stato del documento sulla prima nota (Scadenza da cui viene staccato il soldo)
            SQLQuery = "SELECT CHIAVEFATTURA,TIPOSCADENZIARIO FROM  dt_scad WHERE CHIAVE IN (?)"
            ' Repeats the invoice refresh for the due date the amount was taken from. Its invoice
            ' may differ from the note's.
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("CHIAVE", CInt(ScadenzaDaUtilizzare))
            Adattatore = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            Adattatore.Fill(Tabella)
            Riga = Tabella.Rows.GetEnumerator
            FunzionElementi = New FunzioniElementi(Login)
            While Riga.MoveNext
                If Riga.Current("CHIAVEFATTURA") > 0 Then
                    If Not AggiornaPagamentoFattura(DBdata, DBdataTran, Riga.Current("CHIAVEFATTURA"), True, Riga.Current("TIPOSCADENZIARIO")) Then Throw New Exception("er_AggiornaPagamentoFattura")
                End If
            End While

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "convalida distinta"
    ''' <summary>
    ''' Inserisce la testata di una nuova distinta RiBa e ne restituisce la chiave
    ''' </summary>
    Private Function InserisciDistintaRiba_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                ByVal Data As Integer, ByVal Documento As Integer, _
                                                ByVal PosizioneBancaria As String, ByVal AnticipoRiba As Boolean) As Integer

        ' Creates a batch header and returns its key, or 0 on any failure. The key is MAX(CHIAVE)
        ' + 1 within the transaction, and every total starts at 0. Data must be in yyyyMMdd form:
        ' ParseExact reformats it as dd-MM-yyyy for the description, and any other form throws, so
        ' the function returns 0.
        Try
            Dim NuovoCounter As Integer = 1
            Dim SQLQuery As String = "SELECT MAX(CHIAVE) FROM dt_scad_riba"
            Dim Comando As New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Dim ChiaveTemp As String = Comando.ExecuteScalar & ""
            If ChiaveTemp <> "" Then
                NuovoCounter = Int32.Parse(ChiaveTemp) + 1
            End If

            SQLQuery = "INSERT INTO dt_scad_riba (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
            SQLQuery += "CHIAVE,DATA,DESCRIZIONE,CHIAVEDOCUMENTO,CONTOCORRENTE,TOTALE,KREGCONT,ANTICIPORIBA,TOTALEPAGATO,TOTALERESPINTO,TOTALERICHIAMATO) VALUES "
            SQLQuery += "('',?,0,'','',?,?,"
            SQLQuery += CStr(NuovoCounter) & ",'" & Data & "','RIBA del " & DateTime.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd-MM-yyyy") & "'," & Documento & ",?,0,0,"
            ' The advance flag is stored as the integer that Utility.Convert_BooleanToInt produces
            ' from AnticipoRiba.
            SQLQuery += Utility.Convert_BooleanToInt(AnticipoRiba) & ",0,0,0" & ")"
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("CONTOCORRENTE", PosizioneBancaria & "")
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciDistintaRiba_Dati")

            Return NuovoCounter
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Owns the connection and transaction for the deletion, committing only when the inner
    ''' overload returns True.
    ''' </summary>
    Public Function EliminaScadenze(ByVal ElencoScadenze As String, ByVal TipoScadenziario As TipoScadenziario, ByVal AggiornaDistinta As Boolean) As Boolean
        Dim DBCon As OdbcConnection = New OdbcConnection
        Dim DBT As OdbcTransaction = Nothing
        Try
            DBCon.ConnectionString = Login.DBAziendaString
            DBCon.Open()
            DBT = DBCon.BeginTransaction()

            If EliminaScadenze(DBCon, DBT, ElencoScadenze, TipoScadenziario, AggiornaDistinta) = False Then Throw New Exception("er_PagaScadenze")

            DBT.Commit()
            DBCon.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBT IsNot Nothing Then DBT.Rollback()
            Return False
        Finally
            If Not DBCon.State = ConnectionState.Closed Then DBCon.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes the listed due dates. It then realigns their invoices and, on request, recomputes
    ''' the totals of batches that the deleted recalls refer back to.
    ''' </summary>
    Public Function EliminaScadenze(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                    ByVal ElencoScadenze As String, ByVal TipoScadenziario As TipoScadenziario, _
                                    ByVal AggiornaDistinta As Boolean) As Boolean
        Try
            'Verifico che l'elenco contenga solo chiavi numeriche
            Dim ChiaveVerifica As Long = 0
            ' Every non-blank comma-separated entry must parse as a Long. Otherwise the method
            ' fails before the list is put into any IN clause. Blank entries are allowed through.
            For Each ElementoVerifica As String In (ElencoScadenze & "").Split(","c)
                If ElementoVerifica.Trim <> "" AndAlso Not Long.TryParse(ElementoVerifica.Trim, ChiaveVerifica) Then Throw New Exception("er_ElencoScadenze")
            Next

            'Prelevo e memorizzo le chiavi documenti associati alle scadenze (deve essere fatto prima della chancellazione
            Dim SQLQuery As String = "SELECT DISTINCT CHIAVEFATTURA FROM dt_scad  WHERE CHIAVE IN (" & ElencoScadenze & ")"
            Dim Comando As New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim Riga As IEnumerator = Tabella.Rows.GetEnumerator
            Dim FunzionElementi As New FunzioniElementi(Login)
            Dim ListaFatture As String = ""
            While Riga.MoveNext
                ListaFatture += Riga.Current("CHIAVEFATTURA") & ","
            End While

            ListaFatture = ListaFatture.Substring(0, ListaFatture.Length - 1)

            'Prelevo Chiave della Distinta RiBa per le Scadenze trovate
            Dim ListaDistintaRiba As New ArrayList

            ' Must run before the DELETE, while the rows still exist. For each listed key other
            ' than "0", a row with KScadRichiamata > 0 is a recall, so the recalled original is
            ' loaded and its batch key is added to the list once.
            If AggiornaDistinta = True Then
                Dim ObjScad, ObjScadRichiamata As New Scadenza

                Dim ElencoScade() As String = (ElencoScadenze & "").Trim.Split(",")
                For indice As Integer = 0 To ElencoScade.Length - 1
                    Dim ElementoScadenza As String = ElencoScade(indice)
                    If ElementoScadenza <> "" AndAlso ElementoScadenza <> "0" Then
                        ObjScad = PrelevaScadenza(DBdata, DBdataTran, ElementoScadenza)
                        If ObjScad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ElementoScadenza)
                        If ObjScad.KScadRichiamata > 0 Then
                            ObjScadRichiamata = PrelevaScadenza(DBdata, DBdataTran, ObjScad.KScadRichiamata)
                            If ObjScadRichiamata.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ObjScad.KScadRichiamata)
                            If ObjScadRichiamata.ChiaveDistinta > 0 Then
                                If ListaDistintaRiba.Contains(ObjScadRichiamata.ChiaveDistinta) = False Then
                                    ListaDistintaRiba.Add(ObjScadRichiamata.ChiaveDistinta)
                                End If
                            End If
                        End If
                    End If
                Next
            End If


            ' Deleting no rows is treated as a failure, so the wrapper rolls back.
            SQLQuery = "DELETE FROM dt_scad WHERE CHIAVE IN (" & ElencoScadenze & ")"
            Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_delete")

            Dim MatriceFatture() As String = ListaFatture.Split(",")

            For indice As Integer = 0 To MatriceFatture.Length - 1

                Dim IndiceDocumento As String = MatriceFatture(indice)
                ' Skips blank and "0" invoice keys, which come from due dates with no invoice.
                If IndiceDocumento <> "" And IndiceDocumento <> "0" Then

                    SQLQuery = "UPDATE"
                    ' The schedule type chooses the sales or purchase invoice header table.
                    ' ALLINEAMENTOSCADENZE is set to 'false' before AggiornaPagamentoFattura is
                    ' called with False.
                    Select Case TipoScadenziario
                        Case TipoScadenziario.Cliente
                            SQLQuery += " dt_fatven_head "
                        Case TipoScadenziario.Fornitore
                            SQLQuery += " dt_fatfor_head "
                    End Select
                    SQLQuery += "  SET ALLINEAMENTOSCADENZE='false' WHERE CHIAVE='" & IndiceDocumento & "'"
                    Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                    If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_AggiornaPagamentoFattura")

                    If AggiornaPagamentoFattura(DBdata, DBdataTran, IndiceDocumento, False, TipoScadenziario) = False Then Throw New Exception("er_AggiornaPagamentoFattura")

                End If
            Next

            ' Runs after the DELETE, so the recomputed batch totals no longer include the removed
            ' recalls.
            If AggiornaDistinta = True AndAlso ListaDistintaRiba.Count > 0 Then
                For Each ChiaveDistinta As Integer In ListaDistintaRiba
                    If AggiornaTestataDistinta(DBdata, DBdataTran, ChiaveDistinta) = False Then Throw New Exception("er_AggiornaTestataDistinta_" & ChiaveDistinta)
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Funzione che si occupa di eliminare le scadenze da un documento avanzati eliminazione
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave del documento</param>
    ''' <returns>Esito dell'operazione</returns>
    Public Function EliminaScadenzeDaChiaveFattura(ByVal ChiaveFattura As Integer, ByVal TipoScadenziario As TipoScadenziario) As Boolean

        ' Owns the connection and transaction, committing only when deletion by invoice key
        ' succeeds.
        Dim DBCon As OdbcConnection = New OdbcConnection
        Dim DBT As OdbcTransaction = Nothing
        Try
            DBCon.ConnectionString = Login.DBAziendaString
            DBCon.Open()
            DBT = DBCon.BeginTransaction()

            If EliminaScadenzeDaChiaveFattura(DBCon, DBT, ChiaveFattura, TipoScadenziario) = False Then Throw New Exception("er_EliminaScadenzeDaChiaveFattura")

            DBT.Commit()
            DBCon.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBT IsNot Nothing Then DBT.Rollback()
            Return False
        Finally
            If Not DBCon.State = ConnectionState.Closed Then DBCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Removes every row for the invoice and schedule type except those with PAGAMENTO 'W'. Only a
    ''' negative result from Utility.DeleteRecord counts as failure, so deleting no rows still
    ''' returns True.
    ''' </summary>
    Public Function EliminaScadenzeDaChiaveFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal TipoScadenziario As TipoScadenziario) As Boolean

        Try
            'Elimino tutte le scadenze che sono legate al documento che si vuole cancellare indipendentemente dalla tipologia
            Dim ListaCampi As New System.Collections.Specialized.StringCollection
            ListaCampi.Add("CHIAVEFATTURA=" & ChiaveFattura)
            ListaCampi.Add("TIPOSCADENZIARIO=" & TipoScadenziario)
            ListaCampi.Add("PAGAMENTO<>'W'")
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_scad", ListaCampi, True) < 0 Then Throw New Exception("er_delete")


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
