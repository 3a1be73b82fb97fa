' Maintains the cost activity rows of a practice (table dt_cespiti_prat_att) and the
' comma-separated asset-code list stored on the practice header. Each operation has an overload
' that opens an ODBC connection on Login.DBAziendaString, begins a transaction, delegates to a
' transactional overload, and then commits or rolls back. The transactional overloads work on the
' caller's connection and transaction, log any exception and return False rather than throwing, so
' callers turn False back into an exception to reach their rollback. Editing or deleting an
' activity also updates the practice status and the header asset list; an edit additionally
' updates linked order rows, invoice cost rows and their depreciation. When UsaDitta is True,
' statements also match only rows whose DITTA is null, empty or equal to Login.Azienda.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniCespiti

#Region "Pratica"

    ''' <summary>
    ''' Aggiunge e toglie un cespite alla testata di un pratica
    ''' </summary>
    Public Function aggCespitiSuPratica(ByVal ChiavePratica As Integer, ByVal AddCespite As String, ByVal removeCespite As String, ByVal UsaDitta As Boolean) As Boolean
        ' The connection is created and owned here; the Finally block closes it whatever happens.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is begun here and passed to the key-based overload, so every write
            ' made by that chain is committed or rolled back together.
            DBDataTran = DBData.BeginTransaction

            ' The inner overload reports failure by returning False after logging, so an exception
            ' is raised here to reach the rollback; a failure is therefore logged twice, once
            ' inside and once here.
            If aggCespitiSuPratica(DBData, DBDataTran, ChiavePratica, AddCespite, removeCespite, UsaDitta) = False Then Throw New Exception("er_aggCespitiSuPratica_" & ChiavePratica)

            ' Commit runs only after the whole chain has returned True.
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On the success path the connection is already closed, so this close only runs after
            ' an exception.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge e toglie un cespite alla testata di un pratica
    ''' </summary>
    Public Function aggCespitiSuPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByVal AddCespite As String, ByVal removeCespite As String, ByVal UsaDitta As Boolean) As Boolean
        ' Loads the practice by key and forwards to the object-based overload within the same
        ' transaction.
        Try
            Dim objPratica As Pratica = RecuperaPratica(DBdata, DBdataTran, ChiavePratica, UsaDitta)

            ' A key of zero or less from RecuperaPratica is treated as "practice not found".
            If objPratica.Chiave <= 0 Then Throw New Exception("er_RecuperaPratica_" & ChiavePratica)
            If aggCespitiSuPratica(DBdata, DBdataTran, objPratica, AddCespite, removeCespite, UsaDitta) = False Then Throw New Exception("er_aggCespitiSuPratica_" & ChiavePratica)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge e toglie un cespite alla testata di un pratica
    ''' </summary>
    Public Function aggCespitiSuPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objPratica As Pratica, ByVal AddCespite As String, ByVal removeCespite As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim DatiCespitoSuAttivita As String
            ' Working copy of the header's comma-separated asset list; it is edited as a string
            ' and written back once at the end.
            DatiCespitoSuAttivita = objPratica.Cespiti

            ' A null or blank AddCespite skips the addition step entirely.
            If If(AddCespite, "").Trim() <> "" Then
                ' A trailing comma is appended to both the list and the code so the search looks
                ' for the code followed by a separator, e.g. list "A,B" becomes "A,B," and code
                ' "C" becomes "C,", which is not found, so C is added; code "B" gives "B,", which
                ' is found, so nothing is added.
                If (DatiCespitoSuAttivita.Trim() + ",").Trim().IndexOf((AddCespite + ",")) = -1 Then
                    ' The comma is added only when the list already has content, so adding "C" to
                    ' an empty list gives "C" rather than ",C".
                    If DatiCespitoSuAttivita.Trim() <> "" Then
                        DatiCespitoSuAttivita += ","
                    End If

                    DatiCespitoSuAttivita += AddCespite
                End If
            End If

            ' A null or blank removeCespite skips removal; removal runs after addition, so one
            ' call can swap an old code for a new one.
            If If(removeCespite, "").Trim() <> "" Then
                Dim canRemove As Boolean = True
                ' Reads every activity row of the practice in the current transaction; callers run
                ' this after updating or deleting their own activity row, so that row's new state
                ' is what gets checked here.
                Dim countAttivita As ArrayList = RecuperaListaAttivitaPratica(DBdata, DBdataTran, objPratica.Chiave, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                For Each objAttivita As Attivita In countAttivita
                    ' If any activity of the practice still references the code, it is kept in the
                    ' header list; the loop keeps scanning after a match but the flag cannot
                    ' become True again.
                    If objAttivita.Cespite = removeCespite Then
                        canRemove = False
                    End If
                Next
                If canRemove Then
                    ' A comma is appended so the last code also ends with a separator, then every
                    ' occurrence of code plus comma is removed, e.g. "A,B,C" becomes "A,B,C,",
                    ' removing "B," leaves "A,C,".
                    DatiCespitoSuAttivita = (DatiCespitoSuAttivita & ",").Replace(removeCespite & ",", "")
                End If

            End If
            ' Strips the single trailing comma left by the removal step (or present in the loaded
            ' list), e.g. "A,C," becomes "A,C".
            If DatiCespitoSuAttivita.EndsWith(",") Then
                DatiCespitoSuAttivita = DatiCespitoSuAttivita.Remove(DatiCespitoSuAttivita.Length - 1, 1)
            End If

            ' The practice is rewritten with every other field as it was loaded into objPratica;
            ' only the asset list is replaced by the edited string.
            If ModificaPratica(DBdata,
                               DBdataTran,
                               objPratica.Chiave,
                               objPratica.Oggetto,
                               objPratica.Descrizione,
                               objPratica.StatoPratica,
                               objPratica.UtenteAssegnato,
                               objPratica.DataAssegnazione,
                               objPratica.DataChiusura,
                               objPratica.UtenteChiusura,
                               objPratica.UnitaProduttiva,
                               objPratica.TipoProgetto,
                               objPratica.TipoCosto,
                               DatiCespitoSuAttivita,
                               objPratica.ChiaveRichiesta,
                               objPratica.Numero,
                               False,
                               objPratica.ChiaveTicket,
                               UsaDitta) = False Then Throw New Exception("Er_ModificaPratica_" & objPratica.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Transaction wrapper for the activity edit: opens the connection, runs the transactional
    ''' overload, and commits only if it returns True.
    ''' </summary>
    Public Function ModificaAttivitaPratica(ByVal Chiave As Integer, _
                                            ByVal Note As String, _
                                            ByVal Prodotto As String, _
                                            ByVal TipoRiga As TipoRigaPratica, _
                                            ByVal Cespite As String, _
                                            ByVal TipoAtt As String, _
                                            ByVal CentroDiCosto As String, _
                                            ByVal VoceDiCosto As String, _
                                            ByVal Fornitore As String, _
                                            ByVal DescFornitore As String, _
                                            ByVal Componenti As String, _
                                            ByVal QtaNecessaria As Decimal, _
                                            ByVal CUPrevisto As Decimal, _
                                            ByVal DataConsPrevista As Integer, _
                                            ByVal PeriodoConsPrevisto As String, _
                                            ByVal Oggetto As String, _
                                            ByVal Valuta As String, _
                                            ByVal IncrementoVita As Integer, _
                                            ByVal PrezzoDaDefinire As StatoConfermaPrezzo, _
                                            ByVal Approvata As ApprovazioneAttivitaPratica, _
                                            ByVal UM As String, _
                                            ByVal UsaDitta As Boolean,
                                            ByVal Rateale As Boolean,
                                            ByVal PeriodoRate As Periodo,
                                            ByVal NumRate As Integer,
                                            ByVal DataInizioRate As Integer,
                                            ByVal Famiglia As String,
                                            ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' All updates made by the edit, including order rows, invoice costs and depreciation,
            ' run inside this one transaction.
            DBdataTran = DBdata.BeginTransaction

            ' The transactional overload logs and returns False on failure; throwing here sends
            ' control to the rollback.
            If ModificaAttivitaPratica(DBdata, DBdataTran, Chiave, Note, Prodotto, TipoRiga, Cespite, TipoAtt, CentroDiCosto, VoceDiCosto, Fornitore, DescFornitore, Componenti, QtaNecessaria, CUPrevisto, DataConsPrevista, PeriodoConsPrevisto, Oggetto, Valuta, IncrementoVita, PrezzoDaDefinire, Approvata, UM, UsaDitta, Rateale, PeriodoRate, NumRate, DataInizioRate, Famiglia, ListaParametriCespiti) = False Then Throw New Exception("er_ModificaAttivitaPratica_" & Chiave)

            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing if opening the connection failed, so rollback is
            ' attempted only when it exists.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' A State value of 0 is ConnectionState.Closed, so the close runs only when the
            ' success path did not already close the connection.
            If CInt(DBdata.State) <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates one activity row, then refreshes the practice status and, if the asset code changed,
    ''' propagates the new code to the practice header, linked order rows and unshared invoice cost
    ''' rows, deleting and recalculating their depreciation. Any failure throws inside the Try, is
    ''' logged, and makes the method return False so the caller can roll back.
    ''' </summary>
    Public Function ModificaAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, _
                                            ByVal Note As String, _
                                            ByVal Prodotto As String, _
                                            ByVal TipoRiga As TipoRigaPratica, _
                                            ByVal Cespite As String, _
                                            ByVal TipoAtt As String, _
                                            ByVal CentroDiCosto As String, _
                                            ByVal VoceDiCosto As String, _
                                            ByVal Fornitore As String, _
                                            ByVal DescFornitore As String, _
                                            ByVal Componenti As String, _
                                            ByVal QtaNecessaria As Decimal, _
                                            ByVal CUPrevisto As Decimal, _
                                            ByVal DataConsPrevista As Integer, _
                                            ByVal PeriodoConsPrevisto As String, _
                                            ByVal Oggetto As String, _
                                            ByVal Valuta As String, _
                                            ByVal IncrementoVita As Integer, _
                                            ByVal PrezzoDaDefinire As StatoConfermaPrezzo, _
                                            ByVal Approvata As ApprovazioneAttivitaPratica, _
                                            ByVal UM As String, _
                                            ByVal UsaDitta As Boolean,
                                            ByVal Rateale As Boolean,
                                            ByVal PeriodoRate As Periodo,
                                            ByVal NumRate As Integer,
                                            ByVal DataInizioRate As Integer,
                                            ByVal Famiglia As String,
                                            ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean


        Try

            ' The current row is loaded before the update so its old asset code can be compared
            ' with the new one later.
            Dim objAttivita As Attivita = Me.RecuperaAttivitaPratica(DBdata, DBdataTran, Chiave, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of zero or less means the activity was not found.
            If objAttivita.Chiave <= 0 Then Throw New Exception("er_RecuperaAttivitaPratica_" & Chiave)

            ' The owning practice is needed both for the closing-year check and for the status and
            ' asset-list updates that follow.
            Dim objPratica As Pratica = Me.RecuperaPratica(DBdata, DBdataTran, objAttivita.ChiavePratica, UsaDitta)

            If objPratica.Chiave <= 0 Then Throw New Exception("er_RecuperaPratica_" & objAttivita.ChiavePratica)

            ' Stays 0 when the parameter is present but empty, which lets any practice through the
            ' closing-year check.
            Dim AnnoUltimaChiusura As Integer = 0

            ' The parameter must exist in Login.ParametriAziendali; a missing key aborts the edit
            ' rather than assuming no closing year.
            If Login.ParametriAziendali.ContainsKey("ANNOCHIUSURACESPITI") = False Then Throw New Exception("er_No_ParametroAziendale_ANNOCHIUSURACESPITI_Ditta_" & Login.Azienda)

            If Login.ParametriAziendali.Item("ANNOCHIUSURACESPITI") <> "" Then
                AnnoUltimaChiusura = CInt(Login.ParametriAziendali.Item("ANNOCHIUSURACESPITI"))
            End If

            ' The reference year is the year of the practice's entry date, not the activity's.
            Dim AnnoRiferimento As Integer = objPratica.DataImmissione.Year

            ' Practices entered in the last closed year or earlier cannot be edited, e.g. with
            ' closing year Y a practice entered in year Y is refused and one entered in year Y+1
            ' is allowed.
            If AnnoUltimaChiusura >= AnnoRiferimento Then Throw New Exception("ModificaAttivitaPratica_" & Chiave & ": Non è possibile modificare il costo. ANNOCHIUSURACESPITI: " & AnnoUltimaChiusura)

            ' The UPDATE mixes "?" placeholders with values written straight into the text; ODBC
            ' binds placeholders by position, so the parameters added below must follow the order
            ' of the "?" marks exactly.
            Dim strSql As String = "UPDATE dt_cespiti_prat_att SET"

            ' The audit timestamp is set by the database, while user and program go through
            ' parameters.
            strSql &= " PWDATA=CURRENT_TIMESTAMP,"
            strSql &= " PWUTENTE=?,"
            strSql &= " PWPROGRAMMA=?,"
            strSql &= " OGGETTO=?,"
            strSql &= " NOTE=?,"
            strSql &= " TIPOATT=?,"
            strSql &= " CENTRODICOSTO=?,"
            strSql &= " VOCEDICOSTO=?,"
            strSql &= " FORNITORE=?,"
            strSql &= " DESCFORNITORE=?,"
            strSql &= " COMPONENTI=?,"
            ' Decimals are rounded to 6 places and any comma is replaced with a dot so the SQL
            ' literal uses a dot separator under any culture, e.g. 12,3456789 becomes "12.345679".
            strSql &= " QTANECESSARIA=" & Math.Round(QtaNecessaria, 6).ToString.Replace(",", ".") & ","
            strSql &= " CUPREVISTO=" & Math.Round(CUPrevisto, 6).ToString.Replace(",", ".") & ","
            ' The delivery date is an integer and is written as a quoted literal.
            strSql &= " DATACONSPREVISTA='" & DataConsPrevista & "',"
            strSql &= " PERIODOCONSPREVISTO=?,"
            strSql &= " PRODOTTO=?,"
            ' Enumerations are stored as their integer values, here quoted, in the next lines
            ' unquoted.
            strSql &= " TIPORIGA='" & CInt(TipoRiga) & "',"
            strSql &= " CESPITE=?,"
            strSql &= " VALUTA=?,"
            strSql &= " INCREMENTOVITA=" & IncrementoVita & ","
            strSql &= " PREZZODADEFINIRE=" & CInt(PrezzoDaDefinire) & ","
            strSql &= " APPROVATA=" & CInt(Approvata) & ","
            strSql &= " UM=?,"

            ' The Boolean is stored as an integer through Utility.Convert_BooleanToInt.
            strSql &= " RATEALE =" & Utility.Convert_BooleanToInt(Rateale) & ","
            strSql &= " PERIODORATE =" & CInt(PeriodoRate) & ","
            strSql &= " NUMRATE =" & NumRate & ","
            strSql &= " DATAINIZIORATE =" & DataInizioRate & ","
            ' FAMIGLIA is the last assignment, so it has no trailing comma before the WHERE
            ' clause.
            strSql &= " FAMIGLIA=?"


            ' The key is written into the text; the optional DITTA placeholder below is the final
            ' "?".
            strSql &= " WHERE CHIAVE=" & Chiave

            If UsaDitta Then
                strSql += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim cmdDBCommand As OdbcCommand

            ' The command is bound to the caller's transaction so it sees and shares that
            ' transaction's uncommitted changes.
            cmdDBCommand = New OdbcCommand(strSql, DBdata, DBdataTran)

            ' Parameter names are only labels for ODBC; these additions match the "?" order from
            ' PWUTENTE through FAMIGLIA, and null inputs become empty strings.
            cmdDBCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmdDBCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Free-text fields are filtered through Utility.ValidateString with a MatchType chosen
            ' per field before being bound.
            cmdDBCommand.Parameters.AddWithValue("OGGETTO", Utility.ValidateString(If(Oggetto, ""), MatchType.LettereNumeri_EstesoConSpazio))
            cmdDBCommand.Parameters.AddWithValue("NOTE", Utility.ValidateString(If(Note, ""), MatchType.Libero))
            cmdDBCommand.Parameters.AddWithValue("TIPOATT", If(TipoAtt, ""))
            cmdDBCommand.Parameters.AddWithValue("CENTRODICOSTO", If(CentroDiCosto, ""))
            cmdDBCommand.Parameters.AddWithValue("VOCEDICOSTO", If(VoceDiCosto, ""))
            cmdDBCommand.Parameters.AddWithValue("FORNITORE", If(Fornitore, ""))
            cmdDBCommand.Parameters.AddWithValue("DESCFORNITORE", Utility.ValidateString(If(DescFornitore, ""), MatchType.Libero))
            cmdDBCommand.Parameters.AddWithValue("COMPONENTI", Utility.ValidateString(If(Componenti, ""), MatchType.Libero))
            cmdDBCommand.Parameters.AddWithValue("PERIODOCONSPREVISTO", Utility.ValidateString(If(PeriodoConsPrevisto, ""), MatchType.LettereNumeri_EstesoConSpazio))
            cmdDBCommand.Parameters.AddWithValue("PRODOTTO", Utility.ValidateString(If(Prodotto, ""), MatchType.LettereNumeri_EstesoConSpazio))
            cmdDBCommand.Parameters.AddWithValue("CESPITE", If(Cespite, ""))
            cmdDBCommand.Parameters.AddWithValue("VALUTA", If(Valuta, ""))
            cmdDBCommand.Parameters.AddWithValue("UM", If(UM, ""))
            cmdDBCommand.Parameters.AddWithValue("FAMIGLIA", Utility.ValidateString(If(Famiglia, ""), MatchType.LettereNumeri_EstesoConSpazio))
            ' The DITTA value is bound last because its placeholder is the last one in the
            ' statement.
            If UsaDitta Then
                cmdDBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            ' Exactly one row must be updated; zero rows (wrong key or DITTA filter) or more than
            ' one aborts the edit.
            If cmdDBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If

            ' The practice status is re-evaluated after the change; a result of zero or less is
            ' treated as failure.
            If Me.ControllaStatoPratica(DBdata, DBdataTran, objPratica, UsaDitta) <= 0 Then
                Throw New Exception("Er_ModificaStatoPratica")
            End If

            ' For classic rows an empty asset code falls back to the product code. This happens
            ' after the UPDATE, so the stored activity row keeps the code as passed, while the
            ' header list, order rows and invoice costs below use the fallback.
            If TipoRiga = TipoRigaPratica.Classica Then
                If Cespite = "" Then
                    Cespite = Prodotto
                End If
            End If

            ' Propagation runs only when the effective asset code differs from the one loaded
            ' before the update.
            If objAttivita.Cespite <> Cespite Then

                Dim CespiteVecchio As String = objAttivita.Cespite

                ' Adds the new code to the practice header and asks to remove the old one, which
                ' aggCespitiSuPratica drops only if no other activity of the practice still uses
                ' it.
                If aggCespitiSuPratica(DBdata, DBdataTran, objPratica, Cespite, CespiteVecchio, UsaDitta) = False Then Throw New Exception("er_aggCespitiSuPratica_" & Chiave)

                'MODIFICA ANCHE LE RIGHE SU ORDINE

                Dim EleAttivitaOrdine As ArrayList = Me.RecuperaListaAttivitaOrdine(DBdata, DBdataTran, objAttivita.ChiavePratica, Chiave, UsaDitta)
                ' Every order row linked to this practice and activity is rewritten with the new
                ' asset code and all its other fields as loaded.
                For Each objAttivitaOrdine As AttivitaOrdine In EleAttivitaOrdine
                    If ModificaAttivitaOrdine(DBdata, DBdataTran, objAttivitaOrdine.Chiave, _
                                            objAttivitaOrdine.TipoCosto, Cespite, _
                                            objAttivitaOrdine.ChiavePratica, _
                                            objAttivitaOrdine.ChiaveAttivitaPratica, _
                                            objAttivitaOrdine.NumeroPratica, _
                                            objAttivitaOrdine.DataPratica, _
                                            objAttivitaOrdine.OggettoPratica, _
                                            objAttivitaOrdine.TipoCostoPratica, _
                                            objAttivitaOrdine.ChiaveOrdine, _
                                            objAttivitaOrdine.ChiaveRigaOrdine, _
                                            objAttivitaOrdine.NumeroOrdine, _
                                            objAttivitaOrdine.DataOrdine, _
                                            objAttivitaOrdine.Fornitore, _
                                            objAttivitaOrdine.Valore, _
                                            objAttivitaOrdine.Valuta, _
                                            objAttivitaOrdine.Cambio, _
                                            objAttivitaOrdine.ValoreInValuta, _
                                            objAttivitaOrdine.UM, _
                                            objAttivitaOrdine.Quantita, _
                                            objAttivitaOrdine.Analizzato, _
                                            objAttivitaOrdine.Manuale, _
                                            UsaDitta) = False Then Throw New Exception("er_ModificaAttivitaOrdine_" & objAttivitaOrdine.Chiave)
                Next
                ' Invoice cost rows linked to this practice and activity are fetched so their
                ' asset code and depreciation can be brought in line.
                Dim ListaFatture As ArrayList = Me.RecuperaListaCostiFatture(DBdata, DBdataTran, UsaDitta, objAttivita.ChiavePratica, Chiave)
                For Each Riga As CostoFattura In ListaFatture
                    Dim eliminaSingoloCosto As Boolean = True
                    ' Loads every cost row that shares the same invoice and invoice line, to
                    ' detect an invoice line split across several cost rows.
                    Dim FattureCondivise As ArrayList = Me.RecuperaListaCostiFatturaDaChiaveFattura(DBdata, DBdataTran, Riga.ChiaveFattura, Riga.ChiaveRigaFattura, UsaDitta)
                    For Each RigaCondivisa As CostoFattura In FattureCondivise
                        ' Finding any row with a different key means the invoice line is shared,
                        ' so this cost row is left unchanged.
                        If RigaCondivisa.Chiave <> Riga.Chiave Then
                            eliminaSingoloCosto = False
                            Exit For
                        End If
                    Next

                    ' Only cost rows that alone cover their invoice line get the new asset code
                    ' and new depreciation.
                    If eliminaSingoloCosto Then
                        If Me.ModificaCostoFattura(DBdata, DBdataTran, Riga.Chiave, _
                            Riga.TipoCosto, Cespite, _
                                                   Riga.ChiavePratica, _
                            Riga.ChiaveAttivitaPratica, _
                            Riga.NumeroPratica, _
                            Riga.DataPratica, _
                            Riga.OggettoPratica, _
                            Riga.TipoCostoPratica, _
                            Riga.ChiaveFattura, _
                            Riga.ChiaveRigaFattura, _
                            Riga.NumeroFattura, _
                            Riga.DataFattura, _
                            Riga.Fornitore, _
                            Riga.Valore, _
                            Riga.Valuta, _
                            Riga.Cambio, _
                            Riga.ValoreInValuta, _
                            Riga.UM, _
                            Riga.Quantita, _
                            Riga.Analizzato, _
                            Riga.Manuale, _
                            Riga.DataCompetenza, _
                            Riga.CostoAggiuntivo, _
                            Riga.Nota, _
                            Riga.Capitalizzato, _
                            UsaDitta, _
                                                   ListaParametriCespiti) = False Then Throw New Exception("er_ModificaCostoFattura_" & Riga.Chiave)

                        ' Existing depreciation for this cost is deleted before any recalculation
                        ' so no entries from the old asset code remain.
                        If Me.EliminaAmmortamentiDaCostoFattura(DBdata, DBdataTran,
                                                                Riga.Chiave,
                                                                UsaDitta,
                                                                ListaParametriCespiti,
                                                                0) = False Then Throw New Exception("er_EliminaAmmortamentiDaCostoFattura_" & Riga.Chiave)

                        'RICALCOLO

                        If Cespite <> "" Then

                            ' If the new code is empty, depreciation is only deleted and not
                            ' rebuilt.
                            Dim cespitoMadre As String = ""
                            Dim figlio As String = ""
                            Dim fdb As New FunzioniDistintaBase(Login)
                            ' Looks up parent items of the asset in the bill of materials; when a
                            ' parent exists, depreciation is computed on it, with this asset as
                            ' the child.
                            Dim elePadri As ArrayList = fdb.RecuperaPadri(DBdata, DBdataTran, Cespite, 0)
                            If elePadri.Count > 0 Then
                                ' Only the first parent returned is used.
                                Dim riga_ As FunzioniDistintaBase.DistintaBase = CType(elePadri.Item(0), FunzioniDistintaBase.DistintaBase)
                                cespitoMadre = riga_.Padre
                                figlio = Cespite
                            Else
                                ' Without a parent, the asset acts as both mother and child.
                                cespitoMadre = Cespite
                                figlio = Cespite
                            End If

                            ' The mother asset record is loaded to get its depreciation settings.
                            Dim objCespite As Cespite = Me.PrelevaCespite(DBdata, DBdataTran, cespitoMadre, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                            ' An empty product code on the loaded record means no asset was found,
                            ' and recalculation is skipped without error.
                            If objCespite.CodiceProdotto <> "" Then
                                Dim PercentualeAmmortamento As Decimal = 0
                                Dim PercentualeAmmortamentoPrimoAnno As Decimal = 0
                                ' Both percentages start at 0 and are read back from the lookup; a
                                ' negative result is treated as a failed lookup.
                                Me.RecuperaPercentualeAmmortamentoDaCespite(DBdata, DBdataTran, objCespite, cespitoMadre, UsaDitta, PercentualeAmmortamento, PercentualeAmmortamentoPrimoAnno)

                                If PercentualeAmmortamento < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoDaCespite_" & cespitoMadre)
                                If PercentualeAmmortamentoPrimoAnno < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoPrimoAnnoDaCespite_" & cespitoMadre)

                                ' Depreciation is rebuilt for this cost row up to the current
                                ' calendar year from Date.Now.
                                If Me.RicalcolaAmmortamentiCespite_DaCostoFattura(DBdata, DBdataTran,
                                                                                  cespitoMadre,
                                                                                  figlio,
                                                                                  PercentualeAmmortamento,
                                                                                  PercentualeAmmortamentoPrimoAnno,
                                                                                  Date.Now.Year,
                                                                                  Riga,
                                                                                  UsaDitta,
                                                                                  ListaParametriCespiti,
                                                                                  0) = False Then Throw New Exception("er_RicalcolaAMmortamentiCespite_DaCostoFattura_" & Riga.Chiave)

                            End If
                        End If
                    End If
                Next
            End If


            ' Reached only when the update and all propagation steps succeeded.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica lo Stato di Approvazione di una Attività al costo di una pratica
    ''' </summary>
    ''' <param name="Chiave">Chiave della tabella, record da modificare</param>
    ''' <param name="Approvata">Nuovo stato di approvazione</param>
    ''' <returns>True/False</returns>
    Public Function CambiaStatoApprovazioneAttivitaPratica(ByVal Chiave As Integer, ByVal Approvata As ApprovazioneAttivitaPratica, ByVal UsaDitta As Boolean) As Boolean

        ' Transaction wrapper for the approval change, with the same open, delegate, commit and
        ' rollback pattern as the other wrappers.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result from the inner overload is turned into an exception so the rollback
            ' runs.
            If Me.CambiaStatoApprovazioneAttivitaPratica(DBdata, DBdataTran, Chiave, Approvata, UsaDitta) = False Then Throw New Exception("er_CambiaStatoApprovazioneAttivitaPratica_" & Chiave)

            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Rollback only if the transaction was begun before the failure.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State 0 is ConnectionState.Closed; the close runs only if the connection is still
            ' open after an exception.
            If CInt(DBdata.State) <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Modifica lo Stato di Approvazione di una Attività al costo di una pratica
    ''' </summary>
    ''' <param name="DBdata">il database dove eseguire la modifica</param>
    ''' <param name="DBdataTran">il database transaction nel quale eseguire la modifica</param>
    ''' <param name="Chiave">Chiave della tabella, record da modificare</param>
    ''' <param name="Approvata">Nuovo stato di approvazione</param>
    ''' <returns>True/False</returns>
    Public Function CambiaStatoApprovazioneAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Approvata As ApprovazioneAttivitaPratica, ByVal UsaDitta As Boolean) As Boolean
        ' The activity is loaded without the DITTA filter, while the practice below is loaded with
        ' UsaDitta; both are used only as existence checks before the update.
        Try
            'Recupero l'attività 

            Dim objAttivita As Attivita = Me.RecuperaAttivitaPratica(DBdata, DBdataTran, Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of zero or less means the activity does not exist, and the update is not
            ' attempted.
            If objAttivita.Chiave <= 0 Then Throw New Exception("er_RecuperaAttivitaPratica_" & Chiave)

            'recupero la pratica

            Dim objPratica As Pratica = Me.RecuperaPratica(DBdata, DBdataTran, objAttivita.ChiavePratica, UsaDitta)

            ' Fails when the activity's practice cannot be loaded.
            If objPratica.Chiave <= 0 Then Throw New Exception("er_RecuperaPratica_" & objAttivita.ChiavePratica)

            ' Updates only the audit columns and APPROVATA; unlike ModificaAttivitaPratica there
            ' is no closing-year check and no practice status refresh.
            Dim strSql As String = "UPDATE dt_cespiti_prat_att SET"

            strSql = strSql & " PWDATA=CURRENT_TIMESTAMP,"
            strSql = strSql & " PWUTENTE=?,"
            strSql = strSql & " PWPROGRAMMA=?,"
            ' The new approval state is written as its integer value.
            strSql = strSql & " APPROVATA=" & CInt(Approvata)
            strSql = strSql & " WHERE CHIAVE=" & Chiave
            ' When filtering on DITTA, its placeholder follows PWUTENTE and PWPROGRAMMA, matching
            ' the order the parameters are added below.
            If UsaDitta Then
                strSql += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            Dim cmdDBCommand As OdbcCommand = Nothing

            ' A Nothing transaction is accepted here, in which case the command runs directly on
            ' the connection outside any transaction.
            If DBdataTran Is Nothing Then
                cmdDBCommand = New OdbcCommand(strSql, DBdata)
            Else
                cmdDBCommand = New OdbcCommand(strSql, DBdata, DBdataTran)
            End If

            cmdDBCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmdDBCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If UsaDitta Then
                cmdDBCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            ' Exactly one row must be affected; any other count throws and makes the method return
            ' False.
            If cmdDBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    'Dato la Chiave della Tabella, cancella una Riga su una Pratica
    'e tutte le appendici di Attività
    Public Function EliminaAttivitaPratica(ByVal Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean

        ' Transaction wrapper for the delete, so the link, order, activity and practice changes
        ' are undone together on failure.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A False result is turned into an exception so the rollback runs.
            If EliminaAttivitaPratica(DBdata, DBdataTran, Chiave, UsaDitta, ListaParametriCespiti) = False Then Throw New Exception("Er_Delete")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Rollback only if BeginTransaction succeeded.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection after an exception; on success it was already closed.
            If CInt(DBdata.State) <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    'Dato la Chiave della Tabella, cancella una Riga su una Pratica
    'e tutte le appendici di Attività
    Public Function EliminaAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        ' Deletes in dependency order: links, linked order rows, the activity row itself, then the
        ' practice status refresh and the header asset-list cleanup.
        Try
            ' The activity is loaded first because its practice key and asset code are needed
            ' after the row is gone.
            Dim objAttivita As Attivita = RecuperaAttivitaPratica(DBdata, DBdataTran, Chiave, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If objAttivita.Chiave <= 0 Then Throw New Exception("Er_RecuperaAttivita_" & Chiave)

            Dim objLegame As New FunzioniLegami(Login)

            ' Removes links in dt_legamipass of type "ATPR" that reference this activity in either
            ' direction.
            Dim NumeroLegamiEliminati As Integer = objLegame.EliminaLegame(DBdata, DBdataTran, "dt_legamipass", objAttivita.Chiave, "ATPR", FunzioniLegami.TipiLegami.Entrambi, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)

            'Elimino Gli Ordini collegati e le Righe Ordine collegate all'attività

            Dim ListaAttivitaOrdine As ArrayList = RecuperaListaAttivitaOrdine(DBdata, DBdataTran, objAttivita.ChiavePratica, objAttivita.Chiave, UsaDitta)

            ' Each linked order row is deleted through EliminaAttivitaOrdine, which also receives
            ' the asset parameters; the first failure aborts the delete.
            For Each objAttivitaOrdine As AttivitaOrdine In ListaAttivitaOrdine
                If EliminaAttivitaOrdine(DBdata, DBdataTran, objAttivitaOrdine.Chiave, UsaDitta, ListaParametriCespiti) = False Then Throw New Exception("er_EliminaAttivitaOrdine_" & objAttivitaOrdine.Chiave)
            Next

            ' Conditions are collected in a StringCollection passed to Utility.DeleteRecord; the
            ' DITTA condition embeds Login.Azienda directly in the text.
            Dim strWhere As New Collections.Specialized.StringCollection
            strWhere.Add("CHIAVE=" & Chiave)
            If UsaDitta Then
                strWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            End If

            ' Exactly one activity row must be deleted, otherwise the whole operation fails.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_cespiti_prat_att", strWhere, True) <> 1 Then Throw New Exception("er_DeleteRecord_dt_cespiti_prat_att")

            ' The practice is reloaded after the delete so the status refresh and the asset-list
            ' update work on its current state.
            Dim objPratica As Pratica = Me.RecuperaPratica(DBdata, DBdataTran, objAttivita.ChiavePratica, UsaDitta)

            If objPratica.Chiave <= 0 Then Throw New Exception("Er_objPratica_" & objAttivita.ChiavePratica)

            ' A status result of zero or less is treated as failure.
            If Me.ControllaStatoPratica(DBdata, DBdataTran, objPratica, UsaDitta) <= 0 Then Throw New Exception("Er_ModificaStatoPratica")

            ' Nothing is added and the deleted activity's code is offered for removal; since the
            ' row is already gone, the code leaves the header list only if no remaining activity
            ' uses it.
            If Me.aggCespitiSuPratica(DBdata, DBdataTran, objPratica, "", objAttivita.Cespite, UsaDitta) = False Then Throw New Exception("er_aggCespitiSuPratica_" & objAttivita.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
