' Releases the record locks, number counters and temporary data that a module of the application
' holds for a session, once that module is closed. ChiusuraApplicazione picks the module from its
' name and builds that module's helper objects from the session structure. It then calls their
' release and delete methods in a fixed order, with arguments chosen by the closure kind. Each
' helper call reports success as a Boolean. A False is turned into an exception whose message
' names the step, and the one handler logs it with Login.Utente and returns False. Module names
' that match no case, and closure kinds other than the two handled, release nothing.
Imports System.Data.SqlClient
Imports System.Web
Imports TelnoVan.TelnoVan
Imports PWKernel.HR
Imports PWKernel.StatisticheLib
Imports PWKernel.Anagrafiche.Tabelle.Campagna
Imports PWKernel.Anagrafiche.Tabelle
Imports System.Web.UI.WebControls
Imports System.Web.UI


Partial Public Class FunzioniPegasoWeb

#Region "Sessione"

  ''' <summary>
  ''' Releases what the module named by Applicazione has locked or left behind for a session.
  ''' ChiusuraForzata calls each step with False and the ID of the given session, and
  ''' ChiusuraNormale mostly calls them with True. The method returns True when every step succeeds
  ''' or no case applies, and False after logging the first failure.
  ''' </summary>
  Public Function ChiusuraApplicazione(ProvenienzaChiusura As ProvenienzaChiusura, Applicazione As String, Sessione As TelnoVan.TelnoVan.StrutturaLogin) As Boolean

    ' Each step's Boolean result is turned into an exception on False. The first failure therefore
    ' stops every later step of that module, and the method returns False. Anything queued after
    ' the failing step, such as a counter released after the records, is left untouched.
    Try
      'provvede a fornire lo script da eseguire sul DB per la chiusura di oggetti che possono essere bloccati 
      'con riferimento all'applicazione che viene chiusa
      Select Case Applicazione
        ' The chart-of-accounts module runs five steps in this order: account records, summary
        ' account records, financing records, the financing counter and the ContDef account
        ' records. A False at any step means the steps after it are not called in this closure.
        Case "AnagraficheCoGe"
          ' A new helper is built from the session structure on each call to this method, and
          ' nothing from it is kept after the method returns.
          Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' In the forced branch each step gets False together with the session ID read from
            ' Sessione, so the call receives the real ID of the session being closed rather than a
            ' fixed text.
            If Not FunzioniAnagraficheCoge.SbloccaRecordConto(False, Sessione.SessionID) Then
              ' Forced-branch messages end with the session ID and the matching normal-branch
              ' messages do not, so the logged text shows which session failed. Example: with
              ' SessionID "S1", a False here logs "er_SbloccaRecord_FunzioniAnagraficheCoGe_S1",
              ' and the other four steps are not called.
              Throw New Exception("er_SbloccaRecord_FunzioniAnagraficheCoGe_" + (Sessione.SessionID))
            End If
            If Not FunzioniAnagraficheCoge.SbloccaRecordContoRiep(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordContoRiep_" + (Sessione.SessionID))
            End If
            ' Financing records are released before the financing counter, following the
            ' records-then-counter order used by most modules in this method.
            If Not FunzioniAnagraficheCoge.SbloccaRecordFinanziamento(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFinanziamento_FunzioniAnagraficheCoGe_" + Sessione.SessionID)
            End If
            If Not FunzioniAnagraficheCoge.SbloccaContatoreFinanziamenti(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoreFinanziamenti_FunzioniAnagraficheCoGe_" + Sessione.SessionID)
            End If
            ' This step is a method of FunzioniPegasoWeb itself, not of the
            ' FunzioniAnagraficheCoge instance created above.
            If Not SbloccaRecordContoContDef(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordContoContDef_FunzioniAnagraficheCoGe_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            ' In most normal branches the first argument is True and the second is the literal
            ' text "SessionID", not the value of the session's ID. The two arguments are chosen
            ' together, so change them as a pair.
            If Not FunzioniAnagraficheCoge.SbloccaRecordConto(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_FunzioniAnagraficheCoGe")
            End If
            If Not FunzioniAnagraficheCoge.SbloccaRecordContoRiep(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordContoRiep_FunzioniAnagraficheCoGe")
            End If
            ' This step receives Nothing instead of the "SessionID" text. Some other normal-branch
            ' steps do the same: sales order records, sales DDT records, sales invoice records,
            ' warehouse margin configuration, contract records, course category and EnteFormazione
            ' records, and CONAI summary headers.
            If Not FunzioniAnagraficheCoge.SbloccaRecordFinanziamento(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordFinanziamento_FunzioniAnagraficheCoGe")
            End If
            If Not FunzioniAnagraficheCoge.SbloccaContatoreFinanziamenti(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoreFinanziamenti_FunzioniAnagraficheCoGe")
            End If
            ' This is the last step of the branch, so a failure in any earlier step means it is
            ' never called.
            If Not SbloccaRecordContoContDef(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordContoContDef_FunzioniAnagraficheCoGe")
            End If
          End If
        ' Only this module's records are released here; no counter is involved.
        Case "GestioneInvioDocumenti"
          ' One release step covers this module in both closure kinds, and it uses the same record
          ' release that GestioneDocumentale calls first.
          Dim FunzioniInvioDocumenti As New FunzioniInvioDocumenti(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' Messages in this method follow the pattern prefix "er_", the step name and the
            ' module name joined by underscores, with the session ID appended in the forced
            ' branch.
            If Not FunzioniInvioDocumenti.SbloccaRecord(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneInvioDocumenti_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniInvioDocumenti.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneInvioDocumenti")
            End If
          End If
        ' Document management reuses FunzioniInvioDocumenti. It releases the same records as
        ' GestioneInvioDocumenti and also deletes the mails still in transit for the session.
        Case "GestioneDocumentale"
          ' Both helpers receive the same session structure. The record release comes first in
          ' both branches, so if it fails the in-transit mails are not deleted.
          Dim FunzioniInvioDocumenti As New FunzioniInvioDocumenti(Sessione)
          Dim FunzioniDocumentale As New FunzioniDocumentale(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniInvioDocumenti.SbloccaRecord(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneInvioDocumenti_" + (Sessione.SessionID))
            End If
            ' The in-transit mails are deleted after the records are released, so if this step
            ' fails the record release has already taken effect and is not rolled back by this
            ' method.
            If Not FunzioniInvioDocumenti.EliminaMailInTransitoDaSessionID(False, Sessione.SessionID) Then
              Throw New Exception("er_EliminaMailInTransitoDaSessionID_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniInvioDocumenti.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneInvioDocumenti")
            End If
            ' Unlike most normal-branch steps, this deletion gets the session's real ID instead of
            ' the "SessionID" text, and its message keeps the ID appended.
            If Not FunzioniInvioDocumenti.EliminaMailInTransitoDaSessionID(True, Sessione.SessionID) Then
              Throw New Exception("er_EliminaMailInTransitoDaSessionID_" + (Sessione.SessionID))
            End If
          End If
        ' Orders in transit are released before the sales orders themselves, and the counter comes
        ' last. Offers follow the same sequence.
        Case "GestioneOrdiniVendita"
          ' Sales orders use one helper for all three steps.
          Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' A False here ends the sales order cleanup at once: SbloccaRecordOrdineVendita and
            ' SbloccaContatore are not called, and the method logs
            ' "er_SbloccaRecordOrdineInTransito_GestioneOrdini_" followed by the ID and returns
            ' False.
            If Not FunzioniOrdiniVendita.SbloccaRecordOrdineInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOrdineInTransito_GestioneOrdini_" + (Sessione.SessionID))
            End If
            If Not FunzioniOrdiniVendita.SbloccaRecordOrdineVendita(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOrdine_GestioneOrdin_" + (Sessione.SessionID))
            End If
            ' The counter is released only after both kinds of order record have been released
            ' successfully.
            If Not FunzioniOrdiniVendita.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneOrdini_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniOrdiniVendita.SbloccaRecordOrdineInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOrdineInTransito_GestioneOrdini")
            End If
            ' Here the order records receive Nothing, while the in-transit and counter steps on
            ' either side receive "SessionID".
            If Not FunzioniOrdiniVendita.SbloccaRecordOrdineVendita(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordOrdine_GestioneOrdini")
            End If
            If Not FunzioniOrdiniVendita.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore_GestioneOrdini")
            End If
          End If
        ' Besides its records and counter, this module deletes the pending barcode readings
        ' through FunzioniControlloQualita. GestioneDDTVendita, GestioneDDTTrasporto and
        ' GestioneOrdiniProduzione end with the same deletion.
        Case "GestioneAllestimentiVendita"
          ' Both helpers are built from Sessione. FunzioniControlloQualita provides only the final
          ' barcode deletion.
          Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Sessione)
          Dim FunzioniControlloQualita As New FunzioniControlloQualita(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniAllestimentiVendita.SbloccaRecordAllestimentoInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordAllestimentoInTransito_GestioneAllestimenti_" + (Sessione.SessionID))
            End If
            If Not FunzioniAllestimentiVendita.SbloccaRecordAllestimentoVendita(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordAllestimentoVendita_GestioneAllestimenti_" + (Sessione.SessionID))
            End If
            If Not FunzioniAllestimentiVendita.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneAllestimenti_" + (Sessione.SessionID))
            End If
            ' The barcode deletion is the fourth step, so it runs only when the in-transit
            ' release, the allestimento release and the counter release have all returned True.
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(False, Sessione.SessionID) Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            ' The normal branch keeps the same four-step order as the forced one, passing True and
            ' "SessionID" to each step.
            If Not FunzioniAllestimentiVendita.SbloccaRecordAllestimentoInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordAllestimentoInTransito_GestioneAllestimenti")
            End If
            If Not FunzioniAllestimentiVendita.SbloccaRecordAllestimentoVendita(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordAllestimentoVendita_GestioneAllestimenti")
            End If
            If Not FunzioniAllestimentiVendita.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore_GestioneAllestimenti")
            End If
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(True, "SessionID") Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso")
            End If
          End If
        Case "GestioneDDTVendita"
          ' Sales DDTs use the in-transit, records, counter order of sales orders, and then delete
          ' the pending barcode readings.
          Dim FunzioniDDTVendita As New FunzioniDDTVendita(Sessione)
          Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniDDTVendita.SbloccaRecordDDTInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordDDTInTransito_GestioneDDT_" + (Sessione.SessionID))
            End If
            ' If this release fails, the in-transit DDTs have already been released. The counter
            ' and the barcode readings are then left for a later closure.
            If Not FunzioniDDTVendita.SbloccaRecordDDTVendita(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFunzioniDDTVendita_GestioneFunzioniDDTVendita_" + (Sessione.SessionID))
            End If
            If Not FunzioniDDTVendita.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneDDT_" + (Sessione.SessionID))
            End If
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(False, Sessione.SessionID) Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniDDTVendita.SbloccaRecordDDTInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordDDTInTransito_GestioneDDT")
            End If
            ' The sales DDT records receive Nothing in the normal branch, while the in-transit
            ' release and the counter step receive "SessionID".
            If Not FunzioniDDTVendita.SbloccaRecordDDTVendita(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordDDT_GestioneDDT")
            End If
            If Not FunzioniDDTVendita.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore_GestioneDDT")
            End If
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(True, "SessionID") Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso")
            End If
          End If
        ' Closing sales invoices also releases the pro forma records and the pro forma counter,
        ' after the sales invoice steps.
        Case "GestioneFattureVendita"
          ' FunzioniFattureVendita handles the three sales invoice steps and
          ' FunzioniFattureProforma the two pro forma steps. Both are built from the same
          ' Sessione.
          Dim FunzioniFattureVendita As New FunzioniFattureVendita(Sessione)
          Dim FunzioniFattureProforma As New FunzioniFattureProforma(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' Example: in a forced closure where SbloccaRecordFattureVendita returns False, the
            ' in-transit invoices have already been released. The logged message is
            ' "er_SbloccaRecordFattureVendita_" followed by the ID, and the sales counter, pro
            ' forma records and pro forma counter steps are not called.
            If Not FunzioniFattureVendita.SbloccaRecordFattureInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFattureInTransito_" + (Sessione.SessionID))
            End If
            If Not FunzioniFattureVendita.SbloccaRecordFattureVendita(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFattureVendita_" + (Sessione.SessionID))
            End If
            If Not FunzioniFattureVendita.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneDDT_" + (Sessione.SessionID))
            End If
            ' Pro forma records are released before the pro forma counter, so a failure on the
            ' records skips the counter.
            If Not FunzioniFattureProforma.SbloccaRecordFattureProforma(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFattureProforma_" + (Sessione.SessionID))
            End If
            If Not FunzioniFattureProforma.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoreProforma_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniFattureVendita.SbloccaRecordFattureInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordFattureInTransito")
            End If
            ' The normal branch passes Nothing for the sales invoice records, but "SessionID" for
            ' the other four steps.
            If Not FunzioniFattureVendita.SbloccaRecordFattureVendita(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordFattureVendita")
            End If
            If Not FunzioniFattureVendita.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore")
            End If
            If Not FunzioniFattureProforma.SbloccaRecordFattureProforma(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordFattureProforma")
            End If
            If Not FunzioniFattureProforma.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoreProforma")
            End If
          End If
        ' The AS400 analysis data is emptied between the record release and the counter release.
        Case "GestioneElementi"
          ' Element management calls three methods on one helper: record release, AS400 analysis
          ' emptying and element counter release.
          Dim FunzioniElementi As New FunzioniElementi(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniElementi.SbloccaRecord(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneElementi_" + (Sessione.SessionID))
            End If
            ' Because this step lies between the two releases, if it fails the records are already
            ' released and the element counters step is not called.
            If Not FunzioniElementi.SvuotaAnalisiAS400(False, Sessione.SessionID) Then
              Throw New Exception("er_SvuotaAnalisiAS400_" + (Sessione.SessionID))
            End If
            If Not FunzioniElementi.SbloccaContatoriElemento(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoriElemento_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniElementi.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneElementi")
            End If
            ' The normal branch keeps the same three-step order, passing True and "SessionID" to
            ' each.
            If Not FunzioniElementi.SvuotaAnalisiAS400(True, "SessionID") Then
              Throw New Exception("er_SvuotaAnalisiAS400")
            End If
            If Not FunzioniElementi.SbloccaContatoriElemento(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoriElemento")
            End If
          End If
        ' Cleanup for data migration depends on which of its modules are flagged True for the
        ' user. These flags are read through GetUserModules on every closure.
        Case "GestioneMigrazioneDati"

                    ' The dictionary maps module names to Boolean text.
                    Dim ModuliUtenteGestioneMigrazioneDati As Dictionary(Of String, String) = Utility.GetUserModules("GestioneMigrazioneDati", True, False)
                    ' The helper is built before any flag is read, including when no flag in the
                    ' dictionary is True.
                    Dim FunzioniMigrazioniDati As New FunzioniMigrazioniDati(Sessione)
                    ' The ContainsKey check avoids a KeyNotFoundException for modules the user
                    ' does not have. A value that is present must still parse as a Boolean;
                    ' anything else throws FormatException and ends the whole closure with False,
                    ' skipping the checks that follow.
                    If ModuliUtenteGestioneMigrazioneDati.ContainsKey("IMPORTAZIONECSVPRODOTTI") AndAlso Boolean.Parse(ModuliUtenteGestioneMigrazioneDati("IMPORTAZIONECSVPRODOTTI")) Then

                    End If
                    ' Boolean.Parse ignores letter case and surrounding white space, so "TRUE", "
                    ' true " and "True" all count as set, and "False" in any case counts as not
                    ' set.
                    If ModuliUtenteGestioneMigrazioneDati.ContainsKey("VELVORO_IMPORTAZIONECSVBILANCIO") AndAlso Boolean.Parse(ModuliUtenteGestioneMigrazioneDati("VELVORO_IMPORTAZIONECSVBILANCIO")) Then

                    End If
                    ' Of the module flags checked in this case, only this one leads to a cleanup
                    ' step. That step follows the same forced/normal split as the other modules.
                    If ModuliUtenteGestioneMigrazioneDati.ContainsKey("VELVORO_IMPORTAZIONESTATFATTURATO") AndAlso Boolean.Parse(ModuliUtenteGestioneMigrazioneDati("VELVORO_IMPORTAZIONESTATFATTURATO")) Then
                        ' Inside the flag check the usual closure-kind split applies. Any other
                        ' closure kind leaves this cleanup uncalled, and the checks below still
                        ' run.
                        If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
                            ' Example: in a forced closure with the flag value "True", this call
                            ' gets False and the session ID. If it returns False, the logged
                            ' message is "er_Velvoro_Chiusura_ImportazioneStatFatturato_" followed
                            ' by the ID.
                            If Not FunzioniMigrazioniDati.Velvoro_Chiusura_ImportazioneStatFatturato(False, Sessione.SessionID) Then
                                Throw New Exception("er_Velvoro_Chiusura_ImportazioneStatFatturato_" + (Sessione.SessionID))
                            End If
                        ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
                            If Not FunzioniMigrazioniDati.Velvoro_Chiusura_ImportazioneStatFatturato(True, "SessionID") Then
                                Throw New Exception("er_Velvoro_Chiusura_ImportazioneStatFatturato")
                            End If
                        End If
                    End If
                    ' The checks after the billing-statistics cleanup still read and parse their
                    ' values. If one of those values does not parse, the method returns False even
                    ' though the billing-statistics cleanup has already run.
                    If ModuliUtenteGestioneMigrazioneDati.ContainsKey("IMPORTAZIONEPROVINCE") AndAlso Boolean.Parse(ModuliUtenteGestioneMigrazioneDati("IMPORTAZIONEPROVINCE")) Then

          End If
                    If ModuliUtenteGestioneMigrazioneDati.ContainsKey("IMPORTAZIONECOMUNI") AndAlso Boolean.Parse(ModuliUtenteGestioneMigrazioneDati("IMPORTAZIONECOMUNI")) Then

          End If
                    If ModuliUtenteGestioneMigrazioneDati.ContainsKey("IMPORTAZIONEBANCHE") AndAlso Boolean.Parse(ModuliUtenteGestioneMigrazioneDati("IMPORTAZIONEBANCHE")) Then

          End If

        ' Product management releases records first and then counters, so a False on the records
        ' means SbloccaContatori is not called.
        Case "GestioneProdotti"
          Dim FunzioniProdotti As New FunzioniProdotti(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniProdotti.SbloccaRecord(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneProdotti_" + (Sessione.SessionID))
            End If
            ' SbloccaContatori is called here; GestioneDistinteBase, GestioneCicliProduzione,
            ' GestioneListini and GestioneAttrezzature use FunzioniProdotti without it.
            If Not FunzioniProdotti.SbloccaContatori(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatori_GestioneProdotti_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniProdotti.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneProdotti")
            End If
            If Not FunzioniProdotti.SbloccaContatori(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatori_GestioneProdotti")
            End If
          End If
        ' Generic tables pass the whole closure to one call, ChiusuraGestioneTabellaGenerica,
        ' which returns the same kind of Boolean as the release steps.
        Case "GestioneTabelleGeneriche"
          Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' The forced message carries the session ID like the other forced steps; the normal
            ' one at the same step does not.
            If Not FunzioniAnagrafiche.ChiusuraGestioneTabellaGenerica(False, Sessione.SessionID) Then
              Throw New Exception("er_ChiusuraGestioneTabellaGenerica_GestioneTabelleGeneriche_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniAnagrafiche.ChiusuraGestioneTabellaGenerica(True, "SessionID") Then
              Throw New Exception("er_ChiusuraGestioneTabellaGenerica_GestioneTabelleGeneriche")
            End If
          End If
        ' Closing price lists also releases product records. Both steps raise the same message, so
        ' the log alone does not show which of the two failed.
        Case "GestioneListini"
          ' Price list records are released first, so a failure there means the product records
          ' are not released by this closure.
          Dim FunzioniListini As New FunzioniListini(Sessione)
          Dim FunzioniProdotti As New FunzioniProdotti(Login)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniListini.SbloccaRecord(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneListini_" + (Sessione.SessionID))
            End If
            If Not FunzioniProdotti.SbloccaRecord(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneListini_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniListini.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneListini")
            End If
            If Not FunzioniProdotti.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneListini")
            End If
          End If
        ' Warehouse runs six steps in both branches: warehouse records, accounting movements,
        ' movement lists, list configuration, margin configuration and finally the counter.
        Case "GestioneMagazzino"
          Dim FunzioniMagazzino As New FunzioniMagazzino(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniMagazzino.SbloccaRecordMagazzino(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordMagazzino_GestioneMagazzino_" + (Sessione.SessionID))
            End If
            ' Each step depends only on the success of the one before it. A False on the
            ' accounting movements therefore skips the four remaining steps, including the
            ' counter.
            If Not FunzioniMagazzino.SbloccaRecordMovimentoContabile(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordMovimentoContabile_GestioneMagazzino_" + (Sessione.SessionID))
            End If
            If Not FunzioniMagazzino.SbloccaRecordListaMovimentazione(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordListaMovimentazione_GestioneMagazzino_" + (Sessione.SessionID))
            End If
            If Not FunzioniMagazzino.SbloccaRecordConfigurazioneListeMovimentazioni(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordConfigurazioneListeMovimentazioni_GestioneMagazzino_" + (Sessione.SessionID))
            End If
            If Not FunzioniMagazzino.SbloccaRecordConfigMargini(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordConfigMargini_GestioneMagazzino_" + (Sessione.SessionID))
            End If
            If Not FunzioniMagazzino.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatori_GestioneMagazzino_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniMagazzino.SbloccaRecordMagazzino(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordMagazzino_GestioneMagazzino")
            End If
            If Not FunzioniMagazzino.SbloccaRecordMovimentoContabile(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordMovimentoContabile_GestioneMagazzino")
            End If
            If Not FunzioniMagazzino.SbloccaRecordListaMovimentazione(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordListaMovimentazione_GestioneMagazzino")
            End If
            If Not FunzioniMagazzino.SbloccaRecordConfigurazioneListeMovimentazioni(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordConfigurazioneListeMovimentazioni_GestioneMagazzino")
            End If
            ' Margin configuration receives Nothing in the normal branch, while the other five
            ' warehouse steps receive "SessionID".
            If Not FunzioniMagazzino.SbloccaRecordConfigMargini(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordConfigMargini_GestioneMagazzino")
            End If

            ' The counter is released only after all five record releases have returned True.
            If Not FunzioniMagazzino.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatori_GestioneMagazzino")
            End If
          End If
        ' Transport DDTs release their own records and counter, then the sales DDT counter, and
        ' finally the pending barcode readings.
        Case "GestioneDDTTrasporto"
          ' Three helpers are used. The sales DDT helper is used only for its counter, and the
          ' quality helper only for the barcode deletion.
          Dim FunzioniDDTTrasporto As New FunzioniDDTTrasporto(Sessione)
          Dim FunzioniDDTVendita As New FunzioniDDTVendita(Sessione)
          Dim FunzioniControlloQualita As New FunzioniControlloQualita(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniDDTTrasporto.SbloccaRecordDDT(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordDDT_GestioneDDTTrasporto_" + (Sessione.SessionID))
            End If
            If Not FunzioniDDTTrasporto.SbloccaRecordDDTInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordDDTInTransito_GestioneDDTTrasporto_" + (Sessione.SessionID))
            End If
            If Not FunzioniDDTTrasporto.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneDDTTrasporto_" + (Sessione.SessionID))
            End If
            ' After its own counter, transport also releases the sales DDT counter, so closing
            ' transport DDTs affects sales DDT numbering as well.
            If Not FunzioniDDTVendita.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneDDTVendita_" + (Sessione.SessionID))
            End If
            ' The barcode deletion is the fifth and last step in both branches.
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(False, Sessione.SessionID) Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniDDTTrasporto.SbloccaRecordDDT(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordDDT_GestioneDDTTrasporto")
            End If
            If Not FunzioniDDTTrasporto.SbloccaRecordDDTInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordDDTInTransito_GestioneDDTTrasporto")
            End If
            If Not FunzioniDDTTrasporto.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneDDTTrasporto")
            End If
            If Not FunzioniDDTVendita.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneDDTVendita")
            End If
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(True, "SessionID") Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso")
            End If
          End If
        ' Here the order records are released before the in-transit ones, the reverse of sales
        ' orders. Subcontracting orders use this same sequence.
        Case "GestioneOrdiniAcquisto"
          Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' Purchase order records come first here, as the existing note says. A False on them
            ' skips the in-transit release and the counter.
            If Not FunzioniOrdiniAcquisto.SbloccaRecordOrdineAcquisto(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOrdineAcquisto_GestioneOrdiniAcquisto_" + (Sessione.SessionID))
            End If
            If Not FunzioniOrdiniAcquisto.SbloccaRecordOrdineInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOrdineInTransito_GestioneOrdiniAcquisto_" + (Sessione.SessionID))
            End If
            ' The counter step comes last, as it does for sales orders.
            If Not FunzioniOrdiniAcquisto.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneOrdiniAcquisto_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniOrdiniAcquisto.SbloccaRecordOrdineAcquisto(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOrdineAcquisto_GestioneOrdiniAcquisto")
            End If
            If Not FunzioniOrdiniAcquisto.SbloccaRecordOrdineInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOrdineInTransito_GestioneOrdiniAcquisto")
            End If
            If Not FunzioniOrdiniAcquisto.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore_GestioneOrdiniAcquisto")
            End If
          End If
        Case "GestioneOfferteVendita"
          ' Offers use one helper for all three steps in both branches.
          Dim FunzioniOfferteVendita As New FunzioniOfferteVendita(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' As with sales orders, in-transit offers are released first, so a failure here leaves
            ' both the offer records and the counter step uncalled.
            If Not FunzioniOfferteVendita.SbloccaRecordOffertaInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOffertaInTransito_GestioneOfferte_" + (Sessione.SessionID))
            End If
            If Not FunzioniOfferteVendita.SbloccaRecordOffertaVendita(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOffertae_GestioneOfferte_" + (Sessione.SessionID))
            End If
            If Not FunzioniOfferteVendita.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_GestioneOfferte_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniOfferteVendita.SbloccaRecordOffertaInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOffertaInTransito_GestioneOfferte")
            End If
            If Not FunzioniOfferteVendita.SbloccaRecordOffertaVendita(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOfferta_GestioneOfferte")
            End If
            If Not FunzioniOfferteVendita.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore_GestioneOfferte")
            End If
          End If
        ' Supplier DDTs release the DDT records and then the in-transit ones; this case has no
        ' counter step.
        Case "GestioneDDTFornitore"
          Dim FunzioniDDTFornitore As New FunzioniDDTFornitore(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' The forced branch passes the session ID to both steps, and the normal branch passes
            ' "SessionID".
            If Not FunzioniDDTFornitore.SbloccaRecordDDT(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordDDT_GestioneDDTFornitore_" + (Sessione.SessionID))
            End If
            If Not FunzioniDDTFornitore.SbloccaRecordDDTInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordDDTInTransito_GestioneDDTFornitore_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniDDTFornitore.SbloccaRecordDDT(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordDDT_GestioneDDTFornitore")
            End If
            If Not FunzioniDDTFornitore.SbloccaRecordDDTInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordDDTInTransito_GestioneDDTFornitore")
            End If
          End If
        ' Supplier invoices release the invoice records, then the in-transit ones, then the
        ' counter. The counter's message refers to the invoice protocol counter.
        Case "GestioneFattureFornitore"
          Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniFattureFornitore.SbloccaRecordFattura(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFattura_GestioneFattureFornitore_" + (Sessione.SessionID))
            End If
            If Not FunzioniFattureFornitore.SbloccaRecordFatturaInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFatturaInTransito_GestioneFattureFornitore_" + (Sessione.SessionID))
            End If
            ' The counter is released last, after both invoice record releases have returned True.
            If Not FunzioniFattureFornitore.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoreProtocolloFattura_GestioneFattureFornitore_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniFattureFornitore.SbloccaRecordFattura(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordFattura_GestioneFattureFornitore")
            End If
            If Not FunzioniFattureFornitore.SbloccaRecordFatturaInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordFatturaInTransito_GestioneFattureFornitore")
            End If
            If Not FunzioniFattureFornitore.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoreProtocolloFattura_GestioneFattureFornitore")
            End If
          End If
        Case "GestioneCommessa"
          ' Both helpers are built before the closure kind is checked, so they exist even when
          ' neither branch is taken.
          Dim FunzioniImportazionePLM As New FunzioniImportazionePLM(Sessione)
          Dim FunzioniCommessa As New FunzioniCommessa(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' The results of these two calls are not checked. A failed release here neither stops
            ' the closure nor makes the method return False.
            FunzioniImportazionePLM.SbloccaRecord(False, Sessione.SessionID)
            FunzioniCommessa.SbloccaRidistribuzioneCostiMagazzino(False, Sessione.SessionID)
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            ' In the normal branch too, the two calls run one after the other whatever their
            ' results, so a failed PLM release does not stop the cost redistribution release.
            FunzioniImportazionePLM.SbloccaRecord(True, "SessionID")
            FunzioniCommessa.SbloccaRidistribuzioneCostiMagazzino(True, "SessionID")
          End If
        Case "GestioneOrdiniContoLavoro"
          ' Subcontracting orders run three steps on one helper: order records, in-transit orders,
          ' counter.
          Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' The messages in this case repeat SbloccaRecordOrdineContoLavoro as their module
            ' part, so the step name at the front is what tells them apart in the log.
            If Not FunzioniOrdiniContoLavoro.SbloccaRecordOrdineContoLavoro(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOrdineContoLavoro_SbloccaRecordOrdineContoLavoro_" + (Sessione.SessionID))
            End If
            If Not FunzioniOrdiniContoLavoro.SbloccaRecordOrdineInTransito(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOrdineInTransito_SbloccaRecordOrdineContoLavoro_" + (Sessione.SessionID))
            End If
            If Not FunzioniOrdiniContoLavoro.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_SbloccaRecordOrdineContoLavoro_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniOrdiniContoLavoro.SbloccaRecordOrdineContoLavoro(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOrdineContoLavoro_SbloccaRecordOrdineContoLavoro")
            End If
            If Not FunzioniOrdiniContoLavoro.SbloccaRecordOrdineInTransito(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOrdineInTransito_SbloccaRecordOrdineContoLavoro")
            End If
            If Not FunzioniOrdiniContoLavoro.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore_SbloccaRecordOrdineContoLavoro")
            End If
          End If
        ' Warehouse analysis only deletes data and releases no records. The AS400 analysis
        ' parameters are deleted before the analysis tables are emptied.
        Case "AnalisiMagazzino"
          ' Warehouse analysis uses one helper for its two deletions in both branches.
          Dim FunzioniAnalisi As New FunzioniAnalisi(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniAnalisi.EliminaParametriPerAnalisiAS400(False, Sessione.SessionID) Then
              Throw New Exception("er_EliminaParametriPerAnalisiAS400_" + (Sessione.SessionID))
            End If
            ' The analysis tables are emptied only when the parameter deletion has returned True.
            If Not FunzioniAnalisi.SvuotaTabelleAnalisiMagazzinoAS400(False, Sessione.SessionID) Then
              Throw New Exception("er_SvuotaTabelleAnalisiMagazzinoAS400_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniAnalisi.EliminaParametriPerAnalisiAS400(True, "SessionID") Then
              Throw New Exception("er_EliminaParametriPerAnalisiAS400")
            End If
            If Not FunzioniAnalisi.SvuotaTabelleAnalisiMagazzinoAS400(True, "SessionID") Then
              Throw New Exception("er_SvuotaTabelleAnalisiMagazzinoAS400")
            End If
          End If
        Case "GestioneCampagnePromozionali"
          ' Promotional campaigns have a single release step, so its result alone decides whether
          ' the method returns True.
          Dim FunzioniCampagnePromozionali As New FunzioniCampagnePromozionali(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniCampagnePromozionali.SbloccaRecordCampagna(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordCampagna_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniCampagnePromozionali.SbloccaRecordCampagna(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordCampagna")
            End If
          End If
        Case "GestioneBudget"
          ' Budget has a single release step, with the usual False plus session ID or True plus
          ' "SessionID" arguments.
          Dim FunzioniBudget As New FunzioniBudget(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniBudget.SbloccaRecordBudget(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordBudget_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniBudget.SbloccaRecordBudget(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordBudget")
            End If
          End If
        Case "GestioneDistinteBase"
          'ESSENDO l UNICO ELEMENTO IN COMUNE QUELLO DEI PRODOTTI VADO A RICHIAMARE FUNZIONE CHE SBLOCCA PRODOTTO
          Dim FunzioniProdotti As New FunzioniProdotti(Sessione)
          ' Only the product record release runs here, with the same arguments as GestioneProdotti
          ' but without the counter step.
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniProdotti.SbloccaRecord(False, Sessione.SessionID) Then
              ' The message is the same text GestioneProdotti uses, so a log entry alone does not
              ' show which of the two modules was closing.
              Throw New Exception("er_SbloccaRecord_GestioneProdotti_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniProdotti.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneProdotti")
            End If
          End If
        ' Production cycles release product records first and then product family records.
        Case "GestioneCicliProduzione"
          ' Production cycles use one FunzioniProdotti helper for both the product and family
          ' releases.
          Dim FunzioniProdotti As New FunzioniProdotti(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniProdotti.SbloccaRecord(False, Sessione.SessionID) Then
              ' Unlike most forced-branch messages, these carry no session ID, so forced and
              ' normal failures of this case log the same text.
              Throw New Exception("er_SbloccaRecord_GestioneCicliProuzione")
            End If
            If Not FunzioniProdotti.SbloccaRecordFamiglia(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordFamiglia_GestioneCicliProuzione")
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniProdotti.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneCicliProuzione")
            End If
            If Not FunzioniProdotti.SbloccaRecordFamiglia(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordFamiglia_GestioneCicliProuzione")
            End If
          End If
        Case "GestioneOrdiniProduzione"
          ' Production orders run four steps: order records, production plant records, the counter
          ' and the pending barcode readings.
          Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Sessione)
          Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniOrdiniProduzione.SbloccaRecordOrdineProduzione(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordOrdineProduzione_" + (Sessione.SessionID))
            End If
            ' Plant records are released after order records, so a False on the orders leaves the
            ' plant, counter and barcode steps uncalled.
            If Not FunzioniOrdiniProduzione.SbloccaRecordImpiantoProduzione(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordImpiantoProduzione_" + (Sessione.SessionID))
            End If
            If Not FunzioniOrdiniProduzione.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore_" + (Sessione.SessionID))
            End If
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(False, Sessione.SessionID) Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniOrdiniProduzione.SbloccaRecordOrdineProduzione(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordOrdineProduzione")
            End If
            If Not FunzioniOrdiniProduzione.SbloccaRecordImpiantoProduzione(True, "SessionID") Then
              ' This normal-branch message still appends the session ID, unlike the other normal
              ' messages in this case.
              Throw New Exception("er_SbloccaRecordImpiantoProduzione_" + (Sessione.SessionID))
            End If
            If Not FunzioniOrdiniProduzione.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore")
            End If
            If Not FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(True, "SessionID") Then
              Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso")
            End If
          End If
        ' Product records are released before SbloccaRecordContrManutenAttrezzatura runs.
        Case "GestioneAttrezzature"
          Dim FunzioniAttrezzature As New FunzioniAttrezzature(Sessione)
          ' Both helpers are built from Sessione. Product records come first in both branches.
          Dim FunzioniProdotti As New FunzioniProdotti(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniProdotti.SbloccaRecord(False, Sessione.SessionID) Then
              ' The forced message ends in "_Tab_" plus the ID and the normal one in "_browser",
              ' so the log text shows which closure kind failed.
              Throw New Exception("er_SbloccaRecord_Prodotto_Attrezzature_Tab_" + (Sessione.SessionID))
            End If
            If Not FunzioniAttrezzature.SbloccaRecordContrManutenAttrezzatura(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordContrManutenAttrezzatura_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniProdotti.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_Prodotto_Attrezzature_browser")
            End If
            If Not FunzioniAttrezzature.SbloccaRecordContrManutenAttrezzatura(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordContrManutenAttrezzatura")
            End If
          End If
        Case "GestioneCespiti"
          ' The parameters are read again on every closure of this module, and the dictionary is
          ' only used to get the USADITTA value.
          Dim ModuliUtenteGestioneCespiti As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
          Dim UsaDitta As Boolean = True
          ' USADITTA defaults to True when the key is absent or its value is empty; otherwise
          ' Boolean.Parse decides. "True" and "false" parse in any letter case. A value such as
          ' "1" throws FormatException, which the handler below turns into a False result before
          ' any record of this module is released.
          If ModuliUtenteGestioneCespiti.ContainsKey("USADITTA") AndAlso ModuliUtenteGestioneCespiti("USADITTA") <> "" Then
            UsaDitta = Boolean.Parse(ModuliUtenteGestioneCespiti("USADITTA"))
          End If
          ' The helper is built only after USADITTA has been resolved, so a parse failure stops
          ' the method before any asset step runs.
          Dim FunzioniCespiti As New FunzioniCespiti(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            ' UsaDitta is passed to all three steps in both branches.
            If Not FunzioniCespiti.SbloccaRecordNuovaRichiesta(False, UsaDitta, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordNuovaRichiesta_" + (Sessione.SessionID))
            End If
            If Not FunzioniCespiti.SbloccaRecordPratica(False, UsaDitta, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordPratica_" + (Sessione.SessionID))
            End If
            ' The counter step runs after both record releases and gets the same UsaDitta value
            ' they received.
            If Not FunzioniCespiti.SbloccaContatore(False, UsaDitta, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore")
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            ' The normal branch keeps the three-step order, passing True, UsaDitta and
            ' "SessionID".
            If Not FunzioniCespiti.SbloccaRecordNuovaRichiesta(True, UsaDitta, "SessionID") Then
              Throw New Exception("er_SbloccaRecordNuovaRichiesta")
            End If
            If Not FunzioniCespiti.SbloccaRecordPratica(True, UsaDitta, "SessionID") Then
              Throw New Exception("er_SbloccaRecordPratica")
            End If
            If Not FunzioniCespiti.SbloccaContatore(True, UsaDitta, "SessionID") Then
              Throw New Exception("er_SbloccaContatore")
            End If
          End If
        ' Template records are released before ticket records, followed by the ticket counter and
        ' then the template counter.
        Case "GestioneTicket"
          ' The helper's second constructor argument is Nothing, as it is for FunzioniReclami
          ' below.
          Dim FunzioniTicket As New FunzioniTicket(Sessione, Nothing)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniTicket.SbloccaRecordModelloTicket(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordModelloTicket_" + (Sessione.SessionID))
            End If
            If Not FunzioniTicket.SbloccaRecordTicket(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordTicket_" + (Sessione.SessionID))
            End If
            ' The ticket counter is released before the template counter; a failure on it means
            ' the template counter step is not called.
            If Not FunzioniTicket.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore")
            End If
            If Not FunzioniTicket.SbloccaContatoreModello(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoreModello")
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniTicket.SbloccaRecordModelloTicket(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordModelloTicket")
            End If
            If Not FunzioniTicket.SbloccaRecordTicket(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordTicket")
            End If
            If Not FunzioniTicket.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore")
            End If
            If Not FunzioniTicket.SbloccaContatoreModello(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoreModello")
            End If
          End If
        Case "GestioneNoteSpesa"
          ' Expense notes release their records and then their counter, in both branches.
          Dim FunzioniNoteSpesa As New FunzioniNoteSpesa(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniNoteSpesa.SbloccaRecordNoteSpesa(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordNoteSpesa_" + (Sessione.SessionID))
            End If
            ' The counter message has no session ID even in the forced branch.
            If Not FunzioniNoteSpesa.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore")
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniNoteSpesa.SbloccaRecordNoteSpesa(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordNoteSpesa")
            End If
            If Not FunzioniNoteSpesa.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore")
            End If
          End If
        ' The statistics modules have no forced/normal split: the same three deletions run for
        ' either closure kind, always with the session ID and empty strings for the other
        ' arguments. Any of these four names routes here.
        Case "Statistiche", "StatAcquisti", "StatVendite", "StatOLAP"
          ' One statistics helper is built from Sessione, and its three deletions run in order
          ' whatever the value of ProvenienzaChiusura.
          Dim FunzioniStatistiche As New FunzioniStatistiche(Sessione)
          ' EliminaRicerche gets the session ID, an empty string and False in both statistics
          ' cases.
          If Not FunzioniStatistiche.EliminaRicerche(Sessione.SessionID, "", False) Then
            Throw New Exception("er_EliminaRicerche_" + (Sessione.SessionID))
          End If
          ' If the search deletion above returned False, this deletion and the filter deletion are
          ' not called.
          If Not FunzioniStatistiche.EliminaRigheTabellaStatisticheTemp(Sessione.SessionID, "", "") Then
            Throw New Exception("er_EliminaRigheTabellaStatisticheTemp_" + (Sessione.SessionID))
          End If
          If Not FunzioniStatistiche.EliminaRigheFiltriStatistiche(Sessione.SessionID, "", "", "", "") Then
            Throw New Exception("er_EliminaRigheFiltriStatistiche_" + (Sessione.SessionID))
          End If
        ' These are the same deletions as the general statistics group, except that Applicazione
        ' is passed where that group passes an empty string. The calls therefore receive the name
        ' of the closing module.
        Case "StatisticheMagazzino", "StatisticheConsegnato", "StatSellInWeekly"
          ' This group builds its own helper and runs the same three deletions in the same order
          ' as the general statistics group.
          Dim FunzioniStatistiche As New FunzioniStatistiche(Sessione)
          If Not FunzioniStatistiche.EliminaRicerche(Sessione.SessionID, "", False) Then
            Throw New Exception("er_EliminaRicerche_" + (Sessione.SessionID))
          End If
          ' Example: closing "StatisticheMagazzino" passes the session ID and
          ' "StatisticheMagazzino" here, whereas closing "StatVendite" would pass the session ID
          ' and "".
          If Not FunzioniStatistiche.EliminaRigheTabellaStatisticheTemp(Sessione.SessionID, Applicazione, "") Then
            Throw New Exception("er_EliminaRigheTabellaStatisticheTemp_" + (Sessione.SessionID))
          End If
          If Not FunzioniStatistiche.EliminaRigheFiltriStatistiche(Sessione.SessionID, Applicazione, "", "", "") Then
            Throw New Exception("er_EliminaRigheFiltriStatistiche_" + (Sessione.SessionID))
          End If
        Case "GestioneControlloQualita"
          ' Quality control runs three steps: specification records, non-conformity report records
          ' and the non-conformity report counter.
          Dim FunzioniControlloQualita As New FunzioniControlloQualita(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniControlloQualita.SbloccaRecordCapitolatoControllo(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordCapitolatoControllo_" + (Sessione.SessionID))
            End If
            If Not FunzioniControlloQualita.SbloccaRecordRapportoNonConformita(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordRapportoNonConformita_" + (Sessione.SessionID))
            End If
            ' The counter step is last, so it is called only after both record releases have
            ' returned True.
            If Not FunzioniControlloQualita.SbloccaContatoreRapportoNC(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoreRapportoNC_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniControlloQualita.SbloccaRecordCapitolatoControllo(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordCapitolatoControllo")
            End If
            If Not FunzioniControlloQualita.SbloccaRecordRapportoNonConformita(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordRapportoNonConformita")
            End If
            If Not FunzioniControlloQualita.SbloccaContatoreRapportoNC(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoreRapportoNC")
            End If

          End If
        ' The opportunity and request records are each followed by their number counter. The model
        ' records come next, then the model detail records.
        Case "GestioneCampionature"
          ' Sampling runs six steps on one helper, each of which has to succeed for the next to be
          ' called.
          Dim funzioni As New FunzioniCampionature(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not funzioni.SbloccaRecordopportunita(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordCampionatura_" + (Sessione.SessionID))
            End If
            If Not funzioni.SbloccaContatoreNumeroOpportunita(False, Sessione.SessionID) Then
              ' The two counter messages carry no session ID even in the forced branch, unlike the
              ' record messages around them.
              Throw New Exception("er_SbloccaContatoreNumeroOpportunita")
            End If
            If Not funzioni.SbloccaRecordRichiesta(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordRichiesta_" + (Sessione.SessionID))
            End If
            If Not funzioni.SbloccaContatoreNumeroRichiesta(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoreNumeroRichiesta")
            End If
            If Not funzioni.SbloccaRecordModello(False, Sessione.SessionID) Then
              Throw New Exception("er_sbloccarecordModello_" + (Sessione.SessionID))
            End If
            If Not funzioni.SbloccaRecordDettaglioModello(False, Sessione.SessionID) Then
              Throw New Exception("er_sbloccarecordDettaglioModello_" + (Sessione.SessionID))
            End If

          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not funzioni.SbloccaRecordopportunita(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordCampionatura")
            End If
            If Not funzioni.SbloccaContatoreNumeroOpportunita(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoreNumeroOpportunita")
            End If
            If Not funzioni.SbloccaRecordRichiesta(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordRichiesta")
            End If
            If Not funzioni.SbloccaContatoreNumeroRichiesta(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoreNumeroRichiesta")
            End If
            If Not funzioni.SbloccaRecordModello(False, Sessione.SessionID) Then
              Throw New Exception("er_sbloccarecordModello")
            End If
            If Not funzioni.SbloccaRecordDettaglioModello(False, Sessione.SessionID) Then
              Throw New Exception("er_sbloccarecordDettaglioModello")
            End If
          End If
        Case "GestionePremi"
          ' Prizes have a single release step in each branch.
          Dim FunzioniPremi As New FunzioniPremi(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniPremi.SbloccaRecordPremio(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordPremio_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniPremi.SbloccaRecordPremio(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordPremio")
            End If
          End If
        Case "GestioneReclami"
          ' The complaints helper takes Nothing as its second constructor argument, like
          ' FunzioniTicket.
          Dim FunzioniReclami As New FunzioniReclami(Sessione, Nothing)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniReclami.SbloccaRecordReclamo(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordReclamo_" + Sessione.SessionID)
            End If
            ' The complaint counter is released only after the complaint records have been
            ' released.
            If Not FunzioniReclami.SbloccaContatore(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatore")
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniReclami.SbloccaRecordReclamo(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecordReclamo")
            End If
            If Not FunzioniReclami.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore")
            End If
          End If
        Case "GestioneRapportini"
          ' Reports release only contract records. The normal branch passes Nothing rather than
          ' "SessionID".
          Dim FunzioniRapportini As New FunzioniRapportini(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniRapportini.SbloccaRecordContratto(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordContratto_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniRapportini.SbloccaRecordContratto(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordContratto")
            End If
          End If
        Case "GestioneResiComm"
          ' Commercial returns release their records and then their counter.
          Dim FunzioniResiComm As New FunzioniResiComm(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniResiComm.SbloccaRecordReso(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordReso_" + (Sessione.SessionID))
            End If
            If Not FunzioniResiComm.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniResiComm.SbloccaRecordReso(True, "SessionID") Then
              Throw New Exception("SbloccaRecordReso")
            End If
            If Not FunzioniResiComm.SbloccaContatore(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatore")
            End If
          End If
        ' Employee management releases the course category and EnteFormazione records after the
        ' element counters.
        Case "HR_GestDipendenti"
          ' Employee management runs four steps on one FunzioniHR helper: records, element
          ' counters, course categories and EnteFormazione.
          Dim FunzioniHR As New FunzioniHR(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniHR.SbloccaRecord(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_HR_GestDipendenti_" + (Sessione.SessionID))
            End If
            If Not FunzioniHR.SbloccaContatoriElemento(True, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaContatoriElemento_" + (Sessione.SessionID))
            End If
            If Not FunzioniHR.SbloccaRecordCategoriaCorso(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecordCategoriaCorso_HR_GestDipendenti_" + Sessione.SessionID)
            End If
            ' This message repeats the one used for SbloccaRecord at the start of this branch, so
            ' in the forced case the log does not separate the two steps.
            If Not FunzioniHR.SbloccaRecordEnteFormazione(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_HR_GestDipendenti_" + (Sessione.SessionID))
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniHR.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_HR_GestDipendenti")
            End If
            If Not FunzioniHR.SbloccaContatoriElemento(True, "SessionID") Then
              Throw New Exception("er_SbloccaContatoriElemento")
            End If
            If Not FunzioniHR.SbloccaRecordCategoriaCorso(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordCategoriaCorso")
            End If
            If Not FunzioniHR.SbloccaRecordEnteFormazione(True, Nothing) Then
              Throw New Exception("er_SbloccaRecordEnteFormazione")
            End If
          End If
        ' All five steps raise the same message, so the log does not say which record type could
        ' not be released.
        Case "GestioneAccessiHR"
          Dim FunzioniGestioneAccessiHR As New FunzioniGestioneAccessiHR(Sessione)
          ' Access management releases five record types in order: devices, zones, groups, time
          ' slots and access rules.
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniGestioneAccessiHR.SbloccaRecordDispositivo(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR_" + Sessione.SessionID)
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordZona(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR_" + Sessione.SessionID)
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordGruppo(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR_" + Sessione.SessionID)
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordFasciaOraria(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR_" + Sessione.SessionID)
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordRegolaAccesso(False, Sessione.SessionID) Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR_" + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniGestioneAccessiHR.SbloccaRecordDispositivo(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR")
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordZona(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR")
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordGruppo(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR")
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordFasciaOraria(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR")
            End If
            If Not FunzioniGestioneAccessiHR.SbloccaRecordRegolaAccesso(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord_GestioneAccessiHR")
            End If
          End If
        ' The accounting module releases only the CONAI summary header records.
        Case "Coge"
          ' Accounting uses FunzioniContabilita for its single CONAI step.
          Dim FunzioniContabilita As New FunzioniContabilita(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniContabilita.SbloccaRecordTestataRiepilogoCONAI(False, Sessione.SessionID) Then
              ' The message text names FunzioniAnagraficheCoGe, the same as the first
              ' chart-of-accounts step, so the log alone does not show that the accounting module
              ' failed.
              Throw New Exception("er_SbloccaRecord_FunzioniAnagraficheCoGe_" + (Sessione.SessionID))
            End If

          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniContabilita.SbloccaRecordTestataRiepilogoCONAI(True, Nothing) Then
              Throw New Exception("er_SbloccaRecord_FunzioniAnagraficheCoGe")
            End If

          End If


        Case "GestioneTariffeVettori"
          ' Carrier rates have a single record release in each branch.
          Dim FunzioniTariffeVettori As New FunzioniTariffeVettori(Sessione)
          If ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraForzata Then
            If Not FunzioniTariffeVettori.SbloccaRecord(False, Sessione.SessionID) Then
              ' This message separates its parts with spaces rather than underscores, so log
              ' searches on the underscore pattern will not match it.
              Throw New Exception("er_SbloccaRecord FunzioniTariffeVettori " + Sessione.SessionID)
            End If
          ElseIf ProvenienzaChiusura = TelnoVan.TelnoVan.ProvenienzaChiusura.ChiusuraNormale Then
            If Not FunzioniTariffeVettori.SbloccaRecord(True, "SessionID") Then
              Throw New Exception("er_SbloccaRecord FunzioniTariffeVettori")
            End If
          End If

      End Select
      ' This line is also reached when Applicazione matches none of the cases, since there is no
      ' Case Else. It is reached too when ProvenienzaChiusura is neither ChiusuraForzata nor
      ' ChiusuraNormale. In both situations nothing is released and the caller still gets True.
      Return True
    Catch ex As Exception
      ' Exceptions thrown by helper constructors, by the calls themselves or by Boolean.Parse are
      ' also caught here. The user written to the log comes from Login, not from the Sessione
      ' argument.
      Utility.LogRecord(ex, Login.Utente)
      ' False is the only thing the caller receives; the message that names the failed step is
      ' written only to the log record.
      Return False
    End Try
  End Function


#End Region

End Class
