' Creates tickets in dt_ticket and finds the parent ticket under which a subtask should be placed.
' The connection-less InserisciTicket opens its own connection and transaction, delegates to the
' transactional overload and commits only when a positive key comes back. The transactional
' overload takes a number from the subordinate counters and inserts the row. It then reads the key
' back and records a creation activity. For a child ticket it also removes the tree from
' scheduling and may widen the parent's planned dates, and for purchase-type tickets it assigns
' the current user. Failures are logged and reported as -1, and the transactional methods leave
' commit and rollback to their caller.
Imports System.IO
Imports System.Data.Odbc
Imports Siberix.ReportWriter
Imports TelnoVan.MimeTypeMap
Imports System.IO.Compression
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class FunzioniTicket
    ''' <summary>
    ''' Returns the key of the single root ticket that matches the subtask settings. It returns 0
    ''' when the settings do not create subtasks, or when no ticket or more than one ticket matches.
    ''' It returns -1 after logging any error, including an empty entity or an invalid date when
    ''' those filters are enabled.
    ''' </summary>
    Public Function RecuperaTicketPadreDaImpostazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Impostazioni As ImpostazioneTicket, Optional Entita As String = Nothing, Optional Data As Integer = Nothing) As Integer
        Try
            If Not Impostazioni.CreaComeSottotask Then Return 0
            Dim strSQL As String
            Dim Chiave As Integer = 0

            ' Only tickets without a parent (TICKETORIGINE=0) in the current company scope can be
            ' parents, and rows with base state 4 are excluded.
            strSQL = "SELECT * FROM vl_ticket WHERE TICKETORIGINE=0"
            strSQL += " AND " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            strSQL += " AND STATOBASE <> " & 4

            ' The entity filter applies only when the settings enable it. An empty entity then
            ' throws, and the catch turns that into -1.
            If Impostazioni.UsaEntitaSottotask Then
                If TelnoVan.Extensions.StringExtensions.IsEmpty(Entita) Then
                    Throw New Exception("er_EntitaVuota")
                Else
                    strSQL += " AND CODICEELEMENTO = '" & Utility.ValidateString(Entita, TelnoVan.TelnoVan.MatchType.SoloSpecialChar) & "'"
                End If
            End If

            If Impostazioni.UsaDataSottotask Then
                ' Data is optional and defaults to 0, so a date-filtered lookup without a date
                ' always fails here. A valid date must fall within the ticket's planned start and
                ' end, both ends inclusive.
                If Data <= 0 OrElse Not Utility.IsDate(Data) Then Throw New Exception("er_DataNonValida " & Data)
                strSQL += " AND (DATAINIZIOPREVISTA <= " & Data & " AND DATAFINEPREVISTA >= " & Data & ")"
            End If

            ' Topic and type always filter. Appending "" turns Nothing into an empty string, and
            ' single quotes are doubled so the literal stays valid SQL.
            strSQL += " AND ARGOMENTO = '" & (Impostazioni.ArgomentoSottotask & "").Replace("'", "''") & "'"
            strSQL += " AND TIPO = '" & (Impostazioni.TipoSottotask & "").Replace("'", "''") & "'"

            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            ' A unique match is required. With rows A and B, A sets Chiave, B resets it to 0 and
            ' the loop ends, so an ambiguous lookup returns 0 just like no match.
            While Righe.MoveNext()
                If Chiave = 0 Then
                    Chiave = Righe.Current("CHIAVE")
                Else
                    Chiave = 0
                    Exit While
                End If
            End While

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Runs the transactional overload in its own connection and transaction. It commits only on a
    ''' positive key; otherwise it rolls back, logs and returns -1.
    ''' </summary>
    Public Function InserisciTicket(ByVal Numero As String, ByVal Priorita As Priorita, ByVal Argomento As String, ByVal Tipo As String, ByVal Oggetto As String, ByVal Descrizione As String, ByVal Impianto As String, ByVal CodiceElemento As String, ByVal CodiceProdotto As String, ByVal ChiaveLotto As Integer, ByVal Reparto As String, ByVal ChiaveContrManuten As Integer, ByVal ContrManutenEffettuato As Boolean, ByVal TicketOrigine As Integer, ByVal DataFinePrevista As Integer, ByVal DataInizioPrevista As Integer, ByVal OrdineCompletamento As Integer, ByVal KTicketOrigineCopia As Integer, ByVal VersioneCopia As Integer,
                                ByVal ListaGGLavorativiConfAlert As String, ByVal Ricorsivo As Ricorsivo, ByVal KTicketOrigineRicorsivo As Integer, ByVal OreTeoriche As Decimal, ByVal OreEffettive As Decimal, ByVal Milestone As Boolean, ByVal ConteggioOreManuale As Boolean, ByVal TipoAvanzamento As TipoAvanzamento) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim Chiave As Integer = -1
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Chiave = InserisciTicket(DBdata, DBdataTran, Numero, Priorita, Argomento, Tipo, Oggetto, Descrizione, Impianto, CodiceElemento, CodiceProdotto, ChiaveLotto, Reparto, ChiaveContrManuten, ContrManutenEffettuato, TicketOrigine, DataFinePrevista, DataInizioPrevista, OrdineCompletamento, KTicketOrigineCopia, VersioneCopia, ListaGGLavorativiConfAlert, Ricorsivo, KTicketOrigineRicorsivo, OreTeoriche, OreEffettive, Milestone, ConteggioOreManuale, TipoAvanzamento)
            ' The overload reports failure as -1 without throwing to this caller, so a
            ' non-positive key is turned into an exception to reach the rollback.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciTicket")
            Else
                DBdataTran.Commit()
            End If
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' On success the connection is already closed; this covers the failure paths.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the ticket and its follow-up rows inside the caller's connection and transaction,
    ''' and returns the new key or -1. It never commits or rolls back, so on -1 the caller must roll
    ''' back to undo any rows already written.
    ''' </summary>
    Public Function InserisciTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Numero As String, ByVal Priorita As Priorita, ByVal Argomento As String, ByVal Tipo As String, ByVal Oggetto As String, ByVal Descrizione As String, ByVal Impianto As String, ByVal CodiceElemento As String, ByVal CodiceProdotto As String, ByVal ChiaveLotto As Integer, ByVal Reparto As String, ByVal ChiaveContrManuten As Integer, ByVal ContrManutenEffettuato As Boolean, ByVal TicketOrigine As Integer, ByVal DataFinePrevista As Integer, ByVal DataInizioPrevista As Integer, ByVal OrdineCompletamento As Integer, ByVal KTicketOrigineCopia As Integer, ByVal VersioneCopia As Integer,
                                ByVal ListaGGLavorativiConfAlert As String, ByVal Ricorsivo As Ricorsivo, ByVal KTicketOrigineRicorsivo As Integer, ByVal OreTeoriche As Decimal, ByVal OreEffettive As Decimal, ByVal Milestone As Boolean, ByVal ConteggioOreManuale As Boolean, ByVal TipoAvanzamento As TipoAvanzamento) As Integer
        Try
            ' The initial state is the new state configured for this topic and type pair. It is
            ' stored in STATOTICKET and reused for the creation activity.
            Dim ImpostazioneTicket As ConfDefStati = Me(Argomento, Tipo)
            Dim Stato As StatoPrj = ImpostazioneTicket.Nuovo
            Dim fnPW As New FunzioniPegasoWeb(Login)

            ' The requested number goes through the subordinate counters configured for the topic
            ' and type. The returned text is the number actually stored in NUMERO and used in the
            ' key lookup, and an empty result aborts the insert.
            Dim lstConfigSottoscorta As ArrayList = RecuperaConfCodiceTicket(DBdata, DBdataTran, Argomento, Tipo)
            Dim SottoscortaRisultato As String = fnPW.AggiornaContatoriSubordinati(DBdata, DBdataTran, lstConfigSottoscorta, Numero, True)
            If TelnoVan.Extensions.StringExtensions.IsEmpty(SottoscortaRisultato) Then
                Throw New Exception("er_AggiornaContatoriSubordinati_" & Numero)
            End If

            Dim Chiave As Integer
            Dim strSQL As String

            ' The values appended below fill these columns by position only. Adding, removing or
            ' moving a column means changing the VALUES part in the same place.
            strSQL = "INSERT INTO dt_ticket (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,NUMERO,STATOTICKET,PRIORITA,ARGOMENTO,TIPO,OGGETTO,DESCRIZIONE,DATAIMMISSIONE,UTENTEIMMISSIONE,DATAASSEGNAZIONE,"
            strSQL += "UTENTEASSEGNATO, DATACHIUSURA, UTENTECHIUSURA, UTENTICOINVOLTI, GRUPPOASSEGNATO, ESITO, CODICEELEMENTO, CODICEPRODOTTO, CHIAVELOTTO, IMPIANTO, AZIONEPREVENTIVA,USERAZPREV,DATAAZPREVPREV,DATAAZPREVATT,DATAAZPREVVER,"
            strSQL += "AZIONECORRETTIVA,USERAZCOR,DATAAZCORPREV,DATAAZCORATT,DATAAZCORVER,REPARTO,CHIAVECONTRMANUTEN,CONTRMANUTENEFFETTUATO,SENDMAILNOTIFICA,TICKETORIGINE,APPROVATO,DATAINIZIOGEST,DATAFINEPREVISTA,DATAINIZIOPREVISTA,"
            strSQL += " ORDINECOMPLETAMENTO,CODCOLOREPERS,CODICONAARGOMENTOPERS,CODICONATIPOLOGIAPERS,KTICKETORIGINECOPIA,VERSIONECOPIA,LISTAGGLAVORATIVICONFALERT,DITTAORIGINE,RICORSIVO,KTICKETORIGINERICORSIVO,AVANZAMENTO,STATOOPER,ORETEORICHE,OREEFFETTIVE,ORETEORICHEDERIVATE,OREEFFETTIVEEDERIVATE,MILESTONE,TIPOAVANZAMENTO,CONTEGGIOOREMANUALE,GIAINIZIATO,GIACHIUSO,MSPATH)"
            ' PWDATA takes the database clock, while DATAIMMISSIONE further down takes the local
            ' clock as minute-precision text.
            strSQL += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            If UsaDittaNuovo Then
                strSQL += "'" & Login.Azienda & "',"
            Else
                strSQL += "'',"
            End If
            strSQL += "'',"
            strSQL += "'" & (SottoscortaRisultato & "").Replace("'", "''") & "',"
            strSQL += "'" & (Stato.Codice & "").Replace("'", "''") & "',"
            strSQL += "'" & Priorita & "',"
            strSQL += "'" & (Argomento & "").Replace("'", "''") & "',"
            strSQL += "'" & (Tipo & "").Replace("'", "''") & "',"
            ' Subject and description are escaped with ValidateString instead of quote doubling.
            ' The description is percent-decoded first, and UnescapeDataString throws on Nothing,
            ' so a missing description makes the insert return -1.
            strSQL += "'" & Utility.ValidateString(Oggetto & "", TelnoVan.TelnoVan.MatchType.SoloSpecialChar) & "',"
            strSQL += "'" & Utility.ValidateString((System.Uri.UnescapeDataString(Descrizione)), TelnoVan.TelnoVan.MatchType.SoloSpecialChar) & "',"
            strSQL += "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSQL += "'" & Login.Utente & "',"
            strSQL += "NULL,"
            strSQL += "'',"
            strSQL += "NULL,"
            strSQL += "'',"
            ' The creator is written as the only involved user.
            strSQL += "'" & Login.Utente & "',"
            strSQL += "'',"
            strSQL += "0,"
            strSQL += "'" & (CodiceElemento & "").Replace("'", "''") & "',"
            strSQL += "'" & (CodiceProdotto & "").Replace("'", "''") & "',"
            strSQL += ChiaveLotto & ","
            strSQL += "'" & (Impianto & "").Replace("'", "''") & "',"
            strSQL += "'',"
            strSQL += "'',"
            strSQL += "0,"
            strSQL += "0,"
            strSQL += "0,"
            strSQL += "'',"
            strSQL += "'',"
            strSQL += "0,"
            strSQL += "0,"
            strSQL += "0,"
            strSQL += "'" & (Reparto & "").Replace("'", "''") & "',"
            strSQL += ChiaveContrManuten & ","
            strSQL += Utility.Convert_BooleanToInt(ContrManutenEffettuato) & ","
            strSQL += "1,"
            strSQL += TicketOrigine & ","
            strSQL += "-1,"
            strSQL += "0,"
            strSQL += DataFinePrevista & ","
            strSQL += DataInizioPrevista & ","
            strSQL += OrdineCompletamento & ","
            strSQL += "0,0,0,"
            strSQL += KTicketOrigineCopia & ","
            strSQL += VersioneCopia & ","
            strSQL += "'" & (ListaGGLavorativiConfAlert & "").Replace("'", "''") & "',"
            strSQL += "'" & Login.Azienda & "',"
            strSQL += Ricorsivo & ","
            strSQL += KTicketOrigineRicorsivo & ","
            strSQL += "0,"
            strSQL += "0,"
            ' Hours are rounded to 6 decimals away from zero, so 0.0000005 becomes 0.000001. A
            ' comma decimal separator becomes a period, so "2,75" is written as 2.75.
            strSQL += Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQL += Math.Round(OreEffettive, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQL += "0,"
            strSQL += "0,"
            strSQL += Utility.Convert_BooleanToInt(Milestone) & ","
            strSQL += TipoAvanzamento & ","
            strSQL &= Utility.Convert_BooleanToInt(ConteggioOreManuale)
            ' GIAINIZIATO and GIACHIUSO start at 0 and MSPATH starts empty.
            strSQL += ",0,0,'')"
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DBCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Exactly one row must be written; any other count aborts the insert.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If

            ' The key is taken as the highest CHIAVE among rows with the stored number, topic,
            ' type, company and creator. The counter result is used here, not Numero, because that
            ' is what was inserted.
            DBCmd = New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO=? AND ARGOMENTO=? AND TIPO=? AND DITTAORIGINE=? AND UTENTEIMMISSIONE=?", DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("?", SottoscortaRisultato & "")
            DBCmd.Parameters.AddWithValue("?", Argomento & "")
            DBCmd.Parameters.AddWithValue("?", Tipo & "")
            DBCmd.Parameters.AddWithValue("?", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("?", Login.Utente & "")
            Chiave = DBCmd.ExecuteScalar

            ' The ticket is read back so the later steps work from stored values. A non-positive
            ' key means it was not found.
            Dim TicketInserito As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)

            If TicketInserito.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTicket_" & Chiave)
            End If

            ' The creation activity records a move from the initial state to itself, with the same
            ' priority on both sides.
            If InserisciAttivitaTicket(DBdata, DBdataTran, Chiave, Login.Utente, DateTime.Now, "", TipoAttivita.CreazioneTicketProgetto, "", "", "", Stato, Stato, 0, Esito.Nessuno, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, Priorita, Priorita, approvazioneProject.inAttesa, Nothing) <= 0 Then Throw New Exception("er_InserisciAttivitaTicket_Insreimento_" & Chiave)

            ' For a child ticket, its tree is removed from scheduling before the parent's dates
            ' are checked.
            If TicketInserito.TicketOrigine > 0 Then
                If Not EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)
            End If

            If TicketInserito.TicketOrigine > 0 Then
                Dim Cld As New FunzioniCalendario(Login)
                Dim TicketPadre As Ticket = RecuperaTicket(DBdata, DBdataTran, TicketInserito.TicketOrigine)
                If TicketPadre.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket_" & TicketInserito.TicketOrigine)
                End If
                Dim DataInizioPadre As DateTime = Nothing
                Dim DataFinePadre As DateTime = Nothing
                Dim Inizio As Integer = 0
                Dim Fine As Integer = 0
                ' When the child's planned dates fall outside the parent's, the check returns True
                ' and fills Inizio and Fine with the widened range. A milestone parent cannot be
                ' widened, so the insert fails instead.
                If ControllaSforoDatePadreFiglio(TicketPadre.DataInizioPrevista, TicketPadre.DataFinePrevista, DataInizioPrevista, DataFinePrevista, Inizio, Fine) Then
                    If TicketPadre.Milestone Then Throw New Exception("er_padre_milestone")
                    If Utility.IsDate(Inizio) Then
                        DataInizioPadre = DateTime.ParseExact(Inizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                    End If
                    If Utility.IsDate(Fine) Then
                        DataFinePadre = DateTime.ParseExact(Fine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                    End If
                    Dim OreTeorichePadre As Decimal = TicketPadre.OreTeoriche
                    ' The parent is rewritten with its own values except the two planned dates,
                    ' and the new child's key is passed as the modified child.
                    If ModificaTicket(DBdata, DBdataTran, TicketPadre.Chiave, TicketPadre.Priorita, TicketPadre.Argomento, TicketPadre.Tipo, TicketPadre.Oggetto, TicketPadre.Descrizione,
                                            TicketPadre.GruppoAssegnato, TicketPadre.Impianto, TicketPadre.CodiceElemento, TicketPadre.CodiceProdotto, TicketPadre.ChiaveLotto, TicketPadre.Reparto, TicketPadre.DataAzCorPrev, TicketPadre.DataAzPrevAtt,
                                            TicketPadre.ChiaveContrManuten, TicketPadre.ContrManutenEffettuato, TicketPadre.TicketOrigine, TicketPadre.Approvato, Integer.Parse(DataFinePadre.ToString("yyyyMMdd")), Integer.Parse(DataInizioPadre.ToString("yyyyMMdd")),
                                            TicketPadre.ListaGGLavorativiConfAlert, TicketPadre.Ricorsivo, OreTeorichePadre, TicketPadre.OreEffettive, TicketPadre.OreTeoricheDerivate, TicketPadre.OreEffettiveDerivate, TicketPadre.Milestone, TicketPadre.ConteggioOreManuale, TicketPadre.TipoAvanzamento,
                                            TicketInserito.Chiave) <= 0 Then Throw New Exception("er_ModificaTicket_" & TicketPadre.Chiave)
                End If
            End If

            ' The type must exist, or the insert fails.
            Dim tip As Tipologia = RecuperaTipologia(DBdata, DBdataTran, Tipo)

            If tip.Codice <> "" Then
                ' Purchase-type tickets also need an existing topic. They are then assigned to and
                ' involve the logged user, with the involved list split on commas and the topic
                ' and type's assigned state.
                If tip.Categoria = Categoria.Acquisto Then
                    If RecuperaArgomento(DBdata, DBdataTran, Argomento).Codice = "" Then
                        Throw New Exception("er_RecuperaArgomento_" & Argomento)
                    End If
                    Dim DataInizio As DateTime = Nothing
                    If TicketInserito.DataInizioPrevista > 0 And Utility.IsDate(TicketInserito.DataInizioPrevista) Then
                        DataInizio = DateTime.ParseExact(TicketInserito.DataInizioPrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                    End If
                    Dim DataFine As DateTime = Nothing
                    If TicketInserito.DataFinePrevista > 0 And Utility.IsDate(TicketInserito.DataFinePrevista) Then
                        DataFine = DateTime.ParseExact(TicketInserito.DataFinePrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                    End If
                    'Coinvolgo/Assegno ad utente loggato
                    If Not AssegnaECoinvolgiSuTicket(DBdata, DBdataTran, TicketInserito.Chiave, Login.Utente, "", TicketInserito.UtentiCoinvolti.Split(","), Me(TicketInserito.Argomento, TicketInserito.Tipo).Assegnato, True, {}, "", Nothing, Nothing) Then
                        Throw New Exception("er_AssegnaTicket_" & TicketInserito.Chiave)
                    End If
                End If
            Else
                Throw New Exception("er_RecuperaTipologia_" & Tipo)
            End If

            ' The key comes from the lookup after the insert, not from the re-read ticket.
            Return Chiave
        Catch ex As Exception
            ' Any failure, including a failed step above, is logged and reported as -1. The
            ' transaction stays open for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
