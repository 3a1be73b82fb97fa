Imports System.Math
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.DettaglioErroreItem
Imports TelnoVan.ErroreItem
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniPegasoWeb.StruttTestataDocumento
Imports PWKernel.FunzioniPegasoWeb.StruttDettaglioDocumento
Imports System.Web
Imports OfficeOpenXml

Imports Utility
Imports TelnoVan

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Recupera la lista dei conti riepilogo padri che superano i filtri di tipo conto, sezconto e stato
    ''' </summary>
    ''' <param name="DBData">DB dell'azienda cui si vuole recuperare la lista</param>
    ''' <param name="Tipo">Tipo di conto che si vuole trovare (Economico/Patrimoniale)</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se recuperare anche i conti non attivi (True --> Recupera solo conti attivi, False --> recupera tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto (Dare/Avere)</param>
    ''' <param name="LivelloRiclassificato">Livello riclassificato cui si vuole far fae</param>
    ''' <returns>Lista dei conti riepilogo padri trovati</returns>
    ''' <remarks></remarks>
    Public Function RecuperaContiRiepilogoPadriDaSezConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Tipo As TipoConto, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer, Optional ByVal FiltroContoRiep As String = "", Optional ByVal FiltroContoGe As String = "") As ArrayList
        Try

            Dim ContiAssociati As ArrayList = New ArrayList
            Dim ListaContiPadri As ArrayList = New ArrayList

            Dim tmpContoRiepiloghi As ContoRiepilogo = Nothing

            ' Livello stays 0 when LivelloRiclassificato is 0 or outside 1..3. With a non-zero
            ' level, a 0 here selects the PIANO=0 branch below that also accepts base rows.
            Dim Livello As Integer = 0
            '-- se l'importazione è prevista per un livello riclassificato
            If LivelloRiclassificato <> 0 Then
                Select Case LivelloRiclassificato
                    Case 1
                        Livello = PianoRicl1
                    Case 2
                        Livello = PianoRicl2
                    Case 3
                        Livello = PianoRicl3
                End Select
            End If
            '-- Primo passo: recupero tutti i conti riepilogo senza padre

            Dim SqlConti As String

            ' Rows with DITTA null or empty apply to every company and are included together
            ' with the rows of the logged-in company.
            SqlConti = "SELECT DISTINCT CODICE,PIANO FROM vl_contiriepge " &
                                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            If VisualSoloAttivi <> False Then
                ' An account counts as active when STATO is null or empty. With
                ' VisualSoloAttivi False, no STATO filter is added.
                SqlConti &= " AND (STATO IS NULL OR STATO = '') "
            End If
            ' Blank codes are excluded so that no empty code is passed to the parent lookup.
            SqlConti &= " AND CODICE<>''"
            SqlConti &= " AND SEZCONTO=" & SezConto
            SqlConti &= " AND TIPOCONTO=" & Tipo
            If LivelloRiclassificato = 0 Then
                SqlConti &= " AND LIVELLORICL=0"
            Else 'li prendo se hanno la riga 

                ' The PIANO filter is applied only for a reclassified level. With
                ' LivelloRiclassificato = 0, rows of every plan are returned and each keeps
                ' its own PIANO for the parent lookup.
                SqlConti &= " AND PIANO=" & Livello
                If Livello = 0 Then
                    'se si sta importando la struttura di Contropartita, deve prendere anche quelli del livello passato che siano Contropartita
                    'quindi se un conto da importare ha su livello 1 CONT1 e tutti gli altri livelli a vuoto e sto importando per pegaso va salvato
                    'per le contropartite
                    SqlConti &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                Else
                    SqlConti &= " AND LIVELLORICL=" & LivelloRiclassificato
                End If
            End If

            Dim ValoriFiltro As New List(Of String)
            ' A null or blank filter adds no condition at all; it does not match nothing.
            If If(FiltroContoRiep, "").Trim() <> "" Then
                Dim ValoriRiep As String() = If(FiltroContoRiep, "").Trim.Split(","c)
                ValoriFiltro.AddRange(ValoriRiep)
                ' One placeholder per item, e.g. "01,02,03" gives " AND CODICE IN (?,?,?)".
                ' Items are split on commas only and are not trimmed one by one, so a space
                ' after a comma stays part of the value.
                SqlConti += " AND CODICE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriRiep.Length)) & ")"
            End If
            If If(FiltroContoGe, "").Trim() <> "" Then
                Dim ValoriGe As String() = If(FiltroContoGe, "").Trim.Split(","c)
                ValoriFiltro.AddRange(ValoriGe)
                ' Placeholders for the general-account filter follow those of the summary
                ' filter. The two lists are combined with AND, so a row must satisfy both when
                ' both are given.
                SqlConti += " AND CODCONTOGE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriGe.Length)) & ")"
            End If

            ' Ordering by CODICE makes the order of the returned parents repeatable.
            SqlConti &= " ORDER BY CODICE"


            Dim Comm As OdbcCommand = Nothing
            ' When a transaction is open on the connection, ODBC requires every command on it
            ' to be enlisted. Otherwise the command runs outside any transaction.
            If DBDataTran Is Nothing Then
                Comm = New OdbcCommand(SqlConti, DBData)
            Else
                Comm = New OdbcCommand(SqlConti, DBData, DBDataTran)
            End If
            ' ODBC binds "?" placeholders by position, not by name. Values must be added in
            ' the order the placeholders appear: all FiltroContoRiep items first, then all
            ' FiltroContoGe items. Reordering the two filter blocks above would require
            ' reordering these values too.
            For Each Valore As String In ValoriFiltro
                Comm.Parameters.AddWithValue("?", Valore)
            Next

            Dim MyDA As OdbcDataAdapter
            Dim MyDT As DataTable
            MyDT = New DataTable
            MyDA = New OdbcDataAdapter(Comm)
            MyDA.Fill(MyDT)

            For Each row In MyDT.Rows
                ' Each code found is replaced by its top-level parent, using the PIANO of that
                ' row. Several children usually share the same parent, which is why the
                ' results are deduplicated below.
                tmpContoRiepiloghi = RecuperaContoRiepPadreOri(DBData, DBDataTran, (row("CODICE") & "").trim, row("PIANO"))

                ' An empty parent code is skipped, so codes whose parent cannot be resolved
                ' contribute nothing to the list.
                If If(tmpContoRiepiloghi.Codice, "").Trim <> "" Then
                    ' Deduplication is by trimmed parent code. The first occurrence, in CODICE
                    ' order of the children, decides the position in the returned list.
                    If ContiAssociati.Contains(If(tmpContoRiepiloghi.Codice, "").Trim) = False Then
                        ListaContiPadri.Add(tmpContoRiepiloghi)
                        ContiAssociati.Add(If(tmpContoRiepiloghi.Codice, "").Trim)
                    End If
                End If
            Next

            Return ListaContiPadri

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On any error the failure is logged and Nothing is returned, not an empty list.
            ' Callers must check for Nothing before iterating.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista dei conti riepilogo padri che superano i filtri del piano,tipo conto, sezconto e stato
    ''' </summary>
    ''' <param name="Piano">Piano di riferimneto dei conti</param>
    ''' <param name="Tipo">Tipo di conto(Ecinomico/Patrimoniale)</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se recuperare anche i conti non attivi (True --> Recupera solo conti attivi, False --> recupera tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto (Dare/Avere)</param>
    ''' <param name="LivelloRiclassificato">Livello riclassificato cui si vuole far fae</param>
    ''' <param name="FiltroContoRiep">Strinf che indica un eventuale filtro del piano dei conti di riepilogo</param>
    ''' <param name="FiltroContoGe">String che indica un eventuale filtro del piano dei conti</param>
    ''' <returns>Lista dei conti padre da esportare</returns>
    ''' <remarks></remarks>
    Public Function RecuperaContiRiepilogoPadriDaPianoSezConto(ByVal Piano As Integer, ByVal Tipo As TipoConto, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, Optional ByVal FiltroContoRiep As String = "", Optional ByVal FiltroContoGe As String = "") As ArrayList


        ' This overload owns the connection. It opens it from the login data and closes it in
        ' Finally, whatever the outcome.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaContiRiepilogoPadriDaPianoSezConto = RecuperaContiRiepilogoPadriDaPianoSezConto(DBData, Piano, Tipo, VisualSoloAttivi, SezConto, LivelloRiclassificato, FiltroContoRiep, FiltroContoGe)

            Return RecuperaContiRiepilogoPadriDaPianoSezConto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            ' Finally closes the connection only if it is still open, so the earlier Close in
            ' Catch does not cause a second close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista dei conti riepilogo padri che superano i filtri del piano, tipo conto, sezconto e stato
    ''' </summary>
    ''' <param name="DBData">DB dell'azienda cui si vuole recuperare la lista</param>
    ''' <param name="Piano">Piano di riferimneto dei conti</param>
    ''' <param name="Tipo">Tipo di conto(Ecinomico/Patrimoniale)</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se recuperare anche i conti non attivi (True --> Recupera solo conti attivi, False --> recupera tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto (Dare/Avere)</param>
    ''' <param name="LivelloRiclassificato">Livello riclassificato cui si vuole far fae</param>
    ''' <param name="FiltroContoRiep">Strinf che indica un eventuale filtro del piano dei conti di riepilogo</param>
    ''' <param name="FiltroContoGe">String che indica un eventuale filtro del piano dei conti</param>
    ''' <returns>Lista dei conti padre da esportare</returns>
    ''' <remarks></remarks>
    Public Function RecuperaContiRiepilogoPadriDaPianoSezConto(ByRef DBData As OdbcConnection, ByVal Piano As Integer, ByVal Tipo As TipoConto, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, Optional ByVal FiltroContoRiep As String = "", Optional ByVal FiltroContoGe As String = "") As ArrayList
        Try

            ' No transaction is passed, so the query runs directly on the connection.
            RecuperaContiRiepilogoPadriDaPianoSezConto = RecuperaContiRiepilogoPadriDaPianoSezConto(DBData, Nothing, Piano, Tipo, VisualSoloAttivi, SezConto, LivelloRiclassificato, FiltroContoRiep, FiltroContoGe)

            Return RecuperaContiRiepilogoPadriDaPianoSezConto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista dei conti riepilogo padri che superano i filtri del piano, tipo conto, sezconto e stato
    ''' </summary>
    ''' <param name="DBData">DB dell'azienda cui si vuole recuperare la lista</param>
    ''' <param name="Piano">Piano di riferimneto dei conti</param>
    ''' <param name="Tipo">Tipo di conto(Ecinomico/Patrimoniale)</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se recuperare anche i conti non attivi (True --> Recupera solo conti attivi, False --> recupera tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto (Dare/Avere)</param>
    ''' <param name="LivelloRiclassificato">Livello riclassificato cui si vuole far fae</param>
    ''' <param name="FiltroContoRiep">Strinf che indica un eventuale filtro del piano dei conti di riepilogo</param>
    ''' <param name="FiltroContoGe">String che indica un eventuale filtro del piano dei conti</param>
    ''' <returns>Lista dei conti padre da esportare</returns>
    ''' <remarks></remarks>
    Public Function RecuperaContiRiepilogoPadriDaPianoSezConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Piano As Integer, ByVal Tipo As TipoConto, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, Optional ByVal FiltroContoRiep As String = "", Optional ByVal FiltroContoGe As String = "") As ArrayList
        ' Same search as the level-based variant, but the plan comes from the caller instead
        ' of the PIANORICL configuration.
        Try

            Dim ContiAssociati As ArrayList = New ArrayList
            Dim ListaContiPadri As ArrayList = New ArrayList

            Dim tmpContoRiepiloghi As ContoRiepilogo = Nothing

            '-- Primo passo: recupero tutti i conti riepilogo senza padre

            Dim SqlConti As String

            SqlConti = "SELECT DISTINCT CODICE FROM vl_contiriepge " &
                                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            If VisualSoloAttivi <> False Then
                SqlConti &= " AND (STATO IS NULL OR STATO = '') "
            End If
            SqlConti &= " AND CODICE<>''"
            SqlConti &= " AND SEZCONTO=" & SezConto
            SqlConti &= " AND TIPOCONTO=" & Tipo

            SqlConti &= " AND PIANO=" & Piano
            ' Piano = 0 with a reclassified level uses the same two-way condition as the
            ' level-based search: level rows with the level column filled, or base rows with
            ' it empty.
            If Piano = 0 Then
                If LivelloRiclassificato = 0 Then
                    SqlConti &= " AND LIVELLORICL=0"
                Else
                    SqlConti &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                End If
            Else
                ' With a non-zero Piano, LIVELLORICL must equal LivelloRiclassificato exactly,
                ' including 0.
                SqlConti &= " AND LIVELLORICL=" & LivelloRiclassificato
            End If

            Dim ValoriFiltro As New List(Of String)
            If If(FiltroContoRiep, "").Trim() <> "" Then
                Dim ValoriRiep As String() = If(FiltroContoRiep, "").Trim.Split(","c)
                ValoriFiltro.AddRange(ValoriRiep)
                SqlConti += " AND CODICE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriRiep.Length)) & ")"
            End If
            If If(FiltroContoGe, "").Trim() <> "" Then
                Dim ValoriGe As String() = If(FiltroContoGe, "").Trim.Split(","c)
                ValoriFiltro.AddRange(ValoriGe)
                SqlConti += " AND CODCONTOGE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriGe.Length)) & ")"
            End If

            SqlConti &= " ORDER BY CODICE"


            Dim Comm As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comm = New OdbcCommand(SqlConti, DBData)
            Else
                Comm = New OdbcCommand(SqlConti, DBData, DBDataTran)
            End If
            For Each Valore As String In ValoriFiltro
                Comm.Parameters.AddWithValue("?", Valore)
            Next

            Dim MyDA As OdbcDataAdapter
            Dim MyDT As DataTable
            MyDT = New DataTable
            MyDA = New OdbcDataAdapter(Comm)
            MyDA.Fill(MyDT)

            For Each row In MyDT.Rows
                ' The parent is resolved within the Piano passed in, not the plan stored on
                ' the row. That is why only CODICE is selected here.
                tmpContoRiepiloghi = RecuperaContoRiepPadreOri(DBData, DBDataTran, (row("CODICE") & "").trim, Piano)

                If If(tmpContoRiepiloghi.Codice, "").Trim <> "" Then
                    If ContiAssociati.Contains(If(tmpContoRiepiloghi.Codice, "").Trim) = False Then
                        ListaContiPadri.Add(tmpContoRiepiloghi)
                        ContiAssociati.Add(If(tmpContoRiepiloghi.Codice, "").Trim)
                    End If
                End If
            Next

            Return ListaContiPadri

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged and Nothing is returned, as in the level-based variant.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio rispetto al padre specificato
    ''' </summary>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno (True --> cerca solo conti attivi, False --> cerca tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto</param>
    ''' <param name="LivelloRiclassificato">Piano rilassificato del conto</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigliDaSezConto(ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As Boolean

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' This overload owns the connection. Any error, including a failed Open, is logged
            ' and reported as False, so False can also mean the check could not run.
            PresenzaContiRiepFigliDaSezConto = PresenzaContiRiepFigliDaSezConto(DBData, Nothing, CodContoRiepPadre, VisualSoloAttivi, SezConto, LivelloRiclassificato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaContiRiepFigliDaSezConto = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio rispetto al padre specificato
    ''' </summary>
    ''' <param name="DBdata">DB cui si vuole effettuare il controllo</param>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno (True --> cerca solo conti attivi, False --> cerca tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto</param>
    ''' <param name="LivelloRiclassificato">Piano rilassificato del conto</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigliDaSezConto(ByRef DBdata As OdbcConnection, ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As Boolean

        Try

            ' Runs without a transaction on a connection the caller has already opened and
            ' keeps open.
            PresenzaContiRiepFigliDaSezConto = PresenzaContiRiepFigliDaSezConto(DBdata, Nothing, CodContoRiepPadre, VisualSoloAttivi, SezConto, LivelloRiclassificato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaContiRiepFigliDaSezConto = False
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio specificando il livello riclassificato
    ''' </summary>
    ''' <param name="DBdata">DB cui si vuole effettuare il controllo</param>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno</param>
    ''' <param name="SezConto">Sezione del conto</param>
    ''' <param name="LivelloRiclassificato">Piano rilassificato del conto</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigliDaSezConto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As Boolean

        Try
            ' The three reclassified plan numbers are read from configuration once here. The
            ' recursive overload receives them as arguments, so configuration is not read
            ' again at every level of the hierarchy.
            Dim Fam As New FunzioniPegasoWeb(Login)

            Dim PianoRicl1 As Integer = Fam.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL1")
            Dim PianoRicl2 As Integer = Fam.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL2")
            Dim PianoRicl3 As Integer = Fam.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL3")
            PresenzaContiRiepFigliDaSezConto = PresenzaContiRiepFigliDaSezConto(DBdata, DBdataTran, CodContoRiepPadre, VisualSoloAttivi, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaContiRiepFigliDaSezConto = False
        End Try
        Exit Function

    End Function

    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio specificando il livello riclassificato
    ''' </summary>
    ''' <param name="DBdata">DB cui si vuole effettuare il controllo</param>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno</param>
    ''' <param name="SezConto">Sezione del conto</param>
    ''' <param name="LivelloRiclassificato">Piano rilassificato del conto</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigliDaSezConto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer) As Boolean

        ' Recursive check. It returns True if the parent has a child in the requested section,
        ' either directly or under children whose SEZCONTO is -1.
        Dim ListaPadriTrovati As ArrayList
        Dim Result As Object
        Dim ConnCommand As OdbcCommand
        Try
            ListaPadriTrovati = New ArrayList
            ConnCommand = Nothing
            Dim Livello As Integer = 0
            ' Same mapping as in the list search: levels 1..3 pick the matching plan number,
            ' and any other value leaves Livello at 0.
            Select Case LivelloRiclassificato
                Case 1
                    Livello = PianoRicl1
                Case 2
                    Livello = PianoRicl2
                Case 3
                    Livello = PianoRicl3
            End Select
            Dim Sql As String
            ' Counts direct children in the requested section only. A non-zero count is enough
            ' to answer True without walking the hierarchy.
            Sql = "SELECT COUNT(*) FROM vl_contiriepge " &
                       "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            If VisualSoloAttivi <> False Then Sql &= " AND (STATO IS NULL OR STATO='')"
            ' A null parent code is turned into an empty string, so it matches only children
            ' whose CODCONTORIEPPADRE is empty.
            Sql &= " AND CODCONTORIEPPADRE='" & Utility.ValidateString(If(CodContoRiepPadre, ""), MatchType.Stringa) & "'"
            Sql &= " AND  SEZCONTO=" & SezConto

            If LivelloRiclassificato = 0 Then
                Sql &= " AND LIVELLORICL=0"
            Else
                Sql &= " AND PIANO=" & Livello
                If Livello = 0 Then
                    Sql &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                Else
                    Sql &= " AND LIVELLORICL=" & LivelloRiclassificato
                End If
            End If

            If DBdataTran Is Nothing Then
                ConnCommand = New OdbcCommand(Sql, DBdata)
            Else
                ConnCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Result = ConnCommand.ExecuteScalar

            ' Null or zero means no direct child in this section. The -1 children are then
            ' explored below.
            If (Result IsNot Nothing AndAlso Not Result Is DBNull.Value) And Not Result = 0 Then
                PresenzaContiRiepFigliDaSezConto = True
                Exit Function
            End If

            Sql = "SELECT CODICE FROM vl_contiriepge " &
                        "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            If VisualSoloAttivi <> False Then Sql &= " AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CODCONTORIEPPADRE='" & Utility.ValidateString(If(CodContoRiepPadre, ""), MatchType.Stringa) & "'"
            ' Children whose SEZCONTO is -1 are not counted by the first query. This second
            ' query lists them so the loop below can search their own children for the
            ' requested section.
            Sql &= " AND SEZCONTO=" & -1

            If LivelloRiclassificato = 0 Then
                Sql &= " AND LIVELLORICL=0"
            Else
                Sql &= " AND PIANO=" & Livello
                If Livello = 0 Then
                    Sql &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                Else
                    Sql &= " AND LIVELLORICL=" & LivelloRiclassificato
                End If
            End If

            If DBdataTran Is Nothing Then
                ConnCommand = New OdbcCommand(Sql, DBdata)
            Else
                ConnCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim MyDA As OdbcDataAdapter
            Dim MyDT As DataTable
            MyDT = New DataTable

            MyDA = New OdbcDataAdapter(ConnCommand)
            MyDA.Fill(MyDT)
            For Each row In MyDT.Rows
                ' Recursion keeps the same section, level and plan numbers and shares the
                ' connection and transaction. The search stops at the first descendant found,
                ' and it ends when a level has no -1 children left to explore.
                If PresenzaContiRiepFigliDaSezConto(DBdata, DBdataTran, (row("CODICE") & "").trim, VisualSoloAttivi, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3) Then
                    PresenzaContiRiepFigliDaSezConto = True
                    Exit Function
                End If
            Next

            PresenzaContiRiepFigliDaSezConto = False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors at any depth are logged and turned into False. A failure deep in the
            ' hierarchy is therefore indistinguishable from having no children.
            PresenzaContiRiepFigliDaSezConto = False
        End Try
    End Function
    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio rispetto al padre specificato
    ''' </summary>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="Piano">Piano di riferimento della ricerca</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno (True --> cerca solo conti attivi, False --> cerca tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto</param>
    ''' <param name="LivelloRiclassificato">Piano rilassificato del conto</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigliDaPianoSezConto(ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As Boolean

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            PresenzaContiRiepFigliDaPianoSezConto = PresenzaContiRiepFigliDaPianoSezConto(DBData, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi, SezConto, LivelloRiclassificato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaContiRiepFigliDaPianoSezConto = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio rispetto al padre specificato
    ''' </summary>
    ''' <param name="DBdata">DB cui si vuole effettuare il controllo</param>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="Piano">Piano di riferimento della ricerca</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno (True --> cerca solo conti attivi, False --> cerca tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto</param>
    ''' <param name="LivelloRiclassificato">Piano rilassificato del conto</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigliDaPianoSezConto(ByRef DBdata As OdbcConnection, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As Boolean

        Try

            PresenzaContiRiepFigliDaPianoSezConto = PresenzaContiRiepFigliDaPianoSezConto(DBdata, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi, SezConto, LivelloRiclassificato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaContiRiepFigliDaPianoSezConto = False
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio rispetto al padre specificato
    ''' </summary>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="Piano">Piano di riferimento della ricerca</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno (True --> cerca solo conti attivi, False --> cerca tutti i conti)</param>
    ''' <param name="SezConto">Sezione del conto</param>
    ''' <param name="LivelloRiclassificato">Piano rilassificato del conto</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigliDaPianoSezConto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As Boolean

        ' Same recursive check as the level-based variant, but the plan filter depends on
        ' Piano instead of configured plan numbers.
        Dim ListaPadriTrovati As ArrayList
        Dim Result As Object
        Dim ConnCommand As OdbcCommand
        Try
            ListaPadriTrovati = New ArrayList
            ConnCommand = Nothing
            Dim Sql As String
            Sql = "SELECT COUNT(*) FROM vl_contiriepge " &
                       "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            If VisualSoloAttivi <> False Then Sql &= " AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CODCONTORIEPPADRE='" & Utility.ValidateString(If(CodContoRiepPadre, ""), MatchType.Stringa) & "'"
            Sql &= " AND  SEZCONTO=" & SezConto
            If Piano = 0 Then
                If LivelloRiclassificato = 0 Then
                    Sql &= " AND LIVELLORICL=0"
                Else
                    Sql &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                End If
            Else
                ' With a non-zero Piano, only the level column being filled is required. PIANO
                ' itself is not part of the filter in this overload.
                Sql &= " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>''"
            End If
            If DBdataTran Is Nothing Then
                ConnCommand = New OdbcCommand(Sql, DBdata)
            Else
                ConnCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Result = ConnCommand.ExecuteScalar

            ' A non-zero count ends the search at the first level.
            If (Result IsNot Nothing AndAlso Not Result Is DBNull.Value) And Not Result = 0 Then
                PresenzaContiRiepFigliDaPianoSezConto = True
                Exit Function
            End If

            Sql = "SELECT CODICE FROM vl_contiriepge " &
                        "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            If VisualSoloAttivi <> False Then Sql &= " AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CODCONTORIEPPADRE='" & Utility.ValidateString(If(CodContoRiepPadre, ""), MatchType.Stringa) & "'"
            ' As in the level-based search, only children with SEZCONTO -1 are descended into.
            ' Their descendants may still belong to the requested section.
            Sql &= " AND SEZCONTO=" & -1

            If Piano = 0 Then
                If LivelloRiclassificato = 0 Then
                    Sql &= " AND LIVELLORICL=0"
                Else
                    Sql &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                End If
            Else
                Sql &= " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>''"
            End If
            If DBdataTran Is Nothing Then
                ConnCommand = New OdbcCommand(Sql, DBdata)
            Else
                ConnCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim MyDA As OdbcDataAdapter
            Dim MyDT As DataTable
            MyDT = New DataTable

            MyDA = New OdbcDataAdapter(ConnCommand)
            MyDA.Fill(MyDT)
            For Each row In MyDT.Rows
                ' Recursion keeps the same Piano, section and level. It returns True at the
                ' first match, so the rest of the list is not visited.
                If PresenzaContiRiepFigliDaPianoSezConto(DBdata, DBdataTran, (row("CODICE") & "").trim, Piano, VisualSoloAttivi, SezConto, LivelloRiclassificato) Then
                    PresenzaContiRiepFigliDaPianoSezConto = True
                    Exit Function
                End If
            Next

            PresenzaContiRiepFigliDaPianoSezConto = False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaContiRiepFigliDaPianoSezConto = False
        End Try
    End Function
    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio rispetto al padre specificato
    ''' </summary>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="Piano">Piano di riferimento della ricerca</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno (True --> cerca solo conti attivi, False --> cerca tutti i conti)</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigli(ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean) As Boolean

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Presenza As Boolean
            Presenza = PresenzaContiRiepFigli(DBData, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi)

            ' Closing here lets Finally skip the close on the normal path. Finally still
            ' closes the connection if the call throws.
            DBData.Close()

            Return Presenza

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla la presenza del conto riepilogo figlio rispetto al padre specificato
    ''' </summary>
    ''' <param name="DBdata">DB cui si vuole effettuare il controllo</param>
    ''' <param name="CodContoRiepPadre">Codice conto riepilogo padre</param>
    ''' <param name="Piano">Piano di riferimento della ricerca</param>
    ''' <param name="VisualSoloAttivi">Flag che indica se filtrare i conti solo attivi o meno (True --> cerca solo conti attivi, False --> cerca tutti i conti)</param>
    ''' <returns>Booleano che indica la presenza del riepilogo figlio</returns>
    ''' <remarks></remarks>
    Public Function PresenzaContiRiepFigli(ByRef DBdata As OdbcConnection, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean) As Boolean

        Try

            ' Delegates with no transaction. Errors are logged and reported as False.
            Return PresenzaContiRiepFigli(DBdata, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
        Exit Function
    End Function

End Class
