' Reads, checks and inserts job-order header rows over ODBC. Each public operation has up to three
' overloads. One opens its own connection from Login.DBAziendaString, adding a transaction when it
' writes. Another reuses a caller's connection, and the last takes a connection plus an optional
' transaction and does the real work; the outer overloads only delegate inward. Errors are logged
' through Utility.LogRecord with the current user and reported as Nothing, False, 0 or
' stResult.errore instead of being thrown. Inserting a header also records an archive document
' through FunzioniDocumentale inside the same transaction, so both rows stand or fall together.
Imports System.Data.Odbc

Partial Public Class FunzioniCommessa
    Public Const CODICE_COMMESSA_VARIE As String = "VARIE"
    Public Const CODICE_COMMESSA_ARCHIVIO As String = "ARCHIVIO"

    ''' <summary>
    ''' Built in the constructor from Login and used for logging, SQL string escaping,
    ''' table-existence checks and boolean conversion.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Session data that supplies the connection strings, user, company, program name and language
    ''' used by every method.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin

    ''' <summary>
    ''' Pairs each of three primary quantity types with its inherited counterpart, e.g. InCommessa
    ''' maps to Ereditata; any other type has no entry here.
    ''' </summary>
    Public Shared ReadOnly TIPI_QUANTITA_EREDITABILI As New Dictionary(Of TipoQuantitaInCommessa, TipoQuantitaInCommessa) From {
        {TipoQuantitaInCommessa.InCommessa, TipoQuantitaInCommessa.Ereditata},
        {TipoQuantitaInCommessa.InOrdineAcquisto, TipoQuantitaInCommessa.EreditataAcquisto},
        {TipoQuantitaInCommessa.Prenotata, TipoQuantitaInCommessa.PrenotataEreditata}}

    ''' <summary>
    ''' Column name that holds each of the same three quantity types, e.g. Prenotata is stored in
    ''' QTAPRENOTATA.
    ''' </summary>
    Public Shared ReadOnly TIPI_QUANTITA_CAMPI As New Dictionary(Of TipoQuantitaInCommessa, String) From {
        {TipoQuantitaInCommessa.InCommessa, "QUANTITAINCOMMESSA"},
        {TipoQuantitaInCommessa.InOrdineAcquisto, "QUANTITAINORDINEACQUISTO"},
        {TipoQuantitaInCommessa.Prenotata, "QTAPRENOTATA"}}

    ''' <summary>
    ''' Both fields must be set here before any other method runs, since every method logs through
    ''' Utility and reads Login.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new TestataCommessa, so the caller
    ''' must already have called MoveNext. Values are assigned through implicit conversion, so a
    ''' value that does not convert to the property's type raises an exception, which is logged and
    ''' makes the whole result Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataCommessa(ByVal RigheDati As IEnumerator(Of DataRow), ByVal CostiPuntuali As Boolean) As TestataCommessa
        Try
            Dim Commessa As New TestataCommessa
            Commessa.Codice = RigheDati.Current.Item("CODICE")
            Commessa.Revisione = RigheDati.Current.Item("REVISIONE")
            Commessa.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
            Commessa.TipoElemento = RigheDati.Current.Item("TIPOELEMENTO")
            Commessa.CodiceElemento = RigheDati.Current.Item("CODICEELEMENTO")
            Commessa.TipoCommessa = RigheDati.Current.Item("TIPOCOMMESSA")
            Commessa.TipoProdotto = RigheDati.Current.Item("TIPOPRODOTTO")
            Commessa.RiferimentoOrdineCliente = RigheDati.Current.Item("RIFORDINECLIENTE")
            Commessa.GuadagnoPrevisto = RigheDati.Current.Item("GUADAGNOPREVISTO")
            Commessa.DataConsegna = RigheDati.Current.Item("DATACONSEGNA")
            Commessa.DataApertura = RigheDati.Current.Item("DATAAPERTURA")
            ' Concatenating with "" turns a DBNull into an empty string before trimming, so " c"
            ' becomes "C". DATACHIUSURA is read only for completed orders and forced to 0
            ' otherwise; any other code leaves both properties at their defaults.
            Select Case (RigheDati.Current.Item("AVANZAMENTO") & "").trim.ToUpper
                Case "N"
                    Commessa.Avanzamento = AvanzamentoCommessa.NonIniziata
                    Commessa.DataChiusura = 0
                Case "P"
                    Commessa.Avanzamento = AvanzamentoCommessa.Parziale
                    Commessa.DataChiusura = 0
                Case "C"
                    Commessa.Avanzamento = AvanzamentoCommessa.Completata
                    Commessa.DataChiusura = RigheDati.Current.Item("DATACHIUSURA")
            End Select
            ' These flags are stored as text ('true'/'false', as written by the insert below). An
            ' empty or null value keeps False, while text that Boolean.Parse rejects throws and
            ' turns the result into Nothing.
            Commessa.AllineamentoDistinta = False
            If (RigheDati.Current.Item("ALLINEAMENTODISTINTA") & "").ToString.Trim <> "" Then Commessa.AllineamentoDistinta = Boolean.Parse(RigheDati.Current.Item("ALLINEAMENTODISTINTA"))
            Commessa.AbilitaMontaggio = False
            If (RigheDati.Current.Item("ABILITAMONTAGGIO") & "").ToString.Trim <> "" Then Commessa.AbilitaMontaggio = Boolean.Parse(RigheDati.Current.Item("ABILITAMONTAGGIO"))
            Commessa.DataInizioMontaggioPrevista = RigheDati.Current.Item("INIZIOMONTAGGIOPREV")
            Commessa.DataFineMontaggioPrevista = RigheDati.Current.Item("FINEMONTAGGIOPREV")
            Commessa.AbilitaProgettazione = False
            If (RigheDati.Current.Item("ABILITAPROGETTAZIONE") & "").ToString.Trim <> "" Then Commessa.AbilitaProgettazione = Boolean.Parse(RigheDati.Current.Item("ABILITAPROGETTAZIONE"))
            Commessa.DataInizioProgettazionePrevista = RigheDati.Current.Item("INIZIOPROGETTAZIONEPREV")
            Commessa.DataFineProgettazionePrevista = RigheDati.Current.Item("FINEPROGETTAZIONEPREV")
            ' Unlike the text flags above, this one is stored as a 0/1 number, matching
            ' Convert_BooleanToInt in the insert.
            Commessa.AbilitaStoccaggio = RigheDati.Current.Item("ABILITASTOCCAGGIO") 'Check-box da 0 a 1
            Commessa.ComponentiDaEliminare = False
            If (RigheDati.Current.Item("COMPONENTIDAELIMINARE") & "").ToString.Trim <> "" Then Commessa.ComponentiDaEliminare = Boolean.Parse(RigheDati.Current.Item("COMPONENTIDAELIMINARE"))
            Commessa.RicavoEffettivo = RigheDati.Current.Item("RICAVOEFFETTIVO")
            Commessa.Matricola = RigheDati.Current.Item("MATRICOLA")

            Commessa.CostoAcquisti = RigheDati.Current.Item("COSTOACQUISTI")
            Commessa.CostoContoLavoro = RigheDati.Current.Item("COSTOCONTOLAVORO")
            Commessa.CostoProduzione = RigheDati.Current.Item("COSTOPRODUZIONE")
            Commessa.CostoMateriale = RigheDati.Current.Item("COSTOMATERIALE")
            Commessa.TotaleCostoProprio = RigheDati.Current.Item("TOTALECOSTOPROPRIO")

            Commessa.CostoDerivatoAcquisti = RigheDati.Current.Item("COSTODERIVATOACQUISTI")
            Commessa.CostoDerivatoContoLavoro = RigheDati.Current.Item("COSTODERIVATOCONTOLAVORO")
            Commessa.CostoDerivatoProduzione = RigheDati.Current.Item("COSTODERIVATOPRODUZIONE")
            Commessa.CostoDerivatoMateriale = RigheDati.Current.Item("COSTODERIVATOMATERIALE")
            Commessa.TotaleCostoDerivato = RigheDati.Current.Item("TOTALECOSTODERIVATO")

            Commessa.TotaleCostiAggiuntivi = RigheDati.Current.Item("TOTALECOSTIAGGIUNTIVI")

            Commessa.CostoAcquistiDaConfermare = RigheDati.Current.Item("COSTOACQUISTIDACONF")
            Commessa.CostoContoLavoroDaConfermare = RigheDati.Current.Item("COSTOCONTOLAVORODACONF")
            Commessa.TotaleCostoProprioDaConfermare = RigheDati.Current.Item("TOTALECOSTOPROPRIODACONF")

            Commessa.CostoDerivatoAcquistiDaConfermare = RigheDati.Current.Item("COSTODERIVATOACQUISTIDACONF")
            Commessa.CostoDerivatoContoLavoroDaConfermare = RigheDati.Current.Item("COSTODERIVATOCONTOLAVORODACONF")
            Commessa.TotaleCostoDerivatoDaConfermare = RigheDati.Current.Item("TOTALECOSTODERIVATODACONF")

            Commessa.CostiPuntuali = CostiPuntuali
            ' With CostiPuntuali True the row comes from the table tabellaCommessa returns for
            ' that flag, and MSPATH is not read there, so PercorsoSharepoint keeps its default.
            If Not CostiPuntuali Then
                Commessa.PercorsoSharepoint = RigheDati.Current.Item("MSPATH")
            End If
            Return Commessa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and closes it in Finally even when the lookup or
    ''' Open fails.
    ''' </summary>
    Public Function RecuperaTestataCommessa(ByVal CodiceCommessa As String, Optional ByVal CostiPuntuali As Boolean = False) As TestataCommessa
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As TestataCommessa = RecuperaTestataCommessa(DBData, Nothing, CodiceCommessa, CostiPuntuali)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction; opening and closing it stay with
    ''' the caller.
    ''' </summary>
    Public Function RecuperaTestataCommessa(ByRef DBData As OdbcConnection, ByVal CodiceCommessa As String, Optional ByVal CostiPuntuali As Boolean = False) As TestataCommessa
        Try
            Return RecuperaTestataCommessa(DBData, Nothing, CodiceCommessa, CostiPuntuali)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Result starts as an empty TestataCommessa, so an unknown code returns an empty object while
    ''' Nothing signals an error. If several rows share the code, each overwrites Result and the
    ''' last one wins.
    ''' </summary>
    Public Function RecuperaTestataCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String, Optional ByVal CostiPuntuali As Boolean = False) As TestataCommessa
        Try
            Dim Result As New TestataCommessa
            ' The code is escaped with ValidateString in SQL mode before being embedded, and a
            ' Nothing code becomes an empty string through & "".
            Dim sSQL As String = "SELECT * FROM " & tabellaCommessa(CostiPuntuali) & " WHERE CODICE='" & Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
            Dim myCommand As OdbcCommand = Nothing
            ' When the connection has an open transaction, ADO.NET requires commands on it to
            ' carry that transaction, hence the two constructors.
            If DBDataTran Is Nothing Then
                myCommand = New OdbcCommand(sSQL, DBData)
            Else
                myCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(myCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim MyRows As IEnumerator(Of DataRow) = MyDT.Rows.GetEnumerator
            Do While MyRows.MoveNext
                Result = RiempiStrutturaTestataCommessa(MyRows, CostiPuntuali)
            Loop
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The inner check does not log, so an errore result is turned into an exception here to have
    ''' it logged with the order code before returning errore.
    ''' </summary>
    Public Function ControllaPresenzaCostiDistribuiti(ByVal CodiceCommessa As String) As TelnoVan.TelnoVan.stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As TelnoVan.TelnoVan.stResult = ControllaPresenzaCostiDistribuiti(DBData, Nothing, CodiceCommessa)
            If Result = TelnoVan.TelnoVan.stResult.errore Then Throw New Exception("er_ControllaPresenzaCostiDistribuiti_" & CodiceCommessa)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ControllaPresenzaCostiDistribuiti(ByRef DBData As OdbcConnection, ByVal CodiceCommessa As String) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaPresenzaCostiDistribuiti(DBData, Nothing, CodiceCommessa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.errore
        End Try
    End Function

    ''' <summary>
    ''' Returns OK when the point-cost table does not exist at all, SI when at least one row has the
    ''' code, NO when none does, and errore on any exception, without logging. Callers must
    ''' therefore treat OK and NO separately.
    ''' </summary>
    Public Function ControllaPresenzaCostiDistribuiti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String) As TelnoVan.TelnoVan.stResult
        Try
            If Not Utility.DoesTableExists(DBData, DBDataTran, tabellaCommessa(True)) Then
                Return TelnoVan.TelnoVan.stResult.OK
            End If
            Dim sSQL = "SELECT COUNT(*) FROM " & tabellaCommessa(True) & " WHERE CODICE='" & Utility.ValidateString(CodiceCommessa & "") & "'"
            Dim myCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                myCommand = New OdbcCommand(sSQL, DBData)
            Else
                myCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            Dim MyRead As Object = myCommand.ExecuteScalar
            ' ExecuteScalar returns the COUNT as an Object that is compared late-bound; a count of
            ' 3 gives SI and 0 gives NO.
            If MyRead > 0 Then
                Return TelnoVan.TelnoVan.stResult.SI
            Else
                Return TelnoVan.TelnoVan.stResult.NO
            End If
        Catch ex As Exception
            Return TelnoVan.TelnoVan.stResult.errore
        End Try
    End Function

    ''' <summary>
    ''' Owns the whole unit of work: it commits only when the inner insert, including its archive
    ''' document, returns True, and otherwise rolls back. GuadagnoPrevisto arrives as Double and is
    ''' converted to Decimal for the inner overload.
    ''' </summary>
    Public Function InserisciTestataCommessa(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal TipoCommessa As String, ByVal TipoProdotto As String, ByVal RifOrdineCliente As String, ByVal GuadagnoPrevisto As Double, ByVal DataConsegna As Integer, ByVal Avanzamento As AvanzamentoCommessa, ByVal AllineamentoDistinta As Boolean, ByVal AbilitaMontaggio As Boolean, ByVal AbilitaProgettazione As Boolean, ByVal AbilitaStoccaggio As Boolean, ByVal Matricola As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not InserisciTestataCommessa(DBData, DBDataTran, Codice, Descrizione, TipoElemento, CodiceElemento, TipoCommessa, TipoProdotto, RifOrdineCliente, GuadagnoPrevisto, DataConsegna, Avanzamento, AllineamentoDistinta, AbilitaMontaggio, AbilitaProgettazione, AbilitaStoccaggio, Matricola) Then Throw New Exception("er_InserisciTestataCommessa")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so the rollback is
            ' attempted only after a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT into dt_commes with revision 0, today's opening date, closing date 0,
    ''' every cost at zero and an empty MSPATH. It then registers the archive document on the same
    ''' connection and transaction, and a failure in either step returns False for the caller to
    ''' roll back.
    ''' </summary>
    Public Function InserisciTestataCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal TipoCommessa As String, ByVal TipoProdotto As String, ByVal RifOrdineCliente As String, ByVal GuadagnoPrevisto As Decimal, ByVal DataConsegna As Integer, ByVal Avanzamento As AvanzamentoCommessa, ByVal AllineamentoDistinta As Boolean, ByVal AbilitaMontaggio As Boolean, ByVal AbilitaProgettazione As Boolean, ByVal AbilitaStoccaggio As Boolean, ByVal Matricola As String) As Boolean
        Try
            ' The yyyyMMdd string is converted implicitly to an eight-digit Integer, the same form
            ' used for the other date columns.
            Dim DataCorrente As Integer = Date.Now.ToString("yyyyMMdd")
            Dim sSQL As String = "INSERT INTO dt_commes (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL &= "CODICE,REVISIONE,DESCRIZIONE,TIPOELEMENTO,CODICEELEMENTO,TIPOCOMMESSA,TIPOPRODOTTO,RIFORDINECLIENTE,GUADAGNOPREVISTO,DATACONSEGNA,AVANZAMENTO,DATAAPERTURA,DATACHIUSURA,ALLINEAMENTODISTINTA,ABILITAMONTAGGIO,ABILITAPROGETTAZIONE,ABILITASTOCCAGGIO,COMPONENTIDAELIMINARE,"
            sSQL &= "COSTOACQUISTI,COSTOCONTOLAVORO,COSTOPRODUZIONE,COSTOMATERIALE,TOTALECOSTOPROPRIO,COSTODERIVATOACQUISTI,COSTODERIVATOCONTOLAVORO,COSTODERIVATOPRODUZIONE,COSTODERIVATOMATERIALE,TOTALECOSTODERIVATO,TOTALECOSTIAGGIUNTIVI,"
            sSQL &= "COSTOACQUISTIDACONF,COSTOCONTOLAVORODACONF,TOTALECOSTOPROPRIODACONF,COSTODERIVATOACQUISTIDACONF,COSTODERIVATOCONTOLAVORODACONF,TOTALECOSTODERIVATODACONF,"
            sSQL &= "INIZIOMONTAGGIOPREV,FINEMONTAGGIOPREV,INIZIOPROGETTAZIONEPREV,FINEPROGETTAZIONEPREV,RICAVOEFFETTIVO,MATRICOLA,MSPATH)"
            ' User, program and company go through the three ? markers. ODBC binds these by
            ' position, so the AddWithValue calls below must stay in this column order whatever
            ' names they carry.
            sSQL &= " VALUES (0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            sSQL &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.SQL) & "',0,"
            sSQL &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            sSQL &= "'" & Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            sSQL &= "'" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            sSQL &= "'" & Utility.ValidateString(TipoCommessa, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            sSQL &= "'" & Utility.ValidateString(TipoProdotto, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            sSQL &= "'" & Utility.ValidateString(RifOrdineCliente, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' Rounded to four decimals and given a dot separator so the literal stays valid SQL
            ' under a comma-decimal culture, e.g. 12.34567 prints as "12,3457" and is sent as
            ' 12.3457.
            sSQL &= Math.Round(GuadagnoPrevisto, 4).ToString.Replace(",", ".") & ","
            sSQL &= DataConsegna & ","
            ' Writes the same N/P/C codes that RiempiStrutturaTestataCommessa maps back to
            ' AvanzamentoCommessa.
            Select Case Avanzamento
                Case AvanzamentoCommessa.NonIniziata
                    sSQL &= "'N',"
                Case AvanzamentoCommessa.Parziale
                    sSQL &= "'P',"
                Case AvanzamentoCommessa.Completata
                    sSQL &= "'C',"
            End Select
            ' Opening date is today, followed by 0 for the closing date of a new order.
            sSQL &= DataCorrente & ","
            sSQL &= "0,"
            ' Text flags are written in lower case so Boolean.Parse reads them back;
            ' AbilitaStoccaggio alone is written as a number.
            sSQL &= "'" & AllineamentoDistinta.ToString.ToLower & "',"
            sSQL &= "'" & AbilitaMontaggio.ToString.ToLower & "',"
            sSQL &= "'" & AbilitaProgettazione.ToString.ToLower & "',"
            sSQL &= Utility.Convert_BooleanToInt(AbilitaStoccaggio) & ","
            sSQL &= "'false',"
            ' These 22 zeros fill, in column order, the 11 cost columns, the 6 to-confirm cost
            ' columns, the four planned start and end dates and RICAVOEFFETTIVO. Adding or moving
            ' a column means changing this count.
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "0,"
            sSQL &= "'" & Utility.ValidateString(Matricola, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            sSQL &= ",'')"
            Dim myCommand As New OdbcCommand(sSQL, DBData, DBDataTran)
            myCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            myCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            myCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Exactly one inserted row is accepted as success; any other count aborts before the
            ' archive entry is created.
            If Not myCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciTestataCommessa")
            Dim IdxSalvataggio As String = "COMMESSA"
            Dim IdxTitolo As String = "COMMESSA"
            ' "COMMESSA" serves as both document type and reference type, with the order code as
            ' document number and reference, today's date and an empty holder.
            If Not InserisciTestataCommessa_ArchiviaDoc(DBData, DBDataTran, IdxSalvataggio, Codice, DataCorrente, IdxTitolo, Codice, "") Then Throw New Exception("er_CreaTestataOrdineVendita_ArchiviaDoc_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Registers a pdf entry of path type PWArchivio through FunzioniDocumentale on the caller's
    ''' connection and transaction. Its description is "Commessa &lt;code&gt;" when the language is
    ''' IT or blank, and "Order &lt;code&gt;" otherwise. A return of 0 or less from SalvaFile_insert
    ''' counts as failure.
    ''' </summary>
    Private Function InserisciTestataCommessa_ArchiviaDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal tipoDoc As String, ByVal numeroDoc As String, ByVal dataDoc As String, ByVal tipoRiferimento As String, ByVal codeRiferimento As String, ByVal EleIntestatario As String) As Boolean
        Try
            Dim IDRiga As Integer = -1
            Dim Estensione As String = "pdf"
            Dim Descrizione As String = ""

            If (Login.Lingua & "").ToUpper = "IT" OrElse (Login.Lingua & "").Trim = "" Then
                Descrizione &= "Commessa " & numeroDoc
            Else
                Descrizione &= "Order " & numeroDoc
            End If

            Dim myFDoc As New FunzioniDocumentale(Login)
            Dim FunzioneRitorno As Integer = myFDoc.SalvaFile_insert(DBData, DBDataTran, "", 0, Descrizione, tipoDoc, numeroDoc, tipoRiferimento, codeRiferimento, Login.Utente, IDRiga, Estensione, dataDoc, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, EleIntestatario, Date.Now, 0)
            If FunzioneRitorno <= 0 Then Throw New Exception("er_SalvaFile_insert")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections, to the company and archive databases, each with its own transaction,
    ''' and delegates to the overload that takes both. A result of 0 or less rolls both back and
    ''' returns 0; a positive result is returned after both commits.
    ''' </summary>
    Public Function ArchiviaDocCommessa(ByVal IndirizzoFileTemporaneo As String, ByVal Commessa As String) As Integer
        Dim DBDataAzienda As New OdbcConnection
        Dim DBDataAzienda_Tran As OdbcTransaction = Nothing
        Dim DBDataArchivio As New OdbcConnection
        Dim DBDataArchivio_Tran As OdbcTransaction = Nothing
        Try
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            DBDataAzienda_Tran = DBDataAzienda.BeginTransaction
            DBDataArchivio.ConnectionString = Login.DBArchivioString
            DBDataArchivio.Open()
            DBDataArchivio_Tran = DBDataArchivio.BeginTransaction
            Dim result As Integer = ArchiviaDocCommessa(DBDataAzienda, DBDataAzienda_Tran, DBDataArchivio, DBDataArchivio_Tran, IndirizzoFileTemporaneo, Commessa)
            If result <= 0 Then Throw New Exception("er_ArchiviaDocCommessa")
            DBDataAzienda_Tran.Commit()
            ' Cleared right after its commit, so that if the archive commit then throws, the catch
            ' block does not try to roll back a transaction that is already committed; the archive
            ' transaction is still rolled back.
            DBDataAzienda_Tran = Nothing
            DBDataArchivio_Tran.Commit()
            DBDataAzienda.Close()
            DBDataArchivio.Close()
            Return result
        Catch ex As Exception
            If Not DBDataAzienda_Tran Is Nothing Then DBDataAzienda_Tran.Rollback()
            If Not DBDataArchivio_Tran Is Nothing Then DBDataArchivio_Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Closes whichever connection is still open, including one left open when the other
            ' failed to open.
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
            If DBDataArchivio.State <> ConnectionState.Closed Then DBDataArchivio.Close()
        End Try
    End Function

End Class
