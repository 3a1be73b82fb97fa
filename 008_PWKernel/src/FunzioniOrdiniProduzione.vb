' Loads production orders from the dt_ordprz table over ODBC and maps each row into an
' OrdineProduzione. Orders can be looked up by key, by order number, or by job code plus component
' key, and each lookup comes in three overloads: one opens and closes its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes an optional transaction
' that is attached to every command. All queries share the same row-mapping method, and notes are
' read through RecuperaNoteRigaOrdine only when the caller asks for them. Every method except the
' constructor catches exceptions, logs them with the current user and returns Nothing.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Supplies the company code, connection string, user name and company parameters that every
    ''' query and log call reads.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Used for error logging and for ValidateString, which is applied to string values before they
    ''' are quoted into SQL text.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Both fields are set here and are read by every other method, so the object is usable only
    ''' through this constructor.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
    End Sub

    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must already have had
    ''' MoveNext return True. Only the five planning and actual dates and DATACREAZIONE are checked
    ''' for DBNull. Any failure while reading or converting a column is logged and gives Nothing
    ''' rather than a partly filled order.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdineProduzione(ByVal RigheDati As IEnumerator(Of DataRow), ByVal ArrayNote As ArrayList) As OrdineProduzione
        Try
            Dim Risultato As New OrdineProduzione
            Risultato.Chiave = RigheDati.Current("CHIAVE")
            Risultato.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            Risultato.DataOrdine = RigheDati.Current("DATAORDINE")
            Risultato.TipoOrdine = RigheDati.Current("TIPOORDINE")
            Risultato.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Risultato.Magazzino = RigheDati.Current("MAGAZZINO")
            Risultato.UnitaMisura = RigheDati.Current("UM")
            Risultato.Quantita = RigheDati.Current("QUANTITA")
            Risultato.QuantitaProgrammata = RigheDati.Current("QUANTITAPROGRAMMATA")
            Risultato.QuantitaProdotta = RigheDati.Current("QUANTITAPRODOTTA")
            Risultato.QuantitaScarti = RigheDati.Current("QUANTITASCARTI")
            Risultato.QuantitaRecuperata = RigheDati.Current("QUANTITARECUPERATA")
            Risultato.QuantitaNonRecuperata = RigheDati.Current("QUANTITANONRECUPERATA")
            Risultato.QuantitaVersata = RigheDati.Current("QUANTITAVERSATA")
            Risultato.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            Risultato.Reparto = RigheDati.Current("REPARTO")
            Risultato.NumComponentiDistinta = RigheDati.Current("NUMCOMPONENTIDISTINTA")
            Risultato.NumeroFasiProd = RigheDati.Current("NUMEROFASIPROD")
            Risultato.Anno = RigheDati.Current("ANNO")
            Risultato.Settimana = RigheDati.Current("SETTIMANA")
            Risultato.Priorita = RigheDati.Current("PRIORITA")
            ' Appending "" turns a DBNull status into "", and the value is then trimmed and
            ' upper-cased, so " r" maps to Rilasciato. Blank and unknown codes both become
            ' NonIniziato.
            Select Case CType(RigheDati.Current("STATOORDINE") & "", String).ToString.Trim.ToUpper
                Case "C" : Risultato.StatoOrdine = StatoOrdineProduzione.Confermato
                Case "R" : Risultato.StatoOrdine = StatoOrdineProduzione.Rilasciato
                Case "I" : Risultato.StatoOrdine = StatoOrdineProduzione.Incorso
                Case "P" : Risultato.StatoOrdine = StatoOrdineProduzione.Pausa
                Case "V" : Risultato.StatoOrdine = StatoOrdineProduzione.InProduzione
                Case "W" : Risultato.StatoOrdine = StatoOrdineProduzione.InFasePrincipale
                Case "F" : Risultato.StatoOrdine = StatoOrdineProduzione.FinitoConfermato
                Case "" : Risultato.StatoOrdine = StatoOrdineProduzione.NonIniziato
                Case Else
                    Risultato.StatoOrdine = StatoOrdineProduzione.NonIniziato
            End Select
            ' When a date column is null, the property keeps whatever default OrdineProduzione
            ' gives it.
            If Not RigheDati.Current("DATACONSEGNARICHIESTA") Is System.DBNull.Value Then Risultato.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            If Not RigheDati.Current("DATAINIZIOPRODPREVISTA") Is System.DBNull.Value Then Risultato.DataInizioProdPrevista = RigheDati.Current("DATAINIZIOPRODPREVISTA")
            If Not RigheDati.Current("DATAFINEPRODPREVISTA") Is System.DBNull.Value Then Risultato.DataFineProdPrevista = RigheDati.Current("DATAFINEPRODPREVISTA")
            If Not RigheDati.Current("DATAINIZIOPRODEFFETTIVA") Is System.DBNull.Value Then Risultato.DataInizioProdEffettiva = RigheDati.Current("DATAINIZIOPRODEFFETTIVA")
            If Not RigheDati.Current("DATAFINEPRODEFFETTIVA") Is System.DBNull.Value Then Risultato.DataFineProdEffettiva = RigheDati.Current("DATAFINEPRODEFFETTIVA")
            Risultato.TempoTotalePrevisto = RigheDati.Current("TEMPOTOTALEPREVISTO")
            Risultato.TotaleOre = RigheDati.Current("TOTALEORE")
            Risultato.TotOrePausaOr = RigheDati.Current("TOTOREPAUSAOR")
            Risultato.TotOrePausaSt = RigheDati.Current("TOTOREPAUSAST")
            Risultato.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            ' The default is False, and a null or blank column keeps it. Any other text must parse
            ' as a Boolean; text such as "1" makes Boolean.Parse throw, so the whole mapping
            ' returns Nothing.
            Risultato.SaldaRigaOrdine = False
            If (CType(RigheDati.Current("SALDARIGAORDINE") & "", String).Trim <> "") Then
                Risultato.SaldaRigaOrdine = Boolean.Parse(RigheDati.Current("SALDARIGAORDINE"))
            End If
            ' ArrayList.Clone makes a shallow copy, so adding or removing notes in the caller's
            ' list later does not change this order's list. When no list is passed, ListaNote is
            ' left untouched.
            If Not ArrayNote Is Nothing Then Risultato.ListaNote = ArrayNote.Clone
            Risultato.UserCreazione = RigheDati.Current("USERCREAZIONE")
            If Not RigheDati.Current("DATACREAZIONE") Is System.DBNull.Value Then
                Risultato.DataCreazione = RigheDati.Current("DATACREAZIONE")
            End If

            ' Stampato and DescProd are assigned without a DBNull check.
            Risultato.Stampato = (RigheDati.Current("STAMPATO"))
            Risultato.DescProd = RigheDati.Current("DESCPROD")

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection only for this lookup. The Finally block closes it on any path where it is
    ''' still open, including when Open or the inner call throws.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzione(ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As OrdineProduzione
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Calls the connection overload, whose UtenteFiltro defaults to Irrilevante, so no
            ' check on the creating user is made here.
            Dim Risultato As OrdineProduzione = RecuperaRigaOrdineProduzione(DBData, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' With UtenteCorrente, an order created by another user gives Nothing. If the inner lookup
    ''' returned Nothing, reading UserCreazione throws, and the exception is logged and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal UtenteFiltro As UtenteFiltroOrdineProduzione = UtenteFiltroOrdineProduzione.Irrilevante) As OrdineProduzione
        Try
            Dim Ordine As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            If UtenteFiltro = UtenteFiltroOrdineProduzione.UtenteCorrente AndAlso (Ordine.UserCreazione & "") <> Login.Utente Then Return Nothing
            Return Ordine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Chiave is an Integer, so it is concatenated into the SQL without quoting. A command on a
    ''' connection with a pending local transaction must be enlisted in that transaction, hence the
    ''' two constructors.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As OrdineProduzione
        Try
            Dim Risultato As New OrdineProduzione
            Dim Sql As String = "SELECT * FROM dt_ordprz WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            Dim DBCommand As OdbcCommand
            If Not DBdataTran Is Nothing Then DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran) Else DBCommand = New OdbcCommand(Sql, DBdata)
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            ' When no row matches, the loop never runs and the method returns the empty New
            ' OrdineProduzione, not Nothing. If several rows match, the last one wins.
            Dim RigheDati As IEnumerator(Of DataRow) = MyDT.Rows.GetEnumerator
            Do While RigheDati.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ' Notes are read on the same connection and transaction, once for each row,
                    ' keyed by the row's CHIAVE.
                    ArrayNote = Me.RecuperaNoteRigaOrdine(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Risultato = RiempiStrutturaRigaOrdineProduzione(RigheDati, ArrayNote)
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Has the same connection handling as the key lookup: it opens its own connection and always
    ''' closes it.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzioneDaNumeroOrdine(ByVal NumeroOrdine As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As OrdineProduzione = Me.RecuperaRigaOrdineProduzioneDaNumeroOrdine(DBData, NumeroOrdine, RecuperaNote, ModalitaRecuperaNote)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other overloads, the note mode defaults to TextBox here instead of Html.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzioneDaNumeroOrdine(ByRef DBdata As OdbcConnection, ByVal NumeroOrdine As String, ByVal RecuperaNote As Boolean, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As OrdineProduzione
        Try
            Return RecuperaRigaOrdineProduzioneDaNumeroOrdine(DBdata, Nothing, NumeroOrdine, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty order when nothing matches and Nothing on error, as the key lookup does.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzioneDaNumeroOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroOrdine As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        Try
            Dim Risultato As New OrdineProduzione
            ' The company filter also accepts rows with a null or empty DITTA, and only rows whose
            ' STATO is null or empty are considered.
            Dim Sql As String = "SELECT * FROM dt_ordprz WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The order number is trimmed and passed through ValidateString with eqSmall before it
            ' is quoted into the SQL.
            Sql = Sql & " AND NUMEROORDINE = '" & Me.Utility.ValidateString((NumeroOrdine & "").Trim, TelnoVan.TelnoVan.MatchType.eqSmall) & "'"
            Dim DBCommand As OdbcCommand
            If Not DBdataTran Is Nothing Then DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran) Else DBCommand = New OdbcCommand(Sql, DBdata)
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim RigheDati As IEnumerator(Of DataRow) = MyDT.Rows.GetEnumerator
            ' A number can match both a company row and a row with a blank DITTA. The SELECT has
            ' no ORDER BY, so which row ends up last, and is returned, is not fixed.
            Do While RigheDati.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ArrayNote = Me.RecuperaNoteRigaOrdine(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Risultato = RiempiStrutturaRigaOrdineProduzione(RigheDati, ArrayNote)
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection and passes no transaction.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzioneDaChiaveComponente(ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As OrdineProduzione = Me.RecuperaRigaOrdineProduzioneDaChiaveComponente(DBData, Nothing, CodiceCommessa, ChiaveComponente, RecuperaNote, ModalitaRecuperaNote)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the commands run outside any transaction.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzioneDaChiaveComponente(ByRef DBdata As OdbcConnection, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        Try
            Return RecuperaRigaOrdineProduzioneDaChiaveComponente(DBdata, Nothing, CodiceCommessa, ChiaveComponente, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' With a positive component key, the order key is found through the requests linked to that
    ''' job detail row. Otherwise the order is found by job code and the job's main product code.
    ''' </summary>
    Public Function RecuperaRigaOrdineProduzioneDaChiaveComponente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As OrdineProduzione
        Try
            Dim Risultato As New OrdineProduzione
            ' Zero means no linked production order has been found yet.
            Dim ChiaveOrdine As Integer = 0
            If ChiaveComponente > 0 Then
                Dim GestoreRichieste As New FunzioniRichieste(Me.Login)
                ' Reads the requests for this job and component without their notes.
                Dim ArrayRichieste As ArrayList = GestoreRichieste.RecuperaRichiesteDaChiaveDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa, ChiaveComponente, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                For Each RichiestaAttuale As FunzioniRichieste.Richiesta In ArrayRichieste
                    ' For each request, its links to order rows are read. The first link that is a
                    ' production order with a non-zero key is kept, and both loops stop there.
                    Dim ArrayRichiestaRigaOrdineLegame As ArrayList = GestoreRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBdata, DBdataTran, RichiestaAttuale.Chiave)
                    For Each RichiestaRigaOrdineLegameAttuale As FunzioniRichieste.RichiestaRigaOrdineLegame In ArrayRichiestaRigaOrdineLegame
                        If RichiestaRigaOrdineLegameAttuale.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ordineproduzione AndAlso RichiestaRigaOrdineLegameAttuale.ChiaveOrdine <> 0 Then
                            ChiaveOrdine = RichiestaRigaOrdineLegameAttuale.ChiaveOrdine
                            Exit For
                        End If
                    Next
                    If ChiaveOrdine > 0 Then Exit For
                Next
                ' If no linked order is found, the method returns an empty order without querying
                ' dt_ordprz.
                If ChiaveOrdine <= 0 Then Return Risultato
            End If
            ' The main product is read only without a component key, because the order key found
            ' above already selects the order.
            Dim ClsCommessa As New FunzioniCommessa(Me.Login)
            Dim CodiceProdPrincipale As String = ""
            ' The branch runs only when COMMESSE_CYVINOR exists, is not blank and parses as True.
            ' Text other than True or False makes Boolean.Parse throw, so the method logs and
            ' returns Nothing.
            If ChiaveComponente <= 0 AndAlso Me.Login.ParametriAziendali.ContainsKey("COMMESSE_CYVINOR") AndAlso (Me.Login.ParametriAziendali("COMMESSE_CYVINOR") & "").Trim <> "" AndAlso Boolean.Parse(Me.Login.ParametriAziendali("COMMESSE_CYVINOR")) Then
                ' The job codes ARCHIVIO and VARIE skip the job rows. Their product code is "LP"
                ' followed by the job code, so VARIE gives "LPVARIE".
                If (CodiceCommessa <> "ARCHIVIO" AndAlso CodiceCommessa <> "VARIE") Then
                    Dim ArrayRighe As ArrayList = ClsCommessa.RecuperaRigheCommessa(DBdata, DBdataTran, CodiceCommessa, False)
                    ' If the job has no rows, this exception is caught below and the method
                    ' returns Nothing.
                    If ArrayRighe Is Nothing OrElse ArrayRighe.Count = 0 Then Throw New System.Exception("er_RecuperaRigheCommessa_" & CodiceCommessa)
                    ' The first job row's product is taken as the job's main product.
                    CodiceProdPrincipale = (ArrayRighe.Item(0).CodiceProdotto & "").Trim
                Else
                    CodiceProdPrincipale = "LP" & CodiceCommessa
                End If
            ElseIf ChiaveComponente <= 0 Then
                Dim ArrayRighe As ArrayList = ClsCommessa.RecuperaRigheCommessa(DBdata, DBdataTran, CodiceCommessa, False)
                If ArrayRighe Is Nothing OrElse ArrayRighe.Count = 0 Then Throw New System.Exception("er_RecuperaRigheCommessa_" & CodiceCommessa)
                CodiceProdPrincipale = (ArrayRighe.Item(0).CodiceProdotto & "").Trim
            End If
            ' Both routes filter on the company and on the job code.
            Dim Sql As String = "SELECT * FROM dt_ordprz WHERE DITTA='" & Login.Azienda & "'"
            Sql = Sql & " AND CODICECOMMESSA='" & Me.Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.eqSmall) & "'"
            ' When a component key is given, CodiceProdPrincipale is still "" and the order key
            ' found above is used instead. Otherwise the query matches the main product code.
            If ChiaveComponente > 0 Then Sql = Sql & " AND CHIAVE=" & ChiaveOrdine Else Sql = Sql & " AND CODICEPRODOTTO='" & Me.Utility.ValidateString(CodiceProdPrincipale, TelnoVan.TelnoVan.MatchType.eqSmall) & "'"
            Dim DBCommand As OdbcCommand
            If Not DBdataTran Is Nothing Then DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran) Else DBCommand = New OdbcCommand(Sql, DBdata)
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim RigheDati As IEnumerator(Of DataRow) = MyDT.Rows.GetEnumerator
            ' If several orders exist for the same job and product, only the last row read is
            ' returned.
            Do While RigheDati.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote = True Then
                    ArrayNote = Me.RecuperaNoteRigaOrdine(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), ModalitaRecuperaNote)
                End If
                Risultato = RiempiStrutturaRigaOrdineProduzione(RigheDati, ArrayNote)
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
