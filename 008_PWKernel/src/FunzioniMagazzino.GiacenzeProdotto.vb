Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniMagazzino

#Region "Giacenza per prodotto"
#Region "recupera giacenza prodotto magazzino"

    Private Function RiempiStrutturaGiacenzaProdottoAMagazzino(ByRef RigheDati As IEnumerator(Of DataRow)) As GiacenzaProdottoAMagazzino
        Try
            Dim Result As New GiacenzaProdottoAMagazzino
            Result.Magazzino = RigheDati.Current.Item("MAGAZZINO")
            Result.Prodotto = RigheDati.Current.Item("PRODOTTO")
            Result.Quantita = RigheDati.Current.Item("QUANTITA")
            Result.QuantitaScorta = RigheDati.Current.Item("QUANTITASCORTA")
            Result.QuantitaTrasportoUscita = RigheDati.Current.Item("QUANTITATRASPORTOUSCITA")
            Result.QuantitaTrasportoIngresso = RigheDati.Current.Item("QUANTITATRASPORTOINGRESSO")
            Result.QuantitaInAllestimento = RigheDati.Current.Item("QUANTITAINALLESTIMENTO")
            Result.QuantitaInLavorazione = RigheDati.Current.Item("QUANTITAINLAVORAZIONE")
            Result.QuantitaInOrdineAcquisto = RigheDati.Current.Item("QUANTITAINORDINEACQUISTO")
            Result.QuantitaInOrdineContoLavoro = RigheDati.Current.Item("QUANTITAINORDINECONTOLAVORO")
            Result.QuantitaImpegnataPerContoLavoro = RigheDati.Current.Item("QUANTITAIMPEGNATAPERCONTOLAVORO")
            Result.QuantitaImpegnataPerProduzione = RigheDati.Current.Item("QUANTITAIMPEGNATAPERPRODUZIONE")
            Result.QuantitaImpegnataPerOrdineCliente = RigheDati.Current.Item("QUANTITAIMPEGNATAPERORDINECLIENTE")
            Result.DataUltimaMovimentazioneIngresso = RigheDati.Current.Item("DATAULTIMAMOVIMENTAZIONEINGRESSO")
            Result.DataUltimaMovimentazioneUscita = RigheDati.Current.Item("DATAULTIMAMOVIMENTAZIONEUSCITA")
            If RigheDati.Current.Item("QTAIMPEGNATAPERPROGORDCLIE") IsNot DBNull.Value Then Result.QtaImpegnataPerProgOrdClie = RigheDati.Current.Item("QTAIMPEGNATAPERPROGORDCLIE")
            If RigheDati.Current.Item("QTAINPROGORDACQUISTO") IsNot DBNull.Value Then Result.QtaInProgOrdAcquisto = RigheDati.Current.Item("QTAINPROGORDACQUISTO")
            If RigheDati.Current.Table.Columns.Contains("DISP1") Then
                If RigheDati.Current.Item("DISP1") IsNot Nothing Then
                    If RigheDati.Current.Item("DISP1") IsNot DBNull.Value Then Result.disp1 = RigheDati.Current.Item("DISP1")
                End If
            End If
            If RigheDati.Current.Table.Columns.Contains("DISP2") Then
                If RigheDati.Current.Item("DISP2") IsNot Nothing Then
                    If RigheDati.Current.Item("DISP2") IsNot DBNull.Value Then Result.disp2 = RigheDati.Current.Item("DISP2")
                End If
            End If
            If RigheDati.Current.Table.Columns.Contains("DISP3") Then
                If RigheDati.Current.Item("DISP3") IsNot Nothing Then
                    If RigheDati.Current.Item("DISP3") IsNot DBNull.Value Then Result.disp3 = RigheDati.Current.Item("DISP3")
                End If
            End If
            Result.QtaImpegnataOffVen = RigheDati.Current.Item("QTAIMPEGNATAPEROFFVEN")
            Result.reorderPoint = RigheDati.Current.Item("REORDERPOINT")

            If RigheDati.Current.Table.Columns.Contains("QUANTITAIMPEGNATAPERCOMMESSA") Then
                If RigheDati.Current.Item("QUANTITAIMPEGNATAPERCOMMESSA") IsNot Nothing Then
                    If RigheDati.Current.Item("QUANTITAIMPEGNATAPERCOMMESSA") IsNot DBNull.Value Then Result.QuantitaImpegnataPerCommessa = RigheDati.Current.Item("QUANTITAIMPEGNATAPERCOMMESSA")
                End If
            End If
            If RigheDati.Current.Table.Columns.Contains("QTARESI") Then
                If RigheDati.Current.Item("QTARESI") IsNot Nothing Then
                    If RigheDati.Current.Item("QTARESI") IsNot DBNull.Value Then Result.QuantitaResi = RigheDati.Current.Item("QTARESI")
                End If
            End If
            If RigheDati.Current.Table.Columns.Contains("QUANTITAINCOMMESSA") Then
                If RigheDati.Current.Item("QUANTITAINCOMMESSA") IsNot Nothing Then
                    If RigheDati.Current.Item("QUANTITAINCOMMESSA") IsNot DBNull.Value Then Result.QuantitaInCommessa = RigheDati.Current.Item("QUANTITAINCOMMESSA")
                End If
            End If
            If RigheDati.Current.Table.Columns.Contains("QUANTITAINARRIVO") Then
                If RigheDati.Current.Item("QUANTITAINARRIVO") IsNot Nothing Then
                    If RigheDati.Current.Item("QUANTITAINARRIVO") IsNot DBNull.Value Then Result.QuantitaInArrivo = RigheDati.Current.Item("QUANTITAINARRIVO")
                End If
            End If
            If RigheDati.Current.Table.Columns.Contains("QUANTITAPRENOTATAPERCOMMESSA") Then
                If RigheDati.Current.Item("QUANTITAPRENOTATAPERCOMMESSA") IsNot Nothing Then
                    If RigheDati.Current.Item("QUANTITAPRENOTATAPERCOMMESSA") IsNot DBNull.Value Then Result.QuantitaPrenotataPerCommessa = RigheDati.Current.Item("QUANTITAPRENOTATAPERCOMMESSA")
                End If
            End If
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di giacenza di un prodotto in uno specifico magazzino
    ''' </summary>
    ''' <param name="Magazzino">Codice magazzino da leggere</param>
    ''' <param name="Prodotto">Compilare con il codice prodotto da ricercare</param>
    ''' <param name="valDisp1">formula della colonna disp1, per leggerne il valore nella struttura tornata</param>
    ''' <param name="valDisp2">formula della colonna disp2, per leggerne il valore nella struttura tornata</param>
    ''' <param name="valDisp3">formula della colonna disp3, per leggerne il valore nella struttura tornata</param>
    ''' <param name="soloQta">true se devono essere analizzati solo i dati leggibili dalla sola tabella dt_maga_gia, false per effettuare una lettura dalla vista vl_maga_gia che include anche analisi movimenti ordini</param>
    ''' <returns>Struttura della giacenza</returns>
    ''' <remarks>Il formato dei parametri ValDispX è una espressione SQL</remarks>
    Public Function RecuperaGiacenzaProdotto(ByVal Magazzino As String, ByVal Prodotto As String, Optional ByVal valDisp1 As String = Nothing, Optional ByVal valDisp2 As String = Nothing, Optional ByVal valDisp3 As String = Nothing, Optional ByVal soloQta As Boolean = False) As GiacenzaProdottoAMagazzino
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As GiacenzaProdottoAMagazzino
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzaProdotto(DBData, Tran, Magazzino, Prodotto, valDisp1, valDisp2, valDisp3, soloQta)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di giacenza di un prodotto in uno specifico magazzino
    ''' </summary>
    ''' <param name="DBdata">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="Magazzino">Codice magazzino da leggere</param>
    ''' <param name="Prodotto">Compilare con il codice prodotto da ricercare</param>
    ''' <param name="valDisp1">formula della colonna disp1, per leggerne il valore nella struttura tornata</param>
    ''' <param name="valDisp2">formula della colonna disp2, per leggerne il valore nella struttura tornata</param>
    ''' <param name="valDisp3">formula della colonna disp3, per leggerne il valore nella struttura tornata</param>
    ''' <param name="soloQta">true se devono essere analizzati solo i dati leggibili dalla sola tabella dt_maga_gia, false per effettuare una lettura dalla vista vl_maga_gia che include anche analisi movimenti ordini</param>
    ''' <returns>Struttura della giacenza</returns>
    ''' <remarks>Il formato dei parametri ValDispX è una espressione SQL</remarks>
    Public Function RecuperaGiacenzaProdotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Magazzino As String, ByVal Prodotto As String, Optional ByVal valDisp1 As String = Nothing, Optional ByVal valDisp2 As String = Nothing, Optional ByVal valDisp3 As String = Nothing, Optional ByVal soloQta As Boolean = False) As GiacenzaProdottoAMagazzino
        Try
            Dim Result As GiacenzaProdottoAMagazzino
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzaProdotto(DBdata, Tran, Magazzino, Prodotto, valDisp1, valDisp2, valDisp3, soloQta)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura di giacenza di un prodotto in uno specifico magazzino
    ''' </summary>
    ''' <param name="DBdata">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="DBdataTran">Transazione ODBC attivata sulla connessione che si desidera utilizzare</param>
    ''' <param name="Magazzino">Codice magazzino da leggere</param>
    ''' <param name="Prodotto">Compilare con il codice prodotto da ricercare</param>
    ''' <param name="valDisp1">formula della colonna disp1, per leggerne il valore nella struttura tornata</param>
    ''' <param name="valDisp2">formula della colonna disp2, per leggerne il valore nella struttura tornata</param>
    ''' <param name="valDisp3">formula della colonna disp3, per leggerne il valore nella struttura tornata</param>
    ''' <param name="soloQta">true se devono essere analizzati solo i dati leggibili dalla sola tabella dt_maga_gia, false per effettuare una lettura dalla vista vl_maga_gia che include anche analisi movimenti ordini</param>
    ''' <returns>Struttura della giacenza</returns>
    ''' <remarks>Il formato dei parametri ValDispX è una espressione SQL</remarks>
    Public Function RecuperaGiacenzaProdotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, Optional ByVal valDisp1 As String = Nothing, Optional ByVal valDisp2 As String = Nothing, Optional ByVal valDisp3 As String = Nothing, Optional ByVal soloQta As Boolean = False) As GiacenzaProdottoAMagazzino
        Try

            Dim Result As GiacenzaProdottoAMagazzino = Nothing

            Dim SQLQuery As String

            SQLQuery = "SELECT *"
            If valDisp1 IsNot Nothing AndAlso valDisp1 <> "" Then SQLQuery += ",(" & valDisp1 & ") AS DISP1"
            If valDisp2 IsNot Nothing AndAlso valDisp2 <> "" Then SQLQuery += ",(" & valDisp2 & ") AS DISP2"
            If valDisp3 IsNot Nothing AndAlso valDisp3 <> "" Then SQLQuery += ",(" & valDisp3 & ") AS DISP3"
            If soloQta Then
                SQLQuery += " FROM dt_maga_gia"
            Else
                SQLQuery += " FROM vl_maga_gia"
            End If
            SQLQuery += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLQuery += " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.Integer) & "'"
            SQLQuery += " AND PRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Integer) & "'"

            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLQuery, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLQuery)
            Do While Righe.MoveNext
                Result = RiempiStrutturaGiacenzaProdottoAMagazzino(Righe)
            Loop
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "recupera giacenza prodotto magazzino defult"

    ''' <summary>
    ''' Legge la giacenza globale di un prodotto nel magazzino di default
    ''' </summary>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <returns>Struttura informativa della giacenza del prodotto nel magazzino di default</returns>
    Public Function RecuperaGiacenzaProdottoDaMagazzinoDefault(ByVal Prodotto As String) As GiacenzaProdottoAMagazzino
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As GiacenzaProdottoAMagazzino
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzaProdottoDaMagazzinoDefault(DBData, Tran, Prodotto)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Legge la giacenza globale di un prodotto nel magazzino di default
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <returns>Struttura informativa della giacenza del prodotto nel magazzino di default</returns>
    Public Function RecuperaGiacenzaProdottoDaMagazzinoDefault(ByRef DBdata As OdbcConnection, ByVal Prodotto As String) As GiacenzaProdottoAMagazzino
        Try
            Dim Result As GiacenzaProdottoAMagazzino
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzaProdottoDaMagazzinoDefault(DBdata, Tran, Prodotto)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Legge la giacenza globale di un prodotto nel magazzino di default
    ''' </summary>
    ''' <param name="DBdata">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <returns>Struttura informativa della giacenza del prodotto nel magazzino di default</returns>
    Public Function RecuperaGiacenzaProdottoDaMagazzinoDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String) As GiacenzaProdottoAMagazzino
        Try
            Dim MagaDefault As Magazzino

            MagaDefault = RecuperaInformazioniMazzinoDefault(DBdata, DBdataTran)
            If If(MagaDefault.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzinoDefault")
            Return RecuperaGiacenzaProdotto(DBdata, DBdataTran, MagaDefault.Codice, Prodotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "recupera giacenza prodotto globale"

    ''' <summary>
    ''' Legge la giacenza globale di un prodotto, ovvero la giacenza totale che in quel momento esiste della merce di quel prodotto in tutti gli ipotetici magazzini attivi
    ''' </summary>
    ''' <param name="Prodotto">Codice del prodotto da ricercare</param>
    ''' <returns>La quantità globale in giacenza nel gestionale di quel prodotto, 0 se non giacente o in caso di errori</returns>
    Public Function RecuperaGiacenzaTotaleProdotto(ByVal Prodotto As String) As Double
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As Double
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzaTotaleProdotto(DBData, Tran, Prodotto)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Legge la giacenza globale di un prodotto, ovvero la giacenza totale che in quel momento esiste della merce di quel prodotto in tutti gli ipotetici magazzini attivi
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="Prodotto">Codice del prodotto da ricercare</param>
    ''' <returns>La quantità globale in giacenza nel gestionale di quel prodotto, 0 se non giacente o in caso di errori</returns>
    Public Function RecuperaGiacenzaTotaleProdotto(ByRef DBdata As OdbcConnection, ByVal Prodotto As String) As Double
        Try
            Dim Result As Double
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzaTotaleProdotto(DBdata, Tran, Prodotto)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Legge la giacenza globale di un prodotto, ovvero la giacenza totale che in quel momento esiste della merce di quel prodotto in tutti gli ipotetici magazzini attivi
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="Prodotto">Codice del prodotto da ricercare</param>
    ''' <returns>La quantità globale in giacenza nel gestionale di quel prodotto, 0 se non giacente o in caso di errori</returns>
    Public Function RecuperaGiacenzaTotaleProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String) As Double
        Try
            Dim Result As Double
            Dim SQLQuery As String = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_maga_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLQuery += " AND PRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Integer) & "'"
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLQuery, DBdata)
            Else
                Command = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            Result = 0
            Dim LocalResult As Object = Command.ExecuteScalar
            Command.Dispose()
            If LocalResult IsNot Nothing AndAlso LocalResult IsNot DBNull.Value Then
                Result = Double.Parse(LocalResult)
            End If
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#End Region

