' Creates the header of a sales order inside a connection and transaction the caller supplies, and
' returns the new header key, or -1 on any failure. CreaTestataOrdineVendita loads the holder's
' record, works out the billing customer and the blocking flags, and has
' InserisciTestataOrdineVendita_Dati write the row. That insert takes its counter code from
' recuperaCodiceContatore, which reads the numbering setup of the sales reason. The header then
' gets notes copied from the reason and from the holder's internal comments, followed by its
' approval states. AggiornaTestataOrdineVendita instead opens its own connection and transaction
' around an overload that takes them.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Collections.Specialized
Imports PWFileManager
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWConvert
Imports System.Collections.Generic
Imports System.Math

Imports Siberix
Imports Siberix.ReportWriter

Partial Public Class FunzioniOrdiniVendita

#Region "Creazione Ordini"
    ''' <summary>
    ''' Each failure, whether a lookup, the insert, a note or the approval states, throws inside the
    ''' Try and ends as -1 after logging. The transaction is neither committed nor rolled back here,
    ''' so that is left to whoever passed DBdataTran. When CalcolaDefaultBlocchi is True, the
    ''' optional BlkOrdInDDT and BlkDDTInFat arguments are overwritten.
    ''' </summary>
    Public Function CreaTestataOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef DBdataread As System.Data.Odbc.OdbcConnection, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, ByVal Valuta As String, ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal Pagato As Boolean, ByVal Origine As Origine, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal IDTransazionePayPal As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal DettagliRitiro As String, ByVal DataOraSpedizione As DateTime, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal OrdineApprovato As Approvazione, ByVal ChiaveListino As Integer, ByVal CalcolaDefaultBlocchi As Boolean, Optional ByVal BlkOrdInDDT As TipoBloccoMov = CType(0, TipoBloccoMov), Optional ByVal BlkDDTInFat As TipoBloccoMov = CType(0, TipoBloccoMov), Optional ByVal IDEsterno As String = "") As Integer
        Try
            ' Sales-order parameters are loaded once here and read further down only for the
            ' RIPORTONOTECOMMERCIALI switch on commercial notes.
            Dim GestioneOrdiniVendita As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniVendita", "", True)

            'prendo dati customer
            Dim EleFunz As New FunzioniElementi(Me.Login)
            ' The lookup runs on the separate read connection DBdataread in default-address mode,
            ' and its result drives the address, billing and blocking choices below.
            Dim customer As FunzioniElementi.AnagraficaElementi = EleFunz.PrelevaAnagraficaElementi(DBdataread, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
            ' A blank or Nothing code means the holder was not found, and the thrown code carries
            ' the requested holder code.
            If If(customer.Codice, "").Trim = "" Then Throw New Exception("er_Intestatario_" & CodiceIntestatario)
            If Not customer.Indirizzi Is Nothing AndAlso customer.Indirizzi.Count > 0 Then
                ' An alternative address equal to the first address the default lookup returned is
                ' blanked, so the header stores an empty alternative address instead of repeating
                ' that one.
                If If(IndirizzoAlternativo, "").Trim = (customer.Indirizzi(0).Codice & "").trim Then
                    IndirizzoAlternativo = ""
                End If
            End If

            'se l'ordine è di un cliente lo associo al "Paye" (clienteFatturazione), altrimenti associo il clientefatturazione=intestatario
            Dim EleCliFatt As String = customer.ClienteFatturazione
            ' A holder without its own billing customer is billed to itself, so
            ' CLIENTEFATTURAZIONE is never written blank when the holder exists.
            If EleCliFatt = "" Then EleCliFatt = customer.Codice


            If CalcolaDefaultBlocchi = True Then
                ' A financial-attributes code of 0 or less counts as having no attributes, and
                ' both blocks then drop to the zero enum value.
                If customer.AttributiFinanziari.Codice > 0 Then
                    BlkOrdInDDT = customer.AttributiFinanziari.BlkOrdinDDT
                    BlkDDTInFat = customer.AttributiFinanziari.BlkDDTinFat

                Else
                    BlkOrdInDDT = 0
                    BlkDDTInFat = 0

                End If
            End If

            ' The holder goes in as INTESTATARIO and EleCliFatt as CLIENTEFATTURAZIONE, together
            ' with the cleared alternative address and the final block values.
            Dim kTestata As Integer = InserisciTestataOrdineVendita_Dati(DBdata, DBdataTran, NumeroOrdine, DataOrdine, CodiceIntestatario, _
                                                                         EleCliFatt, IndirizzoAlternativo, _
                                                                         Valuta, CausaleVendita, Descrizione, _
                                                                         ModalitaPagamento, Magazzino, Pagato, _
                                                                         Origine, ModalitaConsegna, _
                                                                         ModalitaSpedizione, IDTransazionePayPal, _
                                                                         DataConsegnaRichiesta, DataConsegnaConfermata, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione, AspettoBeni1, AspettoBeni2, OrdineApprovato, ChiaveListino, BlkOrdInDDT, BlkDDTInFat, IDEsterno)

            ' This catches both -1, a failed insert, and 0, which is returned when the key
            ' read-back finds no row.
            If kTestata <= 0 Then Throw New Exception("er_InserisciTestataOrdineVendita")


            'recupero tipo doc e codice tipo causale
            Dim FunzAnag As New FunzioniAnagrafiche(Me.Login)
            ' The reason is read again here for its type code and its note settings, and a blank
            ' code aborts the order.
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = FunzAnag.RecuperaCausaleVendita(DBdataread, CausaleVendita)
            If objCausale.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)

            Dim FunzDoc As New FunzioniDocumentale(Me.Login)

            ' The document type is looked up for the ORDVEN context with the reason's type and
            ' code, and a missing one aborts creation.
            Dim TipoDoc As String = FunzDoc.RecuperaTipoDoc_DaCausale(DBdataread, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, objCausale.TipoCausale, objCausale.Codice)
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ORDVEN_" & CausaleVendita)


            ' Both the reason's RiportaNotaSuTipiDoc and each holder note's TIPIDOCUMENTO are
            ' tested for this token to decide whether a note belongs on the order header.
            Dim nomeArgomentoNotaTestata As String = "ORDINEVENDITA"

            ' The reason's note is copied only when the reason has both a code and a non-blank
            ' note, and only when its target-type list contains ORDINEVENDITA.
            If If(objCausale.Codice, "").Trim <> "" AndAlso If(objCausale.Nota, "").Trim <> "" Then
                ' Matching is a plain substring search, so the list's separator is never parsed,
                ' and any list that contains the token's text qualifies.
                If If(objCausale.RiportaNotaSuTipiDoc, "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf(nomeArgomentoNotaTestata) <> -1 Then 'se devo inserire cose
                    ' Each of the following flags is True when its document-type token occurs in
                    ' the same list. The five flags are passed to the note insert in order:
                    ' picking, delivery note, packing list, invoice, carrier document.
                    Dim ConfAlle As Boolean = False
                    If If(objCausale.RiportaNotaSuTipiDoc, "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("ALLESTIMENTOVENDITA") <> -1 Then ConfAlle = True
                    Dim ConfBoll As Boolean = False
                    If If(objCausale.RiportaNotaSuTipiDoc, "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("DDTVENDITA") <> -1 Then ConfBoll = True
                    Dim ConfPack As Boolean = False
                    If If(objCausale.RiportaNotaSuTipiDoc, "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("PACKINGLIST") <> -1 Then ConfPack = True
                    Dim ConfFatt As Boolean = False

                    If If(objCausale.RiportaNotaSuTipiDoc, "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("FATTURAVENDITA") <> -1 Then ConfFatt = True
                    Dim ConfDoct As Boolean = False

                    If If(objCausale.RiportaNotaSuTipiDoc, "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("DOCTRASPORTATORE") <> -1 Then ConfDoct = True

                    ' The reason note is written at the bottom position, with an empty topic, an
                    ' expiry of 0, type RiportataDaCausale and source key 0, so the later loop can
                    ' tell it apart from notes copied off the holder.
                    If InserisciNotaTestataOrdineVendita(DBdata, DBdataTran, kTestata, objCausale.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0, ConfAlle, ConfBoll, ConfPack, ConfFatt, ConfDoct, False) = False Then Throw New Exception("er_InserisciNotaTestataOrdineVendita")
                End If
            End If

            'inserimento delle note dal commento interno dell'intestatario con argomento nullo "" oppure inserito Ordine di Vendita


            Dim Listintestficour As New StringCollection
            ' This string is passed as an extra filter condition, and it limits the holder's notes
            ' to those whose topic is empty or SO.
            Listintestficour.Add("ARGOMENTONOTA IN ('','SO')")

            ' Notes come back in TextBox return mode, and an empty list skips the copying loop
            ' entirely.
            Dim afNote As ArrayList = EleFunz.RecuperaNote(DBdataread, CodiceIntestatario, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Listintestficour)

            If afNote.Count > 0 Then
                For Each objNota As FunzioniCommenti.Nota In afNote
                    ' A holder note defaults to type RiportataDaElemento, and only a note stored
                    ' as Commerciale keeps that type on the order.
                    Dim tiponota As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    If objNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then
                        tiponota = FunzioniCommenti.TipoNota.Commerciale
                    End If
                    ' Notes already marked RiportataDaCausale are skipped so the reason note added
                    ' above is not duplicated. A commercial note is copied only when
                    ' RIPORTONOTECOMMERCIALI exists, is not blank and parses as true; any other
                    ' non-boolean value there throws and aborts with -1. Any other note is copied
                    ' only when its TIPIDOCUMENTO contains ORDINEVENDITA.
                    If objNota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then
                        'nel caso riportino nota da causale lo escludo perchè viene già aggiunta dalla causale
                    ElseIf (tiponota = FunzioniCommenti.TipoNota.Commerciale AndAlso GestioneOrdiniVendita.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(GestioneOrdiniVendita.Item("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(GestioneOrdiniVendita.Item("RIPORTONOTECOMMERCIALI")) = True) OrElse ((objNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso objNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf(nomeArgomentoNotaTestata) <> -1) Then

                        ' Here the flags come from the note's own TIPIDOCUMENTO rather than from
                        ' the reason, and each is again found by substring match, and a blank
                        ' field leaves all five False.
                        Dim ConfAlle As Boolean = False
                        If (objNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso objNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ALLESTIMENTOVENDITA") <> -1 Then ConfAlle = True
                        Dim ConfBoll As Boolean = False
                        If (objNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso objNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") <> -1 Then ConfBoll = True
                        Dim ConfPack As Boolean = False
                        If (objNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso objNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("PACKINGLIST") <> -1 Then ConfPack = True
                        Dim ConfFatt As Boolean = False

                        If (objNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso objNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") <> -1 Then ConfFatt = True
                        Dim ConfDoct As Boolean = False

                        If (objNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso objNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DOCTRASPORTATORE") <> -1 Then ConfDoct = True
                        ' The copy keeps the note's topic and expiry date, and it passes the
                        ' note's key, which ties the order note to its source. A failure on any
                        ' single note aborts the whole header.
                        If InserisciNotaTestataOrdineVendita(DBdata, DBdataTran, kTestata, objNota.Testo, "FONDO", True, objNota.CampiCodice("ARGOMENTONOTA"), objNota.CampiCodice("DATASCADENZA"), tiponota, objNota.Chiave, ConfAlle, ConfBoll, ConfPack, ConfFatt, ConfDoct, False) = False Then Throw New Exception("er_InserisciNotaTestataOrdineVendita")
                    End If
                Next

            End If
            'inserimento degli stati Approvato, Inventario
            If InserisciStatiApprovazioneOrdine(DBdata, DBdataTran, kTestata) <= 0 Then Throw New Exception("er_InserisciStatiApprovazioneOrdine")


            ' The key is returned only once the header, its notes and its approval states have all
            ' been written through the caller's transaction.
            Return kTestata

        Catch ex As Exception
            ' The error is logged under the current user, and -1 is returned as the single failure
            ' value, whatever the cause.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the counter code of the default numbering configuration for a sales reason, or an
    ''' empty string when any step fails. The lookups run on the writing connection and transaction
    ''' rather than on a read connection.
    ''' </summary>
    Private Function recuperaCodiceContatore(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Causale As String) As String
        Try
            Dim pWC As New FunzioniPegasoWeb(Me.Login)
            Dim FunzAnag As New FunzioniAnagrafiche(Me.Login)
            'recupero il codice contatore associato al causale di vendita
            Dim CodiceContatore As String = ""
            ' A reason with a blank code throws, and the catch turns that into an empty string.
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = FunzAnag.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
            If If(objCausale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperacausaleVen_" & Causale)
            Dim conferNumDoc As ArrayList = Nothing
            ' The numbering setup comes back as a Hashtable whose values are lists of confCodici.
            ' An empty table counts as missing configuration.
            Dim hashConfNumDoc As Hashtable = pWC.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, objCausale.TipoCausale, objCausale.Codice)
            If hashConfNumDoc.Count <= 0 Then Throw New Exception("er_hashConfNumDoc_vuoto_ORDVEN")
            ' Entries with a blank key are skipped, and the first list under a non-blank key in
            ' the Hashtable's enumeration order is used. If every key is blank, conferNumDoc stays
            ' Nothing, the Count check below throws, and the catch returns an empty string.
            For Each de As DictionaryEntry In hashConfNumDoc
                If (de.Key & "").Trim = "" Then
                    Continue For
                End If
                conferNumDoc = CType(de.Value, ArrayList)
                Exit For
            Next
            If conferNumDoc.Count <= 0 Then
                Throw New Exception("er_listConfNumDoc_ORDVEN")
            End If

            'estraggo il config_codici del default
            For Each objConfigCodici As FunzioniPegasoWeb.confCodici In conferNumDoc
                CodiceContatore = objConfigCodici.codice
                Exit For
            Next

            Return CodiceContatore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT into dt_ordven_head, then reads the new key back. It returns that key, 0
    ''' if the read-back finds nothing, or -1 on failure.
    ''' </summary>
    Private Function InserisciTestataOrdineVendita_Dati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String, ByVal Valuta As String, ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal Pagato As Boolean, ByVal Origine As Origine, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal IDTransazionePayPal As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal DettagliRitiro As String, ByVal DataOraSpedizione As DateTime, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal OrdineApprovato As Approvazione, ByVal ChiaveListino As Integer, ByVal BlkOrdInDDT As TipoBloccoMov, ByVal BlkDDTInFat As TipoBloccoMov, Optional ByVal IDEsterno As String = "") As Integer
        Try
            ' The counter code is resolved before any SQL is built, so an unconfigured reason
            ' stops here without writing a row.
            Dim ContatoreDoc As String = recuperaCodiceContatore(DBdata, DBdataTran, CausaleVendita)
            If ContatoreDoc = "" Then Throw New Exception("er_recuperaCodiceContatore")
            Dim TestoSQL As String = "INSERT INTO dt_ordven_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,INTESTATARIO,NUMEROORDINE,"
            TestoSQL &= "DATAORDINE,CLIENTEFATTURAZIONE,STAMPATO,INVIATO,ORIGINE,APPROVATO,CAUSALE,VALUTA,TOTALEORDINE,TOTALEORDINEVA,DESCRIZIONE,INDIRIZZOALTERNATIVO,MODALITAPAGAMENTO,MAGAZZINO,PAGATO,"
            TestoSQL &= "AVANZAMENTOALLESTIMENTO,VALOREALLESTIMENTO,DATAALLESTIMENTO,AVANZAMENTOBOLLETTAZIONE,VALOREBOLLETTAZIONE,DATABOLLETTAZIONE,AVANZAMENTOFATTURAZIONE,VALOREFATTURAZIONE,DATAFATTURAZIONE,"
            TestoSQL &= "MODALITACONSEGNA,MODALITASPEDIZIONE,IDTRANSAZIONEPAYPAL,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,VETTORE,VETTORE2,DATAAPPROVIGIONAMENTO,AVANZAMENTOAPPROVIGIONAMENTO,"
            TestoSQL &= "TOTALEORDINEFORZATO,CONTATTORIFFATTURAZIONE,CONTATTORIFSPEDIZIONE,BANCAAPPOGGIO,ORIGINEMERCE,REVISIONE,SCONTOPAGAMENTO,PREPARATOUSER,PREPARATODATA,BANCACLIENTE,BLKCONSEGNE,NOTABLK,"
            TestoSQL &= "DETTAGLIRITIRO,DATAORASPEDIZIONE,ASPETTOESTERIOREDEIBENI1,ASPETTOESTERIOREDEIBENI2,USERCREAZIONE,DATACREAZIONE,INVIATOFLUSSO,VARIAZIONI,ANNO,CODCONTATORE,IDESTERNO,CHIAVELISTINO,BLKORDINDDT,BLKDDTINFAT)"
            Dim ParametriSQL As New List(Of String)
            ' Values bound with question marks are matched by position under ODBC, so the order of
            ' ParametriSQL.Add calls must follow the order of the question marks in the text. That
            ' order is session, application, user, application, preparer, and creator.
            TestoSQL &= " VALUES(0,?,?,"
            ' The session id written to USERINUSE is the marker that the key read-back below
            ' filters on.
            ParametriSQL.Add(Login.SessionID & "")
            ParametriSQL.Add(Login.ApplicazioneDelTab & "")
            TestoSQL &= "CURRENT_TIMESTAMP,?,?,"
            ParametriSQL.Add(Login.Utente & "")
            ParametriSQL.Add(Login.ApplicazioneDelTab & "")
            TestoSQL &= "'" & Utility.ValidateString(Login.Azienda) & "','',"
            ' The key is computed inside the INSERT. With an empty table, MAX is NULL and COALESCE
            ' yields 1, and with a highest key of 41 the new row gets 42.
            TestoSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_head AS NEWK),"
            TestoSQL &= "'" & Utility.ValidateString(Intestatario) & "',"
            TestoSQL &= "'" & Utility.ValidateString(NumeroOrdine) & "',"
            TestoSQL &= DataOrdine & ","
            TestoSQL &= "'" & Utility.ValidateString(ClienteFatturazione) & "',"
            ' STAMPATO starts at 'false' and INVIATO at 'N', and the order's origin enum is
            ' written through Origine_EnumToString.
            TestoSQL &= "'false',"
            TestoSQL &= "'N',"
            TestoSQL &= "'" & Me.Origine_EnumToString(Origine) & "',"
            TestoSQL &= CInt(OrdineApprovato) & ","
            TestoSQL &= "'" & Utility.ValidateString(CausaleVendita) & "',"
            TestoSQL &= "'" & Utility.ValidateString(Valuta) & "',"
            ' TOTALEORDINE and TOTALEORDINEVA both start at 0, and a Nothing alternative address
            ' or payment method becomes an empty string through the & "" concatenation.
            TestoSQL &= "0,0,'" & Utility.ValidateString(Descrizione) & "','" & Utility.ValidateString(IndirizzoAlternativo & "") & "','" & Utility.ValidateString(ModalitaPagamento & "") & "',"
            TestoSQL &= "'" & Utility.ValidateString(Magazzino) & "',"
            TestoSQL &= "'" & Pagato.ToString.ToLower & "',"
            ' These three triples set progress, value and date to 'N', 0 and 0 for picking, for
            ' delivery-note issue and for invoicing, in that order.
            TestoSQL &= "'N',0,0,"
            TestoSQL &= "'N',0,0,"
            TestoSQL &= "'N',0,0,"
            TestoSQL &= "'" & Utility.ValidateString(ModalitaConsegna) & "',"
            TestoSQL &= "'" & Utility.ValidateString(ModalitaSpedizione) & "',"
            TestoSQL &= "'" & Utility.ValidateString(IDTransazionePayPal) & "',"
            TestoSQL &= DataConsegnaRichiesta & ","
            TestoSQL &= DataConsegnaConfermata & ","
            TestoSQL &= "'" & Utility.ValidateString(Vettore) & "',"
            TestoSQL &= "'" & Utility.ValidateString(Vettore2) & "',"
            ' The supply date starts at 0, supply progress at 'N', and the forced-total flag at
            ' 'false'.
            TestoSQL &= "0,'N','false',"
            TestoSQL &= ContattoRifFatturazione & ","
            TestoSQL &= ContattoRifSpedizione & ","
            TestoSQL &= "'" & Utility.ValidateString(BancaAppoggio & "") & "',"
            TestoSQL &= "'" & Utility.ValidateString(OrigineMerce & "") & "',"
            TestoSQL &= "0,"
            ' The discount is rounded to six decimals and any comma is swapped for a dot, so 2.5
            ' printed as 2,5 under a comma-decimal culture goes into the SQL as 2.5.
            TestoSQL &= Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","
            TestoSQL &= "?,"
            ParametriSQL.Add(Login.Utente & "")
            ' PREPARATODATA is stored as today's date in eight-digit yyyyMMdd form, unquoted, as a
            ' number.
            TestoSQL &= System.DateTime.Now.ToString("yyyyMMdd") & ","
            TestoSQL &= "'" & Utility.ValidateString(BancaCliente & "") & "',"
            TestoSQL &= 0 & ",'',"
            TestoSQL &= "'" & Utility.ValidateString(DettagliRitiro) & "',"
            ' A default DateTime counts as Nothing here and is stored as SQL NULL. Any other value
            ' is written in invariant culture as yyyy-MM-dd HH:mm:ss.
            If DataOraSpedizione = Nothing Then
                TestoSQL &= "NULL,"
            Else
                TestoSQL &= "'" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            TestoSQL &= "'" & Utility.ValidateString(AspettoBeni1) & "',"
            TestoSQL &= "'" & Utility.ValidateString(AspettoBeni2) & "',"
            TestoSQL &= "?,"
            ParametriSQL.Add(Login.Utente & "")
            ' DATACREAZIONE uses the database clock, while INVIATOFLUSSO and VARIAZIONI both start
            ' at 0.
            TestoSQL &= "CURRENT_TIMESTAMP,0," & 0 & ","
            ' ANNO is the first four characters of DataOrdine, which is the year when the date is
            ' an eight-digit yyyyMMdd number. A value under four digits makes Substring throw, and
            ' the method then returns -1.
            TestoSQL &= DataOrdine.ToString.Substring(0, 4) & ","
            TestoSQL &= "'" & Utility.ValidateString(ContatoreDoc) & "',"
            TestoSQL &= "'" & Utility.ValidateString(IDEsterno) & "',"
            TestoSQL &= ChiaveListino & ","
            TestoSQL &= CInt(BlkOrdInDDT) & ","
            TestoSQL &= CInt(BlkDDTInFat)
            TestoSQL &= ")"

            Dim DBCommand As OdbcCommand = New OdbcCommand(TestoSQL, DBdata, DBdataTran)
            For Each ValoreParametro As String In ParametriSQL
                DBCommand.Parameters.AddWithValue("?", ValoreParametro)
            Next
            ' Affecting no rows counts as a failure, just as an exception from the driver does.
            If DBCommand.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_InserisciTestataOrdineVendita")
            End If
            'se è andata bene seleziono il massimo valore della chiave appena inserito
            Dim kTestata As Integer = 0
            ' The new key is found as the highest CHIAVE whose USERINUSE equals this session id,
            ' and this query runs inside the same transaction as the insert.
            TestoSQL = "SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE USERINUSE=?"
            DBCommand = New OdbcCommand(TestoSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("?", Login.SessionID & "")
            ' A NULL result concatenates to an empty string, which leaves kTestata at 0.
            Dim RiCodiceTestata As String = DBCommand.ExecuteScalar & ""
            If RiCodiceTestata <> "" Then
                kTestata = Integer.Parse(RiCodiceTestata)
            End If
            Return kTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds a confirmation text from the document number and its date. It returns True, or False
    ''' when dataDoc is not a valid yyyyMMdd string, because ParseExact then throws.
    ''' </summary>
    Private Function CreaTestataOrdineVendita_ArchiviaDoc(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal kTestata As Integer, ByVal tipoDoc As String, ByVal numeroDoc As String, ByVal dataDoc As String, ByVal tipoRiferimento As String, ByVal codeRiferimento As String, ByVal EleIntestatario As String) As Boolean
        Try
            Dim Commento As String = ""
            ' A login language of IT, or a blank one, selects the Italian text, and any other
            ' language gets the English one.
            If (Login.Lingua & "").ToUpper.Equals("IT") = True OrElse (Login.Lingua & "").Trim = "" Then
                ' The date is read as yyyyMMdd and shown as dd/MM/yyyy, so a value whose digits
                ' are year, month and day comes out as day/month/year.
                Commento &= "Conferma Ordine Vendita " & numeroDoc & " del " & DateTime.ParseExact(dataDoc, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Else
                Commento &= "Sales order confirmation " & numeroDoc & " date " & DateTime.ParseExact(dataDoc, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A standalone entry point that opens a connection from Login.DBAziendaString, starts a
    ''' transaction, and delegates to the overload that takes them. The work is committed only if
    ''' that overload returns True.
    ''' </summary>
    Public Function AggiornaTestataOrdineVendita(ByVal ChiaveOrdine As Integer, ByVal aggFlagStampato As Boolean) As Boolean
        Dim ObjDB As System.Data.Odbc.OdbcConnection = New OdbcConnection
        Dim Transaction As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            ObjDB.ConnectionString = Login.DBAziendaString
            ObjDB.Open()

            ' The transaction is started before the delegated call, so all of its writes commit or
            ' roll back together.
            Transaction = ObjDB.BeginTransaction

            ' A False result is turned into an exception, so that it goes through the same logging
            ' and rollback path as a thrown error.
            If AggiornaTestataOrdineVendita(ObjDB, Transaction, ChiaveOrdine, aggFlagStampato) = False Then Throw New Exception("er_AggiornaTestataOrdineVendita")

            Transaction.Commit()
            ObjDB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only if the transaction was actually started. A failure while opening
            ' leaves Transaction as Nothing.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Return False
        Finally
            ' DB chiuso correttamente?
            If Not ObjDB.State = ConnectionState.Closed Then ObjDB.Close()
        End Try
    End Function
#End Region

End Class
