' Splits a complaint into a parent and a new child complaint, and closes complaints through two
' overloads of ChiudiReclamo. SuddividiReclamo inserts the child and takes its quantity off the
' parent. Depending on the section of the type, it then redistributes the return-DDT rows and the
' defective quantity between the two. It also splits the component quantities in proportion and
' copies attachments and, when configured, notes and note headers to the child. All writes go
' through the caller's connection and transaction, and any failure is logged and reported as -1.
' The standalone ChiudiReclamo opens and commits its own transaction around the transactional
' overload, which loads the complaint and its type and delegates.
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniProdotti
Imports System.Text.RegularExpressions.Regex
Imports System.IO
Imports PWKernel.PWOptimization.FunzioniDashboard
Imports PWKernel.PWS_Interface.FunzioniPers
Imports System.Collections.Specialized

Partial Public Class FunzioniReclami


    ''' <summary>
    ''' Returns the key of the new child complaint, or -1 on any failure. It never commits or rolls
    ''' back, so after -1 the caller must roll back DBdataTran to discard the partial writes.
    ''' Lookups of the type, products and units use DBdataRead outside the transaction. DBArchivio
    ''' and its transaction are used only for copying attachments.
    ''' </summary>
    Public Function SuddividiReclamo(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KReclamoPadre As Integer, ByVal NumeroReclamo As String, ByVal DataReclamo As Integer, ByVal TipologiaReclamo As Integer, ByVal Elemento As String, ByVal CodiceProdotto As String, ByVal QtaReclamo As Decimal, ByVal SegnalazioneCliente As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal KFattOri As Integer, ByVal KRigaFattOri As Integer, ByVal ChiaveLotto As Integer, ByVal NumeroLotto As String, ByVal DataLotto As Integer, ByVal Motivo As String, ByVal CategoriaDifetto As String, ByVal Casistica As String, ByVal TipoInstallazione As String, ByVal Garanzia As GaranziaReclamo, ByVal TipoRitiro As TipoRitiroReclamo) As Integer

        Try
            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzProdotti As New FunzioniProdotti(Login)
            Dim FunzioniCommento As New FunzioniCommenti(Login)
            Dim FunzDocumentale As New FunzioniDocumentale(Login)
            ' The GestioneReclami parameters are read only for the COPIA_NOTE and COPIA_NOTECOMM
            ' flags near the end.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", "", True)
            Dim StrSql As StringCollection = Nothing

            ' Collects the parent and child keys when the parent already has received goods, so
            ' that their return data can be recalculated once the DDT rows have been rewritten.
            Dim Aggiornamento As New ArrayList

            'recupero il reclamo padre
            Dim ReclamoPadre As Reclamo = RecuperaReclamo(DBdata, DBdataTran, KReclamoPadre)
            ' A key of zero or less means the parent could not be loaded.
            If ReclamoPadre.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & KReclamoPadre)

            'inserisco
            Dim ChiaveFiglio As Integer = InserisciReclamo(DBdata, DBdataTran, NumeroReclamo, DataReclamo, TipologiaReclamo, Elemento, CodiceProdotto, QtaReclamo, SegnalazioneCliente, ChiaveDDT, ChiaveRigaDDT, KFattOri, KRigaFattOri, ChiaveLotto, NumeroLotto, DataLotto, Motivo, CategoriaDifetto, Casistica, TipoInstallazione, ReclamoPadre.KReclamoPadre, Garanzia, TipoRitiro, ReclamoPadre.Commento, ReclamoPadre.NumeroReclamoCliente)
            ' The child is linked to the parent's own KReclamoPadre value, not to the
            ' KReclamoPadre argument. It inherits the parent's Commento and customer complaint
            ' number, and every other field comes from the arguments.
            If ChiaveFiglio <= 0 Then Throw New Exception("er_InserisciReclamo_" & NumeroReclamo)

            If ReclamoPadre.QtaRicevuta > 0 Then
                Aggiornamento.Add(ReclamoPadre.Chiave)
                Aggiornamento.Add(ChiaveFiglio)
            End If

            ' The parent keeps what is left after the split, for example 10 - 4 = 6. QtaReclamo is
            ' not checked against the parent's quantity, so a larger split gives a negative value
            ' here.
            Dim QtaNuova As Decimal = ReclamoPadre.QuantitaReclamo - QtaReclamo
            If Not (ModificaQtaReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, QtaNuova)) Then Throw New Exception("er_ModificaQtaReclamo_" & ReclamoPadre.Chiave)

            'recupero tipologia reclamo
            Dim TipoReclamoPadre As TipologiaReclamo
            ' The type is looked up from the TipologiaReclamo argument, which is the child's type,
            ' and it decides which of the sections below run.
            TipoReclamoPadre = RecuperaTipologiaReclamo(DBdataRead, TipologiaReclamo, False)
            If TipoReclamoPadre.Chiave <= 0 Then Throw New Exception("er_RecuperaTipologiaReclamo_" & TipologiaReclamo)

            'modifico le quantita
            If TipoReclamoPadre.TipoSezione = SezioneTipoReclamo.CommercialeRicezione OrElse TipoReclamoPadre.TipoSezione = SezioneTipoReclamo.CommercialeRicezioneQualità Then

                ' If(…, "") treats a missing pickup code as empty, so pickup data is copied to the
                ' child only when the parent actually has one.
                If If(ReclamoPadre.CodiceRitiro, "").Trim <> "" Then
                    If Not (ModificaDatiRitiro(DBdata, DBdataTran, ChiaveFiglio, ReclamoPadre.CodiceRitiro, ReclamoPadre.DataRitiro)) Then Throw New Exception("er_ModificaDatiRitiro_" & ChiaveFiglio)
                End If

                Dim ListaDDT As ArrayList
                ListaDDT = RecuperaListaDDTRientroDaReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave)
                ' Nothing signals a read failure. An empty list is valid and simply leaves the
                ' loop below with nothing to do.
                If ListaDDT Is Nothing Then Throw New Exception("er_RecuperaListaDDTRientroDaReclamo_" & ReclamoPadre.Chiave)

                'elimino tutti i ddt rientro
                StrSql = New StringCollection()
                StrSql.Add("CHIAVERECLAMO=" & ReclamoPadre.Chiave)
                ' With UsaDittaNuovo, rows for the current company or with no company are deleted;
                ' single quotes in the company code are doubled for the SQL text.
                If UsaDittaNuovo Then StrSql.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")

                ' Only a negative result is an error, so a parent with no DDT rows passes.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_ddtfor", StrSql, True) < 0 Then
                    Throw New Exception("er_delete_dt_reclami_ddtfor_KRECLAMO_" & ReclamoPadre.Chiave)
                End If

                ' The parent's share is capped by its quantity as loaded before the split, not by
                ' QtaNuova.
                Dim QtaDaRientrare As Decimal = ReclamoPadre.QuantitaReclamo
                Dim QtaMancantePadre As Decimal = QtaReclamo

                'inserisco i ddt di rientro
                For Each DDT As DDTRientroReclamo In ListaDDT
                    ' The child is filled first from the DDTs in list order. Example: child 4,
                    ' DDTs received 3 and 6. The first gives 3 to the child, leaving 1 missing;
                    ' the second gives 1 to the child and keeps 5 for the parent.
                    If QtaMancantePadre > 0 Then
                        If DDT.QtaRicevuta > QtaMancantePadre Then
                            If Not (InserisciDDTRientroReclamo(DBdata, DBdataTran, ChiaveFiglio, DDT.ChiaveDDT, DDT.ChiaveRigaDDT, DDT.NumeroDDT, DDT.DataDDT, DDT.CausaleDDt, DDT.MagaDestDDt, DDT.Lotto, DDT.ColliRicevuti, QtaMancantePadre, DDT.UserRicezione, DDT.DataRicezione, DDT.NotaRicezione) > 0) Then Throw New Exception("er_InserisciDDTRientroReclamo")
                            DDT.QtaRicevuta -= QtaMancantePadre
                            QtaMancantePadre = 0
                        Else
                            If Not (InserisciDDTRientroReclamo(DBdata, DBdataTran, ChiaveFiglio, DDT.ChiaveDDT, DDT.ChiaveRigaDDT, DDT.NumeroDDT, DDT.DataDDT, DDT.CausaleDDt, DDT.MagaDestDDt, DDT.Lotto, DDT.ColliRicevuti, DDT.QtaRicevuta, DDT.UserRicezione, DDT.DataRicezione, DDT.NotaRicezione) > 0) Then Throw New Exception("er_InserisciDDTRientroReclamo")
                            QtaMancantePadre -= DDT.QtaRicevuta
                            DDT.QtaRicevuta = 0
                        End If
                    End If

                    ' A DDT fully consumed by the child produces no parent row.
                    If DDT.QtaRicevuta <= 0 Then Continue For

                    ' The parent then takes what remains of the DDT, up to QtaDaRientrare. In the
                    ' example above, 5 ≤ 10, so the parent gets 5 and QtaDaRientrare drops to 5.
                    If QtaDaRientrare > 0 Then

                        If DDT.QtaRicevuta > QtaDaRientrare Then
                            If Not (InserisciDDTRientroReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, DDT.ChiaveDDT, DDT.ChiaveRigaDDT, DDT.NumeroDDT, DDT.DataDDT, DDT.CausaleDDt, DDT.MagaDestDDt, DDT.Lotto, DDT.ColliRicevuti, QtaDaRientrare, DDT.UserRicezione, DDT.DataRicezione, DDT.NotaRicezione) > 0) Then Throw New Exception("er_InserisciDDTRientroReclamo")
                            DDT.QtaRicevuta -= QtaDaRientrare
                            QtaDaRientrare = 0
                        Else
                            If Not (InserisciDDTRientroReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, DDT.ChiaveDDT, DDT.ChiaveRigaDDT, DDT.NumeroDDT, DDT.DataDDT, DDT.CausaleDDt, DDT.MagaDestDDt, DDT.Lotto, DDT.ColliRicevuti, DDT.QtaRicevuta, DDT.UserRicezione, DDT.DataRicezione, DDT.NotaRicezione) > 0) Then Throw New Exception("er_InserisciDDTRientroReclamo")
                            QtaDaRientrare -= DDT.QtaRicevuta
                            DDT.QtaRicevuta = 0
                        End If
                    End If

                    ' When the DDT still has quantity after the parent's cap, the leftover is
                    ' added to the parent as an extra row for the same DDT line. This means no
                    ' received quantity is dropped.
                    If DDT.QtaRicevuta <= 0 Then Continue For

                    If Not (InserisciDDTRientroReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, DDT.ChiaveDDT, DDT.ChiaveRigaDDT, DDT.NumeroDDT, DDT.DataDDT, DDT.CausaleDDt, DDT.MagaDestDDt, DDT.Lotto, DDT.ColliRicevuti, DDT.QtaRicevuta, DDT.UserRicezione, DDT.DataRicezione, DDT.NotaRicezione) > 0) Then Throw New Exception("er_InserisciDDTRientroReclamo")

                Next
            End If

            If Aggiornamento.Count > 0 Then
                ' Runs after the DDT rows are rewritten, so the recalculation sees the new split.
                If Not (AggiornaDatiRientriSuReclami(DBdata, DBdataTran, Aggiornamento)) Then Throw New Exception("er_AggiornaDatiRientriSuReclamiSuddivisione")
            End If

            'quantita difettose
            If TipoReclamoPadre.TipoSezione = SezioneTipoReclamo.CommercialeQualità OrElse TipoReclamoPadre.TipoSezione = SezioneTipoReclamo.CommercialeRicezioneQualità Then

                Dim QuantitaDifettose As Decimal = 0
                ' When every unit was defective, the parent keeps QtaNuova defectives and the
                ' child gets exactly its split quantity. Example: 10 of 10 defective, split 4
                ' gives the parent 6 and the child 4.
                If ReclamoPadre.QuantitaReclamo = ReclamoPadre.QtaDifettosi Then
                    If Not (ModificaQtaDifettosiReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, QtaNuova)) Then Throw New Exception("er_ModificaSezQualita_" & ChiaveFiglio)

                    QuantitaDifettose = QtaReclamo

                Else

                    If ReclamoPadre.QtaDifettosi = 0 Then
                        QuantitaDifettose = 0
                    Else
                        ' Defectives stay with the parent while they fit in its new quantity.
                        ' Example: parent 10 with 5 defective, split 4, QtaNuova 6 > 5 gives the
                        ' child 0.
                        If QtaNuova > ReclamoPadre.QtaDifettosi Then
                            QuantitaDifettose = 0
                        Else
                            If Not (ModificaQtaDifettosiReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, QtaNuova)) Then Throw New Exception("er_ModificaSezQualita_" & ChiaveFiglio)
                            ' The overflow moves to the child. Example: parent 10 with 7
                            ' defective, split 4, QtaNuova 6 gives the parent 6 and the child 7 -
                            ' 6 = 1.
                            QuantitaDifettose = ReclamoPadre.QtaDifettosi - QtaNuova
                        End If
                    End If
                End If

                ' Copies the parent's analysis data to the child with the computed defective
                ' quantity, but with the child's own type and warranty.
                If Not (ModificaSezQualita(DBdata, DBdataTran, ChiaveFiglio, ReclamoPadre.DescAnalisi, ReclamoPadre.DataAnalisi, ReclamoPadre.UserAnalisi, ReclamoPadre.EsitoReclamo, ReclamoPadre.CodiceCausa, ReclamoPadre.DettaglioCausa, ReclamoPadre.Responsabilita, QuantitaDifettose, ReclamoPadre.NumeroLotto, ReclamoPadre.NumAzCorr, ReclamoPadre.DataAzCorr, ReclamoPadre.TipoAnalisi, ReclamoPadre.OreAnalisi, TipologiaReclamo, ReclamoPadre.RotazioneManuale, ReclamoPadre.CollegamentoOffline, ReclamoPadre.Riprogrammazione, ReclamoPadre.Allarme, ReclamoPadre.Funzionamento, ReclamoPadre.TestAnalisi, Garanzia)) Then Throw New Exception("er_ModificaSezQualita_" & ChiaveFiglio)

            Else

                ' Without a quality section the child gets no analysis data, and the parent's
                ' defectives are only capped at its new quantity.
                If ReclamoPadre.QtaDifettosi > QtaNuova Then
                    If Not (ModificaQtaDifettosiReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, QtaNuova)) Then Throw New Exception("er_ModificaSezQualita_" & ChiaveFiglio)
                End If

            End If

            'richiamo i componenti
            Dim ListaComp As ArrayList = RecuperaComponentiReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave)
            ' A missing or empty component list skips the split; every component found must
            ' resolve to a product and a unit of measure, or the whole split fails.
            If Not (ListaComp Is Nothing OrElse ListaComp.Count <= 0) Then
                Dim RifCarico As UnitaMisura
                RifCarico = Nothing
                Dim RifProd As Prodotto
                RifProd = Nothing
                For Each Comp As ComponenteReclamo In ListaComp

                    'controllo il prodotto e l'unita di misura
                    RifProd = FunzProdotti.PrelevaProdotto(DBdataRead, Comp.Componente, False, False)
                    If If(RifProd.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Comp.Componente)

                    RifCarico = FunzAnagrafiche.RecuperaUnitaMisura(DBdataRead, RifProd.UnitaMisura)
                    If If(RifCarico.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaUnitaMisura_" & RifProd.UnitaMisura)

                    ' The parent keeps Quantita × QtaNuova / parent quantity, rounded to the
                    ' unit's decimals, and the child gets the exact remainder, so the total is
                    ' preserved. Example: 5 × 6 / 10 = 3 gives the parent 3 and the child 2.
                    ' Math.Round on Decimal rounds halves to even, and a parent quantity of zero
                    ' throws and ends in -1.
                    Dim QuantitaComp As Decimal = Math.Round(((Comp.Quantita * QtaNuova) / ReclamoPadre.QuantitaReclamo), RifCarico.DecimaliArrotondamento)

                    'modifico il reclamo attuale di componente
                    If Not (ModificaQtaComponenteReclamo(DBdata, DBdataTran, Comp.Chiave, QuantitaComp)) Then Throw New Exception("er_ModificaQtaComponenteReclamo_" & Comp.Chiave)

                    'inserisco il reclamo figlio
                    If Not (InserisciComponenteReclamo(DBdata, DBdataTran, ChiaveFiglio, Comp.Fornitore, Comp.Componente, Comp.ChiaveLotto, Comp.NumeroLotto, Comp.Quantita - QuantitaComp)) Then Throw New Exception("er_InserisciComponenteReclamo")
                Next
            End If

            'gli allegati
            Dim ListaAllegati As ArrayList = RecuperaAllegatiReclamo(DBdata, DBdataTran, ReclamoPadre.Chiave, Nothing, FunzioniDocumentale.Pubblicazione.NonSpecificata)
            ' Each parent attachment is saved again as a new document referencing the child, and
            ' then linked to the child.
            If Not (ListaAllegati Is Nothing OrElse ListaAllegati.Count <= 0) Then

                For Each Allegato As AllegatoReclamo In ListaAllegati
                    Dim DocProp As DocumentProperty = FunzDocumentale.ProprietaDocumento(DBdata, DBdataTran, Allegato.CodiceDocumento)
                    ' A code of zero or less means the document properties could not be read.
                    If DocProp.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento")

                    Dim KDocumento As Long = 0
                    ' A path type matched by no Case leaves KDocumento at 0, and that value is
                    ' what gets linked below.
                    Select Case DocProp.TipoPercorso
                        Case TipoPercorso.Assoluto
                            ' For absolute paths, the same file is passed as both target and
                            ' source, so the new document points at the parent's file.
                            KDocumento = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocProp.File, DocProp.File, DocProp.AliasCodice, DocProp.Descrizione, DocProp.TipoDocumento, DocProp.Numero, DocProp.TipoRiferimento, ChiaveFiglio, Login.Utente, DocProp.Versione, DocProp.Mime, CInt(Date.Today.ToString("yyyyMMdd")), DocProp.TipoPercorso, DocProp.Comunicazione, DocProp.EleIntestatario, 0)
                            If KDocumento = 0 Then Throw New Exception("er_copiaallegato")

                        Case TipoPercorso.Relativo
                            ' The new file name is a timestamp to the second and a unique suffix,
                            ' with the Mime value used as the extension.
                            Dim NuovoFile As String = Utility.CreatePath(1, DocProp.TipoDocumento, "", "", 0, "") & "Allegato_" & Date.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & "." & DocProp.Mime
                            ' The parent's file is the source, and the generated name under the
                            ' document type's path is the target, so the child gets its own copy.
                            KDocumento = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NuovoFile, DocProp.File, DocProp.AliasCodice, DocProp.Descrizione, DocProp.TipoDocumento, DocProp.Numero, DocProp.TipoRiferimento, ChiaveFiglio, Login.Utente, DocProp.Versione, DocProp.Mime, CInt(Date.Today.ToString("yyyyMMdd")), DocProp.TipoPercorso, DocProp.Comunicazione, DocProp.EleIntestatario, 0)
                            If KDocumento = 0 Then Throw New Exception("er_copiaallegato")

                        Case TipoPercorso.Database
                            ' The content is first written to a temporary file under the generic
                            ' path, whose name is unique only to the second.
                            Dim NuovoFile As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & "Allegato_" & Date.Now.ToString("yyyyMMddHHmmss") & "." & DocProp.Mime
                            Dim EsitoCopiaAllegato As Boolean
                            EsitoCopiaAllegato = FunzDocumentale.RecuperaFileFromDatabase(DBArchivio, DBArchivioTran, DocProp.Codice, NuovoFile)
                            If Not EsitoCopiaAllegato Then Throw New Exception("er_RecuperaFileFromDatabase")

                            Try
                                KDocumento = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocProp.File, NuovoFile, DocProp.AliasCodice, DocProp.Descrizione, DocProp.TipoDocumento, DocProp.Numero, DocProp.TipoRiferimento, ChiaveFiglio, Login.Utente, DocProp.Versione, DocProp.Mime, CInt(Date.Today.ToString("yyyyMMdd")), DocProp.TipoPercorso, DocProp.Comunicazione, DocProp.EleIntestatario, 0)
                                If KDocumento = 0 Then Throw New Exception("er_copiaallegato")
                            Finally
                                ' The temporary file is deleted whether or not saving succeeded.
                                IO.File.Delete(NuovoFile)
                            End Try
                        Case TipoPercorso.PWArchivio

                            ' A blank or missing path means the file could not be fetched from the
                            ' archive, and the split fails.
                            Dim csvFile As String = If(FunzDocumentale.RecuperaFileFromPWArchivio(DocProp), "")
                            If (csvFile).Trim() = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & DocProp.Codice)

                            Try
                                KDocumento = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, "", csvFile, DocProp.AliasCodice, DocProp.Descrizione, DocProp.TipoDocumento, DocProp.Numero, DocProp.TipoRiferimento, ChiaveFiglio, Login.Utente, DocProp.Versione, DocProp.Mime, CInt(Date.Today.ToString("yyyyMMdd")), DocProp.TipoPercorso, DocProp.Comunicazione, DocProp.EleIntestatario, 0)
                                If KDocumento = 0 Then Throw New Exception("er_copiaallegato")
                            Finally
                                ' The fetched local file is removed after saving, even on failure.
                                IO.File.Delete(csvFile)
                            End Try

                    End Select

                    ' Links the saved document to the child with the attachment's own description,
                    ' type and Auto flag.
                    If Not InserisciAllegatoReclamo(DBdata, DBdataTran, ChiaveFiglio, KDocumento, Allegato.Descrizione, Allegato.TipoDocumento, Allegato.Auto) Then Throw New Exception("er_InserisciAllegatoReclamo")

                Next
            End If

            ' The flag must be present, non-blank and parse as a Boolean. Boolean.Parse throws on
            ' other text such as "1", which ends the split with -1.
            If Parametri.ContainsKey("COPIA_NOTE") AndAlso If(Parametri("COPIA_NOTE"), "").Trim <> "" AndAlso Boolean.Parse(Parametri("COPIA_NOTE")) Then
                ' Normal notes are copied in HTML form without a header (0). Each one keeps its
                ' TIPONOTA code.
                Dim Commenti = RecuperaCommenti(DBdata, DBdataTran, ReclamoPadre.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Normali, 0)

                If Not (Commenti Is Nothing OrElse Commenti.Count <= 0) Then
                    For Each Comm As Nota In Commenti
                        If InserisciCommento(DBdata, DBdataTran, ChiaveFiglio, Comm.pa, Comm.CampiCodice("TIPONOTA"), 0) <= 0 Then
                            Throw New Exception("er_InserisciCommento")
                        End If
                    Next
                End If


            End If

            If Parametri.ContainsKey("COPIA_NOTECOMM") AndAlso If(Parametri("COPIA_NOTECOMM"), "").Trim <> "" AndAlso Boolean.Parse(Parametri("COPIA_NOTECOMM")) Then

                'elimino tutte le testate dal figlio
                StrSql = New StringCollection()
                ' Any note headers already on the child are removed first, so the copied set
                ' replaces them instead of adding duplicates.
                StrSql.Add("CHIAVERECLAMO=" & ChiaveFiglio)
                If UsaDittaNuovo Then StrSql.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")

                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_note_head", StrSql, True) < 0 Then
                    Throw New Exception("er_delete_dt_reclami_note_head_" & ChiaveFiglio)
                End If

                ' Headers of every conversation type are copied; each new header key is then used
                ' to attach that header's commercial notes to the child.
                Dim Commenti = RecuperaTestateCommenti(DBdata, DBdataTran, ReclamoPadre.Chiave, "", TipologiaConversazione.All)

                If Not (Commenti Is Nothing OrElse Commenti.Count <= 0) Then
                    For Each Comm As TestataCommento In Commenti
                        Dim ChiaveTestata = InserisciTestataCommenti(DBdata, DBdataTran, ChiaveFiglio, Comm.Oggetto, Comm.UtentiCoinvolti, Comm.TipologiaConv, False)
                        If ChiaveTestata <= 0 Then
                            Throw New Exception("er_InserisciTestataCommenti")
                        End If
                        ' The notes are read by the header's own complaint and key, so only the
                        ' notes under that header are copied.
                        Dim CommentiFiglio = RecuperaCommenti(DBdata, DBdataTran, Comm.KReclamo, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Commerciali, Comm.Chiave)
                        If Not (CommentiFiglio Is Nothing OrElse CommentiFiglio.Count <= 0) Then
                            For Each Comm1 As Nota In CommentiFiglio
                                If InserisciCommento(DBdata, DBdataTran, ChiaveFiglio, Comm1.pa, Comm1.CampiCodice("TIPONOTA"), ChiaveTestata) <= 0 Then
                                    Throw New Exception("er_InserisciCommento")
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            ' Reached only when every step succeeded.
            Return ChiaveFiglio

        Catch ex As Exception
            ' Errors are logged and returned as -1 instead of being rethrown.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#Region "Chiusura Reclamo"

    ''' <summary>
    ''' Runs the close in its own connection and transaction on the company database and returns
    ''' False instead of throwing.
    ''' </summary>
    Public Function ChiudiReclamo(ByVal Chiave As Integer, ByVal StatoChiusura As String, ByVal NotaChiusura As String, ByVal DataChiusura As Integer, ByVal UserChiusura As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DbdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction spans the whole close, so it is committed only if every step inside
            ' succeeded.
            DbdataTran = DBdata.BeginTransaction()
            If Not (ChiudiReclamo(DBdata, DbdataTran, Chiave, StatoChiusura, NotaChiusura, DataChiusura, UserChiusura)) Then Throw New Exception("er_ChiudiReclamo_" & Chiave)

            DbdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back only if the transaction was started. A failure opening the connection
            ' leaves it at Nothing.
            If Not IsNothing(DbdataTran) Then DbdataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every path, including after a failed rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's transaction without committing or rolling back. On False, the caller
    ''' decides what to do with the pending work.
    ''' </summary>
    Public Function ChiudiReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal StatoChiusura As String, ByVal NotaChiusura As String, ByVal DataChiusura As Integer, ByVal UserChiusura As String) As Boolean

        Try

            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)

            'recupero il reclamo
            Dim Reclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, Chiave)
            ' A key of zero or less means the complaint does not exist, and nothing is changed.
            If Reclamo.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & Chiave)

            'recupero il tipo di reclamo
            Dim TipoReclamo As TipologiaReclamo = RecuperaTipologiaReclamo(DBdata, DBdataTran, Reclamo.TipologiaReclamo, False)
            ' Unlike SuddividiReclamo, the type is read inside the caller's transaction.
            If TipoReclamo.Chiave <= 0 Then Throw New Exception("er_recuperaTipologiaReclamo_" & Reclamo.TipologiaReclamo)

            ' Delegates the actual close to the overload that takes the loaded complaint and its
            ' type.
            If Not (ChiudiReclamo(DBdata, DBdataTran, Reclamo, TipoReclamo, StatoChiusura, NotaChiusura, DataChiusura, UserChiusura)) Then Throw New Exception("er_ChiudiReclamo_" & Reclamo.Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region


End Class