#Region "recupera giacenza prodotto negli altri magazzini"
    ''' <summary>
    ''' Recupera l'elenco delle giacenze di un determinato prodotto per tutti i magazzini
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice del prodotto da ricercare</param>
    ''' <param name="filtraMaga">Filtra i codici di magazzino separati da virgola</param>
    ''' <param name="ValDisp1">Specifica la formula per la generazione dei valori disp1</param>
    Public Function RecuperaGiacenzeProdotto(ByVal CodiceProdotto As String, Optional ByVal filtraMaga As String = "", Optional ByVal ValDisp1 As String = Nothing, Optional ByVal ValDisp2 As String = Nothing, Optional ByVal ValDisp3 As String = Nothing, Optional ByVal SoloQta As Boolean = False) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As ArrayList
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzeProdotto(DBData, Tran, CodiceProdotto, filtraMaga, ValDisp1, ValDisp2, ValDisp3, SoloQta)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco delle giacenze di un determinato prodotto per tutti i magazzini
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="CodiceProdotto">Codice del prodotto da ricercare</param>
    ''' <param name="filtraMaga">Filtra i codici di magazzino separati da virgola</param>
    ''' <param name="ValDisp1">Specifica la formula per la generazione dei valori disp1</param>
    Public Function RecuperaGiacenzeProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, Optional ByVal filtraMaga As String = "", Optional ByVal ValDisp1 As String = Nothing, Optional ByVal ValDisp2 As String = Nothing, Optional ByVal ValDisp3 As String = Nothing, Optional ByVal SoloQta As Boolean = False) As ArrayList
        Try
            Dim Result As ArrayList
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzeProdotto(DBdata, Tran, CodiceProdotto, filtraMaga, ValDisp1, ValDisp2, ValDisp3, SoloQta)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco delle giacenze di un determinato prodotto per tutti i magazzini
    ''' </summary>
    ''' <param name="DBdata">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="CodiceProdotto">Codice del prodotto da ricercare</param>
    ''' <param name="filtraMaga">Filtra i codici di magazzino separati da virgola</param>
    ''' <param name="ValDisp1">Specifica la formula per la generazione dei valori disp1</param>
    Public Function RecuperaGiacenzeProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, Optional ByVal filtraMaga As String = "", Optional ByVal ValDisp1 As String = Nothing, Optional ByVal ValDisp2 As String = Nothing, Optional ByVal ValDisp3 As String = Nothing, Optional ByVal SoloQta As Boolean = False) As ArrayList
        Try
            Dim Result As New ArrayList
            Dim SQLQuery As String


            SQLQuery = "SELECT *"
            If ValDisp1 IsNot Nothing AndAlso ValDisp1.IsNotEmpty Then SQLQuery += ",(" & ValDisp1 & ") AS DISP1"
            If ValDisp2 IsNot Nothing AndAlso ValDisp2.IsNotEmpty Then SQLQuery += ",(" & ValDisp2 & ") AS DISP2"
            If ValDisp3 IsNot Nothing AndAlso ValDisp3.IsNotEmpty Then SQLQuery += ",(" & ValDisp3 & ") AS DISP3"
            If SoloQta Then
                SQLQuery += " FROM dt_maga_gia"
            Else
                SQLQuery += " FROM vl_maga_gia"
            End If
            SQLQuery += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLQuery += " AND PRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.Integer) & "'"
            SQLQuery += " AND QUANTITA<>0"
            If If(filtraMaga, "").Trim <> "" Then SQLQuery += " AND MAGAZZINO IN('" & filtraMaga.Replace("'", "''").Replace(",", "','") & "')"

            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLQuery, DBdata)
            Else
                Command = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            Dim Righe As New OdbcDataAdapter(Command)
            Dim TabellaRiferimento As New DataTable
            Righe.Fill(TabellaRiferimento)
            Righe.Dispose()
            Command.Dispose()
            Dim RigheDati As IEnumerator(Of DataRow) = TabellaRiferimento.Rows.GetEnumerator
            Do While RigheDati.MoveNext
                Result.Add(RiempiStrutturaGiacenzaProdottoAMagazzino(RigheDati))
            Loop
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region


