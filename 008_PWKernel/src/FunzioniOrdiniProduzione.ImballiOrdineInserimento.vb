' Builds and maintains the packaging rows attached to a production order in dt_ordprz_imb. Each
' packaging group is stored as one header row (empty component code) plus one row per component,
' and all of them share one CHIAVEIMBALLO. Several operations come as a pair: the overload without
' a connection opens its own ODBC connection and transaction, calls the overload that takes DBdata
' and DBdataTran, and commits only if that call succeeds. The inner overloads never commit, so
' they can be chained inside one transaction. Recalculation picks a group and inserts it,
' insertion writes the header and then its components through InserisciImballoOrdine, and
' modification deletes a group's rows before inserting it again. Failures are logged through
' Utility.LogRecord and reported as False or -1 rather than as escaping exceptions.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Runs the recalculation in its own transaction, so the inserts done by the inner overload
    ''' either all persist or are all rolled back.
    ''' </summary>
    Public Function RicalcolaGruppoImballiOrdine(ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload reports failure by returning False, so this throw turns that
            ' result into an exception that reaches the rollback in the Catch block.
            If Not RicalcolaGruppoImballiOrdine(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_RicalcolaGruppoImballiOrdine")

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction actually exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection was already closed before Return; this closes it on every
            ' path that left through the Catch block.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chooses the first packaging of the order's product that applies to production and has a
    ''' group code, then inserts that group sized on the whole order quantity. It uses the caller's
    ''' transaction and never commits.
    ''' </summary>
    Public Function RicalcolaGruppoImballiOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer) As Boolean
        Try
            Dim ManagerProd As New FunzioniProdotti(Login)
            Dim ManagerOrdVend As New FunzioniOrdiniVendita(Login)

            Dim RigaOrdine As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the production order was not found, and nothing is
            ' inserted.
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            Dim ListaRigheOrdineVendita As List(Of FunzioniOrdiniVendita.RigaOrdine) = ManagerOrdVend.RecuperaRigheOrdineVenditaDaOrdineProduzione(DBdata, DBdataTran, RigaOrdine.Chiave, False)
            ' Nothing signals a lookup failure, while an empty list is accepted and leads to a
            ' product-level packaging lookup.
            If ListaRigheOrdineVendita Is Nothing Then Throw New Exception("er_RecuperaRigheOrdineVenditaDaOrdineProduzione_" & RigaOrdine.Chiave)

            Dim QuantitaDaProdurre As Decimal = RigaOrdine.Quantita
            Dim ImballoInserito As Boolean = False
            ' The customer code narrows the packaging lookup only when exactly one sales line
            ' feeds this production order. With zero lines or two or more, an empty string is
            ' passed instead.
            Dim ListaImballi As ArrayList = ManagerProd.RecuperaImballiProdotto(DBdata, DBdataTran, RigaOrdine.CodiceProdotto, If(ListaRigheOrdineVendita.Count = 1, ListaRigheOrdineVendita.Item(0).CodiceCliente, ""), False)
            For Each ImballoProdotto As ImballoProdotto In ListaImballi
                ' Only the production, sale-production, contract-work-production and all usage
                ' modes qualify. A packaging with a blank GruppoImballo is skipped even when its
                ' mode matches.
                If (ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerProduzione OrElse
                        ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerVenditaProduz OrElse
                        ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerContoLavoroProduz OrElse
                        ImballoProdotto.ModalitaUtilizzo = ModalitaUtilizzoImballo.PerAll) AndAlso (ImballoProdotto.GruppoImballo & "").Trim <> "" Then
                    ' A forced quantity of 0 lets InserisciGruppoImballiOrdine compute the number
                    ' of packages from the group capacity. The order's planned start date and
                    ' production line are copied onto every row.
                    If Not InserisciGruppoImballiOrdine(DBdata, DBdataTran, RigaOrdine.Chiave, ImballoProdotto.GruppoImballo, QuantitaDaProdurre, 0, RigaOrdine.DataInizioProdPrevista, RigaOrdine.LineaProduzione) Then Throw New Exception("er_InserisciGruppoImballiOrdine")
                    ImballoInserito = True
                    ' At most one group is inserted per recalculation. If no packaging qualifies,
                    ' the method still returns True without writing anything.
                    Exit For
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that wraps the transactional overload in its own connection and
    ''' transaction.
    ''' </summary>
    Public Function InserisciGruppoImballiOrdine(ChiaveOrdine As Integer, CodiceGruppoImballi As String, QuantitaAssegnata As Decimal, ForzaQuantitaGruppoImballi As Decimal, DataFabbisogno As Integer, LineaProduzione As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not InserisciGruppoImballiOrdine(DBdata, DBdataTran, ChiaveOrdine, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, DataFabbisogno, LineaProduzione) Then Throw New Exception("er_InserisciGruppoImballiOrdine")

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one group header row and then one row per component of the group, all under a newly
    ''' allocated CHIAVEIMBALLO. Any failure aborts the loop and returns False, leaving rollback to
    ''' the owner of the transaction.
    ''' </summary>
    Public Function InserisciGruppoImballiOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, CodiceGruppoImballi As String, QuantitaAssegnata As Decimal, ForzaQuantitaGruppoImballi As Decimal, DataFabbisogno As Integer, LineaProduzione As String) As Boolean
        Try
            Dim ManAnag As New FunzioniAnagrafiche(Login)
            Dim ManagerProd As New FunzioniProdotti(Login)

            Dim MagazzinoPrincipale As String = ""
            ' The main warehouse parameter must be set even when every component has its own
            ' default warehouse; otherwise nothing is inserted.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                MagazzinoPrincipale = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            Else
                Throw New Exception("er_MAGAZZINOPRINCIPALE")
            End If

            Dim GruppoImballi As FunzioniAnagrafiche.GruppoImballi = ManAnag.RecuperaGruppoImballi(DBdata,
                                                                                                   DBdataTran,
                                                                                                   CodiceGruppoImballi)
            ' The group lookup signals "not found" with an empty Codice rather than Nothing.
            If (GruppoImballi.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")

            ' The number of packages rounds up, for example 1050 assigned with capacity 100 gives
            ' 10.5, which becomes 11. A zero capacity raises a division error, which is caught and
            ' returns False.
            Dim QuantitaImballi As Decimal = Math.Ceiling(QuantitaAssegnata / GruppoImballi.Capacita)
            ' A positive forced value replaces the computed package count entirely.
            If ForzaQuantitaGruppoImballi > 0 Then QuantitaImballi = ForzaQuantitaGruppoImballi

            'Inserimento del GRUPPO IMMBALLO
            Dim ChiaveImballo As Integer = 1
            ' CHIAVEIMBALLO is the table-wide maximum plus one. On an empty table the scalar is
            ' null, the concatenation yields an empty string and the key stays 1.
            Dim sSQL As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ordprz_imb"
            Dim cmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim ris As String = cmd.ExecuteScalar & ""
            If ris.Trim <> "" Then ChiaveImballo = Integer.Parse(ris) + 1

            ' Header row: component, warehouse and unit are empty, both modes are NonGestito and
            ' the rounding multiple is 0. Because the component code is empty,
            ' InserisciImballoOrdine makes no stock change for this row.
            Dim esito As Integer = InserisciImballoOrdine(DBdata, DBdataTran, ChiaveOrdine, ChiaveImballo, GruppoImballi.Codice, "", "", "", QuantitaImballi, GruppoImballi.Capacita, QuantitaAssegnata, ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, TipoComponenteGruppoImballi.NonGestito, 0, False, DataFabbisogno, LineaProduzione)
            If esito <= 0 Then Throw New Exception("er_InserisciImballoOrdine_Dati")

            Dim ListaComponenti As ArrayList = ManAnag.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, GruppoImballi.Codice)
            For Each ComponenteGruppoImballi As ComponenteGruppoImballi In ListaComponenti
                Dim ProdottoComp As Prodotto = ManagerProd.PrelevaProdotto(DBdata, DBdataTran, ComponenteGruppoImballi.Componente, False, False)
                ' Every component must resolve to an existing product; one missing product makes
                ' the whole group insertion fail.
                If (ProdottoComp.Codice & "").Trim = "" Then Throw New Exception("er_ProdottoComponente")

                Dim MagPrelievo As String = MagazzinoPrincipale
                ' The product's default pick warehouse overrides the main warehouse when it is
                ' set.
                If (ProdottoComp.MagazzinoPrelievoDefault & "").Trim <> "" Then MagPrelievo = ProdottoComp.MagazzinoPrelievoDefault

                ' The component quantity comes from the assigned quantity, not from the rounded
                ' package count. For example, 1050 assigned with component capacity 50 gives 21.
                Dim QtaAssegnataComp As Decimal = QuantitaAssegnata / ComponenteGruppoImballi.CapacitaComponente
                If ComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                    ' Rounds up to the next multiple. For 21 with multiple 4, 21 Mod 4 = 1, so the
                    ' result is Truncate(5.25)*4+4 = 24. For 20, Mod gives 0 and the value stays
                    ' 20. A fractional value such as 10.5 with multiple 1 has remainder 0.5 and
                    ' becomes 11.
                    If QtaAssegnataComp Mod ComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                        QtaAssegnataComp = Math.Truncate(QtaAssegnataComp / ComponenteGruppoImballi.MultiploArrotondamento) * ComponenteGruppoImballi.MultiploArrotondamento + ComponenteGruppoImballi.MultiploArrotondamento
                    Else
                        QtaAssegnataComp = Math.Truncate(QtaAssegnataComp / ComponenteGruppoImballi.MultiploArrotondamento) * ComponenteGruppoImballi.MultiploArrotondamento
                    End If
                End If

                ' When the package count was forced, an external component whose capacity equals
                ' the group capacity takes the forced count, so it matches the header one for one.
                If ForzaQuantitaGruppoImballi > 0 AndAlso GruppoImballi.Capacita = ComponenteGruppoImballi.CapacitaComponente AndAlso ComponenteGruppoImballi.TipoComponente = TipoComponenteGruppoImballi.Esterno Then QtaAssegnataComp = QuantitaImballi

                ' Component rows reuse the header's ChiaveImballo and carry the group code from
                ' the component definition along with its discharge mode, rounding multiple and
                ' type.
                esito = InserisciImballoOrdine(DBdata, DBdataTran, ChiaveOrdine, ChiaveImballo, ComponenteGruppoImballi.CodiceGruppoImballi, ComponenteGruppoImballi.Componente, MagPrelievo, ProdottoComp.UnitaMisura, QtaAssegnataComp, ComponenteGruppoImballi.CapacitaComponente, QuantitaAssegnata, ComponenteGruppoImballi.ScaricoComponente, ComponenteGruppoImballi.MultiploArrotondamento, ComponenteGruppoImballi.TipoComponente, 0, False, DataFabbisogno, LineaProduzione)
                If esito <= 0 Then Throw New Exception("er_InserisciImballoOrdine_Dati")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the CHIAVE of the new component row, or -1 when any step fails and the transaction
    ''' is rolled back.
    ''' </summary>
    Public Function InserisciComponenteImballoOrdine(ChiaveGruppoImballi As Integer, CodiceComponente As String, Magazzino As String, QuantitaComponenteImb As Decimal, ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, TipoComponente As TipoComponenteGruppoImballi) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            Dim EsitoOperazione As Integer = InserisciComponenteImballoOrdine(DBdata, DBdataTran, ChiaveGruppoImballi, CodiceComponente, Magazzino, QuantitaComponenteImb, ScaricoComponente, TipoComponente)
            If EsitoOperazione <= 0 Then Throw New Exception("er_InserisciComponenteImballoOrdine")

            DBdataTran.Commit()

            DBdata.Close()
            Return EsitoOperazione

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds a single component to an existing group on an order, inheriting order key, packaging
    ''' key, group code, need date and production line from the group's header row.
    ''' </summary>
    Public Function InserisciComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveGruppoImballi As Integer, CodiceComponente As String, Magazzino As String, QuantitaComponenteImb As Decimal, ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, TipoComponente As TipoComponenteGruppoImballi) As Integer
        Try
            Dim GruppoOrdine As New ImballoOrdine
            Dim ListaComponenti As ArrayList = RecuperaListaComponentiImballoOrdine(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each ComponenteOrdine As ImballoOrdine In ListaComponenti
                ' The header is recognised as the row with an empty component code. Only the first
                ' such row is taken.
                If GruppoOrdine.Chiave <= 0 AndAlso (ComponenteOrdine.CodiceComponente & "").Trim = "" Then
                    GruppoOrdine = ComponenteOrdine
                    Exit For
                End If
            Next
            ' Without a header row the group cannot be identified, so the insert is refused.
            If GruppoOrdine.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")
            ' The value named QuantitaImballi is the group's assigned quantity per component unit.
            ' For example, 1000 assigned with 20 components gives 50, which is passed below in the
            ' capacity position while QuantitaComponenteImb goes in the package-count position. A
            ' zero QuantitaComponenteImb raises an error that is caught and returns -1.
            Dim QuantitaImballi As Decimal = GruppoOrdine.QuantitaAssegnata / QuantitaComponenteImb

            Dim ManagerProd As New FunzioniProdotti(Login)
            Dim ProdottoComp As Prodotto = ManagerProd.PrelevaProdotto(DBdata, DBdataTran, CodiceComponente, False, False)
            If (ProdottoComp.Codice & "").Trim = "" Then Throw New Exception("er_ProdottoComponente")

            ' The warehouse is resolved only when the caller passes none. In that case the main
            ' warehouse parameter must exist, and the product default then overrides it if set.
            If (Magazzino & "").Trim = "" Then
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    Magazzino = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                Else
                    Throw New Exception("er_MAGAZZINOPRINCIPALE")
                End If
                If (ProdottoComp.MagazzinoPrelievoDefault & "").Trim <> "" Then Magazzino = ProdottoComp.MagazzinoPrelievoDefault
            End If

            ' The rounding multiple is fixed at 1 for components added this way.
            Dim esito As Integer = InserisciImballoOrdine(DBdata, DBdataTran, GruppoOrdine.ChiaveOrdine, GruppoOrdine.ChiaveImballo, GruppoOrdine.CodiceGruppoImballi, CodiceComponente, Magazzino, ProdottoComp.UnitaMisura, QuantitaComponenteImb, QuantitaImballi, GruppoOrdine.QuantitaAssegnata, ScaricoComponente, 1, TipoComponente, 0, False, GruppoOrdine.DataFabbisogno, GruppoOrdine.LineaProduzione)
            If esito <= 0 Then Throw New Exception("er_InserisciImballoOrdine")

            Return esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes one packaging row and, for a component with Versamento discharge, raises that
    ''' component's stock committed for production by the row's package quantity in its warehouse.
    ''' It returns the new row's CHIAVE, or -1.
    ''' </summary>
    Public Function InserisciImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, ChiaveImballo As Integer, CodiceGruppoImballi As String, CodiceComponente As String, Magazzino As String, UM As String, QuantitaImballi As Decimal, CapacitaImballo As Decimal, QuantitaAssegnata As Decimal, ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, MultiploArrotondamento As Integer, TipoComponente As TipoComponenteGruppoImballi, QuantitaUtilizzata As Decimal, Saldato As Boolean, DataFabbisogno As Integer, LineaProduzione As String) As Integer
        Try
            Dim esito As Integer = InserisciImballoOrdine_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveImballo, CodiceGruppoImballi, CodiceComponente, Magazzino, UM, QuantitaImballi, CapacitaImballo, QuantitaAssegnata, ScaricoComponente, MultiploArrotondamento, TipoComponente, QuantitaUtilizzata, Saldato, DataFabbisogno, LineaProduzione)
            If esito <= 0 Then Throw New Exception("er_InserisciImballoOrdine_Dati")

            ' Header rows have an empty component code, so only component rows can reach the stock
            ' update, and only in Versamento mode.
            If (CodiceComponente & "").Trim <> "" AndAlso ScaricoComponente = ModalitaScaricoComponenteGruppoImballi.Versamento Then 'vado ad aggiungere la giacenza del componente relativo ai gruppi imballi per la produzione
                Dim ManagerMag As New FunzioniMagazzino(Login)
                If Not ManagerMag.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, CodiceComponente, QuantitaImballi, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            Return esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Allocates CHIAVE as the table maximum plus one inside the caller's transaction and builds a
    ''' literal INSERT. The new key is returned as the success value, and any failure returns -1.
    ''' </summary>
    Private Function InserisciImballoOrdine_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveOrdine As Integer, ChiaveImballo As Integer, CodiceGruppoImballi As String, CodiceComponente As String, Magazzino As String, UM As String, QuantitaImballi As Decimal, CapacitaImballo As Decimal, QuantitaAssegnata As Decimal, ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, MultiploArrotondamento As Integer, TipoComponente As TipoComponenteGruppoImballi, QuantitaUtilizzata As Decimal, Saldato As Boolean, DataFabbisogno As Integer, LineaProduzione As String) As Integer
        Try
            Dim Chiave As Integer = 1
            Dim sSQL As String = "Select MAX(CHIAVE) FROM dt_ordprz_imb"
            Dim cmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim ris As String = cmd.ExecuteScalar & ""
            If ris <> "" Then Chiave = Integer.Parse(ris) + 1

            sSQL = "INSERT INTO dt_ordprz_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL &= "CHIAVE,CHIAVEORDINE,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,QUANTITAIMBALLI,CAPACITAIMBALLO,"
            sSQL &= "QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE,QUANTITAUTILIZZATA,SALDATO,DATAFABBISOGNO,LINEAPRODUZIONE)"
            ' The in-use flags start cleared, with 0 and empty user and program, and STATO starts
            ' as an empty string.
            sSQL &= " VALUES(0,'','',"
            sSQL &= "CURRENT_TIMESTAMP,'" & (Login.Utente & "").Replace("'", "''") & "','" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            sSQL &= "'" & Utility.ValidateString(Login.Azienda, MatchType.GenericoConSpazi) & "','',"
            sSQL &= Chiave & ","
            sSQL &= ChiaveOrdine & ","
            sSQL &= ChiaveImballo & ","
            sSQL &= "'" & Utility.ValidateString(CodiceGruppoImballi, MatchType.GenericoConSpazi) & "',"
            sSQL &= "'" & Utility.ValidateString(CodiceComponente, MatchType.GenericoConSpazi) & "',"
            sSQL &= "'" & Utility.ValidateString(Magazzino, MatchType.GenericoConSpazi) & "',"
            sSQL &= "'" & Utility.ValidateString(UM, MatchType.GenericoConSpazi) & "',"
            ' Quantities are rounded to six decimals, and any comma produced by the culture's
            ' decimal separator is replaced with a dot for the SQL literal.
            sSQL &= Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","

            ' Each discharge mode is stored as a single letter code. A value outside these three
            ' adds nothing, so the VALUES list would no longer match the columns and the insert
            ' would throw.
            Select Case ScaricoComponente
                Case ModalitaScaricoComponenteGruppoImballi.NonGestito
                    sSQL &= "'N',"
                Case ModalitaScaricoComponenteGruppoImballi.Versamento
                    sSQL &= "'V',"
                Case ModalitaScaricoComponenteGruppoImballi.Spedizione
                    sSQL &= "'S',"
            End Select
            sSQL &= MultiploArrotondamento & ","

            ' The component type is mapped to a single letter in the same way as the discharge
            ' mode.
            Select Case TipoComponente
                Case TipoComponenteGruppoImballi.NonGestito
                    sSQL &= "'N',"
                Case TipoComponenteGruppoImballi.Esterno
                    sSQL &= "'E',"
                Case TipoComponenteGruppoImballi.Interno
                    sSQL &= "'I',"
            End Select
            sSQL &= Math.Round(QuantitaUtilizzata, 6).ToString.Replace(",", ".") & ","
            ' The Boolean is stored as the lowercase text true or false.
            sSQL &= "'" & Saldato.ToString.ToLower & "',"
            sSQL &= DataFabbisogno & ","
            sSQL &= "'" & (LineaProduzione & "").Replace("'", "''") & "')"
            cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)

            ' Exactly one inserted row counts as success; any other count is treated as a failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciImballoOrdine_Dati")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for resizing a group; the delete and reinsert happen in one
    ''' transaction, so a failed reinsert also undoes the deletions.
    ''' </summary>
    Public Function ModificaGruppoImballiOrdine(ChiaveGruppoImballi As Integer, QuantitaAssegnata As Decimal, ForzaQuantitaGruppoImballi As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaGruppoImballiOrdine(DBdata, DBdataTran, ChiaveGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi) Then Throw New Exception("er_ModificaGruppoImballiOrdine")

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Resizes a group by deleting every row that shares its packaging key, header and components
    ''' alike, then inserting the group again from its definition with the new quantity. The rows
    ''' therefore receive a new CHIAVEIMBALLO and fresh CHIAVE values.
    ''' </summary>
    Public Function ModificaGruppoImballiOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveGruppoImballi As Integer, QuantitaAssegnata As Decimal, ForzaQuantitaGruppoImballi As Decimal) As Boolean
        Try

            Dim Gruppo As New ImballoOrdine
            Dim ListaComponenti As ArrayList = RecuperaListaComponentiImballoOrdine(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each ComponenteOrdine As ImballoOrdine In ListaComponenti
                ' The header is captured before its row is deleted, because its order key, group
                ' code, need date and line are needed for the reinsert.
                If Gruppo.Chiave <= 0 AndAlso (ComponenteOrdine.CodiceComponente & "").Trim = "" Then Gruppo = ComponenteOrdine
                If Not EliminaComponenteImballoOrdine(DBdata, DBdataTran, ComponenteOrdine.Chiave) Then Throw New Exception("er_EliminaComponenteImballoOrdine")
            Next

            ' Components are rebuilt from the group definition, so any component that was added or
            ' edited individually on the order is not carried over.
            If Not InserisciGruppoImballiOrdine(DBdata, DBdataTran, Gruppo.ChiaveOrdine, Gruppo.CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, Gruppo.DataFabbisogno, Gruppo.LineaProduzione) Then Throw New Exception("er_InserisciGruppoImballiOrdine")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that delegates to the overload taking a connection and transaction,
    ''' committing only when that overload succeeds.
    ''' </summary>
    Public Function ModificaComponenteImballoOrdine(ChiaveComponenteImballo As Integer, Magazzino As String, QuantitaImballi As Decimal, ScaricoComponente As ModalitaScaricoComponenteGruppoImballi, TipoComponente As TipoComponenteGruppoImballi, MultiploArrotondamento As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo, Magazzino, QuantitaImballi, ScaricoComponente, TipoComponente, MultiploArrotondamento) Then Throw New Exception("er_ModificaComponenteImballoOrdine")

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
