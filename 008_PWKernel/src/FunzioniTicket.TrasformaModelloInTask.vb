' Updates saved ticket models in dt_ticket_save and keeps related records in step with them.
' ModificaModelloTicket rewrites one model. It then pushes its planned dates up to the origin
' model when they overflow it, and down to each derived model, calling itself for every record it
' touches. When only the recurrence changes, it rewrites RICORSIVO on the derived models instead.
' AssegnaModelloTicket has three overloads that differ in who opens the connections and owns the
' transaction; the innermost one sets the assignee, status and involved users and spreads added or
' removed users to the tree of derived tasks. TrasformaModelloInTask wraps a transaction around
' its overload that takes a connection, and every method here logs a failure and reports it by
' return value instead of throwing.
Imports System.Data.Common
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports TelnoVan.Extensions
Imports Siberix.ReportWriter


Partial Public Class FunzioniTicket

    ''' <returns>Ritorna la chiave di Ticket Salvata</returns>
    Public Function ModificaModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String,
                                          ByVal Priorita As Priorita, ByVal Argomento As String, ByVal Tipo As String,
                                          ByVal Oggetto As String, ByVal Descrizione As String, ByVal GruppoAssegnato As String,
                                          ByVal Impianto As String, ByVal CodiceElemento As String, ByVal CodiceProdotto As String,
                                          ByVal Reparto As String, ByVal DataAzCorprev As Integer, ByVal DataAzPrevAtt As Integer,
                                          ByVal ChiaveTicketOrigine As Integer, ByVal Approvato As approvazioneProject, ByVal DataFinePrevista As Integer,
                                          ByVal DataInizioPrevista As Integer, ByVal ListaGGLavorativiConfAlert As String, ByVal Ricorsivo As Ricorsivo,
                                          ByVal OreTeoriche As Decimal, ByVal Condiviso As Boolean, ByVal Milestone As Boolean,
                                          ByVal TipoAvanzamento As TipoAvanzamento, ByVal ConteggioOreManuale As Boolean, ByVal DescrizioneModello As String,
                                          ByVal UtentiCondivisi As String, ByVal ChiaveTicketPerSottoTask As Integer) As Integer
        ' Loads the stored model and fails if it is missing, then writes every field in one
        ' UPDATE. Only afterwards does it propagate date or recurrence changes, by comparing the
        ' arguments with the values loaded before the write. The signature takes DataFinePrevista
        ' before DataInizioPrevista, and the recursive calls below pass end then start in that
        ' order. Any exception is logged and becomes -1, with no rollback here, so the owner of
        ' DBdataTran must roll back; each recursive caller turns a result of 0 or less into an
        ' exception, so a failure climbs to the outermost call.
        Try
            ' Parameters of the GestioneTicket application; in this method only
            ' CODLINGUAATTIVITALINK is read from them.
            Dim ElencoParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            ' CurrModello holds the values from before this update, and the date and recurrence
            ' comparisons further down depend on it being read before the UPDATE runs.
            Dim CurrModello As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, False)
            If CurrModello.Chiave <= 0 Then Throw (New Exception("er_RecuperaModelloTicket_" & Chiave))
            ' Involved users are not among the arguments: the stored list is written back as it
            ' was, so this method does not change who is involved; AssegnaModelloTicket handles
            ' that.
            Dim UtentiCoinvolti = CurrModello.UtentiCoinvolti

            ' Calendario supplies working-hour totals for every record whose dates are recomputed
            ' below.
            Dim Calendario As New FunzioniCalendario(Login)

            Dim sSQL As String
            ' Some values are inlined into the SQL text and others are bound through '?'
            ' placeholders. ODBC binds placeholders by position, not by the names given to
            ' AddWithValue, so the parameters added below must keep the exact order of the '?'
            ' marks: ARGOMENTO, TIPO, GRUPPOASSEGNATO, IMPIANTO, CODICEELEMENTO, CODICEPRODOTTO,
            ' REPARTO, LISTAGGLAVORATIVICONFALERT, then CHIAVE.
            sSQL = "UPDATE dt_ticket_save SET"
            sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL &= " PRIORITA='" & Priorita & "',"
            sSQL &= " ARGOMENTO=?,"
            sSQL &= " TIPO=?,"
            sSQL &= " OGGETTO='" & Utility.ValidateString(Oggetto & "", MatchType.EqualTo) & "',"
            sSQL &= " DESCRIZIONE='" & Utility.ValidateString(Uri.UnescapeDataString(Descrizione), MatchType.EqualTo) & "',"
            sSQL &= " UTENTICOINVOLTI='" & UtentiCoinvolti & "',"
            sSQL &= " GRUPPOASSEGNATO=?,"
            sSQL &= " DATAAZCORPREV=" & DataAzCorprev & ","
            sSQL &= " DATAAZPREVATT=" & DataAzPrevAtt & ","
            sSQL &= " IMPIANTO=?,"
            sSQL &= " CODICEELEMENTO=?,"
            sSQL &= " CODICEPRODOTTO=?,"
            sSQL &= " REPARTO=?,"
            sSQL &= " TICKETORIGINE=" & ChiaveTicketOrigine & ","
            sSQL &= " APPROVATO=" & Approvato & ","
            sSQL &= " DATAFINEPREVISTA = " & DataFinePrevista & ","
            sSQL &= " DATAINIZIOPREVISTA = " & DataInizioPrevista & ","
            sSQL &= " LISTAGGLAVORATIVICONFALERT =?,"
            sSQL &= " RICORSIVO = " & Ricorsivo & ","
            ' Rounds to six decimals with halves away from zero, then swaps a decimal comma for a
            ' dot so the SQL literal is a valid number under a culture that writes commas:
            ' 7.1234565 becomes 7.123457, and 7,5 becomes 7.5.
            sSQL &= " ORETEORICHE = " & Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            sSQL &= " CONDIVISO=" & Utility.Convert_BooleanToInt(Condiviso) & ","
            sSQL &= " TIPOAVANZAMENTO=" & TipoAvanzamento & ","
            sSQL &= " CONTEGGIOOREMANUALE=" & Utility.Convert_BooleanToInt(ConteggioOreManuale) & ","
            sSQL &= " DESCRIZIONEMODELLO='" & Utility.ValidateString(DescrizioneModello, MatchType.EqualTo) & "',"
            sSQL &= " UTENTICONDIVISI='" & Utility.ValidateString(UtentiCondivisi, MatchType.EqualTo) & "',"
            sSQL &= " CHIAVETICKETPERSOTTOTASK=" & ChiaveTicketPerSottoTask

            ' With UsaDittaNuovo the row must also belong to the logged-in company or have an
            ' empty DITTA; otherwise the key alone selects it.
            sSQL &= " WHERE CHIAVE=?"
            If UsaDittaNuovo Then
                sSQL &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
            End If

            Dim cmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a Nothing argument into an empty string
            ' before it is bound.
            cmd.Parameters.AddWithValue("ARGOMENTO", Argomento & "")
            cmd.Parameters.AddWithValue("TIPO", Tipo & "")
            cmd.Parameters.AddWithValue("GRUPPOASSEGNATO", GruppoAssegnato & "")
            cmd.Parameters.AddWithValue("IMPIANTO", Impianto & "")
            cmd.Parameters.AddWithValue("CODICEELEMENTO", CodiceElemento & "")
            cmd.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            cmd.Parameters.AddWithValue("REPARTO", Reparto & "")
            cmd.Parameters.AddWithValue("LISTAGGLAVORATIVICONFALERT", ListaGGLavorativiConfAlert & "")
            cmd.Parameters.AddWithValue("CHIAVE", Chiave & "")
            ' Exactly one row must change; zero rows (wrong key or another company) or several
            ' rows both raise an error, which the Catch turns into -1.
            If cmd.ExecuteNonQuery <> 1 Then Throw (New Exception("er_UPDATE dt_ticket_save " & Chiave))
            Dim SqlRicorsivo As String = ""
            Dim SqlDateRicorsivo As String = ""

            Dim CodLingua As String = Login.Lingua
            ' The labels below use the user's own language unless the CODLINGUAATTIVITALINK
            ' parameter holds a non-blank code, which then takes over.
            If ElencoParam.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (ElencoParam("CODLINGUAATTIVITALINK") & "").Trim <> "" Then
                CodLingua = ElencoParam("CODLINGUAATTIVITALINK")
            End If

            ' Labels come from the GestioneTicket dictionary folder under the login root path, in
            ' the language chosen above.
            Dim KeyLingua As Dictionary(Of String, String) = Utility.GetDictionary(CodLingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

            ' This branch runs when either planned date differs from the stored one. Only when
            ' both dates are unchanged is a change of Ricorsivo handled in the ElseIf, so a call
            ' that changes dates and recurrence together passes Ricorsivo to the derived models
            ' through the recursive calls instead.
            If CurrModello.DataInizioPrevista <> DataInizioPrevista OrElse Not CurrModello.DataFinePrevista = DataFinePrevista Then
                ' Builds an HTML-formatted summary of the new planned dates from dictionary
                ' labels. A missing key falls back to the key text itself, and a date that
                ' Utility.IsDate rejects is left out, leaving only its label.
                Dim ValoriHAVARIA As String = ""
                If KeyLingua.ContainsKey("havariatodatecompletamentoprev") Then
                    ValoriHAVARIA &= KeyLingua("havariatodatecompletamentoprev")
                Else
                    ValoriHAVARIA &= "havariatodatecompletamentoprev"
                End If
                ValoriHAVARIA &= " "
                If KeyLingua.ContainsKey("indata") Then
                    ValoriHAVARIA &= KeyLingua("indata")
                Else
                    ValoriHAVARIA &= "indata"
                End If
                ValoriHAVARIA &= " " & Date.Now.ToString("dd/MM/yyyy")
                ValoriHAVARIA &= "&nbsp;&nbsp;"
                If KeyLingua.ContainsKey("nuovivalori") Then
                    ValoriHAVARIA &= KeyLingua("nuovivalori")
                Else
                    ValoriHAVARIA &= "nuovivalori"
                End If
                ValoriHAVARIA &= ": &nbsp;"
                If KeyLingua.ContainsKey("datainizioprevista") Then
                    ValoriHAVARIA &= KeyLingua("datainizioprevista")
                Else
                    ValoriHAVARIA &= "datainizioprevista"
                End If
                If Utility.IsDate(DataInizioPrevista.ToString) Then
                    ' Dates travel as integers in yyyyMMdd form and are shown here as dd/MM/yyyy.
                    ValoriHAVARIA &= ": " & Date.ParseExact(DataInizioPrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If


                ValoriHAVARIA &= "&nbsp;"
                If KeyLingua.ContainsKey("datafineprevista") Then
                    ValoriHAVARIA &= KeyLingua("datafineprevista")
                Else
                    ValoriHAVARIA &= "datafineprevista"
                End If
                If Utility.IsDate(DataFinePrevista.ToString) Then
                    ValoriHAVARIA &= ": " & Date.ParseExact(DataFinePrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

                ' allineo le date dei derivati se necessario con quelle del modello
                Dim dtMinDataInizioDerivati As Date = Nothing
                ' A Date set to Nothing is Date.MinValue, so the tests against Nothing below mean
                ' "was this date actually parsed".
                Dim dtMaxDataFineDerivati As Date = Nothing

                ' controllo sforo date se il modello è un task di un modello project
                Dim ListaTicketDerivati As New ArrayList
                Dim DateiniziPrevategentili As Integer = 0
                Dim DatefinePrevateAgentili As Integer = 0

                ' When this model hangs under an origin model, ControllaSforoDatePadreFiglio
                ' compares the parent's planned dates with the new ones. When it returns True, the
                ' two integers passed to it are read as the parent's new start and end, and the
                ' parent is rewritten with them and with working hours recalculated over that
                ' range.
                If CurrModello.TicketOrigine > 0 Then
                    Dim OrdineOrigine As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, CurrModello.TicketOrigine, False)
                    If OrdineOrigine.Chiave <= 0 Then Throw (New Exception("er_RecuperaModelloTicket_" & CurrModello.TicketOrigine))

                    Dim DateiniziPrevate As Integer = 0
                    Dim Datefineprevate As Integer = 0
                    If ControllaSforoDatePadreFiglio(OrdineOrigine.DataInizioPrevista, OrdineOrigine.DataFinePrevista, DataInizioPrevista, DataFinePrevista,
                                                     DateiniziPrevate, Datefineprevate) Then
                        If Utility.IsDate(DateiniziPrevate) Then
                            dtMinDataInizioDerivati = Date.ParseExact(DateiniziPrevate, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                        End If
                        If Utility.IsDate(Datefineprevate) Then
                            dtMaxDataFineDerivati = Date.ParseExact(Datefineprevate, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                        End If

                        Dim OreTeoricheOrigine As Decimal = 0
                        ' Hours stay 0 unless both bounds were parsed; RecuperaHHLavorativeTraDate
                        ' counts the working hours between them.
                        If dtMinDataInizioDerivati > Nothing AndAlso dtMaxDataFineDerivati > Nothing Then
                            OreTeoricheOrigine = Calendario.RecuperaHHLavorativeTraDate(dtMinDataInizioDerivati, dtMaxDataFineDerivati, False)
                        End If

                        ' The recursive call re-enters this method for the parent, with every
                        ' other field copied from its stored record. If the parent's dates really
                        ' change, it goes through the same steps: first its own origin, then its
                        ' derived models.
                        If ModificaModelloTicket(DBdata, DBdataTran, OrdineOrigine.Chiave, OrdineOrigine.Priorita, OrdineOrigine.Argomento, OrdineOrigine.Tipo, OrdineOrigine.Oggetto, OrdineOrigine.Descrizione,
                                               OrdineOrigine.GruppoAssegnato, OrdineOrigine.Impianto, OrdineOrigine.CodiceElemento, OrdineOrigine.CodiceProdotto,
                                               OrdineOrigine.Reparto, OrdineOrigine.DataAzCorPrev, OrdineOrigine.DataAzPrevAtt, OrdineOrigine.TicketOrigine, OrdineOrigine.Approvato, Datefineprevate, DateiniziPrevate,
                                               OrdineOrigine.ListaGGLavorativiConfAlert, OrdineOrigine.Ricorsivo, OreTeoriche:=OreTeoricheOrigine,
                                               Condiviso:=OrdineOrigine.Condiviso, Milestone:=OrdineOrigine.Milestone, TipoAvanzamento:=OrdineOrigine.TipoAvanzamento,
                                               ConteggioOreManuale:=OrdineOrigine.ConteggioOreManuale, DescrizioneModello:=OrdineOrigine.DescrizioneModello, UtentiCondivisi:=OrdineOrigine.UtentiCondivisi,
                                               ChiaveTicketPerSottoTask:=OrdineOrigine.ChiaveTicketPerSottoTask) <= 0 Then
                            Throw (New Exception("er_ModificaModelloTicket_" & OrdineOrigine.Chiave))
                        End If
                    End If
                End If

                ' From here the bounds are reset to this model's new dates. Each derived model is
                ' shifted by how far the start moved and then squeezed inside these bounds.
                dtMinDataInizioDerivati = Nothing
                dtMaxDataFineDerivati = Nothing
                If Utility.IsDate(DataInizioPrevista) Then
                    dtMinDataInizioDerivati = Date.ParseExact(DataInizioPrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                End If
                If Utility.IsDate(DataFinePrevista) Then
                    dtMaxDataFineDerivati = Date.ParseExact(DataFinePrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                End If
                ' The derived models are read through the same connection and transaction, so they
                ' reflect the writes already made in this call chain.
                Dim ListaDerivati As ArrayList = RecuperaListaModelliTicketDerivati(DBdata, DBdataTran, CurrModello.Chiave, True, False)
                For Each Derivato As TicketSave In ListaDerivati
                    Dim dtInizioDerivato As Date = Nothing
                    Dim dtFineDerivato As Date = Nothing

                    ' A derived model without a valid planned start or end is skipped and keeps
                    ' its dates.
                    If Not (Derivato.DataInizioPrevista > 0) = True OrElse Utility.IsDate(Derivato.DataInizioPrevista.ToString) = False Then
                        Continue For
                    Else
                        dtInizioDerivato = Date.ParseExact(Derivato.DataInizioPrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                    End If

                    If Not (Derivato.DataFinePrevista > 0) = True OrElse Utility.IsDate(Derivato.DataFinePrevista.ToString) = False Then
                        Continue For
                    Else
                        dtFineDerivato = Date.ParseExact(Derivato.DataFinePrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                    End If

                    ' se la data inizio padre < data inizio derivato sposto le date dei figli in avanti
                    Dim differenza As TimeSpan
                    ' differenza stays a zero TimeSpan, leaving the derived dates unshifted, when
                    ' the new start or the stored start is not a valid date.
                    If dtMinDataInizioDerivati <> Nothing AndAlso CurrModello.DataInizioPrevista > 0 AndAlso Utility.IsDate(CurrModello.DataInizioPrevista.ToString) Then
                        differenza = dtMinDataInizioDerivati.Subtract(Date.ParseExact(CurrModello.DataInizioPrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo))
                    End If

                    ' Shifts both ends by the same number of days, so the derived model keeps its
                    ' length before clamping.
                    If differenza.TotalDays <> 0 Then
                        dtInizioDerivato = dtInizioDerivato.AddDays(differenza.TotalDays)
                        dtFineDerivato = dtFineDerivato.AddDays(differenza.TotalDays)
                    End If

                    ' Clamps to the model's new range. A clamp on either side can shorten the
                    ' derived model, which the next block tries to undo.
                    If dtMinDataInizioDerivati <> Nothing AndAlso dtInizioDerivato < dtMinDataInizioDerivati Then
                        dtInizioDerivato = dtMinDataInizioDerivati
                    End If
                    If dtMaxDataFineDerivati <> Nothing AndAlso dtFineDerivato > dtMaxDataFineDerivati Then
                        dtFineDerivato = dtMaxDataFineDerivati
                    End If

                    ' differenzaDerivato is the derived model's original length. If clamping made
                    ' it shorter, the start is pulled earlier by the missing days while the end
                    ' stays put, and it is pinned to the model's start if it would cross it.
                    ' Example: the model's start moves from day 10 to day 13 with its end at day
                    ' 20. A derived model on days 15 to 19 shifts to 18 to 22, the end clamps to
                    ' 20, and the span drops from 4 to 2 days. The start then becomes 16, giving
                    ' 16 to 20.
                    Dim differenzaDerivato As TimeSpan = Date.ParseExact(Derivato.DataFinePrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo).Subtract(Date.ParseExact(Derivato.DataInizioPrevista.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo))
                    If dtFineDerivato.Subtract(dtInizioDerivato) < differenzaDerivato Then
                        ' la differenza generata per la data fine prevista ripristina il valore originale calcolando la nuova data inizio prevista
                        Dim NuovaDataInizioPrevista As Date = dtInizioDerivato.AddDays(dtFineDerivato.Subtract(dtInizioDerivato).TotalDays - differenzaDerivato.TotalDays)
                        ' When the computed start equals the model's start exactly, neither branch
                        ' runs and the clamped start is kept.
                        If NuovaDataInizioPrevista > dtMinDataInizioDerivati Then
                            dtInizioDerivato = dtInizioDerivato.AddDays(dtFineDerivato.Subtract(dtInizioDerivato).TotalDays - differenzaDerivato.TotalDays)
                        ElseIf NuovaDataInizioPrevista < dtMinDataInizioDerivati Then
                            dtInizioDerivato = dtMinDataInizioDerivati
                            ' la differenza generata per la data inizio prevista ripristina il valore originale calcolando la nuova data fine prevista
                            If dtFineDerivato < dtInizioDerivato Then dtFineDerivato = dtInizioDerivato
                        End If
                    End If

                    Dim OreTeoricheDerivato As Decimal = 0
                    ' Working hours for the derived model are recomputed over its adjusted range,
                    ' or left at 0 when either end is unset.
                    If dtInizioDerivato > Nothing AndAlso dtFineDerivato > Nothing Then
                        OreTeoricheDerivato = Calendario.RecuperaHHLavorativeTraDate(dtInizioDerivato, dtFineDerivato, False)
                    End If

                    ' Derived models receive this call's Ricorsivo rather than their own, and
                    ' their new dates are passed as yyyyMMdd integers, end first. When their dates
                    ' change, the recursion repeats this realignment for their own derived models.
                    If ModificaModelloTicket(DBdata, DBdataTran, Derivato.Chiave, Derivato.Priorita, Derivato.Argomento, Derivato.Tipo, Derivato.Oggetto, Derivato.Descrizione,
                                               Derivato.GruppoAssegnato, Derivato.Impianto, Derivato.CodiceElemento, Derivato.CodiceProdotto,
                                               Derivato.Reparto, Derivato.DataAzCorPrev, Derivato.DataAzPrevAtt, Derivato.TicketOrigine, Derivato.Approvato, Integer.Parse(dtFineDerivato.ToString("yyyyMMdd")), Integer.Parse(dtInizioDerivato.ToString("yyyyMMdd")),
                                               Derivato.ListaGGLavorativiConfAlert, Ricorsivo, OreTeoriche:=OreTeoricheDerivato,
                                               Condiviso:=Derivato.Condiviso, Milestone:=Derivato.Milestone, TipoAvanzamento:=Derivato.TipoAvanzamento,
                                               ConteggioOreManuale:=Derivato.ConteggioOreManuale, DescrizioneModello:=Derivato.DescrizioneModello, UtentiCondivisi:=Derivato.UtentiCondivisi,
                                               ChiaveTicketPerSottoTask:=Derivato.ChiaveTicketPerSottoTask) <= 0 Then
                        Throw (New Exception("er_ModificaModelloTicket_" & Derivato.Chiave))
                    End If
                Next

            ElseIf CurrModello.Ricorsivo <> Ricorsivo Then
                ' Dates are unchanged but the recurrence differs. Only RICORSIVO and the audit
                ' columns are rewritten on each direct derived model, with no recursion, so deeper
                ' levels are not touched by this branch.
                Dim ListaTaskDerivati As ArrayList = RecuperaListaModelliTicketDerivati(DBdata, DBdataTran, CurrModello.Chiave, True, False)
                For Each Task As TicketSave In ListaTaskDerivati
                    sSQL = "UPDATE dt_ticket_save SET"
                    sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
                    sSQL &= " PWUTENTE='" & Login.Utente & "',"
                    sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

                    sSQL &= " RICORSIVO = " & Ricorsivo
                    sSQL &= " WHERE CHIAVE=" & Task.Chiave
                    If UsaDittaNuovo Then
                        sSQL &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
                    End If

                    ' A Nothing transaction makes the command run on the connection outside any
                    ' transaction.
                    If DBdataTran Is Nothing Then
                        cmd = New OdbcCommand(sSQL, DBdata)
                    Else
                        cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
                    End If

                    ' Each derived row must be updated exactly once, or the whole call fails with
                    ' -1.
                    If cmd.ExecuteNonQuery <> 1 Then Throw (New Exception("er_UPDATE_ricorsivo_task_" & Task.Chiave))
                Next
            End If

            ' Chiave is a String and is converted to Integer on return; a non-numeric key raises
            ' an exception here, which the Catch below turns into -1.
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Opens the company database with its own transaction, and the system database for user
    ''' lookups. It delegates to the overload that takes all three and commits only if that returns
    ''' True. Any failure, including a False result turned into an exception, rolls back, logs and
    ''' returns False, and Finally closes whichever connection is still open.
    ''' </summary>
    Public Function AssegnaModelloTicket(ByVal Chiave As String, ByVal Utente As String, ByVal Gruppo As String, ByVal UtentiDaCoinvolgere As String,
                                         ByVal StatoTicket As StatoPrj) As Boolean

        Dim DbAzienda As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim TranAzienda As Odbc.OdbcTransaction = Nothing
        Dim DbSys As New OdbcConnection(Login.DBString)
        Try
            DbAzienda.Open()
            TranAzienda = DbAzienda.BeginTransaction()

            DbSys.Open()

            If Not AssegnaModelloTicket(DbAzienda, TranAzienda, DbSys, Chiave, Utente, Gruppo, UtentiDaCoinvolgere, StatoTicket) Then
                Throw (New Exception("er_AssegnaModelloTicket_" & Chiave))
            End If

            DbSys.Close()
            TranAzienda.Commit()
            DbAzienda.Close()

            Return True
        Catch ex As Exception
            If TranAzienda IsNot Nothing Then TranAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DbAzienda.State = ConnectionState.Closed) Then DbAzienda.Close()
            If Not (DbSys.State = ConnectionState.Closed) Then DbSys.Close()
        End Try
    End Function


    ''' <summary>
    ''' For callers that already hold the company connection and transaction, this opens only the
    ''' system connection. It never commits or rolls back, so the caller decides what happens to the
    ''' transaction, even when this returns False.
    ''' </summary>
    Public Function AssegnaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String,
                                         ByVal Utente As String, ByVal Gruppo As String, ByVal UtentiDaCoinvolgere As String,
                                         ByVal StatoTicket As StatoPrj) As Boolean
        Dim DbSys As New OdbcConnection(Login.DBString)
        Try
            DbSys.Open()

            If Not AssegnaModelloTicket(DBdata, DBdataTran, DbSys, Chiave, Utente, Gruppo, UtentiDaCoinvolgere, StatoTicket) Then
                Throw (New Exception("er_AssegnaModelloTicket_" & Chiave))
            End If

            DbSys.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DbSys.State = ConnectionState.Closed) Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Validates the assignee and rebuilds the involved-user list. It then writes assignment,
    ''' status and involved users on the model, and spreads the change in involved users to the tree
    ''' of derived tasks. User lookups go through DbSys, while all writes go through DBdata and
    ''' DBdataTran, which may be Nothing.
    ''' </summary>
    Public Function AssegnaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DbSys As Odbc.OdbcConnection,
                                         ByVal Chiave As String, ByVal Utente As String, ByVal Gruppo As String, ByVal UtentiDaCoinvolgere As String,
                                         ByVal StatoTicket As StatoPrj) As Boolean
        Try
            Dim CurrTicket As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, False)
            If CurrTicket.Chiave <= 0 Then Throw (New Exception("er_RecuperaModelloTicket_" & Chiave))

            Dim ObjPW As New FunzioniPegasoWeb(Login)
            Dim CurrUtentePW As New FunzioniPegasoWeb.StrutturaUtente
            ' A non-blank assignee must exist in the system database. The lookup result is not
            ' kept: CurrUtentePW is reset right after and reused in the loop.
            If (Utente & "").Trim <> "" Then
                CurrUtentePW = ObjPW.RecuperaUtente(DbSys, Utente)
                If CurrUtentePW.Codice = "" Then Throw (New Exception("er_RecuperaUtente_" & Utente))
            End If
            CurrUtentePW = New FunzioniPegasoWeb.StrutturaUtente

            ' Both lists are comma-separated codes; empty entries from stray or doubled commas are
            ' dropped.
            Dim ListaVecchiUtentiCoinvolti As String() = CurrTicket.UtentiCoinvolti.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim ListaNuoviUtentiCoinvolti As New Generic.List(Of String)
            ' A requested code is kept only if the system database knows it. The value stored is
            ' the Codice returned by the lookup, and each code is kept once.
            For Each Coinvolto As String In UtentiDaCoinvolgere.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                'controllo effettivamente che ci sia l'utente coinvolto e non aggiungo doppioni
                CurrUtentePW = ObjPW.RecuperaUtente(DbSys, Coinvolto)
                If CurrUtentePW.Codice = "" _
                    OrElse ListaNuoviUtentiCoinvolti.Contains(CurrUtentePW.Codice) = True Then
                Else
                    ListaNuoviUtentiCoinvolti.Add(CurrUtentePW.Codice)
                End If
            Next
            ' A non-empty assignee is added to the involved users if not already there.
            If Utente.IsNotEmpty AndAlso ListaNuoviUtentiCoinvolti.Contains(Utente) = False Then ListaNuoviUtentiCoinvolti.Add(Utente)

            ' Except yields distinct elements and is evaluated lazily; both sequences are read
            ' later, when ListaNuoviUtentiCoinvolti no longer changes. Example: old list A,B,
            ' requested B,C and assignee D give new list B,C,D, NewCoinvolti C,D and DaEliminare
            ' A.
            Dim NewCoinvolti = ListaNuoviUtentiCoinvolti.Except(ListaVecchiUtentiCoinvolti)
            Dim DaEliminare = ListaVecchiUtentiCoinvolti.Except(ListaNuoviUtentiCoinvolti)
            Dim sSQL As String
            sSQL = "UPDATE dt_ticket_save SET"
            sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            ' Assignment is exclusive: a user clears the group, and no user clears the user and
            ' sets the group. VB compares Nothing as equal to an empty string, so a Nothing Utente
            ' takes the group branch.
            If Utente <> "" Then
                sSQL &= " UTENTEASSEGNATO=?,"
                'ASSEGNATO A UTENTE
                sSQL &= " GRUPPOASSEGNATO='',"
            Else
                'ELIMINO L'ASSEGNATO AD UTENTE
                sSQL &= " UTENTEASSEGNATO='',"
                'ASSEGNATO AL GRUPPO
                sSQL &= " GRUPPOASSEGNATO=?,"
            End If

            sSQL &= " STATOTICKET='" & StatoTicket.Codice & "',"
            sSQL &= " UTENTICOINVOLTI=?,"
            ' The assignment time is formatted with the invariant culture, so the literal keeps
            ' the same form whatever the user's settings.
            sSQL &= " DATAASSEGNAZIONE='" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sSQL &= " WHERE CHIAVE=?"
            If UsaDittaNuovo Then
                ' Unlike ModificaModelloTicket, this company filter also accepts a NULL DITTA.
                sSQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim myCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                myCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' Three placeholders remain: the user or the group, then UTENTICOINVOLTI, then CHIAVE.
            ' Because ODBC binds by position, the parameters are added in exactly that order.
            If Utente <> "" Then
                myCmd.Parameters.AddWithValue("UTENTEASSEGNATO", Utente)
            Else
                myCmd.Parameters.AddWithValue("GRUPPOASSEGNATO", (Gruppo & "").Trim)
            End If
            myCmd.Parameters.AddWithValue("UTENTICOINVOLTI", String.Join(",", ListaNuoviUtentiCoinvolti))
            myCmd.Parameters.AddWithValue("CHIAVE", Chiave & "")
            ' Exactly one model row must change, or the method logs and returns False.
            If myCmd.ExecuteNonQuery <> 1 Then Throw (New Exception("er_UPDATE_dt_ticket_" & Chiave))

            'aggiorno i figli
            If NewCoinvolti.Count > 0 OrElse DaEliminare.Count > 0 Then
                ' Reached only when some user was added or removed; the whole tree of tasks
                ' derived from the model is visited, not just its direct children.
                Dim ListaFigli As List(Of TicketSave) = RecuperaAlberoTaskDerivatiDaModelloProject(DBdata, DBdataTran, Chiave, True, False)
                For Each MieiFigli As TicketSave In ListaFigli
                    Dim CoinvoltiFiglio As String() = MieiFigli.UtentiCoinvolti.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    ' Each child keeps its own extra users, gains the newly involved ones and
                    ' loses the removed ones, and Union and Except also drop duplicates. Example:
                    ' child list A,E assigned to E, with NewCoinvolti C,D and DaEliminare A,
                    ' becomes E,C,D.
                    Dim ListaCoinvolti As List(Of String) = CoinvoltiFiglio.Union(NewCoinvolti).Except(DaEliminare).ToList

                    ' A child's own assignee is put back even if it was among the removed users,
                    ' so a removal never strips it from that child's involved list.
                    If MieiFigli.UtenteAssegnato.IsNotEmpty AndAlso ListaCoinvolti.Contains(MieiFigli.UtenteAssegnato) = False Then
                        ListaCoinvolti.Add(MieiFigli.UtenteAssegnato)
                    End If

                    ' The child is rewritten only if its sorted list differs. A stored list with
                    ' duplicates differs in count after deduplication and is rewritten too.
                    If CoinvoltiFiglio.Count = ListaCoinvolti.Count _
                        AndAlso CoinvoltiFiglio.OrderBy(Function(S) S).SequenceEqual(ListaCoinvolti.OrderBy(Function(S) S)) Then
                        'non ci sono anomalie nei coinvolti per cui non è da aggiornare il figlio
                    Else
                        sSQL = "UPDATE dt_ticket_save SET"
                        sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
                        sSQL &= " PWUTENTE='" & Login.Utente & "',"
                        sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                        sSQL &= " UTENTICOINVOLTI='" & String.Join(",", ListaCoinvolti) & "'"
                        sSQL &= " WHERE CHIAVE=" & MieiFigli.Chiave
                        If UsaDittaNuovo Then
                            sSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                        End If


                        If DBdataTran Is Nothing Then
                            myCmd = New Odbc.OdbcCommand(sSQL, DBdata)
                        Else
                            myCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                        End If
                        ' Each child row must be updated exactly once; otherwise the whole
                        ' assignment reports False.
                        If myCmd.ExecuteNonQuery <> 1 Then Throw (New Exception("er_UPDATE dt_ticket_save " & MieiFigli.Chiave))
                    End If

                Next

            End If

            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the overload that takes a connection inside a new transaction on the company database.
    ''' It commits on True, and on False or any exception it logs and then rolls back; Finally
    ''' closes the connection if it is still open.
    ''' </summary>
    Public Function TrasformaModelloInTask(ByVal Chiave As String, ByVal ChiavePadre As String) As Boolean
        Dim DbAzienda As New OdbcConnection(Login.DBAziendaString)
        Dim TranAzienda As OdbcTransaction = Nothing
        Try
            DbAzienda.Open()
            TranAzienda = DbAzienda.BeginTransaction()

            If Not TrasformaModelloInTask(DbAzienda, TranAzienda, Chiave, ChiavePadre) Then
                Throw New Exception("er_TrasformaModelloInTask_" & Chiave)
            End If

            TranAzienda.Commit()
            DbAzienda.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TranAzienda IsNot Nothing Then TranAzienda.Rollback()
            Return False
        Finally
            If Not (DbAzienda.State = ConnectionState.Closed) Then DbAzienda.Close()
        End Try
    End Function

End Class