#End Region

#Region "recupero dati disponibilità prodotto x MRP"
    ''' <summary>
    ''' Recupera la giacenza disponibile per l'MRP
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice del propdotto da ricercare</param>
    ''' <param name="valDisp1">Specifica la formula per la lettura del disp1 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp1">Variabile che riceverà il valore di disp1, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <param name="valDisp2">:Specifica la formula per la lettura del disp2 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp2">Variabile che riceverà il valore di disp2, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <param name="valDisp3">:Specifica la formula per la lettura del disp3 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp3">Variabile che riceverà il valore di disp3, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <remarks>I dati sono recuperati dalla visualizzazione definita nel magazzino di default</remarks>
    Public Sub RecuperaDatiDispProdottoMRP(ByVal CodiceProdotto As String, ByVal valDisp1 As String, ByRef QtaDisp1 As Decimal, ByVal valDisp2 As String, ByRef QtaDisp2 As Decimal, ByVal valDisp3 As String, ByRef QtaDisp3 As Decimal)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Tran As OdbcTransaction = Nothing
            RecuperaDatiDispProdottoMRP(DBData, Tran, CodiceProdotto, valDisp1, QtaDisp1, valDisp2, QtaDisp2, valDisp3, QtaDisp3)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Recupera la giacenza disponibile per l'MRP
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="CodiceProdotto">Codice del propdotto da ricercare</param>
    ''' <param name="valDisp1">Specifica la formula per la lettura del disp1 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp1">Variabile che riceverà il valore di disp1, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <param name="valDisp2">:Specifica la formula per la lettura del disp2 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp2">Variabile che riceverà il valore di disp2, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <param name="valDisp3">:Specifica la formula per la lettura del disp3 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp3">Variabile che riceverà il valore di disp3, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <remarks>I dati sono recuperati dalla visualizzazione definita nel magazzino di default</remarks>
    Public Sub RecuperaDatiDispProdottoMRP(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal valDisp1 As String, ByRef QtaDisp1 As Decimal, ByVal valDisp2 As String, ByRef QtaDisp2 As Decimal, ByVal valDisp3 As String, ByRef QtaDisp3 As Decimal)
        Try
            Dim Tran As OdbcTransaction = Nothing
            RecuperaDatiDispProdottoMRP(DBdata, Tran, CodiceProdotto, valDisp1, QtaDisp1, valDisp2, QtaDisp2, valDisp3, QtaDisp3)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Recupera la giacenza disponibile per l'MRP
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC operativa sul DataBase</param>
    ''' <param name="DBDataTran">Transazione ODBC operativa sul DB o Nothing se nessuna operazione in corso</param>
    ''' <param name="CodiceProdotto">Codice del propdotto da ricercare</param>
    ''' <param name="valDisp1">Specifica la formula per la lettura del disp1 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp1">Variabile che riceverà il valore di disp1, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <param name="valDisp2">:Specifica la formula per la lettura del disp2 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp2">Variabile che riceverà il valore di disp2, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <param name="valDisp3">:Specifica la formula per la lettura del disp3 da ritornare, se ""  o Nothing non tornerà nulla</param>
    ''' <param name="QtaDisp3">Variabile che riceverà il valore di disp3, se nessuna formula è specificata il valore di ritorno è zero</param>
    ''' <remarks>I dati sono recuperati dalla visualizzazione definita nel magazzino di default</remarks>
    Public Sub RecuperaDatiDispProdottoMRP(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal valDisp1 As String, ByRef QtaDisp1 As Decimal, ByVal valDisp2 As String, ByRef QtaDisp2 As Decimal, ByVal valDisp3 As String, ByRef QtaDisp3 As Decimal)
        Try
            If valDisp1 Is Nothing AndAlso valDisp2 Is Nothing AndAlso valDisp3 Is Nothing Then Exit Sub
            Dim SQLQuery As String = "SELECT "
            If valDisp1 IsNot Nothing AndAlso valDisp1 <> "" Then SQLQuery += "SUM(" & valDisp1 & ") AS DISP1"
            If valDisp2 IsNot Nothing AndAlso valDisp2 <> "" Then SQLQuery += If(SQLQuery = "SELECT ", "", ",") & "SUM(" & valDisp2 & ") AS DISP2"
            If valDisp3 IsNot Nothing AndAlso valDisp3 <> "" Then SQLQuery += If(SQLQuery = "SELECT ", "", ",") & "SUM(" & valDisp3 & ") AS DISP3"
            SQLQuery += " FROM vl_maga_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLQuery += " AND PRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.Integer) & "'"
            SQLQuery += " AND MAGAZZINO in (SELECT CODICE FROM an_magazzini " & " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND  CONSIDERAINCALCOLOMRP=1)"
            SQLQuery += "  GROUP BY PRODOTTO "
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLQuery, DBdata)
            Else
                Command = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            Dim Righe As New OdbcDataAdapter(Command)
            Dim TabellaRiferimento As New DataTable
            Righe.Fill(TabellaRiferimento)
            Righe.Dispose()
            Command.Dispose()
            Dim RigheDati As IEnumerator = TabellaRiferimento.Rows.GetEnumerator
            Do While RigheDati.MoveNext
                If valDisp1 IsNot Nothing AndAlso valDisp1 <> "" Then QtaDisp1 = If(RigheDati.Current("DISP1") Is DBNull.Value, 0D, RigheDati.Current("DISP1"))
                If valDisp2 IsNot Nothing AndAlso valDisp2 <> "" Then QtaDisp2 = If(RigheDati.Current("DISP2") Is DBNull.Value, 0D, RigheDati.Current("DISP2"))
                If valDisp3 IsNot Nothing AndAlso valDisp3 <> "" Then QtaDisp3 = If(RigheDati.Current("DISP3") Is DBNull.Value, 0D, RigheDati.Current("DISP3"))
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Recupera giacenze prodotto in base alle campiture"
    ''' <summary>
    ''' Permette di avere l'elenco delle giacenze in base alle campiture
    ''' </summary>
    ''' <param name="ListaProdotti">Lista dei prodotti da ricercare</param>
    ''' <param name="FiltroMagazzino">Lista codice dei magazzini di cui recuperare la giacenza separati da virgola, se "" o nothing non verrà applicato alcun filtro</param>
    ''' <param name="FiltroChiaveTestataLotto">Chiave del lotto di cui recuperare la giacenza, o 0 se nessun filtro sui lotti</param>
    ''' <param name="FiltroChiaveLotto">Chiave della campitura lotto di cui recuperare la giacenza, o 0 se nessun filtro sulle campiture lotti</param>
    ''' <param name="FiltroUbicazione">Ubicazione della quale effettuare il prelievo, o "" se non si vuole effettuare alcun prelievo da ubicazioni</param>
    ''' <param name="FiltroPresenzaUbicazione">True=Verranno prese in considerazione solo le righe con ubicazione settata, False verranno prese in considerazione solo le righe senza ubicazione, Neutral verranno prese in considerazione righe senza ubicazione e righe con qualsiasi ubicazione</param>
    Public Function RecuperaGiacenzeProdottoUbicazione(ByVal ListaProdotti As String, ByVal FiltroMagazzino As String, ByVal FiltroChiaveTestataLotto As Integer, ByVal FiltroChiaveLotto As Integer, ByVal FiltroUbicazione As String, ByVal FiltroPresenzaUbicazione As TelnoVan.TelnoVan.BooleanFilter, ByVal soloDisponibili As Boolean, Optional ByVal Tracciabilita As Boolean = True, Optional ByVal FiltroGruppoMagazzino As String = "") As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As Hashtable
            Dim Tran As OdbcTransaction = Nothing
            Result = RecuperaGiacenzeProdottoUbicazione(DBData, Tran, ListaProdotti, FiltroMagazzino, FiltroChiaveTestataLotto, FiltroChiaveLotto, FiltroUbicazione, FiltroPresenzaUbicazione, soloDisponibili, Tracciabilita, FiltroGruppoMagazzino)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

#End Region

End Class
