' Writes the packaging rows of a sales order line into dt_ordven_rows_imb and raises committed
' stock for the packaging components. A group is stored as one header row with an empty component
' code plus one row per component, and all of them carry the same CHIAVEIMBALLO.
' InserisciGruppoImballiRigaOrdine works out the group count and the per-component quantities. It
' then calls the private InserisciImballoRigaOrdine for each row, which writes the row through
' InserisciImballoRigaOrdine_Dati and then updates stock through FunzioniMagazzino.
' InserisciComponenteImballoRigaOrdine adds one component to an existing group through its header
' row, and ModificaGruppoImballiRigaOrdine deletes a group's rows and rebuilds them. Overloads
' without a connection open their own transaction and commit or roll back; overloads that take
' DBdata and DBdataTran leave that to the caller, and failures are logged and returned as False or
' -1 instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Linq

Partial Public Class FunzioniOrdiniVendita

#Region "Gestione Imballi"


#Region "Righe Ordine - Imballi"

    ''' <summary>
    ''' Aggiorna tutte le giacenze del componente del gruppo di imballi interessato e in automatico aggiorna la giacenza del gruppi di imballi stesso
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="chiaveRigaOrdine"></param>
    ''' <param name="chiaveOrdine"></param>
    ''' <param name="CodiceGruppoImballi"></param>
    ''' <param name="QuantitaAssegnata"></param>
    ''' <param name="ModalitaUtilizzo"></param>
    ''' <returns></returns>
    Public Function InserisciGruppoImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal chiaveRigaOrdine As Integer, _
                                                   ByVal chiaveOrdine As Integer, _
                                                   CodiceGruppoImballi As String, _
                                                   ByVal QuantitaAssegnata As Decimal, _
                                                   ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                   ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, _
                                                   ByVal dataFabbisogno As Integer,
                                                   ByVal objCausaleVen As FunzioniAnagrafiche.CausaleVendita) As Boolean

        ' Any exception, including a division by zero from a zero capacity, is logged and turned
        ' into False. Rows inserted before the failure are still in the caller's transaction, so
        ' the caller must roll it back.
        Try

            ' Helpers built from the current Login; they read group master data and product data
            ' inside the same transaction.
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)

            ' The company parameter MAGAZZINOPRINCIPALE is the fallback picking warehouse.
            ' Appending "" turns a Nothing value into an empty string, so a missing or blank value
            ' throws before any row is written.
            Dim MagazzinoPrelievoDefault As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                MagazzinoPrelievoDefault = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            Else
                Throw New Exception("er_MAGAZZINOPRINCIPALE")
            End If

            ' The group key is the highest CHIAVEIMBALLO in the table plus one, or 1 when the
            ' table is empty. It is read once, so the header row and every component row of this
            ' call share it.
            Dim chiaveImballoRigaOrdine As Integer = 1

            Dim queryS As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ordven_rows_imb"
            Dim cmd As OdbcCommand = New OdbcCommand(queryS, DBdata, DBdataTran)
            ' On an empty table MAX returns DBNull, and appending "" turns it into "", so the key
            ' stays 1.
            Dim newChiave As String = cmd.ExecuteScalar() & ""
            If newChiave.Trim <> "" Then
                chiaveImballoRigaOrdine = Integer.Parse(newChiave) + 1
            End If


            'ForzaQuantitaGruppoImballi = 0 quantita calcolata dalla funzione InserisciImballoRigaOrdine()
            'ForzaQuantitaGruppoImballi > 0 la quantita di gruppo imballi da inserire viene forzata dal codice chiamante

            Dim objGruppoImballi As FunzioniAnagrafiche.GruppoImballi = objFunzioniAnagrafiche.RecuperaGruppoImballi(DBdata, DBdataTran, CodiceGruppoImballi)
            ' An empty Codice is how RecuperaGruppoImballi signals that the group code was not
            ' found.
            If (objGruppoImballi.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaGruppoImballi")
            End If
            ' The group count is the assigned quantity divided by the group capacity, rounded up.
            ' For example, 250 pieces with a capacity of 100 gives 2.5, which becomes 3 groups. A
            ' capacity of 0 throws, and the method returns False.
            Dim quantitaGruppoImballi As Decimal = Math.Ceiling(Decimal.Divide(QuantitaAssegnata, objGruppoImballi.Capacita))

            ' When ForzaQuantitaGruppoImballi is greater than 0, the caller's count replaces the
            ' computed one; 0 or a negative value keeps the computed count.
            If ForzaQuantitaGruppoImballi > 0 Then
                quantitaGruppoImballi = ForzaQuantitaGruppoImballi
            End If

            ' Header row: the component code, warehouse and UM are empty and ScaricoComponente is
            ' NonGestito, so InserisciImballoRigaOrdine writes the row but does not touch stock.
            ' Its capacity is the group capacity and its quantity is the group count.
            Dim chiaveImballo As Integer = InserisciImballoRigaOrdine(DBdata, DBdataTran, chiaveRigaOrdine, chiaveOrdine, chiaveImballoRigaOrdine, objGruppoImballi.Codice, "", "", "", quantitaGruppoImballi, objGruppoImballi.Capacita, QuantitaAssegnata, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito, ModalitaUtilizzo, dataFabbisogno, objCausaleVen)

            If chiaveImballo <= 0 Then Throw New Exception("er_InserisciImballoRigaOrdine")


            ' Components come from the group master data, not from rows already stored for the
            ' order line.
            Dim objComponentiGruppoImballi As ArrayList = objFunzioniAnagrafiche.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, objGruppoImballi.Codice)

            For Each objComponenteGruppoImballi As FunzioniAnagrafiche.ComponenteGruppoImballi In objComponentiGruppoImballi
                ' A component whose product cannot be found aborts the whole group, leaving the
                ' header row written but uncommitted.
                Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, objComponenteGruppoImballi.Componente, False, False)
                If (objProdotto.Codice & "").Trim = "" Then
                    Throw New Exception("er_ProdottoComponente")
                End If

                ' The product's own default picking warehouse, when set, takes precedence over the
                ' company main warehouse.
                Dim MagazzinoPrelievo As String = MagazzinoPrelievoDefault

                If (objProdotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    MagazzinoPrelievo = objProdotto.MagazzinoPrelievoDefault
                End If

                ' The component count is the assigned quantity divided by the component's own
                ' capacity, not the group capacity. For example, 250 with a component capacity of
                ' 50 gives 5. This value is not rounded unless a rounding multiple is set.
                Dim QuantitaComponenti As Decimal = Decimal.Divide(QuantitaAssegnata, objComponenteGruppoImballi.CapacitaComponente)

                'Nel caso sia stato impostato un multiplo di arrotondamento, lo applica automaticamente
                If objComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                    ' Rounds up to the next multiple. For example, 5.2 with a multiple of 2 has a
                    ' remainder of 1.2, so the result is Truncate(2.6) × 2 + 2 = 6. An exact 6 has
                    ' no remainder and stays at Truncate(3) × 2 = 6.
                    If QuantitaComponenti Mod objComponenteGruppoImballi.MultiploArrotondamento > 0 Then
                        QuantitaComponenti = (Math.Truncate(QuantitaComponenti / objComponenteGruppoImballi.MultiploArrotondamento) * objComponenteGruppoImballi.MultiploArrotondamento) + objComponenteGruppoImballi.MultiploArrotondamento
                    Else
                        QuantitaComponenti = Math.Truncate(QuantitaComponenti / objComponenteGruppoImballi.MultiploArrotondamento) * objComponenteGruppoImballi.MultiploArrotondamento
                    End If
                End If

                ' With a forced group count, an external component whose capacity equals the group
                ' capacity gets exactly the forced count. For example, forcing 4 yields 4 such
                ' components, whatever the division and rounding produced.
                If ForzaQuantitaGruppoImballi > 0 AndAlso objGruppoImballi.Capacita = objComponenteGruppoImballi.CapacitaComponente AndAlso objComponenteGruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
                    QuantitaComponenti = quantitaGruppoImballi
                End If

                ' Each component row reuses the header's CHIAVEIMBALLO and passes its discharge
                ' mode. A component row therefore raises stock unless its ScaricoComponente is
                ' NonGestito.
                chiaveImballo = InserisciImballoRigaOrdine(DBdata, DBdataTran, chiaveRigaOrdine, chiaveOrdine, chiaveImballoRigaOrdine, objComponenteGruppoImballi.CodiceGruppoImballi, objComponenteGruppoImballi.Componente, MagazzinoPrelievo, objProdotto.UnitaMisura, QuantitaComponenti, objComponenteGruppoImballi.CapacitaComponente, QuantitaAssegnata, objComponenteGruppoImballi.ScaricoComponente, objComponenteGruppoImballi.MultiploArrotondamento, objComponenteGruppoImballi.TipoComponente, ModalitaUtilizzo, dataFabbisogno, objCausaleVen)
                If chiaveImballo <= 0 Then Throw New Exception("er_InserisciImballoRigaOrdine")
            Next objComponenteGruppoImballi

            ' True is reached only after the header and every listed component have been inserted;
            ' a group with no components yields just the header.
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Contemporaneamente inserisce le giacenza necessarie per il gruppo di imballi 
    ''' </summary>
    ''' <param name="ChiaveGruppoImballi"></param>
    ''' <param name="CodiceComponente"></param>
    ''' <param name="Magazzino"></param>
    ''' <param name="QuantitaComponenteImb"></param>
    ''' <param name="ScaricoComponente"></param>
    ''' <param name="TipoComponente"></param>
    ''' <returns></returns>
    Public Function InserisciComponenteImballoRigaOrdine(ByVal ChiaveGruppoImballi As Integer, ByVal CodiceComponente As String, ByVal Magazzino As String, _
                                           ByVal QuantitaComponenteImb As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        ' Standalone version: it opens its own connection from Login.DBAziendaString and commits
        ' only when the transactional overload returns a key greater than 0.
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' Calls the overload that takes a connection and transaction, so that the row insert
            ' and the stock update commit or roll back together.
            Dim Chiave As Integer = InserisciComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveGruppoImballi, CodiceComponente, Magazzino, QuantitaComponenteImb, ScaricoComponente, TipoComponente)
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciComponenteImballoRigaOrdine")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return Chiave

        Catch ex As Exception

            ' DBdataTran is still Nothing if the failure happened while opening the connection,
            ' and then there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally

            ' Closes the connection on the error path; on success it was already closed right
            ' after the commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Adds one component to a group that already exists on an order line, inside the caller's
    ''' transaction, and returns the new row key or -1. The order line, order, group key, assigned
    ''' quantity, usage mode and requirement date are all copied from the group's header row.
    ''' </summary>
    Public Function InserisciComponenteImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGruppoImballi As Integer, ByVal CodiceComponente As String, ByVal Magazzino As String, _
                                                         ByVal QuantitaComponenteImb As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer

        Try
            Dim objImballo As ImballoRigaOrdine = Nothing

            ' The header row is the first row of the group with a blank component code; the loop
            ' stops at the first match.
            Dim objComponentiGruppoImballi As ArrayList = RecuperaListaComponentiImballoRigaOrdine(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each objComponenteImballo As ImballoRigaOrdine In objComponentiGruppoImballi
                If objImballo.Chiave <= 0 AndAlso (objComponenteImballo.CodiceComponente & "").Trim = "" Then
                    objImballo = objComponenteImballo
                    Exit For
                End If
            Next objComponenteImballo
            ' Without a header row there is nothing to attach the component to, so nothing is
            ' written.
            If objImballo.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")

            ' Bisogna ricavare la quantità Gruppo di imballi suo calcolo è = QA / Q1

            Dim QuantitaGruppiImballi As Decimal = Decimal.Divide(objImballo.QuantitaAssegnata, QuantitaComponenteImb)

            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceComponente, False, False)
            If (objProdotto.Codice & "").Trim = "" Then
                Throw New Exception("er_ProdottoComponente")
            End If

            ' The order line is read only to find its sale reason, which decides which
            ' committed-stock figure InserisciImballoRigaOrdine updates.
            Dim objRigaOrdine As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, objImballo.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaOrdine.Chiave <= 0 Then
                Throw New Exception("er_objRigaOrd_" & objImballo.ChiaveRigaOrdine)
            End If

            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, objRigaOrdine.CausaleVendita)
            If (objCausaleVen.Codice & "").Trim = "" Then
                Throw New Exception("er_objCausaleVen_" & objRigaOrdine.CausaleVendita)
            End If

            ' An empty warehouse argument falls back first to MAGAZZINOPRINCIPALE, then to the
            ' product's default warehouse. Here the company parameter must exist even when the
            ' product supplies its own warehouse, otherwise the call throws.
            If (Magazzino & "").Trim = "" Then
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    Magazzino = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                Else
                    Throw New Exception("er_MAGAZZINOPRINCIPALE")
                End If
                If (objProdotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    Magazzino = objProdotto.MagazzinoPrelievoDefault
                End If
            End If

            ' The component quantity given by the caller is stored as QuantitaImballi. The derived
            ' group count, assigned quantity divided by component quantity, goes into the capacity
            ' column; for example, 250 / 5 = 50. A component quantity of 0 throws and returns -1.
            ' The rounding multiple is stored as 1.
            Dim chiaveImballo As Integer = InserisciImballoRigaOrdine(DBdata, DBdataTran, objImballo.ChiaveRigaOrdine, objImballo.ChiaveOrdine, objImballo.ChiaveImballo, objImballo.CodiceGruppoImballi, CodiceComponente, Magazzino, objProdotto.UnitaMisura, QuantitaComponenteImb, QuantitaGruppiImballi, objImballo.QuantitaAssegnata, ScaricoComponente, 1, TipoComponente, objImballo.ModalitaUtilizzo, objImballo.DataFabbisogno, objCausaleVen)
            If chiaveImballo <= 0 Then Throw New Exception("er_InserisciImballoRigaOrdine_Dati")

            Return chiaveImballo

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

    'Funzione utilizzata per creare la riga dell'imballo specificato.
    #Region "Per inserire tutto assieme"

    ''' <summary>
    ''' Writes one packaging row and then, for component rows with a managed discharge mode, adds
    ''' QuantitaImballi to the committed stock of the component in the given warehouse. It returns
    ''' the new CHIAVE, or -1 on failure.
    ''' </summary>
    Private Function InserisciImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, _
                                                   ByVal ChiaveImballo As Integer, ByVal CodiceGruppoImballi As String, _
                                                   ByVal CodiceComponente As String, ByVal Magazzino As String, _
                                                   ByVal UM As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, _
                                                   ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, _
                                                   ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, _
                                                   ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal DataFabbisogno As Integer,
                                                   ByVal objCausaleVen As FunzioniAnagrafiche.CausaleVendita) As Integer

        ' QuantitaUtilizzata starts at 0 and Saldato at False for every new row.
        Try

            ' Nuova Procedura Inserisce i dati:

            Dim chiaveImballoRigaOrdine As Integer = InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, ChiaveImballo, CodiceGruppoImballi, CodiceComponente, Magazzino, UM, QuantitaImballi, CapacitaImballo, QuantitaAssegnata, ScaricoComponente, MultiploArrotondamento, TipoComponente, 0, False, ModalitaUtilizzo, DataFabbisogno)

            ' A key of 0 also counts as failure; InserisciImballoRigaOrdine_Dati returns 0 when
            ' the key lookup finds nothing.
            If chiaveImballoRigaOrdine <= 0 Then Throw New Exception("er_InserisciImballoRigaOrdine_Dati")


            ' Header rows (empty component code) and components marked NonGestito are recorded
            ' without any stock movement.
            If (CodiceComponente & "").Trim <> "" AndAlso ScaricoComponente <> FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito Then
                Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
                ' Lines whose sale reason is of type ProgrammaVendite raise the
                ' ImpegnataPerProgOrdClie quantity; every other type raises
                ' ImpegnataPerOrdineCliente.
                If objCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                    ' Aggiorna GMO
                    If Not objFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, CodiceComponente, QuantitaImballi, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProgOrdClie, False, 0) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                Else
                    ' Aggiorna GIO
                    If Not objFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, CodiceComponente, QuantitaImballi, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerOrdineCliente, False, 0) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If
            End If


            Return chiaveImballoRigaOrdine

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Inserisce i dati relativi agli imballi associati alla riga di ordine.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRigaOrdine"></param>
    ''' <param name="ChiaveImballo"></param>
    ''' <param name="CodiceGruppoImballi"></param>
    ''' <param name="CodiceComponente"></param>
    ''' <param name="Magazzino"></param>
    ''' <param name="UM"></param>
    ''' <param name="QuantitaImballi"></param>
    ''' <param name="CapacitaImballo"></param>
    ''' <param name="QuantitaAssegnata"></param>
    ''' <param name="ScaricoComponente"></param>
    ''' <param name="MultiploArrotondamento"></param>
    ''' <param name="TipoComponente"></param>
    ''' <param name="QuantitaUtilizzata"></param>
    ''' <param name="Saldato"></param>
    ''' <returns></returns>
    Private Function InserisciImballoRigaOrdine_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, _
                                       ByVal ChiaveImballo As Integer, ByVal CodiceGruppoImballi As String, _
                                       ByVal CodiceComponente As String, ByVal Magazzino As String, _
                                       ByVal UM As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, _
                                       ByVal QuantitaAssegnata As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, _
                                       ByVal MultiploArrotondamento As Integer, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, _
                                       ByVal QuantitaUtilizzata As Decimal, ByVal Saldato As Boolean, _
                                       ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal DataFabbisogno As Integer) As Integer

        ' Failures are logged and returned as -1; the INSERT may already have run inside the
        ' caller's transaction.
        Try

            Dim query As String

            ' The column list and the VALUES list below are built in the same order, so a column
            ' added here must also be added to VALUES at the matching position.
            query = "INSERT INTO dt_ordven_rows_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            query &= "CHIAVE,CHIAVERIGAORDINE,CHIAVEORDINE,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI,CODICECOMPONENTE,MAGAZZINO,UM,QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,"
            query &= "SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE,QUANTITAUTILIZZATA,SALDATO,MODALITAUTILIZZO,DATAFABBISOGNO)"
            ' INUSE is written as 0, PRGINUSE and STATO as empty strings, and PWDATA takes the
            ' database's current timestamp. The four ? placeholders are filled by the first four
            ' parameters added below.
            query &= " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' CHIAVE is computed inside the INSERT as the highest existing CHIAVE plus one, or 1
            ' on an empty table.
            query &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_rows_imb AS NEWK),"
            ' Integer keys are appended as literals; only the text values use placeholders.
            query &= ChiaveRigaOrdine & ","
            query &= ChiaveOrdine & ","
            query &= ChiaveImballo & ","
            query &= "?,"
            query &= "?,"
            query &= "?,"
            query &= "?,"
            ' Decimals are rounded to 6 places and any comma is turned into a dot. Under a culture
            ' with a decimal comma, 2.5 formats as "2,5" and becomes the SQL literal 2.5.
            query &= Math.Round(QuantitaImballi, 6).ToString.Replace(",", ".") & ","
            query &= Math.Round(CapacitaImballo, 6).ToString.Replace(",", ".") & ","
            query &= Math.Round(QuantitaAssegnata, 6).ToString.Replace(",", ".") & ","

            ' Enum values are stored as one-letter codes: N, V and S. A value not listed here
            ' appends nothing, which leaves VALUES one item short, so the insert fails and -1 is
            ' returned.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    query &= "'N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    query &= "'V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    query &= "'S',"
            End Select

            ' The rounding multiple is stored as an integer literal; rows passed 0 from callers
            ' had no rounding applied.
            query &= MultiploArrotondamento & ","


            ' The component type is stored as N (not managed), E (Esterno) or I (Interno).
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    query &= "'N',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    query &= "'E',"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    query &= "'I',"
            End Select

            query &= Math.Round(QuantitaUtilizzata, 6).ToString.Replace(",", ".") & ","
            ' Saldato is stored as the text 'true' or 'false' in lower case.
            query &= "'" & Saldato.ToString.ToLower & "',"

            ' The usage mode is stored as one letter; PerVenditaProduz maps to Z and
            ' PerContoLavoroProduz maps to C.
            Select Case ModalitaUtilizzo
                Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita
                    query &= "'V',"
                Case FunzioniProdotti.ModalitaUtilizzoImballo.PerProduzione
                    query &= "'P',"
                Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoro
                    query &= "'T',"
                Case FunzioniProdotti.ModalitaUtilizzoImballo.PerFornitura
                    query &= "'F',"
                Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz
                    query &= "'Z',"
                Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoroProduz
                    query &= "'C',"
                Case FunzioniProdotti.ModalitaUtilizzoImballo.PerAll
                    query &= "'A',"
            End Select

            ' DataFabbisogno is an integer and closes the VALUES list.
            query &= DataFabbisogno & ")"


            Dim cmd As OdbcCommand = New OdbcCommand(query, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by name. These eight parameters must be
            ' added in the order their placeholders appear: USERINUSE, PWUTENTE, PWPROGRAMMA and
            ' DITTA first, then group code, component code, warehouse and UM.
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CODICEGRUPPOIMBALLI", CodiceGruppoImballi & "")
            cmd.Parameters.AddWithValue("@CODICECOMPONENTE", CodiceComponente & "")
            cmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            cmd.Parameters.AddWithValue("@UM", UM & "")

            ' Anything other than exactly one inserted row is treated as failure.
            If cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_InserisciImballoRigaOrdine")
            End If

            Dim newChiave As Integer = 0
            ' The new key is read back as the highest CHIAVE written with this session's
            ' USERINUSE. Inside the same transaction that is the row just inserted. No match
            ' leaves the key at 0, which callers treat as failure.
            query = "SELECT MAX(CHIAVE) FROM dt_ordven_rows_imb WHERE USERINUSE=?"
            cmd = New OdbcCommand(query, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim chiaveStr As String = cmd.ExecuteScalar & ""
            If chiaveStr <> "" Then newChiave = Integer.Parse(chiaveStr)

            Return newChiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try

    End Function


#End Region


    ''' <summary>
    ''' Standalone version of the group rebuild: it runs in its own transaction, so the deletions
    ''' and the re-insertion commit together or are all rolled back.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaOrdine(ByVal ChiaveGruppoImballi As Integer, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo) As Boolean

        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()


            If Not ModificaGruppoImballiRigaOrdine(DBdata, DBdataTran, ChiaveGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, ModalitaUtilizzo) Then
                Throw New Exception("er_ModificaGruppoImballiRigaOrdine")
            End If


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
    ''' Rebuilds a group on an order line with a new assigned quantity. Every stored row of the
    ''' group is deleted, then InserisciGruppoImballiRigaOrdine recreates the header and the
    ''' master-data components. The recreated rows get a new CHIAVEIMBALLO taken from the table
    ''' maximum.
    ''' </summary>
    Public Function ModificaGruppoImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGruppoImballi As Integer, ByVal QuantitaAssegnata As Decimal, ByVal ForzaQuantitaGruppoImballi As Decimal, ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo) As Boolean

        Try
            Dim objImballo As ImballoRigaOrdine = Nothing

            Dim objComponentiGruppoImballi As ArrayList = RecuperaListaComponentiImballoRigaOrdine(DBdata, DBdataTran, ChiaveGruppoImballi)
            For Each objComponenteImballo As ImballoRigaOrdine In objComponentiGruppoImballi
                ' Unlike the insert overload, this loop does not stop at the header, because every
                ' row, header included, must be deleted.
                If objImballo.Chiave <= 0 AndAlso (objComponenteImballo.CodiceComponente & "").Trim = "" Then
                    objImballo = objComponenteImballo
                End If
                ' Any row that cannot be deleted aborts the rebuild and returns False, leaving the
                ' rollback to the transaction owner.
                If Not EliminaComponenteImballoRigaOrdine(DBdata, DBdataTran, objComponenteImballo.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaOrdine_" & objComponenteImballo.Chiave)
            Next objComponenteImballo

            ' When no header row was found, the rows are still deleted, nothing is re-inserted,
            ' and the method returns True.
            If objImballo.ChiaveRigaOrdine > 0 Then
                Dim objRigaOrdine As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, objImballo.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If objRigaOrdine.Chiave <= 0 Then
                    Throw New Exception("er_objRigaOrd_" & objImballo.ChiaveRigaOrdine)
                End If

                Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
                Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, objRigaOrdine.CausaleVendita)
                If (objCausaleVen.Codice & "").Trim = "" Then
                    Throw New Exception("er_objCausaleVen_" & objRigaOrdine.CausaleVendita)
                End If


                ' The group code, order keys and requirement date come from the deleted header
                ' row. The quantity, forced count and usage mode come from the caller.
                If Not InserisciGruppoImballiRigaOrdine(DBdata, DBdataTran, objImballo.ChiaveRigaOrdine, objImballo.ChiaveOrdine, objImballo.CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, ModalitaUtilizzo, objImballo.DataFabbisogno, objCausaleVen) Then
                    Throw New Exception("er_InserisciGruppoImballiRigaOrdine_" & ChiaveGruppoImballi)
                End If
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Standalone version: it opens its own transaction around the overload that takes a
    ''' connection, commits only when that overload returns True, and otherwise rolls back and
    ''' returns False.
    ''' </summary>
    Public Function ModificaComponenteImballoRigaOrdine(ByVal ChiaveComponenteImballo As Integer, _
                                    ByVal Magazzino As String, _
                                    ByVal QuantitaImballi As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean

        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()


            If Not ModificaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo, Magazzino, QuantitaImballi, ScaricoComponente, TipoComponente) Then
                Throw New Exception("er_ModificaComponenteImballoRigaOrdine")
            End If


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

#End Region

#End Region 'Gestione Imballi

End Class
