' Two routines for single-invoice sales billing. One looks up the delivery notes (DDT) referenced
' by an invoice's rows and groups their numbers by address and date. The other reads a packed
' billing combination string, checks the client and payment mode, and runs blocking checks. If
' nothing blocks, it calls an overload of FatturazioneSingola twice and reports each created
' invoice key to ListaMsgFattureCreate; otherwise it rolls back the transaction and reports why
' the invoice was skipped to ListaMsgFattureSaltate. All database calls share the caller's
' connections and, when given, its transaction. Errors are logged and turned into a Nothing result
' instead of being thrown.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports PWKernel.FunzioniPegasoWeb

Imports Siberix.ReportWriter

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Returns a SortedList keyed by an address tag ("I-" plus an address code, or "E-" plus the
    ''' holder code). Each value is an inner SortedList that maps a DDT date to that date's DDT
    ''' numbers. Returns Nothing after logging if any step throws.
    ''' </summary>
    Function RecuperaDDTAssociateAFattura(ByRef DBdata As OdbcConnection,
                                          ByRef DBdataTran As OdbcTransaction,
                                          ChiaveFattura As Integer) As SortedList
        Try

            Dim FunzioniDDTVen As New FunzioniDDTVendita(Login)

            ' Only rows with CHIAVEDDT>0 count, so invoice rows not linked to a DDT are ignored.
            ' DISTINCT on both levels keeps each DDT once even when many rows point to it, and the
            ' ORDER BY sets the order in which numbers are later appended.
            Dim StrSql As String = "SELECT DISTINCT CHIAVE FROM dt_ddtven_head WHERE CHIAVE IN(SELECT DISTINCT CHIAVEDDT FROM dt_fatven_rows WHERE CHIAVEFATTURA=" & ChiaveFattura & " AND CHIAVEDDT>0)" &
                                   " ORDER BY INTESTATARIO,NUMERODDT"
            Dim myCommand As OdbcCommand = Nothing
            ' The command joins the caller's transaction when there is one, so it can see rows
            ' written earlier in that transaction.
            If DBdataTran Is Nothing Then
                myCommand = New OdbcCommand(StrSql, DBdata)
            Else
                myCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            Dim Adp As New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            Adp.Fill(dt)

            Dim myEnumerator As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            Dim lstDDT As New ArrayList
            Dim oDDT As New FunzioniDDTVendita.TestataDDTVendita
            While myEnumerator.MoveNext()
                ' Each key is reloaded as a full header. Headers whose Chiave comes back as zero
                ' or less are dropped and never reach the grouping below.
                oDDT = FunzioniDDTVen.RecuperaTestataDDTVendita(DBdata, DBdataTran, (myEnumerator.Current("CHIAVE") & "").trim)
                If oDDT.Chiave > 0 Then
                    lstDDT.Add(oDDT)
                End If
            End While

            Dim _FunzioniElementi As New FunzioniElementi(Login)
            Dim _sortedList2 As New SortedList
            Dim _sortedList3 As New SortedList

            Dim DataDDT As String = ""
            Dim MasterPIVA As String = 0

            If lstDDT.Count > 0 Then
                Dim ElementoDDT As New FunzioniDDTVendita.TestataDDTVendita
                For Each ElementoDDT In lstDDT

                    ' The group key prefers the DDT's alternative address. Without one, it uses
                    ' the first address loaded for the original holder, and it falls back to the
                    ' holder code itself with an "E-" prefix when that holder has no addresses.
                    If ElementoDDT.IndirizzoAlternativo = "" Then
                        ' Addresses are loaded with RecuperaDefault here, so Indirizzi(0) is
                        ' whatever that mode returns first.
                        Dim objEle As FunzioniElementi.AnagraficaElementi = _FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, ElementoDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                        If objEle.Indirizzi IsNot Nothing AndAlso objEle.Indirizzi.Count > 0 Then
                            Dim indiriz As FunzioniElementi.AnagraficaIndirizzo = CType(objEle.Indirizzi(0), FunzioniElementi.AnagraficaIndirizzo)
                            MasterPIVA = "I-" & indiriz.Codice
                        Else
                            MasterPIVA = "E-" & ElementoDDT.IntestatarioOriginale
                        End If
                    Else
                        MasterPIVA = "I-" & ElementoDDT.IndirizzoAlternativo
                    End If


                    ' The first DDT of a group creates its inner list whatever its date. Later
                    ' DDTs of the same group are added only when Utility.IsDate accepts their
                    ' DataDDT.
                    If _sortedList2.ContainsKey(MasterPIVA) Then
                        If Utility.IsDate(ElementoDDT.DataDDT) Then
                            If _sortedList2(MasterPIVA).ContainsKey(ElementoDDT.DataDDT) Then
                                ' Same group and same date: the numbers are joined. For example,
                                ' DDT 5 and then DDT 7 on one date under "I-3" give "5 - 7" for
                                ' that date.
                                _sortedList2(MasterPIVA)(ElementoDDT.DataDDT) = _sortedList2(MasterPIVA)(ElementoDDT.DataDDT) & " - " & ElementoDDT.NumeroDDT
                            Else
                                _sortedList2(MasterPIVA).Add(ElementoDDT.DataDDT, ElementoDDT.NumeroDDT)
                            End If
                        End If
                    Else
                        ' A fresh inner list is needed for each new group; reusing the previous
                        ' instance would merge two groups into one list.
                        _sortedList3 = New SortedList
                        _sortedList3.Add(ElementoDDT.DataDDT, ElementoDDT.NumeroDDT)
                        _sortedList2.Add(MasterPIVA, _sortedList3)
                    End If
                Next
            End If

            Return _sortedList2

        Catch ex As Exception

            ' The failure is logged against the current user, and the caller receives Nothing
            ' rather than a partial list.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ' Elaborazione Fattura Singola
    Function FatturazioneSingola(ByRef dbDataRead As OdbcConnection,
                                         ByRef DBData As OdbcConnection,
                                         ByRef DBDataTran As OdbcTransaction,
                                         ByRef DBSys As OdbcConnection,
                                         Language As Dictionary(Of String, String),
                                         Combinazione As String,
                                         ClieFattElemento As String,
                                         NumeroFattura As String,
                                         DataFattura As Integer,
                                         TipoFatturazione As String,
                                         ByVal FatturazioneDaElenco As String,
                                         ByRef ListaMsgFattureCreate As ArrayList,
                                         ByRef ListaMsgFattureSaltate As ArrayList,
                                         FiltroDataDocDa As Integer,
                                         FiltroDataDocA As Integer,
                                         IndirizzoClieFatt As Integer,
                                         ByVal ContattoRifFatturazione As Integer,
                                         rifClieSped As String,
                                         IndirizzoClieSped As Integer,
                                         ByVal ContattoRifSpedizione As Integer,
                                         ContattoRifIntestatario As Integer,
                                         IndirizzoIntestatario As Integer,
                                         ScontoPagamento As Decimal,
                                         tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag,
                                         Valuta As String,
                                         AspettoEsterioreDeiBeni1 As String,
                                         AspettoEsterioreDeiBeni2 As String,
                                         ModalitaConsegna As String,
                                         ModalitaSpedizione As String,
                                         Vettore As String,
                                         Vettore2 As String,
                                         BancaAppoggio As String,
                                         OrigineMerce As String,
                                         BancaCliente As String,
                                         ModalitaDistintaElos As Boolean,
                                         NonFiltrarePerCausaleVendita As Boolean,
                                         FattSingolaXModSped As Boolean,
                                         FattSingolaXModCons As Boolean,
                                         DataDecorrenzaPag As Integer,
                                         PreFattura As Boolean,
                                         FiltroDataSpedDa As Integer,
                                         FiltroDataSpedA As Integer,
                                         Raggruppa As RaggrupaRighe,
                                         Origine As String,
                                         Cambio As Decimal,
                                         ModalitaPagamentoFatt As String,
                                         RifFattEle As String,
                                         FattSingolaXScontoPag As Boolean,
                                         FattSingolaXBancaApp As Boolean,
                                         FattSingolaXBancaClie As Boolean,
                                         ListaParametriPW As Dictionary(Of String, String),
                                         ByVal FattDaEmettere As Boolean,
                                         ByVal DataFattDaEmettere As Integer) As List(Of Integer)

        ' Combinazione is split on "_": part 0 is the client element, part 1 the causale, and part
        ' 2 a ";" list that starts with the payment mode. Centralised billing also uses part 3 as
        ' the payment key and an optional part 4 as the reference element; bulk billing uses an
        ' optional part 3 as the reference element. Any exception, including the "er_" ones thrown
        ' below, ends in the catch and returns Nothing.
        Try

            Dim _FunzioniElementi As New FunzioniElementi(Login)
            Dim _FunzioniElementiModPag As New FunzioniModalitaPagamento(Login)

            Dim RowPresente As Boolean = False
            Dim ScontoPagRowPresente As Boolean = False
            Dim ChiaveCor As String = ""
            Dim ClieFattElementoRagrupp As String = "" ' parametro aggiunto per passare cliente senza il -codice indirizzo , ma con la combinazione appresso
            Dim CodElementoRif As String = ""
            Dim CodElemento As String = ""
            Dim _value As String = ""
            Dim Causale As String
            Dim ModPag As String


            ' For centralised billing, the billing client comes from ClieFattElemento while part 0
            ' names the element billed for. Part 4 is read only when the split yields more than
            ' four parts.
            If TipoFatturazione = "centralizzata" Then
                CodElemento = Combinazione.Trim.Split("_")(0)
                ClieFattElementoRagrupp = ClieFattElemento

                If Combinazione.Trim.Split("_").Count > 4 Then
                    _value = Combinazione.Trim.Split("_")(4)
                End If


                If _value <> "" Then
                    CodElementoRif = _value
                End If

            ElseIf TipoFatturazione = "dimassa" Then

                ' For bulk billing, part 0 is both the billing client and the element, and the
                ' optional reference element sits in part 3.
                ClieFattElementoRagrupp = Combinazione.Trim.Split("_")(0)
                CodElemento = Combinazione.Trim.Split("_")(0)

                If Combinazione.Trim.Split("_").Count > 3 Then
                    _value = Combinazione.Trim.Split("_")(3)
                End If

                If _value <> "" Then
                    CodElementoRif = _value
                End If

            End If

            ' Controllo e recupero codici Elemento 
            Dim objEleCliFatt As FunzioniElementi.AnagraficaElementi = _FunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, ClieFattElementoRagrupp, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, True, True, True, False, False)
            ' Both lookups must return a code. Otherwise an exception whose text carries the
            ' missing code stops the run before any blocking check or invoice is made.
            If (objEleCliFatt.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & ClieFattElementoRagrupp)
            End If

            Dim objEleCli As FunzioniElementi.AnagraficaElementi = _FunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, CodElemento, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, True, False, False)
            If objEleCli.Codice = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & CodElemento)
            End If

            Causale = Combinazione.Trim.Split("_")(1)

            ModPag = ""
            Dim DataDecorrenzaCorSingola As String = ""
            Dim ModalitaSpedizioneSing As String = Nothing
            Dim ModalitaConsegnaSing As String = Nothing

            Dim ScontoPagamentoSingola As Boolean = False
            Dim ScontoSingola As Decimal = 0
            Dim BancaAppoggioSing As String = Nothing
            Dim BancaClienteSing As String = Nothing

            ' Index into the ";" list of part 2. Position 0 is always the payment mode, and each
            ' enabled "single invoice per" flag consumes the next position.
            Dim indice As Integer = 1

            Dim ValuePosition As String

            ' Currency is chosen in this order: the argument, then the billing client's currency,
            ' then the company currency.
            If Valuta = "" Then
                Valuta = objEleCliFatt.Valuta
            End If

            If Valuta = "" Then
                Valuta = Login.ValutaAzienda
            End If

            ' The optional fields always follow the fixed order shipping, delivery, discount,
            ' supporting bank, client bank, and each one is present only when its flag is set.
            ' With shipping and discount enabled, "P1;S1;2.5" gives ModPag "P1", shipping "S1" and
            ' discount 2.5.
            ValuePosition = Combinazione.Trim.Split("_")(2)
            ModPag = ValuePosition.Split(";")(0)
            If FattSingolaXModSped = True Then
                ModalitaSpedizioneSing = ValuePosition.Split(";")(indice)
                indice += 1
            End If
            If FattSingolaXModCons = True Then
                ModalitaConsegnaSing = ValuePosition.Split(";")(indice)
                indice += 1
            End If

            If FattSingolaXScontoPag = True Then
                ScontoPagamentoSingola = True
                ' Dots are turned into commas before Decimal.Parse, which reads the text under the
                ' current culture.
                ScontoSingola = Decimal.Parse(ValuePosition.Split(";")(indice).Replace(".", ","))
                indice += 1
            End If

            If FattSingolaXBancaApp = True Then
                ' Tildes in the bank codes become hyphens before use.
                BancaAppoggioSing = ValuePosition.Split(";")(indice).ToString.Replace("~", "-")
                indice += 1
            End If

            If FattSingolaXBancaClie = True Then
                BancaClienteSing = ValuePosition.Split(";")(indice).ToString.Replace("~", "-")
                indice += 1
            End If

            ' Centralised billing takes the payment key from part 3. Otherwise
            ' ModalitaPagamentoFatt overrides the mode in part 2 only when it is not blank.
            If TipoFatturazione = "centralizzata" Then
                DataDecorrenzaCorSingola = Combinazione.Trim.Split("_")(3)
            Else
                If (ModalitaPagamentoFatt & "").Trim = "" Then
                    DataDecorrenzaCorSingola = ModPag
                Else
                    DataDecorrenzaCorSingola = ModalitaPagamentoFatt
                End If
            End If

            Dim objModPag As FunzioniModalitaPagamento.ModalitaPagamento = _FunzioniElementiModPag.RecuperaModalitaPagamento(dbDataRead, (DataDecorrenzaCorSingola & "").Trim, False)

            ' An unknown payment key stops the run with an exception carrying that key.
            If (objModPag.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaModalitaPagamento_" & DataDecorrenzaCorSingola)
            End If

            ' One bucket per block level. Every later decision reads only the Errore and
            ' NonDefinito buckets: if either holds an entry, billing is blocked.
            Dim FloorTolleranzeRow As New Hashtable

            FloorTolleranzeRow.Add(TipoBloccoMov.Info, New Hashtable)
            FloorTolleranzeRow.Add(TipoBloccoMov.Warning, New Hashtable)
            FloorTolleranzeRow.Add(TipoBloccoMov.Errore, New Hashtable)
            FloorTolleranzeRow.Add(TipoBloccoMov.NonDefinito, New Hashtable)

            ' Controllo Blocchi Cliente Fatturazione
            If FatturazioneDaElenco = "multipla" Then

                ' Blocking checks run only for "multipla" billing. Each later check runs only
                ' while the Errore and NonDefinito buckets are still empty. For centralised
                ' billing, the element billed for is checked after the billing client.
                ControllaBlocchi_Elemento(DBData, DBDataTran, FloorTolleranzeRow, BloccoMov_Funzione.FatVen,
                                                    FunzioniFattureVendita.PosizioneRiga.Transito, ClieFattElementoRagrupp, 0, 0)
                If FloorTolleranzeRow(TipoBloccoMov.Errore).Count = 0 AndAlso FloorTolleranzeRow(TipoBloccoMov.NonDefinito).Count = 0 Then

                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, FloorTolleranzeRow, BloccoMov_Funzione.FatVen,
                                                   FunzioniFattureVendita.PosizioneRiga.Transito, ClieFattElementoRagrupp, 0, 0, 0D, False)

                    If TipoFatturazione = "centralizzata" AndAlso FloorTolleranzeRow(TipoBloccoMov.Errore).Count = 0 AndAlso FloorTolleranzeRow(TipoBloccoMov.NonDefinito).Count = 0 Then

                        ControllaBlocchi_Elemento(DBData, DBDataTran, FloorTolleranzeRow, BloccoMov_Funzione.FatVen,
                                                        FunzioniFattureVendita.PosizioneRiga.Transito, CodElemento, 0, 0)
                        If FloorTolleranzeRow(TipoBloccoMov.Errore).Count = 0 AndAlso FloorTolleranzeRow(TipoBloccoMov.NonDefinito).Count = 0 Then

                            ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, FloorTolleranzeRow, BloccoMov_Funzione.FatVen,
                                                           FunzioniFattureVendita.PosizioneRiga.Transito, CodElemento, 0, 0, 0D, False)
                        End If
                    End If
                End If
            End If
            ' Stays empty when the checks block billing; the caller then receives an empty list,
            ' not Nothing.
            Dim ListaChiaviFatture As New List(Of Integer)

            If FloorTolleranzeRow(TipoBloccoMov.Errore).Count = 0 AndAlso FloorTolleranzeRow(TipoBloccoMov.NonDefinito).Count = 0 Then
                ' First of two passes through the overload, with True and RowPresente. The same
                ' bucket table and ChiaveCor are shared with both passes, so the message code
                ' below reads whatever they hold afterwards.
                Dim ListaChiavetemp As List(Of Integer) = FatturazioneSingola(dbDataRead, DBData, DBDataTran, DBSys, Language, Combinazione, NumeroFattura, DataFattura,
                                          TipoFatturazione, FatturazioneDaElenco, FiltroDataDocDa, FiltroDataDocA, IndirizzoClieFatt, ContattoRifFatturazione, rifClieSped, IndirizzoClieSped, ContattoRifSpedizione, ContattoRifIntestatario,
                                          IndirizzoIntestatario, ScontoPagamento, tipoScontoPag, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2,
                                          ModalitaConsegna, ModalitaSpedizione,
                                                    Vettore, Vettore2, BancaAppoggio, OrigineMerce, BancaCliente, ModalitaDistintaElos, NonFiltrarePerCausaleVendita, DataDecorrenzaPag, PreFattura, FiltroDataSpedDa, FiltroDataSpedA, Raggruppa, Origine, Cambio, ModalitaPagamentoFatt, RifFattEle, ListaParametriPW, True,
                                           RowPresente, FloorTolleranzeRow, ChiaveCor, objEleCliFatt, objEleCli, CodElementoRif,
                                          Causale,
                                          ScontoPagamentoSingola, ModPag,
                                          DataDecorrenzaCorSingola, objModPag, ModalitaSpedizioneSing, ModalitaConsegnaSing, ScontoSingola, BancaAppoggioSing, BancaClienteSing, FattDaEmettere, DataFattDaEmettere)

                ' aggiungo le chiavi restituite
                If ListaChiavetemp IsNot Nothing Then
                    ListaChiaviFatture.AddRange(ListaChiavetemp)
                End If

                ' Second pass, with False and ScontoPagRowPresente in place of RowPresente. Keys
                ' from both passes are appended to the same result list.
                ListaChiavetemp = FatturazioneSingola(dbDataRead, DBData, DBDataTran, DBSys, Language, Combinazione, NumeroFattura, DataFattura,
                                      TipoFatturazione, FatturazioneDaElenco, FiltroDataDocDa, FiltroDataDocA, IndirizzoClieFatt, ContattoRifFatturazione, rifClieSped, IndirizzoClieSped, ContattoRifSpedizione, ContattoRifIntestatario,
                                      IndirizzoIntestatario, ScontoPagamento, tipoScontoPag, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2,
                                      ModalitaConsegna, ModalitaSpedizione,
                                                Vettore, Vettore2, BancaAppoggio, OrigineMerce, BancaCliente, ModalitaDistintaElos, NonFiltrarePerCausaleVendita, DataDecorrenzaPag, PreFattura, FiltroDataSpedDa, FiltroDataSpedA, Raggruppa, Origine, Cambio, ModalitaPagamentoFatt, RifFattEle, ListaParametriPW, False,
                                       ScontoPagRowPresente, FloorTolleranzeRow, ChiaveCor, objEleCliFatt, objEleCli, CodElementoRif,
                                      Causale,
                                      ScontoPagamentoSingola, ModPag,
                                      DataDecorrenzaCorSingola, objModPag, ModalitaSpedizioneSing,
                                      ModalitaConsegnaSing, ScontoSingola, BancaAppoggioSing, BancaClienteSing, FattDaEmettere, DataFattDaEmettere)
                ' aggiungo le chiavi restituite
                If ListaChiavetemp IsNot Nothing Then
                    ListaChiaviFatture.AddRange(ListaChiavetemp)
                End If
            Else
                ' Blocked billing undoes the caller's transaction. Because DBDataTran is ByRef,
                ' the caller also sees it set to Nothing afterwards.
                DBDataTran.Rollback()
                DBDataTran = Nothing
            End If
            Dim messErrore As String = ""
            ' When both passes leave their flags True, the combination is reported as skipped with
            ' the "no row found" text, even if no block was raised.
            If RowPresente AndAlso ScontoPagRowPresente Then
                messErrore = ClieFattElementoRagrupp & " - "
                messErrore &= Language.Translate("causale", "") & " " & Causale & " - "
                messErrore &= Language.Translate("modpag", "") & " " & (objModPag.Codice & "").Trim & " - "
                messErrore &= Language.Translate("nessunarigatrovata", "")
                ListaMsgFattureSaltate.Add(messErrore)
                ' se la fattura è andata a buon fine
            ElseIf FloorTolleranzeRow(TipoBloccoMov.Errore).Count = 0 AndAlso FloorTolleranzeRow(TipoBloccoMov.NonDefinito).Count = 0 Then

                ' ChiaveCor holds comma-separated invoice keys with a leading comma. For example,
                ' ",12,15" yields one created-invoice message for key 12 and one for key 15.
                Dim arrChiaviFat As String() = ChiaveCor.TrimStart(",").Split(",")
                For Each Chiave As String In arrChiaviFat

                    messErrore = Chiave & " - " & ClieFattElementoRagrupp & " - "
                    messErrore &= Language.Translate("causale", "") & " " & Causale & " - "
                    messErrore &= Language.Translate("modpag", "") & " " & (objModPag.Codice & "").Trim

                    ListaMsgFattureCreate.Add(messErrore)
                Next
            Else

                ' Blocked case: labels are taken from Language when present and fall back to the
                ' raw key. Error texts come first, then warnings, each group closed by ". ".
                messErrore = ClieFattElementoRagrupp & " - "
                If Language.ContainsKey("causale") Then
                    messErrore &= Language("causale")
                Else
                    messErrore &= "causale"
                End If
                messErrore &= " " & Causale & " - "

                If Language.ContainsKey("modpag") Then
                    messErrore &= Language("modpag")
                Else
                    messErrore &= "modpag"
                End If
                messErrore &= " " & (objModPag.Codice & "").Trim & " - "

                Dim elencoMess As String = ""
                For Each item As DictionaryEntry In FloorTolleranzeRow(TipoBloccoMov.Errore)
                    Dim riga As ResultBlk = item.Value
                    ' Message keys are looked up with their "ba_" prefix replaced by "be_".
                    ' %PARAMETRO% and %PARAMETRO2% in the translated text are filled from the
                    ' block result. An untranslated key is appended as it stands.
                    riga.Messaggi = riga.Messaggi.Replace("ba_", "be_")
                    If Language.ContainsKey(riga.Messaggi) Then
                        elencoMess &= Language(riga.Messaggi).Replace("%PARAMETRO%", riga.Parametri).Replace("%PARAMETRO2%", riga.Parametri2)
                    Else
                        elencoMess &= riga.Messaggi
                    End If

                    ' A note is cleaned with Utility.ValidateString and appended only if the text
                    ' built so far does not already contain it, so a note shared by several blocks
                    ' appears once.
                    If riga.Nota <> "" Then
                        Dim Nota As String = " " & Utility.ValidateString(riga.Nota, MatchType.AsciiCode)
                        If Not elencoMess.Contains(Nota) Then elencoMess &= Nota
                    End If

                Next

                messErrore &= elencoMess & ". "

                elencoMess = ""
                ' Warnings do not block billing. They are added to the skipped message only when
                ' an error or an undefined block has already caused the skip.
                For Each item As DictionaryEntry In FloorTolleranzeRow(TipoBloccoMov.Warning)
                    Dim riga As ResultBlk = item.Value
                    riga.Messaggi = riga.Messaggi.Replace("ba_", "be_")
                    If Language.ContainsKey(riga.Messaggi) Then
                        elencoMess &= Language(riga.Messaggi).Replace("%PARAMETRO%", riga.Parametri).Replace("%PARAMETRO2%", riga.Parametri2)
                    Else
                        elencoMess &= riga.Messaggi
                    End If

                    If riga.Nota <> "" Then
                        Dim Nota As String = " " & Utility.ValidateString(riga.Nota, MatchType.AsciiCode)
                        If Not elencoMess.Contains(Nota) Then elencoMess &= Nota
                    End If

                Next

                messErrore &= elencoMess & ". "

                ListaMsgFattureSaltate.Add(messErrore)
            End If
            ' Keys of the invoices created by both passes; the list is empty when billing was
            ' blocked.
            Return ListaChiaviFatture

        Catch ex As Exception

            ' The failure is logged and Nothing is returned. Neither message list gets an entry,
            ' and the transaction is left as it stands.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function

End Class
