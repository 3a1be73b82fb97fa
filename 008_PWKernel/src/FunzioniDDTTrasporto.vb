Imports System.Data.Odbc

Partial Public Class FunzioniDDTTrasporto
    ''' <summary>
    ''' Login supplies the connection string for every connection opened here, the Azienda value
    ''' that filters DITTA, and the Utente name written with each logged error.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

#Region "Costruttori"

    ''' <summary>
    ''' Costruttore della classe FunzioniDDTTrasporto 
    ''' </summary>
    ''' <param name="LoginValue"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        'inizializzo l'oggetto Utility
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#End Region

    ''' <summary>
    ''' Funzione che riempie la struttura TestataDDTTrasporto con i dati della riga corrente
    ''' che viene restituita come risultato della funzione e che verrà utilizzata 
    ''' per i vari utilizzi programmati
    ''' </summary>
    ''' <param name="RigheDati">IEnumerator sulle righe della DataTable contenente la selezione dei dati</param>
    ''' <returns>Ritorna la Struttura dati riempita correttamente</returns>
    ''' <remarks>In casa di errori ritorna Nothing</remarks>
    Private Function RiempiStrutturaTestataDDTTrasporto(ByVal RigheDati As IEnumerator) As TestataDDTTrasporto
        ' Any failure while reading a column (missing column, failed conversion, unparsable
        ' STAMPATO) is logged and yields Nothing. The caller gets no partially filled header.
        Try
            Dim TestataDDT As New TestataDDTTrasporto

            TestataDDT.Chiave = RigheDati.Current("CHIAVE")
            TestataDDT.NumeroDDT = RigheDati.Current("NUMERODDT")
            TestataDDT.DataDDT = RigheDati.Current("DATADDT")
            TestataDDT.TipoElemento = RigheDati.Current("TIPOELEMENTO")
            TestataDDT.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            TestataDDT.MagazzinoOrigine = RigheDati.Current("MAGAZZINOORIGINE")
            TestataDDT.MagazzinoDestinazione = RigheDati.Current("MAGAZZINODESTINAZIONE")
            TestataDDT.Causale = RigheDati.Current("CAUSALE")
            TestataDDT.IndirizzoAlternativo = RigheDati.Current("INDIRIZZOALTERNATIVO")
            ' Only this column is checked for DBNull. When it is null, DataOraSpedizione keeps the
            ' default of a new TestataDDTTrasporto. Every other column is assigned as read.
            If Not RigheDati.Current("DATAORASPEDIZIONE") Is DBNull.Value Then TestataDDT.DataOraSpedizione = RigheDati.Current("DATAORASPEDIZIONE")
            TestataDDT.ModalitaConsegna = RigheDati.Current("MODALITACONSEGNA")
            TestataDDT.ModalitaSpedizione = RigheDati.Current("MODALITASPEDIZIONE")
            TestataDDT.Vettore = RigheDati.Current("VETTORE")
            TestataDDT.Vettore2 = RigheDati.Current("VETTORE2")
            TestataDDT.PesoDerivato = RigheDati.Current("PESODERIVATO")
            TestataDDT.PesoNetto = RigheDati.Current("PESONETTO")
            TestataDDT.PesoLordo = RigheDati.Current("PESOLORDO")
            TestataDDT.NumeroColli = RigheDati.Current("NUMEROCOLLI")
            TestataDDT.AspettoEsterioreBeni1 = RigheDati.Current("ASPETTOESTERIOREBENI1")
            TestataDDT.AspettoEsterioreBeni2 = RigheDati.Current("ASPETTOESTERIOREBENI2")
            TestataDDT.UMPeso = RigheDati.Current("UMPESO")
            ' An empty or null STAMPATO means not printed. Concatenating with "" turns DBNull into
            ' "" before the Trim.
            TestataDDT.Stampato = False
            ' Boolean.Parse accepts "True" or "False" in any letter case and throws on any other
            ' text, which sends the whole row to the Catch.
            If (RigheDati.Current("STAMPATO") & "").trim() <> "" Then TestataDDT.Stampato = Boolean.Parse(RigheDati.Current("STAMPATO") & "")
            TestataDDT.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, RigheDati.Current("INVIATO"))
            TestataDDT.PresenzaRigheLibereTemp = False
            ' Only the exact lowercase text "true" sets the flag. Unlike STAMPATO, "True" or
            ' "TRUE" here leave it False, and other text does not throw.
            If (RigheDati.Current("PRESENZARIGHELIBERETEMP") & "").trim() = "true" Then TestataDDT.PresenzaRigheLibereTemp = True
            TestataDDT.ChiaviOrdiniContoLavoroCollegati = RigheDati.Current("CHIAVIORDINICONTOLAVOROCOLLEGATI")
            TestataDDT.RiferimentiCommesse = RigheDati.Current("RIFERIMENTICOMMESSE")
            ' The comparison is trimmed and upper-cased, so "c " reads as Chiusa. An empty, null
            ' or unknown code falls back to Aperta.
            Select Case (RigheDati.Current("STATODDT") & "").ToString().Trim().ToUpper()
                Case "A"
                    TestataDDT.StatoDDT = StatoDDTTrasporto.Aperta
                Case "C"
                    TestataDDT.StatoDDT = StatoDDTTrasporto.Chiusa
                Case "P"
                    TestataDDT.StatoDDT = StatoDDTTrasporto.Parziale
                Case "T"
                    TestataDDT.StatoDDT = StatoDDTTrasporto.Triangolata
                Case Else
                    TestataDDT.StatoDDT = StatoDDTTrasporto.Aperta
            End Select
            TestataDDT.NumeroPallet = RigheDati.Current("NUMEROPALLET")
            TestataDDT.PesoPallet = RigheDati.Current("PESOPALLET")

            TestataDDT.ContattoRifFatturazione = RigheDati.Current("CONTATTORIFFATTURAZIONE")
            TestataDDT.ContattoRiFSpedizione = RigheDati.Current("CONTATTORIFSPEDIZIONE")
            TestataDDT.TotaleVolume = RigheDati.Current("TOTALEVOLUME")

            TestataDDT.UserCreazione = RigheDati.Current("USERCREAZIONE")
            TestataDDT.DataCreazione = RigheDati.Current("DATACREAZIONE")
            TestataDDT.InviatoFlusso = RigheDati.Current("INVIATOFLUSSO")

            Return TestataDDT

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Funzioni Testata di Tutti i tipi di DDT di Trasporto"

    ''' <summary>
    ''' Funzione che recupera i dati di un DDT di trasporto di uscita 
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataDDTTrasporto(ByVal Chiave As Integer) As TestataDDTTrasporto
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim myDDT As TestataDDTTrasporto = RecuperaTestataDDTTrasporto(DBDati, Nothing, Chiave)
            DBDati.Close()
            Return myDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' This covers the path where an exception skipped the Close above. The connection is
            ' never left open whatever the outcome.
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload uses the caller's connection as it is and neither opens nor closes it. It runs
    ''' without a transaction.
    ''' </summary>
    Public Function RecuperaTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataDDTTrasporto
        Try
            Return RecuperaTestataDDTTrasporto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' If DBdata has a pending transaction, pass it here so the command is enlisted in it.
    ''' </summary>
    Public Function RecuperaTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataDDTTrasporto
        Try
            Dim myDDT As New TestataDDTTrasporto
            Dim sSQLString As String
            sSQLString = "SELECT * FROM dt_ddttra_head " & _
                         "WHERE DITTA=?" & _
                         " AND CHIAVE=" & Chiave
            Dim DBDAtaCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBDAtaCMD = New OdbcCommand(sSQLString, DBdata)
            Else
                DBDAtaCMD = New OdbcCommand(sSQLString, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name. This value fills the single ? above,
            ' and "@DITTA" is only a label.
            DBDAtaCMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DBDati As New OdbcDataAdapter(DBDAtaCMD)
            Dim DTRecordset As New DataTable
            DBDati.Fill(DTRecordset)
            Dim RigheDati As IEnumerator = DTRecordset.Rows.GetEnumerator
            ' With no matching row, the loop never runs and the empty header created above is
            ' returned, not Nothing. Callers can tell "not found" (empty header) from "error"
            ' (Nothing). With several rows, the last one wins.
            While RigheDati.MoveNext
                myDDT = RiempiStrutturaTestataDDTTrasporto(RigheDati)
            End While
            Return myDDT

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette il recupero dei dati di un DDT di trasporto in uscita
    ''' </summary>
    ''' <param name="NumDDT">Numero del DDT di cui recuperare le informazioni</param>
    ''' <param name="DataDDT">Data del DDT di cui recuperare le informazioni</param>
    ''' <param name="CodElemento">Codice del cliente del DDT di cui recuperare le informazioni</param>
    ''' <param name="TipoElemento">Tipo di elemento (C,F,V,A) collegato al DDT di cui recuperare le informazioni</param>
    ''' <returns>Ritorna la struttura dati contenente i dati trovati, altrimenti Nothing nel caso di errori.</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataDDTTrasportoDaNumDataDDT(ByVal NumDDT As String, _
                                                            ByVal DataDDT As Integer, _
                                                            ByVal CodElemento As String, _
                                                            ByVal TipoElemento As String) As TestataDDTTrasporto
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim myDDT As TestataDDTTrasporto = Me.RecuperaTestataDDTTrasportoDaNumDataDDT(DBDati, Nothing, _
                                                                                          NumDDT, DataDDT, _
                                                                                          CodElemento, TipoElemento)
            DBDati.Close()
            Return myDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette il recupero dei dati di un DDT di trasporto in uscita
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta al database</param>
    ''' <param name="NumDDT">Numero del DDT di cui recuperare le informazioni</param>
    ''' <param name="DataDDT">Data del DDT di cui recuperare le informazioni</param>
    ''' <param name="CodElemento">Codice del cliente del DDT di cui recuperare le informazioni</param>
    ''' <param name="TipoElemento">Tipo di elemento (C,F,V,A) collegato al DDT di cui recuperare le informazioni</param>
    ''' <returns>Ritorna la struttura dati contenente i dati trovati, altrimenti Nothing nel caso di errori.</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataDDTTrasportoDaNumDataDDT(ByRef DBdata As OdbcConnection, _
                                                            ByVal NumDDT As String, _
                                                            ByVal DataDDT As Integer, _
                                                            ByVal CodElemento As String, _
                                                            ByVal TipoElemento As String) As TestataDDTTrasporto
        Try
            Return Me.RecuperaTestataDDTTrasportoDaNumDataDDT(DBdata, Nothing, NumDDT, DataDDT, CodElemento, TipoElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette il recupero dei dati di un DDT di trasporto in uscita
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta al database</param>
    ''' <param name="DBdataTran">Transazione iniziata</param>
    ''' <param name="NumDDT">Numero del DDT di cui recuperare le informazioni</param>
    ''' <param name="DataDDT">Data del DDT di cui recuperare le informazioni</param>
    ''' <param name="CodElemento">Codice del cliente del DDT di cui recuperare le informazioni</param>
    ''' <param name="TipoElemento">Tipo di elemento (C,F,V,A) collegato al DDT di cui recuperare le informazioni</param>
    ''' <returns>Ritorna la struttura dati contenente i dati trovati, altrimenti Nothing nel caso di errori.</returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataDDTTrasportoDaNumDataDDT(ByRef DBdata As OdbcConnection, _
                                                               ByRef DBdataTran As OdbcTransaction, _
                                                               ByVal NumDDT As String, _
                                                               ByVal DataDDT As Integer, _
                                                               ByVal CodElemento As String, _
                                                               ByVal TipoElemento As String) As TestataDDTTrasporto
        Try
            Dim myDDT As New TestataDDTTrasporto
            Dim sSQLString As String
            ' Unlike the lookup by key, this also accepts rows whose DITTA is null or empty. It
            ' accepts only rows whose STATO is null or empty.
            sSQLString = "SELECT * FROM dt_ddttra_head " & _
                         "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" & _
                         " AND (STATO IS NULL OR STATO='') "
            sSQLString &= " AND NUMERODDT=?"
            ' DataDDT is an Integer and is concatenated directly. The other three values go
            ' through ? parameters.
            sSQLString &= " AND DATADDT=" & DataDDT
            sSQLString &= " AND TIPOELEMENTO=?"
            sSQLString &= " AND CODICEELEMENTO=?"
            Dim DBDAtaCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBDAtaCMD = New OdbcCommand(sSQLString, DBdata)
            Else
                DBDAtaCMD = New OdbcCommand(sSQLString, DBdata, DBdataTran)
            End If
            ' These four AddWithValue calls must stay in the order of the ? marks: DITTA,
            ' NUMERODDT, TIPOELEMENTO, CODICEELEMENTO. Reordering them would silently bind the
            ' wrong values.
            DBDAtaCMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBDAtaCMD.Parameters.AddWithValue("@NUMERODDT", NumDDT & "")
            DBDAtaCMD.Parameters.AddWithValue("@TIPOELEMENTO", TipoElemento & "")
            DBDAtaCMD.Parameters.AddWithValue("@CODICEELEMENTO", CodElemento & "")
            Dim DBDati As New OdbcDataAdapter(DBDAtaCMD)
            Dim DTRecordset As New DataTable
            DBDati.Fill(DTRecordset)
            Dim RigheDati As IEnumerator = DTRecordset.Rows.GetEnumerator
            While RigheDati.MoveNext
                myDDT = RiempiStrutturaTestataDDTTrasporto(RigheDati)
            End While
            Return myDDT

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che setta il numero del contatore del DDT di trasporto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="NumeroDDTTrasporto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaContatoreNumeroDDTTrasporto(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal NumeroDDTTrasporto As String, _
                                                    ByVal AnnoContatore As Integer, ByVal listConfNumDoc As Collections.ArrayList) As Boolean
        Try
            Dim myFunzPW As New FunzioniPegasoWeb(Login)
            ' A False result is turned into an exception so that it is logged once and the caller
            ' receives False. The caller's transaction is not rolled back here; that is left to
            ' whoever owns it.
            If myFunzPW.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroDDTTrasporto, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Gestione blocco contatori DDT di Trasporto Uscita"

    ''' <summary>
    ''' Funzione che permette lo sblocco/la liberazione del contatore
    ''' </summary>
    ''' <returns>Ritorna TRUE in caso di sblocco contatore
    ''' Ritorna FALSE in caso di qualsivoglia errore 
    ''' </returns>
    ''' <remarks></remarks>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The release runs in its own transaction and is committed only when the inner call
            ' returns True.
            DBDTran = DBData.BeginTransaction
            If SbloccaContatore(DBData, DBDTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatore")
            DBDTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDTran is still Nothing if opening the connection or starting the transaction
            ' failed. In that case there is nothing to roll back.
            If Not DBDTran Is Nothing Then DBDTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette lo sblocco/la liberazione del contatore
    ''' </summary>
    ''' <param name="DBdata">Ogetto della classe OdbcConnection</param>
    ''' <param name="DBdataTran">Oggetto di transaction da propagare</param>
    ''' <param name="SbloccaInteroLogin">Indica se liberare soltanto il contatore interessato dalnuova richiesta oppure tutto il login</param>
    ''' <param name="SessionID">Stringa contenente l'ID della sessione corrente. Viene comparato con l'ID salvato ad ogni occupazione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                     ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim myFunzPW As New FunzioniPegasoWeb(Login)
            ' This overload neither commits nor rolls back; the caller owning DBdataTran decides.
            If myFunzPW.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "") = False Then Throw New Exception("er_SbloccaContatore")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#End Region

#Region "---CRUD---"

    ''' <summary>
    ''' Routine per la creazione del DDT
    ''' </summary>
    ''' <param name="NumeroDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <param name="TipoElemento"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="MagazzinoOrigine"></param>
    ''' <param name="MagazzinoDestinazione"></param>
    ''' <param name="Causale"></param>
    ''' <param name="DataOraSpedizione"></param>
    ''' <param name="ModalitaConsegna"></param>
    ''' <param name="ModalitaSpedizione"></param>
    ''' <param name="Vettore"></param>
    ''' <param name="Vettore2"></param>
    ''' <param name="PesoNetto"></param>
    ''' <param name="PesoLordo"></param>
    ''' <param name="NumeroColli"></param>
    ''' <param name="AspettoEsterioreBeni1"></param>
    ''' <param name="AspettoEsterioreBeni2"></param>
    ''' <param name="UMPeso"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreaTestataDDTTrasporto(ByRef NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoElemento As String, _
                                    ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, _
                                    ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal DataOraSpedizione As Date, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, _
                                    ByVal Vettore As String, ByVal Vettore2 As String, ByVal PesoNetto As Double, ByVal PesoLordo As Double, _
                                    ByVal NumeroColli As Integer, ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, ByVal UMPeso As String, _
                                    ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal TotaleVolume As Decimal) As Integer
        'Creo due connessioni al database
        Dim DBData As New OdbcConnection
        ' DBData2 never joins DBDTran. Anything the inner call does through it is outside the
        ' transaction and is not undone by the Rollback below.
        Dim DBData2 As New OdbcConnection
        Dim DBDTran As OdbcTransaction = Nothing
        Try
            'Apro la prima conessione
            DBData2.ConnectionString = Login.DBAziendaString
            DBData2.Open()
            ' Apro la conessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Inizializzo la transazione sulla prima connessione
            DBDTran = DBData.BeginTransaction
            ' NumeroDDT is ByRef and is handed to the inner call as the same variable.
            Dim ImpTestata As Integer = CreaTestataDDTTrasporto(DBData, DBDTran, DBData2, _
                                                                NumeroDDT, DataDDT, TipoElemento, CodiceElemento, _
                                                                MagazzinoOrigine, MagazzinoDestinazione, _
                                                                Causale, IndirizzoAlternativo, DataOraSpedizione, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, _
                                                                New Decimal(PesoNetto), New Decimal(PesoLordo), NumeroColli, _
                                                                AspettoEsterioreBeni1, AspettoEsterioreBeni2, UMPeso, _
                                                                NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, TotaleVolume)
            ' Zero or a negative result from the inner call counts as failure. The exception
            ' routes it through the same rollback and -1 return as any other error.
            If ImpTestata <= 0 Then Throw New Exception("er_CreaTestataDDTTrasporto")

            'Se tutto è andato per il verso giusto faccio il commit
            DBDTran.Commit()

            'Chiudo le varie connessioni aperte
            DBData.Close()
            ' Both connections are closed here on success. The Finally block repeats this only for
            ' a connection still open after an exception.
            DBData2.Close()

            Return ImpTestata
        Catch ex As Exception
            ' The error is logged before the rollback, so it is recorded even if the rollback then
            ' fails.
            Utility.LogRecord(ex, Login.Utente)
            If DBDTran IsNot Nothing Then DBDTran.Rollback()
            ' -1 is the only failure value returned to callers. A successful call always returns a
            ' value greater than zero.
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBData2.State <> ConnectionState.Closed Then DBData2.Close()
        End Try
    End Function

#End Region
End Class
