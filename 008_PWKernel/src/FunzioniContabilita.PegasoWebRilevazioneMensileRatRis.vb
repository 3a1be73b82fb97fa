' Posts the accrual and deferral entries (rateo/risconto) for one monthly row of a header into the
' general-ledger journal. It also wraps a payment-insertion overload so that the overload gets its
' own extra database connection. The posting function runs inside the caller's transaction and
' writes its lines through InserisciRecordGiornale. It shares a registration counter and an
' account cache with the caller through ByRef parameters, so successive calls in a batch reuse
' both. The first row of a header produces a four-line registration and each later row a two-line
' one; in both cases the header line's key is then stored back on the row. Both functions log any
' exception and return False instead of throwing.
Imports System.Data.Odbc
Imports System.Web
Imports System.Security.Cryptography
Imports Siberix.ReportWriter
Imports System.Collections.Generic
Imports System.Math
Imports TelnoVan
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Imports System.Xml.Serialization

Partial Public Class FunzioniContabilita


#Region "ContabilitaWeb"

#Region "Transf Brasilian"
    ''' <summary>
    ''' Returns True only after every journal line and the row write-back succeed. Pass
    ''' ContaRegistrazioni as 0 on the first call of a batch so the next number comes from the
    ''' table, then pass back the updated value so later calls get consecutive numbers.
    ''' </summary>
    Public Function PegasoWeb_Transf_InserisciRilevazioneMensileRatRis(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, _
                                                                   ByVal ObjRatRis As TestataRateoRisconto, ByVal ObjRigaRatRis As RigaRateoRisconto, ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByRef ContaRegistrazioni As Integer, _
                                                                   ByVal ContoRatRis As String, ByVal SezReg As FunzioniContabilita.SezRegistrazione, ByVal HashValoriDefConta As Hashtable, _
                                                                   ByRef HashConti As Dictionary(Of String, FunzioniAnagraficheCoge.Conto)) As Boolean
        Try
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagraficheCoge(Me.Login)
            Dim sSQL As String = ""
            Dim cmd As OdbcCommand = Nothing
            Dim ok As Integer = 0
            Dim objConto As New FunzioniAnagraficheCoge.Conto
            ' The row counts as the first one when its competence start date equals the header's,
            ' and only then is the full header amount posted.
            Dim bPrimaRegistrazione As Boolean = IIf(ObjRatRis.DataIniComp = ObjRigaRatRis.DataIniComp, True, False)

            'Recupero Contatore Se è la Prima Registrazione
            If ContaRegistrazioni = 0 Then
                ' The maximum is read through the transaction's connection, so the numbering
                ' continues from what is already in dt_coge_lg.
                sSQL = "Select MAX(NUMREG) FROM dt_coge_lg"
                cmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
                Dim valore As Object = cmd.ExecuteScalar
                ' An empty table gives DBNull, so the counter stays 0 and the first registration
                ' becomes number 1; with MAX = 57 it becomes 58.
                If valore IsNot DBNull.Value Then
                    ContaRegistrazioni = Integer.Parse(CStr(valore))
                End If
            End If

            ' Each call uses exactly one registration number, whether it writes two or four lines,
            ' and the new value returns to the caller through ByRef.
            ContaRegistrazioni = ContaRegistrazioni + 1

            Dim SegnoTestata As SegnoRecord = SegnoRecord.Nessuno
            Dim SegnoControp As SegnoRecord = SegnoRecord.Nessuno
            ' Zero or negative amounts fall on the Avere side. For example, Importo -300 gives a
            ' header line in Avere and a counterpart in Dare, and both are posted as 300 through
            ' Abs.
            SegnoTestata = IIf(ObjRatRis.Importo > 0, SegnoRecord.Dare, SegnoRecord.Avere)
            SegnoControp = IIf(ObjRatRis.Importo > 0, SegnoRecord.Avere, SegnoRecord.Dare)

            ' The description falls back first to the invoice number and then to the document
            ' number. It is written only on the lines for ObjRatRis.Conto.
            Dim Descrizione As String = (ObjRatRis.Descrizione & "").Trim
            If (Descrizione & "").Trim = "" Then
                Descrizione = (ObjRatRis.NumeroFattura & "").Trim
            End If
            If (Descrizione & "").Trim = "" Then
                Descrizione = (ObjRatRis.Numero & "").Trim
            End If


            Dim Causale As String = ObjCausCont.DescRigaDefCont
            ' The year handed over is the first four characters of DataFinComp's text, so 20240131
            ' gives 2024. Text that does not start with digits makes CInt throw, and the call
            ' returns False.
            PegasoWeb_CostruisciTestoRegistrazione(Causale, ObjCausCont, "", "", TipoSostituzioneTxtDef.DescRiga, CInt(ObjRigaRatRis.DataFinComp.ToString.Substring(0, 4)))

            ' Accounts are cached in HashConti by trimmed code, so each code is read from
            ' DBDataRead at most once per dictionary. A code that resolves to an empty Codice
            ' stops the whole posting with an er_RecuperaConto_ error, and that empty result stays
            ' cached.
            If Not HashConti.ContainsKey((ContoRatRis & "").Trim) Then HashConti.Add((ContoRatRis & "").Trim, ObjFunzioniAnagrafiche.RecuperaConto(DBDataRead, (ContoRatRis & "").Trim, False))
            objConto = HashConti.Item((ContoRatRis & "").Trim)
            If (objConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (ContoRatRis & "").Trim)

            Dim kregTestata As Integer = 0
            Dim numRigaPrima As Integer = 1
            ' Writes four lines under one registration number: the full header amount on
            ' ContoRatRis and ObjRatRis.Conto, then the current row amount on the same two
            ' accounts with the signs reversed. With header 1200 and row 100, the lines are
            ' ContoRatRis Dare 1200, Conto Avere 1200, ContoRatRis Avere 100 and Conto Dare 100.
            If bPrimaRegistrazione Then
                'Riga Testata Rateo/Risconto
                '----------------------------
                kregTestata = InserisciRecordGiornale(DBdata, DBdataTran, SegnoTestata, False, ContaRegistrazioni, numRigaPrima, ObjCausCont.Codice, "T", Causale, ObjRatRis.Valuta, Abs(ObjRatRis.Importo), Abs(ObjRatRis.ImportoVa), ObjRatRis.Cambio, (objConto.Codice & "").Trim, ObjRigaRatRis.DataFinComp, "", _
                                                            ObjRigaRatRis.DataFinComp, ObjRigaRatRis.DataFinComp, "", 0, "", "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, SezReg, (objConto.Descrizione & "").Trim, 0, (ObjCausCont.CodContatoreNumProto & "").Trim)

                ' InserisciRecordGiornale returns the key of the new line, and a result of zero or
                ' less is treated as a failed insert.
                If kregTestata <= 0 Then
                    Throw New Exception("er_InserisciRecordGiornaleTestataRiscontoAttivo_" & ObjRatRis.Chiave)
                End If

                ' The header line is made its own header by passing its key twice. The following
                ' lines receive kregTestata as an argument so they link to it.
                If Not AttribuisciKregTestata(DBdata, DBdataTran, kregTestata, kregTestata) Then
                    Throw New Exception("er_AttribuisciKregTestata_KREG_" & kregTestata & "_KREGTESTATA_" & kregTestata)
                End If

                ' numRigaPrima numbers the lines within the registration, running from 1 to 4 in
                ' this branch.
                numRigaPrima = numRigaPrima + 1

                'controparte rateo e risconto
                '----------------------------
                If Not HashConti.ContainsKey((ObjRatRis.Conto & "").Trim) Then HashConti.Add((ObjRatRis.Conto & "").Trim, ObjFunzioniAnagrafiche.RecuperaConto(DBDataRead, (ObjRatRis.Conto & "").Trim, False))
                objConto = HashConti.Item((ObjRatRis.Conto & "").Trim)
                If (objConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (ObjRatRis.Conto & "").Trim)

                ' Only the counterpart lines carry the description and KFattura; the lines on
                ' ContoRatRis pass an empty text and 0.
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, numRigaPrima, ObjCausCont.Codice, "C", Causale, ObjRatRis.Valuta, Abs(ObjRatRis.Importo), Abs(ObjRatRis.ImportoVa), ObjRatRis.Cambio, ObjRatRis.Conto, ObjRigaRatRis.DataFinComp, (Descrizione & "").Trim, ObjRigaRatRis.DataFinComp, ObjRigaRatRis.DataFinComp, "", ObjRatRis.KFattura, "", "", "", "", "", 0, 0, 0, 0, "", 0, kregTestata, False, SezReg, (objConto.Descrizione & "").Trim, 0, (ObjCausCont.CodContatoreNumProto & "").Trim) <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA_" & ObjRatRis.Numero)
                End If

                numRigaPrima = numRigaPrima + 1

                'Rilevazione del residuo sulla stessa registrazione
                '----------------------------
                SegnoTestata = IIf(ObjRatRis.Importo > 0, SegnoRecord.Avere, SegnoRecord.Dare)
                SegnoControp = IIf(ObjRatRis.Importo > 0, SegnoRecord.Dare, SegnoRecord.Avere)

                If Not HashConti.ContainsKey((ContoRatRis & "").Trim) Then HashConti.Add((ContoRatRis & "").Trim, ObjFunzioniAnagrafiche.RecuperaConto(DBDataRead, (ContoRatRis & "").Trim, False))
                objConto = HashConti.Item((ContoRatRis & "").Trim)
                If (objConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (ContoRatRis & "").Trim)

                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoTestata, False, ContaRegistrazioni, numRigaPrima, ObjCausCont.Codice, "C", Causale, ObjRatRis.Valuta, Abs(ObjRigaRatRis.Importo), Abs(ObjRigaRatRis.ImportoVa), ObjRatRis.Cambio, (objConto.Codice & "").Trim, ObjRigaRatRis.DataFinComp, "", ObjRigaRatRis.DataFinComp, ObjRigaRatRis.DataFinComp, "", 0, "", "", "", "", "", 0, 0, 0, 0, "", 0, kregTestata, False, SezReg, (objConto.Descrizione & "").Trim, 0, (ObjCausCont.CodContatoreNumProto & "").Trim) <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA_" & ObjRatRis.Numero)
                End If

                numRigaPrima = numRigaPrima + 1

                If Not HashConti.ContainsKey((ObjRatRis.Conto & "").Trim) Then HashConti.Add((ObjRatRis.Conto & "").Trim, ObjFunzioniAnagrafiche.RecuperaConto(DBDataRead, (ObjRatRis.Conto & "").Trim, False))
                objConto = HashConti.Item((ObjRatRis.Conto & "").Trim)
                If (objConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (ObjRatRis.Conto & "").Trim)

                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, numRigaPrima, ObjCausCont.Codice, "C", Causale, ObjRatRis.Valuta, Abs(ObjRigaRatRis.Importo), Abs(ObjRigaRatRis.ImportoVa), ObjRatRis.Cambio, ObjRatRis.Conto, ObjRigaRatRis.DataFinComp, (Descrizione & "").Trim, ObjRigaRatRis.DataFinComp, ObjRigaRatRis.DataFinComp, "", ObjRatRis.KFattura, "", "", "", "", "", 0, 0, 0, 0, "", 0, kregTestata, False, SezReg, (objConto.Descrizione & "").Trim, 0, (ObjCausCont.CodContatoreNumProto & "").Trim) <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA_" & ObjRatRis.Numero)
                End If

                bPrimaRegistrazione = False
            Else
                'Provvedo a contabilizzare il rateo o risconto residuo che è indipenente dall'importo della testata del Rateo. Quindi il segno della testata e della riga risultano diversi.
                'Man mano che il rateo viene ratificato il residuo diminuisce e andrà a zero col passare del tempo.

                SegnoTestata = IIf(ObjRatRis.Importo > 0, SegnoRecord.Avere, SegnoRecord.Dare)
                SegnoControp = IIf(ObjRatRis.Importo > 0, SegnoRecord.Dare, SegnoRecord.Avere)
                numRigaPrima = 1

                If Not HashConti.ContainsKey((ContoRatRis & "").Trim) Then HashConti.Add((ContoRatRis & "").Trim, ObjFunzioniAnagrafiche.RecuperaConto(DBDataRead, (ContoRatRis & "").Trim, False))
                objConto = HashConti.Item((ContoRatRis & "").Trim)
                If (objConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (ContoRatRis & "").Trim)

                ' In this branch the header line sits on ContoRatRis and uses the row amount. Its
                ' key becomes the kregTestata saved on the row below.
                kregTestata = InserisciRecordGiornale(DBdata, DBdataTran, SegnoTestata, False, ContaRegistrazioni, numRigaPrima, ObjCausCont.Codice, "T", Causale, ObjRatRis.Valuta, Abs(ObjRigaRatRis.Importo), Abs(ObjRigaRatRis.ImportoVa), ObjRatRis.Cambio, (objConto.Codice & "").Trim, ObjRigaRatRis.DataFinComp, "", _
                                                            ObjRigaRatRis.DataFinComp, ObjRigaRatRis.DataFinComp, "", 0, "", "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, SezReg, objConto.Descrizione, 0, (ObjCausCont.CodContatoreNumProto & "").Trim)

                If kregTestata <= 0 Then
                    ' The message also includes DataFinComp, so the log shows which month's
                    ' posting failed.
                    Throw New Exception("er_InserisciRecordGiornaleTestataRiscontoAttivo_" & ObjRatRis.Chiave & "_Comp_" & ObjRigaRatRis.DataFinComp)
                End If

                If Not AttribuisciKregTestata(DBdata, DBdataTran, kregTestata, kregTestata) Then
                    Throw New Exception("er_AttribuisciKregTestata_KREG_" & kregTestata & "_KREGTESTATA_" & kregTestata)
                End If

                numRigaPrima = numRigaPrima + 1
                'Inserisco la controparte: il conto patrimoniale Rateo o Risconto
                If Not HashConti.ContainsKey((ObjRatRis.Conto & "").Trim) Then HashConti.Add((ObjRatRis.Conto & "").Trim, ObjFunzioniAnagrafiche.RecuperaConto(DBDataRead, (ObjRatRis.Conto & "").Trim, False))
                objConto = HashConti.Item((ObjRatRis.Conto & "").Trim)
                If (objConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (ObjRatRis.Conto & "").Trim)

                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoControp, False, ContaRegistrazioni, numRigaPrima, ObjCausCont.Codice, "C", Causale, ObjRatRis.Valuta, Abs(ObjRigaRatRis.Importo), Abs(ObjRigaRatRis.ImportoVa), ObjRatRis.Cambio, ObjRatRis.Conto, ObjRigaRatRis.DataFinComp, (Descrizione & "").Trim, ObjRigaRatRis.DataFinComp, ObjRigaRatRis.DataFinComp, "", ObjRatRis.KFattura, "", "", "", "", "", 0, 0, 0, 0, "", 0, kregTestata, False, SezReg, (objConto.Descrizione & "").Trim, 0, (ObjCausCont.CodContatoreNumProto & "").Trim) <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA_" & ObjRatRis.Numero)
                End If
            End If

            ' Only the PrimaNota and RegExtraContabile sections write the header key back to the
            ' row; any other SezReg value leaves the row unchanged. The PrimaNota update also
            ' passes the row's KregExtraRilev.
            If SezReg = FunzioniContabilita.SezRegistrazione.PrimaNota Then
                If Not ModificaContabilizzazioneRigaRateo(DBdata, DBdataTran, ObjRigaRatRis.Chiave, kregTestata, ObjRigaRatRis.KregExtraRilev) Then
                    Throw New Exception("er_ModificaContabilizzazioneRigaRateo_" & ObjRigaRatRis.Chiave)
                End If
            ElseIf SezReg = FunzioniContabilita.SezRegistrazione.RegExtraContabile Then
                If Not ModificaContabilizzazioneExtraRigaRateo(DBdata, DBdataTran, ObjRigaRatRis.Chiave, kregTestata) Then
                    Throw New Exception("er_ModificaContabilizzazioneExtraRigaRateo_" & ObjRigaRatRis.Chiave)
                End If
            End If

            ' Assigning to the function name sets the return value that is used once the Try block
            ' completes.
            PegasoWeb_Transf_InserisciRilevazioneMensileRatRis = True
        Catch ex As Exception
            ' On failure the error is only logged. Nothing is rolled back here, so lines already
            ' inserted stay in DBdataTran until its owner commits or rolls back it, and
            ' ContaRegistrazioni and HashConti keep any changes made before the error.
            Utility.LogRecord(ex, "PegasoWeb_Transf_InserisciRilevazioneMensileRatRis")
            Return False
        End Try
    End Function

#End Region

    '*****************************************************
    '*****************************************************
    '*          NUOVE GESTIONI PAGAMENTI/INCASSI         *
    '*****************************************************
    '*****************************************************
    Public Function PegasoWeb_InserisciPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection,
                                          DataDoc As Integer, DataRegistrazione As Integer, NumDoc As String, Valuta As String, ImportoPag As Decimal,
                                          ContoTestata As String, Nota As String, TipoScadenziario As FunzioniScadenziari.TipoScadenziario, KtestataPag As Integer,
                                          TipoPagamento As String, CodCausFisc As String, DataDocSpese As Integer, CodContoSpese As String, ImportoSpese As Decimal,
                                          CausFiscSpese As String, CentroCostoSpese As String, VoceCostoSpese As String, ValutaSpese As String, CambioSpese As Decimal,
                                          ListaKScadAnticipo As String, Optional InvertiSegnoSpese As Boolean = False, Optional SezReg As FunzioniContabilita.SezRegistrazione = FunzioniContabilita.SezRegistrazione.PrimaNota) As Boolean

        ' Opens a separate connection from Login.DBString and passes it as the first argument to
        ' the overload. All other arguments, including the optional ones, are forwarded unchanged.
        Dim DBDataAux As New OdbcConnection
        Try
            DBDataAux.ConnectionString = Login.DBString
            DBDataAux.Open()
            ' A Return inside Try still runs the Finally block, so the extra connection is closed
            ' after the overload returns.
            Return PegasoWeb_InserisciPagamento(DBDataAux, DBdata, DBdataTran, DBDataRead, DataDoc, DataRegistrazione, NumDoc, Valuta, ImportoPag, ContoTestata, Nota, TipoScadenziario, KtestataPag, TipoPagamento, CodCausFisc, DataDocSpese, CodContoSpese, ImportoSpese, CausFiscSpese, CentroCostoSpese, VoceCostoSpese, ValutaSpese, CambioSpese, ListaKScadAnticipo, InvertiSegnoSpese, SezReg)
        Catch ex As Exception
            ' A failure to open the connection, or an exception escaping the overload, is logged
            ' and turned into False.
            Utility.LogRecord(ex, "PegasoWeb_InserisciPagamento")
            Return False
        Finally
            ' The state check also covers an Open that failed, where there is nothing to close.
            If DBDataAux.State <> ConnectionState.Closed Then
                DBDataAux.Close()
            End If
        End Try
    End Function
#End Region


End Class


#Region "Altro"
#End Region
