' Finds or creates the customer record behind an e-commerce order and returns its code, working
' entirely inside the caller's ODBC transaction, which it never commits or rolls back. First the
' code is chosen: guests and customers with Invoicing 0 get the hashClieDef value for the order
' type, while the other order paths build one from fixed rules or from pw_confcodici segments.
' Both nations are then resolved, and the element is looked up. A missing element is inserted with
' financial parameters and addresses; an existing one has its registry data, default-address flag
' and addresses brought in line. Any failure is caught, logged and turned into an empty return.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniContabilita
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniModalitaPagamento

Partial Public Class eCommerce

#Region "Metodi Privati"

  ''' <summary>
  ''' Writes go through DBData and DBDataTran; DBDataRead is used only for the nation list and the
  ''' default standard account. KAddInv and KAddShip receive address codes only when a positive code
  ''' was obtained, otherwise they keep whatever the caller passed. ErrorString is filled with a
  ''' specific message on some failures and with a generic one otherwise. The return value is the
  ''' customer code, or an empty string on any failure.
  ''' </summary>
  Private Function CheckClient(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByVal TipoOrdine As TelnoVanWS.eCommerce.OrderType, ByVal Cliente As TelnoVanWS.eCommerce.Nominee, ByRef KAddInv As String, ByRef KAddShip As String, ByRef ErrorString As String) As String
    Try
      ' One FunzioniElementi instance, built from Login, serves every registry read and write
      ' below.
      Dim ElementsGroup As New PWKernel.FunzioniElementi(Login)

      Dim Codice As String = ""
      Dim CodiceAddInvoice As String = ""
      Dim CodiceAddShip As String = ""
      ' These stay 0 unless an address is inserted or matched. A 0 left here means the matching
      ' ByRef output is not touched at the end.
      Dim AddInvCode As Integer = 0
      Dim AddShipCode As Integer = 0

      Dim RagSoc As String = ""

      ' Any code of zero or below, not just 0, is treated as a customer who ordered without a
      ' profile.
      If Cliente.Code <= 0 Then
        'Cliente che effettua l'ordine senza profilarsi, assegno il codice del cliente occasionale
        Codice = hashClieDef(TipoOrdine)
      Else
        ' Only customers with Invoicing other than 0 get a generated code. With 0 they fall
        ' through to the same hashClieDef value as a guest.
        If Cliente.Invoicing <> 0 Then
          'Cliente attivo, il codice va gestito secondo la nuova struttura dei codici. Vado in pw_confcodici

          Select Case TipoOrdine
            ' PadLeft never shortens a string, so Substring keeps the last nine digits. For
            ' example, 123 becomes "000000123" and then "E000000123", while 1234567890 keeps
            ' "234567890" and becomes "E234567890". Order types other than the two handled here
            ' have no Case, so Codice stays empty for them.
            Case TelnoVanWS.eCommerce.OrderType.AddClientDisabil
              Dim CodicePadded As String = Cliente.Code.ToString.PadLeft(9, "0"c)
              Codice = "E" & CodicePadded.Substring(CodicePadded.Length - 9, 9)

            Case TelnoVanWS.eCommerce.OrderType.AddClient
              ' The code starts with the letter C, and each configured segment below is appended
              ' to it in ORDINE order.
              Codice = "C"
              'Recupero dalla configurazione la struttura del codice
              Dim Campi As String = "CLIENTE"
              Dim TableElements As String = ""
              Dim DtStruttureCodice As New DataTable

              ' The counter table name follows the configuration found. It stays ELEMENTO_CLIENTE
              ' when customer-specific rows exist and becomes ELEMENTO when only the generic rows
              ' (CODICE blank) are available.
              TableElements = "ELEMENTO_" & Campi

              ' Rows for the logged company and rows with a blank company are both accepted, and
              ' ORDER BY ORDINE fixes the order in which segments are appended. Appending "" to
              ' Login.Azienda turns Nothing into an empty string.
              Dim StringaSql As String = "SELECT * FROM pw_confcodici WHERE (DITTA=? OR DITTA='') AND GRUPPO='ELEMENTO' AND CODICE=? ORDER BY ORDINE"
              Dim CmdConfCodici As New Odbc.OdbcCommand(StringaSql, DBData, DBDataTran)
              CmdConfCodici.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
              CmdConfCodici.Parameters.AddWithValue("@CODICE", Campi)
              Dim DaConfCodici As New Odbc.OdbcDataAdapter(CmdConfCodici)
              DaConfCodici.Fill(DtStruttureCodice)
              ' With no customer-specific structure, the query is repeated for the generic
              ' structure with a blank CODICE.
              If DtStruttureCodice.Rows.Count <= 0 Then
                StringaSql = "SELECT * FROM pw_confcodici WHERE (DITTA=? OR DITTA='') AND GRUPPO='ELEMENTO' AND CODICE='' ORDER BY ORDINE"
                CmdConfCodici = New Odbc.OdbcCommand(StringaSql, DBData, DBDataTran)
                CmdConfCodici.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

                DaConfCodici = New Odbc.OdbcDataAdapter(CmdConfCodici)

                DaConfCodici.Fill(DtStruttureCodice)

                ' With no structure at all, generation cannot continue. The exception ends in the
                ' catch block, and the method returns an empty code.
                If DtStruttureCodice.Rows.Count <= 0 Then
                  'Non voglio un messaggio di errore articolato, quindi
                  Throw New Exception("er_DBTableStrutturaCodici")
                Else
                  TableElements = "ELEMENTO"
                End If
              End If
              ' Rows with ORDINE 0 are skipped. A non-numeric or empty ORDINE makes Integer.Parse
              ' throw, which also ends in the catch. Types N and SN append a counter and NM
              ' appends the highest existing number plus one. Other types append nothing here; V
              ' rows are read only by the NM filter.
              For Each Codici As DataRow In DtStruttureCodice.Rows
                If Integer.Parse(Codici("ORDINE") & "") <> 0 Then
                  Select Case Codici("TIPO").ToString.ToUpper
                    Case "N", "SN"
                      'Numero
                      'Presente in tabella contatori ?
                      Dim Anno As Integer = 0

                      ' A non-blank ELEMENTI value is passed through to the counter; a blank one
                      ' is passed as "". An ANNO of 0 is sent as -1, and any other value is sent
                      ' as parsed.
                      If (Codici("ELEMENTI") & "").trim <> "" Then
                        'In base all'anno
                        If Integer.Parse(Codici("ANNO")) = 0 Then
                          'Non associato a nessun anno
                          Anno = Utility.GetNextNumber(DBData, DBDataTran, TableElements, Login.Azienda, True, True, -1, Codici("ELEMENTI"), Codici("DESCRIZIONE"))
                        Else
                          Anno = Utility.GetNextNumber(DBData, DBDataTran, TableElements, Login.Azienda, True, True, Integer.Parse(Codici("ANNO")), Codici("ELEMENTI"), Codici("DESCRIZIONE"))
                        End If
                      Else
                        If Integer.Parse(Codici("ANNO")) = 0 Then
                          'Non associato a nessun anno
                          Anno = Utility.GetNextNumber(DBData, DBDataTran, TableElements, Login.Azienda, True, True, -1, "", Codici("DESCRIZIONE"))
                        Else
                          Anno = Utility.GetNextNumber(DBData, DBDataTran, TableElements, Login.Azienda, True, True, Integer.Parse(Codici("ANNO")), "", Codici("DESCRIZIONE"))
                        End If
                      End If

                      ' A counter of zero or below aborts the whole registration, so no code is
                      ' built from an invalid number.
                      If Anno <= 0 Then
                        Throw New Exception("er_RecuperaContatore")
                      End If

                      ' Only a literal True or False is accepted by Boolean.Parse; any other
                      ' non-blank value throws. With True the counter is zero-padded to LUNGHEZZA,
                      ' so 42 with LUNGHEZZA 6 gives "000042" and a code of "C000042". A blank
                      ' value or False appends the bare number.
                      If (Codici("LUNGHEZZAFISSA") & "").trim <> "" Then
                        If Boolean.Parse(Codici("LUNGHEZZAFISSA") & "") Then
                          Codice &= Anno.ToString.PadLeft(Codici("LUNGHEZZA"), "0"c)
                        Else
                          Codice &= Anno.ToString
                        End If
                      Else
                        Codice &= Anno.ToString
                      End If

                    ' Looks up the highest code in an_enti that starts with the prefix built so
                    ' far, has a blank or null STATO and belongs to the company or to none. Every
                    ' non-zero V row also adds a LIKE condition on its VALORI text.
                    Case "NM"
                      Dim Filtro As String = ""
                      Dim ValoriFiltro As New List(Of String)

                      For Each Lettere As DataRow In DtStruttureCodice.Rows
                        If Integer.Parse(Lettere("ORDINE") & "") <> 0 Then
                          If Lettere("TIPO").ToString.ToUpper = "V" Then
                            Filtro &= " AND CODICE LIKE ?"
                            ValoriFiltro.Add("%" & (Lettere("VALORI") & "").trim & "%")
                          End If
                        End If
                      Next

                      'Considero solo i codici non di fantasia
                      StringaSql = "SELECT MAX(CODICE) FROM an_enti WHERE CODICE LIKE ? AND (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?)" & Filtro
                      ' ODBC parameters are positional, so they are added in the same order as the
                      ' placeholders: the prefix, then the company, then one value per V row in
                      ' row order. Reordering these calls would shift every filter.
                      CmdConfCodici = New Odbc.OdbcCommand(StringaSql, DBData, DBDataTran)
                      CmdConfCodici.Parameters.AddWithValue("@CODICE", Codice & "%")
                      CmdConfCodici.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                      For Each ValoreFiltro As String In ValoriFiltro
                        CmdConfCodici.Parameters.AddWithValue("@VALORI", ValoreFiltro)
                      Next
                      Dim CodiceElemInseriti As String = ""
                      ' MAX over no matching rows returns DBNull, so CodiceElemInseriti stays
                      ' empty and numbering starts from 1.
                      Dim RisultatoLetto As Object = CmdConfCodici.ExecuteScalar
                      If RisultatoLetto IsNot DBNull.Value Then
                        If RisultatoLetto IsNot Nothing Then
                          CodiceElemInseriti = RisultatoLetto.ToString
                        End If
                      End If

                      Dim NumeroElementiInseriti As Integer = 0
                      ' LUNGHEZZA is held as text and converted implicitly wherever it is used as
                      ' a number. It gives both how many trailing characters are read and the
                      ' width of the padded result.
                      Dim LunghezzaTotaleCodice As String = Codici("LUNGHEZZA")

                      If CodiceElemInseriti.Length > 0 Then
                        ' Takes the trailing LUNGHEZZA characters of the highest code. With prefix
                        ' C, highest code "C00041" and LUNGHEZZA 5, it reads "00041" and gets 41,
                        ' so the next code is "C00042". A non-numeric tail leaves 0, giving 1. A
                        ' stored code shorter than LUNGHEZZA makes Substring throw, which ends in
                        ' the catch.
                        Integer.TryParse(CodiceElemInseriti.Substring(CodiceElemInseriti.Length - LunghezzaTotaleCodice, LunghezzaTotaleCodice), NumeroElementiInseriti)
                      End If

                      NumeroElementiInseriti += 1

                      Codice &= NumeroElementiInseriti.ToString.PadLeft(LunghezzaTotaleCodice, "0"c)
                  End Select
                End If
              Next

          End Select

        Else
          Codice = hashClieDef(TipoOrdine)
        End If
      End If

      ' Address keys are built as "customer code_address code", so customer 57 with address 3
      ' gives "57_3". They are stored as the address CodAS400 and later used to find the same
      ' address again.
      CodiceAddInvoice = Cliente.Code & "_" & Cliente.InvoiceAddress.Code
      CodiceAddShip = Cliente.Code & "_" & Cliente.ShippingAddress.Code

      RagSoc = ""
      ' The fixed business name applies only when the order produced exactly the default code for
      ' the disabled-client order type.
      If TipoOrdine = TelnoVanWS.eCommerce.OrderType.AddClientDisabil And Codice = hashClieDef(TelnoVanWS.eCommerce.OrderType.AddClientDisabil) Then
        RagSoc = "EVTEBEX STORE"
      End If

      ' For invoicing customers the business name is replaced by "Name Surname", overriding the
      ' fixed name above.
      If Cliente.Invoicing <> 0 Then
        Dim Cognome As String = Cliente.Name & " " & Cliente.Surname

        RagSoc = Cognome
      End If

      Dim CodiceNazioneFatt As Integer = -1
      Dim CodiceNazioneSped As Integer = -1

      ' Every nation is compared with both requested nation texts, matching either
      ' PrefissoNazione2 or the numeric Codice written as text. The -1 guards keep the first match
      ' for each address. A blank Nation never matches.
      Dim HashTableNazioni As SortedList
      HashTableNazioni = FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
      If HashTableNazioni IsNot Nothing Then
        If HashTableNazioni.Count > 0 Then
          For Each ValoriNazioni As Nazione In HashTableNazioni.Values
            If CodiceNazioneFatt = -1 Then
              'Prima cosa vediamo se il codice è quello che è stato passato
              If (Cliente.InvoiceAddress.Nation & "").Trim <> "" AndAlso ((ValoriNazioni.PrefissoNazione2 & "").Trim = (Cliente.InvoiceAddress.Nation & "").Trim OrElse ValoriNazioni.Codice.ToString = (Cliente.InvoiceAddress.Nation & "").Trim) Then
                CodiceNazioneFatt = ValoriNazioni.Codice
              End If
            End If

            If CodiceNazioneSped = -1 Then
              'Prima cosa vediamo se il codice è quello che è stato passato
              If (Cliente.ShippingAddress.Nation & "").Trim <> "" AndAlso ((ValoriNazioni.PrefissoNazione2 & "").Trim = (Cliente.ShippingAddress.Nation & "").Trim OrElse ValoriNazioni.Codice.ToString = (Cliente.ShippingAddress.Nation & "").Trim) Then
                CodiceNazioneSped = ValoriNazioni.Codice
              End If
            End If
          Next
        End If
      End If

      ' Both nations must resolve. ErrorString is set before throwing so the catch block keeps
      ' this message instead of the generic one.
      If CodiceNazioneFatt <= -1 Then
        ErrorString = "Invoicing Nation not set"
        Throw New Exception("er_NazioneFatt")
      End If

      If CodiceNazioneSped <= -1 Then
        ErrorString = "Shipping Nation not set"
        Throw New Exception("er_NazioneSped")
      End If

      ' An empty Codice on the returned record is how a customer not yet in the registry is
      ' recognized below.
      Dim AnaElem As PWKernel.FunzioniElementi.AnagraficaElementi = ElementsGroup.PrelevaAnagraficaElementi(DBData, DBDataTran, Codice, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunoSolo, False, False, False, False, False)

      ' New customer: the element is inserted first, because the financial parameters and
      ' addresses that follow are attached to its code.
      If (AnaElem.Codice & "").Trim = "" Then
        'Se è un nuovo cliente

        'Se è il cliente occasionale l'associazione è diversa
        If Not ElementsGroup.InserisciElemento(DBData, DBDataTran, Codice, "CLIENTE", "", Codice, RagSoc, Cliente.TAX_VATNumber, Cliente.TAX_VATNumber, "P", "", CodiceNazioneFatt, "", "", "", Codice, "AG0009", "",
          hashAssociazioni(TipoOrdine), "", "", "", "", "", "", "") Then
          ' The failing code is appended to the exception message, and that message is what the
          ' notification mail and the log carry.
          Throw New Exception("er_InserisciElemento_" & Codice)
        End If

        ' Only invoicing customers get financial parameters. The PEC address is validated only
        ' when one was supplied, so a blank PEC passes.
        If Cliente.Invoicing <> 0 Then
          'Controllo che l'indirizzo pec sia valido
          If (Cliente.PecEmail & "").Trim <> "" Then
            If Not Utility.IsEMail((Cliente.PecEmail & "").Trim) Then
              'email non valida
              ErrorString = "PEC Email Address not valid"
              Throw New Exception("er_PECDestinatario_" & Cliente.PecEmail)
            End If
          End If

          ' A parameter Codice of zero or below means this element has no financial parameters
          ' yet.
          Dim ParamFinElem As PWKernel.FunzioniElementi.ParametriFinanziari = ElementsGroup.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, Codice)
          Dim ContoRiepilogoA1 As String = ""
          Dim ContoRiepilogoA2 As String = ""
          Dim ContoRiepilogoA3 As String = ""
          Dim ContoRiepilogoA4 As String = ""
          Dim ContoStd As String = ""
          Dim NazioneElementoEx As Nazione = New Nazione
          If ParamFinElem.Codice <= 0 Then
            ''Se non esiste i parametri contabili

            'Inizializzazione riepilogo
            Dim BloccoMov As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(0, 0)

            ' Summary accounts are chosen by the invoicing nation. The standard account is the
            ' nation default with the customer code appended, or the bare customer code when no
            ' default exists.
            ElementsGroup.CalcolaContiRiepilogoElemento(DBData, DBDataTran, CodiceNazioneFatt, "CLIENTE", ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, ContoRiepilogoA4)
            ContoStd = ElementsGroup.RecuperaContoStandardDefault(DBDataRead, "CLIENTE", CodiceNazioneFatt)
            If ContoStd <> "" Then
              ContoStd = ContoStd & Codice
            Else
              ContoStd = Codice
            End If

            ' Not applies to the whole comparison, so the exception is raised when the returned
            ' value is zero or below. The recipient code and PEC are the only customer-supplied
            ' values; every movement block starts as BloccoMovimento(0, 0).
            If Not ElementsGroup.InserisciParametroFinanziario(DBData, DBDataTran, "CLIENTE", Codice, "", -1, "", "", "", -1, "", "", "", "", "", "", "", 0, False, 0, False, 0, False, ContoRiepilogoA1, "", ContoStd, False, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, BloccoMov, 0, 0, "", "", "", "", 0, "", 0, "", 0, 0, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, False, 0, (Cliente.RecipientCode & "").Trim, (Cliente.PecEmail & "").Trim, "", "", 0, "", "", "", 0, 0, "", "", "", "", False, False, 0, -1, "", "",
                    False, -1, "", "", "", "", 0, "", False, ContoRiepilogoA2, ContoRiepilogoA3, ContoRiepilogoA4, "", "", "", -2, "", True) > 0 Then
              Throw New Exception("er_InserisciParametriFinanziari_" & Codice)
            End If
          Else
            'Verifichiamo se il destinatario fattura elettronica è corretto
            If (ParamFinElem.CodDestFatEl & "").Trim <> (Cliente.RecipientCode & "").Trim OrElse (Utility.IsEMail((Cliente.PecEmail & "").Trim) AndAlso (ParamFinElem.PecDestFatEl & "").Trim <> (Cliente.PecEmail & "").Trim) Then
              'E' cambiato voglio aggiornare l'ingo sui parametri finanziari dell'elemento
              Dim BloccoMovVen As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkOffVen, ParamFinElem.OriBlkOffVen)
              ' Each block is rebuilt from its current and original values so the rewrite below
              ' leaves it as it was.
              Dim BloccoOrdVen As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkOrdVen, ParamFinElem.OriBlkOrdVen)
              Dim BloccoAllegVen As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkAllVen, ParamFinElem.OriBlkAllVen)
              Dim BloccoDDT As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkDDTVen, ParamFinElem.OriBlkDDTVen)
              Dim BloccoFattVen As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkFatVen, ParamFinElem.OriBlkFatVen)
              Dim BloccoFattAcq As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkFatPro, ParamFinElem.OriBlkFatPro)
              Dim BloccoNotaCre As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkNotCre, ParamFinElem.OriBlkNotCre)
              Dim BloccoOrdTer As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkOrdTer, ParamFinElem.OriBlkOrdTer)
              Dim BloccoOrdAcq As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkOrdAcq, ParamFinElem.OriBlkOrdAcq)
              Dim BloccoDDTTra As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkDDTTra, ParamFinElem.OriBlkDDTTra)
              Dim BloccoCnsParRow As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkCnsParRow, ParamFinElem.OriBlkCnsParRow)
              Dim BloccoCnsParOrd As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkCnsParOrd, ParamFinElem.OriBlkCnsParOrd)
              Dim BloccoDDTinFat As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkDDTinFat, ParamFinElem.OriBlkDDTinFat)
              Dim BloccoOrdinDDT As PWKernel.FunzioniElementi.BloccoMovimento = New PWKernel.FunzioniElementi.BloccoMovimento(ParamFinElem.BlkOrdinDDT, ParamFinElem.OriBlkOrdinDDT)

              ' Every stored value is passed back unchanged except the recipient code and the PEC,
              ' which come from the order.
              If Not ElementsGroup.ModificaParametroFinanziario(DBData, DBDataTran, ParamFinElem.Codice, ParamFinElem.ModalitaPagamento, ParamFinElem.ModalitaCalcDataScad, ParamFinElem.ModalitaSpedizione, ParamFinElem.ModalitaConsegna, ParamFinElem.Vettore, ParamFinElem.DaysAntSped,
                  ParamFinElem.IBAN, ParamFinElem.Banca, ParamFinElem.AssoggettamentoFiscale, ParamFinElem.ScontiIncodizionatiSuRighe, ParamFinElem.ListinoVendita, ParamFinElem.ListinoAcquisto, ParamFinElem.ListinoContoLavoro, ParamFinElem.ProvvigioneCapozona,
                  ParamFinElem.RimuoviProvvCapozona, ParamFinElem.ProvvigioneAgente, ParamFinElem.RimuoviProvvAgente, ParamFinElem.ProvvigioneNegozio, ParamFinElem.RimuoviProvvNegozio, ParamFinElem.AliasRagioneSocialeContabilita, ParamFinElem.Etichette,
                  ParamFinElem.ContoStandard, ParamFinElem.NonSolvente, BloccoMovVen, BloccoOrdVen, BloccoAllegVen, BloccoDDT, BloccoFattVen, BloccoFattAcq, BloccoNotaCre, BloccoOrdTer, BloccoOrdAcq, BloccoDDTTra, BloccoCnsParRow, BloccoCnsParOrd, BloccoDDTinFat, BloccoOrdinDDT,
                   ParamFinElem.ValMinOrd, ParamFinElem.ValMaxOrd, ParamFinElem.NotaBlk, ParamFinElem.NotaImp, ParamFinElem.Note, ParamFinElem.BancaAppPag, ParamFinElem.FattCentr, ParamFinElem.Assicurazione, ParamFinElem.ValFranchigia, ParamFinElem.CodFornCorr, ParamFinElem.DataObsolescenza, ParamFinElem.TipoLiquidazioneProvv,
                  ParamFinElem.Cig, ParamFinElem.Cup, ParamFinElem.MeseDaSost1Pag, ParamFinElem.GgDaSost1Pag, ParamFinElem.MeseSost1Pag, ParamFinElem.GgSost1Pag, ParamFinElem.MeseDaSost2Pag, ParamFinElem.GgDaSost2Pag, ParamFinElem.MeseSost2Pag, ParamFinElem.GgSost2Pag,
                  ParamFinElem.MeseDaSost3Pag, ParamFinElem.GgDaSost3Pag, ParamFinElem.MeseSost3Pag, ParamFinElem.GgSost3Pag, ParamFinElem.ContoContropartita, ParamFinElem.SoggCONAI, ParamFinElem.FattSingolaXClieSped, ParamFinElem.PercentualeAnticipoLiquidProvv, ParamFinElem.GiorniAnticipoLiquidProvv, ParamFinElem.PaPr, (Cliente.RecipientCode & "").Trim, (Cliente.PecEmail & "").Trim,
                  ParamFinElem.ContrattoFornitura, ParamFinElem.BicSwift, ParamFinElem.DataContratto, ParamFinElem.CodiceAmm, ParamFinElem.CodRitenuta, ParamFinElem.CentroDiCosto, ParamFinElem.CadenzaLiquid, ParamFinElem.EntitaLiquid, ParamFinElem.VCostoStd, ParamFinElem.RegimeFiscale, ParamFinElem.NumeroREA, ParamFinElem.UfficioREA, ParamFinElem.SocioUnico, ParamFinElem.Liquidazione,
                  ParamFinElem.CapitaleSociale, ParamFinElem.TipoSocieta, ParamFinElem.CausaleAcqDef, ParamFinElem.CausaleVenDef, ParamFinElem.Dogana, ParamFinElem.ModRilevRitenuta, ParamFinElem.CodElemSost, ParamFinElem.MagaImpegno, ParamFinElem.CodCassa, ParamFinElem.CodEnasarco, ParamFinElem.TipoRigaDefAcq, ParamFinElem.ProdottoDefAcq, ParamFinElem.NonConsiderareScontoIncondizionato, ParamFinElem.ContoRiepilogoA1, ParamFinElem.ContoRiepilogoA2, ParamFinElem.ContoRiepilogoA3, ParamFinElem.DettagliRitiro, ParamFinElem.AspettoBeni1, ParamFinElem.AspettoBeni2, ParamFinElem.Priorita, ParamFinElem.NotaBlkAuto, False) Then
                Throw New Exception("er_ModificaParametriFinanziari_" & Codice)
              End If
            End If
          End If
        End If

        ' The default disabled-client code gets a fixed placeholder address flagged S, in nation
        ' code 82.
        If Codice = hashClieDef(TelnoVanWS.eCommerce.OrderType.AddClientDisabil) Then
          If ElementsGroup.InserisciIndirizzo(DBData, DBDataTran, (Codice & "").Trim, "", "Via Esempio", "1", "Esempio", "XX", "00000", "82", "", "", "", "", "S", "", "", "", "", "", "", 0, "") <= 0 Then
            Throw New Exception("er_InserisciIndirizzo")
          End If
        End If

        ' Default codes from hashClieDef never get customer addresses, and an invoice address code
        ' of zero or below skips the insert.
        If Not hashClieDef.ContainsValue((Codice & "").Trim) AndAlso Cliente.InvoiceAddress.Code > 0 Then
          ' In Visual Basic "\n" is the two characters backslash and n, not a line break, so both
          ' that text and real platform newlines become spaces. The trimmed result is cut to 100
          ' characters, so a 130-character street keeps its first 100, trimmed again.
          Dim Indirizzo As String = Cliente.InvoiceAddress.Address.Replace("\n", " ").Replace(Environment.NewLine, " ")
          If (Indirizzo & "").Trim.Length > 100 Then
            Indirizzo = (Indirizzo & "").Trim.Substring(0, 100).Trim
          End If

          'Cambio le province non in formato sigla

          Dim CodProvTmp As String = Cliente.InvoiceAddress.Province

          'Questo controllo deve essere su Italia
          If CodProvTmp.Trim <> "" AndAlso CodiceNazioneFatt = 82 Then
            ' Province text is resolved to a code by exact code or by a description containing it,
            ' and only for invoicing nation 82. ExecuteScalar returns the first row, and no row
            ' gives an empty string.
            Dim CmdSql As New Odbc.OdbcCommand("SELECT CODICE FROM an_province WHERE CODICE = '" & Utility.ValidateString(CodProvTmp.Trim.ToUpper, 4) & "' UNION SELECT CODICE FROM an_province WHERE DESCRIZIONE LIKE '%" & Utility.ValidateString(CodProvTmp.Trim.ToUpper, 4) & "%'", DBData, DBDataTran)
            CodProvTmp = CmdSql.ExecuteScalar & ""

            ' An unknown province is reported with the text as received, not the normalized one.
            If CodProvTmp = "" Then
              ErrorString = "Invoice Address Province Not Found '" & Cliente.InvoiceAddress.Province & "'"
              Throw New Exception("er_ControlloProvinciaIndFatt_" & Cliente.InvoiceAddress.Province)
            End If
          End If

          ' The invoice address is inserted as the default (S) and stores CodiceAddInvoice as its
          ' key. A result of zero or below is a failure.
          AddInvCode = ElementsGroup.InserisciIndirizzo(DBData, DBDataTran, Codice, Cliente.Name & " " & Cliente.Surname,
                   Indirizzo, "", Cliente.InvoiceAddress.City, CodProvTmp, Cliente.InvoiceAddress.ZipCode, CodiceNazioneFatt, Cliente.InvoiceAddress.Phone, "", "", "", "S", Cliente.Email, "", CodiceAddInvoice, "", "", "", 0, "")
          If AddInvCode <= 0 Then
            Throw New Exception("er_InserisciIndirizzoFatt_" & Cliente.InvoiceAddress.Code)
          End If
        End If

        ' A shipping address is inserted without the default flag. Without one, shipping reuses
        ' the invoice address code when one was created.
        If Cliente.ShippingAddress.Code > 0 Then
          Dim Indirizzo As String = Cliente.ShippingAddress.Address.Replace("\n", " ").Replace(Environment.NewLine, " ")
          If (Indirizzo & "").Trim.Length > 100 Then
            Indirizzo = (Indirizzo & "").Trim.Substring(0, 100).Trim
          End If

          'Cambio le province non in formato sigla

          Dim CodProvTmp As String = Cliente.ShippingAddress.Province

          'Questo controllo deve essere su Italia
          If CodProvTmp <> "" AndAlso CodiceNazioneSped = 82 Then
            Dim CmdSql As New Odbc.OdbcCommand("SELECT CODICE FROM an_province WHERE CODICE = '" & Utility.ValidateString(CodProvTmp.Trim.ToUpper, 4) & "' UNION SELECT CODICE FROM an_province WHERE DESCRIZIONE LIKE '%" & Utility.ValidateString(CodProvTmp.Trim.ToUpper, 4) & "%'", DBData, DBDataTran)
            CodProvTmp = CmdSql.ExecuteScalar & ""

            If CodProvTmp = "" Then
              ErrorString = "Shipping Address Province Not Found '" & Cliente.ShippingAddress.Province & "'"
              Throw New Exception("er_ControlloProvinciaIndSped_" & Cliente.ShippingAddress.Province)
            End If
          End If

          AddShipCode = ElementsGroup.InserisciIndirizzo(DBData, DBDataTran, Codice, Cliente.Name & " " & Cliente.Surname,
                   Indirizzo, "", Cliente.ShippingAddress.City, CodProvTmp, Cliente.ShippingAddress.ZipCode, CodiceNazioneSped, Cliente.ShippingAddress.Phone, "", "", "", "", Cliente.Email, "", CodiceAddShip, "", "", "", 0, "")
          If AddShipCode <= 0 Then
            Throw New Exception("er_InserisciIndirizzoSped_" & Cliente.ShippingAddress.Code)
          End If
        ElseIf AddInvCode > 0 Then
          AddShipCode = AddInvCode
        End If
      Else
        'Cliente già esistente non devo crearlo ma verifico solo alcune informazioni

        If Not hashClieDef.ContainsValue((Codice & "").Trim) AndAlso VerificaInfoDiverseCliente(AnaElem, Cliente) Then
          ' Registry data is rewritten only when VerificaInfoDiverseCliente reports a difference.
          ' Every field not supplied by the order keeps its value from AnaElem.
          If Not ElementsGroup.ModificaElemento(DBData, DBDataTran, AnaElem.Codice, AnaElem.Tipo, RagSoc, Cliente.TAX_VATNumber, Cliente.TAX_VATNumber, AnaElem.Persona, AnaElem.Lingua, 0, AnaElem.Zona, AnaElem.Valuta, AnaElem.CategoriaAppartenenza, AnaElem.Sigla, AnaElem.ClasseISIC, AnaElem.Fascia) Then
            Throw New Exception("er_ModificaElemento_" & AnaElem.Codice)
          End If
        End If

        ' Clears the default flag on the first address marked S by rewriting it with its own data
        ' and an empty flag. This runs before the invoice address is written back with S, so the
        ' address from this order becomes the only default.
        If Not hashClieDef.ContainsValue((Codice & "").Trim) Then
          'Elimino l'indirizzo predefinito.
          Dim Addresses As ArrayList = ElementsGroup.PrelevaAnagraficaIndirizzi(DBData, DBDataTran, AnaElem.Codice, CType(-1, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi))

          If Addresses IsNot Nothing Then
            If Addresses.Count > 0 Then
              For Each CurrAddress As AnagraficaIndirizzo In Addresses
                If CurrAddress.Predefinito = "S" Then
                  'Trovato
                  'Da cancellare
                  If Not ElementsGroup.ModificaIndirizzo(DBData, DBDataTran, CurrAddress.Codice, CurrAddress.Descrizione,
                      CurrAddress.Via.Replace("\n", " ").Replace(Environment.NewLine, " "), CurrAddress.Civico, CurrAddress.Localita, CurrAddress.Provincia,
                      CurrAddress.CAP, CurrAddress.Nazione, CurrAddress.Telefono, CurrAddress.Fax, CurrAddress.Cellulare, CurrAddress.SitoWeb,
                      CurrAddress.EMail, CurrAddress.Nota, CurrAddress.CodAS400, CurrAddress.CodiceNegozio, CurrAddress.CodiceGLN,
                      CurrAddress.PersonaRiferimento, CurrAddress.PrenotazioneSpedizione, CurrAddress.DettagliRitiro, "an_enti_indi", Nothing, Nothing, "") Then
                    Throw New Exception("er_ModificaIndirizzoDefault_" & CurrAddress.Codice)
                  End If
                  ' Only the first default address found is rewritten.
                  Exit For
                End If
              Next
            End If
          End If
        End If

        Dim AnaAddress As AnagraficaIndirizzo = New AnagraficaIndirizzo

        If Not hashClieDef.ContainsValue((Codice & "").Trim) AndAlso Cliente.InvoiceAddress.Code > 0 Then
          ' The stored address is found by its CodAS400 key. Unlike the new-customer path, the
          ' province here is passed as received, without the an_province lookup.
          AnaAddress = ElementsGroup.RecuperaIndirizzoClienteInCodAS400(DBData, DBDataTran, Codice, CodiceAddInvoice, False)
          Dim Indirizzo As String = Cliente.InvoiceAddress.Address.Replace("\n", " ").Replace(Environment.NewLine, " ")
          If (Indirizzo & "").Trim.Length > 100 Then
            Indirizzo = (Indirizzo & "").Trim.Substring(0, 100).Trim
          End If

          'Processo l'indirizzo se storicizzato funziona correttamente nell'inserimento
          If Not AnaAddress.Codice > 0 Then
            AddInvCode = ElementsGroup.InserisciIndirizzo(DBData, DBDataTran, Codice, Cliente.Name & " " & Cliente.Surname,
                   Indirizzo, "", Cliente.InvoiceAddress.City, Cliente.InvoiceAddress.Province, Cliente.InvoiceAddress.ZipCode, CodiceNazioneFatt,
                   Cliente.InvoiceAddress.Phone, "", "", "", "S", Cliente.Email, "", CodiceAddInvoice, "", "", "", 0, "")
            If AddInvCode <= 0 Then
              Throw New Exception("er_InserisciIndirizzo")
            End If
          Else
            ' An address with Stato A is restored with RipristinaIndirizzo before it is compared.
            If AnaAddress.Stato = "A" Then
              ElementsGroup.RipristinaIndirizzo(DBData, DBDataTran, AnaAddress.Codice, Codice)
            End If
            ' The address is rewritten only when VerificaInfoDiverseIndirizzo reports a
            ' difference. Fields the order does not carry keep their stored values, and the
            ' invoice address is written back with the default flag S.
            If VerificaInfoDiverseIndirizzo(AnaAddress, Cliente.InvoiceAddress, Cliente.Email, CodiceNazioneFatt, True) Then
              If Not ElementsGroup.ModificaIndirizzo(DBData, DBDataTran, AnaAddress.Codice, Cliente.Name & " " & Cliente.Surname,
                      Indirizzo, AnaAddress.Civico, Cliente.InvoiceAddress.City, Cliente.InvoiceAddress.Province,
                      Cliente.InvoiceAddress.ZipCode, CodiceNazioneFatt, Cliente.InvoiceAddress.Phone, AnaAddress.Fax, AnaAddress.Cellulare, AnaAddress.SitoWeb,
                      Cliente.Email, AnaAddress.Nota, CodiceAddInvoice, AnaAddress.CodiceNegozio, AnaAddress.CodiceGLN,
                      AnaAddress.PersonaRiferimento, AnaAddress.PrenotazioneSpedizione, AnaAddress.DettagliRitiro, "an_enti_indi", Nothing, Nothing, "S") Then
                Throw New Exception("er_ModificaIndirizzoFatt_" & AnaAddress.Codice)
              End If
            End If

            ' When an address is matched, its existing code is returned whether or not it was
            ' rewritten.
            AddInvCode = AnaAddress.Codice
          End If
        End If

        If Cliente.ShippingAddress.Code > 0 Then
          ' Same lookup as for the invoice address, keyed by CodiceAddShip. A match is restored
          ' and compared the same way, but it is written back without the default flag.
          AnaAddress = ElementsGroup.RecuperaIndirizzoClienteInCodAS400(DBData, DBDataTran, Codice, CodiceAddShip, False)
          Dim Indirizzo As String = Cliente.ShippingAddress.Address.Replace("\n", " ").Replace(Environment.NewLine, " ")
          If (Indirizzo & "").Trim.Length > 100 Then
            Indirizzo = (Indirizzo & "").Trim.Substring(0, 100).Trim
          End If

          'Processo l'indirizzo se storicizzato funziona correttamente nell'inserimento
          If Not AnaAddress.Codice > 0 Then
            AddShipCode = ElementsGroup.InserisciIndirizzo(DBData, DBDataTran, Codice, Cliente.Name & " " & Cliente.Surname,
                  Indirizzo, "", Cliente.ShippingAddress.City, Cliente.ShippingAddress.Province, Cliente.ShippingAddress.ZipCode, CodiceNazioneSped,
                  Cliente.ShippingAddress.Phone, "", "", "", "", Cliente.Email, "", CodiceAddShip, "", "", "", 0, "")
            If AddShipCode <= 0 Then
              Throw New Exception("er_InserisciIndirizzo")
            End If
          Else
            If AnaAddress.Stato = "A" Then
              ElementsGroup.RipristinaIndirizzo(DBData, DBDataTran, AnaAddress.Codice, Codice)
            End If
            If VerificaInfoDiverseIndirizzo(AnaAddress, Cliente.ShippingAddress, Cliente.Email, CodiceNazioneSped, False) Then
              If Not ElementsGroup.ModificaIndirizzo(DBData, DBDataTran, AnaAddress.Codice, Cliente.Name & " " & Cliente.Surname,
                        Indirizzo, AnaAddress.Civico, Cliente.ShippingAddress.City, Cliente.ShippingAddress.Province, Cliente.ShippingAddress.ZipCode, CodiceNazioneSped, Cliente.ShippingAddress.Phone, AnaAddress.Fax, AnaAddress.Cellulare, AnaAddress.SitoWeb,
                       Cliente.Email, AnaAddress.Nota, CodiceAddShip, AnaAddress.CodiceNegozio, AnaAddress.CodiceGLN,
                       AnaAddress.PersonaRiferimento, AnaAddress.PrenotazioneSpedizione, AnaAddress.DettagliRitiro, "an_enti_indi", Nothing, Nothing, "") Then
                Throw New Exception("er_ModificaIndirizzoSped_" & AnaAddress.Codice)
              End If
            End If

            AddShipCode = AnaAddress.Codice
          End If
        ElseIf AddInvCode > 0 Then
          AddShipCode = AddInvCode
        End If
      End If

      If AddShipCode > 0 Then
        ' The integer code is converted implicitly to text for the ByRef output.
        KAddShip = AddShipCode
      End If

      If AddInvCode > 0 Then
        KAddInv = AddInvCode
      End If

      Return Codice
    Catch ex As Exception
      ' The notification mail is skipped in debug runs, while logging always happens.
      If Not IsDebug Then
        Utility.SendMail("notify@shop.example", "support@vendor.example", "", "", Login.SMTP,
                          Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, ex.Message, True,
                          "Errore WebService ECommerce", Nothing, False, False)
      End If
      Utility.LogRecord(ex, "WebService")
      ' A message set earlier (nation, PEC, province) is kept; only an empty one is replaced with
      ' the generic text.
      If (ErrorString & "").Trim = "" Then
        ErrorString = "Customer not correctly registrered"
      End If
      ' An empty code tells the caller that registration failed. Any writes made before the
      ' failure remain in the caller's open transaction.
      Return ""
    End Try
  End Function

#End Region

End Class
