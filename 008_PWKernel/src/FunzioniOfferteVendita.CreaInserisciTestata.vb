' Creates, updates and deletes sales offer headers in the company database over ODBC. Each public
' overload that takes plain values opens its own connection and transaction, calls the overload
' that takes a connection and transaction, commits only when that call reports success, and
' otherwise rolls back. Creation checks the holder, picks the billing customer, inserts the header
' row, then checks the sales causale and document type and copies the holder's notes and the
' causale note onto the new header. Updating recomputes the stored totals from the offer lines,
' and deletion works across the company and archive databases with one transaction on each.
' Failures are logged with Utility.LogRecord and returned as -1 or False instead of being thrown
' to the caller.
Imports System.IO
Imports Ionic.Zip

Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Wrapper for callers without a transaction: opens a connection from Login.DBAziendaString,
    ''' does the whole creation in one transaction, and returns the new header key or -1. Nothing is
    ''' committed unless every step of the inner overload, including the note inserts, succeeded.
    ''' </summary>
    Public Function CreaTestataOffertaVendita(ByVal NumeroProgetto As String, ByVal NumeroOfferta As String, ByVal Revisione As Integer, _
                                              ByVal DataOfferta As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, _
                                              ByVal Valuta As String, ByVal CausaleVendita As String, ByVal Descrizione As String, _
                                              ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, _
                                              ByVal ModalitaSpedizione As String, ByVal TempiConsegna As String, ByVal Imballo As String, _
                                              ByVal PercentualeScarto As String, ByVal Vettore As String, ByVal Vettore2 As String, _
                                              ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, _
                                              ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal Consorzio As String, _
                                              ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String, _
                                              ByVal Negozio As String, ByVal AspettoEsterioreBeni As String, _
                                              ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, _
                                              ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal DataEsito As Integer, _
                                              ByVal IfCopiaRevisione As Boolean, ByVal Ricorsiva As Boolean, ByVal Validita As Integer, _
                                              ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, _
                                              ByVal Contratto As Integer, ByVal ChiaveListino As Integer) As Integer

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload logs its own errors and returns -1 instead of throwing, so the
            ' key it returns is the only sign of failure.
            Dim IstanzaOfferta As Integer = CreaTestataOffertaVendita(DBData, DBDataTran, NumeroProgetto, NumeroOfferta, Revisione, _
                                                                      DataOfferta, CodiceIntestatario, IndirizzoAlternativo, Valuta, CausaleVendita, _
                                                                      Descrizione, ModalitaPagamento, Magazzino, ModalitaConsegna, ModalitaSpedizione, _
                                                                      TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, ContattoRifFatturazione, _
                                                                      ContattoRifSpedizione, BancaAppoggio, OrigineMerce, Consorzio, Associazione, _
                                                                      Capozona, Agente, Negozio, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, _
                                                                      Pallet, PesoPallet, DataEsito, IfCopiaRevisione, Ricorsiva, Validita, _
                                                                      ScontoPagamento, Caparra, Contratto, ChiaveListino)
            ' A non-positive key is turned into an exception so that the Catch block rolls back
            ' the header insert and any notes already written in this transaction.
            If IstanzaOfferta <= 0 Then Throw New Exception("er_CreaTestataOffertaVendita")

            DBDataTran.Commit()
            DBData.Close()
            Return IstanzaOfferta

        Catch ex As Exception
            ' DBDataTran stays Nothing if Open or BeginTransaction failed, so the rollback is
            ' attempted only when a transaction really exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Does the creation inside the caller's connection and transaction and never commits or rolls
    ''' back itself, so the caller owns the outcome. The steps run in order: look up the holder,
    ''' insert the header, load the causale, resolve the document type, then add notes. Returns the
    ''' new key, or -1 after logging.
    ''' </summary>
    Public Function CreaTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                              ByVal NumeroProgetto As String, ByVal NumeroOfferta As String, ByVal Revisione As Integer, _
                                              ByVal DataOfferta As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, _
                                              ByVal Valuta As String, ByVal CausaleVendita As String, ByVal Descrizione As String, _
                                              ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, _
                                              ByVal ModalitaSpedizione As String, ByVal TempiConsegna As String, ByVal Imballo As String, _
                                              ByVal PercentualeScarto As String, ByVal Vettore As String, ByVal Vettore2 As String, _
                                              ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, _
                                              ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal Consorzio As String, _
                                              ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String, _
                                              ByVal Negozio As String, ByVal AspettoEsterioreBeni As String, _
                                              ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, _
                                              ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal DataEsito As Integer, _
                                              ByVal IfCopiaRevisione As Boolean, ByVal Ricorsiva As Ricorsiva, ByVal Validita As Integer, _
                                              ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, _
                                              ByVal Contratto As Integer, ByVal ChiaveListino As Integer) As Integer
        Try
            ' The offer parameters are used below only for RIPORTONOTECOMMERCIALI.
            Dim ParametriGestioneOfferta As Dictionary(Of String, String) = Utility.GetParameters("GestioneOfferteVendita", "", True)

            Dim oFunzioniElementi As New FunzioniElementi(Login)
            ' The holder is loaded with its default addresses; the later flags ask for none of the
            ' extra data.
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = _
                      oFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceIntestatario, _
                                                                  FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, _
                                                                  False, False, False, False, False)
            ' An unknown holder comes back with an empty code. Creation then fails with the
            ' requested code appended to the message, for example er_Intestatario_C001.
            If String.IsNullOrEmpty((Intestatario.Codice & "").Trim) Then Throw New Exception("er_Intestatario_" & CodiceIntestatario)

            ' An alternative address equal to the holder's first (default) address is stored as
            ' empty. For example, a holder whose first address has code 01, with "01 " passed in,
            ' gets an empty INDIRIZZOALTERNATIVO.
            If Intestatario.Indirizzi IsNot Nothing AndAlso Intestatario.Indirizzi.Count > 0 AndAlso (IndirizzoAlternativo & "").Trim = (Intestatario.Indirizzi(0).Codice & "").trim Then IndirizzoAlternativo = ""

            Dim ClienteFatturazione As String = Intestatario.ClienteFatturazione
            ' In VB a Nothing string compares equal to "". So both a missing and an empty billing
            ' customer fall back to the holder's own code.
            If ClienteFatturazione = "" Then ClienteFatturazione = Intestatario.Codice

            Dim IstanzaOfferta As Integer = InserisciTestataOffertaVendita(DBdata, DBdataTran, NumeroProgetto, NumeroOfferta, Revisione, _
                                                                           DataOfferta, CodiceIntestatario, ClienteFatturazione, IndirizzoAlternativo, _
                                                                           Valuta, CausaleVendita, Descrizione, ModalitaPagamento, _
                                                                           Magazzino, ModalitaConsegna, ModalitaSpedizione, _
                                                                           TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, _
                                                                           ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, _
                                                                           OrigineMerce, Consorzio, Associazione, Capozona, Agente, Negozio, _
                                                                           AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, _
                                                                           Pallet, PesoPallet, DataEsito, Ricorsiva, Validita, ScontoPagamento, _
                                                                           Caparra, Contratto, ChiaveListino)
            ' The inserted header gets its key here. Every note insert below is attached to this
            ' key.
            If IstanzaOfferta <= 0 Then Throw New Exception("er_InserisciTestataOffertaVendita")

            'Recupero la causale e la nota dalla causale
            Dim oFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim RecuperaCausaleVendita As FunzioniAnagrafiche.CausaleVendita = _
                                oFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            ' The causale must exist in the registry; an empty code means the lookup found
            ' nothing, and the offer is not created.
            If RecuperaCausaleVendita.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)

            'Recupero il tipo documento
            Dim Funzioni As New FunzioniDocumentale(Login)
            ' Resolves the document type for the OFFVEN area from the causale's type and code.
            ' Creation is refused when no type is configured.
            Dim TipoDocBDT As String = Funzioni.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "OFFVEN", _
                                                                          FunzioniAnagrafiche.TipoCausale.Vendita, _
                                                                          RecuperaCausaleVendita.TipoCausale, _
                                                                          RecuperaCausaleVendita.Codice)
            If TipoDocBDT Is Nothing OrElse TipoDocBDT = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_OFFVEN_" & CausaleVendita)

            ' Used as a plain, case-sensitive substring search in the TIPIDOCUMENTO and
            ' RiportaNotaSuTipiDoc lists. For example, "ORDINEVENDITA;OFFERTAVENDITA" matches.
            Dim TipoDoc As String = "OFFERTAVENDITA"

            ' When the header is created as a copy of a revision, the holder's notes are not
            ' copied here. The causale note below is still considered either way.
            If Not IfCopiaRevisione Then
                ' Leggo prima le note normali che vanno inserite in fondo alla pagina e mi carico un array di cd_note
                Dim Condizioni As New System.Collections.Specialized.StringCollection
                ' Restricts the holder's notes to those whose topic is empty or SO.
                Condizioni.Add("ARGOMENTONOTA IN ('','SO')")

                ' tipoRigaR richiamo il cliente
                Dim ArrayRighe As ArrayList = oFunzioniElementi.RecuperaNote(DBdata, DBdataTran, CodiceIntestatario, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Condizioni)
                If ArrayRighe.Count > 0 Then
                    For Each RecordNota As FunzioniCommenti.Nota In ArrayRighe
                        ' Notes default to the type meaning they were carried over from the
                        ' holder. Only a TIPONOTA field equal to Commerciale changes that.
                        Dim TipoNota As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                        If RecordNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then
                            TipoNota = FunzioniCommenti.TipoNota.Commerciale
                        End If

                        ' A note is copied if it is commercial and the RIPORTONOTECOMMERCIALI
                        ' parameter is true, or if its TIPIDOCUMENTO text contains OFFERTAVENDITA.
                        ' A missing or blank parameter counts as false. Any other value that is
                        ' neither "True" nor "False" makes Boolean.Parse throw, which aborts the
                        ' whole creation.
                        If (TipoNota = FunzioniCommenti.TipoNota.Commerciale AndAlso ParametriGestioneOfferta.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(ParametriGestioneOfferta("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(ParametriGestioneOfferta("RIPORTONOTECOMMERCIALI")) = True) OrElse _
                           ((RecordNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso RecordNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf(TipoDoc) <> -1) Then
                            ' Each selected note goes at the bottom of the header and keeps its
                            ' own topic and expiry date; one failed insert aborts the creation.
                            If Not InserisciNotaTestataOffertaVendita(DBdata, DBdataTran, IstanzaOfferta, RecordNota.pa, "FONDO", True, RecordNota.CampiCodice("ARGOMENTONOTA"), RecordNota.CampiCodice("DATASCADENZA"), TipoNota, False) Then Throw New Exception("er_InserisciNotaTestataOffertaVendita")
                        End If
                    Next
                End If
            End If

            ' The causale note is added only when the causale has both a non-blank code and a
            ' non-blank note.
            If (Not RecuperaCausaleVendita.Codice Is Nothing AndAlso RecuperaCausaleVendita.Codice.Trim <> "" AndAlso Not RecuperaCausaleVendita.Nota Is Nothing AndAlso RecuperaCausaleVendita.Nota.Trim <> "") Then
                ' The causale must list OFFERTAVENDITA among the document types its note is
                ' carried to. The note is stored with no topic and expiry 0.
                If (Not RecuperaCausaleVendita.RiportaNotaSuTipiDoc Is Nothing AndAlso RecuperaCausaleVendita.RiportaNotaSuTipiDoc.Trim <> "") AndAlso RecuperaCausaleVendita.RiportaNotaSuTipiDoc.IndexOf(TipoDoc) <> -1 Then
                    If Not InserisciNotaTestataOffertaVendita(DBdata, DBdataTran, IstanzaOfferta, RecuperaCausaleVendita.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, False) Then Throw New Exception("er_InserisciNotaTestataOrdineVendita")
                End If
            End If

            Return IstanzaOfferta

        Catch ex As Exception
            ' Returning -1 without a rollback leaves any rows already written in the caller's
            ' transaction. The caller's rollback discards them.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Builds one INSERT by string concatenation. Each value in VALUES is appended in the same
    ''' order as the column list, so adding or moving a column means editing both lists in step.
    ''' Returns the new CHIAVE, or -1 after logging.
    ''' </summary>
    Private Function InserisciTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                    ByVal NumeroProgetto As String, ByVal NumeroOfferta As String, ByVal Revisione As Integer, _
                                                    ByVal DataOfferta As Integer, ByVal Intestatario As String, _
                                                    ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String, _
                                                    ByVal Valuta As String, ByVal CausaleVendita As String, ByVal Descrizione As String, _
                                                    ByVal ModalitaPagamento As String, ByVal Magazzino As String, _
                                                    ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, _
                                                    ByVal TempiDiConsegna As String, ByVal Imballo As String, ByVal PercentualeScarto As String, _
                                                    ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, _
                                                    ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, _
                                                    ByVal Consorzio As String, ByVal Associazione As String, ByVal Capozona As String, _
                                                    ByVal Agente As String, ByVal Negozio As String, ByVal AspettoEsterioreBeni As String, _
                                                    ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, _
                                                    ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal DataEsito As Integer, _
                                                    ByVal Ricorsiva As Ricorsiva, ByVal Validita As Integer, _
                                                    ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, _
                                                    ByVal Contratto As Integer, ByVal ChiaveListino As Integer) As Integer
        Try
            Dim CdTestata As Integer = 0

            Dim SQLstring As String = "INSERT INTO dt_offven_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQLstring += "INTESTATARIO,NUMEROOFFERTA,REVISIONE,DATAOFFERTA,CLIENTEFATTURAZIONE,STAMPATO,INVIATO,CAUSALE,VALUTA,TOTALEOFFERTA,TOTALEOFFERTAVA,DESCRIZIONE,INDIRIZZOALTERNATIVO,MODALITAPAGAMENTO,MAGAZZINO,"
            SQLstring += "MODALITACONSEGNA,MODALITASPEDIZIONE,TEMPICONSEGNA,IMBALLO,PERCENTUALESCARTO,VETTORE,VETTORE2,ESITO,TOTALEOFFERTAFORZATO,CONTATTORIFFATTURAZIONE,CONTATTORIFSPEDIZIONE,BANCAAPPOGGIO,ORIGINEMERCE,"
            SQLstring += "CONSORZIO,ASSOCIAZIONE,CAPOZONA,AGENTE,NEGOZIO,ASPETTOESTERIOREBENI,PESONETTO,PESOLORDO,COLLI,PALLET,PESOPALLET,DATAESITO,RICORSIVA,PREPARATOUSER,PREPARATODATA,APPROVATOUSER,APPROVATODATA,VALIDITA"
            SQLstring += ",SCONTOPAGAMENTO,CAPARRA,USERCREAZIONE,DATACREAZIONE,NUMEROPROGETTO,CHIAVECONTRATTO,CHIAVELISTINO,MSPATH)"
            ' INUSE, USERINUSE and PRGINUSE start cleared, so the new header is not marked as
            ' locked by any user or program.
            SQLstring += " VALUES(0,'','',"

            ' PWDATA, PWUTENTE and PWPROGRAMMA record the database time, the current user and the
            ' application tab.
            SQLstring += "CURRENT_TIMESTAMP," _
                      & "'" & Login.Utente & "'," _
                      & "'" & Login.ApplicazioneDelTab & "',"
            ' DITTA comes from the logged-in company, and STATO starts empty.
            SQLstring += "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "'," _
                      & "'',"
            ' The key is computed inside the INSERT as one more than the current maximum, and
            ' COALESCE gives 1 on an empty table. For example, existing keys up to 41 give 42.
            SQLstring += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_offven_head AS NEWK),"

            SQLstring += "'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(NumeroOfferta, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            ' Revisione and DataOfferta are integers appended as bare numbers without quotes.
            SQLstring += "" & Revisione & ","
            SQLstring += "" & DataOfferta & ","
            SQLstring += "'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            ' STAMPATO starts as 'false' and INVIATO as 'N'.
            SQLstring += "'false'," _
                      & "'N',"
            SQLstring += "'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            ' TOTALEOFFERTA and TOTALEOFFERTAVA start at 0 and are filled in later by
            ' AggiornaTestataOffertaVendita from the offer lines.
            SQLstring += "0,0," _
                      & "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "'," _
                      & "'" & (IndirizzoAlternativo & "").Replace("'", "''") & "'," _
                      & "'" & (ModalitaPagamento & "").Replace("'", "''") & "',"
            SQLstring += "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(ModalitaConsegna, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(ModalitaSpedizione, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(TempiDiConsegna, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(Imballo, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(PercentualeScarto, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(Vettore, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(Vettore2, TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            ' ESITO starts as 'I'. TOTALEOFFERTAFORZATO is 'false', so the totals are recomputed
            ' on every update until someone forces them.
            SQLstring += "'I','false'," _
                      & "" & ContattoRifFatturazione & ","
            SQLstring += "" & ContattoRifSpedizione & ","
            SQLstring += "'" & Utility.ValidateString(BancaAppoggio & "", TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            SQLstring += "'" & Utility.ValidateString(OrigineMerce & "", TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            ' Consorzio, Associazione, Capozona, Agente and Negozio are also only quote-doubled,
            ' not passed through ValidateString.
            SQLstring += "'" & (Consorzio & "").Replace("'", "''") & "',"
            SQLstring += "'" & (Associazione & "").Replace("'", "''") & "',"
            SQLstring += "'" & (Capozona & "").Replace("'", "''") & "',"
            SQLstring += "'" & (Agente & "").Replace("'", "''") & "',"
            SQLstring += "'" & (Negozio & "").Replace("'", "''") & "',"
            SQLstring += "'" & Utility.ValidateString(AspettoEsterioreBeni & "", TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            ' Decimals are rounded to 6 places and any comma is turned into a dot. This keeps the
            ' SQL literal valid under a culture that writes decimals with a comma: 12,3456789
            ' becomes 12.345679.
            SQLstring += "" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            SQLstring += "" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            SQLstring += "" & Colli & ","
            SQLstring += "" & Pallet & ","
            SQLstring += "" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            SQLstring += "" & DataEsito & ","
            ' Fills RICORSIVA, PREPARATOUSER with the current user and PREPARATODATA with today as
            ' an eight-digit yyyyMMdd number. APPROVATOUSER is left empty and APPROVATODATA is 0,
            ' so the header starts unapproved.
            SQLstring += "" & Ricorsiva & ",'" & Login.Utente & "'," & DateTime.Now.ToString("yyyyMMdd") & ",'',0,"
            SQLstring += "" & Validita & ","
            SQLstring += "" & Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","
            SQLstring += "" & Math.Round(Caparra, 6).ToString.Replace(",", ".") & ","
            ' USERCREAZIONE and DATACREAZIONE record who created the header and when, apart from
            ' the PW audit fields that later updates overwrite.
            SQLstring += "'" & Login.Utente & "',"
            SQLstring += "CURRENT_TIMESTAMP,"
            SQLstring += "'" & Utility.ValidateString(NumeroProgetto & "", TelnoVan.TelnoVan.MatchType.NoLetterOrNumber) & "',"
            ' Contratto and ChiaveListino are written as bare integers into CHIAVECONTRATTO and
            ' CHIAVELISTINO.
            SQLstring += "" & Contratto & ","
            SQLstring += "" & ChiaveListino & ","
            ' MSPATH starts empty.
            SQLstring += "''"
            SQLstring += ")"

            Dim RowsTestata As New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' Anything other than exactly one inserted row counts as failure.
            If RowsTestata.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_offven_head")

            ' Reads back the highest CHIAVE inside the same transaction and takes it as the key of
            ' the row just inserted.
            SQLstring = "SELECT MAX(CHIAVE) FROM dt_offven_head"
            Dim Testata As New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            Dim Result As Object = Testata.ExecuteScalar
            If Result IsNot Nothing AndAlso Result IsNot DBNull.Value Then
                CdTestata = Integer.Parse(Result)
            End If

            If CdTestata <= 0 Then Throw New Exception("er_InserisciTestataOffertaVendita")
            Return CdTestata

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Wrapper that recomputes and saves one header's totals in its own transaction. Returns True
    ''' only after commit; any failure is rolled back and gives False.
    ''' </summary>
    Public Function AggiornaTestataOffertaVendita(ByVal ChiaveOfferta As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload logs and returns False instead of throwing, so its result is
            ' turned into an exception here to reach the rollback.
            If Not AggiornaTestataOffertaVendita(DBData, DBDataTran, ChiaveOfferta) Then Throw New Exception("er_AggiornaTestataOffertaVendita")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reloads the header and sums its lines unless the total is forced. Writes the audit fields,
    ''' the totals and STAMPATO='false' in one UPDATE, then marks the stored printed versions
    ''' obsolete if the header had been printed. Runs in the caller's transaction.
    ''' </summary>
    Public Function AggiornaTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer) As Boolean
        Try

            ' This header is read before the UPDATE. Its Stampato flag therefore still reflects
            ' whether the offer was printed before this change.
            Dim Testata As FunzioniOfferteVendita.TestataOffertaVendita = RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta)

            Dim TotaleOfferta As Double = 0
            Dim TotaleOffertaVA As Double = 0
            ' Se non modifico manualmente il subtotale dell'ordine lo ricalcolo in automatico
            If Not Testata.TotaleOffertaForzato Then
                'Recupero le righe della offerta per avere il totale
                Dim RigheofferteVendita As ArrayList = RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                For Each Riga As FunzioniOfferteVendita.RigaOfferta In RigheofferteVendita
                    ' Comment lines carry no amounts and are skipped.
                    If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento Then Continue For
                    TotaleOfferta += Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
                    TotaleOffertaVA += Math.Round(Riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                Next
            End If

            ' ScontoPagamento is a percentage taken off both totals. A total of 200 with a
            ' discount of 5 becomes 200 - 10 = 190.
            If Testata.ScontoPagamento <> 0 Then
                TotaleOfferta = TotaleOfferta - (TotaleOfferta * Testata.ScontoPagamento / 100)
                TotaleOffertaVA = TotaleOffertaVA - (TotaleOffertaVA * Testata.ScontoPagamento / 100)
            End If

            Dim SQLstring As String = "UPDATE dt_offven_head"
            SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLstring += " PWUTENTE='" & Login.Utente & "',"
            SQLstring += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' With a forced total, the stored TOTALEOFFERTA and TOTALEOFFERTAVA are left as they
            ' are, and the discount computed above is not written.
            If Not Testata.TotaleOffertaForzato Then
                SQLstring += " TOTALEOFFERTA=" & Math.Round(TotaleOfferta, 4).ToString.Replace(",", ".") & ","
                SQLstring += " TOTALEOFFERTAVA=" & Math.Round(TotaleOffertaVA, 4).ToString.Replace(",", ".") & ","
            End If
            ' Every update clears STAMPATO, so an offer changed after printing shows as not
            ' printed.
            SQLstring += " STAMPATO='false'"
            SQLstring += " WHERE CHIAVE=" & ChiaveOfferta

            Dim RowsTestata As New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' A key that matches no header updates zero rows and fails the whole operation.
            If RowsTestata.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaTestataOffertaVendita")

            'Se è una revisione devo obsoletiare la versione precedente del pdf dell'offerta
            If Testata.Stampato Then
                Dim oFunzioniDocumentale As New FunzioniDocumentale(Login)
                If Not oFunzioniDocumentale.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "OFFERTAVENDITA", ChiaveOfferta) Then
                    Throw New Exception("er_SettaObsoletoTutteVersioni_OFF_" & ChiaveOfferta)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes an offer using two connections, the company database and the archive database, each
    ''' with its own transaction, through the inner overload that receives both.
    ''' </summary>
    Public Function EliminaOffertaVendita(ByVal ChiaveOfferta As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The archive connection is opened only after the company transaction has started. If
            ' it fails, the Catch rolls back the company transaction and the archive transaction
            ' is still Nothing.
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaOffertaVendita(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveOfferta) Then Throw New Exception("er_EliminaOffertaVendita")

            ' The company transaction is committed first and then cleared. If the archive commit
            ' then fails, the Catch rolls back only the archive transaction and does not touch the
            ' company transaction that is already committed.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            ' Each rollback runs only for a transaction that was started and not yet committed.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' The Finally block closes each connection still open after an error, whichever one
            ' failed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

End Class
