' Updates sales DDT data through ODBC UPDATE statements on dt_ddtven_head, and on the linked rows
' in dt_ddtven_rows, dt_maga_mov and dt_arch. The statements mix values written straight into the
' SQL text with positional "?" parameters. The three wrappers that take no connection open one
' from Login.DBAziendaString, begin a transaction and call the same-named overload that takes the
' connection and transaction. They commit only when that overload returns True and roll back
' otherwise. The transactional overloads never commit or roll back themselves: they log any
' exception with Utility.LogRecord and return False, leaving the outcome to whoever owns the
' transaction. ModificaTestataDDTVendita rewrites the whole header and then spreads number, date
' and causale changes to the dependent data.
Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Rewrites every editable header column of the DDT with key ChiaveDDT in one UPDATE, then runs
    ''' follow-up steps chosen by which values differ from the header stored before the update.
    ''' Writes and in-transaction reads go through DBdata/DBdataTran, while the address and causale
    ''' lookups go through dbDataRead. On any failure it logs and returns False without rolling
    ''' back, so the caller must discard the transaction.
    ''' </summary>
    Public Function ModificaTestataDDTVendita(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal TotaleColli As Integer, ByVal DataOraSpedizione As Date, ByVal Vettore As String, ByVal Vettore2 As String, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRiFSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal DettagliRitiro As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal aggFlagStampato As Boolean, ByVal TipoSped As String, ByVal TotaleVolume As Decimal, ByVal ColliSfusi As Integer, ByVal DataConsegna As Integer, ByVal DataConsegnaReale As Date, ByVal Rotta As String, ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Boolean
        Try
            Dim FunzCQ As FunzioniControlloQualita = New FunzioniControlloQualita(Login)
            ' The stored header is read before the UPDATE so its old NumeroDDT, DataDDT, Causale
            ' and ScontoPagamento can be compared with the new ones later; a Chiave of zero or
            ' less means no header was found and nothing is written.
            Dim TestataAttuale As TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            If TestataAttuale.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")
 
 
            Dim FunzioniElementi As FunzioniElementi = New FunzioniElementi(Me.Login)
            ' Fetches the default address of the header's original holder. Only the first entry of
            ' the returned list is used in the comparison below.
            Dim DettagliIndirizziAnagrafica As ArrayList = FunzioniElementi.PrelevaAnagraficaIndirizzi(dbDataRead, TestataAttuale.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault)
            If DettagliIndirizziAnagrafica IsNot Nothing AndAlso DettagliIndirizziAnagrafica.Count > 0 Then
                ' An alternative address equal to the default one, after trimming, is stored as
                ' empty. For example " 01" against a default code "01" becomes "", so the header
                ' keeps only a real alternative.
                If (IndirizzoAlternativo & "").Trim = (DettagliIndirizziAnagrafica(0).Codice & "").trim Then
                    IndirizzoAlternativo = ""
                End If
            End If
            ' The counter code comes from the new causale; an empty result aborts before any row
            ' is written.
            Dim codiceCont As String = recuperaCodiceContatore(DBdata, DBdataTran, Causale)
            If codiceCont = "" Then Throw New Exception("er_recuperaCodiceContatore")

            ' ODBC binds "?" markers by position, not by name, so the AddWithValue calls below
            ' must keep the order PWUTENTE, PWPROGRAMMA, NUMERODDT, INDIRIZZOALTERNATIVO,
            ' MODALITAPAGAMENTO, CAUSALE, MODALITACONSEGNA, MODALITASPEDIZIONE, VETTORE, VETTORE2,
            ' CODCONTATORE, ROTTA. Adding or moving a marker without the matching parameter shifts
            ' every later value.
            Dim Istruzione As String = "UPDATE dt_ddtven_head "
            Istruzione &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Istruzione &= " PWUTENTE=?,"
            Istruzione &= " PWPROGRAMMA=?,"
            Istruzione &= " NUMERODDT=?,"
            Istruzione &= " DATADDT=" & DataDDT & ","
            Istruzione &= " INDIRIZZOALTERNATIVO=?,"
            Istruzione &= " MODALITAPAGAMENTO=?,"
            Istruzione &= " CAUSALE=?,"
            ' Free-text columns are written as quoted literals after passing through
            ' Utility.ValidateString with the VarChar match type.
            Istruzione &= " ASPETTOESTERIOREDEIBENI1='" & Utility.ValidateString(AspettoEsterioreDeiBeni1 & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Istruzione &= " ASPETTOESTERIOREDEIBENI2='" & Utility.ValidateString(AspettoEsterioreDeiBeni2 & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Istruzione &= " MODALITACONSEGNA=?,"
            Istruzione &= " MODALITASPEDIZIONE=?,"
            Istruzione &= " COLLI=" & TotaleColli & ","
            Istruzione &= " PALLET=" & Pallet & ","
            ' Decimals are rounded to six places and any comma becomes a dot, so a culture with a
            ' comma separator still gives a valid SQL number: 12,5 becomes 12.5.
            Istruzione &= " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            ' Date.MinValue stands for "no date" and writes NULL; any other value is formatted
            ' with the invariant culture as yyyy-MM-dd HH:mm:ss.
            If DataOraSpedizione = System.DateTime.MinValue Then
                Istruzione &= " DATAORASPEDIZIONE=NULL,"
            Else
                Istruzione &= " DATAORASPEDIZIONE='" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            Istruzione &= " VETTORE=?,"
            Istruzione &= " VETTORE2=?,"
            Istruzione &= " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            Istruzione &= " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            Istruzione &= " CONTATTORIFFATTURAZIONE=" & ContattoRifFatturazione & ","
            Istruzione &= " CONTATTORIFSPEDIZIONE=" & ContattoRiFSpedizione & ","
            Istruzione &= " BANCAAPPOGGIO='" & Utility.ValidateString(BancaAppoggio & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Istruzione &= " ORIGINEMERCE='" & Utility.ValidateString(OrigineMerce & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Istruzione &= " DETTAGLIRITIRO='" & Utility.ValidateString(DettagliRitiro & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Istruzione &= " DATACONSEGNA=" & DataConsegna & ","
            ' STAMPATO is reset to false only when aggFlagStampato is True; otherwise the column
            ' keeps its current value.
            If aggFlagStampato = True Then Istruzione &= " STAMPATO='false',"
            Istruzione &= " SCONTOPAGAMENTO=" & Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","
            Istruzione &= " BANCACLIENTE='" & Utility.ValidateString(BancaCliente & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Istruzione &= " TOTALEVOLUME=" & Math.Round(TotaleVolume, 6).ToString.Replace(",", ".") & ","
            Istruzione &= " TIPOSPED='" & Utility.ValidateString(TipoSped & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Istruzione &= " COLLISFUSI=" & ColliSfusi & ","
            ' ANNO takes the first four characters of DataDDT, so DataDDT is expected as an
            ' eight-digit yyyyMMdd integer. With fewer than four digits Substring throws, and the
            ' method returns False.
            Istruzione &= " ANNO= " & DataDDT.ToString.Substring(0, 4) & ","
            Istruzione &= " CODCONTATORE=?,"
            Istruzione &= " ROTTA=?,"
            Istruzione &= " BLKDDTINFAT=" & BlkDDTInFat & ","
            ' This is the last SET assignment, so neither branch ends with a comma before the
            ' WHERE clause.
            If DataConsegnaReale = System.DateTime.MinValue Then
                Istruzione &= " DATACONSEGNAREALE=NULL"
            Else
                Istruzione &= " DATACONSEGNAREALE='" & DataConsegnaReale.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            Istruzione &= " WHERE CHIAVE=" & ChiaveDDT
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(Istruzione, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("NUMERODDT", NumeroDDT & "")
            Comando.Parameters.AddWithValue("INDIRIZZOALTERNATIVO", IndirizzoAlternativo & "")
            Comando.Parameters.AddWithValue("MODALITAPAGAMENTO", ModalitaPagamento & "")
            Comando.Parameters.AddWithValue("CAUSALE", Causale & "")
            Comando.Parameters.AddWithValue("MODALITACONSEGNA", ModalitaConsegna & "")
            Comando.Parameters.AddWithValue("MODALITASPEDIZIONE", ModalitaSpedizione & "")
            Comando.Parameters.AddWithValue("VETTORE", Vettore & "")
            Comando.Parameters.AddWithValue("VETTORE2", Vettore2 & "")
            Comando.Parameters.AddWithValue("CODCONTATORE", codiceCont & "")
            Comando.Parameters.AddWithValue("ROTTA", Rotta & "")
            ' Exactly one header must be changed; zero rows (unknown key) or more than one aborts
            ' the remaining steps.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaTestataDDTVendita_" & ChiaveDDT)
            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The follow-up runs when number, date or causale differs from the stored header;
            ' these comparisons use the untrimmed values.
            If TestataAttuale.NumeroDDT <> NumeroDDT OrElse TestataAttuale.DataDDT <> DataDDT OrElse TestataAttuale.Causale <> Causale Then
                ' Copies the new number, date and causale to the DDT rows, warehouse movements and
                ' archive entries inside the same transaction.
                If AggiornaRiferimentiTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, NumeroDDT, DataDDT, Causale) = False Then Throw New Exception("er_AggiornaRiferimentiTestataDDTVenditaSuRigheDDT")
                If TestataAttuale.Causale <> Causale Then
                    Dim nuovaCausale As FunzioniAnagrafiche.CausaleVendita = FunzAnagrafiche.RecuperaCausaleVendita(dbDataRead, Causale)
                    If (nuovaCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
                    Dim vecchiaCausale As FunzioniAnagrafiche.CausaleVendita = FunzAnagrafiche.RecuperaCausaleVendita(dbDataRead, TestataAttuale.Causale)
                    If (vecchiaCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataAttuale.Causale)
                    ' When the causale type changes, every row of the DDT is deleted and inserted
                    ' again under the new causale code, keeping its other fields, picks and notes.
                    If nuovaCausale.TipoCausale <> vecchiaCausale.TipoCausale Then
                        Dim listaRigheDDT As ArrayList = RecuperaRigheDDTVendita(DBdata, DBdataTran, TestataAttuale.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", 0, "")
                        For Each Riga As RigaDDT In listaRigheDDT
                            ' The row's picks are read before the row is deleted, so the same list
                            ' can be passed to the insert of its replacement.
                            Dim listaImpegni As ArrayList = FunzCQ.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, Riga.Chiave, Riga.Magazzino, 0)
                            If EliminaRigaDDTVendita(dbDataRead, DBdata, DBdataTran, Riga.Chiave, False, False, False, False, False) = False Then Throw New Exception("er_EliminaRigaDDTVendita_" & Riga.Chiave)
                            ' The replacement row gets a new key; the new NumeroDDT, DataDDT and
                            ' nuovaCausale.Codice replace the row's old references.
                            Dim ChiaveNuovaRiga As Integer = InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran, Riga.ChiaveDDT, NumeroDDT, DataDDT, Riga.ChiaveRigaOrdine, Riga.ChiaveDDT, nuovaCausale.Codice, Riga.Magazzino, Riga.CodiceIntestatario, Riga.ClienteFatturazione, Riga.Valuta, Riga.DataConsegnaRichiesta, Riga.TipoProdotto, Riga.TipoRiga, Riga.Prodotto, Riga.UnitaMisura, Riga.Quantita, Riga.Prezzo, Riga.Sconto1, Riga.Sconto2, Riga.Sconto3, Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7, Riga.Sconto8, Riga.Sconto9, Riga.ScontoNC, Riga.Riferimenti, Riga.DataRiferimenti, Riga.CodiceIva, Riga.Peso, Riga.Colli, Riga.Capozona, Riga.ProvvigioneCapozona, Riga.Agente, Riga.ProvvigioneAgente, Riga.Negozio, Riga.ProvvigioneNegozio, "", False, Riga.Promozione, Riga.DistintaBase, Riga.Coupon, Riga.Omaggio, False, True, False, False, False, listaImpegni, True, Riga.DescrizioneProdotto, Riga.Consorzio, Riga.Associazione, Riga.AreaManager, False, False, Riga.Kkit, Riga.MegaCons, Riga.Commessa, Riga.UMVendita, Riga.QuantitaVendita, Riga.PrezzoVendita, False)
                            If ChiaveNuovaRiga <= 0 Then Throw New Exception("er_cambiocau_InserisciRigaDDTVendita_" & Riga.Chiave)
                            ' Notes are attached to the new row key. Boolean.Parse accepts only
                            ' "True"/"False" in any case, so any other text in RIPORTASUDDT or
                            ' RIPORTASUFATTURA throws and aborts the whole change.
                            For Each Nota As FunzioniCommenti.Nota In Riga.ListaNote
                                If InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveNuovaRiga, Riga.ChiaveDDT, Nota.pa, Nota.CampiCodice("TIPONOTA"), Boolean.Parse(Nota.CampiCodice("RIPORTASUDDT")), Boolean.Parse(Nota.CampiCodice("RIPORTASUFATTURA"))) = False Then Throw New Exception("er_cambiocaus_InserisciNotaRigaDDT_" & Riga.ChiaveDDT)
                            Next
                        Next
                    End If

                    ' Whenever the causale changes, whether or not its type does, the new
                    ' causale's note is added as a "FONDO" header note. This happens only if
                    ' RiportaNotaSuTipiDoc contains "DDTVENDITA".
                    Dim TipoDocumento As String = "DDTVENDITA"
                    If (nuovaCausale.Codice & "").Trim <> "" AndAlso (nuovaCausale.Nota & "").Trim <> "" Then
                        If (nuovaCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso nuovaCausale.RiportaNotaSuTipiDoc.IndexOf(TipoDocumento) <> -1 Then
                            Dim RiportaSuPl As Boolean = False
                            ' The packing-list, sales-invoice and carrier-document flags are found
                            ' by the same substring test, so a list such as
                            ' "DDTVENDITA,PACKINGLIST" sets only RiportaSuPl.
                            If (nuovaCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso nuovaCausale.RiportaNotaSuTipiDoc.IndexOf("PACKINGLIST") <> -1 Then RiportaSuPl = True
                            Dim RiportaSuFv As Boolean = False
                            If (nuovaCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso nuovaCausale.RiportaNotaSuTipiDoc.IndexOf("FATTURAVENDITA") <> -1 Then RiportaSuFv = True
                            Dim RiportaSuDt As Boolean = False
                            If (nuovaCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso nuovaCausale.RiportaNotaSuTipiDoc.IndexOf("DOCTRASPORTATORE") <> -1 Then RiportaSuDt = True
                            If InserisciNotaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, nuovaCausale.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0, RiportaSuPl, RiportaSuFv, RiportaSuDt) = False Then
                                Throw New Exception("er_InserisciNotaTestataDDTVendita")
                            End If
                        End If
                    End If
                End If
            End If

            ' A changed number moves the DDT counter to the new number for the year in DataDDT's
            ' first four digits. The numbering setup is taken from the first value of the
            ' collection returned for the causale's type and code.
            If TestataAttuale.NumeroDDT <> NumeroDDT Then
                Dim causaleDoc As FunzioniAnagrafiche.CausaleVendita = FunzAnagrafiche.RecuperaCausaleVendita(dbDataRead, Causale)
                If (causaleDoc.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
                Dim nfucaos As New FunzioniPegasoWeb(Login)
                Dim listaConfNum As ArrayList = nfucaos.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, causaleDoc.TipoCausale, causaleDoc.Codice).Values(0)
                If listaConfNum.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_DDTVEN")
                If SettaContatoreNumeroDDTVendita(DBdata, DBdataTran, NumeroDDT, DataDDT.ToString.Substring(0, 4), listaConfNum) = False Then Throw New Exception("er_SettaContatoreNumeroDDTVendita")
            Else
                ' When the number is unchanged, the counter is released instead of being set.
                If SbloccaContatore(DBdata, DBdataTran, False, "SessionID") = False Then Throw New Exception("er_SbloccaContatore")
            End If
            ' Header totals are recomputed only when the new discount is positive and differs from
            ' the stored one. For example, a stored 2 changed to 3 recomputes them, while 2
            ' changed to 0 does not.
            If ScontoPagamento > 0 Then
                If TestataAttuale.ScontoPagamento = ScontoPagamento Then
                Else
                    If AggiornaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, False, True) = False Then Throw New Exception("er_AggiornaTestataDDTVendita_" & ChiaveDDT)
                End If
            End If
 

            ' A change of causale (compared after trimming) resets the carrier calculation of this
            ' DDT to VettoreCalcolato.No.
            If (TestataAttuale.Causale & "").Trim = (Causale & "").Trim Then
            Else
                If AggiornaCalcoloVettore(DBdata, DBdataTran, TestataAttuale.Chiave, TelnoVan.TelnoVan.VettoreCalcolato.No) = False Then Throw New Exception("er_AggiornaCalcoloVettore_MODIFICATESTATA_" & TestataAttuale.Chiave)
            End If
 
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs three UPDATEs in the caller's transaction. Rows of the DDT get the number, causale and
    ''' date. Movements with TIPODDT='V' get the number and both DATADDT and DATA. Archive entries
    ''' whose ALIAS and RIFERIMENTO both equal the key and whose TIPORIFERIMENTO is 'DDTVENDITA' get
    ''' NUMERO and DATA. The row counts of the first two are not checked, so a DDT with no rows or
    ''' movements still succeeds.
    ''' </summary>
    Public Function AggiornaRiferimentiTestataDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Causale As String) As Boolean
        Try
            Dim Istruzione As String = "UPDATE dt_ddtven_rows"
            Istruzione &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Istruzione &= " PWUTENTE=?,"
            Istruzione &= " PWPROGRAMMA=?,"
            Istruzione &= " NUMERODDT=?,"
            Istruzione &= " CAUSALE=?,"
            ' The date column is set only when Utility.IsDate accepts DataDDT; otherwise the old
            ' dates stay in place.
            If Utility.IsDate(DataDDT) = True Then
                Istruzione &= " DATADDT=" & DataDDT & ","
            End If
            ' The SET list always ends with a comma, so it is trimmed before WHERE: "CAUSALE=?,"
            ' becomes "CAUSALE=?", and a date assignment's trailing comma is removed the same way.
            If Istruzione.EndsWith(",") = True Then
                Istruzione = Istruzione.Remove(Istruzione.Length - 1, 1)
            End If
            Istruzione &= " WHERE CHIAVEDDT=" & ChiaveDDT
            Dim DBcomand As Odbc.OdbcCommand = New Odbc.OdbcCommand(Istruzione, DBdata, DBdataTran)
            DBcomand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBcomand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBcomand.Parameters.AddWithValue("NUMERODDT", NumeroDDT & "")
            DBcomand.Parameters.AddWithValue("CAUSALE", Causale & "")
            Dim Cont As Integer = DBcomand.ExecuteNonQuery
            'aggiorna dt_maga_mov
            Istruzione = "UPDATE dt_maga_mov"
            Istruzione &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Istruzione &= " PWUTENTE=?,"
            Istruzione &= " PWPROGRAMMA=?,"
            Istruzione &= " NUMERODDT=?,"
            If Utility.IsDate(DataDDT) = True Then
                Istruzione &= " DATADDT=" & DataDDT & ","
                Istruzione &= " DATA=" & DataDDT & ","
            End If
            If Istruzione.EndsWith(",") = True Then Istruzione = Istruzione.Remove(Istruzione.Length - 1, 1)
            ' TIPODDT='V' limits the update to movements tied to a sales DDT, because CHIAVEDDT
            ' alone can match other DDT types.
            Istruzione &= " WHERE CHIAVEDDT=" & ChiaveDDT & " AND TIPODDT='V'"
            DBcomand = New Odbc.OdbcCommand(Istruzione, DBdata, DBdataTran)
            DBcomand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBcomand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBcomand.Parameters.AddWithValue("NUMERODDT", NumeroDDT & "")
            Cont = DBcomand.ExecuteNonQuery
            Istruzione = "UPDATE dt_arch"
            Istruzione &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Istruzione &= " PWUTENTE=?,"
            Istruzione &= " PWPROGRAMMA=?,"
            Istruzione &= " NUMERO=?,"
            If Utility.IsDate(DataDDT) = True Then
                Istruzione &= " DATA=" & DataDDT & ","
            End If
            If Istruzione.EndsWith(",") = True Then Istruzione = Istruzione.Remove(Istruzione.Length - 1, 1)
            Istruzione &= " WHERE ALIAS=" & ChiaveDDT
            Istruzione &= " AND RIFERIMENTO=" & ChiaveDDT
            Istruzione &= " AND TIPORIFERIMENTO='DDTVENDITA'"
            DBcomand = New Odbc.OdbcCommand(Istruzione, DBdata, DBdataTran)
            DBcomand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBcomand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBcomand.Parameters.AddWithValue("NUMERO", NumeroDDT & "")
            ' Only a negative count counts as failure; zero matching archive entries passes.
            If DBcomand.ExecuteNonQuery < 0 Then
                Throw New Exception("er_Upd_DT_ARCH " & Istruzione)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and transaction, delegates to the transactional overload, and
    ''' commits only if it returns True.
    ''' </summary>
    Public Function ModificaPesiColliDDTVendita(ByVal ChiaveDDT As Integer, ByVal TotaleColli As Integer, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Pallet As Integer, ByVal PesoPallet As Decimal) As Boolean
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If ModificaPesiColliDDTVendita(DBdata, DBdataTran, ChiaveDDT, TotaleColli, PesoNetto, PesoLordo, Pallet, PesoPallet) = False Then Throw New Exception("er_ModificaPesiColliDDTVendita")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path that left it open, including failures after the
            ' rollback.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates only COLLI, PALLET, PESOPALLET, PESONETTO and PESOLORDO of one header, using the
    ''' same rounding and dot conversion as the full header update. Exactly one row must change, or
    ''' the method returns False without rolling back.
    ''' </summary>
    Public Function ModificaPesiColliDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal TotaleColli As Integer, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Pallet As Integer, ByVal PesoPallet As Decimal) As Boolean
        Try
            Dim Istruzione As String = "UPDATE dt_ddtven_head "
            Istruzione &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Istruzione &= " PWUTENTE=?,"
            Istruzione &= " PWPROGRAMMA=?,"
            Istruzione &= " COLLI=" & TotaleColli & ","
            Istruzione &= " PALLET=" & Pallet & ","
            Istruzione &= " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            Istruzione &= " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            Istruzione &= " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".")
            Istruzione &= " WHERE CHIAVE=" & ChiaveDDT
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(Istruzione, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaPesiColliDDTVendita_" & ChiaveDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transaction-owning wrapper for the row update; any failure, including the optional header
    ''' recalculation, rolls back both.
    ''' </summary>
    Public Function ModificaPesiColliRigaDDTVendita(ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal Colli As Integer, ByVal Peso As Decimal, ByVal aggTestataDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If ModificaPesiColliRigaDDTVendita(DBdata, DBdataTran, ChiaveDDT, ChiaveRigaDDT, Colli, Peso, aggTestataDDT, aggFlagStampato) = False Then Throw New Exception("er_ModificaPesiColliDDTVendita")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes COLLI and PESO on one DDT row. When aggTestataDDT is True it then recomputes the
    ''' header through AggiornaTestataDDTVendita, passing aggFlagStampato through, so the header
    ''' totals follow the row in the same transaction.
    ''' </summary>
    Public Function ModificaPesiColliRigaDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal Colli As Integer, ByVal Peso As Decimal, ByVal aggTestataDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Try
            Dim Istruzione As String = "UPDATE dt_ddtven_rows "
            Istruzione &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Istruzione &= " PWUTENTE=?,"
            Istruzione &= " PWPROGRAMMA=?,"
            Istruzione &= " COLLI=" & Colli & ","
            Istruzione &= " PESO=" & Math.Round(Peso, 6).ToString.Replace(",", ".")
            Istruzione &= " WHERE CHIAVE=" & ChiaveRigaDDT
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(Istruzione, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' A row key that matches no row, or more than one, aborts before the header is
            ' touched.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaPesiColliRigaDDTVendita")
            If aggTestataDDT = True Then
                If AggiornaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, True, aggFlagStampato) = False Then Throw New Exception("Er_AggiornaTestataDDTVendita_" & ChiaveRigaDDT)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens a connection, begins a transaction and delegates to the transactional
    ''' overload with the same arguments. It commits on True, and on failure logs the error first
    ''' and then rolls back.
    ''' </summary>
    Public Function ModificaDataConsegnaReale(ByVal ChiaveDDT As Integer, ByVal DataConsegnaReale As Date, ByVal SovrascriviSePresente As Boolean) As Boolean
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If ModificaDataConsegnaReale(DBdata, DBdataTran, ChiaveDDT, DataConsegnaReale, SovrascriviSePresente) = False Then Throw New Exception("er_ModificaDataConsegnaReale_" & ChiaveDDT)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

   
End Class
