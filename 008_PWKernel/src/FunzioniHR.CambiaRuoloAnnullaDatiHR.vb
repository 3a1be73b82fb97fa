' Moves an HR person to a new code and cancels HR records, all through ODBC transactions.
' CambiaRuolo reads the current HR, CV and access-control data, writes copies under CodiceNew, and
' moves badge punches and job roles. It then copies interviews, study and work history,
' attachments, courses and medical visits, and finally cancels the old record through
' AnnullaDatiHR. The AnnullaDatiHR overloads differ only in which connections they open and commit
' themselves; the five-argument one sets the flags. Every method logs failures through
' Utility.LogRecord and returns False instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.Extensions.StringExtensions
Imports TelnoVan.Extensions.DataTableExtensions

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Apart from the attachment copy, every step runs on the caller's DBdata/DBdataTran, and this
    ''' method never commits or rolls back that transaction. On False the caller must roll back to
    ''' discard the partial copy. The attachment connection is committed inside this method, so a
    ''' rollback by the caller does not reach it.
    ''' </summary>
    Public Function CambiaRuolo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceAttuale As String, CodiceNew As String, TipoNew As String, DataInsAzienda As Integer,
                                ByVal RuoloAziendale As String, ByVal DataFineRapporto As Integer, ByVal Matricola As String, ByVal PosInail As String, ByVal RepartoProd As String, ByVal Responsabile As String,
                                ApprovaPermessi As PermessoApprovazione, ApprovaStraordinari As PermessoApprovazione, Mansioni As String) As Boolean

        ' Each step that fails throws an exception whose message carries an "er_" tag and the key
        ' involved. The Catch at the end turns it into a log record and a False result.
        Try
            Dim DatiAnagraficiHR As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBdata, DBdataTran, CodiceAttuale)
            ' A lookup that finds nothing returns an empty Codice. "& """ turns Nothing into an
            ' empty string so that Trim cannot fail.
            If (DatiAnagraficiHR.Codice & "").Trim() = "" Then
                Throw New Exception("erPrelevaAnagraficaDatiHR_" & CodiceAttuale)
            End If

            ' The CV and all later lookups use the code stored on the HR record, not the
            ' CodiceAttuale argument.
            Dim DatiCV As DatiCVDipendente = PrelevaAnagraficaDatiCV(DBdata, DBdataTran, DatiAnagraficiHR.Codice)
            If (DatiCV.Codice & "").Trim() = "" Then
                Throw New Exception("er_PrelevaAnagraficaDatiCV_" & DatiAnagraficiHR.Codice)
            End If


            ' Access-control data is required, because its two badges drive the punch transfer
            ' below.
            Dim DatiControlloAccessi As DatiControlloAccessi = RecuperaDatiControlloAccesso(DBdata, DBdataTran, DatiAnagraficiHR.Codice)
            If (DatiControlloAccessi.CodDipendente & "").Trim() = "" Then
                Throw New Exception("er_RecuperaDatiControlloAccesso_" & DatiAnagraficiHR.Codice)

            End If

            '---Prelevo i colloqui effettuati per l'anagrafica attuale
            Dim ListaCollquiHR As ArrayList = RecuperaColloqui(DBdata, DBdataTran, DatiAnagraficiHR.Codice)

            '---Inserisco i nuovi dati dell'anagrafica
            If InserisciDatiHR(DBdata, DBdataTran, CodiceNew, TipoNew,
                                DatiAnagraficiHR.Nome, DatiAnagraficiHR.Cognome, DatiAnagraficiHR.Sesso, DatiAnagraficiHR.Cittadinanza,
                                DatiAnagraficiHR.DataNascita, DatiAnagraficiHR.LocNascita, DatiAnagraficiHR.ProvNascita, DatiAnagraficiHR.NazNascita, DatiAnagraficiHR.LocalitaRes, DatiAnagraficiHR.ViaRes,
                                DatiAnagraficiHR.CivicoRes, DatiAnagraficiHR.CAPRes, DatiAnagraficiHR.ProvinciaRes, DatiAnagraficiHR.NazioneRes, DatiAnagraficiHR.Telefono,
                                DatiAnagraficiHR.Cellulare, DatiAnagraficiHR.Email, DataInsAzienda, DatiAnagraficiHR.Codice, RuoloAziendale,
                                DatiAnagraficiHR.AreaStudiUniversitari, DatiAnagraficiHR.IndirizzoStudiSuperiori, DataFineRapporto, DatiAnagraficiHR.Universita, DatiAnagraficiHR.ProvenienzaCandidato,
                                DatiAnagraficiHR.CodiceFiscale, Matricola, PosInail, RepartoProd, Responsabile, ApprovaPermessi, ApprovaStraordinari, DatiAnagraficiHR.SquadraCosti, DatiAnagraficiHR.TelefonoAziendale, DatiAnagraficiHR.EmailAziendale, DatiAnagraficiHR.CostoOrario, DatiAnagraficiHR.Qualifica, DatiAnagraficiHR.Livello, DatiAnagraficiHR.ContrattoApplicato, DatiAnagraficiHR.TipoContratto, DatiAnagraficiHR.TipoOrarioContratto, DatiAnagraficiHR.PercPartTime, DatiAnagraficiHR.RAL, DatiAnagraficiHR.Benefit, DatiAnagraficiHR.RepartiAbilitati, DatiAnagraficiHR.Sede, DatiAnagraficiHR.ImpiantoDefault, DatiAnagraficiHR.LivelloCoinvolgimentoRichieste, DatiAnagraficiHR.DipendentiSempreCoinvolti) = False Then

                ' The new HR row takes its personal fields from the old record. Start date, role,
                ' end date, registration number, INAIL position, department, manager and approval
                ' rights come from the arguments. The old code is passed along as well.
                Throw New Exception("er_InserisciNuovoElemento_" & CodiceNew)

            End If

            ' The accounting links are copied unchanged to the new code: expense-note, credit-card
            ' and cash accounts, cost centre and cost item.
            If ModificaContabilitaAssociata(DBdata, DBdataTran, CodiceNew, DatiAnagraficiHR.ContoNotaSpesa, DatiAnagraficiHR.ContoCartaCredito, DatiAnagraficiHR.ContoCassa, DatiAnagraficiHR.CentroDiCosto, DatiAnagraficiHR.VoceDiCosto) = False Then
                Throw New Exception("er_ModificaContabilitaAssociata " & CodiceNew)
            End If

            '--------Duplico i dati curriculari
            If ModificaDatiCV(DBdata, DBdataTran, CodiceNew, DatiCV.Patente, DatiCV.Automunito, DatiCV.Lingue, DatiCV.TitoloStudio, DatiCV.StudiEffettuati, DatiCV.AltreEsperienzeLavorative, DatiCV.CapacitaRelazionali, DatiCV.CapacitaOrganizzative, DatiCV.CapacitaLavorative, DatiCV.Hobby) = False Then
                ' The curriculum fields are copied onto the new code.
                Throw New Exception("er_ModificaDatiCVNEw_" & CodiceNew)
            End If

            ' The squad, both badges, the site manager and the site list are re-created under the
            ' new code.
            If InserisciDatiControlloAccessi(DBdata, DBdataTran, CodiceNew, DatiControlloAccessi.Squadra, DatiControlloAccessi.Badge1, DatiControlloAccessi.Badge2, DatiControlloAccessi.ResponsabileSede, DatiControlloAccessi.ListaSedi) = False Then
                Throw New Exception("er_InserisciDatiControlloAccessi")
            End If

            Dim CoordinateBancarieAttuali = PrelevaCoordinateBancarieDipendente(DBdata, DBdataTran, DatiAnagraficiHR.Codice)

            ' Bank details are optional. They are copied only when the old record has a row, which
            ' shows as a non-empty CodiceDipendente.
            If (CoordinateBancarieAttuali.CodiceDipendente & "").Trim() <> "" Then
                If InserisciCoordinateBancarieDipendente(DBdata, DBdataTran, CodiceNew, (CoordinateBancarieAttuali.Iban & "").Trim(), (CoordinateBancarieAttuali.Banca & "").Trim()) = False Then
                    Throw New Exception("er_InserisciCoordinateBancarie")
                End If
            End If

            '''''''------------------------TIMBRATURE

            Dim ListaTimbra1NoDipAttuale As ArrayList = RecuperaTimbratureNoDipDaBadge(DBdata, DBdataTran, DatiControlloAccessi.Badge1)
            ' Nothing signals a failed read, while an empty list just means the badge has no
            ' pending punches.
            If ListaTimbra1NoDipAttuale Is Nothing Then
                Throw New Exception("er_RecuperaTimbratureNoDipDaBadge_" & DatiControlloAccessi.Badge1)
            End If

            Dim Timbrat1Dip As TimbraturaNoDip
            If ListaTimbra1NoDipAttuale.Count > 0 Then
                For Each Timbratura As TimbraturaNoDip In ListaTimbra1NoDipAttuale

                    Timbrat1Dip = Timbratura
                    ' Each pending punch is inserted as a punch of CodiceAttuale with the same
                    ' times, type, origin (cast from Manuale), badge and notes, and only then
                    ' deleted from the pending table. An insert result of 0 or less is a failure.
                    If InserisciTimbratura(DBdata, DBdataTran, CodiceAttuale, Timbrat1Dip.DataOra, Timbrat1Dip.DataOraTimbr, Timbrat1Dip.TipoTimbr, CType(Timbrat1Dip.Manuale, OrigineTimbratura), DatiControlloAccessi.Badge1, Timbrat1Dip.Osservazioni, 0) <= 0 Then
                        Throw New Exception("er_InserisciTimbraturaDaTimbrNoDip_" & Timbrat1Dip.Chiave)
                    End If

                    If EliminaRegistrazioneNoDip(DBdata, DBdataTran, Timbrat1Dip.Chiave) = False Then
                        Throw New Exception("er_EliminaRegistrazioneNoDip_" & Timbrat1Dip.Chiave)
                    End If
                Next
            End If

            ' Badge 2 gets the same treatment, reusing the list variable.
            ListaTimbra1NoDipAttuale = RecuperaTimbratureNoDipDaBadge(DBdata, DBdataTran, DatiControlloAccessi.Badge2)
            If ListaTimbra1NoDipAttuale Is Nothing Then
                Throw New Exception("er_RecuperaTimbratureNoDipDaBadge_" & DatiControlloAccessi.Badge2)
            End If

            If ListaTimbra1NoDipAttuale.Count > 0 Then
                Dim Timbrat2Dip As TimbraturaNoDip
                For Each Timbratura As TimbraturaNoDip In ListaTimbra1NoDipAttuale

                    Timbrat2Dip = DirectCast(Timbratura, TimbraturaNoDip)
                    If InserisciTimbratura(DBdata, DBdataTran, CodiceAttuale, Timbrat2Dip.DataOra, Timbrat2Dip.DataOraTimbr, Timbrat2Dip.TipoTimbr, CType(Timbrat2Dip.Manuale, OrigineTimbratura), DatiControlloAccessi.Badge2, Timbrat2Dip.Osservazioni, 0) <= 0 Then
                        Throw New Exception("er_InserisciTimbraturaDaTimbrNoDip_" & Timbrat2Dip.Chiave)
                    End If

                    If EliminaRegistrazioneNoDip(DBdata, DBdataTran, Timbrat2Dip.Chiave) = False Then
                        Throw New Exception("er_EliminaRegistrazioneNoDip_" & Timbrat2Dip.Chiave)
                    End If

                Next
            End If

            '''''''--------------MANSIONI
            Dim ListaMansioni() As String = Mansioni.Trim().Split(","c)
            ' Mansioni is a comma-separated list of job codes. For example, " A,B, " trims to
            ' "A,B," and splits into "A", "B" and "", and the empty entry is skipped. Entries are
            ' not trimmed one by one, so "A, B" looks up " B". A Nothing argument fails at Trim
            ' and ends in the Catch.
            For Each Mansione As String In ListaMansioni
                If String.IsNullOrEmpty(Mansione) Then
                    Continue For
                End If

                Dim Mans = RecuperaAnagraficaMansione(DBdata, DBdataTran, Mansione)
                ' An unknown job code aborts the whole change.
                If (Mans.Codice & "") = "" Then
                    Throw New Exception("er_RecuperaAnagraficaMansione_" & Mansione)
                End If

                ' The new code gets the job code together with its extended description.
                If InserisciMansioneDipendente(DBdata, DBdataTran, CodiceNew, Mans.Codice, Mans.DescrizioneEstesa) = False Then
                    Throw New Exception("er_InserisciMansioneDipendente_" & Mans.Codice)
                End If

            Next

            '''''Duplico i dati dei colloqui
            If Not ListaCollquiHR Is DBNull.Value Then
                ' The interview list was read near the start, before the new HR row was inserted.
                ' Each interview is copied under CodiceNew and TipoNew, and a key of 0 or less
                ' counts as a failure.
                If ListaCollquiHR IsNot Nothing Then
                    If ListaCollquiHR.Count > 0 Then
                        Dim Colloquio As ColloquioHR
                        For Each Cll As ColloquioHR In ListaCollquiHR
                            Colloquio = Cll
                            If InserisciColloquio(DBdata, DBdataTran, CodiceNew, TipoNew, Colloquio.DataColloquio, Colloquio.Valutazione, Colloquio.Opinione) <= 0 Then
                                Throw New Exception("er_InserisciColloquio_" & Colloquio.Chiave)
                            End If
                        Next
                    End If

                End If

            End If

            '----------------------COPIO LA STORIA DEL DIPENDENTE ------------------

            Dim ListaEsperienzeUniversitarie As ArrayList = RecuperaEsperienzeUniversitarieDaCV(DBdata, DBdataTran, DatiCV.Codice)
            ' University experiences are read by CV code and copied to the new code one by one.
            If Not ListaEsperienzeUniversitarie Is DBNull.Value Then
                If ListaEsperienzeUniversitarie IsNot Nothing Then
                    If ListaEsperienzeUniversitarie.Count > 0 Then
                        Dim EspUni As EsperienzaUniversitaria
                        For Each EsperienzaUni As EsperienzaUniversitaria In ListaEsperienzeUniversitarie
                            EspUni = EsperienzaUni
                            If InserisciDatiEspUniversitaria(DBdata, DBdataTran, CodiceNew, EspUni.EnteEspUniversitaria, EspUni.Descrizione, EspUni.DataInizioEspUniversitaria, EspUni.DataFineEspUniversitaria) = False Then
                                Throw New Exception("er_InserisciDatiEspUniversitaria" & EspUni.Chiave)
                            End If

                        Next

                    End If

                End If

            End If

            ' Work experiences follow the same read-by-CV, copy-to-new-code pattern.
            Dim ListaEsperienzeLavorative As ArrayList = RecuperaEsperienzeLavorativeDaCV(DBdata, DBdataTran, DatiCV.Codice)
            If Not ListaEsperienzeLavorative Is DBNull.Value Then
                If ListaEsperienzeLavorative IsNot Nothing Then
                    If ListaEsperienzeLavorative.Count > 0 Then
                        Dim EspLav As EsperienzaLavorativa
                        For Each EsperienzaLav As EsperienzaLavorativa In ListaEsperienzeLavorative
                            EspLav = EsperienzaLav
                            If InserisciDatiEspLavorativa(DBdata, DBdataTran, CodiceNew, EspLav.AziendaEspLavorativa, EspLav.Descrizione, EspLav.DataInizioEspLavorativa, EspLav.DataFineEspLavorativa) = False Then
                                Throw New Exception("er_InserisciDatiEspLavorativa" & EspLav.Chiave)
                            End If
                        Next

                    End If

                End If

            End If

            ' Attachments are read by CV code, with an empty filter string and category Nessuno.
            Dim ListaAllegatiHR As ArrayList = RecuperaAllegati(DBdata, DBdataTran, DatiCV.Codice, "", CategoriaAllegato.Nessuno)

            If Not ListaAllegatiHR Is DBNull.Value Then
                If ListaAllegatiHR IsNot Nothing Then
                    If ListaAllegatiHR.Count > 0 Then

                        ' The archive connection is opened only when there is at least one
                        ' attachment to copy.
                        Dim DBAllegati As OdbcConnection = New OdbcConnection
                        Dim DBATran As OdbcTransaction = Nothing
                        Try

                        ' The archive database has its own connection string and its own
                        ' transaction, which is separate from DBdataTran.
                        DBAllegati.ConnectionString = Login.DBArchivioString
                        DBAllegati.Open()
                        DBATran = DBAllegati.BeginTransaction()

                        Dim FunzioniDoc As FunzioniDocumentale = New FunzioniDocumentale(Login)

                        Dim Allegato As Allegato

                        For Each Alleg As Allegato In ListaAllegatiHR
                            Allegato = Alleg

                            ' Document properties are read through the main transaction. A Codice
                            ' of 0 or less means the source document is missing.
                            Dim ProprietaAllegato As FunzioniDocumentale.DocumentProperty = FunzioniDoc.ProprietaDocumento(DBdata, DBdataTran, Allegato.CodiceDocumento)
                            If ProprietaAllegato.Codice <= 0 Then
                                Throw New Exception("er_DocOrigine_" & Allegato.CodiceDocumento)
                            End If


                            Dim PercorsoFile As String = ""
                            ' An empty file name means the archive returned no file, and the copy
                            ' stops at the Else branch below.
                            Dim NomeFile As String = FunzioniDoc.RecuperaFileFromPWArchivio(DBdata, DBdataTran, ProprietaAllegato.Codice) & ""
                            If (NomeFile & "").Trim() <> "" Then
                                PercorsoFile = NomeFile
                                ' The extension runs from the last dot to the end, and ViewName
                                ' runs after the last backslash. For example, "C:\doc\cv.pdf"
                                ' gives ".pdf" (passed on as "pdf") and "cv.pdf". A name with no dot
                                ' gets an empty extension.
                                Dim Estensione As String = If(PercorsoFile.LastIndexOf(".") >= 0, PercorsoFile.Substring(PercorsoFile.LastIndexOf("."), PercorsoFile.Length - PercorsoFile.LastIndexOf(".")), "")
                                Dim ViewName As String = PercorsoFile.ToString().Substring(PercorsoFile.LastIndexOf("\") + 1)
                                Dim NoteDoc As String = ""
                                If (ProprietaAllegato.Descrizione & "").Trim() <> "" Then
                                    NoteDoc = (ProprietaAllegato.Descrizione & "").Trim()
                                End If

                                ' SalvaFile receives both connections and returns the new document
                                ' key, or 0 on failure. The copy is tagged "HR" with the CV code
                                ' and keeps the source type, number and date, with the file name
                                ' as its view name.
                                Dim AllegCopiato As Long = FunzioniDoc.SalvaFile(DBdata, DBdataTran, DBAllegati, DBATran, ViewName, PercorsoFile, 0, NoteDoc, ProprietaAllegato.TipoDocumento, ProprietaAllegato.Numero, "HR", DatiCV.Codice, Login.Utente, 0, Estensione.Replace(".", ""), ProprietaAllegato.Data, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
                                If AllegCopiato = 0 Then
                                    Throw New Exception("er_SalvaFile")
                                End If


                                ' The new document key is linked to CodiceNew with the original
                                ' attachment's description, category and notes.
                                If InserisciRigaAllegato(DBdata, DBdataTran, CodiceNew, AllegCopiato, Allegato.Descrizione, ProprietaAllegato.TipoDocumento, Allegato.Categoria, Allegato.Note) <= 0 Then
                                    Throw New Exception("er_inserisciallegato")
                                End If
                            Else
                                Throw New Exception("er_RecuperaFileFromPWArchivio_" & ProprietaAllegato.Codice)
                            End If

                        Next
                        ' The commit is reached only after every attachment has been copied. If
                        ' any copy throws, the loop exits before this line.
                        DBATran.Commit()
                        Finally
                            ' Dispose runs on both success and failure, so the archive connection
                            ' is always released.
                            DBAllegati.Dispose()
                        End Try
                    End If

                End If

            End If

            '----------------------COPIO LA STORIA DEL DIPENDENTE ------------------
            Dim ListaCorsiDipendenteOLD As List(Of CorsoDipendente) = RecuperaListaCorsiDipendente(DBdata, DBdataTran, CodiceAttuale, 0)
            ' CorsiDipendenteReplicati maps each old course key to its new key. CorsiIniziali
            ' holds the old keys of courses whose initial course had not yet been copied when they
            ' were inserted. For example, with old courses [7 (initial 9), 9], course 7 is
            ' inserted with initial key 0 and queued. Course 9 is then inserted, giving {7→101,
            ' 9→102}, and the second loop sets 101's initial course to 102.
            Dim CorsiDipendenteReplicati As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
            Dim CorsiIniziali As List(Of Integer) = New List(Of Integer)
            For Each Corso As CorsoDipendente In ListaCorsiDipendenteOLD
                Dim ChiaveCorsoIniziale As Integer = 0

                If Corso.CorsoIniziale > 0 Then
                    If CorsiDipendenteReplicati.ContainsKey(Corso.CorsoIniziale) Then
                        ChiaveCorsoIniziale = CorsiDipendenteReplicati(Corso.CorsoIniziale)
                    Else
                        CorsiIniziali.Add(Corso.Chiave)
                    End If
                End If

                ' The new course keeps the old course's anagraphic key, dates, outcomes and
                ' certificate key. A returned key of 0 means the insert failed.
                Dim ChiaveCorso As Integer = InserisciCorsoDipendente(DBdata, DBdataTran, CodiceNew, Corso.ChiaveAnagrafica, Corso.OggettoCorso, Corso.DataInizio, Corso.DataFine, Corso.EnteErogatore, Corso.ModalitaErogazione, Corso.ModalitaFinanziamento, Corso.DurataTotale, Corso.TotaleOreEffettive, Corso.Completato, Corso.PeriodoValidita, Corso.TipoPeriodoValidita, Corso.DataScadenza, Corso.Esito, Corso.ValutazioneCorso, Corso.ValutazioneEnte, ChiaveCorsoIniziale, Corso.Note, Corso.ChiaveAttestato)
                If ChiaveCorso = 0 Then
                    Throw New Exception("er_InserisciCorsoDipendente")
                End If

                ' Dictionary.Add throws on a key that is already present, so a course listed twice
                ' aborts the change.
                CorsiDipendenteReplicati.Add(Corso.Chiave, ChiaveCorso)

                ' The old course is cancelled, and its schedule and reminder rows are repointed to
                ' the new key. This keeps those rows following the copy.
                If Not AnnullaCorsoDipendente(DBdata, DBdataTran, Corso.Chiave) Then
                    Throw New Exception("er_AnnullaCorsoDipendente " & Corso.Chiave)
                End If

                If Not ModificaChiaveCorsoSchedulazione(DBdata, DBdataTran, Corso.Chiave, ChiaveCorso) Then
                    Throw New Exception("er_ModificaChiaveCorsoSchedulazione " & Corso.Chiave)
                End If

                If Not ModificaChiaveCorsoAvvisoCorsoDipendente(DBdata, DBdataTran, Corso.Chiave, ChiaveCorso) Then
                    Throw New Exception("er_ModificaChiaveCorsoAvvisoCorsoDipendente " & Corso.Chiave)
                End If
            Next

            ' Second pass, which resolves the initial-course links that pointed forward in the
            ' list.
            For Each Corso As CorsoDipendente In ListaCorsiDipendenteOLD
                If CorsiIniziali.Contains(Corso.Chiave) Then
                    ' If the initial course is still missing from the map, it was not among this
                    ' employee's courses, and the change aborts.
                    If CorsiDipendenteReplicati.ContainsKey(Corso.CorsoIniziale) = False Then
                        Throw New Exception("er_corsoinizialemancante")
                    End If

                    If CorsiDipendenteReplicati.ContainsKey(Corso.Chiave) = False Then
                        Throw New Exception("er_chiavecorsomancante")
                    End If

                    If Not ModificaCorsoDipendenteIniziale(DBdata, DBdataTran, CorsiDipendenteReplicati(Corso.Chiave), CorsiDipendenteReplicati(Corso.CorsoIniziale)) Then
                        Throw New Exception("er_ModificaCorsoDipendenteIniziale " & CorsiDipendenteReplicati(Corso.Chiave))
                    End If

                    ' The key is removed once linked, so a repeated key in the list is processed
                    ' only once.
                    CorsiIniziali.Remove(Corso.Chiave)
                End If
            Next

            ' Medical visits are copied and their reminders repointed. The old visits themselves
            ' are cancelled later by AnnullaDatiHR on the old code.
            Dim ListaVisiteOLD As List(Of VisitaMedica) = RecuperaListaVisiteDipendente(DBdata, DBdataTran, CodiceAttuale, 0)
            For Each Visita As VisitaMedica In ListaVisiteOLD
                Dim ChiaveVisita As Integer = InserisciVisitaMedica(DBdata, DBdataTran, CodiceNew, Visita.ChiaveAnagrafica, CInt(Visita.Medico), Visita.OggettoVisita, Visita.DataOra, Visita.Completato, Visita.PeriodoValidita, Visita.TipoPeriodoValidita, Visita.Esito, Visita.Note, Visita.ChiaveCertificato)
                ' Only a negative key counts as a failure here.
                If ChiaveVisita < 0 Then
                    Throw New Exception("er_InserisciVisitaMedica")
                End If

                If Not ModificaChiaveVisitaAvvisoVisitaMedica(DBdata, DBdataTran, Visita.Chiave, ChiaveVisita) Then
                    Throw New Exception("er_ModificaChiaveVisitaAvvisoVisitaMedica " & Visita.Chiave)
                End If
            Next

            ' The final cancellation goes through the overload that opens and commits its own
            ' second connection. The data changes stay in the caller's transaction.
            If Not AnnullaDatiHR(DBdata, DBdataTran, DatiAnagraficiHR.Codice) Then
                Throw New Exception("er_AnnullaDatiHR_" & DatiAnagraficiHR.Codice)
            End If

            Return True
        Catch ex As Exception
            ' The log record carries the current user, and the False result tells the caller to
            ' roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every employee whose manager is CodiceOld is repointed to CodiceNew. ODBC binds "?" markers
    ''' by position, so the parameter names are ignored and the order of the two adds must match SET
    ''' then WHERE. Updating zero rows still counts as success.
    ''' </summary>
    Public Function AggiornaResponsabileAziendale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceOld As String, CodiceNew As String) As Boolean
        Try

            Dim SQL = "UPDATE an_hr_dipendenti SET RESPONSABILE=? WHERE RESPONSABILE=?"
            Dim cmd As OdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CodiceNew", CodiceNew & "")
            cmd.Parameters.AddWithValue("@CodiceOld", CodiceOld & "")

            If cmd.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_AggiornaResponsabileAziendale")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone cancellation: it opens its own company and data connections, each with a
    ''' transaction, and commits both only if the core overload succeeds.
    ''' </summary>
    Public Function AnnullaDatiHR(CodiceElemento As String) As Boolean

        Dim DBSystem As OdbcConnection = New OdbcConnection
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBSystem.ConnectionString = Login.DBAziendaString
            DBSystem.Open()
            DBSysTran = DBSystem.BeginTransaction()

            DBdata.ConnectionString = Login.DBString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction()

            ' The data connection is passed in the first pair, DBSys/DBSysTran, and the company
            ' connection in the second pair.
            If AnnullaDatiHR(DBdata, DBDataTran, DBSystem, DBSysTran, CodiceElemento) = False Then
                Throw New Exception("er_AnnullaElemento_" & CodiceElemento)
            End If

            DBSysTran.Commit()
            ' The company transaction is cleared once committed. If the data commit then throws,
            ' the Catch does not try to roll back a transaction that has already been committed.
            DBSysTran = Nothing
            DBDataTran.Commit()

            DBSystem.Close()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' The Finally closes whichever connection is still open. This includes the case where
            ' a later Open or BeginTransaction failed.
            If DBSystem.State <> ConnectionState.Closed Then
                DBSystem.Close()
            End If
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Cancellation inside the caller's data transaction. It opens one more connection with
    ''' Login.DBString, passes it as the DBSys pair and commits only that one, leaving DBDataTran to
    ''' the caller.
    ''' </summary>
    Public Function AnnullaDatiHR(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceElemento As String) As Boolean

        Dim DBSystem As OdbcConnection = New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing

        Try
            DBSystem.ConnectionString = Login.DBString
            DBSystem.Open()
            DBSysTran = DBSystem.BeginTransaction()

            If AnnullaDatiHR(DBSystem, DBSysTran, DBData, DBDataTran, CodiceElemento) = False Then
                Throw New Exception("er_AnnullaElemento_" & CodiceElemento)
            End If

            DBSysTran.Commit()

            DBSystem.Close()

            Return True

        Catch ex As Exception
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBSystem.State <> ConnectionState.Closed Then
                DBSystem.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Core cancellation: it sets STATO to "A" on the HR record and its dependent records and
    ''' cancels the linked user accounts. Nothing is committed here; both transactions belong to the
    ''' caller.
    ''' </summary>
    Public Function AnnullaDatiHR(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceElemento As String) As Boolean
        Try

            ' The record must have no company or the current company, and the code goes through
            ' ValidateString with the Sql match type before it is placed in the WHERE text.
            Dim ListaCampi = New Specialized.StringCollection() From
                {
                    "(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')",
                    "CODICE = '" & Utility.ValidateString((CodiceElemento & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "'"
                }
            ' Exactly one HR row must change. Zero rows (not found) or several rows both abort.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_dipendenti", "A", "STATO", ListaCampi) <> 1 Then
                Throw New Exception("er_AnnullaDatiHR")
            End If

            ListaCampi.Clear()
            ListaCampi.Add("CODICEDIPENDENTE='" + Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.Sql) + "'")
            ' Group memberships may number zero or more; only a negative result is a failure.
            If Utility.SetFlag(DBData, DBDataTran, "dt_accessi_dipendentigruppi", "A", "STATO", ListaCampi) < 0 Then
                Throw New Exception("er_AnnullaAbilitazione_" & CodiceElemento)
            End If

            '---Verifica dei dati curriculum non rimossi in fase di annulla
            Dim DatiCVDipendente As DatiCVDipendente = PrelevaAnagraficaDatiCV(DBData, DBDataTran, (CodiceElemento & "").Trim())
            ' A missing CV is not an error. Only an existing one is cancelled.
            If (DatiCVDipendente.Codice & "").Trim() <> "" Then
                If AnnullaDatiCV(DBData, DBDataTran, (CodiceElemento & "").Trim()) = False Then
                    Throw New Exception("er_AnnullaDatiCV_" & CodiceElemento)
                End If
            End If

            ' Access-control data is cancelled only when a row exists for the code.
            If (RecuperaDatiControlloAccesso(DBData, DBDataTran, (CodiceElemento & "").Trim()).CodDipendente & "").Trim() <> "" Then
                If AnnullaDatiControlloAccessi(DBData, DBDataTran, (CodiceElemento & "").Trim()) = False Then
                    Throw New Exception("er_AnnullaDatiControlloAccessi_" & CodiceElemento)
                End If
            End If


            Dim ListaColloqui As ArrayList = RecuperaColloqui(DBData, DBDataTran, (CodiceElemento & "").Trim())
            If Not ListaColloqui Is DBNull.Value Then
                If ListaColloqui IsNot Nothing Then
                    If ListaColloqui.Count > 0 Then
                        Dim Colloquio As ColloquioHR
                        For Each Cll As ColloquioHR In ListaColloqui
                            Colloquio = Cll
                            ' Each interview is cancelled by its own key.
                            If AnnullaDatiColloquio(DBData, DBDataTran, Colloquio.Chiave) = False Then
                                Throw New Exception("er_AnnullaColloquio_" & Colloquio.Chiave)
                            End If
                        Next
                    End If

                End If

            End If

            '''''Annullo i contatti di emergenza del dipendente
            If Not AnnullaContattiEmergenza(DBData, DBDataTran, (CodiceElemento & "").Trim()) Then
                ' Emergency contacts are cancelled with no existence check, and any failure
                ' aborts.
                Throw New Exception("er_AnnullaContattiEmergenza_" & CodiceElemento)
            End If


            Dim CoordinateBancarie = PrelevaCoordinateBancarieDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim())
            ' Bank details are cancelled only when present.
            If (CoordinateBancarie.CodiceDipendente & "").Trim() <> "" Then
                If AnnullaCoordinateBancarieDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim()) = False Then
                    Throw New Exception("er_AnnullaCoordinateBancarieDipendente_" & CodiceElemento)
                End If
            End If

            Dim ListaCorsi As List(Of CorsoDipendente) = RecuperaListaCorsiDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim(), 0)
            ' A Nothing or empty course list is skipped; otherwise every course is cancelled by
            ' key.
            If Not ListaCorsi Is Nothing AndAlso ListaCorsi.Count > 0 Then
                For Each Corso In ListaCorsi
                    If AnnullaCorsoDipendente(DBData, DBDataTran, Corso.Chiave) = False Then
                        Throw New Exception("er_AnnullaCorsoDipendente_" & Corso.Chiave)
                    End If
                Next
            End If

            Dim ListaVisite As List(Of VisitaMedica) = RecuperaListaVisiteDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim(), 0)
            ' Medical visits follow the same rule as courses.
            If Not ListaVisite Is Nothing AndAlso ListaVisite.Count > 0 Then
                For Each Visita In ListaVisite
                    If AnnullaVisitaMedica(DBData, DBDataTran, Visita.Chiave) = False Then
                        Throw New Exception("er_AnnullaVisitaMedica " & Visita.Chiave)
                    End If

                Next
            End If

            Dim FunzioniPegaso As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            ' User accounts linked to this employee are looked up on the DBSys connection for the
            ' current company. A Nothing result is a failure, not an empty set.
            Dim TuttiUtenti = FunzioniPegaso.RecuperaUtentiLegatiAElemento(DBSys, DBSysTran, Login.Azienda, CodiceElemento, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)

            If TuttiUtenti Is Nothing Then
                Throw New Exception("er_RecuperaUtentiLegatiAElemento " & CodiceElemento)
            End If

            If TuttiUtenti.Count > 0 Then
                For Each Utente As String In TuttiUtenti
                    ' Empty user names are skipped; each other linked account is cancelled, and
                    ' the first failure aborts.
                    If Utente.IsNotEmpty Then
                        If FunzioniPegaso.AnnullaUtente(DBSys, DBSysTran, Login, Utente) = False Then
                            Throw New Exception("er_AnnullaUtente " & Utente)
                        End If
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
End Class
