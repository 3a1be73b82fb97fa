Imports TelnoVan.TelnoVan
Imports System.data.Odbc
Imports System.IO
Imports System.Drawing
Imports Siberix.ReportWriter

Partial Public Class FunzioniCalendario

    '***********************************************************
    'Strutture di dati
    '***********************************************************

    ''' <summary>
    ''' Struttura che contiene la definizione di una festività
    ''' </summary>
    <Serializable()> _
    Public Structure Festivita
        Public Chiave As Integer

        ''' <summary>
        ''' Tipo di festività (Annuale, Variabile, Ferie)
        ''' </summary>
        Public Tipo As TipoFestivita

        ''' <summary>
        ''' Restituisce la proprità Data della festività espressa in forma numerica AAAAMMGG
        ''' Il campo Data è utilizzata solo per le festività di tipo Variabile o Ferie e per le festività 
        ''' annuali trasferite nel corso dell'anno per celebrarla in un giorno fisso
        ''' Se ad esempio l'8 Dicembre cade di Sabato, allora questa festività viene ricelebrata il lunedi successivo
        ''' In tal caso il lunedi successivo diventa un festività e va memorizzata la data in questo formato
        ''' </summary>
        Public Data As Integer

        ''' <summary>
        ''' Giorni di festività Annuale e Variabile (un numero da 1 a 31)
        ''' </summary>
        Public Giorno As Integer

        ''' <summary>
        ''' Mese di festività Annuale e Variabile (mumero da 1 a 12)
        ''' </summary>
        Public Mese As Integer

        ''' <summary>
        ''' Descrizione
        ''' </summary>
        Public Descrizione As String
    End Structure

    ''' <summary>
    ''' Enumerativo che definisce le tipologie di festività
    ''' - Annuale: rappresenta una data fissa nel corso dell'anno, solo i campi Giorno e Mese sono indicati
    '''            La Descrizione della festività è facoltativa.
    ''' - Variabile: si configura come Annuale ma sarà memorizzato anche un anno.
    '''              Il campo Anno deve essere specificato in fase di richiesta informazioni sulla festività
    '''              La Descrizione della festività è facoltativa.
    ''' - Ferie: rappresentano un periodo vacanza (non Festivo) ma non lavorativo. Il campo Data e Descrizione sono specificati per 
    '''          identificare l'appartenenza al periodo ferie, per cui giorno e mese non sono valorizzati
    '''          La Descrizione della festività è obbligatoria.
    ''' </summary>
    <Serializable()> _
    Public Enum TipoFestivita
        ''' <summary>
        ''' Festività fissa nel corso dell'anno in un particolare giorno e mese (es: 8/12)
        ''' </summary>
        Annuale

        ''' <summary>
        ''' Festività che cambiano giorno e mese in base all'anno (es: Natale seguito da Santo Stefano)
        ''' </summary>
        Variabile

        ''' <summary>
        ''' Periodo di ferie
        ''' </summary>
        Ferie
        NonSpecificato = Annuale
        Ricorrente = Annuale
        FestivitaFissa = Annuale
        Festivita = Variabile
        Reperibilita = 3
    End Enum

