' Maintains the production-cycle phase rows in dt_prz_cicli: it inserts a phase, updates it,
' deletes it together with its attachments, notes and specifications, and switches the MASTER flag
' for every phase of a family and its specifications. The public overloads that take no
' transaction open a connection from Login.DBAziendaString (and, for deletion,
' Login.DBArchivioString), begin a transaction, delegate to the overload that takes the connection
' and transaction, and commit only when that returns True. The transaction-taking overloads never
' commit; they log exceptions through Utility.LogRecord and report failure as False or -1, so a
' caller chaining steps must check each result and roll back itself. After an update or delete the
' standard lot production time can be recomputed from the product's or family's phases and written
' into every supply record of the product.
Imports System.Math
Imports System.IO
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioneMail
Imports PWKernel.FunzioniAllegati
Imports PWKernel.FunzioniPWDatabase
Imports PWKernel.FunzioniUtenti
Imports PWKernel.FunzioniProdotti
Imports Siberix.ReportWriter


Partial Public Class FunzioniCicliProduzione

    ''' <summary>
    ''' Inserts one phase row inside the caller's transaction and returns its new CHIAVE, or -1
    ''' after logging any exception; it neither commits nor rolls back, so the caller must do so.
    ''' The four times are expected already in decimal hours, as produced by the
    ''' hours-minutes-seconds conversion in ModificaFaseCiclo.
    ''' </summary>
    Private Function InserisciFaseCiclo_Dati(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal CodiceProdotto As String, _
                                            ByVal FaseProduzione As String, _
                                            ByVal CentroDiLavoro As String, _
                                            ByVal TempoAttrezzaggioDecimal As Decimal, _
                                            ByVal TempoManodoperaDecimal As Decimal, _
                                            ByVal NumeroAddetti As Decimal, _
                                            ByVal TempoMacchinaDecimal As Decimal, _
                                            ByVal NumeroMacchine As Decimal, _
                                            ByVal QuantitaBase As Decimal, _
                                            ByVal TempoSovrapposizioneDecimal As Decimal, _
                                            ByVal OperazioneEsterna As Boolean, _
                                            ByVal CodiceAttrezzo As String, _
                                            ByVal DataInizio As Integer, _
                                            ByVal DataFine As Integer, _
                                            ByVal Sequenza As Integer, _
                                            ByVal MagazzinoPrelievo As String, _
                                            ByVal MagazzinoVersamento As String, _
                                            ByVal SoggettaRilevazione As Boolean, _
                                            ByVal AutoProgramma As Boolean, _
                                            ByVal Famiglia As String, _
                                            ByVal Master As Boolean _
                                             ) As Integer
        Try
            ' The key is computed as the current maximum plus one, read through the same
            ' transaction as the insert that uses it.
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM dt_prz_cicli"
            Dim SQLCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a NULL maximum, which an empty table
            ' returns, into "", so the first row gets key 1; otherwise, for example, a maximum of
            ' 41 yields key 42.
            Dim LastKey As String = SQLCommand.ExecuteScalar & ""
            Dim NewKey As Integer = 1
            If LastKey <> "" Then
                NewKey = Integer.Parse(LastKey) + 1
            End If

            SQLString = "INSERT INTO dt_prz_cicli("
            SQLString += "INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString += "CHIAVE,CODICEPRODOTTO,FASEPRODUZIONE,CENTRODILAVORO,TEMPOATTREZZAGGIO,TEMPOMANODOPERA,NUMEROADDETTI,TEMPOMACCHINA,NUMEROMACCHINE,QUANTITABASE,"
            SQLString += "TEMPOSOVRAPPOSIZIONE,OPERAZIONEESTERNA,CODICEATTREZZO,DATAINIZIO,DATAFINE,SEQUENZA,MAGAZZINOPRELIEVO,MAGAZZINOVERSAMENTO,SOGGETTARILEVAZIONE,AUTOPROGRAMMA,FAMIGLIA,MASTER)"
            SQLString += " VALUES("
            ' The lock columns (INUSE, USERINUSE, PRGINUSE), PWPROGRAMMA and STATO start empty or
            ' zero, while PWUTENTE and DITTA take the logged-in user and company from Login; the
            ' empty STATO is what the read queries below filter on.
            SQLString += "0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            SQLString += "'" & Utility.ValidateString(NewKey, MatchType.Numero) & "',"
            SQLString += "'" & Utility.ValidateString(CodiceProdotto, MatchType.Numero) & "',"
            SQLString += "'" & Utility.ValidateString(FaseProduzione, MatchType.Numero) & "',"
            SQLString += "'" & Utility.ValidateString(CentroDiLavoro, MatchType.Numero) & "',"
            ' Decimals are written as bare SQL numeric literals; the comma is replaced because
            ' under a culture with a comma decimal separator ToString gives "1,5", which would
            ' split the value list, whereas "1.5" is read as one number.
            SQLString += TempoAttrezzaggioDecimal.ToString.Replace(",", ".") & ","
            SQLString += TempoManodoperaDecimal.ToString.Replace(",", ".") & ","
            SQLString += NumeroAddetti.ToString.Replace(",", ".") & ","
            SQLString += TempoMacchinaDecimal.ToString.Replace(",", ".") & ","
            SQLString += NumeroMacchine.ToString.Replace(",", ".") & ","
            SQLString += QuantitaBase.ToString.Replace(",", ".") & ","
            SQLString += TempoSovrapposizioneDecimal.ToString.Replace(",", ".") & ","
            ' OPERAZIONEESTERNA and SOGGETTARILEVAZIONE are stored as the quoted text 'true' or
            ' 'false', while AUTOPROGRAMMA and MASTER further down go through
            ' Utility.Convert_BooleanToInt; the update overload keeps the same encoding for each
            ' column.
            SQLString += "'" & OperazioneEsterna.ToString().ToLower & "',"
            SQLString += "'" & Utility.ValidateString(CodiceAttrezzo, MatchType.Numero) & "',"
            SQLString += DataInizio & ","
            SQLString += DataFine & ","
            SQLString += Sequenza & ","
            SQLString += "'" & Utility.ValidateString(MagazzinoPrelievo, MatchType.Numero) & "',"
            SQLString += "'" & Utility.ValidateString(MagazzinoVersamento, MatchType.Numero) & "',"
            SQLString += "'" & SoggettaRilevazione.ToString.ToLower & "',"
            SQLString += Utility.Convert_BooleanToInt(AutoProgramma) & ","
            SQLString += "'" & Utility.ValidateString(Famiglia, MatchType.Numero) & "',"
            SQLString += Utility.Convert_BooleanToInt(Master) & ")"
            SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Anything other than exactly one affected row is turned into an exception, so the
            ' catch block logs it and the method returns -1 instead of the key.
            If SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciFaseCiclo_Dati")

            ' The key is returned so the caller can attach notes, attachments or specifications to
            ' the new phase within the same transaction.
            Return NewKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    'FUNZIONE MODIFICA RECORD
    Public Function ModificaFaseCiclo(ByVal Chiave As String, _
                                      ByVal FaseProduzione As String, _
                                      ByVal CentroDiLavoro As String, _
                                      ByVal OreAttrezzaggio As Decimal, _
                                      ByVal MinutiAttrezzaggio As Decimal, _
                                      ByVal SecondiAttrezzaggio As Decimal, _
                                      ByVal OreManodopera As Decimal, _
                                      ByVal MinutiManodopera As Decimal, _
                                      ByVal SecondiManodopera As Decimal, _
                                      ByVal NumeroAddetti As Decimal, _
                                      ByVal OreMacchina As Decimal, _
                                      ByVal MinutiMacchina As Decimal, _
                                      ByVal SecondiMacchina As Decimal, _
                                      ByVal NumeroMacchine As Decimal, _
                                      ByVal QuantitaBase As Decimal, _
                                      ByVal OreSovrapposizione As Decimal, _
                                      ByVal MinutiSovrapposizione As Decimal, _
                                      ByVal SecondiSovrapposizione As Decimal, _
                                      ByVal CodiceAttrezzo As String, _
                                      ByVal DataInizio As Integer, _
                                      ByVal DataFine As Integer, _
                                      ByVal Sequenza As Integer, _
                                      ByVal OperazioneEsterna As Boolean, _
                                      ByVal MagazzinoPrelievo As String, _
                                      ByVal MagazzinoVersamento As String, _
                                      ByVal SoggettaRilevazione As Boolean, _
                                      ByVal AggiornaTempoApprovvigionamento As Boolean, _
                                      ByVal AutoProgramma As Boolean _
                                      ) As Boolean
        ' Standalone entry point for editing a phase given hours, minutes and seconds: it owns the
        ' connection and transaction, so the update and the optional supply-time recalculation are
        ' committed together or not at all.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaFaseCiclo(DBdata, DBdataTran, _
                                     Chiave, _
                                     FaseProduzione, _
                                     CentroDiLavoro, _
                                     OreAttrezzaggio, _
                                     MinutiAttrezzaggio, _
                                     SecondiAttrezzaggio, _
                                     OreManodopera, _
                                     MinutiManodopera, _
                                     SecondiManodopera, _
                                     NumeroAddetti, _
                                     OreMacchina, _
                                     MinutiMacchina, _
                                     SecondiMacchina, _
                                     NumeroMacchine, _
                                     QuantitaBase, _
                                     OreSovrapposizione, _
                                     MinutiSovrapposizione, _
                                     SecondiSovrapposizione, _
                                     CodiceAttrezzo, _
                                     DataInizio, _
                                     DataFine, _
                                     Sequenza, _
                                     OperazioneEsterna, _
                                     MagazzinoPrelievo, _
                                     MagazzinoVersamento, _
                                     SoggettaRilevazione, _
                                     AggiornaTempoApprovvigionamento, _
                                     AutoProgramma) _
                Then Throw New Exception("impossibile aggiungere fase")

            ' The commit is reached only when the delegated overload returned True; a False result
            ' is turned into an exception so the catch block rolls everything back.
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' The rollback that follows is guarded because the exception can occur in Open or
            ' BeginTransaction, before any transaction exists.
            Utility.LogRecord(ex, Login.Utente)
            'transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' The Finally closes the connection on the failure path; on success it was already
            ' closed after the commit, and the state check prevents a second Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Converts each of the four times from separate hours, minutes and seconds into decimal hours
    ''' and passes them on to the overload that writes the row; it uses the caller's connection and
    ''' transaction and does not commit.
    ''' </summary>
    Public Function ModificaFaseCiclo(ByRef DBdata As OdbcConnection, _
                                      ByRef DBdataTran As OdbcTransaction, _
                                      ByVal Chiave As String, _
                                      ByVal FaseProduzione As String, _
                                      ByVal CentroDiLavoro As String, _
                                      ByVal OreAttrezzaggio As Decimal, _
                                      ByVal MinutiAttrezzaggio As Decimal, _
                                      ByVal SecondiAttrezzaggio As Decimal, _
                                      ByVal OreManodopera As Decimal, _
                                      ByVal MinutiManodopera As Decimal, _
                                      ByVal SecondiManodopera As Decimal, _
                                      ByVal NumeroAddetti As Decimal, _
                                      ByVal OreMacchina As Decimal, _
                                      ByVal MinutiMacchina As Decimal, _
                                      ByVal SecondiMacchina As Decimal, _
                                      ByVal NumeroMacchine As Decimal, _
                                      ByVal QuantitaBase As Decimal, _
                                      ByVal OreSovrapposizione As Decimal, _
                                      ByVal MinutiSovrapposizione As Decimal, _
                                      ByVal SecondiSovrapposizione As Decimal, _
                                      ByVal CodiceAttrezzo As String, _
                                      ByVal DataInizio As Integer, _
                                      ByVal DataFine As Integer, _
                                      ByVal Sequenza As Integer, _
                                      ByVal OperazioneEsterna As Boolean, _
                                      ByVal MagazzinoPrelievo As String, _
                                      ByVal MagazzinoVersamento As String, _
                                      ByVal SoggettaRilevazione As Boolean, _
                                      ByVal AggiornaTempoApprovvigionamento As Boolean, _
                                      ByVal AutoProgramma As Boolean _
                                      ) As Boolean
        Try
            ' Each triple is padded to two digits per part and parsed with the fixed "HH:mm:ss"
            ' pattern, so hours must be 0 to 23 and minutes and seconds 0 to 59, each printing as
            ' one or two digits; anything else makes ParseExact throw, which is logged and returns
            ' False without writing.
            Dim FormatoEuropeo As New Globalization.DateTimeFormatInfo

            'memorizzo attrezzaggio, manodopera, macchina e sovrapposizione in base oraria
            Dim TempoAttrezzaggio As DateTime = DateTime.ParseExact(OreAttrezzaggio.ToString.PadLeft(2, "0") & ":" & _
                                                                    MinutiAttrezzaggio.ToString.PadLeft(2, "0") & ":" & _
                                                                    SecondiAttrezzaggio.ToString.PadLeft(2, "0"), _
                                                                    "HH:mm:ss", FormatoEuropeo)
            Dim TempoManodopera As DateTime = DateTime.ParseExact(OreManodopera.ToString.PadLeft(2, "0") & ":" & _
                                                                   MinutiManodopera.ToString.PadLeft(2, "0") & ":" & _
                                                                   SecondiManodopera.ToString.PadLeft(2, "0"), _
                                                                   "HH:mm:ss", FormatoEuropeo)
            Dim TempoMacchina As DateTime = DateTime.ParseExact(OreMacchina.ToString.PadLeft(2, "0") & ":" & _
                                                                MinutiMacchina.ToString.PadLeft(2, "0") & ":" & _
                                                                SecondiMacchina.ToString.PadLeft(2, "0"), _
                                                                "HH:mm:ss", FormatoEuropeo)
            Dim TempoSovrapposizione As DateTime = DateTime.ParseExact(OreSovrapposizione.ToString.PadLeft(2, "0") & ":" & _
                                                                    MinutiSovrapposizione.ToString.PadLeft(2, "0") & ":" & _
                                                                    SecondiSovrapposizione.ToString.PadLeft(2, "0"), _
                                                                    "HH:mm:ss", FormatoEuropeo)
            ' Only the time of day of the parsed value matters, and TotalHours gives its fraction
            ' of hours: 1 h 30 min 0 s becomes "01:30:00" and then 1.5, while 0 h 45 min 0 s
            ' becomes 0.75.
            Dim TempoAttrezzaggioDecimal As Double = TempoAttrezzaggio.TimeOfDay.TotalHours
            Dim TempoManodoperaDecimal As Double = TempoManodopera.TimeOfDay.TotalHours
            Dim TempoMacchinaDecimal As Double = TempoMacchina.TimeOfDay.TotalHours
            Dim TempoSovrapposizioneDecimal As Double = TempoSovrapposizione.TimeOfDay.TotalHours

            ' The Double hour values are converted to Decimal on this call, which matches the
            ' overload taking single decimal times by its argument count.
            If Not ModificaFaseCiclo(DBdata, DBdataTran, _
                                     Chiave, _
                                     FaseProduzione, _
                                     CentroDiLavoro, _
                                     TempoAttrezzaggioDecimal, _
                                     TempoManodoperaDecimal, _
                                     NumeroAddetti, _
                                     TempoMacchinaDecimal, _
                                     NumeroMacchine, _
                                     QuantitaBase, _
                                     TempoSovrapposizioneDecimal, _
                                     CodiceAttrezzo, _
                                     DataInizio, _
                                     DataFine, _
                                     Sequenza, _
                                     OperazioneEsterna, _
                                     MagazzinoPrelievo, _
                                     MagazzinoVersamento, _
                                     SoggettaRilevazione, _
                                     AggiornaTempoApprovvigionamento, _
                                     AutoProgramma) _
                Then Throw New Exception("er_ModificaFaseCiclo")

            ' True here means the row was updated and, when requested, the supply records were
            ' recalculated; committing is left to the caller.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the editable columns of an existing phase inside the caller's transaction and, on
    ''' request, recalculates the standard lot production time of the product or family the phase
    ''' belongs to.
    ''' </summary>
    Public Function ModificaFaseCiclo(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByVal Chiave As String, _
                                     ByVal FaseProduzione As String, _
                                     ByVal CentroDiLavoro As String, _
                                     ByVal TempoAttrezzaggio As Decimal, _
                                     ByVal TempoManodopera As Decimal, _
                                     ByVal NumeroAddetti As Decimal, _
                                     ByVal TempoMacchina As Decimal, _
                                     ByVal NumeroMacchine As Decimal, _
                                     ByVal QuantitaBase As Decimal, _
                                     ByVal TempoSovrapposizione As Decimal, _
                                     ByVal CodiceAttrezzo As String, _
                                     ByVal DataInizio As Integer, _
                                     ByVal DataFine As Integer, _
                                     ByVal Sequenza As Integer, _
                                     ByVal OperazioneEsterna As Boolean, _
                                     ByVal MagazzinoPrelievo As String, _
                                     ByVal MagazzinoVersamento As String, _
                                     ByVal SoggettaRilevazione As Boolean, _
                                     ByVal AggiornaTempoApprovvigionamento As Boolean, _
                                     ByVal AutoProgramma As Boolean _
                                     ) As Boolean
        Try
            ' The existing phase is read first both to fail early when the key does not resolve to
            ' a row (Chiave of zero or less) and to obtain the product code and family, which the
            ' update does not change and the recalculation needs.
            Dim FaseDaModificare As FaseCicloProduzione = RecuperaFaseCicloProdotto(DBdata, DBdataTran, Chiave)
            If FaseDaModificare.Chiave <= 0 Then Throw New Exception("er_RecuperaFaseCicloProdotto")

            Dim SQLstring As String
            ' CODICEPRODOTTO, FAMIGLIA and MASTER are not in the SET list, so a phase keeps its
            ' owner and its master flag; the master flag is changed only through SettaCicloMaster.
            SQLstring = "UPDATE dt_prz_cicli SET FASEPRODUZIONE ='" & Utility.ValidateString(FaseProduzione, MatchType.Numero) & "',"
            SQLstring += " CENTRODILAVORO = '" & Utility.ValidateString(CentroDiLavoro, MatchType.Numero) & "',"
            SQLstring += " TEMPOATTREZZAGGIO = " & TempoAttrezzaggio.ToString.Replace(",", ".") & ","
            SQLstring += " TEMPOMANODOPERA = " & TempoManodopera.ToString.Replace(",", ".") & ","
            SQLstring += " NUMEROADDETTI = " & NumeroAddetti.ToString.Replace(",", ".") & ","
            SQLstring += " TEMPOMACCHINA = " & TempoMacchina.ToString.Replace(",", ".") & ","
            SQLstring += " NUMEROMACCHINE = " & NumeroMacchine.ToString.Replace(",", ".") & ","
            SQLstring += " QUANTITABASE = " & QuantitaBase.ToString.Replace(",", ".") & ","
            SQLstring += " TEMPOSOVRAPPOSIZIONE = " & TempoSovrapposizione.ToString.Replace(",", ".") & ","
            SQLstring += " OPERAZIONEESTERNA='" & OperazioneEsterna.ToString().ToLower & "',"
            SQLstring += " CODICEATTREZZO='" & Utility.ValidateString(CodiceAttrezzo, MatchType.Numero) & "',"
            SQLstring += " DATAINIZIO=" & DataInizio & ","
            SQLstring += " DATAFINE=" & DataFine & ","
            SQLstring += " SEQUENZA=" & Sequenza & ","
            SQLstring += " MAGAZZINOPRELIEVO='" & Utility.ValidateString(MagazzinoPrelievo, MatchType.Numero) & "',"
            SQLstring += " MAGAZZINOVERSAMENTO='" & Utility.ValidateString(MagazzinoVersamento, MatchType.Numero) & "',"
            SQLstring += " SOGGETTARILEVAZIONE='" & SoggettaRilevazione.ToString.ToLower & "',"
            SQLstring += " AUTOPROGRAMMA=" & Utility.Convert_BooleanToInt(AutoProgramma)
            ' CInt converts the textual key, so a non-numeric Chiave throws here and the method
            ' returns False before any statement runs.
            SQLstring += " WHERE CHIAVE=" & CInt(Chiave)

            Dim SQLCommand As New OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' Exactly one updated row is required, matching the unique key looked up above.
            If SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaFase")

            ' The recalculation runs after the UPDATE and on the same transaction, so the cycle it
            ' reads already contains the new times of this phase.
            If AggiornaTempoApprovvigionamento Then
                If Not AggiornaTempoProduzioneLottoStandardApprovvigionamento(DBdata, DBdataTran, FaseDaModificare.CodiceProdotto, FaseDaModificare.Famiglia) Then
                    Throw New Exception("er_AggiornaTempoProduzioneLottoStandardApprovvigionamento")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Standalone deletion of a phase: attachment removal also touches the archive database, so two
    ''' connections are opened, each with its own transaction, and both are committed only if the
    ''' whole cascade succeeded.
    ''' </summary>
    Public Function EliminaFaseCiclo(ByVal Chiave As String, _
                                     ByVal AggiornaTempoApprovvigionamento As Boolean _
                                     ) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The archive connection uses Login.DBArchivioString and is handed, together with its
            ' transaction, to the attachment deletion performed by the inner overload.
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaFaseCiclo(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, AggiornaTempoApprovvigionamento) _
                Then Throw New Exception("impossibile eliminare fase")

            ' The company transaction is committed first and then cleared, so that if the archive
            ' commit throws, the catch block does not try to roll back a transaction that has
            ' already been committed and rolls back only the archive one.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            ' Each rollback is guarded separately because the failure may happen before either
            ' transaction has been started.
            Utility.LogRecord(ex, Login.Utente)
            'transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            ' Both connections are closed here on the failure path; the state checks skip the ones
            ' already closed after a successful commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a phase and everything hanging off it inside the caller's two transactions:
    ''' attachments, notes and specifications are removed one by one before the phase row, and any
    ''' failing step aborts the rest by throwing.
    ''' </summary>
    Public Function EliminaFaseCiclo(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByRef DBArchivio As OdbcConnection, _
                                     ByRef DBArchivioTran As OdbcTransaction, _
                                     ByVal Chiave As String, _
                                     ByVal AggiornaTempoApprovvigionamento As Boolean _
                                     ) As Boolean
        Try
            ' The phase is read before anything is deleted because its product code and family are
            ' needed for the recalculation at the end, when the row no longer exists; an unknown
            ' key stops the method here.
            Dim FaseDaEliminare As FaseCicloProduzione = RecuperaFaseCicloProdotto(DBdata, DBdataTran, Chiave)
            If FaseDaEliminare.Chiave <= 0 Then Throw New Exception("er_RecuperaFaseCicloProdotto")

            ' Attachments are removed first and each removal receives the archive connection and
            ' transaction as well, so their archived content is deleted in the same unit of work.
            Dim AllegatiDaFase As ArrayList = RecuperaAllegatiFaseCiclo(DBdata, DBdataTran, Chiave, Nothing, Nothing)
            For Each Allegato As AllegatoFaseCiclo In AllegatiDaFase
                If Not EliminaAllegatoFaseCiclo(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.Chiave) Then Throw New Exception("er_EliminaAllegatoFaseCiclo")
            Next

            ' Notes are fetched only to obtain their keys; the HTML return mode does not affect
            ' which notes are deleted.
            Dim NoteDaFase As ArrayList = RecuperaNoteFaseCiclo(DBdata, DBdataTran, Chiave, ModalitaRestituzioneNota.Html)
            For Each Nota As Nota In NoteDaFase
                If Not EliminaNotaFaseCiclo(DBdata, DBdataTran, Nota.Chiave) Then Throw New Exception("er_EliminaNotaFaseCiclo")
            Next

            ' A Nothing result signals a failed lookup and aborts the deletion, while an empty
            ' list simply means the phase has no specifications and the loop does nothing.
            Dim SpecificheDaFase As List(Of SpecificaCicloProduzione) = RecuperaSpecificheDaFase(DBdata, DBdataTran, FaseDaEliminare.Chiave)
            If SpecificheDaFase Is Nothing Then Throw New Exception("er_RecuperaSpecificheDaFase_" & FaseDaEliminare.Chiave)
            For Each Specifica As SpecificaCicloProduzione In SpecificheDaFase
                If Not EliminaSpecificaCiclo(DBdata, DBdataTran, Specifica.Chiave) Then Throw New Exception("er_EliminaSpecificaCiclo_")
            Next

            ' The phase row itself is removed last, after its dependent rows, and is matched by
            ' its numeric key.
            Dim Where As New Specialized.StringCollection
            Where.Add("CHIAVE=" & CInt(Chiave))
            ' Only a negative result from Utility.DeleteRecord counts as failure here.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_prz_cicli", Where, True) < 0 Then Throw New Exception("er_EliminaFase")

            ' The recalculation reads the product's or family's cycle after the row is gone, so
            ' the deleted phase no longer contributes to the standard time.
            If AggiornaTempoApprovvigionamento Then
                If Not AggiornaTempoProduzioneLottoStandardApprovvigionamento(DBdata, DBdataTran, FaseDaEliminare.CodiceProdotto, FaseDaEliminare.Famiglia) Then
                    Throw New Exception("er_AggiornaTempoProduzioneLottoStandardApprovvigionamento")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Standalone form of the master-flag switch: opens a company connection, runs the update in a
    ''' new transaction and commits it, rolling back if the work overload reports failure.
    ''' </summary>
    Public Function SettaCicloMaster(ByVal CodiceFamiglia As String, _
                                     ByVal Value As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            'apro il database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            'eseguo la funzione
            If Not SettaCicloMaster(DBdata, DBdataTran, CodiceFamiglia, Value) Then Throw New Exception("er_SettaCicloMaster_" & CodiceFamiglia & "_" & Value)

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            'loggo errore
            Utility.LogRecord(ex, Login.Utente)
            'transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' This overload receives a connection object but assigns its connection string and opens it
    ''' itself, so the caller must pass a connection that is not yet open; on success the method
    ''' commits and closes it.
    ''' </summary>
    Public Function SettaCicloMaster(ByRef DBdata As OdbcConnection, _
                                     ByVal CodiceFamiglia As String, _
                                     ByVal Value As Boolean) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            'apro il database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            'eseguo la funzione
            If Not SettaCicloMaster(DBdata, DBdataTran, CodiceFamiglia, Value) Then Throw New Exception("er_SettaCicloMaster_" & CodiceFamiglia & "_" & Value)

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            'loggo errore
            Utility.LogRecord(ex, Login.Utente)
            'transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets MASTER to the given value on every phase of the family and on every specification
    ''' belonging to those phases, inside the caller's transaction; both updates must succeed or the
    ''' method returns False.
    ''' </summary>
    Public Function SettaCicloMaster(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByVal CodiceFamiglia As String, _
                                     ByVal Value As Boolean) As Boolean
        Try
            Dim Where As New Specialized.StringCollection
            ' The family filter is written against FAMIGLIA only, so it covers all rows of that
            ' family regardless of product or company.
            Where.Add("FAMIGLIA = '" & Utility.ValidateString(CodiceFamiglia, MatchType.Numero) & "'")
            If Utility.SetFlag(DBdata, DBdataTran, "dt_prz_cicli", Utility.Convert_BooleanToInt(Value), "MASTER", Where) < 0 Then Throw New Exception("er_SetFlag dt_prz_cicli")

            Where = New Specialized.StringCollection
            ' Specifications are selected through their CHIAVEFASE, matched against the keys of
            ' the family's phases; since this flag update leaves FAMIGLIA untouched, the subquery
            ' finds the same phases as the first statement.
            Where.Add("CHIAVEFASE IN (SELECT CHIAVE FROM dt_prz_cicli WHERE FAMIGLIA = '" & Utility.ValidateString(CodiceFamiglia, MatchType.Numero) & "')")
            If Utility.SetFlag(DBdata, DBdataTran, "dt_prz_cicli_spec", Utility.Convert_BooleanToInt(Value), "MASTER", Where) < 0 Then Throw New Exception("er_SetFlag dt_prz_cicli_spec")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Recomputes the time needed to produce one standard lot from the phases of a product, or of a
    ''' family when no product code is given, and writes it into every supply record of the product,
    ''' keeping all other supply fields as they are.
    ''' </summary>
    Private Function AggiornaTempoProduzioneLottoStandardApprovvigionamento(ByRef DBdata As OdbcConnection, _
                                                                            ByRef DBdataTran As OdbcTransaction, _
                                                                            ByVal CodiceProdotto As String, _
                                                                            ByVal CodiceFamiglia As String) As Boolean
        Try
            ' According to the comments below, times are kept in hours, and passing a day factor
            ' of 1 keeps the stored result equivalent to the former week-based figure.
            Dim FunzioneGiorno As Decimal = 1

            'begin modifica 27/05/2019
            'da ora memorizzo tempo attrezzaggio, macchina e manodopera in ore e non in settimane
            'QUINDI:
            ' - per avere il risultato equivalente a quello precedente, devo considerare 1 settimana = 1 giorno
            Dim TempoProduzioneLottoStandard As Decimal = 0

            Dim ArrayCicli As ArrayList = Nothing
            ' A non-blank product code takes precedence over the family; when both are blank there
            ' is nothing to recompute and an exception makes the method return False.
            If (CodiceProdotto & "").Trim <> "" Then
                ArrayCicli = RecuperaCicloProdotto(DBdata, DBdataTran, CodiceProdotto, "")
            ElseIf (CodiceFamiglia & "").Trim <> "" Then
                ArrayCicli = RecuperaCicloFamiglia(DBdata, DBdataTran, CodiceFamiglia, "")
            Else
                Throw New Exception("er_recuperaoggettoperricalcolo")
            End If

            If ArrayCicli IsNot Nothing AndAlso ArrayCicli.Count > 0 Then
                For Each Fase As FaseCicloProduzione In ArrayCicli
                    ' Setup time counts once per lot, while machine and labour times are spread
                    ' over the phase's base quantity and the overlap is subtracted on the same
                    ' basis: setup 0.5, machine 2, labour 1, overlap 0.5 and base quantity 10 give
                    ' 0.5 + 0.2 + 0.1 - 0.05 = 0.75 hours for that phase, and the phases are
                    ' summed.
                    TempoProduzioneLottoStandard += Fase.TempoAttrezzaggio + (Fase.TempoMacchina / Fase.QuantitaBase) + (Fase.TempoManodopera / Fase.QuantitaBase) - (Fase.TempoSovrapposizione / Fase.QuantitaBase)
                Next
            End If

            'end modifica 27/05/2019
            Dim FunzioniProd As New FunzioniProdotti(Login)
            ' Supply records are looked up by the product code only; when none are found the
            ' method still returns True without writing anything.
            Dim Approvigionamenti As ArrayList = FunzioniProd.RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, CodiceProdotto)
            If Approvigionamenti IsNot Nothing AndAlso Approvigionamenti.Count > 0 Then
                For Each Approvigionamento As ApprovigionamentoProdotto In Approvigionamenti
                    ' Each supply record is rewritten with its own current values except the day
                    ' factor and the recomputed time; a single failed write aborts the loop and
                    ' the whole method returns False.
                    If Not FunzioniProd.ModificaApprovigionamento(DBdata, DBdataTran, _
                                                                   Approvigionamento.Chiave, _
                                                                   Approvigionamento.CodiceFornitore, _
                                                                   Approvigionamento.Predefinito, _
                                                                   Approvigionamento.TempiDiConsegna, _
                                                                   Approvigionamento.GiorniAnticipoOrdine, _
                                                                   Approvigionamento.LottoMinimo, _
                                                                   Approvigionamento.UtilizzaMultipliLottoMin, _
                                                                   Approvigionamento.LineaProduzione, _
                                                                   Approvigionamento.GiorniFissiProduzione, _
                                                                   FunzioneGiorno, TempoProduzioneLottoStandard, _
                                                                   Approvigionamento.GeneraProposteOrdinePariFabbisogno, _
                                                                   Approvigionamento.GeneraProposteOrdineQuantitaFissa, _
                                                                   Approvigionamento.GeneraProposteOrdineConMinimoQuantita, _
                                                                   Approvigionamento.GeneraProposteOrdineCoperturePeriodo, _
                                                                   Approvigionamento.PeriodoDiCopertura, _
                                                                   Approvigionamento.LineaAutomatica, _
                                                                   Approvigionamento.Confermato, Approvigionamento.PezziConf, _
                                                                   Approvigionamento.PezziPallet, Approvigionamento.MagazzinoImpegno, _
                                                                   Approvigionamento.MagazzinoImpegnoComponenti) _
                        Then Throw New Exception("er_ModificaApprovigionamento")
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reports whether the cycle of a family is marked master by reading MASTER from the family's
    ''' active phases of the current company or of no company; SettaCicloMaster writes the same
    ''' value on all of them, so one row is enough.
    ''' </summary>
    Public Function ControllaSeCicloMaster(ByRef DBdata As OdbcConnection, _
                                           ByRef DBdataTran As OdbcTransaction, _
                                           ByVal CodiceFamiglia As String) As Boolean
        Dim SQLString As String = "SELECT MASTER "
        SQLString += "FROM dt_prz_cicli "
        ' Rows with an empty or NULL DITTA are shared by every company, and only rows with an
        ' empty or NULL STATO are considered.
        SQLString += "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
        SQLString += " AND FAMIGLIA = '" & Utility.ValidateString(CodiceFamiglia, MatchType.Numero) & "'"

        Dim DatiCiclo As IEnumerator
        DatiCiclo = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)
        ' The loop returns on its first iteration, so only the first row returned is read and its
        ' MASTER value is converted to Boolean on return.
        Do While DatiCiclo.MoveNext
            Return DatiCiclo.Current("MASTER")
        Loop

        ' A family with no matching phase is reported as not master.
        Return False

    End Function
    ''' <summary>
    ''' Checks whether the temporary cycle table tm_prz_cicli holds any active row for the product,
    ''' using the same company and status filter as the master check; it reads nothing from
    ''' dt_prz_cicli.
    ''' </summary>
    Public Function ControllaSeCicloTempPresente(ByRef DBdata As OdbcConnection, _
                                                 ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal CodiceProdotto As String) As Boolean
        Dim SQLString As String = "SELECT COUNT(*) FROM tm_prz_cicli WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
        SQLString += " AND CODICEPRODOTTO = '" & Utility.ValidateString(CodiceProdotto, MatchType.Numero) & "'"

        Dim SQLCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
        ' Any count above zero means at least one temporary phase exists for the product, so the
        ' method returns True.
        If SQLCommand.ExecuteScalar > 0 Then Return True
        Return False
    End Function

End Class
