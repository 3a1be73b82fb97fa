Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports System.Data.Odbc
Imports System.IO
Imports Ionic.Zip


Partial Public Class FunzioniDocumentale

#Region "TipiDocDefault gestione"
    ''' <summary>
    ''' Restituisce la riga dell tabella associata alla Causale o al TipoCausale
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBTran"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="CodCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <returns>
    '''restituisce la riga, se trovata con questa logica
    '''Se cerco per CodCausale e TipoCausale
    '''Restituisce la riga con entrambi i dati
    '''se non trova nessuna riga restituisc Nothing
    '''Se cerca per TipoCausale
    '''Restituisce la prima riga correttamente caricata(in cui tipocausale=TipoCausale) e CodCausale vuoto
    '''e se non trova nessuna riga restituisce nothing
    '''</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCausaleTipiDoc(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal TipoCausale As String, ByVal CodCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As CausaliTipoDocDefault
        Try
            Dim StrSql As String
            StrSql = "SELECT * FROM pw_caustpdoc WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            StrSql += " AND (CODCAUSALE IS NULL OR CODCAUSALE=''"
            If CodCausale <> "" Then
                StrSql += " OR CODCAUSALE='" & Utility.ValidateString(CodCausale, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            End If
            StrSql += ")"

            StrSql += " AND (TIPOCAUSALE IS NULL OR TIPOCAUSALE=''"
            If TipoCausale <> "" Then
                StrSql += " OR TIPOCAUSALE=?"
            End If
            StrSql += ")"

            StrSql += " AND (CICLO IS NULL OR CICLO=" & Ciclo & ")"

            StrSql += " ORDER BY CODCAUSALE DESC, TIPOCAUSALE DESC, CICLO DESC"

            Dim Comando As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                Comando = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(StrSql, DBdata)
            End If
            If TipoCausale <> "" Then
                Comando.Parameters.AddWithValue("@TIPOCAUSALE", TipoCausale)
            End If
            Dim Leggi As OdbcDataReader = Comando.ExecuteReader
            Dim Tipo As New CausaliTipoDocDefault
            While Leggi.Read
                Tipo = RiempiStrutturaTipoDocDefault(Leggi)
                Exit While
            End While
            Leggi.Close()
            Return Tipo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserisce un record nella tabella associata
    ''' </summary>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <param name="OrdVen"></param>
    ''' <param name="AllVen"></param>
    ''' <param name="DDTVen"></param>
    ''' <param name="PKList"></param>
    ''' <param name="FatVen"></param>
    ''' <param name="FatPro"></param>
    ''' <param name="DichLEsp"></param>
    ''' <param name="OffVen"></param>
    ''' <param name="OrdAcq"></param>
    ''' <param name="OrdTer"></param>
    ''' <param name="DDTTra"></param>
    ''' <param name="DDTFor"></param>
    ''' <param name="DDTPod"></param>
    ''' <param name="FatFor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciCausaleTipiDocDefault(ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal OrdVen As String, ByVal AllVen As String, ByVal DDTVen As String, ByVal PKList As String, ByVal FatVen As String, ByVal FatPro As String, ByVal DichLEsp As String, ByVal OffVen As String, ByVal OrdAcq As String, ByVal OrdTer As String, ByVal DDTTra As String, ByVal DDTFor As String, ByVal DDTPod As String, ByVal FatFor As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Tran = DBData.BeginTransaction
            If Not InserisciCausaleTipiDocDefault(DBData, Tran, CodCausale, TipoCausale, Ciclo, OrdVen, AllVen, DDTVen, PKList, FatVen, FatPro, DichLEsp, OffVen, OrdAcq, OrdTer, DDTTra, DDTFor, DDTPod, FatFor) Then
                Throw New Exception("Er_InserisciCausaleTipiDocDefault_" & CodCausale & "_" & TipoCausale & "_" & Ciclo)
            End If
            Tran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce un record nella tabella associata
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <param name="OrdVen"></param>
    ''' <param name="AllVen"></param>
    ''' <param name="DDTVen"></param>
    ''' <param name="PKList"></param>
    ''' <param name="FatVen"></param>
    ''' <param name="FatPro"></param>
    ''' <param name="DichLEsp"></param>
    ''' <param name="OffVen"></param>
    ''' <param name="OrdAcq"></param>
    ''' <param name="OrdTer"></param>
    ''' <param name="DDTTra"></param>
    ''' <param name="DDTFor"></param>
    ''' <param name="DDTPod"></param>
    ''' <param name="FatFor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciCausaleTipiDocDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal OrdVen As String, ByVal AllVen As String, ByVal DDTVen As String, ByVal PKList As String, ByVal FatVen As String, ByVal FatPro As String, ByVal DichLEsp As String, ByVal OffVen As String, ByVal OrdAcq As String, ByVal OrdTer As String, ByVal DDTTra As String, ByVal DDTFor As String, ByVal DDTPod As String, ByVal FatFor As String) As Boolean
        Try
            Dim StrSql As String
            StrSql = "INSERT INTO pw_caustpdoc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            StrSql += "CODCAUSALE,TIPOCAUSALE,CICLO,ORDVEN,ALLVEN,DDTVEN,PKLIST,FATVEN,FATPRO,DICHLESP,OFFVEN,ORDACQ,ORDTER,DDTTRA,DDTFOR,FATFOR,DDTPOD)"
            StrSql = StrSql & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(CodCausale, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(TipoCausale, MatchType.Exact) & "',"
            StrSql = StrSql & Ciclo & ","
            StrSql = StrSql & "'" & Utility.ValidateString(OrdVen, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(AllVen, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(DDTVen, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(PKList, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(FatVen, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(FatPro, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(DichLEsp, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(OffVen, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(OrdAcq, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(OrdTer, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(DDTTra, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(DDTFor, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(FatFor, MatchType.Exact) & "',"
            StrSql = StrSql & "'" & Utility.ValidateString(DDTPod, MatchType.Exact) & "'"
            StrSql = StrSql & ")"
            Dim Scrivi As New OdbcCommand(StrSql, DBdata, DBdataTran)
            If Scrivi.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciCausaleTipiDocDefault")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un record nella tabella associata
    ''' </summary>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <param name="OrdVen"></param>
    ''' <param name="AllVen"></param>
    ''' <param name="DDTVen"></param>
    ''' <param name="PKList"></param>
    ''' <param name="FatVen"></param>
    ''' <param name="FatPro"></param>
    ''' <param name="DichLEsp"></param>
    ''' <param name="OffVen"></param>
    ''' <param name="OrdAcq"></param>
    ''' <param name="OrdTer"></param>
    ''' <param name="DDTTra"></param>
    ''' <param name="DDTFor"></param>
    ''' <param name="DDTPod"></param>
    ''' <param name="FatFor"></param>
    ''' <param name="OldCodCausale"></param>
    ''' <param name="OldTipoCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaCausaleTipiDocDefault(ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal OrdVen As String, ByVal AllVen As String, ByVal DDTVen As String, ByVal PKList As String, ByVal FatVen As String, ByVal FatPro As String, ByVal DichLEsp As String, ByVal OffVen As String, ByVal OrdAcq As String, ByVal OrdTer As String, ByVal DDTTra As String, ByVal DDTFor As String, ByVal DDTPod As String, ByVal FatFor As String, ByVal OldCodCausale As String, ByVal OldTipoCausale As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Tran = DBdata.BeginTransaction
            If Not ModificaCausaleTipiDocDefault(DBdata, Tran, CodCausale, TipoCausale, Ciclo, OrdVen, AllVen, DDTVen, PKList, FatVen, FatPro, DichLEsp, OffVen, OrdAcq, OrdTer, DDTTra, DDTFor, DDTPod, FatFor, OldCodCausale, OldTipoCausale) Then
                Throw New Exception("Er_ModificaCausaleTipiDocDefault_" & CodCausale & "_" & TipoCausale & "_" & Ciclo)
            End If
            Tran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Modifica un record nella tabella associata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <param name="OrdVen"></param>
    ''' <param name="AllVen"></param>
    ''' <param name="DDTVen"></param>
    ''' <param name="PKList"></param>
    ''' <param name="FatVen"></param>
    ''' <param name="FatPro"></param>
    ''' <param name="DichLEsp"></param>
    ''' <param name="OffVen"></param>
    ''' <param name="OrdAcq"></param>
    ''' <param name="OrdTer"></param>
    ''' <param name="DDTTra"></param>
    ''' <param name="DDTFor"></param>
    ''' <param name="DDTPod"></param>
    ''' <param name="FatFor"></param>
    ''' <param name="OldCodCausale"></param>
    ''' <param name="OldTipoCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaCausaleTipiDocDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal OrdVen As String, ByVal AllVen As String, ByVal DDTVen As String, ByVal PKList As String, ByVal FatVen As String, ByVal FatPro As String, ByVal DichLEsp As String, ByVal OffVen As String, ByVal OrdAcq As String, ByVal OrdTer As String, ByVal DDTTra As String, ByVal DDTFor As String, ByVal DDTPod As String, ByVal FatFor As String, ByVal OldCodCausale As String, ByVal OldTipoCausale As String) As Boolean
        Try
            Dim StrSql As String
            StrSql = "UPDATE pw_caustpdoc SET "
            StrSql = StrSql & "PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & "PWUTENTE='" & Login.Utente & "',"
            StrSql = StrSql & "PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StrSql = StrSql & "DITTA='" & Login.Azienda & "',"
            StrSql = StrSql & "CODCAUSALE=?,"
            StrSql = StrSql & "TIPOCAUSALE=?,"
            StrSql = StrSql & "ORDVEN=?,"
            StrSql = StrSql & "ALLVEN=?,"
            StrSql = StrSql & "DDTVEN=?,"
            StrSql = StrSql & "PKLIST=?,"
            StrSql = StrSql & "FATVEN=?,"
            StrSql = StrSql & "FATPRO=?,"
            StrSql = StrSql & "DICHLESP=?,"
            StrSql = StrSql & "OFFVEN=?,"
            StrSql = StrSql & "ORDACQ=?,"
            StrSql = StrSql & "ORDTER=?,"
            StrSql = StrSql & "DDTTRA=?,"
            StrSql = StrSql & "DDTFOR=?,"
            StrSql = StrSql & "FATFOR=?,"
            StrSql = StrSql & "DDTPOD=?"
            StrSql = StrSql & " WHERE CODCAUSALE=?"
            StrSql = StrSql & " AND TIPOCAUSALE=?"
            StrSql = StrSql & " AND CICLO=" & Ciclo
            Dim Scrivi As New OdbcCommand(StrSql, DBdata, DBdataTran)
            Scrivi.Parameters.AddWithValue("@CODCAUSALE", CodCausale & "")
            Scrivi.Parameters.AddWithValue("@TIPOCAUSALE", TipoCausale & "")
            Scrivi.Parameters.AddWithValue("@ORDVEN", OrdVen & "")
            Scrivi.Parameters.AddWithValue("@ALLVEN", AllVen & "")
            Scrivi.Parameters.AddWithValue("@DDTVEN", DDTVen & "")
            Scrivi.Parameters.AddWithValue("@PKLIST", PKList & "")
            Scrivi.Parameters.AddWithValue("@FATVEN", FatVen & "")
            Scrivi.Parameters.AddWithValue("@FATPRO", FatPro & "")
            Scrivi.Parameters.AddWithValue("@DICHLESP", DichLEsp & "")
            Scrivi.Parameters.AddWithValue("@OFFVEN", OffVen & "")
            Scrivi.Parameters.AddWithValue("@ORDACQ", OrdAcq & "")
            Scrivi.Parameters.AddWithValue("@ORDTER", OrdTer & "")
            Scrivi.Parameters.AddWithValue("@DDTTRA", DDTTra & "")
            Scrivi.Parameters.AddWithValue("@DDTFOR", DDTFor & "")
            Scrivi.Parameters.AddWithValue("@FATFOR", FatFor & "")
            Scrivi.Parameters.AddWithValue("@DDTPOD", DDTPod & "")
            Scrivi.Parameters.AddWithValue("@OLDCODCAUSALE", OldCodCausale & "")
            Scrivi.Parameters.AddWithValue("@OLDTIPOCAUSALE", OldTipoCausale & "")
            If Scrivi.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaCausaleTipiDocDefault")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un record nella tabella associata
    ''' </summary>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaCausaleTipiDocDefault(ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Dim DBdata As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Tran = DBdata.BeginTransaction
            If Not EliminaCausaleTipiDocDefault(DBdata, Tran, CodCausale, TipoCausale, Ciclo) Then
                Throw New Exception("Er_EliminaCausaleTipiDocDefault_" & CodCausale & "_" & TipoCausale & "_" & Ciclo)
            End If
            Tran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un record nella tabella associata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaCausaleTipiDocDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Try
            Dim Where As New Collections.Specialized.StringCollection
            Where.Add("CODCAUSALE='" & Utility.ValidateString(CodCausale, MatchType.Exact) & "'")
            Where.Add("TIPOCAUSALE='" & Utility.ValidateString(TipoCausale, MatchType.Exact) & "'")
            Where.Add("CICLO=" & Ciclo)
            If Utility.DeleteRecord(DBdata, DBdataTran, "pw_caustpdoc", Where, True) <> 1 Then
                Throw New Exception("Er_EliminaCausaleTipiDocDefault_" & CodCausale & "_" & TipoCausale & "_" & Ciclo)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Verifica la presenza del record nella tabella associata
    ''' </summary>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PresenzaCausaleTipiDocDefault(ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim trovato As Boolean
            Dim DBTran As OdbcTransaction = Nothing
            trovato = PresenzaCausaleTipiDocDefault(DBdata, DBTran, CodCausale, TipoCausale, Ciclo)
            DBdata.Close()
            Return trovato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Verifica la presenza del record nella tabella associata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PresenzaCausaleTipiDocDefault(ByRef DBdata As OdbcConnection, ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Try
            Dim DBTran As OdbcTransaction = Nothing
            Return PresenzaCausaleTipiDocDefault(DBdata, DBTran, CodCausale, TipoCausale, Ciclo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Verifica la presenza del record nella tabella associata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodCausale"></param>
    ''' <param name="TipoCausale"></param>
    ''' <param name="Ciclo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PresenzaCausaleTipiDocDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodCausale As String, ByVal TipoCausale As String, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Try
            Dim StrSql As String = "SELECT * FROM pw_caustpdoc WHERE CODCAUSALE=? AND TIPOCAUSALE=? AND CICLO=" & Ciclo
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(StrSql, DBdata)
            Else
                Comando = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@CODCAUSALE", CodCausale & "")
            Comando.Parameters.AddWithValue("@TIPOCAUSALE", TipoCausale & "")
            Dim Adapter As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)

            If Tabella.Rows.Count = 1 Then
                Return True
            Else
                If Tabella.Rows.Count = 0 Then
                    Return False
                Else
                    Throw New Exception("er_PresenzaCausaleTipiDocDefault_" & CodCausale & "_" & TipoCausale & "_" & Ciclo)
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Archivio Documenti"
    ''' <summary>
    ''' Genera un zip su disco con tutti i documenti in dt_arch relativi al TipoDoc e alle date da (se definita)
    ''' </summary>
    ''' <param name="TipoDoc">dt_arch.TIPO su cui filtrara' la query</param>
    ''' <param name="Mime">dt_arch.MIME su cui filtrare la query</param>
    ''' <param name="DataDa">Data di inizio se valorizzata filtrera' solo i records >= DataDa</param>
    ''' <param name="DataA">Data di Fine se valorizzata filtrera' solo i records <= DataA</param>
    ''' <returns>Restituisce il path e nome file su disco del file zip, se ci sono stati errori o file non trovati restituisce stringa vuota</returns>
    ''' <remarks>I File possono essere definiti in dt_arch come path assoluti o relative o su database o configurati in PwArchivio</remarks>
    Public Function GeneraZipDocumenti(ByVal TipoDoc As String, ByVal Mime As String, ByVal DataDa As String, ByVal DataA As String) As String
        'Richiede una connection al DatabaseAzienda

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Esito As String
            Dim DBTran As OdbcTransaction = Nothing
            Esito = GeneraZipDocumenti(DBdata, DBTran, TipoDoc, Mime, DataDa, DataA)
            DBdata.Close()
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function GeneraZipDocumenti(ByRef DBData As OdbcConnection, ByVal TipoDoc As String, ByVal Mime As String, ByVal DataDa As String, ByVal DataA As String) As String
        Try
            Dim DBTran As OdbcTransaction = Nothing
            Return GeneraZipDocumenti(DBData, DBTran, TipoDoc, Mime, DataDa, DataA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Genera un zip su disco con tutti i documenti in dt_arch relativi al TipoDoc e alle date da (se definita)
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="TipoDoc">dt_arch.TIPO su cui filtrara' la query</param>
    ''' <param name="Mime">dt_arch.MIME su cui filtrare la query</param>
    ''' <param name="DataDa">Data di inizio filtra records >= DataDa</param>
    ''' <param name="DataA">Data di fine filtra records <= DataA</param>
    ''' <returns>Restituisce il path e nome file su disco del file zip, se ci sono stati errori o file non trovati restituisce stringa vuota</returns>
    ''' <remarks></remarks>
    Public Function GeneraZipDocumenti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoDoc As String, ByVal Mime As String, ByVal DataDa As String, ByVal DataA As String) As String
        Dim ZipName As String = ""

        Try

            'Recupera la lista dei files da includere nel file Zip
            Dim StrSql As String = "SELECT * FROM dt_arch"
            StrSql = StrSql & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StrSql = StrSql & " AND TIPO = '" & Utility.ValidateString((TipoDoc & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            If (Mime & "").Trim <> "" Then
                StrSql = StrSql & " AND MIME = '" & Utility.ValidateString((Mime & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            End If
            If Utility.IsDate((DataDa & "").Trim) Then
                StrSql = StrSql & " AND DATA >= " & DataDa
            End If
            If Utility.IsDate((DataA & "").Trim) Then
                StrSql = StrSql & " AND DATA <= " & DataA
            End If

            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StrSql, DBData)
            Else
                Comando = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            Dim ADPT As New OdbcDataAdapter(Comando)
            Dim DTListaDocumenti As New DataTable
            ADPT.Fill(DTListaDocumenti)
            Dim MyEnumeratorListaDocumenti As IEnumerator(Of DataRow) = DTListaDocumenti.Rows.GetEnumerator


            'Crea il file Zip
            ZipName = Utility.CreatePath(TypePath.PathGenericFile, "GENERIC", "", "", 0, "") & "\ArchivioDocumenti_" & Date.Now.ToString("yyyyMMddHHmmss") & ".zip"
            If File.Exists((ZipName & "").Trim) Then File.Delete((ZipName & "").Trim)
            Using Zipf As New ZipFile
                Zipf.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression

                'Dichiara le variabili dentro la using Zipf per liberare al meglio ram
                Dim CurrFile As String = ""
                Dim ListaFiles As New Hashtable
                Dim CurrDoc As New DocumentProperty
                'Popola il file Zip
                While MyEnumeratorListaDocumenti.MoveNext
                    CurrDoc = ProprietaDocumento(DBData, DBDataTran, MyEnumeratorListaDocumenti.Current("CODICE"))
                    If CurrDoc.Codice <= 0 Then
                        Throw New Exception("er_ProprietaDocumento_" & MyEnumeratorListaDocumenti.Current("CODICE"))
                    End If

                    If CurrDoc.Exists(Login) Then

                        'Recupera il file del documento, se c'e'
                        Dim NomeFile As String = ""
                        Dim Stream As MemoryStream = RecuperaFileStream(CurrDoc, NomeFile)
                        If Stream Is Nothing Then
                            Throw New Exception("er_RecuperaFileStream_" & CurrDoc.Codice)
                        End If
                        'Inserisce il file nello zip
                        Dim NomeFileZip As String = ""
                        If (MyEnumeratorListaDocumenti.Current("ELEINTESTATARIO") & "").ToString.Trim <> "" Then
                            NomeFileZip &= MyEnumeratorListaDocumenti.Current("ELEINTESTATARIO") & "_"
                        End If
                        If (MyEnumeratorListaDocumenti.Current("NUMERO") & "").ToString.Trim <> "" Then
                            NomeFileZip &= Utility.ValidateString((MyEnumeratorListaDocumenti.Current("NUMERO") & "").ToString.Trim, TelnoVan.TelnoVan.MatchType.Name) & "_"
                        End If
                        NomeFileZip &= NomeFile

                        If ListaFiles.ContainsKey(NomeFileZip) Then
                            Dim PuntoEstensione As Integer = NomeFileZip.Trim.LastIndexOf(".")
                            Dim NewNomeFileZip As String
                            If PuntoEstensione > 0 Then
                                NewNomeFileZip = NomeFileZip.Trim.Substring(0, PuntoEstensione) & "(" & ListaFiles(NomeFileZip) & ")" & NomeFileZip.Trim.Substring(PuntoEstensione)
                            Else
                                NewNomeFileZip = NomeFileZip.Trim & "(" & ListaFiles(NomeFileZip) & ")"
                            End If
                            ListaFiles(NomeFileZip) += 1
                            NomeFileZip = NewNomeFileZip
                        Else
                            ListaFiles.Add(NomeFileZip, 1)
                        End If
                        Zipf.AddEntry(NomeFileZip, Stream)

                    End If

                End While

                Zipf.Save((ZipName & "").Trim)
                Zipf.Dispose()
            End Using


            Return ZipName

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Scarica il file da database richiamando 
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Doc">Documento da cercare</param>
    ''' <returns>Path e nome file su disco da usare per scaricare o eseguire il file.
    ''' Se c'e' stato un problema restituisce stringa vuota.
    ''' Se non sa dove cercare il file o se il file non esiste restituisce stringa vuota
    ''' Se serve ul file va cancellato manualmente se non piu' utile
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GeneraUrlFile(ByRef DBData As OdbcConnection, ByRef Doc As DocumentProperty) As String
        Try
            Dim DBTran As OdbcTransaction = Nothing
            Return GeneraUrlFile(DBData, DBTran, Doc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Scarica il file da database richiamando 
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Doc">Documento da cercare</param>
    ''' <returns>Path e nome file su disco da usare per scaricare o eseguire il file.
    ''' Se c'e' stato un problema restituisce stringa vuota.
    ''' Se non sa dove cercare il file o se il file non esiste restituisce stringa vuota
    ''' Se serve ul file va cancellato manualmente se non piu' utile
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GeneraUrlFile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef Doc As DocumentProperty) As String
        Try
            Dim F As New FunzioniDocumentale(Login)
            Dim FilePath As String = ""

            Select Case Doc.TipoPercorso
                Case TipoPercorso.Assoluto
                    If Doc.File <> "" Then
                        If System.IO.File.Exists(Doc.File) Then
                            FilePath &= Doc.File.ToString.Trim
                        End If
                    End If
                Case TipoPercorso.Relativo
                    If Doc.File <> "" Then
                        If System.IO.File.Exists(Login.RootPath & "/" & Doc.File) Then
                            FilePath = Login.RootPath & "/" & Doc.File.ToString.Trim
                        End If
                    End If
                Case TipoPercorso.Database
                    Dim FileName As String = Doc.File
                    Dim TempFile As String = Utility.CreatePath(TypePath.PathGenericFile, "GENERIC", "", "", 0, "") & FileName
                    If System.IO.File.Exists(TempFile) Then System.IO.File.Delete(TempFile)
                    If Not F.RecuperaFileFromDatabase(Doc.Codice, TempFile) Then
                        Throw New Exception("er_RecuperaFileFromDatabase")
                    End If
                    FilePath = TempFile
                Case TipoPercorso.PWArchivio
                    Dim TempFile As String = F.RecuperaFileFromPWArchivio(Doc)
                    If (TempFile & "").Trim = "" Then
                        Throw New Exception("er_RecuperaFileFromPWArchivio_" & Doc.Codice)
                    End If
                    FilePath = TempFile
            End Select

            Return FilePath

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function


#End Region

#Region "Funzioni Ausiliarie Getion Documenti"
    ''' <summary>
    ''' Carica l'elenco dei differnti Mime file in dt_arch
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaDistinctListaMime() As System.Collections.Generic.List(Of String)
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista As System.Collections.Generic.List(Of String)
            Dim DBTran As OdbcTransaction = Nothing
            Lista = RecuperaDistinctListaMime(DBData, DBTran)
            DBData.Close()
            Return Lista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Carica l'elenco dei differnti Mime file in dt_arch
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaDistinctListaMime(ByRef DBData As OdbcConnection) As System.Collections.Generic.List(Of String)
        Try

            Dim DBTran As OdbcTransaction = Nothing
            Return RecuperaDistinctListaMime(DBData, DBTran)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function


#End Region

End Class
