Imports System.Data.Odbc
Imports PWKernel.FunzioniPegasoWeb

Partial Public Class FunzioniElementi

#Region "Fidi"

    ''' <summary>
    ''' Restituisce una struttura ConfigBlocchiElemento che rappresenta la riga attuale su cui è posizionato
    ''' l'enumeratore dei dati.
    ''' <param name="RigheDati">Enumeratore di Righe restituito dalla query.</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function RiempiStrutturaConfigBlocchiElemento(ByVal RigheDati As IEnumerator) As ConfigBlocchiElemento
        Try
            ' The enumerator must already be on a row, meaning MoveNext returned True. Column
            ' values are converted late-bound. A value that does not convert to the property's
            ' type is logged, and Nothing is returned in place of the structure.
            Return New ConfigBlocchiElemento With {
                .DocDaBloc = RigheDati.Current("DOCDABLOC"),
                .TipoBloccoInsolvente = RigheDati.Current("TIPOBLOCINSO"),
                .TipoBloccoFido = RigheDati.Current("TIPOBLOCFIDO"),
                .ConsideraProgven = RigheDati.Current("CONSIDERAPROGVEN"),
                .ConsideraOrdVen = RigheDati.Current("CONSIDERAORDVEN"),
                .ConsideraOrdVenAll = RigheDati.Current("CONSIDERAORDVENALL"),
                .ConsideraDDtVenDaFatt = RigheDati.Current("CONSIDERADDTFATT")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco dei parametri di gestione fidi
    ''' </summary>
    Function PrelevaListaConfigBlocchiEle() As List(Of ConfigBlocchiElemento)
        ' Opens a connection for a single read. As in the other overloads in this class,
        ' errors are logged and Nothing is returned instead of an exception being thrown, so
        ' callers must check the result.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As List(Of ConfigBlocchiElemento) =
                PrelevaListaConfigBlocchiEle(DBdata, Nothing)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Finally also runs after the Return. This check closes the connection only on the
            ' error path, where it may still be open.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco dei parametri di gestione fidi
    ''' </summary>
    Function PrelevaListaConfigBlocchiEle(ByRef DBdata As OdbcConnection) As List(Of ConfigBlocchiElemento)
        Try
            Return PrelevaListaConfigBlocchiEle(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco dei parametri di gestione fidi
    ''' </summary>
    Function PrelevaListaConfigBlocchiEle(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As List(Of ConfigBlocchiElemento)
        Try
            Dim lista As New List(Of ConfigBlocchiElemento)

            ' Rows with an empty or null DITTA apply to every company and are returned
            ' together with this company's own rows. Rows with any STATO set are excluded.
            Dim SQLQuery As String = "SELECT * FROM pw_config_blkele WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLQuery, DBdata)
            Else
                DBCmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            ' Appending "" turns a Nothing company code into an empty string, so the parameter
            ' is never null.
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim oAdapter As New OdbcDataAdapter(DBCmd)
            Dim Tabella As New DataTable
            oAdapter.Fill(Tabella)
            Dim i As IEnumerator = Tabella.Rows.GetEnumerator
            Do While i.MoveNext
                ' A row that fails to convert is added as Nothing, so the list can hold
                ' Nothing entries alongside valid ones.
                lista.Add(RiempiStrutturaConfigBlocchiElemento(i))
            Loop
            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco dei parametri di gestione fidi
    ''' </summary>
    ''' <param name="TipoDoc">Se valorizzato restituisce solo il parametro relativo a quel tipo documento</param>
    Function PrelevaHashConfigBlocchiEle(Optional ByVal TipoDoc As String = "") As Dictionary(Of String, ConfigBlocchiElemento)
        ' Same read as the overloads below, on a connection opened and closed here.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As Dictionary(Of String, ConfigBlocchiElemento) =
                PrelevaHashConfigBlocchiEle(DBdata, Nothing, TipoDoc)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco dei parametri di gestione fidi
    ''' </summary>
    ''' <param name="TipoDoc">Se valorizzato restituisce solo il parametro relativo a quel tipo documento</param>
    Function PrelevaHashConfigBlocchiEle(ByRef DBdata As OdbcConnection, Optional ByVal TipoDoc As String = "") As Dictionary(Of String, ConfigBlocchiElemento)
        Try
            Return PrelevaHashConfigBlocchiEle(DBdata, Nothing, TipoDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'elenco dei parametri di gestione fidi
    ''' </summary>
    ''' <param name="TipoDoc">Se valorizzato restituisce solo il parametro relativo a quel tipo documento</param>
    Function PrelevaHashConfigBlocchiEle(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Optional ByVal TipoDoc As String = "") As Dictionary(Of String, ConfigBlocchiElemento)
        Try
            Dim Hash As New Dictionary(Of String, ConfigBlocchiElemento)

            Dim SQLQuery As String = "SELECT * FROM pw_config_blkele WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' A blank or whitespace-only TipoDoc drops the document-type filter and returns
            ' the settings for every type.
            If Trim(TipoDoc) <> "" Then
                SQLQuery &= " AND DOCDABLOC=?"
            End If
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLQuery, DBdata)
            Else
                DBCmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name. DITTA must be added before
            ' DOCDABLOC to match the order of the ? markers.
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Trim(TipoDoc) <> "" Then
                DBCmd.Parameters.AddWithValue("@DOCDABLOC", Trim(TipoDoc))
            End If
            Dim oAdapter As New OdbcDataAdapter(DBCmd)
            Dim Tabella As New DataTable
            oAdapter.Fill(Tabella)
            Dim i As IEnumerator = Tabella.Rows.GetEnumerator
            Do While i.MoveNext
                ' DOCDABLOC is the key. A document type configured both for all companies
                ' (empty or null DITTA) and for this company matches twice; the row of this
                ' company takes precedence over the one for all companies.
                If Hash.ContainsKey(i.Current("DOCDABLOC")) AndAlso i.Current("DITTA").ToString.Trim = "" Then Continue Do
                Hash(i.Current("DOCDABLOC")) = RiempiStrutturaConfigBlocchiElemento(i)
            Loop
            Return Hash

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calcola la stringa SQL di Tipo Documento da controllare in tempo reale nei confronti dell'anagrafica dei 
    ''' Parametri Finanziari. Viene ignorato il periodo di validità.
    ''' <param name="FunzioneDaControllare">Funzione che si vuole eseguire in un certo ambito</param>
    ''' <param name="TipoBlocco">Tipo di blocco che cambia a secondo della funzione richiesta</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function CalcolaTipiDocFidoTempoReale(ByVal FunzioneDaControllare As BloccoMov_Funzione, ByRef TipoBlocco As TelnoVan.TelnoVan.TipoBloccoMov) As String
        ' TipoBlocco is ByRef and passes through to the overload that sets it.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As String =
                CalcolaTipiDocFidoTempoReale(DBdata, FunzioneDaControllare, TipoBlocco)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Calcola la stringa SQL di Tipo Documento da controllare in tempo reale nei confronti dell'anagrafica dei 
    ''' Parametri Finanziari. Viene ignorato il periodo di validità.
    ''' <param name="FunzioneDaControllare">Funzione che si vuole eseguire in un certo ambito</param>
    ''' <param name="TipoBlocco">Tipo di blocco che cambia a secondo della funzione richiesta</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function CalcolaTipiDocFidoTempoReale(ByRef DBdata As OdbcConnection, ByVal FunzioneDaControllare As BloccoMov_Funzione, ByRef TipoBlocco As TelnoVan.TelnoVan.TipoBloccoMov) As String
        Try
            Return CalcolaTipiDocFidoTempoReale(DBdata, Nothing, FunzioneDaControllare, TipoBlocco)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calcola la stringa SQL di Tipo Documento da controllare in tempo reale nei confronti dell'anagrafica dei 
    ''' Parametri Finanziari. Viene ignorato il periodo di validità.
    ''' <param name="FunzioneDaControllare">Funzione che si vuole eseguire in un certo ambito</param>
    ''' <param name="TipoBlocco">Tipo di blocco che cambia a secondo della funzione richiesta</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function CalcolaTipiDocFidoTempoReale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FunzioneDaControllare As BloccoMov_Funzione, ByRef TipoBlocco As TelnoVan.TelnoVan.TipoBloccoMov) As String
        Try
            Dim TipiDoc As String = ""

            ' Any function not listed below falls back to the OFVE settings. Invoices and
            ' credit notes share the FTVE settings.
            Dim TipoDoc As String = "OFVE"
            Select Case FunzioneDaControllare
                Case BloccoMov_Funzione.AllVen : TipoDoc = "ALVE"
                Case BloccoMov_Funzione.OrdVen : TipoDoc = "ORVE"
                Case BloccoMov_Funzione.DDTVen : TipoDoc = "DTVE"
                Case BloccoMov_Funzione.FatVen, BloccoMov_Funzione.NotCre : TipoDoc = "FTVE"
            End Select
            ' If the lookup returns Nothing, the For Each throws, and this method also logs
            ' and returns Nothing. TipoDoc is never blank here, so the lookup is always
            ' filtered to one document type.
            For Each item In PrelevaHashConfigBlocchiEle(DBdata, DBdataTran, TipoDoc)
                If item.Value.ConsideraDDtVenDaFatt Then
                    TipiDoc &= "'DDTVEN',"
                End If
                If item.Value.ConsideraOrdVenAll Then
                    TipiDoc &= "'ALLVEN',"
                End If
                If item.Value.ConsideraProgven Then
                    TipiDoc &= "'PRGVEN',"
                End If
                If item.Value.ConsideraOrdVen Then
                    TipiDoc &= "'ORDVEN',"
                End If
                ' TipoBlocco is overwritten for each row, so with several rows the last one
                ' read wins. With no row for the document type it keeps the value the caller
                ' passed in.
                TipoBlocco = item.Value.TipoBloccoFido
            Next
            ' SCADCL and FATVEN are always appended last, so the result is never empty and
            ' never ends with a comma. For example, with ConsideraOrdVen and
            ' ConsideraDDtVenDaFatt set the result is 'DDTVEN','ORDVEN','SCADCL','FATVEN'.
            TipiDoc &= "'SCADCL','FATVEN'"

            Return TipiDoc.TrimEnd(",")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Configurazione"

    ''' <summary>
    ''' Restituisce True se ci sono dei Clienti che hanno impostato il Fornitore corrispondente
    ''' <param name="CodFornCorr">Fornitore da controllare</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function HaClientiConQuestoFornitoreCorrispondente(ByVal CodFornCorr As String) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Esiste As Boolean =
                HaClientiConQuestoFornitoreCorrispondente(DBdata, Nothing, CodFornCorr)
            DBdata.Close()
            Return Esiste
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Restituisce True se ci sono dei Clienti che hanno impostato il Fornitore corrispondente
    ''' <param name="CodFornCorr">Fornitore da controllare</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function HaClientiConQuestoFornitoreCorrispondente(ByRef DBdata As OdbcConnection, ByVal CodFornCorr As String) As Boolean
        Try
            Return HaClientiConQuestoFornitoreCorrispondente(DBdata, Nothing, CodFornCorr)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restituisce True se ci sono dei Clienti che hanno impostato il Fornitore corrispondente
    ''' <param name="CodFornCorr">Fornitore da controllare</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function HaClientiConQuestoFornitoreCorrispondente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodFornCorr As String) As Boolean
        Try
            Dim SQLQuery As String = "SELECT CODICE" & _
                                 " FROM an_enti_pfin WHERE (DITTA IS NULL" & _
                                 " OR DITTA='' OR DITTA=?)"

            ' The supplier code is trimmed and concatenated into the SQL text rather than
            ' bound, so DITTA is the only ? marker left to bind.
            SQLQuery &= " AND CODFORNCORR='" & _
             Utility.ValidateString(Trim(CodFornCorr), TelnoVan.TelnoVan.MatchType.Exact_string) & "'"

            Dim cmdAltro As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdAltro = New OdbcCommand(SQLQuery, DBdata)
            Else
                cmdAltro = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            cmdAltro.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' ExecuteScalar returns the first CODICE, or Nothing when no customer matches.
            ' Appending "" turns Nothing into an empty string, which reads as False.
            Return cmdAltro.ExecuteScalar & "" <> ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un Parametro Finanziario.
    ''' <param name="Codice">Codice del Parametro Finanziario da modificare</param>
    ''' <param name="CodFornCorr">Fornitore Corrispondente in Ditta Diversa</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function ModificaParametroFinanziario_CodFornCorr(ByVal Codice As String, ByVal CodFornCorr As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so the Catch block rolls back. The
            ' commit runs only when the update succeeded.
            If Not ModificaParametroFinanziario_CodFornCorr(DBdata, DBdataTran, Codice, CodFornCorr) Then
                Throw New Exception("er_ModificaParametroFinanziario_CodFornCorr_" & Codice)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If
        Catch ex As Exception
            ' The transaction is still Nothing when opening the connection or starting the
            ' transaction failed, so there is nothing to roll back.
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica un Parametro Finanziario.
    ''' <param name="Codice">Codice del Parametro Finanziario da modificare</param>
    ''' <param name="CodFornCorr">Fornitore Corrispondente in Ditta Diversa</param>
    ''' </summary>
    ''' <remarks></remarks>
    Function ModificaParametroFinanziario_CodFornCorr(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal CodFornCorr As String) As Boolean
        Try
            ' Without a valid licence nothing is written and False is returned. The outer
            ' overload then rolls back.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim where As New System.Collections.Specialized.StringCollection
            where.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Exact_string) & "'")
            ' Any result from SetFlag other than 1 is treated as failure, and the call returns
            ' False.
            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_pfin", CodFornCorr, "CODFORNCORR", where) <> 1 Then
                Throw New Exception("er_ModificaParametroFinanziario_CodFornCorr_" & Codice & "_" & CodFornCorr)
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un Parametro Finanziario.
    ''' </summary>
    ''' <param name="Codice">Codice del Parametro Finanziario da modificare</param>
    ''' <param name="ContoStandard">Conto standard di pagamento</param>
    ''' <param name="ContoRiepilogo">Conto per il Riepilogo del mastrino</param>
    ''' <param name="ContoRiepilogoA1">Conto per il Riepilogo delle A1</param>
    ''' <param name="ContoRiepilogoA2">Conto per il Riepilogo delle A2</param>
    ''' <param name="ContoRiepilogoA3">Conto per il Riepilogo delle A3</param>
    Function ModificaParametroFinanziario_DatiCoge(ByVal Codice As Integer, ByVal ContoStandard As String, ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaParametroFinanziario_DatiCoge(DBdata, DBdataTran, Codice, ContoStandard, ContoRiepilogo, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3) Then
                Throw New Exception("er_ModificaParametroFinanziario_DatiCoge")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If
        Catch ex As Exception
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica un Parametro Finanziario.
    ''' </summary>
    ''' <param name="Codice">Codice del Parametro Finanziario da modificare</param>
    ''' <param name="ContoStandard">Conto standard di pagamento</param>
    ''' <param name="ContoRiepilogo">Conto per il Riepilogo del mastrino</param>
    ''' <param name="ContoRiepilogoA1">Conto per il Riepilogo delle A1</param>
    ''' <param name="ContoRiepilogoA2">Conto per il Riepilogo delle A2</param>
    ''' <param name="ContoRiepilogoA3">Conto per il Riepilogo delle A3</param>
    Function ModificaParametroFinanziario_DatiCoge(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As Integer, ByVal ContoStandard As String, ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim Query As String = "UPDATE an_enti_pfin"
            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' PWUTENTE and PWPROGRAMMA are bound by position, so the two AddWithValue calls
            ' below must stay in this order.
            Query &= " PWUTENTE=?,"
            Query &= " PWPROGRAMMA=?,"
            Query &= " CONTOSTANDARD='" & Utility.ValidateString(ContoStandard, TelnoVan.TelnoVan.MatchType.Exact_string) & "',"
            Query &= " ALIASDESCCONTABILITA='" & Utility.ValidateString(ContoRiepilogo, TelnoVan.TelnoVan.MatchType.Exact_string) & "',"
            Query &= " CONTORIEPILOGOA1='" & Utility.ValidateString(ContoRiepilogoA1, TelnoVan.TelnoVan.MatchType.Exact_string) & "',"
            Query &= " CONTORIEPILOGOA2='" & Utility.ValidateString(ContoRiepilogoA2, TelnoVan.TelnoVan.MatchType.Exact_string) & "',"
            Query &= " CONTORIEPILOGOA3='" & Utility.ValidateString(ContoRiepilogoA3, TelnoVan.TelnoVan.MatchType.Exact_string) & "'"
            ' Codice is an Integer and is concatenated directly. The update matches on CODICE
            ' alone, without the DITTA filter used by the reads.
            Query &= " WHERE CODICE=" & Codice
            Dim cmd As New OdbcCommand(Query, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Zero rows updated, for instance for an unknown Codice, counts as failure. Any
            ' positive count counts as success.
            If Not cmd.ExecuteNonQuery > 0 Then
                Throw New Exception("er_ModificaParametroFinanziario_DatiCoge")
            Else
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un Parametro Finanziario.
    ''' </summary>
    Function ModificaParametroFinanziarioBloccoMov(ByVal Codice As Integer, ByVal BlkOffVen As BloccoMovimento, ByVal BlkOrdVen As BloccoMovimento, ByVal BlkAllVen As BloccoMovimento, ByVal BlkDDTVen As BloccoMovimento, ByVal BlkFatVen As BloccoMovimento, ByVal BlkFatPro As BloccoMovimento, ByVal BlkNotCre As BloccoMovimento, ByVal BlkOrdTer As BloccoMovimento, ByVal BlkOrdAcq As BloccoMovimento, ByVal BlkDDTTra As BloccoMovimento, ByVal BlkCnsParRow As BloccoMovimento, ByVal BlkCnsParOrd As BloccoMovimento, ByVal BlkDDTinFat As BloccoMovimento, ByVal BlkOrdinDDT As BloccoMovimento, ByVal ValMinOrd As Decimal, ByVal ValMaxOrd As Decimal, ByVal NotaBlk As String, ByVal NotaImp As String, ByVal NotaBlkAuto As String, Optional ByVal AggiornaDateUsrLasMod As Boolean = True) As Boolean
        ' Opens its own connection and transaction around the overload that does the update.
        ' It commits only on success and rolls back on any failure.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaParametroFinanziarioBloccoMov(DBdata, DBdataTran, Codice, BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, BlkCnsParRow, BlkCnsParOrd, BlkDDTinFat, BlkOrdinDDT, ValMinOrd, ValMaxOrd, NotaBlk, NotaImp, NotaBlkAuto, AggiornaDateUsrLasMod) Then
                Throw New Exception("er_ModificaParametroFinanziarioBloccoMov")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If
        Catch ex As Exception
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

End Class
