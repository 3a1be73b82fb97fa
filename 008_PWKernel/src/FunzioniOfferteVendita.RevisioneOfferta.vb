' Creates a new revision of an existing sales offer by copying its header, rows, notes,
' attachments and row references into a new offer that keeps the old offer number and takes the
' next revision number. The first overload opens the company-data and archive connections, starts
' a transaction on each, calls the connection-taking overload and commits only when it returns a
' positive key. The connection-taking overload does all the copying inside the caller's
' transactions and never commits or rolls back. It reports any failure as -1, so the outer
' overload can roll back both databases. The RecuperaMaxRevisioneOfferta overloads wrap the lookup
' of the highest revision for a given offer number.
Imports TelnoVan.TelnoVan
Imports System.Data
Imports System.Data.Odbc

Partial Public Class FunzioniOfferteVendita

#Region "OFFERTE"

    ''' <summary>
    ''' Returns the key of the new revision, or -1 on any failure. On failure, every write made
    ''' through the transactions it started is rolled back.
    ''' </summary>
    Public Function RevisioneOfferta(ByVal ChiaveOffertaOriginale As Integer,
                                     ByVal NumeroProgetto As String,
                                     ByVal DataOfferta As Integer,
                                     ByVal Intestatario As String,
                                     ByVal Valuta As String,
                                     ByVal ClienteFatturazione As String,
                                     ByVal IndirizzoAlternativo As String,
                                     ByVal CausaleVendita As String,
                                     ByVal Descrizione As String,
                                     ByVal ModalitaPagamento As String,
                                     ByVal Magazzino As String,
                                     ByVal ModalitaConsegna As String,
                                     ByVal ModalitaSpedizione As String,
                                     ByVal TempiConsegna As String,
                                     ByVal Imballo As String,
                                     ByVal PercentualeScarto As String,
                                     ByVal Vettore As String,
                                     ByVal Vettore2 As String,
                                     ByVal ContattoRifFatturazione As Integer,
                                     ByVal ContattoRifSpedizione As Integer,
                                     ByVal BancaAppoggio As String,
                                     ByVal OrigineMerce As String,
                                     ByVal Consorzio As String,
                                     ByVal Associazione As String,
                                     ByVal Capozona As String,
                                     ByVal Agente As String,
                                     ByVal Negozio As String,
                                     ByVal AspettoEsterioreBeni As String,
                                     ByVal PesoNetto As Decimal,
                                     ByVal PesoLordo As Decimal,
                                     ByVal Colli As Integer,
                                     ByVal Pallet As Integer,
                                     ByVal PesoPallet As Decimal,
                                     ByVal DataEsito As Integer,
                                     ByVal Ricorsiva As Ricorsiva,
                                     ByVal Validita As Integer,
                                     ByVal ScontoPagamento As Decimal,
                                     ByVal Caparra As Decimal,
                                     ByVal CopiaAllegati As Boolean,
                                     ByVal CopiaNote As Boolean,
                                     ByVal CopiaNoteCommerciali As Boolean,
                                     ByVal ChiaveListino As Integer) As Integer

        ' Two connections are needed because attachment copies write to the archive database while
        ' offer data goes to the company database.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBArchivio As New Odbc.OdbcConnection

        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBArchivio.ConnectionString = Login.DBArchivioString

            DBdata.Open()
            DBArchivio.Open()

            ' Beginning a transaction 
            DBdataTran = DBdata.BeginTransaction()
            DBArchivioTran = DBArchivio.BeginTransaction()

            ' The inner overload catches its own exceptions and returns -1 instead of throwing.
            ' This caller therefore only learns of a failure through the returned key.
            Dim Chiave As Integer = RevisioneOfferta(DBdata, DBArchivio, DBdataTran, DBArchivioTran, ChiaveOffertaOriginale, NumeroProgetto, DataOfferta, Intestatario, Valuta, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, Descrizione, ModalitaPagamento, Magazzino, ModalitaConsegna, ModalitaSpedizione, TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, Consorzio, Associazione, Capozona, Agente, Negozio, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, DataEsito, Ricorsiva, Validita, ScontoPagamento, Caparra, CopiaAllegati, CopiaNote, CopiaNoteCommerciali, ChiaveListino)

            ' Turning a non-positive key into an exception sends control to the Catch block, which
            ' is where both transactions are rolled back.
            If Not Chiave > 0 Then Throw New Exception("er_RevisioneOfferta")

            DBdataTran.Commit()
            ' Clearing DBdataTran after its commit stops the Catch block from calling Rollback on
            ' an already committed transaction if the archive commit then throws.
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBArchivio.Close()
            DBdata.Close()

            Return Chiave
        Catch ex As Exception
            ' A transaction variable is still Nothing if Open or BeginTransaction threw before it
            ' was assigned, so each rollback is guarded.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the error sentinel; callers test for a key greater than 0.
            Return -1
        Finally
            ' The Finally block runs on both paths and closes only connections that are still
            ' open, so the explicit closes above are not repeated.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works entirely on the connections and transactions it is given and leaves commit and
    ''' rollback to the caller. Header fields come from the parameters, while rows, notes,
    ''' references and attachments come from the original offer. Every failed step throws, is logged
    ''' by the Catch block and yields -1.
    ''' </summary>
    Public Function RevisioneOfferta(ByRef DBdata As Odbc.OdbcConnection,
                                     ByRef DBArchivio As Odbc.OdbcConnection,
                                     ByRef DBdataTran As Odbc.OdbcTransaction,
                                     ByRef DBArchivioTran As Odbc.OdbcTransaction,
                                     ByVal ChiaveOffertaOriginale As Integer,
                                     ByVal NumeroProgetto As String,
                                     ByVal DataOfferta As Integer,
                                     ByVal Intestatario As String,
                                     ByVal Valuta As String,
                                     ByVal ClienteFatturazione As String,
                                     ByVal IndirizzoAlternativo As String,
                                     ByVal CausaleVendita As String,
                                     ByVal Descrizione As String,
                                     ByVal ModalitaPagamento As String,
                                     ByVal Magazzino As String,
                                     ByVal ModalitaConsegna As String,
                                     ByVal ModalitaSpedizione As String,
                                     ByVal TempiConsegna As String,
                                     ByVal Imballo As String,
                                     ByVal PercentualeScarto As String,
                                     ByVal Vettore As String,
                                     ByVal Vettore2 As String,
                                     ByVal ContattoRifFatturazione As Integer,
                                     ByVal ContattoRifSpedizione As Integer,
                                     ByVal BancaAppoggio As String,
                                     ByVal OrigineMerce As String,
                                     ByVal Consorzio As String,
                                     ByVal Associazione As String,
                                     ByVal Capozona As String,
                                     ByVal Agente As String,
                                     ByVal Negozio As String,
                                     ByVal AspettoEsterioreBeni As String,
                                     ByVal PesoNetto As Decimal,
                                     ByVal PesoLordo As Decimal,
                                     ByVal Colli As Integer,
                                     ByVal Pallet As Integer,
                                     ByVal PesoPallet As Decimal,
                                     ByVal DataEsito As Integer,
                                     ByVal Ricorsiva As Ricorsiva,
                                     ByVal Validita As Integer,
                                     ByVal ScontoPagamento As Decimal,
                                     ByVal Caparra As Decimal,
                                     ByVal CopiaAllegati As Boolean,
                                     ByVal CopiaNote As Boolean,
                                     ByVal CopiaNoteCommerciali As Boolean,
                                     ByVal ChiaveListino As Integer) As Integer
        Try
            ' A header key that is not positive means the original offer was not found, and the
            ' revision is abandoned before anything is written.
            Dim VecchiaTestata As TestataOffertaVendita = RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaOriginale)
            If Not VecchiaTestata.Chiave > 0 Then Throw New Exception("er_VecchiaTestata_" & ChiaveOffertaOriginale)

            '----------------------------
            ' Creo nuova offerta
            '----------------------------
            Dim Revisione As Integer = RecuperaMaxRevisioneOfferta(DBdata, DBdataTran, VecchiaTestata.NumeroOfferta) + 1
            ' The new header reuses the old offer number with revision set to the highest existing
            ' revision plus one; for example, if the highest is 2, the new header gets 3. The
            ' Contratto value is taken from the old header, and the other fields come from this
            ' method's parameters.
            Dim ChiaveNuovaOfferta As Integer = CreaTestataOffertaVendita(DBdata, DBdataTran, NumeroProgetto, VecchiaTestata.NumeroOfferta, Revisione, DataOfferta, Intestatario, IndirizzoAlternativo, Valuta, CausaleVendita, Descrizione, ModalitaPagamento, Magazzino, ModalitaConsegna, ModalitaSpedizione, TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, Consorzio, Associazione, Capozona, Agente, Negozio, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, DataEsito, True, Ricorsiva, Validita, ScontoPagamento, Caparra, VecchiaTestata.Contratto, ChiaveListino)
            If Not ChiaveNuovaOfferta > 0 Then
                Throw New Exception("er_CreaNuovaOffertaDaRigheInTransito")
            End If

            '----------------------------
            ' Inserisco righe
            '----------------------------
            Dim Righe As ArrayList = RecuperaRigheOffertaVendita(DBdata, DBdataTran, VecchiaTestata.Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            ' Maps the old kit-head key (KKit) to the key of the row created for that head in the
            ' new offer. The second pass uses it to point kit components at their new head.
            Dim ListaKit As New Hashtable
            For Each Riga As RigaOfferta In Righe
                ' First pass: rows outside any kit (KKit 0) and kit heads (rows whose own key
                ' equals their KKit). Components wait for the second pass because their head's new
                ' key must exist first.
                If Riga.KKit = 0 OrElse Riga.Chiave = Riga.KKit Then
                    ' The kit reference is passed as 0 here and the currency is the header Valuta
                    ' parameter. Every other row value is taken from the old row.
                    Dim chiavero As Integer = InserisciRigaOffertaVendita(DBdata, DBdataTran, ChiaveNuovaOfferta, VecchiaTestata.NumeroOfferta, Revisione, DataOfferta, Intestatario, ClienteFatturazione, Riga.DataConsegnaRichiesta, Riga.CausaleVendita, Riga.Magazzino, Valuta, Riga.TipoProdotto, Riga.TipoRiga, Riga.Prodotto, Riga.UnitaMisura, Riga.Quantita, Riga.Prezzo, Riga.Sconto1, Riga.Sconto2, Riga.Sconto3, Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7, Riga.Sconto8, Riga.Sconto9, Riga.ScontoNC, Riga.Riferimenti, Riga.DataRiferimenti, "", False, Riga.CodiceIva, Riga.Capozona, Riga.ProvvigioneCapozona, Riga.Agente, Riga.ProvvigioneAgente, Riga.Negozio, Riga.ProvvigioneNegozio, Riga.Promozione, Riga.DistintaBase, Riga.Omaggio, False, False, Riga.DescrizioneProdotto, Riga.Consorzio, Riga.Associazione, Riga.AreaManager, Riga.dimensLun, Riga.dimensLar, Riga.dimensAlt, Riga.dimensioni, Riga.volume, 0, Riga.UMVendita, Riga.QuantitaVendita, Riga.PrezzoVendita, False, Riga.Commessa, Riga.DataConsegnaPrevista, 0, False, Riga.PrezzoNettoListino)
                    If Not chiavero > 0 Then
                        Throw New Exception("er_InserisciRigaOffertaVendita")
                    End If

                    ' Each inserted row is immediately updated with the same values, with chiavero
                    ' also passed in the slot after Promozione. A False result aborts the whole
                    ' revision.
                    If ModificaRigaOffertaVendita(DBdata, DBdataTran, chiavero, Intestatario, ClienteFatturazione, Riga.Prodotto, Riga.DataConsegnaRichiesta, Riga.UnitaMisura, Riga.Quantita, Riga.Prezzo, Riga.Sconto1, Riga.Sconto2, Riga.Sconto3, Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7, Riga.Sconto8, Riga.Sconto9, Riga.ScontoNC, Riga.CodiceIva, Riga.Riferimenti, Riga.DataRiferimenti, Riga.Capozona, Riga.ProvvigioneCapozona, Riga.Agente, Riga.ProvvigioneAgente, Riga.Negozio, Riga.ProvvigioneNegozio, Riga.Magazzino, Riga.Omaggio, False, False, Riga.DescrizioneProdotto, False, Riga.Promozione, chiavero, Riga.dimensLun, Riga.dimensLar, Riga.dimensAlt, Riga.dimensioni, Riga.volume, Valuta, Riga.UMVendita, Riga.QuantitaVendita, Riga.PrezzoVendita, Riga.DataConsegnaPrevista, Riga.Commessa, Riga.PrezzoNettoListino) = False Then
                        Throw New Exception("er_ModificaRigaOffertaVendita_" & chiavero)
                    End If

                    If Not Riga.KKit = 0 Then
                        ' The ContainsKey guard prevents Hashtable.Add from throwing if two head
                        ' rows share a KKit; the first new key stored wins.
                        If Not ListaKit.ContainsKey(Riga.KKit) Then ListaKit.Add(Riga.KKit, chiavero)
                    End If

                    '------------------------------------------------------
                    ' Copio Note
                    '------------------------------------------------------
                    For Each Nota As FunzioniCommenti.Nota In Riga.ListaNote
                        ' Note flags are read as strings from CampiCodice and parsed with
                        ' Boolean.Parse, which throws on any value other than True or False. That
                        ' exception aborts the whole revision just like a failed insert.
                        If InserisciNotaRigaOfferta(DBdata, DBdataTran, chiavero, ChiaveNuovaOfferta, Nota.Notes, Nota.CampiCodice("TIPONOTA"), Boolean.Parse(Nota.CampiCodice("RIPORTASUOFFERTA")), Boolean.Parse(Nota.CampiCodice("RIPORTASUORDINE")), Boolean.Parse(Nota.CampiCodice("RIPORTASUALLESTIMENTO")), Boolean.Parse(Nota.CampiCodice("RIPORTASUDDT")), Boolean.Parse(Nota.CampiCodice("RIPORTASUFATTURA")), Boolean.Parse(Nota.CampiCodice("RIPORTASUORDINEPRODUZIONE")), False) = False Then
                            Throw New Exception("er_InserisciNotaRigaOfferta")
                        End If
                    Next

                    '------------------------------------------------------
                    ' Calcolo REFERENZA
                    '------------------------------------------------------
                    If Riga.TipoRiga = TipoRigaCicloAttivo.Normale Then
                        Dim DatiReferenza As ReferenzaRiga
                        ' The reference is looked up by the old row key and attached to the new
                        ' row key. When no reference exists (key 0), the step is skipped rather
                        ' than treated as an error.
                        DatiReferenza = RecuperaReferenzaRiga(DBdata, DBdataTran, Riga.Chiave)
                        If DatiReferenza.Chiave > 0 Then
                            If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveNuovaOfferta, chiavero, DatiReferenza.CodiceReferenza, DatiReferenza.DescrizioneReferenza, DatiReferenza.Etichette, DatiReferenza.DescrizioneAggiuntiva) Then
                                Throw New Exception("Er_CalcolaReferenzeRiga_" & chiavero)
                            End If
                        End If

                        '------------------------------------------------------
                        ' Aggiorno IMPEGNI
                        '------------------------------------------------------
                        If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(Login.ParametriAziendali("IMPEGNIMAGAOFFVEN")) = True Then
                            ' Stock commitments are recalculated only when the company parameter
                            ' IMPEGNIMAGAOFFVEN exists and parses to True; a missing parameter
                            ' skips this step. The recalculation runs once per normal row, so a
                            ' product and warehouse pair repeated across rows is recalculated each
                            ' time.
                            Dim FunzioniMagazz As New FunzioniMagazzino(Login)
                            If Not FunzioniMagazz.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, Riga.Prodotto, Riga.Magazzino) Then
                                Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OFFVen_" & Riga.Prodotto & "_" & Riga.Magazzino)
                            End If
                        End If
                    End If
                End If

            Next

            ' Second pass: kit components, meaning rows with a non-zero KKit that differs from
            ' their own key.
            For Each Riga As RigaOfferta In Righe
                If Not Riga.KKit = 0 AndAlso Not Riga.Chiave = Riga.KKit Then
                    ' If no head was recorded for this KKit, Chiaveperkit stays 0 and the
                    ' component is inserted without a kit link.
                    Dim Chiaveperkit As Integer = 0
                    If ListaKit.ContainsKey(Riga.KKit) Then
                        Chiaveperkit = ListaKit(Riga.KKit)
                    End If

                    ' Unlike the first pass, the currency here is the old row's Valuta, the new
                    ' head key is passed as the kit reference, and no ModificaRigaOffertaVendita
                    ' call follows the insert.
                    Dim chiavero As Integer = InserisciRigaOffertaVendita(DBdata, DBdataTran, ChiaveNuovaOfferta, VecchiaTestata.NumeroOfferta, Revisione, DataOfferta, Intestatario, ClienteFatturazione, Riga.DataConsegnaRichiesta, Riga.CausaleVendita, Riga.Magazzino, Riga.Valuta, Riga.TipoProdotto, Riga.TipoRiga, Riga.Prodotto, Riga.UnitaMisura, Riga.Quantita, Riga.Prezzo, Riga.Sconto1, Riga.Sconto2, Riga.Sconto3, Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7, Riga.Sconto8, Riga.Sconto9, Riga.ScontoNC, Riga.Riferimenti, Riga.DataRiferimenti, "", False, Riga.CodiceIva, Riga.Capozona, Riga.ProvvigioneCapozona, Riga.Agente, Riga.ProvvigioneAgente, Riga.Negozio, Riga.ProvvigioneNegozio, Riga.Promozione, Riga.DistintaBase, Riga.Omaggio, False, False, Riga.DescrizioneProdotto, Riga.Consorzio, Riga.Associazione, Riga.AreaManager, Riga.dimensLun, Riga.dimensLar, Riga.dimensAlt, Riga.dimensioni, Riga.volume, Chiaveperkit, Riga.UMVendita, Riga.QuantitaVendita, Riga.PrezzoVendita, False, Riga.Commessa, Riga.DataConsegnaPrevista, 0, False, Riga.PrezzoNettoListino)
                    If Not chiavero > 0 Then
                        Throw New Exception("er_InserisciRigaOffertaVendita")
                    End If

                    '------------------------------------------------------
                    ' Copio Note
                    '------------------------------------------------------
                    For Each Nota As FunzioniCommenti.Nota In Riga.ListaNote
                        ' Same flag parsing as in the first pass: a missing or non-boolean flag
                        ' throws and aborts the revision.
                        If InserisciNotaRigaOfferta(DBdata, DBdataTran, chiavero, ChiaveNuovaOfferta, Nota.Notes, Nota.CampiCodice("TIPONOTA"), Boolean.Parse(Nota.CampiCodice("RIPORTASUOFFERTA")), Boolean.Parse(Nota.CampiCodice("RIPORTASUORDINE")), Boolean.Parse(Nota.CampiCodice("RIPORTASUALLESTIMENTO")), Boolean.Parse(Nota.CampiCodice("RIPORTASUDDT")), Boolean.Parse(Nota.CampiCodice("RIPORTASUFATTURA")), Boolean.Parse(Nota.CampiCodice("RIPORTASUORDINEPRODUZIONE")), False) = False Then
                            Throw New Exception("er_InserisciNotaRigaOfferta")
                        End If
                    Next

                    '------------------------------------------------------
                    ' Calcolo REFERENZA
                    '------------------------------------------------------
                    If Riga.TipoRiga = TipoRigaCicloAttivo.Normale Then
                        Dim DatiReferenza As ReferenzaRiga
                        ' The reference is copied exactly as in the first pass: found by the old
                        ' row key and attached to the new row key.
                        DatiReferenza = RecuperaReferenzaRiga(DBdata, DBdataTran, Riga.Chiave)
                        If DatiReferenza.Chiave > 0 Then
                            If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveNuovaOfferta, chiavero, DatiReferenza.CodiceReferenza, DatiReferenza.DescrizioneReferenza, DatiReferenza.Etichette, DatiReferenza.DescrizioneAggiuntiva) Then
                                Throw New Exception("Er_CalcolaReferenzeRiga_" & chiavero)
                            End If
                        End If

                        '------------------------------------------------------
                        ' Aggiorno IMPEGNI
                        '------------------------------------------------------
                        If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(Login.ParametriAziendali("IMPEGNIMAGAOFFVEN")) = True Then
                            ' Commitments are recalculated for components under the same parameter
                            ' check as for first-pass rows.
                            Dim FunzioniMagazz As New FunzioniMagazzino(Login)
                            If Not FunzioniMagazz.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, Riga.Prodotto, Riga.Magazzino) Then
                                Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OFFVen_" & Riga.Prodotto & "_" & Riga.Magazzino)
                            End If
                        End If
                    End If
                End If
            Next


            '----------------------------
            ' Copio eventuali allegati
            '----------------------------
            If CopiaAllegati = True Then
                ' Attachments are copied only on request. Each one is saved as a new document and
                ' linked to the new offer key.
                Dim Documento As New FunzioniDocumentale(Login)

                ' The ODBC placeholders are positional, so the parameters must be added in the
                ' same order as the question marks; the names given to AddWithValue are not used
                ' for matching.
                Dim Sql As String = "SELECT * FROM dt_offven_all WHERE DITTA=? AND CHIAVEOFFERTA=?"
                Dim Comando As New OdbcCommand(Sql, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("DITTA", Login.Azienda)
                Comando.Parameters.AddWithValue("CHIAVEOFFERTA", VecchiaTestata.Chiave)
                Dim Adattatore As New OdbcDataAdapter(Comando)
                Dim DtAllegati As New DataTable

                Adattatore.Fill(DtAllegati)

                For Each Riga As DataRow In DtAllegati.Rows
                    ' Document properties are read per attachment code; a non-positive Codice
                    ' aborts the copy.
                    Dim Prop As FunzioniDocumentale.DocumentProperty = Documento.ProprietaDocumento(DBdata, DBdataTran, Riga("CODICEDOCUMENTO"))
                    If Not Prop.Codice > 0 Then
                        Throw New Exception("er_CopiaAllegati")
                    End If

                    Dim CKey As Long = 0
                    ' Each storage type needs a different way to obtain the file content. Every
                    ' branch must produce a non-zero CKey before the link row is written.
                    Select Case Prop.TipoPercorso
                        Case FunzioniDocumentale.TipoPercorso.Assoluto
                            ' For absolute paths, Prop.File is passed in both path arguments. The
                            ' new document record is tied to the new offer key as a string and
                            ' stamped with today's date in eight-digit yyyyMMdd form.
                            CKey = Documento.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Prop.File, Prop.File, Prop.AliasCodice, Prop.Descrizione, Prop.TipoDocumento, Prop.Numero, Prop.TipoRiferimento, ChiaveNuovaOfferta.ToString, Login.Utente, Prop.Versione, Prop.Mime, DateTime.Today.ToString("yyyyMMdd"), Prop.TipoPercorso, Prop.Comunicazione, Prop.EleIntestatario, 0)

                            If CKey = 0 Then
                                Throw New Exception("er_copiaallegato")
                            End If
                        Case FunzioniDocumentale.TipoPercorso.Relativo
                            ' Relative storage gets a new name under the document-type folder,
                            ' made of "Allegato_", a 14-digit timestamp down to the second,
                            ' a unique suffix, and the Mime value as extension.
                            Dim Path As String = Utility.CreatePath(CType(1, TypePath), Prop.TipoDocumento, "", "", 0, "") & "Allegato_" & System.DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & System.Guid.NewGuid().ToString("N") & "." & Prop.Mime
                            ' The newly built relative path is passed as the target, with the
                            ' original Prop.File as the source.
                            CKey = Documento.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Path, Prop.File, Prop.AliasCodice, Prop.Descrizione, Prop.TipoDocumento, Prop.Numero, Prop.TipoRiferimento, ChiaveNuovaOfferta.ToString, Login.Utente, Prop.Versione, Prop.Mime, DateTime.Today.ToString("yyyyMMdd"), Prop.TipoPercorso, Prop.Comunicazione, Prop.EleIntestatario, 0)

                            If CKey = 0 Then
                                Throw New Exception("er_copiaallegato")
                            End If
                        Case FunzioniDocumentale.TipoPercorso.Database
                            ' Database-stored content is first extracted to a temporary file in
                            ' the PWTemp GENERIC folder, named with a timestamp down to the second
                            ' and the Mime value as extension.
                            Dim Path As String = Utility.CreatePath(TypePath.PWTemp, "GENERIC", "", "", 0, "") & "Allegato_" & System.DateTime.Now.ToString("yyyyMMddHHmmss") & "." & Prop.Mime

                            ' Extraction reads through the archive connection and its transaction,
                            ' which is where database-stored file content lives.
                            If Not Documento.RecuperaFileFromDatabase(DBArchivio, DBArchivioTran, Prop.Codice, Path) Then Throw New Exception("er_RecuperaFileFromDatabase")

                            ' Here Prop.File is passed first and the extracted temporary file
                            ' second, so the saved copy takes its content from the temporary file.
                            CKey = Documento.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Prop.File, Path, Prop.AliasCodice, Prop.Descrizione, Prop.TipoDocumento, Prop.Numero, Prop.TipoRiferimento, ChiaveNuovaOfferta.ToString, Login.Utente, Prop.Versione, Prop.Mime, DateTime.Today.ToString("yyyyMMdd"), Prop.TipoPercorso, Prop.Comunicazione, Prop.EleIntestatario, 0)

                            If CKey = 0 Then
                                Throw New Exception("er_copiaallegato")
                            End If

                            ' The temporary file is deleted only after a successful save; any
                            ' earlier throw leaves it on disk.
                            System.IO.File.Delete(Path)

                        Case FunzioniDocumentale.TipoPercorso.PWArchivio
                            Dim Path As String = Utility.CreatePath(TypePath.PWTemp, "GENERIC", "", "", 0, "") & "Allegato_" & System.DateTime.Now.ToString("yyyyMMddHHmmss") & "." & Prop.Mime
                            ' The file is fetched from the archive store to a local path. A
                            ' Nothing result is normalized to an empty string so that both Nothing
                            ' and blank count as failure.
                            Dim PathSalv As String = Documento.RecuperaFileFromPWArchivio(Prop)

                            If (If(PathSalv, "")).Trim = "" Then
                                Throw New Exception("er_RecuperaFileFromPWArchivio_" & Prop.Codice)
                            End If

                            ' The path built above is the target, and the fetched file PathSalv is
                            ' the source.
                            CKey = Documento.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Path, PathSalv, Prop.AliasCodice, Prop.Descrizione, Prop.TipoDocumento, Prop.Numero, Prop.TipoRiferimento, ChiaveNuovaOfferta.ToString, Login.Utente, Prop.Versione, Prop.Mime, DateTime.Today.ToString("yyyyMMdd"), Prop.TipoPercorso, Prop.Comunicazione, Prop.EleIntestatario, 0)

                            If CKey = 0 Then
                                Throw New Exception("er_copiaallegato")
                            End If

                            ' The fetched local copy is removed once the save has succeeded.
                            System.IO.File.Delete(PathSalv)
                    End Select

                    ' A new link row ties the saved document key to the new offer, copying the
                    ' description and document type from the old link row.
                    Dim ChiaveAll As Integer = InserisciRigaAllegato(DBdata, DBdataTran, ChiaveNuovaOfferta, CKey, Riga("DESCRIZIONE"), Riga("TIPODOCUMENTO"))
                    If Not ChiaveAll > 0 Then
                        Throw New Exception("er_copiaallegato")
                    End If
                Next
            End If

            '----------------------------
            ' Copio note
            '----------------------------
            If CopiaNote OrElse CopiaNoteCommerciali Then
                ' All header notes of the original offer are loaded once; the loop below decides
                ' for each note whether it is copied.
                Dim Note As ArrayList = RecuperaNoteTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaOriginale, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)


                For Each Nota As FunzioniCommenti.Nota In Note
                    ' The OFFERTA flag defaults to False when its field is empty; any other value
                    ' goes through Boolean.Parse and throws if it is not a boolean.
                    Dim Offerta As Boolean = False
                    If Nota.CampiCodice("OFFERTA") <> "" Then Offerta = Boolean.Parse(Nota.CampiCodice("OFFERTA"))
                    ' Non-commercial notes are copied when CopiaNote is set, and commercial notes
                    ' when CopiaNoteCommerciali is set. For example, CopiaNote True with
                    ' CopiaNoteCommerciali False copies every note except commercial ones.
                    If (CopiaNote AndAlso Nota.CampiCodice("TIPONOTA") <> FunzioniCommenti.TipoNota.Commerciale) OrElse
                    (CopiaNoteCommerciali AndAlso Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale) Then

                        ' The note text is passed through Utility.ValidateString with
                        ' NotesAllString before it is stored on the new header.
                        If Not InserisciNotaTestataOffertaVendita(DBdata, DBdataTran, ChiaveNuovaOfferta, Utility.ValidateString(Nota.Notes, MatchType.NotesAllString), Nota.CampiCodice("POSIZIONE"), Offerta, Nota.CampiCodice("ARGOMENTONOTA"), Nota.CampiCodice("DATASCADENZA"), Nota.CampiCodice("TIPONOTA"), False) Then
                            Throw New Exception("Er_InserisciNotaTestataOffertaVendita")
                        End If
                    End If
                Next
            End If

            '------------------------------------------------------
            ' Aggiorno testata con dati vecchi
            '------------------------------------------------------

            ' Sconto Pagamento e Pagamento non gestiti in funzione... ricalcolo qui perchè siano uguali
            If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveNuovaOfferta) Then
                Throw New Exception("er_AggiornaTestataOffertaVendita")
            End If

            '------------------------------------------------------
            ' Vecchia Offerta Stato = In revisione
            ' Non la imposto se il vecchio stato era
            ' "Offerta Accettata", "Offerta Non Accettata"
            ' o "Creato Ordine"
            '------------------------------------------------------
            If Not VecchiaTestata.Esito = EsitoOffertaVendita.CreatoOrdine AndAlso Not VecchiaTestata.Esito = EsitoOffertaVendita.Accettata AndAlso Not VecchiaTestata.Esito = EsitoOffertaVendita.NonAccettata Then
                ' This status update runs after all copying and inside the same transaction, so a
                ' rollback also leaves the old offer's outcome unchanged. The date is today's, in
                ' yyyyMMdd form.
                If Not SettaEsitoOffertaVendita(DBdata, DBdataTran, VecchiaTestata.Chiave, EsitoOffertaVendita.CreataRevisione, DateTime.Now.ToString("yyyyMMdd")) Then
                    Throw New Exception("er_SettaEsitoOffertaVendita_" & VecchiaTestata.Chiave)
                End If
            End If

            ' The new key is returned uncommitted; the caller owns the commit.
            Return ChiaveNuovaOfferta
        Catch ex As Exception
            ' Transactions are not touched here. The first overload, or whichever caller supplied
            ' the transactions, is expected to roll back after a -1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company-data connection, queries without a transaction, and returns the
    ''' highest revision for the offer number, or -1 on error.
    ''' </summary>
    Public Function RecuperaMaxRevisioneOfferta(ByVal NumeroOfferta As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            ' Passing Nothing as the transaction runs the lookup outside any transaction on this
            ' private connection.
            Dim Risposta As Integer = RecuperaMaxRevisioneOfferta(DBdata, Nothing, NumeroOfferta)
            DBdata.Close()

            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' The Finally block closes the connection whether the lookup succeeded or threw.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction. It neither opens nor
    ''' closes the connection and returns -1 on error.
    ''' </summary>
    Public Function RecuperaMaxRevisioneOfferta(ByRef DBdata As Odbc.OdbcConnection, ByVal NumeroOfferta As String) As Integer
        Try

            Return RecuperaMaxRevisioneOfferta(DBdata, Nothing, NumeroOfferta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
