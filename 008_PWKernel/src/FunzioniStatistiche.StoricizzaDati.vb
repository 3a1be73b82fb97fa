Imports TelnoVan
Imports TelnoVan.Extensions.DateTimeExtensions
Imports TelnoVan.Extensions.StringExtensions
Imports TelnoVan.Extensions.DictionaryExtensions
Imports System.Math
Imports System.Data.Odbc

Partial Public Class FunzioniStatistiche

#Region "STORICIZZAZIONE DATI"

    Public Function StoricizzaDati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                          Programma As String, TabellaBase As String, DaMantenere As Integer, Tipo As SpanStorico.RangeStorico, _
                          Optional DataForzata As Date = Nothing) As Boolean

        Try
            Dim suffisso As String = SpanStorico.SuffissoRange(Tipo)
            If suffisso.IsEmpty Then Throw New Exception("er_Tipo")

            Dim SQL As String = ""
            Dim odbOdbcCommand As OdbcCommand = Nothing

            Dim DataRiferimento = DataForzata
            ' An omitted Date parameter equals Nothing (the default date), so comparing with
            ' Nothing detects "not passed".
            If DataRiferimento = Nothing Then DataRiferimento = Date.Today

            ' controllo se è stato inserito almeno un meta mese nell'anteprimaultimitre
            If Tipo = SpanStorico.RangeStorico.MetaMese Then
                ' DATA is stored as a yyyyMMdd integer, so yyyyMM00..yyyyMM99 covers every day of
                ' the reference month. Any half-month row already present this month ends the call
                ' with True, so a half-month snapshot is taken at most once per month.
                SQL = "SELECT COUNT(*) FROM st_storico WHERE " & Utility.SQL_DittaStato(True, True) & " " & _
                    "AND PROGRAMMA = '" & Utility.ValidateString(Programma) & "' " & _
                    "AND DATA BETWEEN " & DataRiferimento.ToString("yyyyMM00") & " AND " & DataRiferimento.ToString("yyyyMM99") & " " & _
                    "AND TABELLA LIKE '" & TabellaBase & "_%_" & suffisso & "'"
                odbOdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
                If odbOdbcCommand.ExecuteScalar > 0 Then Return True
            End If

            ' nel caso in cui è presente una tabella ultimo della scala dei giorni/mesi
            ' verifico che sia correttamente indicizzata in st_storico e la cancello
            If Utility.DoesTableExists(DBData, DBDataTran, TabellaBase & "_" & DaMantenere & suffisso) Then
                ' The oldest slot (_DaMantenere) is dropped together with its st_storico row
                ' before anything moves, so that renaming _(DaMantenere-1) into it cannot collide
                ' with an existing table.
                SQL = "DELETE FROM st_storico WHERE " & Utility.SQL_DittaStato(True, True) & " " & _
                    "AND PROGRAMMA = '" & Utility.ValidateString(Programma) & "' " & _
                    "AND TABELLA = '" & TabellaBase & "_" & DaMantenere & suffisso & "'"
                odbOdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
                odbOdbcCommand.ExecuteNonQuery()

                SQL = "DROP TABLE " & TabellaBase & "_" & DaMantenere & suffisso
                odbOdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
                odbOdbcCommand.ExecuteNonQuery()
            End If

            ' traslo le tabelle in avanti e segno che sono in uso
            For i As Integer = DaMantenere - 1 To 0 Step -1
                ' The loop runs from DaMantenere-1 down to 0 so each table moves into a slot that
                ' was already emptied. With DaMantenere = 3 the order is: drop _3, rename _2 to
                ' _3, rename _1 to _2, then clone the source into _1. Counting upwards would
                ' rename onto a table still holding data.
                Dim OrigineTabella As String = ""
                Dim DestinazioneTabella As String = ""

                If i = 0 Then
                    ' la prima tabella che trovo la prendo dalla anteprime normali
                    OrigineTabella = TabellaBase
                    ' Month and half-month snapshots copy TabellaBase_1d, not the live table.
                    ' StoricoDati runs the daily pass first, so at that point _1d holds the
                    ' freshly cloned base table.
                    If Tipo = SpanStorico.RangeStorico.Mese OrElse Tipo = SpanStorico.RangeStorico.MetaMese Then OrigineTabella = TabellaBase & "_1d"
                    ' e la clono nella tabella 1_n (o 1.5_n)
                    DestinazioneTabella = TabellaBase & "_1" & suffisso
                    If Not Utility.CloneTable(DBData, DBDataTran, OrigineTabella, DestinazioneTabella) Then Throw New Exception("er_CloneTable " & OrigineTabella & " " & DestinazioneTabella)
                Else
                    ' sono tabelle clonate (tabella_n-1) da rinominare in (tabella_n)
                    OrigineTabella = TabellaBase & "_" & i & suffisso
                    DestinazioneTabella = TabellaBase & "_" & (i + 1) & suffisso

                    ' A missing intermediate table is skipped. Its gap shifts nowhere and its
                    ' st_storico row is left untouched.
                    If Not Utility.DoesTableExists(DBData, DBDataTran, OrigineTabella) Then Continue For

                    ' rinonimo 
                    If Not Utility.RenameTable(DBData, DBDataTran, OrigineTabella, DestinazioneTabella) Then Throw New Exception("er_RenameTable " & OrigineTabella & " " & DestinazioneTabella)
                End If

                ' modifico st_storico per indicare che la tabella è stata traslata
                If i = 0 AndAlso (Tipo = SpanStorico.RangeStorico.Mese OrElse Tipo = SpanStorico.RangeStorico.MetaMese) Then
                    ' i mesi sono memorizzati con una data forzata (il primo del mese)

                    SQL = "SELECT DATA FROM st_storico WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND PROGRAMMA = '" & Utility.ValidateString(Programma) & "' AND TABELLA = '" & OrigineTabella & "'"
                    odbOdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
                    Dim dateStorico = odbOdbcCommand.ExecuteScalar

                    ' The destination gets its own row, and the source keeps its row. It carries
                    ' the source's date, or the day before DataRiferimento when the source has none.
                    If dateStorico Is Nothing OrElse dateStorico Is System.DBNull.Value Then
                        ' cerco storico in una data forzata
                        dateStorico = DataRiferimento.AddDays(-1).ToInt
                    End If
                    If Not InserisciInStorico(DBData, DBDataTran, Programma, dateStorico, DestinazioneTabella) Then _
                        Throw New Exception("er_InserisciInStorico " & Programma & " " & dateStorico & " " & DestinazioneTabella)
                Else
                    ' i giorni e le meta mesi sono memorizzati con un data normale yyyyMMdd

                    SQL = "SELECT DATA FROM st_storico WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND PROGRAMMA = '" & Utility.ValidateString(Programma) & "' AND TABELLA = '" & OrigineTabella & "'"
                    odbOdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
                    Dim dataStorico = odbOdbcCommand.ExecuteScalar

                    ' A new row dated the day before, or the existing row relabelled to the
                    ' destination. For the daily pass at i = 0 this moves the base-table row
                    ' written by the previous run onto _1.
                    If dataStorico Is Nothing OrElse dataStorico Is System.DBNull.Value Then
                        ' cerco storico in una data forzata
                        dataStorico = DataRiferimento.AddDays(-1).ToInt

                        If Not InserisciInStorico(DBData, DBDataTran, Programma, dataStorico, DestinazioneTabella) Then _
                            Throw New Exception("er_InserisciInStorico " & Programma & " " & dataStorico & " " & DestinazioneTabella)
                    Else
                        SQL = "UPDATE st_storico SET TABELLA = '" & DestinazioneTabella & "' WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND PROGRAMMA = '" & Utility.ValidateString(Programma) & "' AND TABELLA = '" & OrigineTabella & "'"
                        odbOdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
                        odbOdbcCommand.ExecuteNonQuery()

                    End If

                End If

            Next

            Return True

        Catch ex As Exception
            ' Errors are logged and reported as False instead of thrown. The transaction belongs
            ' to the caller, who decides whether to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function InserisciInStorico(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Programma As String, Data As Integer, Tabella As String) As Boolean

        Try
            Dim SQL As String

            SQL = "INSERT INTO st_storico(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, PROGRAMMA, DATA, TABELLA) VALUES"
            ' Rows start with INUSE = 0 and an empty STATO.
            SQL &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '','" & Utility.ValidateString(Programma) & "', " & Data & ", '" & Tabella & "');"
            Dim odbOdbcCommand As New OdbcCommand(SQL, DBData, DBDataTran)
            ' Exactly one inserted row is required. Any other count is treated as a failure.
            If odbOdbcCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO st_storico")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function StoricoDati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Programma As String, Tabella As String, Optional TimeoutQuery As Integer = 0, Optional DataForzata As Date = Nothing) As Boolean

        Try
            ' legge le configurazioni di tutti gli anni
            Dim parametriProgramma As Dictionary(Of String, String) = Utility.GetParameters(Programma)
            Dim abilitaStorico = parametriProgramma.GetFlag("ABILITASTORICO", False)

            ' se stoitico non abilitato si esce
            If Not abilitaStorico Then Return True

            Dim spanStoricoString = parametriProgramma.GetString("SPANSTORICO")

            Dim spanStoricoList As List(Of SpanStorico) = SpanStorico.ParseToList(spanStoricoString)

            ' nessun tipo di snap configurato
            If (spanStoricoList Is Nothing OrElse spanStoricoList.Count = 0) Then Return True

            ' la data viene forzata nei test
            Dim DataRiferimento = DataForzata
            If DataRiferimento = Nothing Then DataRiferimento = Date.Today

            ' The marker row written at the end of StoricoDati carries today's date. Exactly one
            ' such row means today's run already completed. TimeoutQuery applies only to this
            ' check.
            Dim SQL As String = "SELECT COUNT(*) FROM st_storico WHERE " & Utility.SQL_DittaStato(True, True) & "  AND PROGRAMMA = '" & Utility.ValidateString(Programma) & "' AND DATA = " & DataRiferimento.ToIntStr
            Dim odbOdbcCommand As New OdbcCommand(SQL, DBData, DBDataTran)
            If TimeoutQuery > 0 Then odbOdbcCommand.CommandTimeout = TimeoutQuery

            ' la data presente in st_storico mi indica che la storicizzazione è già stata
            ' effettuata nel giorno
            If odbOdbcCommand.ExecuteScalar = 1 Then Return True

            ' se il giorno è > 15 allora storicizzo anche i metamesi
            ' se il mese era chiuso il giorno prima lo storicizzo
            ' 1° da anteprima normale ad anteprima normale _1
            ' 2° da anteprima normale _1 a _2
            ' 3° da _2 a _3 ecc...
            Dim numeroTabelleGiornaliere = (From f In spanStoricoList Where f.Range = SpanStorico.RangeStorico.Giorno Select f.Valore).DefaultIfEmpty.Max
            ' A range missing from SPANSTORICO yields 0 through DefaultIfEmpty. StoricizzaDati
            ' then runs no loop iteration for it.
            Dim numeroTabelleMensili = (From f In spanStoricoList Where f.Range = SpanStorico.RangeStorico.Mese Select f.Valore).DefaultIfEmpty.Max
            Dim numeroTabelleMetaMensili = (From f In spanStoricoList Where f.Range = SpanStorico.RangeStorico.MetaMese Select f.Valore).DefaultIfEmpty.Max

            ' dalla tabella anteprima a _1
            If Not StoricizzaDati(DBData, DBDataTran, Programma, Tabella, numeroTabelleGiornaliere, SpanStorico.RangeStorico.Giorno, DataRiferimento) Then Throw New Exception("er_StoricizzaDati GIORNI")

            ' The half-month pass is attempted every day from the 16th on. The monthly guard
            ' inside StoricizzaDati keeps it to one snapshot per month.
            If DataRiferimento.Day > 15 Then
                If Not StoricizzaDati(DBData, DBDataTran, Programma, Tabella, numeroTabelleMetaMensili, SpanStorico.RangeStorico.MetaMese, DataRiferimento) Then Throw New Exception("er_StoricizzaDati METAMESI")
            End If

            ' True only on the first day of a month, when yesterday belongs to the previous month.
            If DataRiferimento.Month <> DataRiferimento.AddDays(-1).Month Then
                If Not StoricizzaDati(DBData, DBDataTran, Programma, Tabella, numeroTabelleMensili, SpanStorico.RangeStorico.Mese, DataRiferimento) Then Throw New Exception("er_StoricizzaDati MESI")
            End If

            ' The marker is written last, so a failure in any pass leaves no row for today and the
            ' next call retries the whole sequence. This row is also what tomorrow's daily pass
            ' relabels to _1.
            If Not InserisciInStorico(DBData, DBDataTran, Programma, DataRiferimento.ToInt, Tabella) Then Throw New Exception("er_InserisciInStorico " & DataRiferimento.ToInt & " " & Tabella)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

    ' restituisce le lettere dei tipi riga per la tabella passata
    Private Function GetTipoRiga(Tabella As String) As TipoRiga
        Dim tipoRigaStatistiche As New TipoRiga

        tipoRigaStatistiche.Consegnato = recLetteraEnum(TipoRigaFatturato.Bollettato)
        tipoRigaStatistiche.Ordinato = recLetteraEnum(TipoRigaFatturato.OrdiniAperti)
        tipoRigaStatistiche.Fatturato = recLetteraEnum(TipoRigaFatturato.Fatturato)
        tipoRigaStatistiche.CostiBollettato = recLetteraEnum(TipoRigaFatturato.CostiBollettato)
        tipoRigaStatistiche.CostiFatturato = recLetteraEnum(TipoRigaFatturato.CostiFatturato)

        Select Case Tabella

            Case "st_vend"
                Return tipoRigaStatistiche
            ' stfto00f has fixed letters: no delivered type and Nothing for CostiBollettato. Any
            ' table other than stfto00f gets the enum-based letters, the same as st_vend.
            Case "stfto00f"
                Return New TipoRiga With {
                    .Consegnato = "",
                    .Ordinato = "O",
                    .Fatturato = "R",
                    .CostiBollettato = Nothing,
                    .CostiFatturato = "U"}

        End Select

        Return tipoRigaStatistiche

    End Function

    ' Restituisce True se lo snap dei costi via pecunia ha dato esito positivo nell'ultimo mese
    Public Function UsaCostiProfitti() As TelnoVan.TelnoVan.stResult

        ' Returns True only when CODICEJOBPROFITTI is set and the last completed job ended within
        ' the past month. A missing or empty code gives False, and any exception gives Error.
        Try
            Dim ParamSnap = Utility.GetParameters("ImpostazioniPegaso")
            Dim PegasoWeb As New FunzioniPegasoWeb(Login)

            If ParamSnap.ContainsKey("CODICEJOBPROFITTI") AndAlso ParamSnap("CODICEJOBPROFITTI") <> "" Then
                If PegasoWeb.RecuperaLastjobDone(ParamSnap("CODICEJOBPROFITTI")).Fine > Date.Today.AddMonths(-1) Then
                    Return TelnoVan.TelnoVan.stResult.True
                End If
            End If
            Return TelnoVan.TelnoVan.stResult.False

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Error

        End Try

    End Function

    ' aggiunge le colonne necessaria per funzionare per le statistiche tramite costo
    Private Sub SetColonneStatistiche(ByRef HashValTabella As Hashtable)

        SetColonnaCliefatStatistiche(HashValTabella)
        SetColonnaClasseISICStatistiche(HashValTabella)

    End Sub

    Private Sub SetColonnaCliefatStatistiche(ByRef HashValTabella As Hashtable)

        ' A mapping already in the table is kept. The TABELLA check comes after it, so a preset
        ' value works even without TABELLA.
        If HashValTabella.ContainsKey("CLIENTEFATTURAZIONE") Then Exit Sub
        If Not HashValTabella.ContainsKey("TABELLA") Then Throw New Exception("er_ConfigStatistiticheErrata")

        ' Only st_vend and stfto00f have a default column. Any other table throws, as does a
        ' missing TABELLA.
        Select Case HashValTabella("TABELLA")
            Case "st_vend"
                HashValTabella.Add("CLIENTEFATTURAZIONE", "CLIEFAT")
            Case "stfto00f"
                HashValTabella.Add("CLIENTEFATTURAZIONE", "CLIES")
            Case Else
                Throw New Exception("er_ConfigStatistiticheErrata")
        End Select

    End Sub

    Private Sub SetColonnaClasseISICStatistiche(ByRef HashValTabella As Hashtable)

        If HashValTabella.ContainsKey("CLASSEISIC") Then Exit Sub
        If Not HashValTabella.ContainsKey("TABELLA") Then Throw New Exception("er_ConfigStatistiticheErrata")

        Select Case HashValTabella("TABELLA")
            Case "st_vend"
                HashValTabella.Add("CLASSEISIC", "CLASSEISIC")
            Case "stfto00f"
                HashValTabella.Add("CLASSEISIC", "CLASSEISIC")
            Case Else
                Throw New Exception("er_ConfigStatistiticheErrata")
        End Select

    End Sub

End Class
