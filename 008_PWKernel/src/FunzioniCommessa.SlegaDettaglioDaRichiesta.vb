' Detaches a job-order detail from a purchase request by walking every link row recorded for the
' request and undoing it according to the kind of document behind it: purchase order,
' contract-work order, production order, or a supplier delivery note or invoice row. Each branch
' deletes the link row first, then runs Utility.SetFlag on the related order, delivery-note and
' invoice tables and clears the detail's keys from warehouse movements, all inside the caller's
' connection and transaction. Once any link has been undone the request itself is deleted, and the
' detail's descriptive fields are always refreshed last. A second routine opens its own connection
' and transaction around the creation of a child item and commits or rolls back as a unit.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Web

Imports TelnoVan.TelnoVan


Partial Public Class FunzioniCommessa

#Region "FUNZIONI DI SUPPORTO ALLA CODA"

  ''' <summary>
  ''' Returns True only if every step succeeds; any failure is thrown, logged and turned into False.
  ''' The method never commits or rolls back, so the caller owns DBDataTran and must roll back on
  ''' False to avoid keeping half-undone links. SoloOrdiniAperti limits the work to open orders and
  ''' leaves delivery notes, invoices and warehouse movements alone for purchase and contract-work
  ''' links. FiltroTipoOrdini restricts which order types are handled. AbilitaDDT and AbilitaFatture
  ''' set to NO skip request links of the supplier delivery-note or invoice kind.
  ''' </summary>
  Public Function SlegaDettaglioDaRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjDett As DettaglioRigaCommessa, _
                                            ByVal ObjRich As FunzioniRichieste.Richiesta, ByVal SoloOrdiniAperti As Boolean, Optional ByVal FiltroTipoOrdini As String = "", _
                                            Optional ByVal DaEliminaComponente As Boolean = False, _
                                            Optional ByVal AbilitaDDT As TelnoVan.TelnoVan.BooleanFilter = TelnoVan.TelnoVan.BooleanFilter.Tutti, _
                                            Optional ByVal AbilitaFatture As TelnoVan.TelnoVan.BooleanFilter = TelnoVan.TelnoVan.BooleanFilter.Tutti) As Boolean

    Try
      Dim ObjRichiesta As New FunzioniRichieste(Login)
      Dim ObjOrdini As New FunzioniOrdiniAcquisto(Login)
      Dim ObjOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)

      Dim Campi As StringCollection = Nothing
      Dim ListaRigheRiferimento As ArrayList = Nothing
      ' Reused for every bill-of-materials detail loaded in the contract-work branch; ObjDett, the
      ' detail being detached, is never overwritten.
      Dim ObjDettaglio As New DettaglioRigaCommessa
      Dim strSQL As String = ""
      Dim OdbcCmd As OdbcCommand = Nothing

      ' Set by any branch that undoes a link; it decides at the end whether the request is
      ' deleted.
      Dim Aggiornato As Boolean = False

      ' With SoloOrdiniAperti, links are undone only while both the request's delivery and
      ' invoicing progress are NonIniziata. Otherwise the whole loop is skipped and the code goes
      ' straight to the descriptive-field refresh.
      If Not SoloOrdiniAperti OrElse (SoloOrdiniAperti AndAlso ObjRich.AvanzamentoBollettazione = FunzioniRichieste.AvanzamentoBollettazioneRichiesta.NonIniziata AndAlso ObjRich.AvanzamentoFatturazione = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata) Then

        ' A Nothing result means the lookup failed, which is different from an empty list. An
        ' empty list just leaves Aggiornato False, so the request survives.
        Dim Riferimenti As ArrayList = ObjRichiesta.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, ObjRich.Chiave)
        If Riferimenti Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & ObjRich.Chiave)

        Dim RigaRiferimento As FunzioniRichieste.RichiestaRigaOrdineLegame
        Aggiornato = False

        For Each RigaRiferimento In Riferimenti

          ' These two checks apply only to request-type links, and only when the caller explicitly
          ' passed NO. The default Tutti keeps both kinds.
          If RigaRiferimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Richiesta AndAlso AbilitaDDT = BooleanFilter.NO AndAlso RigaRiferimento.TipoDDT = TipoDDT.Fornitore Then
            Continue For
          End If

          If RigaRiferimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Richiesta AndAlso AbilitaFatture = BooleanFilter.NO AndAlso RigaRiferimento.TipoFattura = TipoFattura.Fornitore Then
            Continue For
          End If

          ' The type filter applies only to order links; request-type links are never filtered by
          ' it.
          If RigaRiferimento.TipoOrdine <> TelnoVan.TelnoVan.TipoOrdine.Richiesta Then
            If (FiltroTipoOrdini & "").Trim <> "" Then
              ' Both the filter and the candidate are wrapped in commas so only whole entries
              ' match. For example, a filter "2,5" becomes ",2,5," and a type whose text is "5" is
              ' searched as ",5,", so it matches while "25" would not.
              If ("," & (FiltroTipoOrdini & "").Trim & ",").IndexOf("," & RigaRiferimento.TipoOrdine & ",") = -1 Then
                'Se non rientra nel gruppo ordini richiesto per ricaricare allora salto...
                Continue For
              End If
            End If
          End If

          'Se è un ordine acquisto 
          If RigaRiferimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then

            'Sleghiamo dalla tabella di congiunzione
            If Not ObjRichiesta.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, RigaRiferimento.ChiaveRichiesta, RigaRiferimento.ChiaveRigaOrdine, RigaRiferimento.ChiaveOrdine, RigaRiferimento.TipoOrdine, RigaRiferimento.Competenza, True) Then
              ' Throwing here skips the remaining links and lands in the Catch, so earlier links
              ' in this call stay undone only until the caller rolls back.
              Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RigaRiferimento.TipoOrdine & "_" & RigaRiferimento.ChiaveRichiesta & "_" & RigaRiferimento.ChiaveOrdine & "_" & RigaRiferimento.ChiaveRigaOrdine)
            End If

            'Se l'ordine è a magazzino leghiamo lo stesso alla commessa 
            If RigaRiferimento.ChiaveOrdine > 0 Then

              Campi = New StringCollection
              Campi.Add("CHIAVE=" & RigaRiferimento.ChiaveRigaOrdine)
              If (Utility.SetFlag(DBData, DBDataTran, "dt_ordacq_rows", , , Campi) <> 1) Then Throw New Exception("er_UpdateRigaOrdAcq_Commessa_" & RigaRiferimento.ChiaveRigaOrdine)

              'aggiorniamo testata ordine
              If Not ObjOrdini.AggiornaTestataOrdineAcquisto(DBData, DBDataTran, RigaRiferimento.ChiaveOrdine, True, True) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto_" & RigaRiferimento.ChiaveOrdine)

            Else
              Campi = New StringCollection
              Campi.Add("CHIAVE=" & RigaRiferimento.ChiaveRigaOrdine)
              If (Utility.SetFlag(DBData, DBDataTran, "dt_ordacq_tran", , , Campi) <> 1) Then Throw New Exception("er_UpdateRigaOrdAcqTransito_Commessa_" & RigaRiferimento.ChiaveRigaOrdine)
            End If

            ' The full detach also strips order row references from delivery-note and invoice
            ' rows, transit and stored alike. Only a negative result is a failure, so rows that
            ' have no such references pass.
            If Not SoloOrdiniAperti Then

              Campi = New StringCollection
              Campi.Add("TIPOORDINE = 'A' AND CHIAVERIGAORDINE=" & RigaRiferimento.ChiaveRigaOrdine)

              If Utility.SetFlag(DBData, DBDataTran, "dt_ddtfor_tran", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaDDTFor_Tran_Commessa_A_" & RigaRiferimento.ChiaveRigaOrdine)
              If Utility.SetFlag(DBData, DBDataTran, "dt_ddtfor_rows", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaDDTFor_Rows_Commessa_A_" & RigaRiferimento.ChiaveRigaOrdine)

              If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_tran", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaFatFor_Tran_Commessa_A_" & RigaRiferimento.ChiaveRigaOrdine)
              If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_rows", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaFatFor_Rows_Commessa_A_" & RigaRiferimento.ChiaveRigaOrdine)

              'Levo i movimenti di magazzino
              strSQL = "UPDATE dt_maga_mov SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, CHIAVEDETTAGLIORIGACOMMESSA=0, RIFCHIAVEDETTAGLIOCOMMESSA =0"
              ' A movement is cleared if the detail's key sits in either of the two detail
              ' columns. Narrowing the update to this purchase order row keeps movements of other
              ' orders linked to the same detail untouched.
              strSQL &= " WHERE (CHIAVEDETTAGLIORIGACOMMESSA = " & ObjDett.Chiave & " OR RIFCHIAVEDETTAGLIOCOMMESSA = " & ObjDett.Chiave & ")"
              strSQL &= " AND TIPOORDINE = 'A' AND CHIAVERIGAORDINE=" & RigaRiferimento.ChiaveRigaOrdine & " AND CHIAVEORDINE=" & CInt(RigaRiferimento.ChiaveOrdine)

              OdbcCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
              OdbcCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
              If OdbcCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_MovimentiMagazzino_A_" & RigaRiferimento.ChiaveRigaOrdine)
              End If
            End If

            Aggiornato = True

            'Se è un ordine conto lavoro
          ElseIf RigaRiferimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
            'Sleghiamo dalla tabella di congiunzione
            If Not ObjRichiesta.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, RigaRiferimento.ChiaveRichiesta, RigaRiferimento.ChiaveRigaOrdine, RigaRiferimento.ChiaveOrdine, RigaRiferimento.TipoOrdine, RigaRiferimento.Competenza, True) Then
              Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RigaRiferimento.TipoOrdine & "_" & RigaRiferimento.ChiaveRichiesta & "_" & RigaRiferimento.ChiaveOrdine & "_" & RigaRiferimento.ChiaveRigaOrdine)
            End If

            'Se l'ordine è a magazzino leghiamo alla commessa
            If RigaRiferimento.ChiaveOrdine = 0 Then
              Campi = New StringCollection
              Campi.Add("CHIAVE=" & RigaRiferimento.ChiaveRigaOrdine)
              If (Utility.SetFlag(DBData, DBDataTran, "dt_ordter_tran", , , Campi) <> 1) Then Throw New Exception("er_UpdateRigaOrdAcqTransito_Commessa_" & RigaRiferimento.ChiaveRigaOrdine)
            Else
              Campi = New StringCollection
              Campi.Add("CHIAVE=" & RigaRiferimento.ChiaveRigaOrdine)
              If (Utility.SetFlag(DBData, DBDataTran, "dt_ordter_rows", , , Campi) <> 1) Then Throw New Exception("er_UpdateRigaOrdAcq_Commessa_" & RigaRiferimento.ChiaveRigaOrdine)

              ' When called from component deletion, the reserved quantity on the linked details
              ' is left as is.
              If Not DaEliminaComponente Then
                'Aggiorniamo la distinta dell'ordine di conto lavoro (svuoto il campo chiave della riga commessa (e codice commessa)
                Dim DistinteRigaOrdineConto As ArrayList = ObjOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBData, DBDataTran, RigaRiferimento.ChiaveRigaOrdine)
                If DistinteRigaOrdineConto Is Nothing Then Throw New Exception("er_RecuperaDistinteRigaOrdineContoLavoro_" & RigaRiferimento.ChiaveRigaOrdine)

                For Each RigheDistinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In DistinteRigaOrdineConto

                  'Si scarica la quantità impegnata p/c da ordini conto lavoro della commessa
                  If RigheDistinta.ChiaveDettaglioRigaCommessa > 0 Then
                    ' A non-positive key on the loaded detail is treated as a failed lookup.
                    ObjDettaglio = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, RigheDistinta.ChiaveDettaglioRigaCommessa)
                    If ObjDettaglio.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & RigheDistinta.ChiaveDettaglioRigaCommessa)
                    ' The delta is minus the current reserved quantity, so the amount drops to
                    ' zero. For example, a reservation of 12 is updated by -12. A detail already
                    ' at 0 is skipped and not written.
                    If ObjDettaglio.QuantitaImpegnataPerContoLavoro = 0 Then Continue For
                    If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, ObjDettaglio.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, -ObjDettaglio.QuantitaImpegnataPerContoLavoro) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ObjDettaglio.Chiave)
                  End If

                Next
              End If

              'Pulisco la riga distinta?
              strSQL = "SELECT COUNT(*) FROM dt_ordter_rows_dis WHERE CHIAVERIGAORDINE=" & RigaRiferimento.ChiaveRigaOrdine & " AND CHIAVEORDINE=" & CInt(RigaRiferimento.ChiaveOrdine)
              OdbcCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
              If OdbcCmd.ExecuteScalar > 0 Then
                'Aggiorniamo anche il riferimento al dettaglio di commessa
                strSQL = "UPDATE dt_ordter_rows_dis SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, CHIAVEDETTAGLIORIGACOMMESSA=0, CODICECOMMESSA = ''"
                strSQL &= " WHERE CHIAVERIGAORDINE=" & RigaRiferimento.ChiaveRigaOrdine & " AND CHIAVEORDINE=" & CInt(RigaRiferimento.ChiaveOrdine)

                OdbcCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
                OdbcCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                If OdbcCmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_AggiornaDistintaRigaContoLavoro_" & RigaRiferimento.ChiaveRigaOrdine)
              End If

              'aggiorniamo testata ordine
              If Not ObjOrdiniContoLavoro.AggiornaTestataOrdineContoLavoro(DBData, DBDataTran, RigaRiferimento.ChiaveOrdine, True, True, True) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro_" & RigaRiferimento.ChiaveOrdine)
            End If

            If Not SoloOrdiniAperti Then
              Campi = New StringCollection
              ' This mirrors the purchase cleanup, but is scoped to contract-work references by
              ' type 'C'.
              Campi.Add("TIPOORDINE = 'C' AND CHIAVERIGAORDINE=" & RigaRiferimento.ChiaveRigaOrdine)

              If Utility.SetFlag(DBData, DBDataTran, "dt_ddtfor_tran", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaDDTFor_Tran_Commessa_C_" & RigaRiferimento.ChiaveRigaOrdine)
              If Utility.SetFlag(DBData, DBDataTran, "dt_ddtfor_rows", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaDDTFor_Rows_Commessa_C_" & RigaRiferimento.ChiaveRigaOrdine)

              If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_tran", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaFatFor_Tran_Commessa_C_" & RigaRiferimento.ChiaveRigaOrdine)
              If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_rows", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaFatFor_Tran_Commessa_C_" & RigaRiferimento.ChiaveRigaOrdine)

              'Levo i movimenti di magazzino
              strSQL = "UPDATE dt_maga_mov SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, CHIAVEDETTAGLIORIGACOMMESSA=0, RIFCHIAVEDETTAGLIOCOMMESSA =0"
              strSQL &= " WHERE (CHIAVEDETTAGLIORIGACOMMESSA = " & ObjDett.Chiave & " OR RIFCHIAVEDETTAGLIOCOMMESSA = " & ObjDett.Chiave & ")"
              ' Movements are scoped to this contract-work order row and to the detail being
              ' detached.
              strSQL &= " AND TIPOORDINE = 'C' AND CHIAVERIGAORDINE=" & RigaRiferimento.ChiaveRigaOrdine & " AND CHIAVEORDINE=" & CInt(RigaRiferimento.ChiaveOrdine)

              OdbcCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
              OdbcCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
              If OdbcCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_MovimentiMagazzino_C_" & RigaRiferimento.ChiaveRigaOrdine)
              End If
            End If

            Aggiornato = True

            'Se è un ordine produzione
          ElseIf RigaRiferimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Produzione Then
            'Sleghiamo dalla tabella di congiunzione
            If Not ObjRichiesta.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, RigaRiferimento.ChiaveRichiesta, RigaRiferimento.ChiaveRigaOrdine, RigaRiferimento.ChiaveOrdine, RigaRiferimento.TipoOrdine, RigaRiferimento.Competenza, True) Then
              Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RigaRiferimento.TipoOrdine & "_" & RigaRiferimento.ChiaveRichiesta & "_" & RigaRiferimento.ChiaveOrdine & "_" & RigaRiferimento.ChiaveRigaOrdine)
            End If

            'Aggiorniamo la dt_ordprz per togliere il link alla commessa
            Campi = New StringCollection
            ' The key is the production order header, not a row, and exactly one header row must
            ' change.
            Campi.Add("CHIAVE=" & RigaRiferimento.ChiaveOrdine)
            If (Utility.SetFlag(DBData, DBDataTran, "dt_ordprz", , , Campi) <> 1) Then Throw New Exception("er_UpdateOrdPrz_Commessa_" & RigaRiferimento.ChiaveOrdine)

            'Aggiorniamo dt_ordprz_fasi, dt_ordprz_ril e dt_ordprz_dis per togliere il link alla commessa
            Campi = New StringCollection
            ' A single filter on the order key is shared by all five updates on the phases,
            ' recordings and bill-of-materials tables. The calls that pass 0 with a column name
            ' target the component or detail-key column in addition to the default call.
            Campi.Add("CHIAVEORDINE=" & RigaRiferimento.ChiaveOrdine)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_fasi", , , Campi) < 0 Then Throw New Exception("er_UpdateOrdPrz_Fasi_Commessa_" & RigaRiferimento.ChiaveOrdine)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_fasi", 0, "CHIAVECOMPONENTE", Campi) < 0 Then Throw New Exception("er_UpdateOrdPrz_Fasi_Commessa_" & RigaRiferimento.ChiaveOrdine)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_ril", , , Campi) < 0 Then Throw New Exception("er_UpdateOrdPrz_Rilevazioni_Commessa_" & RigaRiferimento.ChiaveOrdine)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_ril", 0, "CHIAVECOMPONENTE", Campi) < 0 Then Throw New Exception("er_UpdateOrdPrz_Rilevazioni_Commessa_" & RigaRiferimento.ChiaveOrdine)
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz_dis", 0, "CHIAVEDETTAGLIORIGACOMMESSA", Campi) < 0 Then Throw New Exception("er_UpdateOrdPrz_Distinta_Commessa_" & RigaRiferimento.ChiaveOrdine)

            'Levo i movimenti di magazzino
            strSQL = "UPDATE dt_maga_mov SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, CHIAVEDETTAGLIORIGACOMMESSA=0, RIFCHIAVEDETTAGLIOCOMMESSA =0"
            strSQL &= " WHERE (CHIAVEDETTAGLIORIGACOMMESSA = " & ObjDett.Chiave & " OR RIFCHIAVEDETTAGLIOCOMMESSA = " & ObjDett.Chiave & ")"
            ' Unlike the other order types, movements are matched by order alone, with no row key,
            ' so every movement of this production order that points at the detail is cleared.
            strSQL &= " AND TIPOORDINE = 'P' AND CHIAVEORDINE=" & CInt(RigaRiferimento.ChiaveOrdine)

            OdbcCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            OdbcCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            If OdbcCmd.ExecuteNonQuery < 0 Then
              Throw New Exception("er_MovimentiMagazzino_P_" & RigaRiferimento.ChiaveOrdine)
            End If

            Aggiornato = True

            'Se è DDT
          ElseIf RigaRiferimento.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Richiesta Then

            'Se si vuole cancellare solo gli ordini aperti -> i DDT e fatture non devono essere toccati
            If Not SoloOrdiniAperti Then

              'ddt
              If RigaRiferimento.TipoDDT = TelnoVan.TelnoVan.TipoDDT.Fornitore Then
                If Not ObjRichiesta.EliminaRichiestaRigaDDTLegame(DBData, DBDataTran, RigaRiferimento.ChiaveRichiesta, RigaRiferimento.ChiaveRigaDDT, RigaRiferimento.ChiaveDDT, RigaRiferimento.TipoDDT, RigaRiferimento.Competenza, True) Then
                  Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RigaRiferimento.TipoDDT & "_" & RigaRiferimento.ChiaveRichiesta & "_" & RigaRiferimento.ChiaveDDT & "_" & RigaRiferimento.ChiaveRigaDDT)
                End If

                'Qui leghiamo lo stesso alla commessa, cambiare se le specifiche variano nuovamente
                Campi = New StringCollection
                Campi.Add("CHIAVE=" & RigaRiferimento.ChiaveRigaDDT)
                ' The delivery-note row update must hit exactly one row, which is stricter than
                ' the invoice-row updates that follow.
                If (Utility.SetFlag(DBData, DBDataTran, "dt_ddtfor_rows", , , Campi) <> 1) Then Throw New Exception("er_UpdateDDTFor_Rows_Commessa_" & RigaRiferimento.ChiaveRigaDDT)

                'Fatture
                Campi = New StringCollection
                ' Invoice rows are found through the delivery-note row they came from, not through
                ' their own key.
                Campi.Add("CHIAVERIGADDT=" & RigaRiferimento.ChiaveRigaDDT)
                If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_tran", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaFatFor_Tran_Commessa_D_" & RigaRiferimento.ChiaveRigaDDT)
                If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_rows", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaFatFor_Rows_Commessa_D_" & RigaRiferimento.ChiaveRigaDDT)

                'Levo i movimenti di magazzino
                strSQL = "UPDATE dt_maga_mov SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, CHIAVEDETTAGLIORIGACOMMESSA=0, RIFCHIAVEDETTAGLIOCOMMESSA =0"
                strSQL &= " WHERE (CHIAVEDETTAGLIORIGACOMMESSA = " & ObjDett.Chiave & " OR RIFCHIAVEDETTAGLIOCOMMESSA = " & ObjDett.Chiave & ")"
                ' Movements are tied to the supplier delivery-note row here rather than to an
                ' order row.
                strSQL &= " AND TIPODDT = 'F' AND CHIAVERIGADDT=" & RigaRiferimento.ChiaveRigaDDT

                OdbcCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
                OdbcCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                If OdbcCmd.ExecuteNonQuery < 0 Then
                  Throw New Exception("er_MovimentiMagazzino_D_" & RigaRiferimento.ChiaveRigaDDT)
                End If

                Aggiornato = True

                'Fatture
              ElseIf RigaRiferimento.TipoFattura = TelnoVan.TelnoVan.TipoFattura.Fornitore Then
                If Not ObjRichiesta.EliminaRichiestaRigaFatturaLegame(DBData, DBDataTran, RigaRiferimento.ChiaveRichiesta, RigaRiferimento.ChiaveRigaFattura, RigaRiferimento.ChiaveFattura, RigaRiferimento.TipoFattura, RigaRiferimento.Competenza, True) Then
                  Throw New Exception("er_EliminaRichiestaRigaOrdineLegame_" & RigaRiferimento.TipoFattura & "_" & RigaRiferimento.ChiaveRichiesta & "_" & RigaRiferimento.ChiaveFattura & "_" & RigaRiferimento.ChiaveRigaFattura)
                End If

                Campi = New StringCollection
                Campi.Add("CHIAVE=" & RigaRiferimento.ChiaveRigaFattura)
                ' Here zero updated rows is accepted, while the delivery-note branch demands
                ' exactly one.
                If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_rows", , , Campi) < 0 Then Throw New Exception("er_UpdateRigaFatFor_Rows_Commessa_F_" & RigaRiferimento.ChiaveRigaFattura)

                'Levo i movimenti di magazzino
                strSQL = "UPDATE dt_maga_mov SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, CHIAVEDETTAGLIORIGACOMMESSA=0, RIFCHIAVEDETTAGLIOCOMMESSA =0"
                strSQL &= " WHERE (CHIAVEDETTAGLIORIGACOMMESSA = " & ObjDett.Chiave & " OR RIFCHIAVEDETTAGLIOCOMMESSA = " & ObjDett.Chiave & ")"
                ' Movements are tied to the supplier invoice row.
                strSQL &= " AND TIPOFATTURA = 'F' AND CHIAVERIGAFATTURA=" & RigaRiferimento.ChiaveRigaFattura

                OdbcCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
                OdbcCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                If OdbcCmd.ExecuteNonQuery < 0 Then
                  Throw New Exception("er_MovimentiMagazzino_F_" & RigaRiferimento.ChiaveRigaFattura)
                End If

                Aggiornato = True
              End If
            End If
          End If

        Next

        'La richiesta viene cancellata se tutti i suoi movimenti vengono cancellati qui o prima
        If Aggiornato Then
          ' The request is deleted once at least one link has been undone in this call. If every
          ' link was skipped by the filters, or the list was empty, the request stays.
          If Not ObjRichiesta.EliminaRichiesta(DBData, DBDataTran, ObjRich.Chiave, True) Then
            Throw New Exception("er_EliminaRichiesta_" & ObjRich.Chiave)
          End If
        End If

      End If

      ' This runs even when the block above was skipped, passing zero keys and the Nessuno type to
      ' reset the detail's descriptive fields.
      If Not AggiornaCampiDescrittiviDettaglioRigaCommessa(DBData, DBDataTran, False, ObjDett.Chiave, 0, 0, TelnoVan.TelnoVan.TipoOrdine.Nessuno) Then
        Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa_" & ObjDett.Chiave)
      End If

      Return True
    Catch ex As Exception
      ' The exception is logged with the current user before the method reports failure; nothing
      ' is rolled back here.
      Call Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

