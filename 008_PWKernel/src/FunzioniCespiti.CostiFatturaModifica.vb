' Maintains invoice-cost rows in an_prod_cesp_cost and the asset data that depends on them: full
' edits, state, note, link to an accounting registration, closing flag and grouping. Most
' operations come in overloads: one opens its own connection from Login.DBAziendaString, usually
' begins a transaction, delegates, then commits or rolls back; another takes the caller's
' connection and transaction so several steps can share one unit of work. ModificaCostoFattura
' undoes the cost's group, rewrites the row, refreshes the asset's capitalized state and
' depreciation, then rebuilds the group. Every method logs failures through Utility.LogRecord and
' returns False instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniCespiti

    ''' <summary>
    ''' Rewrites every editable column of one cost and keeps dependent data in step. The order
    ''' matters: the group's member keys are read before the group is undone, the row is updated,
    ''' asset work runs, and the saved keys are used to regroup. Nothing here commits or rolls back,
    ''' so on False the caller must roll back its transaction to discard partial changes.
    ''' </summary>
    Public Function ModificaCostoFattura(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         Chiave As Integer,
                                         TipoCosto As TipoCosto,
                                         Cespite As String,
                                         ChiavePratica As Integer,
                                         ChiaveAttivitaPratica As Integer,
                                         NumeroPratica As String,
                                         DataPratica As Integer,
                                         OggettoPratica As String,
                                         TipoCostoPratica As String,
                                         ChiaveFattura As Integer,
                                         ChiaveRigaFattura As String,
                                         NumeroFattura As String,
                                         DataFattura As Integer,
                                         Fornitore As String,
                                         Valore As Decimal,
                                         Valuta As String,
                                         Cambio As Decimal,
                                         ValoreInValuta As Decimal,
                                         UM As String,
                                         Quantita As Decimal,
                                         Analizzato As Boolean,
                                         Manuale As Manuale,
                                         DataCompetenza As Integer,
                                         CostoAggiuntivo As Boolean,
                                         Nota As String,
                                         Capitalizzato As Boolean,
                                         UsaDitta As Boolean,
                                         ListaParametriCespiti As Generic.Dictionary(Of String, String)) As Boolean
        Try
            'recupero il costo
            Dim Costo As CostoFattura = Me.RecuperaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta)
            ' RecuperaCostoFattura reports a missing row as a non-positive Chiave, so that case is
            ' turned into an exception here.
            If Costo.Chiave <= 0 Then Throw New Exception("er_RecuperaCostoFattura_" & Chiave)
            ' A cost whose closing flag is set (see ChiudiCostoFattura) cannot be edited at all.
            If Costo.Chiusura = True Then Throw New Exception("CostoFattura_" & Chiave & " : CHIUSURA=true. non è possibile modificare il costo")
            Dim ChiaveRaggruppamento As String = ""
            ' Collects the keys of every row in the same group while the group still exists, so
            ' the same set can be regrouped at the end. The query also runs when the cost is
            ' ungrouped, but the list is only used when the grouping key is above zero.
            Dim Sql As String = "SELECT CHIAVE FROM an_prod_cesp_cost WHERE CHIAVERAGGRUPPAMENTO=" & Costo.ChiaveRaggruppamento
            ' Company filter used throughout the file: rows with no company or with the logged-in
            ' company match.
            If UsaDitta = True Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            Dim cmd As OdbcCommand = Nothing
            ' Enlists the command in the transaction only when one was supplied; the same pattern
            ' appears in the other methods that build commands themselves.
            If (DBdataTran Is Nothing = True) Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim rdr As OdbcDataReader = cmd.ExecuteReader
            While rdr.Read = True
                ' Builds a comma-separated list; rows 12 and 15 give "12,15," which the next steps
                ' trim to "12,15".
                ChiaveRaggruppamento = ChiaveRaggruppamento & (rdr("CHIAVE") & ",")
            End While
            If ChiaveRaggruppamento.EndsWith(",") = True Then ChiaveRaggruppamento = ChiaveRaggruppamento.TrimEnd(","c)
            rdr.Close()
            'Se il costo è raggruppato allora annullo raggruppamento
            If Costo.ChiaveRaggruppamento > 0 Then
                ' The group is undone before the update so the edited row is changed as a single
                ' cost.
                If AnnullaRaggruppamentoCostiFattura(DBdata, DBdataTran, Costo.ChiaveRaggruppamento, UsaDitta, ListaParametriCespiti) = False Then Throw New Exception("er_AnnullaRaggruppamentoCostiFattura_" & Costo.ChiaveRaggruppamento)
            End If
            'aggiorno la tabella
            Sql = "UPDATE an_prod_cesp_cost SET"

            ' Audit columns: server timestamp, logged-in user and current application.
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " TIPOCOSTO='" & TipoCosto & "',"
            ' Each ? is a positional ODBC placeholder. The AddWithValue calls below must follow
            ' exactly this order (CESPITE, NUMEROPRATICA, OGGETTOPRATICA, TIPOCOSTOPRATICA,
            ' CHIAVERIGAFATTURA, NUMEROFATTURA, FORNITORE, VALUTA, UM, NOTA), because ODBC binds
            ' by position and ignores the names.
            Sql = Sql & " CESPITE=?,"
            Sql = Sql & " CHIAVEPRATICA=" & ChiavePratica & ","
            Sql = Sql & " CHIAVEATTIVITAPRATICA=" & ChiaveAttivitaPratica & ","
            Sql = Sql & " NUMEROPRATICA=?,"
            Sql = Sql & " DATAPRATICA=" & DataPratica & ","
            Sql = Sql & " OGGETTOPRATICA=?,"
            Sql = Sql & " TIPOCOSTOPRATICA=?,"
            Sql = Sql & " CHIAVEFATTURA=" & ChiaveFattura & ","
            Sql = Sql & " CHIAVERIGAFATTURA=?,"
            Sql = Sql & " NUMEROFATTURA=?,"
            Sql = Sql & " DATAFATTURA=" & DataFattura & ","
            Sql = Sql & " FORNITORE=?,"
            ' Amounts are rounded to 6 decimals and any comma is replaced with a dot, so a culture
            ' with a comma separator still yields a valid SQL literal: 1234,5 becomes 1234.5. The
            ' same treatment applies to CAMBIO, VALOREINVALUTA and QUANTITA.
            Sql = Sql & " VALORE=" & Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " VALUTA=?,"
            Sql = Sql & " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " VALOREINVALUTA=" & Math.Round(ValoreInValuta, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " UM=?,"
            Sql = Sql & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' Booleans are stored as integers via Utility.Convert_BooleanToInt; MANUALE stores the
            ' numeric value of the enum.
            Sql = Sql & " ANALIZZATO=" & Utility.Convert_BooleanToInt(Analizzato) & ","
            Sql = Sql & " MANUALE=" & CInt(Manuale) & ","
            Sql = Sql & " DATACOMPETENZA=" & DataCompetenza & ","
            Sql = Sql & " COSTOAGGIUNTIVO=" & Utility.Convert_BooleanToInt(CostoAggiuntivo) & ","
            Sql = Sql & " NOTA=?,"
            Sql = Sql & " CAPITALIZZATO=" & Utility.Convert_BooleanToInt(Capitalizzato)

            Sql = Sql & " WHERE CHIAVE=" & Chiave

            If UsaDitta = True Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            If (DBdataTran Is Nothing = True) Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Nothing strings are sent as empty strings, so these text columns never receive a
            ' null from this method.
            cmd.Parameters.AddWithValue("CESPITE", If(Cespite, ""))
            cmd.Parameters.AddWithValue("NUMEROPRATICA", If(NumeroPratica, ""))
            cmd.Parameters.AddWithValue("OGGETTOPRATICA", If(OggettoPratica, ""))
            cmd.Parameters.AddWithValue("TIPOCOSTOPRATICA", If(TipoCostoPratica, ""))
            cmd.Parameters.AddWithValue("CHIAVERIGAFATTURA", If(ChiaveRigaFattura, ""))
            cmd.Parameters.AddWithValue("NUMEROFATTURA", If(NumeroFattura, ""))
            cmd.Parameters.AddWithValue("FORNITORE", If(Fornitore, ""))
            cmd.Parameters.AddWithValue("VALUTA", If(Valuta, ""))
            cmd.Parameters.AddWithValue("UM", If(UM, ""))
            cmd.Parameters.AddWithValue("NOTA", If(Nota, ""))
            ' Exactly one row must change; a wrong key, a row of another company, or several
            ' matches all end in False.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception
            'Aggiorno il cespite
            If Cespite <> "" Then
                If ControllaIfCespite(DBdata, DBdataTran, Cespite) = True Then
                    If AggiornaCapitalizzatoCespite(DBdata, DBdataTran, Cespite, UsaDitta) = False Then Throw New Exception("er_AggiornaCapitalizzatocespite_" & Cespite)
                    ' Depreciation is recalculated only when the cost is capitalized.
                    If Capitalizzato = True Then
                        'cerco se il cespite è padre o figlio
                        Dim CespitePadre As String = ""
                        Dim CespiteFiglio As String = ""
                        Dim FunzioniDB As New FunzioniDistintaBase(Login)
                        ' If the asset has parents, the first one returned becomes the parent and
                        ' the asset is the child; otherwise the asset is both parent and child.
                        Dim arrPadri As ArrayList = FunzioniDB.RecuperaPadri(DBdata, DBdataTran, Cespite, 0)
                        If arrPadri.Count > 0 Then
                            Dim structPadre As FunzioniDistintaBase.DistintaBase = CType(arrPadri(0), FunzioniDistintaBase.DistintaBase)
                            CespitePadre = structPadre.Padre
                            CespiteFiglio = Cespite
                        Else
                            CespitePadre = Cespite
                            CespiteFiglio = Cespite
                        End If
                        ' The parent asset is loaded; an empty CodiceProdotto means nothing was
                        ' found and the depreciation step is skipped.
                        Dim cesp As Cespite = PrelevaCespite(DBdata, DBdataTran, CespitePadre, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If cesp.CodiceProdotto <> "" Then
                            'controllo competenza fattura/competenza costo
                            Dim Percentuale As Decimal = CDec(0)
                            Dim PercentualePrimoAnno As Decimal = CDec(0)
                            ' The two percentages come back by reference; a negative value signals
                            ' that retrieval failed.
                            RecuperaPercentualeAmmortamentoDaCespite(DBdata, DBdataTran, CespitePadre, UsaDitta, Percentuale, PercentualePrimoAnno)
                            If Percentuale < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoDaCespite_" & CespitePadre)
                            If PercentualePrimoAnno < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoPrimoAnnoDaCespite_" & CespitePadre)
                            If Costo.DataCompetenza <> DataCompetenza Then
                                'DATA COMPETENZA DEL COSTO MODIFICATA
                                Dim AnnoComp1 As Integer = 0
                                ' Dates are integers whose first four digits are the year, e.g.
                                ' 20230115 gives 2023; a zero old date leaves the year at 0.
                                If Costo.DataCompetenza > 0 Then AnnoComp1 = Costo.DataCompetenza.ToString.Substring(0, 4)
                                Dim AnnoComp2 As Integer = 0
                                If DataCompetenza > 0 Then
                                    AnnoComp2 = DataCompetenza.ToString.Substring(0, 4)
                                Else 'competenza costo a zero quindi faccio riferimento alla data fattura
                                    ' With no new competence date the invoice date supplies the
                                    ' year. Example: old 20220301, new 0, invoice 20230510 gives
                                    ' 2022 against 2023, so existing depreciation is removed.
                                    AnnoComp2 = DataFattura.ToString.Substring(0, 4)
                                End If
                                If AnnoComp1 <> AnnoComp2 Then
                                    'SE L'ANNO DI COMPETENZA E' CAMBIATO ELIMINO TUTTI GLI AMMORTAMENTI
                                    If EliminaAmmortamentiDaCostoFattura(DBdata, DBdataTran, Chiave, UsaDitta, ListaParametriCespiti, 0) = False Then
                                        Throw New Exception("er_EliminaAmmortamentiDaCostoFattura_" & Chiave)
                                    End If
                                End If
                            End If
                            ' Recalculation always targets the current calendar year, whatever the
                            ' cost and invoice dates are.
                            If RicalcolaAmmortamentiCespite_DaCostoFattura(DBdata, DBdataTran, CespitePadre, CespiteFiglio, Percentuale, PercentualePrimoAnno, Date.Now.Year, Chiave, UsaDitta, ListaParametriCespiti, 0) = False Then Throw New Exception("er_RicalcolaAmmortamentiCespite_DaCostoFattura_" & Chiave)
                        End If
                    End If
                End If
            End If
            'Se il costo è raggruppato allora lo raggruppo di nuovo
            If Costo.ChiaveRaggruppamento > 0 Then
                ' The group is rebuilt from the saved keys only if the asset code is unchanged;
                ' otherwise those costs stay ungrouped. The new competence date and capitalized
                ' flag are passed to the regrouping.
                If Costo.Cespite = Cespite Then
                    If RaggruppaCostiFattura(DBdata, DBdataTran, ChiaveRaggruppamento, DataCompetenza, Capitalizzato, UsaDitta, ListaParametriCespiti) = False Then Throw New Exception("er_RaggruppaCostiFattura_" & ChiaveRaggruppamento)
                End If
            End If
            Return True
        Catch ex As Exception
            'restituisco errore
            Utility.LogRecord(ex, Login.Utente)
            ' No rollback here, because the transaction belongs to the caller.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point: opens a connection, wraps the state change in its own transaction
    ''' and commits only if the inner overload succeeds.
    ''' </summary>
    Public Function ModificaStatoCostoFattura(Chiave As Integer, Stato As String, UsaDitta As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If ModificaStatoCostoFattura(DBdata, DBdataTran, Chiave, Stato, UsaDitta) = False Then Throw New Exception("er_AnalizzaCostoFattura_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed, so there is nothing
            ' to roll back.
            If DBdataTran Is Nothing = False Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Ensures the connection is closed on every exit, including exceptions raised before
            ' the explicit Close.
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction, passing Nothing down to SetFlag.
    ''' </summary>
    Public Function ModificaStatoCostoFattura(ByRef DBData As OdbcConnection, Chiave As Integer, Stato As String, UsaDitta As Boolean) As Boolean
        Try
            If ModificaStatoCostoFattura(DBData, Nothing, Chiave, Stato, UsaDitta) = False Then Throw New Exception("er_ModificaStatoCostoFattura_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Stato into STATO through Utility.SetFlag, using the key and, when requested, the
    ''' company filter as conditions. Exactly one row must be affected. Chiave is passed ByRef but
    ''' is not reassigned here.
    ''' </summary>
    Public Function ModificaStatoCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer, Stato As String, UsaDitta As Boolean) As Boolean
        Try
            Dim Condition As New Specialized.StringCollection()
            'inserisco chiave nella condizione
            Condition.Add("CHIAVE=" & Chiave)
            If UsaDitta = True Then Condition.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            'setto lo stato nella tabella costi
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_cesp_cost", Stato, "STATO", Condition) <> 1 Then
                Throw New Exception("er_SetFlag_STATO_" & Stato & "_an_prod_cesp_cost_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection but, unlike the state wrapper, runs the note update without a
    ''' transaction.
    ''' </summary>
    Public Function ModificaNotaCostoFattura(Chiave As Integer, Nota As String, UsaDitta As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            If ModificaNotaCostoFattura(DBdata, Nothing, Chiave, Nota, UsaDitta) = False Then Throw New Exception("er_ModificaNotaCostoFattura_" & Chiave)
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same note update on a connection the caller has already opened, without a transaction.
    ''' </summary>
    Public Function ModificaNotaCostoFattura(ByRef DBData As OdbcConnection, Chiave As Integer, Nota As String, UsaDitta As Boolean) As Boolean
        Try
            If ModificaNotaCostoFattura(DBData, Nothing, Chiave, Nota, UsaDitta) = False Then Throw New Exception("er_ModificaNotaCostoFattura_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only NOTA plus the audit columns. The note travels as a parameter. At least one
    ''' affected row is required, so more than one match is accepted here, unlike the exact-one
    ''' checks elsewhere.
    ''' </summary>
    Public Function ModificaNotaCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Nota As String, UsaDitta As Boolean) As Boolean
        Try
            Dim Sql As String = "UPDATE an_prod_cesp_cost SET"
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " NOTA=?"
            Sql = Sql & " WHERE CHIAVE=" & Chiave
            If UsaDitta = True Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            Dim cmd As OdbcCommand = Nothing
            If (DBdataTran Is Nothing = True) Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Nothing is stored as an empty string.
            cmd.Parameters.AddWithValue("NOTA", If(Nota, ""))
            If cmd.ExecuteNonQuery < 1 Then Throw New Exception
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that links a cost to an accounting registration inside its own transaction; errors
    ''' are logged under the fixed label "PWNET" instead of the user.
    ''' </summary>
    Public Function AssegnaLegameRegistrazioneACostoCespite(KCosto As Integer, KRegCont As Integer, UsaDitta As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdatatran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdatatran = DBdata.BeginTransaction
            If AssegnaLegameRegistrazioneACostoCespite(DBdata, DBdatatran, KCosto, KRegCont, UsaDitta) = False Then Throw New Exception("er_AssegnaLegameRegistrazioneACostoCespite_" & KCosto)
            DBdatatran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdatatran Is Nothing = False Then DBdatatran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores the registration key in KREGCONT for one cost; exactly one row must change. The
    ''' command always uses the three-argument constructor, whether or not a transaction is given.
    ''' </summary>
    Public Function AssegnaLegameRegistrazioneACostoCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KCosto As Integer, KRegCont As Integer, UsaDitta As Boolean) As Boolean
        Try
            Dim Sql As String = "UPDATE an_prod_cesp_cost  SET KREGCONT=" & KRegCont
            Sql = Sql & " WHERE CHIAVE=" & KCosto
            If UsaDitta = True Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AssegnaLegameRegistrazioneACostoCespite_" & KCosto)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that clears registration links in its own transaction, committing only on success.
    ''' </summary>
    Public Function EliminaLegameRegistrazioneCespite(KRegTestata As Integer, UsaDitta As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdatatran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdatatran = DBdata.BeginTransaction
            If EliminaLegameRegistrazioneCespite(DBdata, DBdatatran, KRegTestata, UsaDitta) = False Then Throw New Exception("er_AggironaLegameRegistrazioneCespite_" & KRegTestata)
            DBdatatran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdatatran Is Nothing = False Then DBdatatran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Resets KREGCONT to 0 on every cost linked to the given registration. Any affected count,
    ''' including zero, is accepted, so unlinking a registration with no costs still succeeds.
    ''' </summary>
    Public Function EliminaLegameRegistrazioneCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KRegTestata As Integer, UsaDitta As Boolean) As Boolean
        Try
            Dim Sql As String = "UPDATE an_prod_cesp_cost  SET KREGCONT=0 "
            Sql = Sql & " WHERE KREGCONT=" & KRegTestata
            If UsaDitta Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaLegameRegistrazioneCespite_" & KRegTestata)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone closing of a cost inside its own transaction.
    ''' </summary>
    Public Function ChiudiCostoFattura(Chiave As Integer, UsaDitta As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdatatran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdatatran = DBdata.BeginTransaction
            If ChiudiCostoFattura(DBdata, DBdatatran, Chiave, UsaDitta) = False Then Throw New Exception("er_ChiudiCostoFattura_" & Chiave)
            DBdatatran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdatatran Is Nothing = False Then DBdatatran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets CHIUSURA to "1" through Utility.SetFlag for exactly one row. Once this flag is set,
    ''' ModificaCostoFattura refuses to edit the cost.
    ''' </summary>
    Public Function ChiudiCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, UsaDitta As Boolean) As Boolean
        Try
            Dim Condition As New Specialized.StringCollection()
            'inserisco chiave nella condizione
            Condition.Add("CHIAVE=" & Chiave)
            If UsaDitta Then Condition.Add("  (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            'setto la chiusura nella tabella costi
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_cesp_cost", "1", "CHIUSURA", Condition) <> 1 Then
                Throw New Exception("er_SetFlag_ChiudiCostoFattura_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Groups costs in a new transaction. ListaChiavi is a comma-separated key list like the one
    ''' ModificaCostoFattura builds (e.g. "12,15"). The inner overload does the work and the
    ''' transaction commits only when it returns True.
    ''' </summary>
    Public Function RaggruppaCostiFattura(ListaChiavi As String, DataCompetenza As Integer, Capitalizzato As Boolean, UsaDitta As Boolean, ListaParametriCespiti As Generic.Dictionary(Of String, String)) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdatatran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdatatran = DBdata.BeginTransaction

            If RaggruppaCostiFattura(DBdata, DBdatatran, ListaChiavi, DataCompetenza, Capitalizzato, UsaDitta, ListaParametriCespiti) = False Then Throw New Exception("er_RaggruppaCostiFattura_" & ListaChiavi)

            DBdatatran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdatatran Is Nothing = False Then DBdatatran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
