' Copies one supplier record from the AS400 side into the target database. The current row of the
' open reader supplies the master data, which is written as a FORNITORE element with its
' document-import rules, a shipping address and a financial-parameter record. Discount rows for
' the supplier are read separately through the AS400 connection, then matched to entries in
' dt_scoinc or added there, and the resulting code is stored on the financial parameters. All
' writes use the caller's connection and transaction, while the nation and currency lookups use
' the separate read connection. Any failure is logged and reported as False rather than raised.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' DBRead must already be positioned on the supplier row. CodFornitorePW is the target code
    ''' used by every insert, and HashNazioni maps the trimmed AS400 nation code to an object whose
    ''' Codice is the target nation. Returns True only when every step succeeds.
    ''' </summary>
    Private Function Torravex_ImportazioneFornitoriASPW_Inserisci(ByRef DBAS400 As OdbcConnection _
                                                              , ByRef DBData As OdbcConnection _
                                                              , ByRef DBDataTran As OdbcTransaction _
                                                              , ByRef dbDataRead As OdbcConnection _
                                                              , ByRef DBRead As IDataReader _
                                                              , ByVal CodFornitoreAS As String _
                                                              , ByVal CodFornitorePW As String _
                                                              , ByVal HashNazioni As Hashtable _
                                                              , ByVal ChiaveTask As Integer _
                                                              , ByVal CodiceTask As String) As Boolean
        Try

            Dim FunzioniAnag As New FunzioniAnagrafiche(Me.Login)
            Dim FunzioniElem As New FunzioniElementi(Me.Login)

            Dim ComandoData As OdbcCommand = Nothing


            'Tende all'indirizzo di fatturazione del soggetto
            Dim CodiceNazione As Integer = 82

            ' Concatenating with "" turns a DBNull column into an empty string before trimming. A
            ' nation code missing from HashNazioni keeps the default 82.
            If HashNazioni.ContainsKey((DBRead("CDNAZ") & "").ToString.Trim) Then CodiceNazione = HashNazioni((DBRead("CDNAZ") & "").ToString.Trim).Codice

            Dim NazioneHead As FunzioniAnagrafiche.Nazione = FunzioniAnag.RecuperaNazione(dbDataRead, CodiceNazione)
            ' A nation with a code of zero or less is treated as not found and aborts the import.
            If NazioneHead.Codice <= 0 Then Throw New Exception("er_RecuperaNazione")

            Dim LinguaHead As String = NazioneHead.CodiceLingua

            'Recupero la valuta di default
            Dim CodiceValutaFornitore As String = Torravex_CalcolaValuta(dbDataRead, Nothing, (DBRead("CDVAL") & "").ToString.Trim, ChiaveTask, CodiceTask)

            'Head
            If Not FunzioniElem.InserisciElemento(DBData, DBDataTran, CodFornitorePW, "FORNITORE", (DBRead("CDFOR") & "").ToString.Trim, CodFornitorePW _
                                    , (DBRead("RASFO") & "").ToString.Trim & " " & (DBRead("RASF2") & "").ToString.Trim, (DBRead("CPAIV") & "").ToString.Trim, (DBRead("CDFIS") & "").ToString.Trim, (DBRead("PEFIG") & "").ToString.Trim _
                                    , LinguaHead, CodiceNazione, "", CodiceValutaFornitore, "", "", "", "", "", "", "", "", (DBRead("CDRIF") & "").ToString.Trim, (DBRead("ATA19") & "").trim, "", "") Then Throw New Exception("er_InserisciElemento")
            ' This runs only after the element insert returned True. A False from either call
            ' aborts the whole supplier.
            If Not FunzioniElem.InserisciRegoleImportazioneDoc(DBData, DBDataTran, Login.Azienda, CodFornitorePW, True, "") Then Throw New Exception("er_InserisciRegoleImportazioneDoc")

            'Indirizzo spedizione
            Dim IndirizzoSplitted As String = ""
            Dim CivicoSplitted As String = ""
            ' Splits the single AS400 address field into street and house number through the two
            ' ByRef strings.
            Call Torravex_CalcolaIndirizzoCivico((DBRead("INDFO") & "").ToString.Trim, IndirizzoSplitted, CivicoSplitted, ChiaveTask, CodiceTask)
            ' The address insert returns a number, and zero or less counts as failure.
            If FunzioniElem.InserisciIndirizzo(DBData, DBDataTran, CodFornitorePW, "", IndirizzoSplitted, CivicoSplitted, (DBRead("LOCFO") & "").ToString.Trim _
                    , (DBRead("PROFO") & "").ToString.Trim, (DBRead("CAPFO") & "").ToString.Trim, CodiceNazione, (DBRead("NTEFO") & "").ToString.Trim, (DBRead("FAXFO") & "").ToString.Trim, "", "" _
                    , "S", (DBRead("INEFO") & "").ToString.Trim, "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") <= 0 Then Throw New Exception("er_Importa_ANFO200F")

            Dim CodScontoCasa As String = ""
            Dim FoPric As Decimal = 0
            Dim MyQuery As String

            ' Reads only rows with an empty FOCLIN for the AS400 supplier code, and the loop below
            ' handles each row found.
            MyQuery = "SELECT * FROM COMVIP_DAT.ANFDA00F WHERE FOCLIN='' AND FOCDFO=?"
            Dim da As New OdbcDataAdapter(MyQuery, DBAS400)
            da.SelectCommand.Parameters.AddWithValue("FOCDFO", (DBRead("CDFOR") & "").ToString.Trim)
            Dim dt As New DataTable
            da.Fill(dt)
            da.SelectCommand.Dispose()
            da.Dispose()
            For Each rw As DataRow In dt.Rows
                MyQuery = "SELECT CODICE FROM dt_scoinc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
                ' Values are rounded to 6 decimals, and any decimal comma from the current culture
                ' is replaced by a dot so the SQL reads them as numbers, e.g. 12,5 becomes 12.5.
                ' The discounts FOPER1 to FOPER4 and FOPER6 are negated and compared with SCONTO1
                ' to SCONTO5, while the markup FOPRIC is compared as is. DITTA matches the current
                ' company or an empty one.
                MyQuery = MyQuery & " PERCRICARICO=" & Math.Round(Decimal.Parse(rw("FOPRIC")), 6).ToString.Replace(",", ".")
                MyQuery = MyQuery & " AND SCONTO1=" & Math.Round(Decimal.Parse(-rw("FOPER1")), 6).ToString.Replace(",", ".")
                MyQuery = MyQuery & " AND SCONTO2=" & Math.Round(Decimal.Parse(-rw("FOPER2")), 6).ToString.Replace(",", ".")
                MyQuery = MyQuery & " AND SCONTO3=" & Math.Round(Decimal.Parse(-rw("FOPER3")), 6).ToString.Replace(",", ".")
                MyQuery = MyQuery & " AND SCONTO4=" & Math.Round(Decimal.Parse(-rw("FOPER4")), 6).ToString.Replace(",", ".")
                MyQuery = MyQuery & " AND SCONTO5=" & Math.Round(Decimal.Parse(-rw("FOPER6")), 6).ToString.Replace(",", ".")
                ComandoData = New OdbcCommand(MyQuery, DBData, DBDataTran)
                ComandoData.Parameters.AddWithValue("DITTA", Login.Azienda)
                ' ExecuteScalar gives Nothing or DBNull when no row matches, and & "" turns both
                ' into an empty string.
                CodScontoCasa = ComandoData.ExecuteScalar & ""
                ComandoData.Dispose()
                If (CodScontoCasa & "").Trim = "" Then
                    Dim MaxCodScor As Integer = 1
                    'cerco ultimo codice
                    MyQuery = "SELECT MAX(CAST(REPLACE(CODICE,'Sc','') AS SIGNED INTEGER)) FROM dt_scoinc"
                    ComandoData = New OdbcCommand(MyQuery, DBData, DBDataTran)
                    Dim ris As String = ComandoData.ExecuteScalar & ""
                    ComandoData.Dispose()
                    If ris <> "" Then
                        MaxCodScor = Integer.Parse(ris) + 1
                    End If
                    ' E.g. a highest existing code of Sc041 gives MaxCodScor 42 and the new code
                    ' Sc042. Numbers above 999 simply grow past three digits.
                    Dim CodiceScontoCasa As String = "Sc" & MaxCodScor.ToString.PadLeft(3, "0"c)
                    Dim DescScontoCasa As String = "Sc "
                    ' The description lists each discount with its positive sign, but only when
                    ' its integer part is non-zero. A value such as 0.5 is therefore left out of
                    ' the text, though it is still stored in the row.
                    If Math.Truncate(Decimal.Parse(rw("FOPER1"))) <> Decimal.Zero Then DescScontoCasa &= Math.Round(Decimal.Parse(rw("FOPER1")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(rw("FOPER2"))) <> Decimal.Zero Then DescScontoCasa &= " " & Math.Round(Decimal.Parse(rw("FOPER2")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(rw("FOPER3"))) <> Decimal.Zero Then DescScontoCasa &= " " & Math.Round(Decimal.Parse(rw("FOPER3")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(rw("FOPER4"))) <> Decimal.Zero Then DescScontoCasa &= " " & Math.Round(Decimal.Parse(rw("FOPER4")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(rw("FOPER6"))) <> Decimal.Zero Then DescScontoCasa &= " " & Math.Round(Decimal.Parse(rw("FOPER6")), 6) & "%"
                    If Math.Truncate(Decimal.Parse(rw("FOPRIC"))) <> Decimal.Zero Then DescScontoCasa &= " Ric." & Math.Round(Decimal.Parse(rw("FOPRIC")), 6) & "%"
                    ' The new row stores the same negated discounts and markup used in the lookup
                    ' above, so a later supplier with identical values finds and reuses it.
                    MyQuery = "INSERT INTO dt_scoinc (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CODICE,DESCRIZIONE,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,PERCRICARICO) VALUES "
                    MyQuery = MyQuery & "('',?,0,'','','','',?,?,"
                    MyQuery = MyQuery & Math.Round(Decimal.Parse(-rw("FOPER1")), 6).ToString.Replace(",", ".") & " ,"
                    MyQuery = MyQuery & Math.Round(Decimal.Parse(-rw("FOPER2")), 6).ToString.Replace(",", ".") & " ,"
                    MyQuery = MyQuery & Math.Round(Decimal.Parse(-rw("FOPER3")), 6).ToString.Replace(",", ".") & " ,"
                    MyQuery = MyQuery & Math.Round(Decimal.Parse(-rw("FOPER4")), 6).ToString.Replace(",", ".") & " ,"
                    MyQuery = MyQuery & Math.Round(Decimal.Parse(-rw("FOPER6")), 6).ToString.Replace(",", ".") & " ,"
                    MyQuery = MyQuery & Math.Round(Decimal.Parse(rw("FOPRIC")), 6).ToString.Replace(",", ".") & " )"
                    ComandoData = New OdbcCommand(MyQuery, DBData, DBDataTran)
                    ComandoData.Parameters.AddWithValue("DITTA", Login.Azienda)
                    ComandoData.Parameters.AddWithValue("CODICE", CodiceScontoCasa)
                    ComandoData.Parameters.AddWithValue("DESCRIZIONE", DescScontoCasa)
                    If ComandoData.ExecuteNonQuery <= 0 Then Throw New Exception("er_insert dt_scoinc " & DescScontoCasa)
                    ComandoData.Dispose()
                    ' With several discount rows, the code from the last row is the one passed to
                    ' the financial parameters.
                    CodScontoCasa = CodiceScontoCasa
                End If
                FoPric = rw("FOPRIC")
            Next

            'Parametri finanziari del Fornitore
            Dim Bm As New FunzioniElementi.BloccoMovimento(0, 0)

            ' Only the discount code and the default due-date mode are given real values here. A
            ' positive return value is treated as failure.
            If Not FunzioniElem.InserisciParametroFinanziario(DBData, DBDataTran _
                                         , "FORNITORE", CodFornitorePW, "", FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag _
                                         , "", "", "", 0, "", "", "", CodScontoCasa, "", "" _
                                         , "", 0, False, 0, False, 0, False, "", "", "", False, Bm, Bm, Bm, Bm, Bm, Bm, Bm, Bm, Bm, Bm, Bm, Bm, Bm, Bm _
                                         , 0, 0, "", "", "", "", FunzioniElementi.FattCentralizzata.NonCentralizzata, "", 0, "", 0, FunzioniElementi.TipoLiquidazioniProvv.Nessuno _
                                         , "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False _
                                         , False, FunzioniElementi.PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "" _
                                         , FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0 _
                                         , FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce, "", False, "", "", "", "", "", "" _
                                         , FunzioniAnagrafiche.Priorita.NonImpostata, "", False) > 0 Then Throw New Exception("er_InserisciParametroFinanziario")

            Return True

        Catch ex As Exception

            ' The error is logged and printed. When ChiaveTask is 0 the run waits for Enter, while
            ' a run with a non-zero ChiaveTask continues at once. The caller's transaction is not
            ' touched here.
            Call Utility.LogRecord(ex, "Elrelin_ImportazioneAS400") : Console.WriteLine(ex.Message) : If ChiaveTask = 0 Then Console.ReadLine()
            Return False

        End Try

    End Function

End Class
