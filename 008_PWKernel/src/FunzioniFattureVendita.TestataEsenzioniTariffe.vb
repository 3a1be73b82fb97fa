' Deletes a sales invoice with its dependent rows, and rebuilds its derived data: customs-tariff
' totals, CONAI exemption rows, package counts and the values of rows priced as a share of the
' invoice. Every method runs its SQL on the connection and transaction it is given, catches any
' exception, logs it with Utility.LogRecord and returns False or Nothing, so the caller decides
' whether to roll back. The deletion throws a coded message at the first failing step, so the log
' names that step. The two header-update overloads wrap the transactional work: one supplies
' connection and transaction through FvInTransazione, the other opens a separate read connection
' and closes it afterwards.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ' Header recalculation with its own connections and transaction.
    Public Function AggiornaTestataFatturaVendita(ByVal ChiaveFattura As Integer, Optional ByVal aggFlagStampato As Boolean = True, Optional ByVal AzioneProvenienza As String = "",
                                                  Optional ByVal aggTariffaDogan As Boolean = True, Optional ByVal AggiornaConai As Boolean = True, Optional ByVal RicalcolaPesiColli As Boolean = False, Optional ByVal AggiornaDatiCoan As Boolean = True) As Boolean
        ' The lambda hands the connection and transaction that FvInTransazione supplies to the
        ' overload below, and its Boolean becomes the result.
        Return FvInTransazione(Function(Cn, Tr) AggiornaTestataFatturaVendita(Cn, Tr, ChiaveFattura, aggFlagStampato, AzioneProvenienza, aggTariffaDogan, AggiornaConai, RicalcolaPesiColli, AggiornaDatiCoan))
    End Function

    ' Header recalculation in the caller's transaction, reading master data on a connection of its own.
    Public Function AggiornaTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, Optional ByVal aggFlagStampato As Boolean = True, Optional ByVal AzioneProvenienza As String = "",
                                                  Optional ByVal aggTariffaDogan As Boolean = True, Optional ByVal AggiornaConai As Boolean = True, Optional ByVal RicalcolaPesiColli As Boolean = False, Optional ByVal AggiornaDatiCoan As Boolean = True) As Boolean
        ' The read connection is a second one, opened for this call only, and the Finally closes
        ' it whether the update succeeds, fails or throws.
        Dim Lettura As OdbcConnection = Nothing
        Try
            Lettura = FvConnessione()
            ' Delegates to the overload that also takes the read connection, keeping the caller's
            ' connection and transaction for the writes.
            Return AggiornaTestataFatturaVendita(DBdata, DBdataTran, Lettura, ChiaveFattura, aggFlagStampato, AzioneProvenienza, aggTariffaDogan, AggiornaConai, RicalcolaPesiColli, AggiornaDatiCoan)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Lettura IsNot Nothing Then Lettura.Close()
        End Try
    End Function

    ' Deletes a sales invoice with its rows, notes, instalments, attachments and accounting data.
    Public Function EliminaFatturaVendita(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try
            ' The license check comes before any read, so without a valid license nothing is
            ' deleted.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim Fatt As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            ' A header with key 0 or less is treated as not found.
            If Fatt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
            ' An invoice already sent to the ledger is refused before any row is touched.
            If Fatt.SentContabilita Then Throw New Exception("er_FatturaContabilizzata_" & ChiaveFattura)
            Dim Righe As ArrayList = RecuperaRigheFatturaVendita(DBdata, DBdataTran, ChiaveFattura, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A row list of Nothing is an error, whereas an empty list just skips the loop.
            If Righe Is Nothing Then Throw New Exception("er_RecuperaRigheFatturaVendita_" & ChiaveFattura)
            For Each Riga As RigaFattura In Righe
                ' Rows are deleted one at a time, with the read connection passed along; the first
                ' failure aborts the whole deletion.
                If Not EliminaRigaFatturaVendita(DBdataRead, DBdata, DBdataTran, Riga, False, True, True, False) Then Throw New Exception("er_EliminaRigaFatturaVendita_" & Riga.Chiave)
            Next
            ' Unlike the rows, a note list of Nothing is replaced by an empty list and so counts
            ' as no notes.
            For Each N As FunzioniCommenti.Nota In If(RecuperaNoteTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura), New ArrayList)
                If Not EliminaNotaTestataFatturaVendita(DBdata, DBdataTran, N.Chiave, False) Then Throw New Exception("er_EliminaNotaTestataFatturaVendita_" & N.Chiave)
            Next
            For Each R As DataRow In FvTabella(DBdata, DBdataTran, "SELECT CHIAVE FROM dt_fatven_all WHERE CHIAVEFATTURA=?", ChiaveFattura).Rows
                ' Attachments are removed through EliminaAllegato, which also receives the archive
                ' connection and its transaction.
                If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, R("CHIAVE").ToString) Then Throw New Exception("er_EliminaAllegato_" & R("CHIAVE").ToString)
            Next
            If Not EliminaScadenzeFattura(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaScadenzeFattura_" & ChiaveFattura)
            If Not EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaTariffaDoganaleDaKFattura_" & ChiaveFattura)
            If Not EliminaRateoRiscontroDaKFatt(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaRateoRiscontroDaKFatt_" & ChiaveFattura)
            If Not EliminaRigheEsenzioneDaChiaveFattura(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaRigheEsenzioneDaChiaveFattura_" & ChiaveFattura)
            If Not calcDatiCOGEFatVen_DeleteDati(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_calcDatiCOGEFatVen_DeleteDati_" & ChiaveFattura)
            ' These deletes do not check their row counts, so an invoice with no analytic, deposit
            ' or address rows passes.
            For Each Sql As String In {"DELETE FROM dt_fatven_coan WHERE KFATTURA=?", "DELETE FROM dt_fatven_acco WHERE CHIAVEFATTURA=?", "DELETE FROM dt_fatven_indi WHERE CHIAVEFATTURA=?"}
                FvCmd(DBdata, DBdataTran, Sql, ChiaveFattura).ExecuteNonQuery()
            Next
            ' The header goes last, after every dependent table has been cleared, and must delete
            ' exactly one row.
            If FvCmd(DBdata, DBdataTran, "DELETE FROM dt_fatven_head WHERE CHIAVE=?", ChiaveFattura).ExecuteNonQuery <> 1 Then Throw New Exception("er_DELETE_dt_fatven_head_" & ChiaveFattura)
            Return True
        Catch ex As Exception
            ' Deletions already executed in DBdataTran are not undone here; the owner of the
            ' transaction must roll it back when False is returned.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaScadenzaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScadenza As Integer) As Boolean
        Try
            ' True only when exactly one instalment is deleted; an unknown key returns False
            ' without anything being logged.
            Return FvCmd(DBdata, DBdataTran, "DELETE FROM dt_fatven_scad WHERE CHIAVE=?", ChiaveScadenza).ExecuteNonQuery = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            ' Same rule as the instalment delete: exactly one row, otherwise False.
            Return FvCmd(DBdata, DBdataTran, "DELETE FROM dt_fatven_rows_ref WHERE CHIAVE=?", ChiaveReferenza).ExecuteNonQuery = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Stores on the header the exempt total now counted against the VAT exemption declaration.
    Private Function ImpostaTotEsenzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Fattura As TestataFatturaVendita, ByVal TotEsenzione As Decimal) As Boolean
        Try
            ' Math.Round on a Decimal with two digits rounds half to even, so 10.125 is stored as
            ' 10.12. The user name is concatenated with "" so a Nothing user becomes an empty
            ' string.
            Return FvCmd(DBdata, DBdataTran, "UPDATE dt_fatven_head SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,TOTESENZIONE=? WHERE CHIAVE=?", Login.Utente & "", Math.Round(TotEsenzione, 2), Fattura.Chiave).ExecuteNonQuery = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Packages of an invoice row: the quantity of its packaging rows without a component code.
    Public Function AggiornaColliRigaFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim Colli As Decimal = 0
            ' A packaging list of Nothing makes the For Each throw, which is caught and yields
            ' False.
            For Each I As ImballoRigaFattura In RecuperaImballiRigaFattura(DBdata, DBdataTran, ChiaveRiga)
                ' Example: packaging rows of 3 and 2 with a blank component and one of 5 with a
                ' component code give COLLI = 5.
                If (I.CodiceComponente & "").Trim = "" Then Colli += I.QuantitaImballi
            Next
            ' COLLI is overwritten, not added to, so the method can be rerun.
            Return FvCmd(DBdata, DBdataTran, "UPDATE dt_fatven_rows SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,COLLI=? WHERE CHIAVE=?", Login.Utente & "", Colli, ChiaveRiga).ExecuteNonQuery = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' True when no other invoice of the company (other than ChiaveEsclusa) carries this number.
    Public Function ControllaNumeroFatturaVenditaUnivoco(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NumeroFattura As String, ByVal ChiaveEsclusa As Integer) As Boolean
        Try
            ' Counts non-cancelled headers of the current company, or with no company, that carry
            ' the trimmed number under another key. Any error returns False, so a failed check
            ' reads as "not unique".
            Return CInt(FvCmd(DBData, DBDataTran, "SELECT COUNT(*) FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND NUMEROFATTURA=? AND CHIAVE<>?",
                                Login.Azienda & "", (NumeroFattura & "").Trim, ChiaveEsclusa).ExecuteScalar) = 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RecuperaRigheTariffaDaKFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList
            ' Rows with a blank company are included as well. The result is Nothing on error and
            ' an empty list when the invoice has no tariff rows.
            For Each R As DataRow In FvTabella(DBdata, DBdataTran, "SELECT * FROM dt_fatven_tarif WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEFATTURA=? ORDER BY CHIAVE", Login.Azienda & "", KFattura).Rows
                Lista.Add(New TariffaDoganaleFtve With {.Chiave = FvD(R, "CHIAVE"), .ChiaveFattura = FvD(R, "CHIAVEFATTURA"), .CodiceTariffa = FvS(R, "CODICETARIFFA"), .Valuta = FvS(R, "VALUTA"), .MadeIn = FvS(R, "MADEIN"),
                          .Qta = FvD(R, "QTA"), .PesoNetto = FvD(R, "PESONETTO"), .PesoLordo = FvD(R, "PESOLORDO"), .ValoreMerc = FvD(R, "VALOREMERC"), .ValoreAgg = FvD(R, "VALOREAGG"), .VaTot = FvD(R, "VATOT"),
                          .Cambio = FvD(R, "CAMBIO"), .ValoreMercVA = FvD(R, "VALOREMERCVA"), .ValoreAggVa = FvD(R, "VALOREAGGVA"), .VaTotVA = FvD(R, "VATOTVA")})
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' Rebuilds dt_fatven_tarif: one row per customs tariff and origin, with quantity, weight and values of the invoice rows.
    Private Function RicalcolaTariffaDoganale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DbDataRead As OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean
        Try
            ' Existing tariff rows are deleted first, so repeated recalculations never duplicate
            ' them.
            If Not EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaTariffaDoganaleDaKFattura_" & ChiaveFattura)
            ' Example: two rows with tariff X and origin IT, quantities 3 and 2, VATOT 100 with a
            ' payment discount of 5 and VATOT 50 with none, give one group with QTA 5 and VATOT
            ' 145. Rows with an empty or NULL tariff are skipped, and currency and exchange rate
            ' are each the group's MAX.
            Dim Sql As String = "SELECT TARIFFADOGANALE,MADEIN,MAX(VALUTA) AS VALUTA,MAX(CAMBIO) AS CAMBIO,SUM(QUANTITA) AS QTA,SUM(PESO) AS PESO,SUM(VATOT-VASCONTOPAG) AS VATOT,SUM(VATOTVA-VASCONTOPAGVA) AS VATOTVA" &
                " FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVEFATTURA=? AND TARIFFADOGANALE<>'' GROUP BY TARIFFADOGANALE,MADEIN"
            For Each R As DataRow In FvTabella(DBdata, DBdataTran, Sql, Login.Azienda & "", ChiaveFattura).Rows
                Dim Ins As String = "INSERT INTO dt_fatven_tarif (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEFATTURA,CODICETARIFFA,VALUTA,MADEIN,QTA,PESONETTO,PESOLORDO,VALOREMERC,VALOREAGG,VATOT,CAMBIO,VALOREMERCVA,VALOREAGGVA,VATOTVA)" &
                    " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_tarif AS NEWK),?,?,?,?,?,?,?,?,0,?,?,?,0,?)"
                If FvCmd(DBdata, DBdataTran, Ins, Login.SessionID & "", Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", ChiaveFattura, FvS(R, "TARIFFADOGANALE"), FvS(R, "VALUTA"), FvS(R, "MADEIN"),
                         FvD(R, "QTA"), FvD(R, "PESO"), FvD(R, "PESO"), FvD(R, "VATOT"), FvD(R, "VATOT"), FvD(R, "CAMBIO"), FvD(R, "VATOTVA"), FvD(R, "VATOTVA")).ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_fatven_tarif")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' CONAI exemption rows of the invoice: one per row marked exempt whose product carries a CONAI weight.
    Private Function RicalcolaEsenzioneConai(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DbDataRead As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByVal Causale As FunzioniAnagrafiche.CausaleVendita) As Boolean
        Try
            ' Existing exemption rows of the invoice are deleted first, so the rebuild starts from
            ' none.
            If Not EliminaRigheEsenzioneDaChiaveFattura(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaRigheEsenzioneDaChiaveFattura_" & ChiaveFattura)
            Dim FP As New FunzioniProdotti(Login)
            For Each Riga As RigaFattura In RecuperaRigheFatturaVendita(DBdata, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' Only rows flagged EsenteConai and carrying a product code can produce an
                ' exemption.
                If Not Riga.EsenteConai OrElse (Riga.Prodotto & "").Trim = "" Then Continue For
                ' The product is read on the read connection, outside the write transaction.
                Dim P As FunzioniProdotti.Prodotto = FP.PrelevaProdotto(DbDataRead, Riga.Prodotto, False, False)
                ' Products not used for the CONAI calculation, or with zero CONAI weight, add no
                ' row.
                If Not P.UsaXCalcConai OrElse P.PesoConai = 0 Then Continue For
                ' The exemption is 100% and its weight is PesoConai times quantity, e.g. 0.2 × 50
                ' = 10. The net value is VaTotVa less VaScontoPagVa, and a returned key of 0 or
                ' less counts as a failed insert.
                If InserisciRigaEsenzCONAI(DBdata, DBdataTran, ChiaveFattura, Riga.Chiave, Cliente.Codice, P.CategConai & "", 100D, P.PesoConai * Riga.Quantita, Riga.VaTotVa - Riga.VaScontoPagVa, Riga.VaTotVa, "", Riga.Cambio, Riga.VaTot) <= 0 Then Throw New Exception("er_InserisciRigaEsenzCONAI_" & Riga.Chiave)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Rows whose value is a share (ProporzionaValoreSuFatt %) of the invoice get their value from the other rows' total.
    Public Function RiproprozionaSpeseInFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TestataFatt As TestataFatturaVendita, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            Dim Righe As ArrayList = RecuperaRigheFatturaVendita(DBdata, DBdataTran, TestataFatt.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' Base and BaseVa are computed once, before any update, so a share written to one row
            ' never feeds the share of another.
            Dim Base As Decimal = 0, BaseVa As Decimal = 0
            For Each R As RigaFattura In Righe
                ' Both additions belong to the single-line If. Rows that are themselves shares,
                ' and gift rows, stay out of the base so shares do not compound.
                If R.ProporzionaValoreSuFatt = 0 AndAlso Not R.Omaggio Then Base += R.VaTot : BaseVa += R.VaTotVa
            Next
            Dim Cambiate As Boolean = False
            For Each R As RigaFattura In Righe
                If R.ProporzionaValoreSuFatt = 0 Then Continue For
                ' Example: a base of 1,250.00 and a share of 4 give 50.00. Ties round away from
                ' zero, so 12.345 becomes 12.35.
                Dim VaTot As Decimal = Math.Round(Base * R.ProporzionaValoreSuFatt / 100, 2, MidpointRounding.AwayFromZero)
                Dim VaTotVa As Decimal = Math.Round(BaseVa * R.ProporzionaValoreSuFatt / 100, 2, MidpointRounding.AwayFromZero)
                ' A quantity of 0 is treated as 1, so the unit price equals the total and the
                ' division cannot fail.
                Dim Q As Decimal = If(R.Quantita = 0, 1D, R.Quantita)
                ' PREZZO is VaTot / Q and PREZZOVALAZIENDA is VaTotVa / Q, each rounded to 6
                ' decimals: a total of 50.00 over 2 units gives 25.000000. Anything other than one
                ' updated row aborts.
                If FvCmd(DBdata, DBdataTran, "UPDATE dt_fatven_rows SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PREZZO=?,PREZZOVALAZIENDA=?,VATOT=?,VATOTVA=? WHERE CHIAVE=?", Login.Utente & "",
                         Math.Round(VaTot / Q, 6), Math.Round(VaTotVa / Q, 6), VaTot, VaTotVa, R.Chiave).ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE_dt_fatven_rows_" & R.Chiave)
                ' The payment discount of the row is recalculated from the new totals only when
                ' the header carries a nonzero discount.
                If TestataFatt.ScontoPagamento <> 0 AndAlso Not RicalcolaScontoPagamentoRigaFatturaVendita(DBdata, DBdataTran, R.Chiave, R.TipoRiga, R.Prodotto, VaTot, VaTotVa, TestataFatt.ScontoPagamento, TestataFatt.tipoScontoPag, R.Omaggio) Then Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaVendita_" & R.Chiave)
                Cambiate = True
            Next
            ' The header is recalculated only when some row changed and the caller asked for it.
            ' That call goes through the overload that opens its own read connection.
            If Cambiate AndAlso AggiornaTestata AndAlso Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, TestataFatt.Chiave, True, "riproporzionaspese", True, True, False, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & TestataFatt.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