#Region "allegati"
    ''' <summary>
    ''' Struttura che contiene la definizione di un allegato ad un evento di calendario
    ''' </summary>
    <Serializable()> _
    Public Structure AllegatoEvento
        ''' <summary>
        ''' Chiave dell'allegato
        ''' </summary>
        Public Chiave As Integer

        ''' <summary>
        ''' Chiave dell'evento al quale è associato il documento
        ''' </summary>
        Public ChiaveEvento As String

        ''' <summary>
        ''' Riferimento al codice documento nella tabella dei documenti
        ''' </summary>
        Public CodiceDocumento As Integer

        ''' <summary>
        ''' Desrizione dell'allegato
        ''' </summary>
        Public Descrizione As String

        Public TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Permette di recuperare un allegato all'evento, restituendolo con le informazioni del file allegato
    ''' </summary>
    ''' <param name="DBdata">Riferimento alla connessione aperta sul database aziendale</param>
    ''' <param name="DBdataTran">>Riferimento alla connessione aperta sul database aziendale</param>
    Public Function RecuperaListaAllegatiEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEvento As Integer, Optional ByVal TipoDocumento As String = Nothing, Optional TipoImmagine As String = Nothing) As ArrayList
        Try
            Dim ListaAllegati As New ArrayList
            Dim SQL As String
            SQL = "SELECT * FROM dt_calendar_even_all WHERE CHIAVEEVENTO=" & KEvento
            If TipoDocumento IsNot Nothing Then
                SQL = SQL & " AND TIPODOCUMENTO=?"
            End If
            If TipoImmagine IsNot Nothing Then
                SQL = SQL & " AND TIPOIMMAGINE=?"
            End If
            Dim Listacomm As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                Listacomm = New OdbcCommand(SQL, DBdata)
            Else
                Listacomm = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            If TipoDocumento IsNot Nothing Then Listacomm.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            If TipoImmagine IsNot Nothing Then Listacomm.Parameters.AddWithValue("@TIPOIMMAGINE", TipoImmagine)
            Dim ListaAdapter As New OdbcDataAdapter(Listacomm)
            Dim RigheDati As New DataTable
            ListaAdapter.Fill(RigheDati)
            Dim Riga As DataRow
            For Each Riga In RigheDati.Rows
                Dim NewAllegato As New AllegatoEvento
                NewAllegato.Chiave = Riga("CHIAVE")
                NewAllegato.ChiaveEvento = Riga("CHIAVEEVENTO")
                NewAllegato.CodiceDocumento = Riga("CODICEDOCUMENTO")
                NewAllegato.Descrizione = Riga("DESCRIZIONE")
                NewAllegato.TipoDocumento = Riga("TIPODOCUMENTO")
                ListaAllegati.Add(NewAllegato)
            Next
            Return ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Permette di inserire un allegato ad un evento del calendario, accettando i dati del file allegato
    ''' </summary>
    ''' <param name="kEvento">Chiave dell'evento al quale dovrebbe essere associato l'allegato</param>
    ''' <param name="OriginalUploadedFile">Nome originale del file</param>
    ''' <param name="FileTemporaneo">Nome del file temporaneo all'intenro della cartella Documenti del tab chiamante (Calendario)</param>
    ''' <returns>Restituisce la chiave dell'allegato così come è stata inserita</returns>
    Public Function InserisciAllegatoEvento(ByVal kEvento As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Int32
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Dim dbArchivio As New OdbcConnection
        Dim dbArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            dbArchivio.ConnectionString = Login.DBArchivioString
            dbArchivio.Open()
            dbArchivioTran = dbArchivio.BeginTransaction

            Dim Result As Int32 = InserisciAllegatoEvento(DBData, DbDataTran, dbArchivio, dbArchivioTran, kEvento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)
            If Result <= 0 Then Throw New Exception("er_InserisciAllegatoEvento")
            dbArchivioTran.Commit()
            dbArchivioTran = Nothing
            DbDataTran.Commit()
            dbArchivio.Close()
            DBData.Close()
            Return Result
        Catch ex As Exception
            If dbArchivioTran IsNot Nothing Then dbArchivioTran.Rollback()
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If dbArchivio.State <> ConnectionState.Closed Then dbArchivio.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Permette di inserire un allegato ad un evento del calendario, accettando i dati del file allegato
    ''' </summary>
    ''' <param name="DBdata">Riferimento al db aziendale</param>
    ''' <param name="DBdataTran">Riferimento al db aziendale usato in transazione</param>
    ''' <param name="DBArchivio">Riferimento al db archivio</param>
    ''' <param name="DBArchivioTran">Riferimento al db archivio usato in trazaniozne</param>
    ''' <param name="kEvento">Chiave dell'evento al quale dovrebbe essere associato l'allegato</param>
    ''' <param name="OriginalUploadedFile">Nome originale del file</param>
    ''' <param name="FileTemporaneo">Nome del file temporaneo all'intenro della cartella Documenti del tab chiamante (Calendario)</param>
    ''' <returns>Restituisce la chiave dell'allegato così come è stata inserita</returns>
    Public Function InserisciAllegatoEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal kEvento As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Int32
        Try
            Dim Doccumentale As New FunzioniDocumentale(Login)
            Dim Estensione As String
            Dim NomeFIleOriginale As String = OriginalUploadedFile & ""
            Estensione = ""
            If NomeFIleOriginale.LastIndexOf(".") > NomeFIleOriginale.LastIndexOf("\") Then Estensione = NomeFIleOriginale.Substring(NomeFIleOriginale.LastIndexOf("."), NomeFIleOriginale.Length - NomeFIleOriginale.LastIndexOf("."))
            Dim NomeFileSenzaEstensione As String = NomeFIleOriginale.ToString.Substring(NomeFIleOriginale.LastIndexOf("\") + 1)
            Dim NomeTemporaneoFile As String = Utility.DecryptData(FileTemporaneo)

            'Salvo Il Documento
            Dim descrizione As String = "Allegato Appuntamento"
            If (DescrizioneAllegato & "").Trim <> "" Then
                descrizione = DescrizioneAllegato
            End If
            Dim CodiceDocumento As Long = Doccumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileSenzaEstensione, NomeTemporaneoFile, 0, descrizione, TipoDocumento & "", NumeroDocumento, "CAEV", kEvento, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")
            'se il documento è salvato, inserisco nella raccolta
            Return InserisciAllegatoEvento_dati(DBdata, DBdataTran, kEvento, CodiceDocumento, DescrizioneAllegato, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Permette di aggiungere un riferimento al file nell'evento di calendario
    ''' </summary>
    Public Function InserisciAllegatoEvento_dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kEvento As String, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Int32
        Try
            Dim keyInserita As Integer = 1
            Dim SQL As String
            Dim Monco_Result As String
            SQL = "SELECT MAX(CHIAVE) FROM dt_calendar_even_all"
            Monco_Result = New OdbcCommand(SQL, DBdata, DBdataTran).ExecuteScalar & ""
            If Monco_Result <> "" Then
                keyInserita = Integer.Parse(Monco_Result) + 1
            End If
            SQL = "INSERT INTO dt_calendar_even_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE"
            SQL &= ",CHIAVEEVENTO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            SQL &= " VALUES(0,'','',"
            SQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQL &= "'" & Login.Azienda & "','',"
            SQL &= keyInserita & ","
            SQL &= "?,"
            SQL &= CodiceDocumento & ","
            SQL &= "?,"
            SQL &= "?)"
            Dim Command As New OdbcCommand(SQL, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@CHIAVEEVENTO", kEvento & "")
            Command.Parameters.AddWithValue("@DESCRIZIONE", DescrizioneAllegato & "")
            Command.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento & "")
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscirigaallegato")
            Return keyInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Permette di modificare un allegato dell'Evento
    ''' </summary>
    ''' <param name="ChiaveAllegato">Chiave dell'Allegato da modificare</param>
    ''' <returns>TRUE se Ok, FALSE altrimenti</returns>
    Public Function ModificaAllegatoEvento(ByVal ChiaveAllegato As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If ModificaAllegatoEvento(DBData, DBdataTran, DBArchivio, DBArchivioTran, ChiaveAllegato, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) = False Then Throw New Exception("er_ModificaAllegato")

            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di modificare un allegato dell'Evento
    ''' </summary>
    ''' <param name="DBdata">Riferimento al DB Azienda</param>
    ''' <param name="DBdataTran">Riferimento al DB Azienda transazionato</param>
    ''' <param name="DBArchivio">Riferimento al DB Archivio</param>
    ''' <param name="DBArchivioTran">Riferimento al DB Archvito transazionato</param>
    ''' <param name="ChiaveAllegato">Chiave dell'Allegato da modificare</param>
    ''' <param name="DescrizioneAllegato">Descrizione dell'allegato</param>
    ''' <param name="NumeroDocumento">Numero Documento</param>
    ''' <param name="DataDocumento">Data Docuemento in formato Numerico</param>
    ''' <param name="TipoDocumento">Chiave della TAb Tipo Documento</param>
    Public Function ModificaAllegatoEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try
            Return ModificaAllegatoEvento(DBdata, DBdataTran, ChiaveAllegato, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permette di modificare un allegato dell'Evento
    ''' </summary>
    ''' <param name="DBdata">Riferimento al DB Azienda</param>
    ''' <param name="DBdataTran">Riferimento al DB Azienda transazionato</param>
    ''' <param name="ChiaveAllegato">Chiave dell'Allegato da modificare</param>
    ''' <param name="Descrizione">Descrizione dell'allegato</param>
    ''' <param name="Numero">Numero Documento</param>
    ''' <param name="Data">Data Docuemento in formato Numerico</param>
    ''' <param name="Tipo">Chiave della TAb Tipo Documento</param>
    Public Function ModificaAllegatoEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim AllegatoEvento As AllegatoEvento = RecuperaAllegatoEvento(DBdata, DBdataTran, ChiaveAllegato)
            If AllegatoEvento.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegatoEvento_" & ChiaveAllegato)

            'modifica del documento collegato
            Dim Doccumentale As New FunzioniDocumentale(Login)

            Dim SQL As String

            SQL = "UPDATE dt_calendar_even_all SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE='" & Login.Utente & "',"
            SQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQL &= " DESCRIZIONE=?,"
            SQL &= " TIPODOCUMENTO=?"
            SQL &= " WHERE CHIAVE = " & ChiaveAllegato

            Dim command As New OdbcCommand(SQL, DBdata, DBdataTran)
            command.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            command.Parameters.AddWithValue("@TIPODOCUMENTO", Tipo & "")
            If command.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificarigaallegato")

            If Doccumentale.ModificaAttributiFile(DBdata, DBdataTran, AllegatoEvento.CodiceDocumento, Tipo, Numero, Data, Descrizione, "", 0) = False Then Throw New Exception("er_ModificaAttributiFile_" & AllegatoEvento.CodiceDocumento)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permette di cancellare l'allegato dal DB e cancellare il documento collegato
    ''' </summary>
    Public Function EliminaAllegatoEvento(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaAllegatoEvento(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave) = False Then Throw New Exception("er_EliminaAllegato_" & Chiave)

            DBArchivioTran.Commit()
            DBArchivioTran = Nothing
            DBdataTran.Commit()
            DBArchivio.Close()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di cancellare l'allegato dal DB e cancellare il documento collegato
    ''' </summary>
    ''' <param name="DBdata">Riferimento al DB Azienda</param>
    ''' <param name="DBdataTran">Riferimento al DB Azienda</param>
    ''' <param name="DBArchivio">Riferimento al DB Archivio</param>
    ''' <param name="DBArchivioTran">Riferimento al DB Archivio</param>
    ''' <param name="Chiave">Chiave dell'Allegato</param>
    Public Function EliminaAllegatoEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim AllegatoEvento As AllegatoEvento = RecuperaAllegatoEvento(DBdata, DBdataTran, Chiave)
            If AllegatoEvento.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato_" & Chiave)

            If EliminaAllegatoEvento(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoEvento) = False Then Throw New Exception("er_EliminaAllegatoEvento_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permette di cancellare l'allegato dal DB e cancellare il documento collegato
    ''' </summary>
    ''' <param name="DBdata">Riferimento al DB Azienda</param>
    ''' <param name="DBdataTran">Riferimento al DB Azienda</param>
    ''' <param name="DBArchivio">Riferimento al DB Archivio</param>
    ''' <param name="DBArchivioTran">Riferimento al DB Archivio</param>
    ''' <param name="Allegato">Struttura che definisce l'Allegato</param>
    Public Function EliminaAllegatoEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Allegato As AllegatoEvento) As Boolean
        Try
            Dim conditions As New System.Collections.Specialized.StringCollection
            conditions.Add("CHIAVE=" & Allegato.Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_calendar_even_all", conditions, True) <= 0 Then Throw New Exception("er_EliminaAllegato")

            Dim Doccumentale As New FunzioniDocumentale(Login)
            If Doccumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) = False Then Throw New Exception("er_EliminaAllegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Funzioni sulle festività"
    ''' <summary>
    ''' Riempie una struttura di tipo Festività con i dati presi dal database
    ''' </summary>
    Private Function RiempiStrutturaFestivita(ByVal RigheDati As IEnumerator) As Festivita
        Try
            Dim TempFest As New Festivita
            TempFest.Chiave = RigheDati.Current("CHIAVE")
            Select Case (RigheDati.Current("TIPOFESTIVITA") & "").Trim.ToUpper
                Case "A" : TempFest.Tipo = TipoFestivita.Annuale
                Case "V" : TempFest.Tipo = TipoFestivita.Variabile
                Case "F" : TempFest.Tipo = TipoFestivita.Ferie
            End Select
            TempFest.Data = RigheDati.Current("DATA")
            TempFest.Giorno = RigheDati.Current("GIORNO")
            TempFest.Mese = RigheDati.Current("MESE")
            TempFest.Descrizione = RigheDati.Current("DESCRIZIONE")
            Return TempFest
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare le festività di un preciso anno
    ''' </summary>
    ''' <param name="Anno">Anno di riferimento in formato numerico (es: 2006)</param>
    Public Function RecuperaFestivitaCalendario(ByVal Anno As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaFestivitaCalendario(DBdata, Nothing, Anno)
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
    ''' Permette di recuperare le festività di un preciso anno
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection aperto</param>
    ''' <param name="Anno">Anno di riferimento in formato numerico (es: 2006)</param>
    Public Function RecuperaFestivitaCalendario(ByRef DBdata As OdbcConnection, ByVal Anno As Integer) As ArrayList
        Try
            Return RecuperaFestivitaCalendario(DBdata, Nothing, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare le festività di un preciso anno
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection aperto</param>
    ''' <param name="DBdataTran">Oggetto Transaction aperto</param>
    ''' <param name="Anno">Anno di riferimento in formato numerico (es: 2006)</param>
    Public Function RecuperaFestivitaCalendario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Anno As Integer) As ArrayList
        Try
            Dim ListaFestivita As New ArrayList
            Dim SQL As String
            SQL = "SELECT * FROM dt_calendar_fest WHERE TIPOFESTIVITA='A' OR " & Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.Numeric, TelnoVan.TelnoVan.DatePart.Year) & "=" & Anno
            SQL &= "  ORDER BY TIPOFESTIVITA,MESE,GIORNO,DATA"
            Dim Listacomm As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                Listacomm = New OdbcCommand(SQL, DBdata)
            Else
                Listacomm = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim ListaAdapter As New OdbcDataAdapter(Listacomm)
            Dim RigheDati As New DataTable
            ListaAdapter.Fill(RigheDati)
            Dim Riga As IEnumerator = RigheDati.Rows.GetEnumerator
            While Riga.MoveNext = True
                ListaFestivita.Add(RiempiStrutturaFestivita(Riga))
            End While
            Return ListaFestivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di inserire una nuova festività in tabella
    ''' </summary>
    ''' <returns>Chiave della festività inserita</returns>
    Public Function InserisciFestivita(ByVal Tipo As TipoFestivita, ByVal Data As Integer, ByVal Giorno As Integer, ByVal Mese As Integer, ByVal Descrizione As String) As Int32
        Dim DBdata As New OdbcConnection
        Dim dbTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            dbTran = DBdata.BeginTransaction
            Dim Result As Int32 = InserisciFestivita(DBdata, dbTran, Tipo, Data, Giorno, Mese, Descrizione)
            If Result <= 0 Then Throw New Exception("er_InserisciImballo")
            dbTran.Commit()
            DBdata.Close()
            Return Result
        Catch ex As Exception
            If dbTran IsNot Nothing Then dbTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di inserire una nuova festività in tabella
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection aperto</param>
    ''' <param name="DBdataTran">Oggetto Transaction aperto</param>
    ''' <returns>Chiave della festività inserita</returns>
    Public Function InserisciFestivita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tipo As TipoFestivita, ByVal Data As Integer, ByVal Giorno As Integer, ByVal Mese As Integer, ByVal Descrizione As String) As Int32
        Try
            Return InserisciFestivita_Dati(DBdata, DBdataTran, Tipo, Data, Giorno, Mese, Descrizione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Permette di inserire una nuova festività in tabella
    ''' </summary>
    ''' <returns>Chiave dell'evento inserita</returns>
    Private Function InserisciFestivita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tipo As TipoFestivita, ByVal Data As Integer, ByVal Giorno As Integer, ByVal Mese As Integer, ByVal Descrizione As String) As Int32
        Try
            Dim keyInserita As Integer = 1
            Dim SQL As String
            Dim Monco_Result As String
            SQL = "SELECT MAX(CHIAVE) FROM dt_calendar_fest"
            Monco_Result = New OdbcCommand(SQL, DBdata, DBdataTran).ExecuteScalar & ""
            If Monco_Result <> "" Then
                keyInserita = Integer.Parse(Monco_Result) + 1
            End If
            SQL = "INSERT INTO dt_calendar_fest (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQL &= "TIPOFESTIVITA,DATA,GIORNO,MESE,DESCRIZIONE)"
            SQL &= " VALUES(0,'','',"
            SQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQL &= "'" & Utility.ValidateString(Login.Azienda, MatchType.Strip_injection) & "','',"
            SQL &= keyInserita & ","
            Select Case Tipo
                Case TipoFestivita.Annuale : SQL &= "'A',"
                Case TipoFestivita.Variabile : SQL &= "'V',"
                Case TipoFestivita.Ferie : SQL &= "'F',"
            End Select
            SQL &= Data & ","
            SQL &= Giorno & ","
            SQL &= Mese & ","
            SQL &= "?)"

            Dim Command As New OdbcCommand(SQL, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRilevazioneOre_Dati")
            Return keyInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Permette di eliminare una festivita nel database
    ''' </summary>
    Public Function EliminaFestivita(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If EliminaFestivita(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_EliminaFestivita")
            DBdataTran.Commit()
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
    ''' Permette di eliminare una festivita nel database
    ''' </summary>
    Public Function EliminaFestivita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim conditions As New System.Collections.Specialized.StringCollection
            conditions.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_calendar_fest", conditions, True) <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
