' Edits simulated daily production loads in dt_ordprz_simu_gg. It can add time and quantity, move
' a load to another day, switch its TIPORIGA code between 'OL' and 'OP', change its plant, split
' it in two, or re-spread a whole programme or phase over the plant's working calendar. Every
' operation except ModificaTempoCaricoProduzioneSimulato comes as a pair: a public overload that
' opens its own ODBC connection and transaction, and an overload that takes DBdata and DBdataTran
' and does the work. The transactional overloads never commit; they log any exception through
' Utility.LogRecord and return False, so they can be chained inside one caller's transaction, as
' SpostaCaricoProduzioneSimulato does with RiproporCaricoProduzioneSimulato. Splitting and
' re-spreading link hours to quantity through a quantity-per-hour rate, taken from the programme
' when it has produced something and otherwise from the phase's forecast times.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Collections.Specialized
Imports System.Web.HttpUtility

Partial Public Class FunzioniOrdiniProduzione

#Region " Dichiarazioni "
#End Region

#Region " Carichi Simulati "

    ''' <summary>
    ''' Adds TempoDaSommare hours and QuantitaDaSommare units to the stored TEMPOTOTALE and QUANTITA
    ''' of one load, inside the caller's transaction, so a negative argument subtracts. For example,
    ''' a row at 4 hours and 80 units, given 1.5 and 30, ends at 5.5 and 110. It neither commits nor
    ''' closes anything; on failure it logs and returns False, leaving rollback to the caller.
    ''' </summary>
    Public Function ModificaTempoCaricoProduzioneSimulato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCarico As Integer, ByVal TempoDaSommare As Decimal, ByVal QuantitaDaSommare As Decimal) As Boolean

        Try
            Dim sSQL As String
            Dim comandoDB As OdbcCommand

            sSQL = "UPDATE dt_ordprz_simu_gg"
            sSQL = sSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE=?,"
            sSQL = sSQL & " PWPROGRAMMA=?,"
            ' The rounded values are written straight into the SQL text. Replacing the comma with
            ' a dot keeps the literal valid when the current culture formats decimals with a
            ' comma, so 1,25 becomes 1.25. Time keeps 8 decimals, quantity 6.
            sSQL = sSQL & " TEMPOTOTALE=TEMPOTOTALE+" & Math.Round(TempoDaSommare, 8).ToString.Replace(",", ".") & ","
            sSQL = sSQL & " QUANTITA=QUANTITA+" & Math.Round(QuantitaDaSommare, 6).ToString.Replace(",", ".")
            sSQL = sSQL & " WHERE CHIAVE=" & ChiaveCarico

            comandoDB = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' ODBC placeholders are positional, so these two parameters must be added in the same
            ' order as the ? marks; a missing user or application name is stored as an empty
            ' string.
            comandoDB.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
            comandoDB.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))

            ' Exactly one row must change; a key that matches nothing raises an exception that the
            ' Catch turns into a False result.
            If comandoDB.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
            End If

            Return True

        Catch ex As Exception
            ' Exceptions never leave the method; the caller sees only the Boolean.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the transactional overload on a connection and transaction of its own, and commits only
    ''' when that overload returns True. The connection string comes from Login.DBAziendaString.
    ''' </summary>
    Public Function SpostaCaricoProduzioneSimulato(ByVal ChiaveCarico As Integer, ByVal Data As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload swallows its own exceptions and reports only False, so this throw
            ' is what routes a failure to the rollback in the Catch.
            If SpostaCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico, Data) = False Then
                Throw New Exception("er_SpostaCaricoProduzioneSimulato")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            ' The Finally also runs after the Return, so the connection is closed on the failure
            ' paths, where the explicit Close above was skipped.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Moves one load to the day given as an eight-digit yyyyMMdd integer. When the load is the
    ''' first day of its programme (programmed rows) or of its phase (forecast rows), the whole
    ''' sequence is rescheduled from the new day. Any other load just has its DATA column rewritten,
    ''' with time and quantity unchanged.
    ''' </summary>
    Public Function SpostaCaricoProduzioneSimulato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCarico As Integer, ByVal Data As Integer) As Boolean

        Try
            Dim Carico As CaricoProduzione

            Carico = RecuperaCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico)
            ' A key of zero or less in the returned load is how "not found" is detected throughout
            ' this class.
            If Carico.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCaricoProduzioneSimulato")
            End If

            If Carico.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato AndAlso Carico.Data = Carico.DataInizioProgr Then
                Dim DataNuova As Date

                ' The integer is implicitly converted to its string form before parsing, so Data
                ' must have exactly eight digits; an invalid day throws and ends in False. The
                ' parsed date carries a midnight time, so the re-spread does not cut hours from
                ' the first working day.
                DataNuova = Date.ParseExact(Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                ' ConsideraAltriCarichi False means each day's calendar hours are filled without
                ' subtracting loads already placed on the plant.
                If RiproporCaricoProduzioneSimulato(DBdata, DBdataTran, Carico.Chiave, False, DataNuova) = False Then
                    Throw New Exception("er_RiproporCaricoProduzioneSimulato")
                End If
            ElseIf Carico.TipoRiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione AndAlso Carico.Data = Carico.DataInizioFase Then
                Dim DataNuova As Date

                DataNuova = Date.ParseExact(Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                If RiproporCaricoProduzioneSimulato(DBdata, DBdataTran, Carico.Chiave, False, DataNuova) = False Then
                    Throw New Exception("er_RiproporCaricoProduzioneSimulato")
                End If
            Else
                ' Neither first-day case applies: only the date column moves.
                Dim sSQL As String
                Dim comandoDB As OdbcCommand

                sSQL = "UPDATE dt_ordprz_simu_gg"
                sSQL = sSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
                sSQL = sSQL & " PWUTENTE=?,"
                sSQL = sSQL & " PWPROGRAMMA=?,"
                ' Data and ChiaveCarico are integers, so they are concatenated into the SQL as
                ' plain numbers.
                sSQL = sSQL & " DATA=" & Data
                sSQL = sSQL & " WHERE CHIAVE=" & ChiaveCarico

                comandoDB = New OdbcCommand(sSQL, DBdata, DBdataTran)
                comandoDB.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
                comandoDB.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))

                If comandoDB.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same own-connection, commit-or-rollback wrapper as the other public overloads.
    ''' </summary>
    Public Function ProgrammaCaricoProduzioneSimulato(ByVal ChiaveCarico As Integer, ByVal ProgrammaInteraFase As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If ProgrammaCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico, ProgrammaInteraFase) = False Then
                Throw New Exception("er_ProgrammaCaricoProduzioneSimulato")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Switches the TIPORIGA code of a load, or of its whole group when ProgrammaInteraFase is
    ''' True, through Utility.SetFlag. SetFlag receives the table, the new value, the column and the
    ''' criteria, and its result is checked as a row count. A forecast load is set to 'OP'; any
    ''' other type is set to 'OL'.
    ''' </summary>
    Public Function ProgrammaCaricoProduzioneSimulato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCarico As Integer, ByVal ProgrammaInteraFase As Boolean) As Boolean

        Try
            Dim CaricoOrigine As CaricoProduzione

            CaricoOrigine = RecuperaCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico)
            If CaricoOrigine.Chiave <= 0 Then
                Throw New Exception("er_CaricoOrigine")
            End If

            ' For a forecast load, the whole-group criteria pick every row of the same phase still
            ' coded 'OL'; otherwise only the load's own key is used.
            If CaricoOrigine.TipoRiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione Then
                Dim Criteri As New Collections.Specialized.StringCollection
                Dim Righe As Integer

                If ProgrammaInteraFase = True Then
                    Criteri.Add("CHIAVEFASE" & "=" & CaricoOrigine.ChiaveFase)
                    Criteri.Add("TIPORIGA" & "=" & "'OL'")
                Else
                    Criteri.Add("CHIAVE" & "=" & CaricoOrigine.Chiave)
                End If

                Righe = Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_simu_gg", "OP", "TIPORIGA", Criteri)

                ' A group update needs at least one row and a single-row update exactly one; any
                ' other count raises and returns False.
                If ProgrammaInteraFase = True Then
                    If Righe <= 0 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                Else
                    If Righe <> 1 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                End If
            Else
                ' Every row type other than forecast lands here. The group is every row of the
                ' same programme coded 'OP', and they are set to 'OL'.
                Dim Criteri As New Collections.Specialized.StringCollection
                Dim Righe As Integer

                If ProgrammaInteraFase = True Then
                    Criteri.Add("CHIAVEPROGRAMMA" & "=" & CaricoOrigine.ChiaveProgramma)
                    Criteri.Add("TIPORIGA" & "=" & "'OP'")
                Else
                    Criteri.Add("CHIAVE" & "=" & CaricoOrigine.Chiave)
                End If

                Righe = Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_simu_gg", "OL", "TIPORIGA", Criteri)

                If ProgrammaInteraFase = True Then
                    If Righe <= 0 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                Else
                    If Righe <> 1 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same own-transaction wrapper, passing the plant and the group flag through unchanged.
    ''' </summary>
    Public Function CambiaImpiantoCaricoProduzioneSimulato(ByVal ChiaveCarico As Integer, ByVal Impianto As String, ByVal ProgrammaInteraFase As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If CambiaImpiantoCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico, Impianto, ProgrammaInteraFase) = False Then
                Throw New Exception("er_CambiaImpiantoCaricoProduzioneSimulato")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reassigns the plant (IMPIANTO) of a load or of its group. It uses the same selection as
    ''' ProgrammaCaricoProduzioneSimulato: same phase and 'OL' for forecast rows, same programme and
    ''' 'OP' otherwise. TIPORIGA is left untouched, so only rows carrying the matching code follow
    ''' the change.
    ''' </summary>
    Public Function CambiaImpiantoCaricoProduzioneSimulato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCarico As Integer, ByVal Impianto As String, ByVal ProgrammaInteraFase As Boolean) As Boolean

        Try
            Dim CaricoOrigine As CaricoProduzione

            CaricoOrigine = RecuperaCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico)
            If CaricoOrigine.Chiave <= 0 Then
                Throw New Exception("er_CaricoOrigine")
            End If

            If CaricoOrigine.TipoRiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione Then
                Dim Criteri As New Collections.Specialized.StringCollection
                Dim Righe As Integer

                If ProgrammaInteraFase = True Then
                    Criteri.Add("CHIAVEFASE" & "=" & CaricoOrigine.ChiaveFase)
                    Criteri.Add("TIPORIGA" & "=" & "'OL'")
                Else
                    Criteri.Add("CHIAVE" & "=" & CaricoOrigine.Chiave)
                End If

                ' The plant string is the value written; the row-count checks follow the same
                ' at-least-one or exactly-one rule.
                Righe = Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_simu_gg", Impianto, "IMPIANTO", Criteri)

                If ProgrammaInteraFase = True Then
                    If Righe <= 0 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                Else
                    If Righe <> 1 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                End If
            Else
                Dim Criteri As New Collections.Specialized.StringCollection
                Dim Righe As Integer

                If ProgrammaInteraFase = True Then
                    Criteri.Add("CHIAVEPROGRAMMA" & "=" & CaricoOrigine.ChiaveProgramma)
                    Criteri.Add("TIPORIGA" & "=" & "'OP'")
                Else
                    Criteri.Add("CHIAVE" & "=" & CaricoOrigine.Chiave)
                End If


                Righe = Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_simu_gg", Impianto, "IMPIANTO", Criteri)

                If ProgrammaInteraFase = True Then
                    If Righe <= 0 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                Else
                    If Righe <> 1 Then
                        Throw New Exception("er_update_dt_ordiniproduzione_simulazpr_gg")
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same own-transaction wrapper around the split.
    ''' </summary>
    Public Function DividiImpiantoCaricoProduzioneSimulato(ByVal ChiaveCarico As Integer, ByVal TempoCarico1 As Decimal, ByVal QuantitaCarico1 As Decimal) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If DividiImpiantoCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico, TempoCarico1, QuantitaCarico1) = False Then
                Throw New Exception("er_DividiImpiantoCaricoProduzioneSimulato")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Splits one load into two on the same day. The existing row is rewritten with the first
    ''' part's time and quantity, and a new row with all other attributes copied receives the
    ''' remainder. The first part's time and quantity are kept consistent through a
    ''' quantity-per-hour rate.
    ''' </summary>
    Public Function DividiImpiantoCaricoProduzioneSimulato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCarico As Integer, ByVal TempoCarico1 As Decimal, ByVal QuantitaCarico1 As Decimal) As Boolean

        Try
            Dim CaricoOrigine As CaricoProduzione
            Dim AvgQtaTempo As Decimal = 0
            Dim ProgrammaOrigine As ProgrammaProduzione
            Dim FaseOrigine As FasediProduzione
            Dim QuantitaProgramma As Decimal = 0
            Dim TempoProgramma As Decimal = 0
            Dim CriteriUpdate As String
            Dim ComandoDB As OdbcCommand
            Dim QuantitaDaAggiornare As Decimal
            Dim TempoResiduo As Decimal
            Dim RigheRegistrate As Integer

            CaricoOrigine = RecuperaCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico)
            If CaricoOrigine.Chiave <= 0 Then
                Throw New Exception("er_CaricoOrigine")
            End If

            ' The programme supplies the rate only when it has already produced something; for
            ' example, 300 units produced in 15 hours gives 20 units per hour.
            If CaricoOrigine.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato AndAlso CaricoOrigine.ChiaveProgramma > 0 Then
                ProgrammaOrigine = RecuperaProgrammaProduzione(DBdata, DBdataTran, CaricoOrigine.ChiaveProgramma)
                If ProgrammaOrigine.Chiave <= 0 Then
                    Throw New Exception("er_ProgrammaOrigine")
                End If

                If ProgrammaOrigine.QuantitaProdotta > 0 Then
                    QuantitaProgramma = ProgrammaOrigine.QuantitaProdotta
                    TempoProgramma = ProgrammaOrigine.TotaleOre
                    AvgQtaTempo = QuantitaProgramma / TempoProgramma
                End If

            End If


            ' Without a programme rate, the phase's forecast gives it: quantity divided by machine
            ' time plus labour time minus overlap. With quantity 120, machine 5, labour 3 and
            ' overlap 2 hours, the rate is 120 / 6 = 20. If machine plus labour time is zero, the
            ' rate stays 0.
            If AvgQtaTempo = 0 Then

                FaseOrigine = RecuperaFasediProduzione(DBdata, DBdataTran, CaricoOrigine.ChiaveFase)
                If FaseOrigine.Chiave <= 0 Then
                    Throw New Exception("er_FaseOrigine")
                End If

                If FaseOrigine.TempoMacchinaPrev + FaseOrigine.TempoManodoperaPrev > 0 Then
                    AvgQtaTempo = FaseOrigine.Quantita / (FaseOrigine.TempoMacchinaPrev + FaseOrigine.TempoManodoperaPrev - FaseOrigine.TempoSovrapposizionePrev)
                End If

            End If


            ' A positive time takes precedence over the quantity argument: 2 hours at rate 20 give
            ' 40 units. Only when the time is not positive is the quantity converted, so 50 units
            ' become 2.5 hours. With a zero rate both arguments are used unchanged.
            If TempoCarico1 > 0 AndAlso AvgQtaTempo > 0 Then
                'le ore di carico/i calcolato/i in base all'avg originale
                QuantitaCarico1 = TempoCarico1 * AvgQtaTempo
            Else
                If QuantitaCarico1 > 0 AndAlso AvgQtaTempo > 0 Then
                    TempoCarico1 = QuantitaCarico1 / AvgQtaTempo
                End If
            End If


            'update carico 1
            CriteriUpdate = "UPDATE dt_ordprz_simu_gg"
            CriteriUpdate = CriteriUpdate & " SET PWDATA=CURRENT_TIMESTAMP,"
            CriteriUpdate = CriteriUpdate & " PWUTENTE=?,"
            CriteriUpdate = CriteriUpdate & " PWPROGRAMMA=?,"
            ' These are absolute values, not increments, with the same rounding and dot-decimal
            ' formatting as ModificaTempoCaricoProduzioneSimulato.
            CriteriUpdate = CriteriUpdate & " TEMPOTOTALE=" & Math.Round(TempoCarico1, 8).ToString.Replace(",", ".") & ","
            CriteriUpdate = CriteriUpdate & " QUANTITA=" & Math.Round(QuantitaCarico1, 6).ToString.Replace(",", ".")
            CriteriUpdate = CriteriUpdate & " WHERE CHIAVE=" & ChiaveCarico
            ComandoDB = New OdbcCommand(CriteriUpdate, DBdata, DBdataTran)
            ComandoDB.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
            ComandoDB.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))
            If ComandoDB.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_update_dt_ordiniproduzione_programma_gg")
            End If

            ' The second part is what remains of the original as read before the update. A load of
            ' 100 units over 5 hours split at 40 units and 2 hours inserts 60 units and 3 hours.
            QuantitaDaAggiornare = CaricoOrigine.Quantita - (QuantitaCarico1)
            TempoResiduo = CaricoOrigine.TempoTotale - TempoCarico1
            ' InserisciCaricoProduzioneSimulato's integer result must be positive for the insert
            ' to count as done.
            RigheRegistrate = InserisciCaricoProduzioneSimulato(DBdata, DBdataTran, CaricoOrigine.TipoRiga, CaricoOrigine.Data, CaricoOrigine.ChiaveOrdine, CaricoOrigine.ChiaveFase, CaricoOrigine.ChiaveProgramma, CaricoOrigine.CodiceProdotto, CaricoOrigine.UM, QuantitaDaAggiornare, TempoResiduo, CaricoOrigine.Impianto, CaricoOrigine.LineaProduzione, CaricoOrigine.Reparto)
            If RigheRegistrate <= 0 Then
                Throw New Exception("er_InserisciCaricoProduzioneSimulato")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same own-transaction wrapper; dataInizio may carry a time of day, which limits the hours
    ''' used on that first day.
    ''' </summary>
    Public Function RiproporCaricoProduzioneSimulato(ByVal ChiaveCarico As Integer, ByVal ConsideraAltriCarichi As Boolean, ByVal dataInizio As DateTime) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If RiproporCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico, ConsideraAltriCarichi, dataInizio) = False Then
                Throw New Exception("er_RiproporCaricoProduzioneSimulato")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the day-by-day loads of a programme or forecast phase from the chosen load. It
    ''' deletes that load and every load of the same programme or phase dated after it. It then
    ''' walks the plant's calendar one day at a time, inserting one load per working day sized to
    ''' that day's free hours, until the outstanding quantity is placed.
    ''' </summary>
    Public Function RiproporCaricoProduzioneSimulato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCarico As Integer, ByVal ConsideraAltriCarichi As Boolean, ByVal dataInizio As DateTime) As Boolean

        Try
            Dim OrdiniOrigine As CaricoProduzione
            Dim CarichiProgramma As ArrayList
            Dim FaseOrigine As FasediProduzione
            Dim ProgrammaOrigine As ProgrammaProduzione
            Dim ProgrammaCancellato As Boolean
            Dim AvgQtaTempo As Decimal

            OrdiniOrigine = RecuperaCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveCarico)
            If OrdiniOrigine.Chiave <= 0 Then
                Throw New Exception("er_CaricoOrigine")
            End If

            ' These defaults cover a load that is neither a programmed row with a programme nor a
            ' forecast row with a phase: there are no related loads to delete, and Nothing gives
            ' the Decimal rate the value 0.
            CarichiProgramma = New ArrayList
            FaseOrigine = Nothing
            ProgrammaOrigine = Nothing
            ProgrammaCancellato = False
            AvgQtaTempo = Nothing

            If OrdiniOrigine.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato AndAlso OrdiniOrigine.ChiaveProgramma > 0 Then
                CarichiProgramma = RecuperaListaCarichiProduzioneSimulatoDaProgramma(DBdata, DBdataTran, OrdiniOrigine.ChiaveProgramma)

                ProgrammaOrigine = RecuperaProgrammaProduzione(DBdata, DBdataTran, OrdiniOrigine.ChiaveProgramma)
                If ProgrammaOrigine.Chiave <= 0 Then
                    Throw New Exception("er_ProgrammaOrigine")
                End If

                Dim QuantitaProgramma As Decimal
                ' A programme with produced quantity sets ProgrammaCancellato, which later stops
                ' other plant loads from being subtracted from daily capacity. It also supplies
                ' the rate as produced quantity over total hours.
                If ProgrammaOrigine.QuantitaProdotta > 0 Then
                    QuantitaProgramma = ProgrammaOrigine.QuantitaProdotta
                    If QuantitaProgramma > 0 Then
                        ProgrammaCancellato = True
                    End If
                    Dim TempoProgramma As Decimal
                    TempoProgramma = ProgrammaOrigine.TotaleOre
                    AvgQtaTempo = QuantitaProgramma / TempoProgramma
                End If
            ElseIf OrdiniOrigine.TipoRiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione AndAlso OrdiniOrigine.ChiaveFase > 0 Then
                ' Forecast rows collect the phase's loads for deletion; their rate comes from the
                ' phase below.
                CarichiProgramma = RecuperaListaCarichiProduzionePrevSimulatoDaFase(DBdata, DBdataTran, OrdiniOrigine.ChiaveFase)
            End If



            ' The phase is read whenever there is no programme or no rate from it. It then
            ' supplies the rate and, when no programme exists, the quantity to schedule.
            If ProgrammaOrigine.Chiave <= 0 OrElse AvgQtaTempo = 0 Then
                FaseOrigine = RecuperaFasediProduzione(DBdata, DBdataTran, OrdiniOrigine.ChiaveFase)
                If FaseOrigine.Chiave <= 0 Then
                    Throw New Exception("er_FaseOrigine")
                End If
            End If

            ' Same formula as in DividiImpiantoCaricoProduzioneSimulato. AndAlso skips the phase
            ' fields when a rate is already known, and the rate stays 0 if the phase has no
            ' machine or labour time.
            If AvgQtaTempo = 0 AndAlso FaseOrigine.TempoMacchinaPrev + FaseOrigine.TempoManodoperaPrev > 0 Then
                'calcolo la media qta/ga, cioè quanto riesce a fare in un'ora una risorsa
                AvgQtaTempo = FaseOrigine.Quantita / (FaseOrigine.TempoMacchinaPrev + FaseOrigine.TempoManodoperaPrev - FaseOrigine.TempoSovrapposizionePrev)
            End If


            'SE LA DATA DI PARTENZA SELEZIONATA E' SUCCESSIVA NON SI CONSIDERA
            Dim dataInizioCarico As DateTime
            ' Scheduling starts at the earlier of the load's day and dataInizio's day, compared as
            ' yyyyMMdd integers so the time of day is ignored. When dataInizio is later, the loop
            ' below skips days until it reaches it.
            dataInizioCarico = Date.ParseExact(OrdiniOrigine.Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo)

            If Integer.Parse(dataInizio.ToString("yyyyMMdd")) < Integer.Parse(dataInizioCarico.ToString("yyyyMMdd")) Then
                dataInizioCarico = dataInizio
            End If


            Dim QuantitaMancanteDaProgrammare As Decimal = 0

            ' The chosen load and the later ones are deleted before anything is inserted, all in
            ' the caller's transaction, so a caller that rolls back on False restores them.
            If EliminaCaricoProduzioneSimulato(DBdata, DBdataTran, OrdiniOrigine.Chiave) = False Then
                Throw New Exception("er_EliminaCaricoProduzioneSimulato")
            End If

            For Each xCarico As CaricoProduzione In CarichiProgramma
                ' Only loads on a later day than the chosen one are removed; earlier days, and
                ' other loads on the same day, are kept.
                If xCarico.Data > OrdiniOrigine.Data Then
                    If EliminaCaricoProduzioneSimulato(DBdata, DBdataTran, xCarico.Chiave) = False Then
                        Throw New Exception("er_EliminaCaricoProduzioneSimulato")
                    End If
                End If
            Next

            ' With a programme, what remains is planned minus produced, so 500 planned and 200
            ' produced leaves 300. Without one, the phase's whole quantity is rescheduled. Nothing
            ' is inserted when the result is zero or negative.
            If ProgrammaOrigine.Chiave > 0 Then
                QuantitaMancanteDaProgrammare = ProgrammaOrigine.Quantita - ProgrammaOrigine.QuantitaProdotta
            Else
                QuantitaMancanteDaProgrammare = FaseOrigine.Quantita
            End If


            If QuantitaMancanteDaProgrammare > 0 Then
                Dim Calendario As New FunzioniCalendario(Login)
                Dim GiorniLavorativi As Integer = 0
                Dim CapacitaProduttivaDelGiorno As Decimal
                Dim OKinserimentoPrecedente As Boolean = False

                ' Each pass handles one calendar day and then advances by one; the loop ends only
                ' when the outstanding quantity reaches zero or below.
                Do
                    ' Days before dataInizio are passed over without a calendar lookup.
                    If Integer.Parse(dataInizio.ToString("yyyyMMdd")) <= Integer.Parse(dataInizioCarico.ToString("yyyyMMdd")) Then
                        'CALCOLO CAPACITA PROFUTTIVA SULLA DATA
                        Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione
                        Dim HHCalcolo As TimeSpan
                        Dim QuantitaDaCaricare As Decimal

                        'IN QUESTO MODO POSSO AVERE PIU GIORNI LAVORATIVO TEORICI PER IL CALCOLO DEL GIORNO IN CUI RIPROGRAMMARE IL TUTTO
                        GiornoCalendario = Calendario.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, dataInizioCarico.ToString("yyyyMMdd"), OrdiniOrigine.Impianto)
                        ' Every day inspected must exist in the plant's calendar; a missing day
                        ' aborts with an error naming the day and the plant.
                        If GiornoCalendario.Chiave <= 0 Then
                            Throw New Exception("er_GG_" & dataInizioCarico.ToString("yyyyMMdd") & "_" & OrdiniOrigine.Impianto)
                        End If

                        ' Non-working days and days with no hours get no load but still advance
                        ' the loop.
                        If GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Lavorativo AndAlso GiornoCalendario.OreLavorative > 0 Then
                            'SE RIPROGRAMMO PER LO STESSO GIORNO DELLA DATA DI PARTENZA CONSIDERO LE ORE ANCHE DELLA PARTE PASSATA
                            HHCalcolo = GiornoCalendario.OraInizio
                            ' On dataInizio's own day, hours already past are removed: the count
                            ' starts at dataInizio's time when that is later than the shift start.
                            ' With a start at 08:00, 8 working hours and dataInizio at 10:30,
                            ' capacity becomes 8 - 2.5 = 5.5 hours.
                            If GiornoCalendario.Data = dataInizio.ToString("yyyyMMdd") AndAlso (dataInizio.Hour > HHCalcolo.Hours OrElse (dataInizio.Hour = HHCalcolo.Hours AndAlso dataInizio.Minute > HHCalcolo.Minutes)) Then
                                HHCalcolo = New TimeSpan(dataInizio.Hour, dataInizio.Minute, dataInizio.Second)
                            End If

                            'prima del qta aggiorno ore
                            CapacitaProduttivaDelGiorno = GiornoCalendario.OreLavorative
                            ' HHCalcolo is never earlier than OraInizio here, so the subtraction
                            ' is zero unless the start was moved forward above.
                            If HHCalcolo >= GiornoCalendario.OraInizio Then
                                CapacitaProduttivaDelGiorno -= HHCalcolo.Subtract(GiornoCalendario.OraInizio).TotalHours
                            End If



                            'sommare le ore gia assegnate se ricate nel intervallo di tempo
                            Dim listacarichi As New ArrayList
                            ' Other loads on the plant are subtracted only when
                            ' ConsideraAltriCarichi is set, the programme has no produced
                            ' quantity, and nothing has been inserted yet. From the first
                            ' insertion on, later days offer their full hours. Only programmed and
                            ' forecast rows count, and the chosen load itself is skipped.
                            If ConsideraAltriCarichi = True AndAlso ProgrammaCancellato = False AndAlso OKinserimentoPrecedente = False Then
                                listacarichi = RecuperaCaricoProduzioneSimulatoImpianto(DBdata, DBdataTran, OrdiniOrigine.Impianto, dataInizioCarico.ToString("yyyyMMdd"))

                                For Each carico As CaricoProduzione In listacarichi
                                    If carico.Chiave = OrdiniOrigine.Chiave Then

                                    ElseIf carico.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato OrElse carico.TipoRiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione Then
                                        CapacitaProduttivaDelGiorno -= carico.TempoTotale
                                    End If
                                Next

                            End If


                            ' Less than 0.15 hours of free capacity, which is nine minutes, leaves
                            ' the day empty.
                            If CapacitaProduttivaDelGiorno > 0.15 Then
                                ' Quantity is capacity times rate, rounded to a whole number
                                ' (Decimal rounding is half-to-even), then capped at what is left.
                                ' With 5.5 hours at 20 per hour and 150 outstanding, the day gets
                                ' 110 and 40 remain. The next full 8-hour day would allow 160 but
                                ' takes only 40, which is 2 hours.
                                QuantitaDaCaricare = CapacitaProduttivaDelGiorno * AvgQtaTempo

                                QuantitaDaCaricare = Math.Round(QuantitaDaCaricare, 0)

                                If QuantitaDaCaricare > QuantitaMancanteDaProgrammare Then
                                    QuantitaDaCaricare = QuantitaMancanteDaProgrammare
                                End If

                                QuantitaMancanteDaProgrammare -= QuantitaDaCaricare

                                Dim TempoDaCaricare As Decimal
                                ' Time is recomputed from the rounded quantity and capped at the
                                ' day's capacity, so rounding up never books more hours than the
                                ' day has.
                                TempoDaCaricare = QuantitaDaCaricare / AvgQtaTempo

                                'se le qta trovano capacita profduttiva per il tempo mancante mi fermo
                                If TempoDaCaricare > CapacitaProduttivaDelGiorno Then
                                    TempoDaCaricare = CapacitaProduttivaDelGiorno
                                End If

                                ' The new load keeps every attribute of the deleted one except its
                                ' day, quantity and time.
                                Dim nuovoCarico As Integer = InserisciCaricoProduzioneSimulato(DBdata, DBdataTran, OrdiniOrigine.TipoRiga, dataInizioCarico.ToString("yyyyMMdd"), OrdiniOrigine.ChiaveOrdine, OrdiniOrigine.ChiaveFase, OrdiniOrigine.ChiaveProgramma, OrdiniOrigine.CodiceProdotto, OrdiniOrigine.UM, QuantitaDaCaricare, TempoDaCaricare, OrdiniOrigine.Impianto, OrdiniOrigine.LineaProduzione, OrdiniOrigine.Reparto)
                                If nuovoCarico <= 0 Then
                                    Throw New Exception("er_InserisciCaricoProduzioneSimulato")
                                End If

                                ' Once this is set, other plant loads are no longer subtracted on
                                ' later days.
                                OKinserimentoPrecedente = True
                            End If
                        End If
                    End If

                    dataInizioCarico = dataInizioCarico.AddDays(1)

                    GiorniLavorativi += 1
                Loop While QuantitaMancanteDaProgrammare > 0

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same own-transaction wrapper, keyed by programme rather than by load.
    ''' </summary>
    Public Function AggiornaAvanzProdCarichiProdSimulati(ByVal ChiaveProgramma As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If AggiornaAvanzProdCarichiProdSimulati(DBdata, DBdataTran, ChiaveProgramma) = False Then
                Throw New Exception("er_AggiornaAvanzProdCarichiProdSimulati")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Looks up the programme by key and hands the object to the overload taking a
    ''' ProgrammaProduzione, within the same transaction. A missing programme or a False result from
    ''' that overload gives False.
    ''' </summary>
    Public Function AggiornaAvanzProdCarichiProdSimulati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As Boolean

        Try
            Dim programmaOrigine As ProgrammaProduzione

            programmaOrigine = RecuperaProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma)
            If programmaOrigine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaProgrammaProduzione")
            End If

            If AggiornaAvanzProdCarichiProdSimulati(DBdata, DBdataTran, programmaOrigine) = False Then
                Throw New Exception("er_AggiornaAvanzProdCarichiProdSimulati")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

#End Region

End Class
