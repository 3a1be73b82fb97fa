' Validates and maintains supplier invoice headers in dt_fatfor_head. It compares an invoice's
' stored installments with installments recalculated from its payment terms and, when an
' electronic-invoice notification is linked, with those read from the notification XML, then
' writes a comma-separated list of error codes to ERCONTABILI. It also recomputes an advance
' invoice's reversal status from its lines, checks that an invoice number or protocol is not
' already used, and deletes an invoice. Most operations come as a wrapper that opens its own
' connection (and transaction where it writes), calls the overload that takes an open connection,
' and then commits or rolls back and closes in Finally. The inner overloads log any exception and
' return False rather than throwing, so callers detect failure only through the result.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Web
Imports System.Xml.Serialization
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Lookups go through DBdataRead, while stored installments, XML data and the final UPDATE go
    ''' through DBdata and DBdataTran, so the write stays inside the caller's transaction. On any
    ''' exception nothing is updated, the error is logged and False is returned, leaving commit or
    ''' rollback to the caller.
    ''' </summary>
    Public Function ControllaErroriContabilita(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
ObjFatFor As TestataFatturaFornitore, ObjNotifica As NotificaFattEleSuppl) As Boolean
        Try
            Dim FunzAnagrafica As New FunzioniAnagrafiche(Login)

            Dim ObjFunzioniModPag As New FunzioniModalitaPagamento(Login)
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)

            'controllo scadenza 
            'questo controllo è presente nella funzione di conferma
            Dim CodModPag As FunzioniModalitaPagamento.ModalitaPagamento = ObjFunzioniModPag.RecuperaModalitaPagamento(DBdataRead, ObjFatFor.ModalitaPagamento, False)
            ' Payment terms that do not resolve raise an exception, which the Catch below turns
            ' into False.
            If (CodModPag.Codice Is Nothing OrElse CodModPag.Codice.Trim = "") Then
                Throw New Exception("er_ModalitaPagamento_" & ObjFatFor.ModalitaPagamento)
            End If

            'verifico lo stesso numero di scadenze

            Dim DataScad As Integer = ObjFatFor.Data
            ' Due dates are counted from the competence date instead of the invoice date when the
            ' payment terms ask for it.
            If CodModPag.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataCompetenza Then
                DataScad = ObjFatFor.DataCompetenza
            End If
            'recupero parametri finanziari del Fornitore
            Dim ElementoMPF As FunzioniElementi.ParametriFinanziari = ObjFunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdataRead, ObjFatFor.CodiceElemento)
            ' The supplier's financial parameters are required by CalcoloScadenze; a blank code
            ' aborts the check.
            If Trim(CStr(ElementoMPF.Codice)) = "" Then
                Throw New Exception("Er_PrelevaAnagraficaParametriFinanziariDaElemento_" & ObjFatFor.CodiceElemento)
            End If

            ' Each failed check appends a code followed by a comma, e.g. "1,3,"; the trailing
            ' comma is stripped before saving.
            Dim ErroriContabilita As String = ""
            ' Read through the write connection and its transaction, so installments written
            ' earlier in the same transaction are included.
            Dim ScadenzeFatturaFornitore As ArrayList = Me.RecuperaListaScadenzeFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave)

            ' Taxable base is total minus advance, withholding and Enasarco; tax is taxes minus
            ' split payment minus the net advance tax. Example: total 1000, advance 200, others 0
            ' gives 800; taxes 220, advance tax 44, no split gives 176.
            Dim ScadenzeCalcolate As ArrayList = ObjFunzioniModPag.CalcoloScadenze(DBdataRead, DataScad, CodModPag,
New Decimal(ObjFatFor.ValoreTotale - ObjFatFor.TotaleAcconto - ObjFatFor.TotRitenuta - ObjFatFor.TotEnasarco),
ObjFatFor.Totaleimposte - ObjFatFor.TotaleImpSplit - (ObjFatFor.TotaleImpAcconto - ObjFatFor.TotaleImpSplitAcconto), ElementoMPF, 0, 0)

            'recupero la causale
            Dim CausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = FunzAnagrafica.RecuperaCausaleAcquisto(DBdataRead, ObjFatFor.Causale)
            ' The purchase causal is required because its type decides whether amounts are negated
            ' as credit notes.
            If (CausaleAcquisto.Codice Is Nothing OrElse CausaleAcquisto.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & ObjFatFor.Causale)
            End If

            ' Sum of the stored installment amounts, taken with the sign they are stored with.
            Dim TotScadenzeFattura As Decimal = 0
            For Each Sca As ScadenzaFatturaFornitore In ScadenzeFatturaFornitore
                TotScadenzeFattura += Sca.Importo
            Next

            Dim TotScadenzeCalcolate As Decimal = 0
            ' Expected total to pay. Example for a normal invoice: 1000 - 0 - 0 - 200 + (220 - 0)
            ' - (44 - 0) = 976. An advance invoice adds its net advance tax instead of subtracting
            ' an advance; for any other type the value stays 0.
            If ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                TotScadenzeCalcolate = Math.Round(ObjFatFor.ValoreTotale - ObjFatFor.TotRitenuta - ObjFatFor.TotEnasarco - ObjFatFor.TotaleAcconto + (ObjFatFor.Totaleimposte - ObjFatFor.TotaleImpSplit) - (ObjFatFor.TotaleImpAcconto - ObjFatFor.TotaleImpSplitAcconto), 2)
            ElseIf ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                TotScadenzeCalcolate = Math.Round(ObjFatFor.ValoreTotale - ObjFatFor.TotRitenuta - ObjFatFor.TotEnasarco + (ObjFatFor.TotaleImpAcconto - ObjFatFor.TotaleImpSplitAcconto), 2)
            End If

            ' The XML checks (codes 1, 2 and 4) run only when a notification with a positive key
            ' is linked.
            If ObjNotifica.Chiave > 0 Then
                Dim TotScadenzeFatturaElettron As Decimal = ObjNotifica.Importo

                ' Every withholding with a non-blank type is subtracted from the notification
                ' amount. Example: amount 976 with one withholding of 100 leaves 876 to compare.
                Dim PresenzaRitenute As List(Of DatiRitenutaXML) = Me.RecuperaPresenzaDatiRitenutaDaXML(DBdata, DBdataTran, ObjNotifica) ''TASK67145 
                If PresenzaRitenute IsNot Nothing AndAlso PresenzaRitenute.Count > 0 Then
                    For Each obj As DatiRitenutaXML In PresenzaRitenute
                        If Trim(obj.TipoRitenuta) <> "" Then
                            TotScadenzeFatturaElettron = TotScadenzeFatturaElettron - obj.ImportoRitenuta
                        End If
                    Next
                End If

                ' Code 1: the e-invoice total, net of withholdings, differs from the expected
                ' total.
                If TotScadenzeFatturaElettron <> TotScadenzeCalcolate Then
                    ErroriContabilita &= "1,"
                End If

                Dim ScadenzeFatturaElettron As ArrayList = Me.RecuperaListaScadenzeDaXML(DBdata, DBdataTran, ObjNotifica, ObjFatFor)
                ' Shallow copies are iterated while matches are removed from the originals, so no
                ' list is changed during its own enumeration. ScadenzeFatturaElettronPer2 is a
                ' separate copy so the first pass's removals do not affect the second pass.
                Dim ScadenzeFatturaFornitoreTmp As ArrayList = ScadenzeFatturaFornitore.Clone
                Dim ScadenzeFatturaElettronTmp As ArrayList = ScadenzeFatturaElettron.Clone
                Dim ScadenzeFatturaElettronPer2 As ArrayList = ScadenzeFatturaElettron.Clone

                If Not ScadenzeFatturaElettronTmp Is Nothing AndAlso ScadenzeFatturaElettronTmp.Count > 0 Then
                    If Not ScadenzeFatturaFornitoreTmp Is Nothing AndAlso ScadenzeFatturaFornitoreTmp.Count > 0 Then
                        Dim ScadMancantiDocMatch As Boolean = False
                        Dim DataScadDocMatch As Integer = 0
                        ' First pass: pairs XML installments with stored ones by due date and
                        ' signed amount.
                        For Each Scad As ScadenzaFatturaFornitore In ScadenzeFatturaElettronTmp
                            DataScadDocMatch = Scad.DataScadenza

                            ' An XML installment without a valid due date is compared using the
                            ' invoice date.
                            If Not Utility.IsDate(DataScadDocMatch) Then
                                DataScadDocMatch = ObjFatFor.Data
                            End If

                            For Each ScadFP As ScadenzaFatturaFornitore In ScadenzeFatturaFornitoreTmp
                                Dim ImpScadDocMatch As Decimal = Scad.Importo
                                If Scad.Segno = "-" Then
                                    If ImpScadDocMatch > 0 Then
                                        ImpScadDocMatch = ImpScadDocMatch * -1
                                    End If
                                End If
                                ' Matching does not stop the inner loop, so every stored
                                ' installment equal in date and amount to this XML one is removed.
                                If DataScadDocMatch = ScadFP.DataScadenza AndAlso ImpScadDocMatch = ScadFP.Importo Then
                                    ScadenzeFatturaFornitore.Remove(ScadFP)
                                    ScadenzeFatturaElettron.Remove(Scad)
                                End If
                            Next
                        Next

                        ' Leftover stored installments give code 2, and the flag stops code 2 from
                        ' being added a second time below.
                        If Not ScadenzeFatturaFornitore Is Nothing AndAlso ScadenzeFatturaFornitore.Count > 0 Then
                            ErroriContabilita &= "2,"
                            ScadMancantiDocMatch = True
                        End If

                        ' If all stored installments matched, leftover XML installments still give
                        ' code 2.
                        If Not ScadMancantiDocMatch AndAlso Not ScadenzeFatturaElettron Is Nothing AndAlso ScadenzeFatturaElettron.Count > 0 Then
                            ErroriContabilita &= "2,"
                        End If

                    Else
                        ' The XML has installments but the invoice has none stored, giving code 2;
                        ' when the XML has none, this pass adds nothing.
                        ErroriContabilita &= "2,"
                    End If
                Else
                End If

                ' Second pass: the same matching, but between XML installments and the
                ' installments recalculated from the payment terms, reported as code 4.
                Dim ScadenzeCalcolateTmp As ArrayList = ScadenzeCalcolate.Clone

                If Not ScadenzeFatturaElettronTmp Is Nothing AndAlso ScadenzeFatturaElettronTmp.Count > 0 Then
                    If Not ScadenzeCalcolateTmp Is Nothing AndAlso ScadenzeCalcolateTmp.Count > 0 Then
                        Dim DataScadDocMatch As Integer = 0
                        Dim ImpScadDocMatch As Decimal = 0
                        Dim ScadMancantiDocMatch2 As Boolean = False

                        For Each Scad As ScadenzaFatturaFornitore In ScadenzeFatturaElettronTmp
                            ImpScadDocMatch = 0
                            DataScadDocMatch = Scad.DataScadenza

                            If Not Utility.IsDate(DataScadDocMatch) Then
                                DataScadDocMatch = ObjFatFor.Data
                            End If

                            For Each ScadC As FunzioniModalitaPagamento.Scadenza In ScadenzeCalcolateTmp
                                ' For credit notes the calculated instalment plus VAT is negated.
                                ' Example: rate 100 and VAT 22 give -122, which matches an XML
                                ' amount of 122 with sign "-".
                                If CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then ' tratto diversamente le note di credito
                                    ImpScadDocMatch = -(ScadC.ValoreRata + ScadC.ValoreIva)
                                Else
                                    ImpScadDocMatch = ScadC.ValoreRata + ScadC.ValoreIva
                                End If
                                Dim ImpScadDocMatchEsatto As Decimal = Scad.Importo
                                ' As in the first pass, a "-" sign makes the XML amount
                                ' negative so it compares with the calculated amount, which is
                                ' negated for credit notes.
                                If Scad.Segno = "-" Then
                                    If ImpScadDocMatchEsatto > 0 Then
                                        ImpScadDocMatchEsatto = ImpScadDocMatchEsatto * -1
                                    End If
                                End If
                                ' A match removes the calculated installment from the original
                                ' list and the XML one from ScadenzeFatturaElettronPer2.
                                If DataScadDocMatch = ScadC.DataScadenza AndAlso ImpScadDocMatchEsatto = ImpScadDocMatch Then
                                    ScadenzeCalcolate.Remove(ScadC)
                                    ScadenzeFatturaElettronPer2.Remove(Scad)
                                End If
                            Next
                        Next

                        ' Unmatched calculated installments give code 4, added only once together
                        ' with the check below.
                        If Not ScadenzeCalcolate Is Nothing AndAlso ScadenzeCalcolate.Count > 0 Then
                            ErroriContabilita &= "4,"
                            ScadMancantiDocMatch2 = True
                        End If
                        If Not ScadMancantiDocMatch2 AndAlso Not ScadenzeFatturaElettronPer2 Is Nothing AndAlso ScadenzeFatturaElettronPer2.Count > 0 Then
                            ErroriContabilita &= "4,"
                        End If
                    Else
                        ' XML installments exist but no installments could be calculated, giving
                        ' code 4.
                        ErroriContabilita &= "4,"
                    End If
                End If

            End If

            'mdmerrori6 sia in caso di fatt elettron che non 
            If CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then ' tratto diversamente le note di credito
                ' Credit-note totals are negated before comparison, whether or not a notification
                ' is linked. Example: stored -976 becomes 976.
                TotScadenzeFattura = -(TotScadenzeFattura)
            End If

            ' Code 3: stored installment total differs from the expected total.
            If TotScadenzeFattura <> TotScadenzeCalcolate Then
                ErroriContabilita &= "3,"
            End If

            ' Code 5 comes straight from the invoice's ControllaRatRis flag.
            If ObjFatFor.ControllaRatRis Then
                ErroriContabilita &= "5,"
            End If

            'aggiornare data, utente e ErroriContabilita
            If ErroriContabilita.Trim.EndsWith(",") Then
                ErroriContabilita = ErroriContabilita.Trim.TrimEnd(","c)
            End If
            Dim sqlQuery As String = "UPDATE dt_fatfor_head"
            sqlQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sqlQuery &= " PWUTENTE=?,"
            sqlQuery &= " PWPROGRAMMA=?,"
            ' User and program are positional ODBC parameters, so the AddWithValue calls below
            ' must stay in the order of the ? markers.
            sqlQuery &= " ERCONTABILI='" & Utility.ValidateString(ErroriContabilita, MatchType.Generico) & "'"
            sqlQuery &= " WHERE CHIAVE=" & ObjFatFor.Chiave
            Dim Cmd As New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim ret As Integer = Cmd.ExecuteNonQuery
            ' Exactly one header row must be updated; otherwise the exception makes the method
            ' return False.
            If ret <> 1 Then
                Throw New Exception("er_ControllaErroriContabilita")
            End If
            ControllaErroriContabilita = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaErroriContabilita = False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction and commits only when the inner overload returns
    ''' True.
    ''' </summary>
    Public Function AggiornaAvanzamentoStornoTestataFatturaAcconto(ChiaveFatturaAcconto As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection()
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AggiornaAvanzamentoStornoTestataFatturaAcconto(DBData, DBDataTran, ChiaveFatturaAcconto) Then
                Throw New Exception("er_AggiornaAvanzamentoStornoTestataFatturaAcconto")
            End If

            DBDataTran.Commit()
            DBData.Close()

            AggiornaAvanzamentoStornoTestataFatturaAcconto = True

        Catch ex As Exception
            ' Rolls back whatever the inner overload wrote before it failed.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AggiornaAvanzamentoStornoTestataFatturaAcconto = False
        Finally
            ' A State other than 0 (Closed) means the connection is still open after an early
            ' failure.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts the advance invoice's lines by reversal status, sums their reversed values, and
    ''' writes the resulting status and total on the header within the caller's transaction.
    ''' </summary>
    Public Function AggiornaAvanzamentoStornoTestataFatturaAcconto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveFatturaAcconto As Integer) As Boolean
        Try
            Dim righeCompletamenteStornate As Integer = 0
            Dim righeParzialmenteStornate As Integer = 0
            Dim righeNonStornate As Integer = 0
            Dim importoTotaleStornato As Decimal = 0

            ' Lines are read inside the same transaction, so reversal changes made earlier in it
            ' are counted.
            Dim righeFatturaAcconto = RecuperaRigheFatturaAcconto(DBdata, DBdataTran, ChiaveFatturaAcconto, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

            For Each rigaFatturaAcconto As RigaFatturaAcconto In righeFatturaAcconto
                importoTotaleStornato += rigaFatturaAcconto.ValoreStornato

                Select Case rigaFatturaAcconto.AvanzamentoStorno
                    Case AvanzamentoStornoFatturaAcconto.Completata
                        righeCompletamenteStornate += 1
                    Case AvanzamentoStornoFatturaAcconto.NonIniziata
                        righeNonStornate += 1
                    Case AvanzamentoStornoFatturaAcconto.Parziale
                        righeParzialmenteStornate += 1
                End Select
            Next

            Dim sqlQuery As String = "UPDATE dt_fatfor_head"
            sqlQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sqlQuery &= " PWUTENTE=?,"
            sqlQuery &= " PWPROGRAMMA=?,"

            ' N when no line is complete or partial, including an invoice with no lines. C when
            ' every counted line is complete. P for any mix. Example: three lines all complete
            ' give C; one complete and two not started give P.
            If (righeCompletamenteStornate + righeParzialmenteStornate = 0) Then
                sqlQuery &= " ACCONTOSTORNATO='N',"
            ElseIf (righeNonStornate + righeParzialmenteStornate = 0) Then
                sqlQuery &= " ACCONTOSTORNATO='C',"
            ElseIf (righeParzialmenteStornate > 0 OrElse righeCompletamenteStornate > 0) Then
                sqlQuery &= " ACCONTOSTORNATO='P',"
            End If

            ' Rounded to 6 decimals, with any comma replaced by a dot so the number literal does
            ' not depend on the culture's decimal separator. Example: 1234,5 becomes 1234.5.
            sqlQuery &= " VALOREACCONTOSTORNATO=" & Math.Round(importoTotaleStornato, 6).ToString.Replace(",", ".")
            sqlQuery &= " WHERE CHIAVE=" & ChiaveFatturaAcconto

            Dim Cmd As New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoStornoTestataFatturaAcconto")
            End If

            AggiornaAvanzamentoStornoTestataFatturaAcconto = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaAvanzamentoStornoTestataFatturaAcconto = False
        End Try
    End Function

    ''' <summary>
    ''' verifica che non ci siano altre fatture con lo stesso numero
    ''' </summary>
    ''' <param name="NumeroFattura"></param>
    ''' <param name="DataFattura"></param>
    ''' <param name="CodiceFornitore"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaNumeroFatturaUnivoco(ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal ChiaveFattura As Integer, ByVal CodiceFornitore As String, ByVal TrasformazioneRigheInTransito As Boolean, ByVal Prefatture As Boolean, ByVal Causale As String)
        ' Opens a read-only connection with no transaction. The inner overload takes
        ' CodiceFornitore before ChiaveFattura, so the call below reorders them.
        Dim dbdatagetdati As New Odbc.OdbcConnection()
        Try
            dbdatagetdati.ConnectionString = Login.DBAziendaString
            dbdatagetdati.Open()

            Dim ControlloUnivoco As Boolean = ControllaNumeroFatturaUnivoco(dbdatagetdati, NumeroFattura, DataFattura, CodiceFornitore, ChiaveFattura, TrasformazioneRigheInTransito, Prefatture, Causale)

            dbdatagetdati.Close()
            Return ControlloUnivoco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdatagetdati.State <> 0 Then dbdatagetdati.Close()
        End Try
    End Function

    ''' <summary>
    ''' verifica che non ci siano altre fatture con lo stesso numero
    ''' </summary>
    ''' <param name="NumeroFattura"></param>
    ''' <param name="DataFattura"></param>
    ''' <param name="CodiceFornitore"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaNumeroFatturaUnivoco(ByRef DBdata As Odbc.OdbcConnection,
    ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceFornitore As String, ByVal ChiaveFattura As Integer,
    ByVal TrasformazioneRigheInTransito As Boolean, ByVal Prefatture As Boolean, ByVal Causale As String) As Boolean
        Try
            ' Looks for another header of the same supplier with the same number and causal in the
            ' same year and of the same invoice or pre-invoice kind.
            Dim sqlQuery As String = "SELECT NUMEROFATTURA FROM dt_fatfor_head"
            sqlQuery &= " WHERE NUMEROFATTURA=?"
            ' The year is taken from the first four digits of the yyyymmdd date. Example: 20240315
            ' gives DATAFATTURA>20240000 AND DATAFATTURA<20249999.
            sqlQuery &= " AND DATAFATTURA>" & DataFattura.ToString.Substring(0, 4) & "0000 AND DATAFATTURA<" & DataFattura.ToString.Substring(0, 4) & "9999"
            sqlQuery &= " AND CODICEELEMENTO='" & Utility.ValidateString(CodiceFornitore & "", MatchType.Generico) & "'"
            sqlQuery &= " AND CAUSALE=?"
            ' A non-zero key excludes the invoice itself, so editing an existing invoice does not
            ' collide with its own row.
            If ChiaveFattura <> 0 Then
                sqlQuery &= " AND CHIAVE<>" & ChiaveFattura
            End If
            ' Pre-invoices and invoices are checked separately, so a pre-invoice number never
            ' blocks an invoice with the same number.
            If Prefatture Then
                sqlQuery &= " AND PREFATTURA=1"
            Else
                sqlQuery &= " AND PREFATTURA=0"
            End If

            Dim Cmd As New Odbc.OdbcCommand(sqlQuery, DBdata)
            Cmd.Parameters.AddWithValue("@NUMEROFATTURA", NumeroFattura & "")
            Cmd.Parameters.AddWithValue("@CAUSALE", Causale & "")
            ' An empty result (no row or NULL) means no header clash. The transit table is then
            ' checked by number and supplier only, without year or causal.
            If (Cmd.ExecuteScalar & "").Trim = "" Then
                ' When transit rows are being transformed, the transit table is not checked, so
                ' its rows do not block the new invoice.
                If Not TrasformazioneRigheInTransito Then
                    sqlQuery = "SELECT DISTINCT NUMEROFATTURA FROM dt_fatfor_tran"
                    sqlQuery &= " WHERE NUMEROFATTURA=? AND CODICEELEMENTO='" & Utility.ValidateString(CodiceFornitore & "", MatchType.Generico) & "'"

                    Cmd = New Odbc.OdbcCommand(sqlQuery, DBdata)
                    Cmd.Parameters.AddWithValue("@NUMEROFATTURA", NumeroFattura & "")
                    If (Cmd.ExecuteScalar & "").Trim = "" Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Declared As Object, but it only ever returns a Boolean.
    ''' </summary>
    Public Function ControllaProtocolloFatturaUnivoco(ByVal Protocollo As String, ByVal CodContatoreProtocollo As String, ByVal AnnoCompetenzaProto As Integer, ByVal ChiaveFattura As Integer,
    Optional ListaParametriFatFor As Dictionary(Of String, String) = Nothing) As Object
        Dim dbdatagetdati As New Odbc.OdbcConnection()
        Try
            dbdatagetdati.ConnectionString = Login.DBAziendaString
            dbdatagetdati.Open()
            Dim validita As Boolean = ControllaProtocolloFatturaUnivoco(dbdatagetdati, Protocollo, CodContatoreProtocollo, AnnoCompetenzaProto, ChiaveFattura, ListaParametriFatFor)
            dbdatagetdati.Close()
            Return validita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdatagetdati.State <> 0 Then dbdatagetdati.Close()
        End Try
    End Function

    Public Function ControllaProtocolloFatturaUnivoco(ByRef DBData As Odbc.OdbcConnection, ByVal Protocollo As String, ByVal CodContatoreProtocollo As String, ByVal AnnoCompetenzaProto As Integer, ByVal ChiaveFattura As Integer,
    Optional ListaParametriFatFor As Dictionary(Of String, String) = Nothing) As Object
        Try
            ' Passing Nothing as the transaction makes the inner overload build its command
            ' without one.
            Return ControllaProtocolloFatturaUnivoco(DBData, Nothing, Protocollo, CodContatoreProtocollo, AnnoCompetenzaProto, ChiaveFattura, ListaParametriFatFor)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ControllaProtocolloFatturaUnivoco(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Protocollo As String, ByVal CodContatoreProtocollo As String, ByVal AnnoCompetenzaProto As Integer, ByVal ChiaveFattura As Integer,
    Optional ListaParametriFatFor As Dictionary(Of String, String) = Nothing) As Object
        Try
            ' Parameters are loaded only when the caller did not pass them, so callers that check
            ' many invoices can load them once.
            If ListaParametriFatFor Is Nothing Then
                ListaParametriFatFor = Utility.GetParameters("GestioneFattureFornitore", "", True)
            End If
            Dim Cmd As Odbc.OdbcCommand = Nothing
            Dim sqlQuery As String = "SELECT PROTOCOLLO FROM dt_fatfor_head"
            sqlQuery &= " WHERE PROTOCOLLO='" & Utility.ValidateString(Protocollo, MatchType.Generico) & "'"
            sqlQuery &= " AND CODICECONTPROTO='" & Utility.ValidateString(CodContatoreProtocollo, MatchType.Generico) & "'"

            ' NUMPROTOCOLLO selects the date that defines the protocol year. Blank, "datafattura"
            ' or a missing key use DATAFATTURA, and "dataregistrazione" uses DATAREGISTRAZIONE.
            ' Example: year 2024 gives 20240101 to 20241231 inclusive.
            If ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso (ListaParametriFatFor("NUMPROTOCOLLO") = "" OrElse ListaParametriFatFor("NUMPROTOCOLLO") = "datafattura") Then
                sqlQuery &= " AND DATAFATTURA>=" & AnnoCompetenzaProto & "0101 AND DATAFATTURA<=" & AnnoCompetenzaProto & "1231"
            ElseIf ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso ListaParametriFatFor("NUMPROTOCOLLO") = "dataregistrazione" Then
                sqlQuery &= " AND DATAREGISTRAZIONE>=" & AnnoCompetenzaProto & "0101 AND DATAREGISTRAZIONE<=" & AnnoCompetenzaProto & "1231"
            Else
                sqlQuery &= " AND DATAFATTURA>=" & AnnoCompetenzaProto & "0101 AND DATAFATTURA<=" & AnnoCompetenzaProto & "1231"
            End If

            ' A non-zero key excludes the invoice being edited from the duplicate search.
            If ChiaveFattura <> 0 Then
                sqlQuery &= " AND CHIAVE<>" & ChiaveFattura
            End If
            ' The command joins the caller's transaction only when one is passed, so the query
            ' runs inside it when one is open.
            If DBDataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(sqlQuery, DBData)
            Else
                Cmd = New Odbc.OdbcCommand(sqlQuery, DBData, DBDataTran)
            End If
            ' True means the protocol is free within the counter and the year; a failure also
            ' returns False.
            If (Cmd.ExecuteScalar & "").Trim = "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina testata e righe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaFatturaFornitore(ChiaveFattura As Integer) As Boolean
        ' Works on two databases, company and archive, each with its own transaction, and commits
        ' both only when the inner overload succeeds.
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DbDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection()
        Dim DbDataTranArchivio As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DbDataTran = DBdata.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DbDataTranArchivio = DBArchivio.BeginTransaction()

            If Not EliminaFatturaFornitore(DBdata, DbDataTran, DBArchivio, DbDataTranArchivio, ChiaveFattura) Then
                Throw New Exception("er_EliminaFatturaFornitore")
            End If

            ' The company transaction is committed first and then set to Nothing, so if the
            ' archive commit fails the Catch does not try to roll back an already committed
            ' transaction.
            DbDataTran.Commit()
            DbDataTran = Nothing
            DBdata.Close()

            DbDataTranArchivio.Commit()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            If DbDataTran IsNot Nothing Then
                DbDataTran.Rollback()
            End If
            If DbDataTranArchivio IsNot Nothing Then
                DbDataTranArchivio.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed here when an early failure left them open.
            If DBdata.State <> 0 Then DBdata.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function
End Class
