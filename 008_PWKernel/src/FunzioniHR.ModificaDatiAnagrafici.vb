Imports TelnoVan

Partial Public Class FunzioniHR


	''' <summary>
	''' Modifica in Db i dati anagrafici dell'elemento usando IsTransaction
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="Nome">Nuovo nome</param>
	''' <param name="Cognome">Nuovo cognome</param>
	''' <param name="Sesso">Nuovo genere</param>
	''' <param name="Cittadinanza">Nuova cittadinanza</param>
	''' <param name="DataNascita">Nuova data nascita</param>
	''' <param name="LocNascita">Nuovo luogo nascita</param>
	''' <param name="ProvNascita">Nuova provincia nascita</param>
	''' <param name="NazioneNascita">Nuova nazione nascita</param>
	''' <param name="LocalitaRes">Nuova località</param>
	''' <param name="ViaRes">Nuova via</param>
	''' <param name="CivicoRes">Nuovo civico</param>
	''' <param name="CapRes">Nuovo capRes</param>
	''' <param name="ProvinciaRes">Nuova provincia</param>
	''' <param name="NazioneRes">Nuova nazione</param>
	''' <param name="Telefono">Nuovo telefono</param>
	''' <param name="Cellulare">Nuovo cellulare</param>
	''' <param name="Mail">Nuova mail</param>
	''' <param name="DataInsAzienda">Nuova data </param>
	''' <param name="RuoloAziendale">Nuovo ruolo aziendale</param>
	''' <param name="DataFineRapporto">Nuova data fine </param>
	''' <param name="ProvenienzaCandidato">Nuova provenienza candidato</param>
	''' <param name="CodiceFiscale">Nuovo codice fiscale</param>
	''' <param name="Matricola">Nuova matricola</param>
	''' <param name="PosInail">Nuova posizione inail</param>
	''' <param name="RepartoProd">Nuovo reparto produzione</param>
	''' <param name="Responsabile">Nuovo responsabile</param>
	''' <param name="ApprovaPermessi">Permesso approva permessi</param>
	''' <param name="ApprovaStraordinari">Nuovo approva straordinari</param>
	''' <param name="SquadraCosti">Nuova squadra costi</param>
	''' <param name="TelefonoAziendale">Nuovo telefono aziendale</param>
	''' <param name="MailAziendale">Nuova mail aziendale</param>
	''' <param name="CostoOrario">Nuovo costo orario</param>
	''' <param name="Qualifica">Nuova qualifica</param>
	''' <param name="Livello">Nuovo livello</param>
	''' <param name="ContrattoApplicato">Nuovo contratto applicato</param>
	''' <param name="TipoContratto">Nuovo tipo contratto</param>
	''' <param name="TipoOrarioContratto">Nuovo tipo orario contratto</param>
	''' <param name="PercPartTime">Nuova percentuale part time</param>
	''' <param name="RAL">Nuova ral</param>
	''' <param name="Benefit">Nuovi benefit</param>
	''' <param name="RepartiAbilitati">Nuovi repartiabilitati</param>
	''' <param name="Sede">Nuova sede</param>
	''' <param name="ImpiantoDefault">Nuovo impianto default</param>
	''' <param name="LivelloCoinvolgimentoRich">Nuovo livello coinvolgimento per richieste</param>
	''' <param name="DipendentiCoinvoltiRich">Nuovi dipendenti che possono accettare per richieste</param>
	''' <returns>Booleano di esito</returns>
	Public Function ModificaDatiAnagrafici(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal Nome As String, ByVal Cognome As String, ByVal Sesso As String, ByVal Cittadinanza As String,
	 ByVal DataNascita As Integer, ByVal LocNascita As String, ByVal ProvNascita As String, ByVal NazioneNascita As String,
	 ByVal LocalitaRes As String, ByVal ViaRes As String, ByVal CivicoRes As String, ByVal CapRes As String, ByVal ProvinciaRes As String, ByVal NazioneRes As String,
	 ByVal Telefono As String, ByVal Cellulare As String, ByVal Mail As String, ByVal DataInsAzienda As Integer, ByVal RuoloAziendale As String,
	 ByVal DataFineRapporto As Integer, ByVal ProvenienzaCandidato As String, ByVal CodiceFiscale As String, ByVal Matricola As String, ByVal PosInail As String, ByVal RepartoProd As String, ByVal Responsabile As String,
	 ByVal ApprovaPermessi As PermessoApprovazione, ByVal ApprovaStraordinari As PermessoApprovazione, ByVal SquadraCosti As String, ByVal TelefonoAziendale As String, ByVal MailAziendale As String, ByVal CostoOrario As Decimal, ByVal Qualifica As String, ByVal Livello As String, ByVal ContrattoApplicato As String, ByVal TipoContratto As TipoContratto, ByVal TipoOrarioContratto As TipoOrarioContratto, ByVal PercPartTime As Integer, ByVal RAL As Decimal, ByVal Benefit As String,
	 ByVal RepartiAbilitati As String, ByVal Sede As String, ByVal ImpiantoDefault As String, ByVal LivelloCoinvolgimentoRich As Integer, ByVal DipendentiCoinvoltiRich As String) As Boolean
		Try
			Dim Sqlstring As String
			'-- Effettuo update in tabella HRDipendenti in DBDati
			Sqlstring = "UPDATE an_hr_dipendenti"
			Sqlstring = Sqlstring & " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			Sqlstring = Sqlstring & " PWDATA=CURRENT_TIMESTAMP,"
			Sqlstring = Sqlstring & " PWPROGRAMMA=?,"
			'Inserisco nome
			Sqlstring = Sqlstring & " NOME='" & Utility.ValidateString(Nome, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco cognome
			Sqlstring = Sqlstring & " COGNOME='" & Utility.ValidateString(Cognome, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco sesso
			Sqlstring = Sqlstring & " SESSO='" & Utility.ValidateString(Sesso, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco cittadinanza
			Sqlstring = Sqlstring & " CITTADINANZA='" & Utility.ValidateString(Cittadinanza, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco datanascita
			Sqlstring = Sqlstring & " DATANASCITA=" & DataNascita & ","
			'Inserisco luogonascita
			Sqlstring = Sqlstring & " LOCNASCITA='" & Utility.ValidateString(LocNascita, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco provincianascita
			Sqlstring = Sqlstring & " PROVNASCITA='" & Utility.ValidateString(ProvNascita, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco nazione di nascita
			Sqlstring = Sqlstring & " NAZNASCITA='" & Utility.ValidateString(NazioneNascita, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco localita
			Sqlstring = Sqlstring & " LOCALITARES='" & Utility.ValidateString(LocalitaRes, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco CAP
			Sqlstring = Sqlstring & " CAPRES='" & Utility.ValidateString(CapRes, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco via
			Sqlstring = Sqlstring & " VIARES='" & Utility.ValidateString(ViaRes, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco civico
			Sqlstring = Sqlstring & " CIVICORES='" & Utility.ValidateString(CivicoRes, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco provincia
			Sqlstring = Sqlstring & " PROVINCIARES='" & Utility.ValidateString(ProvinciaRes, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco nazione di residenza
			Sqlstring = Sqlstring & " NAZIONERES='" & Utility.ValidateString(NazioneRes, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco telefono
			Sqlstring = Sqlstring & " TELEFONO='" & Utility.ValidateString(Telefono, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco cellulare
			Sqlstring = Sqlstring & " CELLULARE='" & Utility.ValidateString(Cellulare, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco mail
			Sqlstring = Sqlstring & " MAIL='" & Utility.ValidateString(Mail, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco data inserimento azienda
			Sqlstring = Sqlstring & " DATAINSAZIENDA=" & DataInsAzienda & ","
			'Inserisco ruolo aziendale
			Sqlstring = Sqlstring & " RUOLOAZ='" & Utility.ValidateString(If(RuoloAziendale, ""), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco data fine rapporto
			Sqlstring = Sqlstring & " DATAFINERAPPORTO=" & DataFineRapporto & ","
			'Inserisco provenienza candidato
			Sqlstring = Sqlstring & " PROVENIENZACANDIDATO='" & Utility.ValidateString(If(ProvenienzaCandidato, ""), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco codice fiscale
			Sqlstring = Sqlstring & " CODICEFISCALE='" & Utility.ValidateString(If(CodiceFiscale, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco matricola
			Sqlstring = Sqlstring & " MATRICOLA='" & Utility.ValidateString(If(Matricola, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco matricola inail
			Sqlstring = Sqlstring & " POSINAIL='" & Utility.ValidateString(If(PosInail, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco reparto produzione
			Sqlstring = Sqlstring & " REPARTOPROD='" & Utility.ValidateString(If(RepartoProd, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco responsabile 
			Sqlstring = Sqlstring & " RESPONSABILE='" & Utility.ValidateString(If(Responsabile, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco approvazione per permessi
			Sqlstring = Sqlstring & " APPROVAZIONEPERMESSI=" & ApprovaPermessi & ","
			'Inserisco approvazione per straordinari
			Sqlstring = Sqlstring & " APPROVAZIONESTRAORDINARI=" & ApprovaStraordinari & ","
			'Inserisco squadra costi
			Sqlstring = Sqlstring & " SQUADRACOSTI='" & Utility.ValidateString(SquadraCosti, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco telefono aziendale
			Sqlstring = Sqlstring & " TELEFONOAZIENDALE='" & Utility.ValidateString(TelefonoAziendale, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco mail aziendale
			Sqlstring = Sqlstring & " MAILAZIENDALE='" & Utility.ValidateString(MailAziendale, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco costo orario
			Sqlstring = Sqlstring & " COSTOORARIO=" & Math.Round(CostoOrario, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
			'Inserisco qualifica
			Sqlstring = Sqlstring & " QUALIFICA='" & Utility.ValidateString(If(Qualifica, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco livello contrattuale
			Sqlstring = Sqlstring & " LIVELLO='" & Utility.ValidateString(If(Livello, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco contratto applicato
			Sqlstring = Sqlstring & " CONTRATTOAPPLICATO='" & Utility.ValidateString(If(ContrattoApplicato, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco tipo contratto
			Sqlstring = Sqlstring & " TIPOCONTRATTO=" & TipoContratto & ","
			'Inserisco tipo orario contrattuale
			Sqlstring = Sqlstring & " TIPOORARIOCONTRATTO=" & TipoOrarioContratto & ","
			'Inserisco percentuale part time
			Sqlstring = Sqlstring & " PERCPARTTIME=" & PercPartTime & ","
			'Inserisco RAL
			Sqlstring = Sqlstring & " RAL=" & Math.Round(RAL, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
			'Inserisco benefit
			Sqlstring = Sqlstring & " BENEFIT='" & Utility.ValidateString(If(Benefit, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco reparti abilitati
			Sqlstring = Sqlstring & " REPARTIABILITATI='" & Utility.ValidateString(If(RepartiAbilitati, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco sede
			Sqlstring = Sqlstring & " SEDE='" & Utility.ValidateString(If(Sede, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco impianto default
			Sqlstring = Sqlstring & " IMPIANTODEFAULT='" & Utility.ValidateString(If(ImpiantoDefault, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco livellocoinvolgimento per richieste
			Sqlstring = Sqlstring & " LVLCOINVOLGIRICH=" & LivelloCoinvolgimentoRich & ","
			'Inserisco dipendenti coinvolti per richieste
			Sqlstring = Sqlstring & " DIPCOINVOLTIRICH='" & Utility.ValidateString(If(DipendentiCoinvoltiRich, "").Trim(), TelnoVan.TelnoVan.MatchType.Generico) & "'"
			Sqlstring = Sqlstring & " WHERE CODICE='" & Utility.ValidateString(If(CodiceElemento, ""), TelnoVan.TelnoVan.MatchType.Generico) & "'"
			Dim Command As New Odbc.OdbcCommand(Sqlstring, DBdata, DBdataTran)
			Command.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			If Not Command.ExecuteNonQuery > 0 Then
				Throw New Exception("er_ModificaDatiHr")
			End If
			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Modifica in Db i dati studi dell'elemento
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="StudiUni">Nuovi studi universitari</param>
	''' <param name="DataLaurea">Nuova data laurea</param>
	''' <param name="VotoLaurea">Nuovo voto laurea</param>
	''' <param name="StudiSup">Nuovi studi superiori</param>
	''' <param name="DataStudiSup">Nuova data studisup</param>
	''' <param name="VotoStudiSup">Nuovo voto studisup</param>
	''' <param name="AreaStudiUni">Nuova area studi uni</param>
	''' <param name="IndirizzoStudisuperiori">Nuovo indirizzo studi superiori</param>
	''' <param name="Universita">Nuova universita</param>
	''' <returns>Booleano di esito</returns>
	Public Function ModificaDatiStudi(ByVal CodiceElemento As String, ByVal StudiUni As String, ByVal DataLaurea As Integer, ByVal VotoLaurea As String,
	 ByVal StudiSup As String, ByVal DataStudiSup As Integer, ByVal VotoStudiSup As String, ByVal AreaStudiUni As String,
	 ByVal IndirizzoStudisuperiori As String, ByVal Universita As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not ModificaDatiStudi(DBdata, DBdataTran, CodiceElemento, StudiUni, DataLaurea, VotoLaurea, StudiSup, DataStudiSup, VotoStudiSup, AreaStudiUni, IndirizzoStudisuperiori, Universita) Then
				Throw New Exception("er_ModificaDatiHR")
			End If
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
	''' Modifica in Db i dati studi dell'elemento usando IsTransaction
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="StudiUni">Nuovi studi universitari</param>
	''' <param name="DataLaurea">Nuova data laurea</param>
	''' <param name="VotoLaurea"> Nuovo voto laurea</param>
	''' <param name="StudiSup">Nuovi studi superiori</param>
	''' <param name="DataStudiSup">Nuova data studisup</param>
	''' <param name="VotoStudiSup">Nuovo voto Studisup</param>
	''' <param name="AreaStudiUni">Nuova area studi uni</param>
	''' <param name="IndirizzoStudisuperiori">Nuovo indirizzo studi superiori</param>
	''' <param name="Universita">Nuova università</param>
	''' <returns>Booleano di esito</returns>
	Public Function ModificaDatiStudi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal StudiUni As String, ByVal DataLaurea As Integer, ByVal VotoLaurea As String,
	 ByVal StudiSup As String, ByVal DataStudiSup As Integer, ByVal VotoStudiSup As String, ByVal AreaStudiUni As String,
	 ByVal IndirizzoStudisuperiori As String, ByVal Universita As String) As Boolean
		Try
			Dim Sqlstring As String
			'-- Effettuo update in tabella HRDipendenti in DBDati
			Sqlstring = "UPDATE an_hr_dipendenti"
			Sqlstring = Sqlstring & " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			Sqlstring = Sqlstring & " PWDATA=CURRENT_TIMESTAMP,"
			Sqlstring = Sqlstring & " PWPROGRAMMA=?,"
			'Inserisco Studi universitari
			Sqlstring = Sqlstring & " STUDIUNI='" & Utility.ValidateString(StudiUni, TelnoVan.TelnoVan.MatchType.Testo) & "',"
			' Inserisco la data della laurea
			Sqlstring = Sqlstring & " DATALAUREA=" & DataLaurea & ","
			' Inserisco il voto della laurea
			Sqlstring = Sqlstring & " VOTOLAUREA='" & Utility.ValidateString(VotoLaurea, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco Studi superiori
			Sqlstring = Sqlstring & " STUDISUP='" & Utility.ValidateString(StudiSup, TelnoVan.TelnoVan.MatchType.Testo) & "',"
			' Inserisco la data degli studi superiori
			Sqlstring = Sqlstring & " DATASTUDISUP=" & DataStudiSup & ","
			' Inserisco il voto degli studi superiori
			Sqlstring = Sqlstring & " VOTOSTUDISUP='" & Utility.ValidateString(VotoStudiSup, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco l'area degli studi universitari
			Sqlstring = Sqlstring & " AREASTUDIUNI='" & Utility.ValidateString(AreaStudiUni, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco l'indirizzo degli studi superiori
			Sqlstring = Sqlstring & " INDIRIZZOSTUDISUP='" & Utility.ValidateString(IndirizzoStudisuperiori, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco universita
			Sqlstring = Sqlstring & " UNIVERSITA='" & Utility.ValidateString(Universita, TelnoVan.TelnoVan.MatchType.Generico) & "'"

			Sqlstring = Sqlstring & " WHERE CODICE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Generico) & "'"
			Dim Command As New Odbc.OdbcCommand(Sqlstring, DBdata, DBdataTran)
			Command.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			If Not Command.ExecuteNonQuery > 0 Then
				Throw New Exception("er_ModificaDatiHr")
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Modifica in Db i dati contabili associati dell'elemento
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="ContoNotaSpesa">Nuovo conto nota spesa</param>
	''' <param name="ContoCartaCredito">Nuovo conto carta di credito</param>
	''' <param name="ContoCassa">Nuovo conto cassa</param>
	''' <param name="CentroDiCosto">Nuovo centro di costo</param>
	''' <param name="VoceDiCosto">Nuovo voce di costo</param>
	''' <returns>Booleano di esito</returns>
	Public Function ModificaContabilitaAssociata(ByVal CodiceElemento As String, ByVal ContoNotaSpesa As String, ByVal ContoCartaCredito As String,
	 ByVal ContoCassa As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not ModificaContabilitaAssociata(DBdata, DBdataTran, CodiceElemento, ContoNotaSpesa, ContoCartaCredito, ContoCassa, CentroDiCosto, VoceDiCosto) Then
				Throw New Exception("er_ModificaDatiHR_ContabilitaAssociata")
			End If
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
	''' Modifica in Db i dati contabili associati dell'elemento usando IsTransaction
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="ContoNotaSpesa">Nuovo conto nota spesa</param>
	''' <param name="ContoCartaCredito">Nuovo conto carta di credito</param>
	''' <param name="ContoCassa">Nuovo conto cassa</param>
	''' <param name="CentroDiCosto">Nuovo centro di costo</param>
	''' <param name="VoceDiCosto">Nuovo voce di costo</param>
	''' <returns>Booleano di esito</returns>
	Public Function ModificaContabilitaAssociata(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal ContoNotaSpesa As String, ByVal ContoCartaCredito As String,
	 ByVal ContoCassa As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String) As Boolean
		Try
			Dim Sqlstring As String
			'-- Effettuo update in tabella HRDipendenti in DBDati
			Sqlstring = "UPDATE an_hr_dipendenti"
			Sqlstring = Sqlstring & " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			Sqlstring = Sqlstring & " PWDATA=CURRENT_TIMESTAMP,"
			Sqlstring = Sqlstring & " PWPROGRAMMA=?,"
			'Inserisco conto nota spesa
			Sqlstring = Sqlstring & " CONTONOTASPESA='" & Utility.ValidateString(ContoNotaSpesa, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco conto carta di credito
			Sqlstring = Sqlstring & " CONTOCARTACREDITO='" & Utility.ValidateString(ContoCartaCredito, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco conto cassa 
			Sqlstring = Sqlstring & " CONTOCASSA='" & Utility.ValidateString(ContoCassa, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco centro di costo
			Sqlstring = Sqlstring & " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.Generico) & "',"
			'Inserisco voce di costo
			Sqlstring = Sqlstring & " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto, TelnoVan.TelnoVan.MatchType.Generico) & "'"

			Sqlstring = Sqlstring & " WHERE CODICE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Generico) & "'"
			Dim Command As New Odbc.OdbcCommand(Sqlstring, DBdata, DBdataTran)
			Command.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			If Not Command.ExecuteNonQuery > 0 Then
				Throw New Exception("er_ModificaDatiHR_ContabilitaAssociata")
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Setta in Db il nuovo esito
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="NewEsito">Esito da settare</param>
	''' <returns>Booleano di esito</returns>
	Public Function SettaEsito(ByVal CodiceElemento As String, ByVal NewEsito As Esito, ByVal DataAlert As Integer, ByVal MessaggioAlert As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not SettaEsito(DBdata, DBdataTran, CodiceElemento, NewEsito, DataAlert, MessaggioAlert) Then
				Throw New Exception("er_SettaEsito")
			End If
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
	''' Setta in Db il nuovo esito
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="NewEsito">Esito da settare</param>
	''' <returns>Booleano di esito</returns>
	Public Function SettaEsito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal NewEsito As Esito, ByVal DataAlert As Integer, ByVal MessaggioAlert As String) As Boolean
		Try
			Dim WhereString As Collections.Specialized.StringCollection
			Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
			WhereString = New Collections.Specialized.StringCollection
			WhereString.Add("KORIGINE='" & Utility.ValidateString(If(CodiceElemento, ""), TelnoVan.TelnoVan.MatchType.Generico) & "' AND UTENTENOTIFICA='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.Generico) & "'")
			If Utility.DeleteRecord(DBdata, DBdataTran, "pw_notifiche", WhereString, True) < 0 Then
				Throw New Exception("er_SettaEsito")
			End If
			'inserisco notifica se richiesto
			If DataAlert > 0 AndAlso Utility.IsDate(CStr(DataAlert)) Then
				Dim Elemento As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBdata, DBdataTran, CodiceElemento)
				If If(Elemento.Codice, "").Trim = "" Then
					Throw New Exception("er_PrelevaAnagraficaDatiCV_" & CodiceElemento)
				End If
				Dim Sqlstring As String
				'-- Effettuo update in tabella HRDipendenti
				Sqlstring = "UPDATE an_hr_dipendenti"
				Sqlstring = Sqlstring & " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.Generico) & "',"
				Sqlstring = Sqlstring & " PWDATA=CURRENT_TIMESTAMP,"
				Sqlstring = Sqlstring & " PWPROGRAMMA=?,"
				Sqlstring = Sqlstring & " ESITO=" & NewEsito & ","
				Sqlstring = Sqlstring & " DATAALERT=" & DataAlert & ","
				Sqlstring = Sqlstring & " MESSAGGIOALERT='" & Utility.ValidateString(MessaggioAlert, TelnoVan.TelnoVan.MatchType.Generico) & "'"
				Sqlstring = Sqlstring & " WHERE CODICE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Generico) & "'"
				Dim Command As Odbc.OdbcCommand
				Command = New Odbc.OdbcCommand(Sqlstring, DBdata, DBdataTran)
				Command.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
				If Not Command.ExecuteNonQuery > 0 Then
					Throw New Exception("er_SettaEsito")
				End If
				Dim Dictionary As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")
				Dim Soggetto As String = ""
				If Dictionary.ContainsKey("promemoriaesitohr") Then
					Soggetto = Dictionary("promemoriaesitohr")
				Else
					Soggetto = "promemoriaesitohr"
				End If
				Soggetto = Soggetto & " " & Utility.GetCodeValue(Login.DBAziendaString, "an_hr_tipodip", Elemento.Tipo, "CODICE", "DESCRIZIONE", False, Nothing, "")
				Soggetto = Soggetto & " " & Elemento.Nome & " " & Elemento.Cognome
				Dim Messaggio As String = ""
				If If(MessaggioAlert, "").Trim <> "" Then Messaggio = If(MessaggioAlert, "").Trim
				Dim Data As Date = Date.ParseExact(DataAlert.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
				Dim TS As New TimeSpan(9, 0, 0)
				Data = Data.Date + TS
				If FunzPegasoWeb.InserisciNotifica(DBdata, DBdataTran, Soggetto, Messaggio, Login.Utente, Data, CodiceElemento, "HR_GestDipendenti", "app=HR_GestDipendenti&page=2&codice=" & CodiceElemento, FunzioniPegasoWeb.SendMail.Si, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then
					Throw New Exception("Er_InserisciNotificaAlert")
				End If
			Else
				WhereString = New Collections.Specialized.StringCollection
				WhereString.Add("CODICE='" & Utility.ValidateString(If(CodiceElemento, ""), TelnoVan.TelnoVan.MatchType.Generico) & "'")
				If Not Utility.SetFlag(DBdata, DBdataTran, "an_hr_dipendenti", Integer.Parse(NewEsito), "ESITO", WhereString) = 1 Then
					Throw New Exception("er_SettaEsito")
				End If

			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function


	''' <summary>
	''' Modifica in Db i dati opinioni dell'elemento
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="ValAreaLinguaggio">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaComunicazione">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaEmotiva">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaRealizzativa">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaElemEsterni">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValCompetPers">Nuova valutazione come da scala [0_4]</param>
	''' <param name="ValComp">Nuova valutazione come da scala [0_4]</param>
	''' <param name="Opinioni">Nuova opinione</param>
	''' <returns>Booleano di esito</returns>
	Public Function ModificaDatiOpinioni(ByVal CodiceElemento As String, ByVal ValAreaLinguaggio As Integer, ByVal ValAreaComunicazione As Integer, ByVal ValAreaEmotiva As Integer, ByVal ValAreaRealizzativa As Integer, ByVal ValAreaElemEsterni As Integer, ByVal ValCompetPers As Integer, ByVal ValComp As Integer, ByVal Opinioni As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not ModificaDatiOpinioni(DBdata, DBdataTran, CodiceElemento, ValAreaLinguaggio, ValAreaComunicazione, ValAreaEmotiva, ValAreaRealizzativa, ValAreaElemEsterni, ValCompetPers, ValComp, Opinioni) Then
				Throw New Exception("er_ModificaDatiOpinioni")
			End If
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
	''' Modifica in Db i dati opinioni dell'elemento usando IsTransaction
	''' </summary>
	''' <param name="CodiceElemento">Codice elemento da modificare</param>
	''' <param name="ValAreaLinguaggio">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaComunicazione">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaEmotiva">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaRealizzativa">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValAreaElemEsterni">Nuova valutazione come da scala [0_1]</param>
	''' <param name="ValCompetPers">Nuova valutazione come da scala [0_4]</param>
	''' <param name="ValComp">Nuova valutazione come da scala [0_4]</param>
	''' <param name="Opinioni">Nuova opinione</param>
	''' <returns>Booleano di esito</returns>
	Public Function ModificaDatiOpinioni(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal ValAreaLinguaggio As Integer, ByVal ValAreaComunicazione As Integer, ByVal ValAreaEmotiva As Integer, ByVal ValAreaRealizzativa As Integer, ByVal ValAreaElemEsterni As Integer, ByVal ValCompetPers As Integer, ByVal ValComp As Integer, ByVal Opinioni As String) As Boolean
		Try
			Dim Sqlstring As String
			'-- Effettuo update in tabella HRDipendenti in DBDati
			Sqlstring = "UPDATE an_hr_dipendenti"
			Sqlstring = Sqlstring & " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.Generico) & "',"
			Sqlstring = Sqlstring & " PWDATA=CURRENT_TIMESTAMP,"
			Sqlstring = Sqlstring & " PWPROGRAMMA=?,"
			'Inserisco valutazione come da scala
			Sqlstring = Sqlstring & " VALAREALINGUAGGIO=" & ValAreaLinguaggio & ","
			'Inserisco valutazione come da scala
			Sqlstring = Sqlstring & " VALAREACOMUNICAZIONE =" & ValAreaComunicazione & ","
			'Inserisco valutazione come da scala
			Sqlstring = Sqlstring & " VALAREAEMOTIVA=" & ValAreaEmotiva & ","
			'Inserisco valutazione come da scala
			Sqlstring = Sqlstring & " VALAREAREALIZZATIVA =" & ValAreaRealizzativa & ","
			'Inserisco valutazione come da scala
			Sqlstring = Sqlstring & " VALAREAELEMESTERNI =" & ValAreaElemEsterni & ","
			'Inserisco valutazione come da scala
			Sqlstring = Sqlstring & " VALCOMPETPERS =" & ValCompetPers & ","
			'Inserisco valutazione come da scala
			Sqlstring = Sqlstring & " VALCOM=" & ValComp & ","
			'Inserisco opinioni
			Sqlstring = Sqlstring & " OPINIONI='" & Utility.ValidateString(Opinioni, TelnoVan.TelnoVan.MatchType.Testo) & "'"

			Sqlstring = Sqlstring & " WHERE CODICE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Generico) & "'"
			Dim Command As New Odbc.OdbcCommand(Sqlstring, DBdata, DBdataTran)
			Command.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			If Not Command.ExecuteNonQuery > 0 Then
				Throw New Exception("er_ModificaDatiOpinioni")
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Modifica in db i dati del dipendente con codice Azienda.CodiceAttuale
	''' </summary>
	'''<param name="CodiceAttuale">Codice Attuale</param>
	''' <param name="CodiceNew">Nuovo codice</param>
	''' <param name="TipoNew">Nuovo tipo</param>
	''' <param name="DataInsAzienda">Nuova data inserimento azienda</param>
	''' <param name="RuoloAziendale">Nuovo ruolo aziendale</param>
	''' <param name="DataFineRapporto">Nuova data fine rapporto</param>
	''' <param name="Matricola">Nuova matricola</param>
	''' <param name="PosInail">Nuova posizione inail</param>
	''' <param name="RepartoProd">Nuova produzione</param>
	''' <param name="Responsabile">Nuovo responsabile</param>
	''' <param name="ApprovaPermessi">Nuovo permesso approva permessi</param>
	''' <param name="ApprovaStraordinari">Nuovo permesso approva straordinari</param>
	''' <param name="Mansioni">Nuova mansione</param>
	''' <returns>Booleano di esito</returns>
	Public Function CambiaRuolo(ByVal CodiceAttuale As String, ByVal CodiceNew As String, ByVal TipoNew As String, ByVal DataInsAzienda As Integer, ByVal RuoloAziendale As String, ByVal DataFineRapporto As Integer, ByVal Matricola As String, ByVal PosInail As String, ByVal RepartoProd As String, ByVal Responsabile As String, ByVal ApprovaPermessi As PermessoApprovazione, ByVal ApprovaStraordinari As PermessoApprovazione, ByVal Mansioni As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not CambiaRuolo(DBdata, DBdataTran, CodiceAttuale, CodiceNew, TipoNew, DataInsAzienda, RuoloAziendale, DataFineRapporto, Matricola, PosInail, RepartoProd, Responsabile, ApprovaPermessi, ApprovaStraordinari, Mansioni) Then
				Throw New Exception("er_CambiaRuolo")
			End If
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

End Class
