' Works out production and procurement dates by walking the working-day calendar table
' dt_calendar_prz one day at a time, subtracting each day's ORELAVORATIVE from the hours still
' needed until they run out. It also sets the MRP "analysed" flag for a product and reads or
' inserts press/mold/compound combination records. Several operations come in pairs: one overload
' opens its own connection (and a transaction where it writes) and delegates to an overload that
' takes DBdata/DBdataTran, so several calls can share one transaction. Errors are logged with
' Utility.LogRecord and reported through the return value (False, Nothing or -1) rather than
' thrown. Dates are handled as Integer values that are compared and concatenated straight into
' SQL.
Imports System.Math
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Loads the product, then its production cycle, and picks the phase whose FaseProduzione
    ''' equals CodiceFaseSel. It then hands that phase to the overload below, which does the
    ''' calendar walk and fills DataInizioFase/DataFineFase by reference. If no phase matches, the
    ''' newly constructed FaseCiclo is passed on unchanged.
    ''' </summary>
    Public Function CalcolaDataInizioFineFaseProdDaDataInizio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal QuantitaApprovvigionamento As Decimal, ByVal CodiceFaseSel As String, ByRef DataInizioFase As Integer, ByRef DataFineFase As Integer) As Boolean
        Try
            Dim FaseCiclo As FunzioniCicliProduzione.FaseCicloProduzione
            FaseCiclo = New FunzioniCicliProduzione.FaseCicloProduzione
            Dim FPro As New FunzioniProdotti(Login)
            Dim FCic As New FunzioniCicliProduzione(Login)
            Dim PRD As FunzioniProdotti.Prodotto
            PRD = FPro.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto.Trim, False, False)

            ' An empty product code means the product was not found. The exception is caught
            ' below, so the caller just gets False.
            If (Not PRD.Codice.Trim = "") Then
                Dim ListaFasiCiclo As ArrayList
                ListaFasiCiclo = FCic.RecuperaCicloProdotto(DBdata, DBdataTran, PRD.Codice.Trim, "")
                ' The family cycle is used only when the product itself has no phases and belongs
                ' to a family.
                If ListaFasiCiclo.Count = 0 AndAlso Not PRD.Famiglia.Trim = "" Then ListaFasiCiclo = FCic.RecuperaCicloFamiglia(DBdata, DBdataTran, PRD.Famiglia.Trim, "")
                If ListaFasiCiclo IsNot Nothing AndAlso ListaFasiCiclo.Count > 0 Then
                    For Each Fase As FunzioniCicliProduzione.FaseCicloProduzione In ListaFasiCiclo
                        ' The loop has no Exit For, so if several phases share the code, the last
                        ' one in the list is the one used.
                        If Fase.FaseProduzione = CodiceFaseSel Then FaseCiclo = Fase
                    Next
                End If
                If Not CalcolaDataInizioFineFaseProdDaDataInizio(DBdata, DBdataTran, PRD.Codice.Trim, QuantitaApprovvigionamento, FaseCiclo, DataInizioFase, DataFineFase) Then Throw New Exception("er_CalcolaDataInizioFineFaseProdDaDataInizio")
                Return True
            Else
                Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Forward calculation: the required hours are consumed day by day from DataInizioFase onwards.
    ''' The first day on which the remaining hours reach zero or less becomes DataFineFase. If the
    ''' calendar runs out first, DataFineFase keeps whatever value it had and the function still
    ''' returns True.
    ''' </summary>
    Public Function CalcolaDataInizioFineFaseProdDaDataInizio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal QuantitaApprovvigionamento As Decimal, ByVal FaseCiclo As FunzioniCicliProduzione.FaseCicloProduzione, ByRef DataInizioFase As Integer, ByRef DataFineFase As Integer) As Boolean
        ' il calcolo parte dalla data inizio fino ad arrivare alla data di fine che è la parte finale del calcolo
        Dim Qs As String
        Try
            Dim DTB As DataTable
            Dim CMD As OdbcCommand = Nothing
            Dim OreLav As Decimal = 0
            ' Required hours are setup + (machine + labour − overlap) / QuantitaBase × quantity.
            ' For example, setup 2, machine 10, labour 6, overlap 4, base 100 and quantity 50 give
            ' 2 + 5 + 3 − 2 = 8 hours. A phase with Chiave ≤ 0 needs 0 hours, so the first
            ' eligible calendar day becomes the end date. A QuantitaBase of zero raises a division
            ' error, which is logged and makes the function return False.
            If FaseCiclo.Chiave > 0 Then
                OreLav = FaseCiclo.TempoAttrezzaggio
                OreLav += FaseCiclo.TempoMacchina / FaseCiclo.QuantitaBase * QuantitaApprovvigionamento
                OreLav += FaseCiclo.TempoManodopera / FaseCiclo.QuantitaBase * QuantitaApprovvigionamento
                OreLav -= FaseCiclo.TempoSovrapposizione / FaseCiclo.QuantitaBase * QuantitaApprovvigionamento
            End If
            ' OreRes is used up by the work-centre loop, and OreLav by the generic-calendar loop.
            ' The generic loop only runs when the work-centre query returned no rows, so both
            ' loops start from the same full amount.
            Dim OreRes As Decimal = OreLav
            Dim HaImpiantoMacchinaCorrente As Boolean = False
            ' Prima controllo gli impianti specifici
            If Not FaseCiclo.CentroDiLavoro.Trim = "" Then
                ' imposto query solo se c'è il centro di lavoro
                Qs = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO=? AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND DATA>=" & DataInizioFase
                Qs &= " ORDER BY DATA"
                If DBdataTran Is Nothing Then CMD = New OdbcCommand(Qs, DBdata) Else CMD = New OdbcCommand(Qs, DBdata, DBdataTran)
                CMD.Parameters.AddWithValue("@IMPIANTO", FaseCiclo.CentroDiLavoro)
                Dim DAP As New OdbcDataAdapter(CMD)
                DTB = New DataTable
                DAP.Fill(DTB)
                For Each dRiga As DataRow In DTB.Rows
                    ' The flag is set as soon as the work centre has any eligible day, even if its
                    ' days never cover all the hours. The generic calendar is therefore a fallback
                    ' only for work centres with no calendar rows at all from that date on.
                    HaImpiantoMacchinaCorrente = True
                    ' calcolo ore lavorative in base alle feste
                    OreRes -= dRiga("ORELAVORATIVE")
                    'se è maggiore di 0 non ha finito la sua attività
                    If OreRes <= 0 Then
                        DataFineFase = dRiga("DATA")
                        Exit For
                    End If
                Next
            End If
            ' Rows with IMPIANTO='' hold the generic company calendar, used when the phase has no
            ' work centre or the work centre has no rows.
            If Not HaImpiantoMacchinaCorrente Then
                ' Se non ha trovato un impianto specifico uso quelli non impostati
                Qs = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO='' AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND DATA>=" & DataInizioFase
                Qs &= " ORDER BY DATA"
                If DBdataTran Is Nothing Then
                    CMD = New OdbcCommand(Qs, DBdata)
                Else
                    CMD = New OdbcCommand(Qs, DBdata, DBdataTran)
                End If
                Dim DAP As New OdbcDataAdapter(CMD)
                DTB = New DataTable
                DAP.Fill(DTB)
                For Each dRiga As DataRow In DTB.Rows
                    ' calcolo ore lavorative in base alle feste
                    OreLav -= dRiga("ORELAVORATIVE")
                    'se è maggiore di 0 non ha finito la sua attività
                    If OreLav <= 0 Then
                        DataFineFase = dRiga("DATA")
                        Exit For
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
    ''' Same as the overload below, run without a transaction.
    ''' </summary>
    Public Function CalcolaDateApprovvigionamento(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, Approvvigionamento As FunzioniProdotti.ApprovigionamentoProdotto, ByVal QuantitaApprovvigionamento As Decimal, ByRef DataInizio As Integer, ByRef DataFine As Integer, ByVal CalcolaInizio As Boolean) As Boolean
        Try
            Return CalcolaDateApprovvigionamento(DBdata, Nothing, CodiceProdotto, Approvvigionamento, QuantitaApprovvigionamento, DataInizio, DataFine, CalcolaInizio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With CalcolaInizio True, the start date is found by walking backwards from DataFine (DATA
    ''' &lt;= DataFine, descending order) and is written to DataInizio. Otherwise the end date is
    ''' found by walking forwards from DataInizio and is written to DataFine. The known date must
    ''' pass Utility.IsDate, otherwise False is returned. A procurement record with Chiave ≤ 0 is an
    ''' error. When both dates are zero, nothing is changed and True is returned.
    ''' </summary>
    Public Function CalcolaDateApprovvigionamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, Approvvigionamento As FunzioniProdotti.ApprovigionamentoProdotto, ByVal QuantitaApprovvigionamento As Decimal, ByRef DataInizio As Integer, ByRef DataFine As Integer, ByVal CalcolaInizio As Boolean) As Boolean
        Dim Qs As String
        Try
            If (CalcolaInizio AndAlso Not Utility.IsDate(DataFine)) OrElse (Not CalcolaInizio AndAlso Not Utility.IsDate(DataInizio)) Then
                Return False
            Else
                Qs = ""
                Dim CMD As OdbcCommand = Nothing
                'controllo se c'è prima l'approvigionamento
                If Approvvigionamento.Chiave <= 0 Then
                    Throw New Exception("er_Approvvigionamento")
                End If
                If DataInizio = 0 AndAlso DataFine = 0 Then
                    Return True
                End If
                Dim DataCorrente As Integer = 0
                ' One sort direction serves every query below, so the same walk runs forwards or
                ' backwards depending on CalcolaInizio.
                Dim sOrdinamento As String = " ORDER BY DATA " & If(CalcolaInizio = True, "DESC", "ASC")
                Dim OreRes As Decimal = 0
                ' Cycle times are used only when the company parameter is present and parses as
                ' True, and the procurement type is internal production. A value that
                ' Boolean.Parse cannot read throws, and the function returns False. Every other
                ' case uses the standard-lot and fixed-days data in the Else branch.
                If Login.ParametriAziendali.ContainsKey("UTILIZZATEMPICICLOXCALCOLOMRP") AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZATEMPICICLOXCALCOLOMRP")) AndAlso Approvvigionamento.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna Then
                    Dim FCic As New FunzioniCicliProduzione(Login)
                    ' Unlike the single-phase method above, there is no fallback to the family
                    ' cycle here. A product with no phases leaves DataCorrente at 0, the loop does
                    ' nothing, and the output dates are left as they were.
                    Dim ListaFasiCiclo = FCic.RecuperaCicloProdotto(DBdata, DBdataTran, CodiceProdotto, "DESC")
                    ' Every phase is measured from the same anchor date, because WHdata reads the
                    ' input date, which this loop never overwrites. The value written after the
                    ' loop therefore comes from the last phase in the list. DataCorrente is not
                    ' reset between phases, so a phase whose hours are never used up reports the
                    ' previous phase's date.
                    For Each FaseCiclo As FunzioniCicliProduzione.FaseCicloProduzione In ListaFasiCiclo
                        Dim WHdata As String = "DATA "
                        If CalcolaInizio = True Then WHdata &= "<= " & DataFine Else WHdata &= ">= " & DataInizio
                        ' OreRes is reassigned for each phase, not added up across phases, using
                        ' the same setup + (machine + labour − overlap) / base × quantity formula
                        ' as the method above.
                        OreRes = FaseCiclo.TempoAttrezzaggio
                        OreRes += FaseCiclo.TempoMacchina / FaseCiclo.QuantitaBase * QuantitaApprovvigionamento
                        OreRes += FaseCiclo.TempoManodopera / FaseCiclo.QuantitaBase * QuantitaApprovvigionamento
                        OreRes -= FaseCiclo.TempoSovrapposizione / FaseCiclo.QuantitaBase * QuantitaApprovvigionamento
                        Dim HaImpiantoMacchinaCorrente As Boolean = False
                        ' Prima controllo gli impianti specifici
                        If Not FaseCiclo.CentroDiLavoro.Trim = "" Then
                            ' imposto query solo se c'è il centro di lavoro
                            Qs = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO=? AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND " & WHdata & sOrdinamento
                            If DBdataTran Is Nothing Then CMD = New OdbcCommand(Qs, DBdata) Else CMD = New OdbcCommand(Qs, DBdata, DBdataTran)
                            CMD.Parameters.AddWithValue("@IMPIANTO", FaseCiclo.CentroDiLavoro)
                            Dim DAP As New OdbcDataAdapter(CMD)
                            Dim DTB As New DataTable
                            DAP.Fill(DTB)
                            For Each dRiga As DataRow In DTB.Rows
                                ' As above, any row from the work centre's own calendar stops the
                                ' fallback to the generic calendar, even if its days do not cover
                                ' the hours.
                                HaImpiantoMacchinaCorrente = True
                                ' calcolo ore lavorative in base alle feste
                                OreRes -= dRiga("ORELAVORATIVE")
                                'se è maggiore di 0 non ha finito la sua attività
                                If OreRes <= 0 Then
                                    DataCorrente = dRiga("DATA")
                                    Exit For
                                End If
                            Next
                        End If
                        ' Fallback to the generic calendar (IMPIANTO='') for phases with no work
                        ' centre or no rows for it.
                        If Not HaImpiantoMacchinaCorrente Then
                            ' Se non ha trovato un impianto specifico uso quelli non impostati
                            Qs = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO='' AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND " & WHdata & sOrdinamento
                            If DBdataTran Is Nothing Then CMD = New OdbcCommand(Qs, DBdata) Else CMD = New OdbcCommand(Qs, DBdata, DBdataTran)
                            Dim DAP As New OdbcDataAdapter(CMD)
                            Dim DTB As New DataTable
                            DAP.Fill(DTB)
                            For Each dRiga As DataRow In DTB.Rows
                                ' calcolo ore lavorative in base alle feste
                                OreRes -= dRiga("ORELAVORATIVE")
                                'se è maggiore di 0 non ha finito la sua attività
                                If OreRes <= 0 Then
                                    DataCorrente = dRiga("DATA")
                                    Exit For
                                End If
                            Next
                        End If
                        ' The result is written on every pass, so each phase overwrites the
                        ' previous one.
                        If CalcolaInizio = True Then
                            DataInizio = DataCorrente
                        Else
                            DataFine = DataCorrente
                        End If
                    Next
                Else
                    ' DataCorrente starts at the anchor date. Without a standard lot time, the
                    ' anchor itself is the base to which the fixed days are added.
                    Dim WHdata As String = "DATA "
                    If CalcolaInizio = True Then
                        WHdata &= "<= " & DataFine
                        DataCorrente = DataFine
                    Else
                        WHdata &= ">= " & DataInizio
                        DataCorrente = DataInizio
                    End If
                    'calcolo il tempo necessario col lotto standard
                    If Approvvigionamento.TempoProdLottoStandard > 0 AndAlso Approvvigionamento.LottoStandard > 0 Then
                        ' Hours scale linearly with quantity: 16 hours per lot of 200 and a
                        ' quantity of 50 give 4 hours, consumed on the generic calendar only.
                        OreRes = Approvvigionamento.TempoProdLottoStandard / Approvvigionamento.LottoStandard * QuantitaApprovvigionamento
                        Qs = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO='' AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND " & WHdata & sOrdinamento
                        If DBdataTran Is Nothing Then CMD = New OdbcCommand(Qs, DBdata) Else CMD = New OdbcCommand(Qs, DBdata, DBdataTran)
                        Dim DAP As New OdbcDataAdapter(CMD)
                        Dim DTB As New DataTable
                        DAP.Fill(DTB)
                        For Each dRiga As DataRow In DTB.Rows
                            ' calcolo ore lavorative in base alle feste
                            OreRes -= dRiga("ORELAVORATIVE")
                            'se è maggiore di 0 non ha finito la sua attività
                            If OreRes <= 0 Then
                                DataCorrente = dRiga("DATA")
                                Exit For
                            End If
                        Next
                    End If

                    'se c'è il tempo standard allora lo sommo
                    If Approvvigionamento.GiorniFissiProduzione > 0 Then
                        'Aggiungo al calcolo il tempo standard
                        Qs = "SELECT PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND DATA=" & DataCorrente
                        If DBdataTran Is Nothing Then CMD = New OdbcCommand(Qs, DBdata) Else CMD = New OdbcCommand(Qs, DBdata, DBdataTran)
                        ' The fixed days are applied by shifting the PROGRESSIVO of DataCorrente
                        ' in the generic calendar and mapping the new number back to a date. For
                        ' example, progressive 120 with 5 fixed days gives 115 when going
                        ' backwards and 125 when going forwards. If no row is found, ExecuteScalar
                        ' returns Nothing, which becomes 0 here and in the date lookup below.
                        Dim PrgGiorno As Integer = CMD.ExecuteScalar
                        If CalcolaInizio = True Then
                            PrgGiorno -= Approvvigionamento.GiorniFissiProduzione
                        Else
                            PrgGiorno += Approvvigionamento.GiorniFissiProduzione
                        End If
                        Qs = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO='' AND PROGRESSIVO=" & PrgGiorno
                        If DBdataTran Is Nothing Then CMD = New OdbcCommand(Qs, DBdata) Else CMD = New OdbcCommand(Qs, DBdata, DBdataTran)
                        DataCorrente = CMD.ExecuteScalar
                    End If
                    ' Only the computed side is written. The anchor date passed in is left
                    ' unchanged.
                    If CalcolaInizio = True Then
                        DataInizio = DataCorrente
                    Else
                        DataFine = DataCorrente
                    End If
                End If
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the flag update in its own connection and transaction. On failure it rolls back and
    ''' returns False. The Finally block closes the connection whichever path is taken.
    ''' </summary>
    Public Function SettaFlagAnalizzatoMRP(ByVal CodiceProdotto As String, NuovoStato As Boolean) As Boolean
        Dim DBMRP As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBMRP.ConnectionString = Login.DBAziendaString : DBMRP.Open() : Tran = DBMRP.BeginTransaction
            If Not SettaFlagAnalizzatoMRP(DBMRP, Tran, CodiceProdotto, NuovoStato) Then Throw New Exception("er_SettaFlagAnalizzatoMRP")
            Tran.Commit() : DBMRP.Close() : Return True
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente) : Return False
        Finally
            If DBMRP.State <> ConnectionState.Closed Then DBMRP.Close()
        End Try
    End Function

    Public Function SettaFlagAnalizzatoMRP(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, NuovoStato As Boolean) As Boolean
        Try
            ' The product code is put into the WHERE condition as a literal, with single quotes
            ' doubled.
            Dim WHP As New System.Collections.Specialized.StringCollection : WHP.Add("CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'")
            ' Sets the ANALIZZATO column of dt_mrp_fabapp to NuovoStato for the rows of this
            ' product. A negative result from Utility.SetFlag counts as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_mrp_fabapp", NuovoStato, "ANALIZZATO", WHP) < 0 Then Throw New Exception("er_SettaFlagAnalizzatoMRP_CodPrd_" & CodiceProdotto)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the enumerator's current row into a new structure, so the caller must already have
    ''' called MoveNext successfully. An ATTIVASEGNALAZIONE value other than 0 or 1 leaves
    ''' AttivaSegnalazione at its default. A missing column or a failed conversion returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCombinazionePresseStampiMescole(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)) As CombinazionePresseStampiMescole
        Try
            Dim CombinazionePresseStampiMescolex As New CombinazionePresseStampiMescole
            CombinazionePresseStampiMescolex.Chiave = RigheDati.Current("CHIAVE")
            CombinazionePresseStampiMescolex.Pressa = RigheDati.Current("PRESSA")
            CombinazionePresseStampiMescolex.Stampo = RigheDati.Current("STAMPO")
            CombinazionePresseStampiMescolex.Mescola = RigheDati.Current("MESCOLA")
            CombinazionePresseStampiMescolex.Prodotto = RigheDati.Current("PRODOTTO")
            CombinazionePresseStampiMescolex.Fornitore = RigheDati.Current("FORNITORE")
            Select Case RigheDati.Current("ATTIVASEGNALAZIONE")
                Case 0
                    CombinazionePresseStampiMescolex.AttivaSegnalazione = False
                Case 1
                    CombinazionePresseStampiMescolex.AttivaSegnalazione = True
            End Select
            CombinazionePresseStampiMescolex.NumeroEsitiNegativi = RigheDati.Current("NUMEROESITINEGATIVI")
            Return CombinazionePresseStampiMescolex
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for a single read and closes it in Finally. It returns Nothing if
    ''' any step fails.
    ''' </summary>
    Public Function RecuperaCombinazionePresseStampiMescole(ByVal Chiave As String) As CombinazionePresseStampiMescole
        Dim DBLocal As New OdbcConnection
        Try
            DBLocal.ConnectionString = Login.DBAziendaString : DBLocal.Open()
            Dim CombinazionePresseStampiMescolex As CombinazionePresseStampiMescole = RecuperaCombinazionePresseStampiMescole(DBLocal, Chiave)
            DBLocal.Close() : Return CombinazionePresseStampiMescolex
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        Finally
            If DBLocal.State <> ConnectionState.Closed Then DBLocal.Close()
        End Try
    End Function
    Public Function RecuperaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As CombinazionePresseStampiMescole
        Try
            Return RecuperaCombinazionePresseStampiMescole(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the record by company and key. If there are no rows, a new empty instance is
    ''' returned rather than Nothing. If there are several, the last row read is returned. Nothing
    ''' is returned only when an exception occurs.
    ''' </summary>
    Public Function RecuperaCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As CombinazionePresseStampiMescole
        Try
            Dim CombinazionePresseStampiMescolex As New CombinazionePresseStampiMescole
            Dim Qs As String = "SELECT * FROM dt_stamppresmesc WHERE DITTA=? AND CHIAVE=?"
            Dim CMD As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then CMD = New OdbcCommand(Qs, DBdata, DBdataTran) Else CMD = New OdbcCommand(Qs, DBdata)
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CMD.Parameters.AddWithValue("@CHIAVE", Chiave & "")
            Dim DAP As New OdbcDataAdapter(CMD)
            Dim DTB As New DataTable
            DAP.Fill(DTB)
            ' The enumerator is passed to the mapping helper, which reads its Current row on each
            ' MoveNext.
            Dim RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = DTB.Rows.GetEnumerator
            Do While RigheDati.MoveNext
                CombinazionePresseStampiMescolex = RiempiStrutturaCombinazionePresseStampiMescole(RigheDati)
            Loop
            Return CombinazionePresseStampiMescolex
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts inside its own transaction and commits only when a positive key comes back.
    ''' Otherwise it rolls back and returns -1.
    ''' </summary>
    Public Function InserisciCombinazionePresseStampiMescole(ByVal Pressa As String, ByVal Stampo As String, ByVal Mescola As String, ByVal Prodotto As String, ByVal Fornitore As String, ByVal AttivaSegnalazione As Boolean, ByVal NumeroEsitiNegativi As Integer) As Integer
        Dim DBLocal As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing
        Try
            DBLocal.ConnectionString = Login.DBAziendaString : DBLocal.Open() : Tran = DBLocal.BeginTransaction()
            Dim NuovaCHIAVE As Integer = InserisciCombinazionePresseStampiMescole(DBLocal, Tran, Pressa, Stampo, Mescola, Prodotto, Fornitore, AttivaSegnalazione, NumeroEsitiNegativi)
            If NuovaCHIAVE <= 0 Then Throw New Exception("er_InserisciCombinazionePresseStampiMescole")
            Tran.Commit() : DBLocal.Close() : Return NuovaCHIAVE
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, Login.Utente) : Return -1
        Finally
            If DBLocal.State <> ConnectionState.Closed Then DBLocal.Close()
        End Try
    End Function
    Public Function InserisciCombinazionePresseStampiMescole(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Pressa As String, ByVal Stampo As String, ByVal Mescola As String, ByVal Prodotto As String, ByVal Fornitore As String, ByVal AttivaSegnalazione As Boolean, ByVal NumeroEsitiNegativi As Integer) As Integer
        Try
            ' The new key is MAX(CHIAVE) + 1 over the whole table, not per company, read through
            ' the caller's transaction. On an empty table MAX is NULL, the concatenation turns it
            ' into an empty string, and the key stays 1.
            Dim NuovaCHIAVE As Integer = 1
            Dim Stm As String = "SELECT MAX(CHIAVE) FROM dt_stamppresmesc"
            Dim CMD As New OdbcCommand(Stm, DBdata, DBdataTran)
            Dim CHIAVEmax As String = CMD.ExecuteScalar & ""
            If Not CHIAVEmax = "" Then NuovaCHIAVE = Int32.Parse(CHIAVEmax) + 1
            Dim ATTSEGNALAZIONE As Integer = 0
            If AttivaSegnalazione Then
                ATTSEGNALAZIONE = 1
            End If

            ' The lock columns INUSE/USERINUSE/PRGINUSE start as 0 and empty strings, PWDATA takes
            ' the server timestamp, and STATO is empty. Text values are inlined after
            ' Utility.ValidateString with ToSql, while the flag and counter are written as plain
            ' numbers.
            Stm = "INSERT INTO dt_stamppresmesc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," & _
                  "CHIAVE,PRESSA,STAMPO,MESCOLA,PRODOTTO,FORNITORE,ATTIVASEGNALAZIONE,NUMEROESITINEGATIVI)" &
                  " VALUES(0,'','',"
            ' The two ? markers are PWUTENTE and PWPROGRAMMA. ODBC binds them by position, so the
            ' order of the AddWithValue calls below must match them.
            Stm &= "CURRENT_TIMESTAMP,?,?,"
            Stm &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.ToSql) & "',''," & NuovaCHIAVE & ","
            Stm &= "'" & Utility.ValidateString(Pressa, TelnoVan.TelnoVan.MatchType.ToSql) & "',"
            Stm &= "'" & Utility.ValidateString(Stampo, TelnoVan.TelnoVan.MatchType.ToSql) & "',"
            Stm &= "'" & Utility.ValidateString(Mescola, TelnoVan.TelnoVan.MatchType.ToSql) & "',"
            Stm &= "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.ToSql) & "',"
            Stm &= "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.ToSql) & "',"
            Stm &= ATTSEGNALAZIONE & "," & NumeroEsitiNegativi & ")"
            CMD = New OdbcCommand(Stm, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one inserted row counts as success. Any other count throws, and the caller
            ' gets -1.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciCombinazionePresseStampiMescole")
            End If
            Return NuovaCHIAVE
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente) : Return -1
        End Try
    End Function
End Class
