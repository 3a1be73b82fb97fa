' Copies a sales allestimento into a new one and reads or flags existing allestimento records, all
' over ODBC against the company database. CopiaAllestimento runs inside the caller's connection
' and transaction. It loads the original header, the customer and the causale, creates the new
' header, copies the pickup data and sets the number counter. It then copies each row with its
' notes, copies the header's user notes and recalculates the header. Public wrappers open their
' own connection and delegate to overloads that take a connection and an optional transaction.
' Each method logs its exception and returns a sentinel (-1, False or Nothing) instead of
' rethrowing, so callers must check the returned value.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

    Public Function CopiaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroAllestimento As String, ByVal KAllestimentoOri As Integer, ByVal Intestatario As String, ByVal Valuta As String,
                                          ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String,
                                          ByVal ModalitaSpedizione As String, ByVal DataConsegna As Integer, ByVal Vettore As String,
                                          ByVal TipoSped As String, ByVal ScontoPagamento As Decimal, ByVal DataOraSpedizione As Date,
                                          ByVal DettagliRitiro As String, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal ColliSfusi As Decimal,
                                          ByVal Pallet As Decimal, ByVal TotaleColli As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal VolumeEffettivo As Decimal,
                                          ByVal PalletTeorici As Integer, ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        ' Every failure below is raised as an exception with an "er_" code and ends in the Catch,
        ' which returns -1. Nothing here commits or rolls back, so the transaction passed in stays
        ' with the caller, who must roll back on -1.
        Try


            Dim FunzElementi As New FunzioniElementi(Login)
            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniWEB As New FunzioniPegasoWeb(Login)

            'Recupero testata allestimento da copiare
            Dim TestataAllestimentoOri As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, KAllestimentoOri)
            ' A header key of zero or less means the original allestimento could not be read, so
            ' the copy stops before anything is written.
            If TestataAllestimentoOri.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & KAllestimentoOri)
            End If

            ' The new allestimento belongs to Intestatario, not to the owner of the original. An
            ' element whose code comes back blank is treated as not found.
            Dim DatiElemento As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
            If (DatiElemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Intestatario)

            ' The new allestimento is dated from the current clock in yyyyMMdd form, not from the
            ' original's date. The same string is later cut to its first four characters to get
            ' the year for the counter.
            Dim DataAllestimento As String = Now.ToString("yyyyMMdd")

            'Recuperio causale vendita
            Dim Causale As FunzioniAnagrafiche.CausaleVendita = Anagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            ' The causale record is needed later to look up the numbering configuration, so an
            ' unknown causale code fails here before the header is created.
            If (Causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)

            ' The billing customer comes from the element's ClienteFatturazione. When that is
            ' empty, the element's own code is used instead.
            Dim Cliente As String = DatiElemento.ClienteFatturazione
            If Cliente = "" Then Cliente = DatiElemento.Codice

            ' If the alternative address equals the element's first address after trimming, it is
            ' cleared. For example, " A01 " against "A01" becomes "", so the new header gets no
            ' alternative address.
            If Not DatiElemento.Indirizzi Is Nothing AndAlso Not DatiElemento.Indirizzi Is DBNull.Value AndAlso DatiElemento.Indirizzi.Count > 0 Then
                If (IndirizzoAlternativo & "").Trim = (DatiElemento.Indirizzi(0).Codice & "").trim Then
                    IndirizzoAlternativo = ""
                End If
            End If

            'Gestisco il vettore 
            Dim FlagVettore As VettoreCalcolato = VettoreCalcolato.NESSUNO
            ' The carrier flag is taken from the original header's Vettore. The Vettore value
            ' written to the new header is still the parameter passed in.
            If (TestataAllestimentoOri.Vettore & "").Trim <> "" Then
                FlagVettore = VettoreCalcolato.ELEMENTODIVERSODAZERO
            End If

            'Creo testata allestimento
            Dim NewChiaveAllestimento As Integer = CreaTestataAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimento, DataAllestimento, DatiElemento.Codice, Cliente, IndirizzoAlternativo,
                                                                                      CausaleVendita, ModalitaPagamento, DataConsegna, Valuta, Magazzino, ModalitaConsegna, ModalitaSpedizione, Vettore, TipoSped, ScontoPagamento, DataOraSpedizione, DettagliRitiro, AspettoBeni1, AspettoBeni2, FlagVettore,
                                                                                      ColliSfusi, Pallet, TotaleColli, PesoNetto, PesoLordo, PesoPallet, VolumeEffettivo, PalletTeorici, CalcolaDefaultBlocchi, BlkDDTInFat)

            ' Before the header-creation error is raised, SbloccaContatore is called. If that call
            ' itself fails, its error code replaces the header error.
            If NewChiaveAllestimento <= 0 Then
                If Not SbloccaContatore(DBdata, DBdataTran, True, "SessionID") Then
                    Throw New Exception("er_SbloccaContatore")
                End If

                Throw New Exception("er_CreaTestataAllestimentoVendita_" & NumeroAllestimento)
            End If

            'Aggiungio le fasciature di ritiro dalla vecchia allestimento
            If Not AggiungiFasciRitiroAAllestimento(DBdata, DBdataTran, NewChiaveAllestimento, KAllestimentoOri, 0) Then
                Throw New Exception("er_AggiungiFasciRitiroAAllestimento_" & NewChiaveAllestimento)
            End If

            ' The first value of the numbering configuration for document type "ALLVEN" and this
            ' causale is taken as the counter codes. An empty list stops the copy.
            Dim arrCodiceContatore As ArrayList = CType(FunzioniWEB.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, Causale.TipoCausale, Causale.Codice).Values(0), ArrayList)

            If arrCodiceContatore.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_DDTVEN")
            End If

            ' The year passed to the counter is the first four characters of the eight-character
            ' DataAllestimento stamp.
            If Not SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimento, DataAllestimento.ToString().Substring(0, 4), arrCodiceContatore) Then
                Throw New Exception("er_SettaContatoreNumeroAllestimentoVendita")
            End If

            'Recupero righe allestimento originale
            Dim RigheAllestimentoOri As ArrayList = RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, KAllestimentoOri, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 0, "", False)
            If Not RigheAllestimentoOri Is Nothing AndAlso RigheAllestimentoOri.Count > 0 Then

                ' Each original row becomes a new row under the new header. Product, quantity,
                ' prices, discounts, VAT, references, kit and sales units are copied from the
                ' original. Element, customer, causale, warehouse and currency come from this
                ' call's parameters.
                For Each RigaAllOri As RigaAllestimento In RigheAllestimentoOri

                    'Gestione della data di consegna:
                    'Se sulla riga è presente senza errore una Data Consegna Richiesta la uso altrimenti la prendo dalla testata allestimento di origine
                    Dim Dataconsegnarichiesta As Integer = 0
                    ' A row with a positive requested date keeps it. A row with zero takes
                    ' DataConsegna when that is positive. A negative row value, or zero with
                    ' DataConsegna zero, leaves 0.
                    If (RigaAllOri.DataConsegnaRichiesta > 0) Then
                        Dataconsegnarichiesta = RigaAllOri.DataConsegnaRichiesta
                    ElseIf (RigaAllOri.DataConsegnaRichiesta = 0) AndAlso (DataConsegna > 0) Then
                        Dataconsegnarichiesta = DataConsegna
                    End If


                    Dim NewChiaveRigaAllestimento As Integer = InserisciRigaAllestimento(DBdata, DBdataTran, NewChiaveAllestimento, NumeroAllestimento, DataAllestimento, DatiElemento.Codice, Cliente,
                                                                                Dataconsegnarichiesta, CausaleVendita, Magazzino, Valuta,
                                                                                RigaAllOri.TipoProdotto, RigaAllOri.TipoRiga, RigaAllOri.Prodotto, RigaAllOri.UnitaMisura, RigaAllOri.Quantita, RigaAllOri.Prezzo, RigaAllOri.Sconto1, RigaAllOri.Sconto2, RigaAllOri.Sconto3, RigaAllOri.Sconto4, RigaAllOri.Sconto5, RigaAllOri.Sconto6,
                                                                                RigaAllOri.Sconto7, RigaAllOri.Sconto8, RigaAllOri.Sconto9, RigaAllOri.ScontoNC, RigaAllOri.Riferimenti, RigaAllOri.DataRiferimenti, RigaAllOri.ChiavePadre, RigaAllOri.CodiceIva, 0, 0, RigaAllOri.Promozione,
                                                                                RigaAllOri.DistintaBase, RigaAllOri.Coupon, RigaAllOri.Omaggio, False, False, RigaAllOri.DescrizioneProdotto, RigaAllOri.TipoConfezione, False, RigaAllOri.KKit, RigaAllOri.Commessa, RigaAllOri.UMVendita, RigaAllOri.QuantitaVendita, RigaAllOri.PrezzoVendita)

                    ' The rows are not inserted as a batch, so one failed insert aborts the whole
                    ' copy with earlier rows already written in the caller's transaction.
                    If NewChiaveRigaAllestimento <= 0 Then
                        Throw New Exception("er_InserisciRigaAllestimento")
                    End If


                    'gestisco le note
                    Dim NotaRiga As FunzioniCommenti.Nota
                    ' Row notes read in TextBox mode are re-inserted as user notes. Their three
                    ' carry-over flags (allestimento, DDT, invoice) are read from CampiCodice.
                    For Each NotaRiga In RigaAllOri.ListaNote
                        If Not InserisciNotaRigaAllestimento(DBdata, DBdataTran, NewChiaveRigaAllestimento, NewChiaveAllestimento, NotaRiga.pa,
                                                        FunzioniCommenti.TipoNota.Utente,
                                                        NotaRiga.CampiCodice.Item("RIPORTASUALLESTIMENTO"), NotaRiga.CampiCodice.Item("RIPORTASUDDT"), NotaRiga.CampiCodice.Item("RIPORTASUFATTURA")) Then
                            Throw New Exception("er_InserisciNotaRigaAllestimento")
                        End If
                    Next

                Next

            End If

            ' Header notes are read in Html mode and only the normal set is requested. Among them,
            ' only notes whose TIPONOTA is the user type are copied, keeping their position,
            ' topic, expiry and carry-over flags.
            Dim ListaNoteTestata As ArrayList = RecuperaNoteTestataAllestimentoVendita(DBdata, DBdataTran, KAllestimentoOri, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Normali)
            If ListaNoteTestata.Count > 0 Then
                For Each nota As FunzioniCommenti.Nota In ListaNoteTestata
                    If nota.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Utente Then
                        If Not InserisciNotaTestataAllestimentoVendita(DBdata, DBdataTran, NewChiaveAllestimento, nota.pa,
                                                          nota.CampiCodice.Item("POSIZIONE"), nota.CampiCodice.Item("ALLESTIMENTO"),
                                                          nota.CampiCodice.Item("ARGOMENTONOTA"), nota.CampiCodice.Item("DATASCADENZA"), nota.CampiCodice.Item("TIPONOTA"), 0,
                                                          nota.CampiCodice.Item("RIPORTADDTVEN"), nota.CampiCodice.Item("RIPORTAPKLIST"), nota.CampiCodice.Item("RIPORTAFATVEN"), nota.CampiCodice.Item("RIPORTADOCTRA")) Then
                            Throw New Exception("er_InserisciNotaCommercialeTestataallestimentovendita")
                        End If

                    End If

                Next

            End If


            'Aggiorna campi pesi, cpi, etc...
            If Not AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, NewChiaveAllestimento, False, True, False) Then
                Throw New Exception("er_AggiornaTestataAllestimentoVendita")
            End If

            Return NewChiaveAllestimento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Sets the INVIATO flag of one allestimento header in its own connection and transaction. It
    ''' commits only when the inner overload reports success and returns False otherwise.
    ''' </summary>
    Public Function SettaFlagInviato(ByVal ChiaveAllestimento As Integer, ByVal NewStato As Integer) As Boolean

        Dim DBTestata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBTestata.ConnectionString = Login.DBAziendaString
            DBTestata.Open()

            DBdataTran = DBTestata.BeginTransaction

            ' The inner overload catches its own errors and returns False, so that False is turned
            ' into an exception here to reach the rollback below.
            If Not SettaFlagInviato(DBTestata, DBdataTran, ChiaveAllestimento, NewStato) Then
                Throw New Exception("er_SettaFlagInviato_" & ChiaveAllestimento)
            End If

            DBdataTran.Commit()

            DBTestata.Close()

            Return True

        Catch ex As Exception
            ' The transaction exists only if the connection opened, so a failed Open skips the
            ' rollback.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex)
            Return False
        Finally
            ' The connection is closed on the failure path too. On success it is already closed
            ' and this check does nothing.
            If DBTestata.State <> ConnectionState.Closed Then DBTestata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes NewStato into the INVIATO column of dt_allven_head for the header whose CHIAVE
    ''' matches, using the caller's connection and transaction.
    ''' </summary>
    Public Function SettaFlagInviato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal NewStato As Integer) As Boolean

        Try

            Dim ListaChiave As New Specialized.StringCollection
            ListaChiave.Add("CHIAVE=" & ChiaveAllestimento)

            ' Exactly one row must be affected. An unknown key gives 0 and is reported as failure,
            ' as would a count above one.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_allven_head", NewStato, "INVIATO", ListaChiave) <> 1 Then
                Throw New Exception("er_SetFlag")
            End If


            Return True

        Catch ex As Exception

            Utility.LogRecord(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a RigaAllestimento from the row the enumerator currently points to, one field per
    ''' dt_allven_rows column. Notes passed in are attached as a shallow copy of the list.
    ''' </summary>
    Private Function RiempiStrutturaRigaAllestimento(ByVal RigheDati As IEnumerator(Of DataRow), ByVal ArrayNote As ArrayList) As RigaAllestimento

        Try
            Dim StrRiga As New RigaAllestimento
            StrRiga.Chiave = RigheDati.Current("CHIAVE")
            StrRiga.Ordinamento = RigheDati.Current("ORDINAMENTO")
            StrRiga.ChiavePadre = RigheDati.Current("CHIAVEPADRE")
            StrRiga.ChiaveAllestimento = RigheDati.Current("CHIAVEALLESTIMENTO")
            StrRiga.NumeroAllestimento = RigheDati.Current("NUMEROALLESTIMENTO")
            StrRiga.DataAllestimento = RigheDati.Current("DATAALLESTIMENTO")
            StrRiga.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            StrRiga.ChiavePadre = RigheDati.Current("CHIAVEPADRE")
            StrRiga.CodiceElemento = RigheDati.Current("ELEMENTO")
            StrRiga.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            StrRiga.Valuta = RigheDati.Current("VALUTA")
            StrRiga.CausaleVendita = RigheDati.Current("CAUSALE")
            ' TIPORIGA codes "1" to "5" map to the five row types. Any other value leaves TipoRiga
            ' at its default.
            Select Case RigheDati.Current("TIPORIGA")
                Case "1" : StrRiga.TipoRiga = TipoRigaCicloAttivo.ORDINE
                Case "2" : StrRiga.TipoRiga = TipoRigaCicloAttivo.BOLLABUONLAVCONTO
                Case "3" : StrRiga.TipoRiga = TipoRigaCicloAttivo.DDTVEN
                Case "4" : StrRiga.TipoRiga = TipoRigaCicloAttivo.BOLLABUONCARICO
                Case "5" : StrRiga.TipoRiga = TipoRigaCicloAttivo.DDTCOS
            End Select
            StrRiga.Magazzino = RigheDati.Current("MAGAZZINO")
            StrRiga.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            StrRiga.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            StrRiga.Prodotto = RigheDati.Current("CODICEARTICOLO")
            StrRiga.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")

            StrRiga.UnitaMisura = RigheDati.Current("UM")
            StrRiga.Quantita = RigheDati.Current("QUANTITA")
            StrRiga.Prezzo = RigheDati.Current("PREZZO")
            StrRiga.Sconto1 = RigheDati.Current("SCONTO1")
            StrRiga.Sconto2 = RigheDati.Current("SCONTO2")
            StrRiga.Sconto3 = RigheDati.Current("SCONTO3")
            StrRiga.Sconto4 = RigheDati.Current("SCONTO4")
            StrRiga.Sconto5 = RigheDati.Current("SCONTO5")
            StrRiga.Sconto6 = RigheDati.Current("SCONTO6")
            StrRiga.Sconto7 = RigheDati.Current("SCONTO7")
            StrRiga.Sconto8 = RigheDati.Current("SCONTO8")
            StrRiga.Sconto9 = RigheDati.Current("SCONTO9")
            StrRiga.ScontoNC = RigheDati.Current("SCONTONC")
            StrRiga.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            StrRiga.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")

            StrRiga.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            StrRiga.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            StrRiga.CodiceIva = RigheDati.Current("CODICEIVA")
            ' PESO is converted to text and parsed as a Decimal, so its format depends on the
            ' current culture. The other columns rely on implicit conversion.
            StrRiga.Peso = Decimal.Parse(RigheDati.Current("PESO"))
            StrRiga.Colli = RigheDati.Current("COLLI")

            StrRiga.Capozona = RigheDati.Current("CAPOZONA")
            StrRiga.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            StrRiga.Agente = RigheDati.Current("AGENTE")
            StrRiga.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            StrRiga.Negozio = RigheDati.Current("NEGOZIO")
            StrRiga.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")

            StrRiga.Promozione = RigheDati.Current("PROMOZIONE")
            StrRiga.DistintaBase = RigheDati.Current("DISTINTABASE")
            StrRiga.Coupon = RigheDati.Current("COUPON")
            StrRiga.Omaggio = RigheDati.Current("OMAGGIO")
            StrRiga.TipoConfezione = RigheDati.Current("TIPOCONFEZIONE")
            StrRiga.KKit = RigheDati.Current("KKIT")
            StrRiga.Commessa = RigheDati.Current("COMMESSA")

            StrRiga.UMVendita = RigheDati.Current("UMVEN")
            StrRiga.QuantitaVendita = RigheDati.Current("QTAVEN")
            StrRiga.PrezzoVendita = RigheDati.Current("PRZVEN")

            StrRiga.VaTot = RigheDati.Current("VATOT")
            StrRiga.VaTotVa = RigheDati.Current("VATOTVA")

            ' Cloning the ArrayList gives the row its own list, so later changes to the caller's
            ' list do not show up in the row. The note objects themselves are shared.
            If ArrayNote IsNot Nothing Then StrRiga.ListaNote = ArrayNote.Clone

            Return StrRiga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection on the company database and delegates with no transaction. The connection
    ''' is closed on both success and failure.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoVendita(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaAllestimento

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ret As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

            DBdata.Close()

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for callers without a transaction. It passes Nothing, so the query runs outside any
    ''' transaction on the given connection.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoVendita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaAllestimento

        Try

            Return RecuperaRigaAllestimentoVendita(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reads one row of dt_allven_rows by key for the current company, optionally with its notes.
    ''' It returns Nothing when no row matches or on error.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaAllestimento

        Try
            Dim StrRiga As RigaAllestimento = Nothing
            Dim Righe As DataTable
            Dim SelectRighe As OdbcDataAdapter

            ' The company code is bound to the single ? placeholder through the parameter added
            ' below, while the row key is written straight into the SQL text.
            Dim Sql As String = "SELECT * FROM dt_allven_rows WHERE DITTA=? AND CHIAVE=" & Chiave

            Dim Command As OdbcCommand = Nothing

            ' The command is enlisted in the transaction only when one is supplied.
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Sql, DBdata)
            Else
                Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda)

            SelectRighe = New OdbcDataAdapter(Command)
            Righe = New DataTable
            SelectRighe.Fill(Righe)

            Dim RigheDati As IEnumerator = Righe.Rows.GetEnumerator
            ' Each matching row overwrites StrRiga, so with several matches the last one is
            ' returned and with none the result stays Nothing.
            While RigheDati.MoveNext = True
                Dim ArrNote As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes are fetched with the row's own CHIAVE before mapping, in the format
                    ' requested by ModalitaRecuperaNote.
                    ArrNote = PrelevaNoteRigaAllestimento(DBdata, DBdataTran, RigheDati.Current("CHIAVE"), ModalitaRecuperaNote)
                End If

                StrRiga = RiempiStrutturaRigaAllestimento(RigheDati, ArrNote)
            End While

            Return StrRiga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection on the company database and delegates, with no transaction, to the
    ''' overload that finds a row from its order row key and allestimento key. The connection is
    ''' closed in every case.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoVenditaDaChiaveRigaOrdine(ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveAllestimento As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaAllestimento

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ret As RigaAllestimento = RecuperaRigaAllestimentoVenditaDaChiaveRigaOrdine(DBdata, Nothing, ChiaveRigaOrdine, ChiaveAllestimento, RecuperaNote, ModalitaRecuperaNote)

            DBdata.Close()

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

End Class
