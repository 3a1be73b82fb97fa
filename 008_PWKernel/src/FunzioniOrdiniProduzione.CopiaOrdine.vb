' Copies a production order, with a chosen set of its parts, into a new order, and realigns the
' product description stored on an order. CopiaOrdineProduzione inserts the new order row first.
' It then copies notes, packaging, references, bill of materials, phases and attachments from the
' source order as its flags ask, and commits the company and archive transactions only after every
' step has succeeded. RiallineaDescrizioniOrdineProduzione and ModificaDescrizioneProdottoODP each
' come as a pair: a public wrapper opens its own connection and transaction and commits, while the
' overload works inside a caller's transaction and never commits. InserisciSpecificaSuFase copies
' the specifications of a cycle phase onto a phase of an order.
Imports System.Data.Odbc
Imports System.IO
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports System.Data.OleDb


Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' copia un ordine di produzione e restituisce la chiave dell'ordine copiato.
    ''' </summary>
    ''' <param name="ChiaveOrdineOrigine"></param>
    ''' <param name="NumeroOrdine"></param>
    ''' <param name="DataOrdine"></param>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="Magazzino"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="CodiceLineaProduzione"></param>
    ''' <param name="DataConsegnaRichiesta"></param>
    ''' <param name="CodiceCommessa"></param>
    ''' <param name="CopiaReferenza"></param>
    ''' <param name="CopiaImballi"></param>
    ''' <param name="CopiaNote"></param>
    ''' <param name="CopiaDistinta"></param>
    ''' <param name="CopiaFasi"></param>
    ''' <param name="CopiaAllegati"></param>
    ''' <returns>ritorna -1 in caso di errore, >0 chiave ordine</returns>
    ''' <remarks></remarks>
    Public Function CopiaOrdineProduzione(ByVal ChiaveOrdineOrigine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal Quantita As Double, ByVal CodiceLineaProduzione As String, ByVal DataConsegnaRichiesta As Integer, ByVal CodiceCommessa As String, ByVal CopiaReferenza As Boolean, ByVal CopiaImballi As Boolean, ByVal CopiaNote As Boolean, ByVal CopiaDistinta As Boolean, ByVal CopiaFasi As Boolean, ByVal CopiaAllegati As Boolean) As Integer

        ' Connection for all writes to the company database; its transaction DBAziendaT covers the
        ' whole copy, so a failure at any step undoes every row inserted or deleted before it.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaT As OdbcTransaction = Nothing

        ' Second connection to the same company database with no transaction, used for reads such
        ' as the production line lookup and handed to the insert and delete helpers as their first
        ' argument.
        Dim DBAziendaLocal As New OdbcConnection

        ' Connection to the archive database, with its own transaction DBArchivioT, used only by
        ' the attachment copy through SalvaFile and RecuperaFileFromDatabase.
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioT As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaLocal.ConnectionString = Login.DBAziendaString
            DBAziendaLocal.Open()

            DBAziendaT = DBAzienda.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()

            DBArchivioT = DBArchivio.BeginTransaction

            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The line is read on the non-transactional connection; a blank Codice means the line
            ' was not found, and the copy stops before anything is written.
            Dim LineaProduzione As FunzioniAnagrafiche.LineaProduzione = FunzioniAnagrafiche.RecuperaLineaProduzione(DBAziendaLocal, CodiceLineaProduzione)
            If Trim(LineaProduzione.Codice) = "" Then
                Throw New Exception("er_RecuperaLineaProduzione")
            End If

            Dim Inizio As Integer = 0
            Dim Fine As Integer = 0
            ' Computes the start and end dates Inizio and Fine from the product, the requested
            ' delivery date and the quantity; these two values are reused later for the copied
            ' components and phases instead of the source order's dates.
            If Not CalcolaDataInizioFineApprovvigionamento(DBAzienda, DBAziendaT, CodiceProdotto, DataConsegnaRichiesta, CType(Quantita, Decimal), Inizio, Fine, True) Then
                Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")
            End If

            ' Creates the new order row from the caller's values, not from the source order, and
            ' takes the line's Codice and Reparto. The argument Not CopiaImballi sets that
            ' position to True only when packaging is not being copied from the source.
            Dim ChiaveOrdine As Integer = InserisciRigaOrdineProduzione(DBAziendaLocal, DBAzienda, DBAziendaT, NumeroOrdine, DataOrdine, CodiceProdotto, Magazzino, Quantita, LineaProduzione.Codice, LineaProduzione.Reparto, DataConsegnaRichiesta, Inizio, Fine, CodiceCommessa, "", TipoNotaRigaOrdineProduzione.Utente, False, True, True, False, Not CopiaImballi, 0, True)
            If ChiaveOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")


            ' Stays an empty default object when no copy flag is set, because the source order is
            ' then never read.
            Dim RigaOrdine As New OrdineProduzione

            ' The source order is loaded only if at least one part must be copied from it. Notes
            ' are loaded only when CopiaNote is set, and a key of zero or less means the source
            ' was not found.
            If CopiaImballi OrElse CopiaReferenza OrElse CopiaNote OrElse CopiaAllegati OrElse CopiaDistinta OrElse CopiaFasi Then
                RigaOrdine = RecuperaRigaOrdineProduzione(DBAzienda, DBAziendaT, ChiaveOrdineOrigine, CopiaNote, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdineOrigine)
            End If

            If CopiaNote Then
                ' Only notes whose TIPONOTA equals Utente are copied; other note types are
                ' skipped. Each copy keeps its type and its RIPORTASUORDINE flag.
                For Each Nota As FunzioniCommenti.Nota In RigaOrdine.ListaNote

                    If Nota.CampiCodice.Item("TIPONOTA") <> TipoNotaRigaOrdineProduzione.Utente Then
                        Continue For
                    End If

                    Dim ChiaveNota As Integer = InserisciNotaRigaOrdine(DBAzienda, DBAziendaT, ChiaveOrdine, Nota.Nota, CType(Nota.CampiCodice.Item("TIPONOTA"), TipoNotaRigaOrdineProduzione), CType(Nota.CampiCodice.Item("RIPORTASUORDINE"), Boolean))
                    If ChiaveNota <= 0 Then Throw New Exception("er_InserisciNotaRigaOrdine_" & RigaOrdine.Chiave)
                Next
            End If


            If CopiaImballi Then
                ' Packaging keys are taken from the whole dt_ordprz_imb table rather than per
                ' order. If the current maximum is 57, the copied packages get 58, 59 and so on.
                ' When the table is empty, the concatenation with "" yields an empty string and
                ' numbering starts at 1.
                Dim ChiaveImballo As Integer = 1
                Dim Query As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ordprz_imb"
                Dim Comando As New OdbcCommand(Query, DBAzienda, DBAziendaT)
                Dim Ris As String = Comando.ExecuteScalar & ""
                If Ris.Trim <> "" Then
                    ChiaveImballo = Integer.Parse(Ris) + 1
                End If

                ' Packaging is read from RigaOrdine.Chiave, the source order, and each row is
                ' inserted under the new ChiaveOrdine with the caller's DataOrdine and
                ' CodiceLineaProduzione.
                Dim ImballiOrdine As ArrayList = RecuperaImballiOrdine(DBAzienda, DBAziendaT, RigaOrdine.Chiave, "")

                For Each ImballoOrdine As ImballoOrdine In ImballiOrdine
                    If InserisciImballoOrdine(DBAzienda, DBAziendaT, ChiaveOrdine, ChiaveImballo, ImballoOrdine.CodiceGruppoImballi, ImballoOrdine.CodiceComponente, ImballoOrdine.Magazzino, ImballoOrdine.UM, ImballoOrdine.QuantitaImballi, ImballoOrdine.CapacitaImballo, 0, ImballoOrdine.ScaricoComponente, ImballoOrdine.MultiploArrotondamento, ImballoOrdine.TipoComponente, 0, False, DataOrdine, CodiceLineaProduzione) <= 0 Then Throw New Exception("er_InserisciImballoOrdine_" & ChiaveOrdine & "_" & ImballoOrdine.Chiave)
                    ChiaveImballo += 1
                Next
            End If


            ' When the reference is copied, it is inserted only if the source actually has one
            ' (Chiave > 0). Otherwise no reference is written and no error is raised.
            If CopiaReferenza Then
                Dim ReferenzaRiga As ReferenzaRiga = RecuperaReferenzaRiga(DBAzienda, DBAziendaT, RigaOrdine.Chiave)
                If ReferenzaRiga.Chiave > 0 Then
                    If Not InserisciReferenzaRiga(DBAzienda, DBAziendaT, ChiaveOrdine, ReferenzaRiga.CodiceReferenza, ReferenzaRiga.DescrizioneReferenza, ReferenzaRiga.Etichette, ReferenzaRiga.DescrizioneAggiuntiva) Then Throw New Exception("er_InserisciReferenzaRiga_" & ChiaveOrdine)
                End If
            Else
                ' Without CopiaReferenza, references are computed afresh from the product code,
                ' with an empty element record and today's date as a yyyyMMdd integer.
                If Not CalcolaReferenzeRiga(DBAzienda, DBAziendaT, CodiceProdotto, ChiaveOrdine, New FunzioniElementi.AnagraficaElementi, Integer.Parse(DateTime.Today.ToString("yyyyMMdd")), True) Then Throw New Exception("er_CalcolaReferenzeRiga_" & ChiaveOrdine)
            End If

            If CopiaDistinta Then
                Dim FunzioniDistintaBase As New FunzioniDistintaBase(Login)

                ' Any components already recorded under the new order's key are deleted first, so
                ' the new order ends up with only the source order's components.
                Dim ListaDistintaOrdine As ArrayList = RecuperaDistinteOrdine(DBAzienda, DBAziendaT, ChiaveOrdine, "")
                For Each ComponenteDistintaBase As DistintaOrdine In ListaDistintaOrdine
                    If Not EliminaComponenteDistitaOrdineProduzione(DBAziendaLocal, DBAzienda, DBAziendaT, ComponenteDistintaBase.Chiave) Then
                        Throw New Exception("er_EliminaComponenteDistitaOrdineProduzione_" & ComponenteDistintaBase.Chiave)
                    End If
                Next

                ListaDistintaOrdine = RecuperaDistinteOrdine(DBAzienda, DBAziendaT, RigaOrdine.Chiave, "")

                For Each ComponenteDistintaBase As DistintaOrdine In ListaDistintaOrdine
                    ' Both date arguments receive Inizio. The year is the first four characters of
                    ' Inizio as text, and the week comes from Utility.WeekOfYear. An Inizio with
                    ' fewer than four digits would make Substring throw, which rolls back the
                    ' whole copy.
                    If InserisciComponenteDistitaOrdineProd(DBAzienda, DBAziendaT, ChiaveOrdine, ComponenteDistintaBase.CodiceAssieme, ComponenteDistintaBase.Sequenza, ComponenteDistintaBase.CodiceProdotto, ComponenteDistintaBase.DescrizioneProdotto, ComponenteDistintaBase.Magazzino, ComponenteDistintaBase.LineaProduzione, ComponenteDistintaBase.Avanzamento, Inizio, Inizio, ComponenteDistintaBase.Coefficiente, ComponenteDistintaBase.UnitaMisura, ComponenteDistintaBase.Quantita, 0, 0, "", CInt(Inizio.ToString.Substring(0, 4)), Utility.WeekOfYear(Inizio), ComponenteDistintaBase.FaseProduzioneAssociata, ComponenteDistintaBase.Recupero, 0) <= 0 Then
                        Throw New Exception("er_InserisciComponenteDistitaOrdineProd_" & ComponenteDistintaBase.Chiave)
                    End If
                Next

                'I componenti previsti rimangono associati al prodotto principale e non al componente della distinta quindi non devono essere copiati.
            End If

            If CopiaFasi Then
                'Elimino prima le fasi già presenti
                Dim FasidiProduzione As List(Of FasediProduzione) = RecuperaFasidiProduzioneDaChiaveOrdine(DBAzienda, DBAziendaT, ChiaveOrdine)
                For Each FaseProduzione As FasediProduzione In FasidiProduzione
                    If Not EliminaFaseDiProduzione(DBAziendaLocal, DBAzienda, DBAziendaT, FaseProduzione.Chiave, True) Then
                        Throw New Exception("er_EliminaFaseDiProduzione_" & FaseProduzione.Chiave)
                    End If
                Next

                Dim FasidiProduzionePreviste As ArrayList = RecuperaFasidiProduzionePrevisteDaChiaveOrdine(DBAzienda, DBAziendaT, ChiaveOrdine)
                For Each FasediProduzionePrevista As FasediProduzionePrevista In FasidiProduzionePreviste
                    If Not EliminaFaseDiProduzionePrevista(DBAzienda, DBAziendaT, FasediProduzionePrevista.Chiave) Then
                        Throw New Exception("er_EliminaFaseDiProduzionePrevista_" & FasediProduzionePrevista.Chiave)
                    End If
                Next


                ' Phases are read from the source order, but each copy is written with the
                ' caller's CodiceProdotto and the newly computed Inizio and Fine, so the source
                ' order's product and dates are not carried over.
                FasidiProduzione = RecuperaFasidiProduzioneDaChiaveOrdine(DBAzienda, DBAziendaT, RigaOrdine.Chiave)
                For Each FaseProduzione As FasediProduzione In FasidiProduzione
                    If InserisciFaseDiProduzione(DBAzienda, DBAziendaT, ChiaveOrdine, FaseProduzione.CodiceFase, CodiceProdotto, FaseProduzione.UnitaMisura, FaseProduzione.Quantita, "", 0, FaseProduzione.VoceDiCosto, FaseProduzione.CentroDiLavoroPrevisto, FaseProduzione.Attrezzatura, FaseProduzione.NumeroOperai, FaseProduzione.NumeroMacchine, FaseProduzione.OperazioneEsterna, FaseProduzione.LineaProduzione, FaseProduzione.Reparto, Inizio, Fine, FaseProduzione.MagazzinoPrelievo, FaseProduzione.MagazzinoVersamento, FaseProduzione.SoggettaRilevazione, FaseProduzione.TempoAttrezzaggioPrev, FaseProduzione.TempoMacchinaPrev, FaseProduzione.TempoManodoperaPrev, FaseProduzione.TempoSovrapposizionePrev, FaseProduzione.Istruzioni) <= 0 Then
                        Throw New Exception("er_InserisciFaseDiProduzione_" & FaseProduzione.Chiave)
                    End If
                Next

                ' Planned phases follow the same rule as actual phases: source values, with the
                ' new product code and dates. NumeroAddetti is converted with CInt, so a
                ' fractional value is rounded.
                FasidiProduzionePreviste = RecuperaFasidiProduzionePrevisteDaChiaveOrdine(DBAzienda, DBAziendaT, RigaOrdine.Chiave)
                For Each FasediProduzionePrevista As FasediProduzionePrevista In FasidiProduzionePreviste
                    If InserisciFaseDiProduzionePrevista(DBAzienda, DBAziendaT, ChiaveOrdine, FasediProduzionePrevista.CodiceFase, CodiceProdotto, FasediProduzionePrevista.UnitaMisura, FasediProduzionePrevista.Quantita, FasediProduzionePrevista.CentroDiLavoro, FasediProduzionePrevista.TempoAttrezzaggio, FasediProduzionePrevista.TempoManodopera, CInt(FasediProduzionePrevista.NumeroAddetti), FasediProduzionePrevista.TempoMacchina, FasediProduzionePrevista.NumeroMacchine, FasediProduzionePrevista.TempoSovrapposizione, FasediProduzionePrevista.OperazioneEsterna, FasediProduzionePrevista.CodiceAttrezzo, Inizio, Fine, FasediProduzionePrevista.Sequenza, FasediProduzionePrevista.LineaProduzione, FasediProduzionePrevista.Reparto) <= 0 Then
                        Throw New Exception("er_InserisciFaseDiProduzione_" & FasediProduzionePrevista.Chiave)
                    End If
                Next
            End If


            If CopiaAllegati Then
                ' Each source attachment is read through its document properties, stored again as
                ' a new document attached to "ORDINEPRODUZIONE" with the new order key, and then
                ' linked to the order with InserisciRigaAllegato.
                Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
                Dim ListaAllegati As ArrayList = RecuperaAllegati(DBAzienda, DBAziendaT, RigaOrdine.Chiave, Nothing)
                For Each AllegatoOrifine As AllegatoOrdine In ListaAllegati
                    Dim DocumentoOriginle As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBAzienda, DBAziendaT, AllegatoOrifine.CodiceDocumento)
                    If DocumentoOriginle.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento")

                    'Nel copiadocumento non viene fatto il database.rollback

                    Dim copiaAllegato As Long = 0
                    ' How the file is reproduced depends on where the source document keeps its
                    ' content; a TipoPercorso value not listed here leaves copiaAllegato at 0, and
                    ' the InserisciRigaAllegato call that follows still runs with that value.
                    Select Case DocumentoOriginle.TipoPercorso
                        Case FunzioniDocumentale.TipoPercorso.Assoluto
                            ' For absolute paths, the source file name is passed in both file
                            ' positions, so no new file name is generated.
                            copiaAllegato = FunzioniDocumentale.SalvaFile(DBAzienda, DBAziendaT, DBArchivio, DBArchivioT, DocumentoOriginle.File, DocumentoOriginle.File, DocumentoOriginle.AliasCodice, DocumentoOriginle.Descrizione, DocumentoOriginle.TipoDocumento, DocumentoOriginle.Numero, "ORDINEPRODUZIONE", ChiaveOrdine, Login.Utente, 0, DocumentoOriginle.Mime, CInt(DateTime.Today.ToString("yyyyMMdd")), DocumentoOriginle.TipoPercorso, DocumentoOriginle.Comunicazione, DocumentoOriginle.EleIntestatario, 0)
                            If copiaAllegato = 0 Then Throw New Exception("er_copiaallegato")
                        Case FunzioniDocumentale.TipoPercorso.Relativo
                            ' The new name depends on the document type path, the current second
                            ' and a unique suffix.
                            Dim NuovoNomeFile As String = Utility.CreatePath(TypePath.AbsoluteDocumento, DocumentoOriginle.TipoDocumento, "", "", 0, "") & "Allegato_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & "." & DocumentoOriginle.Mime
                            copiaAllegato = FunzioniDocumentale.SalvaFile(DBAzienda, DBAziendaT, DBArchivio, DBArchivioT, NuovoNomeFile, DocumentoOriginle.File, DocumentoOriginle.AliasCodice, DocumentoOriginle.Descrizione, DocumentoOriginle.TipoDocumento, DocumentoOriginle.Numero, "ORDINEPRODUZIONE", ChiaveOrdine, Login.Utente, 0, DocumentoOriginle.Mime, CInt(DateTime.Today.ToString("yyyyMMdd")), DocumentoOriginle.TipoPercorso, DocumentoOriginle.Comunicazione, DocumentoOriginle.EleIntestatario, 0)
                            If copiaAllegato = 0 Then Throw New Exception("er_copiaallegato")
                        Case FunzioniDocumentale.TipoPercorso.Database
                            ' The content is first extracted from the archive database into a
                            ' temporary file named with the current second. That file is passed to
                            ' SalvaFile and deleted afterwards. If SalvaFile fails, the exception
                            ' skips the delete and the file stays on disk.
                            Dim NuovoNomeFile As String = Utility.CreatePath(TypePath.AbsoluteDocumenti, "GENERIC", "", "", 0, "") & "Allegato_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "." & DocumentoOriginle.Mime
                            If Not FunzioniDocumentale.RecuperaFileFromDatabase(DBArchivio, DBArchivioT, DocumentoOriginle.Codice, NuovoNomeFile) Then Throw New Exception("er_RecuperaFileFromDatabase")
                            copiaAllegato = FunzioniDocumentale.SalvaFile(DBAzienda, DBAziendaT, DBArchivio, DBArchivioT, DocumentoOriginle.File, NuovoNomeFile, DocumentoOriginle.AliasCodice, DocumentoOriginle.Descrizione, DocumentoOriginle.TipoDocumento, DocumentoOriginle.Numero, "ORDINEPRODUZIONE", ChiaveOrdine, Login.Utente, 0, DocumentoOriginle.Mime, CInt(DateTime.Today.ToString("yyyyMMdd")), DocumentoOriginle.TipoPercorso, DocumentoOriginle.Comunicazione, DocumentoOriginle.EleIntestatario, 0)
                            If copiaAllegato = 0 Then Throw New Exception("er_copiaallegato")
                            File.Delete(NuovoNomeFile)
                        Case FunzioniDocumentale.TipoPercorso.PWArchivio
                            ' NuovoNomeFile is built in the document type's folder, and the
                            ' content recovered by RecuperaFileFromPWArchivio is passed beside it.
                            ' An empty returned name means the recovery failed.
                            Dim NuovoNomeFile As String = Utility.CreatePath(TypePath.AbsoluteDocumento, DocumentoOriginle.TipoDocumento, "", "", 0, "") & "Allegato_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "." & DocumentoOriginle.Mime
                            Dim NomeFileRecuperato As String = FunzioniDocumentale.RecuperaFileFromPWArchivio(DocumentoOriginle)
                            If NomeFileRecuperato = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio")
                            copiaAllegato = FunzioniDocumentale.SalvaFile(DBAzienda, DBAziendaT, DBArchivio, DBArchivioT, NuovoNomeFile, NomeFileRecuperato, DocumentoOriginle.AliasCodice, DocumentoOriginle.Descrizione, DocumentoOriginle.TipoDocumento, DocumentoOriginle.Numero, "ORDINEPRODUZIONE", ChiaveOrdine, Login.Utente, 0, DocumentoOriginle.Mime, CInt(DateTime.Today.ToString("yyyyMMdd")), DocumentoOriginle.TipoPercorso, DocumentoOriginle.Comunicazione, DocumentoOriginle.EleIntestatario, 0)
                            If copiaAllegato = 0 Then Throw New Exception("er_copiaallegato")
                            ' The deleted file is NuovoNomeFile, not NomeFileRecuperato, so the
                            ' file returned by RecuperaFileFromPWArchivio is left in place.
                            File.Delete(NuovoNomeFile)
                    End Select

                    'fine. Nel copiadocumento non viene fatto il database.rollback

                    If Not InserisciRigaAllegato(DBAzienda, DBAziendaT, ChiaveOrdine, CInt(copiaAllegato), AllegatoOrifine.Descrizione, AllegatoOrifine.TipoDocumento) Then Throw New Exception("er_InserisciRigaAllegato_" & copiaAllegato)
                Next
            End If

            ' The company transaction commits first, and DBAziendaT is then cleared so that the
            ' catch block does not try to roll back a transaction that is already committed.
            DBAziendaT.Commit()
            DBAziendaT = Nothing
            DBAzienda.Close()

            DBAziendaLocal.Close()

            ' The archive transaction commits last, after the company data; the returned value is
            ' the new order's key.
            DBArchivioT.Commit()
            DBArchivio.Close()

            Return ChiaveOrdine
        Catch ex As Exception
            ' Any failure rolls back both transactions that are still open, logs the exception and
            ' returns -1. Files already written to disk by the attachment steps are not removed
            ' here.
            If Not DBArchivioT Is Nothing Then DBArchivioT.Rollback()
            If Not DBAziendaT Is Nothing Then DBAziendaT.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes whichever connections are still open, on both the success and the error path.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBAziendaLocal.State <> ConnectionState.Closed Then DBAziendaLocal.Close()
        End Try
    End Function

    ''' <summary>
    '''  Funzione che serve a ripristinare la descrizione delle righe ordine secondo il ciclo di fatturazione.
    '''  In questo modo si eliminano le descrizioni che in origine erano per riga e quelle che erano per spesa ma sono state mal messe.
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks>La funzione non usa la caratteristica ciclo di fatturazione contratto</remarks>
    Public Function RiallineaDescrizioniOrdineProduzione(ByVal ChiaveOrdine As Integer) As Boolean

        ' The public wrapper owns its connection and transaction and delegates all the work to the
        ' overload that takes them.
        Dim DBData As New OdbcConnection
        Dim DBDataTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTrans = DBData.BeginTransaction

            ' The overload logs its own errors and returns False; the wrapper turns that into an
            ' exception so that the transaction is rolled back.
            If Not RiallineaDescrizioniOrdineProduzione(DBData, DBDataTrans, ChiaveOrdine) Then Throw New Exception("er_RiallineaDescrizioniOrdineProduzione_" & ChiaveOrdine)

            DBDataTrans.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTrans Is Nothing Then DBDataTrans.Rollback()
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        ' Reached only through the catch block, after logging and rollback.
        Return False
    End Function

    ''' <summary>
    '''  Funzione che serve a ripristinare la descrizione delle righe ordine secondo il ciclo di fatturazione.
    '''  In questo modo si eliminano le descrizioni che in origine erano per riga e quelle che erano per spesa ma sono state mal messe.
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks>La funzione non usa la caratteristica ciclo di fatturazione contratto</remarks>
    Public Function RiallineaDescrizioniOrdineProduzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        ' Recomputes the product description of an order for its product and the element of its
        ' job, and writes it only when it differs from the stored one. It never commits, so the
        ' caller's transaction decides whether the change is kept.
        Try

            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniCommessa As New FunzioniCommessa(Login)

            Dim Elemento As New FunzioniElementi.AnagraficaElementi

            ' Notes are not needed here, so the order is read with the notes flag set to False.
            Dim OrdineProduzione As OrdineProduzione = RecuperaRigaOrdineProduzione(DBData, DBDataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)

            Dim AnagraficaProdotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, OrdineProduzione.CodiceProdotto, True, True)

            ' Orders whose job code is "VARIE" or "ARCHIVIO" are left untouched and count as
            ' success, before the product is even checked.
            If OrdineProduzione.CodiceCommessa = "VARIE" OrElse OrdineProduzione.CodiceCommessa = "ARCHIVIO" Then
                Return True
            End If

            ' The double negative throws when the product code came back empty, meaning the
            ' product was not found.
            If Not AnagraficaProdotto.Codice <> "" Then Throw New Exception("er_PrelevaProdotto_" & OrdineProduzione.CodiceProdotto)

            Dim TestataCommessa As FunzioniCommessa.TestataCommessa = FunzioniCommessa.RecuperaTestataCommessa(DBData, DBDataTran, OrdineProduzione.CodiceCommessa, False)

            Dim objFElementi As New FunzioniElementi(Login)
            ' Elemento is always a fresh empty record at this point, so the element is loaded
            ' whenever the job header carries a non-blank CodiceElemento. Otherwise the
            ' description is computed with an empty element.
            If (Elemento.Codice Is Nothing OrElse Elemento.Codice = "") AndAlso Trim(TestataCommessa.CodiceElemento) <> "" Then
                Elemento = objFElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, TestataCommessa.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If Elemento.Codice = "" Then Throw New Exception("er_prelevaAnagraficaElementi_" & TestataCommessa.CodiceElemento)
            End If

            ' The description is requested with the CicloPassivo type, and "er_description" is the
            ' value that RecuperaDescrizioneProdotto returns on failure.
            Dim DesProd As String = FunzioniProdotti.RecuperaDescrizioneProdotto(DBData, DBDataTran, AnagraficaProdotto, Elemento, FunzioniProdotti.TipoDesc.CicloPassivo)
            If DesProd = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & OrdineProduzione.CodiceProdotto & "_Elemento_" & Elemento.Codice & "_Passivo_Generica")

            ' Writing only on a real difference avoids an update when the description is already
            ' aligned.
            If DesProd <> OrdineProduzione.DescProd Then
                If Not ModificaDescrizioneProdottoODP(DBData, DBDataTran, OrdineProduzione.Chiave, DesProd) Then Throw New Exception("er_RiallineaDescrizioniOrdineProduzione_" & OrdineProduzione.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica la descrizione del prodotto che eredita dalla commessa.
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="Descrizione"></param>
    ''' <returns></returns>
    ''' <remarks>La funzione non usa la caratteristica ciclo di fatturazione contratto</remarks>
    Public Function ModificaDescrizioneProdottoODP(ByVal ChiaveOrdine As Integer, ByVal Descrizione As String) As Boolean

        ' Same wrapper pattern as above: opens its own connection and transaction, calls the
        ' overload and commits only on success.
        Dim DBData As New OdbcConnection
        Dim DBDataTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTrans = DBData.BeginTransaction

            If Not ModificaDescrizioneProdottoODP(DBData, DBDataTrans, ChiaveOrdine, Descrizione) Then Throw New Exception("er_ModificaDescrizioneProdottoODP_" & ChiaveOrdine)

            DBDataTrans.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTrans Is Nothing Then DBDataTrans.Rollback()
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Modifica la descrizione del prodotto che eredita dalla commessa.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="Descrizione"></param>
    ''' <returns></returns>
    ''' <remarks>La funzione non usa la caratteristica ciclo di fatturazione contratto</remarks>
    Public Function ModificaDescrizioneProdottoODP(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Descrizione As String) As Boolean
        Try
            ' Sets DESCPROD on the dt_ordprz row whose CHIAVE matches. Any result of SetFlag other
            ' than 1 is treated as failure, so a missing order fails too.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz", Descrizione, "DESCPROD", New Specialized.StringCollection From {"CHIAVE=" & ChiaveOrdine}) <> 1 Then Throw New Exception("er_ModificaDescrizioneProdottoODP_" & ChiaveOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' inserisce una specifica della fase, viene chiamato dopo l'inserimento del ciclo fase da CICLO
    ''' </summary>
    ''' <param name="DBdataRead"></param>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="ChiaveFase"></param>
    ''' <param name="ObjFaseCiclo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InserisciSpecificaSuFase(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal ObjFaseCiclo As FunzioniCicliProduzione.FaseCicloProduzione) As Boolean
        ' Reads the cycle phase's specifications on DBdataRead, outside the transaction, and
        ' inserts them through DBdata and DBdataTran under the given order and phase keys, keeping
        ' each code, value and sequence.
        Try
            Dim objFCiclo As New FunzioniCicliProduzione(Login)
            Dim ListaSpecifiche As List(Of FunzioniCicliProduzione.SpecificaCicloProduzione) = objFCiclo.RecuperaSpecificheDaFase(DBdataRead, ObjFaseCiclo.Chiave)
            ' Nothing from RecuperaSpecificheDaFase is a read failure, while an empty list is
            ' valid and returns True with nothing inserted.
            If ListaSpecifiche Is Nothing Then Throw New Exception("er_RecuperaSpecificheDaFase_" & ObjFaseCiclo.Chiave)

            For Each ObjSpecifica As FunzioniCicliProduzione.SpecificaCicloProduzione In ListaSpecifiche
                ' The first insert that returns a key of zero or less stops the loop.
                ' Specifications already inserted stay in the caller's transaction, and the caller
                ' must roll it back.
                If InserisciSpecificaProduzione(DBdata, DBdataTran, ChiaveOrdine, ChiaveFase, ObjSpecifica.CodiceSpecifica, ObjSpecifica.Valore, ObjSpecifica.Sequenza) <= 0 Then
                    Throw New Exception("er_InserisciSpecificaProduzione_" & ObjSpecifica.CodiceSpecifica)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
