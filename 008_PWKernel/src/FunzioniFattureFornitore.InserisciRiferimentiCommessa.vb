' Supplier-invoice row handling, working on job records and the dt_fatfor_rows table through ODBC.
' InserisciRiferimentiCommessa ties an invoice row to a job. It resolves the parent key, then
' either adds the quantity to the product's existing detail row or inserts a new one. After that
' it creates a request and a link record pointing back to the invoice header and row.
' InserisciRigaFatturaFornitore_Dati writes one invoice row and returns its key. The private
' functions run on the caller's connection and transaction and report failure by return value
' after logging, so the caller must check the result and roll back. ModificaRigaFatturaFornitore
' supplies that connection and transaction for the overload that takes them.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Web
Imports System.Math
Imports PWKernel.FunzioniDateTime

Partial Public Class FunzioniFattureFornitore

#Region "Funzioni private"

    ''' <summary>
    ''' Returns True both when there is nothing to do (mode NonCreare or a blank job code) and when
    ''' every step succeeded. It returns False after logging on any failure and never rolls back
    ''' itself, because the transaction belongs to the caller.
    ''' </summary>
    Private Function InserisciRiferimentiCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal ObjProdotto As FunzioniProdotti.Prodotto, ByVal CodiceCommessa As String, ByVal ChiaveStazione As Integer, ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa, ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal ObjFatFor As TestataFatturaFornitore) As Boolean
        Try
            Dim cCommessa As New PWKernel.FunzioniCommessa(Login)
            Dim cRichieste As New PWKernel.FunzioniRichieste(Login)

            ' Concatenating "" before Trim lets a Nothing job code count as blank instead of
            ' raising an error.
            If CreaComponenteInCommessa <> FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare AndAlso (CodiceCommessa & "").Trim <> "" Then
                Dim MyLinCosto As String = ""
                ' The cost line comes from the company parameter LINEAACQUISTODEFAULT only when
                ' the key exists and is non-blank. Otherwise an empty string reaches the link
                ' record written further down.
                If Login.ParametriAziendali.ContainsKey("LINEAACQUISTODEFAULT") AndAlso (Login.ParametriAziendali("LINEAACQUISTODEFAULT") & "").trim <> "" Then MyLinCosto = Login.ParametriAziendali("LINEAACQUISTODEFAULT")
                Dim ChiaveCommes As Integer = 0
                Dim ChiaveStazioneStr As String = ""

                Dim sSQL As String = ""
                Dim cmdMyCommand As OdbcCommand = Nothing
                ' In CreaComponente mode the station key itself becomes the parent. For example,
                ' 12 gives "12", while 0 or a negative value gives "", which means top-level rows.
                If CreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaComponente Then
                    ChiaveStazioneStr = If(ChiaveStazione > 0, ChiaveStazione, "")
                Else
                    ' In every other mode the parent is an existing detail row of the job under
                    ' the station. It is the AGGIUNTIVI row for CreaAggiuntivo or the ANTICIPI row
                    ' for CreaAnticipi. Any other mode adds no product filter.
                    sSQL = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICECOMMESSA='" & Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "'"
                    If ChiaveStazione > 0 Then
                        sSQL = sSQL & " AND CHIAVEPADRE='" & Utility.ValidateString(ChiaveStazione, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "'"
                    Else
                        ' A station key of 0 or less matches rows whose CHIAVEPADRE is empty,
                        ' meaning the job's top level.
                        sSQL = sSQL & " AND CHIAVEPADRE=''"
                    End If
                    Select Case CreaComponenteInCommessa
                        Case FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAggiuntivo
                            sSQL = sSQL & " AND CODICEPRODOTTO='AGGIUNTIVI'"
                        Case FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAnticipi
                            sSQL = sSQL & " AND CODICEPRODOTTO='ANTICIPI'"
                    End Select
                    cmdMyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
                    Dim rec = cmdMyCommand.ExecuteScalar
                    ' A missing parent row aborts with an error code that names the job and
                    ' station. The Catch below turns that into False.
                    If rec Is Nothing OrElse rec Is DBNull.Value Then Throw New Exception("er_ChiaveStazioneXInserimento_Commessa_" & CodiceCommessa & "_ChiavePadre_" & ChiaveStazione)
                    ' The key is kept as text because CHIAVEPADRE is compared as a quoted string
                    ' in the next query.
                    ChiaveStazioneStr = Integer.Parse(rec)
                End If

                ' Looks for the product's existing detail row under the resolved parent. If
                ' several rows match, ExecuteScalar takes the key of the first one.
                sSQL = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICECOMMESSA='" & Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "'"
                sSQL = sSQL & " AND CHIAVEPADRE='" & Utility.ValidateString(If(ChiaveStazioneStr, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "'"
                sSQL = sSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(If(ObjProdotto.Codice, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "'"
                cmdMyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
                Dim rec2 = cmdMyCommand.ExecuteScalar
                ' When no row is found, ChiaveCommes stays 0, which selects the insert branch
                ' below.
                If Not rec2 Is Nothing AndAlso Not rec2 Is DBNull.Value Then ChiaveCommes = Integer.Parse(rec2)

                ' An existing row accumulates the quantity and keeps its Recupero flag. For
                ' example, 3 already on the row plus 2 from this invoice row updates the row to 5.
                If ChiaveCommes > 0 Then
                    Dim DettComm As FunzioniCommessa.DettaglioRigaCommessa = cCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveCommes)
                    If DettComm.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_Key_" & ChiaveCommes)
                    Dim Recupero As Boolean = DettComm.Recupero
                    Dim QtaSpostata As Double = DettComm.Quantita
                    ' The sum is computed in Double and then stored as Decimal before it is passed
                    ' on.
                    Dim QuantitaAgg As Decimal = QtaSpostata + Convert.ToDouble(Quantita)
                    If Not cCommessa.ModificaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveCommes, ObjProdotto.Codice, QuantitaAgg, Recupero) Then Throw New Exception("er_ModificaDettaglioRigaCommessa_KeyDettaglio_" & ChiaveCommes)
                Else
                    Dim chiave_rigacommes As Integer
                    ' A new detail row needs a job row to hang on. The query takes the first
                    ' dt_commes_rows row of the job whose product is not PROGETTAZIONE.
                    sSQL = "SELECT CHIAVE FROM dt_commes_rows WHERE CODICECOMMESSA='" & Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "' AND CODICEPRODOTTO<>'PROGETTAZIONE'"
                    cmdMyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
                    ' When no row matches, the Nothing result converts to 0 and the check below
                    ' throws.
                    chiave_rigacommes = cmdMyCommand.ExecuteScalar
                    If chiave_rigacommes <= 0 Then Throw New Exception("er_recuperorigacommessa_" & CodiceCommessa & "_CODICEPRODOTTO<>'PROGETTAZIONE'")
                    ' The new detail row starts with exactly the invoice quantity under the
                    ' resolved parent. Its returned key must be positive.
                    ChiaveCommes = cCommessa.InserisciDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa, chiave_rigacommes, ChiaveStazioneStr, ObjProdotto.Codice, Quantita, False, False, "")
                    If ChiaveCommes <= 0 Then Throw New Exception("er_InserisciDettaglioRigaCommessa_Commessa_" & CodiceCommessa)
                End If

                '-Verso commessa non prevedo impegni ma solo lavorazione. Quantita e Data Consegna di default.
                Dim _ChiaveRichiesta As Integer = cRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, ObjProdotto.Codice, UnitaMisura, Quantita, ChiaveCommes, CodiceCommessa, "Creata Aut. Da Fattura fornitore")
                ' The request is created for the product, unit and quantity and bound to the
                ' detail row key found or created above. A non-positive key means failure.
                If _ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiesta_Prodotto_" & ObjProdotto.Codice)
                ' The link record joins the request to the invoice header key and this invoice
                ' row, using the invoice date and the default cost line. The order and DDT
                ' references are zero or Indefinito/Normale.
                If Not cRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, _ChiaveRichiesta, 0, TelnoVan.TelnoVan.TipoOrdine.Indefinito, 0, Quantita, MyLinCosto, ObjFatFor.Data, 0, TelnoVan.TelnoVan.TipoDDT.Normale, 0, ObjFatFor.Chiave, TelnoVan.TelnoVan.TipoFattura.Normale, ChiaveRigaFattura) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_KeyRichiesta_" & _ChiaveRichiesta)


                'Recupero i dati della riga di commessa per il controllo finale
                Dim DettMagg As FunzioniCommessa.DettaglioRigaCommessa = cCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveCommes)
                ' The detail row is re-read as a final check. If it is missing, the function
                ' returns False even though earlier statements already ran, and only the caller's
                ' rollback undoes them.
                If DettMagg.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveCommes)

            End If

            Return True

        Catch Ex As Exception
            ' Every error is logged with the current user and reported only through the False
            ' result.
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' La procedura restituisce -1 in caso di errore
    ''' In caso di buon fine la procedura restituisce la chiave di dt_fatfor_rows
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="TipoElemento"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="UnitaMisura"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="Prezzo"></param>
    ''' <param name="PrezzoInValutaFattura"></param>
    ''' <param name="ChiaveFattura"></param>
    ''' <param name="NumeroFattura"></param>
    ''' <param name="DataFattura"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="TipoOrdine"></param>
    ''' <param name="ChiaveRigaOrdine"></param>
    ''' <param name="CodiceCommessa"></param>
    ''' <param name="Valuta"></param>
    ''' <param name="Cambio"></param>
    ''' <param name="CodiceIva"></param>
    ''' <param name="DescProdotto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InserisciRigaFatturaFornitore_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                        ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal PrezzoInValutaFattura As Double,
                                                        ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceCommessa As String,
                                                        ByVal Valuta As String, ByVal Cambio As Decimal, ByVal CodiceIva As String, ByVal DescProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo,
                                                        ByVal VaTot As Decimal, ByVal VaTotVA As Decimal,
                                                        ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal ContoStandard As String, ByVal Omaggio As Boolean, ByVal Magazzino As String, ByVal Kkit As Integer, ByVal CodRitenuta As String,
                                                        ByVal DataCompetenzaRiga As Integer, ByVal TariffaDoganale As String, ByVal Peso As Decimal, ByVal CodEnasarco As String, ByVal MadeIn As String, ByVal OriPrefEu As FunzioniProdotti.OriginePreferenziale) As Integer
        ' Returns the new row key, or -1 when the insert fails or any exception occurs.
        Try
            ' Description and subtotal rows are always stored with quantity 1, whatever the caller
            ' passed.
            If TipoRiga = TipoRigaCicloAttivo.Descrizione OrElse TipoRiga = TipoRigaCicloAttivo.SottoTotale Then
                Quantita = 1
            End If

            Dim cmdMyCommand As OdbcCommand
            Dim sSQL As String = "INSERT INTO dt_fatfor_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPOELEMENTO,CODICEELEMENTO,PRODOTTO,UM,QUANTITA,"
            sSQL = sSQL & "PREZZO,PREZZOINVALUTAFATTURA,DATACREAZIONE,CHIAVEFATTURA,NUMEROFATTURA,DATAFATTURA,CHIAVEDDT,CHIAVERIGADDT,CHIAVEORDINE,TIPOORDINE,CHIAVERIGAORDINE,CODICECOMMESSA,"
            sSQL = sSQL & "VALUTA,CAMBIO,CODICEIVA,DESCPRODOTTO,TIPORIGA,VATOT,VATOTVA,VOCEDICOSTO,CENTRODICOSTO,CONTOSTANDARD,OMAGGIO,MAGAZZINO,KKIT,CODRITENUTA,DATACOMPETENZARIGA,TARIFFADOGANALE,PESO,CODENASARCO,MADEIN,ORIPREFEU)"
            ' INUSE is 0 and USERINUSE holds the session ID. The session ID is also the filter
            ' used after the insert to read the new key back.
            sSQL = sSQL & " VALUES(0,'" & Login.SessionID & "','',"
            sSQL = sSQL & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "','',"
            ' The key is computed inside the INSERT as the current maximum plus one, or 1 on an
            ' empty table. For example, a maximum of 41 gives 42.
            sSQL = sSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_rows AS NEWK),"
            sSQL = sSQL & "'" & Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            ' Numbers are rounded to six decimals, and commas are replaced with dots so a
            ' comma-decimal culture still produces a valid SQL literal. For example, 1,5 becomes
            ' 1.5.
            sSQL = sSQL & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & Math.Round(PrezzoInValutaFattura, 6).ToString.Replace(",", ".") & ","
            ' The creation date is written as an eight-digit year-month-day integer taken from the
            ' local clock.
            sSQL = sSQL & DateTime.Now.ToString("yyyyMMdd") & ","
            sSQL = sSQL & ChiaveFattura & ","
            sSQL = sSQL & "'" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & DataFattura & ","
            sSQL = sSQL & ChiaveDDT & ","
            sSQL = sSQL & ChiaveRigaDDT & ","
            sSQL = sSQL & ChiaveOrdine & ","
            ' The order type is stored as one letter: '' for Indefinito, 'A' for Acquisto and 'C'
            ' for Cliente.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Indefinito
                    sSQL = sSQL & "'',"
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    sSQL = sSQL & "'A',"
                Case TelnoVan.TelnoVan.TipoOrdine.Cliente
                    sSQL = sSQL & "'C',"
            End Select
            sSQL = sSQL & ChiaveRigaOrdine & ","
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceCommessa, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & "'" & Utility.ValidateString(If(CodiceIva, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            ' Concatenating the enum writes its numeric value as a quoted string. CStr on
            ' OriPrefEu at the end of the statement likewise writes a number.
            sSQL = sSQL & "'" & TipoRiga & "',"
            sSQL = sSQL & Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & Math.Round(VaTotVA, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & "'" & Utility.ValidateString(If(VoceDiCosto, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(If(CentroDiCosto, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(If(ContoStandard, ""), TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            ' Omaggio is stored as an integer flag produced by Utility.Convert_BooleanToInt.
            sSQL = sSQL & Utility.Convert_BooleanToInt(Omaggio) & ","
            sSQL = sSQL & "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & Kkit & ","
            sSQL = sSQL & "'" & Utility.ValidateString(CodRitenuta, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & DataCompetenzaRiga & ","
            sSQL = sSQL & "'" & Utility.ValidateString(TariffaDoganale, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & "'" & Utility.ValidateString(CodEnasarco, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(MadeIn, TelnoVan.TelnoVan.MatchType.NonSpecificato) & "',"
            sSQL = sSQL & CStr(OriPrefEu) & ")"

            cmdMyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Any affected-row count other than exactly one is treated as failure, so the function
            ' returns -1.
            If cmdMyCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaFatturaFornitore_Dati")

            Dim ChiaveRigaFattura As Integer = 0
            ' Reads back the highest key written under this session ID. The query runs inside the
            ' same transaction, so it sees the row just inserted.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_fatfor_rows WHERE USERINUSE='" & Login.SessionID & "'"
            cmdMyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Appending "" turns a Nothing result into an empty string. In that case the function
            ' returns 0 rather than -1, so callers should treat any value of 0 or less as failure.
            Dim chiaverec As String = cmdMyCommand.ExecuteScalar & ""
            If chiaverec <> "" Then
                ChiaveRigaFattura = Integer.Parse(chiaverec)
            End If
            Return ChiaveRigaFattura

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Funzioni publiche"

    ''' <summary>
    ''' Questa procedura consente di modificare una riga della fattura.
    ''' Si può consentire il cambio del prodotto, valuta, cambio, quantita, prezzo.
    ''' E' compito del chiamante valorizzare i paramentri da non modificare con il valore attuale
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="Valuta"></param>
    ''' <param name="Cambio"></param>
    ''' <param name="PrezzoInValutaFattura"></param>
    ''' <param name="AggiornaTestataFattura"></param>
    ''' <param name="AggiornaAvanzamentoTestataOrdine"></param>
    ''' <param name="AggiornaAvanzamentoTestataDDT"></param>
    ''' <param name="CodiceIva"></param>
    ''' <param name="DescProdotto"></param>
    ''' <returns></returns>
    Public Function ModificaRigaFatturaFornitore(ByVal ChiaveRiga As Integer, ByVal Prodotto As String, ByVal Quantita As Double, ByVal Valuta As String,
                                                 ByVal Cambio As Decimal, ByVal PrezzoInValutaFattura As Double, ByVal AggiornaTestataFattura As Boolean,
                                                 ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal AggiornaAvanzamentoTestataDDT As Boolean, ByVal CodiceIva As String,
                                                 ByVal DescProdotto As String, ByVal aggFlagStampato As Boolean,
                                                 ByVal Omaggio As Boolean, ByVal ContoStandard As String, ByVal CentroCosto As String, ByVal VoceCosto As String,
                                                 ByVal Magazzino As String, ByVal DataCompetenzaRiga As Integer,
                                                    Optional ByVal AbilitaModficaDistribuzione As Boolean = True) As Boolean
        ' This overload owns its connection and transaction, so every change made by the inner
        ' overload is committed or rolled back as one unit.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()
            ' All arguments pass through unchanged. A False result is turned into an exception so
            ' that the Catch rolls back.
            If Not ModificaRigaFatturaFornitore(DBdata, DBdataTran, ChiaveRiga, Prodotto, Quantita, Valuta, Cambio, PrezzoInValutaFattura, AggiornaTestataFattura, AggiornaAvanzamentoTestataOrdine, AggiornaAvanzamentoTestataDDT, CodiceIva, DescProdotto, aggFlagStampato, Omaggio, ContoStandard, CentroCosto, VoceCosto, Magazzino, DataCompetenzaRiga, AbilitaModficaDistribuzione) Then Throw New Exception("er_ModificaRigaFatturaFornitore")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' The transaction is still Nothing if Open or BeginTransaction failed, and then there
            ' is nothing to roll back.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed. This check closes it on every failure
            ' path without closing it twice.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

End Class
