' Rebuilds the customs-tariff summary of a supplier invoice and manages the rows it produces. The
' recalculation first deletes the invoice's existing dt_fatfor_tarif rows. It then totals
' quantity, weight and value per tariff-code/origin pair from the invoice lines, and spreads
' selected expense lines over those pairs in proportion to value. It reconciles small rounding
' gaps against the header total before inserting one row per pair. Overloads without a connection
' open their own and delegate to the overloads that take a connection and transaction, which turn
' any exception into a logged False.
Imports System.IO
Imports PWDataEngine
Imports PWStringEngine
Imports PWNumericEngine
Imports TelnoVan.TelnoVan
Imports PWFileManager
Imports System.Data.Odbc

''' <summary>
''' Funzioni API relative alle Fatture Fornitore
''' </summary>
Partial Public Class FunzioniFattureFornitore

#Region "Tariffa Doganale"

    ''' <summary>
    ''' Ricalcola la Tariffa Doganale
    ''' </summary>
    Public Function RicalcolaTariffaDoganale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ChiaveFattura As Integer) As Boolean
        ' A second connection is opened only for master-data reads (supplier, expense items),
        ' while all writes go through the caller's connection and transaction. Nothing is
        ' committed here, so the caller decides whether the recalculation is kept.
        Dim DBdataRead As New System.Data.Odbc.OdbcConnection
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' Any failure of the inner overload is turned into an exception so that the Catch logs
            ' it and returns False. The Finally block then closes the read connection on both
            ' paths.
            If Not RicalcolaTariffaDoganale(DBdata, DBdataTran, DBdataRead, ChiaveFattura) Then Throw New Exception("er_InserisciTarifaDoganaleFattura")

            DBdataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function
    Public Function RicalcolaTariffaDoganale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef DBdataRead As System.Data.Odbc.OdbcConnection, ChiaveFattura As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim numeroDecimaliValori As Integer = 2
            Dim PrmContabilita As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)
            ' Defaults to 2 when the parameter is missing or blank. Non-numeric text makes
            ' Integer.Parse throw, which the Catch turns into False.
            If PrmContabilita.ContainsKey("NUMERODECIMALIVALORI") AndAlso Trim(PrmContabilita("NUMERODECIMALIVALORI")) <> "" Then numeroDecimaliValori = Integer.Parse(PrmContabilita("NUMERODECIMALIVALORI"))

            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniLingue As New FunzioniLingue(Login)
            Dim Sql As String = ""

            ' A key of zero or less is treated as a missing header and aborts before anything is
            ' deleted.
            Dim Testata As FunzioniFattureFornitore.TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)

            ' The supplier is loaded without addresses. Only its nation matters here: when it
            ' equals the company nation, no line qualifies and the invoice ends with no tariff
            ' rows.
            Dim FornAna As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, Testata.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If Trim(FornAna.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.CodiceElemento)

            Dim VoceDiSpesa As FunzioniAnagrafiche.VoceDiSpesa = Nothing
            Dim TotaleComplessivoDaPrendere As Decimal = 0
            Dim TotaleComplessivoVADaPrendere As Decimal = 0
            ' Each Hashtable is keyed by the same "tariff-origin" string. ListaTariffe and
            ' ListaPesoLordo both accumulate Riga.Peso, and they later feed the PESONETTO and
            ' PESOLORDO columns respectively.
            Dim ListaTariffe As New Hashtable
            Dim ListaPesoLordo As New Hashtable
            Dim ListaVaTot As New Hashtable
            Dim ListaVaTotVA As New Hashtable
            Dim ListaQuantita As New Hashtable
            Dim ComplessivoPrezzoSpeseEsplicitoInValutaAziendaSuddivisione As Decimal = 0
            Dim ComplessivoPrezzoSpeseEsplicitoInValutaDocumento As Decimal = 0
            Dim ComplessivoPrezzoSpeseEsplicitoInValutaAzienda As Decimal = 0
            Dim ComplessivoPrezzoSpeseEsplicitoInValutaAziendaNoSuddivisione As Decimal = 0
            Dim ListaTariffeDoganali As New ArrayList
            Dim UltimaTariffa As String = ""
            Dim ProdDisp As FunzioniProdotti.Prodotto = Nothing

            'Svuoto la Tabella della Tariffa Doganale
            If Not EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, Testata.Chiave) Then Throw New Exception("er_EliminaTariffaDoganaleDaKFattura_" & Testata.Chiave)

            'REINSERISCO IN DT_FATFOR_TARIF 
            'Nuova per RICALCOLO TARIFFA DOGANALE
            Dim DatiRighe As ArrayList = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, Testata.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
            ' With no lines, the loop is skipped and the earlier deletion leaves the invoice with
            ' no tariff rows.
            If Not DatiRighe Is Nothing AndAlso Not DatiRighe Is DBNull.Value AndAlso DatiRighe.Count > 0 Then
                For Each Riga As RigaFattura In DatiRighe
                    ' Only article lines (warehouse or non-warehouse) that are not free-of-charge
                    ' and come from a foreign supplier are totalled per tariff.
                    If FornAna.Nazione <> Login.NazioneAzienda AndAlso (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloMagazzino OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloNoMagazzino) AndAlso Not Riga.Omaggio Then 'RIGHE CON POSIZIONE DOGANALE NON ESENTE
                        ' Trim("8471 ") and "CN" give the key "8471-CN". The insert later splits
                        ' this key on the dash to restore CODICETARIFFA and MADEIN.
                        Dim Tariffa As String = Trim(Riga.TariffaDoganale) & "-" & Trim(Riga.MadeIn)

                        'Totalizzo, per ogni tariffa/madein, i KG, Qta, Valore Totale Riga e Valore Totale in valuta azienda
                        UltimaTariffa = Tariffa
                        ' The ArrayList keeps keys in first-seen order. That order decides which
                        ' tariff comes last in the insert loop and so absorbs the remaining
                        ' expense share.
                        If Not ListaTariffeDoganali.Contains(Tariffa) Then ListaTariffeDoganali.Add(Tariffa)
                        If ListaTariffe.ContainsKey(Tariffa) Then
                            ListaTariffe(Tariffa) += Riga.Peso
                        Else
                            ListaTariffe.Add(Tariffa, Riga.Peso)
                        End If
                        If ListaPesoLordo.ContainsKey(Tariffa) Then
                            ' The stored value is re-parsed as Decimal before adding, so the
                            ' accumulated gross weight stays a Decimal.
                            Dim PesoLordo As Decimal = Decimal.Parse(ListaPesoLordo.Item(Tariffa))
                            PesoLordo += Riga.Peso
                            ListaPesoLordo.Item(Tariffa) = PesoLordo
                        Else
                            ListaPesoLordo.Add(Tariffa, Riga.Peso)
                        End If
                        If ListaQuantita.ContainsKey(Tariffa) Then
                            ListaQuantita(Tariffa) += Riga.Quantita
                        Else
                            ListaQuantita.Add(Tariffa, Riga.Quantita)
                        End If
                        If ListaVaTot.ContainsKey(Tariffa) Then
                            ' Each line value is rounded to 2 decimals before it is added, both to
                            ' the key total and to the grand total. The grand total later serves
                            ' as the denominator of the proportional split.
                            ListaVaTot(Tariffa) += Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
                            TotaleComplessivoDaPrendere += Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
                        Else
                            ListaVaTot.Add(Tariffa, Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero))
                            TotaleComplessivoDaPrendere += Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
                        End If
                        ' Same accumulation as above, but for the company-currency (VA) values.
                        If ListaVaTotVA.ContainsKey(Tariffa) Then
                            ListaVaTotVA(Tariffa) += Math.Round(Riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                            TotaleComplessivoVADaPrendere += Math.Round(Riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                        Else
                            ListaVaTotVA.Add(Tariffa, Math.Round(Riga.VaTotVA, 2, MidpointRounding.AwayFromZero))
                            TotaleComplessivoVADaPrendere += Math.Round(Riga.VaTotVA, 2, MidpointRounding.AwayFromZero)
                        End If
                    ElseIf FornAna.Nazione <> Login.NazioneAzienda AndAlso (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseArticolo OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseImporto) AndAlso Not Riga.Omaggio Then 'RIGHE CON POSIZIONE DOGANALE NON ESENTE E SPESE IMPORTO O SPESE ARTICOLO
                        ' Article-type expenses depend on their expense item. If it is flagged
                        ' SuddividiTarifDogana, the amount is collected in both currencies for
                        ' apportioning. Otherwise it only counts toward the company-currency
                        ' reconciliation and is assigned to no tariff.
                        If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseArticolo Then 'SpeseArticolo
                            VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBdataRead, Riga.Prodotto)
                            ' An expense article with no matching expense item aborts the whole
                            ' recalculation.
                            If Trim(VoceDiSpesa.Codice) = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & Riga.Prodotto)

                            If VoceDiSpesa.SuddividiTarifDogana Then
                                'Le spese da suddividere vengono ripartite sulle tariffe in proporzione al loro valore
                                ComplessivoPrezzoSpeseEsplicitoInValutaDocumento += Math.Round(Riga.PrezzoInValutaFattura, 2, MidpointRounding.AwayFromZero)
                                ComplessivoPrezzoSpeseEsplicitoInValutaAzienda += Math.Round(Riga.PrezzoInValutaAzienda, 2, MidpointRounding.AwayFromZero)
                            Else
                                ComplessivoPrezzoSpeseEsplicitoInValutaAziendaNoSuddivisione += Math.Round(Riga.PrezzoInValutaAzienda, 2, MidpointRounding.AwayFromZero)
                            End If
                        Else 'SpeseImporto
                            ' Amount-type expenses are never apportioned. They only enter the
                            ' reconciliation against the header total.
                            ComplessivoPrezzoSpeseEsplicitoInValutaAziendaNoSuddivisione += Math.Round(Riga.PrezzoInValutaAzienda, 2, MidpointRounding.AwayFromZero)
                        End If
                    End If
                Next
            End If

            If ListaTariffeDoganali.Count > 0 Then
                ' Example: article VA totals 1000.00, split expenses 50.00 and unsplit expenses
                ' 20.00 give 1070.00. If the header says 1070.01, the 0.01 gap is added to one
                ' tariff. A gap beyond ±0.02 aborts instead.
                If TotaleComplessivoVADaPrendere + ComplessivoPrezzoSpeseEsplicitoInValutaAzienda + ComplessivoPrezzoSpeseEsplicitoInValutaAziendaNoSuddivisione <> Testata.TotaleValAzienda Then
                    Dim DifferenzaArrotondamento As Decimal = Testata.TotaleValAzienda - (TotaleComplessivoVADaPrendere + ComplessivoPrezzoSpeseEsplicitoInValutaAzienda + ComplessivoPrezzoSpeseEsplicitoInValutaAziendaNoSuddivisione)
                    If DifferenzaArrotondamento < -0.02 OrElse DifferenzaArrotondamento > 0.02 Then Throw New Exception("er_Differenza_Arrotondamento_Eccessivo_" & Testata.Chiave)
                    'Aggiungo la discrepanza di arrotondamento all'ultima Tariffa
                    If Not ListaTariffeDoganali Is Nothing AndAlso Not ListaTariffeDoganali Is DBNull.Value AndAlso ListaTariffeDoganali.Count > 0 Then
                        ' The gap goes to the key of the last qualifying article line processed.
                        ' That key may differ from the last entry of ListaTariffeDoganali, which
                        ' absorbs the expense remainder. The same amount is also added to the
                        ' document-currency total.
                        ListaVaTotVA(UltimaTariffa) += DifferenzaArrotondamento
                        ListaVaTot(UltimaTariffa) += DifferenzaArrotondamento
                    End If
                End If
            End If

            'Re-inserisco le Tariffe Doganali ricalcolate
            Dim Conta As Integer = 1
            ' Running remainders. Each non-last tariff subtracts its share, so the rounding
            ' leftovers end up with the last tariff.
            Dim ComplessivoPrezzoSpeseEsplicitoInValutaDocDaSuddividere As Decimal = ComplessivoPrezzoSpeseEsplicitoInValutaDocumento
            Dim ComplessivoPrezzoSpeseEsplicitoInValutaAzDaSuddividere As Decimal = ComplessivoPrezzoSpeseEsplicitoInValutaAzienda
            If Not ListaTariffeDoganali Is Nothing AndAlso Not ListaTariffeDoganali Is DBNull.Value AndAlso ListaTariffeDoganali.Count > 0 Then
                Dim ComplessivoPrezzoSpeseEsplicitoInValutaDocTariffa As Decimal = 0
                Dim ComplessivoPrezzoSpeseEsplicitoInValutaAzTariffa As Decimal = 0
                For Each T As String In ListaTariffeDoganali
                    ' The last tariff takes whatever remains, so the shares always add up exactly
                    ' to the total split expenses.
                    If Conta = ListaTariffeDoganali.Count Then 'L'ultima cicla la prende tutta
                        ComplessivoPrezzoSpeseEsplicitoInValutaDocTariffa = Math.Round(ComplessivoPrezzoSpeseEsplicitoInValutaDocDaSuddividere, 2, MidpointRounding.AwayFromZero)
                        ComplessivoPrezzoSpeseEsplicitoInValutaAzTariffa = Math.Round(ComplessivoPrezzoSpeseEsplicitoInValutaAzDaSuddividere, 2, MidpointRounding.AwayFromZero)
                    Else 'Prendo la % sul totale che ho memorizzato in base al peso della tariffa sul totale
                        ' When the document-currency article total is zero, non-last tariffs get
                        ' no share and the last tariff receives the full amount.
                        If TotaleComplessivoDaPrendere = 0 Then
                            ComplessivoPrezzoSpeseEsplicitoInValutaDocTariffa = 0
                            ComplessivoPrezzoSpeseEsplicitoInValutaAzTariffa = 0
                        Else
                            ' Example: tariffs A=300 and B=700 (total 1000) with 50.00 of split
                            ' expenses. A gets Round(0.3*50)=15.00, leaving 35.00, which B takes
                            ' as the last entry. Document and company shares use their own
                            ' currency totals.
                            ComplessivoPrezzoSpeseEsplicitoInValutaDocTariffa = Math.Round((ListaVaTot.Item(T) / TotaleComplessivoDaPrendere) * ComplessivoPrezzoSpeseEsplicitoInValutaDocumento, 2, MidpointRounding.AwayFromZero)
                            ComplessivoPrezzoSpeseEsplicitoInValutaAzTariffa = Math.Round((ListaVaTotVA.Item(T) / TotaleComplessivoVADaPrendere) * ComplessivoPrezzoSpeseEsplicitoInValutaAzienda, 2, MidpointRounding.AwayFromZero)
                        End If
                        ComplessivoPrezzoSpeseEsplicitoInValutaDocDaSuddividere = Math.Round(ComplessivoPrezzoSpeseEsplicitoInValutaDocDaSuddividere - ComplessivoPrezzoSpeseEsplicitoInValutaDocTariffa, 2, MidpointRounding.AwayFromZero)
                        ComplessivoPrezzoSpeseEsplicitoInValutaAzDaSuddividere = Math.Round(ComplessivoPrezzoSpeseEsplicitoInValutaAzDaSuddividere - ComplessivoPrezzoSpeseEsplicitoInValutaAzTariffa, 2, MidpointRounding.AwayFromZero)
                    End If

                    ' One row per tariff/origin pair. The INUSE/USERINUSE/PRGINUSE lock fields
                    ' start cleared.
                    Sql = "INSERT INTO dt_fatfor_tarif (" &
                          "INUSE," &
                          "USERINUSE," &
                          "PRGINUSE," &
                          "PWDATA," &
                          "PWUTENTE," &
                          "PWPROGRAMMA," &
                          "DITTA," &
                          "STATO," &
                          "CHIAVE," &
                          "CHIAVEFATTURA," &
                          "CODICETARIFFA," &
                          "MADEIN," &
                          "QTA," &
                          "PESONETTO," &
                          "PESOLORDO," &
                          "VALOREMERC," &
                          "VALOREAGG," &
                          "VATOT," &
                          "VALUTA," &
                          "CAMBIO," &
                          "VALOREMERCVA," &
                          "VALOREAGGVA," &
                          "VATOTVA" &
                         ") VALUES(" &
                          "0," &
                          "''," &
                          "'',"
                    ' The two ? markers are ODBC positional parameters, bound in the order they
                    ' are added below (user, then program). Reordering either side would swap the
                    ' values.
                    Sql &= "CURRENT_TIMESTAMP," &
                          "?," &
                          "?,"
                    ' Text values pass through ValidateString before they are concatenated. CHIAVE
                    ' comes from a subquery as MAX(CHIAVE)+1, or 1 when the table is empty.
                    Sql &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Denominazione) & "'," &
                          "''," &
                          "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_tarif AS NEWK)," &
                          ChiaveFattura & ","
                    Sql &= "'" & Utility.ValidateString(T.ToString.Split("-")(0), TelnoVan.TelnoVan.MatchType.Denominazione) & "'," &
                          "'" & Utility.ValidateString(T.ToString.Split("-")(1), TelnoVan.TelnoVan.MatchType.Denominazione) & "'," 'MADEIN
                    ' Values are rounded to 6 decimals. Because ToString follows the current
                    ' culture, commas are replaced with dots so the SQL literal is valid, e.g.
                    ' 12,5 becomes 12.5.
                    Sql &= Math.Round(ListaQuantita.Item(T), 6).ToString.Replace(",", ".") & ","
                    Sql &= Math.Round(ListaTariffe.Item(T), 6).ToString.Replace(",", ".") & ","
                    Sql &= Math.Round(ListaPesoLordo.Item(T), 6).ToString.Replace(",", ".") & ","
                    ' VALOREMERC holds the goods value, VALOREAGG the apportioned expense share
                    ' and VATOT their sum, all in document currency.
                    Sql &= Math.Round(ListaVaTot.Item(T), 6).ToString.Replace(",", ".") & ","
                    Sql &= Math.Round(ComplessivoPrezzoSpeseEsplicitoInValutaDocTariffa, 6).ToString.Replace(",", ".") & ","
                    Sql &= Math.Round(ListaVaTot(T) + ComplessivoPrezzoSpeseEsplicitoInValutaDocTariffa, 6).ToString.Replace(",", ".") & ","
                    Sql &= "'" & Utility.ValidateString(Testata.Valuta, TelnoVan.TelnoVan.MatchType.Denominazione) & "',"
                    Sql &= Math.Round(Testata.Cambio, 6).ToString.Replace(",", ".") & "," 'CAMBIO
                    ' The same three values are written in company currency, with the expense
                    ' share computed from the VA totals.
                    Sql &= Math.Round(ListaVaTotVA.Item(T), 6).ToString.Replace(",", ".") & ","
                    Sql &= Math.Round(ComplessivoPrezzoSpeseEsplicitoInValutaAzTariffa, 6).ToString.Replace(",", ".") & ","
                    Sql &= Math.Round(ListaVaTotVA(T) + ComplessivoPrezzoSpeseEsplicitoInValutaAzTariffa, 6).ToString.Replace(",", ".") & ")"
                    Dim cmd As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                    cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                    cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    ' Each insert must affect exactly one row. Otherwise the loop stops and the
                    ' caller's transaction holds a partial set.
                    If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTariffaDoganaleFattura_" & T)
                    ' Conta tracks the position so the loop can detect the last tariff that takes
                    ' the remainder.
                    Conta += 1
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una Tariffa Doganale della Fattura
    ''' </summary>
    Public Function EliminaTariffaDoganaleFattura(Chiave As Integer) As Boolean
        ' Standalone delete: it opens its own connection and transaction, commits only if the
        ' inner delete succeeds, and rolls back in the Catch.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaTariffaDoganaleFattura(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaTariffaDoganaleFattura")

            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by row key inside the caller's transaction. DeleteRecord must report exactly one
    ''' affected row, so a key that no longer exists counts as a failure.
    ''' </summary>
    Public Function EliminaTariffaDoganaleFattura(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim Ksql As New Collections.Specialized.StringCollection
            ' The key list holds a single clause, e.g. "CHIAVE=57".
            Ksql.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_tarif", Ksql, True) <> 1 Then
                Throw New Exception("er_EliminaTariffaDoganaleFattura")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una Tariffa Doganale della Fattura da KFattura
    ''' </summary>
    Public Function EliminaTariffaDoganaleDaKFattura(KFattura As Integer) As Boolean
        ' Same open/transaction/commit pattern as the single-row delete, applied to every tariff
        ' row of an invoice.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, KFattura) Then Throw New Exception("er_EliminaTariffaDoganaleDaKFattura")

            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function EliminaTariffaDoganaleDaKFattura(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, KFattura As Integer) As Boolean
        Try
            ' Rows are fetched first and then deleted one by one through the single-row delete,
            ' which requires one affected row each. An invoice with no rows returns True. A
            ' failure stops midway, leaving earlier deletions pending in the caller's transaction.
            Dim RighetariffaDagKF As ArrayList = RecuperaRigheTariffaDaKFattura(DBdata, DBdataTran, KFattura)
            If Not RighetariffaDagKF Is Nothing AndAlso Not RighetariffaDagKF Is DBNull.Value AndAlso RighetariffaDagKF.Count > 0 Then
                For Each Riga As TariffaDoganaleFtFo In RighetariffaDagKF
                    If Not EliminaTariffaDoganaleFattura(DBdata, DBdataTran, Riga.Chiave) Then Throw New Exception("er_EliminaTariffaDoganaleFattura_" & Riga.Chiave)
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
#Region "Costi Distribuiti"

    ''' <summary>
    ''' Maps the enumerator's current DataRow to a CostoDistribuito, so the caller must already have
    ''' called MoveNext. Colonna is read from COLONNADEST. A missing column or failed conversion is
    ''' logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCostoDistribuito(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)) As CostoDistribuito
        Try
            Dim RiempiStruttura As New CostoDistribuito() With {
                    .Chiave = RigheDati.Current.Item("CHIAVE"),
                    .KDistribuzione = RigheDati.Current.Item("KDISTRIBUZIONE"),
                    .KFattOri = RigheDati.Current.Item("KFATTORI"),
                    .KRigaOri = RigheDati.Current.Item("KRIGAORI"),
                    .KFattDest = RigheDati.Current.Item("KFATTDEST"),
                    .KRigaDest = RigheDati.Current.Item("KRIGADEST"),
                    .Valore = RigheDati.Current.Item("VALORE"),
                    .Metodo = RigheDati.Current.Item("METODO"),
                    .Colonna = RigheDati.Current.Item("COLONNADEST")
                    }
            Return RiempiStruttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and calls the overload with a Nothing transaction, passing through
    ''' the optional state filter. Any failure is logged and returns Nothing rather than an empty
    ''' list.
    ''' </summary>
    Public Function RecuperaListaDistribuzioni(ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer, Optional ByVal FiltraStato As Boolean = False, Optional ByVal Stato As String = "") As System.Collections.Generic.List(Of CostoDistribuito)
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As System.Collections.Generic.List(Of CostoDistribuito)
            Dim DBdataTran As OdbcTransaction = Nothing
            ' Reads here run on the plain connection without a transaction. The connection is
            ' closed in both the normal path and the Finally block.
            Ris = RecuperaListaDistribuzioni(DBdata, DBdataTran, KFattOri, KRigaOri, KFattDest, KRigaDest, FiltraStato, Stato)

            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
