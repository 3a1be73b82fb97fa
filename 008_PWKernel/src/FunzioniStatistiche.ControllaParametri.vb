' Validates the search parameters that a statistics page keeps in a Hashtable and returns an "at_"
' code naming the first field that is missing or out of order, or "" when every check passes.
' Which checks run depends on the trimmed program code. After validation, structure rows from
' pw_stat_conf for that program and company add default filter entries to the same Hashtable. The
' caller therefore sees an adjusted base year and added structure keys. The class also computes
' signed percentage comparisons, and it opens its own connection to save a parameter through the
' connection-taking overload. Exceptions are logged with Login.Utente and become a failure return
' value.
Imports System.Data.Odbc
Imports System.Web
Imports System.Math

Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Checks run in a fixed order and the first failing one returns its code, so later fields are
    ''' never checked. Program codes not listed in the Select skip validation and go straight to
    ''' structure seeding. Any exception, such as Integer.Parse on a non-numeric month, returns
    ''' "er_controllaparametri".
    ''' </summary>
    Public Function ControllaParametri(ByRef DBData As OdbcConnection, Applicazione As String, codeProgramma As String, ByRef HashSituazioneRicerca As Hashtable, ListaFunzioni As Dictionary(Of String, String)) As String
        Try
            Dim QueryStringaStrutture As String = ""
            ' Appending "" turns Nothing into an empty string before Trim. Matching is
            ' case-sensitive, so "statmaga" and "StatisticheMagazzino" are listed as separate
            ' cases.
            Dim CodiceProgramma As String = (codeProgramma & "").Trim
            Select Case CodiceProgramma
                Case "agingmaga"
                    If Not HashSituazioneRicerca.ContainsKey("dettagli") OrElse HashSituazioneRicerca.Item("dettagli") = "" Then Return "at_dettagli"

                Case "StatisticheMagazzino", "statmaga"
                    If Not HashSituazioneRicerca.ContainsKey("dettagli") OrElse HashSituazioneRicerca.Item("dettagli") = "" Then Return "at_dettagli"
                    If Not HashSituazioneRicerca.ContainsKey("anno") OrElse HashSituazioneRicerca.Item("anno") = "" Then Return "at_anno"
                    If Not HashSituazioneRicerca.ContainsKey("mese") OrElse HashSituazioneRicerca.Item("mese") = "" Then Return "at_mese"
                    If Not HashSituazioneRicerca.ContainsKey("opzioniricerca") OrElse HashSituazioneRicerca.Item("opzioniricerca") = "" Then Return "at_opzioniricerca"

                    Dim cDataMovimentoDa As String = ""
                    Dim cDataMovimentoA As String = ""
                    Dim msgz3533 As Boolean = False

                    ' A date is kept only if Utility.IsDate accepts it. Otherwise it counts as
                    ' absent in the checks below.
                    If HashSituazioneRicerca.ContainsKey("datamovimentida") AndAlso Utility.IsDate(HashSituazioneRicerca.Item("datamovimentida")) Then cDataMovimentoDa = HashSituazioneRicerca.Item("datamovimentida")
                    If HashSituazioneRicerca.ContainsKey("datamovimentia") AndAlso Utility.IsDate(HashSituazioneRicerca.Item("datamovimentia")) Then cDataMovimentoA = HashSituazioneRicerca.Item("datamovimentia")

                    ' When a movement type is chosen, at least one date is required, and if both
                    ' dates are given the start must not come after the end. When no type is
                    ' chosen, giving any date is rejected.
                    If HashSituazioneRicerca.ContainsKey("tipomovimenti") AndAlso HashSituazioneRicerca.Item("tipomovimenti") <> "" Then
                        ' The two dates are compared as strings, so the order check follows the
                        ' character order of the stored text.
                        If (cDataMovimentoDa = "" AndAlso cDataMovimentoA = "") OrElse (cDataMovimentoDa <> "" AndAlso cDataMovimentoA <> "" AndAlso cDataMovimentoDa > cDataMovimentoA) Then
                            Return "at_datemovimenti"
                        End If
                    Else
                        If (cDataMovimentoDa <> "" OrElse cDataMovimentoA <> "") Then Return "at_tipomovimenti"
                    End If

                Case "alberoacquisti", "alberovendite", "statsellin", "statsellout", "statcoan", "statcoge", "statsellinweekly", "statconsumi", "trendmagazzino", "statappweek"
                    If Not HashSituazioneRicerca.ContainsKey("dettagli") OrElse HashSituazioneRicerca.Item("dettagli") = "" Then Return "at_dettagli"

                    ' Weekly programs check a week range. The others check a month or quarter
                    ' range according to modalitaintervallo, and any other mode value skips the
                    ' range check.
                    If ((codeProgramma & "").Trim = "statsellinweekly" OrElse (codeProgramma & "").Trim = "statappweek") Then
                        ' Because of OrElse short-circuiting, Integer.Parse runs only when both
                        ' keys exist. A start greater than the end, for example week 10 to week 4,
                        ' is rejected.
                        If Not (HashSituazioneRicerca.ContainsKey("settinizio_base") AndAlso HashSituazioneRicerca.ContainsKey("settfine_base")) OrElse Integer.Parse(HashSituazioneRicerca.Item("settinizio_base")) > Integer.Parse(HashSituazioneRicerca.Item("settfine_base")) Then Return "at_intervallosettimane"
                    Else
                        If HashSituazioneRicerca.ContainsKey("modalitaintervallo") Then
                            If (HashSituazioneRicerca.Item("modalitaintervallo") & "").Trim.ToLower = "mese" Then
                                If Not (HashSituazioneRicerca.ContainsKey("meseinizio") AndAlso HashSituazioneRicerca.ContainsKey("mesefine")) OrElse Integer.Parse(HashSituazioneRicerca.Item("meseinizio")) > Integer.Parse(HashSituazioneRicerca.Item("mesefine")) Then Return "at_intervallomesi"
                            ElseIf (HashSituazioneRicerca.Item("modalitaintervallo") & "").Trim.ToLower = "trimestre" Then
                                If Not (HashSituazioneRicerca.ContainsKey("trimestreinizio") AndAlso HashSituazioneRicerca.ContainsKey("trimestrefine")) OrElse Integer.Parse(HashSituazioneRicerca.Item("trimestreinizio")) > Integer.Parse(HashSituazioneRicerca.Item("trimestrefine")) Then Return "at_intervallotrimestri"
                            End If
                        Else
                            'vecchio controllo
                            If Not (HashSituazioneRicerca.ContainsKey("meseinizio") AndAlso HashSituazioneRicerca.ContainsKey("mesefine")) OrElse Integer.Parse(HashSituazioneRicerca.Item("meseinizio")) > Integer.Parse(HashSituazioneRicerca.Item("mesefine")) Then Return "at_intervallomesi"
                        End If
                    End If

                    ' These three fields are required for every program in this group, after the
                    ' interval check.
                    If Not HashSituazioneRicerca.ContainsKey("anniselezionati") OrElse HashSituazioneRicerca.Item("anniselezionati") = "" Then Return "at_anniselezionati"
                    If Not HashSituazioneRicerca.ContainsKey("visualizzaselezionato") OrElse HashSituazioneRicerca.Item("visualizzaselezionato") = "" Then Return "at_visualizzaselezionato"
                    If Not HashSituazioneRicerca.ContainsKey("statoselezionato") OrElse HashSituazioneRicerca.Item("statoselezionato") = "" Then Return "at_statoselezionato"

                    Dim Confronti As Boolean = False
                    ' Looks for a non-empty "confronti_" entry whose part after the first
                    ' underscore appears in statoselezionato. For example, key "confronti_A" with
                    ' a value and statoselezionato "A,B" sets Confronti and stops the scan.
                    For Each B As DictionaryEntry In HashSituazioneRicerca
                        If B.Key.ToString.Contains("confronti_") AndAlso B.Value <> "" AndAlso HashSituazioneRicerca.Item("statoselezionato").ToString.Contains(B.Key.ToString.Split("_")(1)) Then
                            Confronti = True
                            Exit For
                        End If
                    Next

                    Dim NumeroVoci As Integer = HashSituazioneRicerca("dettagli").ToString.Split(",").Count
                    Dim SviluppoConfronti As String = ""
                    ' A missing opzioneconfronto leaves "", which is not "nessuno", so the
                    ' comparison rules below still apply.
                    If HashSituazioneRicerca.ContainsKey("opzioneconfronto") Then SviluppoConfronti = HashSituazioneRicerca("opzioneconfronto")
                    Dim AnnoBase As String = ""
                    If HashSituazioneRicerca.ContainsKey("opzioneannobase") Then AnnoBase = HashSituazioneRicerca("opzioneannobase")

                    If SviluppoConfronti <> "nessuno" Then
                        ' Any comparison mode other than "nessuno" is rejected while a matching
                        ' confronti entry is set.
                        If Confronti = True Then Return "at_confronti"
                    End If

                    If SviluppoConfronti <> "nessuno" Then
                        ' A comparison needs at least two years: "2022" splits to one item and
                        ' fails, while "2022,2023" passes.
                        If HashSituazioneRicerca("anniselezionati").ToString.Split(",").Count <= 1 Then Return "at_anniperconfronto"

                        ' Membership is tested on the comma-separated text: the year preceded by a
                        ' comma, followed by a comma, or equal to the whole list. If no base year
                        ' is given or it is not found, the largest selected year becomes the base.
                        If AnnoBase = "" OrElse Not (HashSituazioneRicerca("anniselezionati").ToString.Contains("," & AnnoBase) OrElse HashSituazioneRicerca("anniselezionati").ToString.Contains(AnnoBase & ",") OrElse HashSituazioneRicerca("anniselezionati").ToString = AnnoBase) Then
                            Dim MaxAnno As Integer = 0
                            ' Each comma-separated piece is converted to Integer by the loop
                            ' variable, so a non-numeric year throws and the method returns the
                            ' error code.
                            For Each Anno As Integer In HashSituazioneRicerca("anniselezionati").ToString.Split(",")
                                If Anno > MaxAnno Then MaxAnno = Anno
                            Next
                            ' Example: with anniselezionati "2021,2023,2022" and no base year,
                            ' 2023 is written back. It is stored as an Integer, and the caller
                            ' sees it through the shared Hashtable.
                            HashSituazioneRicerca("opzioneannobase") = MaxAnno
                        End If
                    End If

                ' Same flow as the group above, but the interval is by month or week,
                ' statoselezionato is required only for statperformcons, and there is no confronti
                ' check.
                Case "StatisticheConsegnato", "statperformcons"
                    If Not HashSituazioneRicerca.ContainsKey("dettagli") OrElse HashSituazioneRicerca.Item("dettagli") = "" Then Return "at_dettagli"

                    If HashSituazioneRicerca.ContainsKey("modalitaintervallo") Then
                        If (HashSituazioneRicerca.Item("modalitaintervallo") & "").Trim.ToLower = "mese" Then
                            If Not (HashSituazioneRicerca.ContainsKey("meseinizio") AndAlso HashSituazioneRicerca.ContainsKey("mesefine")) OrElse Integer.Parse(HashSituazioneRicerca.Item("meseinizio")) > Integer.Parse(HashSituazioneRicerca.Item("mesefine")) Then Return "at_intervallomesi"
                        ElseIf (HashSituazioneRicerca.Item("modalitaintervallo") & "").Trim.ToLower = "settimana" Then
                            If Not (HashSituazioneRicerca.ContainsKey("settinizio_base") AndAlso HashSituazioneRicerca.ContainsKey("settfine_base")) OrElse Integer.Parse(HashSituazioneRicerca.Item("settinizio_base")) > Integer.Parse(HashSituazioneRicerca.Item("settfine_base")) Then Return "at_intervallosettimane"
                        End If
                    Else
                        'vecchio controllo
                        If Not (HashSituazioneRicerca.ContainsKey("meseinizio") AndAlso HashSituazioneRicerca.ContainsKey("mesefine")) OrElse Integer.Parse(HashSituazioneRicerca.Item("meseinizio")) > Integer.Parse(HashSituazioneRicerca.Item("mesefine")) Then Return "at_intervallomesi"
                    End If

                    If Not HashSituazioneRicerca.ContainsKey("anniselezionati") OrElse HashSituazioneRicerca.Item("anniselezionati") = "" Then Return "at_anniselezionati"

                    If (codeProgramma & "").Trim = "statperformcons" Then
                        If Not HashSituazioneRicerca.ContainsKey("statoselezionato") OrElse HashSituazioneRicerca.Item("statoselezionato") = "" Then Return "at_statoselezionato"
                    End If

                    Dim NumeroVoci As Integer = HashSituazioneRicerca("dettagli").ToString.Split(",").Count
                    Dim SviluppoConfronti As String = ""
                    If HashSituazioneRicerca.ContainsKey("opzioneconfronto") Then SviluppoConfronti = HashSituazioneRicerca("opzioneconfronto")
                    Dim AnnoBase As String = ""
                    If HashSituazioneRicerca.ContainsKey("opzioneannobase") Then AnnoBase = HashSituazioneRicerca("opzioneannobase")

                    If SviluppoConfronti <> "nessuno" Then
                        ' Same two-year minimum and base-year fallback as in the previous case.
                        If HashSituazioneRicerca("anniselezionati").ToString.Split(",").Count <= 1 Then Return "at_anniperconfronto"

                        If AnnoBase = "" OrElse Not (HashSituazioneRicerca("anniselezionati").ToString.Contains("," & AnnoBase) OrElse HashSituazioneRicerca("anniselezionati").ToString.Contains(AnnoBase & ",") OrElse HashSituazioneRicerca("anniselezionati").ToString = AnnoBase) Then
                            Dim MaxAnno As Integer = 0
                            For Each Anno As Integer In HashSituazioneRicerca("anniselezionati").ToString.Split(",")
                                If Anno > MaxAnno Then MaxAnno = Anno
                            Next
                            HashSituazioneRicerca("opzioneannobase") = MaxAnno
                        End If
                    End If

                ' OLAP programs need only dettagli and valori and have no interval or year checks.
                Case "StatOLAP", "olap_profven", "olap_ordven"

                    If Not HashSituazioneRicerca.ContainsKey("dettagli") OrElse HashSituazioneRicerca.Item("dettagli") = "" Then Return "at_dettagli"
                    If Not HashSituazioneRicerca.ContainsKey("valori") OrElse HashSituazioneRicerca.Item("valori") = "" Then Return "at_valori"

            End Select

            'GESTIONE PARAMETRI STRUTTURE
            '_modalita 
            '--01 - Valore Letto e confermato da dbvariabili nel layer2
            '--02 - Valore passato dalla pagina e inreya nella lettura delle strutture
            '--03 - Valore procedurale, compilato alla fine del controllo
            '_valore1 Filtro valore letto e confermato da dbvariabili
            '_valore2 Filtro valore passato dalla pagina, inserito nelle fdestrutture per l'elaborazione successiva.

            QueryStringaStrutture = "SELECT * FROM pw_stat_conf WHERE TIPO='STRUTTURA' AND PROGRAMMA=? AND DITTA=? ORDER BY ORDINE"
            ' The query uses positional ODBC "?" markers, so the parameters must be added in the
            ' order PROGRAMMA then DITTA. Their names are not used for matching.
            Dim ComOdbcStrutture As New OdbcDataAdapter(QueryStringaStrutture, DBData)
            ComOdbcStrutture.SelectCommand.Parameters.AddWithValue("@PROGRAMMA", codeProgramma & "")
            ComOdbcStrutture.SelectCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim TabellaDatiStrutture As New DataTable
            ComOdbcStrutture.Fill(TabellaDatiStrutture)
            ' Rows come in ORDINE order, so structures are seeded in the configured sequence.
            For Each rigaStr In TabellaDatiStrutture.Rows
                ' A structure is seeded only when ListaFunzioni holds a non-empty
                ' STRUT_<CODICE>_VD default.
                If ListaFunzioni.ContainsKey("STRUT_" & rigaStr("CODICE") & "_VD") AndAlso ListaFunzioni.Item("STRUT_" & rigaStr("CODICE") & "_VD") <> "" Then
                  ' The CAPOZONA structure is left out whenever capozonaxanalclie carries a value.
                  If Not (rigaStr("CODICE").ToString().ToUpper() = "CAPOZONA" AndAlso HashSituazioneRicerca.Contains("capozonaxanalclie") AndAlso HashSituazioneRicerca.Item("capozonaxanalclie") <> "") Then
                    ' An existing _valore1 means the caller already supplied this structure, so
                    ' its values are kept. The check also stops Add from throwing on a duplicate
                    ' key.
                    If Not HashSituazioneRicerca.ContainsKey(rigaStr("CODICE") & "_valore1") Then
                        ' ListaFunzioni.Item throws if the matching _MD key is missing, which
                        ' sends the method to the error return. _valore2 starts empty.
                        HashSituazioneRicerca.Add(rigaStr("CODICE") & "_modalita", ListaFunzioni.Item("STRUT_" & rigaStr("CODICE") & "_MD"))
                        HashSituazioneRicerca.Add(rigaStr("CODICE") & "_valore1", ListaFunzioni.Item("STRUT_" & rigaStr("CODICE") & "_VD"))
                        HashSituazioneRicerca.Add(rigaStr("CODICE") & "_valore2", "")
                    End If
                  End If
                End If
            Next

            ' An empty string means all checks passed.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllaparametri"
        End Try
    End Function

    ''' <summary>
    ''' Returns True and sets Risultato to the percentage change between Base and Confronto, rounded
    ''' to 6 decimals, or returns False after logging an error. The branch order means no divisor
    ''' can be zero: a zero Base is handled first, and a zero Confronto makes Base equal Delta.
    ''' </summary>
    Public Function CalcoloConfrontoPercentuale(ByVal Base As Decimal, ByVal Confronto As Decimal, ByRef Risultato As Decimal, ByVal ConfAnniPercInverso As Boolean) As Boolean
        Try
            ' Delta is Base minus Confronto. For example, Base 120 and Confronto 100 give Delta
            ' 20.
            Dim Delta As Decimal = Base - Confronto
            If Base = 0 AndAlso Delta >= 0 Then
                Risultato = 0
            ElseIf Base = 0 AndAlso Delta < 0 Then
                ' With a zero Base, a positive Confronto gives -100, while a zero or negative
                ' Confronto gives 0.
                Risultato = -100
            ElseIf Base = Delta Then
                ' Base equals Delta only when Confronto is 0, which is reported as 100.
                Risultato = 100
            ElseIf Delta < 0 Then
                ' Here Base minus Delta equals Confronto. Base 100 and Confronto 120 give
                ' -(20*100/120), which is -16.666667.
                Risultato = -System.Math.Round(((-Delta * 100) / (Base - Delta)), 6)
            Else
                If ConfAnniPercInverso Then
                    ' The flag picks the divisor: Base 120 and Confronto 100 give 20 when it is
                    ' set and 16.666667 when it is not.
                    Risultato = System.Math.Round(((Delta * 100) / Confronto), 6)
                Else
                    Risultato = System.Math.Round(((Delta * 100) / Base), 6)
                End If
            End If
            ' The condition comes down to Confronto < 0. Example: Base 50 and Confronto -50 give
            ' Delta 100 and 100*100/50 = 200, which flips to -200.
            If Not (Base >= 0 OrElse Confronto >= 0) OrElse Confronto < 0 Then Risultato = -Risultato

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString, passes it to the overload that takes a
    ''' connection, and returns that overload's result. A failure to open is logged and returns
    ''' False.
    ''' </summary>
    Public Function SalvaInTabellaDatiParametri(Applicazione As String, Sessione As String, Ricerca As String, Campo As String, Valore As String, ModRigaParametri As ModalitaRigaParametri) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Return SalvaInTabellaDatiParametri(DBData, Applicazione, Sessione, Ricerca, Campo, Valore, ModRigaParametri)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Finally closes the connection on success and on failure. It checks the state first
            ' because Open may have failed.
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function

End Class
