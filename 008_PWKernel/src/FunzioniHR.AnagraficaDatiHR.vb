' Loads employee HR master records from the an_hr_dipendenti table and turns each database row
' into a DatiHrDipendente object. Each public lookup has overloads that either open and close
' their own connection from Login.DBAziendaString or reuse a connection the caller passes in, with
' the caller-connection form handing a Nothing transaction to the transaction overload. For the
' single-record and list lookups, the transaction overload builds the SQL text, keeps rows whose
' DITTA is empty, null or the current Login.Azienda, and maps each row through
' RiempiStrutturaAnagraficaDatiHr. Errors are logged with Login.Utente and reach the caller only
' as Nothing.
Imports TelnoVan

Partial Public Class FunzioniHR

#Region "Gestione Gare"


#End Region
#Region "Gestione Dipendenti"
  ''' <summary>
  ''' Builds one DatiHrDipendente from the row the enumerator currently points at, so callers must
  ''' have called MoveNext and received True first.
  ''' </summary>
  Private Function RiempiStrutturaAnagraficaDatiHr(ByVal RigheDati As System.Collections.IEnumerator) As DatiHrDipendente
    Try
      ' Each value is read by column name through late binding on RigheDati.Current. Several
      ' column names differ from the property they fill, such as MAIL into Email, STUDIUNI into
      ' StudiUniversitari, DATASTUDISUP into DataFineStudi and DIPCOINVOLTIRICH into
      ' DipendentiSempreCoinvolti, so a renamed column has to be changed here by hand.
      RiempiStrutturaAnagraficaDatiHr = New DatiHrDipendente With
                                      {.Inuse = RigheDati.Current("INUSE"),
                                      .UserInuse = RigheDati.Current("USERINUSE"),
                                      .PrgInuse = RigheDati.Current("PRGINUSE"),
                                      .PWData = RigheDati.Current("PWDATA"),
                                      .PWUtente = RigheDati.Current("PWUTENTE"),
                                      .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                                      .Stato = RigheDati.Current("STATO"),
                                      .Ditta = RigheDati.Current("DITTA"),
                                      .Codice = RigheDati.Current("CODICE"),
                                      .Tipo = RigheDati.Current("TIPO"),
                                      .Nome = RigheDati.Current("NOME"),
                                      .Cognome = RigheDati.Current("COGNOME"),
                                      .Sesso = RigheDati.Current("SESSO"),
                                      .Cittadinanza = RigheDati.Current("CITTADINANZA"),
                                      .DataNascita = RigheDati.Current("DATANASCITA"),
                                      .LocNascita = RigheDati.Current("LOCNASCITA"),
                                      .ProvNascita = RigheDati.Current("PROVNASCITA"),
                                      .NazNascita = RigheDati.Current("NAZNASCITA"),
                                      .LocalitaRes = RigheDati.Current("LOCALITARES"),
                                      .CAPRes = RigheDati.Current("CAPRES"),
                                      .ViaRes = RigheDati.Current("VIARES"),
                                      .CivicoRes = RigheDati.Current("CIVICORES"),
                                      .ProvinciaRes = RigheDati.Current("PROVINCIARES"),
                                      .NazioneRes = RigheDati.Current("NAZIONERES"),
                                      .Telefono = RigheDati.Current("TELEFONO"),
                                      .Cellulare = RigheDati.Current("CELLULARE"),
                                      .Email = RigheDati.Current("MAIL"),
                                      .TelefonoAziendale = RigheDati.Current("TELEFONOAZIENDALE"),
                                      .EmailAziendale = RigheDati.Current("MAILAZIENDALE"),
                                      .StudiUniversitari = RigheDati.Current("STUDIUNI"),
                                      .AreaStudiUniversitari = RigheDati.Current("AREASTUDIUNI"),
                                      .DataLaurea = RigheDati.Current("DATALAUREA"),
                                      .VotoLaurea = RigheDati.Current("VOTOLAUREA"),
                                      .StudiSuperiori = RigheDati.Current("STUDISUP"),
                                      .IndirizzoStudiSuperiori = RigheDati.Current("INDIRIZZOSTUDISUP"),
                                      .DataFineStudi = RigheDati.Current("DATASTUDISUP"),
                                      .VotoFineStudi = RigheDati.Current("VOTOSTUDISUP"),
                                      .ValAreaLinguaggio = RigheDati.Current("VALAREALINGUAGGIO"),
                                      .ValAreaComunicazione = RigheDati.Current("VALAREACOMUNICAZIONE"),
                                      .ValAreaEmotiva = RigheDati.Current("VALAREAEMOTIVA"),
                                      .ValAreaRealizzativa = RigheDati.Current("VALAREAREALIZZATIVA"),
                                      .ValAreaElemEsterni = RigheDati.Current("VALAREAELEMESTERNI"),
                                      .ValCompetPers = RigheDati.Current("VALCOMPETPERS"),
                                      .ValComp = RigheDati.Current("VALCOM"),
                                      .Opinioni = RigheDati.Current("OPINIONI"),
                                      .Esito = RigheDati.Current("ESITO"),
                                      .DataCreazione = RigheDati.Current("DATACREAZIONE"),
                                      .USerCreazione = RigheDati.Current("USERCREAZIONE"),
                                      .ElementoOrigine = RigheDati.Current("ELEMENTOORIGINE"),
                                      .DataInserimentoAzienda = RigheDati.Current("DATAINSAZIENDA"),
                                      .RuoloAziendale = RigheDati.Current("RUOLOAZ"),
                                      .DataFineRapporto = RigheDati.Current("DATAFINERAPPORTO"),
                                      .Universita = RigheDati.Current("UNIVERSITA"),
                                      .ProvenienzaCandidato = RigheDati.Current("PROVENIENZACANDIDATO"),
                                      .DataAlert = RigheDati.Current("DATAALERT"),
                                      .MessaggioAlert = RigheDati.Current("MESSAGGIOALERT"),
                                      .CodiceFiscale = RigheDati.Current("CODICEFISCALE"),
                                      .Matricola = RigheDati.Current("MATRICOLA"),
                                      .PosInail = RigheDati.Current("POSINAIL"),
                                      .RepartoProd = RigheDati.Current("REPARTOPROD"),
                                      .Responsabile = RigheDati.Current("RESPONSABILE"),
                                      .ApprovazionePermessi = RigheDati.Current("APPROVAZIONEPERMESSI"),
                                      .ApprovazioneStraordinari = RigheDati.Current("APPROVAZIONESTRAORDINARI"),
                                      .ContoNotaSpesa = RigheDati.Current("CONTONOTASPESA"),
                                      .ContoCartaCredito = RigheDati.Current("CONTOCARTACREDITO"),
                                      .ContoCassa = RigheDati.Current("CONTOCASSA"),
                                      .CentroDiCosto = RigheDati.Current("CENTRODICOSTO"),
                                      .VoceDiCosto = RigheDati.Current("VOCEDICOSTO"),
                                      .SquadraCosti = RigheDati.Current("SQUADRACOSTI"),
                                      .CostoOrario = RigheDati.Current("COSTOORARIO"),
                                      .Qualifica = RigheDati.Current("QUALIFICA"),
                                      .Livello = RigheDati.Current("LIVELLO"),
                                      .ContrattoApplicato = RigheDati.Current("CONTRATTOAPPLICATO"),
                                      .TipoContratto = RigheDati.Current("TIPOCONTRATTO"),
                                      .TipoOrarioContratto = RigheDati.Current("TIPOORARIOCONTRATTO"),
                                      .PercPartTime = RigheDati.Current("PERCPARTTIME"),
                                      .RAL = RigheDati.Current("RAL"),
                                      .Benefit = RigheDati.Current("BENEFIT"),
                                      .RepartiAbilitati = RigheDati.Current("REPARTIABILITATI"),
                                      .Sede = RigheDati.Current("SEDE"),
                                      .ImpiantoDefault = RigheDati.Current("IMPIANTODEFAULT"),
                                      .LivelloCoinvolgimentoRichieste = RigheDati.Current("LVLCOINVOLGIRICH"),
                                      .DipendentiSempreCoinvolti = RigheDati.Current("DIPCOINVOLTIRICH")
                                        }

    Catch ex As Exception
      ' A missing column or a value that cannot be converted to its property's type ends up here;
      ' the whole record is dropped and Nothing is returned instead of a partly filled object.
      Utility.LogRecord(ex, Login.Utente)
      RiempiStrutturaAnagraficaDatiHr = Nothing
    End Try
  End Function


  ''' <summary>
  ''' Looks up one employee by CODICE on a private connection that is opened here and always closed
  ''' before returning.
  ''' </summary>
  Public Function PrelevaAnagraficaDatiHR(ByVal Codice As String) As DatiHrDipendente
    Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim DBTran As Odbc.OdbcTransaction = Nothing
      ' The transaction stays Nothing, so the lookup runs outside any transaction on this
      ' connection.
      PrelevaAnagraficaDatiHR = PrelevaAnagraficaDatiHR(DBdata, DBTran, Codice)
      DBdata.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaAnagraficaDatiHR = Nothing
    Finally
      ' The explicit Close covers the normal path; this check closes the connection when an
      ' exception skipped it, because any state other than Closed, which is zero, counts as True.
      If DBdata.State Then DBdata.Close()
    End Try

  End Function
  ''' <summary>
  ''' Uses the caller's already open connection without a transaction and leaves that connection
  ''' open.
  ''' </summary>
  Public Function PrelevaAnagraficaDatiHR(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As DatiHrDipendente
    Try

      PrelevaAnagraficaDatiHR = PrelevaAnagraficaDatiHR(DBdata, Nothing, Codice)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaAnagraficaDatiHR = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Runs the lookup on the given connection and optional transaction; returns Nothing both when no
  ''' row matches and on any error, so callers cannot tell the two apart.
  ''' </summary>
  Public Function PrelevaAnagraficaDatiHR(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As DatiHrDipendente
    Try
      Dim SQLStr As String = ""
      Dim RecordSet As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)
      ' A Nothing company or code is treated as an empty string, and single quotes are doubled, so
      ' a code O'B is sent as 'O''B'.
      SQLStr = "SELECT * FROM an_hr_dipendenti WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & If(Login.Azienda, "").Replace("'", "''") & "') AND CODICE='" & If(Codice, "").Replace("'", "''") & "'"
      RecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLStr, Nothing)
      ' A Nothing enumerator is turned into an exception carrying the SQL text, so the statement
      ' is recorded in the log by the catch below.
      If RecordSet Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLStr)
      Dim Anagrafica As DatiHrDipendente = Nothing
      ' Every matching row is mapped, but only the last one is kept. If both a shared row with
      ' empty DITTA and a company row exist for the same CODICE, the result is whichever the
      ' enumerator yields last, since the query has no ORDER BY.
      While RecordSet.MoveNext
        Anagrafica = RiempiStrutturaAnagraficaDatiHr(RecordSet)
      End While
      Return Anagrafica
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      PrelevaAnagraficaDatiHR = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns the active employees, optionally narrowed to a list of codes or to one squadra, using
  ''' a private connection that is closed before returning.
  ''' </summary>
  Public Function RecuperaListaDipendenti(Optional ByVal FiltraDipendenti As String = "", Optional ByVal FiltraSquadra As String = "") As ArrayList
    Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim DBTran As Odbc.OdbcTransaction = Nothing
      RecuperaListaDipendenti = RecuperaListaDipendenti(DBdata, DBTran, FiltraDipendenti, FiltraSquadra)
      DBdata.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      RecuperaListaDipendenti = Nothing
    Finally
      If DBdata.State Then DBdata.Close()
    End Try
  End Function
  ''' <summary>
  ''' Same list on the caller's open connection, with no transaction; the connection is left open.
  ''' </summary>
  Public Function RecuperaListaDipendenti(ByRef DBdata As Odbc.OdbcConnection, Optional ByVal FiltraDipendenti As String = "", Optional ByVal FiltraSquadra As String = "") As ArrayList
    Try

      RecuperaListaDipendenti = RecuperaListaDipendenti(DBdata, Nothing, FiltraDipendenti, FiltraSquadra)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      RecuperaListaDipendenti = Nothing
    End Try
  End Function
  ''' <summary>
  ''' The list holds one entry per row; a row that fails to map is still added, as Nothing, so the
  ''' count matches the rows but entries can be empty.
  ''' </summary>
  Public Function RecuperaListaDipendenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Optional ByVal FiltraDipendenti As String = "", Optional ByVal FiltraSquadra As String = "") As ArrayList
    Try
      Dim SQLStr As String = ""
      Dim RecordSet As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)
      ' Only rows whose STATO is null or empty are listed, so any record with a STATO value is
      ' left out.
      SQLStr = "SELECT * FROM an_hr_dipendenti WHERE (DITTA = '' OR DITTA IS NULL OR DITTA = '" & If(Login.Azienda, "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
      ' The code list takes precedence: when FiltraDipendenti is not blank, FiltraSquadra is
      ' ignored.
      If If(FiltraDipendenti, "").Trim <> "" Then
        ' The comma-separated codes become a quoted IN list, so A01,B02 gives IN ('A01','B02').
        ' Only the blank test trims, so A01, B02 gives 'A01',' B02' with the leading space kept.
        SQLStr = SQLStr & " AND CODICE IN ('" & FiltraDipendenti.Replace("'", "''").Replace(",", "','") & "')"
      ElseIf If(FiltraSquadra, "").Trim <> "" Then
        ' Employees of the squadra are taken from an_hr_dip_coac, applying the same company and
        ' empty-STATO rules there; the trimmed squadra name passes through Utility.ValidateString
        ' in PerParametroQuery mode before being placed in the SQL text.
        SQLStr = SQLStr & " AND CODICE IN (SELECT CODDIPENDENTE FROM an_hr_dip_coac WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & If(Login.Azienda, "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '') AND SQUADRA = '" & Utility.ValidateString(If(FiltraSquadra, "").Trim, TelnoVan.TelnoVan.MatchType.PerParametroQuery) & "')"
      End If
      RecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLStr, Nothing)
      If RecordSet Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLStr)
      Dim Anagrafica As New ArrayList
      While RecordSet.MoveNext
        Anagrafica.Add(RiempiStrutturaAnagraficaDatiHr(RecordSet))
      End While
      ' An empty list means no active employee matched; Nothing means the query or an earlier step
      ' failed.
      Return Anagrafica
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      RecuperaListaDipendenti = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Looks up one employee by UUID on a private connection that is opened here and closed again in
  ''' every path.
  ''' </summary>
  Public Function RecuperaAnagraficaDatiHRDaUUID(ByVal CodiceUUID As String) As DatiHrDipendente
    Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      Dim DBTran As Odbc.OdbcTransaction = Nothing
      RecuperaAnagraficaDatiHRDaUUID = RecuperaAnagraficaDatiHRDaUUID(DBdata, DBTran, CodiceUUID)
      DBdata.Close()
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      RecuperaAnagraficaDatiHRDaUUID = Nothing
    Finally
      If DBdata.State Then DBdata.Close()
    End Try

  End Function
  ''' <summary>
  ''' Uses the caller's open connection and passes Nothing as the transaction; the connection is not
  ''' closed here.
  ''' </summary>
  Public Function RecuperaAnagraficaDatiHRDaUUID(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceUUID As String) As DatiHrDipendente
    Try
      RecuperaAnagraficaDatiHRDaUUID = RecuperaAnagraficaDatiHRDaUUID(DBdata, Nothing, CodiceUUID)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      RecuperaAnagraficaDatiHRDaUUID = Nothing
    End Try
  End Function
#End Region

#Region "Gestione Certificati Cliente"

#End Region


End Class
