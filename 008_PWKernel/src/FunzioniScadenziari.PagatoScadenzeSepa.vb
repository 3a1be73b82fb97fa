' Marks a SEPA batch as paid in the supplier schedule, and wraps the generation of a SEPA payment
' distinta for a bank. ImpostaPagatoScadenzeSepa reads the batch header and its schedule lines and
' groups the lines into payments. For each group it writes a payment header, settles every line
' against it and, when configured, posts the payment to the PegasoWeb ledger. It then flags the
' batch as paid. All writes use the caller's DBData connection and DBDataTran transaction, so the
' caller commits or rolls back according to the Boolean result.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniScadenziari

    '***************************************************************************************************
    'Impostazione pagato per lo scadenzario sepa
    '***************************************************************************************************
    Public Function ImpostaPagatoScadenzeSepa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal KSepa As Integer, ByVal DataReg As Integer) As Boolean
        ' Separate connection on Login.DBString that stays outside the caller's transaction and is
        ' used only for the company bank lookups; the Finally block closes it in every case.
        Dim DBAzienda As New OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBString
            DBAzienda.Open()

            ' Every error thrown in this block, this one included, ends in the Catch below, which
            ' logs it and returns False instead of propagating it.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim FunzCont As New FunzioniContabilita(Login)
            Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzAnag As New FunzioniAnagrafiche(Login)
            Dim FunzAnagCoge As New FunzioniAnagraficheCoge(Login)
            '-- recuper testata sepa
            Dim TestataSEPA As FunzioniScadenziari.TestataSEPA = RecuperaTestataSEPA(DBData, DBDataTran, KSepa)
            ' A key of zero or less means the header was not found; the error text carries KSepa
            ' for the log.
            If TestataSEPA.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataSEPA_" & KSepa)
            '-- recupro lista delle scadenze (dettaglio)
            Dim ListaScadSEPA As System.Collections.ArrayList = RecuperaListaScadenzeSEPA(DBData, DBDataTran, TestataSEPA.Chiave)
            If ListaScadSEPA Is Nothing Then Throw New Exception("er_RecuperaListaScadenzeSEPA_" & TestataSEPA.Chiave)
            '-- recupero i dati della banca dell'azienda usata per il pagamento
            Dim BancaAzienda As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzPegasoWeb.RecuperaBancaAzienda(DBAzienda, TestataSEPA.Banca, True)
            ' An empty bank code means the batch's bank was not found; its RaggruppaPagaSepa flag
            ' decides the grouping below.
            If If(BancaAzienda.CodiceBanca, "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & TestataSEPA.Banca)
            Dim hdPagaDaSepa As New Hashtable
            Dim ChiavePagaDaSepa As String = ""
            Dim PagaDaSepa As New FunzioniScadenziari.PagaDaSEPA
            Dim Importo As Decimal = 0
            '-- raggruppo le scadenze
            For Each Scad As FunzioniScadenziari.Scadenza In ListaScadSEPA
                PagaDaSepa = New FunzioniScadenziari.PagaDaSEPA()
                Importo = Scad.Importo
                ' Lines with causale ANT are advances and reduce the group total: invoices of 1000
                ' and 200 plus an ANT of 300 under the same key give a total of 900.
                If If(Scad.Causale, "").Trim = "ANT" Then Importo = -Importo

                ' With RaggruppaPagaSepa, all lines in one currency become a single payment;
                ' otherwise there is one payment per holder and currency, with a key such as
                ' holder_EUR.
                If BancaAzienda.RaggruppaPagaSepa Then
                    ChiavePagaDaSepa = If(Scad.Valuta, "").Trim
                Else
                    ChiavePagaDaSepa = If(Scad.Intestatario, "").Trim & "_" & If(Scad.Valuta, "").Trim
                End If

                If hdPagaDaSepa.ContainsKey(ChiavePagaDaSepa) Then
                    PagaDaSepa = hdPagaDaSepa.Item(ChiavePagaDaSepa)
                    PagaDaSepa.Totale += Importo
                    PagaDaSepa.ListaScad.Add(Scad)
                    ' Stores the group back under its key so the table entry carries the updated
                    ' total and line list.
                    hdPagaDaSepa.Item(ChiavePagaDaSepa) = PagaDaSepa
                Else
                    PagaDaSepa = New FunzioniScadenziari.PagaDaSEPA()
                    ' A new group takes its supplier, invoice number and date from its first line;
                    ' when grouping by currency alone, these belong to whichever line came first.
                    PagaDaSepa.Fornitore = If(Scad.Intestatario, "").Trim
                    PagaDaSepa.NumeroFattura = If(Scad.NumeroFattura, "").Trim
                    PagaDaSepa.DataFattura = Scad.DataFattura
                    PagaDaSepa.Valuta = If(Scad.Valuta, "").Trim
                    PagaDaSepa.Totale = Importo
                    PagaDaSepa.ListaScad = New ArrayList
                    PagaDaSepa.ListaScad.Add(Scad)

                    hdPagaDaSepa.Add(ChiavePagaDaSepa, PagaDaSepa)
                End If
            Next

            'recupero il parametro "GestioneFattureFornitore" per verificare la modalita contabile
            Dim Parameters As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)
            Dim ModContabilitaPegasoWeb As Boolean = False
            ' If the key is absent or holds any other value, the PegasoWeb ledger posting stays
            ' off; the comparison ignores case and surrounding spaces.
            If Parameters.ContainsKey("MODCONTABILITA") AndAlso If(Parameters("MODCONTABILITA"), "").Trim.ToUpper = "PEGASOWEB" Then
                ModContabilitaPegasoWeb = True
            End If
            Dim Chiave As Integer = 0       'chiave della testata pagamenti
            Dim Cambio As Decimal = 1
            Dim CausalePagamento As String = ""
            Dim CausaleCont As New FunzioniAnagrafiche.CausaleContabile
            Dim BancaAziendaPW As New FunzioniPegasoWeb.StrutturaBancaAzienda
            Dim Conto As New FunzioniAnagraficheCoge.Conto

            For Each PagaDaSepa In hdPagaDaSepa.Values
                ' Reset for each group so a rate from an earlier group is not carried over.
                Cambio = 0

                ' A currency equal to the company's gives rate 1; otherwise the rate is looked up
                ' at the batch date.
                If If(PagaDaSepa.Valuta, "").Trim <> If(Login.ValutaAzienda, "").Trim Then
                    'recupero il cambio della valuta
                    Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, If(PagaDaSepa.Valuta, "").Trim, TestataSEPA.Data, 1, Cambio)
                Else
                    Cambio = 1
                End If

                '-- inserisco la testata del pagamento
                Chiave = InserisciTestataPagamento(DBData, DBDataTran,
                                                    DataReg, TestataSEPA.Data,
                                                    "SEPA n." & TestataSEPA.Chiave, If(PagaDaSepa.Fornitore, "").Trim, If(PagaDaSepa.Valuta, "").Trim, PagaDaSepa.Totale,
                                                    If(TestataSEPA.Banca, "").Trim, If(TestataSEPA.Descrizione, "").Trim, 0, "", False, 0, "B",
                                                    FunzioniScadenziari.StatoInvioContabilita.NonInviato,
                                                    FunzioniScadenziari.TipoScadenziario.Fornitore, TestataSEPA.Chiave, Cambio)
                ' This payment header key is what every line of the group and the ledger posting
                ' below are linked to.
                If Chiave <= 0 Then Throw New Exception("er_InserisciTestataPagamento_" & TestataSEPA.Chiave & "_" & If(PagaDaSepa.Fornitore, "").Trim & "_" & If(PagaDaSepa.Valuta, "").Trim)

                '--INIZIO modifica 21/6/2019
                '-- gestione acconto
                '-- se la fattura è un "ANT" , la scadenza deve essere in acconto
                For Each Scad As FunzioniScadenziari.Scadenza In PagaDaSepa.ListaScad
                    If Scad.Causale = "ANT" Then
                        'faccio cosi' anziche' con la funzione "PagaScadenza" poiche' poi il programma estrae le scadenze dove TOTALEPAGATO <> TOTALE
                        'in questo caso il TOTALE è negativo e quindi non posso usare questa condizione nel where
                        Dim RisPagamento As Integer = InserisciPagamento(DBData, DBDataTran, CInt(Scad.Chiave), -Scad.Importo,
                                                                         TestataSEPA.Data, "", Chiave)
                        ' A result of zero or less means the payment row was not written and
                        ' aborts the whole operation.
                        If RisPagamento <= 0 Then Throw New Exception("er_InserisciPagamento")
                        Dim StrSql As String = "UPDATE dt_scad SET "
                        StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
                        StrSql &= " PWUTENTE=?,"
                        StrSql &= " PWPROGRAMMA=?,"
                        StrSql &= " PAGAMENTO='A'," 'campo per gestire se un pagamento è in acconto 
                        ' The new paid total is the old one plus the signed amount, rounded to 6
                        ' decimals; replacing the comma turns a culture format such as -300,5 into
                        ' the SQL literal -300.5.
                        StrSql &= " TOTALEPAGATO=" & Math.Round(Scad.TotalePagato + Scad.Importo, 6).ToString.Replace(",", ".")
                        StrSql &= " WHERE CHIAVE = " & CInt(Scad.Chiave)

                        '-- lancio le query sul db
                        Dim MyCmd As New OdbcCommand(StrSql, DBData, DBDataTran)
                        ' A missing user or program name is sent as a database null.
                        MyCmd.Parameters.AddWithValue("@PWUTENTE", If(CObj(Login.Utente), DBNull.Value))
                        MyCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(CObj(Login.ApplicazioneDelTab), DBNull.Value))
                        ' Zero rows updated means the schedule key was not found, and the whole
                        ' operation fails.
                        If MyCmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_update")
                    Else
                        '-- paga scadenze
                        If Not PagaScadenza(DBData, DBDataTran, DBDataRead, Scad.Chiave,
                                            True, 0D, Chiave, TestataSEPA.Data,
                                            DataReg, TestataSEPA.Banca, Cambio, False, "") Then
                            ' Ordinary lines are settled through PagaScadenza with the header key,
                            ' batch date, registration date, bank and the group's exchange rate.
                            Throw New Exception("er_PagaScadenza_" & Scad.Chiave)
                        End If
                    End If
                Next
                '--FINE modifica 21/6/2019

                '-- pegasoweb_inserisci pagamento
                If ModContabilitaPegasoWeb Then
                    'recupero la ks della causale contabile dal valore di default "SEPA" in "_FunzContScad_Scadenza"
                    CausalePagamento = FunzPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "SEPA")
                    ' The causale must exist; its default document number and row description are
                    ' used in the ledger posting.
                    CausaleCont = FunzAnag.RecuperaCausaleContabile(DBDataRead, CausalePagamento)
                    If If(CausaleCont.Codice, "").Trim = "" Then Throw New Exception("ER_RecuperaCausaleContabile_" & CausalePagamento)
                    ' The bank is read again for each group, and here it must also have a
                    ' general-ledger account.
                    BancaAziendaPW = FunzPegasoWeb.RecuperaBancaAzienda(DBAzienda, If(TestataSEPA.Banca, "").Trim, True)
                    If If(BancaAziendaPW.CodiceBanca, "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & If(TestataSEPA.Banca, "").Trim)
                    '-- recupero la ks del conto coge di pegasoweb
                    If If(BancaAziendaPW.ContoCoge, "").Trim = "" Then Throw New Exception("er_nocontocoge_banca_" & If(TestataSEPA.Banca, "").Trim)
                    Conto = FunzAnagCoge.RecuperaConto(DBDataRead, If(BancaAziendaPW.ContoCoge, "").Trim, False)
                    If If(Conto.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & If(BancaAziendaPW.ContoCoge, "").Trim)

                    ' Posts the whole group total, in the group's currency, against the bank's
                    ' ledger account in the prima nota section, linked to payment header Chiave.
                    If Not FunzCont.PegasoWeb_InserisciPagamento(DBData, DBDataTran, DBDataRead,
                                                                 TestataSEPA.Data, DataReg,
                                                                 CausaleCont.NumDocDef, If(PagaDaSepa.Valuta, "").Trim, PagaDaSepa.Totale,
                                                                 If(Conto.Codice, "").Trim, CausaleCont.DescRigaDefCont, FunzioniScadenziari.TipoScadenziario.Fornitore,
                                                                 Chiave, "B", If(CausaleCont.Codice, "").Trim, 0, "", 0D, "", "", "", "", 0D, "", False,
                                                                 FunzioniContabilita.SezRegistrazione.PrimaNota) Then
                        Throw New Exception("er_PegasoWeb_InserisciPagamento")
                    End If
                End If
            Next
            '-- metto pagato su "dt_scad_sepa"
            Dim MyPar1 As New Specialized.StringCollection
            MyPar1.Add("CHIAVE=" & TestataSEPA.Chiave)
            ' Exactly one row must be flagged; otherwise the call fails, even though the payments
            ' above were already written inside the transaction.
            If Utility.SetFlag(DBData, DBDataTran, "dt_scad_sepa", True, "PAGATO", MyPar1) <> 1 Then Throw New Exception("er_SetFlag PAGATO dt_scad_sepa " & TestataSEPA.Chiave)

            DBAzienda.Close()

            Return True
        Catch ex As Exception
            ' Errors are logged with the current user and turned into False; DBDataTran is never
            ' committed or rolled back here.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens the company and data connections from the login strings, delegates to the overload
    ''' that takes them, and returns that overload's string, or an empty string on any failure; the
    ''' ByRef total and error fields are passed straight through to it.
    ''' </summary>
    Public Function GeneraFileDistintaSEPA_Pagamento(ByVal Banca As String, ByVal Data As Integer, ByVal ListaScad As String,
                                                     ByRef TotaleTransazioni As Decimal, ByRef Errore As String, ByRef ParametroErrore As String, ByVal ModRagg As FunzioniScadenziari.ModalitaRaggruppamentoScad) As String
        Dim DBAzienda As New OdbcConnection
        Dim DBData As New OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBData.ConnectionString = Login.DBString
            DBAzienda.Open()
            DBData.Open()

            Dim RitStr As String = ""
            RitStr = GeneraFileDistintaSEPA_Pagamento(DBAzienda, DBData, Banca, Data, ListaScad, TotaleTransazioni, Errore, ParametroErrore, ModRagg)
            ' An empty result counts as a failure, so it is logged and an empty string is
            ' returned.
            If If(RitStr, "").Trim = "" Then Throw New Exception("er_GeneraFileDistintaSEPA_Pagamento_" & Banca & "_" & Data)

            DBAzienda.Close()
            DBData.Close()
            Return RitStr
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Closes whichever connection is still open, including when opening the second one
            ' failed.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