#End Region

#Region "FUNZIONI PER PUNTO A PUNTO"

  ''' <summary>
  ''' Standalone entry point that gives the overload a private connection and transaction. It
  ''' returns the new item key on success. After a failure nothing is returned explicitly, so the
  ''' caller receives 0, the Integer default.
  ''' </summary>
  Public Function CreaFiglio(ByVal Descrizione As String, ByVal VoceDiCosto As String, ByVal CodiceCommessa As String, ByVal ChiavePadre As Integer, ByVal Application As HttpApplicationState, ByVal Stazione As Boolean, ByVal CentroDiCosto As String, ByVal Recupero As Boolean, ByVal Matricola As String) As Integer
    Dim DbConn = New Odbc.OdbcConnection
    Dim DbTran As OdbcTransaction = Nothing
    Try
      ' The company database connection string comes from the current login.
      DbConn.ConnectionString = Login.DBAziendaString
      DbConn.Open()
      DbTran = DbConn.BeginTransaction

      ' All work happens in the overload that takes the connection and transaction, so it can also
      ' run inside a larger transaction.
      Dim ChiaveSemilavorato As Integer = CreaFiglio(DbConn, DbTran, Descrizione, VoceDiCosto, CodiceCommessa, ChiavePadre, Application, Stazione, CentroDiCosto, Recupero, Matricola)
      ' A non-positive key counts as failure, which forces the rollback below instead of
      ' committing partial data.
      If ChiaveSemilavorato <= 0 Then Throw New Exception("er_CreaSemilavorato")

      DbTran.Commit()
      DbConn.Close()
      Return ChiaveSemilavorato
    Catch Ex As Exception
      ' DbTran is still Nothing if opening the connection or starting the transaction failed, so
      ' there is nothing to roll back then.
      If DbTran IsNot Nothing Then DbTran.Rollback()
      Call Utility.LogRecord(Ex, Login.Utente)
    Finally
      ' The connection is closed on every path, including after a successful commit has already
      ' closed it, which the state check allows for.
      If DbConn.State <> ConnectionState.Closed Then DbConn.Close()
    End Try
  End Function


#End Region

End Class
